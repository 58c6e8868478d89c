''' <summary>
''' Describes one mapping row and also acts as a container: four lists, each created empty when an
''' instance is constructed, hold further instances of this same type.
''' </summary>
Public NotInheritable Class LaundryOutletMappingDTO
    Inherits DTO
    Public Property DpCode As String
    Public Property OuCode As String
    Public Property Type As String
    Public Property Removed As Boolean
    Public Property Saved As Boolean
    Public Property LstDeptDto As New List(Of LaundryOutletMappingDTO)
    Public Property LstNsDto As New List(Of LaundryOutletMappingDTO)
    Public Property LstTheatDto As New List(Of LaundryOutletMappingDTO)
    Public Property LstOtherDto As New List(Of LaundryOutletMappingDTO)

End Class
