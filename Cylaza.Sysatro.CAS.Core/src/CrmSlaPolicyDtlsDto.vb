''' <summary>
''' One detail row of an SLA policy, gathered in crmSLAPolicy.ListDetailDTO. Response and resolution
''' values are integers defaulting to 0, each with a type string. BH_SLNO uses the same name as the
''' serial in CrmBusinessHoursDto. The two minute fields are strings, not numbers.
''' </summary>
Public Class CrmSlaPolicyDtlsDto
    Public Property CP_CODE As String
    Public Property SPN_RESPWITH As Integer = 0
    Public Property SPC_RESPTYPE As String
    Public Property SPN_RESOLVEWITH As Integer = 0
    Public Property SPC_RESOLVETYPE As String = ""
    Public Property BH_SLNO As Integer = 0
    Public Property SPC_ESCALATIONEMAIL As String
    Public Property SPN_RESPWITHINMINS As String = ""
    Public Property SPN_RESOLVEWITHINMINS As String
    Public Property SPD_EDDATE As DateTime
    Public Property US_CODE As String = ""
End Class
