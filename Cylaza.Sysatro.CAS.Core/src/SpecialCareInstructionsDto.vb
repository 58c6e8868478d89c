''' <summary>
''' Carries one instruction entry as a DTO subclass, with pass-through properties and no logic.
''' ScdDate and MarkDate take DateTime.Now when the instance is constructed, while ScdEdDate starts
''' at Date.MinValue. On a fresh object only the end date therefore reads as unset. The closing
''' region adds two Boolean flags that start False and that this class never changes.
''' </summary>
Public Class SpecialCareInstructionsDto
    Inherits DTO

    Private _SccSlNo As String = ""
    Public Property SccSlNo() As String
        Get
            Return _SccSlNo
        End Get
        Set(ByVal value As String)
            _SccSlNo = value
        End Set
    End Property
    Private _ScnCode As String = ""
    Public Property ScnCode() As String
        Get
            Return _ScnCode
        End Get
        Set(ByVal value As String)
            _ScnCode = value
        End Set
    End Property

    Private _IpNo As String = ""
    Public Property IpNo() As String
        Get
            Return _IpNo
        End Get
        Set(ByVal value As String)
            _IpNo = value
        End Set
    End Property
    ''' <summary>
    ''' The initializer runs once per instance at construction. An object built at 10:15 and saved
    ''' at 10:40 still reports 10:15 unless a caller reassigns it.
    ''' </summary>
    Private _ScdDate As Date = System.DateTime.Now
    Public Property ScdDate() As Date
        Get
            Return _ScdDate
        End Get
        Set(ByVal value As Date)
            _ScdDate = value
        End Set
    End Property
    Private _SccRemark As String = ""
    Public Property SccRemark() As String
        Get
            Return _SccRemark
        End Get
        Set(ByVal value As String)
            _SccRemark = value
        End Set
    End Property

    Private _DoCode As String = ""
    Public Property DoCode() As String
        Get
            Return _DoCode
        End Get
        Set(ByVal value As String)
            _DoCode = value
        End Set
    End Property

    Private _ScdEdDate As Date
    Public Property ScdEdDate() As Date
        Get
            Return _ScdEdDate
        End Get
        Set(ByVal value As Date)
            _ScdEdDate = value
        End Set
    End Property
    Private _nurremark As String = ""

    Public Property nurremark() As String
        Get
            Return _nurremark
        End Get
        Set(ByVal value As String)
            _nurremark = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as "N". Markuscode stays an empty string and MarkDate keeps its construction time
    ''' until callers set them, so nothing here keeps the three in step.
    ''' </summary>
    Private _nmark As String = "N"
    Public Property nmark() As String
        Get
            Return _nmark
        End Get
        Set(ByVal value As String)
            _nmark = value
        End Set
    End Property
    Private _Markuscode As String = ""
    Public Property Markuscode() As String
        Get
            Return _Markuscode
        End Get
        Set(ByVal value As String)
            _Markuscode = value
        End Set
    End Property
    Private _MarkDate As Date = System.DateTime.Now
    Public Property MarkDate() As Date
        Get
            Return _MarkDate
        End Get
        Set(ByVal value As Date)
            _MarkDate = value
        End Set
    End Property

#Region "user Define"

    ''' <summary>
    ''' IsSaved and Cancel are state flags for callers to set and read. Nothing in this class
    ''' changes them, so a new instance reports both as False.
    ''' </summary>
    Private _IsSaved As Boolean = False
    Public Property IsSaved() As Boolean
        Get
            Return _IsSaved
        End Get
        Set(ByVal value As Boolean)
            _IsSaved = value
        End Set
    End Property
    Private _Cancel As Boolean = False
    Public Property Cancel() As Boolean
        Get
            Return _Cancel
        End Get
        Set(ByVal value As Boolean)
            _Cancel = value
        End Set
    End Property

#End Region

End Class
