' Builds the batch list an issuing screen can offer when an alternate item is given in place of an
' item on a store request. GetAlterItemsBatches takes the request rows for the original item and
' looks up the alternate item's batches, stock and pharmacy quantity. It pairs each request row
' with each batch whose days to expiry exceed the store's limit. When the store parameters yield
' no rows, it falls back to the request rows with zeroed batch fields, so the caller always gets
' the same column layout.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PharmacyStoreBLL

#Region "Methods"

#Region "Fetch Data"

    ''' <summary>
    ''' Returns a string-typed table with one row per (request row, qualifying alternate batch)
    ''' pair. Batch fields come from AltItCode and request fields come from ItCode's request rows.
    ''' Example: two request rows for ItCode and three alternate batches past the expiry limit give
    ''' six rows.
    ''' </summary>
    Public Function GetAlterItemsBatches(ByVal SrcSlno As String, ByVal St_Code As String, ByVal sApproveType As String, ByVal OuCode As String, ByVal ItCode As String, ByVal AltItCode As String) As DataTable
        Dim dr As DataRow
        Dim dtRaisedItems, dtStoreParams, dtBatchForItems As DataTable
        ' Narrows the request to rows whose IT_CODE equals ItCode. CopyToDataTable throws
        ' InvalidOperationException when no row matches, so the method fails rather than returning
        ' an empty table if ItCode is not on the request.
        dtRaisedItems = New PharmacyStoreDAL().GetRequestItems(SrcSlno, St_Code, sApproveType, "").Select("IT_CODE='" & ItCode & "'").CopyToDataTable()
        ' Only the first row of the store parameters is read, for the batch-selection flag and the
        ' expiry limit PSN_PSTEXP.
        dtStoreParams = GetStoreParams(St_Code)
        dtBatchForItems = New DataTable

        ' Columns are added without a type, so each is a String column and numbers such as ISS_QTY
        ' = 0 are stored as text. The set matches what the fallback merge below keeps from the
        ' request rows.
        dtBatchForItems.Columns.Add("ITD_EXPDATE")
        dtBatchForItems.Columns.Add("ITC_BATCHNO")
        dtBatchForItems.Columns.Add("ITN_MRP")
        dtBatchForItems.Columns.Add("ITN_STRIP")
        dtBatchForItems.Columns.Add("ITN_QTY")
        dtBatchForItems.Columns.Add("SU_CODE")
        dtBatchForItems.Columns.Add("ITC_DOCNO")
        dtBatchForItems.Columns.Add("ITD_DOCDT")
        dtBatchForItems.Columns.Add("ITC_DOCTYPE")
        dtBatchForItems.Columns.Add("ITC_SLNO")
        dtBatchForItems.Columns.Add("ITN_PRATE")
        dtBatchForItems.Columns.Add("ITN_PACK")
        dtBatchForItems.Columns.Add("TX_CODE")
        dtBatchForItems.Columns.Add("ITC_PURTYPE")
        dtBatchForItems.Columns.Add("ITC_MRPTYPE")
        dtBatchForItems.Columns.Add("ITN_ORIGINALMRP")
        dtBatchForItems.Columns.Add("IT_CODE")
        dtBatchForItems.Columns.Add("SRN_QTY")
        dtBatchForItems.Columns.Add("SRC_SLNO")
        dtBatchForItems.Columns.Add("SR_NO")
        dtBatchForItems.Columns.Add("SRD_DATE")
        dtBatchForItems.Columns.Add("SRC_CANCEL")
        dtBatchForItems.Columns.Add("SRN_SUPQTY")
        dtBatchForItems.Columns.Add("SRN_ORDER")
        dtBatchForItems.Columns.Add("SRN_CANQTY")
        dtBatchForItems.Columns.Add("ISS_QTY")
        dtBatchForItems.Columns.Add("ITC_DESC")
        dtBatchForItems.Columns.Add("ITN_QOH")
        dtBatchForItems.Columns.Add("RKC_DESC")
        dtBatchForItems.Columns.Add("PQOH")
        dtBatchForItems.Columns.Add("BALQTY")
        dtBatchForItems.Columns.Add("PDN_BARCODE")
        dtBatchForItems.Columns.Add("ITC_MANUBARCODE")
        dtBatchForItems.Columns.Add("BatchAdded")
        dtBatchForItems.Columns.Add("ITC_ALIAS")
        dtBatchForItems.Columns.Add("MCC_BATCHRQD")

        ' With no store parameters, or a flag other than "N" or "Y", no batch rows are built and
        ' the fallback at the end applies.
        If Not (IsNothing(dtStoreParams)) Then
            Dim sBatchSelectionn As Object = dtStoreParams.Rows(0)("PSC_BATCHSELECTION")
            If sBatchSelectionn = "N" Then
                ' Batch, stock and pharmacy lookups are repeated for every request row, although
                ' they depend only on AltItCode, St_Code and OuCode, not on the row.
                For Each drRaisedItems As DataRow In dtRaisedItems.Rows
                    Dim dExpInDays As Object = dtStoreParams.Rows(0)("PSN_PSTEXP")
                    Dim dShortExpInDays As Object = dtStoreParams.Rows(0)("PSN_PSTSHORTEXP")
                    Dim itnBalQty As Object = CType(drRaisedItems("BALQTY"), Object)
                    Dim dPSTExpInDays As Integer = 0
                    Dim dPSTShortExp As Integer = 0
                    Dim PharQOH As Integer = 0
                    Dim dtBatchSelection As DataTable = New PharmacyStoreDAL().GetBatchForItems(AltItCode, St_Code)
                    Dim dtStock As DataTable = GetStoreData(St_Code, AltItCode)
                    Dim dtPharmacy As DataTable = GetPharmacyData(OuCode, AltItCode)
                    ' With no pharmacy row for the alternate item, PQOH is written as 0.
                    If dtPharmacy.Rows.Count > 0 Then
                        PharQOH = CType(dtPharmacy.Rows(0)("ITN_QOH"), Integer)
                    Else
                        PharQOH = 0
                    End If

                    ' Keeps only batches whose EXPINDAYS is strictly greater than PSN_PSTEXP.
                    ' Example: with PSN_PSTEXP = 30 the filter is "[EXPINDAYS]>30", so a batch 45
                    ' days from expiry is listed and one exactly 30 days away is not.
                    For Each dr1 As DataRow In dtBatchSelection.Select("[EXPINDAYS]>" & dExpInDays & "")
                        dr = dtBatchForItems.NewRow
                        dr("ITD_EXPDATE") = dr1("ITD_EXPDATE")
                        ' IT_CODE is taken from the batch, so result rows carry the alternate
                        ' item's code, not ItCode.
                        dr("IT_CODE") = dr1("IT_CODE")
                        dr("ITC_BATCHNO") = dr1("ITC_BATCHNO")
                        dr("ITN_MRP") = dr1("ITN_MRP")
                        dr("ITN_STRIP") = dr1("ITN_STRIP")
                        dr("ITN_QTY") = dr1("ITN_QTY")
                        dr("SU_CODE") = dr1("SU_CODE")
                        dr("ITC_DOCNO") = dr1("ITC_DOCNO")
                        dr("ITD_DOCDT") = dr1("ITD_DOCDT")
                        dr("ITC_DOCTYPE") = dr1("ITC_DOCTYPE")
                        dr("ITC_SLNO") = dr1("ITC_SLNO")
                        dr("ITN_PRATE") = dr1("ITN_PRATE")
                        dr("ITN_PACK") = dr1("ITN_PACK")
                        dr("TX_CODE") = dr1("TX_CODE")
                        dr("ITC_PURTYPE") = dr1("ITC_PURTYPE")
                        dr("ITC_MRPTYPE") = dr1("ITC_MRPTYPE")
                        dr("ITN_ORIGINALMRP") = dr1("ITN_ORIGINALMRP")
                        ' Request quantities and identifiers are copied unchanged onto every batch
                        ' row of the same request row, so BALQTY is repeated per batch and is not
                        ' split among them.
                        dr("SRN_QTY") = drRaisedItems("SRN_QTY")
                        dr("SRC_SLNO") = drRaisedItems("SRC_SLNO")
                        dr("SR_NO") = drRaisedItems("SR_NO")
                        dr("SRD_DATE") = drRaisedItems("SRD_DATE")
                        dr("SRC_CANCEL") = drRaisedItems("SRC_CANCEL")
                        dr("SRN_SUPQTY") = drRaisedItems("SRN_SUPQTY")
                        dr("SRN_ORDER") = drRaisedItems("SRN_ORDER")
                        dr("SRN_CANQTY") = drRaisedItems("SRN_CANQTY")
                        dr("ITC_DESC") = dr1("ITC_DESC")
                        ' Store quantity and rack come from the first stock row, so at least one
                        ' stock row must exist whenever a batch passes the filter. Here a DBNull
                        ' rack is copied as is.
                        dr("ITN_QOH") = dtStock.Rows(0)("ITN_QOH")
                        dr("RKC_DESC") = dtStock.Rows(0)("RKC_DESC")
                        ' PQOH is the same pharmacy quantity on every row, as looked up once for
                        ' this request row.
                        dr("PQOH") = PharQOH
                        dr("BALQTY") = drRaisedItems("BALQTY")
                        dr("PDN_BARCODE") = dr1("PDN_BARCODE")
                        dr("ITC_MANUBARCODE") = dr1("ITC_MANUBARCODE")
                        dr("ITC_ALIAS") = dr1("ITC_ALIAS")
                        ' Each row starts with nothing issued and BatchAdded = "N"; the caller is
                        ' expected to set these as batches are chosen.
                        dr("ISS_QTY") = 0
                        dr("BatchAdded") = "N"
                        dr("MCC_BATCHRQD") = dr1("MCC_BATCHRQD")
                        dtBatchForItems.Rows.Add(dr)
                    Next
                Next

            ElseIf sBatchSelectionn = "Y" Then
                ' Builds rows the same way as the "N" branch. The only difference is that a DBNull
                ' rack description is replaced by an empty string.
                For Each drRaisedItems As DataRow In dtRaisedItems.Rows
                    Dim dExpInDays As Object = dtStoreParams.Rows(0)("PSN_PSTEXP")
                    Dim dShortExpInDays As Object = dtStoreParams.Rows(0)("PSN_PSTSHORTEXP")
                    Dim itnBalQty As Object = CType(drRaisedItems("BALQTY"), Object)
                    Dim dPSTExpInDays As Integer = 0
                    Dim PharQOH As Integer = 0
                    Dim dtBatchSelection As DataTable = New PharmacyStoreDAL().GetBatchForItems(AltItCode, St_Code)
                    Dim dtStock As DataTable = GetStoreData(St_Code, AltItCode)
                    Dim dtPharmacy As DataTable = GetPharmacyData(OuCode, AltItCode)
                    If dtPharmacy.Rows.Count > 0 Then
                        PharQOH = CType(dtPharmacy.Rows(0)("ITN_QOH"), Integer)
                    Else
                        PharQOH = 0
                    End If

                    For Each dr1 As DataRow In dtBatchSelection.Select("[EXPINDAYS]>" & dExpInDays & "")
                        dr = dtBatchForItems.NewRow
                        dr("ITD_EXPDATE") = dr1("ITD_EXPDATE")
                        dr("IT_CODE") = dr1("IT_CODE")
                        dr("ITC_BATCHNO") = dr1("ITC_BATCHNO")
                        dr("ITN_MRP") = dr1("ITN_MRP")
                        dr("ITN_STRIP") = dr1("ITN_STRIP")
                        dr("ITN_QTY") = dr1("ITN_QTY")
                        dr("SU_CODE") = dr1("SU_CODE")
                        dr("ITC_DOCNO") = dr1("ITC_DOCNO")
                        dr("ITD_DOCDT") = dr1("ITD_DOCDT")
                        dr("ITC_DOCTYPE") = dr1("ITC_DOCTYPE")
                        dr("ITC_SLNO") = dr1("ITC_SLNO")
                        dr("ITN_PRATE") = dr1("ITN_PRATE")
                        dr("ITN_PACK") = dr1("ITN_PACK")
                        dr("TX_CODE") = dr1("TX_CODE")
                        dr("ITC_PURTYPE") = dr1("ITC_PURTYPE")
                        dr("ITC_MRPTYPE") = dr1("ITC_MRPTYPE")
                        dr("ITN_ORIGINALMRP") = dr1("ITN_ORIGINALMRP")
                        dr("SRN_QTY") = drRaisedItems("SRN_QTY")
                        dr("SRC_SLNO") = drRaisedItems("SRC_SLNO")
                        dr("SR_NO") = drRaisedItems("SR_NO")
                        dr("SRD_DATE") = drRaisedItems("SRD_DATE")
                        dr("SRC_CANCEL") = drRaisedItems("SRC_CANCEL")
                        dr("SRN_SUPQTY") = drRaisedItems("SRN_SUPQTY")
                        dr("SRN_ORDER") = drRaisedItems("SRN_ORDER")
                        dr("SRN_CANQTY") = drRaisedItems("SRN_CANQTY")
                        dr("ITC_DESC") = dr1("ITC_DESC")
                        dr("ITN_QOH") = dtStock.Rows(0)("ITN_QOH")
                        ' Avoids writing DBNull into RKC_DESC, which the "N" branch leaves
                        ' possible.
                        dr("RKC_DESC") = If(IsDBNull(dtStock.Rows(0)("RKC_DESC")), "", dtStock.Rows(0)("RKC_DESC"))
                        dr("PQOH") = PharQOH
                        dr("BALQTY") = drRaisedItems("BALQTY")
                        dr("PDN_BARCODE") = dr1("PDN_BARCODE")
                        dr("ITC_MANUBARCODE") = dr1("ITC_MANUBARCODE")
                        dr("ITC_ALIAS") = dr1("ITC_ALIAS")
                        dr("ISS_QTY") = 0
                        dr("BatchAdded") = "N"
                        dr("MCC_BATCHRQD") = dr1("MCC_BATCHRQD")
                        dtBatchForItems.Rows.Add(dr)
                    Next
                Next
            End If

        End If
        ' This fallback also runs when the flag matched but every batch failed the expiry filter.
        ' In that case the request rows are returned without any batch.
        If dtBatchForItems.Rows.Count = 0 Then
            ' MissingSchemaAction.Ignore drops request columns that are not in the result layout,
            ' and preserveChanges = True keeps existing values on key conflicts. The result keeps
            ' the original IT_CODE, quantities and BALQTY from the request.
            dtBatchForItems.Merge(dtRaisedItems, True, MissingSchemaAction.Ignore)
            ' Select with no filter returns every merged row, so each row gets placeholder batch
            ' values of zero or empty text.
            For Each drm As DataRow In dtBatchForItems.Select
                drm("ITN_MRP") = 0
                drm("ITN_QTY") = 0
                drm("ITN_QOH") = 0
                drm("SU_CODE") = ""
                drm("ITC_DOCNO") = ""
                drm("ITC_DOCTYPE") = ""
                drm("ITC_SLNO") = ""
                drm("ITN_PRATE") = 0
                drm("TX_CODE") = ""
                drm("ITC_PURTYPE") = ""
                drm("ITC_MRPTYPE") = ""
                drm("ITN_ORIGINALMRP") = 0
                ' Request identifiers are blanked here as well, so a fallback row cannot be traced
                ' back to its request through SRC_SLNO or SR_NO.
                drm("SRC_SLNO") = ""
                drm("SR_NO") = ""
                drm("SRD_DATE") = ""
                drm("SRC_CANCEL") = ""
                drm("SRN_SUPQTY") = 0
                drm("SRN_ORDER") = 0
                drm("SRN_CANQTY") = 0
                drm("RKC_DESC") = ""
                drm("PQOH") = 0
                ' Barcodes are set to 0, stored as the text "0" because the columns are strings.
                ' ITD_EXPDATE and ITC_BATCHNO are not reset and keep whatever the merge supplied.
                drm("PDN_BARCODE") = 0
                drm("ITC_MANUBARCODE") = 0
                drm("ISS_QTY") = 0
                drm("BatchAdded") = "N"
            Next
        End If
        ' The table is in one of three states: batch rows for the alternate item, placeholder rows
        ' copied from the request, or empty if the request held no row for ItCode (which is
        ' possible only if CopyToDataTable did not throw).
        Return dtBatchForItems
    End Function

#End Region

#End Region

End Class
