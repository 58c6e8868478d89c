''' <summary>
''' Defines two item row shapes. Every member has a preset value, so a new instance holds empty
''' strings and zero counts instead of Nothing. StoreNewRequisItem types Srn_Qty and Uom_Qty as
''' Int32, but keeps other quantity-like members such as ReoQty, Srn_Qoh and Srn_SaleQty as strings.
''' StoreNewReturnItem keeps every member as a string, including its quantities and Itc_PRate.
''' </summary>
Public Class StoreNewRequisItem

    Public Property Item_Code As String = ""
    Public Property DbSerialNo As String = ""
    Public Property Srn_Qty As Int32 = 0
    Public Property ReoLevel As String = ""
    Public Property ReoQty As String = ""
    Public Property Src_Cancel As String = ""
    Public Property SrItem_Order As String = ""
    Public Property StoreReqRemarks As String = ""
    Public Property Srn_Qoh As String = ""
    Public Property Uom_Type As String = ""
    Public Property Uom_Qty As Int32 = 0
    Public Property Srn_SaleQty As String = ""
End Class

Public Class StoreNewReturnItem
    Public Property Item_Code As String = ""
    Public Property DbSerialNo As String = ""
    Public Property Smc_Qty As String = ""
    Public Property IssNo As String = ""
    Public Property IssQty As String = ""
    Public Property Smc_Cancel As String = ""
    Public Property SmcItem_Order As String = ""
    Public Property SmcDoc_Type As String = ""
    Public Property SmcDoc_No As String = ""
    Public Property Itc_SlNo As String = ""
    Public Property Iss_SlNo As String = ""
    Public Property Itc_PRate As String = ""
End Class
