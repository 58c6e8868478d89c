' Reads and writes pharmacy store stock and purchase-order data in an Oracle database through
' OleDb, using positional ? parameters whose order must match the placeholders in each SQL string.
' Each read method uses the class's _sqlCon and _OleDbCommand in the same way: it sets the
' connection string, opens, runs one command, and loads a DataTable or scalar. On error it logs
' through _appSetting.SaveTextToFile and returns Nothing, and it disposes both objects in Finally.
' SaveMultipleStockAdjustment instead builds its own connection, command and AppSettings and wraps
' every entry of its list in one transaction. As a result, a failure on any entry also undoes the
' entries saved before it. The batch lookups return a category's batch-required flag and past
' batches with no pstmedstock row, while the PO methods count GRN references to a PO and load its
' outstanding lines.
Imports System.Web
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Reflection
Imports System.Web.HttpContext
Imports System.IO

Partial Public Class PharmacyStoreDAL


    ''' <summary>
    ''' Maps Nothing to DBNull.Value so that a parameter bound from a missing DTO value is sent as
    ''' SQL NULL; any other value passes through unchanged.
    ''' </summary>
    Private Shared Function DbValue(value As Object) As Object
        Return If(value, DBNull.Value)
    End Function


#Region "BATCHRQD in MEDCATEGORY"

    ''' <summary>
    ''' Returns the MCC_BATCHRQD values of the medicine category linked to the item through MC_CODE.
    ''' An item with no meddesc or category match yields an empty table, while an error yields
    ''' Nothing, so callers need to handle both cases.
    ''' </summary>
    Public Function GetBatchDetailsForBATCHRQD(ItemCode As String) As DataTable
        Dim strQuery As String = ""
        Dim dt As New DataTable()

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strQuery = " select medcategory.MCC_BATCHRQD from meddesc,medcategory where meddesc.MC_CODE=medcategory.MC_CODE and it_code= ? "

            _OleDbCommand.CommandText = strQuery
            _OleDbCommand.Parameters.Clear()
            ' A Nothing item code is sent as an empty string rather than NULL; OleDb binds by
            ' position, so the empty parameter name has no effect.
            _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(ItemCode, "")

            Using dR As OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(dR)
            End Using

            Return dt

        Catch ex As Exception
            ' Logs the class, method, message and request URL; reading HttpContext.Current here
            ' means the method expects to run inside a web request.
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on success and failure alike, so the shared command and connection are released
            ' after every call; the next call therefore reassigns the connection string and
            ' reopens, as each read method here does.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

#Region "Multiple End User Stock Adjustments"

    ''' <summary>
    ''' Lists batches of one item in one store that appear in recent issue, stock or adjustment
    ''' records but have no row left in pstmedstock. Each batch comes with its tax, supplier, pack
    ''' and batch-required details.
    ''' </summary>
    Public Function GetNilQtyBatchesForMultiStockAdjByItemCode(StoreCode As String, ItemCode As String) As DataTable
        Dim strQuery As String = ""

        Dim dt As New DataTable()

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()

            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon


            ' DISTINCT collapses identical rows from the three sources, so a batch recorded in
            ' several places with the same values appears once.
            strQuery = "SELECT DISTINCT it_code, "
            strQuery += "  itc_docno, "
            strQuery += "  itc_doctype, "
            strQuery += "  itd_docdt, "
            strQuery += "  itc_slno, "
            strQuery += "  itc_batchno, "
            strQuery += "  itd_expdate, "
            strQuery += "  ST_CODE, "
            strQuery += "  A.SU_CODE, "
            strQuery += "  ITC_PURTYPE, "
            strQuery += "  ITN_PRATE, "
            strQuery += "  ITC_MRPTYPE, "
            strQuery += "  ITN_MRP, "
            strQuery += "  ITN_STRIP, "
            strQuery += "  ITN_PACK, "
            strQuery += "  TAX.TX_CODE, "
            strQuery += "  ITN_ORIGINALMRP, "
            ' Every returned row starts with s_flag set to 'N'.
            strQuery += "  'N' s_flag, "
            strQuery += "  TAX.TXN_PURPER, "
            strQuery += "  TAX.TXC_DESC, "
            strQuery += "  TAX.TXN_SALPER, "
            ' QtyInBox is pack times strip, with missing values counted as zero: pack 10 and strip
            ' 15 give 150, while a null pack gives 0.
            strQuery += "  NVL(ITN_PACK,0) * NVL(ITN_STRIP,0) QtyInBox , "
            strQuery += "  SUPPLIER.SUC_NAME,MCC_BATCHRQD "
            strQuery += "FROM "
            strQuery += "  (SELECT it_code, "
            strQuery += "    itc_docno, "
            strQuery += "    itc_doctype, "
            strQuery += "    itd_docdt, "
            strQuery += "    itc_slno, "
            strQuery += "    itc_batchno, "
            strQuery += "    ITD_EXPDATE, "
            strQuery += "    ST_CODE, "
            strQuery += "    SU_CODE, "
            strQuery += "    ITC_PURTYPE, "
            strQuery += "    ITN_PRATE, "
            strQuery += "    ITC_MRPTYPE, "
            strQuery += "    ITN_MRP, "
            strQuery += "    ITN_STRIP, "
            strQuery += "    ITN_PACK, "
            strQuery += "    TX_CODE, "
            strQuery += "    ITN_ORIGINALMRP, "
            ' The batch-required flag is looked up per row from the item's category and is null
            ' when no category row matches.
            strQuery += " (select MCC_BATCHRQD from MEDCATEGORY,meddesc where MEDCATEGORY.MC_CODE=MEDDESC.MC_CODE and MEDDESC.IT_CODE= sismeddetl.IT_CODE ) MCC_BATCHRQD "
            strQuery += "  FROM sismeddetl "
            strQuery += "  WHERE it_code = ? "
            strQuery += "  AND st_code   = ? "
            ' Only records whose sid_date falls within the last 12 months of the database clock
            ' are read. The STKADJPST branch applies the same window on std_date, while pstmedstop
            ' is read with no date limit.
            strQuery += "  AND sid_date >= ADD_MONTHS (SYSDATE, -12) "
            strQuery += "  UNION ALL "
            strQuery += "  SELECT it_code, "
            strQuery += "    itc_docno, "
            strQuery += "    itc_doctype, "
            strQuery += "    itd_docdt, "
            strQuery += "    itc_slno, "
            strQuery += "    itc_batchno, "
            strQuery += "    ITD_EXPDATE, "
            ' A UNION ALL takes its column names from the first branch, so this PSC_STCODE alias
            ' is not visible. The column stays ST_CODE, which the outer join and NOT EXISTS rely
            ' on.
            strQuery += "    ST_CODE PSC_STCODE, "
            strQuery += "    SU_CODE, "
            strQuery += "    ITC_PURTYPE, "
            strQuery += "    ITN_PRATE, "
            strQuery += "    ITC_MRPTYPE, "
            strQuery += "    ITN_MRP, "
            strQuery += "    ITN_STRIP, "
            strQuery += "    ITN_PACK, "
            strQuery += "    TX_CODE, "
            ' This branch supplies 0 for ITN_ORIGINALMRP and reads MCC_BATCHRQD from pstmedstop's
            ' own column rather than from the category lookup.
            strQuery += "    0, MCC_BATCHRQD  "
            strQuery += "  FROM pstmedstop "
            strQuery += "  WHERE it_code = ? "
            strQuery += "  AND st_code   = ? "
            strQuery += "  UNION ALL "
            strQuery += "  SELECT it_code, "
            strQuery += "    itc_docno, "
            strQuery += "    itc_doctype, "
            strQuery += "    itd_docdt, "
            strQuery += "    itc_slno, "
            strQuery += "    itc_batchno, "
            strQuery += "    ITD_EXPDATE, "
            strQuery += "    ST_CODE, "
            strQuery += "    SU_CODE, "
            strQuery += "    ITC_PURTYPE, "
            strQuery += "    ITN_PRATE, "
            strQuery += "    ITC_MRPTYPE, "
            strQuery += "    ITN_MRP, "
            strQuery += "    ITN_STRIP, "
            strQuery += "    ITN_PACK, "
            strQuery += "    TX_CODE, "
            strQuery += "    0 ITN_ORIGINALMRP, "
            strQuery += " (select MCC_BATCHRQD from MEDCATEGORY,meddesc where MEDCATEGORY.MC_CODE=MEDDESC.MC_CODE and MEDDESC.IT_CODE= STKADJPST.IT_CODE ) MCC_BATCHRQD "
            strQuery += "  FROM STKADJPST "
            strQuery += "  WHERE it_code = ? "
            strQuery += "  AND st_code   = ? "
            strQuery += "  AND std_date >= ADD_MONTHS (SYSDATE, -12) "
            strQuery += "  ) a , "
            strQuery += "  TAX, "
            strQuery += "  SUPPLIER "
            ' Inner joins to TAX and SUPPLIER drop any record whose tax or supplier code has no
            ' match.
            strQuery += "WHERE a.TX_CODE=TAX.TX_CODE "
            strQuery += "AND A.SU_CODE  =SUPPLIER.SU_CODE "
            ' A batch is kept only when pstmedstock has no row for the same item, store, batch
            ' number and expiry date. A null batch number or expiry never matches by equality, so
            ' such records are always kept.
            strQuery += "AND NOT EXISTS "
            strQuery += "  (SELECT * "
            strQuery += "  FROM pstmedstock b "
            strQuery += "  WHERE a.it_code   = b.it_code "
            strQuery += "  AND a.ST_CODE     = B.ST_CODE "
            strQuery += "  AND a.itc_batchno = b.itc_batchno "
            strQuery += "  AND a.itd_expdate = b.itd_expdate "
            strQuery += "  )"
            ' Rows are sorted by batch number ascending, then by latest expiry first within each
            ' batch.
            strQuery += "  order by itc_batchno,itd_expdate desc"

            _OleDbCommand.CommandText = strQuery
            _OleDbCommand.Parameters.Clear()
            ' Six positional values are bound: item then store, once for each of the three UNION
            ' branches, in the order they appear in the SQL.
            _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(ItemCode, "")
            _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(StoreCode, "")
            _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(ItemCode, "")
            _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(StoreCode, "")
            _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(ItemCode, "")
            _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(StoreCode, "")

            Using dR As OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(dR)
            End Using

            Return dt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Saves each stock adjustment in the list as a STKADJPST row with a generated serial number,
    ''' then runs PST_PROCESSDATE for that entry's store, all in one transaction. Returns True after
    ''' commit, which includes an empty list where nothing is written, and False after rollback and
    ''' logging.
    ''' </summary>
    Public Function SaveMultipleStockAdjustment(_stockAdjList As List(Of StoreStockAdjustmentDto))
        ' The local _appSetting and _sqlCon shadow the class members of the same names, and
        ' _OleDbCmd is a separate command, so this method neither uses nor disposes the shared
        ' connection and command.
        Dim _appSetting As New AppSettings()
        Dim _sqlCon As New OleDbConnection
        Dim _OleDbCmd As New OleDbCommand
        Dim sqlTran As OleDbTransaction = Nothing

        Dim strQuery As String = ""

        Dim irec As Integer = 0

        strQuery = ""

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()


            _sqlCon.Open()

            _OleDbCmd.Connection = _sqlCon

            ' One transaction covers the whole list: with three entries, nine commands (three
            ' serial lookups, three inserts and three procedure calls) commit or roll back
            ' together.
            sqlTran = _sqlCon.BeginTransaction
            _OleDbCmd.Transaction = sqlTran

            For Each S In _stockAdjList
                Dim ent As StoreStockAdjustmentDto = S

                ' The serial comes from GEN_PST_STKADJ, given the application server's current
                ' year and the entry's MhCode. The year is concatenated into the SQL while MhCode
                ' is bound. The result is stored on the entry and later bound as ST_SLNO.
                strQuery = " SELECT GEN_PST_STKADJ (" & DateTime.Now.Year & ",?) FROM DUAL "

                _OleDbCmd.Parameters.Clear()
                _OleDbCmd.CommandText = strQuery
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = If(ent.MhCode, "")
                ent.StockSlNo = CStr(_OleDbCmd.ExecuteScalar())

                strQuery = " INSERT INTO STKADJPST (IT_CODE, "

                strQuery += "                       ITC_TYPE, "
                strQuery += "                       ITC_BATCHNO, "
                strQuery += "                       ITD_EXPDATE, "
                strQuery += "                       SU_CODE, "
                strQuery += "                       ITN_QTY, "
                strQuery += "                       STC_DESC, "
                strQuery += "                       ITC_PURTYPE, "
                strQuery += "                       ITN_PRATE, "
                strQuery += "                       ITC_MRPTYPE, "
                strQuery += "                       ITN_MRP, "
                strQuery += "                       TX_CODE, "
                strQuery += "                       STK_STCODE, "
                strQuery += "                       ITC_DOCNO, "
                strQuery += "                       ITD_DOCDT, "
                strQuery += "                       ITN_STRIP, "
                strQuery += "                       ITN_PACK, "
                strQuery += "                       US_CODE, "
                strQuery += "                       ST_SLNO, "
                strQuery += "                       STD_DATE, "
                strQuery += "                       ITC_NEW, "
                strQuery += "                       STC_CANCEL, "
                strQuery += "                       ITC_DOCTYPE, "
                strQuery += "                       ITC_SLNO, "
                strQuery += "                       ST_CODE, "
                strQuery += "                       STC_MHCODE, "
                strQuery += "                       STN_PHYSICAL_STOCK,ITN_ORIGINALMRP) "
                strQuery += "     VALUES (?, "
                strQuery += "             ?, "
                strQuery += "             ?, "
                ' Dates travel as dd/MM/yyyy strings produced by ClassDbFunctions.GetDateString
                ' and are parsed back by TO_DATE with the same mask, so the two formats must
                ' change together.
                strQuery += "             TO_DATE(?,'dd/MM/yyyy'), "
                strQuery += "             ?, "
                strQuery += "             ?, "
                strQuery += "             ?, "
                strQuery += "             ?, "
                strQuery += "             ?, "
                strQuery += "             ?, "
                strQuery += "             ?, "
                strQuery += "             ?, "
                strQuery += "             ?, "
                strQuery += "             ?, "

                ' When ItemDocDate is Nothing, a literal NULL replaces this placeholder and the
                ' matching parameter below is skipped. Both checks must stay identical, or every
                ' later positional value shifts by one column.
                If Not IsNothing(ent.ItemDocDate) Then
                    strQuery += "             TO_DATE(?,'dd/MM/yyyy'), "
                Else
                    strQuery += "            NULL, "
                End If


                strQuery += "             ?, "
                strQuery += "             ?, "
                strQuery += "             ?, "
                strQuery += "             ?, "
                ' STD_DATE takes the database clock, and this is the date that the 12-month window
                ' in GetNilQtyBatchesForMultiStockAdjByItemCode compares against.
                strQuery += "             SYSDATE, "
                strQuery += "             ?, "
                strQuery += "             ?, "
                strQuery += "             ?, "
                strQuery += "             ?, "
                strQuery += "             ?, "
                strQuery += "             ?, "
                ' With a document date there are 27 placeholders for 28 columns, with SYSDATE
                ' filling the remaining column; without a document date there are 26.
                strQuery += "             ?,?) "

                _OleDbCmd.Parameters.Clear()

                _OleDbCmd.CommandText = strQuery

                ' Parameters are added in column order. String fields fall back to an empty
                ' string, while numeric and date fields fall back to NULL through DbValue.
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = If(ent.ItemCode, "")
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = If(ent.ItemType, "")
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = If(ent.ItemBatchNo, "")
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = DbValue(New ClassDbFunctions().GetDateString(ent.ItemExpDate, "dd/MM/yyyy"))
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = If(ent.SupplierCode, "")
                ' AddWithValue lets OleDb infer the type from the value, so quantity, rates and
                ' MRPs are sent as their .NET types rather than as VarChar.
                _OleDbCmd.Parameters.AddWithValue("", DbValue(ent.Qty))

                Dim oParaSnoNo As New OleDbParameter("", OleDbType.VarChar)
                oParaSnoNo.Value = DbValue(ent.StcDesc)
                _OleDbCmd.Parameters.Add(oParaSnoNo)

                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = If(ent.PurType, "")
                _OleDbCmd.Parameters.AddWithValue("", DbValue(ent.PurRate))
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = If(ent.MrpType, "")
                _OleDbCmd.Parameters.AddWithValue("", DbValue(ent.Mrp))
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = If(ent.TaxCode, "")
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = If(ent.StkStoreCode, "")
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = If(ent.ItemDocNo, "")
                If Not IsNothing(ent.ItemDocDate) Then
                    _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = DbValue(New ClassDbFunctions().GetDateString(ent.ItemDocDate, "dd/MM/yyyy"))
                End If
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = DbValue(ent.Strip)
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = DbValue(ent.Pack)
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = If(ent.UserCode, "")
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = If(ent.StockSlNo, "")
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = If(ent.ItcNew, "")
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = If(ent.StcCancel, "")
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = If(ent.ItemDocType, "")
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = If(ent.ItemSlNo, "")
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = If(ent.StCode, "")
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = If(ent.MhCode, "")
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = DbValue(ent.PhysicalStock)
                _OleDbCmd.Parameters.AddWithValue("", DbValue(ent.OrgMrp))

                _OleDbCmd.ExecuteNonQuery()

                ' Runs PST_PROCESSDATE for the entry's store inside the same transaction, after
                ' that entry's row is inserted.
                strQuery = "BEGIN PST_PROCESSDATE(SYSDATE,?); END; "
                _OleDbCmd.Parameters.Clear()
                _OleDbCmd.CommandText = strQuery
                _OleDbCmd.Parameters.Add("", OleDbType.VarChar).Value = If(ent.StCode, "")

                Dim irow As Integer = _OleDbCmd.ExecuteNonQuery

                ent = Nothing
            Next

            sqlTran.Commit()
            _sqlCon.Close()

            Return True

        Catch ex As Exception
            ' Rollback undoes every entry inserted so far, so a failure part way through the list
            ' leaves none of it saved.
            If sqlTran IsNot Nothing Then
                If sqlTran IsNot Nothing Then sqlTran.Rollback()
            End If

            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCmd.Dispose()
            _sqlCon.Dispose()

        End Try

    End Function
#End Region

#Region "View PO from PO Incomplete"

    ''' <summary>
    ''' Counts non-cancelled purchase rows of type 'P' whose PDC_DOCNO equals the trimmed PO number,
    ''' with cancellation read from purmast; a count above zero means purchase records already cite
    ''' the PO.
    ''' </summary>
    Function ConfirmPOalreadyWithGRN(Optional ByVal pocslno As String = "") As Integer
        Dim strQuery As String = ""

        Dim dt As New DataTable()
        Dim icount As Integer


        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()

            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon

            strQuery = " select count(*)  from purdetl, purmast "
            strQuery += "where PDC_DOCNO = ? and PDC_TYPE = 'P'  "
            strQuery += "and purdetl.PUC_SLNO = purmast.PUC_SLNO "
            strQuery += "and nvl(purmast.PUC_CANCEL, 'N') = 'N'   "


            _OleDbCommand.CommandText = strQuery
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = Trim(pocslno)

            ' The count(*) result arrives as a provider numeric and is converted implicitly to
            ' Integer.
            icount = _OleDbCommand.ExecuteScalar


            Return icount

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing from an Integer function yields 0, so a failed query reads the
            ' same as a PO with no matching rows.
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Performs the same count against grndetl and grnmast, but reads the cancel flag from the
    ''' detail row instead of the master.
    ''' </summary>
    Function ConfirmPOalreadyWithTempGRN(Optional ByVal pocslno As String = "") As Integer
        Dim strQuery As String = ""

        Dim dt As New DataTable()
        Dim icount As Integer


        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()

            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon

            strQuery = " select count(*)  from grndetl, grnmast "
            strQuery += "where GRC_DOCNO = ? and GRC_TYPE = 'P'  "
            strQuery += "and grnmast.grc_slno = grndetl.grc_slno "
            strQuery += "and nvl(grndetl.GRC_CANCEL, 'N') = 'N' "

            _OleDbCommand.CommandText = strQuery
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = Trim(pocslno)

            icount = _OleDbCommand.ExecuteScalar


            Return icount

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads the lines of one or more purchase orders with item, tax, category and master details,
    ''' plus the balances still to be received. When savedstatus is 'S', all non-cancelled lines are
    ''' returned; any other value returns only lines with outstanding quantity.
    ''' </summary>
    Function GetSelectPOdetails(Optional ByVal PoSlno As String = "", Optional ByVal savedstatus As String = "") As DataTable


        Dim strQuery As String = ""

        Dim dt As New DataTable()

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()

            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon


            strQuery = " SELECT PORDDETL.PO_NO,    "
            strQuery += " PORDDETL.POD_DATE,    "
            strQuery += " PORDDETL.POC_SLNO,    "
            strQuery += " PORDDETL.IT_CODE,    "
            strQuery += " PORDDETL.PDN_QTY,    "
            strQuery += " PORDDETL.PDN_FREE,       "
            strQuery += " PORDDETL.PDN_RATE,    "
            strQuery += " PORDDETL.PDN_MRP,  NVL(PORDDETL.PDN_TAXAMT,0) PDN_TAXAMT ,  "
            strQuery += " PORDDETL.PDN_DISPER,    "
            strQuery += " PORDDETL.PDN_VALUE,    "
            strQuery += " PORDDETL.PDN_DISAMT,    "
            strQuery += " PORDDETL.PDN_SUPQTY,    "
            strQuery += " PORDDETL.PDN_SUPFRQTY,       "
            strQuery += " PORDDETL.POC_CANCEL,  "
            strQuery += " PORDDETL.TX_CODE POTAX, PON_TAXPER, "
            strQuery += " MEDDESC.TX_CODE MEDTAX,    "
            strQuery += " MEDDESC.ITN_LPRATE,     "
            strQuery += " MEDDESC.ITN_MRPACK,    "
            strQuery += " MEDDESC.ITN_MRP,    "
            strQuery += "  MEDDESC.UN_CODE,  (SELECT UNC_ALIAS FROM UOM WHERE MEDDESC.UN_CODE = UOM.UN_CODE )  UNC_ALIAS,  "
            ' Pack and strip fall back to the item master's values when the PO line holds 0 or
            ' null.
            strQuery += " decode(nvl(porddetl.poN_pack,0), 0, meddesc.itn_pack,porddetl.poN_pack)   itn_pack, "
            strQuery += " decode(nvl(porddetl.ITN_strip,0),0, meddesc.ITN_strip,porddetl.itN_strip) ITN_strip, "
            strQuery += " MEDDESC.ITc_mrptype,        "
            strQuery += " DECODE(NVL(porddetl.ITc_purtype,''),'', meddesc.ITc_purtype,porddetl.ITc_purtype) ITc_purtype,        "
            strQuery += " DECODE(NVL(porddetl.ITc_fretype,''),'', meddesc.ITc_fretype,porddetl.ITc_fretype) ITc_fretype,        "
            strQuery += " nvl(TAX.TXN_PURPER,0)  TXN_PURPER, TAX.TXN_SALPER ,    TXC_FREEQTYTAX, TAX.TXC_DESC, TXC_ALIAS, "
            ' The MRP tax percent is reported only when the tax's TXC_purtaxcalforMRP flag is not
            ' 'N'; otherwise it is 0.
            strQuery += " decode(nvl(TAX.TXC_purtaxcalforMRP,'N'),'N',0,nvl(TAX.txn_mrpper,0)) TXN_MRPPER, "
            strQuery += " TAX.TX_CODE  , "
            strQuery += " medcategory.mcc_batchrqd, "
            strQuery += " MEDDESC.ITN_ORIGINALMRP, "
            strQuery += " PORDDETL.ITc_purtype,        "
            strQuery += " PORDDETL.ITc_fretype, "
            strQuery += " nvl(itn_margin,0) itn_margin, "
            strQuery += " nvl(pordmast.POC_IGSTBILL,'N') POC_IGSTBILL, pordmast.PON_IGSTAMT, pordmast.PON_CGSTAMT, pordmast.PON_SGSTAMT, nvl(pordmast.POC_GSTSUPPLIER,'N') POC_GSTSUPPLIER, "
            strQuery += " PORDDETL.PDN_IGSTAMT, PORDDETL.PDN_IGSTPER, PORDDETL.PDN_CGSTAMT, PORDDETL.PDN_CGSTPER, PORDDETL.PDN_SGSTAMT, PORDDETL.PDN_SGSTPER, "
            strQuery += " ITC_MRPLESS_STOCKVAL,  ITC_MARGINREQUIRED,nvl(PON_ACTQTY,0) PON_ACTQTY,nvl(PON_ACTFREE,0) PON_ACTFREE, "
            strQuery += " PORDDETL.pdn_originalmrp, "
            strQuery += " nvl(PORDDETL.poc_taxonmrp,'N') poc_taxonmrp, "
            ' The balance is PDN_QTY minus the supplied quantity converted to the purchase unit.
            ' Type 'N' or null subtracts PDN_SUPQTY directly, 'B' divides it by pack and strip,
            ' and 'P' divides it by strip only, with 0 or null divisors read as 1; any other type
            ' gives null. Example: PDN_QTY 5, type 'B', pack 10, strip 10 and supplied 200 gives 5
            ' - 200/10/10 = 3.
            strQuery += " (PORDDETL.PDN_QTY -  DECODE(NVL(PORDDETL.ITC_PURTYPE,'N'),'N', PORDDETL.PDN_SUPQTY, 'B', "
            strQuery += " PORDDETL.PDN_SUPQTY/DECODE(NVL(PORDDETL.PON_PACK,1),0,1,PORDDETL.PON_PACK) / "
            strQuery += " DECODE(NVL(PORDDETL.ITN_STRIP,0),0,1, PORDDETL.ITN_STRIP),'P',  "
            strQuery += " PORDDETL.PDN_SUPQTY/DECODE(NVL(PORDDETL.ITN_STRIP,0),0,1,PORDDETL.ITN_STRIP))) bal_QTY  , "
            ' The free balance follows the same rule, using ITC_FRETYPE, PDN_FREE and
            ' PDN_SUPFRQTY.
            strQuery += " (PORDDETL.PDN_FREE -  DECODE(NVL(PORDDETL.ITC_FRETYPE,'N'),'N', PORDDETL.PDN_SUPFRQTY, 'B', "
            strQuery += " PORDDETL.PDN_SUPFRQTY/DECODE(NVL(PORDDETL.PON_PACK,0),0,1,PORDDETL.PON_PACK) / "
            strQuery += " DECODE(NVL(PORDDETL.ITN_STRIP,0),0,1, PORDDETL.ITN_STRIP),'P',  "
            strQuery += " PORDDETL.PDN_SUPFRQTY/DECODE(NVL(PORDDETL.ITN_STRIP,0),0,1,PORDDETL.ITN_STRIP))) bal_FREE    , "
            strQuery += "  'N' SEL        , "
            strQuery += "  TO_CHAR(PORDDETL.POD_DATE,'DD/MM/YYYY') NEWDT, "
            strQuery += "  ITC_DESC, MEDDESC.ITC_ALIAS, "
            strQuery += " '' SEARCHTEXT, "
            strQuery += "  pordmast.PO_APPR_USR, NVL(PORDDETL.POC_AMEND,'N') Amended, "
            ' The delivery date comes from the follow-up row with the highest Pon_Itemslno for
            ' this PO and item; when there is none it falls back to the line's T_Dlydate. Either
            ' way it is formatted dd/MM/yyyy.
            strQuery += "To_Char(Nvl((Select Pod_Deldate From Po_Followupdetl Where Poc_Slno = Pordmast.Poc_Slno "
            strQuery += "And Pon_Itemslno = (Select Max(Pon_Itemslno) From Po_Followupdetl "
            strQuery += "Where Poc_Slno = Pordmast.Poc_Slno And Poc_Itcode = Porddetl.It_Code)), Porddetl.T_Dlydate),'dd/MM/yyyy') Deldate, MEDDESC.ITC_HSNCODE "
            strQuery += " FROM PORDDETL,    "
            strQuery += " MEDDESC,    "
            strQuery += " TAX  ,  pordmast, "
            strQuery += " medcategory "
            ' Inner joins drop lines whose item, tax, master or category has no match, and
            ' cancelled lines are excluded.
            strQuery += " WHERE ( MEDDESC.IT_CODE = PORDDETL.IT_CODE ) and   pordmast.POC_SLNO=PORDDETL.POC_SLNO "
            strQuery += "  And Nvl(Porddetl.Poc_Cancel,'N') = 'N' and "
            strQuery += " ( TAX.TX_CODE = PORDDETL.TX_CODE ) and      "
            strQuery += " ( meddesc.mc_code = medcategory.mc_code) and  "

            ' PO serials may be separated by commas or tildes, and one placeholder is generated
            ' per piece: "A,B~C" gives three placeholders, and an empty input still gives one.
            Dim poSlnoList As String() = Trim(PoSlno).Split(New Char() {","c, "~"c})
            strQuery += "  ( PORDDETL.POC_SLNO in  (" + String.Join(",", Enumerable.Repeat("?", poSlnoList.Length)) + ") )    "

            ' For any status other than 'S', only lines whose actual ordered or free quantity
            ' still exceeds what was supplied are kept.
            If savedstatus <> "S" Then
                strQuery += " AND (nvl(PORDDETL.PoN_actQTY,0) > nvl(PORDDETL.PDN_SUPQTY,0) OR   "
                strQuery += "nvl(PORDDETL.PoN_actFREE,0) > nvl(PORDDETL.PDN_SUPFRQTY,0))     "
            End If

            strQuery += "ORDER BY POC_SLNO ,PDN_ORDER         ASC     "

            _OleDbCommand.CommandText = strQuery
            _OleDbCommand.Parameters.Clear()
            ' Values are bound in the same order as the generated placeholders, one per split
            ' piece.
            For Each poSlnoItem As String In poSlnoList
                _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = poSlnoItem
            Next

            Using dR As OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(dR)
            End Using

            Return dt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region
End Class
