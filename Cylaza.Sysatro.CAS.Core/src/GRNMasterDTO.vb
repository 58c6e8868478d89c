''' <summary>
''' Two plain data classes with no logic of their own. GRNMasterDTO inherits BarCodeDTO and holds
''' header values: document numbers, supplier and store codes, dates, amounts and GST totals.
''' GRNDetailsDTO holds per-item rows. The two are linked only through ListDetailDTO, so a header
''' carries its detail rows as one object graph.
''' </summary>
Public Class GRNMasterDTO
    Inherits BarCodeDTO


    Property PucSlNo As String = ""
    Property PuNo As String = ""
    ''' <summary>
    ''' Every date default here is Date.MinValue. A caller can compare against Date.MinValue to see
    ''' that a date was never assigned.
    ''' </summary>
    Property PudDate As Date = Date.MinValue
    Property SupplierCode As String = ""
    Property PucBillno As String = ""
    Property PudBillDate As Date = Date.MinValue
    Property PunAmount As Double = 0.0
    Property PunTax As Double = 0.0
    Property PunOtherAmount As Double = 0.0
    ''' <summary>
    ''' Char properties with no initializer start as Chr(0), unlike PucCancel, which starts as "N"c.
    ''' </summary>
    Property PucType As Char
    Property PucCancel As Char = "N"c
    Property UsCode As String = ""
    Property PucFinYear As String = ""

    Property PUN_ADDLCRDAYS As Double = 0.0
    Property EdDate As Date = Date.MinValue

    Property PucDesc As String = ""
    Property StoreCode As String = ""
    Property PudRecdDate As Date = Date.MinValue

    Property PunCess As Double = 0.0
    Property PunPrint As Char
    Property PucApproval As Char
    Property PucAppUserCode As String = ""
    Property PucAppDate As Date = Date.MinValue

    Property HoCode As String = ""
    Property PucMfcode As String = ""

    Property PunRound As Double = 0.0
    Property PunCashDiscount As Double = 0.0
    Property PunCashDisPercentage As Double = 0.0
    Property PucIssueTrans As Char

    Property TransferedFrom As String = ""

    Property PunItOtherAmount As Double = 0.0
    Property Othramtnotinstock As Double = 0.0

    Property InterStateGST As Boolean = False
    Property SGSTAMT As Double = 0.0
    Property CGSTAMT As Double = 0.0
    Property IGSTAMT As Double = 0.0
    ''' <summary>
    ''' This Y/N-style flag is a String defaulting to "N", while similar flags in this class are
    ''' Char.
    ''' </summary>
    Property RegisteredSupplier As String = "N"
    ''' <summary>
    ''' Even without an initializer, this Date still starts at Date.MinValue, the same as the
    ''' explicit defaults above.
    ''' </summary>
    Property PayDueDate As Date
    ''' <summary>
    ''' The New in this auto-property gives each header its own empty list, so callers can Add rows
    ''' without a Nothing check.
    ''' </summary>
    Property ListDetailDTO As New List(Of GRNDetailsDTO)
    Property PUC_WORKORDER As String = ""
End Class


''' <summary>
''' PucSlNo, PuNo, SupplierCode and StoreCode repeat header fields, and nothing in either class
''' keeps the two copies in step.
''' </summary>
Public Class GRNDetailsDTO
    Property PucSlNo As String = ""
    Property PuNo As String = ""
    Property offeritem As String = "N"
    Property PudDate As Date = Date.MinValue
    Property ItemCode As String = ""
    Property PreItemCode As String = ""
    Property PdcType As Char
    Property ItnStrip As Double = 0.0
    Property ItnPack As Double = 0.0
    Property MccBatchRequired As Char
    Property ItcBatchNo As String = ""
    Property ItcSlNo As String = ""
    ''' <summary>
    ''' In Visual Basic, Nothing for a Date is Date.MinValue, so this default matches the others.
    ''' </summary>
    Property ItdExpDate As Date = Nothing
    Property PdcDocNo As String = ""
    Property PdcDocType As Char
    Property PddDocDate As Date = Date.MinValue
    Property PdcDocSlNo As String = ""
    Property PdnQty As Double = 0.0
    Property PdnFree As Double = 0.0
    Property PdnRate As Double = 0.0
    Property PdnTaxPer As Double = 0.0
    Property PdnTaxAmount As Double = 0.0
    Property TaxCode As String = ""
    Property ItnMrp As Double = 0.0
    Property PdcCancel As Char = "N"c
    Property ItcMrpType As Char
    Property ItcPurType As Char
    Property ItcFreeType As Char
    Property ItcFlag As Char
    Property ItcTmp As Char
    Property PdnStVal As Double = 0.0
    Property PdnOrder As Integer
    Property SupplierCode As String = ""
    Property PudEdDate As Date = Date.MinValue
    Property StoreCode As String = ""
    Property PdnDisAmount As Double = 0.0
    Property PdndisPer As Double = 0.0
    Property ItcPType As Char
    Property ItnOriginalMrp As Double = 0.0
    Property PunCess As Double = 0.0
    Property ItnAssetItCode As Integer
    Property PdnBarcode As Integer

    Property PdnQoh As Double = 0.0
    Property PdnBcQoh As Double = 0.0
    ''' <summary>
    ''' Without an initializer this starts as Nothing, whereas the other String properties start as
    ''' "".
    ''' </summary>
    Property MhCode As String
    Property PucTaxOnMrp As Char
    Property PdnItOtherAmount As Double = 0.0
    Property PdnOtherAmount As Double = 0.0

    Property PdcStockable As Char
    Property freeqtytaxrequired As Char

    Property Cratio As Double = 0.0
    Property Sratio As Double = 0.0

    Property Cper As Double = 0.0
    Property Sper As Double = 0.0
    Property Iper As Double = 0.0
    Property Camt As Double = 0.0
    Property Samt As Double = 0.0
    Property Iamt As Double = 0.0

    ''' <summary>
    ''' These status flags all start False, and neither class ever changes them.
    ''' </summary>
    Property Saved As Boolean = False
    Property Edited As Boolean = False
    Property Removed As Boolean = False
    Property IsBSaved As Boolean = False
    Property PdcHsnCode As String = ""
End Class
