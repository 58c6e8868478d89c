' Three tests seed an inpatient consultation through TestDb and check IpDiagnosisBLL. Save takes
' the diagnoses to keep, the consultation and a list of diagnoses to delete. The tests then check
' which codes remain, using LoadDiagnosis, LoadDiagnosisByVisitDate or a row count. Key 55, with
' visit IP1 and patient P1, is the consultation two tests write to; it is dated now so it counts
' as today's.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IpDiagnosisBLL.Save replaces the diagnoses of today's inpatient consultation (IPDIAGNOSIS, a
''' removed one left out) and stores the other-diagnosis text on the consultation; LoadDiagnosis
''' reads them back with the ICD description, the doctor and whether the doctor keeps the code
''' as a favourite.
''' </summary>
Public Class IpDiagnosisBLLTests

    ''' <summary>
    ''' Consultation 55 starts with R50.9; saving J18.9 and E11.9, plus I10 flagged Removed, must
    ''' leave exactly E11.9 and J18.9, so the old code is replaced and the removed one is never
    ''' written.
    ''' </summary>
    <Fact>
    Public Sub DiagnosesOfTheConsultationAreReplacedAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("ipdiagnosis", "ippatientconsult", "ipadmiss", "icdscodes", "doctor", "users", "salutation", "dricd", "schemeicdexclusion", "hospital")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code) VALUES ('IP1', 'P1', 'DR1')")
        TestDb.Exec("INSERT INTO ippatientconsult (opn_key, vsc_slno, pt_no, do_code, vsd_date, ipc_mhcode) VALUES (55, 'IP1', 'P1', 'DR1', $1, '01')", Date.Now)
        TestDb.Exec("INSERT INTO ipdiagnosis (opn_key, vsc_slno, pt_no, do_code, icd_code) VALUES (55, 'IP1', 'P1', 'DR1', 'R50.9')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('DR1', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO icdscodes (ic_code, icc_desc, icc_version) VALUES ('J18.9', 'PNEUMONIA, UNSPECIFIED', '10'), ('E11.9', 'TYPE 2 DIABETES', '10'), ('R50.9', 'FEVER', '10')")
        ' DR1 keeps E11.9 as a favourite in dricd, so E11.9 reads back with favourite Y and J18.9
        ' with N.
        TestDb.Exec("INSERT INTO dricd (do_code, ic_code) VALUES ('DR1', 'E11.9')")
        Dim consult As New IPConsultDto With {.VisitSlNo = "IP1", .PatientNo = "P1", .DoctorCode = "DR1", .IPOthrDiagnosis = "SUSPECTED SEPSIS"}
        Dim diagnoses As New List(Of DiagnosisDto) From {
            New DiagnosisDto With {.ICD_Code = "J18.9", .ICD_Version = "10", .Type = 1, .Level = 1, .UserCode = "ADMN"},
            New DiagnosisDto With {.ICD_Code = "E11.9", .ICD_Version = "10", .Type = 1, .Level = 2, .UserCode = "ADMN"},
            New DiagnosisDto With {.ICD_Code = "I10", .ICD_Version = "10", .Type = 1, .Level = 2, .Removed = True}}

        ' The third argument, the delete list, is empty here.
        Assert.True(New IpDiagnosisBLL().Save(diagnoses, consult, New List(Of DiagnosisDto)))

        Dim found As DataTable = New IpDiagnosisBLL().LoadDiagnosis("P1", 55, DoCode:="DR1")
        ' Rows are sorted by code before checking, so rows(0) is E11.9 and rows(1) is J18.9.
        Dim rows = found.Rows.Cast(Of DataRow).OrderBy(Function(r) CStr(r("ICD_CODE"))).ToArray()
        Assert.Equal({"E11.9", "J18.9"}, rows.Select(Function(r) CStr(r("ICD_CODE"))).ToArray())
        Assert.Equal("PNEUMONIA, UNSPECIFIED", rows(1)("ICD_DESC"))
        Assert.Equal(1D, CDec(rows(1)("ICD_LEVEL")))
        Assert.Equal({"Y", "N"}, rows.Select(Function(r) CStr(r("favourite"))).ToArray())
        ' The stored name MEERA NAIR comes back as "Dr. Meera Nair"; the other-diagnosis text is
        ' checked on the first row.
        Assert.Equal("Dr. Meera Nair", rows(0)("DoctorName"))
        Assert.Equal("SUSPECTED SEPSIS", rows(0)("diagnosis"))
    End Sub

    ''' <summary>
    ''' P1 has consultations yesterday (R50.9) and today (J18.9); asking by today's date must give
    ''' both codes, one per consultation, in the order asserted.
    ''' </summary>
    <Fact>
    Public Sub DiagnosesByVisitDateComeOncePerConsultation()
        TestDb.StartPage()
        TestDb.Empty("ipdiagnosis", "ippatientconsult", "icdscodes", "doctor", "users")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('DR1', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO icdscodes (ic_code, icc_desc, icc_version) VALUES ('J18.9', 'PNEUMONIA, UNSPECIFIED', '10'), ('R50.9', 'FEVER', '10')")
        TestDb.Exec("INSERT INTO ippatientconsult (opn_key, vsc_slno, pt_no, do_code, vsd_date) VALUES (1, 'IP1', 'P1', 'DR1', $1), (2, 'IP1', 'P1', 'DR1', $2)",
                    Date.Today.AddDays(-1), Date.Today)
        TestDb.Exec("INSERT INTO ipdiagnosis (opn_key, vsc_slno, pt_no, do_code, icd_code) VALUES (1, 'IP1', 'P1', 'DR1', 'R50.9'), (2, 'IP1', 'P1', 'DR1', 'J18.9')")
        Dim diagnosis As New IpDiagnosisBLL

        Dim found As DataTable = diagnosis.LoadDiagnosisByVisitDate("P1", Date.Today)

        Assert.Equal({"J18.9", "R50.9"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ICD_CODE"))).ToArray())
        ' A patient with no consultations gives an empty table.
        Assert.Equal(0, diagnosis.LoadDiagnosisByVisitDate("P2", Date.Today).Rows.Count)
    End Sub

    ''' <summary>
    ''' With nothing to keep and R50.9 in the delete list, Save must still remove it, leaving
    ''' ipdiagnosis empty.
    ''' </summary>
    <Fact>
    Public Sub DiagnosisInTheDeleteListIsTakenOffEvenWhenNoneIsLeft()
        TestDb.StartPage()
        TestDb.Empty("ipdiagnosis", "ippatientconsult", "ipadmiss", "icdscodes", "doctor", "users", "salutation", "dricd", "schemeicdexclusion", "hospital")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code) VALUES ('IP1', 'P1', 'DR1')")
        TestDb.Exec("INSERT INTO ippatientconsult (opn_key, vsc_slno, pt_no, do_code, vsd_date, ipc_mhcode) VALUES (55, 'IP1', 'P1', 'DR1', $1, '01')", Date.Now)
        TestDb.Exec("INSERT INTO ipdiagnosis (opn_key, vsc_slno, pt_no, do_code, icd_code) VALUES (55, 'IP1', 'P1', 'DR1', 'R50.9')")
        Dim consult As New IPConsultDto With {.VisitSlNo = "IP1", .PatientNo = "P1", .DoctorCode = "DR1", .IPOthrDiagnosis = ""}
        Dim gone As New List(Of DiagnosisDto) From {New DiagnosisDto With {.ICD_Code = "R50.9", .ICD_Version = "10", .Type = 1, .Level = 1}}

        Assert.True(New IpDiagnosisBLL().Save(New List(Of DiagnosisDto), consult, gone))
        ' count(*) is compared as a Long, hence 0L.
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM ipdiagnosis").Rows(0)(0))
    End Sub

End Class
