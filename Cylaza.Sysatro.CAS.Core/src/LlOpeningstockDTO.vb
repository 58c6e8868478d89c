''' <summary>
''' One opening-stock entry: LlnQty starts at zero, and both DateTime fields start at DateTime's
''' default.
''' </summary>
Public NotInheritable Class LLOpeningstockDto

    Public Property ItemCode As String

    Public Property LldDate As DateTime

    Public Property LlnQty As Integer = 0

    Public Property UserCode As String

    Public Property LldEditDate As DateTime

    Public Property HoCode As String
End Class
