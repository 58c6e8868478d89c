''' <summary>
''' Holds a group key, two single-character flags defaulting to "Y" and "N", and two lists,
''' MultiDevices and Displays, that start as Nothing until assigned.
''' </summary>
Public Class TVDeviceUserGroupMappingDto

    Public Property UgKey() As Integer = 0
    Public Property TdcStatus As Char = "Y"
    Public Property TvFlg As Char = "N"

    Public Property MultiDevices() As List(Of TvDeviceUserGroupDetailsDto)

    Public Property Displays() As List(Of TVSpecificDisplaysDto)

End Class
