''' <summary>
''' Carries a bed shift request, with current and required bed, room and nursing station codes, as
''' plain DTO auto-properties that contain no logic. A new request starts with pending "P" statuses
''' and cancel flag "N".
''' </summary>
Public Class BedShiftRequestDto
    Inherits DTO

    Public Property SerialNo() As String
    ''' <summary>
    ''' ReqDate is a DateTime, so an unset value is MinValue.
    ''' </summary>
    Public Property ReqDate() As DateTime
    Public Property PatientNo() As String
    Public Property IpNumber() As String
    Public Property CurrentBDCode() As String
    Public Property CurrentRTypeCode() As String
    Public Property CurrentRCategoryCode() As String
    Public Property CurrentNSCode() As String
    Public Property AllocationType() As String
    Public Property RequiredBDCode() As String
    Public Property RequiredRTypeCode() As String
    Public Property RequiredRCategoryCode() As String
    Public Property RequiredNSCode() As String
    ''' <summary>
    ''' The asset, approval and shift statuses each start as "P" independently; nothing here keeps
    ''' them in step.
    ''' </summary>
    Public Property AssestStatus() As String = "P"
    Public Property IpAppStatus() As String = "P"
    Public Property ShiftStatus() As String = "P"
    Public Property CancelStat() As String = "N"
    Public Property Remarks() As String
    Public Property EditMode() As String = ""
    Public Property CancelMode() As String = ""
    Public Property DoCode() As String = ""
    Public Property PACode() As String = ""
    Public Property RoomICU() As String = ""
    Public Property Pdc_slno() As String = ""
    Public Property pagefrom() As String = ""
    Public Property REQNSAPPROVAL() As String = ""
    Public Property REQNSAPPUSCODE() As String = ""
    ''' <summary>
    ''' REQNSAPPDATE is held as a String, unlike ReqDate, so its format depends on whoever sets it.
    ''' </summary>
    Public Property REQNSAPPDATE() As String = ""
    Public Property REQNSAPPREMARK() As String = ""
End Class
