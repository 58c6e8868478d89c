''' <summary>
''' Carries the single string IV_ACODE in one read/write property with no checks; it reads as
''' Nothing until a caller sets it.
''' </summary>
Public NotInheritable Class AnasthesiaIVAccsessDto
    Inherits DTO

#Region "Variables"
    Private _IV_ACODE As String
#End Region

#Region "Properties"
    Public Property IV_ACODE() As String
        Get
            Return _IV_ACODE
        End Get
        Set(ByVal value As String)
            _IV_ACODE = value
        End Set
    End Property
#End Region

End Class
