Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' SignatureBLL.SaveSignature stores a doctor's signature image with its signing password
''' (SIGNATURE); GetDoctorSignature reads the image back and ValidateUser accepts the doctor with
''' that password only. Saving again replaces the image once the password is confirmed.
''' </summary>
Public Class SignatureBLLTests

    Private ReadOnly FirstImage As Byte() = {137, 80, 78, 71, 13, 10, 26, 10, 0, 255}
    Private ReadOnly SecondImage As Byte() = {71, 73, 70, 56, 57, 97}

    <Fact>
    Public Sub SignatureIsStoredReadBackAndGuardedByItsPassword()
        TestDb.StartPage()
        TestDb.Empty("signature")

        Dim saved = New SignatureBLL().SaveSignature(New SignatureDto With {.DOCODE = "D001", .Signatute = FirstImage, .UserCode = "ADMN", .Password = "sign42"})
        Dim stored As DataTable = New SignatureBLL().GetDoctorSignature("D001")
        Dim doctor As SignatureDto = New SignatureBLL().ValidateUser("D001", "SIGN42")
        Dim refused = Assert.Throws(Of Exception)(Function() New SignatureBLL().ValidateUser("D001", "wrong"))
        Call New SignatureBLL().SaveSignature(New SignatureDto With {.DOCODE = "D001", .Signatute = SecondImage, .UserCode = "ADMN", .Password = "sign42"})

        Assert.True(saved)
        Assert.Equal(FirstImage, DirectCast(stored.Rows(0)("SIG"), Byte()))
        Assert.Equal("D001", doctor.DOCODE)
        Assert.Equal("Invalid Password", refused.Message)
        Assert.Equal(SecondImage, DirectCast(New SignatureBLL().GetDoctorSignature("D001").Rows(0)("SIG"), Byte()))
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM signature").Rows(0)(0))
        Assert.Equal("01", TestDb.Rows("SELECT dsc_mhcode FROM signature").Rows(0)(0))
    End Sub

End Class
