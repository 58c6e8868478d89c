''' <summary>
''' Sealed DTO subclass holding one purchase-tax row: four strings and three Int32 values, each a
''' plain get/set with no checks. No field has an initializer, so on a new instance st_code,
''' st_name, mc_code and mh_code read Nothing, and st_acc, nccntr_code and stn_retac read 0.
''' </summary>
Public NotInheritable Class FIPurchaseTax : Inherits DTO
    Private _st_code As String
    Private _st_name As String
    Private _mc_code As String
    ''' <summary>
    ''' Because Int32 fields default to 0, a 0 in st_acc, nccntr_code or stn_retac looks the same as
    ''' a value that was never assigned.
    ''' </summary>
    Private _st_acc As Int32
    Private _nccntr_code As Int32
    Private _mh_code As String
    Private _stn_retac As Int32
    Public Property st_code() As String
        Get
            Return _st_code
        End Get
        Set(ByVal Value As String)
            _st_code = Value
        End Set
    End Property
    Public Property st_name() As String
        Get
            Return _st_name
        End Get
        Set(ByVal Value As String)
            _st_name = Value
        End Set
    End Property
    Public Property mc_code() As String
        Get
            Return _mc_code
        End Get
        Set(ByVal Value As String)
            _mc_code = Value
        End Set
    End Property
    Public Property st_acc() As Int32
        Get
            Return _st_acc
        End Get
        Set(ByVal Value As Int32)
            _st_acc = Value
        End Set
    End Property
    Public Property nccntr_code() As Int32
        Get
            Return _nccntr_code
        End Get
        Set(ByVal Value As Int32)
            _nccntr_code = Value
        End Set
    End Property
    Public Property mh_code() As String
        Get
            Return _mh_code
        End Get
        Set(ByVal Value As String)
            _mh_code = Value
        End Set
    End Property
    Public Property stn_retac() As Int32
        Get
            Return _stn_retac
        End Get
        Set(ByVal Value As Int32)
            _stn_retac = Value
        End Set
    End Property
End Class
