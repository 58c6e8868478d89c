' Holds a flat set of identifier, date and free-text values, each in a private field behind a
' public read-write property. No member validates, converts or computes anything. Each getter
' returns its field and each setter overwrites it, so the object keeps only what the caller last
' assigned. There is no shared or static state, so instances are independent and the properties
' can be set in any order. Members that are never assigned keep their type defaults: Nothing for
' strings and Date.MinValue for dates.
Imports System

Public Class ICUCardioVasculardto

    ''' <summary>
    ''' IP_NO, PT_NO, US_CODE, MHCODE and Cardio_SLNO are plain strings. Nothing here checks their
    ''' format, pads them or ties them to each other, so any key matching is left to the code that
    ''' fills and reads the object.
    ''' </summary>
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
    ''' <summary>
    ''' Date is a value type, so this stays at Date.MinValue until it is assigned. A reader cannot
    ''' tell an unset date from one that was deliberately set to that minimum.
    ''' </summary>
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
    ''' ICD_TIME is a full Date, not a TimeSpan, so it always carries a date part. A value built
    ''' from a time alone, such as #10:30 AM#, holds the default date part with 10:30 as its time.
    ''' Nothing here merges it with ICD_DATE.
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
    Private _Color As String
    Public Property Color() As String
        Get
            Return _Color
        End Get
        Set(ByVal Value As String)
            _Color = Value
        End Set
    End Property
    ''' <summary>
    ''' Temperature is text, so a reading such as "37.5" is kept as typed, with no parsing, unit or
    ''' range check. Any numeric comparison needs the caller to convert it first.
    ''' </summary>
    Private _Temperature As String
    Public Property Temperature() As String
        Get
            Return _Temperature
        End Get
        Set(ByVal Value As String)
            _Temperature = Value
        End Set
    End Property
    Private _HSound As String
    Public Property HSound() As String
        Get
            Return _HSound
        End Get
        Set(ByVal Value As String)
            _HSound = Value
        End Set
    End Property
    Private _Edema As String
    Public Property Edema() As String
        Get
            Return _Edema
        End Get
        Set(ByVal Value As String)
            _Edema = Value
        End Set
    End Property
    Private _Rhythm As String
    Public Property Rhythm() As String
        Get
            Return _Rhythm
        End Get
        Set(ByVal Value As String)
            _Rhythm = Value
        End Set
    End Property
    Private _MHCODE As String
    Public Property MHCODE() As String
        Get
            Return _MHCODE
        End Get
        Set(ByVal Value As String)
            _MHCODE = Value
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
    Private _Cardio_SLNO As String
    Public Property Cardio_SLNO() As String
        Get
            Return _Cardio_SLNO
        End Get
        Set(ByVal Value As String)
            _Cardio_SLNO = Value
        End Set
    End Property

    ''' <summary>
    ''' The respiratory and GI members below follow the same pattern. The setter stores whatever
    ''' reference it receives, including Nothing or an empty string, and the getter hands it back
    ''' unchanged.
    ''' </summary>
    Private _RESPIRATIONS As String
    Public Property RESPIRATIONS() As String
        Get
            Return _RESPIRATIONS
        End Get
        Set(ByVal Value As String)
            _RESPIRATIONS = Value
        End Set
    End Property

    Private _RESPBREATHSOUND As String
    Public Property RESPBREATHSOUND() As String
        Get
            Return _RESPBREATHSOUND
        End Get
        Set(ByVal Value As String)
            _RESPBREATHSOUND = Value
        End Set
    End Property

    Private _RESPSPUTUM As String
    Public Property RESPSPUTUM() As String
        Get
            Return _RESPSPUTUM
        End Get
        Set(ByVal Value As String)
            _RESPSPUTUM = Value
        End Set
    End Property

    Private _RESPCOUGH As String
    Public Property RESPCOUGH() As String
        Get
            Return _RESPCOUGH
        End Get
        Set(ByVal Value As String)
            _RESPCOUGH = Value
        End Set
    End Property

    Private _GIABDOMEN As String
    Public Property GIABDOMEN() As String
        Get
            Return _GIABDOMEN
        End Get
        Set(ByVal Value As String)
            _GIABDOMEN = Value
        End Set
    End Property
    Private _GIBOWELSOUNDS As String
    Public Property GIBOWELSOUNDS() As String
        Get
            Return _GIBOWELSOUNDS
        End Get
        Set(ByVal Value As String)
            _GIBOWELSOUNDS = Value
        End Set
    End Property


End Class
