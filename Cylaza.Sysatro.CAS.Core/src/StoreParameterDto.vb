' Holds a flat set of store and purchasing parameter values as auto-implemented properties on a
' DTO subclass, with no behaviour beyond default values. The constructor gives String properties
' either "" or a one-letter "N"/"Y" flag, and numeric properties 0, so a fresh instance does not
' hand out Nothing for those strings. The Date properties and the later Int32 properties are
' skipped by the constructor, so they keep the language defaults of 1/1/0001 and 0. Callers fill
' and read the properties directly, in any order.
Imports System.Data.SqlClient
''' <summary>
''' Adds only properties and a constructor to DTO; nothing from the base class is overridden here.
''' </summary>
Public Class StoreParameterDto
	Inherits DTO
	''' <summary>
	''' The assignments have no dependencies on one another, so their order does not affect the
	''' result.
	''' </summary>
	Public Sub New()
		' Most flag defaults are "N"; HOC_STOCKADJVAL further down is the only one that starts as
		' "Y".
		Me.PSC_QUOTBASEDONOFFERITEM = "N"
		Me.MHC_GST = "N"
		' The Integer literal 0 widens implicitly to a Decimal zero for these Decimal properties.
		Me.PSN_LPONO = 0
		Me.PSN_LGRNO = 0
		Me.PSN_LPUNO = 0
		Me.PSN_LSINO = 0
		Me.PSN_DAMAGE = 0
		Me.PSN_PURET = 0
		Me.PSN_PCLNO = 0
		Me.PSN_LINDNO = 0
		Me.PSN_DAYS = 0
		Me.PSC_BARCODE = ""
		Me.PSC_AUTOREFRESH = ""
		Me.PSC_CESS = 0
		Me.HON_INVENTORYDECIMAL = 0
		Me.PSN_A_VALUE = 0
		Me.PSN_B_VALUE = 0
		Me.PSN_C_VALUE = 0
		Me.PSN_AGE1 = 0
		Me.PSN_AGE2 = 0
		Me.PSN_AGE3 = 0
		Me.PSN_AGE4 = 0
		Me.PSC_FOOT_DAMAGE = ""
		Me.PSC_FOOT_PRETURN = ""
		Me.PSC_VENDEREVLAUTO = ""
		Me.PSC_KEY = ""
		Me.ST_CODE = ""
		Me.PSC_DLNO1 = ""
		Me.PSC_DLNO2 = ""
		Me.PSC_DLNO3 = ""
		Me.PSC_DLNO4 = ""
		Me.PSC_FOOT_GRN = ""
		Me.PSC_AMTREQ = ""
		Me.PSN_PURCHDAYS = 0
		Me.PSN_GRN_NETROUND = 0
		Me.PSC_FOOT_PURCHASE = ""
		Me.PSC_PURAPPROVALFORPOST = "N"
		Me.PSC_PURCHDESPATCH = "N"
		Me.PSC_SUPP_ITEM = ""
		Me.PSC_UPDATE_GRNRATE = ""
		Me.PSC_CASHTYPE_GRN = ""
		Me.PSC_CREDITTYPE_GRN = ""
		Me.PSC_BARCODEQTY_IN_NUMBERS = ""
		' PSN_GRNQTYDECIMAL is a String, so this default is the text "2", not a number; code that
		' needs a count must convert it, e.g. CInt("2") gives 2.
		Me.PSN_GRNQTYDECIMAL = "2"
		Me.PSC_PO_REQAUTH = ""
		Me.PSC_PO_APPROVAL = ""
		Me.PSC_MS_POGEN = ""
		Me.PSC_PO_BULKGENERATION = ""
		Me.PSC_POQTYCHECK = ""
		Me.PSC_FOOTER_PORDER = ""
		Me.PSC_FOOT_PORDER = ""
		Me.PST_REMARKS_ORDER = ""
		Me.PSC_PORDER_APPROVEDBY = ""
		Me.PST_POPRINT = ""
		Me.PSC_POGENERATION = ""
		' PSN_PURISSDAYS is declared As String, so its default is "" rather than 0, unlike the
		' numeric day properties near it.
		Me.PSN_PURISSDAYS = ""
		Me.PSN_POVALIDITYDAYS = 0
		Me.PSN_POEXPDAY = 0
		Me.PSN_QUOTMANUFWISE = ""
		Me.PSN_ADDRESS1 = ""
		Me.PSN_ADDRESS2 = ""
		Me.PSN_ADDRESS3 = ""
		Me.PSN_ADDRESS4 = ""
		Me.PSN_INDENTPENDDAYS = 0
		Me.PSN_POPENDDAYS = 0
		Me.ST_INTENT = ""
		Me.PSC_SHOWSTOREITEM = ""
		Me.PSC_HIGHPRIORITYLIST = ""
		Me.PSC_STREQFULL = ""
		Me.PSC_OUTLET = ""
		Me.PSC_SIAMT = ""
		Me.PSC_DIRECTISS_ACKMNT = ""
		Me.PSC_DIRECTISSUE = ""
		Me.PSC_BATCHSELECTION = ""
		Me.PSC_FOOT_STORE = ""
		Me.PSN_STOREISS_PRINT = 0
		Me.PSN_PSTSHORTEXP = 0
		Me.PSN_PSTEXP = 0
		Me.PSC_LIST_REORDLVLITEM = ""
		Me.MHC_STOCKADJ_PHYSICALQTY = ""
		Me.HOC_TINNUMBER = ""
		Me.PSN_EXPBATCH = ""
		Me.HOC_DEFLTDTINFIND = ""
		Me.PSC_GRNNONSTOCKABLE = ""
		Me.PSC_FREEQTYCHK = ""
		Me.PSN_EXPGRACE = ""
		Me.PSL_POFORW = 0
		Me.PSL_POBACK = 0
		Me.PSC_EXCESSQTY = ""
		' PSC_SR_APPRVLREQ, IssueByLoginUser and HOC_STOCKADJVAL are Char, so each one-character
		' String literal is converted to its Char, e.g. "N" becomes "N"c; this implicit conversion
		' compiles only with Option Strict off.
		Me.PSC_SR_APPRVLREQ = "N"
           Me.IssueByLoginUser = "N"
           Me.HOC_STOCKADJVAL = "Y"
		Me.UGSRAPRLEVEL_SR_APRLVL = ""
		Me.UGSRAPRLEVEL_MHCODE = ""
		Me.UGSRAPRLEVEL_CMODULE = ""
		Me.UGSRAPRLEVEL_GRPKEY = ""
		' PSC_STOCKAFTERAPPROVAL and Psc_PratebasedonMargin are Char as well, so the same
		' String-to-Char conversion applies to them.
		Me.PSC_STOCKAFTERAPPROVAL = "N"
		Me.QuotationLinkingBasedOnOffer = "N"
		Me.PaymentTermsMandatoryinPO = "N"
		Me.Psc_PratebasedonMargin = "N"
		Me.PSC_WorkOrderItem = ""
		Me.PSC_WorkOrderItemDesc = ""
		Me.Nilltaxcode = ""
	End Sub

       ''' <summary>
       ''' Auto-implemented properties with public get and set and no validation, so any value of
       ''' the declared type can be stored, including Nothing for the String ones.
       ''' </summary>
       Property PSC_QUOTBASEDONOFFERITEM() As String
       Property MHC_GST() As String
       Property PSN_LPONO() As Decimal
       Property PSN_LGRNO() As Decimal
       Property PSN_LPUNO() As Decimal
       Property PSN_LSINO() As Decimal
       Property PSN_DAMAGE() As Decimal
       Property PSN_PURET() As Decimal
       Property PSN_PCLNO() As Decimal
       Property PSN_LINDNO() As Decimal
       Property PSN_DAYS() As Decimal
       Property PSC_BARCODE() As String
	Property PSC_AUTOREFRESH() As String
       ''' <summary>
       ''' Date properties are never assigned in the constructor and so hold Date.MinValue, 1/1/0001
       ''' 00:00:00, until set.
       ''' </summary>
       Property PSD_STDATE() As Date
	Property PSD_CUTOFFDT() As Date
       Property PSC_CESS() As Decimal
       Property HON_INVENTORYDECIMAL() As Decimal
	Property PSN_A_VALUE() As Decimal
	Property PSN_B_VALUE() As Decimal
	Property PSN_C_VALUE() As Decimal
	Property PSN_AGE1() As Decimal
	Property PSN_AGE2() As Decimal
	Property PSN_AGE3() As Decimal
	Property PSN_AGE4() As Decimal
	Property PSC_FOOT_DAMAGE() As String
       Property PSC_FOOT_PRETURN() As String
       Property PSC_VENDEREVLAUTO() As String
       Property PSC_KEY() As String
       Property ST_CODE() As String
	Property PSC_DLNO1() As String
       Property PSC_DLNO2() As String
       Property PSC_DLNO3() As String
       Property PSC_DLNO4() As String
       Property PSD_DLDATE() As Date
	Property PSC_FOOT_GRN() As String
       Property PSC_AMTREQ() As String
       Property PSN_PURCHDAYS() As Decimal
       Property PSN_GRN_NETROUND() As Decimal
       Property PSC_FOOT_PURCHASE() As String
	Property PSC_PURAPPROVALFORPOST() As String
	Property PSC_PURCHDESPATCH() As String
       Property PSC_SUPP_ITEM() As String
       Property PSC_UPDATE_GRNRATE() As String
       Property PSC_CASHTYPE_GRN() As String
       Property PSC_CREDITTYPE_GRN() As String
       Property PSC_BARCODEQTY_IN_NUMBERS() As String
	Property PSN_GRNQTYDECIMAL() As String
	Property PSC_PO_REQAUTH() As String
	Property PSC_PO_APPROVAL() As String
	Property PSC_MS_POGEN() As String
	Property PSC_PO_BULKGENERATION() As String
	Property PSC_POQTYCHECK() As String
	Property PSC_FOOTER_PORDER() As String
	Property PSC_FOOT_PORDER() As String
       Property PST_REMARKS_ORDER() As String
	Property PSC_PORDER_APPROVEDBY() As String
	Property PST_POPRINT() As String
	Property PSC_POGENERATION() As String
	Property PSN_PURISSDAYS() As String
       Property PSN_POVALIDITYDAYS() As Decimal
       Property PSN_POEXPDAY() As Decimal
       Property PSN_QUOTMANUFWISE() As String
       Property PSN_ADDRESS1() As String
       Property PSN_ADDRESS2() As String
       Property PSN_ADDRESS3() As String
       Property PSN_ADDRESS4() As String
       ''' <summary>
       ''' These two are Integer, unlike the Decimal PSN_ counts above, so an implicitly converted
       ''' Decimal is rounded to even, e.g. 2.5 becomes 2.
       ''' </summary>
       Property PSN_INDENTPENDDAYS() As Integer
       Property PSN_POPENDDAYS() As Integer
       Property ST_INTENT() As String
       Property PSC_SHOWSTOREITEM() As String
       Property PSC_HIGHPRIORITYLIST() As String
       Property PSC_STREQFULL() As String
       Property PSC_OUTLET() As String
       Property PSC_SIAMT() As String
       Property PSC_DIRECTISS_ACKMNT() As String
       Property PSC_DIRECTISSUE() As String
       Property PSC_BATCHSELECTION() As String
       Property PSC_FOOT_STORE() As String
       Property PSN_STOREISS_PRINT() As Decimal
       Property PSN_PSTSHORTEXP() As Decimal
       Property PSN_PSTEXP() As Decimal
	Property PSC_LIST_REORDLVLITEM() As String
       Property MHC_STOCKADJ_PHYSICALQTY() As String
       Property HOC_TINNUMBER() As String
       Property PSN_EXPBATCH() As String
       Property HOC_DEFLTDTINFIND() As String
	Property PSC_GRNNONSTOCKABLE() As String
       Property PSC_FREEQTYCHK() As String
       Property HOD_MINDATE() As Date
       Property PSN_EXPGRACE() As String
       Property PSL_POFORW() As Integer
       Property PSL_POBACK() As Integer
       Property PSC_EXCESSQTY() As String
       ''' <summary>
       ''' These Int32 properties, and PSC_REQREFRESH below, get no constructor default and rely on
       ''' the implicit 0.
       ''' </summary>
       Property PSN_FORWARD() As Int32
       Property PSN_BACKWARD() As Int32
	Property PSC_REQREFRESH() As Int32
	Property PSN_MIN_DAYS() As Int32
	Property PSN_MAX_DAYS() As Int32
	Property PSN_REMIN_DAYS() As Int32
	Property PSN_REMED_DAYS() As Int32
	Property PSN_REMAX_DAYS() As Int32
	''' <summary>
	''' A Char holds one character; under Option Strict off, assigning a longer String keeps only
	''' its first character, e.g. "Yes" becomes "Y"c.
	''' </summary>
	Property PSC_SR_APPRVLREQ() As Char
       Property IssueByLoginUser() As Char
       Property HOC_STOCKADJVAL() As Char
	Property UGSRAPRLEVEL_SR_APRLVL() As String
	Property UGSRAPRLEVEL_MHCODE() As String
	Property UGSRAPRLEVEL_CMODULE() As String
	Property UGSRAPRLEVEL_GRPKEY() As String
	Property PSC_STOCKAFTERAPPROVAL() As Char
	''' <summary>
	''' QuotationLinkingBasedOnOffer and PaymentTermsMandatoryinPO default to "N" like the Char
	''' flags, but they are String, so they can also hold longer text.
	''' </summary>
	Property QuotationLinkingBasedOnOffer() As String
	Property PaymentTermsMandatoryinPO() as string
	Property Psc_PratebasedonMargin() As Char
	Property PSC_WorkOrderItem() As String
	Property PSC_WorkOrderItemDesc() As String
	Property Nilltaxcode() As String

   End Class
