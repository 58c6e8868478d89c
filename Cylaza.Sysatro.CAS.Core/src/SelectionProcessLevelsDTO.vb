''' <summary>
''' QucActive and QucRejucted default to "N", while QucItemseltype is set to Nothing, which for a
''' Char means Chr(0).
''' </summary>
Public Class SelectionProcessLevelsDTO
    Public Property QucSlNo As String = ""
    Public Property ItcSlNo As String = ""
    Public Property QucActive As Char = "N"
    Public Property QucRejucted As Char = "N"
    Public Property QucRemarks As String = ""
    Public Property QucItemseltype As Char = Nothing
End Class
