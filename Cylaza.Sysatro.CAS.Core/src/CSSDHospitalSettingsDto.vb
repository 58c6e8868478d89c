' Holds hospital-level settings as five read/write properties, each backed by a private field with
' a default, so a new instance already has usable values. Each getter returns by assigning to the
' property name, and each setter stores the value exactly as given, with no checks.
Imports System

Public Class CSSDHospitalSettingsDto

#Region " Private Variables "
    ''' <summary>
    ''' The strings start as "" rather than Nothing, so reading them before they are set gives an
    ''' empty string, not a null reference.
    ''' </summary>
    Private _HospitalCode As String = ""
    Private _HospitalName As String = ""
    Private _CentralHospital As Boolean = False
    ''' <summary>
    ''' The default is 4, and the setter accepts any integer with no range check.
    ''' </summary>
    Private _FinYearStartingMonth As Integer = 4
    ''' <summary>
    ''' The default is 2, and the setter stores any integer as given, including zero or negatives.
    ''' </summary>
    Private _HospitalDecimal As Integer = 2
#End Region

#Region " Public Get/Set Properties "

    Public Property HospitalCode() As String
        Get
            HospitalCode = _HospitalCode
        End Get
        Set(ByVal value As String)
            _HospitalCode = value
        End Set
    End Property

    Public Property HospitalName() As String
        Get
            HospitalName = _HospitalName
        End Get
        Set(ByVal value As String)
            _HospitalName = value
        End Set
    End Property


    Public Property CentralHospital() As Boolean
        Get
            CentralHospital = _CentralHospital
        End Get
        Set(ByVal value As Boolean)
            _CentralHospital = value
        End Set
    End Property

    Public Property FinYearStartingMonth() As Integer
        Get
            FinYearStartingMonth = _FinYearStartingMonth
        End Get
        Set(ByVal value As Integer)
            _FinYearStartingMonth = value
        End Set
    End Property

    Public Property HospitalDecimal() As Integer
        Get
            HospitalDecimal = _HospitalDecimal
        End Get
        Set(ByVal value As Integer)
            _HospitalDecimal = value
        End Set
    End Property

#End Region


End Class
