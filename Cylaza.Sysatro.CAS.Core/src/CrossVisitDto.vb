''' <summary>
''' Cross-visit record built on DTO and declared NotInheritable, so it cannot be subclassed. Its
''' three independent Boolean flags, saved, edited and removed, are all False by default. Its codes
''' and serial numbers are strings.
''' </summary>
Public NotInheritable Class CrossVisitDto
    Inherits DTO

    Public Property Cross_Visit_Code As String
    Public Property Cross_Visit_Reason As String

    Public Property Cross_Visit_Date As DateTime

    Public Property DoCode As String
    Public Property IpNo As String

    Public Property IsSaved As Boolean
    Public Property IsEdited As Boolean
    Public Property IsRemoved As Boolean
    Public Property Cross_Visit_SlNo As String

    Public Property Patient_No As String
End Class
