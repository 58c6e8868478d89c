''' <summary>
''' Carries one inpatient diet booking as plain get/set properties with no validation, and its
''' entries as DietItem objects in DietList, which starts as an empty list so items can be added
''' without creating a list first. BookedDate captures DateTime.Now, time included, at construction,
''' while DietCanCelDate takes only today's date, and date fields without an initializer stay at
''' DateTime.MinValue until set. Several string properties start at "N", and each DietItem starts
''' with Chargeable True and ListDbState "I". Both ShallowCopy methods use MemberwiseClone, so a
''' copied booking shares the same DietList and DietItem objects with its original, and edits to
''' those items show through both.
''' </summary>
Public Class InPatDietBookingDto
    Dim _PatientNo As String = ""
    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal Value As String)
            _PatientNo = Value
        End Set
    End Property

    Dim _BookedDate As DateTime = DateTime.Now
    Public Property BookedDate() As DateTime
        Get
            Return _BookedDate
        End Get
        Set(ByVal Value As DateTime)
            _BookedDate = Value
        End Set
    End Property
    Dim _chkDateDiet As String = ""
    Public Property chkDateDiet() As String
        Get
            Return _chkDateDiet
        End Get
        Set(ByVal Value As String)
            _chkDateDiet = Value
        End Set
    End Property

    Dim _BookedToDate As DateTime
    Public Property BookedToDate() As DateTime
        Get
            Return _BookedToDate
        End Get
        Set(ByVal Value As DateTime)
            _BookedToDate = Value
        End Set
    End Property
    Dim _cancelDate As DateTime
    Public Property cancelDate() As DateTime
        Get
            Return _cancelDate
        End Get
        Set(ByVal Value As DateTime)
            _cancelDate = Value
        End Set
    End Property
    Dim _UserCode As String = ""
    Public Property UserCode() As String
        Get
            Return _UserCode
        End Get
        Set(ByVal Value As String)
            _UserCode = Value
        End Set
    End Property
    Dim _InPatNo As String = ""
    Public Property InPatNo() As String
        Get
            Return _InPatNo
        End Get
        Set(ByVal Value As String)
            _InPatNo = Value
        End Set
    End Property
    Dim _DietBookSlNo As String = ""
    Public Property DietBookSlNo() As String
        Get
            Return _DietBookSlNo
        End Get
        Set(ByVal Value As String)
            _DietBookSlNo = Value
        End Set
    End Property
    Dim _OutLetCode As String = ""
    Public Property OutLetCode() As String
        Get
            Return _OutLetCode
        End Get
        Set(ByVal Value As String)
            _OutLetCode = Value
        End Set
    End Property

    Dim _DietEntryState As String = ""
    Public Property DietEntryState() As String
        Get
            Return _DietEntryState
        End Get
        Set(ByVal Value As String)
            _DietEntryState = Value
        End Set
    End Property
    Dim _HospitalCode As String = ""
    Public Property HospitalCode() As String
        Get
            Return _HospitalCode
        End Get
        Set(ByVal Value As String)
            _HospitalCode = Value
        End Set
    End Property
    Dim _DietType As String = ""
    Public Property DietType() As String
        Get
            Return _DietType
        End Get
        Set(ByVal Value As String)
            _DietType = Value
        End Set
    End Property
    Dim _DietRemarks As String = ""
    Public Property DietRemarks() As String
        Get
            Return _DietRemarks
        End Get
        Set(ByVal Value As String)
            _DietRemarks = Value
        End Set
    End Property
    Dim _DietList As New List(Of DietItem)
    Public Property DietList() As List(Of DietItem)
        Get
            Return _DietList
        End Get
        Set(ByVal value As List(Of DietItem))
            _DietList = value
        End Set
    End Property
    Dim _NpoRestart As String = "N"
    Public Property NpoRestart() As String
        Get
            Return _NpoRestart
        End Get
        Set(ByVal Value As String)
            _NpoRestart = Value
        End Set
    End Property
    Dim _DocodeNp As String = "N"
    Public Property DocodeNp() As String
        Get
            Return _DocodeNp
        End Get
        Set(ByVal Value As String)
            _DocodeNp = Value
        End Set
    End Property
    Dim _DBC_STOP As String = ""
    Public Property DBC_STOP() As String
        Get
            Return _DBC_STOP
        End Get
        Set(ByVal Value As String)
            _DBC_STOP = Value
        End Set
    End Property
    Dim _DBC_STOPUSER As String = ""
    Public Property DBC_STOPUSER() As String
        Get
            Return _DBC_STOPUSER
        End Get
        Set(ByVal Value As String)
            _DBC_STOPUSER = Value
        End Set
    End Property
    Dim _DBD_STOPDATE As DateTime
    Public Property DBD_STOPDATE() As DateTime
        Get
            Return _DBD_STOPDATE
        End Get
        Set(ByVal Value As DateTime)
            _DBD_STOPDATE = Value
        End Set
    End Property
    Dim _DBN_ORDER As String = ""
    Public Property DBN_ORDER() As String
        Get
            Return _DBN_ORDER
        End Get
        Set(ByVal Value As String)
            _DBN_ORDER = Value
        End Set
    End Property
    Dim _Dietcodemast As String = ""
    Public Property Dietcodemast() As String
        Get
            Return _Dietcodemast
        End Get
        Set(ByVal value As String)
            _Dietcodemast = value
        End Set
    End Property
    Dim _NeedDisposable As Boolean = True
    Public Property NeedDisposable() As Boolean
        Get
            Return _NeedDisposable
        End Get
        Set(ByVal value As Boolean)
            _NeedDisposable = value
        End Set
    End Property
    Private _DietChange As Boolean = False
    Public Property DietChange() As Boolean
        Get
            Return _DietChange
        End Get
        Set(ByVal value As Boolean)
            _DietChange = value
        End Set
    End Property
    Dim _DietCanCelDate As DateTime = DateTime.Now.Date
    Public Property DietCanCelDate() As DateTime
        Get
            Return _DietCanCelDate
        End Get
        Set(ByVal value As DateTime)
            _DietCanCelDate = value
        End Set
    End Property
    Dim _TOTALCALORIE As String = ""
    Public Property TOTALCALORIE() As String
        Get
            Return _TOTALCALORIE
        End Get
        Set(ByVal value As String)
            _TOTALCALORIE = value
        End Set
    End Property
    Dim _AddDietTodaymast As Boolean = False
    Public Property AddDietTodaymast() As Boolean
        Get
            Return _AddDietTodaymast
        End Get
        Set(ByVal value As Boolean)
            _AddDietTodaymast = value
        End Set
    End Property
    Dim _ChangePlan As String = "N"
    Public Property ChangePlan() As String
        Get
            Return _ChangePlan
        End Get
        Set(ByVal value As String)
            _ChangePlan = value
        End Set
    End Property
    Dim _CpCurdate As DateTime
    Public Property CpCurdate() As DateTime
        Get
            Return _CpCurdate
        End Get
        Set(ByVal value As DateTime)
            _CpCurdate = value
        End Set
    End Property
    Dim _Bedcode As String = ""
    Public Property Bedcode() As String
        Get
            Return _Bedcode
        End Get
        Set(ByVal value As String)
            _Bedcode = value
        End Set
    End Property
    Dim _NSUSCODE As String = ""
    Public Property NSUSCODE() As String
        Get
            Return _NSUSCODE
        End Get
        Set(ByVal Value As String)
            _NSUSCODE = Value
        End Set
    End Property
    Dim _NSEDDATE As DateTime
    Public Property NSEDDATE() As DateTime
        Get
            Return _NSEDDATE
        End Get
        Set(ByVal Value As DateTime)
            _NSEDDATE = Value
        End Set
    End Property

    Dim _USEREDDATE As DateTime
    Public Property USEREDDATE() As DateTime
        Get
            Return _USEREDDATE
        End Get
        Set(ByVal Value As DateTime)
            _USEREDDATE = Value
        End Set
    End Property
    Public Function ShallowCopy() As InPatDietBookingDto
        Return CType(Me.MemberwiseClone, InPatDietBookingDto)
    End Function

End Class

Public Class DietItem
    Private _ListDbSlno As String = ""
    Public Property ListDbSlno() As String
        Get
            Return _ListDbSlno
        End Get
        Set(ByVal value As String)
            _ListDbSlno = value
        End Set
    End Property

    Private _DietBookedToPerson As String = ""
    Public Property DietBookedToPerson() As String
        Get
            Return _DietBookedToPerson
        End Get
        Set(ByVal value As String)
            _DietBookedToPerson = value
        End Set
    End Property

    Private _DietCode As String = ""
    Public Property DietCode() As String
        Get
            Return _DietCode
        End Get
        Set(ByVal value As String)
            _DietCode = value
        End Set
    End Property

    Private _SupplyTimeCode As String = ""
    Public Property SupplyTimeCode() As String
        Get
            Return _SupplyTimeCode
        End Get
        Set(ByVal value As String)
            _SupplyTimeCode = value
        End Set
    End Property

    Private _ExtraFoodCode As String = ""
    Public Property ExtraFoodCode() As String
        Get
            Return _ExtraFoodCode
        End Get
        Set(ByVal value As String)
            _ExtraFoodCode = value
        End Set
    End Property

    Private _Qty As String = ""
    Public Property Qty() As String
        Get
            Return _Qty
        End Get
        Set(ByVal value As String)
            _Qty = value
        End Set
    End Property

    Private _Chargeable As Boolean = True
    Public Property Chargeable() As Boolean
        Get
            Return _Chargeable
        End Get
        Set(ByVal value As Boolean)
            _Chargeable = value
        End Set
    End Property

    Private _DietBookOrders As String = ""
    Public Property DietBookOrders() As String
        Get
            Return _DietBookOrders
        End Get
        Set(ByVal value As String)
            _DietBookOrders = value
        End Set
    End Property

    Private _ListDbState As String = "I"
    Public Property ListDbState() As String
        Get
            Return _ListDbState
        End Get
        Set(ByVal value As String)
            _ListDbState = value
        End Set
    End Property


    Dim _DietMark As String = ""
    Public Property DietMark() As String
        Get
            Return _DietMark
        End Get
        Set(ByVal Value As String)

            _DietMark = Value
        End Set
    End Property

    Dim _DietMarkUser As String = ""
    Public Property DietMarkUser() As String
        Get
            Return _DietMarkUser
        End Get
        Set(ByVal Value As String)
            _DietMarkUser = Value
        End Set
    End Property

    Dim _DietMarkDate As DateTime
    Public Property DietMarkDate() As DateTime
        Get
            Return _DietMarkDate
        End Get
        Set(ByVal Value As DateTime)
            _DietMarkDate = Value
        End Set
    End Property
    Dim _DgCode As String = ""
    Public Property DgCode() As String
        Get
            Return _DgCode
        End Get
        Set(ByVal Value As String)
            _DgCode = Value
        End Set
    End Property
    Private _AddDietToday As Boolean = False
    Public Property AddDietToday() As Boolean
        Get
            Return _AddDietToday
        End Get
        Set(ByVal value As Boolean)
            _AddDietToday = value
        End Set
    End Property

    Dim _DietBookOrdersCP As String = ""
    Public Property DietBookOrdersCP() As String
        Get
            Return _DietBookOrdersCP
        End Get
        Set(ByVal Value As String)
            _DietBookOrdersCP = Value
        End Set
    End Property
    Private _ItemRemarks As String = ""
    Public Property ItemRemarks() As String
        Get
            Return _ItemRemarks
        End Get
        Set(ByVal value As String)
            _ItemRemarks = value
        End Set
    End Property
    Private _DietCancel As String = ""
    Public Property DietCancel() As String
        Get
            Return _DietCancel
        End Get
        Set(ByVal value As String)
            _DietCancel = value
        End Set
    End Property

    Public Function ShallowCopy() As DietItem
        Return CType(Me.MemberwiseClone, DietItem)
    End Function
End Class
