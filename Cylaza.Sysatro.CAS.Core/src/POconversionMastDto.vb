''' <summary>
''' Four plain data holders with no behavior: a quotation detail row, a purchase-order header that
''' owns a list of purchase-order detail rows, and a small record pairing an integer serial with
''' remarks. The first three constructors set most String properties to empty text and most numeric
''' properties to zero, so a fresh instance's text fields are empty rather than Nothing. Date
''' properties are not given a value and keep Date's default. The header builds its detail list in
''' its constructor, so a caller can add rows to it straight away.
''' </summary>
Public Class QtnConvrtDetail
    Public Sub New()
        ' QUD_DATE is the one property not set here, so it keeps the default Date value.
        ' Quantities are text and start as "", while rates and amounts are Double and start at
        ' 0.0.
        QUC_SLNO = "" : QU_NO = "" : IT_CODE = "" : QUN_RATE = 0.0 : QUN_DISPER = 0.0 : QUN_DISAMT = 0.0 : QUN_NETAMT = 0.0
        QUN_TAXAMT = 0.0 : QUN_NETUNITRATE = 0.0 : TX_CODE = "" : QUC_CANCEL = "" : QUN_QTY = "" : QUN_FREEQTY = ""
        QUC_ACTIVE = "" : US_CODE_LV1 = "" : US_CODE_LV2 = "" : US_CODE_LV3 = "" : US_CODE_LV4 = "" : QUC_REMARKS = ""
        QUN_MRP = 0.0 : QUOT_DOCNO = "" : QUC_MHCODE = "" : QUC_ITEMSELTYPE = ""
    End Sub

    Public Property QUC_SLNO() As String
    Public Property QU_NO() As String
    Public Property QUD_DATE() As Date
    Public Property IT_CODE() As String
    Public Property QUN_RATE() As Double
    Public Property QUN_DISPER() As Double
    Public Property QUN_DISAMT() As Double
    Public Property QUN_NETAMT() As Double
    Public Property QUN_TAXAMT() As Double
    Public Property QUN_NETUNITRATE() As Double
    Public Property TX_CODE() As String
    Public Property QUC_CANCEL() As String
    ''' <summary>
    ''' Quantity and free quantity are held as text. An untouched instance holds "" here, and a
    ''' numeric conversion such as CDbl rejects that, so a reader must allow for empty text.
    ''' </summary>
    Public Property QUN_QTY() As String
    Public Property QUN_FREEQTY() As String
    Public Property QUC_ACTIVE() As String
    Public Property US_CODE_LV1() As String
    Public Property US_CODE_LV2() As String
    Public Property US_CODE_LV3() As String
    Public Property US_CODE_LV4() As String
    Public Property QUC_REMARKS() As String
    Public Property QUN_MRP() As Double
    Public Property QUOT_DOCNO() As String
    Public Property QUC_MHCODE() As String
    Public Property QUC_ITEMSELTYPE() As String
End Class

Public Class POconversionMastDto
    ''' <summary>
    ''' POMdate, POMquotDate, POMenquiryDate and POMvalidUpto are not set and keep the default Date
    ''' value. Assigning Nothing to POMedDate gives that same default value, because Date is a value
    ''' type.
    ''' </summary>
    Public Sub New()
        POMSupplierCode = "" : POMtype = "" : POMrepName = "" : POMcancelStatus = ""
        POMamount = 0.0 : POMcloseStatus = "" : POMserial = "" : POMnum = "" : POMUser = ""
        POMFinanceYear = "" : POMStoreCode = "" : POMdelivery = "" : POMpayment = "" : POMremark = ""
        POMdispatch = "" : POMbudget = "" : POMpath = "" : POMmanufacturerCode = "" : POMreferenceNum = ""
        POMquotNum = "" : POMenquiryNum = "" : POMexRate = 0.0 : POMcess = 0.0 : POMtaxAmount = 0.0 : POMmhCode = ""
        POMedDate = Nothing : POMterms = "" : QUCSLNO_TransferUpdate = ""
        ' A new list is created here, so header instances start with zero detail rows rather than
        ' a Nothing list. Because the property has a public setter, a caller can still replace the
        ' list.
        POconversionDetailList = New List(Of POconversionDetailDto)
    End Sub

    Public Property POMdate() As Date
    Public Property POMSupplierCode() As String
    Public Property POMtype() As String
    Public Property POMrepName() As String
    Public Property POMcancelStatus() As String
    Public Property POMamount() As Double
    Public Property POMcloseStatus() As String
    Public Property POMserial() As String
    Public Property POMnum() As String
    Public Property POMUser() As String
    Public Property POMFinanceYear() As String
    Public Property POMStoreCode() As String
    Public Property POMdelivery() As String
    Public Property POMpayment() As String
    Public Property POMremark() As String
    Public Property POMdispatch() As String
    Public Property POMbudget() As String
    Public Property POMpath() As String
    Public Property POMmanufacturerCode() As String
    Public Property POMreferenceNum() As String
    Public Property POMquotNum() As String
    Public Property POMenquiryNum() As String
    Public Property POMquotDate() As Date
    Public Property POMenquiryDate() As Date
    Public Property POMexRate() As Double
    Public Property POMcess() As Double
    Public Property POMtaxAmount() As Double
    Public Property POMmhCode() As String
    Public Property POMvalidUpto() As Date
    Public Property POMedDate() As Date
    Public Property POMterms() As String
    Public Property QUCSLNO_TransferUpdate() As String
    Public Property POconversionDetailList() As List(Of POconversionDetailDto)

End Class

Public Class POconversionDetailDto
    ''' <summary>
    ''' Only PODitemRate, PODmrp, PODorder and PODspecification are Double here and start at 0.0.
    ''' The other amounts and quantities, such as PODdisPer, PODtaxAmount and PODvalue, are text
    ''' starting as "", so any arithmetic over a detail row has to convert them first. PODtDelayDate
    ''' and PODdate keep the default Date value.
    ''' </summary>
    Public Sub New()
        PODitem = "" : PODitemPurType = "" : PODitemQty = "" : PODfreeType = "" : PODfreeQty = ""
        PODitemRate = 0.0 : PODtaxCode = "" : PODdisPer = "" : PODdisAmount = "" : PODorgMRP = ""
        PODvalue = "" : PODserial = "" : PODsupplyQty = "" : PODpoNum = "" : PODSupplyFreeQty = ""
        PODcancelStatus = "" : PODstripQty = "" : PODtaxAmount = "" : PODinNum = "" : PODquNum = ""
        PODstoreCode = "" : PODquotDocNum = "" : PODmrp = 0.0 : PODorder = 0.0 : PODspecification = 0.0
        PODcess = "" : PODmhCode = "" : PODpack = "" : PODtaxPer = "" : PODtaxOnMrp = ""
    End Sub
    Public Property PODitem() As String
    Public Property PODitemPurType() As String
    Public Property PODitemQty() As String
    Public Property PODfreeType() As String
    Public Property PODfreeQty() As String
    Public Property PODitemRate() As Double
    Public Property PODtaxCode() As String
    Public Property PODdisPer() As String
    Public Property PODdisAmount() As String
    Public Property PODorgMRP() As String
    Public Property PODtDelayDate() As Date
    Public Property PODvalue() As String
    Public Property PODserial() As String
    Public Property PODsupplyQty() As String
    Public Property PODdate() As Date
    Public Property PODpoNum() As String
    Public Property PODSupplyFreeQty() As String
    Public Property PODcancelStatus() As String
    Public Property PODstripQty() As String
    Public Property PODtaxAmount() As String
    Public Property PODinNum() As String
    Public Property PODquNum() As String
    Public Property PODstoreCode() As String
    Public Property PODquotDocNum() As String
    Public Property PODmrp() As Double
    Public Property PODorder() As Double
    Public Property PODspecification() As Double
    Public Property PODcess() As String
    Public Property PODmhCode() As String
    Public Property PODpack() As String
    Public Property PODtaxPer() As String
    Public Property PODtaxOnMrp() As String
End Class

''' <summary>
''' This class has no constructor, unlike the others. VEN_SLNO therefore starts at 0 and VEC_Remarks
''' starts as Nothing rather than empty text, so code that reads the remarks must handle Nothing.
''' </summary>
Public Class venerEvalMast
    Public Property VEN_SLNO() As Integer
    Public Property VEC_Remarks() As String
End Class
