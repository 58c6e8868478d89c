' Holds one record of numeric settings and measurements along with a mode text, identifiers, a
' date and a time, each in a private field behind a read-write property. The numeric members are
' Decimal, so fractional readings are kept in base 10 without binary rounding. Nothing checks
' units or ranges, and unset values read as 0. Getters and setters are pass-through only,
' instances share no state, and no call order is required.
Imports System
Public Class ICUVentilatorAbbsdto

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
    ''' ICC_MODE sits between DO_CODE and ICD_DATE and is the only non-identifier text member in
    ''' this class. Any text, including Nothing, is accepted.
    ''' </summary>
    Private _ICC_MODE As String
    Public Property ICC_MODE() As String
        Get
            Return _ICC_MODE
        End Get
        Set(ByVal Value As String)
            _ICC_MODE = Value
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
    ''' Each ICN_ Decimal defaults to 0, so a field that was never assigned reads back the same as
    ''' one set to 0. Callers that need to tell the two apart must track that themselves.
    ''' </summary>
    Private _ICN_BE As Decimal
    Public Property ICN_BE() As Decimal
        Get
            Return _ICN_BE
        End Get
        Set(ByVal Value As Decimal)
            _ICN_BE = Value
        End Set
    End Property
    Private _ICN_BEEPFIRST As Decimal
    Public Property ICN_BEEPFIRST() As Decimal
        Get
            Return _ICN_BEEPFIRST
        End Get
        Set(ByVal Value As Decimal)
            _ICN_BEEPFIRST = Value
        End Set
    End Property
    Private _ICN_BEEPSECOND As Decimal
    Public Property ICN_BEEPSECOND() As Decimal
        Get
            Return _ICN_BEEPSECOND
        End Get
        Set(ByVal Value As Decimal)
            _ICN_BEEPSECOND = Value
        End Set
    End Property
    ''' <summary>
    ''' ICN_FIO2 accepts any Decimal, so 0.4 and 40 are both stored as given. Which scale is used is
    ''' a caller convention that this class does not enforce.
    ''' </summary>
    Private _ICN_FIO2 As Decimal
    Public Property ICN_FIO2() As Decimal
        Get
            Return _ICN_FIO2
        End Get
        Set(ByVal Value As Decimal)
            _ICN_FIO2 = Value
        End Set
    End Property
    Private _ICN_HCO3 As Decimal
    Public Property ICN_HCO3() As Decimal
        Get
            Return _ICN_HCO3
        End Get
        Set(ByVal Value As Decimal)
            _ICN_HCO3 = Value
        End Set
    End Property
    Private _ICN_PCO2 As Decimal
    Public Property ICN_PCO2() As Decimal
        Get
            Return _ICN_PCO2
        End Get
        Set(ByVal Value As Decimal)
            _ICN_PCO2 = Value
        End Set
    End Property
    ''' <summary>
    ''' Decimal keeps a value such as 7.35 exactly, so comparing ICN_PH with 7.35 using = matches
    ''' when that same literal was stored. Equivalent Double arithmetic might miss by a rounding
    ''' error.
    ''' </summary>
    Private _ICN_PH As Decimal
    Public Property ICN_PH() As Decimal
        Get
            Return _ICN_PH
        End Get
        Set(ByVal Value As Decimal)
            _ICN_PH = Value
        End Set
    End Property
    Private _ICN_PO2 As Decimal
    Public Property ICN_PO2() As Decimal
        Get
            Return _ICN_PO2
        End Get
        Set(ByVal Value As Decimal)
            _ICN_PO2 = Value
        End Set
    End Property
    Private _ICN_RATE As Decimal
    Public Property ICN_RATE() As Decimal
        Get
            Return _ICN_RATE
        End Get
        Set(ByVal Value As Decimal)
            _ICN_RATE = Value
        End Set
    End Property
    Private _ICN_SAO2 As Decimal
    Public Property ICN_SAO2() As Decimal
        Get
            Return _ICN_SAO2
        End Get
        Set(ByVal Value As Decimal)
            _ICN_SAO2 = Value
        End Set
    End Property
    ''' <summary>
    ''' ICN_TIDALVOL, like every other ICN_ numeric member, takes negative numbers as readily as
    ''' positive ones, because its setter has no guard.
    ''' </summary>
    Private _ICN_TIDALVOL As Decimal
    Public Property ICN_TIDALVOL() As Decimal
        Get
            Return _ICN_TIDALVOL
        End Get
        Set(ByVal Value As Decimal)
            _ICN_TIDALVOL = Value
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
    ''' ICN_SLNO is text. ICUChecklistDto has a similarly named ICN_NO, but nothing here links the
    ''' two classes.
    ''' </summary>
    Private _ICN_SLNO As String
    Public Property ICN_SLNO() As String
        Get
            Return _ICN_SLNO
        End Get
        Set(ByVal Value As String)
            _ICN_SLNO = Value
        End Set
    End Property
End Class
