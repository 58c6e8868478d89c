' Holds one set of observation values that mixes several text entries with five Integer scores,
' alongside identifiers, a date and a time. Each value is a private field behind a read-write
' property. No member checks ranges or computes a total, so any combined score must be worked out
' by the caller from the stored values. Instances share no state and the properties can be set in
' any order.
Imports System
Public Class ICUNuerologicaldto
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
    Private _ICD_TIME As Date
    Public Property ICD_TIME() As Date
        Get
            Return _ICD_TIME
        End Get
        Set(ByVal Value As Date)
            _ICD_TIME = Value
        End Set
    End Property
    Private _consciousness As String
    Public Property consciousness() As String
        Get
            Return _consciousness
        End Get
        Set(ByVal Value As String)
            _consciousness = Value
        End Set
    End Property
    ''' <summary>
    ''' openeyse and VerbalResp are strings while MotorResp is an Integer. Code that treats all
    ''' three as numbers must parse the first two; for example, "4" and "5" must be converted before
    ''' they can be added to a MotorResp of 6 to give 15.
    ''' </summary>
    Private _openeyse As String
    Public Property openeyse() As String
        Get
            Return _openeyse
        End Get
        Set(ByVal Value As String)
            _openeyse = Value
        End Set
    End Property
    Private _VerbalResp As String
    Public Property VerbalResp() As String
        Get
            Return _VerbalResp
        End Get
        Set(ByVal Value As String)
            _VerbalResp = Value
        End Set
    End Property
    ''' <summary>
    ''' Integer members default to 0 when never set, so a MotorResp of 0 also comes from a record
    ''' where the value was never assigned. No setter rejects negative or out-of-range numbers.
    ''' </summary>
    Private _MotorResp As Integer
    Public Property MotorResp() As Integer
        Get
            Return _MotorResp
        End Get
        Set(ByVal Value As Integer)
            _MotorResp = Value
        End Set
    End Property
    ''' <summary>
    ''' The pupil sizes are text, so "3" and "3mm" are both stored as given. The right and left
    ''' values are independent, and nothing compares them.
    ''' </summary>
    Private _pupilsizeright As String
    Public Property pupilsizeright() As String
        Get
            Return _pupilsizeright
        End Get
        Set(ByVal Value As String)
            _pupilsizeright = Value
        End Set
    End Property
    Private _pupilsizeleft As String
    Public Property pupilsizeleft() As String
        Get
            Return _pupilsizeleft
        End Get
        Set(ByVal Value As String)
            _pupilsizeleft = Value
        End Set
    End Property
    Private _pupilreaction As String
    Public Property pupilreaction() As String
        Get
            Return _pupilreaction
        End Get
        Set(ByVal Value As String)
            _pupilreaction = Value
        End Set
    End Property
    ''' <summary>
    ''' The four extremity members are Integers that each default to 0 and accept any Integer value.
    ''' No shared scale or bound is enforced across them.
    ''' </summary>
    Private _extremityLU As Integer
    Public Property extremityLU() As Integer
        Get
            Return _extremityLU
        End Get
        Set(ByVal Value As Integer)
            _extremityLU = Value
        End Set
    End Property
    Private _extremityRU As Integer
    Public Property extremityRU() As Integer
        Get
            Return _extremityRU
        End Get
        Set(ByVal Value As Integer)
            _extremityRU = Value
        End Set
    End Property
    Private _extremityLL As Integer
    Public Property extremityLL() As Integer
        Get
            Return _extremityLL
        End Get
        Set(ByVal Value As Integer)
            _extremityLL = Value
        End Set
    End Property
    Private _extremityRL As Integer
    Public Property extremityRL() As Integer
        Get
            Return _extremityRL
        End Get
        Set(ByVal Value As Integer)
            _extremityRL = Value
        End Set
    End Property
    ''' <summary>
    ''' reflexes is one free-text field covering whatever the caller writes. Nothing here splits it
    ''' by limb or side.
    ''' </summary>
    Private _reflexes As String
    Public Property reflexes() As String
        Get
            Return _reflexes
        End Get
        Set(ByVal Value As String)
            _reflexes = Value
        End Set
    End Property
    ''' <summary>
    ''' MHCODE appears here and on ICUCardioVasculardto. Nothing in either class ties its value to
    ''' any other member.
    ''' </summary>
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
    ''' <summary>
    ''' Nuero_SLNO is plain text set by the caller. The class neither assigns nor checks it.
    ''' </summary>
    Private _Nuero_SLNO As String
    Public Property Nuero_SLNO() As String
        Get
            Return _Nuero_SLNO
        End Get
        Set(ByVal Value As String)
            _Nuero_SLNO = Value
        End Set
    End Property


End Class
