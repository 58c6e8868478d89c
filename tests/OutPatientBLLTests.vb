' Checks OutPatientBLL's visit lists, appointment list, chart requests and empanelled admissions
' against seeded tables. Each case starts a page, empties every table the call under test reads,
' and inserts only the rows it needs. Any extra or missing row in a result can then come only from
' the filter being checked. Visit lists are compared as ordered arrays of VSC_SLNO, which is how
' their sort order is verified.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' OutPatientBLL.GetOutPatientList: a doctor's outpatient list of a day in this hospital (VISITDETL
''' with the patient, session and visit), by appointment time; cancelled visits, other doctors' and
''' other hospitals' visits are left out.
''' </summary>
Public Class OutPatientBLLTests

    <Fact>
    Public Sub VisitsOfAMorningComeBeforeThoseOfTheAfternoon()
        TestDb.StartPage()
        ' Tables that receive no rows, such as visitkey or consultingroommaster, are still
        ' emptied. This keeps rows left by other cases out of the joins.
        TestDb.Empty("visitdetl", "patient", "csession", "salutation", "visitmast", "visitkey", "visitreqmast", "consultingroommaster",
                     "oppatientconsult", "pat_dis_status", "pattype", "docwisepatremarks", "speciality", "doctor", "pharmacysettings", "schememast")
        Dim day = Date.Today
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.')")
        TestDb.Exec("INSERT INTO csession (cs_code, csc_alias, csc_desc) VALUES ('MOR', 'MOR', 'MORNING')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P0001', 'JOHN MATHEW', 'MR'), ('P0002', 'RAVI NAIR', 'MR')")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc) VALUES ('GM', 'GENERAL MEDICINE')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'ANIL KUMAR', 'GM')")
        ' Both visits were registered at 8 AM; one is seen at 1 PM, the other at 9 AM.
        For Each v In {New Object() {"V1", "P0001", 13}, New Object() {"V2", "P0002", 9}}
            ' Both visitmast rows share the same 8 AM registration time, so registration cannot
            ' separate them.
            TestDb.Exec("INSERT INTO visitmast (vsc_slno, vsc_slnouniq, pt_no, vsd_date, mh_code) VALUES ($1, $1, $2, $3, '01')", v(0), v(1), day.AddHours(8))
            ' vsd_apptime is the day plus the hour in v(2): 13:00 for V1 and 09:00 for V2. V2 must
            ' come first even though V1 is inserted first.
            TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, mh_code, cs_code, vsc_first, vsd_date, vsd_apptime) VALUES ($1, $2, 'D001', '01', 'MOR', 'N', $3, $4)",
                        v(0), v(1), day, day.AddHours(CInt(v(2))))
        Next

        Dim list As DataTable = New OutPatientBLL().GetOutPatientList("D001", day, day)
        ' The front-desk list takes no doctor and is expected to use the same appointment-time
        ' order.
        Dim frontDesk As DataTable = New OutPatientBLL().GetOutPatientFDList(day, day)

        Assert.Equal({"V2", "V1"}, list.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VSC_SLNO"))).ToArray())
        Assert.Equal({"V2", "V1"}, frontDesk.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VSC_SLNO"))).ToArray())
    End Sub

    <Fact>
    Public Sub AppointmentsAreListedForTheAskedDoctorsOnly()
        TestDb.StartPage()
        TestDb.Empty("advbookblck", "patient", "doctor", "visitmast", "visitdetl", "visitkey", "visitreqmast", "csession", "salutation", "oppatientconsult")
        Dim day = Date.Today
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P0001', 'JOHN MATHEW', 'MR'), ('P0002', 'RAVI NAIR', 'MR'), ('P0003', 'ARUN DAS', 'MR')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR'), ('D002', 'MEERA NAIR'), ('D003', 'SARA JOSEPH')")
        ' Three appointments, one per doctor, all from 09:00 to 09:15 on the same day. Only the
        ' doctor differs between them.
        For Each a In {New Object() {1, "D001", "P0001"}, New Object() {2, "D002", "P0002"}, New Object() {3, "D003", "P0003"}}
            TestDb.Exec("INSERT INTO advbookblck (bk_slno, do_code, pt_no, mh_code, ptd_date, ptd_datetime, ptd_todatetime, sa_code) VALUES ($1, $2, $3, '01', $4, $5, $6, 'MR')",
                        a(0), a(1), a(2), day, day.AddHours(9), day.AddHours(9).AddMinutes(15))
        Next

        ' The doctors are passed as one comma-separated string. D002, which is not in it, must be
        ' left out.
        Dim list As DataTable = New OutPatientBLL().GetAppointmentAsDt("D001,D003", day, day, "01")

        ' The codes are sorted before comparing because only which doctors appear is checked, not
        ' row order.
        Assert.Equal({"D001", "D003"}, list.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("APBK_DOCTORCODE"))).OrderBy(Function(c) c).ToArray())
    End Sub

    <Fact>
    Public Sub ListsTheDoctorsVisitsOfTheDayByAppointmentTime()
        TestDb.StartPage()
        TestDb.Empty("visitdetl", "patient", "csession", "salutation", "visitmast", "visitkey", "visitreqmast", "consultingroommaster",
                     "oppatientconsult", "pat_dis_status", "pattype", "docwisepatremarks", "speciality", "doctor", "pharmacysettings", "schememast")
        Dim day = Date.Today
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.')")
        TestDb.Exec("INSERT INTO csession (cs_code, csc_alias, csc_desc) VALUES ('MOR', 'MOR', 'MORNING')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code, ptc_sex, ptn_yearage) VALUES " &
                    "('P0001', 'JOHN MATHEW', 'MR', 'M', 40), ('P0002', 'RAVI NAIR', 'MR', 'M', 35), ('P0003', 'ARUN DAS', 'MR', 'M', 50)")
        ' Only V1 and V2 should be listed: V3 is marked 'C', V4 belongs to D002 and V5 to hospital
        ' 02. The last element of each row is used both as the appointment hour and as the token.
        For Each v In {New Object() {"V1", "P0001", "D001", "01", Nothing, 11}, New Object() {"V2", "P0002", "D001", "01", Nothing, 9},
                       New Object() {"V3", "P0003", "D001", "01", "C", 10}, New Object() {"V4", "P0003", "D002", "01", Nothing, 10},
                       New Object() {"V5", "P0003", "D001", "02", Nothing, 10}}
            ' visitmast gets no mh_code, so each visit's hospital is set only in visitdetl.
            TestDb.Exec("INSERT INTO visitmast (vsc_slno, vsc_slnouniq, pt_no, vsd_date) VALUES ($1, $1, $2, $3)", v(0), v(1), day.AddHours(8))
            TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, mh_code, vsc_cancel, cs_code, vsd_date, vsd_apptime, vsn_token) " &
                        "VALUES ($1, $2, $3, $4, $5, 'MOR', $6, $7, $8)", v(0), v(1), v(2), v(3), v(4), day, day.AddHours(CInt(v(5))), v(5))
        Next

        Dim list As DataTable = New OutPatientBLL().GetOutPatientList("D001", day, day)

        Assert.Equal({"V2", "V1"}, list.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VSC_SLNO"))).ToArray())
        ' The patient name comes back in title case without the salutation, although it is stored
        ' in capitals.
        Assert.Equal("Ravi Nair", list.Rows(0)("PATIENTNAME"))
        Assert.Equal("Morning", list.Rows(0)("CSC_DESC"))
        ' V2 has no cancel mark and is reported with status "P".
        Assert.Equal("P", list.Rows(0)("VSC_STATUS"))
        ' The appointment time comes back as 12-hour text with seconds and an AM/PM marker.
        Assert.Equal("09:00:00 AM", list.Rows(0)("VSD_APPTIME"))
    End Sub

    <Fact>
    Public Sub ChartRequestIsNumberedAndWaitsAtTheChartDesk()
        TestDb.StartPage()
        TestDb.Empty("recordrequisition", "patient", "outlet", "oprack", "salutation", "pattype", "chartout")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('05', 'CARDIOLOGY OPD')")
        TestDb.Exec("INSERT INTO patient (pt_no, sa_code, ptc_ptname) VALUES ('P0001', 'MR', 'ANIL KUMAR')")
        ' RR_SLNO is left unset. The assertion below reads it from this same DTO instance after
        ' the save.
        Dim request As New ChartRequestDto With {.PT_NO = "P0001", .OU_CODE = "05", .RRC_REQBY = "DR MEERA", .RRC_DESC = "REVIEW", .RRD_DATE = New DateTime(2024, 3, 5, 10, 0, 0)}

        Assert.True(New OutPatientBLL().SaveChartRequest(New List(Of ChartRequestDto) From {request}))

        ' Expected serial: "01" (the rrc_mhcode asserted below), the two-digit current year, then
        ' a six-digit counter. The counter is 000001 because recordrequisition was emptied.
        Dim slno = "01" & Date.Now.ToString("yy") & "000001"
        Assert.Equal(slno, request.RR_SLNO)
        ' The pending list takes its range as dd/MM/yyyy text covering the request's day. Single()
        ' also asserts that exactly one request is pending.
        Dim pending = New MRDRequestChartBLL().GetPendingRequestChart("05/03/2024", "05/03/2024").Rows.Cast(Of DataRow).Single()
        Assert.Equal({slno, "CARDIOLOGY OPD"}, {CStr(pending("SLNO")), CStr(pending("OUTLET"))})
        ' Chart-out status N, the user and the hospital code are stored with the request even
        ' though the DTO carries none of them.
        Assert.Equal({"N", "ADMN", "01"}, TestDb.Rows("SELECT rrc_chatoutstatus, us_code, rrc_mhcode FROM recordrequisition").Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
    End Sub

    <Fact>
    Public Sub EmpanelledAdmissionsAreRecordedUnderTheYearsSerials()
        TestDb.StartPage()
        TestDb.Empty("extipadmiss", "visitdetl")
        ' The visit row's vsc_slno matches the DTO's VSCSlno. That link is how the admission
        ' reaches the visit.
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code) VALUES ('V1', 'P0001', 'D001')")
        Dim admit As New EmpanelledAdmitDto With {.PT_NO = "P0001", .DO_CODE = "D001", .REF_DOCODE = "R1", .YEAR_AGE = 40, .ADMIT_DATE = New Date(2024, 3, 5, 11, 0, 0),
                                                  .BED_NO = "", .ROOM_NO = "", .REMARKS = "", .VSCSlno = "V1"}

        Assert.True(New OutPatientBLL().EmpanelledPatientAdmit(admit))
        ' The same DTO is admitted twice, and each call is expected to take the next serial. Two
        ' rows result.
        Assert.True(New OutPatientBLL().EmpanelledPatientAdmit(admit))
        ' Each serial is the four-digit year, "01", then a six-digit counter. The two saves give
        ' 000001 and 000002.
        Dim y = Date.Today.Year & "01"
        Assert.Equal({y & "000001", y & "000002"}, TestDb.Rows("SELECT eac_slno FROM extipadmiss ORDER BY eac_slno").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' The linked visit ends up with vsc_extadmn set to A.
        Assert.Equal("A", TestDb.Rows("SELECT vsc_extadmn FROM visitdetl").Rows(0)(0))
    End Sub

End Class
