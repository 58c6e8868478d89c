' Holds one record of five care-activity text entries plus the shared identifier, date and time
' members, each as a private field behind a plain read-write property. No member validates or
' derives anything, so the object keeps what callers assign until it is read. No state or call
' order links instances.
Imports System
Public Class ICUSuctondto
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
    ''' ICD_TIME is a separate Date that reads back as Date.MinValue when unset. Its date part is
    ''' not synchronised with ICD_DATE.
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
    ''' Suction, CoughBreath, Positioning, MouthCare and MDVisit are strings, so any yes/no mark or
    ''' note text is stored exactly. The class does not define which values count as done.
    ''' </summary>
    Private _Suction As String
    Public Property Suction() As String
        Get
            Return _Suction
        End Get
        Set(ByVal Value As String)
            _Suction = Value
        End Set
    End Property
    Private _CoughBreath As String
    Public Property CoughBreath() As String
        Get
            Return _CoughBreath
        End Get
        Set(ByVal Value As String)
            _CoughBreath = Value
        End Set
    End Property
    Private _Positioning As String
    Public Property Positioning() As String
        Get
            Return _Positioning
        End Get
        Set(ByVal Value As String)
            _Positioning = Value
        End Set
    End Property
    Private _MouthCare As String
    Public Property MouthCare() As String
        Get
            Return _MouthCare
        End Get
        Set(ByVal Value As String)
            _MouthCare = Value
        End Set
    End Property
    Private _MDVisit As String
    Public Property MDVisit() As String
        Get
            Return _MDVisit
        End Get
        Set(ByVal Value As String)
            _MDVisit = Value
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
    ''' Suction_SLNO closes the record like the other *_SLNO members. It is text, so blank or
    ''' repeated values are not rejected here.
    ''' </summary>
    Private _Suction_SLNO As String
    Public Property Suction_SLNO() As String
        Get
            Return _Suction_SLNO
        End Get
        Set(ByVal Value As String)
            _Suction_SLNO = Value
        End Set
    End Property
End Class
