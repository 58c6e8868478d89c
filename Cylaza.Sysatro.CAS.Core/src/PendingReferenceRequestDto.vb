''' <summary>
''' Holds three blocks of properties split by blank lines: Vrc/Vsc/Vrq fields with DoCode, Cv
''' fields, and Cvc fields. The first block's strings start as Nothing, the rest start empty, and
''' both Dates default to Date.MinValue.
''' </summary>
Public Class PendingReferenceRequestDto : Inherits DTO
    Public Property VrcClose As String
    Public Property VscSlNo As String
    Public Property VrcClosedUsCode As String
    Public Property VrqSlNo As String

    Public Property DoCode As String
    Public Property CvDate As Date
    Public Property CvCode As String = ""
    Public Property CvReason As String = ""
    Public Property CvEditDate As Date
    Public Property CvSlNo As String = ""
    Public Property IpNo As String = ""
    Public Property CvStatus As String = ""

    Public Property CvcIPOP As String = ""
    Public Property CvcVrqSlNo As String = ""
    Public Property CvcClose As String = ""
End Class
