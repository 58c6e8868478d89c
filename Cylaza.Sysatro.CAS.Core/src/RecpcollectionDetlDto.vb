' Holds fifteen values as plain get/set properties, with each backing field declared just above
' its property. There is no constructor, so a new instance starts with every String at Nothing,
' rcnSl at 0, PayDate1 at DateTime.MinValue and chkrej at False. Unlike the DTOs that initialise
' strings to "", calling a string method on a property that was never assigned throws
' NullReferenceException. NotInheritable stops any class from deriving from it.
Option Strict On
Option Explicit On

Public NotInheritable Class RecpcollectionDetlDto


    Private _rccslno As String
    Public Property rccslno() As String
        Get
            Return _rccslno
        End Get
        Set(ByVal value As String)
            _rccslno = value
        End Set
    End Property

    Private _Batchno As String
    Public Property Batchno() As String
        Get
            Return _Batchno
        End Get
        Set(ByVal value As String)
            _Batchno = value
        End Set
    End Property

    Private _Modules As String
    Public Property Modules() As String
        Get
            Return _Modules
        End Get
        Set(ByVal value As String)
            _Modules = value
        End Set
    End Property

    ''' <summary>
    ''' rcnSl is an Int32 while rccslno and rcno are Strings; nothing here converts between them or
    ''' keeps them related.
    ''' </summary>
    Private _rcnSl As Int32
    Public Property rcnSl() As Int32
        Get
            Return _rcnSl
        End Get
        Set(ByVal value As Int32)
            _rcnSl = value
        End Set
    End Property

    Private _rcno As String
    Public Property rcno() As String
        Get
            Return _rcno
        End Get
        Set(ByVal value As String)
            _rcno = value
        End Set
    End Property

    Private _bmcSlno As String
    Public Property bmcSlno() As String
        Get
            Return _bmcSlno
        End Get
        Set(ByVal value As String)
            _bmcSlno = value
        End Set
    End Property

    Private _cuscode As String
    Public Property cuscode() As String
        Get
            Return _cuscode
        End Get
        Set(ByVal value As String)
            _cuscode = value
        End Set
    End Property

    ''' <summary>
    ''' PayDate1 and strpaydate are stored separately; setting one does not update the other, so the
    ''' two can disagree.
    ''' </summary>
    Private _PayDate1 As DateTime
    Public Property PayDate1() As DateTime
        Get
            Return _PayDate1
        End Get
        Set(ByVal value As DateTime)
            _PayDate1 = value
        End Set
    End Property


    ''' <summary>
    ''' Starts False because Boolean defaults to False and no constructor changes it.
    ''' </summary>
    Private _chkrej As Boolean
    Public Property chkrej() As Boolean
        Get
            Return _chkrej
        End Get
        Set(ByVal value As Boolean)
            _chkrej = value
        End Set
    End Property

    Private _MHcode As String


    Public Property MHcode() As String
        Get
            Return _MHcode
        End Get
        Set(ByVal value As String)
            _MHcode = value
        End Set
    End Property

    Private _strferenceno As String

    Public Property strferenceno() As String
        Get
            Return _strferenceno
        End Get
        Set(ByVal value As String)
            _strferenceno = value
        End Set
    End Property


    Private _strpaydate As String
    Public Property strpaydate() As String
        Get
            Return _strpaydate
        End Get
        Set(ByVal value As String)
            _strpaydate = value
        End Set
    End Property

    Private _remno As String
    Public Property remno() As String
        Get
            Return _remno
        End Get
        Set(ByVal value As String)
            _remno = value
        End Set
    End Property

    ''' <summary>
    ''' orginaltot and oribalamt are Strings, so arithmetic on them needs an explicit conversion
    ''' under Option Strict; a Nothing, empty or non-numeric value fails only at that conversion,
    ''' for example Decimal.Parse("") throws FormatException.
    ''' </summary>
    Private _orginaltot As String
    Public Property orginaltot() As String
        Get
            Return _orginaltot
        End Get
        Set(ByVal value As String)
            _orginaltot = value
        End Set
    End Property

    Private _oribalamt As String
    Public Property oribalamt() As String
        Get
            Return _oribalamt
        End Get
        Set(ByVal value As String)
            _oribalamt = value
        End Set
    End Property

End Class
