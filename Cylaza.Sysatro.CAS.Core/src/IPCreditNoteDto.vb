''' <summary>
''' Carries one credit note header and its room-detail and item-detail child rows as plain
''' auto-properties, with no base class and no logic. Nearly every field, including the RIN_ and tax
''' fields, is a String with no initializer, so unset values are Nothing. Any parsing, arithmetic or
''' rounding must happen in the code that fills or reads this object. The three Date properties
''' start at Date.MinValue, and only the two child lists are created along with the object.
''' </summary>
Public Class IPCreditNoteDto
    Public Property RIC_SLNO As String
    Public Property RI_NO As String
    Public Property RIC_CACR As String
    Public Property RID_DATE As Date
    Public Property CN_CODE As String
    Public Property DMC_SLNO As String
    Public Property RIC_CANCEL As String
    Public Property RIN_ROOM As String
    Public Property RIN_NURSING As String
    Public Property RIN_SERVICE As String
    Public Property RIN_VISIT As String
    Public Property RIN_SURGERY As String
    Public Property RIN_BILL As String
    Public Property RIN_PHARMACY As String
    ''' <summary>
    ''' The seven properties ending in DIS pair one-to-one, in the same order, with RIN_ROOM through
    ''' RIN_PHARMACY above.
    ''' </summary>
    Public Property RIN_ROOMDIS As String
    Public Property RIN_NURSINGDIS As String
    Public Property RIN_SERVICEDIS As String
    Public Property RIN_VISITDIS As String
    Public Property RIN_SURGERYDIS As String
    Public Property RIN_BILLDIS As String
    Public Property RIN_PHARMACYDIS As String
    Public Property RIN_GROSS As String
    Public Property RIN_DISCOUNT As String
    Public Property RIN_NETAMT As String
    Public Property RIN_TOTCOPAYMENT As String
    Public Property RIN_PTPAYABLE As String
    Public Property RIN_CREDIT As String
    Public Property RIN_CASH As String
    Public Property RIN_CHEQUE As String
    Public Property RIN_CARD As String
    Public Property RIC_CHQNO As String
    Public Property RID_CHQDATE As Date
    Public Property RIC_ACCNO As String
    Public Property RIC_BANKNAME As String
    Public Property RIC_CARDNO As String
    Public Property RIC_CARDNAME As String
    Public Property RID_EXPDATE As Date
    Public Property RIC_CCAUTHCODE As String
    Public Property RIC_REMARKS As String
    Public Property RIC_FINYEAR As String
    Public Property US_CODE As String
    Public Property IP_NO As String
    Public Property PT_NO As String
    Public Property RIN_NONINSURED As String
    Public Property RIN_ROUND As String
    Public Property CU_CODE As String
    Public Property MH_CODE As String
    ''' <summary>
    ''' Tax values come in three groups, TOTTAX, CGST and SGST, each with plain, CH and CR variants,
    ''' and all are stored as text.
    ''' </summary>
    Public Property TOTTAX As String
    Public Property TOTTAXCH As String
    Public Property TOTTAXCR As String
    Public Property CGST As String
    Public Property CGSTCH As String
    Public Property CGSTCR As String
    Public Property SGST As String
    Public Property SGSTCH As String
    Public Property SGSTCR As String
    Public Property trc_pkslno As String
    Public Property trc_MACHINE As String
    Public Property trc_OSUSER As String
    Public Property trc_EDUSCODE As String
    Public Property trn_orasid As String
    Public Property trn_oraserial As String
    Public Property trn_screen As String
    Public Property trc_websessionid As String
    Public Property RIC_COPAYDED_SPLIT As String
    Public Property RIC_COPAYDED_CUCODE As String
    Public Property RIN_COPAYDED_CREDIT As String
    ''' <summary>
    ''' The initializer gives each instance its own empty list, so rows can be added at once; a
    ''' caller can still assign Nothing through the setter.
    ''' </summary>
    Public Property detailList As New List(Of IPCreditNoteroomdetlDto)
    Public Property itemdetailList As New List(Of IPCreditNoteroomitemdetlDto)
    Public Property SW_CODE As String
    Public Property BKC_CODE As String

End Class
