''' <summary>
''' Holds one row for ApprovalRequisitionDto's list. Strings default to empty, both quantities to
''' zero, and SRC_UOMTYPE to "N".
''' </summary>
Public Class ApprovalRequisitionItem

    Public Property SrcSlno As String = ""
    Public Property SrcItemCode As String = ""
    Public Property SrnQty As Integer = 0
    Public Property SrcStatus As String = ""

    Public Property SRC_UOMTYPE As String = "N"
    Public Property SRN_UOMQTY As Integer = 0
End Class
