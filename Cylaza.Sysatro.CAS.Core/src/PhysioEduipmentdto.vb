''' <summary>
''' Pairs an Eqcode with an EqName, and neither is initialised here.
''' </summary>
Public Class PhysioEduipmentdto
    Property Eqcode() As String
    Property EqName() As String

End Class
