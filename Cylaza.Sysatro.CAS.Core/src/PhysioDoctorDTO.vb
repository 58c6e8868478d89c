''' <summary>
''' Pairs a Docode with a DoName, and neither is initialised here.
''' </summary>
Public Class PhysioDoctorDTO
    Property Docode() As String
    Property DoName() As String


End Class
