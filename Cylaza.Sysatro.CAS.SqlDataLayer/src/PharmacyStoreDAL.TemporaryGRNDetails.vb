' Loads one GRN by its serial number and rebuilds it as a list of TempGRNMainData, each holding
' its TempGRNDetailData rows. A single parameterised query joins the GRN detail rows with item,
' tax, master and purchase-order data. The rows are then grouped by item code, GRN serial and PO
' number. For every detail row a second query reads the matching PSTMEDSTOCK entry. The row's
' received and free quantities, converted to single units, are compared with that entry's quantity
' to set ITC_FLAG. One connection and one command serve both queries and are disposed in Finally;
' any exception is logged and Nothing is returned.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Reflection

Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' Returns one TempGRNMainData per distinct item/serial/PO combination, numbered from 1.
    ''' Returns an empty list when the GRN has no detail rows, and Nothing when any step throws.
    ''' </summary>
    Public Function GetTemporaryGRNDetailsBySlNo(ByVal GrcSLNO As String) As List(Of TempGRNMainData)
        Dim dbTransaction As OleDbTransaction
        Dim PharmStoreData As New AppSettings
        Dim cmdTemporaryGRNDtlsSelect As New OleDbCommand
        Dim connTemporaryGRNDtls As New OleDbConnection
        Dim dtGrnMaster As New DataTable
        Dim dtGrnDetl As New DataTable
        Dim dtGrnPstmedStock As New DataTable
        Dim StrQuery As String = ""
        Dim ListGRNMain As List(Of TempGRNMainData)
        Dim ListGRNDetl As List(Of TempGRNDetailData)
        ListGRNMain = New List(Of TempGRNMainData)
        ListGRNDetl = New List(Of TempGRNDetailData)

        Try
            ' AppSettings supplies both the connection string here and the error logging used in
            ' the Catch block.
            connTemporaryGRNDtls.ConnectionString = PharmStoreData.GetConnectionString()
            connTemporaryGRNDtls.Open()
            cmdTemporaryGRNDtlsSelect.Connection = connTemporaryGRNDtls
            ' The PORDMAST join is an outer join (+), so GRN rows without a purchase order are
            ' kept and get PO_NO 'DIRECT'. The aliases MRP_GRN and ORIGINALMRP_GRN give the GRN
            ' row's own MRP values names that cannot be confused with the MEDDESC columns of the
            ' same name.
            StrQuery = " SELECT  MEDDESC.ITN_MRP,NVL(PORDMAST.PO_NO,'DIRECT')PO_NO,MEDDESC.ITN_ORIGINALMRP,NVL(MEDDESC.ITN_CGSTPER,0) ITN_CGSTPER, NVL(MEDDESC.ITN_SGSTPER,0) ITN_SGSTPER, GRNDETL.*,GRNDETL.ITN_MRP MRP_GRN,GRNDETL.ITN_ORIGINALMRP ORIGINALMRP_GRN,"
            StrQuery += " MEDDESC.ITC_ALIAS, MEDDESC.ITC_DESC, TAX.TXC_DESC, MEDDESC.ITN_LPRATE, "
            ' decode turns the type codes N, P and B into display text; any other code yields
            ' null, which the reading code below turns into an empty string.
            StrQuery += "        decode(grndetl.ITC_MRPTYPE,'N','No','P','Pack','B','Box') MrpTypeText, "
            StrQuery += "             decode(grndetl.ITC_PURTYPE,'N','No','P','Pack','B','Box') PurchTypeText, "
            StrQuery += "                   decode(grndetl.ITC_FRETYPE,'N','No','P','Pack','B','Box') FreeTypeText, "
            StrQuery += "  TAX.TXN_MRPPER,TAX.TXN_PURPER,TAX.TXN_SALPER,TAX.TXC_FREEQTYTAX,NVL(GRC_OFFERITEM,'N')GRC_OFFERITEM,NVL(GRNMAST.GRC_IGSTBILL,'N')GRC_IGSTBILL"
            StrQuery += "       from GRNDETL, MEDDESC,TAX,PORDMAST,GRNMAST"
            StrQuery += "        where  GRNDETL.IT_CODE=MEDDESC.IT_CODE and GRNMAST.GRC_SLNO=GRNDETL.GRC_SLNO   AND GRNDETL.TX_CODE=TAX.TX_CODE AND GRNDETL.GRC_DOCNO=PORDMAST.POC_SLNO(+)  "
            StrQuery += "       AND GRNMAST.GRC_SLNO=? "
            cmdTemporaryGRNDtlsSelect.CommandText = StrQuery
            ' OleDb binds parameters by position, so this single value fills the lone ? on
            ' GRNMAST.GRC_SLNO; a null serial is sent as an empty string.
            cmdTemporaryGRNDtlsSelect.Parameters.AddWithValue("?", If(GrcSLNO, ""))
            Using recGrnMaster As OleDb.OleDbDataReader = cmdTemporaryGRNDtlsSelect.ExecuteReader()
                dtGrnDetl.Load(recGrnMaster)
            End Using

            ' With no detail rows both blocks are skipped and the empty list created above is
            ' returned.
            If dtGrnDetl.Rows.Count > 0 Then
                Dim dv As DataView = New DataView(dtGrnDetl)
                ' ToTable with distinct=True keeps one row per item/serial/PO combination. For
                ' example, two batches of the same item under the same PO give one group, which
                ' later carries two detail rows.
                Dim temptable As DataTable = dv.ToTable(True, "IT_CODE", "GRC_SLNO", "PO_NO")
                Dim rowsTemp = temptable.Select()

                ' The count check matters because CopyToDataTable throws on an empty row set.
                If rowsTemp.Count > 0 Then
                    Dim itemtemp As Integer = 0
                    For Each rowTemp As DataRow In rowsTemp.CopyToDataTable.Rows
                        Dim TempGrnMain As New TempGRNMainData

                        With TempGrnMain
                            ' itemtemp gives each group a 1-based sequence number in the order the
                            ' distinct rows come back.
                            itemtemp = itemtemp + 1

                            ' The first row of the group supplies the item-level fields; the group
                            ' was built from these same rows, so index 0 exists.
                            Dim drowexpand As DataRow = dtGrnDetl.Select("[GRC_SLNO]='" & GrcSLNO & "' and [IT_CODE]='" & rowTemp("IT_CODE") & "' and [PO_NO]='" & rowTemp("PO_NO") & "' ")(0)

                            .DocNo = CStr(If(IsDBNull(drowexpand("PO_NO")), "", drowexpand("PO_NO")))
                            .Slno = itemtemp
                            .DocSlno = CStr(If(IsDBNull(drowexpand("GRC_DOCNO")), "", drowexpand("GRC_DOCNO")))
                            .GRC_TYPE = CStr(If(IsDBNull(drowexpand("GRC_TYPE")), "", drowexpand("GRC_TYPE")))
                            ' A null date becomes an empty string; otherwise the date is formatted
                            ' as day/month/year.
                            .grd_docdt = If(Not IsDBNull(drowexpand("grd_docdt")), (New ClassDbFunctions).GetDateString(CDate(drowexpand("grd_docdt")), "dd/MM/yyyy"), "")
                            .ITC_DESC = CStr(If(IsDBNull(drowexpand("ITC_DESC")), "", drowexpand("ITC_DESC")))
                            .ITC_ALIAS = CStr(If(IsDBNull(drowexpand("ITC_ALIAS")), "", drowexpand("ITC_ALIAS")))
                            .it_code = CStr(If(IsDBNull(drowexpand("IT_CODE")), "", drowexpand("IT_CODE")))
                            .TXC_DESC = CStr(If(IsDBNull(drowexpand("TXC_DESC")), "", drowexpand("TXC_DESC")))
                            .TX_CODE = CStr(If(IsDBNull(drowexpand("TX_CODE")), "", drowexpand("TX_CODE")))
                            ' Every record built from the database starts with SAVED=1 and
                            ' REMOVED=0; the detail records get the same values below.
                            .SAVED = 1
                            .REMOVED = 0
                            .TXN_MRPPER = CDbl(If(IsDBNull(drowexpand("TXN_MRPPER")), 0, drowexpand("TXN_MRPPER")))
                            .TXN_PURPER = CDbl(If(IsDBNull(drowexpand("TXN_PURPER")), 0, drowexpand("TXN_PURPER")))
                            .MCC_BATCHRQD = CChar(If(IsDBNull(drowexpand("MCC_BATCHRQD")), "", drowexpand("MCC_BATCHRQD")))
                            .TXC_FREEQTYTAX = CChar(If(IsDBNull(drowexpand("TXC_FREEQTYTAX")), "", drowexpand("TXC_FREEQTYTAX")))
                            .ITC_MRPTYPE = CChar(If(IsDBNull(drowexpand("ITC_MRPTYPE")), "", drowexpand("ITC_MRPTYPE")))
                            .ITC_PURTYPE = CChar(If(IsDBNull(drowexpand("ITC_PURTYPE")), "", drowexpand("ITC_PURTYPE")))
                            .ITC_FRETYPE = CChar(If(IsDBNull(drowexpand("ITC_FRETYPE")), "", drowexpand("ITC_FRETYPE")))
                            .ITN_MRP = CDbl(If(IsDBNull(drowexpand("ITN_MRP")), 0, drowexpand("ITN_MRP")))
                            .ITN_LPRATE = CDbl(If(IsDBNull(drowexpand("ITN_LPRATE")), 0, drowexpand("ITN_LPRATE")))
                            .ITN_ORIGINALMRP = CDbl(If(IsDBNull(drowexpand("ITN_ORIGINALMRP")), 0, drowexpand("ITN_ORIGINALMRP")))
                            .TXN_SALPER = CDbl(If(IsDBNull(drowexpand("TXN_SALPER")), 0, drowexpand("TXN_SALPER")))

                            ' The query already replaces a null GRC_IGSTBILL with 'N', so the
                            ' value here is normally Y or N.
                            .IGSTBILL = CStr(If(IsDBNull(drowexpand("GRC_IGSTBILL")), 0, drowexpand("GRC_IGSTBILL")))
                            If .IGSTBILL = "Y" Then
                                .CGSTper = CStr(If(IsDBNull(drowexpand("ITN_CGSTPER")), 0, drowexpand("ITN_CGSTPER")))
                            Else
                                .CGSTper = CStr(If(IsDBNull(drowexpand("ITN_CGSTPER")), 0, drowexpand("ITN_CGSTPER")))
                            End If

                            .SGSTper = CStr(If(IsDBNull(drowexpand("ITN_SGSTPER")), 0, drowexpand("ITN_SGSTPER")))
                            ' The same filter is run again, this time keeping every row of the
                            ' group, so that each batch row becomes its own detail record.
                            Dim gdrowexpand As DataTable = dtGrnDetl.Select("[GRC_SLNO]='" & GrcSLNO & "' and [IT_CODE]='" & rowTemp("IT_CODE") & "' and [PO_NO]='" & rowTemp("PO_NO") & "' ").CopyToDataTable
                            If gdrowexpand.Rows.Count > 0 Then
                                For Each gridrow As DataRow In gdrowexpand.Rows
                                    Dim GrnDtlData As New TempGRNDetailData
                                    With GrnDtlData
                                        .itc_batchno = CStr(If(IsDBNull(gridrow("ITC_BATCHNO")), "", gridrow("ITC_BATCHNO")))
                                        .itd_expdate = If(Not IsDBNull(gridrow("ITD_EXPDATE")), (New ClassDbFunctions).GetDateString(CDate(gridrow("ITD_EXPDATE")), "dd/MM/yyyy"), "")
                                        .itc_purtype = CChar(If(IsDBNull(gridrow("ITC_PURTYPE")), "", gridrow("ITC_PURTYPE")))
                                        .ITC_SLNO = CStr(If(IsDBNull(gridrow("ITC_SLNO")), "", gridrow("ITC_SLNO")))
                                        .itc_purtypeText = CStr(If(IsDBNull(gridrow("PurchTypeText")), "", gridrow("PurchTypeText")))
                                        .grn_qty = CDbl(If(IsDBNull(gridrow("GRN_QTY")), 0, gridrow("GRN_QTY")))
                                        .itc_fretype = CChar(If(IsDBNull(gridrow("ITC_FRETYPE")), "", gridrow("ITC_FRETYPE")))
                                        .itc_fretypeText = CStr(If(IsDBNull(gridrow("FreeTypeText")), "", gridrow("FreeTypeText")))
                                        .grn_free = CDbl(If(IsDBNull(gridrow("GRN_FREE")), 0, gridrow("GRN_FREE")))
                                        .grn_rate = CDbl(If(IsDBNull(gridrow("GRN_RATE")), 0, gridrow("GRN_RATE")))
                                        .grn_taxamt = CDbl(If(IsDBNull(gridrow("GRN_TAXAMT")), 0, gridrow("GRN_TAXAMT")))
                                        .grn_disper = CDbl(If(IsDBNull(gridrow("GRN_DISPER")), 0, gridrow("GRN_DISPER")))
                                        .grn_disamt = CDbl(If(IsDBNull(gridrow("GRN_DISAMT")), 0, gridrow("GRN_DISAMT")))
                                        .itn_originalmrp = CDbl(If(IsDBNull(gridrow("ORIGINALMRP_GRN")), 0, gridrow("ORIGINALMRP_GRN")))
                                        .itc_mrptype = CChar(If(IsDBNull(gridrow("ITC_MRPTYPE")), "", gridrow("ITC_MRPTYPE")))
                                        .itc_mrptypeText = CStr(If(IsDBNull(gridrow("MrpTypeText")), "", gridrow("MrpTypeText")))
                                        ' BatchRequired falls back to "N" when MCC_BATCHRQD is
                                        ' null, where the header field above falls back to an
                                        ' empty value.
                                        .BatchRequired = CStr(If(IsDBNull(gridrow("MCC_BATCHRQD")), "N", gridrow("MCC_BATCHRQD")))
                                        .itn_mrp = CDbl(If(IsDBNull(gridrow("MRP_GRN")), 0, gridrow("MRP_GRN")))
                                        .grc_taxonmrp = CStr(If(IsDBNull(gridrow("GRC_TAXONMRP")), 0, gridrow("GRC_TAXONMRP")))
                                        .grc_mhcode = CStr(If(IsDBNull(gridrow("GRC_MHCODE")), "", gridrow("GRC_MHCODE")))
                                        ' Line value is rate times quantity, less the discount
                                        ' amount, plus the tax amount. For example, rate 10, qty
                                        ' 5, discount 2 and tax 3 give 50 - 2 + 3 = 51.
                                        .value = (.grn_rate * .grn_qty) - (.grn_disamt) + (.grn_taxamt)
                                        .GRC_OFFERITEM = CChar(If(IsDBNull(gridrow("GRC_OFFERITEM")), "", gridrow("GRC_OFFERITEM")))
                                        .SAVED = 1
                                        .REMOVED = 0
                                        ' These header totals are overwritten by each detail row,
                                        ' so the group ends up with the values of its last row.
                                        TempGrnMain.GRN_MRKFREE = CDbl(If(IsDBNull(gridrow("GRN_MRKFREE")), 0, gridrow("GRN_MRKFREE")))
                                        TempGrnMain.GRN_MRKQTY = CDbl(If(IsDBNull(gridrow("GRN_MRKQTY")), 0, gridrow("GRN_MRKQTY")))
                                        .CGSTratio = CStr(If(IsDBNull(gridrow("ITN_CGSTPER")), 0, gridrow("ITN_CGSTPER")))
                                        .SGSTratio = CStr(If(IsDBNull(gridrow("ITN_SGSTPER")), 0, gridrow("ITN_SGSTPER")))
                                        ' On an IGST bill the IGST percent and amount are stored
                                        ' in the CGST fields, while the SGST fields are still read
                                        ' from the SGST columns.
                                        If gridrow("GRC_IGSTBILL") = "Y" Then
                                            .CGSTper = CStr(If(IsDBNull(gridrow("GDN_IGSTPER")), 0, gridrow("GDN_IGSTPER")))
                                            .CGSTrate = CStr(If(IsDBNull(gridrow("GDN_IGSTAMT")), 0, gridrow("GDN_IGSTAMT")))
                                        Else
                                            .CGSTper = CStr(If(IsDBNull(gridrow("GDN_CGSTPER")), 0, gridrow("GDN_CGSTPER")))
                                            .CGSTrate = CStr(If(IsDBNull(gridrow("GDN_CGSTAMT")), 0, gridrow("GDN_CGSTAMT")))
                                        End If
                                        .SGSTper = CStr(If(IsDBNull(gridrow("GDN_SGSTPER")), 0, gridrow("GDN_SGSTPER")))
                                        .SGSTrate = CStr(If(IsDBNull(gridrow("GDN_SGSTAMT")), 0, gridrow("GDN_SGSTAMT")))

                                    End With
                                    ''''''''''''''''''STOCK CHECK''''''''''''''''''''''''''''''''''

                                    dtGrnPstmedStock = New DataTable
                                    ' A fresh table is created for each detail row. The stock row
                                    ' is matched on document number (the GRN serial), row serial,
                                    ' document type G, store code and item code.
                                    StrQuery = " SELECT PSTMEDSTOCK.ITD_EXPDATE, " & _
                                    "        PSTMEDSTOCK.IT_CODE, " & _
                                    "        PSTMEDSTOCK.ITC_BATCHNO, " & _
                                    "        PSTMEDSTOCK.ITN_MRP, " & _
                                    "        PSTMEDSTOCK.ITN_STRIP, " & _
                                    "        PSTMEDSTOCK.ITN_QTY, " & _
                                    "        PSTMEDSTOCK.SU_CODE, " & _
                                    "        PSTMEDSTOCK.ITC_DOCNO, " & _
                                    "        PSTMEDSTOCK.ITD_DOCDT, " & _
                                    "        PSTMEDSTOCK.ITC_DOCTYPE, " & _
                                    "        PSTMEDSTOCK.ITC_SLNO, " & _
                                    "        PSTMEDSTOCK.ITN_PRATE, " & _
                                    "        PSTMEDSTOCK.ITN_PACK, " & _
                                    "        PSTMEDSTOCK.TX_CODE, " & _
                                    "        PSTMEDSTOCK.ITC_PURTYPE, " & _
                                    "        PSTMEDSTOCK.ITC_MRPTYPE " & _
                                    "    FROM PSTMEDSTOCK " & _
                                    "   WHERE     (PSTMEDSTOCK.ITC_DOCNO = ?) "

                                    StrQuery = StrQuery + "  and PSTMEDSTOCK.ITC_SLNO=?"
                                    StrQuery = StrQuery + "         AND (PSTMEDSTOCK.ITC_DOCTYPE = " & "'" & "G" & "') " & _
                                                           "    and    ( PSTMEDSTOCK.ST_CODE = ? )   "
                                    StrQuery = StrQuery + " and  PSTMEDSTOCK.IT_CODE = ? "

                                    StrQuery = StrQuery + "ORDER BY PSTMEDSTOCK.IT_CODE ASC, PSTMEDSTOCK.ITD_EXPDATE ASC "
                                    cmdTemporaryGRNDtlsSelect.CommandText = StrQuery
                                    ' The command is reused from the first query, so its old
                                    ' parameter must be cleared. The four values must be added in
                                    ' the order of the ? marks: document number, row serial, store
                                    ' code, item code.
                                    cmdTemporaryGRNDtlsSelect.Parameters.Clear()
                                    cmdTemporaryGRNDtlsSelect.Parameters.AddWithValue("?", If(GrcSLNO, ""))
                                    cmdTemporaryGRNDtlsSelect.Parameters.AddWithValue("?", gridrow("ITC_SLNO").ToString())
                                    cmdTemporaryGRNDtlsSelect.Parameters.AddWithValue("?", gridrow("ST_CODE").ToString())
                                    cmdTemporaryGRNDtlsSelect.Parameters.AddWithValue("?", gridrow("IT_CODE").ToString())
                                    Using recGrnMaster As OleDb.OleDbDataReader = cmdTemporaryGRNDtlsSelect.ExecuteReader()
                                        dtGrnPstmedStock.Load(recGrnMaster)
                                    End Using

                                    ' This in-memory filter repeats the item and serial conditions
                                    ' already applied by the query, so it normally returns every
                                    ' fetched row.
                                    Dim drowPSTMEDSTOCK As DataRow() = dtGrnPstmedStock.Select("" & "[IT_CODE]=" & "'" & gridrow("IT_CODE") & "'" & " and [ITC_SLNO]='" & gridrow("ITC_SLNO") & "'")

                                    Dim stockqty As Double = 0
                                    ''''''''Stock Check''''''''''''''''''''''
                                    If IsNothing(drowPSTMEDSTOCK) Or (drowPSTMEDSTOCK.Count = 0) Then
                                        GrnDtlData.ITC_FLAG = "N"
                                    Else
                                        ' The received quantity is converted to single units by
                                        ' purchase type. Type N counts as is, B is multiplied by
                                        ' ITN_STRIP and ITN_PACK, and any other code (such as P)
                                        ' is multiplied by ITN_STRIP only. The factors come from
                                        ' the GRN detail row, not from the stock row.
                                        Select Case gridrow("ITC_PURTYPE")
                                            Case "N"
                                                stockqty = GrnDtlData.grn_qty
                                            Case "B"
                                                stockqty = (GrnDtlData.grn_qty * gridrow("ITN_STRIP") * gridrow("ITN_PACK"))
                                            Case Else
                                                stockqty = (GrnDtlData.grn_qty * gridrow("ITN_STRIP"))
                                        End Select
                                        ' Free quantity is added with the same conversion by free
                                        ' type. For example, 2 boxes with strip 10 and pack 5 give
                                        ' 100; adding 1 free pack gives 100 + 10 = 110.
                                        If GrnDtlData.grn_free > 0 Then
                                            Select Case gridrow("ITC_FRETYPE")
                                                Case "N"
                                                    stockqty = stockqty + GrnDtlData.grn_free
                                                Case "B"
                                                    stockqty = stockqty + (GrnDtlData.grn_free * gridrow("ITN_STRIP") * gridrow("ITN_PACK"))
                                                Case Else
                                                    stockqty = stockqty + (GrnDtlData.grn_free * gridrow("ITN_STRIP"))
                                            End Select
                                        End If

                                        ' Only the first stock row is compared. The flag is "Y"
                                        ' only when the converted total exactly equals its
                                        ' ITN_QTY, so any difference, including rounding in a
                                        ' Double, gives "N".
                                        If stockqty <> drowPSTMEDSTOCK(0)("ITN_QTY") Then
                                            GrnDtlData.ITC_FLAG = "N"

                                        Else
                                            GrnDtlData.ITC_FLAG = "Y"
                                        End If
                                    End If

                                    ' Inside With TempGrnMain, so the detail record is added to
                                    ' the current group's own ListGrnDetl.
                                    .ListGrnDetl.Add(GrnDtlData)

                                Next

                            End If
                        End With

                        ' The group is added after all of its detail rows have been processed and
                        ' flagged.
                        ListGRNMain.Add(TempGrnMain)

                    Next

                End If
            End If


            ' Returned from inside Try, so the Finally block still disposes the command and
            ' connection.
            Return ListGRNMain
        Catch ex As Exception
            If dbTransaction IsNot Nothing Then dbTransaction.Rollback()
            ' The log entry records the declaring class, the method name, the exception message
            ' and the raw URL of the current web request.
            PharmStoreData.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing rather than an empty list lets callers tell a failure apart from a
            ' GRN without rows.
            Return Nothing
        Finally
            ' Runs on both the success and the failure path. Both data readers are already closed
            ' by their Using blocks, so only the command and connection remain to be released.
            cmdTemporaryGRNDtlsSelect.Dispose()
            connTemporaryGRNDtls.Dispose()
        End Try

    End Function

End Class
