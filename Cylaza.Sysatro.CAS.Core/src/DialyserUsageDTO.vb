''' <summary>
''' Carries one usage record as plain get/set properties over private fields, with no validation and
''' no derived values. Unlike DialAppoinment and PatientCommorbidities, it derives from no base
''' class here. No field has an initializer, so a new instance holds Nothing in every String, 0 in
''' the numbers, False in both flags and DateTime.MinValue in DUD_DATE.
''' </summary>
Public Class DialyserUsageDTO
    Private _DU_SLNO As Integer
    Private _DUD_DATE As Date
    Private _PT_NO As String
    Private _DV_SLNO As String
    Private _DT_CODE As String
    Private _DUC_DIALYSERID As String
    ''' <summary>
    ''' _DUN_FBV and _DUN_VOLPERCENTAGE are independent Doubles; neither setter computes or checks
    ''' the other, and no range is enforced, so a percentage above 100 or below 0 is stored as
    ''' given.
    ''' </summary>
    Private _DUN_FBV As Double
    Private _DUN_BLOODTUBINGS As Integer
    Private _DUN_VOLPERCENTAGE As Double
    Private _US_CODE As String
    ''' <summary>
    ''' _Saved and _Removed are separate flags with no link between them, so both can be True at
    ''' once; this class does not decide how any combination is handled.
    ''' </summary>
    Private _Saved As Boolean
    Private _Removed As Boolean
    Private _DB_CODE As String

    Public Property DU_SLNO As Integer
        Get
            Return _DU_SLNO
        End Get
        Set(value As Integer)
            _DU_SLNO = value
        End Set
    End Property

    Public Property DUD_DATE As Date
        Get
            Return _DUD_DATE
        End Get
        Set(value As Date)
            _DUD_DATE = value
        End Set
    End Property

    Public Property PT_NO As String
        Get
            Return _PT_NO
        End Get
        Set(value As String)
            _PT_NO = value
        End Set
    End Property

    ''' <summary>
    ''' DV_SLNO is a String here, as it is in DialAppoinment, so values can be copied between the
    ''' two without conversion.
    ''' </summary>
    Public Property DV_SLNO As String
        Get
            Return _DV_SLNO
        End Get
        Set(value As String)
            _DV_SLNO = value
        End Set
    End Property

    Public Property DT_CODE As String
        Get
            Return _DT_CODE
        End Get
        Set(value As String)
            _DT_CODE = value
        End Set
    End Property

    Public Property DUC_DIALYSERID As String
        Get
            Return _DUC_DIALYSERID
        End Get
        Set(value As String)
            _DUC_DIALYSERID = value
        End Set
    End Property

    Public Property DUN_FBV As Double
        Get
            Return _DUN_FBV
        End Get
        Set(value As Double)
            _DUN_FBV = value
        End Set
    End Property

    Public Property DUN_BLOODTUBINGS As Integer
        Get
            Return _DUN_BLOODTUBINGS
        End Get
        Set(value As Integer)
            _DUN_BLOODTUBINGS = value
        End Set
    End Property

    Public Property DUN_VOLPERCENTAGE As Double
        Get
            Return _DUN_VOLPERCENTAGE
        End Get
        Set(value As Double)
            _DUN_VOLPERCENTAGE = value
        End Set
    End Property

    Public Property US_CODE As String
        Get
            Return _US_CODE
        End Get
        Set(value As String)
            _US_CODE = value
        End Set
    End Property

    Public Property Saved As Boolean
        Get
            Return _Saved
        End Get
        Set(value As Boolean)
            _Saved = value
        End Set
    End Property

    Public Property Removed As Boolean
        Get
            Return _Removed
        End Get
        Set(value As Boolean)
            _Removed = value
        End Set
    End Property

    Public Property DB_CODE As String
        Get
            Return _DB_CODE
        End Get
        Set(value As String)
            _DB_CODE = value
        End Set
    End Property
End Class
