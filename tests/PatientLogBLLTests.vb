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
        TestDb.Exec("INSERT INTO patientlog (pt_no, pld_entrydate, plc_type, plc_heading, plc_with, us_code) VALUES " &
                    "('P0001', $1, 'VISIT', 'NEW VISIT', 'DR ANIL KUMAR', 'ADMN'), ('P0001', $2, 'BILL', 'OP BILL', 'CASH COUNTER', 'ADMN'), " &
                    "('P0001', $3, 'VISIT', 'REVIEW VISIT', 'DR MEERA NAIR', 'ADMN'), ('P0002', $3, 'VISIT', 'NEW VISIT', 'DR ANIL KUMAR', 'ADMN')",
                    day.AddHours(9), day.AddHours(10), day.AddDays(3))

        Dim log As DataTable = New PatientLogBLL().LoadPatientLogDetails("P0001")
        Dim visits As DataTable = New PatientLogBLL().LoadPatientLogDetails("P0001", "VISIT")

        Assert.Equal({"REVIEW VISIT", "OP BILL", "NEW VISIT"}, log.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ACTIONHEAD"))).ToArray())
        Assert.Equal("Dr Meera Nair", log.Rows(0)("ACTIONWITH"))
        Assert.Equal({"REVIEW VISIT", "NEW VISIT"}, visits.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ACTIONHEAD"))).ToArray())
    End Sub

End Class
