''' <summary>
''' Carries one surgery release request and has no logic. Every text property starts as an empty
''' string and both dates as DateTime.MinValue, so unset values read as those rather than Nothing;
''' pdcCancelRemark is a number that defaults to zero.
''' </summary>
Public Class SurgeryReleaseRequestDTO
    Inherits DTO
    Public Property pdcSlno As String = ""
    Public Property reqDate As DateTime
    Public Property reqEdDate As DateTime
    Public Property reqDocode As String = ""
    Public Property ptNo As String = ""
    Public Property thCode As String = ""
    Public Property otCode As String = ""
    Public Property mhCode As String = ""
    Public Property pdcStatus As String = ""
    Public Property reqUserCode As String = ""
    Public Property directShift As String = ""
    Public Property ipNo As String = ""
    Public Property rmSlo As String = ""
    Public Property bmcSlno As String = ""
    Public Property pdcCancelRemark As Integer
    Public Property tbSlNo As String = ""
    Public Property docode As String = ""
End Class
