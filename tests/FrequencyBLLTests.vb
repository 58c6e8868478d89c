' Seeds the dosage master, one sub-detail row and one existing favourite, saves three frequency
' choices for doctor D001, then reads the favourites and the full list back through GetFrequencies
' and checks the stored DRDOSAGE row directly. Each BLL call uses its own new instance, so only
' the database carries state from the save to the reads.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' FrequencyBLL: a doctor's favourite dosage frequencies. SaveFrequencyFavourites replaces the
''' doctor's DRDOSAGE row of each frequency (adding it with its rank when ticked, leaving it out when
''' not); GetFrequencies lists the active frequencies, only the favourites when asked, by rank.
''' </summary>
Public Class FrequencyBLLTests

    <Fact>
    Public Sub FavouriteFrequenciesAreSavedAndListedByRank()
        TestDb.StartPage()
        TestDb.Empty("dosagemast", "drdosage", "freqdetl", "freqsubdetl")
        ' Code 6 is inactive (status N) and is expected in neither list; of the frequency codes
        ' only F2 gets a FREQSUBDETL row below, and the test expects Y for its twice-daily row and
        ' N for the once-daily one.
        TestDb.Exec("INSERT INTO dosagemast (ds_code, fm_code, dsc_desc, dsc_alias, qty, dsc_status) VALUES " &
                    "('3', 'F2', 'TWICE DAILY', '1-0-1', 2, 'Y'), ('4', 'F1', 'ONCE DAILY', '1-0-0', 1, 'Y'), ('5', 'F3', 'THRICE DAILY', '1-1-1', 3, 'Y'), ('6', 'F1', 'OLD', '0-0-1', 1, 'N')")
        TestDb.Exec("INSERT INTO freqsubdetl (fm_code) VALUES ('F2')")
        ' Frequency 5 starts as a favourite, so the unticked DTO for it must take it out of the
        ' favourites.
        TestDb.Exec("INSERT INTO drdosage (do_code, ds_code, consult_type, dr_rank, ddc_mhcode) VALUES ('D001', '5', 'O', 1, '01')")

        Dim saved = New FrequencyBLL().SaveFrequencyFavourites(New List(Of FrequencyDTO) From {
            New FrequencyDTO With {.DoCode = "D001", .dscode = 3, .ConsultType = "O", .DrRank = 2, .Favourites = True},
            New FrequencyDTO With {.DoCode = "D001", .dscode = 4, .ConsultType = "O", .DrRank = 1, .Favourites = True},
            New FrequencyDTO With {.DoCode = "D001", .dscode = 5, .ConsultType = "O", .Favourites = False}})
        Dim favourites As DataTable = New FrequencyBLL().GetFrequencies("D001")
        Dim all As DataTable = New FrequencyBLL().GetFrequencies("D001", False)

        Assert.True(saved)
        ' Rank 1 (1-0-0) comes before rank 2 (1-0-1), and 1-1-1 is gone because its DTO was not
        ' ticked.
        Assert.Equal({"1-0-0", "1-0-1"}, favourites.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DSC_ALIAS"))).ToArray())
        Assert.Equal("Y", favourites.Rows(1)("DOSAGECOUNT"))
        Assert.Equal("N", favourites.Rows(0)("DOSAGECOUNT"))
        Assert.Equal({"1-1-1", "1-0-0", "1-0-1"}, all.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DSC_ALIAS"))).ToArray())
        Assert.Equal("N", all.Rows(0)("FAVOURITE"))
        ' None of the DTOs sets a user, yet the saved row is expected to carry ADMN; rank 2 comes
        ' from the DTO of frequency 3.
        Dim row = TestDb.Rows("SELECT dr_rank, ddc_mhcode, us_code FROM drdosage WHERE ds_code = '3'").Rows(0)
        Assert.Equal(2D, CDec(row("dr_rank")))
        Assert.Equal("ADMN", row("us_code"))
    End Sub

End Class
