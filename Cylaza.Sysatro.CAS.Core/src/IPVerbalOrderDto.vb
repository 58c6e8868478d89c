' Sealed DTO subclass that holds one verbal order record with its call details, instructions and
' approval fields.
Imports Cylaza.Sysatro.CAS.Infrastructure

Public NotInheritable Class IPVerbalOrderDto : Inherits DTO
    Public Property IP_NO As String
    Public Property VOC_ADMDOCODE As String
    Public Property VOD_CALLDATE As DateTime
    Public Property VOC_CALLDOCODE As String
    Public Property VOC_CALLUSCODE As String
    Public Property VOC_VERIFYINSTR As String
    Public Property VOC_INSTRCTIONS As String
    Public Property VOC_PRESCEXIST As String
    Public Property VOC_INVGSTEXIST As String
    Public Property ApprRemarks As String
    Public Property EditMode As String
    Public Property VON_SLNO As Integer
    ''' <summary>
    ''' The double-verification and eyewitness pairs start empty and False, unlike the other
    ''' properties, which have no defaults.
    ''' </summary>
    Public Property dblVerifUser As String = ""
    Public Property dblVerifChk As Boolean = False
    Public Property EyeWitnessUser As String = ""
    Public Property EyeWitnessChk As Boolean = False
End Class
