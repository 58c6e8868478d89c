''' <summary>
''' Carries a record of codes, quantities, rate, discount, instruction and coded-entry values
''' between layers as plain settable properties, along with whatever members DTO adds. No member
''' computes, validates or converts anything, and each getter returns exactly what its setter last
''' stored. Nearly every value, including quantities, rate, amounts, days and counts, is kept as
''' String, so any arithmetic or comparison has to parse it in the calling code. Three Boolean
''' properties mark a record as edited, removed or saved. The ORG_ properties hold a second copy of
''' DIA_TYPE, DIA_CODE and DR_SLNO that is stored independently of them.
''' </summary>
Public Class ERXDTO : Inherits DTO

#Region "Variables"

    ''' <summary>
    ''' Every String field here except _ActCode starts as Nothing, so a getter read before any set
    ''' returns Nothing rather than an empty string.
    ''' </summary>
    Private _cmCode As String
    Private _itCode As String
    Private _preitCode As String
    Private _dosage As String
    Private _duration As String
    ''' <summary>
    ''' _drnQty and _drnOriginalQty are stored independently; setting drnQty never changes
    ''' drnOriginalQty, so any comparison of the current and original quantity is left to the
    ''' caller.
    ''' </summary>
    Private _drnQty As String
    Private _drnOriginalQty As String
    ''' <summary>
    ''' The rate is held as text: a value such as "12.50" must be parsed before use, and
    ''' Double.Parse throws on Nothing or an empty string.
    ''' </summary>
    Private _itnRate As String
    Private _instruction As String
    Private _days As String
    ''' <summary>
    ''' _ActCode is the only String field given an initial value, so ActCode reads as an empty
    ''' string, not Nothing, until a caller sets it.
    ''' </summary>
    Private _ActCode As String = ""
    Private _doc_prescr As String
    Private _erxdeductqty As String
    Private _vsn_qty As String
    ''' <summary>
    ''' _drslno and _DR_SLNO are separate fields because of the underscore, even though VB names
    ''' ignore case, so setting drslno leaves DR_SLNO unchanged and the reverse.
    ''' </summary>
    Private _drslno As String

    ''' <summary>
    ''' The discount amount and the percentage are both stored, and neither is recalculated when the
    ''' other is set.
    ''' </summary>
    Private _discAmt As String
    Private _disPerc As String
    Private _diaCount As String
    Private _ICC_DESC As String
    Private _DIA_TYPE As String
    Private _DIA_CODE As String
    Private _DR_SLNO As String

    ''' <summary>
    ''' The three flags default to False, so a new instance reads as not edited, not removed and not
    ''' saved until a caller sets them.
    ''' </summary>
    Private _IsEdited As Boolean
    Private _IsRemoved As Boolean
    Private _IsSaved As Boolean
    ''' <summary>
    ''' The class never copies between the ORG_ fields and DIA_TYPE, DIA_CODE or DR_SLNO; setting
    ''' one side leaves the other as it was.
    ''' </summary>
    Private _ORG_DIA_TYPE As String
    Private _ORG_DIA_CODE As String
    Private _ORG_DR_SLNO As String


#End Region

#Region "Properties"

    Public Property cmCode() As String
        Get
            Return _cmCode
        End Get
        Set(ByVal value As String)
            _cmCode = value
        End Set
    End Property

    Public Property itCode() As String
        Get
            Return _itCode
        End Get
        Set(ByVal value As String)
            _itCode = value
        End Set
    End Property

    Public Property preitCode() As String
        Get
            Return _preitCode
        End Get
        Set(ByVal value As String)
            _preitCode = value
        End Set
    End Property

    Public Property dosage() As String
        Get
            Return _dosage
        End Get
        Set(ByVal value As String)
            _dosage = value
        End Set
    End Property

    Public Property duration() As String
        Get
            Return _duration
        End Get
        Set(ByVal value As String)
            _duration = value
        End Set
    End Property

    Public Property drnQty() As String
        Get
            Return _drnQty
        End Get
        Set(ByVal value As String)
            _drnQty = value
        End Set
    End Property

    Public Property drnOriginalQty() As String
        Get
            Return _drnOriginalQty
        End Get
        Set(ByVal value As String)
            _drnOriginalQty = value
        End Set
    End Property

    Public Property itnRate() As String
        Get
            Return _itnRate
        End Get
        Set(ByVal value As String)
            _itnRate = value
        End Set
    End Property

    Public Property instruction() As String
        Get
            Return _instruction
        End Get
        Set(ByVal value As String)
            _instruction = value
        End Set
    End Property

    Public Property days() As String
        Get
            Return _days
        End Get
        Set(ByVal value As String)
            _days = value
        End Set
    End Property

    Public Property ActCode() As String
        Get
            Return _ActCode
        End Get
        Set(ByVal value As String)
            _ActCode = value
        End Set
    End Property

    Public Property doc_prescr() As String
        Get
            Return _doc_prescr
        End Get
        Set(ByVal value As String)
            _doc_prescr = value
        End Set
    End Property

    Public Property erxdeductqty() As String
        Get
            Return _erxdeductqty
        End Get
        Set(ByVal value As String)
            _erxdeductqty = value
        End Set
    End Property

    Public Property vsn_qty() As String
        Get
            Return _vsn_qty
        End Get
        Set(ByVal value As String)
            _vsn_qty = value
        End Set
    End Property

    Public Property drslno() As String
        Get
            Return _drslno
        End Get
        Set(ByVal value As String)
            _drslno = value
        End Set
    End Property

    Public Property discAmt() As String
        Get
            Return _discAmt
        End Get
        Set(ByVal value As String)
            _discAmt = value
        End Set
    End Property

    Public Property disPerc() As String
        Get
            Return _disPerc
        End Get
        Set(ByVal value As String)
            _disPerc = value
        End Set
    End Property

    Public Property diaCount() As String
        Get
            Return _diaCount
        End Get
        Set(ByVal value As String)
            _diaCount = value
        End Set
    End Property

    Public Property ICC_DESC() As String
        Get
            Return _ICC_DESC
        End Get
        Set(ByVal value As String)
            _ICC_DESC = value
        End Set
    End Property

    Public Property DIA_TYPE() As String
        Get
            Return _DIA_TYPE
        End Get
        Set(ByVal value As String)
            _DIA_TYPE = value
        End Set
    End Property

    Public Property DIA_CODE() As String
        Get
            Return _DIA_CODE
        End Get
        Set(ByVal value As String)
            _DIA_CODE = value
        End Set
    End Property

    Public Property DR_SLNO() As String
        Get
            Return _DR_SLNO
        End Get
        Set(ByVal value As String)
            _DR_SLNO = value
        End Set
    End Property

    ''' <summary>
    ''' The flags are independent of each other, so IsRemoved and IsSaved can both be True at once,
    ''' and callers decide what each combination means.
    ''' </summary>
    Public Property IsEdited() As Boolean
        Get
            Return _IsEdited
        End Get
        Set(ByVal value As Boolean)
            _IsEdited = value
        End Set
    End Property

    Public Property IsRemoved() As Boolean
        Get
            Return _IsRemoved
        End Get
        Set(ByVal value As Boolean)
            _IsRemoved = value
        End Set
    End Property

    Public Property IsSaved() As Boolean
        Get
            Return _IsSaved
        End Get
        Set(ByVal value As Boolean)
            _IsSaved = value
        End Set
    End Property

    Public Property ORG_DIA_TYPE() As String
        Get
            Return _ORG_DIA_TYPE
        End Get
        Set(ByVal value As String)
            _ORG_DIA_TYPE = value
        End Set
    End Property

    Public Property ORG_DIA_CODE() As String
        Get
            Return _ORG_DIA_CODE
        End Get
        Set(ByVal value As String)
            _ORG_DIA_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other two ORG_ setters, this one stores the value as given, with no check against
    ''' DR_SLNO.
    ''' </summary>
    Public Property ORG_DR_SLNO() As String
        Get
            Return _ORG_DR_SLNO
        End Get
        Set(ByVal value As String)
            _ORG_DR_SLNO = value
        End Set
    End Property

#End Region
End Class
