''' <summary>
''' Groups result header fields with a list of PhysiotherapyDto rows, and that list starts empty,
''' not Nothing.
''' </summary>
Public Class PhysioResultDTO
    Property PhysioCode() As Integer
    Property PhyCnt() As Integer
    Property OPIP() As String
    Property ResultDate() As Date
    Property IPNo() As String
    Property VisitNo() As String

    Property lstPhysioresult() As List(Of PhysiotherapyDto) = New List(Of PhysiotherapyDto)
End Class
