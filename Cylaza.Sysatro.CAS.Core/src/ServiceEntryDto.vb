' Holds two unrelated data shapes with no behavior: a schedule kept in public fields and a service
' entry kept in auto-properties. ScheduleDto fields have no initializers, so its strings start as
' Nothing and its dates as Date.MinValue. In contrast, ServiceEntryDto strings start empty and its
' numbers start at zero.
Imports System
Public Class ScheduleDto
    Inherits DTO
    Public ScheduleCode As String
    Public EntryDate As Date
    Public FromDate As Date
    Public ToDate As Date
    Public ConsultStartTime As Date
    Public ConsultEndTime As Date
    Public BreakStartTime As Date
    Public BreakEndTime As Date
    ''' <summary>
    ''' The seven weekday flags are independent Booleans that default to False, and nothing links
    ''' them to FromDate or ToDate.
    ''' </summary>
    Public Sunday As Boolean
    Public Monday As Boolean
    Public Tuesday As Boolean
    Public Wednesday As Boolean
    Public Thursday As Boolean
    Public Friday As Boolean
    Public Saturday As Boolean
    Public SlotDuation As Long
    Public Remarks As String
    Public Cancel As Boolean
    Public HospitalCode As Long
    ''' <summary>
    ''' This array stays Nothing until a caller assigns one, so it must be created before it is
    ''' indexed; it is Long() here but a String in ServiceEntryDto.
    ''' </summary>
    Public DoctorCode As Long()
End Class

Public Class ServiceEntryDto
    Inherits DTO
    Public Property ScCode As String = ""
    Public Property ProcedureCode As String = ""
    Public Property DoctorCode As String = ""
    ''' <summary>
    ''' Date properties without initializers hold Date.MinValue until they are set.
    ''' </summary>
    Public Property ProcedureUsedFromDate As Date
    Public Property ProcedureUsedToDate As Date
    Public Property ProcedureHour As String = ""
    Public Property ProcedureMinimumHour As Integer = 0
    Public Property ServiceQty As Double = 0
    Public Property ServiceRate As Double = 0
    ''' <summary>
    ''' ServiceDiscPersnt and ServiceDiscAmt are stored separately; neither is computed from the
    ''' other.
    ''' </summary>
    Public Property ServiceDiscPersnt As Double = 0
    Public Property ServiceDiscAmt As Double = 0
    Public Property ServiceConcession As Double = 0
    Public Property DA_Code As String = ""
    Public Property DC_Code As String = ""
    Public Property ServiceDate As Date
    Public Property US_Code As String = ""
    Public Property ServiceSlno As String = ""
    ''' <summary>
    ''' ServiceCancel is a String, unlike the Boolean Cancel in ScheduleDto.
    ''' </summary>
    Public Property ServiceCancel As String = ""
    Public Property BD_Code As String = ""
    Public Property RC_Code As String = ""
    Public Property IP_No As String = ""
    Public Property OU_Code As String = ""
    Public Property ServiceNo As String = ""
    Public Property Service_FinYear As String = ""
    Public Property Service_Equip As String = ""
    Public Property Service_EdtDate As Date
    Public Property RPC_Scheme As String = ""
    Public Property IP_CoPayPercnt As Double = 0
    Public Property IP_coPayamt As Double = 0
    Public Property DiscAuthCode As String = ""
    Public Property IsInsured As Boolean
    Public Property INS_Slno As String = ""
    Public Property Service_HospitalRate As Double = 0
    Public Property Service_RateInfo As String = ""
    ''' <summary>
    ''' This is the only property with a non-empty default, so every new instance carries "C" unless
    ''' it is overwritten.
    ''' </summary>
    Public Property DBServiceEntryType As String = "C"
    Public Property RECADDED As String = ""
    Public Property EquipCode As String = ""
    ''' <summary>
    ''' This property and those that follow are Strings defaulting to empty, so any numeric use
    ''' needs parsing by the caller, and an empty value will not parse.
    ''' </summary>
    Public Property PreviousDiscAmount As String = ""
    Public Property IsPackage As String = ""
    Public Property svc_pkcode As String = ""
    Public Property svc_package As String = ""
    Public Property packageRate As String = ""
    Public Property svn_taxcode As String = ""
    Public Property svc_taxPer As String = ""
    Public Property svc_tot_tax As String = ""
    Public Property tot_taxch As String = ""
    Public Property tot_taxcr As String = ""
    Public Property taxon_net As String = ""
    Public Property SVN_TAXSPLIT1 As String = ""
    Public Property SVN_TAXSPLIT2 As String = ""
    Public Property SVN_TAXSPLITPER As String = ""
    Public Property SVN_TAXSPLIT1CH As String = ""
    Public Property SVN_TAXSPLIT2CH As String = ""
    Public Property SVN_TAXSPLIT1CR As String = ""
    Public Property SVN_TAXSPLIT2CR As String = ""
End Class
