''' <summary>
''' Holds one detail row of item identity, quantities, stock counts, rate and pricing figures and
''' two status flags, each exposed through a direct get and set with no checks. It is the element
''' type of IndentPreparationDto.LisDetial, so rows are added to that list and travel with their
''' header. Several fields start as empty strings or zero, but _IT_CODE, _IT_NAME, _ST_CODE and
''' _INC_MHCODE have no initializer and are Nothing until set. _IND_DATE starts at Date.MinValue.
''' </summary>
Public Class IndentpreparationDetailDTO
    Private _IT_CODE As String
    Private _IT_NAME As String
    ''' <summary>
    ''' INN_QTY is Integer here. Copying it into the Double INN_QTY of IndentAuthorizeDetailDTO
    ''' widens it without loss, but copying the other way needs a conversion that drops or rounds
    ''' any fraction.
    ''' </summary>
    Private _INN_QTY As Integer
    Private _IND_DATE As Date
    Private _ST_CODE As String
    Private _SU_CODE As String = ""
    ''' <summary>
    ''' _INN_ORDQTY is kept apart from _INN_QTY, and the class never derives one from the other, so
    ''' setting either leaves the other unchanged.
    ''' </summary>
    Private _INN_ORDQTY As Integer = 0
    Private _ITN_SLNO As String = ""
    Private _INN_RATE As Double = 0.0
    Private _INC_MHCODE As String
    ''' <summary>
    ''' Unlike the initialized numeric fields, _Saved and _Removed rely on the Boolean default of
    ''' False. The class itself never changes them, so callers decide when they flip.
    ''' </summary>
    Private _Saved As Boolean
    Private _Removed As Boolean
    ''' <summary>
    ''' _INN_STQOH and _INN_PHQOH are separate stored counts. No relation is kept between them or
    ''' with INN_QTY, so any figure combining them must be computed by the caller.
    ''' </summary>
    Private _INN_STQOH As Integer = 0
    Private _INN_PHQOH As Integer = 0
    Private _INN_FREE As Integer = 0
    Private _INN_SALEQTY As Integer = 0
    Private _INC_DOCODE As String = ""
    ''' <summary>
    ''' INN_ORIGINALMRP, DISPER and INN_RATE are independent Doubles. No property derives one from
    ''' another, so setting DISPER leaves INN_RATE and INN_ORIGINALMRP exactly as they were.
    ''' </summary>
    Private _INN_ORIGINALMRP As Double = 0.0
    Private _DISPER As Double = 0.0
    Private _ReqSlno As String = ""

    Public Property IT_CODE As String
        Get
            Return _IT_CODE
        End Get
        Set(ByVal value As String)
            _IT_CODE = value
        End Set
    End Property

    Public Property IT_NAME As String
        Get
            Return _IT_NAME
        End Get
        Set(ByVal value As String)
            _IT_NAME = value
        End Set
    End Property

    Public Property INN_QTY As Integer
        Get
            Return _INN_QTY
        End Get
        Set(ByVal value As Integer)
            _INN_QTY = value
        End Set
    End Property

    Public Property IND_DATE As Date
        Get
            Return _IND_DATE
        End Get
        Set(ByVal value As Date)
            _IND_DATE = value
        End Set
    End Property

    Public Property ST_CODE As String
        Get
            Return _ST_CODE
        End Get
        Set(ByVal value As String)
            _ST_CODE = value
        End Set
    End Property

    Public Property SU_CODE As String
        Get
            Return _SU_CODE
        End Get
        Set(ByVal value As String)
            _SU_CODE = value
        End Set
    End Property
    Public Property INN_ORDQTY As Integer
        Get
            Return _INN_ORDQTY
        End Get
        Set(ByVal value As Integer)
            _INN_ORDQTY = value
        End Set
    End Property

    Public Property ITN_SLNO As String
        Get
            Return _ITN_SLNO
        End Get
        Set(ByVal value As String)
            _ITN_SLNO = value
        End Set
    End Property

    Public Property INN_RATE As Double
        Get
            Return _INN_RATE
        End Get
        Set(ByVal value As Double)
            _INN_RATE = value
        End Set
    End Property

    Public Property INC_MHCODE As String
        Get
            Return _INC_MHCODE
        End Get
        Set(ByVal value As String)
            _INC_MHCODE = value
        End Set
    End Property

    Public Property Saved As Boolean
        Get
            Return _Saved
        End Get
        Set(ByVal value As Boolean)
            _Saved = value
        End Set
    End Property

    Public Property Removed As Boolean
        Get
            Return _Removed
        End Get
        Set(ByVal value As Boolean)
            _Removed = value
        End Set
    End Property

    Public Property INN_STQOH As Integer
        Get
            Return _INN_STQOH
        End Get
        Set(ByVal value As Integer)
            _INN_STQOH = value
        End Set
    End Property

    Public Property INN_PHQOH As Integer
        Get
            Return _INN_PHQOH
        End Get
        Set(ByVal value As Integer)
            _INN_PHQOH = value
        End Set
    End Property

    Public Property INN_FREE As Integer
        Get
            Return _INN_FREE
        End Get
        Set(ByVal value As Integer)
            _INN_FREE = value
        End Set
    End Property

    Public Property INN_SALEQTY As Integer
        Get
            Return _INN_SALEQTY
        End Get
        Set(ByVal value As Integer)
            _INN_SALEQTY = value
        End Set
    End Property

    Public Property INC_DOCODE As String
        Get
            Return _INC_DOCODE
        End Get
        Set(ByVal value As String)
            _INC_DOCODE = value
        End Set
    End Property

    Public Property INN_ORIGINALMRP As Double
        Get
            Return _INN_ORIGINALMRP
        End Get
        Set(ByVal value As Double)
            _INN_ORIGINALMRP = value
        End Set
    End Property

    Public Property DISPER As Double
        Get
            Return _DISPER
        End Get
        Set(ByVal value As Double)
            _DISPER = value
        End Set
    End Property

    Public Property ReqSlno As String
        Get
            Return _ReqSlno
        End Get
        Set(ByVal value As String)
            _ReqSlno = value
        End Set
    End Property

End Class
