''' <summary>
''' Wraps a single Integer file number, zero by default. Because the class is NotInheritable, no
''' class can derive from it.
''' </summary>
Public NotInheritable Class PortalAttachmentsDTO
    Inherits DTO
    Private _FileNumber As Integer
    Public Property FileNumber() As Integer
        Get
            Return _FileNumber
        End Get
        Set(ByVal value As Integer)
            _FileNumber = value
        End Set
    End Property
End Class
