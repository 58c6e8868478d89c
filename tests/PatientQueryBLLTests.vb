' Seeds visits and discharge bills for one patient and checks which rows PatientQueryBLL returns
' and how it shapes them for display. Salutations are joined to doctor names, dates come back as
' text, and Y flags come back as Yes. Many tables are emptied first so that no other source adds
' rows to the bill details.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PatientQueryBLL.GetVisitDetails: a patient's outpatient visits of a period in a hospital, oldest
''' first, with doctor, session, token and fee; visits outside the period or of other hospitals are left out.
''' </summary>
Public Class PatientQueryBLLTests

    <Fact>
    Public Sub ListsThePatientsVisitsOfThePeriod()
        TestDb.StartPage()
        TestDb.Empty("opparam", "opparam_multi", "visitdetl", "csession", "salutation", "users", "doctor")
        TestDb.Exec("INSERT INTO csession (cs_code, csc_alias, csc_desc) VALUES ('MOR', 'MOR', 'MORNING')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('DR', 'Dr.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sa_code) VALUES ('D001', 'ANIL KUMAR', 'DR'), ('D002', 'MEERA NAIR', NULL)")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        ' Each array holds the visit number, doctor, hospital code, date, token and status. V1 (5
        ' March, hospital 01) and V2 (2 March, hospital 01) qualify. V3 is in hospital 02 and V4
        ' is in February, so only V2 then V1 are expected. V2's NULL status shows that a missing
        ' status does not drop a visit.
        For Each v In {New Object() {"V1", "D001", "01", New Date(2024, 3, 5), 4, "C"}, New Object() {"V2", "D002", "01", New Date(2024, 3, 2), 7, Nothing},
                       New Object() {"V3", "D001", "02", New Date(2024, 3, 3), 1, "C"}, New Object() {"V4", "D001", "01", New Date(2024, 2, 1), 2, "C"}}
            TestDb.Exec("INSERT INTO visitdetl (vs_no, pt_no, do_code, mh_code, vsd_date, vsn_token, vsc_status, cs_code, us_code, vsc_fees) " &
                        "VALUES ($1, 'P0001', $2, $3, $4, $5, $6, 'MOR', 'ADMN', 'Y')", v(0), v(1), v(2), v(3), v(4), v(5))
        Next

        Dim visits As DataTable = New PatientQueryBLL().GetVisitDetails("P0001", New Date(2024, 3, 1), New Date(2024, 3, 31), "01")

        Assert.Equal({"V2", "V1"}, visits.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VS_NO"))).ToArray())
        Assert.Equal("MEERA NAIR", visits.Rows(0)("DOCNAME"))
        ' D001 has the salutation DR, so its alias Dr. is joined with a space. D002 has none, and
        ' its name stands alone.
        Assert.Equal("Dr. ANIL KUMAR", visits.Rows(1)("DOCNAME"))
        ' The date is returned as text in day/month/year form.
        Assert.Equal("05/03/2024", visits.Rows(1)("VSD_DATE"))
        Assert.Equal("MORNING", visits.Rows(1)("CSC_DESC"))
        Assert.Equal("Yes", visits.Rows(1)("VSC_FEE"))
    End Sub

    <Fact>
    Public Sub DischargeBillDetailsTakeTheRoomRentOfTheValidBill()
        TestDb.StartPage()
        TestDb.Empty("disbillmast", "disrmrentdetl", "ipadmiss", "patservice", "pbillmast", "billmast", "patsurgery", "patsurdetl", "procategory", "bed", "roomtype", "users")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no) VALUES ('IP01', 'P0001')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc) VALUES ('RM', 'ROOM RENT')")
        TestDb.Exec("INSERT INTO roomtype (rt_code, rtc_desc) VALUES ('GEN', 'GENERAL')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, rt_code) VALUES ('B1', 'BED-101', 'GEN'), ('B2', 'BED-202', 'GEN')")
        ' D1 is cancelled and D2 is not, and both carry room rent. Only D2's bed, BED-202, is
        ' expected, and its rate is 4 days at 1000, giving 4000.
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno, ip_no, pt_no, dmc_cancel, dmd_date, us_code) VALUES ('D1', 'IP01', 'P0001', 'Y', $1, 'ADMN'), ('D2', 'IP01', 'P0001', 'N', $2, 'ADMN')",
                    New Date(2024, 3, 5), New Date(2024, 3, 6))
        TestDb.Exec("INSERT INTO disrmrentdetl (dmc_slno, ip_no, pc_code, bd_code, rdn_days, rdn_amount) VALUES ('D1', 'IP01', 'RM', 'B1', 3, 1000), ('D2', 'IP01', 'RM', 'B2', 4, 1000)")

        Dim lines As DataTable = New PatientQueryBLL().GetPatientDischargeBillDetails("IP01")

        ' Single fails if the cancelled bill's line also comes back.
        Assert.Equal("BED-202", lines.Rows.Cast(Of DataRow).Single()("PDC_DESC"))
        Assert.Equal(4000D, CDec(lines.Rows(0)("SVN_RATE")))
    End Sub

End Class
