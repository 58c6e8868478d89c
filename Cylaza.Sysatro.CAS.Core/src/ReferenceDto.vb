''' <summary>
''' A property-only record, derived from DTO, that carries one visit request's fields. It has no
''' methods, so any check or conversion happens wherever it is filled or read. Strings declared
''' without an initializer start as Nothing, and each DateTime property starts at DateTime.MinValue
''' until it is assigned.
''' </summary>
Public NotInheritable Class ReferenceDto
    Inherits DTO

    Public Property VisitReqSlno As String
    Public Property VisiReqByDate As DateTime
    Public Property PtNo As String
    Public Property ReqToDoctorCode As String
    Public Property ReqByDoctorCode As String
    Public Property RemarksBy As String
    Public Property VisiReqToDate As DateTime
    Public Property VisitType As String
    ''' <summary>
    ''' These two flags start as empty strings rather than Nothing, so string methods can be called
    ''' on them before they are set.
    ''' </summary>
    Public Property VisitRequestCancel As String = ""
    Public Property VisitRequestClose As String = ""
    Public Property VisitslNo As String
    Public Property EditDate As DateTime
    Public Property ClosedUserCode As String
    Public Property ClosedDate As DateTime
    Public Property VisitRequestIpNo As String
    Public Property VisitPresReqApprove As String
    Public Property RequestType As String
    Public Property RequestToHospital As String
    Public Property IsDonor As Boolean = False
    Public Property EmergencyPatient As Boolean = False
    Public Property RsCode As String = ""
    Public Property ModuleCode As String = ""
    Public Property VscSlnoUniq As String = ""
    ''' <summary>
    ''' Starts as "N" while the other initialized strings start empty, so an instance that nobody
    ''' sets reads "N" here, not an empty string.
    ''' </summary>
    Public Property AutoVisitConversion As String = "N"
    Public Property sRefEditSlno As String = ""

End Class
