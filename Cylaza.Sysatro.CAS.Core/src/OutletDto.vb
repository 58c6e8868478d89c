''' <summary>
''' Adds one integer setting, Oun_Strereqdays, on top of DTO. It starts at 0 and the setter stores
''' any value, including negatives.
''' </summary>
Public Class OutletDto
    Inherits DTO
#Region "Declarations"
    Private _Oun_Strereqdays As Integer
#End Region

#Region "Properties"

    Public Property Oun_Strereqdays() As Integer
        Get
            Return Me._Oun_Strereqdays
        End Get
        Set(ByVal Value As Integer)
            Me._Oun_Strereqdays = Value
        End Set
    End Property

#End Region
End Class
