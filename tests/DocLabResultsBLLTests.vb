' Tests DocLabResultsBLL by seeding three active lab procedures for hospital 01 and one existing
' favourite, then saving a mixed list of marks. The test reads the result back through
' LoadProcedureForFavourite, once as the favourite list and once as the full list with a FAVOURITE
' flag. A direct query checks the stored user code.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DocLabResultsBLL: a doctor marks lab tests as favourites (DRLABRESULT); the favourite list shows
''' the active lab tests of the hospital that the doctor marked, and a cleared mark is removed.
''' </summary>
Public Class DocLabResultsBLLTests

    <Fact>
    Public Sub SavedFavouritesAreListedAndClearedOnesRemoved()
        TestDb.StartPage()
        TestDb.Empty("prodescription", "prodescription_multi", "drlabresult")
        ' All three procedures are active lab tests, so only the favourite marks decide what the
        ' favourite list shows.
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pdc_status, pdc_reqinbillscrn, clinicalproccode, pdc_reptype) VALUES " &
                    "('L01', 'SERUM CREATININE', 'Y', 'Y', 'LAB', 'N'), ('L02', 'BLOOD SUGAR', 'Y', 'Y', 'LAB', 'N'), ('L03', 'LIPID PROFILE', 'Y', 'Y', 'LAB', 'N')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('L01', '01'), ('L02', '01'), ('L03', '01')")
        ' L03 is already a favourite with order 9. The save below clears it, so it must disappear
        ' from the favourite list.
        TestDb.Exec("INSERT INTO drlabresult (do_code, pd_code, mh_code, dln_order) VALUES ('D001', 'L03', '01', 9)")

        ' L02 gets order 1 and L01 gets order 2. The favourite list must therefore show BLOOD
        ' SUGAR before SERUM CREATININE.
        Dim saved = New DocLabResultsBLL().SaveFavourite(New List(Of DocLabResultsDto) From {
            New DocLabResultsDto With {.DocCode = "D001", .ProcCode = "L01", .Favourite = True, .SortOrder = 2},
            New DocLabResultsDto With {.DocCode = "D001", .ProcCode = "L02", .Favourite = True, .SortOrder = 1},
            New DocLabResultsDto With {.DocCode = "D001", .ProcCode = "L03", .Favourite = False}})
        Dim favourites As DataTable = New DocLabResultsBLL().LoadProcedureForFavourite("D001")
        ' Passing "" and False lists every procedure, not only the favourites.
        Dim all As DataTable = New DocLabResultsBLL().LoadProcedureForFavourite("D001", "", False)

        Assert.True(saved)
        Assert.Equal(2, favourites.Rows.Count)
        Assert.Equal("BLOOD SUGAR", favourites.Rows(0)("PDC_DESC"))
        Assert.Equal(1D, favourites.Rows(0)("DLN_ORDER"))
        Assert.Equal("SERUM CREATININE", favourites.Rows(1)("PDC_DESC"))
        ' All three tests show, and row 1 reads "N". The cleared L03 is the only test whose mark
        ' is off after the save.
        Assert.Equal(3, all.Rows.Count)
        Assert.Equal("N", all.Rows(1)("FAVOURITE"))
        ' The DTOs set no user code, yet the row holds ADMN, so the BLL writes the user code
        ' itself.
        Assert.Equal("ADMN", TestDb.Rows("SELECT us_code FROM drlabresult WHERE pd_code = 'L01'").Rows(0)(0))
    End Sub

End Class
