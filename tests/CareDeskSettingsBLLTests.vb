' Saves hospital 01's care desk settings twice through the same DTO, reading them back after each
' save, and checks that only one CAREPARAM row results.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CareDeskSettingsBLL: the care desk settings of a hospital (one CAREPARAM row per hospital) are
''' written by SetCareDeskSettings, added the first time and updated after, and read back by
''' GetCareDeskSettings.
''' </summary>
Public Class CareDeskSettingsBLLTests

    <Fact>
    Public Sub SettingsAreAddedThenUpdatedAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("careparam")
        Dim settings As New CareDeskSettingsDto With {.MultiHospitalCode = "01", .MedHistHead = "Present Illness", .PastMedHistHead = "Past History",
                                                      .PAINSCALE = "N", .ShowOPResult = True, .BlockAssessmentEdit = True}

        Dim added = New CareDeskSettingsBLL().SetCareDeskSettings(settings)
        Dim first = New CareDeskSettingsBLL().GetCareDeskSettings("01")
        settings.PAINSCALE = "F"
        settings.BlockAssessmentEdit = False
        ' ShowSignificantData was left unset before the first save, so it reads back False there.
        settings.ShowSignificantData = True
        Dim updated = New CareDeskSettingsBLL().SetCareDeskSettings(settings)
        Dim second = New CareDeskSettingsBLL().GetCareDeskSettings("01")

        Assert.True(added)
        Assert.Equal("Present Illness", first.MedHistHead)
        Assert.Equal("N", first.PAINSCALE)
        Assert.True(first.ShowOPResult)
        Assert.True(first.BlockAssessmentEdit)
        Assert.False(first.ShowSignificantData)
        Assert.True(updated)
        Assert.Equal("F", second.PAINSCALE)
        Assert.False(second.BlockAssessmentEdit)
        Assert.True(second.ShowSignificantData)
        ' count(*) is 64-bit, so the expected value is 1L; a single row shows the second call
        ' updated rather than inserted.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM careparam WHERE mh_code = '01'").Rows(0)(0))
    End Sub

End Class
