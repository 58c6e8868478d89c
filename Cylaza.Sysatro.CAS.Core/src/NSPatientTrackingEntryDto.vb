''' <summary>
''' Holds one shift record with its detail rows and inherits from DTO. ShiftDetlList is created
''' empty with each instance, so NSPatShiftPostDetl items can be added without first assigning a
''' list.
''' </summary>
Public Class NSPatientTrackingEntryDto

    Inherits DTO
    Public Property ShiftMastSlNo() As Long = 0
    Public Property IpNo() As String = ""
    Public Property BedCode() As String = ""
    Public Property BedNo() As String = ""
    Public Property DocCode() As String = ""
    Public Property ShiftMastOutDate() As DateTime
    ''' <summary>
    ''' Char is a value type, so Nothing here means Chr(0), not a null reference; the same holds for
    ''' the other Char fields.
    ''' </summary>
    Public Property ShiftMastOut() As Char = Nothing
    Public Property ShiftMastOutReason() As String = ""
    Public Property ShiftMastInOutStatus() As Char = Nothing
    Public Property shiftMastInDate() As DateTime
    Public Property ShiftMastBedChanged() As Char = Nothing
    Public Property ShiftMastEntDate() As DateTime
    Public Property ShiftMastEdtDate() As DateTime
    Public Property ShiftMastinReason() As String = ""
    Public Property NewBedCode() As String = ""
    Public Property NewBedNo() As String = ""

    Public Property ShiftDetlList() As New List(Of NSPatShiftPostDetl)()

End Class

''' <summary>
''' Detail row held in ShiftDetlList; it has no base class, and its Date fields stay Date.MinValue
''' until set.
''' </summary>
Public Class NSPatShiftPostDetl

    Public Property ShiftDetlCnt() As Int32 = 0
    Public Property LocSlNo() As Long
    Public Property LocDesc() As String = ""
    ''' <summary>
    ''' With no initializer this also defaults to Chr(0).
    ''' </summary>
    Public Property ShidtDetlCheckIn() As Char
    Public Property ShiftDetlEntDate() As Date
    Public Property ShiftEdtDate() As Date

End Class
