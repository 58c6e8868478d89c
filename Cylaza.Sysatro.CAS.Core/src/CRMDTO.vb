''' <summary>
''' Plain data shapes for CRM sub-groups and their issue and agent entries; CrmDto inherits DTO and
''' adds no members of its own, so it carries only what DTO defines.
''' </summary>
Public Class CrmDto
    Inherits DTO

End Class
Public Class CrmSubGroups
    Public Property SG_CODE As Double = 0
    Public Property SLA_CODE As Double = 0
    Public Property US_CODE As String = ""
    Public Property GR_CODE As Double = 0
    Public Property MhCode As String = ""
    Public Property SGC_DESC As String = ""
    Public Property SGC_DESCINFO As String = ""
    Public Property SGC_STATUS As Char = "Y"
    ''' <summary>
    ''' SGD_EDDATE has no initializer, so it reads as DateTime.MinValue until set.
    ''' </summary>
    Public Property SGD_EDDATE As DateTime
    Public Property UserCode As String = ""

    Public Property SGC_AUTOTICKETASSIGNMENT As Char = "N"
    Public Property SGN_REASSIGNAFTERMIN As Integer = 0
    Public Property SGN_REASSIGNEDAGENT As String = ""
    ''' <summary>
    ''' Both lists start as Nothing, so create them before adding items.
    ''' </summary>
    Public Property CRMissues As List(Of CRMIssues)
    Public Property CRMAgents As List(Of CRMAgents)

End Class
Public Class CrmIssue
    Public Property PFC_STATUS As Char = "Y"
    Public Property PFC_OPTION As String = ""
    Public Property PFC_OPSHNAME As String = ""
    Public Property PFOP_SLNO As Integer = 0
End Class

Public Class CRMIssues
    Public Property crmissue As String = ""
End Class

Public Class CRMAgents
    Public Property crmAgents As String = ""
    Public Property CSC_TYPE As String = ""
End Class
