' Holds one record of drainage-related text values with identifiers, a date and a time, each in a
' private field behind a plain read-write property. Nothing is computed or checked: a setter
' overwrites its field and a getter returns it. Callers fill the object and hand it on. No state
' is shared between instances and no call order is required.
Imports System

Public Class ICUDraindto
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
    ''' ICD_TIME defaults to Date.MinValue like ICD_DATE, and nothing here joins the two into a
    ''' single timestamp.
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
    ''' GINASOGASTRIC through DRAIN2 are strings, so an amount like "250" or "250 ml" is kept
    ''' verbatim. Summing them across entries needs the caller to parse them first.
    ''' </summary>
    Private _GINASOGASTRIC As String
    Public Property GINASOGASTRIC() As String
        Get
            Return _GINASOGASTRIC
        End Get
        Set(ByVal Value As String)
            _GINASOGASTRIC = Value
        End Set
    End Property
    Private _GINASOGASDRAINAGE As String
    Public Property GINASOGASDRAINAGE() As String
        Get
            Return _GINASOGASDRAINAGE
        End Get
        Set(ByVal Value As String)
            _GINASOGASDRAINAGE = Value
        End Set
    End Property
    Private _RENALURINE As String
    Public Property RENALURINE() As String
        Get
            Return _RENALURINE
        End Get
        Set(ByVal Value As String)
            _RENALURINE = Value
        End Set
    End Property
    Private _CHESTTUBES As String
    Public Property CHESTTUBES() As String
        Get
            Return _CHESTTUBES
        End Get
        Set(ByVal Value As String)
            _CHESTTUBES = Value
        End Set
    End Property
    ''' <summary>
    ''' DRAIN1 and DRAIN2 are two fixed slots. A third drain has no member here, and either slot may
    ''' stay Nothing.
    ''' </summary>
    Private _DRAIN1 As String
    Public Property DRAIN1() As String
        Get
            Return _DRAIN1
        End Get
        Set(ByVal Value As String)
            _DRAIN1 = Value
        End Set
    End Property
    Private _DRAIN2 As String
    Public Property DRAIN2() As String
        Get
            Return _DRAIN2
        End Get
        Set(ByVal Value As String)
            _DRAIN2 = Value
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
    ''' Drain_SLNO is text, so it compares as a string: under ordinal ordering "2" comes after "10".
    ''' </summary>
    Private _Drain_SLNO As String
    Public Property Drain_SLNO() As String
        Get
            Return _Drain_SLNO
        End Get
        Set(ByVal Value As String)
            _Drain_SLNO = Value
        End Set
    End Property
End Class
