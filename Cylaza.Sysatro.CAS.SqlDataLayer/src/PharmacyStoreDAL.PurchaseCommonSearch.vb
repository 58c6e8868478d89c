' Reads purchase-side data for a pharmacy store from an Oracle database and returns it as
' DataTables or a single value. Purchase and goods-received lines, quotation lines, active
' outlets, the hospital billing flag and reorder candidates are each read by one method. Every
' method builds its SQL text by string concatenation, opens the class's shared connection, binds
' it to the shared OLE DB command and runs the query. The Finally block disposes both the command
' and the connection whatever the outcome. On an exception the method logs the class name, method
' name, message and current request URL through _appSetting, then returns Nothing instead of
' throwing.
Imports System.Data.SqlClient
Imports Cylaza.Janus.Utility.DAL.SqlDataLayer
Imports System.IO
Imports System.Linq
Imports Cylaza.Sysatro.CAS.SqlDataLayer.GlobalEnum
Imports Cylaza.Sysatro.CAS.Core
Imports System.web
Imports Cylaza.Sysatro.CAS.SqlDataLayer.Structures

Partial Public Class PharmacyStoreDAL


    ''' <summary>
    ''' Returns the detail lines of one purchase document chosen by type: "PO"/"PendPO" (purchase
    ''' plus received lines), "TmpGRN" (purchase lines by document number), "GRN" (purchase lines by
    ''' purchase serial number, narrowed by pdctype) or "Quotation". Only the first three require a
    ''' non-empty slno. If no branch matches, the command text stays empty, execution throws, and
    ''' the Catch returns Nothing.
    ''' </summary>
    Public Function GetPurchaseDetailsforCommonSearch(Optional ByVal slno As String = "", Optional ByVal type As String = "", Optional ByVal pdctype As String = "", Optional ByVal itcode As String = "", Optional ByVal pdcdocno As String = "", Optional ByVal pdcdoctype As String = "") As System.Data.DataTable
        Dim strSQLQuery As String = ""
        Dim DtDetl As New DataTable
        Try

            ' The connection string is set and the connection opened on each call, because the
            ' Finally at the end of every method disposes the shared connection and command.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon


            strSQLQuery = ""

            ' Type "PO" and "PendPO" run the same query, so a caller sees no difference between
            ' them here.
            If (type = "PO" Or type = "PendPO") And slno <> "" Then
                ' Rows from PURDETL are labelled 'GRN' and rows from GRNDETL are labelled 'TGRN'.
                ' The TYPE column is how a caller tells the two halves of the UNION ALL apart.
                strSQLQuery = " SELECT 'GRN' TYPE, "
                strSQLQuery = strSQLQuery & "MEDDESC.ITC_DESC, "
                strSQLQuery = strSQLQuery & "       PURDETL.ITC_BATCHNO, "
                strSQLQuery = strSQLQuery & "       to_char(PURDETL.ITD_EXPDATE,'dd/MM/yyyy')ITD_EXPDATE, "
                strSQLQuery = strSQLQuery & "       PURDETL.ITC_PURTYPE, "
                strSQLQuery = strSQLQuery & "       PURDETL.PDN_QTY, "
                strSQLQuery = strSQLQuery & "       PURDETL.ITC_FRETYPE, "
                strSQLQuery = strSQLQuery & "       PURDETL.PDN_FREE, "
                ' PDN_RATE is output from pdn_stval, with 0 when null, so the displayed rate is
                ' the stock value and not the stored rate column.
                strSQLQuery = strSQLQuery & "       NVL(PURDETL.pdn_stval,0)PDN_RATE, "
                strSQLQuery = strSQLQuery & "       PURDETL.PDN_TAXAMT, "
                strSQLQuery = strSQLQuery & "       PURDETL.ITC_MRPTYPE, "
                strSQLQuery = strSQLQuery & "       PURDETL.ITN_MRP, "
                strSQLQuery = strSQLQuery & "       PURDETL.TX_CODE, "
                strSQLQuery = strSQLQuery & "       PURDETL.PU_NO, "
                strSQLQuery = strSQLQuery & "       PURDETL.ITN_STRIP, "
                strSQLQuery = strSQLQuery & "       PURDETL.IT_CODE, "
                strSQLQuery = strSQLQuery & "       PURDETL.ITN_PACK, "
                strSQLQuery = strSQLQuery & "       PURDETL.PDC_DOCNO, "
                strSQLQuery = strSQLQuery & "       PURDETL.PDD_DOCDT, "
                strSQLQuery = strSQLQuery & "       PURDETL.PDN_TAXPER, "
                strSQLQuery = strSQLQuery & "       PURDETL.PDC_CANCEL, "
                strSQLQuery = strSQLQuery & "       PURDETL.PUD_DATE, "
                strSQLQuery = strSQLQuery & "       PURDETL.PDC_TYPE, "
                strSQLQuery = strSQLQuery & "       PURDETL.PUC_SLNO, "
                strSQLQuery = strSQLQuery & "       PURDETL.ITC_SLNO, "
                strSQLQuery = strSQLQuery & "       PURDETL.ITC_FLAG, "
                strSQLQuery = strSQLQuery & "       PURDETL.ITC_TMP, "
                strSQLQuery = strSQLQuery & "       PURDETL.MCC_BATCHRQD, "
                strSQLQuery = strSQLQuery & "       PURDETL.SU_CODE, "
                strSQLQuery = strSQLQuery & "       purdetl.pdc_doctype, "
                strSQLQuery = strSQLQuery & "       purdetl.pdc_docslno, "
                strSQLQuery = strSQLQuery & "       purdetl.pdn_stval, "
                ' grnqty and grnfree are constant 0 columns, so every row carries those fields
                ' even though neither table supplies them.
                strSQLQuery = strSQLQuery & "       0 grnqty, "
                strSQLQuery = strSQLQuery & "       0 grnfree, "
                strSQLQuery = strSQLQuery & "       purdetl.pdn_order, "
                strSQLQuery = strSQLQuery & "       PURDETL.pdn_disamt, "
                strSQLQuery = strSQLQuery & "       PURDETL.ITN_ORIGINALMRP, "
                strSQLQuery = strSQLQuery & "       PURDETL.PDN_BARCODE, "
                ' The value uses the table's own PDN_RATE column, not the pdn_stval alias above,
                ' because Oracle cannot reference a select-list alias in the same list. Example:
                ' qty 10, rate 5, tax 3, discount 1 gives 10*5 + (3-1) = 52.
                strSQLQuery = strSQLQuery & "       (PURDETL.PDN_QTY*PURDETL.PDN_RATE+(PURDETL.PDN_TAXAMT-PURDETL.pdn_disamt))value "
                strSQLQuery = strSQLQuery & "  FROM PURDETL,MEDDESC "
                ' Doubling each single quote keeps a value such as O'Neil inside the SQL literal
                ' as O''Neil. The same escaping is applied to every value concatenated in this
                ' file.
                strSQLQuery = strSQLQuery & " WHERE (PURDETL.PDC_DOCNO = '" & Replace(slno.Trim, "'", "''") & "') "
                strSQLQuery = strSQLQuery & " AND PURDETL.IT_CODE = MEDDESC.IT_CODE "
                ' UNION ALL keeps duplicates and names result columns after the first SELECT. So
                ' TGRN rows show GRN_QTY under PDN_QTY, GR_NO under PU_NO and value_Grn under
                ' VALUE.
                strSQLQuery = strSQLQuery & "UNION ALL "
                strSQLQuery = strSQLQuery & "SELECT 'TGRN' TYPE, "
                strSQLQuery = strSQLQuery & "MEDDESC.ITC_DESC, "
                strSQLQuery = strSQLQuery & "       GRNDETL.ITC_BATCHNO, "
                strSQLQuery = strSQLQuery & "       to_char(GRNDETL.ITD_EXPDATE,'dd/MM/yyyy')ITD_EXPDATE, "
                strSQLQuery = strSQLQuery & "       GRNDETL.ITC_PURTYPE, "
                strSQLQuery = strSQLQuery & "       GRNDETL.GRN_QTY, "
                strSQLQuery = strSQLQuery & "       GRNDETL.ITC_FRETYPE, "
                strSQLQuery = strSQLQuery & "       GRNDETL.GRN_FREE, "
                strSQLQuery = strSQLQuery & "       GRNDETL.GRN_RATE, "
                strSQLQuery = strSQLQuery & "       GRNDETL.GRN_TAXAMT, "
                strSQLQuery = strSQLQuery & "       GRNDETL.ITC_MRPTYPE, "
                strSQLQuery = strSQLQuery & "       GRNDETL.ITN_MRP, "
                strSQLQuery = strSQLQuery & "       GRNDETL.TX_CODE, "
                strSQLQuery = strSQLQuery & "       GRNMAST.GR_NO, "
                strSQLQuery = strSQLQuery & "       GRNDETL.ITN_STRIP, "
                strSQLQuery = strSQLQuery & "       GRNDETL.IT_CODE, "
                strSQLQuery = strSQLQuery & "       GRNDETL.ITN_PACK, "
                strSQLQuery = strSQLQuery & "       GRNDETL.GRC_DOCNO, "
                strSQLQuery = strSQLQuery & "       GRNDETL.GRD_DOCDT, "
                strSQLQuery = strSQLQuery & "       GRNDETL.GRN_TAXPER, "
                strSQLQuery = strSQLQuery & "       GRNDETL.GRC_CANCEL, "
                strSQLQuery = strSQLQuery & "       GRNDETL.GRD_DATE, "
                strSQLQuery = strSQLQuery & "       GRNDETL.GRC_TYPE, "
                strSQLQuery = strSQLQuery & "       GRNDETL.GRC_SLNO, "
                strSQLQuery = strSQLQuery & "       GRNDETL.ITC_SLNO, "
                strSQLQuery = strSQLQuery & "       GRNDETL.ITC_FLAG, "
                strSQLQuery = strSQLQuery & "       GRNDETL.ITC_TMP, "
                strSQLQuery = strSQLQuery & "       GRNDETL.MCC_BATCHRQD, "
                strSQLQuery = strSQLQuery & "       GRNDETL.su_Code, "
                strSQLQuery = strSQLQuery & "       GRNDETL.GRC_DOCTYPE, "
                ' The placeholders ' ' and 0 for pdc_docslno, pdn_stval, grnqty, grnfree and
                ' pdn_order keep this SELECT's column count and order aligned with the first one,
                ' which UNION ALL requires.
                strSQLQuery = strSQLQuery & "       ' ' pdc_docslno, "
                strSQLQuery = strSQLQuery & "       0 pdn_stval, "
                strSQLQuery = strSQLQuery & "       0 grnqty, "
                strSQLQuery = strSQLQuery & "       0 grnfree, "
                strSQLQuery = strSQLQuery & "       0 pdn_order, "
                strSQLQuery = strSQLQuery & "       GRNDETL.grn_disamt, "
                strSQLQuery = strSQLQuery & "       GRNDETL.ITN_ORIGINALMRP, "
                strSQLQuery = strSQLQuery & "       GRNDETL.PDN_BARCODE, "
                strSQLQuery = strSQLQuery & "          (GRNDETL.GRN_QTY*GRNDETL.GRN_RATE+(GRNDETL.GRN_TAXAMT-GRNDETL.grn_disamt))value_Grn "
                strSQLQuery = strSQLQuery & "  FROM GRNDETL, GRNMAST, MEDDESC "
                ' Each goods-received detail line is joined to its master by GRC_SLNO so that
                ' GRNMAST.GR_NO can be output, and it is matched to the document through
                ' GRC_DOCNO.
                strSQLQuery = strSQLQuery & " WHERE     GRNMAST.GRC_SLNO = GRNDETL.GRC_SLNO "
                strSQLQuery = strSQLQuery & "       AND GRNDETL.IT_CODE = MEDDESC.IT_CODE "
                strSQLQuery = strSQLQuery & "       AND (GRNDETL.GRC_DOCNO = '" & Replace(slno.Trim, "'", "''") & "') "
                ' The ORDER BY uses the first SELECT's column names and applies to the whole
                ' union, so PURDETL and GRNDETL rows for the same document type and date
                ' interleave.
                strSQLQuery = strSQLQuery & "ORDER BY PDC_TYPE ASC, "
                strSQLQuery = strSQLQuery & "         PDD_DOCDT ASC, "
                strSQLQuery = strSQLQuery & "         PDC_DOCNO ASC, "
                strSQLQuery = strSQLQuery & "         IT_CODE ASC "

            ElseIf type = "TmpGRN" And slno <> "" Then
                ' The column list and value expression match the PURDETL half of the "PO" query,
                ' but received lines are not included.
                strSQLQuery = " SELECT 'GRN' TYPE, "
                strSQLQuery = strSQLQuery & "         MEDDESC.ITC_DESC, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITC_BATCHNO, "
                strSQLQuery = strSQLQuery & "         to_char(PURDETL.ITD_EXPDATE,'dd/MM/yyyy')ITD_EXPDATE, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITC_PURTYPE, "
                strSQLQuery = strSQLQuery & "         PURDETL.PDN_QTY, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITC_FRETYPE, "
                strSQLQuery = strSQLQuery & "         PURDETL.PDN_FREE, "
                strSQLQuery = strSQLQuery & "       NVL(PURDETL.pdn_stval,0)PDN_RATE, "
                strSQLQuery = strSQLQuery & "         PURDETL.PDN_TAXAMT, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITC_MRPTYPE, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITN_MRP, "
                strSQLQuery = strSQLQuery & "         PURDETL.TX_CODE, "
                strSQLQuery = strSQLQuery & "         PURDETL.PU_NO, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITN_STRIP, "
                strSQLQuery = strSQLQuery & "         PURDETL.IT_CODE, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITN_PACK, "
                strSQLQuery = strSQLQuery & "         PURDETL.PDC_DOCNO, "
                strSQLQuery = strSQLQuery & "         PURDETL.PDD_DOCDT, "
                strSQLQuery = strSQLQuery & "         PURDETL.PDN_TAXPER, "
                strSQLQuery = strSQLQuery & "         PURDETL.PDC_CANCEL, "
                strSQLQuery = strSQLQuery & "         PURDETL.PUD_DATE, "
                strSQLQuery = strSQLQuery & "         PURDETL.PDC_TYPE, "
                strSQLQuery = strSQLQuery & "         PURDETL.PUC_SLNO, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITC_SLNO, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITC_FLAG, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITC_TMP, "
                strSQLQuery = strSQLQuery & "         PURDETL.MCC_BATCHRQD, "
                strSQLQuery = strSQLQuery & "         PURDETL.SU_CODE, "
                strSQLQuery = strSQLQuery & "         purdetl.pdc_doctype, "
                strSQLQuery = strSQLQuery & "         purdetl.pdc_docslno, "
                strSQLQuery = strSQLQuery & "         purdetl.pdn_stval, "
                strSQLQuery = strSQLQuery & "         0 grnqty, "
                strSQLQuery = strSQLQuery & "         0 grnfree, "
                strSQLQuery = strSQLQuery & "         purdetl.pdn_order, "
                strSQLQuery = strSQLQuery & "         PURDETL.pdn_disamt, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITN_ORIGINALMRP, "
                strSQLQuery = strSQLQuery & "         PURDETL.PDN_BARCODE, "
                strSQLQuery = strSQLQuery & "         (PURDETL.PDN_QTY * PURDETL.PDN_RATE "
                strSQLQuery = strSQLQuery & "          + (PURDETL.PDN_TAXAMT - PURDETL.pdn_disamt)) "
                strSQLQuery = strSQLQuery & "            VALUE "
                strSQLQuery = strSQLQuery & "    FROM PURDETL, MEDDESC "
                strSQLQuery = strSQLQuery & "   WHERE (PURDETL.PDC_DOCNO = '" & Replace(slno.Trim, "'", "''") & "') "
                strSQLQuery = strSQLQuery & "         AND PURDETL.IT_CODE = MEDDESC.IT_CODE "
                strSQLQuery = strSQLQuery & "ORDER BY PDC_TYPE ASC, "
                strSQLQuery = strSQLQuery & "         PDD_DOCDT ASC, "
                strSQLQuery = strSQLQuery & "         PDC_DOCNO ASC, "
                strSQLQuery = strSQLQuery & "         IT_CODE ASC "

            ElseIf type = "GRN" And slno <> "" Then
                ' Unlike the other branches, this one filters on PUC_SLNO, the purchase serial
                ' number, rather than the document number. It also puts ITC_BATCHNO first and has
                ' no TYPE column.
                strSQLQuery = " SELECT PURDETL.ITC_BATCHNO, "
                strSQLQuery = strSQLQuery & "  MEDDESC.ITC_DESC, "
                strSQLQuery = strSQLQuery & "         to_char(PURDETL.ITD_EXPDATE,'dd/MM/yyyy')ITD_EXPDATE, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITC_PURTYPE, "
                strSQLQuery = strSQLQuery & "         PURDETL.PDN_QTY, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITC_FRETYPE, "
                strSQLQuery = strSQLQuery & "         PURDETL.PDN_FREE, "
                strSQLQuery = strSQLQuery & "       NVL(PURDETL.pdn_stval,0)PDN_RATE, "
                strSQLQuery = strSQLQuery & "         PURDETL.PDN_TAXAMT, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITC_MRPTYPE, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITN_MRP, "
                strSQLQuery = strSQLQuery & "         PURDETL.TX_CODE, "
                strSQLQuery = strSQLQuery & "         PURDETL.PU_NO, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITN_STRIP, "
                strSQLQuery = strSQLQuery & "         PURDETL.IT_CODE, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITN_PACK, "
                strSQLQuery = strSQLQuery & "         PURDETL.PDC_DOCNO, "
                strSQLQuery = strSQLQuery & "         PURDETL.PDD_DOCDT, "
                strSQLQuery = strSQLQuery & "         PURDETL.PDN_TAXPER, "
                strSQLQuery = strSQLQuery & "         PURDETL.PDC_CANCEL, "
                strSQLQuery = strSQLQuery & "         PURDETL.PUD_DATE, "
                strSQLQuery = strSQLQuery & "         PURDETL.PDC_TYPE, "
                strSQLQuery = strSQLQuery & "         PURDETL.PUC_SLNO, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITC_SLNO, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITC_FLAG, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITC_TMP, "
                strSQLQuery = strSQLQuery & "         PURDETL.MCC_BATCHRQD, "
                strSQLQuery = strSQLQuery & "         PURDETL.SU_CODE, "
                strSQLQuery = strSQLQuery & "         purdetl.pdc_doctype, "
                strSQLQuery = strSQLQuery & "         purdetl.pdc_docslno, "
                strSQLQuery = strSQLQuery & "         purdetl.pdn_stval, "
                strSQLQuery = strSQLQuery & "         0 grnqty, "
                strSQLQuery = strSQLQuery & "         0 grnfree, "
                strSQLQuery = strSQLQuery & "         purdetl.pdn_order, "
                strSQLQuery = strSQLQuery & "         PURDETL.pdn_disamt, "
                strSQLQuery = strSQLQuery & "         PURDETL.ITN_ORIGINALMRP, "
                strSQLQuery = strSQLQuery & "         PURDETL.PDN_BARCODE, "
                strSQLQuery = strSQLQuery & "         (PURDETL.PDN_QTY * PURDETL.PDN_RATE+ (PURDETL.PDN_TAXAMT - PURDETL.pdn_disamt))VALUE "
                strSQLQuery = strSQLQuery & "    FROM PURDETL,MEDDESC "
                strSQLQuery = strSQLQuery & "   WHERE (PURDETL.PUC_SLNO = '" & Replace(slno.Trim, "'", "''") & "') "
                strSQLQuery = strSQLQuery & "   AND PURDETL.IT_CODE = MEDDESC.IT_CODE "

                If Not IsDBNull(itcode) Then
                    ' pdctype picks the source-type filter. "Direct" gives PDC_TYPE 'D' with the
                    ' item code only. "PO" gives 'P' with the item and document number. Any other
                    ' value, including the default empty string, gives 'G' and also requires
                    ' pdcdoctype. Example: pdctype "PO", itcode "A1", pdcdocno "P9" appends AND
                    ' PURDETL.PDC_TYPE ='P' AND PURDETL.IT_CODE='A1' AND PURDETL.PDC_DOCNO='P9'.
                    If pdctype = "Direct" Then
                        strSQLQuery = strSQLQuery & "   AND PURDETL.PDC_TYPE ='D' AND PURDETL.IT_CODE='" & Replace(itcode.Trim, "'", "''") & "'"
                    ElseIf pdctype = "PO" Then
                        strSQLQuery = strSQLQuery & "   AND PURDETL.PDC_TYPE ='P' AND PURDETL.IT_CODE='" & Replace(itcode.Trim, "'", "''") & "' AND PURDETL.PDC_DOCNO='" & Replace(pdcdocno.Trim, "'", "''") & "'"
                    Else
                        strSQLQuery = strSQLQuery & "   AND PURDETL.PDC_TYPE ='G' AND PURDETL.IT_CODE='" & Replace(itcode.Trim, "'", "''") & "' AND PURDETL.PDC_DOCNO='" & Replace(pdcdocno.Trim, "'", "''") & "' AND purdetl.pdc_doctype='" & Replace(pdcdoctype.Trim, "'", "''") & "' "
                    End If

                Else
                    strSQLQuery = strSQLQuery & "   AND PURDETL.PDC_TYPE ='aaa'"
                End If
                ' Column names are qualified with PURDETL here because this branch has no union,
                ' and the ordering matches the other purchase branches.
                strSQLQuery = strSQLQuery & "ORDER BY PURDETL.PDC_TYPE ASC, "
                strSQLQuery = strSQLQuery & "         PURDETL.PDD_DOCDT ASC, "
                strSQLQuery = strSQLQuery & "         PURDETL.PDC_DOCNO ASC, "
                strSQLQuery = strSQLQuery & "         PURDETL.IT_CODE ASC "
            ElseIf type = "Quotation" Then
                ' IT_CODE is output twice, the second time as PreItCode, so a caller can keep the
                ' item code the line was loaded with next to one that may be edited.
                strSQLQuery = " SELECT QUOTATIONDETL.IT_CODE,QUOTATIONDETL.IT_CODE PreItCode, "
                strSQLQuery = strSQLQuery & "         MEDDESC.ITC_DESC, "
                strSQLQuery = strSQLQuery & "         QUOTATIONDETL.QUN_QTY, "
                strSQLQuery = strSQLQuery & "         QUOTATIONDETL.QUN_FREEQTY, "
                strSQLQuery = strSQLQuery & "         QUOTATIONDETL.QUN_RATE, "
                strSQLQuery = strSQLQuery & "         QUOTATIONDETL.TX_CODE, "
                ' Each tax field comes from its own scalar subquery on TX_CODE. If no tax row
                ' matches, the subquery yields null, because the NVL inside the later ones only
                ' applies when a row exists.
                strSQLQuery = strSQLQuery & "         (SELECT TAX.TXC_ALIAS "
                strSQLQuery = strSQLQuery & "            FROM tax "
                strSQLQuery = strSQLQuery & "           WHERE TAX.TX_CODE = QUOTATIONDETL.TX_CODE) "
                strSQLQuery = strSQLQuery & "            TXC_ALIAS, "
                strSQLQuery = strSQLQuery & "         (SELECT TAX.TXC_DESC "
                strSQLQuery = strSQLQuery & "            FROM tax "
                strSQLQuery = strSQLQuery & "           WHERE TAX.TX_CODE = QUOTATIONDETL.TX_CODE) "
                strSQLQuery = strSQLQuery & "            TXC_DESC, "
                strSQLQuery = strSQLQuery & "         QUOTATIONDETL.QUN_DISPER, "
                strSQLQuery = strSQLQuery & "         QUOTATIONDETL.QUC_SLNO, "
                strSQLQuery = strSQLQuery & "         QUOTATIONDETL.QUD_DATE, "
                strSQLQuery = strSQLQuery & "         QUOTATIONDETL.QU_NO, "
                strSQLQuery = strSQLQuery & "         QUOTATIONDETL.QUC_CANCEL, "
                ' The manufacturer and category descriptions are looked up through the item
                ' master's MF_CODE and MC_CODE, not through the quotation line.
                strSQLQuery = strSQLQuery & "         (SELECT MEDMANUF.MFC_DESC "
                strSQLQuery = strSQLQuery & "            FROM MEDMANUF "
                strSQLQuery = strSQLQuery & "           WHERE MEDMANUF.MF_CODE = MEDDESC.MF_CODE) "
                strSQLQuery = strSQLQuery & "            MFC_DESC, "
                strSQLQuery = strSQLQuery & "         (SELECT MEDCATEGORY.MCC_ALIAS "
                strSQLQuery = strSQLQuery & "            FROM MEDCATEGORY "
                strSQLQuery = strSQLQuery & "           WHERE MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE) "
                strSQLQuery = strSQLQuery & "            MCC_ALIAS, "
                strSQLQuery = strSQLQuery & "         MEDDESC.MC_CODE, "
                strSQLQuery = strSQLQuery & "         MEDDESC.MF_CODE, "
                strSQLQuery = strSQLQuery & "         QUOTATIONDETL.QUC_MHCODE, "
                ' NVL turns missing MRP, tax amount and tax-on-MRP values into 0 so numeric
                ' columns in the result never carry null for these fields.
                strSQLQuery = strSQLQuery & "         QUOTATIONDETL.QUN_DISAMT,nvl(QUN_MRP,0) QUN_MRP,nvl(QUN_TAXAMT,0) QUN_TAXAMT,nvl(QUC_TAXONMRP,0) QUC_TAXONMRP, "
                strSQLQuery = strSQLQuery & "        (SELECT NVL (TXN_PURPER, 0)  "
                strSQLQuery = strSQLQuery & "          FROM tax "
                strSQLQuery = strSQLQuery & "         WHERE TAX.TX_CODE = QUOTATIONDETL.TX_CODE) TXN_PURPER, "
                strSQLQuery = strSQLQuery & "          (SELECT NVL (TXN_MRPPER, 0)  "
                strSQLQuery = strSQLQuery & "          FROM tax "
                strSQLQuery = strSQLQuery & "         WHERE TAX.TX_CODE = QUOTATIONDETL.TX_CODE) TXN_MRPPER, "
                strSQLQuery = strSQLQuery & "          ( SELECT NVL (TXC_FREEQTYTAX, 'N')  "
                strSQLQuery = strSQLQuery & "          FROM tax "
                strSQLQuery = strSQLQuery & "         WHERE TAX.TX_CODE = QUOTATIONDETL.TX_CODE) TXC_FREEQTYTAX, "
                ' SAVED 1 and REMOVED 0 are constants on every row, marking each line as already
                ' stored and not deleted.
                strSQLQuery = strSQLQuery & "         1 SAVED, "
                strSQLQuery = strSQLQuery & "         0 REMOVED, "
                ' The discount amount is output a second time as DiscAmount, defaulting to 0. The
                ' free and quantity types are also renamed to FreeType and QtyType.
                strSQLQuery = strSQLQuery & "         nvl(QUN_DISAMT,0) DiscAmount,quotationdetl.QUC_FRETYPE FreeType,quotationdetl.QUC_PURTYPE QtyType "
                strSQLQuery = strSQLQuery & "    FROM QUOTATIONDETL, MEDDESC "
                strSQLQuery = strSQLQuery & "   WHERE (QUOTATIONDETL.QUC_SLNO = '" & Replace(slno.Trim, "'", "''") & "') "
                strSQLQuery = strSQLQuery & "         AND QUOTATIONDETL.IT_CODE = MEDDESC.IT_CODE "
                strSQLQuery = strSQLQuery & "ORDER BY QUOTATIONDETL.QUC_SLNO ASC "
            End If

            _OleDbCommand.CommandText = strSQLQuery
            ' Load builds the DataTable's columns from the reader's schema. The Using block closes
            ' the reader before the table is returned.
            Using reader As System.Data.OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                DtDetl.Load(reader)
            End Using
            Return DtDetl
        Catch expSQL As System.Exception
            ' HttpContext.Current supplies the request URL for the log entry. The method then
            ' returns Nothing, so callers must check for Nothing rather than for an empty table.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & expSQL.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, expSQL, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the first column of the first row of the hospital table, with a null hoc_bill read
    ''' as 'N'.
    ''' </summary>
    Public Function ConfirmHOCbill() As Object
        Dim strSQLQuery As String = ""

        Dim DtDetl As New DataTable
        Dim hocbill As Object
        ' The initial New Object is replaced by the ExecuteScalar result. If the hospital table
        ' has no rows, ExecuteScalar returns Nothing and so does this method.
        hocbill = New Object()
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strSQLQuery = "select nvl(hoc_bill, 'N') hoc_bill from hospital"

            _OleDbCommand.CommandText = strSQLQuery

            hocbill = _OleDbCommand.ExecuteScalar()
            Return (hocbill)


        Catch expSQL As System.Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & expSQL.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, expSQL, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every outlet whose OUC_STATUS is 'Y', sorted by description, with optional extra SQL
    ''' conditions supplied by the caller.
    ''' </summary>
    Public Function GetOutletInfo(Optional ByVal _filter As String = "") As System.Data.DataTable
        Dim strFilter As String = ""
        Dim DtOutlet As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strFilter = " SELECT OUTLET.OUC_DESC, "
            strFilter += "OUTLET.OU_CODE, "
            strFilter += "OUTLET.OUC_ALIAS, "
            strFilter += "OUTLET.OUC_STATUS, "
            strFilter += "OUTLET.OUC_STOCK "
            strFilter += "FROM OUTLET "
            strFilter += "WHERE OUTLET.OUC_STATUS = 'Y' "
            ' _filter is appended verbatim after the status condition, so it must start with a
            ' connector. Example: " AND OUTLET.OU_CODE='X'" yields WHERE OUTLET.OUC_STATUS = 'Y'
            ' AND OUTLET.OU_CODE='X' ORDER BY outlet.ouc_Desc. Blank or whitespace-only input adds
            ' nothing.
            If Len(Trim(_filter)) > 0 Then
                strFilter += Trim(_filter) & " "
            End If
            strFilter += "ORDER BY outlet.ouc_Desc "
            _OleDbCommand.CommandText = strFilter

            Using reader As System.Data.OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                DtOutlet.Load(reader)
            End Using
            Return (DtOutlet)
        Catch expSQL As System.Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & expSQL.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, expSQL, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active items of active categories stocked in one store, with reorder levels, quantity
    ''' on hand, total pharmacy stock and open purchase order count. Category, group,
    ''' generic-combination and reorder-level filters are optional.
    ''' </summary>
    Public Function GetOrderPrepData(Optional ByVal StoreCode As String = "", Optional ByVal ReorderStatus As String = "", Optional ByVal mccode As String = "", Optional ByVal mgcode As String = "", Optional ByVal cmcode As String = "", Optional ByVal ReorderLevel As String = "") As System.Data.DataTable
        Dim strSQLQuery As String = ""
        Dim DtAliasWordlist As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()

            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon

            ' When ReorderStatus is "N" in any case, the query is wrapped in an outer select that
            ' is closed after the ORDER BY. Limiting rownum in the outer query keeps the first 999
            ' rows of the sorted result rather than 999 arbitrary rows.
            If Len(Trim(ReorderStatus)) > 0 And ReorderStatus.ToUpper = "N" Then
                strSQLQuery = " select * from ("
            End If
            strSQLQuery = strSQLQuery & " SELECT MEDDESC.ITC_DESC, MEDCATEGORY.MCC_ALIAS,   "
            strSQLQuery = strSQLQuery & "MEDDESC.IT_CODE, "
            strSQLQuery = strSQLQuery & "MEDDESC.MF_CODE, "
            strSQLQuery = strSQLQuery & "MEDDESC.MG_CODE, "
            strSQLQuery = strSQLQuery & "MEDDESC.MC_CODE, "
            strSQLQuery = strSQLQuery & "MEDDESC.CM_CODE, "
            strSQLQuery = strSQLQuery & "MEDDESC.ITC_ALIAS, "
            ' NVL gives 0 for each reorder level and quantity on hand, so items with unset levels
            ' still appear with numeric values.
            strSQLQuery = strSQLQuery & "NVL(PSTMEDDETL.ITN_REMINLVL,0) ITN_REMINLVL ,     "
            strSQLQuery = strSQLQuery & "NVL(PSTMEDDETL.ITN_REMEDLVL,0)  ITN_REMEDLVL,  "
            strSQLQuery = strSQLQuery & "NVL(PSTMEDDETL.ITN_REMAXLVL,0)  ITN_REMAXLVL, "
            strSQLQuery = strSQLQuery & "NVL(PSTMEDDETL.ITN_REORDERQTY,0)  ITN_REORDERQTY , NVL(PSTMEDDETL.ITN_QOH ,0) ITN_QOH, "
            ' PHA_STOCK sums ITN_QOH over all PHAMEDDETL rows for the item, giving 0 when there
            ' are none.
            strSQLQuery = strSQLQuery & "(SELECT NVL(SUM(ITN_QOH),0) PHA_STOCK FROM PHAMEDDETL WHERE IT_CODE=MEDDESC.IT_CODE) PHA_STOCK "
            ' pendingPoCount counts purchase order lines for this item in this store that are not
            ' cancelled or closed and stay valid through the end of today. It also requires the
            ' ordered quantity or ordered free quantity to exceed what has been supplied. Example:
            ' 100 ordered and 60 supplied leaves 40 > 0, so the line counts.
            strSQLQuery = strSQLQuery & "  ,nvl((SELECT COUNT(pordmast.po_no) "
            strSQLQuery = strSQLQuery & "  FROM pordmast, "
            strSQLQuery = strSQLQuery & "    porddetl "
            strSQLQuery = strSQLQuery & "  WHERE pordmast.poc_slno                        = porddetl.poc_slno "
            strSQLQuery = strSQLQuery & "  AND it_code                                    = MEDDESC.IT_CODE "
            ' The store code is trimmed and uppercased both here and in the PSTMEDDETL condition,
            ' so "ab " and "AB" select the same store.
            strSQLQuery = strSQLQuery & "  AND pordmast.st_code                           = '" & Replace(UCase(Trim(StoreCode)), "'", "''") & "'"
            strSQLQuery = strSQLQuery & "  AND NVL(pordmast.poc_cancel,'N')               = 'N' "
            strSQLQuery = strSQLQuery & "  AND NVL(pordmast.poc_close,'N')                = 'N' "
            strSQLQuery = strSQLQuery & "  AND NVL(porddetl.poc_cancel,'N')               = 'N' "
            strSQLQuery = strSQLQuery & "  AND pordmast.POD_VALIDUPTO             >=to_date((TO_CHAR(sysdate,'DD/MM/YYYY')||'23:59:59'),'dd/MM/yyyy hh24:mi:ss') "
            strSQLQuery = strSQLQuery & "  AND ((NVL(PON_ACTQTY,0) - NVL(pdn_supqty,0))   > 0 "
            strSQLQuery = strSQLQuery & "  OR (NVL(PON_ACTFREE,0)  - NVL(pdn_supfrqty,0)) > 0 ) "
            strSQLQuery = strSQLQuery & "  ),0) pendingPoCount "
            strSQLQuery = strSQLQuery & "FROM  "
            strSQLQuery = strSQLQuery & "MEDDESC,MEDCATEGORY,PSTMEDDETL "

            ' MEDGROUP and MEDGENCOMB are added to FROM only when their filter is given, matching
            ' the join conditions added to WHERE below. Adding a table without its join would
            ' multiply rows.
            If Len(Trim(mgcode)) > 0 Then
                strSQLQuery = strSQLQuery & ",MEDGROUP "
            End If
            If Len(Trim(cmcode)) > 0 Then
                strSQLQuery = strSQLQuery & ",MEDGENCOMB "
            End If


            strSQLQuery = strSQLQuery & " WHERE MEDCATEGORY.MC_CODE=MEDDESC.MC_CODE AND  "
            strSQLQuery = strSQLQuery & "MEDDESC.ITC_STATUS='Y' AND "
            strSQLQuery = strSQLQuery & "MEDCATEGORY.MCC_STATUS='Y' AND "
            strSQLQuery = strSQLQuery & "PSTMEDDETL.IT_CODE = MEDDESC.IT_CODE AND "
            strSQLQuery = strSQLQuery & "PSTMEDDETL.ST_CODE ='" & Replace(UCase(Trim(StoreCode)), "'", "''") & "' "

            ' These codes are checked after trimming but inserted as given, so surrounding spaces
            ' in a non-blank code become part of the compared value.
            If Len(Trim(mccode)) > 0 Then
                strSQLQuery = strSQLQuery & " and  MEDCATEGORY.MC_CODE='" & Replace(mccode, "'", "''") & "' "
            End If
            If Len(Trim(mgcode)) > 0 Then
                strSQLQuery = strSQLQuery & "and MEDDESC.MG_CODE=MEDGROUP.MG_CODE "
                strSQLQuery = strSQLQuery & " and  MEDGROUP.MG_CODE='" & Replace(mgcode, "'", "''") & "' "
            End If
            If Len(Trim(cmcode)) > 0 Then
                strSQLQuery = strSQLQuery & "and MEDDESC.CM_CODE=MEDGENCOMB.CM_CODE"
                strSQLQuery = strSQLQuery & " and  MEDGENCOMB.CM_CODE='" & Replace(cmcode, "'", "''") & "' "
            End If
            ' MIN, MED and MAX keep only items whose quantity on hand is below that level, with a
            ' null level treated as 0. Example: quantity 5 with a minimum level of 10 is kept,
            ' while quantity 10 is not. Any other value adds no level filter.
            If ReorderLevel = "MIN" Then
                strSQLQuery = strSQLQuery & "  AND  pstmeddetl.itn_qoh < nvl(pstmeddetl.itn_reminlvl,0) "
            ElseIf ReorderLevel = "MED" Then
                strSQLQuery = strSQLQuery & " AND  itn_qoh < nvl(pstmeddetl.ITN_REMEDLVL,0) "
            ElseIf ReorderLevel = "MAX" Then
                strSQLQuery = strSQLQuery & " AND  itn_qoh < nvl(pstmeddetl.ITN_REMAXLVL,0) "
            End If
            ' Sorting by category alias and then description groups the items by category.
            strSQLQuery = strSQLQuery & " ORDER BY MCC_ALIAS,ITC_DESC ASC    "
            If Len(Trim(ReorderStatus)) > 0 And ReorderStatus.ToUpper = "N" Then
                ' This closes the subquery opened at the top. The two ReorderStatus checks must
                ' stay identical so the parentheses always balance.
                strSQLQuery = strSQLQuery & ") where rownum < 1000 "
            End If
            _OleDbCommand.CommandText = strSQLQuery

            Using reader As System.Data.OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                DtAliasWordlist.Load(reader)
            End Using

            ' The table is returned as loaded. It may be empty when no item in the store matches
            ' the filters.
            Return DtAliasWordlist
        Catch expSQL As System.Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & expSQL.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, expSQL, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

End Class
