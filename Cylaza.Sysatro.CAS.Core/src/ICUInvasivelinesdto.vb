' Carries a small record of two free-text entries plus the identifier, date and time members
' shared with the other classes here. Each value is a private field behind a read-write property
' with no logic, so values pass through unchanged and nothing is shared between instances.
Imports System
Public Class ICUInvasivelinesdto
    Private _IP_NO As String

    Public Property IP_NO() As String
        Get
            Return _IP_NO
        End Get
        Set(ByVal Value As String)
            _IP_NO = Value
        End Set
    End Property
    Private _DO_CODE As String
    Public Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(ByVal Value As String)
            _DO_CODE = Value
        End Set
    End Property
    Private _ICD_DATE As Date
    Public Property ICD_DATE() As Date
        Get
            Return _ICD_DATE
        End Get
        Set(ByVal Value As Date)
            _ICD_DATE = Value
        End Set
    End Property
    ''' <summary>
    ''' When unassigned, ICD_TIME reads back as Date.MinValue. Nothing here combines it with
    ''' ICD_DATE into one timestamp.
    ''' </summary>
    Private _ICD_TIME As Date
    Public Property ICD_TIME() As Date
        Get
            Return _ICD_TIME
        End Get
        Set(ByVal Value As Date)
            _ICD_TIME = Value
        End Set
    End Property
    ''' <summary>
    ''' Invasivelines and Incision each hold a single string. Several lines or sites must be packed
    ''' into that one text by the caller, because no list or separator is defined here.
    ''' </summary>
    Private _Invasivelines As String
    Public Property Invasivelines() As String
        Get
            Return _Invasivelines
        End Get
        Set(ByVal Value As String)
            _Invasivelines = Value
        End Set
    End Property
    Private _Incision As String
    Public Property Incision() As String
        Get
            Return _Incision
        End Get
        Set(ByVal Value As String)
            _Incision = Value
        End Set
    End Property
    Private _PT_NO As String
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal Value As String)
            _PT_NO = Value
        End Set
    End Property
    Private _US_CODE As String
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal Value As String)
            _US_CODE = Value
        End Set
    End Property
    ''' <summary>
    ''' Invasive_SLNO is accepted as any text, including Nothing, since the setter performs no
    ''' check.
    ''' </summary>
    Private _Invasive_SLNO As String
    Public Property Invasive_SLNO() As String
        Get
            Return _Invasive_SLNO
        End Get
        Set(ByVal Value As String)
            _Invasive_SLNO = Value
        End Set
    End Property
End Class
