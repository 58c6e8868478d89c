''' <summary>
''' Derived from DTO, its strings all start empty, while RBD_RELEASEDDT starts at DateTime.MinValue
''' until it is assigned.
''' </summary>
Public Class RoomBlockDto
    Inherits DTO
    Public Property RBD_RELEASEDDT As DateTime
    Public Property RBC_RELEASEUSCODE As String = ""
    Public Property RBC_SLNO As String = ""
    Public Property BD_CODE As String = ""
    Public Property PatIpno As String = ""
    Public Property BookingStatus As String = ""
    Public Property IpSlNo As String = ""
End Class
