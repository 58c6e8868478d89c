''' <summary>
''' Wraps a list of OutSideTestDetailsDto rows, each with four code strings that default to empty
''' and a Decimal Schemerate that starts at 0. The list itself is Nothing until assigned.
''' </summary>
Public NotInheritable Class OutSideTestDto
    Private _itemlist As List(Of OutSideTestDetailsDto)
    Property itemlist() As List(Of OutSideTestDetailsDto)
        Get
            Return _itemlist
        End Get
        Set(ByVal value As List(Of OutSideTestDetailsDto))
            _itemlist = value
        End Set
    End Property
End Class

Public NotInheritable Class OutSideTestDetailsDto
    Public PDCode As String = ""
    Public SubPDCode As String = ""
    Public BMCSlno As String = ""
    Public LBCode As String = ""
    Public Schemerate As Decimal = 0
End Class
