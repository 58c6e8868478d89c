' Holds a flat set of identifier and timestamp members plus six text values arranged as left/right
' pairs. Each value sits in a private field exposed through a read-write property with no logic,
' so callers set values and read them back unchanged. The only state is per instance, nothing is
' shared, and no call order matters. It carries the same IP_NO, DO_CODE, ICD_DATE, ICD_TIME, PT_NO
' and US_CODE members as the other record classes in this set, with Cardio_SLNO last.
Imports System
Public Class ICUCardioto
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
    ''' Both ICD_DATE and ICD_TIME read back as Date.MinValue when never assigned. Both are Date, so
    ''' any split between a day and a time of day is a convention of the callers, not something this
    ''' class enforces.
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
    ''' The three left/right pairs are independent strings. Nothing links a left value to its right
    ''' partner or requires both to be filled, so a record may carry one side only.
    ''' </summary>
    Private _Radialleft As String
    Public Property Radialleft() As String
        Get
            Return _Radialleft
        End Get
        Set(ByVal Value As String)
            _Radialleft = Value
        End Set
    End Property
    Private _Radialright As String
    Public Property Radialright() As String
        Get
            Return _Radialright
        End Get
        Set(ByVal Value As String)
            _Radialright = Value
        End Set
    End Property
    Private _Posterialleft As String
    Public Property Posterialleft() As String
        Get
            Return _Posterialleft
        End Get
        Set(ByVal Value As String)
            _Posterialleft = Value
        End Set
    End Property
    Private _Posterialright As String
    Public Property Posterialright() As String
        Get
            Return _Posterialright
        End Get
        Set(ByVal Value As String)
            _Posterialright = Value
        End Set
    End Property
    Private _Dorsalisleft As String
    Public Property Dorsalisleft() As String
        Get
            Return _Dorsalisleft
        End Get
        Set(ByVal Value As String)
            _Dorsalisleft = Value
        End Set
    End Property
    Private _Dorsalisright As String
    Public Property Dorsalisright() As String
        Get
            Return _Dorsalisright
        End Get
        Set(ByVal Value As String)
            _Dorsalisright = Value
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
    ''' Cardio_SLNO is a string, so any ordering by it is textual: "10" sorts before "9" unless the
    ''' values are padded to equal width.
    ''' </summary>
    Private _Cardio_SLNO As String
    Public Property Cardio_SLNO() As String
        Get
            Return _Cardio_SLNO
        End Get
        Set(ByVal Value As String)
            _Cardio_SLNO = Value
        End Set
    End Property
End Class
