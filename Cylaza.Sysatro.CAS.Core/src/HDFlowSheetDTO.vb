' Holds one timed reading: a pair of pressures, blood flow, pulse, two blood-pressure style
' values, an ultrafiltration rate, and any complication or medication noted, keyed by DvSlno and
' FlowSlNo. Field initialisers run before the empty constructor body. A new row therefore has
' DvSlno "", three text fields set to a single space and its numbers at 0, while Remarks is
' Nothing and TakeTime is Date.MinValue.
Imports System
Public Class HDFlowSheetDTO

    Sub New()

    End Sub

    ''' <summary>
    ''' A String key starting as ""; FlowSlNo below is a separate Integer starting at 0, and nothing
    ''' here ties a row's DvSlno to any other object.
    ''' </summary>
    Private _DvSlno As String = ""
    Public Property DvSlno() As String
        Get
            Return _DvSlno
        End Get
        Set(ByVal value As String)
            _DvSlno = value
        End Set
    End Property

    Private _FlowSlNo As Integer = 0
    Public Property FlowSlNo() As Integer
        Get
            Return _FlowSlNo
        End Get
        Set(ByVal value As Integer)
            _FlowSlNo = value
        End Set
    End Property

    ''' <summary>
    ''' Complication, Medication and MediRoute default to a single space, not "".
    ''' String.IsNullOrEmpty returns False for them, while String.IsNullOrWhiteSpace returns True,
    ''' and Trim turns them into "".
    ''' </summary>
    Private _Complication As String = " "
    Public Property Complication() As String
        Get
            Return _Complication
        End Get
        Set(ByVal value As String)
            _Complication = value
        End Set
    End Property

    Private _Medication As String = " "
    Public Property Medication() As String
        Get
            Return _Medication
        End Get
        Set(ByVal value As String)
            _Medication = value
        End Set
    End Property

    Private _MediRoute As String = " "
    Public Property MediRoute() As String
        Get
            Return _MediRoute
        End Get
        Set(ByVal value As String)
            _MediRoute = value
        End Set
    End Property

    Private _TakeTime As Date
    Public Property TakeTime() As Date
        Get
            Return _TakeTime
        End Get
        Set(ByVal value As Date)
            _TakeTime = value
        End Set
    End Property


    Private _AP As Integer = 0
    Public Property AP() As Integer
        Get
            Return _AP
        End Get
        Set(ByVal value As Integer)
            _AP = value
        End Set
    End Property

    Private _BlodFlow As Integer = 0
    Public Property BlodFlow() As Integer
        Get
            Return _BlodFlow
        End Get
        Set(ByVal value As Integer)
            _BlodFlow = value
        End Set
    End Property

    ''' <summary>
    ''' Decimal stores base-10 digits exactly, so 12.3 stays 12.3, whereas UFRate below is a Double;
    ''' neither has an initialiser and both start at 0.
    ''' </summary>
    Private _TmpDp As Decimal
    Public Property TmpDp() As Decimal
        Get
            Return _TmpDp
        End Get
        Set(ByVal value As Decimal)
            _TmpDp = value
        End Set
    End Property

    Private _Pulse As Integer = 0
    Public Property Pulse() As Integer
        Get
            Return _Pulse
        End Get
        Set(ByVal value As Integer)
            _Pulse = value
        End Set
    End Property

    Private _VP As Integer = 0
    Public Property VP() As Integer
        Get
            Return _VP
        End Get
        Set(ByVal value As Integer)
            _VP = value
        End Set
    End Property

    Private _DBP As Integer = 0
    Public Property DBP() As Integer
        Get
            Return _DBP
        End Get
        Set(ByVal value As Integer)
            _DBP = value
        End Set
    End Property
    Private _SBP As Integer = 0
    Public Property SBP() As Integer
        Get
            Return _SBP
        End Get
        Set(ByVal value As Integer)
            _SBP = value
        End Set
    End Property
    Private _UFRate As Double
    Public Property UFRate() As Double
        Get
            Return _UFRate
        End Get
        Set(ByVal value As Double)
            _UFRate = value
        End Set
    End Property
    ''' <summary>
    ''' The only string here without an initialiser, so it reads Nothing until set.
    ''' </summary>
    Private _Remarks As String
    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property

End Class
