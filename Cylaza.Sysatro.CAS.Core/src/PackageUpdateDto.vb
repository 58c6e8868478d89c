''' <summary>
''' Carries values for updating a package: separate billing and package status strings, a serial
''' number, a count and a code. It also holds an approval date, closing user and closing date, a
''' patient number, MhCode and IP. It does not inherit DTO, and no field has an initializer, so
''' every string reads Nothing and approveddt reads Date.MinValue until assigned.
''' </summary>
Public Class PackageUpdateDto
    ''' <summary>
    ''' The two status values are stored separately, and setting one never changes the other.
    ''' </summary>
    Private _pkcstatusforbilling As String
    Private _pkcstatusforpackage As String
    Private _bmcpk_bmcslno As String
    ''' <summary>
    ''' The count is held as a String, so a caller must convert it before doing any arithmetic with
    ''' it.
    ''' </summary>
    Private _bmccount As String
    Private _pdcode As String
    Private _approveddt As Date
    Private _MhCode As String
    Private _IP As String
    Private _CLOSEDUSCODE As String
    ''' <summary>
    ''' The closing date is a String while approveddt is a Date, so this one starts as Nothing
    ''' rather than Date.MinValue.
    ''' </summary>
    Private _CLOSEDDATE As String
    Private _pt_no As String

    Public Property pkcstatusforbilling() As String
        Get
            Return Me._pkcstatusforbilling
        End Get
        Set(ByVal value As String)
            Me._pkcstatusforbilling = value
        End Set
    End Property

    Public Property pkcstatusforpackage() As String
        Get
            Return Me._pkcstatusforpackage
        End Get
        Set(ByVal value As String)
            Me._pkcstatusforpackage = value
        End Set
    End Property

    Public Property bmcpk_bmcslno() As String
        Get
            Return Me._bmcpk_bmcslno
        End Get
        Set(ByVal value As String)
            Me._bmcpk_bmcslno = value
        End Set
    End Property

    Public Property bmccount() As String
        Get
            Return Me._bmccount
        End Get
        Set(ByVal value As String)
            Me._bmccount = value
        End Set
    End Property

    Public Property pdcode() As String
        Get
            Return Me._pdcode
        End Get
        Set(ByVal value As String)
            Me._pdcode = value
        End Set
    End Property

    Public Property approveddt() As Date
        Get
            Return Me._approveddt
        End Get
        Set(ByVal value As Date)
            Me._approveddt = value
        End Set
    End Property
    Public Property MhCode() As String
        Get
            Return _MhCode
        End Get
        Set(ByVal value As String)
            _MhCode = value
        End Set
    End Property
    Public Property IP() As String
        Get
            Return _IP
        End Get
        Set(ByVal value As String)
            _IP = value
        End Set
    End Property

    Public Property CLOSEDUSCODE() As String
        Get
            Return _CLOSEDUSCODE
        End Get
        Set(ByVal value As String)
            _CLOSEDUSCODE = value
        End Set
    End Property

    Public Property CLOSEDDATE() As String
        Get
            Return _CLOSEDDATE
        End Get
        Set(ByVal value As String)
            _CLOSEDDATE = value
        End Set
    End Property
    Public Property pt_no() As String
        Get
            Return Me._pt_no
        End Get
        Set(ByVal value As String)
            Me._pt_no = value
        End Set
    End Property
End Class
