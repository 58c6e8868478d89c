''' <summary>
''' Holds one flat record of values as auto-implemented properties, with no methods, validation or
''' shared state, so whatever code fills it decides what each value means. Text properties start as
''' empty strings and numeric ones at zero, so an unset value never reads as Nothing. The exception
''' is the Date properties, which start at Date.MinValue. CGSTPerc, SGSTPerc and the CGST and SGST
''' amount properties are strings that start as "0" and must be parsed before any arithmetic, while
''' IGSTAmt and IGSTPer are Decimal and cessper is Double. Each property is independent, so setting
''' SU_CODE leaves SUCODE unchanged, and the same holds for US_CODE and uscode.
''' </summary>
Public Class MedicineReturnDetlDto
    Public Property IT_CODE As String = ""
    Public Property SU_CODE As String = ""
    Public Property DRC_BATCHNO As String = ""
    Public Property DRD_EXPDATE As Date
    Public Property DRC_MRPTYPE As String = ""
    Public Property DRN_MRP As Decimal = 0
    Public Property TX_CODE As String = ""
    Public Property DRC_PURTYPE As String = ""
    Public Property DRN_PRATE As Decimal = 0
    Public Property OU_CODE As String = ""
    Public Property OUC_STOCK As String = ""
    Public Property DRC_OUCODE As String = ""
    Public Property DRC_SLNO As String = ""
    Public Property DRN_STRIP As String = ""
    Public Property DRC_NO As String = ""
    Public Property DRC_BATCHRQD As String = ""
    Public Property DRD_DATE As Date
    Public Property DRN_AMOUNT As Decimal = 0
    Public Property DRC_CANCEL As String = ""
    Public Property DRN_PACK As String = ""
    Public Property TXN_SALPER As Decimal = 0
    Public Property ITC_DOCTYPE As String = ""
    Public Property ITC_SLNO As String = ""
    Public Property ITC_DOCNO As String = ""
    Public Property IMC_SLNO As String = ""
    Public Property PDN_BARCODE As String = ""
    Public Property ITN_ORIGINALMRP As Decimal = 0
    Public Property DPC_ITC_BREAKABLE As String = ""
    Public Property DPN_ITN_BREAKQTY As Integer = 0
    Public Property DDC_MHCODE As String = ""
    Public Property US_CODE As String = ""
    Public Property DRC_FINYEAR As String = ""
    Public Property CGSTPerc As String = "0"
    Public Property SGSTPerc As String = "0"
    Public Property CGSTAmt As String = "0"
    Public Property CGSTCHAmt As String = "0"
    Public Property CGSTCRAmt As String = "0"
    Public Property SGSTAmt As String = "0"
    Public Property SGSTCHAmt As String = "0"
    Public Property SGSTCRAmt As String = "0"
    Public Property cessper As Double = 0.0
    Public Property taxOnNet As String = ""
    Public Property LOOSE As Decimal = 0
    Public Property Qty As Decimal = 0
    Public Property QOH As Decimal = 0
    Public Property MRNO As String = ""
    Public Property MRCSLNO As String = ""
    Public Property COUNTERCODE As String = ""
    Public Property CACR As String = ""
    Public Property ITC_DOCDT As Date
    Public Property STOCKABLE As String = ""
    Public Property EXPIRY As Date
    Public Property LQOH As Decimal = 0
    Public Property SUCODE As String = ""
    Public Property ACTMRP As Decimal = 0
    Public Property MRCCACEL As String = ""
    Public Property SALESPERC As Decimal = 0
    Public Property BMCSLNO As String = ""
    Public Property DOCODE As String = ""
    Public Property DISCAMT As Decimal = 0
    Public Property DISCPERC As Decimal = 0
    Public Property COPERC As Decimal = 0
    Public Property COPAYAMT As Decimal = 0
    Public Property RPCSCHEME As String = ""
    Public Property MRETMARK As String = ""
    Public Property SALESTAX As Decimal = 0
    Public Property CESS As Decimal = 0
    Public Property IPOPPACKAGE As String = ""
    Public Property IPOPPKCODE As String = ""
    Public Property CENTRECODE As String = ""
    Public Property RATE As Decimal = 0
    Public Property CuCode As String = ""
    Public Property bmc_module As String = ""
    Public Property machine As String = ""
    Public Property docno As String = ""
    Public Property docdate As String = ""
    Public Property apctype As String = ""
    Public Property apcbefore As String = ""
    Public Property apcafter As String = ""
    Public Property apcaction As String = ""
    Public Property ptno As String = ""
    Public Property uscode As String = ""
    Public Property reason As String = ""
    Public Property mhcode As String = ""
    Public Property osuser As String = ""
    Public Property modulefrom As String = ""
    Public Property TOTTAXCH As Decimal = 0
    Public Property TOTTAXCR As Decimal = 0
    Public Property creditAmt As Decimal = 0
    Public Property IGSTAmt As Decimal = 0
    Public Property IGSTPer As Decimal = 0
End Class
