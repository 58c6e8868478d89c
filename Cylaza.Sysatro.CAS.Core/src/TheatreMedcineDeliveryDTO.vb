''' <summary>
''' Exposes three auto-implemented properties with no logic; DrdDate defaults to DateTime.MinValue.
''' </summary>
Public Class TheatreMedcineDeliveryDTO


#Region "Fields"

    Public Property UserCode() As String
    Public Property PhCode() As String
    Public Property DrdDate() As DateTime

#End Region

End Class
