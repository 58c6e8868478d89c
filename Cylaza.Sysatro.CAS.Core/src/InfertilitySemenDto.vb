''' <summary>
''' Holds one record as plain get/set properties over private fields, on top of the DTO base class;
''' it declares no constructor, so the implicit parameterless one is used. No field has an
''' initializer, so string properties read Nothing until set, ISN_SLNO reads 0 and ISD_DATE reads
''' DateTime.MinValue. A zero serial number or a minimum date therefore cannot be told apart from a
''' value that was never assigned. ISN_SLNO is the only Integer, and the other ISN_ values are
''' strings like the ISC_ ones, so any arithmetic on them needs the caller to parse the text first
''' and handle blank or non-numeric input.
''' </summary>
Public Class InfertilitySemenDto
    Inherits DTO
    Private _OPN_KEY As String
    Private _VSC_SLNO As String
    Private _PT_NO As String
    Private _DO_CODE As String
    Private _ISN_SLNO As Integer
    Private _ISD_DATE As DateTime
    Private _ISC_VOLUME As String
    Private _ISC_VISCOSITY As String
    Private _ISC_TOTSPERMCNT As String
    Private _ISN_ACTIVEMOT As String
    Private _ISN_SLUGGMOT As String
    Private _ISN_DEAD As String
    Private _ISC_PUS As String
    Private _ISC_RBC As String
    Private _ISN_NORMAL As String
    Private _ISN_ABNORMAL As String

    Public Property OPN_KEY() As String
        Get
            Return _OPN_KEY
        End Get
        Set(ByVal value As String)
            _OPN_KEY = value
        End Set
    End Property
    Public Property VSC_SLNO() As String
        Get
            Return _VSC_SLNO
        End Get
        Set(ByVal value As String)
            _VSC_SLNO = value
        End Set
    End Property
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal value As String)
            _PT_NO = value
        End Set
    End Property
    Public Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(ByVal value As String)
            _DO_CODE = value
        End Set
    End Property
    Public Property ISN_SLNO() As Integer
        Get
            Return _ISN_SLNO
        End Get
        Set(ByVal value As Integer)
            _ISN_SLNO = value
        End Set
    End Property
    Public Property ISD_DATE() As DateTime
        Get
            Return _ISD_DATE
        End Get
        Set(ByVal value As DateTime)
            _ISD_DATE = value
        End Set
    End Property
    Public Property ISC_VOLUME() As String
        Get
            Return _ISC_VOLUME
        End Get
        Set(ByVal value As String)
            _ISC_VOLUME = value
        End Set
    End Property
    Public Property ISC_VISCOSITY() As String
        Get
            Return _ISC_VISCOSITY
        End Get
        Set(ByVal value As String)
            _ISC_VISCOSITY = value
        End Set
    End Property
    Public Property ISC_TOTSPERMCNT() As String
        Get
            Return _ISC_TOTSPERMCNT
        End Get
        Set(ByVal value As String)
            _ISC_TOTSPERMCNT = value
        End Set
    End Property
    Public Property ISN_ACTIVEMOT() As String
        Get
            Return _ISN_ACTIVEMOT
        End Get
        Set(ByVal value As String)
            _ISN_ACTIVEMOT = value
        End Set
    End Property
    Public Property ISN_SLUGGMOT() As String
        Get
            Return _ISN_SLUGGMOT
        End Get
        Set(ByVal value As String)
            _ISN_SLUGGMOT = value
        End Set
    End Property
    Public Property ISN_DEAD() As String
        Get
            Return _ISN_DEAD
        End Get
        Set(ByVal value As String)
            _ISN_DEAD = value
        End Set
    End Property
    Public Property ISC_PUS() As String
        Get
            Return _ISC_PUS
        End Get
        Set(ByVal value As String)
            _ISC_PUS = value
        End Set
    End Property
    Public Property ISC_RBC() As String
        Get
            Return _ISC_RBC
        End Get
        Set(ByVal value As String)
            _ISC_RBC = value
        End Set
    End Property
    Public Property ISN_NORMAL() As String
        Get
            Return _ISN_NORMAL
        End Get
        Set(ByVal value As String)
            _ISN_NORMAL = value
        End Set
    End Property
    Public Property ISN_ABNORMAL() As String
        Get
            Return _ISN_ABNORMAL
        End Get
        Set(ByVal value As String)
            _ISN_ABNORMAL = value
        End Set
    End Property


End Class
