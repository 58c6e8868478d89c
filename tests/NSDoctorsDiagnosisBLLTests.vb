' Seeds two admissions of one patient, with diagnoses by two doctors. Checks that the
' nurse-station query returns only the given admission's diagnoses, narrowed to one doctor when
' one is passed.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' NSDoctorsDiagnosisBLL.GetDoctorsDiagnosis: the nurse station sees the diagnoses the doctors
''' recorded for an inpatient (IPDIAGNOSIS of the admission, with the ICD description and the
''' doctor), only those of one doctor when a doctor is given.
''' </summary>
Public Class NSDoctorsDiagnosisBLLTests

    <Fact>
    Public Sub DiagnosesOfTheAdmissionAreListedAllOrOfOneDoctor()
        TestDb.StartPage()
        TestDb.Empty("ipdiagnosis", "ippatientconsult", "ipadmiss", "icdscodes", "doctor", "users", "salutation", "dricd", "schemeicdexclusion", "hospital")
        ' Admission IP0 of the same patient holds diagnosis I10, which must not appear for IP1.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code) VALUES ('IP1', 'P1', 'DR1'), ('IP0', 'P1', 'DR1')")
        ' Consult and diagnosis rows pair up on opn_key and on vsc_slno, which holds the admission
        ' number.
        TestDb.Exec("INSERT INTO ippatientconsult (opn_key, vsc_slno, pt_no, do_code, vsd_date) VALUES (55, 'IP1', 'P1', 'DR1', $1), (56, 'IP1', 'P1', 'DR2', $1), (40, 'IP0', 'P1', 'DR1', $1)", Date.Now)
        TestDb.Exec("INSERT INTO ipdiagnosis (opn_key, vsc_slno, pt_no, do_code, icd_code, icd_version) VALUES (55, 'IP1', 'P1', 'DR1', 'R50.9', '10'), (56, 'IP1', 'P1', 'DR2', 'J18.9', '10'), " &
                    "(40, 'IP0', 'P1', 'DR1', 'I10', '10')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('DR1', 'MEERA NAIR'), ('DR2', 'ANIL KUMAR')")
        ' The ICD descriptions are matched by code and version 10.
        TestDb.Exec("INSERT INTO icdscodes (ic_code, icc_desc, icc_version) VALUES ('R50.9', 'FEVER', '10'), ('J18.9', 'PNEUMONIA, UNSPECIFIED', '10'), ('I10', 'HYPERTENSION', '10')")

        Dim all As DataTable = New NSDoctorsDiagnosisBLL().GetDoctorsDiagnosis("IP1")
        Dim ofOne As DataTable = New NSDoctorsDiagnosisBLL().GetDoctorsDiagnosis("IP1", "DR2")

        ' Order is not checked, so the codes are sorted first.
        Assert.Equal({"J18.9", "R50.9"}, all.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ICD_CODE"))).OrderBy(Function(s) s).ToArray())
        Assert.Equal({"J18.9"}, ofOne.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ICD_CODE"))).ToArray())
        Assert.Equal("PNEUMONIA, UNSPECIFIED", ofOne.Rows(0)("ICD_DESC"))
        ' The stored name ANIL KUMAR comes back in title case with a Dr. prefix.
        Assert.Equal("Dr. Anil Kumar", ofOne.Rows(0)("DoctorName"))
    End Sub

End Class
