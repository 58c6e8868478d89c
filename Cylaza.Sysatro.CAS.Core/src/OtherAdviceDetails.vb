''' <summary>
''' Holds one line of advice details as a plain property bag with no behaviour. Every field has an
''' initializer, so a new instance reads 0 for each Integer field and "" for each String field,
''' never Nothing, until a caller assigns Nothing.
''' </summary>
Public Class OtherAdviceDetails
    Private _OthItemSlno As Integer = 0
    Private _OthMedName As String = ""
    ''' <summary>
    ''' OthDosage is an Integer, so fractions cannot be stored; with Option Strict Off, assigning
    ''' 2.5 rounds to the even value 2, and with Option Strict On that assignment does not compile.
    ''' </summary>
    Private _OthDosage As Integer = 0
    Private _OthFreqCode As String = ""
    Private _OthRouteCode As String = ""
    Private _OthRemark As String = ""
    ''' <summary>
    ''' OthPeriod is a bare count; its unit is kept separately as text in OthPeriodType, and nothing
    ''' here checks that the two are set together.
    ''' </summary>
    Private _OthPeriod As Integer = 0
    Private _OthPeriodType As String = ""

    Public Property OthItemSlno() As Integer
        Get
            Return _OthItemSlno
        End Get
        Set(ByVal value As Integer)
            _OthItemSlno = value
        End Set
    End Property

    Public Property OthMedName() As String
        Get
            Return _OthMedName
        End Get
        Set(ByVal value As String)
            _OthMedName = value
        End Set
    End Property

    Public Property OthDosage() As Integer
        Get
            Return _OthDosage
        End Get
        Set(ByVal value As Integer)
            _OthDosage = value
        End Set
    End Property

    Public Property OthFreqCode() As String
        Get
            Return _OthFreqCode
        End Get
        Set(ByVal value As String)
            _OthFreqCode = value
        End Set
    End Property

    Public Property OthRouteCode() As String
        Get
            Return _OthRouteCode
        End Get
        Set(ByVal value As String)
            _OthRouteCode = value
        End Set
    End Property

    Public Property OthRemark() As String
        Get
            Return _OthRemark
        End Get
        Set(ByVal value As String)
            _OthRemark = value
        End Set
    End Property

    Public Property OthPeriod() As Integer
        Get
            Return _OthPeriod
        End Get
        Set(ByVal value As Integer)
            _OthPeriod = value
        End Set
    End Property

    Public Property OthPeriodType() As String
        Get
            Return _OthPeriodType
        End Get
        Set(ByVal value As String)
            _OthPeriodType = value
        End Set
    End Property

End Class
