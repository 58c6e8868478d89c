''' <summary>
''' Records, for one entry keyed by TB_SLNO, a series of stages, each as a Date paired with a String
''' naming who recorded it, plus a status and a save type. The fields are plain storage, so setting
''' one stage does not touch another. Nothing enforces that the timestamps run in order, so a caller
''' can fill any subset. SaveType and TBC_STATUS are free text, and no set of allowed values is
''' checked here.
''' </summary>
Public Class TheatreArrivalDto

#Region "Fields"
    ''' <summary>
    ''' TB_SLNO is the only field given an initial value. It starts as an empty string, while the
    ''' other strings start as Nothing.
    ''' </summary>
    Private _TB_SLNO As String = ""
    ''' <summary>
    ''' Each Date field holds Date.MinValue until assigned. A reader can use that value to spot a
    ''' stage that was never set, provided no caller stores it deliberately.
    ''' </summary>
    Private _ArrivedOn As Date
    Private _ArrivedBy As String
    Private _PreOpEntryOn As Date
    Private _PreOpEntryBy As String
    Private _AneasStartedOn As Date
    Private _AneasStartedBy As String
    Private _FullyAnaesOn As Date
    Private _FullyAnaesBy As String
    Private _SurgStartedOn As Date
    Private _SurgStartedBy As String
    Private _SurgCompletedOn As Date
    Private _SurgCompletedBy As String
    ''' <summary>
    ''' PostOpEntry is the Date half of the post-op pair and PostOpBy is its String half. Unlike the
    ''' other pairs, its name has no On suffix, so any name-based mapping must use it as spelled.
    ''' </summary>
    Private _PostOpEntry As Date
    Private _PostOpBy As String
    Private _AnaesAwakedOn As Date
    Private _AnaesAwakedBy As String
    Private _ExitedOn As Date
    Private _ExitedBy As String
    ''' <summary>
    ''' TBC_STATUS holds any string, and the class does not update it when a stage time is set.
    ''' </summary>
    Private _TBC_STATUS As String
    Private _SaveType As String
#End Region

#Region "Properties"

    Public Property TB_SLNO() As String
        Get
            Return _TB_SLNO
        End Get
        Set(ByVal value As String)
            _TB_SLNO = value
        End Set
    End Property

    ''' <summary>
    ''' ArrivedOn and ArrivedBy are independent: setting the time does not fill in who recorded it,
    ''' so both must be assigned.
    ''' </summary>
    Public Property ArrivedOn() As Date
        Get
            Return _ArrivedOn
        End Get
        Set(ByVal value As Date)
            _ArrivedOn = value
        End Set
    End Property
    Public Property ArrivedBy() As String
        Get
            Return _ArrivedBy
        End Get
        Set(ByVal value As String)
            _ArrivedBy = value
        End Set
    End Property

    Public Property PreOpEntryOn() As Date
        Get
            Return _PreOpEntryOn
        End Get
        Set(ByVal value As Date)
            _PreOpEntryOn = value
        End Set
    End Property

    Public Property PreOpEntryBy() As String
        Get
            Return _PreOpEntryBy
        End Get
        Set(ByVal value As String)
            _PreOpEntryBy = value
        End Set
    End Property

    Public Property AneasStartedOn() As Date
        Get
            Return _AneasStartedOn
        End Get
        Set(ByVal value As Date)
            _AneasStartedOn = value
        End Set
    End Property

    Public Property AneasStartedBy() As String
        Get
            Return _AneasStartedBy
        End Get
        Set(ByVal value As String)
            _AneasStartedBy = value
        End Set
    End Property

    Public Property FullyAnaesOn() As Date
        Get
            Return _FullyAnaesOn
        End Get
        Set(ByVal value As Date)
            _FullyAnaesOn = value
        End Set
    End Property

    Public Property FullyAnaesBy() As String
        Get
            Return _FullyAnaesBy
        End Get
        Set(ByVal value As String)
            _FullyAnaesBy = value
        End Set
    End Property

    Public Property SurgStartedOn() As Date
        Get
            Return _SurgStartedOn
        End Get
        Set(ByVal value As Date)
            _SurgStartedOn = value
        End Set
    End Property

    Public Property SurgStartedBy() As String
        Get
            Return _SurgStartedBy
        End Get
        Set(ByVal value As String)
            _SurgStartedBy = value
        End Set
    End Property

    Public Property SurgCompletedOn() As Date
        Get
            Return _SurgCompletedOn
        End Get
        Set(ByVal value As Date)
            _SurgCompletedOn = value
        End Set
    End Property

    Public Property SurgCompletedBy() As String
        Get
            Return _SurgCompletedBy
        End Get
        Set(ByVal value As String)
            _SurgCompletedBy = value
        End Set
    End Property

    Public Property PostOpEntry() As Date
        Get
            Return _PostOpEntry
        End Get
        Set(ByVal value As Date)
            _PostOpEntry = value
        End Set
    End Property

    Public Property PostOpBy() As String
        Get
            Return _PostOpBy
        End Get
        Set(ByVal value As String)
            _PostOpBy = value
        End Set
    End Property

    Public Property AnaesAwakedOn() As Date
        Get
            Return _AnaesAwakedOn
        End Get
        Set(ByVal value As Date)
            _AnaesAwakedOn = value
        End Set
    End Property

    Public Property AnaesAwakedBy() As String
        Get
            Return _AnaesAwakedBy
        End Get
        Set(ByVal value As String)
            _AnaesAwakedBy = value
        End Set
    End Property

    ''' <summary>
    ''' ExitedOn is the last Date pair declared. Like the others, it accepts a value earlier than
    ''' any preceding stage, because no ordering check exists.
    ''' </summary>
    Public Property ExitedOn() As Date
        Get
            Return _ExitedOn
        End Get
        Set(ByVal value As Date)
            _ExitedOn = value
        End Set
    End Property

    Public Property ExitedBy() As String
        Get
            Return _ExitedBy
        End Get
        Set(ByVal value As String)
            _ExitedBy = value
        End Set
    End Property

    Public Property TBC_STATUS() As String
        Get
            Return _TBC_STATUS
        End Get
        Set(ByVal value As String)
            _TBC_STATUS = value
        End Set
    End Property

    ''' <summary>
    ''' SaveType has no default and reads as Nothing until set.
    ''' </summary>
    Public Property SaveType() As String
        Get
            Return _SaveType
        End Get

        Set(ByVal value As String)
            _SaveType = Value
        End Set
    End Property
#End Region
End Class
