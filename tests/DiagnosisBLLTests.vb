' Runs DiagnosisBLL against the test database. PutVisit empties the tables and seeds one visit of
' P001 with D001, a user and two ICD-10 codes, while Coded and Consult build fresh DTOs. Each test
' calls Save one or more times and reads back with LoadDiagnosis or SQL. The claim-reviewer tests
' pass the extra Save arguments and the "InsuranceDL" mode, so complaints are saved and read
' together with the codes.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DiagnosisBLL.Save codes the diagnoses of an out-patient visit (OPDIAGNOSIS) under the visit's
''' consultation, opening it (OPPATIENTCONSULT) when there is none; a later save replaces the
''' visit's codes. LoadDiagnosis reads them back with their ICD names and the doctor.
''' </summary>
Public Class DiagnosisBLLTests

    ''' <summary>
    ''' Shared by the visit rows and every consult DTO, and carries a 10:00 time.
    ''' </summary>
    Private ReadOnly Visited As New Date(2024, 3, 5, 10, 0, 0)

    Private Sub PutVisit()
        ' schemeicdexclusion is emptied and not seeded, so no code is excluded.
        TestDb.Empty("visitmast", "visitdetl", "visitreqmast", "oppatientconsult", "opdiagnosis", "icdscodes", "doctor", "salutation", "users",
                     "dricd", "poamaster", "schemeicdexclusion", "hospital")
        TestDb.Exec("INSERT INTO hospital (hoc_name, hoc_centralhospital) VALUES ('GENERAL HOSPITAL', 'N')")
        TestDb.Exec("INSERT INTO visitmast (vs_no, vsc_slno, pt_no, vsd_date) VALUES ('12', 'V001', 'P001', $1)", Visited)
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, vsd_date, mh_code) VALUES ('V001', 'P001', 'D001', $1, '01')", Visited)
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        ' Two codes whose descriptions the read joins onto the saved rows.
        TestDb.Exec("INSERT INTO icdscodes (ic_code, icc_version, icc_desc) VALUES ('J06.9', '10', 'ACUTE UPPER RESPIRATORY INFECTION'), ('R50.9', '10', 'FEVER, UNSPECIFIED')")
    End Sub

    ''' <summary>
    ''' Builds an ICD-10 code at the given level for user ADMN and hospital code 01.
    ''' </summary>
    Private Function Coded(ByVal code As String, ByVal level As Integer) As DiagnosisDto
        Return New DiagnosisDto With {.ICD_Code = code, .ICD_Version = "10", .Type = 1, .Level = level, .UserCode = "ADMN", .MultiHospitalCode = "01"}
    End Function

    ''' <summary>
    ''' OtherDiagnosis is the free text that is later checked in the consultation's opc_diagn.
    ''' </summary>
    Private Function Consult() As OpConsultDto
        Return New OpConsultDto With {.VisitSlNo = "V001", .PatientNo = "P001", .DoctorCode = "D001", .VisitDate = Visited, .OtherDiagnosis = "VIRAL FEVER"}
    End Function

    <Fact>
    Public Sub DiagnosesOfAVisitAreSavedAndReadBack()
        TestDb.StartPage()
        PutVisit()

        Assert.True(New DiagnosisBLL().Save(New List(Of DiagnosisDto) From {Coded("J06.9", 1), Coded("R50.9", 2)}, Consult()))
        Dim found As DataTable = New DiagnosisBLL().LoadDiagnosis("P001", 1, "D001")

        ' The codes are sorted before comparing, so read order is not part of the check.
        Assert.Equal({"J06.9", "R50.9"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ICD_CODE"))).OrderBy(Function(c) c).ToArray())
        Dim primary = found.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("ICD_CODE")) = "J06.9")
        Assert.Equal("ACUTE UPPER RESPIRATORY INFECTION", primary("ICD_DESC"))
        ' Level comes back as Decimal.
        Assert.Equal(1D, primary("ICD_LEVEL"))
        ' The doctor name is expected with a "Dr." prefix and in title case, from the stored ANIL
        ' KUMAR.
        Assert.Equal("Dr. Anil Kumar", primary("DoctorName"))
        ' The user name ADMIN likewise comes back as Admin.
        Assert.Equal("Admin", primary("UserName"))
        ' "N" because no exclusion row exists.
        Assert.Equal("N", primary("IcdExcluded"))
        ' Consultation key 1 is the one Save opened.
        Assert.Equal("VIRAL FEVER", TestDb.Rows("SELECT opc_diagn FROM oppatientconsult WHERE opn_key = 1").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub SavingAgainReplacesTheVisitsCodes()
        TestDb.StartPage()
        PutVisit()
        Assert.True(New DiagnosisBLL().Save(New List(Of DiagnosisDto) From {Coded("J06.9", 1), Coded("R50.9", 2)}, Consult()))

        Assert.True(New DiagnosisBLL().Save(New List(Of DiagnosisDto) From {Coded("R50.9", 1)}, Consult()))

        Dim found As DataTable = New DiagnosisBLL().LoadDiagnosis("P001", 1, "D001")
        ' Only one code remains: the second save dropped J06.9 and kept R50.9 at level 1.
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("R50.9", found.Rows(0)("ICD_CODE"))
        ' Saving again reuses the consultation instead of opening a second one.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM oppatientconsult").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub SavingAgainStoresTheEditedOtherDiagnosis()
        TestDb.StartPage()
        PutVisit()
        Assert.True(New DiagnosisBLL().Save(New List(Of DiagnosisDto) From {Coded("J06.9", 1)}, Consult()))
        ' Consult returns a new DTO, so the edit touches only this copy.
        Dim edited As OpConsultDto = Consult()
        edited.OtherDiagnosis = "DENGUE FEVER"

        Assert.True(New DiagnosisBLL().Save(New List(Of DiagnosisDto) From {Coded("J06.9", 1)}, edited))

        ' The second save overwrites opc_diagn with the edited text.
        Assert.Equal("DENGUE FEVER", TestDb.Rows("SELECT opc_diagn FROM oppatientconsult WHERE opn_key = 1").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub TheClaimReviewerSavesTheComplaintWithTheDiagnoses()
        TestDb.StartPage()
        PutVisit()
        ' The status and complaint tables are emptied for the reviewer path.
        TestDb.Empty("diagnolinkstatus", "patientcomplaints")

        ' After the consult come an empty string, OPC, OC001, the InsuranceDL mode, the complaint
        ' text and 1.
        Assert.True(New DiagnosisBLL().Save(New List(Of DiagnosisDto) From {Coded("J06.9", 1)}, Consult(), "", "OPC", "OC001", "InsuranceDL", "COUGH FOR 3 DAYS", 1))

        Dim found As DataTable = New DiagnosisBLL().LoadDiagnosis("P001", 1, "D001", "InsuranceDL")
        ' In the same mode, the complaint comes back on the diagnosis row.
        Assert.Equal("COUGH FOR 3 DAYS", found.Rows(0)("Complaints"))
    End Sub

    <Fact>
    Public Sub TheClaimReviewerReadsTheDiagnosesOfAVisitWhereTwoDoctorsGaveComplaints()
        TestDb.StartPage()
        PutVisit()
        TestDb.Empty("diagnolinkstatus", "patientcomplaints")
        ' Adds a second doctor line to the same visit.
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, vsd_date, mh_code) VALUES ('V001', 'P001', 'D002', $1, '01')", Visited)
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D002', 'MEERA NAIR')")
        Dim second As OpConsultDto = Consult()
        second.DoctorCode = "D002"
        ' D001 and D002 each save one code and one complaint under their own consult DTO.
        Assert.True(New DiagnosisBLL().Save(New List(Of DiagnosisDto) From {Coded("J06.9", 1)}, Consult(), "", "OPC", "OC001", "InsuranceDL", "COUGH FOR 3 DAYS", 1))
        Assert.True(New DiagnosisBLL().Save(New List(Of DiagnosisDto) From {Coded("R50.9", 1)}, second, "", "OPC", "OC002", "InsuranceDL", "FEVER SINCE MORNING", 1))

        Dim found As DataTable = New DiagnosisBLL().LoadDiagnosis("P001", 1, "D001", "InsuranceDL")

        ' Reading for D001 returns only that doctor's code.
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("J06.9", found.Rows(0)("ICD_CODE"))
        ' Either complaint text is accepted, so which doctor's complaint appears is left open.
        Assert.Contains(CStr(found.Rows(0)("Complaints")), {"COUGH FOR 3 DAYS", "FEVER SINCE MORNING"})
    End Sub

End Class
