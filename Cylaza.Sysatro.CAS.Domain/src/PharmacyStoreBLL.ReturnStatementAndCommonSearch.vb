' A business-layer slice of the pharmacy store class that mostly hands each request for purchase
' orders, GRNs, damage entries, indents, quotations, supplier searches and return statements
' straight to the data layer, returning the result unchanged. Most methods create a fresh
' PharmacyStoreDAL per call, so no connection or state is kept between calls. The methods on
' purchase-order cancel, PO preparation and issued stock instead go through the PharmacyStore
' member. GetPendingPOForReturnStatement has real logic: it merges a supplier's purchase return
' rows and purchase claim rows into one in-memory table with continuous row numbers. Only that
' method catches exceptions; every other method lets data-layer exceptions reach its caller.
Imports System.Data
Imports System.Data.SqlTypes
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PharmacyStoreBLL

    ''' <summary>
    ''' When pocslno is omitted, the empty string is passed on as is, so the data layer decides what
    ''' a blank slip number means.
    ''' </summary>
    Public Function ConfirmPOalreadyWithTempGRN(Optional ByVal pocslno As String = "") As Integer
        ConfirmPOalreadyWithTempGRN = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().ConfirmPOalreadyWithTempGRN(pocslno)
    End Function
    Public Function GetTodaysQuotationPrepataionAgainstSupplier(ByVal ItCode As String, ByVal StCode As String, ByVal SuCode As String) As String
        GetTodaysQuotationPrepataionAgainstSupplier = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetTodaysQuotationPrepataionAgainstSupplier(ItCode, StCode, SuCode)
    End Function
    Public Function GetIndentForPORequestAuthorization(ByVal StoreCode As String) As DataTable
        GetIndentForPORequestAuthorization = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetIndentForPORequestAuthorization(StoreCode)
    End Function
    ''' <summary>
    ''' Declared without an As clause, so under Visual Basic rules the return type is Object and
    ''' callers receive the data-layer result untyped.
    ''' </summary>
    Public Function SavePORequestAuthorization(ByVal _PORequestAuthorizationList As List(Of PORequestAuthorizationDto))
        SavePORequestAuthorization = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().SavePORequestAuthorization(_PORequestAuthorizationList)
    End Function
    ''' <summary>
    ''' Both filters default to the empty string and are forwarded in the same order, PoSlno first
    ''' and then savedstatus.
    ''' </summary>
    Public Function GetSelectPOdetails(Optional ByVal PoSlno As String = "", Optional ByVal savedstatus As String = "") As DataTable
        GetSelectPOdetails = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetSelectPOdetails(PoSlno, savedstatus)
    End Function
    ''' <summary>
    ''' One of two GetSupdetails overloads: a call with two strings binds here, while a call with
    ''' one string or none binds to the single optional-filter overload further down.
    ''' </summary>
    Public Function GetSupdetails(ByVal Billno As String, ByVal stcode As String) As DataTable
        GetSupdetails = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetSupdetails(Billno, stcode)
    End Function
    Public Function GetPuchaseDetails(Optional ByVal pucslno As String = "") As DataTable
        GetPuchaseDetails = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetPuchaseDetails(pucslno)
    End Function
    ''' <summary>
    ''' All five filters are optional and default to the empty string; they reach the data layer
    ''' positionally, so callers that skip a middle argument must name the later ones.
    ''' </summary>
    Public Function GetPuchaseinDetails(Optional ByVal pucslno As String = "", Optional ByVal doctype As String = "", Optional ByVal DOCNO As String = "", Optional ByVal ITCODE As String = "", Optional ByVal pdcdoctype As String = "") As DataTable
        GetPuchaseinDetails = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetPuchaseinDetails(pucslno, doctype, DOCNO, ITCODE, pdcdoctype)
    End Function

    Public Function GetMedicinebyname(Optional ByVal itemcode As String = "") As DataTable
        GetMedicinebyname = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetMedicinebyname(itemcode)
    End Function
    Public Function GetDamageEntries(Optional ByVal slno As String = "") As DataTable
        GetDamageEntries = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetDamageEntries(slno)
    End Function
    ''' <summary>
    ''' The Boolean comes directly from the data layer; this layer adds no check on the DTO before
    ''' the delete.
    ''' </summary>
    Public Function deleteDamageEntry(ByVal _DamageDto As DamageDto) As Boolean
        deleteDamageEntry = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().deleteDamageEntry(_DamageDto)
    End Function
    Public Function Viewdamagedetail(Optional ByVal filter As String = "", Optional ByVal stcode As String = "") As DataTable
        Viewdamagedetail = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().Viewdamagedetail(filter, stcode)
    End Function
    ''' <summary>
    ''' slno and counter both default to the empty string and are passed through for the print
    ''' query.
    ''' </summary>
    Public Function LoadDamageEntryforPrint(Optional ByVal slno As String = "", Optional ByVal counter As String = "") As DataTable
        LoadDamageEntryforPrint = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().LoadDamageEntryforPrint(slno, counter)
    End Function
    Public Function GetSavedGRNmasterInfo(ByVal pucslno As String) As DataTable
        GetSavedGRNmasterInfo = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetSavedGRNmasterInfo(pucslno)
    End Function
    ''' <summary>
    ''' _Filter is optional, while supplier and store codes must always be given.
    ''' </summary>
    Public Function GetPendinPO(ByVal SuCode As String, ByVal StCode As String, Optional ByVal _Filter As String = "") As DataTable
        GetPendinPO = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetPendinPO(SuCode, StCode, _Filter)

    End Function

#Region "Return Statement"

    ''' <summary>
    ''' The document number is produced entirely by the data layer for the given store code.
    ''' </summary>
    Public Function GetDocNoForReturnStatement(ByVal StCode As String) As String
        GetDocNoForReturnStatement = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetDocNoForReturnStatement(StCode)
    End Function
    ''' <summary>
    ''' Builds one grid-ready table from two sources: purchase return lines (when PrcSlno is not
    ''' blank) and purchase claim lines (when PccSlno is not blank), both for the supplier SuCode.
    ''' Return rows come first, then claim rows. If either slno is blank its part is skipped, so two
    ''' blanks give an empty table with the columns only. Any exception is logged and the method
    ''' returns Nothing instead of throwing.
    ''' </summary>
    Public Function GetPendingPOForReturnStatement(ByVal SuCode As String, ByVal PrcSlno As String, ByVal PccSlno As String) As DataTable
        Try

            ' Starts as an empty table so that, with a blank PrcSlno, the return loop below runs
            ' zero times.
            Dim _PurchaseClaimData As New DataTable
            ' Every column is added by name only, so each is a String column; numbers such as
            ' RowNum 1 or PendingQty 6 are stored as their text forms "1" and "6".
            Dim _PurchReturn As New DataTable
            _PurchReturn.Columns.Add("Type")
            _PurchReturn.Columns.Add("RowNum")
            _PurchReturn.Columns.Add("TypeChar")
            _PurchReturn.Columns.Add("DocNo")
            _PurchReturn.Columns.Add("DocSlno")
            _PurchReturn.Columns.Add("ItCode")
            _PurchReturn.Columns.Add("ItName")
            _PurchReturn.Columns.Add("ItDocNo")
            _PurchReturn.Columns.Add("ItDocType")
            _PurchReturn.Columns.Add("ItSlno")
            _PurchReturn.Columns.Add("CrItSlno")
            _PurchReturn.Columns.Add("Qty")
            _PurchReturn.Columns.Add("PdnRate")
            _PurchReturn.Columns.Add("ItnStrip")
            _PurchReturn.Columns.Add("PrPcAmount")
            _PurchReturn.Columns.Add("TaxPerc")
            _PurchReturn.Columns.Add("TaxAmount")
            _PurchReturn.Columns.Add("TaxCode")
            _PurchReturn.Columns.Add("TaxDesc")
            _PurchReturn.Columns.Add("ItnMrp")
            _PurchReturn.Columns.Add("PdcCancel")
            _PurchReturn.Columns.Add("MrpType")
            _PurchReturn.Columns.Add("PurchType")
            _PurchReturn.Columns.Add("PdnAmount")
            _PurchReturn.Columns.Add("ItnRate")

            _PurchReturn.Columns.Add("McStockable")
            _PurchReturn.Columns.Add("BatchRequired")
            _PurchReturn.Columns.Add("PcdExpDate")
            _PurchReturn.Columns.Add("BatchNo")
            _PurchReturn.Columns.Add("ItnPack")
            _PurchReturn.Columns.Add("Qoh")
            _PurchReturn.Columns.Add("SuCode")
            _PurchReturn.Columns.Add("ItnOriginalMrp")
            _PurchReturn.Columns.Add("prc_rettype")
            _PurchReturn.Columns.Add("ItnPrate")
            _PurchReturn.Columns.Add("TypeString")

            ' The three quantity columns start at zero for rows from both sources.
            _PurchReturn.Columns.Add("CrnQty")
            _PurchReturn.Columns.Add("RpnQty")
            _PurchReturn.Columns.Add("RjnQty")

            ' PendingQty holds the quantity still unsettled, and RpAmount starts at zero for every
            ' row.
            _PurchReturn.Columns.Add("PendingQty")
            _PurchReturn.Columns.Add("RpAmount")
            _PurchReturn.Columns.Add("TaxPercent")
            _PurchReturn.Columns.Add("PdnBarCode")

            ' Trim is called on PrcSlno; a Nothing value throws inside the Try, so the method then
            ' logs and returns Nothing.
            If PrcSlno.Trim.Length > 0 Then
                _PurchaseClaimData = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetPurchaseReturnData(SuCode, PrcSlno)
            End If

            ' One counter spans both loops, so numbering continues across sources: two return rows
            ' get 1 and 2, and the first claim row gets 3.
            Dim _IntSlno As Integer = 0
            Dim _PurchReturnrow As DataRow
            Dim _type As String
            ' Each return row is copied column by column from the data-layer names into the shared
            ' grid layout.
            For Each _PurchReturnrowPurchaseOrigin As DataRow In _PurchaseClaimData.Rows
                _PurchReturnrow = _PurchReturn.NewRow
                _IntSlno += 1
                _PurchReturnrow("RowNum") = _IntSlno
                _PurchReturnrow("CrnQty") = 0.0
                _PurchReturnrow("RpnQty") = 0.0
                _PurchReturnrow("RjnQty") = 0.0
                _PurchReturnrow("DocSlno") = _PurchReturnrowPurchaseOrigin("PRC_SLNO")
                _PurchReturnrow("Type") = _PurchReturnrowPurchaseOrigin("Type")
                ' "R" marks rows built from purchase returns; claim rows get "C" below, which lets
                ' callers tell the two apart in one table.
                _PurchReturnrow("TypeChar") = "R"
                _PurchReturnrow("DocNo") = _PurchReturnrowPurchaseOrigin("PR_NO")

                _PurchReturnrow("ItCode") = _PurchReturnrowPurchaseOrigin("IT_CODE")
                _PurchReturnrow("ItName") = _PurchReturnrowPurchaseOrigin("ITC_DESC")
                _PurchReturnrow("ItDocNo") = _PurchReturnrowPurchaseOrigin("ITC_DOCNO")
                _PurchReturnrow("ItDocType") = _PurchReturnrowPurchaseOrigin("ITC_DOCTYPE")
                ' The running counter is zero-padded to three characters: 7 becomes "007", while
                ' 1000 stays "1000" because PadLeft never truncates.
                _PurchReturnrow("ItSlno") = _IntSlno.ToString.PadLeft(3, "0")
                ' CrItSlno keeps the item serial from the source document, while ItSlno above is
                ' the new sequence within this table.
                _PurchReturnrow("CrItSlno") = _PurchReturnrowPurchaseOrigin("ITC_SLNO")
                _PurchReturnrow("Qty") = _PurchReturnrowPurchaseOrigin("PRN_QTY")
                _PurchReturnrow("PdnRate") = _PurchReturnrowPurchaseOrigin("ITN_PRATE")
                _PurchReturnrow("ItnStrip") = _PurchReturnrowPurchaseOrigin("ITN_STRIP")
                _PurchReturnrow("PrPcAmount") = _PurchReturnrowPurchaseOrigin("PRN_AMOUNT")
                _PurchReturnrow("TaxPerc") = _PurchReturnrowPurchaseOrigin("PRN_TAXPER")
                _PurchReturnrow("TaxAmount") = _PurchReturnrowPurchaseOrigin("PRN_TAXAMT")
                _PurchReturnrow("TaxCode") = _PurchReturnrowPurchaseOrigin("TX_CODE")
                _PurchReturnrow("TaxDesc") = _PurchReturnrowPurchaseOrigin("TXC_DESC")
                _PurchReturnrow("ItnMrp") = _PurchReturnrowPurchaseOrigin("ITN_MRP")
                ' Return rows have no cancel flag, line amount or item rate of their own, so these
                ' are set to empty and zero; claim rows fill them from data.
                _PurchReturnrow("PdcCancel") = ""
                _PurchReturnrow("MrpType") = _PurchReturnrowPurchaseOrigin("ITC_MRPTYPE")
                _PurchReturnrow("PurchType") = _PurchReturnrowPurchaseOrigin("ITC_PURTYPE")
                _PurchReturnrow("PdnAmount") = 0
                _PurchReturnrow("ItnRate") = 0
                _PurchReturnrow("McStockable") = _PurchReturnrowPurchaseOrigin("MCC_STOCKABLE")
                _PurchReturnrow("BatchRequired") = _PurchReturnrowPurchaseOrigin("MCC_BATCHRQD")

                ' A non-null expiry date is formatted as dd/MM/yyyy text; a null one gets
                ' Date.MinValue, stored as its text form in the string column.
                If IsDBNull(_PurchReturnrowPurchaseOrigin("ITD_EXPDATE")) = False Then
                    _PurchReturnrow("PcdExpDate") = New Cylaza.Sysatro.CAS.SqlDataLayer.ClassDbFunctions().GetDateString(_PurchReturnrowPurchaseOrigin("ITD_EXPDATE"), "dd/MM/yyyy")
                Else
                    _PurchReturnrow("PcdExpDate") = Date.MinValue
                End If
                _PurchReturnrow("BatchNo") = _PurchReturnrowPurchaseOrigin("ITC_BATCHNO")
                _PurchReturnrow("ItnPack") = _PurchReturnrowPurchaseOrigin("itn_pack")
                _PurchReturnrow("Qoh") = _PurchReturnrowPurchaseOrigin("PRN_QOH")
                _PurchReturnrow("SuCode") = _PurchReturnrowPurchaseOrigin("SU_CODE")
                _PurchReturnrow("ItnOriginalMrp") = _PurchReturnrowPurchaseOrigin("ITN_ORIGINALMRP")
                ' Return rows carry no return-type code, so prc_rettype is blank and TypeString
                ' below is the plain Type value.
                _PurchReturnrow("prc_rettype") = ""
                _PurchReturnrow("ItnPrate") = _PurchReturnrowPurchaseOrigin("ITN_PRATE")

                _PurchReturnrow("TypeString") = _PurchReturnrowPurchaseOrigin("Type")
                ' Pending quantity is returned quantity minus settled quantity, e.g. 10 and 4 give
                ' 6; a null in either column makes CDbl throw, and the method then returns
                ' Nothing.
                _PurchReturnrow("PendingQty") = CDbl(_PurchReturnrowPurchaseOrigin("PRN_QTY")) - CDbl(_PurchReturnrowPurchaseOrigin("PRN_SETTQTY"))
                _PurchReturnrow("RpAmount") = 0.0
                _PurchReturnrow("TaxPercent") = _PurchReturnrowPurchaseOrigin("TXN_PURPER")
                _PurchReturnrow("PdnBarCode") = _PurchReturnrowPurchaseOrigin("PDN_BARCODE")

                _PurchReturn.Rows.Add(_PurchReturnrow)
                ' Accepting changes after each add leaves every row Unchanged, so the returned
                ' table reports no added rows to callers that inspect RowState.
                _PurchReturn.AcceptChanges()
            Next
            ' Reset to an empty table so the claim loop does not walk the return rows again when
            ' PccSlno is blank; those rows lack PCC_SLNO and would fail.
            _PurchaseClaimData = New DataTable

            If PccSlno.Trim.Length > 0 Then
                _PurchaseClaimData = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetPurchaseClaimData(SuCode, PccSlno)
            End If
            ' Claim rows use the PDN_ and PCN_ columns for quantity, rate and amount in place of
            ' the PRN_ ones used for returns.
            For Each _PurchReturnrowPurchaseClaim As DataRow In _PurchaseClaimData.Rows
                _PurchReturnrow = _PurchReturn.NewRow
                _IntSlno += 1
                _PurchReturnrow("RowNum") = _IntSlno
                _PurchReturnrow("CrnQty") = 0.0
                _PurchReturnrow("RpnQty") = 0.0
                _PurchReturnrow("RjnQty") = 0.0
                _PurchReturnrow("DocSlno") = _PurchReturnrowPurchaseClaim("PCC_SLNO")
                _PurchReturnrow("Type") = _PurchReturnrowPurchaseClaim("Type")
                _PurchReturnrow("TypeChar") = "C"
                _PurchReturnrow("DocNo") = _PurchReturnrowPurchaseClaim("PC_NO")

                _PurchReturnrow("ItCode") = _PurchReturnrowPurchaseClaim("IT_CODE")
                _PurchReturnrow("ItName") = _PurchReturnrowPurchaseClaim("ITC_DESC")
                _PurchReturnrow("ItDocNo") = _PurchReturnrowPurchaseClaim("ITC_DOCNO")
                _PurchReturnrow("ItDocType") = _PurchReturnrowPurchaseClaim("ITC_DOCTYPE")
                _PurchReturnrow("ItSlno") = _IntSlno.ToString.PadLeft(3, "0")
                _PurchReturnrow("CrItSlno") = _PurchReturnrowPurchaseClaim("ITC_SLNO")
                ' Qty, PdnRate and PendingQty for claims all come from the PDN_ fields, so they
                ' stay consistent with one another.
                _PurchReturnrow("Qty") = _PurchReturnrowPurchaseClaim("PDN_QTY")
                _PurchReturnrow("PdnRate") = _PurchReturnrowPurchaseClaim("PDN_RATE")
                _PurchReturnrow("ItnStrip") = _PurchReturnrowPurchaseClaim("ITN_STRIP")
                _PurchReturnrow("PrPcAmount") = _PurchReturnrowPurchaseClaim("PCN_AMOUNT")
                _PurchReturnrow("TaxPerc") = _PurchReturnrowPurchaseClaim("PDN_TAXPER")
                _PurchReturnrow("TaxAmount") = _PurchReturnrowPurchaseClaim("PDN_TAXAMT")
                _PurchReturnrow("TaxCode") = _PurchReturnrowPurchaseClaim("TX_CODE")
                _PurchReturnrow("TaxDesc") = _PurchReturnrowPurchaseClaim("TXC_DESC")
                _PurchReturnrow("ItnMrp") = _PurchReturnrowPurchaseClaim("ITN_MRP")
                _PurchReturnrow("PdcCancel") = _PurchReturnrowPurchaseClaim("PDC_CANCEL")
                _PurchReturnrow("MrpType") = _PurchReturnrowPurchaseClaim("ITC_MRPTYPE")
                _PurchReturnrow("PurchType") = _PurchReturnrowPurchaseClaim("ITC_PURTYPE")
                _PurchReturnrow("PdnAmount") = _PurchReturnrowPurchaseClaim("PDN_AMOUNT")
                _PurchReturnrow("ItnRate") = _PurchReturnrowPurchaseClaim("ITN_PRATE")

                ' Claim rows carry no stockable or batch-required flags; both are left blank.
                _PurchReturnrow("McStockable") = ""
                _PurchReturnrow("BatchRequired") = ""
                If IsDBNull(_PurchReturnrowPurchaseClaim("ITD_EXPDATE")) = False Then
                    _PurchReturnrow("PcdExpDate") = New Cylaza.Sysatro.CAS.SqlDataLayer.ClassDbFunctions().GetDateString(_PurchReturnrowPurchaseClaim("ITD_EXPDATE"), "dd/MM/yyyy")
                Else
                    _PurchReturnrow("PcdExpDate") = Date.MinValue
                End If
                _PurchReturnrow("BatchNo") = _PurchReturnrowPurchaseClaim("ITC_BATCHNO")
                _PurchReturnrow("ItnPack") = _PurchReturnrowPurchaseClaim("ITN_PACK")
                _PurchReturnrow("Qoh") = _PurchReturnrowPurchaseClaim("PDN_QOH")
                _PurchReturnrow("SuCode") = _PurchReturnrowPurchaseClaim("SU_CODE")
                _PurchReturnrow("ItnOriginalMrp") = _PurchReturnrowPurchaseClaim("ITN_ORIGINALMRP")

                ' Maps the return-type code to a suffix for TypeString: "D" gives " (Damage)", "E"
                ' gives " (Expiry)", any other non-null code gives " (Others)", and a null code
                ' gives no suffix. For example, a Type of T with code E shows as "T (Expiry)".
                Dim rettype As String = ""
                If IsDBNull(_PurchReturnrowPurchaseClaim("PRC_RETTYPE")) = False Then
                    Select Case _PurchReturnrowPurchaseClaim("PRC_RETTYPE")
                        Case "D"
                            rettype = " (Damage)"
                        Case "E"
                            rettype = " (Expiry)"
                        Case Else
                            rettype = " (Others)"
                    End Select
                End If
                _PurchReturnrow("TypeString") = _PurchReturnrowPurchaseClaim("Type") & rettype
                ' The raw code is kept as well, including a database null, so callers can test it
                ' without parsing TypeString.
                _PurchReturnrow("prc_rettype") = _PurchReturnrowPurchaseClaim("PRC_RETTYPE")
                _PurchReturnrow("ItnPrate") = _PurchReturnrowPurchaseClaim("ITN_PRATE")
                ' Same rule as for returns: for example, PDN_QTY 5 with PDN_SETTQTY 5 gives a
                ' pending quantity of 0.
                _PurchReturnrow("PendingQty") = CDbl(_PurchReturnrowPurchaseClaim("PDN_QTY")) - CDbl(_PurchReturnrowPurchaseClaim("PDN_SETTQTY"))
                _PurchReturnrow("RpAmount") = 0.0
                _PurchReturnrow("TaxPercent") = _PurchReturnrowPurchaseClaim("TXN_PURPER")
                _PurchReturnrow("PdnBarCode") = _PurchReturnrowPurchaseClaim("PDN_BARCODE")

                _PurchReturn.Rows.Add(_PurchReturnrow)
                _PurchReturn.AcceptChanges()
            Next
            ' The result is set only after both loops finish, so a failure part way through yields
            ' Nothing rather than a partial table.
            GetPendingPOForReturnStatement = _PurchReturn

        Catch ex As Exception

            ' The error is written to a text file with the method name, message and source, and
            ' Nothing is returned; callers must test for Nothing because no exception reaches
            ' them.
            Dim objErrorHandling As New SqlDataLayer.AppSettings()
            objErrorHandling.SaveTextToFile("PharmacyStoreBLL - Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + ", Exception Name: " + ex.Message + " Exception Source : " + ex.Source)
            Return Nothing
        End Try
    End Function

    Public Function GetCharges() As DataTable
        GetCharges = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetCharges()
    End Function
    ''' <summary>
    ''' Master, detail list and other-charges DTOs are handed over together, and the data layer
    ''' returns a string result for the save.
    ''' </summary>
    Public Function SaveReturnStatement(ByVal mastDTO As ReturnStatementMasterDTO, ByVal DetlDTOList As List(Of ReturnStatementDetailDTO), ByVal otherDTO As ReturnStatementOtherDTO) As String
        SaveReturnStatement = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().SaveReturnStatement(mastDTO, DetlDTOList, otherDTO)
    End Function
    ''' <summary>
    ''' The date range is passed along with DocNo and crslno; this layer does not check that the
    ''' from date comes before the to date.
    ''' </summary>
    Public Function GetReturnStatementList(ByVal _dateFrom As Date, ByVal _dateTo As Date, ByVal DocNo As String, ByVal crslno As String) As DataTable
        Return New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetReturnStatementList(_dateFrom, _dateTo, DocNo, crslno)
    End Function
    ''' <summary>
    ''' CrSlno has no As clause, so it is typed Object and any value is accepted and passed on.
    ''' </summary>
    Public Function GetSavedReturnStatement(ByVal CrSlno) As DataTable
        GetSavedReturnStatement = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetSavedReturnStatement(CrSlno)
    End Function
    ''' <summary>
    ''' The Boolean from the data layer is returned directly.
    ''' </summary>
    Public Function DeleteReturnStatement(ByVal CrSlno As String) As Boolean
        DeleteReturnStatement = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().DeleteReturnStatement(CrSlno)
    End Function
#End Region
    Public Function GetSavedGRNdetailInfo(ByVal pucslno As String) As DataTable
        GetSavedGRNdetailInfo = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetSavedGRNdetailInfo(pucslno)
    End Function
    Public Function GetINDENTStoConvert(ByVal STCODE As String) As DataTable
        GetINDENTStoConvert = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetINDENTStoConvert(STCODE)
    End Function
    Public Function GetINDENTSitemDetails(ByVal STCODE As String, ByVal SUCODE As String, ByVal MFCODE As String) As DataTable
        GetINDENTSitemDetails = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetINDENTSitemDetails(STCODE, SUCODE, MFCODE)
    End Function
    ''' <summary>
    ''' The conversion list, store code and deletion list go together in one data-layer call.
    ''' </summary>
    Public Function UpdateIndentConversion(ByVal _IndentsList As List(Of IndentsToConvert), ByVal stcode As String, ByVal _IndentDeletionList As List(Of IndentsToDelete)) As Boolean
        UpdateIndentConversion = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().UpdateIndentConversion(_IndentsList, stcode, _IndentDeletionList)
    End Function

    ''' <summary>
    ''' Cancelling a quotation needs the quotation number, reason, user code and MHCode; all are
    ''' forwarded unchanged.
    ''' </summary>
    Public Function UpdateCancelQuotation(ByVal QuotSlNo As String, ByVal Reason As String, ByVal UsCode As String, ByVal MHCode As String) As Boolean
        UpdateCancelQuotation = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().UpdateCancelQuotation(QuotSlNo, Reason, UsCode, MHCode)
    End Function
    Public Function UpdateIndentCancellation(ByVal IndentSlno As String, ByVal UsCode As String, ByVal StoreCode As String) As Boolean
        UpdateIndentCancellation = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().UpdateIndentCancellation(IndentSlno, UsCode, StoreCode)
    End Function
    ''' <summary>
    ''' All five keys, including financial year and Active flag, are passed through; the Integer
    ''' result comes from the data layer.
    ''' </summary>
    Public Function ConfirmInvoiceDuplication(ByVal FinYr As String, ByVal Supplier As String, ByVal InvoiceNo As String, ByVal Type As String, ByVal Active As String) As Integer
        ConfirmInvoiceDuplication = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().ConfirmInvoiceDuplication(FinYr, Supplier, InvoiceNo, Type, Active)
    End Function
    Public Function GetPHCTinNumber(ByVal ouCode As String) As String
        GetPHCTinNumber = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetPHCTinNumber(ouCode)
    End Function
    Public Function GetPHCDrivingLiscence(ByVal ouCode As String) As DataTable
        GetPHCDrivingLiscence = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetPHCDrivingLiscence(ouCode)
    End Function

    ''' <summary>
    ''' The GRN item search and the item-code search below take the same store code and optional
    ''' filter and differ only in the data-layer query called.
    ''' </summary>
    Public Function GetItemforGRNCommonSearch(ByVal stcode As String, Optional ByVal sFilter As String = "") As DataTable
        GetItemforGRNCommonSearch = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetItemforGRNCommonSearch(stcode, sFilter)
    End Function
    Public Function GetItemCodeforGRNCommonSearch(ByVal stcode As String, Optional ByVal sFilter As String = "") As DataTable
        GetItemCodeforGRNCommonSearch = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetItemCodeforGRNCommonSearch(stcode, sFilter)
    End Function
    ''' <summary>
    ''' Date parameters that default to Nothing arrive as Date.MinValue, because Nothing for a Date
    ''' in Visual Basic is its zero value; the data layer receives that value when no range is
    ''' given.
    ''' </summary>
    Public Function GetSupplierDetailsforCommonSearch(Optional ByVal stcode As String = "", Optional ByVal Type As String = "", Optional ByVal TypeWise As String = "", Optional ByVal Itcode As String = "", Optional ByVal POnumber As String = "", Optional ByVal Fromdate As Date = Nothing, Optional ByVal Todate As Date = Nothing) As DataTable
        GetSupplierDetailsforCommonSearch = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetSupplierDetailsforCommonSearch(stcode, Type, TypeWise, Itcode, POnumber, Fromdate, Todate)
    End Function
    ''' <summary>
    ''' Only slno and type are forwarded to the data layer.
    ''' </summary>
    Public Function GetSupplierInDetailsforCommonSearch(Optional ByVal slno As String = "", Optional ByVal type As String = "") As DataTable
        Dim TypeWise As String = ""
        Return New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetSupplierInDetailsforCommonSearch(slno, type)

    End Function
    ''' <summary>
    ''' Six optional filters are forwarded positionally, each defaulting to the empty string.
    ''' </summary>
    Public Function GetPurchaseDetailsforCommonSearch(Optional ByVal slno As String = "", Optional ByVal type As String = "", Optional ByVal pdctype As String = "", Optional itcode As String = "", Optional ByVal pdcdocno As String = "", Optional ByVal pdcdoctype As String = "") As DataTable
        Return New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetPurchaseDetailsforCommonSearch(slno, type, pdctype, itcode, pdcdocno, pdcdoctype)
    End Function
    ''' <summary>
    ''' With no As clause the result is returned as Object.
    ''' </summary>
    Public Function ConfirmHOCbill()
        Return New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().ConfirmHOCbill()
    End Function
    Public Function GetOutletInfo(Optional ByVal _filter As String = "") As DataTable
        GetOutletInfo = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetOutletInfo(_filter)
    End Function
    ''' <summary>
    ''' Store code and date range are required, and _Filter defaults to the empty string.
    ''' </summary>
    Public Function GetPurchaseOrderCancelList(ByVal StCode As String, ByVal DateFrm As Date, ByVal DateTo As Date, Optional ByVal _Filter As String = "") As DataTable
        GetPurchaseOrderCancelList = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetPurchaseOrderCancelList(StCode, DateFrm, DateTo, _Filter)
    End Function
    ''' <summary>
    ''' Every reorder filter is optional and arrives at the data layer as the empty string when
    ''' omitted.
    ''' </summary>
    Public Function GetOrderPrepData(Optional ByVal StoreCode As String = "", Optional ByVal ReorderStatus As String = "", Optional ByVal mccode As String = "", Optional ByVal mgcode As String = "", Optional ByVal cmcode As String = "", Optional ByVal ReorderLevel As String = "") As DataTable
        GetOrderPrepData = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetOrderPrepData(StoreCode, ReorderStatus, mccode, mgcode, cmcode, ReorderLevel)
    End Function
    Public Function SaveGRNConversionToDirectStoreIssue(ByVal GRNConvertDTO As GRNCoverionToDirectStoreIssueDTO) As String
        SaveGRNConversionToDirectStoreIssue = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().SaveGRNConversionToDirectStoreIssue(GRNConvertDTO)
    End Function
    ''' <summary>
    ''' Odate is required; sIndentNo narrows the result only when the caller supplies it.
    ''' </summary>
    Public Function GetDateWiseOrderData(ByVal Odate As Date, Optional ByVal sIndentNo As String = "") As DataTable
        GetDateWiseOrderData = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetDateWiseOrderData(Odate, sIndentNo)
    End Function

    Public Function GetLastPurchaseDetails() As DataTable
        GetLastPurchaseDetails = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetLastPurchaseDetails()
    End Function
    Public Function GetSupplierDetails(Optional ByVal _filter As String = "") As DataTable
        GetSupplierDetails = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetSupplierDetails(_filter)

    End Function
    ''' <summary>
    ''' The single-filter overload of GetSupdetails; calling it with no arguments passes the empty
    ''' string as the filter.
    ''' </summary>
    Public Function GetSupdetails(Optional ByVal _filter As String = "") As DataTable
        GetSupdetails = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetSupdetails(_filter)
    End Function
    ''' <summary>
    ''' Goes through the PharmacyStore member rather than a new data-layer object, and declares no
    ''' return type, so it returns Object.
    ''' </summary>
    Public Function SavePurchaseOrderCancel(POMastList As List(Of PurchaseOrderMasterDTO))
        SavePurchaseOrderCancel = PharmacyStore.SavePurchaseOrderCancel(POMastList)
    End Function
    ''' <summary>
    ''' _sIndent is ByRef, so it reaches the caller's variable; it carries back whatever
    ''' PharmacyStore.SavePOprep writes, if that parameter is also ByRef.
    ''' </summary>
    Public Function SavePOprep(ByVal PList As List(Of POprepIndentPODto), ByVal _SaveAsPO As Boolean, ByRef _sIndent As String) As Boolean
        SavePOprep = PharmacyStore.SavePOprep(PList, _SaveAsPO, _sIndent)
    End Function
    ''' <summary>
    ''' The count comes from the PharmacyStore member, not from a fresh data-layer object.
    ''' </summary>
    Public Function Issuedstockcount(ByVal SicSlno As String) As Integer
        Issuedstockcount = PharmacyStore.Issuedstockcount(SicSlno)
    End Function
    ''' <summary>
    ''' amountType defaults to "S" when the caller omits it.
    ''' </summary>
    Public Function GetDirectStoreIssueItemDetails(ByVal SicSlno As String, Optional ByVal amountType As String = "S") As DataTable
        GetDirectStoreIssueItemDetails = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetDirectStoreIssueItemDetails(SicSlno, amountType)
    End Function
    Public Function GetGenericDetails(Optional ByVal _filter As String = "") As DataTable
        GetGenericDetails = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetGenericDetails(_filter)
    End Function
    ''' <summary>
    ''' gencount defaults to 0, and omitted dates arrive as Date.MinValue for the same reason as in
    ''' the supplier search above.
    ''' </summary>
    Public Function GetLevel4sel(Optional ByVal gencount As Integer = 0, Optional ByVal genCode As String = "", Optional ByVal catCode As String = "", Optional ByVal fromdate As Date = Nothing, Optional ByVal todate As Date = Nothing) As DataTable
        GetLevel4sel = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetLevel4sel(gencount, genCode, catCode, fromdate, todate)
    End Function
    ''' <summary>
    ''' The data layer returns a DTO of the same type, which this method hands back as its result.
    ''' </summary>
    Public Function SaveMnufAndSupplierQuotation(ByVal DtoMain As QuotationSupplierAndManufTypeMasterDTO) As QuotationSupplierAndManufTypeMasterDTO
        SaveMnufAndSupplierQuotation = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().SaveMnufAndSupplierQuotation(DtoMain)

    End Function

    ''' <summary>
    ''' StCode has no As clause, so it is typed Object before being passed to the data layer.
    ''' </summary>
    Public Function GetQuotationNoSupplierAndManufType(ByVal StCode) As String
        GetQuotationNoSupplierAndManufType = New Cylaza.Sysatro.CAS.SqlDataLayer.PharmacyStoreDAL().GetQuotationNoSupplierAndManufType(StCode)
    End Function

End Class
