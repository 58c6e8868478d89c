''' <summary>
''' A drug schedule is carried as one DrugScheduleMasterDto header plus its DrugScheduleItem rows,
''' which are held in the DrugItem list. DrugItem and each item's FreqTime list are created with
''' their objects, so they are empty rather than Nothing until a setter replaces the list reference.
''' Item status strings have defaults: Approve, Reject and verified start as "N", Itemcancel as "I",
''' and PresStatus as "0". Both classes have their own BroughtDrug flag, and nothing here keeps the
''' two in step. DrugScheduleItem does not inherit DTO, and neither class has logic beyond storing
''' values.
''' </summary>
Public Class DrugScheduleMasterDto
    Inherits DTO
#Region "Properties"
    Private _IP_NO As String = ""
    Public Property IP_NO() As String
        Get
            Return _IP_NO
        End Get
        Set(ByVal Value As String)
            _IP_NO = Value
        End Set
    End Property

    Private _PT_NO As String = ""
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal Value As String)
            _PT_NO = Value
        End Set
    End Property

    Private _PH_CODE As String = ""
    Public Property PH_CODE() As String
        Get
            Return _PH_CODE
        End Get
        Set(ByVal Value As String)
            _PH_CODE = Value
        End Set
    End Property

    Private _ScheduleDate As Date
    Public Property ScheduleDate() As Date
        Get
            Return _ScheduleDate
        End Get
        Set(ByVal Value As Date)
            _ScheduleDate = Value
        End Set
    End Property

    Private _DO_CODE As String = ""
    Public Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(ByVal Value As String)
            _DO_CODE = Value
        End Set
    End Property

    Private _US_CODE As String = ""
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal Value As String)
            _US_CODE = Value
        End Set
    End Property

    Private _OU_CODE As String = ""
    Public Property OU_CODE() As String
        Get
            Return _OU_CODE
        End Get
        Set(ByVal Value As String)
            _OU_CODE = Value
        End Set
    End Property

    Private _EnableBroughtDrugSchedule As String = ""
    Public Property EnableBroughtDrugSchedule() As String
        Get
            Return _EnableBroughtDrugSchedule
        End Get
        Set(ByVal Value As String)
            _EnableBroughtDrugSchedule = Value
        End Set
    End Property

    Private _DR_SLNO As String = ""
    Public Property DR_SLNO() As String
        Get
            Return _DR_SLNO
        End Get
        Set(ByVal Value As String)
            _DR_SLNO = Value
        End Set
    End Property

    Private _BroughtDrug As Boolean = False
    Public Property BroughtDrug() As Boolean
        Get
            Return _BroughtDrug
        End Get
        Set(ByVal Value As Boolean)
            _BroughtDrug = Value
        End Set
    End Property

    Private _DrugScheduleApprove As String = ""
    Public Property DrugScheduleApprove() As String
        Get
            Return _DrugScheduleApprove
        End Get
        Set(ByVal Value As String)
            _DrugScheduleApprove = Value
        End Set
    End Property

    Private _DrugScheduleVerify As String = ""
    Public Property DrugScheduleVerify() As String
        Get
            Return _DrugScheduleVerify
        End Get
        Set(ByVal Value As String)
            _DrugScheduleVerify = Value
        End Set
    End Property


    Private _DrugItem As New List(Of DrugScheduleItem)
    Public Property DrugItem() As List(Of DrugScheduleItem)
        Get
            Return _DrugItem
        End Get
        Set(ByVal Value As List(Of DrugScheduleItem))
            _DrugItem = Value
        End Set
    End Property


    Private _refDocode As String = ""
    Public Property refDocode() As String
        Get
            Return _refDocode
        End Get
        Set(value As String)
            _refDocode = value
        End Set
    End Property
#End Region
End Class

Public Class DrugScheduleItem
    Private _PDC_SLNO As String = ""
    Public Property PDC_SLNO() As String
        Get
            Return _PDC_SLNO
        End Get
        Set(ByVal Value As String)
            _PDC_SLNO = Value
        End Set
    End Property
    Private _GenCode As String = ""
    Public Property GenCode() As String
        Get
            Return _GenCode
        End Get
        Set(ByVal Value As String)
            _GenCode = Value
        End Set
    End Property

    Private _ItemCode As String = ""
    Public Property ItemCode() As String
        Get
            Return _ItemCode
        End Get
        Set(ByVal Value As String)
            _ItemCode = Value
        End Set
    End Property

    Private _MedCateg As String = ""
    Public Property MedCateg() As String
        Get
            Return _MedCateg
        End Get
        Set(ByVal Value As String)
            _MedCateg = Value
        End Set
    End Property

    Private _DosageDesc As String = ""
    Public Property DosageDesc() As String
        Get
            Return _DosageDesc
        End Get
        Set(ByVal Value As String)
            _DosageDesc = Value
        End Set
    End Property

    Private _DosageMastDSCode As String = ""
    Public Property DosageMastDSCode() As String
        Get
            Return _DosageMastDSCode
        End Get
        Set(ByVal Value As String)
            _DosageMastDSCode = Value
        End Set
    End Property

    Private _DoseQty As Integer = 0
    Public Property DoseQty() As Integer
        Get
            Return _DoseQty
        End Get
        Set(ByVal Value As Integer)
            _DoseQty = Value
        End Set
    End Property

    Private _Freqtext As String = ""
    Public Property Freqtext() As String
        Get
            Return _Freqtext
        End Get
        Set(ByVal Value As String)
            _Freqtext = Value
        End Set
    End Property

    Private _FreqCode As String = ""
    Public Property FreqCode() As String
        Get
            Return _FreqCode
        End Get
        Set(ByVal Value As String)
            _FreqCode = Value
        End Set
    End Property

    Private _FreqTime As New List(Of DateTime)
    Public Property FreqTime() As List(Of DateTime)
        Get
            Return _FreqTime
        End Get
        Set(ByVal Value As List(Of DateTime))
            _FreqTime = Value
        End Set
    End Property

    Private _MedStrength As String = ""
    Public Property MedStrength() As String
        Get
            Return _MedStrength
        End Get
        Set(ByVal Value As String)
            _MedStrength = Value
        End Set
    End Property

    Private _MedUomCode As String = ""
    Public Property MedUomCode() As String
        Get
            Return _MedUomCode
        End Get
        Set(ByVal Value As String)
            _MedUomCode = Value
        End Set
    End Property


    Private _RouteCode As String = ""
    Public Property RouteCode() As String
        Get
            Return _RouteCode
        End Get
        Set(ByVal Value As String)
            _RouteCode = Value
        End Set
    End Property

    Private _Qty As Double = 0.0
    Public Property Qty() As Double
        Get
            Return _Qty
        End Get
        Set(ByVal Value As Double)
            _Qty = Value
        End Set
    End Property

    Private _ScheduleTime As DateTime
    Public Property ScheduleTime() As DateTime
        Get
            Return _ScheduleTime
        End Get
        Set(ByVal Value As DateTime)
            _ScheduleTime = Value
        End Set
    End Property

    Private _Remarks As String = ""
    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal Value As String)
            _Remarks = Value
        End Set
    End Property

    Private _RemarksCode As String = ""
    Public Property RemarksCode() As String
        Get
            Return _RemarksCode
        End Get
        Set(ByVal Value As String)
            _RemarksCode = Value
        End Set
    End Property

    Private _Period As Double = 0.0
    Public Property Period() As Double
        Get
            Return _Period
        End Get
        Set(ByVal Value As Double)
            _Period = Value
        End Set
    End Property

    Private _PeriodType As String = ""
    Public Property PeriodType() As String
        Get
            Return _PeriodType
        End Get
        Set(ByVal Value As String)
            _PeriodType = Value
        End Set
    End Property

    Private _DaysToGive As Integer = 0
    Public Property DaysToGive() As Integer
        Get
            Return _DaysToGive
        End Get
        Set(ByVal Value As Integer)
            _DaysToGive = Value
        End Set
    End Property


    Private _TotalToGive As Double = 0.0
    Public Property TotalToGive() As Double
        Get
            Return _TotalToGive
        End Get
        Set(ByVal Value As Double)
            _TotalToGive = Value
        End Set
    End Property

    Private _PresStatus As String = "0"
    Public Property PresStatus() As String
        Get
            Return _PresStatus
        End Get
        Set(ByVal Value As String)
            _PresStatus = Value
        End Set
    End Property

    Private _DrugMarked As Boolean = False
    Public Property DrugMarked() As Boolean
        Get
            Return _DrugMarked
        End Get
        Set(ByVal Value As Boolean)
            _DrugMarked = Value
        End Set
    End Property

    Private _ExtrnMed As Boolean = False
    Public Property ExtrnMed() As Boolean
        Get
            Return _ExtrnMed
        End Get
        Set(ByVal Value As Boolean)
            _ExtrnMed = Value
        End Set
    End Property

    Private _OnceOnly As Boolean = False
    Public Property OnceOnly() As Boolean
        Get
            Return _OnceOnly
        End Get
        Set(ByVal Value As Boolean)
            _OnceOnly = Value
        End Set
    End Property
    Private _PDN_opnkey As Integer = 0
    Public Property PDN_opnkey() As Integer
        Get
            Return _PDN_opnkey
        End Get
        Set(ByVal value As Integer)
            _PDN_opnkey = value
        End Set
    End Property

    Private _PDC_SOS As Boolean = False
    Public Property PDC_SOS() As Boolean
        Get
            Return _PDC_SOS
        End Get
        Set(ByVal value As Boolean)
            _PDC_SOS = value
        End Set
    End Property

    Private _MR_CODE As Integer = 0
    Public Property MR_CODE() As Integer
        Get
            Return _MR_CODE
        End Get
        Set(ByVal value As Integer)
            _MR_CODE = value
        End Set
    End Property

    Private _DosageCode As Integer = 0
    Public Property DosageCode() As Integer
        Get
            Return _DosageCode
        End Get
        Set(ByVal value As Integer)
            _DosageCode = value
        End Set
    End Property

    Private _BroughtDrug As Boolean = False
    Public Property BroughtDrug() As Boolean
        Get
            Return _BroughtDrug
        End Get
        Set(ByVal Value As Boolean)
            _BroughtDrug = Value
        End Set
    End Property
    Private _Itemcancel As String = "I"
    Public Property Itemcancel() As String
        Get
            Return _Itemcancel
        End Get
        Set(ByVal value As String)
            _Itemcancel = value
        End Set
    End Property

    Private _Reject As String = "N"
    Public Property Reject() As String
        Get
            Return _Reject
        End Get
        Set(ByVal Value As String)
            _Reject = Value
        End Set
    End Property

    Private _RejectRemarks As String = ""
    Public Property RejectRemarks() As String
        Get
            Return _RejectRemarks
        End Get
        Set(ByVal Value As String)
            _RejectRemarks = Value
        End Set
    End Property

    Private _Approve As String = "N"
    Public Property Approve() As String
        Get
            Return _Approve
        End Get
        Set(ByVal Value As String)
            _Approve = Value
        End Set
    End Property

    Private _verified As String = "N"
    Public Property verified() As String
        Get
            Return _verified
        End Get
        Set(ByVal Value As String)
            _verified = Value
        End Set
    End Property

    Private _ExternalMedicineCode As Long
    Public Property ExternalMedicineCode() As Long
        Get
            Return _ExternalMedicineCode
        End Get
        Set(ByVal value As Long)
            _ExternalMedicineCode = value
        End Set
    End Property

End Class
