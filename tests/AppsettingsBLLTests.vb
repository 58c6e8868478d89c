Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' AppsettingsBLL: the upload pages' allowed file types and limits come from the host's app
''' settings; where the host sets none (as the tests' config does not), the built-in lists apply.
''' </summary>
Public Class AppsettingsBLLTests

    <Fact>
    Public Sub HostWithoutUploadSettingsGetsTheBuiltInFileTypes()
        TestDb.StartPage()
        Dim settings As New AppsettingsBLL()

        Assert.Equal("gif, jpg, jpeg, png, doc, docx, xls, xlsx, pdf", settings.GetDocumentFileTypes())
        Assert.Equal("gif, jpg, jpeg, png", settings.GetImageFileTypes())
        Assert.Equal("mp4,mp3,mov,avi", settings.GetVideoFileTypes())
        Assert.Equal("", settings.GetHouseKeepingOutletCode())
        Assert.False(settings.IsSysatroPACSEnabled())
    End Sub

End Class
