' Tests for the ward's medication error form logic, run against a test database. Each test first
' resets page state with TestDb.StartPage, then empties only the tables it reads. It seeds rows,
' calls a fresh NSMedicationErrorFormBLL and checks the DataTables that come back. The first test
' runs the whole path: Getslno numbers the report, SaveMedicationError stores it, then
' Getmedicationsearch and getserialno read it back. The second test checks the medicine pick list
' alone.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' NSMedicationErrorFormBLL: the page takes the next report number (Getslno), saves the medication
''' error report (SaveMedicationError mode "S" into MEDICATIONERRFORM) and lists the patient's
''' reports with medicine, dosage and route label (Getmedicationsearch); GetMedication offers the
''' patient's billed and requested medicines, narrowed by a search word.
''' </summary>
Public Class NSMedicationErrorFormBLLTests

    <Fact>
    Public Sub ReportIsNumberedSavedAndListedForThePatient()
        TestDb.StartPage()
        TestDb.Empty("medicationerrform", "meddesc", "dosagemast")
        ' The report numbered 41 belongs to another patient. It sets the highest stored number, so
        ' Getslno is expected to return one more, and it must not appear in P0001's listing.
        TestDb.Exec("INSERT INTO medicationerrform (men_slno, pt_no, ip_no) VALUES (41, 'P0099', 'IP0099')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('M001', 'CEFTRIAXONE 1G')")
        TestDb.Exec("INSERT INTO dosagemast (ds_code, dsc_alias) VALUES ('BD', '1-0-1')")
        Dim form As New NSMedicationErrorFormBLL()
        Dim report As New MedicationErrorFormDto With {
            .MEN_SLNO = form.Getslno(), .PT_NO = "P0001", .IP_NO = "IP0001", .MED_INCIDATE = New Date(2024, 6, 3),
            .IT_CODE = "M001", .MEC_DOSE = "2G", .DS_CODE = "BD", .MEC_ROUTE = "I", .MEC_AEWRONGDOSE = "Y",
            .MEC_OCNEARMISS = "Y", .MEC_DESCRINCIDENT = "DOUBLE DOSE DRAWN", .US_CODE = "ADMN"}

        ' Getslno returns a string one past the highest stored number, so 41 becomes "42", not the
        ' count of reports.
        Assert.Equal("42", report.MEN_SLNO)
        Assert.True(form.SaveMedicationError(report, "S"))

        Dim found As DataTable = form.Getmedicationsearch("P0001")
        Assert.Equal(1, found.Rows.Count)
        ' The number comes back as a Decimal (42D), not as the string the DTO carried, so the
        ' column is read as a numeric database type.
        Assert.Equal(42D, found.Rows(0)("MEN_SLNO"))
        Assert.Equal("CEFTRIAXONE 1G", found.Rows(0)("ITC_DESC"))
        Assert.Equal("1-0-1", found.Rows(0)("DSC_ALIAS"))
        ' The route is stored as the code "I" and returned as the label "Injectable".
        Assert.Equal("Injectable", found.Rows(0)("MEC_ROUTE"))
        Assert.Equal(New Date(2024, 6, 3), found.Rows(0)("MED_INCIDATE"))
        Assert.Equal("DOUBLE DOSE DRAWN", found.Rows(0)("MEC_DESCRINCIDENT"))
        ' getserialno, given the patient and the admission, returns the saved report's number as a
        ' string.
        Assert.Equal("42", form.getserialno("P0001", "IP0001"))
    End Sub

    <Fact>
    Public Sub MedicinePickListKeepsToTheSearchWord()
        TestDb.StartPage()
        TestDb.Empty("meddesc", "pbillmast", "pbilldetl", "patdrgreqmst", "patdrgreqdet")
        ' M001 appears only in the bill, M003 only in the drug request, and M002 in both, so each
        ' source and their overlap are covered.
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('M001', 'CEFTRIAXONE 1G'), ('M002', 'PARACETAMOL 500'), ('M003', 'CEFIXIME 200')")
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, pt_no) VALUES ('B1', 'P0001')")
        TestDb.Exec("INSERT INTO pbilldetl (bmc_slno, it_code) VALUES ('B1', 'M001'), ('B1', 'M002')")
        TestDb.Exec("INSERT INTO patdrgreqmst (dr_slno, pt_no) VALUES ('R1', 'P0001')")
        TestDb.Exec("INSERT INTO patdrgreqdet (dr_slno, it_code) VALUES ('R1', 'M003'), ('R1', 'M002')")

        Dim all As DataTable = New NSMedicationErrorFormBLL().GetMedication("P0001")
        Dim cef As DataTable = New NSMedicationErrorFormBLL().GetMedication("P0001", "cef")

        ' There are four rows, not three. M002 comes once from the bill and once from the request,
        ' so the same medicine from both sources is not merged. The expected order is by name.
        Assert.Equal(4, all.Rows.Count)
        Assert.Equal({"CEFIXIME 200", "CEFTRIAXONE 1G", "PARACETAMOL 500", "PARACETAMOL 500"}, all.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MEDICINE"))).ToArray())
        ' The lowercase word "cef" matches the uppercase names. The rows are sorted before the
        ' comparison, so only which medicines match is checked, not their order.
        Assert.Equal({"CEFIXIME 200", "CEFTRIAXONE 1G"}, cef.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MEDICINE"))).OrderBy(Function(m) m).ToArray())
        ' A search word containing an apostrophe gives an empty table instead of an error.
        Assert.Empty(New NSMedicationErrorFormBLL().GetMedication("P0001", "children's").Rows)
    End Sub

End Class
