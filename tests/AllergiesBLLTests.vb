' Checks that allergies seeded straight into PATIENTALLERGIES come back through AllergiesBLL and
' PharmacyBLL as DataTables with the expected columns. Each test calls TestDb.StartPage, reseeds
' the table through PutAllergies, then reads one patient. Patient P2's row is there so that a
' missing patient filter would show up.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' AllergiesBLL.RetrieveAsDt: a patient's allergies from PATIENTALLERGIES, drug allergies by
''' medicine name by default, other types with "X", cut to nRows after sorting; the pharmacy
''' (PharmacyBLL.GetAllergeticMedicineDetails) sees the same allergies.
''' </summary>
Public Class AllergiesBLLTests

    ''' <summary>
    ''' P1 gets two drug allergies (type D, with generic and medicine names), one food allergy (F)
    ''' and one of type S, both held only in otherallergy; P2's ibuprofen row must never show for
    ''' P1.
    ''' </summary>
    Private Sub PutAllergies()
        TestDb.Empty("patientallergies")
        TestDb.Exec("INSERT INTO patientallergies (pt_no, cm_code, gen_desc, meddesc, allergytype, otherallergy, us_code) VALUES " &
                    "('P1', 'G1', 'PARACETAMOL', 'DOLO 650', 'D', NULL, 'ADMN'), ('P1', 'G2', 'ACETYLSALICYLIC ACID', 'ASPIRIN', 'D', NULL, 'ADMN'), " &
                    "('P1', NULL, NULL, NULL, 'F', 'PEANUTS', 'ADMN'), ('P1', NULL, NULL, NULL, 'S', 'POLLEN', 'ADMN'), ('P2', 'G3', 'IBUPROFEN', 'BRUFEN', 'D', NULL, 'ADMN')")
    End Sub

    <Fact>
    Public Sub ListsThePatientsDrugAllergiesByMedicine()
        TestDb.StartPage()
        PutAllergies()

        Dim allergies As DataTable = New AllergiesBLL().RetrieveAsDt("P1")

        ' ASPIRIN comes before DOLO 650 although it was inserted second, so the rows are sorted by
        ' medicine name. Only the two D rows appear, so the default type leaves out F and S.
        Assert.Equal({"ASPIRIN", "DOLO 650"}, allergies.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MedicineItem"))).ToArray())
        Assert.Equal("ACETYLSALICYLIC ACID", allergies.Rows(0)("GenericName"))
        Assert.Equal("Drug Allergies", allergies.Rows(0)("ALGYTYPE"))
        ' The seed sets no external-medicine column, so the expected "N" is produced by the
        ' retrieval itself.
        Assert.Equal("N", allergies.Rows(0)("ExternalMedicine"))
    End Sub

    <Fact>
    Public Sub OtherTypesAreCutToTheRowCountAfterSorting()
        TestDb.StartPage()
        PutAllergies()

        ' The non-drug rows are PEANUTS (F) and POLLEN (S). After sorting, the food row comes
        ' first, so cutting to one row keeps only PEANUTS.
        Dim allergies As DataTable = New AllergiesBLL().RetrieveAsDt("P1", 1, "X")

        Assert.Equal(1, allergies.Rows.Count)
        Assert.Equal("Food Allergies", allergies.Rows(0)("ALGYTYPE"))
        Assert.Equal("PEANUTS", allergies.Rows(0)("OtherAllergy"))
    End Sub

    <Fact>
    Public Sub ThePharmacySeesThePatientsAllergies()
        TestDb.StartPage()
        PutAllergies()

        Dim shown As DataTable = New PharmacyBLL().GetAllergeticMedicineDetails("P1")

        ' All four of P1's rows are expected and none of P2's. MEDDESC is null on the non-drug
        ' rows and OTHERALLERGY is null on the drug rows, so the two filters below split them. Row
        ' order is not asserted, which is why each list is sorted first.
        Assert.Equal(4, shown.Rows.Count)
        Assert.Equal({"ASPIRIN", "DOLO 650"}, shown.Rows.Cast(Of DataRow).Where(Function(r) Not IsDBNull(r("MEDDESC"))).Select(Function(r) CStr(r("MEDDESC"))).OrderBy(Function(m) m).ToArray())
        Assert.Equal({"PEANUTS", "POLLEN"}, shown.Rows.Cast(Of DataRow).Where(Function(r) Not IsDBNull(r("OTHERALLERGY"))).Select(Function(r) CStr(r("OTHERALLERGY"))).OrderBy(Function(m) m).ToArray())
    End Sub

End Class
