''' <summary>
''' Holds seven values (four Strings, two DateTimes and an Integer), each behind a pass-through
''' property with no validation. It is NotInheritable, so no subclass can add behaviour.
''' </summary>
Public NotInheritable Class CSSDbookingSaveDto
    Inherits DTO
#Region "CSSD_CONTROL fields"
    Private _Equipment As String
    Private _startTime As DateTime
    Private _endTime As DateTime
    Private _Remarks As String
    Private _BookedBy As String
    Private _user As String
    Private _Slno As Integer


#End Region
    ''' <summary>
    ''' This constructor initialises nothing, so Strings start as Nothing, both times as
    ''' DateTime.MinValue, and Slno as 0.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Property Equipment() As String
        Get
            Return Me._Equipment
        End Get
        Set(ByVal value As String)
            Me._Equipment = value
        End Set
    End Property
    ''' <summary>
    ''' startTime and endTime are stored independently; an end before the start is accepted
    ''' unchanged.
    ''' </summary>
    Public Property startTime() As DateTime
        Get
            Return Me._startTime
        End Get
        Set(ByVal Value As DateTime)
            Me._startTime = Value
        End Set
    End Property
    Public Property endTime() As DateTime
        Get
            Return Me._endTime
        End Get
        Set(ByVal Value As DateTime)
            Me._endTime = Value
        End Set
    End Property
    Public Property Remarks() As String
        Get
            Return Me._Remarks
        End Get
        Set(ByVal value As String)
            Me._Remarks = value
        End Set
    End Property
    Public Property BookedBy() As String
        Get
            Return Me._BookedBy
        End Get
        Set(ByVal value As String)
            Me._BookedBy = value
        End Set
    End Property


    Public Property user() As String
        Get
            Return Me._user
        End Get
        Set(ByVal value As String)
            Me._user = value
        End Set
    End Property
    Public Property Slno() As Integer
        Get
            Return Me._Slno
        End Get
        Set(ByVal Value As Integer)
            Me._Slno = Value
        End Set
    End Property
End Class
