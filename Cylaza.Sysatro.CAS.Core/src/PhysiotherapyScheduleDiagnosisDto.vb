''' <summary>
''' Holds one diagnosis row for a physiotherapy schedule: diagcode, diagdesc, diagremark and
''' phycode, each a String stored as given with no checks.
''' </summary>
Public Class PhysiotherapyScheduleDiagnosisDto
    Inherits DTO

    ''' <summary>
    ''' This is the only field with an initializer, so diagremark reads "" on a new instance while
    ''' the other three read Nothing until assigned.
    ''' </summary>
    Private _diagremark As String = ""
    Public Property diagremark() As String
        Get
            Return _diagremark
        End Get
        Set(ByVal value As String)
            _diagremark = value
        End Set
    End Property
    Private _diagcode As String
    Public Property diagcode() As String
        Get
            Return _diagcode
        End Get
        Set(ByVal value As String)
            _diagcode = value
        End Set
    End Property
    Private _phycode As String
    Public Property phycode() As String
        Get
            Return _phycode
        End Get
        Set(ByVal value As String)
            _phycode = value
        End Set
    End Property
    Private _diagdesc As String
    Public Property diagdesc() As String
        Get
            Return _diagdesc
        End Get
        Set(ByVal value As String)
            _diagdesc = value
        End Set
    End Property
End Class
