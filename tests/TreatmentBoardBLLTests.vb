' Checks TreatmentBoardBLL's reads of one patient's history against seeded rows. GetVisits merges
' out-patient visits with admissions, drops cancelled visits and hidden doctors, and orders by
' date. It then either cuts the list at rowCount or keeps one row per doctor. The last fact reads
' investigation requests through GetInvestigationRequestsHistory and LoadInvestigations. Each fact
' empties the tables it seeds, so the expected rows depend only on what that fact inserts.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' TreatmentBoardBLL.GetVisits: a patient's latest out-patient visits and admissions for the
''' treatment board, newest first, with the doctor, speciality and consultation key; cancelled
''' visits and doctors hidden in DOCTORHIDESETTINGS are left out, and only the asked number of rows
''' comes back.
''' </summary>
Public Class TreatmentBoardBLLTests

    <Fact>
    Public Sub LatestVisitsAndAdmissionsAreListedNewestFirst()
        TestDb.StartPage()
        TestDb.Empty("visitdetl", "visitmast", "ipadmiss", "doctor", "speciality", "oppatientconsult", "ippatientconsult", "doctorhidesettings")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'ANIL KUMAR', 'S1'), ('D002', 'MEERA NAIR', 'S2'), ('D003', 'BINU JOSE', 'S1')")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc) VALUES ('S1', 'GENERAL MEDICINE'), ('S2', 'SURGERY')")
        TestDb.Exec("INSERT INTO doctorhidesettings (do_code) VALUES ('D003')")
        ' Visits on days 1 to 7: V2 is cancelled and V3 is by D003, a hidden doctor, so neither
        ' may appear. V1 is the oldest.
        For Each v In {New With {.No = "V1", .Doc = "D001", .Day = 1, .Cancel = "N"}, New With {.No = "V2", .Doc = "D001", .Day = 3, .Cancel = "Y"},
                       New With {.No = "V3", .Doc = "D003", .Day = 4, .Cancel = "N"}, New With {.No = "V4", .Doc = "D002", .Day = 5, .Cancel = "N"},
                       New With {.No = "V5", .Doc = "D001", .Day = 7, .Cancel = "N"}}
            TestDb.Exec("INSERT INTO visitmast (vsc_slno, pt_no, vsd_date) VALUES ($1, 'P1', $2)", v.No, New Date(2024, 3, v.Day, 10, 0, 0))
            TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, vsd_date, vsc_cancel) VALUES ($1, 'P1', $2, $3, $4)", v.No, v.Doc, New Date(2024, 3, v.Day, 10, 0, 0), v.Cancel)
        Next
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, pt_no, do_code) VALUES (11, 'V5', 'P1', 'D001')")
        ' Admission IP1 on day 6 at 18:00 falls between V4 (day 5) and V5 (day 7).
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, ipd_date) VALUES ('IP1', 'P1', 'D002', $1)", New Date(2024, 3, 6, 18, 0, 0))
        ' Two consults on the admission; the board shows the later key, 22.
        TestDb.Exec("INSERT INTO ippatientconsult (opn_key, vsc_slno, pt_no, do_code) VALUES (21, 'IP1', 'P1', 'D002'), (22, 'IP1', 'P1', 'D002')")

        Dim found As DataTable = New TreatmentBoardBLL().GetVisits("P1", rowCount:=3)

        ' Newest first and cut at three rows: V5, IP1, V4. V1, the fourth eligible row, is
        ' dropped.
        Assert.Equal({"V5", "IP1", "V4"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("visitno"))).ToArray())
        Assert.Equal({"OP", "IP", "OP"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("OPIP"))).ToArray())
        ' V4 has no consult, so its opnkey is DBNull, which ToString turns into an empty string.
        Assert.Equal({"11", "22", ""}, found.Rows.Cast(Of DataRow).Select(Function(r) r("opnkey").ToString()).ToArray())
        Assert.Equal("ANIL KUMAR", found.Rows(0)("DocName"))
        Assert.Equal("SURGERY", found.Rows(1)("speciality"))
    End Sub

    <Fact>
    Public Sub DistinctVisitsGiveOneRowPerDoctorWithItsLatestConsult()
        TestDb.StartPage()
        TestDb.Empty("visitdetl", "visitmast", "ipadmiss", "doctor", "speciality", "oppatientconsult", "ippatientconsult", "doctorhidesettings")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'ANIL KUMAR', 'S1')")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc) VALUES ('S1', 'GENERAL MEDICINE')")
        For Each v In {New With {.No = "V1", .Day = 1}, New With {.No = "V2", .Day = 5}}
            TestDb.Exec("INSERT INTO visitmast (vsc_slno, pt_no, vsd_date) VALUES ($1, 'P1', $2)", v.No, New Date(2024, 3, v.Day, 10, 0, 0))
            TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, vsd_date) VALUES ($1, 'P1', 'D001', $2)", v.No, New Date(2024, 3, v.Day, 10, 0, 0))
        Next
        ' One consult per visit, 11 on day 1 and 12 on day 5, both by D001.
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, pt_no, do_code) VALUES (11, 'V1', 'P1', 'D001'), (12, 'V2', 'P1', 'D001')")

        Dim found As DataTable = New TreatmentBoardBLL().GetVisits("P1", distinctData:=True)

        ' With distinctData, the two visits by the same doctor collapse into the later V2,
        ' carrying its consult 12 rather than 11.
        Assert.Equal("V2", found.Rows.Cast(Of DataRow).Single()("visitno"))
        Assert.Equal("12", found.Rows(0)("opnkey").ToString())
    End Sub

    <Fact>
    Public Sub FutureRequestIsListedOnceWithItsRequestedTime()
        TestDb.StartPage()
        TestDb.Empty("futureinvgstreq", "oppatientinvgst", "oppatientconsult", "visitmast", "patprocdreqmst", "patprocdreqdet", "testresult", "billmast",
                     "prodescription", "prodescription_multi", "progroup", "procategory", "doctor", "salutation", "users", "schemeop", "patprocdreqexamdetl")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('CBC', 'COMPLETE BLOOD COUNT', 'HEM')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('CBC', '01')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('HEM', 'LAB')")
        TestDb.Exec("INSERT INTO procategory (pc_code) VALUES ('LAB')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, pt_no, vsd_date) VALUES ('V1', 'P1', $1)", New Date(2024, 3, 1, 10, 0, 0))
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, pt_no, do_code) VALUES (11, 'V1', 'P1', 'D001')")
        ' One future investigation, requested at a time that includes seconds.
        TestDb.Exec("INSERT INTO futureinvgstreq (opn_key, vsc_slno, pt_no, do_code, pd_code, fin_order, procname, future_date, requested_date) VALUES (11, 'V1', 'P1', 'D001', 'CBC', 1, 'LAB', $1, $2)",
                    New Date(2024, 3, 8), New Date(2024, 3, 1, 10, 25, 40))
        TestDb.Exec("INSERT INTO patprocdreqmst (pr_slno, pt_no, do_code, visit_slno, bmc_slno) VALUES ('R1', 'P1', 'D001', 'V1', 'B1')")
        TestDb.Exec("INSERT INTO patprocdreqdet (pr_slno, pd_code, bmc_slno, prn_itemslno) VALUES ('R1', 'CBC', 'B1', 1)")
        ' Two result rows for sub-tests of CBC under bill B1. The history must still return
        ' request R1 only once.
        TestDb.Exec("INSERT INTO testresult (bmc_slno, pt_no, pd_code, tsc_pdcodesub) VALUES ('B1', 'P1', 'HB', 'CBC'), ('B1', 'P1', 'WBC', 'CBC')")

        Dim history As DataTable = New TreatmentBoardBLL().GetInvestigationRequestsHistory(PatientNo:="P1")
        Dim listed As DataTable = New TreatmentBoardBLL().LoadInvestigations("P1")

        Assert.Equal("R1", history.Rows.Cast(Of DataRow).Single()("pr_slno"))
        ' RequestedDate comes back as text with seconds and AM/PM, and only one row is listed.
        Assert.Equal("01/03/2024 10:25:40 AM", listed.Rows.Cast(Of DataRow).Single()("RequestedDate"))
    End Sub

End Class
