''' <summary>
''' Holds one log entry as text fields plus a single Date, inheriting from DTO, with every property
''' a direct wrapper over its private field. All string fields start as empty strings, so a partly
''' filled entry never carries Nothing. APD_DOCDATE is the only value-type date and starts at
''' Date.MinValue. No property validates or formats its input, so the caller decides how the before
''' and after values, users and machines are written.
''' </summary>
Public Class ApplogDto
    Inherits DTO
    Private _APC_MODULE As String = ""
    Public Property APC_MODULE() As String
        Get
            Return _APC_MODULE
        End Get
        Set(ByVal value As String)
            _APC_MODULE = value
        End Set
    End Property


    ''' <summary>
    ''' APD_DATE is a String while APD_DOCDATE is a Date, so APD_DATE keeps whatever text format the
    ''' caller chose, and sorting or comparing it is textual: for example, "10/01" sorts before
    ''' "9/30" because "1" precedes "9".
    ''' </summary>
    Private _APD_DATE As String = ""
    Public Property APD_DATE() As String
        Get
            Return _APD_DATE
        End Get
        Set(ByVal value As String)
            _APD_DATE = value
        End Set
    End Property

    Private _APC_DOCNO As String = ""
    Public Property APC_DOCNO() As String
        Get
            Return _APC_DOCNO
        End Get
        Set(ByVal value As String)
            _APC_DOCNO = value
        End Set
    End Property

    ''' <summary>
    ''' If APD_DOCDATE is never assigned it stays at Date.MinValue, which is a valid Date and raises
    ''' no error when stored or printed, so an unset value is easy to miss.
    ''' </summary>
    Private _APD_DOCDATE As Date
    Public Property APD_DOCDATE() As Date
        Get
            Return _APD_DOCDATE
        End Get
        Set(ByVal value As Date)
            _APD_DOCDATE = value
        End Set
    End Property

    Private _APC_TYPE As String = ""
    Public Property APC_TYPE() As String
        Get
            Return _APC_TYPE
        End Get
        Set(ByVal value As String)
            _APC_TYPE = value
        End Set
    End Property

    ''' <summary>
    ''' APC_BEFORE and APC_AFTER are unbounded strings; nothing here truncates or compares them, so
    ''' an entry whose two values are equal is still accepted.
    ''' </summary>
    Private _APC_BEFORE As String = ""
    Public Property APC_BEFORE() As String
        Get
            Return _APC_BEFORE
        End Get
        Set(ByVal value As String)
            _APC_BEFORE = value
        End Set
    End Property

    Private _APC_ACTION As String = ""
    Public Property APC_ACTION() As String
        Get
            Return _APC_ACTION
        End Get
        Set(ByVal value As String)
            _APC_ACTION = value
        End Set
    End Property

    Private _APC_AFTER As String = ""
    Public Property APC_AFTER() As String
        Get
            Return _APC_AFTER
        End Get
        Set(ByVal value As String)
            _APC_AFTER = value
        End Set
    End Property

    Private _PT_NO As String = ""
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal value As String)
            _PT_NO = value
        End Set
    End Property

    Private _US_CODE As String = ""
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property

    Private _APC_REASON As String = ""
    Public Property APC_REASON() As String
        Get
            Return _APC_REASON
        End Get
        Set(ByVal value As String)
            _APC_REASON = value
        End Set
    End Property

    Private _DA_CODE As String = ""
    Public Property DA_CODE() As String
        Get
            Return _DA_CODE
        End Get
        Set(ByVal value As String)
            _DA_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' CREATED_US_CODE is kept apart from US_CODE, and the class never copies one into the other,
    ''' so each must be set on its own.
    ''' </summary>
    Private _CREATED_US_CODE As String = ""
    Public Property CREATED_US_CODE() As String
        Get
            Return _CREATED_US_CODE
        End Get
        Set(ByVal value As String)
            _CREATED_US_CODE = value
        End Set
    End Property

    Private _apc_mhcode As String = ""
    Public Property apc_mhcode() As String
        Get
            Return _apc_mhcode
        End Get
        Set(ByVal value As String)
            _apc_mhcode = value
        End Set
    End Property


    Private _APC_MACHINE As String = ""
    Public Property APC_MACHINE() As String
        Get
            Return _APC_MACHINE
        End Get
        Set(ByVal value As String)
            _APC_MACHINE = value
        End Set
    End Property

    Private _APC_OSUSER As String = ""
    Public Property APC_OSUSER() As String
        Get
            Return _APC_OSUSER
        End Get
        Set(ByVal value As String)
            _APC_OSUSER = value
        End Set
    End Property

    Private _APC_MODULEFROM As String = ""

    Public Property APC_MODULEFROM() As String
        Get
            Return _APC_MODULEFROM
        End Get
        Set(ByVal value As String)
            _APC_MODULEFROM = value
        End Set
    End Property

End Class
