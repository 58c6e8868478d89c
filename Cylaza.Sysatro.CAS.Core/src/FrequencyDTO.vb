''' <summary>
''' Holds lookup criteria as plain properties with no behaviour.
''' </summary>
Public Class FrequencyDTO

    Public Property dscode() As Integer
    Public Property ConsultType() As String
    ''' <summary>
    ''' Assigning Nothing to an Integer gives 0.
    ''' </summary>
    Public Property DrRank() As Integer = Nothing
    Public Property DoCode() As String
    Public Property SP_code() As String
    Public Property DP_code() As String
    Public Property Favourites() As Boolean
End Class
