''' <summary>
''' Wraps a single integer, default 0, as the element type of
''' TVDeviceUserGroupMappingDto.MultiDevices.
''' </summary>
Public Class TvDeviceUserGroupDetailsDto

    Public Property TdnSlno() As Integer = 0

End Class
