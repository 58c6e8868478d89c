''' <summary>
''' Holds per-hospital portal settings as three string flags keyed by MhCode, on the DTO base type.
''' DefaultHospital has no field of its own and reads and writes the same storage as DefaultSetting.
''' </summary>
Public Class PortalHospitalSettingsDTO
    Inherits DTO

    Private _MhCode As String
    ''' <summary>
    ''' The setter accepts any string, and nothing restricts the value to a Y/N pair.
    ''' </summary>
    Private _ShowInPatientPortal As String
    Private _DefaultSetting As String

    Public Property MhCode() As String
        Get
            Return _MhCode
        End Get
        Set(Value As String)
            _MhCode = Value
        End Set
    End Property

    Public Property ShowInPatientPortal() As String
        Get
            Return _ShowInPatientPortal
        End Get
        Set(Value As String)
            _ShowInPatientPortal = Value
        End Set
    End Property

    Public Property DefaultSetting() As String
        Get
            Return _DefaultSetting
        End Get
        Set(Value As String)
            _DefaultSetting = Value
        End Set
    End Property

    ''' <summary>
    ''' "Y" marks the default hospital; the same value as DefaultSetting.
    ''' </summary>
    Public Property DefaultHospital() As String
        Get
            ' Because both properties share _DefaultSetting, whichever of the two was assigned
            ' last decides what both return.
            Return _DefaultSetting
        End Get
        Set(Value As String)
            _DefaultSetting = Value
        End Set
    End Property
End Class
