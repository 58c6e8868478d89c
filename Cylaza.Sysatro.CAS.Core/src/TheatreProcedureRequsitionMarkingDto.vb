''' <summary>
''' Holds three String values: Serial, Procedure and User. Each starts as an empty string, so a read
''' returns Nothing only if a caller assigns Nothing. The properties store and return values without
''' checks.
''' </summary>
Public Class TheatreProcedureRequsitionMarkingDto

#Region "Declaration"

#Region "Default Constructor"
    Public Sub New()
    End Sub

#End Region

    Private _Serial As String = ""
    Private _Procedure As String = ""
    Private _User As String = ""
#End Region

#Region "Properties"
    Public Property Serial() As String
        Get
            Return _Serial
        End Get
        Set(ByVal value As String)
            _Serial = value
        End Set
    End Property

    Public Property Procedure() As String
        Get
            Return _Procedure
        End Get
        Set(ByVal value As String)
            _Procedure = value
        End Set
    End Property

    Public Property User() As String
        Get
            Return _User
        End Get
        Set(ByVal value As String)
            _User = value
        End Set
    End Property


#End Region


End Class
