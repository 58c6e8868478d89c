''' <summary>
''' Inheritable DTO subclass whose Strings default to empty; ObserTime starts at Date.MinValue,
''' since Date is a value type.
''' </summary>
Public Class ObservationNotesDto
    Inherits DTO

    Public Property ONNSLNO As String = ""
    Public Property Pt_NO As String = ""
    Public Property VisitNo As String = ""
    Public Property DoCode As String = ""
    Public Property ONCDoCode As String = ""
    Public Property ObservationNotes As String = ""
    Public Property ObserTime As Date

End Class
