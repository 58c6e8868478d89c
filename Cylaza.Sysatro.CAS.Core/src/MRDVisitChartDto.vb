''' <summary>
''' One visit chart row.
''' </summary>
Public Class MRDVisitChartDto
    ''' <summary>
    ''' String fields start as "" rather than Nothing.
    ''' </summary>
    Private _RR_SLNO As String = ""
    Private _RRC_TAKEN As String = ""
    Private _DoCode As String = ""
    Private _Remarks As String = ""
    ''' <summary>
    ''' No initializer, so Checked starts False.
    ''' </summary>
    Private _Checked As Boolean

    ''' <summary>
    ''' Each property here is a plain pass-through with no checks. Assigning Nothing replaces the ""
    ''' default, so these getters can return Nothing after a set. Unlike MRDMissingChartDto, this
    ''' class declares no base type.
    ''' </summary>
    Public Property RR_SLNO() As String
        Get
            Return _RR_SLNO
        End Get
        Set(ByVal value As String)
            _RR_SLNO = value
        End Set
    End Property
    Public Property RRC_TAKEN() As String
        Get
            Return _RRC_TAKEN
        End Get
        Set(ByVal value As String)
            _RRC_TAKEN = value
        End Set
    End Property
    Public Property DoCode() As String
        Get
            Return _DoCode
        End Get
        Set(ByVal value As String)
            _DoCode = value
        End Set
    End Property
    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property
    ''' <summary>
    ''' Checked is the only non-string member. Being a Boolean, it cannot hold Nothing; assigning
    ''' Nothing stores False.
    ''' </summary>
    Public Property Checked() As Boolean
        Get
            Return _Checked
        End Get
        Set(ByVal value As Boolean)
            _Checked = value
        End Set
    End Property
End Class
