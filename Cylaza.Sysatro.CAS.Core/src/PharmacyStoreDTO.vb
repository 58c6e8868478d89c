' Defines a settable record for a monthly stock process: a store code, three dates, type, code and
' count values, and a list of further records of the same type. The region directive only groups
' the class in the editor and has no effect at run time. Strings default to empty and dates to the
' default Date value, and no member computes or checks anything.
#Region "New Code on 03/10/2012 for The MonthlyStockProcess"

Public Class PharmacyStoreDTO

    Private _OutorStoreCode As String = ""
    Public Property OutorStoreCode() As String
        Get
            Return _OutorStoreCode
        End Get
        Set(ByVal value As String)
            _OutorStoreCode = value
        End Set
    End Property

    ''' <summary>
    ''' Date is a value type, so Nothing here means Date.MinValue, not null; an unset date can only
    ''' be detected by comparing against that value.
    ''' </summary>
    Private _openingdate As Date = Nothing
    Public Property openingdate() As Date
        Get
            Return _openingdate
        End Get
        Set(ByVal value As Date)
            _openingdate = value
        End Set
    End Property

    Private _processdate As Date = Nothing
    Public Property processdate() As Date
        Get
            Return _processdate
        End Get
        Set(ByVal value As Date)
            _processdate = value
        End Set
    End Property

    Private _lastprocceddate As Date = Nothing
    Public Property lastprocceddate() As Date
        Get
            Return _lastprocceddate
        End Get
        Set(ByVal value As Date)
            _lastprocceddate = value
        End Set
    End Property

    Private _sType As String = ""
    Public Property sType() As String
        Get
            Return _sType
        End Get
        Set(ByVal value As String)
            _sType = value
        End Set
    End Property

    Private _MhCode As String = ""
    Public Property MhCode() As String
        Get
            Return _MhCode
        End Get
        Set(ByVal value As String)
            _MhCode = value
        End Set
    End Property

    ''' <summary>
    ''' The count is text, so a value such as "3" must be parsed before any arithmetic.
    ''' </summary>
    Private _sCount As String = ""
    Public Property sCount() As String
        Get
            Return _sCount
        End Get
        Set(ByVal value As String)
            _sCount = value
        End Set
    End Property

    ''' <summary>
    ''' The list starts empty rather than Nothing, so callers can Add to it right away. The setter
    ''' replaces the whole list, and assigning Nothing makes the getter return Nothing. Each entry
    ''' is itself a PharmacyStoreDTO with its own list.
    ''' </summary>
    Private _MonthlyStockProcessList As List(Of PharmacyStoreDTO) = New List(Of PharmacyStoreDTO)
    Public Property MonthlyStockProcessList() As List(Of PharmacyStoreDTO)
        Get
            Return _MonthlyStockProcessList
        End Get
        Set(ByVal value As List(Of PharmacyStoreDTO))
            _MonthlyStockProcessList = value
        End Set
    End Property


End Class
#End Region
