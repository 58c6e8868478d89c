''' <summary>
''' Holds RCN_SLNO and five remark strings, all initialized to empty strings so a new instance
''' returns "" rather than Nothing until they are set.
''' </summary>
Public Class ChecklistRemarks : Inherits DTO
    Public Property RCN_SLNO As String = ""
    Public Property RCC_PLAINREMARK As String = ""
    Public Property RCC_IVCONTRASTREMARK As String = ""
    Public Property RCC_RECTALCONTRASTREMARK As String = ""
    Public Property RCC_ORALCONTRASTREMARK As String = ""
    Public Property RCC_MANNITOLREMARK As String = ""
End Class
