''' <summary>
''' Header of a washing request that carries its item lines in ItemList. ItemList has no
''' initializer, so it stays Nothing until it is assigned.
''' </summary>
Public NotInheritable Class LLwashingRequestMasterDto
    Public Property WashingSerial As String
    Public Property DEPTorOUstatus As String
    Public Property DEPTorOUName As String
    Public Property RequestedBy As String
    Public Property MhCode As String
    Public Property RequestDate As DateTime
    Public Property User As String
    Public Property ItemList As List(Of LLwashingRequestDetailDto)
End Class
