' Tests for ClinicalSummaryBLL run against the test database. PutAdmission empties the admission,
' consultation and summary tables and seeds admission IP001 of patient P001. Summary builds the
' header DTO that SaveEditIpClinicSummary takes together with column-and-text pairs. The Facts
' cover lookup by consultation key, a save that opens a consultation, a rejected column name, and
' GetLastPrescOpnKey.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' ClinicalSummaryBLL.SaveEditIpClinicSummary: a new summary opens the day's IP consultation
''' (IPPATIENTCONSULT) when there is none, writes IPCLINICALSUMMARY under its key and fills the
''' template columns; GetClinicalSummary reads it back. A column the table lacks saves nothing.
''' GetLastPrescOpnKey gives the consultation key of the admission's last prescription
''' (IPMEDICINEPRESC), of the cross visit or transfer when one is given.
''' </summary>
Public Class ClinicalSummaryBLLTests

    Private Sub PutAdmission()
        TestDb.Empty("ipadmiss", "ippatientconsult", "ipclinicalsummary")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no) VALUES ('IP001', 'P001')")
    End Sub

    <Fact>
    Public Sub SummaryIsFoundByItsConsultationKeyAlone()
        TestDb.StartPage()
        PutAdmission()
        TestDb.Exec("INSERT INTO ipclinicalsummary (ip_no, pt_no, do_code, opn_key, presentill) VALUES ('IP001', 'P001', 'D001', 7, 'COUGH'), ('IP001', 'P001', 'D001', 8, 'FEVER')")

        ' With empty admission, doctor and patient strings, key 8 alone selects the FEVER row and
        ' leaves out the row with key 7.
        Dim found As DataTable = New ClinicalSummaryBLL().GetClinicalSummary("", "", "", "", 8)

        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("FEVER", found.Rows(0)("PRESENTILL"))
    End Sub

    ''' <summary>
    ''' EnterDate is fixed so that ENT_DATE can be compared exactly.
    ''' </summary>
    Private Function Summary() As ClinicalSummaryDto
        Return New ClinicalSummaryDto With {.IPNO = "IP001", .PatientNo = "P001", .DOCODE = "D001", .UserCode = "ADMN", .EnterDate = New Date(2024, 3, 5, 10, 30, 0)}
    End Function

    <Fact>
    Public Sub NewSummaryIsWrittenUnderANewConsultationAndReadBack()
        TestDb.StartPage()
        PutAdmission()

        Dim saved = New ClinicalSummaryBLL().SaveEditIpClinicSummary(Summary(),
            New List(Of ClinicalsummaryTransDto) From {New ClinicalsummaryTransDto With {.ColumnName = "PRESENTILL", .ClinicSummaryText = "FEVER FOR 3 DAYS"}})
        Dim found As DataTable = New ClinicalSummaryBLL().GetClinicalSummary("IP001", "D001", "P001")

        Assert.True(saved)
        Dim consult = TestDb.Rows("SELECT opn_key, vsc_slno, do_code, ipc_mhcode FROM ippatientconsult")
        Assert.Equal(1, consult.Rows.Count)
        ' The first consultation in an emptied table gets key 1, and the summary is stored under
        ' that same key.
        Assert.Equal(1D, consult.Rows(0)("opn_key"))
        ' The consultation gets hospital code "01" even though Summary sets none.
        Assert.Equal("01", consult.Rows(0)("ipc_mhcode"))
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal(1D, found.Rows(0)("OPN_KEY"))
        Assert.Equal("FEVER FOR 3 DAYS", found.Rows(0)("PRESENTILL"))
        Assert.Equal(New Date(2024, 3, 5, 10, 30, 0), found.Rows(0)("ENT_DATE"))
        Assert.Equal("ADMN", found.Rows(0)("US_CODE"))
    End Sub

    <Fact>
    Public Sub ColumnNotInTheSummaryTableSavesNothing()
        TestDb.StartPage()
        PutAdmission()

        Dim saved = New ClinicalSummaryBLL().SaveEditIpClinicSummary(Summary(),
            New List(Of ClinicalsummaryTransDto) From {New ClinicalsummaryTransDto With {.ColumnName = "PT_NO=NULL, PRESENTILL", .ClinicSummaryText = "X"}})

        Assert.False(saved)
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM ipclinicalsummary").Rows(0)(0))
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM ippatientconsult").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub LastPrescriptionOfTheAdmissionGivesItsConsultationKey()
        TestDb.StartPage()
        TestDb.Empty("ipmedicinepresc")
        ' Four prescriptions are seeded: key 14 with neither cross visit nor transfer, 11 with
        ' transfer 31, 12 with cross visit 5, and 20 belonging to admission IP002.
        TestDb.Exec("INSERT INTO ipmedicinepresc (opn_key, vsc_slno, pt_no, cv_slno, tr_slno) VALUES (14, 'IP001', 'P001', NULL, NULL), (11, 'IP001', 'P001', NULL, '31'), " &
                    "(12, 'IP001', 'P001', 5, NULL), (20, 'IP002', 'P001', NULL, NULL)")
        Dim summary As New ClinicalSummaryBLL()

        ' With neither cross visit nor transfer, the result is 14. Key 20 is higher but belongs to
        ' another admission.
        Assert.Equal("14", summary.GetLastPrescOpnKey("IP001", "P001", "", ""))
        ' Cross visit 5 selects key 12, and transfer 31 selects key 11, even though 14 is the
        ' highest key of the admission.
        Assert.Equal("12", summary.GetLastPrescOpnKey("IP001", "P001", "5", ""))
        Assert.Equal("11", summary.GetLastPrescOpnKey("IP001", "P001", "", "31"))
    End Sub

End Class
