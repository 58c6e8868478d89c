''' <summary>
''' Bundles eleven read-write values, nine strings and two Dates, on top of the DTO base type. Each
''' property simply stores and returns its own backing field. No property touches another, so there
''' is no required order of assignment and no consistency check between related values such as the
''' two dates.
''' </summary>
Public Class MRDChartInDto
    Inherits DTO
    ''' <summary>
    ''' All string fields default to an empty string, so reads on a new instance return "" instead
    ''' of Nothing.
    ''' </summary>
    Private _PTNO As String = ""
    ''' <summary>
    ''' CHDDATE and CHDOUT are separate Date fields with no initializer. Each reads as
    ''' DateTime.MinValue until assigned, and nothing here compares one with the other.
    ''' </summary>
    Private _CHDDATE As Date
    Private _CHCSLNO As String = ""
    Private _USCODE As String = ""
    Private _CHCMHCODE As String = ""
    Private _CHDOUT As Date
    Private _VSCSLNO As String = ""
    Private _CHCTYPE As String = ""
    Private _DOCODE As String = ""
    ''' <summary>
    ''' CHKINSLNO and Rack follow the same pattern: plain storage with no trimming, length limit or
    ''' format check, so any string, including Nothing, is kept as given.
    ''' </summary>
    Private _CHKINSLNO As String = ""
    Private _Rack As String = ""

    Public Property PTNO() As String
        Get
            Return _PTNO
        End Get
        Set(ByVal value As String)
            _PTNO = value
        End Set
    End Property
    Public Property CHDDATE() As Date
        Get
            Return _CHDDATE
        End Get
        Set(ByVal value As Date)
            _CHDDATE = value
        End Set
    End Property
    Public Property CHCSLNO() As String
        Get
            Return _CHCSLNO
        End Get
        Set(ByVal value As String)
            _CHCSLNO = value
        End Set
    End Property
    Public Property USCODE() As String
        Get
            Return _USCODE
        End Get
        Set(ByVal value As String)
            _USCODE = value
        End Set
    End Property
    Public Property CHCMHCODE() As String
        Get
            Return _CHCMHCODE
        End Get
        Set(ByVal value As String)
            _CHCMHCODE = value
        End Set
    End Property
    Public Property CHDOUT() As Date
        Get
            Return _CHDOUT
        End Get
        Set(ByVal value As Date)
            _CHDOUT = value
        End Set
    End Property
    Public Property VSCSLNO() As String
        Get
            Return _VSCSLNO
        End Get
        Set(ByVal value As String)
            _VSCSLNO = value
        End Set
    End Property
    Public Property CHCTYPE() As String
        Get
            Return _CHCTYPE
        End Get
        Set(ByVal value As String)
            _CHCTYPE = value
        End Set
    End Property
    Public Property DOCODE() As String
        Get
            Return _DOCODE
        End Get
        Set(ByVal value As String)
            _DOCODE = value
        End Set
    End Property
    Public Property CHKINSLNO() As String
        Get
            Return _CHKINSLNO
        End Get
        Set(ByVal value As String)
            _CHKINSLNO = value
        End Set
    End Property
    Public Property Rack() As String
        Get
            Return _Rack
        End Get
        Set(ByVal value As String)
            _Rack = value
        End Set
    End Property
End Class
