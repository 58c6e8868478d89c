''' <summary>
''' Pairs SGCode and MODE with a CRMAgents list that starts as Nothing.
''' </summary>
Public Class CRMAgentsMappingDto
    Public Property SGCode As String = ""
    Public Property MODE As String = ""
    Public Property CRMAgents As List(Of CRMAgents)
End Class
