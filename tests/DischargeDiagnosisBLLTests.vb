' Tests discharge diagnosis saving against one admission in 'ADM' status, with seeded hospital ICD
' version '10', doctors and ICD code descriptions. The first test saves two coded diagnoses with
' free-text other diagnosis and a senior resident, then checks LoadDiagnosis, GetDischargeSummary
' and the admission status. The second uses the longer SaveEditDischargeDiagnosis overload with a
' complaint text. It adds a second doctor's complaint by SQL and checks that LoadDiagnosis returns
' a complaint with the diagnosis.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DischargeDiagnosisBLL.SaveEditDischargeDiagnosis writes an admission's discharge summary
''' (DISCHARGESUMMARY, next DS_SLNO) with its coded diagnoses (DISCHARGE_DIAGNOSIS) and moves the
''' admission from 'ADM' to 'DSP'; LoadDiagnosis and GetDischargeSummary read them back. An insurance
''' save also keeps the doctor's complaint (PATIENTCOMPLAINTS), which LoadDiagnosis shows with the diagnoses.
''' </summary>
Public Class DischargeDiagnosisBLLTests

    <Fact>
    Public Sub DischargeDiagnosesAreSavedAndReadBack()
        TestDb.StartPage()
        ' poamaster, hospital and schemeicdexclusion are emptied as well, so only the rows seeded
        ' below exist in them.
        TestDb.Empty("dischargesummary", "discharge_diagnosis", "ipadmiss", "icdscodes", "doctor", "poamaster", "hospital", "schemeicdexclusion")
        ' The hospital's ICD version '10' matches the version on the seeded codes and on each
        ' diagnosis DTO.
        TestDb.Exec("INSERT INTO hospital (hoc_name, hoc_icd_version) VALUES ('GENERAL HOSPITAL', '10')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, ipd_date, ipc_curstatus) VALUES ('IP001', 'P001', 'D001', $1, 'ADM')", New Date(2024, 3, 1, 9, 30, 0))
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR'), ('D007', 'SANJAY P')")
        TestDb.Exec("INSERT INTO icdscodes (ic_code, icc_version, icc_desc) VALUES ('I21', '10', 'ACUTE MYOCARDIAL INFARCTION'), ('E11', '10', 'TYPE 2 DIABETES MELLITUS')")

        ' The discharge time on the DTO is later read back from dischargesummary with its hour and
        ' minutes intact.
        Dim summary = New DischargeDiagnosisMastDto With {.IPNO = "IP001", .PT_NO = "P001", .DO_CODE = "D001", .US_CODE = "ADMN", .SeniorResidentCode = "D007",
            .IPD_date = New Date(2024, 3, 1, 9, 30, 0), .IPD_disc = New Date(2024, 3, 6, 14, 5, 0), .OtherDiagnosis = "POST PCI", .YearAge = 58,
            .DischargeDiagList = New List(Of DischargeDiagnosisDto) From {
                New DischargeDiagnosisDto With {.IPNO = "IP001", .PT_NO = "P001", .DO_CODE = "D001", .US_CODE = "ADMN", .ICD_CODE = "I21", .ICD_Version = "10", .type = 1, .level = "1"},
                New DischargeDiagnosisDto With {.IPNO = "IP001", .PT_NO = "P001", .DO_CODE = "D001", .US_CODE = "ADMN", .ICD_CODE = "E11", .ICD_Version = "10", .type = 1, .level = "2"}}}
        Assert.True(New DischargeDiagnosisBLL().SaveEditDischargeDiagnosis(summary))

        Dim diagnoses As DataTable = New DischargeDiagnosisBLL().LoadDiagnosis("IP001", "", "P001")
        ' The codes are sorted before comparing, so the test does not depend on the order
        ' LoadDiagnosis returns them in.
        Assert.Equal({"E11", "I21"}, diagnoses.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ICD_CODE"))).OrderBy(Function(c) c).ToArray())
        Dim primary = diagnoses.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("ICD_CODE")) = "I21")
        Assert.Equal("ACUTE MYOCARDIAL INFARCTION", primary("ICD_DESC"))
        ' The level passed as the text "1" comes back as the decimal 1.
        Assert.Equal(1D, primary("ICD_LEVEL"))
        ' With dischargesummary emptied, this first summary gets DS_SLNO 1.
        Assert.Equal(1D, primary("DS_SLNO"))
        Assert.Equal("ANIL KUMAR", primary("DoctorName"))
        Assert.Equal("N", primary("IcdExcluded"))
        Dim saved As DataTable = New DischargeDiagnosisBLL().GetDischargeSummary("IP001")
        Assert.Equal(1, saved.Rows.Count)
        Assert.Equal("POST PCI", saved.Rows(0)("DSC_DIAGNOSIS"))
        ' GetDischargeSummary names the senior resident D007 here, while LoadDiagnosis above named
        ' the treating doctor D001.
        Assert.Equal("SANJAY P", saved.Rows(0)("DOC_NAME"))
        ' The save moves the admission from 'ADM' to 'DSP'.
        Assert.Equal("DSP", TestDb.Rows("SELECT ipc_curstatus FROM ipadmiss WHERE ip_no = 'IP001'").Rows(0)(0))
        Assert.Equal(New Date(2024, 3, 6, 14, 5, 0), TestDb.Rows("SELECT ipd_disc FROM dischargesummary").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub InsuranceComplaintsAreSavedAndLoadedWithTheDiagnoses()
        TestDb.StartPage()
        TestDb.Empty("dischargesummary", "discharge_diagnosis", "ipadmiss", "icdscodes", "doctor", "poamaster", "hospital", "schemeicdexclusion", "diagnolinkstatus", "patientcomplaints")
        TestDb.Exec("INSERT INTO hospital (hoc_name, hoc_icd_version) VALUES ('GENERAL HOSPITAL', '10')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, ipd_date, ipc_curstatus) VALUES ('IP001', 'P001', 'D001', $1, 'ADM')", New Date(2024, 3, 1, 9, 30, 0))
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO icdscodes (ic_code, icc_version, icc_desc) VALUES ('I21', '10', 'ACUTE MYOCARDIAL INFARCTION')")

        Dim summary = New DischargeDiagnosisMastDto With {.IPNO = "IP001", .PT_NO = "P001", .DO_CODE = "D001", .US_CODE = "ADMN",
            .IPD_date = New Date(2024, 3, 1, 9, 30, 0), .IPD_disc = New Date(2024, 3, 6, 14, 5, 0), .YearAge = 58,
            .DischargeDiagList = New List(Of DischargeDiagnosisDto) From {
                New DischargeDiagnosisDto With {.IPNO = "IP001", .PT_NO = "P001", .DO_CODE = "D001", .US_CODE = "ADMN", .ICD_CODE = "I21", .ICD_Version = "10", .type = 1, .level = "1"}}}
        ' With the complaint text 'CHEST PAIN' passed, the save also writes a patientcomplaints
        ' row under doctor D001, which gets serial 1.
        Assert.True(New DischargeDiagnosisBLL().SaveEditDischargeDiagnosis(summary, "", "INS", "M01", "InsuranceDL", "CHEST PAIN", 1))
        ' A second doctor's complaint on the same admission.
        TestDb.Exec("INSERT INTO patientcomplaints (pcn_slno, pt_no, vsc_slno, do_code, pcc_ptype, pcc_complaints) VALUES (2, 'P001', 'IP001', 'D007', 'IP', 'FEVER')")
        ' LoadDiagnosis gets 'InsuranceDL' here, where the first test passed an empty string; with
        ' it, the row carries a Complaints column.
        Dim diagnoses As DataTable = New DischargeDiagnosisBLL().LoadDiagnosis("IP001", "InsuranceDL", "P001")

        Dim saved = TestDb.Rows("SELECT pcn_slno, do_code, pcc_complaints FROM patientcomplaints WHERE do_code = 'D001'").Rows(0)
        Assert.Equal(1D, saved("pcn_slno"))
        Assert.Equal("CHEST PAIN", saved("pcc_complaints"))
        Assert.Equal("I21", diagnoses.Rows.Cast(Of DataRow).Single()("ICD_CODE"))
        ' The admission now has two complaints, and either may be joined to the single diagnosis
        ' row, so both texts are accepted.
        Assert.Contains(CStr(diagnoses.Rows(0)("Complaints")), {"CHEST PAIN", "FEVER"})
    End Sub

End Class
