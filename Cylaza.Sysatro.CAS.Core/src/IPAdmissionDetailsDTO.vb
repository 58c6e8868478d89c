' Carries a group of codes, flags, a date and decimal amounts as read/write properties on a DTO
' subclass, each backed by a private field that its getter returns and its setter overwrites
' without validation. Every String field starts as an empty string and each Decimal at 0, so a
' freshly built instance never returns Nothing from a string property unless a caller assigns
' Nothing. The date field has no initializer and starts at DateTime's default value.
Imports System

Public Class IPAdmissionDetailsDTO
    Inherits DTO


    ''' <summary>
    ''' DateTime is a value type and has no initializer here, so an unset svd_date reads as
    ''' DateTime's default rather than Nothing.
    ''' </summary>
    Private _svd_date As DateTime

    Public Property svd_date() As DateTime
        Get
            Return _svd_date
        End Get
        Set(ByVal value As DateTime)
            _svd_date = value
        End Set
    End Property

    ''' <summary>
    ''' [String] is the bracket-escaped spelling of the String type and behaves exactly like String;
    ''' the empty-string initializer means rc_code reads "" rather than Nothing until it is set.
    ''' </summary>
    Private _rc_code As [String] = ""

    Public Property rc_code() As [String]
        Get
            Return _rc_code
        End Get
        Set(ByVal value As [String])
            _rc_code = value
        End Set
    End Property

    Private _ou_code As [String] = ""

    Public Property ou_code() As [String]
        Get
            Return _ou_code
        End Get
        Set(ByVal value As [String])
            _ou_code = value
        End Set
    End Property

    Private _bd_Code As [String] = ""

    Public Property bd_Code() As [String]
        Get
            Return _bd_Code
        End Get
        Set(ByVal value As [String])
            _bd_Code = value
        End Set
    End Property

    Private _do_code As [String] = ""

    Public Property do_code() As [String]
        Get
            Return _do_code
        End Get
        Set(ByVal value As [String])
            _do_code = value
        End Set
    End Property

    Private _pd_code As [String] = ""

    Public Property pd_code() As [String]
        Get
            Return _pd_code
        End Get
        Set(ByVal value As [String])
            _pd_code = value
        End Set
    End Property

    ''' <summary>
    ''' The explicit 0 matches Decimal's default. No property multiplies svn_qty by svn_rate or by
    ''' any other field, so any total has to be computed by the caller.
    ''' </summary>
    Private _svn_qty As Decimal = 0

    Public Property svn_qty() As Decimal
        Get
            Return _svn_qty
        End Get
        Set(ByVal value As Decimal)
            _svn_qty = value
        End Set
    End Property

    Private _svn_rate As Decimal = 0

    Public Property svn_rate() As Decimal
        Get
            Return _svn_rate
        End Get
        Set(ByVal value As Decimal)
            _svn_rate = value
        End Set
    End Property

    Private _sv_slno As [String] = ""

    Public Property sv_slno() As [String]
        Get
            Return _sv_slno
        End Get
        Set(ByVal value As [String])
            _sv_slno = value
        End Set
    End Property

    Private _svc_cancel As [String] = ""

    Public Property svc_cancel() As [String]
        Get
            Return _svc_cancel
        End Get
        Set(ByVal value As [String])
            _svc_cancel = value
        End Set
    End Property

    Private _ipno As [String] = ""

    Public Property ipno() As [String]
        Get
            Return _ipno
        End Get
        Set(ByVal value As [String])
            _ipno = value
        End Set
    End Property

    Private _svc_flag As [String] = ""

    Public Property svc_flag() As [String]
        Get
            Return _svc_flag
        End Get
        Set(ByVal value As [String])
            _svc_flag = value
        End Set
    End Property

    Private _mhcode As String = ""

    Public Property mhcode As String
        Get
            Return _mhcode
        End Get
        Set(ByVal value As String)
            _mhcode = value
        End Set
    End Property

    ''' <summary>
    ''' hospitalrate is stored independently of svn_rate, so setting one never changes the other.
    ''' </summary>
    Private _hospitalrate As Decimal = 0
    Public Property hospitalrate() As Decimal
        Get
            Return _hospitalrate
        End Get
        Set(ByVal value As Decimal)
            _hospitalrate = value
        End Set
    End Property


    Private _RPC_SCHEME As String = ""
    Public Property RPC_SCHEME() As String
        Get
            Return _RPC_SCHEME
        End Get
        Set(ByVal value As String)
            _RPC_SCHEME = value
        End Set
    End Property

End Class
