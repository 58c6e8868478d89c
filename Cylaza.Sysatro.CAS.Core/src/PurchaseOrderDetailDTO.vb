''' <summary>
''' One purchase order line (PORDDETL) with its item-level charges (POITEMCHARGES), as
''' PharmacyStoreDAL saves it and the follow-up reads it.
''' </summary>
Public Class PurchaseOrderDetailDTO
    Property POC_SLNO As String = ""
    Property IT_CODE As String = ""
    ''' <summary>
    ''' ITC_PURTYPE, ITC_FRETYPE and POC_TAXONMRP have no initializer, so each starts as the Char
    ''' with code point 0, not a letter. POC_CANCEL, by contrast, starts as "N"c.
    ''' </summary>
    Property ITC_PURTYPE As Char
    Property PDN_QTY As Double = 0.0
    Property ITC_FRETYPE As Char
    Property PDN_FREE As Double = 0.0
    Property PDN_RATE As Double = 0.0
    Property TX_CODE As String = ""
    Property PDN_DISPER As Double = 0.0
    Property PDN_DISAMT As Double = 0.0
    Property PDN_ORIGINALMRP As Double = 0.0
    ''' <summary>
    ''' A Date cannot be Nothing, so Date.MinValue is the starting value here.
    ''' </summary>
    Property T_DLYDATE As Date = Date.MinValue
    Property PDN_VALUE As Double = 0.0
    Property PDN_SUPQTY As Double = 0.0
    Property PDN_SUPFRQTY As Double = 0.0
    Property POC_CANCEL As Char = "N"c
    Property ITN_STRIP As String = ""
    Property PDN_TAXAMT As Double = 0.0
    Property IN_NO As String = ""
    Property QU_NO As String = ""
    Property PDC_QUOTDOCNO As String = ""
    Property PDN_MRP As Double = 0.0
    Property PDN_ORDER As Integer
    Property PDN_SPECIFICATION As String = ""
    Property PON_CESS As Double = 0.0
    Property PON_PACK As Double = 0.0
    Property PON_TAXPER As Double = 0.0
    Property Cper As Double = 0.0
    Property Sper As Double = 0.0
    Property Iper As Double = 0.0
    Property Camt As Double = 0.0
    Property Samt As Double = 0.0
    Property Iamt As Double = 0.0
    Property POC_TAXONMRP As Char
    Property POC_REMARK As String = ""
    Property PON_OTHRAMT As Double = 0.0
    Property PON_ITOTHRAMT As Double = 0.0
    ''' <summary>
    ''' Saved and Removed are Booleans here, but the matching fields of OtherChargesData are
    ''' Integers holding 0 or 1. Code that moves values between the two types has to convert them.
    ''' </summary>
    Property Saved As Boolean = False
    Property Removed As Boolean = False
    ''' <summary>
    ''' Each new instance gets its own empty list, so a new object has ListOtherCharge ready for
    ''' charges to be added rather than Nothing.
    ''' </summary>
    Property ListOtherCharge As New List(Of OtherChargesData)
End Class
