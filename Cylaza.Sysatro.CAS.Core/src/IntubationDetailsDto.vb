''' <summary>
''' Extends DTO with string properties that start empty, three Boolean flags that start False, and
''' three public fields. Of those fields, SLNO starts as Nothing rather than empty, and InsertedDate
''' and RemovededDate start at the Date default.
''' </summary>
Public Class IntubationDetailsDto
    Inherits DTO


    Public SLNO As String
    Public Property PatientNo As String = ""
    Public Property PatientName As String = ""
    Public Property IPNO As String = ""
    Public Property VscSlno As String = ""
    Public Property DoCode As String = ""
    Public Property NsCode As String = ""
    Public Property IBCode As String = ""
    Public InsertedDate As Date
    Public Property InsertedBy As String = ""
    Public RemovededDate As Date
    Public Property Remarks As String = ""
    Public Property USCode As String = ""
    Public Property IsEdited As Boolean
    Public Property IsRemoved As Boolean
    Public Property IsSaved As Boolean


End Class
