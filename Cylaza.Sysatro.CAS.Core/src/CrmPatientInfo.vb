''' <summary>
''' Patient details built on DTO. Every field, including date of birth, age and mobile, is held as a
''' String.
''' </summary>
Public Class CrmPatientInfo
    Inherits DTO

    Public Property PtId As String
    Public Property PtName As String
    Public Property PtGender As String
    Public Property PtDob As String
    Public Property PtAge As String
    Public Property PtAddress As String
    Public Property PtMobile As String

End Class
