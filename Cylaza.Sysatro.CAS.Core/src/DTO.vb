''' <summary>
''' Base class giving derived objects UserCode and MultiHospitalCode, both Nothing until set.
''' </summary>
Public Class DTO
    Property UserCode As String
    Property MultiHospitalCode As String
End Class
