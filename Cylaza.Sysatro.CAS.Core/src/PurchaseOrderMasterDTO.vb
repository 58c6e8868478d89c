Imports System.Collections.Generic
''' <summary>
''' Data carrier for one purchase order header, its item lines and its other charges. It has no
''' logic beyond the start values set in New.
''' </summary>
Public Class PurchaseOrderMasterDTO
    ''' <summary>
    ''' Every field gets a known start value here. Only the dates and TYPE are left at their type's
    ''' default.
    ''' </summary>
    Public Sub New()
        ' Nothing on a Date gives Date.MinValue, not a null, because Date is a value type. An
        ' unset order date reads as the minimum date, so a "no date" check must test against
        ' Date.MinValue. The same holds for the quotation, enquiry, valid-up-to and pod_edd dates.
        PODDATE = Nothing
        ' Text fields start as empty strings rather than Nothing, so string methods can be called
        ' on a new order's fields directly.
        SUCODE = ""
        ' TYPE is a Char, so Nothing makes it the null character Chr(0), neither a space nor "N".
        ' A test such as TYPE = "N" is false on a new order.
        TYPE = Nothing
        REPNAME = ""
        ' The one-letter string converts to the Char "N". CANCEL, CLOSE and AmendMendStatus hold a
        ' single character, and VB's conversion keeps only the first character of a longer string.
        CANCEL = "N"
        ' NETAMOUNT is a stored value. This class does not derive it from the line, tax, cess or
        ' charge amounts.
        NETAMOUNT = 0
        CLOSE = "N"
        POCSLNO = ""
        PONO = ""
        US_CODE = ""
        POCFINYEAR = ""
        STCODE = ""
        DELIVERY = ""
        PAYMENT = ""
        REMARK = ""
        DISPATCH = ""
        REQFOR = ""
        BUDGET = ""
        PUR_PATH = ""
        MF_CODE = ""
        POC_REFNO = ""
        POC_QUOTNO = ""
        POC_ENQUIRYNO = ""
        POD_QUOT_DATE = Nothing
        POD_ENQUIRY_DATE = Nothing
        PDN_EXRATE = 0
        PON_CESS = 0
        PON_TAXAMT = 0
        POC_MHCODE = ""
        AmendMendStatus = "N"
        AmendMendFromSlno = ""
        Reason = ""
        POC_PRIORITY = ""
        POD_VALIDUPTO = Nothing
        pod_edd = Nothing
        ' Both lists start empty rather than Nothing, so lines and charges can be added or counted
        ' on a new order without a null check. The setters still accept any list, Nothing
        ' included.
        ListDetailDTO = New List(Of PurchaseOrderDetailDTO)
        LisyOtherCharge = New List(Of POCommonOtherChrges)
        PON_ITOTHRAMT = 0
        PON_OTHRAMT = 0
        ' Unlike CANCEL and CLOSE, RegisteredSupplier and InterStateGST are Strings. These flags
        ' compare as text and can hold more than one character.
        RegisteredSupplier = "N"
        IGSTAMT = 0
        CGSTAMT = 0
        SGSTAMT = 0
        InterStateGST = "N"
        ' POCCLOSE starts empty, not "N" like CLOSE. A test for "N" does not treat an unset value
        ' as not closed.
        POCCLOSE = ""
        orgPOCSLNO = ""
        POTermsAndConditions = ""
        IncludePOTermsAndConditions = ""
        POoutlet = ""
        InformedtoSupplier = ""
        PM_CODE = ""
        ItemDetails = ""
        AdvanceDetails = ""
        AdvanceAmount = 0
        Workorder = ""
        POC_SPECIALAPPROVALREQ = ""
    End Sub

    ''' <summary>Gets or sets the PODDATE.</summary> 
    ''' <value>The PODDATE.</value> 
    Public Property PODDATE() As Date

    ''' <summary>Gets or sets the SUCODE.</summary> 
    ''' <value>The SUCODE.</value> 
    Public Property SUCODE() As String

    ''' <summary>Gets or sets the TYPE.</summary> 
    ''' <value>The TYPE.</value> 
    Public Property TYPE() As Char

    ''' <summary>Gets or sets the REPNAME.</summary> 
    ''' <value>The REPNAME.</value> 
    Public Property REPNAME() As String

    ''' <summary>Gets or sets the CANCEL.</summary> 
    ''' <value>The CANCEL.</value> 
    Public Property CANCEL() As Char

    ''' <summary>Gets or sets the NETAMOUNT.</summary> 
    ''' <value>The NETAMOUNT.</value> 
    Public Property NETAMOUNT() As Double

    ''' <summary>Gets or sets the CLOSE.</summary> 
    ''' <value>The CLOSE.</value> 
    Public Property CLOSE() As Char

    ''' <summary>Gets or sets the POCSLNO.</summary> 
    ''' <value>The POCSLNO.</value> 
    Public Property POCSLNO() As String

    ''' <summary>Gets or sets the PONO.</summary> 
    ''' <value>The PONO.</value> 
    Public Property PONO() As String

    ''' <summary>Gets or sets the US_CODE.</summary> 
    ''' <value>The US_CODE.</value> 
    Public Property US_CODE() As String

    ''' <summary>Gets or sets the POCFINYEAR.</summary> 
    ''' <value>The POCFINYEAR.</value> 
    Public Property POCFINYEAR() As String

    ''' <summary>Gets or sets the STCODE.</summary> 
    ''' <value>The STCODE.</value> 
    Public Property STCODE() As String

    ''' <summary>Gets or sets the DELIVERY.</summary> 
    ''' <value>The DELIVERY.</value> 
    Public Property DELIVERY() As String

    ''' <summary>Gets or sets the PAYMENT.</summary> 
    ''' <value>The PAYMENT.</value> 
    Public Property PAYMENT() As String

    ''' <summary>Gets or sets the REMARK.</summary> 
    ''' <value>The REMARK.</value> 
    Public Property REMARK() As String

    ''' <summary>Gets or sets the DISPATCH.</summary> 
    ''' <value>The DISPATCH.</value> 
    Public Property DISPATCH() As String

    ''' <summary>Gets or sets the REQFOR.</summary> 
    ''' <value>The REQFOR.</value> 
    Public Property REQFOR() As String

    ''' <summary>Gets or sets the BUDGET.</summary> 
    ''' <value>The BUDGET.</value> 
    Public Property BUDGET() As String

    ''' <summary>Gets or sets the PUR_PATH.</summary> 
    ''' <value>The PUR_PATH.</value> 
    Public Property PUR_PATH() As String

    ''' <summary>Gets or sets the MF_CODE.</summary> 
    ''' <value>The MF_CODE.</value> 
    Public Property MF_CODE() As String

    ''' <summary>Gets or sets the POC_REFNO.</summary> 
    ''' <value>The POC_REFNO.</value> 
    Public Property POC_REFNO() As String

    ''' <summary>Gets or sets the POC_QUOTNO.</summary> 
    ''' <value>The POC_QUOTNO.</value> 
    Public Property POC_QUOTNO() As String

    ''' <summary>Gets or sets the POC_ENQUIRYNO.</summary> 
    ''' <value>The POC_ENQUIRYNO.</value> 
    Public Property POC_ENQUIRYNO() As String

    ''' <summary>Gets or sets the POD_QUOT_DATE.</summary> 
    ''' <value>The POD_QUOT_DATE.</value> 
    Public Property POD_QUOT_DATE() As Date

    ''' <summary>Gets or sets the POD_ENQUIRY_DATE.</summary> 
    ''' <value>The POD_ENQUIRY_DATE.</value> 
    Public Property POD_ENQUIRY_DATE() As Date

    ''' <summary>Gets or sets the PDN_EXRATE.</summary> 
    ''' <value>The PDN_EXRATE.</value> 
    Public Property PDN_EXRATE() As Double

    ''' <summary>Gets or sets the PON_CESS.</summary> 
    ''' <value>The PON_CESS.</value> 
    Public Property PON_CESS() As Double

    ''' <summary>Gets or sets the PON_TAXAMT.</summary> 
    ''' <value>The PON_TAXAMT.</value> 
    Public Property PON_TAXAMT() As Double

    ''' <summary>Gets or sets the POC_MHCODE.</summary> 
    ''' <value>The POC_MHCODE.</value> 
    Public Property POC_MHCODE() As String

    ''' <summary>Gets or sets the AmendMendStatus.</summary> 
    ''' <value>The AmendMendStatus.</value> 
    Public Property AmendMendStatus() As Char

    ''' <summary>Gets or sets the AmendMendFromSlno.</summary> 
    ''' <value>The AmendMendFromSlno.</value> 
    Public Property AmendMendFromSlno() As String

    ''' <summary>Gets or sets the Reason.</summary> 
    ''' <value>The Reason.</value> 
    Public Property Reason() As String

    ''' <summary>Gets or sets the POC_PRIORITY.</summary> 
    ''' <value>The POC_PRIORITY.</value> 
    Public Property POC_PRIORITY() As String

    ''' <summary>Gets or sets the POD_VALIDUPTO.</summary> 
    ''' <value>The POD_VALIDUPTO.</value> 
    Public Property POD_VALIDUPTO() As Date

    ''' <summary>Gets or sets the pod_edd.</summary> 
    ''' <value>The pod_edd.</value> 
    Public Property pod_edd() As Date

    ''' <summary>Gets or sets the ListDetailDTO.</summary> 
    ''' <value>The ListDetailDTO.</value> 
    Public Property ListDetailDTO() As List(Of PurchaseOrderDetailDTO)

    ''' <summary>Gets or sets the LisyOtherCharge.</summary> 
    ''' <value>The LisyOtherCharge.</value> 
    Public Property LisyOtherCharge() As List(Of POCommonOtherChrges)

    ''' <summary>Gets or sets the PON_ITOTHRAMT.</summary> 
    ''' <value>The PON_ITOTHRAMT.</value> 
    Public Property PON_ITOTHRAMT() As Double

    ''' <summary>Gets or sets the PON_OTHRAMT.</summary> 
    ''' <value>The PON_OTHRAMT.</value> 
    Public Property PON_OTHRAMT() As Double

    ''' <summary>Gets or sets the RegisteredSupplier.</summary> 
    ''' <value>The RegisteredSupplier.</value> 
    Public Property RegisteredSupplier() As String

    ''' <summary>Gets or sets the IGSTAMT.</summary> 
    ''' <value>The IGSTAMT.</value> 
    Public Property IGSTAMT() As Double

    ''' <summary>Gets or sets the CGSTAMT.</summary> 
    ''' <value>The CGSTAMT.</value> 
    Public Property CGSTAMT() As Double

    ''' <summary>Gets or sets the SGSTAMT.</summary> 
    ''' <value>The SGSTAMT.</value> 
    Public Property SGSTAMT() As Double

    ''' <summary>Gets or sets the InterStateGST.</summary> 
    ''' <value>The InterStateGST.</value> 
    Public Property InterStateGST() As String

    ''' <summary>Gets or sets the POCCLOSE.</summary> 
    ''' <value>The POCCLOSE.</value> 
    Public Property POCCLOSE() As String

    ''' <summary>Gets or sets the orgPOCSLNO.</summary> 
    ''' <value>The orgPOCSLNO.</value> 
    Public Property orgPOCSLNO() As String

    ''' <summary>Gets or sets the POTermsAndConditions.</summary> 
    ''' <value>The POTermsAndConditions.</value> 
    Public Property POTermsAndConditions() As String

    ''' <summary>Gets or sets the IncludePOTermsAndConditions.</summary> 
    ''' <value>The IncludePOTermsAndConditions.</value> 
    Public Property IncludePOTermsAndConditions() As String

    ''' <summary>Gets or sets the POoutlet.</summary> 
    ''' <value>The POoutlet.</value> 
    Public Property POoutlet() As String

    ''' <summary>Gets or sets the InformedtoSupplier.</summary> 
    ''' <value>The InformedtoSupplier.</value> 
    Public Property InformedtoSupplier() As String

    ''' <summary>Gets or sets the PM_CODE.</summary> 
    ''' <value>The PM_CODE.</value> 
    Public Property PM_CODE() As String

    ''' <summary>Gets or sets the ItemDetails.</summary> 
    ''' <value>The ItemDetails.</value> 
    Public Property ItemDetails() As String

    ''' <summary>Gets or sets the AdvanceDetails.</summary> 
    ''' <value>The AdvanceDetails.</value> 
    Public Property AdvanceDetails() As String

    ''' <summary>Gets or sets the AdvanceAmount.</summary> 
    ''' <value>The AdvanceAmount.</value> 
    Public Property AdvanceAmount() As Double

    ''' <summary>Gets or sets the Workorder.</summary> 
    ''' <value>The Workorder.</value> 
    Public Property Workorder() As String

    ''' <summary>Gets or sets the POC_SPECIALAPPROVALREQ.</summary> 
    ''' <value>The POC_SPECIALAPPROVALREQ.</value> 
    Public Property POC_SPECIALAPPROVALREQ() As String

End Class
