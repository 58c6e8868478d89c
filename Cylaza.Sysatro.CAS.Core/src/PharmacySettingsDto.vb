''' <summary>
''' Holds pharmacy options for one outlet. PharmacyDirectIssue defaults to "N", PharmacyZeroStock to
''' False and PharmacyCount to zero.
''' </summary>
Public Class PharmacySettingsDto
    Public Property OutletCode As String = ""
    Public Property OutletName As String = "" '	NVARCHAR2(30)
    Public Property PharmacyDirectIssue As String = "N" '	NVARCHAR2(1)
    Public Property PharmacyZeroStock As Boolean = False
    Public Property PharmacyCount As Int32 = 0
End Class
