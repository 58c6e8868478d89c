''' <summary>
''' SLA policy header with an integer code, name, description, status, user code and date. It owns
''' its detail rows in a list created empty with each instance.
''' </summary>
Public Class crmSLAPolicy
    Public Property SLD_EDDATE As DateTime
    Public Property SLC_POLICYNAME As String
    Public Property SLC_POLICYDESC As String
    Public Property US_CODE As String
    Public Property SLA_CODE As Integer
    Public Property SLC_STATUS As String
    Public Property ListDetailDTO As List(Of CrmSlaPolicyDtlsDto) = New List(Of CrmSlaPolicyDtlsDto)
End Class
