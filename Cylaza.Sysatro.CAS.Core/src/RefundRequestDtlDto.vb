''' <summary>
''' A line-level refund record, derived from DTO, in which every string starts empty and qty and
''' rate start at zero, so no property is Nothing.
''' </summary>
Public Class RefundRequestDtlDto
    Inherits DTO

    Public Property rrcslno As String = ""
    Public Property RfModuleslNo As String = ""
    Public Property RfModulecnt As String = ""
    Public Property pdcode As String = ""
    Public Property RfcCancel As String = ""
    Public Property mhcode As String = ""
    Public Property qty As Decimal = 0
    Public Property rate As Decimal = 0
    Public Property bmcslno As String = ""
End Class
