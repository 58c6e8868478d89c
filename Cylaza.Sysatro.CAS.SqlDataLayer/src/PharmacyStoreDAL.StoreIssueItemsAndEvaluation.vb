' Reads store-issue data for printing, saves and loads the supplier evaluation parameter table,
' and fetches quotations for a set of items, all through the class's shared `_sqlCon` connection
' and `_OleDbCommand` command. Every method follows the same pattern: it sets the connection
' string and opens the connection, runs OLE DB SQL with positional `?` parameters, and loads the
' rows into a DataTable or DataSet. In its `Finally` block each method disposes the shared command
' and connection, which is why each method sets the connection string and the command's connection
' itself before use. A failure is logged through `_appSetting.SaveTextToFile` and reported as
' `Nothing` (or `False` for the save), so callers must check the result. The SQL uses Oracle
' syntax: `(+)` outer joins, `NVL` and `ROWNUM`.
Imports System.Data.SqlClient
Imports System.IO
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Common

Partial Public Class PharmacyStoreDAL

#Region "Print "

    ''' <summary>
    ''' Returns one row per item line of the store issue `SicSlno`, with the requested quantity from
    ''' the linked indent and the category name, ordered by category description. BALQTY is the
    ''' stock on hand recorded at issue time minus the quantity issued, so `SIN_STQOH` 50 and
    ''' `SIN_QTY` 20 give 30. AMOUNT is MRP times issued quantity, so 12.5 × 4 gives 50.
    ''' </summary>
    Public Function GetStoreIssueItemDetails(ByVal SicSlno As String) As DataTable

        Dim sql As String = ""
        Dim DtIssueItemDetails As New DataTable

        Try
            ' The shared connection and command are reconfigured here because the previous call on
            ' this class disposed them in its `Finally` block.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' The `(+)` markers make the joins to the indent master, indent detail and
            ' manufacturer outer joins. An item with no manufacturer therefore still appears, with
            ' a null `MFC_DESC`. `ITN_ORIGINALMRP` is reported as 0 when it is null.
            sql = " SELECT MEDCATEGORY.MCC_DESC MEDCAT, " _
            & " MEDDESC.ITC_DESC ITEMNAME,ITC_ALIAS,MEDDESC.ITC_PURTYPE, " _
            & "STRMEDDETL.SRN_QTY REQQTY, " _
            & " SISMEDDETL.ITC_BATCHNO BATCHNO, SISMEDDETL.ITD_EXPDATE EXPDATE, " _
            & "  SISMEDDETL.SIN_QTY ISSUEDQTY,  " _
            & "(SISMEDDETL.SIN_STQOH - SISMEDDETL.SIN_QTY ) BALQTY, SISMEDDETL.ITN_MRP MRP," _
            & "(SISMEDDETL.ITN_MRP*SISMEDDETL.SIN_QTY)AMOUNT, STRMEDMAST.SRD_DATE REQDATE, " _
            & "STRMEDMAST.SR_NO INDENTNO,nvl(SISMEDDETL.ITN_ORIGINALMRP,0) ITN_ORIGINALMRP ,MEDMANUF.MFC_DESC " _
            & "FROM SISMEDMAST, SISMEDDETL, MEDDESC ,STRMEDMAST,STRMEDDETL,MEDCATEGORY,MEDMANUF " _
            & "WHERE  SISMEDMAST.SIC_SLNO = SISMEDDETL.SIC_SLNO  " _
            & "AND SISMEDMAST.SR_NO=STRMEDMAST.SRC_SLNO(+) " _
            & "AND STRMEDMAST.SRC_SLNO=STRMEDDETL.SRC_SLNO(+)  " _
            & "AND SISMEDDETL.IT_CODE=STRMEDDETL.IT_CODE    " _
            & "AND  SISMEDDETL.IT_CODE   =MEDDESC.IT_CODE      " _
            & "AND MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE " _
            & "   AND  MEDDESC.MF_CODE=MEDMANUF.MF_CODE (+) " _
            & "AND SISMEDMAST.SIC_SLNO = ? ORDER BY MEDCATEGORY.MCC_DESC ASC "

            _OleDbCommand.CommandText = sql
            _OleDbCommand.Parameters.Clear()
            ' A `Nothing` issue number is bound as an empty string instead of a null parameter
            ' value.
            _OleDbCommand.Parameters.AddWithValue("?", If(SicSlno, String.Empty))
            Using dataReader As System.Data.OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                DtIssueItemDetails.Load(dataReader)
            End Using
            Return DtIssueItemDetails

        Catch ex As Exception
            ' The log line records the declaring type, the method name, the exception message and
            ' the raw URL of the current web request. The method then returns `Nothing` rather
            ' than rethrowing.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the lines of the indent behind issue `SicSlno` in two groups. Issued = 'Y' rows are
    ''' the lines actually issued, where `STRMEDISSUEDETL` maps the requested item (M1) to the item
    ''' that was given out (M2, reported as ISSITEM/ISSITALIAS). Issued = 'N' rows are indent lines
    ''' that have no entry for this issue in either `STRMEDISSUEDETL` or `SISMEDDETL`. Sorting by
    ''' Issued DESC puts all 'Y' rows before the 'N' rows, and rows within each group are sorted by
    ''' item name.
    ''' </summary>
    Public Function GetStoreIssueItemDetailsFromRequest(ByVal SicSlno As String) As DataTable

        Dim sql As String = ""
        Dim DtIssueItemDetails As New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' Both branches of the `UNION ALL` must list the same number of columns in the same
            ' order, so any new column has to be added to both branches. BALREQQTY is the
            ' requested quantity minus the supplied quantity, so 10 requested and 6 supplied gives
            ' 4. The unit-of-measure columns fall back to type 'N' and to the plain quantity when
            ' they are null. In the 'N' branch, batch and expiry are null, MRP and AMOUNT are 0,
            ' MCC_BATCHRQD is fixed to 'Y', and the rate comes from `MEDDESC.ITN_LPRATE` instead
            ' of the issue line. Its ISSITEM scalar subqueries use `ROWNUM=1`, so they pick one
            ' mapping when several exist.
            sql = "SELECT * " _
                & "FROM " _
                & "  (SELECT 'Y' Issued, " _
                & "    MEDCATEGORY.MCC_DESC MEDCAT, " _
                & "    M1.ITC_DESC ITEMNAME, " _
                & "    M1.ITC_ALIAS, " _
                & "    M1.ITC_PURTYPE, " _
                & "    M2.ITC_DESC ISSITEM, " _
                & "    M2.ITC_ALIAS ISSITALIAS, " _
                & "    STRMEDDETL.SRN_QTY REQQTY, " _
                & "    SISMEDDETL.ITC_BATCHNO BATCHNO, " _
                & "    SISMEDDETL.ITD_EXPDATE EXPDATE, " _
                & "    SISMEDDETL.SIN_QTY ISSUEDQTY, " _
                & "    (SISMEDDETL.SIN_STQOH - SISMEDDETL.SIN_QTY ) BALQTY, " _
                & "       (STRMEDDETL.SRN_QTY - STRMEDDETL.SRN_SUPQTY) BALREQQTY, " _
                & "    SISMEDDETL.ITN_MRP MRP, " _
                & "    (SISMEDDETL.ITN_MRP*SISMEDDETL.SIN_QTY)AMOUNT, " _
                & "    STRMEDMAST.SRD_DATE REQDATE, " _
                & "    STRMEDMAST.SR_NO INDENTNO,STRMEDMAST.SRC_REQUEST REQBY, " _
                & "    NVL(SISMEDDETL.SIC_UOMTYPE,'N') SIC_UOMTYPE, " _
                & "    NVL(SISMEDDETL.SIN_UOMQTY,SISMEDDETL.SIN_QTY) SIN_UOMQTY, " _
                & "    NVL(STRMEDDETL.SRC_UOMTYPE,'N') SRC_UOMTYPE, " _
                & "    NVL(STRMEDDETL.SRN_UOMQTY,STRMEDDETL.SRN_QTY) SRN_UOMQTY, " _
                & "    MEDCATEGORY.MCC_BATCHRQD MCC_BATCHRQD,nvl(SISMEDDETL.ITN_ORIGINALMRP,0) ITN_ORIGINALMRP,  " _
                & "    PSRACKMAST.RKC_DESC,MEDMANUF.MFC_DESC,nvl(SISMEDDETL.ITN_PRATE,0) ITN_PRATE,SISMEDDETL.tx_code,TAX.TXN_PURPER,TAX.TXN_SALPER " _
                & "  FROM SISMEDMAST, " _
                & "    SISMEDDETL, " _
                & "    MEDDESC M1, " _
                & "    MEDDESC M2, " _
                & "    STRMEDMAST, " _
                & "    STRMEDDETL, " _
                & "    MEDCATEGORY, " _
                & "    STRMEDISSUEDETL, " _
                & "    PSTMEDDETL, " _
                & "    PSRACKMAST ,MEDMANUF,TAX " _
                & "  WHERE SISMEDMAST.SIC_SLNO = SISMEDDETL.SIC_SLNO " _
                & "  AND SISMEDMAST.SR_NO      =STRMEDMAST.SRC_SLNO(+) " _
                & "  AND STRMEDMAST.SRC_SLNO   =STRMEDDETL.SRC_SLNO(+) " _
                & "  AND M1.IT_CODE          = STRMEDISSUEDETL.IT_CODE " _
                & "  AND M2.IT_CODE          = STRMEDISSUEDETL.SMC_ISSITCODE " _
                & "  AND M1.MC_CODE          =MEDCATEGORY.MC_CODE " _
                & "  AND SISMEDDETL.tx_code  =TAX.tx_code(+) " _
                & "  AND SISMEDMAST.SIC_SLNO=? " _
                & "  AND strmeddetl.src_slno = " _
                & "    (SELECT sr_no FROM SISMEDMAST WHERE SIC_SLNO=? " _
                & "    ) " _
                & "  AND strmeddetl.IT_CODE           =STRMEDISSUEDETL.IT_CODE " _
                & "  AND STRMEDISSUEDETL.SIC_SLNO     =SISMEDDETL.SIC_SLNO " _
                & "  AND STRMEDISSUEDETL.src_slno     =SISMEDMAST.sr_no " _
                & "  AND STRMEDISSUEDETL.SMC_ISSITCODE=SISMEDDETL.IT_CODE " _
                & "  AND SISMEDDETL.IT_CODE           = PSTMEDDETL.IT_CODE " _
                & "  AND SISMEDDETL.ST_CODE           = PSTMEDDETL.ST_CODE " _
                & "  AND PSTMEDDETl.RK_CODE           = PSRACKMAST.RK_CODE(+) " _
                & " AND  M1.MF_CODE=MEDMANUF.MF_CODE (+) " _
                & "  UNION ALL " _
                & "  SELECT 'N' Issued, " _
                & "    MEDCATEGORY.MCC_DESC MEDCAT, " _
                & "    MEDDESC.ITC_DESC ITEMNAME, " _
                & "    ITC_ALIAS, " _
                & "    MEDDESC.ITC_PURTYPE, " _
                & "    (SELECT M1.ITC_DESC " _
                & "    FROM STRMEDISSUEDETL, " _
                & "      MEDDESC M1 " _
                & "    WHERE STRMEDISSUEDETL.SRC_SLNO   =STRMEDMAST.SRC_SLNO " _
                & "    AND STRMEDISSUEDETL.IT_CODE      =STRMEDDETL.IT_CODE " _
                & "    AND STRMEDISSUEDETL.SMC_ISSITCODE=M1.IT_CODE AND ROWNUM=1 " _
                & "    ) ISSITEM, " _
                & "    (SELECT M1.ITC_ALIAS " _
                & "    FROM STRMEDISSUEDETL, " _
                & "      MEDDESC M1 " _
                & "    WHERE STRMEDISSUEDETL.SRC_SLNO   =STRMEDMAST.SRC_SLNO " _
                & "    AND STRMEDISSUEDETL.IT_CODE      =STRMEDDETL.IT_CODE " _
                & "    AND STRMEDISSUEDETL.SMC_ISSITCODE=M1.IT_CODE AND ROWNUM=1 " _
                & "    ) ISSITALIAS, " _
                & "    STRMEDDETL.SRN_QTY REQQTY, " _
                & "    NULL BATCHNO, " _
                & "    NULL EXPDATE, " _
                & "    STRMEDDETL.SRN_SUPQTY ISSUEDQTY, " _
                & "    STRMEDDETL.SRN_QTY BALQTY, " _
                & "       (STRMEDDETL.SRN_QTY - STRMEDDETL.SRN_SUPQTY) BALREQQTY, " _
                & "    0 MRP, " _
                & "    0 AMOUNT, " _
                & "    STRMEDMAST.SRD_DATE REQDATE, " _
                & "    STRMEDMAST.SR_NO INDENTNO,STRMEDMAST.SRC_REQUEST REQBY , " _
                & "   'N' SIC_UOMTYPE, " _
                & "    0 SIN_UOMQTY, " _
                & "    NVL(STRMEDDETL.SRC_UOMTYPE,'N') SRC_UOMTYPE, " _
                & "    NVL(STRMEDDETL.SRN_UOMQTY,STRMEDDETL.SRN_QTY) SRN_UOMQTY, " _
                & "   'Y' MCC_BATCHRQD,nvl(MEDDESC.ITN_ORIGINALMRP,0) ITN_ORIGINALMRP,'' RKC_DESC,MEDMANUF.MFC_DESC,nvl(MEDDESC.ITN_LPRATE,0) ITN_PRATE,MEDDESC.tx_code,TAX.TXN_PURPER,TAX.TXN_SALPER " _
                & "  FROM MEDDESC , " _
                & "    STRMEDMAST, " _
                & "    STRMEDDETL, " _
                & "    MEDCATEGORY,MEDMANUF,TAX " _
                & "  WHERE STRMEDMAST.SRC_SLNO =STRMEDDETL.SRC_SLNO(+) " _
                & "  AND STRMEDDETL.IT_CODE    =MEDDESC.IT_CODE " _
                & "  AND MEDDESC.MC_CODE       =MEDCATEGORY.MC_CODE " _
                & "  AND MEDDESC.tx_code       =TAX.tx_code(+) " _
                & "  AND strmeddetl.src_slno   = " _
                & "    (SELECT sr_no FROM SISMEDMAST WHERE SIC_SLNO=? " _
                & "    ) " _
                & "  AND strmeddetl.IT_CODE NOT IN " _
                & "    (SELECT STRMEDISSUEDETL.IT_CODE " _
                & "    FROM STRMEDISSUEDETL " _
                & "    WHERE SIC_SLNO=? " _
                & "    ) " _
                & "  AND strmeddetl.IT_CODE NOT IN " _
                & "    (SELECT SISMEDDETL.IT_CODE FROM SISMEDDETL WHERE SIC_SLNO=? " _
                & "    ) " _
                & "  AND  MEDDESC.MF_CODE=MEDMANUF.MF_CODE (+) " _
                & "  ) " _
                & "ORDER BY Issued DESC, " _
                & "  ITEMNAME ASC"

            _OleDbCommand.CommandText = sql
            _OleDbCommand.Parameters.Clear()
            ' The SQL has five positional placeholders, and all of them take the same issue
            ' number. In order they are: the issue filter in the first branch, the indent lookup
            ' in the first branch, the indent lookup in the second branch, the `STRMEDISSUEDETL`
            ' exclusion and the `SISMEDDETL` exclusion. A change to the placeholder count must
            ' change this loop bound too.
            For paramIndex As Integer = 1 To 5
                _OleDbCommand.Parameters.AddWithValue("?", If(SicSlno, String.Empty))
            Next
            Using dataReader As System.Data.OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                DtIssueItemDetails.Load(dataReader)
            End Using
            Return DtIssueItemDetails

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the lines of issue `SicSlno` in entry order (`SIN_ORDER`). It adds store parameters,
    ''' issuing user, indent quantity, rack and manufacturer to each line. The `users`, indent, rack
    ''' and manufacturer joins are outer, but `pstparam` is joined on the store code without `(+)`,
    ''' so only lines whose store has a `pstparam` row are returned. `druglic` is always an
    ''' empty-string column.
    ''' </summary>
    Public Function GetDirectStoreIssueItemDetails(ByVal SicSlno As String, Optional ByVal amountType As String = "M") As DataTable
        Dim sql As String = ""
        Dim DtIssueItemDetails As New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            sql = " SELECT MEDCATEGORY.MCC_BATCHRQD BATCHRQD, " _
            & "         MEDCATEGORY.MCC_ALIAS MEDCAT, " _
            & "         MEDDESC.ITC_DESC ITEMNAME, " _
            & "         SISMEDDETL.ITC_BATCHNO BATCHNO, " _
            & "         SISMEDDETL.ITD_EXPDATE EXPDATE, " _
            & "         SISMEDDETL.SIN_QTY ISSUEDQTY, " _
            & "(SISMEDDETL.SIN_STQOH - SISMEDDETL.SIN_QTY ) BALQTY, " _
            & "SISMEDDETL.ITN_MRP MRP, "
            ' Only the exact value "M" (the default) prices AMOUNT at MRP, and any other value
            ' uses the purchase rate. With quantity 3, MRP 10 and purchase rate 8, "M" gives 30
            ' and "P" gives 24.
            If amountType = "M" Then
                sql &= "(SISMEDDETL.ITN_MRP*SISMEDDETL.SIN_QTY)AMOUNT, "
            Else
                sql &= "(SISMEDDETL.ITN_PRATE*SISMEDDETL.SIN_QTY)AMOUNT, "
            End If
            ' This part of the string is appended after the AMOUNT expression, so the column order
            ' is the same for either `amountType`.
            sql = sql & "         SISMEDDETL.IT_CODE, " _
            & "         SISMEDDETL.ITN_PRATE, " _
            & "         SISMEDDETL.ITN_STRIP, " _
            & "         SISMEDDETL.ITN_PACK, " _
            & "         SISMEDDETL.ITC_PURTYPE, " _
            & "         SISMEDDETL.ITC_MRPTYPE, " _
            & "         SISMEDDETL.OU_CODE, " _
            & "         SISMEDDETL.ST_CODE, " _
            & "         SISMEDDETL.ITN_ORIGINALMRP, " _
            & "         SISMEDDETL.SI_NO, " _
            & "         SISMEDDETL.SID_DATE, " _
            & "         pstparam.psc_siamt, " _
            & "         sismedmast.SIC_ISSUEDBY,STRMEDMAST.SR_NO INDENTNO, " _
            & "         sismedmast.SIC_RECVDBY, " _
            & "         sismedmast.US_CODE, " _
            & "         meddesc.itc_desc, " _
            & "         medcategory.MCC_ALIAS, " _
            & "         users.USC_ALIAS, " _
            & "         pstparam.psc_desc, " _
            & "         SISMEDDETL.ITC_BATCHNO, " _
            & "         SISMEDDETL.SIN_STQOH, " _
            & "         SISMEDDETL.SIN_ORDER, " _
            & "         '' druglic, " _
            & "         NVL (strmeddetl.srn_qty, 0) srn_qty, " _
            & "         STRMEDMAST.SRD_DATE, " _
            & "  NVL(SISMEDDETL.SIC_UOMTYPE,'N') SIC_UOMTYPE, " _
            & "  NVL(SISMEDDETL.SIN_UOMQTY,SISMEDDETL.SIN_QTY) SIN_UOMQTY, " _
            & "  MEDDESC.ITC_ALIAS,PHAMEDDETL.RK_CODE, PSRACKMAST.RKC_DESC,MEDMANUF.MFC_DESC  " _
            & "    FROM SISMEDDETL, " _
            & "         pstparam, " _
            & "         sismedmast, " _
            & "         meddesc, " _
            & "         medcategory, " _
            & "         users, " _
            & "         strmeddetl, " _
            & "         strmedmast,PHAMEDDETL,PSRACKMAST , MEDMANUF " _
            & "   WHERE     (SISMEDDETL.SIC_SLNO = ?) " _
            & "         AND sismedmast.sic_slno = sismeddetl.sic_slno " _
            & "         AND pstparam.st_code = SISMEDDETL.st_code " _
            & "         AND meddesc.it_code = SISMEDDETL.it_code " _
            & "         AND meddesc.mc_code = medcategory.MC_CODE " _
            & "         AND users.us_code(+) = sismedmast.US_CODE " _
            & "         AND STRMEDDETL.SRC_SLNO(+) = sismeddetl.sr_no " _
            & "         AND strmeddetl.it_code(+) = SISMEDDETL.it_code " _
            & "         AND STRMEDDETL.SRC_SLNO = STRMEDMAST.SRC_SLNO(+) " _
            & "         AND  PHAMEDDETL.IT_CODE(+) = SISMEDDETL.IT_CODE " _
            & "          AND PHAMEDDETL.OU_CODE(+) = SISMEDDETL.OU_CODE   " _
            & "          AND PHAMEDDETL.RK_CODE = PSRACKMAST.RK_CODE(+)   " _
            & "          AND  MEDDESC.MF_CODE=MEDMANUF.MF_CODE (+) " _
            & "ORDER BY SISMEDDETL.SIN_ORDER "


            _OleDbCommand.CommandText = sql
            _OleDbCommand.Parameters.Clear()
            ' The single placeholder is the `SISMEDDETL.SIC_SLNO` filter at the start of the
            ' `WHERE` clause.
            _OleDbCommand.Parameters.AddWithValue("?", If(SicSlno, String.Empty))
            Using dataReader As System.Data.OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                DtIssueItemDetails.Load(dataReader)
            End Using
            Return DtIssueItemDetails

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region 'End Print 

#Region"Supply Evaluation"
    ''' <summary>
    ''' Replaces the whole `VENDOREVAL_MAST` table with `dataList` inside one transaction. If the
    ''' delete or any insert fails, the rollback keeps the previous rows and the method returns
    ''' `False`. An empty list leaves the table empty and still returns `True`.
    ''' </summary>
    Public Function SaveSupplyerEvaluationParameters(ByVal dataList As List(Of StoreSupplyerEvalParametersMaster)) As Boolean
        Dim sql As String = ""
        Dim oTrans As Data.OleDb.OleDbTransaction = Nothing
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The transaction must be assigned to the command before the first statement runs, so
            ' the delete and the inserts commit or roll back together.
            oTrans = _sqlCon.BeginTransaction()
            _OleDbCommand.Transaction = oTrans

            ' Every existing row is removed; the method does not merge with or update the current
            ' rows.
            sql = "delete  from VENDOREVAL_MAST"
            _OleDbCommand.CommandText = sql
            _OleDbCommand.ExecuteNonQuery()

            For Each prmObj As StoreSupplyerEvalParametersMaster In dataList
                sql = "insert into VENDOREVAL_MAST(VMN_WEIGHTAGE,VMN_RANGETO,VMN_RANGEFROM,VMC_TYPE)  values(?,?,?,?)"
                _OleDbCommand.CommandText = sql
                _OleDbCommand.Parameters.Clear()
                ' The values bind positionally to the insert's column list: weightage, then
                ' `ToVal` into `VMN_RANGETO`, then `FromVal` into `VMN_RANGEFROM`, then type. The
                ' range "to" value is therefore added before the "from" value.
                _OleDbCommand.Parameters.AddWithValue("?", prmObj.WeitageVal)
                _OleDbCommand.Parameters.AddWithValue("?", prmObj.ToVal)
                _OleDbCommand.Parameters.AddWithValue("?", prmObj.FromVal)
                ' A `Nothing` type is stored as an empty string.
                _OleDbCommand.Parameters.AddWithValue("?", If(prmObj.Type, String.Empty))
                _OleDbCommand.ExecuteNonQuery()
            Next

            ' Commit runs only after every insert has succeeded. An exception from any insert
            ' jumps to the `Catch` block before this line.
            oTrans.Commit()
            Return True
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' `oTrans` is still `Nothing` when the failure happened before `BeginTransaction`,
            ' such as while opening the connection, and then there is nothing to roll back.
            If oTrans IsNot Nothing Then
                If oTrans IsNot Nothing Then oTrans.Rollback()
            End If
            Return False
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every evaluation parameter row as a DataTable, or `Nothing` after a logged failure.
    ''' </summary>
    Public Function LoadSupplyerEvaluationParameters() As DataTable
        Dim dlist As List(Of StoreSupplyerEvalParametersMaster)
        Dim sql As String = ""
        Dim dtParameters As New DataTable
        dlist = New List(Of StoreSupplyerEvalParametersMaster)
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon

            ' Rows are grouped by `VMC_TYPE`, and within each type they are sorted by
            ' `VMN_RANGEFROM` ascending, so each type's ranges come back from the lowest start
            ' upwards.
            sql = "select * from VENDOREVAL_MAST order by VENDOREVAL_MAST.VMC_TYPE,VENDOREVAL_MAST.VMN_RANGEFROM ASC"

            _OleDbCommand.CommandText = sql
            Using dataReader As System.Data.OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                dtParameters.Load(dataReader)
            End Using

            Return dtParameters

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region

#Region "Single Quotation"

    ''' <summary>
    ''' Builds a DataSet with two tables for the comma-separated item codes in `ItemCodes`.
    ''' "QuoMaster" holds each quotation (number, supplier code and name, serial) that has at least
    ''' one active detail line for any listed item. "QuoDetail" holds the rate of each active detail
    ''' line for those items, with a null rate reported as 0. Both queries are limited to the
    ''' head-office code held in the session under "HoCode". A detail line whose `quc_active` is
    ''' null counts as active.
    ''' </summary>
    Public Function GetSingleQuotations(ByVal ItemCodes As String) As DataSet
        Dim sql As String = ""
        Dim dtList As New DataSet
        Dim daQuoMaster As OleDb.OleDbDataAdapter = Nothing

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            ' The codes are split and unquoted first so that each one can be bound as its own
            ' parameter.
            Dim itemCodeList As List(Of String) = SplitItemCodes(ItemCodes.Trim)
            ' Builds one `?` per code, so three codes give "?,?,?" for the `IN` list.
            Dim itemPlaceholders As String = String.Join(",", itemCodeList.ConvertAll(Function(c) "?").ToArray())

            sql = " SELECT qu_no, " _
                & "       su_code, " _
                & "       (SELECT SUPPLIER.SUC_NAME " _
                & "          FROM supplier " _
                & "         WHERE SUPPLIER.SU_CODE = QUOTATIONMAST.SU_CODE) " _
                & "          SUC_NAME,quc_slno " _
                & "  FROM quotationmast " _
                & " WHERE quc_slno IN " _
                & "          (SELECT quc_slno " _
                & "             FROM quotationdetl "

            ' The `IN` list's placeholders come before the head-office placeholder, so the item
            ' codes must be added before the session value.
            sql &= "            WHERE it_code IN (" & itemPlaceholders & ") AND NVL (quc_active, 'Y') = 'Y' )  and quotationmast.quc_mhcode=?"


            _OleDbCommand.CommandText = sql
            daQuoMaster = New OleDb.OleDbDataAdapter(sql.Trim, _sqlCon)
            For Each itemCode As String In itemCodeList
                daQuoMaster.SelectCommand.Parameters.AddWithValue("?", itemCode)
            Next
            ' `Convert.ToString` turns a missing session value into an empty string.
            daQuoMaster.SelectCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            daQuoMaster.Fill(dtList, "QuoMaster")

            sql = " SELECT nvl(qun_rate,0) qun_rate,it_code,quc_slno " _
                & "             FROM quotationdetl "

            ' This query has the same placeholder layout as the master query, so the parameters
            ' are added in the same order: item codes first, then the head-office code.
            sql &= "            WHERE it_code IN (" & itemPlaceholders & ") AND NVL (quc_active, 'Y') = 'Y' and quotationdetl.QUC_MHCODE=? "

            daQuoMaster = New OleDb.OleDbDataAdapter(sql.Trim, _sqlCon)
            For Each itemCode As String In itemCodeList
                daQuoMaster.SelectCommand.Parameters.AddWithValue("?", itemCode)
            Next
            daQuoMaster.SelectCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))

            daQuoMaster.Fill(dtList, "QuoDetail")

            Return dtList

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Close()
            _sqlCon.Dispose()
            dtList.Dispose()
            If daQuoMaster IsNot Nothing Then
                daQuoMaster.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated list into bare codes. Each part is trimmed and empty parts are
    ''' dropped. One enclosing pair of single quotes is removed, and doubled quotes inside are
    ''' turned back into one. For example, " 'A01', B02 ,,'O''X' " gives A01, B02 and O'X.
    ''' </summary>
    Private Shared Function SplitItemCodes(ByVal itemCodes As String) As List(Of String)
        Dim codes As New List(Of String)
        ' The split happens before any quote handling, so a quoted code cannot contain a comma.
        ' "'A,B'" becomes 'A and B', and neither part is unquoted because each has a quote at only
        ' one end.
        For Each part As String In itemCodes.Split(","c)
            Dim code As String = part.Trim()
            If code.Length = 0 Then Continue For
            ' A part must have at least two characters to count as quoted, so a lone "'" is kept
            ' as it is.
            If code.Length >= 2 AndAlso code.StartsWith("'") AndAlso code.EndsWith("'") Then
                code = code.Substring(1, code.Length - 2).Replace("''", "'")
            End If
            codes.Add(code)
        Next
        Return codes
    End Function
#End Region

End Class
