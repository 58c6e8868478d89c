''' <summary>
''' Property bag with no logic: TmnSlNo defaults to 0, TrnSlNo and RmdEdDate keep their type
''' defaults, and the eight String codes start as empty strings rather than Nothing.
''' </summary>
Public Class TVDisplayRoomsMappingDto
    Public Property TmnSlNo() As Integer = 0
    Public Property MhCode() As String = ""
    Public Property TrnSlNo() As Integer
    Public Property EqCode() As String = ""
    Public Property DoCode() As String = ""
    Public Property UserCode() As String = ""
    Public Property RmdEdDate() As Date
    Public Property OuCode() As String = ""
    Public Property CnCode() As String = ""
    Public Property OPTYPE() As String = ""
    Public Property LBOutlet() As String = ""

End Class
