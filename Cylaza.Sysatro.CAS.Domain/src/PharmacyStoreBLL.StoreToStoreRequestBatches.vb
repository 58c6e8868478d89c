' Builds the batch-wise issue grid for a store-to-store request and passes other pharmacy store
' reads and saves through to PharmacyStoreDAL. GetRequestItemsBatchesInStoreToStore loads the
' request's items and reads the issuing store's parameters through GetStoreParams. For each item
' it fetches the item's batches, the issuing-store data through GetStoreData and the requesting
' store's stock through GetRequestedStoreData. The store parameter PSC_BATCHSELECTION decides
' whether batch quantities are pre-filled or left at zero for the user to pick. The other methods
' create a new PharmacyStoreDAL on each call and return its result as is, so no state is kept
' between calls.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Partial Public Class PharmacyStoreBLL

    ''' <summary>
    ''' Returns one row per usable batch of each requested item, or, when no batch row is produced,
    ''' one row per requested item with zeroed stock fields. SrcSlno, St_Code and sApproveType
    ''' select the request items, St_Code is also the store whose batches and parameters are read,
    ''' and ReqStCode is the store whose stock fills PQOH.
    ''' </summary>
    Public Function GetRequestItemsBatchesInStoreToStore(ByVal SrcSlno As String, ByVal St_Code As String, ByVal sApproveType As String, ByVal ReqStCode As String) As DataTable
        Dim row As DataRow
        ' Each row of dtItem is one request line; its BALQTY drives how much is allocated in the
        ' "N" mode, and the whole table is the fallback content if no batch rows are built.
        Dim dtItem As DataTable = New PharmacyStoreDAL().GetStoreRequestItems(SrcSlno, St_Code, sApproveType)
        Dim dtStoreParam As DataTable = Nothing
        Dim dtItemBatchWise As DataTable = Nothing
        Dim dtStoreData As DataTable = Nothing
        Dim dtReqStoreData As DataTable = Nothing
        ' Only the first row of the parameter table is read below, so a non-Nothing result must
        ' hold at least one row, or Rows(0) raises an exception.
        dtStoreParam = GetStoreParams(St_Code)
        ' Columns are added without a type, so every column is String; numbers written later, such
        ' as ISS_QTY = 0, are stored as their text form.
        dtItemBatchWise = New DataTable
        dtItemBatchWise.Columns.Add("ITD_EXPDATE")
        dtItemBatchWise.Columns.Add("ITC_BATCHNO")
        dtItemBatchWise.Columns.Add("ITN_MRP")
        dtItemBatchWise.Columns.Add("ITN_STRIP")
        dtItemBatchWise.Columns.Add("ITN_QTY")
        dtItemBatchWise.Columns.Add("SU_CODE")
        dtItemBatchWise.Columns.Add("ITC_DOCNO")
        dtItemBatchWise.Columns.Add("ITD_DOCDT")
        dtItemBatchWise.Columns.Add("ITC_DOCTYPE")
        dtItemBatchWise.Columns.Add("ITC_SLNO")
        dtItemBatchWise.Columns.Add("ITN_PRATE")
        dtItemBatchWise.Columns.Add("ITN_PACK")
        dtItemBatchWise.Columns.Add("TX_CODE")
        dtItemBatchWise.Columns.Add("ITC_PURTYPE")
        dtItemBatchWise.Columns.Add("ITC_MRPTYPE")
        dtItemBatchWise.Columns.Add("ITN_ORIGINALMRP")
        dtItemBatchWise.Columns.Add("IT_CODE")
        dtItemBatchWise.Columns.Add("SRN_QTY")
        dtItemBatchWise.Columns.Add("SRC_SLNO")
        dtItemBatchWise.Columns.Add("SR_NO")
        dtItemBatchWise.Columns.Add("SRD_DATE")
        dtItemBatchWise.Columns.Add("SRC_CANCEL")
        dtItemBatchWise.Columns.Add("SRN_SUPQTY")
        dtItemBatchWise.Columns.Add("SRN_ORDER")
        dtItemBatchWise.Columns.Add("SRN_CANQTY")
        dtItemBatchWise.Columns.Add("ISS_QTY")
        dtItemBatchWise.Columns.Add("ITC_DESC")
        dtItemBatchWise.Columns.Add("ITN_QOH")
        dtItemBatchWise.Columns.Add("RKC_DESC")
        dtItemBatchWise.Columns.Add("PQOH")
        dtItemBatchWise.Columns.Add("BALQTY")
        dtItemBatchWise.Columns.Add("PDN_BARCODE")
        dtItemBatchWise.Columns.Add("ITC_MANUBARCODE")
        dtItemBatchWise.Columns.Add("BatchAdded")

        If Not IsNothing(dtStoreParam) Then
            ' Only "N" and "Y" build rows; any other value leaves the table empty, which sends
            ' control to the fallback at the end.
            Select Case dtStoreParam.Rows(0).Item("PSC_BATCHSELECTION")
                Case "N"
                    For Each DtRow As DataRow In dtItem.Rows
                        Dim NoOfExpDays = dtStoreParam.Rows(0).Item("PSN_PSTEXP")
                        Dim ShortExpDays = dtStoreParam.Rows(0).Item("PSN_PSTSHORTEXP")
                        ' ReqQty is the outstanding balance of the request line, and Qty
                        ' accumulates what the batches below have covered for this item only,
                        ' since it restarts at zero for each item.
                        Dim ReqQty = DtRow("BALQTY")
                        Dim QtyToIssue = 0
                        Dim Qty = 0
                        Dim PharStock = 0
                        Dim dtBatches As DataTable = New PharmacyStoreDAL().GetBatchForItems(DtRow("IT_CODE"), St_Code)
                        dtStoreData = GetStoreData(St_Code, DtRow("IT_CODE"))
                        ' PQOH on every batch row of the item shows the requesting store's
                        ' ITN_QOH, or 0 when that store has no row for the item.
                        dtReqStoreData = GetRequestedStoreData(ReqStCode, DtRow("IT_CODE"))
                        If dtReqStoreData.Rows.Count > 0 Then
                            PharStock = dtReqStoreData.Rows(0).Item("ITN_QOH")
                        Else
                            PharStock = 0
                        End If
                        ' Keeps only batches whose EXPINDAYS exceeds the store's PSN_PSTEXP; with
                        ' a value of 30 the filter text is "[EXPINDAYS]>30". Batches are walked in
                        ' the order Select returns them, and that order decides which batches are
                        ' drawn from first.
                        For Each ItemRow In dtBatches.Select("[EXPINDAYS]>" & NoOfExpDays & "")

                            ' Once the balance is covered, later batches of the item get no row at
                            ' all, so the grid lists only the batches actually used.
                            If ReqQty - Qty > 0 Then
                                QtyToIssue = ReqQty - Qty
                                row = dtItemBatchWise.NewRow
                                row("ITD_EXPDATE") = ItemRow("ITD_EXPDATE")
                                row("IT_CODE") = ItemRow("IT_CODE")
                                row("ITC_BATCHNO") = ItemRow("ITC_BATCHNO")
                                row("ITN_MRP") = ItemRow("ITN_MRP")
                                row("ITN_STRIP") = ItemRow("ITN_STRIP")
                                row("ITN_QTY") = ItemRow("ITN_QTY")
                                row("SU_CODE") = ItemRow("SU_CODE")
                                row("ITC_DOCNO") = ItemRow("ITC_DOCNO")
                                row("ITD_DOCDT") = ItemRow("ITD_DOCDT")
                                row("ITC_DOCTYPE") = ItemRow("ITC_DOCTYPE")
                                row("ITC_SLNO") = ItemRow("ITC_SLNO")
                                row("ITN_PRATE") = ItemRow("ITN_PRATE")
                                row("ITN_PACK") = ItemRow("ITN_PACK")
                                row("TX_CODE") = ItemRow("TX_CODE")
                                row("ITC_PURTYPE") = ItemRow("ITC_PURTYPE")
                                row("ITC_MRPTYPE") = ItemRow("ITC_MRPTYPE")
                                row("ITN_ORIGINALMRP") = ItemRow("ITN_ORIGINALMRP")
                                row("SRN_QTY") = DtRow("SRN_QTY")
                                row("SRC_SLNO") = DtRow("SRC_SLNO")
                                row("SR_NO") = DtRow("SR_NO")
                                row("SRD_DATE") = DtRow("SRD_DATE")
                                row("SRC_CANCEL") = DtRow("SRC_CANCEL")
                                row("SRN_SUPQTY") = DtRow("SRN_SUPQTY")
                                row("SRN_ORDER") = DtRow("SRN_ORDER")
                                row("SRN_CANQTY") = DtRow("SRN_CANQTY")
                                row("ITC_DESC") = ItemRow("ITC_DESC")
                                ' Assumes GetStoreData returns at least one row for the item; its
                                ' ITN_QOH and RKC_DESC are copied onto every batch row of that
                                ' item.
                                row("ITN_QOH") = dtStoreData.Rows(0).Item("ITN_QOH")
                                row("RKC_DESC") = dtStoreData.Rows(0).Item("RKC_DESC")
                                row("PQOH") = PharStock
                                row("BALQTY") = DtRow("BALQTY")
                                row("PDN_BARCODE") = ItemRow("PDN_BARCODE")
                                row("ITC_MANUBARCODE") = ItemRow("ITC_MANUBARCODE")
                                ' The issue from one batch is capped at that batch's ITN_QTY.
                                ' Example: BALQTY 25 with batches of 10, 8 and 20 gives ISS_QTY
                                ' 10, then 8, then 7 (25 - 18), after which the fourth and later
                                ' batches are skipped.
                                If QtyToIssue > 0 Then
                                    If QtyToIssue = ItemRow("ITN_QTY") Then
                                        QtyToIssue = ItemRow("ITN_QTY")
                                    ElseIf QtyToIssue > ItemRow("ITN_QTY") Then
                                        QtyToIssue = ItemRow("ITN_QTY")
                                    End If

                                    ' Adding the capped amount to Qty is what makes the next batch
                                    ' see only the remaining balance.
                                    Qty += QtyToIssue
                                    row("ISS_QTY") = QtyToIssue
                                Else
                                    row("ISS_QTY") = ItemRow("ITN_QTY")
                                    QtyToIssue = ReqQty - ItemRow("ITN_QTY")
                                End If
                                ' "Y" marks rows that already carry an allocated issue quantity,
                                ' unlike the "N" rows built in the other mode and in the fallback.
                                row("BatchAdded") = "Y"
                                dtItemBatchWise.Rows.Add(row)
                            End If
                        Next
                    Next
                ' Lists every batch that passes the expiry filter with ISS_QTY 0, leaving the
                ' split across batches to whoever consumes the table.
                Case "Y"
                    For Each DtRow As DataRow In dtItem.Rows
                        Dim NoOfExpDays = dtStoreParam.Rows(0).Item("PSN_PSTEXP")
                        Dim ShortExpDays = dtStoreParam.Rows(0).Item("PSN_PSTSHORTEXP")
                        Dim ReqQty = DtRow("BALQTY")
                        Dim QtyToIssue = 0
                        Dim PharStock = 0
                        Dim dtBatches As DataTable = New PharmacyStoreDAL().GetBatchForItems(DtRow("IT_CODE"), St_Code)
                        dtStoreData = GetStoreData(St_Code, DtRow("IT_CODE"))
                        dtReqStoreData = GetRequestedStoreData(ReqStCode, DtRow("IT_CODE"))
                        If dtReqStoreData.Rows.Count > 0 Then
                            PharStock = dtReqStoreData.Rows(0).Item("ITN_QOH")
                        Else
                            PharStock = 0
                        End If
                        For Each ItemRow In dtBatches.Select("[EXPINDAYS]>" & NoOfExpDays & "")
                            row = dtItemBatchWise.NewRow
                            row("ITD_EXPDATE") = ItemRow("ITD_EXPDATE")
                            row("IT_CODE") = ItemRow("IT_CODE")
                            row("ITC_BATCHNO") = ItemRow("ITC_BATCHNO")
                            row("ITN_MRP") = ItemRow("ITN_MRP")
                            row("ITN_STRIP") = ItemRow("ITN_STRIP")
                            row("ITN_QTY") = ItemRow("ITN_QTY")
                            row("SU_CODE") = ItemRow("SU_CODE")
                            row("ITC_DOCNO") = ItemRow("ITC_DOCNO")
                            row("ITD_DOCDT") = ItemRow("ITD_DOCDT")
                            row("ITC_DOCTYPE") = ItemRow("ITC_DOCTYPE")
                            row("ITC_SLNO") = ItemRow("ITC_SLNO")
                            row("ITN_PRATE") = ItemRow("ITN_PRATE")
                            row("ITN_PACK") = ItemRow("ITN_PACK")
                            row("TX_CODE") = ItemRow("TX_CODE")
                            row("ITC_PURTYPE") = ItemRow("ITC_PURTYPE")
                            row("ITC_MRPTYPE") = ItemRow("ITC_MRPTYPE")
                            row("ITN_ORIGINALMRP") = ItemRow("ITN_ORIGINALMRP")
                            row("SRN_QTY") = DtRow("SRN_QTY")
                            row("SRC_SLNO") = DtRow("SRC_SLNO")
                            row("SR_NO") = DtRow("SR_NO")
                            row("SRD_DATE") = DtRow("SRD_DATE")
                            row("SRC_CANCEL") = DtRow("SRC_CANCEL")
                            row("SRN_SUPQTY") = DtRow("SRN_SUPQTY")
                            row("SRN_ORDER") = DtRow("SRN_ORDER")
                            row("SRN_CANQTY") = DtRow("SRN_CANQTY")
                            row("ITC_DESC") = ItemRow("ITC_DESC")
                            row("ITN_QOH") = dtStoreData.Rows(0).Item("ITN_QOH")
                            ' A DBNull rack description is written as an empty string here.
                            row("RKC_DESC") = If(IsDBNull(dtStoreData.Rows(0).Item("RKC_DESC")) = True, "", dtStoreData.Rows(0).Item("RKC_DESC"))
                            row("PQOH") = PharStock
                            row("BALQTY") = DtRow("BALQTY")
                            row("PDN_BARCODE") = ItemRow("PDN_BARCODE")
                            row("ITC_MANUBARCODE") = ItemRow("ITC_MANUBARCODE")
                            ' BALQTY is still copied so the consumer can compare its own choices
                            ' against the outstanding balance.
                            row("ISS_QTY") = 0
                            row("BatchAdded") = "N"
                            dtItemBatchWise.Rows.Add(row)
                        Next
                    Next
            End Select
        End If
        ' Reached when the store parameters are Nothing, the selection mode is neither "N" nor
        ' "Y", no batch passes the expiry filter, or the request has no items. With no items the
        ' table is returned with its columns and no rows.
        If dtItemBatchWise.Rows.Count = 0 Then
            ' Merge copies dtItem's rows into the batch table; MissingSchemaAction.Ignore drops
            ' any dtItem column the batch table lacks instead of adding it.
            dtItemBatchWise.Merge(dtItem, True, MissingSchemaAction.Ignore)
            ' Fields not reset here (IT_CODE, ITC_DESC, SRN_QTY, BALQTY, ITD_EXPDATE, ITC_BATCHNO,
            ' ITN_STRIP, ITN_PACK, ITD_DOCDT) keep whatever dtItem supplied in a matching column,
            ' or DBNull otherwise. Request fields such as SRC_SLNO and SR_NO are blanked even when
            ' dtItem held values for them.
            For Each EmptyRow In dtItemBatchWise.Select
                EmptyRow("ITN_MRP") = 0
                EmptyRow("ITN_QTY") = 0
                EmptyRow("ITN_QOH") = 0
                EmptyRow("SU_CODE") = ""
                EmptyRow("ITC_DOCNO") = ""
                EmptyRow("ITC_DOCTYPE") = ""
                EmptyRow("ITC_SLNO") = ""
                EmptyRow("ITN_PRATE") = 0
                EmptyRow("TX_CODE") = ""
                EmptyRow("ITC_PURTYPE") = ""
                EmptyRow("ITC_MRPTYPE") = ""
                EmptyRow("ITN_ORIGINALMRP") = 0
                EmptyRow("SRC_SLNO") = ""
                EmptyRow("SR_NO") = ""
                EmptyRow("SRD_DATE") = ""
                EmptyRow("SRC_CANCEL") = ""
                EmptyRow("SRN_SUPQTY") = 0
                EmptyRow("SRN_ORDER") = 0
                EmptyRow("SRN_CANQTY") = 0
                EmptyRow("RKC_DESC") = ""
                EmptyRow("PQOH") = 0
                EmptyRow("PDN_BARCODE") = 0
                EmptyRow("ITC_MANUBARCODE") = 0
                EmptyRow("ISS_QTY") = 0
                EmptyRow("BatchAdded") = "N"
            Next
        End If
        ' The caller receives a table with the same 34 columns on every path, whichever branch
        ' filled it.
        Return dtItemBatchWise
    End Function

    ''' <summary>
    ''' Also used above to choose the batch selection mode and the expiry cut-off.
    ''' </summary>
    Public Function GetStoreParams(ByVal StoreCode As String) As DataTable
        Return New PharmacyStoreDAL().GetStoreParams(StoreCode)
    End Function

    ''' <summary>
    ''' Supplies the issuing store's ITN_QOH and RKC_DESC for each item in the batch grid.
    ''' </summary>
    Public Function GetStoreData(ByVal StoreCode As String, ByVal ItCode As String) As DataTable
        Return New PharmacyStoreDAL().GetStoreData(StoreCode, ItCode)
    End Function

    Public Function GetInventorySettingsForHospital() As DataTable
        Return New PharmacyStoreDAL().GetInventorySettingsForHospital()
    End Function

    Public Function GetPharmacyData(ByVal OuCode As String, ByVal ItCode As String) As DataTable
        Return New PharmacyStoreDAL().GetPharmacyData(OuCode, ItCode)
    End Function

    ''' <summary>
    ''' Supplies the requesting store's stock that becomes PQOH in the batch grid.
    ''' </summary>
    Public Function GetRequestedStoreData(ByVal StCode As String, ByVal ItCode As String) As DataTable
        Return New PharmacyStoreDAL().GetRequestedStoreData(StCode, ItCode)
    End Function

    ''' <summary>
    ''' Passes the master DTO and a fixed False as the second argument to the data layer and returns
    ''' its result unchanged.
    ''' </summary>
    Public Function SavIssuetoStoreFromRequest(ByVal StoreIssueMasterdto As StoreIssueMasterDto) As Object
        Return New PharmacyStoreDAL().SavIssuetoStoreFromRequest(StoreIssueMasterdto, False)
    End Function

    ''' <summary>
    ''' Same pattern as SavIssuetoStoreFromRequest, calling the data layer's SavIssuetoStore with
    ''' the same fixed False.
    ''' </summary>
    Public Function SavIssuetoStore(ByVal StoreIssueMasterdto As StoreIssueMasterDto) As Object
        Return New PharmacyStoreDAL().SavIssuetoStore(StoreIssueMasterdto, False)
    End Function

    ''' <summary>
    ''' When itcode is omitted, its default is forwarded to the data layer unchanged.
    ''' </summary>
    Public Function GetStoreReturnMasterDetails(ByVal St_Code As String, Optional ByVal itcode As String = "") As DataTable
        Return New PharmacyStoreDAL().GetStoreReturnMasterDetails(St_Code, itcode)
    End Function

    Public Function GetStoreReturnDetails(ByVal St_Code As String, ByVal slNo As String) As DataTable
        Return New PharmacyStoreDAL().GetStoreReturnDetails(St_Code, slNo)
    End Function

    ''' <summary>
    ''' The DataTable is handed to the data layer as is, and its result is returned as Object.
    ''' </summary>
    Public Function UpdateStoreDetails(ByVal Storedetails As DataTable) As Object
        Return New PharmacyStoreDAL().UpdateStoreDetails(Storedetails)
    End Function

    Public Function GetAllItems() As DataTable
        Return New PharmacyStoreDAL().GetAllItems()
    End Function

    ''' <summary>
    ''' When _filter is omitted, its default is forwarded unchanged.
    ''' </summary>
    Public Function GetCategory(Optional ByVal _filter As String = "") As DataTable
        Return New PharmacyStoreDAL().GetCategory(_filter)
    End Function
    ''' <summary>
    ''' The purchase-order readers below each pass their argument, if any, straight to a matching
    ''' PharmacyStoreDAL method and return its table.
    ''' </summary>
    Public Function GetPurchaseOrderMasterData(PoSlno As String) As DataTable
        Return New PharmacyStoreDAL().GetPurchaseOrderMasterData(PoSlno)
    End Function
    Public Function GetPurchaseOrderOtherCharges(PoSlno As String) As DataTable
        Return New PharmacyStoreDAL().GetPurchaseOrderOtherCharges(PoSlno)
    End Function

    ''' <summary>
    ''' Takes no purchase-order number, unlike GetPurchaseOrderOtherCharges and GetPOCharges, which
    ''' are keyed by PoSlno.
    ''' </summary>
    Public Function GetpoOtherCharges() As DataTable
        Return New PharmacyStoreDAL().GetpoOtherCharges()
    End Function

    Public Function GetPOCharges(PoSlno As String) As DataTable
        Return New PharmacyStoreDAL().GetPOCharges(PoSlno)
    End Function

End Class
