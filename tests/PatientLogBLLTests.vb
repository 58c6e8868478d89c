' Seeds PATIENTLOG, and separately bills with their details, for one patient, and checks the order
' and filtering of PatientLogBLL's two readers. TestDb.Exec binds the values that follow the SQL
' to $1, $2 and so on in order, so one value can serve more than one placeholder.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PatientLogBLL.LoadPatientLogDetails: a patient's activity log (PATIENTLOG), newest first, or only
''' the entries of one log type.
''' </summary>
Public Class PatientLogBLLTests

    <Fact>
    Public Sub ListsThePatientsLogNewestFirstOrOfOneType()
        TestDb.StartPage()
        TestDb.Empty("patientlog")
        Dim day = New Date(2024, 3, 5)
        ' The times give the order. NEW VISIT is at 09:00 and OP BILL at 10:00 on 5 March, and
        ' REVIEW VISIT is at midnight on 8 March, so newest first gives REVIEW, OP BILL, NEW. The
        ' P0002 row shares $3 and must not appear.
        TestDb.Exec("INSERT INTO patientlog (pt_no, pld_entrydate, plc_type, plc_heading, plc_with, us_code) VALUES " &
                    "('P0001', $1, 'VISIT', 'NEW VISIT', 'DR ANIL KUMAR', 'ADMN'), ('P0001', $2, 'BILL', 'OP BILL', 'CASH COUNTER', 'ADMN'), " &
                    "('P0001', $3, 'VISIT', 'REVIEW VISIT', 'DR MEERA NAIR', 'ADMN'), ('P0002', $3, 'VISIT', 'NEW VISIT', 'DR ANIL KUMAR', 'ADMN')",
                    day.AddHours(9), day.AddHours(10), day.AddDays(3))

        Dim log As DataTable = New PatientLogBLL().LoadPatientLogDetails("P0001")
        Dim visits As DataTable = New PatientLogBLL().LoadPatientLogDetails("P0001", "VISIT")

        Assert.Equal({"REVIEW VISIT", "OP BILL", "NEW VISIT"}, log.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ACTIONHEAD"))).ToArray())
        ' The stored DR MEERA NAIR is returned in title case.
        Assert.Equal("Dr Meera Nair", log.Rows(0)("ACTIONWITH"))
        Assert.Equal({"REVIEW VISIT", "NEW VISIT"}, visits.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ACTIONHEAD"))).ToArray())
    End Sub

    <Fact>
    Public Sub TestBillsOfSeveralMonthsAreListedNewestFirst()
        TestDb.StartPage()
        TestDb.Empty("patient", "patprocdreqmst", "patprocdreqdet", "billmast", "billdetl", "prodescription", "doctor")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P0001', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('CBC', 'BLOOD COUNT'), ('LFT', 'LIVER PANEL'), ('RFT', 'RENAL PANEL')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, pt_no, do_code, bmd_date) VALUES ('B1', 'P0001', 'D001', $1), ('B2', 'P0001', 'D001', $2), ('B3', 'P0001', 'D001', $3)",
                    New Date(2024, 1, 20, 9, 0, 0), New Date(2024, 2, 12, 9, 0, 0), New Date(2024, 3, 5, 9, 0, 0))
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, pd_code, pdn_qty) VALUES ('B1', 'CBC', 1), ('B2', 'LFT', 1), ('B3', 'RFT', 1)")

        ' The end is set to 23:59:59 on 31 March so the whole last day falls inside the range.
        ' Bills dated 20 January, 12 February and 5 March all qualify and come back newest first,
        ' as their test descriptions.
        Dim bills As DataTable = New PatientLogBLL().gettestbills("P0001", New Date(2024, 1, 1), New Date(2024, 3, 31, 23, 59, 59))

        Assert.Equal({"RENAL PANEL", "LIVER PANEL", "BLOOD COUNT"}, bills.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PDCDESC"))).ToArray())
    End Sub

End Class
