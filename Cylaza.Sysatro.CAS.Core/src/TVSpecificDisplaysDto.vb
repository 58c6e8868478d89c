''' <summary>
''' Wraps a single string as the element type of the Displays lists in TVMessagesDto and
''' TVDeviceUserGroupMappingDto.
''' </summary>
Public Class TVSpecificDisplaysDto

    Public Property DisplayDevices() As String = ""

End Class
