''' <summary>
''' Housekeeping records as plain properties: a duty-plan row built on Hk_BaseDto, location, floor
''' and building master rows, and a parameter set holding two outlet lists. Many string members
''' start as an empty string, so callers can read them without null checks; the lists start as
''' Nothing.
''' </summary>
Public NotInheritable Class HK_DutyPlanDetailDto

    Inherits Hk_BaseDto

    Public Property SerialNo() As Long
    Public Property ScheduleDate() As Date
    Public Property EmployeeCode() As String = ""
    Public Property HospLocationCode() As Long = 0
    Public Property BedCode() As String = ""
    Public Property NSCode() As String = ""
    Public Property ShiftCode() As String = ""
    Public Property Cancel() As Boolean = False
    Public Property RowSerial() As Long
    ''' <summary>
    ''' The only string in this class without an initializer, so it is Nothing rather than empty
    ''' until set.
    ''' </summary>
    Public Property sWeakelyOff() As String
    Public Property sCompleted() As String = ""

End Class
Public Class HK_LocationMasterDto
    Public Property LocCode As Integer
    Public Property LocDesc As String
    Public Property LocShortName As String
    Public Property LocStatus As Char
    ''' <summary>
    ''' Cl_status starts as "C", while LocStatus has no default and reads as the zero character
    ''' until assigned.
    ''' </summary>
    Public Property Cl_status As Char = "C"
    Public Property BuildingCode As String
    Public Property FloorCode As String
End Class

Public Class FlorrMasterDto
    Public Property sFlorCode As String
    Public Property sFloorName As String
End Class

Public Class BuildingMasterDto
    Public Property sBuildCode As String
    Public Property sBuildName As String

End Class

Public Class HK_ParamterDto
    Public Property DefaultOutlet As String = ""
    Public Property ServiceMobileNums As String = ""
    Public Property WholeOutlets As List(Of HK_OutletsCommonDto)
    Public Property HKOutlets As List(Of HK_OutletsHKDto)
    Public Property UserGrpRight As String = ""
End Class
Public Class HK_OutletsCommonDto
    Public Property Outlet As String = ""
End Class
Public Class HK_OutletsHKDto
    Public Property Outlet As String = ""
End Class
