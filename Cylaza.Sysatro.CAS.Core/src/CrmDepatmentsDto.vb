''' <summary>
''' Department record with an integer code defaulting to 0, plus description, alias, status, user
''' code, a DateTime and further descriptive text.
''' </summary>
Public Class CrmDepatmentsDto
    Public Property GR_CODE As Integer = 0
    Public Property GRC_DESC As String
    Public Property GRC_ALIAS As String
    Public Property GRC_STATUS As String
    Public Property US_CODE As String
    Public Property GRD_EDDATE As DateTime
    Public Property GRD_DESCINFO As String
End Class
