''' <summary>
''' Holds one approve-or-reject record for a washing item. Every Double field, from Wrate through
''' TotalAmount, starts at zero.
''' </summary>
Public NotInheritable Class LLwashingApprovalRejectDto
    Public Property WRCslno As String
    Public Property Item As String
    Public Property ApproveStatus As String
    Public Property RejectStatus As String
    Public Property Wrate As Double = 0.00
    Public Property Irate As Double = 0.00
    Public Property Wamount As Double = 0.00
    Public Property Iamount As Double = 0.00
    Public Property Qty As Double = 0.00
    ''' <summary>
    ''' This class does not compute TotalAmount, and nothing here ties it to Qty or the amounts.
    ''' </summary>
    Public Property TotalAmount As Double = 0.00
    Public Property ARdate As DateTime
    Public Property User As String
    Public Property Vendor As String
    Public Property Remark As String
End Class
