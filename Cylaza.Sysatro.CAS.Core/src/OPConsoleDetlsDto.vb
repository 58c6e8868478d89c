' Carries one flat record of 131 public auto-properties, inheriting from DTO and adding no
' behaviour other than its constructor. The values are mostly String and Double, plus four
' DateTime fields. The parameterless constructor gives each String empty text and each Double
' zero, so right after construction none of those members is Nothing. Callers then overwrite
' whichever fields their operation uses.
Imports Microsoft.VisualBasic
Imports System
''' <summary>
''' The members declared here are plain auto-properties with no validation. Any value a caller
''' assigns is stored as given, including Nothing for a String or a negative amount.
''' </summary>
Public Class OPConsoleDetlsDto
      Inherits DTO

      Public Property OPC_SLNO As String
      Public Property OP_NO As String
      Public Property FOLIO As String
      Public Property OPC_CACR As String
      ''' <summary>
      ''' This is one of four DateTime properties, with OPD_CHQDATE, OPD_EXPDATE and CLOSED_DATE.
      ''' The constructor sets none of them, so they start at DateTime's default, midnight on 1
      ''' January of year 1. A reader cannot tell that default apart from an explicitly assigned
      ''' DateTime.MinValue.
      ''' </summary>
      Public Property OPD_DATE As DateTime
      Public Property OP_VISTNO As String
      Public Property PT_NO As String
      Public Property CU_CODE As String
      Public Property DO_CODE As String
      ''' <summary>
      ''' Every Double amount starts at 0 from the constructor, so arithmetic on a new instance
      ''' works without conversion. For example, adding OPN_CASH, OPN_CHEQUE, OPN_DD and OPN_CARD on
      ''' an untouched instance gives 0 + 0 + 0 + 0 = 0.
      ''' </summary>
      Public Property OPN_OPRECIPT As Double
      Public Property OPN_SURGERY As Double
      Public Property OPN_BILLING As Double
      Public Property OPN_PHARMACY As Double
      Public Property OPN_GROSS As Double
      Public Property OPN_DISCOUNT As Double
      Public Property OPN_ADVANCE As Double
      Public Property OPN_NETAMT As Double
      Public Property OPN_RECVD As Double
      Public Property OPN_CANCEL As String
      Public Property US_CODE As String
      Public Property OPC_DESC As String
      Public Property OPC_FINYEAR As String
      Public Property BL_CODE As String
      Public Property CN_CODE As String
      Public Property OPN_REFUND As Double
      Public Property INS_SLNO As String
      Public Property SC_CODE As String
      Public Property RPN_TOTDEDUCT As Double
      Public Property RPN_TOTCOPAYMENT As Double
      Public Property RPN_PTPAYABLE As Double
      Public Property OPN_CASH As Double
      Public Property OPN_CHEQUE As Double
      Public Property OPN_DD As Double
      Public Property OPC_CHQNO As String
      ''' <summary>
      ''' Like OPD_DATE, this is left at DateTime's default by the constructor.
      ''' </summary>
      Public Property OPD_CHQDATE As DateTime
      Public Property OPC_ACCNO As String
      Public Property OPC_BANK As String
      Public Property OPN_CARD As Double
      ''' <summary>
      ''' This is not initialised in the constructor either, so it reads as DateTime.MinValue until
      ''' assigned.
      ''' </summary>
      Public Property OPD_EXPDATE As DateTime
      Public Property OPC_CARDNO As String
      Public Property OPC_CARDNAME As String
      Public Property OPN_CREDIT As Double
      ''' <summary>
      ''' Unlike the neighbouring RPN_ amounts, this one is a String and starts as empty text. Any
      ''' arithmetic on it needs a conversion first.
      ''' </summary>
      Public Property RPN_ORGCOPAYMENT As String
      Public Property OPC_INSCLAME As String
      Public Property OPC_EMPCODE As String
      Public Property PN_BILLSL As String
      Public Property INS_OPAPPROVALCODE As String
      Public Property OPC_MACHINE As String
      Public Property OPC_OSUSER As String
      Public Property OPC_MODULE As String
      Public Property OPC_CARDAPPCODE As String
      ''' <summary>
      ''' Like OAC_AMOUNT, RCN_AMOUNT, the COPAYED_ members and OPN_ACTCREDIT further down, these
      ''' two are declared as String and begin as empty text. Converting empty text with
      ''' Double.Parse throws a FormatException, while Val returns 0.
      ''' </summary>
      Public Property OPN_COLLEDCASH As String
      Public Property OPN_BALANCECASHRETURN As String
      Public Property RCC_HOSBKCCODE As String
      Public Property BMC_CCAUTHCODE As String
      Public Property opc_visitcompletion As String
      Public Property CLOSED_US_CODE As String
      Public Property opn_orasid As String
      Public Property opn_oraSERIAL As String
      Public Property VSC_SLNOUNIQ As String
      Public Property Cur_Machine As String
      Public Property trc_module As String
      Public Property trc_screen As String
      Public Property trc_pkslno As String
      Public Property trc_MACHINE As String
      Public Property trc_OSUSER As String
      Public Property trc_EDUSCODE As String
      Public Property trn_orasid As String
      Public Property trn_oraserial As String
      Public Property Dtotype As String
      Public Property PC_CODE As String
      Public Property OPDN_OPRECIPT As Double
      Public Property OPDN_SURGERY As Double
      Public Property OPDN_BILLING As Double
      Public Property OPDN_PHARMACY As Double
      Public Property OPDN_DISCOUNT As Double
      Public Property OPDN_REFUND As Double
      Public Property RPN_DEDUCT As Double
      Public Property RPN_COPAYMENT As Double
      Public Property RPN_NOTINSURED As Double
      Public Property MH_CODE As String
      Public Property RPC_SLNO As String
      Public Property RPC_CNT As String
      Public Property RPC_CODE As String
      Public Property BMC_SLNO As String
      Public Property BMC_CNT As String
      Public Property IT_CODE As String
      Public Property ITC_DOCNO As String
      Public Property ITC_DOCTYPE As String
      Public Property ITC_SLNO As String
      Public Property OPC_BILLSLNO As String
      Public Property GEN_USCODE As String
      Public Property VSC_BILLSTATUS As String
      Public Property OPC_SLNOCASH As String
      Public Property OPC_SLNOCEDIT As String
      Public Property CLOSED_DATE As DateTime
      Public Property VSC_INSPENDAPPROVAL As String
      Public Property VSC_REOPENED As String
      Public Property VSD_BILLGENERATED As String
      Public Property VSC_SLNO As String
      Public Property vsc_status As String
      Public Property AR_SLNO As String
      ''' <summary>
      ''' This is text rather than Double and starts empty, so a numeric reading of a fresh instance
      ''' depends on how the caller converts "".
      ''' </summary>
      Public Property OAC_AMOUNT As String
      Public Property OAC_CANCEL As String
      Public Property OAC_MHCODE As String
      Public Property RCN_AMOUNT As String
      Public Property COPAYED_INSSLNO As String
      Public Property COPAYED_SPLIT As String
      Public Property COPAYED_CUCODE As String
      Public Property COPAYED_CREDIT As String
      Public Property OPN_ACTCREDIT As String
      Public Property OPN_BILLFEEDBACK As String
      Public Property Opc_Banktranstype As String
      Public Property Bp_Code As String
      Public Property Opc_Hosbkccode As String
      Public Property Sw_Code As String
      Public Property Opn_Tottax As Double
      Public Property Opn_Saletaxch As Double
      Public Property Opn_Saletaxcr As Double
      Public Property Opn_SaletaxNonIns As Double
      Public Property Opn_Cgst As Double
      Public Property Opn_Sgst As Double
      Public Property Opn_Taxsplit1ch As Double
      Public Property Opn_Taxsplit2ch As Double
      Public Property Opn_Taxsplit1cr As Double
      Public Property Opn_Taxsplit2cr As Double
      Public Property Opn_Totcess As Double
      Public Property Opn_Cessch As Double
      Public Property Opn_Cesscr As Double
      Public Property Opn_CessNonIns As Double
      Public Property OPC_SWBKCODE As String

      ''' <summary>
      ''' The implicit call to DTO's parameterless constructor runs before these assignments. The
      ''' lines follow the declaration order and skip the DateTime properties. Anything DTO itself
      ''' sets is left untouched here.
      ''' </summary>
      Public Sub New()
          OPC_SLNO = ""
          OP_NO = ""
          FOLIO = ""
          OPC_CACR = ""
          OP_VISTNO = ""
          PT_NO = ""
          CU_CODE = ""
          DO_CODE = ""
          ' The Integer literal 0 widens to the Double 0.0 here and in every other numeric
          ' assignment below.
          OPN_OPRECIPT = 0
          OPN_SURGERY = 0
          OPN_BILLING = 0
          OPN_PHARMACY = 0
          OPN_GROSS = 0
          OPN_DISCOUNT = 0
          OPN_ADVANCE = 0
          OPN_NETAMT = 0
          OPN_RECVD = 0
          OPN_CANCEL = ""
          US_CODE = ""
          OPC_DESC = ""
          OPC_FINYEAR = ""
          BL_CODE = ""
          CN_CODE = ""
          OPN_REFUND = 0
          INS_SLNO = ""
          SC_CODE = ""
          RPN_TOTDEDUCT = 0
          RPN_TOTCOPAYMENT = 0
          RPN_PTPAYABLE = 0
          OPN_CASH = 0
          OPN_CHEQUE = 0
          OPN_DD = 0
          OPC_CHQNO = ""
          OPC_ACCNO = ""
          OPC_BANK = ""
          OPN_CARD = 0
          OPC_CARDNO = ""
          OPC_CARDNAME = ""
          OPN_CREDIT = 0
          RPN_ORGCOPAYMENT = ""
          OPC_INSCLAME = ""
          OPC_EMPCODE = ""
          PN_BILLSL = ""
          INS_OPAPPROVALCODE = ""
          OPC_MACHINE = ""
          OPC_OSUSER = ""
          OPC_MODULE = ""
          OPC_CARDAPPCODE = ""
          OPN_COLLEDCASH = ""
          OPN_BALANCECASHRETURN = ""
          RCC_HOSBKCCODE = ""
          BMC_CCAUTHCODE = ""
          opc_visitcompletion = ""
          CLOSED_US_CODE = ""
          opn_orasid = ""
          opn_oraSERIAL = ""
          VSC_SLNOUNIQ = ""
          Cur_Machine = ""
          trc_module = ""
          trc_screen = ""
          trc_pkslno = ""
          trc_MACHINE = ""
          trc_OSUSER = ""
          trc_EDUSCODE = ""
          trn_orasid = ""
          trn_oraserial = ""
          Dtotype = ""
          PC_CODE = ""
          OPDN_OPRECIPT = 0
          OPDN_SURGERY = 0
          OPDN_BILLING = 0
          OPDN_PHARMACY = 0
          OPDN_DISCOUNT = 0
          OPDN_REFUND = 0
          RPN_DEDUCT = 0
          RPN_COPAYMENT = 0
          RPN_NOTINSURED = 0
          MH_CODE = ""
          RPC_SLNO = ""
          RPC_CNT = ""
          RPC_CODE = ""
          BMC_SLNO = ""
          BMC_CNT = ""
          IT_CODE = ""
          ITC_DOCNO = ""
          ITC_DOCTYPE = ""
          ITC_SLNO = ""
          OPC_BILLSLNO = ""
          GEN_USCODE = ""
          VSC_BILLSTATUS = ""
          OPC_SLNOCASH = ""
          OPC_SLNOCEDIT = ""
          VSC_INSPENDAPPROVAL = ""
          VSC_REOPENED = ""
          VSD_BILLGENERATED = ""
          VSC_SLNO = ""
          vsc_status = ""
          AR_SLNO = ""
          OAC_AMOUNT = ""
          OAC_CANCEL = ""
          OAC_MHCODE = ""
          ' Only this text property starts as "0" instead of empty text. On a fresh instance,
          ' Double.Parse(RCN_AMOUNT) returns 0, while Double.Parse(OAC_AMOUNT) throws because
          ' OAC_AMOUNT holds "".
          RCN_AMOUNT = "0"
          COPAYED_INSSLNO = ""
          COPAYED_SPLIT = ""
          COPAYED_CUCODE = ""
          COPAYED_CREDIT = ""
          OPN_ACTCREDIT = ""
          OPN_BILLFEEDBACK = ""
          Opc_Banktranstype = ""
          Bp_Code = ""
          Opc_Hosbkccode = ""
          Sw_Code = ""
          ' The Opn_ Double group from here to Opn_CessNonIns all starts at zero, matching the
          ' earlier Double amounts.
          Opn_Tottax = 0
          Opn_Saletaxch = 0
          Opn_Saletaxcr = 0
          Opn_SaletaxNonIns = 0
          Opn_Cgst = 0
          Opn_Sgst = 0
          Opn_Taxsplit1ch = 0
          Opn_Taxsplit2ch = 0
          Opn_Taxsplit1cr = 0
          Opn_Taxsplit2cr = 0
          Opn_Totcess = 0
          Opn_Cessch = 0
          Opn_Cesscr = 0
          Opn_CessNonIns = 0
          ' This is the last assignment. A property added to the class later gets no value unless
          ' a line is added here, so it would start as Nothing for a String or 0 for a Double.
          OPC_SWBKCODE = ""
      End Sub
  End Class
