' Builds a table of batch-level issue lines for the items of one store request, for the store
' St_Code, with the pharmacy stock of unit OuCode added beside them. The request items come from
' PharmacyStoreDAL.GetRequestItems and the store settings from GetStoreParams. For each item, the
' method fetches that item's batches, its store stock (GetStoreData) and its pharmacy stock
' (GetPharmacyData), and writes one output row per eligible batch. In mode "N" the item's balance
' is spread across the batches, capped by store stock. In mode "Y" every eligible batch is listed
' with nothing issued. If no row is produced at all, the request items themselves are returned
' with their stock and batch fields reset to defaults.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Partial Public Class PharmacyStoreBLL

    ''' <summary>
    ''' sbatchSelection chooses the mode ("N" allocates, "Y" lists, anything else adds nothing). A
    ''' blank value is replaced by the store's PSC_BATCHSELECTION setting. sItemCode is passed
    ''' straight to GetRequestItems.
    ''' </summary>
    Public Function GetRequestItemsBatches(ByVal SrcSlno As String, ByVal St_Code As String, ByVal sApproveType As String, ByVal OuCode As String, Optional ByVal sItemCode As String = "", Optional ByVal sbatchSelection As String = "") As DataTable
        Dim dtRequestItems As DataTable = (New PharmacyStoreDAL).GetRequestItems(SrcSlno, St_Code, sApproveType, sItemCode)
        Dim dtStoreParams As DataTable = GetStoreParams(St_Code)
        Dim itemsgeneric As DataRow
        ' Columns added by name alone are String typed, so numeric values such as ITN_QTY and
        ' ISS_QTY are held as strings and callers must convert them. ROWSLNO is the only typed
        ' column (Integer). Each row built below fills these same columns from batch, request or
        ' store data.
        Dim dtRequestItemsBatch As New DataTable
        dtRequestItemsBatch.Columns.Add("ITD_EXPDATE")
        dtRequestItemsBatch.Columns.Add("ITC_BATCHNO")
        dtRequestItemsBatch.Columns.Add("ITN_MRP")
        dtRequestItemsBatch.Columns.Add("ITN_STRIP")
        dtRequestItemsBatch.Columns.Add("ITN_QTY")
        dtRequestItemsBatch.Columns.Add("SU_CODE")
        dtRequestItemsBatch.Columns.Add("ITC_DOCNO")
        dtRequestItemsBatch.Columns.Add("ITD_DOCDT")
        dtRequestItemsBatch.Columns.Add("ITC_DOCTYPE")
        dtRequestItemsBatch.Columns.Add("ITC_SLNO")
        dtRequestItemsBatch.Columns.Add("ITN_PRATE")
        dtRequestItemsBatch.Columns.Add("ITN_PACK")
        dtRequestItemsBatch.Columns.Add("TX_CODE")
        dtRequestItemsBatch.Columns.Add("ITC_PURTYPE")
        dtRequestItemsBatch.Columns.Add("ITC_MRPTYPE")
        dtRequestItemsBatch.Columns.Add("ITN_ORIGINALMRP")
        dtRequestItemsBatch.Columns.Add("IT_CODE")
        dtRequestItemsBatch.Columns.Add("SRN_QTY")
        dtRequestItemsBatch.Columns.Add("SRC_SLNO")
        dtRequestItemsBatch.Columns.Add("SR_NO")
        dtRequestItemsBatch.Columns.Add("SRD_DATE")
        dtRequestItemsBatch.Columns.Add("SRC_CANCEL")
        dtRequestItemsBatch.Columns.Add("SRN_SUPQTY")
        dtRequestItemsBatch.Columns.Add("SRN_ORDER")
        dtRequestItemsBatch.Columns.Add("SRN_CANQTY")
        dtRequestItemsBatch.Columns.Add("ISS_QTY")
        dtRequestItemsBatch.Columns.Add("ITC_DESC")
        dtRequestItemsBatch.Columns.Add("ITN_QOH")
        dtRequestItemsBatch.Columns.Add("RKC_DESC")
        dtRequestItemsBatch.Columns.Add("PQOH")
        dtRequestItemsBatch.Columns.Add("BALQTY")
        dtRequestItemsBatch.Columns.Add("PDN_BARCODE")
        dtRequestItemsBatch.Columns.Add("ITC_MANUBARCODE")
        dtRequestItemsBatch.Columns.Add("BatchAdded")
        dtRequestItemsBatch.Columns.Add("ITC_ALIAS")
        dtRequestItemsBatch.Columns.Add("ALTITEM")
        dtRequestItemsBatch.Columns.Add("ALTITEMQOH")
        dtRequestItemsBatch.Columns.Add("SMC_ISSITCODE")
        dtRequestItemsBatch.Columns.Add("SRC_UOMTYPE")
        dtRequestItemsBatch.Columns.Add("SRN_UOMQTY")
        dtRequestItemsBatch.Columns.Add("MCC_BATCHRQD")
        dtRequestItemsBatch.Columns.Add("SRC_ISSUOMTYPE")
        dtRequestItemsBatch.Columns.Add("SRN_ISSUOMQTY")
        ' ROWSLNO carries the request row's ROWSLNO, so every batch row can be grouped back to the
        ' request line it serves.
        dtRequestItemsBatch.Columns.Add("ROWSLNO", GetType(Integer))
        dtRequestItemsBatch.Columns.Add("BELOWREORDER")
        'Store batches
        If Not IsNothing(dtStoreParams) Then
            ' An explicit argument wins over the store setting. Only a blank argument falls back
            ' to the stored value.
            If sbatchSelection = "" Then
                sbatchSelection = dtStoreParams.Rows(0)("PSC_BATCHSELECTION")
            End If
            ' These are declared As Object and compared with < and >, so the comparisons and the
            ' subtraction below are late-bound and depend on the runtime types of the column
            ' values.
            Dim expdate As Object, shortexpdate As Object, currentQty As Object, pharmacyqoh As Integer
            Dim dtBatches As DataTable, dtStoreData As DataTable, dtPharmacyData As DataTable
            Select Case sbatchSelection
                Case "N" 'FEFO Selection
                    ' Each request row is handled on its own. currentQty is reset per item, so
                    ' allocation never carries over between items, even when two rows share an
                    ' IT_CODE.
                    For Each itemsgeneric In dtRequestItems.Rows
                        ' PSN_PSTEXP is the day threshold used in the batch filter below. It is
                        ' read again for every item, although the value does not change within
                        ' this call.
                        expdate = dtStoreParams.Rows(0)("PSN_PSTEXP")
                        shortexpdate = dtStoreParams.Rows(0)("PSN_PSTSHORTEXP")
                        pharmacyqoh = 0
                        dtBatches = (New PharmacyStoreDAL).GetBatchForItems(itemsgeneric("IT_CODE"), St_Code)
                        dtStoreData = GetStoreData(St_Code, itemsgeneric("IT_CODE"))
                        ' Pharmacy stock is looked up by OuCode, not St_Code, and is only copied
                        ' into PQOH. It never limits the allocation. When no pharmacy row exists,
                        ' PQOH becomes 0.
                        dtPharmacyData = GetPharmacyData(OuCode, itemsgeneric("IT_CODE"))
                        If dtPharmacyData.Rows.Count > 0 Then
                            pharmacyqoh = dtPharmacyData.Rows(0)("ITN_QOH")
                        Else
                            pharmacyqoh = 0
                        End If
                        ' The quantity to allocate is the item's BALQTY, capped at the store's
                        ' quantity on hand. For example, BALQTY 50 with store ITN_QOH 40 gives
                        ' currentQty 40. GetStoreData is expected to return at least one row.
                        currentQty = itemsgeneric("BALQTY")
                        If dtStoreData.Rows(0)("ITN_QOH") < currentQty Then
                            currentQty = dtStoreData.Rows(0)("ITN_QOH")
                        End If
                        ' The threshold is joined into a DataTable.Select expression, so
                        ' PSN_PSTEXP 30 becomes "[EXPINDAYS]>30" and only batches with more than
                        ' 30 in EXPINDAYS qualify. Batches are then visited in the order
                        ' GetBatchForItems returns them, which decides which batches are drawn
                        ' from first.
                        For Each batchRows As DataRow In dtBatches.Select("[EXPINDAYS]>" & expdate & "")
                            ' Once currentQty reaches 0, the remaining eligible batches produce no
                            ' rows. An item with zero store stock gets no batch rows at all. The
                            ' store QOH check gives the same answer on every pass for a given
                            ' item.
                            If currentQty > 0 And dtStoreData.Rows(0)("ITN_QOH") > 0 Then
                                Dim dtRequestItemsBatchrows As DataRow
                                dtRequestItemsBatchrows = dtRequestItemsBatch.NewRow()
                                dtRequestItemsBatchrows("ITD_EXPDATE") = batchRows("ITD_EXPDATE")
                                dtRequestItemsBatchrows("IT_CODE") = batchRows("IT_CODE")
                                dtRequestItemsBatchrows("ITC_BATCHNO") = batchRows("ITC_BATCHNO")
                                dtRequestItemsBatchrows("ITN_MRP") = batchRows("ITN_MRP")
                                dtRequestItemsBatchrows("ITN_STRIP") = batchRows("ITN_STRIP")
                                dtRequestItemsBatchrows("ITN_QTY") = batchRows("ITN_QTY")
                                dtRequestItemsBatchrows("SU_CODE") = batchRows("SU_CODE")
                                dtRequestItemsBatchrows("ITC_DOCNO") = batchRows("ITC_DOCNO")
                                dtRequestItemsBatchrows("ITD_DOCDT") = batchRows("ITD_DOCDT")
                                dtRequestItemsBatchrows("ITC_DOCTYPE") = batchRows("ITC_DOCTYPE")
                                dtRequestItemsBatchrows("ITC_SLNO") = batchRows("ITC_SLNO")
                                dtRequestItemsBatchrows("ITN_PRATE") = batchRows("ITN_PRATE")
                                dtRequestItemsBatchrows("ITN_PACK") = batchRows("ITN_PACK")
                                dtRequestItemsBatchrows("TX_CODE") = batchRows("TX_CODE")
                                dtRequestItemsBatchrows("ITC_PURTYPE") = batchRows("ITC_PURTYPE")
                                dtRequestItemsBatchrows("ITC_MRPTYPE") = batchRows("ITC_MRPTYPE")
                                dtRequestItemsBatchrows("ITN_ORIGINALMRP") = batchRows("ITN_ORIGINALMRP")
                                ' Request-level fields (SRN_QTY, SRC_SLNO, SR_NO and the others)
                                ' are copied onto every batch row, so an item spread over three
                                ' batches repeats them three times.
                                dtRequestItemsBatchrows("SRN_QTY") = itemsgeneric("SRN_QTY")
                                dtRequestItemsBatchrows("SRC_SLNO") = itemsgeneric("SRC_SLNO")
                                dtRequestItemsBatchrows("SR_NO") = itemsgeneric("SR_NO")
                                dtRequestItemsBatchrows("SRD_DATE") = itemsgeneric("SRD_DATE")
                                dtRequestItemsBatchrows("SRC_CANCEL") = itemsgeneric("SRC_CANCEL")
                                dtRequestItemsBatchrows("SRN_SUPQTY") = itemsgeneric("SRN_SUPQTY")
                                dtRequestItemsBatchrows("SRN_ORDER") = itemsgeneric("SRN_ORDER")
                                dtRequestItemsBatchrows("SRN_CANQTY") = itemsgeneric("SRN_CANQTY")
                                dtRequestItemsBatchrows("ITC_DESC") = batchRows("ITC_DESC")
                                ' ITN_QOH is the store total for the item, not the batch's own
                                ' stock, which is in ITN_QTY. RKC_DESC is copied as is here and
                                ' may be DBNull, unlike the placeholder and mode "Y" rows, which
                                ' turn DBNull into "".
                                dtRequestItemsBatchrows("ITN_QOH") = dtStoreData.Rows(0)("ITN_QOH")
                                dtRequestItemsBatchrows("RKC_DESC") = dtStoreData.Rows(0)("RKC_DESC")
                                dtRequestItemsBatchrows("PQOH") = pharmacyqoh
                                dtRequestItemsBatchrows("BALQTY") = itemsgeneric("BALQTY")
                                dtRequestItemsBatchrows("PDN_BARCODE") = batchRows("PDN_BARCODE")
                                dtRequestItemsBatchrows("ITC_MANUBARCODE") = batchRows("ITC_MANUBARCODE")
                                ' "Y" marks rows where a quantity was actually allocated from a
                                ' batch. The placeholder rows and all mode "Y" rows carry "N".
                                dtRequestItemsBatchrows("BatchAdded") = "Y"
                                dtRequestItemsBatchrows("ITC_ALIAS") = itemsgeneric("ITC_ALIAS")
                                dtRequestItemsBatchrows("ALTITEM") = ""
                                dtRequestItemsBatchrows("ALTITEMQOH") = 0
                                dtRequestItemsBatchrows("SMC_ISSITCODE") = ""
                                dtRequestItemsBatchrows("MCC_BATCHRQD") = itemsgeneric("MCC_BATCHRQD")
                                ' This provisional ISS_QTY is replaced by the allocated amount in
                                ' the branch below.
                                dtRequestItemsBatchrows("ISS_QTY") = itemsgeneric("SRN_QTY")
                                dtRequestItemsBatchrows("SRC_UOMTYPE") = itemsgeneric("SRC_UOMTYPE")
                                dtRequestItemsBatchrows("SRN_UOMQTY") = itemsgeneric("SRN_UOMQTY")
                                ' Each batch takes the lesser of what remains and its own ITN_QTY.
                                ' Continuing the example, currentQty 40 with batches of 25 and 30
                                ' issues 25 (leaving 15) and then 15 (leaving 0). A third batch
                                ' would then be skipped by the check above.
                                Dim batchqty As Object = batchRows("ITN_QTY")
                                If currentQty > batchqty Then
                                    dtRequestItemsBatchrows("ISS_QTY") = batchqty
                                    ' The issue-unit quantity mirrors ISS_QTY, and SRC_ISSUOMTYPE
                                    ' is fixed to "N" below.
                                    dtRequestItemsBatchrows("SRN_ISSUOMQTY") = batchqty
                                    currentQty = currentQty - batchqty
                                ElseIf currentQty <= batchqty Then
                                    dtRequestItemsBatchrows("ISS_QTY") = currentQty
                                    dtRequestItemsBatchrows("SRN_ISSUOMQTY") = currentQty
                                    currentQty = 0
                                End If
                                dtRequestItemsBatchrows("SRC_ISSUOMTYPE") = "N"
                                dtRequestItemsBatchrows("ROWSLNO") = itemsgeneric("ROWSLNO")
                                dtRequestItemsBatchrows("BELOWREORDER") = itemsgeneric("BELOWREORDER")
                                dtRequestItemsBatch.Rows.Add(dtRequestItemsBatchrows)
                            End If
                        Next
                        ' The placeholder depends on the unfiltered batch count. An item with no
                        ' batches at all gets one row with empty batch fields, ISS_QTY 0 and
                        ' BatchAdded "N", so it still appears in the result. An item whose batches
                        ' all fail the expiry filter gets no row from this block.
                        If dtBatches.Rows.Count = 0 Then '####Add #Itemxicode row################################
                            Dim dtRequestItemsBatchrows As DataRow
                            dtRequestItemsBatchrows = dtRequestItemsBatch.NewRow()
                            dtRequestItemsBatchrows("ITD_EXPDATE") = DBNull.Value
                            dtRequestItemsBatchrows("IT_CODE") = itemsgeneric("IT_CODE")
                            dtRequestItemsBatchrows("ITC_BATCHNO") = ""
                            dtRequestItemsBatchrows("ITN_MRP") = 0
                            ' With no batch row to copy from, strip and pack sizes and the
                            ' description come from the request item instead.
                            dtRequestItemsBatchrows("ITN_STRIP") = itemsgeneric("ITN_STRIP")
                            dtRequestItemsBatchrows("ITN_QTY") = 0
                            dtRequestItemsBatchrows("SU_CODE") = ""
                            dtRequestItemsBatchrows("ITC_DOCNO") = ""
                            dtRequestItemsBatchrows("ITD_DOCDT") = DBNull.Value
                            dtRequestItemsBatchrows("ITC_DOCTYPE") = ""
                            dtRequestItemsBatchrows("ITC_SLNO") = ""
                            dtRequestItemsBatchrows("ITN_PRATE") = 0
                            dtRequestItemsBatchrows("ITN_PACK") = itemsgeneric("ITN_PACK")
                            dtRequestItemsBatchrows("TX_CODE") = ""
                            dtRequestItemsBatchrows("ITC_PURTYPE") = ""
                            dtRequestItemsBatchrows("ITC_MRPTYPE") = ""
                            dtRequestItemsBatchrows("ITN_ORIGINALMRP") = 0
                            dtRequestItemsBatchrows("SRN_QTY") = itemsgeneric("SRN_QTY")
                            dtRequestItemsBatchrows("SRC_SLNO") = itemsgeneric("SRC_SLNO")
                            dtRequestItemsBatchrows("SR_NO") = itemsgeneric("SR_NO")
                            dtRequestItemsBatchrows("SRD_DATE") = itemsgeneric("SRD_DATE")
                            dtRequestItemsBatchrows("SRC_CANCEL") = itemsgeneric("SRC_CANCEL")
                            dtRequestItemsBatchrows("SRN_SUPQTY") = itemsgeneric("SRN_SUPQTY")
                            dtRequestItemsBatchrows("SRN_ORDER") = itemsgeneric("SRN_ORDER")
                            dtRequestItemsBatchrows("SRN_CANQTY") = itemsgeneric("SRN_CANQTY")
                            dtRequestItemsBatchrows("ITC_DESC") = itemsgeneric("ITC_DESC")
                            dtRequestItemsBatchrows("ITN_QOH") = dtStoreData.Rows(0)("ITN_QOH")
                            ' A DBNull rack description is turned into "" so the string column
                            ' never holds a null here.
                            dtRequestItemsBatchrows("RKC_DESC") = If(IsDBNull(dtStoreData.Rows(0)("RKC_DESC")), "", dtStoreData.Rows(0)("RKC_DESC"))
                            dtRequestItemsBatchrows("PQOH") = pharmacyqoh
                            dtRequestItemsBatchrows("BALQTY") = itemsgeneric("BALQTY")
                            dtRequestItemsBatchrows("PDN_BARCODE") = ""
                            dtRequestItemsBatchrows("ITC_MANUBARCODE") = ""
                            dtRequestItemsBatchrows("ITC_ALIAS") = itemsgeneric("ITC_ALIAS")
                            dtRequestItemsBatchrows("ISS_QTY") = 0
                            dtRequestItemsBatchrows("BatchAdded") = "N"
                            dtRequestItemsBatchrows("ALTITEM") = ""
                            dtRequestItemsBatchrows("ALTITEMQOH") = 0
                            dtRequestItemsBatchrows("SMC_ISSITCODE") = ""
                            dtRequestItemsBatchrows("SRC_UOMTYPE") = itemsgeneric("SRC_UOMTYPE")
                            dtRequestItemsBatchrows("SRN_UOMQTY") = itemsgeneric("SRN_UOMQTY")
                            dtRequestItemsBatchrows("MCC_BATCHRQD") = itemsgeneric("MCC_BATCHRQD")
                            dtRequestItemsBatchrows("SRC_ISSUOMTYPE") = "N"
                            dtRequestItemsBatchrows("SRN_ISSUOMQTY") = 0
                            dtRequestItemsBatchrows("ROWSLNO") = itemsgeneric("ROWSLNO")
                            dtRequestItemsBatchrows("BELOWREORDER") = itemsgeneric("BELOWREORDER")
                            dtRequestItemsBatch.Rows.Add(dtRequestItemsBatchrows)
                        End If
                    Next
                ' Listing mode. Each batch that passes the expiry filter becomes a row with
                ' ISS_QTY 0 and BatchAdded "N", with no cap from store stock and no running
                ' balance. Any issue quantities must be filled in by the caller.
                Case "Y"
                    For Each requestsitems As DataRow In dtRequestItems.Rows
                        Dim requestBatches As DataRow
                        expdate = dtStoreParams.Rows(0)("PSN_PSTEXP")
                        shortexpdate = dtStoreParams.Rows(0)("PSN_PSTSHORTEXP")
                        currentQty = requestsitems("BALQTY")
                        pharmacyqoh = 0
                        ' The batch, store and pharmacy lookups match mode "N", so both modes see
                        ' the same eligible batches for an item.
                        dtBatches = (New PharmacyStoreDAL).GetBatchForItems(requestsitems("IT_CODE"), St_Code)
                        dtStoreData = GetStoreData(St_Code, requestsitems("IT_CODE"))
                        dtPharmacyData = GetPharmacyData(OuCode, requestsitems("IT_CODE"))
                        If dtPharmacyData.Rows.Count > 0 Then
                            pharmacyqoh = dtPharmacyData.Rows(0)("ITN_QOH")
                        Else
                            pharmacyqoh = 0
                        End If
                        ' Every batch with more than PSN_PSTEXP in EXPINDAYS is listed, in the
                        ' order GetBatchForItems returns them, whatever the requested quantity.
                        For Each requestBatches In dtBatches.Select("[EXPINDAYS]>" & expdate & "")
                            Dim dtRequestItemsBatchrows As DataRow
                            dtRequestItemsBatchrows = dtRequestItemsBatch.NewRow()
                            dtRequestItemsBatchrows("ITD_EXPDATE") = requestBatches("ITD_EXPDATE")
                            dtRequestItemsBatchrows("IT_CODE") = requestBatches("IT_CODE")
                            dtRequestItemsBatchrows("ITC_BATCHNO") = requestBatches("ITC_BATCHNO")
                            dtRequestItemsBatchrows("ITN_MRP") = requestBatches("ITN_MRP")
                            dtRequestItemsBatchrows("ITN_STRIP") = requestBatches("ITN_STRIP")
                            dtRequestItemsBatchrows("ITN_QTY") = requestBatches("ITN_QTY")
                            dtRequestItemsBatchrows("SU_CODE") = requestBatches("SU_CODE")
                            dtRequestItemsBatchrows("ITC_DOCNO") = requestBatches("ITC_DOCNO")
                            dtRequestItemsBatchrows("ITD_DOCDT") = requestBatches("ITD_DOCDT")
                            dtRequestItemsBatchrows("ITC_DOCTYPE") = requestBatches("ITC_DOCTYPE")
                            dtRequestItemsBatchrows("ITC_SLNO") = requestBatches("ITC_SLNO")
                            dtRequestItemsBatchrows("ITN_PRATE") = requestBatches("ITN_PRATE")
                            dtRequestItemsBatchrows("ITN_PACK") = requestBatches("ITN_PACK")
                            dtRequestItemsBatchrows("TX_CODE") = requestBatches("TX_CODE")
                            dtRequestItemsBatchrows("ITC_PURTYPE") = requestBatches("ITC_PURTYPE")
                            dtRequestItemsBatchrows("ITC_MRPTYPE") = requestBatches("ITC_MRPTYPE")
                            dtRequestItemsBatchrows("ITN_ORIGINALMRP") = requestBatches("ITN_ORIGINALMRP")
                            dtRequestItemsBatchrows("SRN_QTY") = requestsitems("SRN_QTY")
                            dtRequestItemsBatchrows("SRC_SLNO") = requestsitems("SRC_SLNO")
                            dtRequestItemsBatchrows("SR_NO") = requestsitems("SR_NO")
                            dtRequestItemsBatchrows("SRD_DATE") = requestsitems("SRD_DATE")
                            dtRequestItemsBatchrows("SRC_CANCEL") = requestsitems("SRC_CANCEL")
                            dtRequestItemsBatchrows("SRN_SUPQTY") = requestsitems("SRN_SUPQTY")
                            dtRequestItemsBatchrows("SRN_ORDER") = requestsitems("SRN_ORDER")
                            dtRequestItemsBatchrows("SRN_CANQTY") = requestsitems("SRN_CANQTY")
                            dtRequestItemsBatchrows("ITC_DESC") = requestBatches("ITC_DESC")
                            dtRequestItemsBatchrows("ITN_QOH") = dtStoreData.Rows(0)("ITN_QOH")
                            dtRequestItemsBatchrows("RKC_DESC") = If(IsDBNull(dtStoreData.Rows(0)("RKC_DESC")), "", dtStoreData.Rows(0)("RKC_DESC"))
                            dtRequestItemsBatchrows("PQOH") = pharmacyqoh
                            dtRequestItemsBatchrows("BALQTY") = requestsitems("BALQTY")
                            dtRequestItemsBatchrows("PDN_BARCODE") = requestBatches("PDN_BARCODE")
                            dtRequestItemsBatchrows("ITC_MANUBARCODE") = requestBatches("ITC_MANUBARCODE")
                            dtRequestItemsBatchrows("ITC_ALIAS") = requestsitems("ITC_ALIAS")
                            ' Nothing is pre-allocated in this mode. SRC_ISSUOMTYPE and
                            ' SRN_ISSUOMQTY are not set on these rows, so they stay DBNull.
                            dtRequestItemsBatchrows("ISS_QTY") = 0
                            dtRequestItemsBatchrows("BatchAdded") = "N"
                            dtRequestItemsBatchrows("ALTITEM") = ""
                            dtRequestItemsBatchrows("ALTITEMQOH") = 0
                            dtRequestItemsBatchrows("SMC_ISSITCODE") = ""
                            dtRequestItemsBatchrows("SRC_UOMTYPE") = requestsitems("SRC_UOMTYPE")
                            dtRequestItemsBatchrows("SRN_UOMQTY") = requestsitems("SRN_UOMQTY")
                            dtRequestItemsBatchrows("MCC_BATCHRQD") = requestsitems("MCC_BATCHRQD")
                            dtRequestItemsBatchrows("ROWSLNO") = requestsitems("ROWSLNO")
                            dtRequestItemsBatchrows("BELOWREORDER") = requestsitems("BELOWREORDER")
                            dtRequestItemsBatch.Rows.Add(dtRequestItemsBatchrows)
                        Next
                        ' As in mode "N", the placeholder is added only when the item has no
                        ' batches at all, before filtering. Unlike the mode "N" placeholder, this
                        ' one leaves SRC_ISSUOMTYPE and SRN_ISSUOMQTY unset.
                        If dtBatches.Rows.Count = 0 Then '####Add #Itemxicode row################################
                            Dim dtRequestItemsBatchrows As DataRow
                            dtRequestItemsBatchrows = dtRequestItemsBatch.NewRow()
                            dtRequestItemsBatchrows("ITD_EXPDATE") = DBNull.Value
                            dtRequestItemsBatchrows("IT_CODE") = requestsitems("IT_CODE")
                            dtRequestItemsBatchrows("ITC_BATCHNO") = ""
                            dtRequestItemsBatchrows("ITN_MRP") = 0
                            dtRequestItemsBatchrows("ITN_STRIP") = requestsitems("ITN_STRIP")
                            dtRequestItemsBatchrows("ITN_QTY") = 0
                            dtRequestItemsBatchrows("SU_CODE") = ""
                            dtRequestItemsBatchrows("ITC_DOCNO") = ""
                            dtRequestItemsBatchrows("ITD_DOCDT") = DBNull.Value
                            dtRequestItemsBatchrows("ITC_DOCTYPE") = ""
                            dtRequestItemsBatchrows("ITC_SLNO") = ""
                            dtRequestItemsBatchrows("ITN_PRATE") = 0
                            dtRequestItemsBatchrows("ITN_PACK") = requestsitems("ITN_PACK")
                            dtRequestItemsBatchrows("TX_CODE") = ""
                            dtRequestItemsBatchrows("ITC_PURTYPE") = ""
                            dtRequestItemsBatchrows("ITC_MRPTYPE") = ""
                            dtRequestItemsBatchrows("ITN_ORIGINALMRP") = 0
                            dtRequestItemsBatchrows("SRN_QTY") = requestsitems("SRN_QTY")
                            dtRequestItemsBatchrows("SRC_SLNO") = requestsitems("SRC_SLNO")
                            dtRequestItemsBatchrows("SR_NO") = requestsitems("SR_NO")
                            dtRequestItemsBatchrows("SRD_DATE") = requestsitems("SRD_DATE")
                            dtRequestItemsBatchrows("SRC_CANCEL") = requestsitems("SRC_CANCEL")
                            dtRequestItemsBatchrows("SRN_SUPQTY") = requestsitems("SRN_SUPQTY")
                            dtRequestItemsBatchrows("SRN_ORDER") = requestsitems("SRN_ORDER")
                            dtRequestItemsBatchrows("SRN_CANQTY") = requestsitems("SRN_CANQTY")
                            dtRequestItemsBatchrows("ITC_DESC") = requestsitems("ITC_DESC")
                            dtRequestItemsBatchrows("ITN_QOH") = dtStoreData.Rows(0)("ITN_QOH")
                            dtRequestItemsBatchrows("RKC_DESC") = If(IsDBNull(dtStoreData.Rows(0)("RKC_DESC")), "", dtStoreData.Rows(0)("RKC_DESC"))
                            dtRequestItemsBatchrows("PQOH") = pharmacyqoh
                            dtRequestItemsBatchrows("BALQTY") = requestsitems("BALQTY")
                            dtRequestItemsBatchrows("PDN_BARCODE") = ""
                            dtRequestItemsBatchrows("ITC_MANUBARCODE") = ""
                            dtRequestItemsBatchrows("ITC_ALIAS") = requestsitems("ITC_ALIAS")
                            dtRequestItemsBatchrows("ISS_QTY") = 0
                            dtRequestItemsBatchrows("BatchAdded") = "N"
                            dtRequestItemsBatchrows("ALTITEM") = ""
                            dtRequestItemsBatchrows("ALTITEMQOH") = 0
                            dtRequestItemsBatchrows("SMC_ISSITCODE") = ""
                            dtRequestItemsBatchrows("SRC_UOMTYPE") = requestsitems("SRC_UOMTYPE")
                            dtRequestItemsBatchrows("SRN_UOMQTY") = requestsitems("SRN_UOMQTY")
                            dtRequestItemsBatchrows("MCC_BATCHRQD") = requestsitems("MCC_BATCHRQD")
                            dtRequestItemsBatchrows("ROWSLNO") = requestsitems("ROWSLNO")
                            dtRequestItemsBatchrows("BELOWREORDER") = requestsitems("BELOWREORDER")
                            dtRequestItemsBatch.Rows.Add(dtRequestItemsBatchrows)
                        End If
                    Next
                ' Any other selection value adds no rows, so the result falls through to the
                ' fallback below.
                Case Else

            End Select
        End If

        ' Reached when nothing was added. That happens with no store parameters, a selection other
        ' than "N" or "Y", no request items, or, in mode "N", when every item's allocation
        ' produced no rows and none needed a placeholder.
        If dtRequestItemsBatch.Rows.Count = 0 Then

            ' With MissingSchemaAction.Ignore, only request columns whose names already exist in
            ' this table are copied, and any extra request columns are dropped. If GetRequestItems
            ' returned no rows, the method returns an empty table that still has the full column
            ' set.
            dtRequestItemsBatch.Merge(dtRequestItems, True, MissingSchemaAction.Ignore)
            ' Select() with no filter returns every merged row. Columns not reset here, such as
            ' IT_CODE, ITC_DESC, SRN_QTY, BALQTY, ITN_STRIP and ITN_PACK, keep their merged
            ' request values.
            For Each req As DataRow In dtRequestItemsBatch.Select()
                req("ITN_MRP") = 0
                req("ITN_QTY") = 0
                req("ITN_QOH") = 0
                req("SU_CODE") = ""
                req("ITC_DOCNO") = ""
                req("ITC_DOCTYPE") = ""
                req("ITC_SLNO") = ""
                req("ITN_PRATE") = 0
                req("TX_CODE") = ""
                req("ITC_PURTYPE") = ""
                req("ITC_MRPTYPE") = ""
                req("ITN_ORIGINALMRP") = 0
                req("SRC_SLNO") = ""
                req("SR_NO") = ""
                req("SRD_DATE") = ""
                req("SRC_CANCEL") = ""
                req("SRN_SUPQTY") = 0
                req("SRN_ORDER") = 0
                req("SRN_CANQTY") = 0
                req("RKC_DESC") = ""
                req("PQOH") = 0
                req("PDN_BARCODE") = 0
                req("ITC_MANUBARCODE") = 0
                req("ISS_QTY") = 0
                req("BatchAdded") = "N"
                req("ALTITEM") = ""
                req("ALTITEMQOH") = 0
                req("SMC_ISSITCODE") = ""
                req("SRC_UOMTYPE") = ""
                req("SRN_UOMQTY") = 0
                ' Fallback rows are marked batch-required ("Y") and not below reorder ("N"),
                ' whatever the request data held.
                req("MCC_BATCHRQD") = "Y"
                req("SRC_ISSUOMTYPE") = "N"
                req("SRN_ISSUOMQTY") = 0
                ' ROWSLNO is an Integer column, so 0 is stored as a number here. This also means
                ' every fallback row has the same ROWSLNO.
                req("ROWSLNO") = 0
                req("BELOWREORDER") = "N"
            Next
        End If

        ' The result holds either batch rows from the chosen mode or the reset request rows from
        ' the fallback, never both.
        Return dtRequestItemsBatch
    End Function

End Class
