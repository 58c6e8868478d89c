' Reads pharmacy item data and maintains transaction lock rows through OleDb, using Oracle-dialect
' SQL (NVL, DECODE, ROWNUM, (+) outer joins, SYSDATE). The item-master, batch-flag and
' batch-history reads share the class-level _sqlCon, _OleDbCommand and _appSetting, so each of
' them resets the connection string, reopens, clears parameters and disposes both objects in
' Finally. The requisition read and the two lock methods instead build their own connection,
' command and AppSettings. Every query uses positional "?" markers, bound strictly in the order
' AddWithValue is called. Read methods log failures and return Nothing. Lock methods log, roll
' back and return False.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data

Partial Public Class PharmacyStoreDAL


#Region "Requisition  Reorder Level Batch History"
    ''' <summary>
    ''' Returns one item's master record for one store, one row per MEDDESC/MEDSTORE match. MEDSTORE
    ''' is inner-joined, so an item not linked to StoreCode yields an empty table, not Nothing.
    ''' Type, category, unit, generic combination and tax rows are also inner-joined, so a missing
    ''' lookup row hides the item. Subcategory and store description are outer-joined (+) and come
    ''' back as NULL when absent.
    ''' </summary>
    Public Function GetItemMasterEnquiry(ByVal ItemCode As String, ByVal StoreCode As String) As DataTable
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            strSQL = "SELECT MEDDESC.ITC_ALIAS ITEMCODE, "
            strSQL = strSQL & "  MEDDESC.ITC_DESC ITEMDESC, "
            strSQL = strSQL & "  MEDTYPE.MTC_ALIAS ITEMTYPESHORT, "
            strSQL = strSQL & "  MEDTYPE.MTC_DESC ITEMTYPE, "
            strSQL = strSQL & "  MEDCATEGORY.MCC_ALIAS MAJORCODESHORT, "
            strSQL = strSQL & "  MEDCATEGORY.MCC_DESC MAJORCODE, "
            strSQL = strSQL & "  SUBMEDCATEGORY.SCC_ALIAS MINORCODESHORT, "
            strSQL = strSQL & "  SUBMEDCATEGORY.SCC_DESC MINORCODE, "
            strSQL = strSQL & "  UOM.UNC_DESC, "
            ' NVL makes a null flag read as 'N', so callers see only the stored value or 'N'. The
            ' same applies to BATCHREQUIRED, ACTIVESTATUS and STOCKABLE below.
            strSQL = strSQL & "  NVL(MEDGENCOMB.CMC_CONTROLLEDDRUG,'N') NARCOTICDRUG, "
            ' These empty-string columns keep fixed names in the result shape. The query fills
            ' them with no data.
            strSQL = strSQL & "  '' ABCDCLASS, "
            strSQL = strSQL & "  '' ALTUNIT1, "
            strSQL = strSQL & "  '' CONVFACTOR1, "
            strSQL = strSQL & "  '' ALTUNIT2, "
            strSQL = strSQL & "  '' CONVFACTOR2, "
            strSQL = strSQL & "  NVL(MEDCATEGORY.MCC_BATCHRQD,'N') BATCHREQUIRED, "
            ' DECODE maps the single-letter VED code to a word, for example 'E' to 'ESSENTIAL'.
            ' Any other code, or NULL, yields NULL.
            strSQL = strSQL & "  DECODE( MEDDESC.ITC_VED, 'N' ,'NONE', 'V' ,'VITAL', 'E' ,'ESSENTIAL', 'D' ,'DESIRABLE') VED, "
            strSQL = strSQL & "  NVL(MEDDESC.ITC_STATUS,'N') ACTIVESTATUS, "
            ' The scalar subquery sorts positively rated purchase rows newest first, then keeps
            ' the first row for this item through ROWNUM = 1. PURPRICE is therefore the pdn_stval
            ' of the latest priced purchase, or NULL when the item has none.
            strSQL = strSQL & " (SELECT pdn_stval "
            strSQL = strSQL & " FROM "
            strSQL = strSQL & "  (SELECT it_code, "
            strSQL = strSQL & "    NVL(pdn_stval,0)pdn_stval "
            strSQL = strSQL & "  FROM purdetl "
            strSQL = strSQL & "  WHERE NVL(pdn_rate,0)>0 "
            strSQL = strSQL & "  ORDER BY pud_date DESC "
            strSQL = strSQL & "  ) "
            strSQL = strSQL & " WHERE it_code(+)=meddesc.it_code "
            strSQL = strSQL & " AND rownum      =1 "
            strSQL = strSQL & " )PURPRICE,"
            strSQL = strSQL & "  MEDDESC.ITN_MRP SELLPRICE, "
            strSQL = strSQL & "  TAX.TXN_SALPER SALESTAX, "
            strSQL = strSQL & "  STORE.STC_DESC PRIMARYSTORE, "
            strSQL = strSQL & "  NVL(MEDCATEGORY.MCC_STOCKABLE,'N') STOCKABLE , "
            strSQL = strSQL & "  MEDGENCOMB.CMC_DESC "
            strSQL = strSQL & "FROM MEDDESC, "
            strSQL = strSQL & "  MEDTYPE, "
            strSQL = strSQL & "  MEDCATEGORY, "
            strSQL = strSQL & "  SUBMEDCATEGORY, "
            strSQL = strSQL & "  UOM, "
            strSQL = strSQL & "  MEDGENCOMB, "
            strSQL = strSQL & "  TAX, "
            strSQL = strSQL & "  STORE, MEDSTORE "
            strSQL = strSQL & "WHERE MEDDESC.MT_CODE=MEDTYPE.MT_CODE "
            strSQL = strSQL & "AND MEDDESC.MC_CODE  =MEDCATEGORY.MC_CODE "
            strSQL = strSQL & "AND MEDDESC.SC_CODE  =SUBMEDCATEGORY.SC_CODE(+) "
            strSQL = strSQL & "AND MEDDESC.UN_CODE  =UOM.UN_CODE "
            strSQL = strSQL & "AND MEDDESC.CM_CODE  =MEDGENCOMB.CM_CODE "
            strSQL = strSQL & "AND MEDDESC.TX_CODE  =TAX.TX_CODE "
            strSQL = strSQL & "AND MEDDESC.IT_CODE  =MEDSTORE.IT_CODE "
            strSQL = strSQL & "AND MEDSTORE.ST_CODE = STORE.ST_CODE(+) "
            ' The two markers are bound in order, ItemCode first and then StoreCode, matching the
            ' AddWithValue calls below. Swapping those calls would swap the filters.
            strSQL = strSQL & "AND MEDDESC.IT_CODE  =? "
            strSQL = strSQL & "AND MEDSTORE.ST_CODE  =?"
            _OleDbCommand.CommandText = strSQL
            ' Clearing is required because the command object is shared across methods and may
            ' still hold parameters from an earlier call.
            _OleDbCommand.Parameters.Clear()
            ' A null code is sent as an empty string, which then matches no item rather than
            ' raising an error.
            _OleDbCommand.Parameters.AddWithValue("?", If(ItemCode, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, String.Empty))
            ' DataTable.Load reads every row. The Using block closes the reader before the table
            ' is returned, and Finally then disposes the command and connection.
            Using dtr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dtr)
            End Using
            Return dt
        Catch ex As Exception
            ' The failure is written to the log file together with the request URL from
            ' HttpContext. Returning Nothing lets callers tell an error apart from an empty
            ' result.
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the live lines of one store requisition, identified by StoreReqSlno, with on-hand
    ''' stock for each item. It uses a local connection and command, so it does not touch the shared
    ''' fields.
    ''' </summary>
    Public Function GetRequestedItemList(ByVal _storeReqDto As StoreNewRequisitionDto) As DataTable
        Dim appSetting As New AppSettings
        Dim cmm As New OleDb.OleDbCommand
        Dim _sqlConn As New OleDb.OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New Data.DataTable
        Try
            _sqlConn.ConnectionString = appSetting.GetConnectionString
            _sqlConn.Open()
            cmm.Connection = _sqlConn

            strQuery = "SELECT  "
            ' RowSlno and IndexSlno are the same 1..n sequence, numbered in Srn_Order order. For
            ' example, lines with orders 5, 2 and 9 get numbers 2, 1 and 3.
            strQuery = strQuery & " ROW_NUMBER() OVER(ORDER BY  STRMEDDETL.Srn_Order) as RowSlno,"
            strQuery = strQuery & " ROW_NUMBER() OVER(ORDER BY  STRMEDDETL.Srn_Order) as IndexSlno,"
            strQuery = strQuery & " STRMEDDETL.IT_CODE ItemCode, "
            strQuery = strQuery & " MEDDESC.ITC_DESC MedDesc,"
            strQuery = strQuery & " MEDDESC.ITC_ALIAS MedAlias,"
            strQuery = strQuery & " STRMEDDETL.SRN_QTY ItemQty,"
            strQuery = strQuery & " STRMEDDETL.SRN_SUPQTY SupQty,"
            strQuery = strQuery & " STRMEDDETL.SRC_SLNO SrcSlno,"
            strQuery = strQuery & " STRMEDDETL.SR_NO SrNo,"
            strQuery = strQuery & " STRMEDDETL.SRD_DATE ReqDate,"
            strQuery = strQuery & " nvl(STRMEDDETL.SRC_CANCEL,'N') SrcCancel,"
            strQuery = strQuery & " STRMEDDETL.SRN_ORDER OrderNo,"
            ' ReorderLevel, ReorderQty and SRN_QTY are returned as constants, and callers fill
            ' them in.
            strQuery = strQuery & " 0 ReorderLevel,"
            strQuery = strQuery & " 0 ReorderQty, "
            ' OQOH is the on-hand quantity of the item in the requisition's store for the given MH
            ' code. The inner NVL turns a null quantity into 0, and the outer NVL gives 0 when no
            ' PSTMEDDETL row exists.
            strQuery = strQuery & " nvl((SELECT NVL(PSTMEDDETL.ITN_QOH,0) FROM PSTMEDDETL WHERE  PSTMEDDETL.ST_CODE=STRMEDMAST.st_code  "
            ' This first marker sits in the select list, so it is bound first, to StoreDestMhcode.
            ' The SRC_SLNO marker in the WHERE clause takes the second value.
            strQuery = strQuery & " AND PSC_MHCODE=? "
            strQuery = strQuery & " AND PSTMEDDETL.IT_CODE=MEDDESC.IT_CODE ),0) OQOH, "
            strQuery = strQuery & " '' SRN_QTY, "
            ' BOX is ITN_STRIP times ITN_PACK, so 10 and 3 give 30. Without NVL, a null in either
            ' factor makes BOX NULL.
            strQuery = strQuery & " UOM.UNC_ALIAS,(ITN_STRIP*ITN_PACK) BOX,SRN_REMARK,MEDCATEGORY.MC_CODE MedCatCode,MCC_DESC MedCatName,ITC_ALIAS MedAlias,NVL(MEDDESC.ITC_ASSESTITEM,'N') ITC_ASSESTITEM "
            strQuery = strQuery & " FROM STRMEDDETL,MEDDESC,UOM,MEDCATEGORY,STRMEDMAST "
            strQuery = strQuery & " WHERE "
            strQuery = strQuery & " STRMEDDETL.SRC_SLNO=?"
            strQuery = strQuery & " AND STRMEDDETL.SRC_SLNO=STRMEDMAST.SRC_SLNO "
            strQuery = strQuery & " AND MEDDESC.UN_CODE=UOM.UN_CODE(+) "
            strQuery = strQuery & " AND MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE "
            strQuery = strQuery & " AND MEDDESC.IT_CODE=STRMEDDETL.IT_CODE(+)"
            ' Cancelled lines are dropped. A null cancel flag counts as not cancelled.
            strQuery = strQuery & " AND NVL(STRMEDDETL.SRC_CANCEL,'N')='N' "

            cmm.CommandText = strQuery
            ' Trim is called directly on the DTO properties, so a Nothing value throws inside Try.
            ' That path logs the error and returns Nothing.
            cmm.Parameters.AddWithValue("?", _storeReqDto.StoreDestMhcode.Trim)
            cmm.Parameters.AddWithValue("?", _storeReqDto.StoreReqSlno.Trim)

            Using dtr As OleDbDataReader = cmm.ExecuteReader()
                dt.Load(dtr)
            End Using
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmm.Dispose()
            _sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the batch-required flag of the category that the item belongs to, read as the first
    ''' column of the first row through ExecuteScalar. Unlike the BATCHREQUIRED column of
    ''' GetItemMasterEnquiry, no NVL default to 'N' is applied here.
    ''' </summary>
    Public Function GetIsBatchRequired(ByVal ItemCode As String) As String
        Dim strSQL As String = ""
        Dim ReturnValue As String
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            strSQL = "Select MCC_BATCHRQD FROM  MEDCATEGORY, MEDDESC "
            strSQL = strSQL & " WHERE MEDDESC.IT_CODE  =?  AND (MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE)"
            _OleDbCommand.CommandText = strSQL
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(ItemCode, String.Empty))
            ' Any failure, including the CStr conversion, is caught below, logged, and turned into
            ' Nothing.
            ReturnValue = CStr(_OleDbCommand.ExecuteScalar)
            Return ReturnValue
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists every batch of an item in a store, with current quantities. Batches still in
    ''' PSTMEDSTOCK that have not expired carry their stock quantity. Batches that appear only in
    ''' SISMEDDETL, PSTMEDSTOP or STKADJPST carry quantity 0.
    ''' </summary>
    Public Function GetBatchHistory(ByVal StoreCode As String, ByVal ItemCode As String) As DataTable
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The outer query groups the union by every descriptive column and sums ITN_QTY. Two
            ' stock rows that agree on all grouped columns, with quantities 5 and 7, become one
            ' row with 12. Rows that differ in any grouped column, such as document number or
            ' original MRP, stay separate.
            strSQL = strSQL & "SELECT it_code, "
            strSQL = strSQL & "  itc_docno, "
            strSQL = strSQL & "  itc_doctype, "
            strSQL = strSQL & "  itd_docdt, "
            strSQL = strSQL & "  itc_slno, "
            strSQL = strSQL & "  itc_batchno, "
            strSQL = strSQL & "  itd_expdate, "
            strSQL = strSQL & "   SUM(ITN_QTY) ITN_QTY, "
            strSQL = strSQL & "  ST_CODE, "
            strSQL = strSQL & "  SU_CODE, "
            strSQL = strSQL & "  ITC_PURTYPE, "
            strSQL = strSQL & "  ITN_PRATE, "
            strSQL = strSQL & "  ITC_MRPTYPE, "
            strSQL = strSQL & "  ITN_MRP, "
            strSQL = strSQL & "  ITN_STRIP, "
            strSQL = strSQL & "  ITN_PACK, "
            ' ITN_PACK and ITN_STRIP are grouping columns, so MAX here is just their product, with
            ' nulls counted as 0. Pack 10 and strip 3 give 30, and a null pack gives 0.
            strSQL = strSQL & "  MAX(NVL(ITN_PACK,0) * NVL(ITN_STRIP,0)) QtyInBox , "
            strSQL = strSQL & "  TX_CODE, "
            strSQL = strSQL & "  TXN_SALPER, "
            strSQL = strSQL & "  TXN_PURPER, "
            strSQL = strSQL & "  TXC_DESC, "
            strSQL = strSQL & "  ITN_ORIGINALMRP, "
            ' s_flag is 'N' on every source row, so this column is always 'N'.
            strSQL = strSQL & "  MAX('N') s_flag, "
            strSQL = strSQL & "  SUC_NAME "
            strSQL = strSQL & "FROM "
            strSQL = strSQL & "  (SELECT it_code, "
            strSQL = strSQL & "    itc_docno, "
            strSQL = strSQL & "    itc_doctype, "
            strSQL = strSQL & "    itd_docdt, "
            strSQL = strSQL & "    itc_slno, "
            strSQL = strSQL & "    itc_batchno, "
            strSQL = strSQL & "    itd_expdate, "
            strSQL = strSQL & "    ITN_QTY, "
            strSQL = strSQL & "    ST_CODE, "
            strSQL = strSQL & "    SU_CODE, "
            strSQL = strSQL & "    ITC_PURTYPE, "
            strSQL = strSQL & "    ITN_PRATE, "
            strSQL = strSQL & "    ITC_MRPTYPE, "
            strSQL = strSQL & "    ITN_MRP, "
            strSQL = strSQL & "    ITN_STRIP, "
            strSQL = strSQL & "    ITN_PACK, "
            strSQL = strSQL & "    TX_CODE, "
            strSQL = strSQL & "    TXN_SALPER, "
            strSQL = strSQL & "    TXN_PURPER, "
            strSQL = strSQL & "    TXC_DESC, "
            strSQL = strSQL & "    ITN_ORIGINALMRP, "
            strSQL = strSQL & "    'N' s_flag, "
            strSQL = strSQL & "    SUC_NAME "
            strSQL = strSQL & "  FROM "
            strSQL = strSQL & "    (SELECT it_code, "
            strSQL = strSQL & "      itc_docno, "
            strSQL = strSQL & "      itc_doctype, "
            strSQL = strSQL & "      itd_docdt, "
            strSQL = strSQL & "      itc_slno, "
            strSQL = strSQL & "      itc_batchno, "
            strSQL = strSQL & "      itd_expdate, "
            strSQL = strSQL & "      ITN_QTY, "
            strSQL = strSQL & "      ST_CODE, "
            strSQL = strSQL & "      SU_CODE, "
            strSQL = strSQL & "      ITC_PURTYPE, "
            strSQL = strSQL & "      ITN_PRATE, "
            strSQL = strSQL & "      ITC_MRPTYPE, "
            strSQL = strSQL & "      ITN_MRP, "
            strSQL = strSQL & "      ITN_STRIP, "
            strSQL = strSQL & "      ITN_PACK, "
            strSQL = strSQL & "      TX_CODE, "
            strSQL = strSQL & "      TXN_SALPER, "
            strSQL = strSQL & "      TXN_PURPER, "
            strSQL = strSQL & "      TXC_DESC, "
            strSQL = strSQL & "      ITN_ORIGINALMRP, "
            strSQL = strSQL & "      'N' s_flag, "
            strSQL = strSQL & "      SUC_NAME "
            strSQL = strSQL & "    FROM "
            ' Each history branch forces ITN_QTY to 0, so these sources add batch details without
            ' adding quantity.
            strSQL = strSQL & "      (SELECT sismeddetl.it_code, "
            strSQL = strSQL & "        sismeddetl.itc_docno, "
            strSQL = strSQL & "        sismeddetl.itc_doctype, "
            strSQL = strSQL & "        sismeddetl.itd_docdt, "
            strSQL = strSQL & "        sismeddetl.itc_slno, "
            strSQL = strSQL & "        sismeddetl.itc_batchno, "
            strSQL = strSQL & "        sismeddetl.ITD_EXPDATE, "
            strSQL = strSQL & "        0 ITN_QTY, "
            strSQL = strSQL & "        sismeddetl.ST_CODE, "
            strSQL = strSQL & "        sismeddetl.SU_CODE, "
            strSQL = strSQL & "        sismeddetl.ITC_PURTYPE, "
            strSQL = strSQL & "        sismeddetl.ITN_PRATE, "
            strSQL = strSQL & "        sismeddetl.ITC_MRPTYPE, "
            strSQL = strSQL & "        sismeddetl.ITN_MRP, "
            strSQL = strSQL & "        sismeddetl.ITN_STRIP, "
            strSQL = strSQL & "        sismeddetl.ITN_PACK, "
            strSQL = strSQL & "        sismeddetl.TX_CODE, "
            ' TAX is inner-joined in every branch, so a row whose TX_CODE has no TAX entry is
            ' dropped. SUPPLIER is outer-joined, so SUC_NAME is NULL when the supplier is missing.
            strSQL = strSQL & "        TAX.TXN_SALPER, "
            strSQL = strSQL & "        TAX.TXN_PURPER, "
            strSQL = strSQL & "        TAX.TXC_DESC, "
            strSQL = strSQL & "        sismeddetl.ITN_ORIGINALMRP, "
            strSQL = strSQL & "        SUPPLIER.SUC_NAME "
            strSQL = strSQL & "      FROM sismeddetl, "
            strSQL = strSQL & "        TAX, "
            strSQL = strSQL & "        SUPPLIER "
            strSQL = strSQL & "    WHERE sismeddetl.it_code = ? "
            strSQL = strSQL & "    AND sismeddetl.st_code   = ? "
            strSQL = strSQL & "    AND (sismeddetl.TX_CODE  = TAX.TX_CODE) "
            strSQL = strSQL & "      AND(sismeddetl.SU_CODE      = SUPPLIER.SU_CODE(+))"
            strSQL = strSQL & "      UNION ALL "
            strSQL = strSQL & "      SELECT pstmedstop.it_code, "
            strSQL = strSQL & "        pstmedstop.itc_docno, "
            strSQL = strSQL & "        pstmedstop.itc_doctype, "
            strSQL = strSQL & "        pstmedstop.itd_docdt, "
            strSQL = strSQL & "        pstmedstop.itc_slno, "
            strSQL = strSQL & "        pstmedstop.itc_batchno, "
            strSQL = strSQL & "        pstmedstop.ITD_EXPDATE, "
            strSQL = strSQL & "        0 ITN_QTY, "
            strSQL = strSQL & "        pstmedstop.ST_CODE ST_CODE, "
            strSQL = strSQL & "        pstmedstop.SU_CODE, "
            strSQL = strSQL & "        pstmedstop.ITC_PURTYPE, "
            strSQL = strSQL & "        pstmedstop.ITN_PRATE, "
            strSQL = strSQL & "        pstmedstop.ITC_MRPTYPE, "
            strSQL = strSQL & "        pstmedstop.ITN_MRP, "
            strSQL = strSQL & "        pstmedstop.ITN_STRIP, "
            strSQL = strSQL & "        pstmedstop.ITN_PACK, "
            strSQL = strSQL & "        pstmedstop.TX_CODE, "
            strSQL = strSQL & "        TAX.TXN_SALPER, "
            strSQL = strSQL & "        TAX.TXN_PURPER, "
            strSQL = strSQL & "        TAX.TXC_DESC, "
            ' This branch has no original MRP and reports 0. The other branches use the stored
            ' value, or 0 when it is null.
            strSQL = strSQL & "        0 ITN_ORIGINALMRP, "
            strSQL = strSQL & "        SUPPLIER.SUC_NAME "
            strSQL = strSQL & "      FROM pstmedstop, "
            strSQL = strSQL & "        TAX, "
            strSQL = strSQL & "        SUPPLIER "
            strSQL = strSQL & "    WHERE pstmedstop.it_code = ? "
            strSQL = strSQL & "    AND pstmedstop.st_code   = ? "
            strSQL = strSQL & "    AND (pstmedstop.TX_CODE  = TAX.TX_CODE) "
            strSQL = strSQL & "           AND(pstmedstop.SU_CODE      = SUPPLIER.SU_CODE(+))"
            strSQL = strSQL & "      UNION ALL "
            strSQL = strSQL & "      SELECT it_code, "
            strSQL = strSQL & "        STKADJPST.itc_docno, "
            strSQL = strSQL & "        STKADJPST.itc_doctype, "
            strSQL = strSQL & "        STKADJPST.itd_docdt, "
            strSQL = strSQL & "        STKADJPST.itc_slno, "
            strSQL = strSQL & "        STKADJPST.itc_batchno, "
            strSQL = strSQL & "        STKADJPST.ITD_EXPDATE, "
            strSQL = strSQL & "        0 ITN_QTY, "
            strSQL = strSQL & "        STKADJPST.ST_CODE, "
            strSQL = strSQL & "        STKADJPST.SU_CODE, "
            strSQL = strSQL & "        STKADJPST.ITC_PURTYPE, "
            strSQL = strSQL & "        STKADJPST.ITN_PRATE, "
            strSQL = strSQL & "        STKADJPST.ITC_MRPTYPE, "
            strSQL = strSQL & "        STKADJPST.ITN_MRP, "
            strSQL = strSQL & "        STKADJPST.ITN_STRIP, "
            strSQL = strSQL & "        STKADJPST.ITN_PACK, "
            strSQL = strSQL & "        STKADJPST.TX_CODE, "
            strSQL = strSQL & "        TAX.TXN_SALPER, "
            strSQL = strSQL & "        TAX.TXN_PURPER, "
            strSQL = strSQL & "        TAX.TXC_DESC, "
            strSQL = strSQL & "        nvl(STKADJPST.ITN_ORIGINALMRP,0) ITN_ORIGINALMRP, "
            strSQL = strSQL & "        SUPPLIER.SUC_NAME "
            strSQL = strSQL & "      FROM STKADJPST, "
            strSQL = strSQL & "        TAX, "
            strSQL = strSQL & "        SUPPLIER "
            strSQL = strSQL & "    WHERE STKADJPST.it_code = ? "
            strSQL = strSQL & "    AND STKADJPST.st_code   = ? "
            strSQL = strSQL & "    AND (STKADJPST.TX_CODE  = TAX.TX_CODE) "
            strSQL = strSQL & "         AND(STKADJPST.SU_CODE      = SUPPLIER.SU_CODE(+))"
            strSQL = strSQL & "      ) a "
            ' History rows are kept only when no PSTMEDSTOCK row has the same item, store, batch
            ' number and expiry date. This prevents a batch from being listed twice. The test has
            ' no date filter, so an expired batch still in stock is removed here and also by the
            ' expiry filter below, and it does not appear at all. A history row with a null expiry
            ' never matches the equality, so it is always kept.
            strSQL = strSQL & "    WHERE NOT EXISTS "
            strSQL = strSQL & "      (SELECT * "
            strSQL = strSQL & "      FROM pstmedstock b "
            strSQL = strSQL & "      WHERE a.it_code   = b.it_code "
            strSQL = strSQL & "      AND a.ST_CODE     = B.ST_CODE "
            strSQL = strSQL & "      AND a.itc_batchno = b.itc_batchno "
            strSQL = strSQL & "      AND a.itd_expdate = b.itd_expdate "
            strSQL = strSQL & "      ) "
            strSQL = strSQL & "    ) "
            strSQL = strSQL & "  UNION ALL "
            ' Only this branch brings real stock quantities into the sum.
            strSQL = strSQL & "  SELECT PSTMEDSTOCK.it_code, "
            strSQL = strSQL & "    PSTMEDSTOCK.itc_docno, "
            strSQL = strSQL & "    PSTMEDSTOCK.itc_doctype, "
            strSQL = strSQL & "    PSTMEDSTOCK.itd_docdt, "
            strSQL = strSQL & "    PSTMEDSTOCK.itc_slno, "
            strSQL = strSQL & "    PSTMEDSTOCK.itc_batchno, "
            strSQL = strSQL & "    PSTMEDSTOCK.ITD_EXPDATE, "
            strSQL = strSQL & "    PSTMEDSTOCK.ITN_QTY, "
            strSQL = strSQL & "    PSTMEDSTOCK.ST_CODE, "
            strSQL = strSQL & "    PSTMEDSTOCK.SU_CODE, "
            strSQL = strSQL & "    PSTMEDSTOCK.ITC_PURTYPE, "
            strSQL = strSQL & "    PSTMEDSTOCK.ITN_PRATE, "
            strSQL = strSQL & "    PSTMEDSTOCK.ITC_MRPTYPE, "
            strSQL = strSQL & "    PSTMEDSTOCK.ITN_MRP, "
            strSQL = strSQL & "    PSTMEDSTOCK.ITN_STRIP, "
            strSQL = strSQL & "    PSTMEDSTOCK.ITN_PACK, "
            strSQL = strSQL & "    PSTMEDSTOCK.TX_CODE, "
            strSQL = strSQL & "    TAX.TXN_SALPER, "
            strSQL = strSQL & "    TAX.TXN_PURPER, "
            strSQL = strSQL & "    TAX.TXC_DESC, "
            strSQL = strSQL & "    nvl(PSTMEDSTOCK.ITN_ORIGINALMRP,0) ITN_ORIGINALMRP, "
            strSQL = strSQL & "    'N' s_flag, "
            strSQL = strSQL & "    SUPPLIER.SUC_NAME "
            strSQL = strSQL & "  FROM PSTMEDSTOCK, "
            strSQL = strSQL & "    TAX, "
            strSQL = strSQL & "    SUPPLIER "
            strSQL = strSQL & "   WHERE PSTMEDSTOCK.it_code = ? "
            strSQL = strSQL & "   AND PSTMEDSTOCK.st_code   = ? "
            ' Only stock rows expiring today or later are returned. TRUNC removes the time of
            ' day from SYSDATE.
            strSQL = strSQL & "  AND ITD_EXPDATE          >= TRUNC(SYSDATE) "
            strSQL = strSQL & "   AND (PSTMEDSTOCK.TX_CODE  = TAX.TX_CODE)"
            strSQL = strSQL & "    AND(PSTMEDSTOCK.SU_CODE      = SUPPLIER.SU_CODE(+))"
            strSQL = strSQL & "  ) "
            ' The grouping key includes document number, type, date and serial, so the result has
            ' one row per document line per batch, not one row per batch.
            strSQL = strSQL & "GROUP BY it_code, "
            strSQL = strSQL & "  itc_docno, "
            strSQL = strSQL & "  itc_doctype, "
            strSQL = strSQL & "  itd_docdt, "
            strSQL = strSQL & "  itc_slno, "
            strSQL = strSQL & "  itc_batchno, "
            strSQL = strSQL & "  itd_expdate, "
            strSQL = strSQL & "  ST_CODE, "
            strSQL = strSQL & "  SU_CODE, "
            strSQL = strSQL & "  ITC_PURTYPE, "
            strSQL = strSQL & "  ITN_PRATE, "
            strSQL = strSQL & "  ITC_MRPTYPE, "
            strSQL = strSQL & "  ITN_MRP, "
            strSQL = strSQL & "  ITN_STRIP, "
            strSQL = strSQL & "  ITN_PACK, "
            strSQL = strSQL & "  TX_CODE, "
            strSQL = strSQL & "  TXN_SALPER, "
            strSQL = strSQL & "  TXN_PURPER, "
            strSQL = strSQL & "  TXC_DESC, "
            strSQL = strSQL & "  ITN_ORIGINALMRP, "
            strSQL = strSQL & "  SUC_NAME"
            _OleDbCommand.CommandText = strSQL
            _OleDbCommand.Parameters.Clear()
            ' The eight values are bound in pairs, ItemCode then StoreCode, in the text order of
            ' the branches: SISMEDDETL, PSTMEDSTOP, STKADJPST, then PSTMEDSTOCK. The NOT EXISTS
            ' subquery takes no parameters, so adding a marker anywhere requires inserting its
            ' value at the matching position.
            _OleDbCommand.Parameters.AddWithValue("?", If(ItemCode, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("?", If(ItemCode, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("?", If(ItemCode, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("?", If(ItemCode, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, String.Empty))
            Using dtr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dtr)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Records lock rows in Transblcklog, one per list entry, inside a single transaction. Either
    ''' every entry is written or, on failure, none are. An empty list commits nothing and returns
    ''' True.
    ''' </summary>
    Public Function SaveTrasactionLock(ByVal LstTransBlockLoc As List(Of TransBlockLoc)) As Boolean
        Dim appSetting As New AppSettings
        Dim cmm As OleDb.OleDbCommand
        Dim _sqlConn As New OleDb.OleDbConnection
        Dim _tran As OleDb.OleDbTransaction
        Dim strQuery As String = ""
        Dim dt As New Data.DataTable
        Dim isSuccess As Boolean

        ' The connection is opened and the transaction started before the Try block. Errors at
        ' this stage reach the caller as exceptions instead of producing False.
        _sqlConn.ConnectionString = appSetting.GetConnectionString
        _sqlConn.Open()
        cmm = New OleDb.OleDbCommand
        cmm.Connection = _sqlConn
        _tran = _sqlConn.BeginTransaction()
        ' OleDb requires each command on a connection with a pending local transaction to be
        ' enlisted in it. Without this line, ExecuteNonQuery would throw.
        cmm.Transaction = _tran

        Try
            For Each transBlocklock As TransBlockLoc In LstTransBlockLoc

                With transBlocklock

                    ' Deleting any existing row for the same module, screen and serial before
                    ' inserting means re-locking replaces the user and time instead of adding a
                    ' second row.
                    strQuery = "DELETE FROM Transblcklog WHERE Trc_Module=?  "
                    strQuery = strQuery & "AND Trc_Screen=?"
                    strQuery = strQuery & " AND Trc_Pkslno=? "
                    cmm.CommandText = strQuery
                    cmm.Parameters.Clear()
                    ' Appending "" turns a Nothing property into an empty string, so the database
                    ' receives an empty value rather than a null parameter.
                    cmm.Parameters.AddWithValue("?", .ModuleCode & "")
                    cmm.Parameters.AddWithValue("?", .ScreenCode & "")
                    cmm.Parameters.AddWithValue("?", .SerialNo & "")
                    cmm.ExecuteNonQuery()

                    strQuery = "INSERT INTO Transblcklog "
                    strQuery = strQuery & "  ( "
                    strQuery = strQuery & "    Trc_Module, "
                    strQuery = strQuery & "    Trc_Screen, "
                    strQuery = strQuery & "    Trc_Pkslno, "
                    strQuery = strQuery & "    Trc_Eduscode, "
                    strQuery = strQuery & "    Trd_Date "
                    strQuery = strQuery & "  ) "
                    strQuery = strQuery & "  VALUES "
                    strQuery = strQuery & "  ( "
                    strQuery = strQuery + " ? , "
                    strQuery = strQuery + " ? , "
                    strQuery = strQuery + " ? , "
                    strQuery = strQuery + " ? , "
                    ' The lock time is taken from the database clock through sysdate, not from the
                    ' web server.
                    strQuery = strQuery + " sysdate "
                    strQuery = strQuery + "  )"
                    cmm.CommandText = strQuery
                    cmm.Parameters.Clear()
                    cmm.Parameters.AddWithValue("?", .ModuleCode & "")
                    cmm.Parameters.AddWithValue("?", .ScreenCode & "")
                    cmm.Parameters.AddWithValue("?", .SerialNo & "")
                    cmm.Parameters.AddWithValue("?", .UserCode & "")
                    cmm.ExecuteNonQuery()
                End With
            Next
            ' Commit runs only after every entry has succeeded. A failure on any entry skips it
            ' and goes to the rollback below, which also undoes the deletes already made.
            _tran.Commit()
            _sqlConn.Close()
            isSuccess = True
            Return isSuccess

        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rollback discards all deletes and inserts from this call, so existing locks are left
            ' as they were before the call.
            _tran.Rollback()
            isSuccess = False
            Return isSuccess
        Finally
            cmm.Dispose()
            _sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes lock rows for one module and screen, where strPo holds one or more serial numbers
    ''' separated by commas. All deletes share one transaction.
    ''' </summary>
    Public Function UnlockTrasaction(ByVal strPo As String, ByVal moduleCode As String, ByVal screenCode As String) As Boolean
        Dim appSetting As New AppSettings
        Dim cmm As OleDb.OleDbCommand
        Dim _sqlConn As New OleDb.OleDbConnection
        Dim _tran As OleDb.OleDbTransaction
        Dim strQuery As String = ""
        Dim dt As New Data.DataTable
        Dim isSuccess As Boolean

        _sqlConn.ConnectionString = appSetting.GetConnectionString
        _sqlConn.Open()
        cmm = New OleDb.OleDbCommand
        cmm.Connection = _sqlConn
        _tran = _sqlConn.BeginTransaction()
        cmm.Transaction = _tran

        Try

            ' Each piece is trimmed before it is bound, so "101, 102" deletes serials "101" and
            ' "102". An empty string or a trailing comma produces an empty piece, which is sent as
            ' "". A Nothing strPo throws here, inside Try, and ends in a rollback and False.
            Dim lsts() As String = strPo.Split(","c)
            For i As Integer = 0 To lsts.Length - 1
                strQuery = "DELETE FROM Transblcklog WHERE Trc_Module=?  "
                strQuery = strQuery & "AND Trc_Screen=?"
                strQuery = strQuery & " AND Trc_Pkslno=? "
                cmm.CommandText = strQuery
                cmm.Parameters.Clear()
                cmm.Parameters.AddWithValue("?", If(moduleCode, String.Empty))
                cmm.Parameters.AddWithValue("?", If(screenCode, String.Empty))
                cmm.Parameters.AddWithValue("?", lsts(i).Trim())
                ' A delete that matches no row is not an error, so releasing locks that do not
                ' exist still returns True.
                cmm.ExecuteNonQuery()
            Next
            _tran.Commit()
            _sqlConn.Close()
            isSuccess = True
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Any failed delete undoes the earlier deletes from the same call, so the locks are
            ' either all released or all kept.
            _tran.Rollback()
            isSuccess = False
        Finally
            cmm.Dispose()
            _sqlConn.Dispose()
        End Try
        ' The result is returned after Finally has disposed the command and connection, both on
        ' success and after a rollback.
        Return isSuccess
    End Function

#End Region


End Class
