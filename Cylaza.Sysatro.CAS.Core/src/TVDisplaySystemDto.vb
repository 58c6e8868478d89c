''' <summary>
''' Inherits DTO and adds no members beyond an empty default constructor.
''' </summary>
Public Class TVDisplaySystemDto
    Inherits DTO

#Region "Declaration"
#Region "Default Constructor"

    Public Sub New()

    End Sub

#End Region


#End Region

End Class
