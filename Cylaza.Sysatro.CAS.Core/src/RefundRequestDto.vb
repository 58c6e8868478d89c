''' <summary>
''' A refund record, derived from DTO, whose string properties all start empty, so none is Nothing.
''' RfdDate and Rfc_Colse_Date have no initializer and so start at DateTime.MinValue. It uses the
''' same rrcslno, RfcCancel and mhCode names as RefundRequestDtlDto.
''' </summary>
Public Class RefundRequestDto
    Inherits DTO

    Public Property rrcslno As String = ""
    Public Property OuCode As String = ""
    Public Property RfdDate As DateTime
    Public Property RfcType As String = ""
    Public Property RfModuleNo As String = ""
    Public Property PTNo As String = ""
    Public Property IPNo As String = ""
    Public Property USCode As String = ""
    Public Property RfcCancel As String = ""
    Public Property RfcClose As String = ""
    Public Property Rfc_Colse_Date As DateTime
    Public Property mhCode As String = ""
    Public Property Remark As String = ""
    Public Property cacr As String = ""
    Public Property approved As String = ""
    Public Property Paymode As String = ""
End Class
