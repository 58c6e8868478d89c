''' <summary>
''' Carries the values of one refund record as plain auto-properties on top of DTO, with no logic of
''' its own, so any checking or conversion happens in the code that fills or reads it. Nearly every
''' field, amounts included, is a String set to "" at construction, so an unset field reads as an
''' empty string rather than Nothing, and numeric use needs a parse. Only the RFN_TOTTAX* and
''' RFN_TAX* fields are Doubles, starting at 0. The four DateTime properties have no initialiser, so
''' an unset one holds DateTime.MinValue.
''' </summary>
Public Class BillRefundDto : Inherits DTO
    Public Property BL_CODE As String = ""
    Public Property RFC_CACR As String = ""
    Public Property RFC_SLNO As String = ""
    Public Property RPC_SLNO As String = ""
    Public Property CN_CODE As String = ""
    Public Property RFN_GROAMT As String = ""
    Public Property RFN_DISAMT As String = ""
    Public Property RFN_NETAMT As String = ""
    Public Property RFC_FINYEAR As String = ""
    Public Property RFC_PATIENT As String = ""
    Public Property RFC_CANCEL As String = ""
    Public Property US_CODE As String = ""
    Public Property RF_NO As String = ""
    Public Property RFD_DATE As DateTime
    Public Property RFC_COLLPRINT As String = ""
    Public Property RPN_RTTOTDEDUCT As String = ""
    Public Property RPN_RTTOTCOPAYMENT As String = ""
    Public Property RPN_RTPTPAYABLE As String = ""
    Public Property RPN_RTCREDIT As String = ""
    Public Property RFN_CASH As String = ""
    Public Property RFN_CHEQUE As String = ""
    Public Property RFC_CHQNO As String = ""
    Public Property RFD_CHQDATE As DateTime
    Public Property RFC_ACCNO As String = ""
    Public Property RFC_BANKNAME As String = ""
    Public Property RFN_CARD As String = ""
    Public Property RFC_CARDNO As String = ""
    Public Property RFC_CARDNAME As String = ""
    Public Property RFD_EXPDATE As DateTime
    Public Property RFC_CU_CODE As String = ""
    Public Property RFC_PATPAYONLY As String = ""
    Public Property RPC_CONSOLIDATE As String = ""
    Public Property MH_CODE As String = ""
    Public Property RFC_MACHINE As String = ""
    Public Property RFC_OSUSER As String = ""
    Public Property RFC_MODULE As String = ""
    Public Property RFC_REMARKS As String = ""
    Public Property BMC_CANUSCODE As String = ""
    Public Property BMD_CANDATE As String = ""
    Public Property RFC_CANREMARKS As String = ""
    Public Property RPN_RTACTCREDIT As String = ""
    Public Property RFD_RETDATE As DateTime
    Public Property RFC_RETUSCODE As String = ""
    Public Property RFC_RETCNCODE As String = ""
    Public Property RFN_TOTTAXMast As Double = 0
    Public Property RFN_TOTTAXCHMast As Double = 0
    Public Property RFN_TOTTAXCRMast As Double = 0
    Public Property RFC_TAXONNET As String = ""
    Public Property RFC_TAXCODE As String = ""
    Public Property RFN_TAXPER As Double = 0
    Public Property RFN_TOTTAX As Double = 0
    Public Property RFN_TOTTAXCH As Double = 0
    Public Property RFN_TOTTAXCR As Double = 0
    Public Property RFN_TAXSPLITPER As Double = 0
    Public Property RFN_TAXSPLIT1 As Double = 0
    Public Property RFN_TAXSPLIT2 As Double = 0
    Public Property RFN_TAXSPLIT1CH As Double = 0
    Public Property RFN_TAXSPLIT2CH As Double = 0
    Public Property RFN_TAXSPLIT1CR As Double = 0
    Public Property RFN_TAXSPLIT2CR As Double = 0
    Public Property Bp_Code As String = ""
    Public Property Bkc_Code As String = ""
    Public Property Rfc_Banktranstype As String = ""
    Public Property RPN_GROAMT As String = ""
    Public Property RPC_CNT As String = ""
    Public Property PT_NO As String = ""
    Public Property RPC_CODE As String = ""
    Public Property DO_CODE As String = ""
    Public Property PD_CODE As String = ""
    Public Property RPN_DISPER As String = ""
    Public Property RPN_DISAMT As String = ""
    Public Property RPN_NETAMT As String = ""
    Public Property RPC_SCHEME As String = ""
    Public Property RPN_RTDEDUCT As String = ""
    Public Property RPN_RTCOPAYMENT As String = ""
    Public Property Sw_Code As String = ""
End Class
