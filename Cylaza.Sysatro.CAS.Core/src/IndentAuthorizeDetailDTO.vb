''' <summary>
''' Carries one item row as plain properties: each getter and setter reads or writes its own backing
''' field with no validation, conversion or events, so any value a caller assigns is stored as
''' given, including Nothing, a negative or a fractional number. Numeric fields start at zero and
''' both flags at False. The string fields have no initializer and stay Nothing until set.
''' </summary>
Public Class IndentAuthorizeDetailDTO
    Private _itnslno As String
    Private _itcode As String
    Private _itemname As String
    ''' <summary>
    ''' INN_QTY is Double here but Integer in IndentpreparationDetailDTO. Moving a value into that
    ''' field needs a conversion: CInt(2.5) gives 2 and CInt(3.5) gives 4, because Visual Basic
    ''' rounds halves to even.
    ''' </summary>
    Private _INN_QTY As Double = 0.0
    ''' <summary>
    ''' Saved and Removed are only stored here. Nothing in the class sets them, so their meaning
    ''' comes entirely from callers.
    ''' </summary>
    Private _Saved As Boolean = False
    Private _Removed As Boolean = False
    Private _INN_FREE As Integer = 0
    Private _INN_SALEQTY As Integer = 0
    Private _INN_RATE As Double = 0.0
    Private _sucode As String

    Public Property itnslno As String
        Get
            Return _itnslno
        End Get
        Set(ByVal value As String)
            _itnslno = value
        End Set
    End Property

    Public Property itcode As String
        Get
            Return _itcode
        End Get
        Set(ByVal value As String)
            _itcode = value
        End Set
    End Property

    Public Property itemname As String
        Get
            Return _itemname
        End Get
        Set(ByVal value As String)
            _itemname = value
        End Set
    End Property

    Public Property INN_QTY As Double
        Get
            Return _INN_QTY
        End Get
        Set(ByVal value As Double)
            _INN_QTY = value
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

    Public Property INN_RATE As Double
        Get
            Return _INN_RATE
        End Get
        Set(ByVal value As Double)
            _INN_RATE = value
        End Set
    End Property

    Public Property sucode As String
        Get
            Return _sucode
        End Get
        Set(ByVal value As String)
            _sucode = value
        End Set
    End Property

End Class
