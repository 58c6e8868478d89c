' Exercises MedicineBLL's doctor favourites and its medicine searches. Favourites are saved and
' unsaved through SaveFavouriteMedicine, and the test checks both the list built from them and the
' stored DRMEDICINE and DRGENERIC rows. The other tests search names that contain an apostrophe,
' price a medicine that has no strip count, and narrow the catalogue by medicine group.
Imports System.Data
Imports System.Linq
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MedicineBLL: a doctor's favourite medicine is saved (DRMEDICINE with frequency, period, dosage;
''' DRGENERIC for its generic) and the doctor's favourites list shows it with its frequency; an
''' item saved as no longer favourite leaves the list, and the generic with its last item.
''' GetMedicineItems finds a name with an apostrophe.
''' </summary>
Public Class MedicineBLLTests

    ''' <summary>
    ''' Builds the DTO that every save here uses: doctor D001, consult type 'O', frequency 'BD',
    ''' period '5' of type 'D', dosage 2 TAB and remark 'AF'. Only the item and the favourite flag
    ''' change between calls.
    ''' </summary>
    Private Function Favourite(ByVal itCode As String, ByVal isFavourite As Boolean) As MedicineDto
        Return New MedicineDto With {.MedicineCode = itCode, .DoctorCode = "D001", .ConsultType = "O", .FrequencyCode = "BD", .PeriodType = "D", .Period = "5",
            .RemarksCode = "AF", .Remarks = "AFTER FOOD", .Dosage = "2", .UnCode = "TAB", .Favourites = isFavourite}
    End Function

    <Fact>
    Public Sub FavouriteMedicineIsSavedAndListed()
        TestDb.StartPage()
        TestDb.Empty("drmedicine", "drgeneric", "medgencomb", "meddesc", "dosagemast", "medroute", "uom", "medcategory", "doctor", "speciality", "freqdetl")
        TestDb.Exec("INSERT INTO speciality (sp_code, dp_code) VALUES ('01', 'MED')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'MEERA NAIR', '01')")
        TestDb.Exec("INSERT INTO medgencomb (cm_code, cmc_desc, cmc_status) VALUES ('G1', 'PARACETAMOL', 'Y')")
        ' M001 and M002 share generic G1, so the two favourites lead to a single drgeneric row for
        ' it.
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, cm_code, itc_status, itc_medicine, itn_mrp, itc_mrptype, itn_strip, mr_code, un_code_dosage_default) VALUES " &
                    "('M001', 'DOLO 650', 'G1', 'Y', 'Y', 20, 'S', 10, 'OR', 'TAB'), ('M002', 'CALPOL 500', 'G1', 'Y', 'Y', 15, 'S', 10, 'OR', 'TAB')")
        ' The frequency code BD maps to the alias '1-0-1', which is what the list shows.
        TestDb.Exec("INSERT INTO dosagemast (ds_code, dsc_alias, fm_code) VALUES ('BD', '1-0-1', 'F2')")
        TestDb.Exec("INSERT INTO medroute (mr_code, mr_desc) VALUES ('OR', 'ORAL')")
        TestDb.Exec("INSERT INTO uom (un_code, unc_alias) VALUES ('TAB', 'Tab')")

        ' Both items are saved as favourites, then M002 is saved again with Favourites False,
        ' which takes it off the list.
        Assert.True(New MedicineBLL().SaveFavouriteMedicine(New List(Of MedicineDto) From {Favourite("M001", True), Favourite("M002", True)}, False))
        Assert.True(New MedicineBLL().SaveFavouriteMedicine(New List(Of MedicineDto) From {Favourite("M002", False)}, False))
        Dim listed As DataTable = New MedicineBLL().GetMedicineItems("D001", True, "O")

        Assert.Equal({"M001"}, listed.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ITEMCODE"))).ToArray())
        Assert.Equal("1-0-1", listed.Rows(0)("FREQUENCY"))
        Assert.Equal("Y", listed.Rows(0)("FAVOURITES"))
        ' Remark text is title-cased, so 'AFTER FOOD' becomes 'After Food'.
        Assert.Equal("After Food", listed.Rows(0)("REMARKS"))
        Assert.Equal("5", listed.Rows(0)("PERIOD"))
        Assert.Equal("2", CStr(listed.Rows(0)("DOSAGE")))
        Assert.Equal("ORAL", listed.Rows(0)("ROUTE"))
        ' The MRP is per unit: itn_mrp 20 with type 'S' and a strip of 10 gives 20 / 10 = 2.
        Assert.Equal(2D, CDec(listed.Rows(0)("MRP")))
        Dim generic = TestDb.Rows("SELECT cm_code, dp_code FROM drgeneric WHERE do_code = 'D001'")
        Assert.Equal(1, generic.Rows.Count)
        ' The generic row takes the department of the doctor's speciality, 'MED'.
        Assert.Equal("MED", generic.Rows(0)("dp_code"))
        ' us_code is not on the DTO, so 'ADMN' comes from outside the call's arguments.
        Assert.Equal("ADMN", TestDb.Rows("SELECT us_code FROM drmedicine WHERE it_code = 'M001'").Rows(0)(0))
        Assert.True(New MedicineBLL().SaveFavouriteMedicine(New List(Of MedicineDto) From {Favourite("M001", False)}, False))
        ' Removing M001, the last favourite of generic G1, deletes the drgeneric row as well.
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM drgeneric").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub MedicineNamedWithAnApostropheIsFound()
        TestDb.StartPage()
        TestDb.Empty("medgencomb", "meddesc", "medroute", "uom", "medcategory")
        TestDb.Exec("INSERT INTO medgencomb (cm_code, cmc_desc, cmc_status) VALUES ('G2', 'ORAL REHYDRATION SALTS', 'Y')")
        ' The name is stored as DR REDDY'S ORS; the doubled quote only escapes it within the SQL
        ' literal.
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, cm_code, itc_status, itc_medicine) VALUES ('M010', 'DR REDDY''S ORS', 'G2', 'Y', 'Y'), ('M011', 'ELECTRAL ORS', 'G2', 'Y', 'Y')")

        ' The filter contains a single quote, and both search methods must match it to M010 only.
        Dim found As DataTable = New MedicineBLL().GetMedicineItems(sFilter:="REDDY'S")

        Assert.Equal({"M010"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ITEMCODE"))).ToArray())
        Dim inDept As DataTable = New MedicineBLL().GetMedicineItemsDept(bFavourites:=False, sFilter:="REDDY'S")
        Assert.Equal({"M010"}, inDept.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ITEMCODE"))).ToArray())
    End Sub

    <Fact>
    Public Sub MedicineWithoutAStripCountIsPricedAtItsMrp()
        TestDb.StartPage()
        TestDb.Empty("drmedicine", "medgencomb", "meddesc", "dosagemast", "medroute", "uom", "medcategory", "commonmedicinemast", "commonmedicinedetl")
        TestDb.Exec("INSERT INTO medgencomb (cm_code, cmc_desc, cmc_status) VALUES ('G1', 'PARACETAMOL', 'Y'), ('G3', 'CETIRIZINE', 'Y')")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_alias) VALUES ('TB', 'TABLET')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, cm_code, itc_status, itc_medicine, itn_mrp, itc_mrptype, mc_code) VALUES " &
                    "('M001', 'DOLO 650', 'G1', 'Y', 'Y', 20, 'S', 'TB'), ('M003', 'CETZINE 10', 'G3', 'Y', 'Y', 12, 'S', 'TB')")
        ' M001 is a favourite of D001 with no itn_strip set, and M003 comes into the list through
        ' the common-medicine rows.
        TestDb.Exec("INSERT INTO drmedicine (do_code, it_code, consult_type) VALUES ('D001', 'M001', 'O')")
        TestDb.Exec("INSERT INTO commonmedicinemast (co_code, cmn_sortorder) VALUES ('C1', 1)")
        TestDb.Exec("INSERT INTO commonmedicinedetl (co_code, it_code, con_cmcode, con_sortorder) VALUES ('C1', 'M003', 'G3', 1)")

        Dim listed As DataTable = New MedicineBLL().GetMedicineWithSortOrder("D001", True, "O")

        Dim mrp = listed.Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r("ITEMCODE")), Function(r) r("MRP"))
        ' Without a strip count the MRP is not divided, so 20 and 12 come back as stored.
        Assert.Equal(20D, CDec(mrp("M001")))
        Assert.Equal(12D, CDec(mrp("M003")))
    End Sub

    <Fact>
    Public Sub CatalogueWithoutADoctorIsNarrowedToTheMedicineGroup()
        TestDb.StartPage()
        TestDb.Empty("medgencomb", "meddesc", "medroute", "uom", "medcategory")
        TestDb.Exec("INSERT INTO medgencomb (cm_code, cmc_desc, cmc_status) VALUES ('G1', 'PARACETAMOL', 'Y')")
        ' The two items differ only in their mg_code, TABS and SYRP.
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, cm_code, itc_status, itc_medicine, mg_code) VALUES ('M001', 'DOLO 650', 'G1', 'Y', 'Y', 'TABS'), ('M002', 'CALPOL SYRUP', 'G1', 'Y', 'Y', 'SYRP')")

        ' With no doctor and favourites off, MedGroupCode alone narrows the catalogue to the
        ' syrup.
        Dim syrups As DataTable = New MedicineBLL().GetMedicineItemsDept(bFavourites:=False, MedGroupCode:="SYRP")

        Assert.Equal({"M002"}, syrups.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ITEMCODE"))).ToArray())
    End Sub

End Class
