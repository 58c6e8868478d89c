' Reads sales and parameter data that drive a pharmacy store's reorder levels, and writes new
' levels back, through OLE DB commands against an Oracle database. The read methods compute each
' item's sold quantity over a date range and scale the average daily quantity by caller-supplied
' day counts, or list the item codes that had sales in that range. The save methods update
' PSTMEDDETL for each item and add a matching APPLOG row, all inside one transaction. Several
' queries read HoCode and UserCode from the ASP.NET session, and every error path logs the current
' request's RawUrl, so these methods need an active HttpContext. Every SQL parameter is a
' positional "?", so the order of AddWithValue calls must follow the order of the placeholders in
' the text.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Partial Public Class PharmacyStoreDAL

#Region "Get Last Monthly Process Date"
    'purpose   : CheckMonthlyProcessDate
    Public Function CheckMonthlyProcessDate(StoreCode As String) As DataTable
        ' Returns a one-row table holding the earliest ITD_MONDATE recorded for the store. MIN
        ' without GROUP BY always yields exactly one row, so a store with no rows still gets one
        ' row whose value is DBNull.
        Dim dt As New DataTable
        Dim ClsAppSettings As New AppSettings
        Dim OleDbCommand As New OleDbCommand
        Dim sqlCon As New OleDbConnection
        Dim ReadyToReturn As DataTable
        Dim strSQL As String = ""

        Try
            sqlCon.ConnectionString = ClsAppSettings.GetConnectionString
            sqlCon.Open()
            OleDbCommand.Connection = sqlCon

            strSQL = " SELECT MIN (ITD_MONDATE) "
            strSQL += "  FROM MONPSTCLOSESTOCK "
            strSQL += " WHERE ST_CODE = ? "
            OleDbCommand.CommandText = strSQL
            OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
            Using dr As OleDb.OleDbDataReader = OleDbCommand.ExecuteReader
                dt.Load(dr)
            End Using

            ReadyToReturn = dt
        Catch ex As Exception
            ' On any error the method logs and returns Nothing instead of throwing; the Finally
            ' block still disposes the command and connection after this Return.
            ClsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            sqlCon.Dispose()
        End Try
        Return ReadyToReturn
    End Function
#End Region

    ''' <summary>
    ''' Turns a comma-separated list, possibly written as quoted SQL literals, into raw values for
    ''' IN-list parameters. For example "'A01', 'B''X' ,C" gives A01, B'X and C. Empty parts are
    ''' kept, and Nothing or "" gives a single empty string, so the list is never empty.
    ''' </summary>
    Private Function SplitInListValues(ValueList As String) As List(Of String)
        Dim values As New List(Of String)
        For Each part As String In If(ValueList, "").Split(","c)
            Dim value As String = part.Trim()
            ' The length check stops a lone quote, which both starts and ends with "'", from
            ' reaching Substring with a negative length. That value is kept unchanged.
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2).Replace("''", "'")
            End If
            values.Add(value)
        Next
        Return values
    End Function

    ''' <summary>
    ''' Builds the IN-list markers, for example Count 3 gives "?, ?, ?". Count 0 gives "" because
    ''' the loop does not run, but SplitInListValues always supplies at least one value.
    ''' </summary>
    Private Function GetInListPlaceholders(Count As Integer) As String
        Dim placeholders As New List(Of String)
        For i As Integer = 1 To Count
            placeholders.Add("?")
        Next
        Return String.Join(", ", placeholders.ToArray())
    End Function

#Region "Get ITEMS  For ReOrderUpdate By Item Category"
    '   purpose: GetItemsByCategoryForReOrderUpdate

    Public Function GetItemsByCategoryForReOrderUpdate(StoreCode As String, MedCat As String, FromDate As String, ToDate As String, MaxDay As Integer, MinDay As Integer, MaxReOrderDay As Integer, MedReOrderDay As Integer, MinReOrderDay As Integer) As DataTable
        ' Runs two queries on one connection. The first gets the day span of the range, and the
        ' second sums non-cancelled sales quantity per item and rack for the given categories and
        ' store. It then turns that sum into MINSTOCK, MAXSTOCK, MINROL, MEDROL and MAXROL by
        ' multiplying the daily average by MinDay, MaxDay, MinReOrderDay, MedReOrderDay and
        ' MaxReOrderDay. Rows are ordered by category description and then item description.
        Dim dt As New DataTable
        Dim ClsAppSettings As New AppSettings
        Dim OleDbCommand As New OleDbCommand
        Dim sqlCon As New OleDbConnection
        Dim ReadyToReturn As DataTable
        Dim strSQL As String = ""

        Dim nDateDifference As Integer

        Try
            sqlCon.ConnectionString = ClsAppSettings.GetConnectionString
            sqlCon.Open()
            OleDbCommand.Connection = sqlCon

            ' Oracle date subtraction yields a number of days. With ToDate 30 days after FromDate,
            ' DATEDIFF is 30, and the same date for both gives 0.
            strSQL = " SELECT TO_DATE (?, 'dd/MM/yyyy') "
            strSQL += "       - TO_DATE (?, 'dd/MM/yyyy') "
            strSQL += "          DATEDIFF "
            strSQL += "  FROM DUAL "

            OleDbCommand.CommandText = strSQL
            OleDbCommand.Parameters.AddWithValue("?", If(ToDate, ""))
            OleDbCommand.Parameters.AddWithValue("?", If(FromDate, ""))
            ' ExecuteScalar returns an Object that is converted to Integer implicitly. Oracle
            ' treats an empty string as NULL, so a missing date yields DBNull here, the conversion
            ' throws, and the method returns Nothing through the Catch block.
            nDateDifference = OleDbCommand.ExecuteScalar

            ' Each result row is one item and rack combination. Only items with at least one
            ' qualifying sale row in the range appear, because every table is inner-joined.
            strSQL = "  SELECT MEDDESC.ITC_DESC, "
            strSQL += "         MEDDESC.ITN_PACK, "
            strSQL += "         MEDDESC.ITN_STRIP, "
            strSQL += "         MEDCATEGORY.MCC_DESC, "
            strSQL += "         SUM (SISMEDDETL.SIN_QTY) QTY, "
            ' VB evaluates + before &, so the divisor text is nDateDifference + 1. For example,
            ' dates 30 days apart give a divisor of 31, and a same-day range gives 1.
            ' With QTY 62 and MinDay 7, MINSTOCK is 62 / 31
            ' * 7 = 14. Oracle does not round these results.
            strSQL += "         ( (SUM (SISMEDDETL.SIN_QTY)) / " & nDateDifference + 1 & ") * " & MinDay & " MINSTOCK,  "
            strSQL += "         ( (SUM (SISMEDDETL.SIN_QTY)) / " & nDateDifference + 1 & ") *  " & MaxDay & " MAXSTOCK,  "
            strSQL += "         ( (SUM (SISMEDDETL.SIN_QTY)) / " & nDateDifference + 1 & ") *  " & MinReOrderDay & " MINROL,  "
            strSQL += "         ( (SUM (SISMEDDETL.SIN_QTY)) / " & nDateDifference + 1 & ") *  " & MaxReOrderDay & " MAXROL,  "
            strSQL += "         ( (SUM (SISMEDDETL.SIN_QTY)) / " & nDateDifference + 1 & ") *  " & MedReOrderDay & " MEDROL,  "
            strSQL += "          SISMEDDETL.IT_CODE, "
            strSQL += " PSTMEDDETL.RK_CODE RACK "
            strSQL += "    FROM MEDCATEGORY, "
            strSQL += "         MEDDESC, "
            strSQL += "         SISMEDDETL, "
            strSQL += "         medstore, "
            strSQL += " PSTMEDDETL "
            strSQL += "   WHERE     (MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE) "
            strSQL += "         AND (medstore.IT_CODE = MEDDESC.IT_CODE) "
            ' SIC_MHCODE is bound to the session HoCode, so only sales rows for the current
            ' session's code are summed.
            strSQL += "         AND (SISMEDDETL.IT_CODE = MEDDESC.IT_CODE) AND SISMEDDETL.SIC_MHCODE=?"
            ' These TO_DATE calls get the same date-only strings as the difference query, so the
            ' upper bound is midnight at the start of the day after ToDate.
            strSQL += "         AND (SISMEDDETL.SID_DATE >= TO_DATE (?, "
            strSQL += "                                                   'dd/MM/yyyy hh24:mi:ss') "
            strSQL += "              AND SISMEDDETL.SID_DATE < TO_DATE (?, "
            strSQL += "                                                   'dd/MM/yyyy hh24:mi:ss') + 1) "
            ' The category list is split before its placeholders are written, so the number of "?"
            ' markers matches the number of category parameters added later.
            Dim medCatCodes As List(Of String) = SplitInListValues(MedCat)
            strSQL += "         AND (MEDDESC.MC_CODE IN (" & GetInListPlaceholders(medCatCodes.Count) & ")) "
            strSQL += "         AND medstore.st_code = ? "
            ' A NULL auto-reorder flag counts as 'Y' and is included. A NULL item status counts as
            ' 'N' and is excluded. A NULL cancel flag counts as not cancelled.
            strSQL += "         AND NVL (itc_autoreordupd, 'Y') = 'Y' "
            strSQL += "         AND NVL (MEDDESC.itc_status, 'N') = 'Y' "
            strSQL += "         AND nvl(sismeddetl.sic_cancel,'N')='N' "
            strSQL += "         AND sismeddetl.st_code = ?"
            ' Joining PSTMEDDETL on item and store drops items that have no PSTMEDDETL row for
            ' this store. Because RK_CODE is grouped, an item with several rack rows produces one
            ' row per rack, each carrying the full quantity sum.
            strSQL += " AND SISMEDDETL.IT_CODE = PSTMEDDETL.IT_CODE "
            strSQL += " AND SISMEDDETL.ST_CODE= PSTMEDDETL.ST_CODE "
            strSQL += " GROUP BY MEDDESC.ITC_DESC, "
            strSQL += "         MEDCATEGORY.MCC_DESC, "
            strSQL += "         MEDDESC.ITN_PACK, "
            strSQL += "         MEDDESC.ITN_STRIP, "
            strSQL += "         SISMEDDETL.IT_CODE, "
            strSQL += " PSTMEDDETL.RK_CODE "
            strSQL += " ORDER BY MEDCATEGORY.MCC_DESC, MEDDESC.ITC_DESC "
            OleDbCommand.CommandText = strSQL
            ' Clear is needed because the command still holds the two date parameters of the
            ' DATEDIFF query. Without it the positional binding would shift.
            OleDbCommand.Parameters.Clear()
            ' Binding order mirrors the placeholders: HoCode, FromDate, ToDate, each category
            ' code, then StoreCode for medstore and again for sismeddetl.
            OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
            OleDbCommand.Parameters.AddWithValue("?", If(FromDate, ""))
            OleDbCommand.Parameters.AddWithValue("?", If(ToDate, ""))
            For Each medCatCode As String In medCatCodes
                OleDbCommand.Parameters.AddWithValue("?", medCatCode)
            Next
            OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
            OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))

            ' Load copies all rows into the DataTable before the reader closes, so the table stays
            ' usable after the connection is disposed.
            Using dr As OleDb.OleDbDataReader = OleDbCommand.ExecuteReader
                dt.Load(dr)
            End Using

            ReadyToReturn = dt
        Catch ex As Exception
            ClsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            sqlCon.Dispose()
        End Try
        Return ReadyToReturn
    End Function
#End Region

#Region "Get ITEMS  For ReOrderUpdate By Item Category. Quantity is taken as zero"
    '   purpose: GetItemsByCategoryForReOrderUpdateAsZero

    Public Function GetItemsByCategoryForReOrderUpdateAsZero(StoreCode As String, MedCat As String, FromDate As String, ToDate As String) As DataTable
        ' Computes the same day span as the aggregate query. It then returns only the distinct
        ' item codes that had non-cancelled sales in the range for the given categories and store,
        ' matching on PSTMEDDETL, medstore and the auto-reorder flag. Unlike the aggregate query,
        ' it places no condition on MEDDESC.itc_status.
        Dim dt As New DataTable
        Dim ClsAppSettings As New AppSettings
        Dim OleDbCommand As New OleDbCommand
        Dim sqlCon As New OleDbConnection
        Dim ReadyToReturn As DataTable
        Dim strSQL As String = ""

        Dim nDateDifference As Integer

        Try
            sqlCon.ConnectionString = ClsAppSettings.GetConnectionString
            sqlCon.Open()
            OleDbCommand.Connection = sqlCon

            strSQL = " SELECT TO_DATE (?, 'dd/MM/yyyy') "
            strSQL += "       - TO_DATE (?, 'dd/MM/yyyy') "
            strSQL += "          DATEDIFF "
            strSQL += "  FROM DUAL "

            OleDbCommand.CommandText = strSQL
            OleDbCommand.Parameters.AddWithValue("?", If(ToDate, ""))
            OleDbCommand.Parameters.AddWithValue("?", If(FromDate, ""))
            nDateDifference = OleDbCommand.ExecuteScalar

            If nDateDifference = 0 Then
                nDateDifference = 1
            End If

            ' DISTINCT collapses the many sale rows of one item into a single IT_CODE row.
            strSQL = "SELECT distinct MEDDESC.IT_CODE"
            strSQL += "    FROM MEDCATEGORY, "
            strSQL += "         MEDDESC, "
            strSQL += "         SISMEDDETL, "
            strSQL += "         PSTMEDDETL,medstore "
            strSQL += "   WHERE     (MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE) "
            strSQL += "         AND (medstore.IT_CODE = MEDDESC.IT_CODE) "
            strSQL += "  AND SISMEDDETL.IT_CODE = PSTMEDDETL.IT_CODE "
            strSQL += "  AND SISMEDDETL.ST_CODE= PSTMEDDETL.ST_CODE "
            strSQL += "         AND (SISMEDDETL.IT_CODE = MEDDESC.IT_CODE) AND SISMEDDETL.SIC_MHCODE=?"
            strSQL += "         AND (SISMEDDETL.SID_DATE >= TO_DATE (?, "
            strSQL += "                                                   'dd/MM/yyyy hh24:mi:ss') "
            strSQL += "              AND SISMEDDETL.SID_DATE < TO_DATE (?, "
            strSQL += "                                                   'dd/MM/yyyy hh24:mi:ss') + 1) "
            Dim medCatCodes As List(Of String) = SplitInListValues(MedCat)
            strSQL += "         AND (MEDDESC.MC_CODE IN (" & GetInListPlaceholders(medCatCodes.Count) & ")) "
            strSQL += "         AND medstore.st_code = ? "
            strSQL += "         AND NVL (itc_autoreordupd, 'Y') = 'Y' "
            strSQL += "         AND nvl(sismeddetl.sic_cancel,'N')='N' "
            strSQL += "         AND sismeddetl.st_code = ?"

            OleDbCommand.CommandText = strSQL
            OleDbCommand.Parameters.Clear()
            ' Same positional order as the aggregate query: HoCode, FromDate, ToDate, category
            ' codes, then StoreCode twice.
            OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
            OleDbCommand.Parameters.AddWithValue("?", If(FromDate, ""))
            OleDbCommand.Parameters.AddWithValue("?", If(ToDate, ""))
            For Each medCatCode As String In medCatCodes
                OleDbCommand.Parameters.AddWithValue("?", medCatCode)
            Next
            OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
            OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))

            Using dr As OleDb.OleDbDataReader = OleDbCommand.ExecuteReader
                dt.Load(dr)
            End Using

            ReadyToReturn = dt
        Catch ex As Exception
            ClsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            sqlCon.Dispose()
        End Try
        Return ReadyToReturn
    End Function
#End Region

#Region "GetReOrderParams"
    '   purpose: GetReOrderParams

    Public Function GetReOrderParams(StoreCode As String) As DataTable
        ' Returns the store's configured day counts from pstparam for the current session's
        ' HoCode. NVL turns a NULL day count into 0. The table holds one row per matching pstparam
        ' row and is empty when none match.
        Dim strSQL As String = ""
        Dim storeDt As New DataTable

        Dim ReadyToReturn As DataTable
        Try
            ' This method works through the class-level _sqlCon, _OleDbCommand and _appSetting
            ' fields instead of locals, and disposes them in Finally. Overlapping calls on one
            ' instance would therefore share one connection and command.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strSQL = " SELECT NVL (psn_min_days, 0) psn_min_days, "
            strSQL += "       NVL (psn_max_days, 0) psn_max_days, "
            strSQL += "       NVL (psn_remin_days, 0) psn_remin_days, "
            strSQL += "       NVL (psn_remed_days, 0) psn_remed_days, "
            strSQL += "       NVL (psn_remax_Days, 0) psn_remax_Days "
            strSQL += "  FROM pstparam "
            strSQL += " WHERE st_code = ? AND PSTPARAM.PSC_MHCODE=? "

            _OleDbCommand.CommandText = strSQL
            ' Clear drops any parameters left on the shared command by an earlier use.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))

            Using dr As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                storeDt.Load(dr)
            End Using

            ReadyToReturn = storeDt

        Catch ex As Exception
            ' As in the other readers, errors are logged through the shared _appSetting and turned
            ' into a Nothing result.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
        Return ReadyToReturn
    End Function

#End Region

#Region "Re-order updation"
    'function     : SaveReOrderUpdation
    'parameter    : ReOrderUpdationList, StoreCode

    Public Function SaveReOrderUpdation(ByVal ReOrderUpdationList As List(Of ReOrderUpdationStoreDTO), StoreCode As String)
        ' Writes new reorder levels and a rack code for each item, then logs each change in
        ' APPLOG, all in a single transaction. There is no declared return type, so the Boolean
        ' result is returned as Object: True after commit, False after rollback.
        Dim ClsAppSettings As New AppSettings
        Dim dtInward As New DataTable
        Dim OleDbCommand As New OleDbCommand
        Dim sqlCon As New OleDbConnection
        Dim dtStkInfo As New DataTable
        Dim StrSql As String = ""
        Dim stkstrSql As String = "", StkstrFields As String = ""

        Dim OleDbTrans As OleDb.OleDbTransaction
        ' The connection is opened and the transaction begun outside Try. A failure here reaches
        ' the caller as an exception, with no logging and no False result.
        sqlCon.ConnectionString = ClsAppSettings.GetConnectionString
        sqlCon.Open()
        OleDbCommand.Connection = sqlCon
        OleDbTrans = sqlCon.BeginTransaction()
        OleDbCommand.Transaction = OleDbTrans

        Try
            ' An empty list runs no statements, commits an empty transaction and returns True.
            For Each item In ReOrderUpdationList

                ' An item with no PSTMEDDETL row for the store updates zero rows without error,
                ' and its APPLOG row is still inserted.
                StrSql = " UPDATE PSTMEDDETL "
                StrSql += "   SET ITN_MAXQTY = ?, "
                StrSql += "       ITN_MINQTY = ?, "
                StrSql += "       ITN_REMINLVL = ?, "
                StrSql += "       ITN_REMEDLVL = ?, "
                StrSql += "       ITN_REMAXLVL = ?, "
                StrSql += " RK_CODE = ? "
                StrSql += " WHERE IT_CODE = ? AND ST_CODE = ? "
                OleDbCommand.CommandText = StrSql
                OleDbCommand.Parameters.Clear()
                ' Mapping by position: MaxQty to ITN_MAXQTY, MinQty to ITN_MINQTY, MinReQty to
                ' ITN_REMINLVL, MedReQty to ITN_REMEDLVL, MaxReQty to ITN_REMAXLVL, then RackCode,
                ' ItemCode and StoreCode.
                OleDbCommand.Parameters.AddWithValue("?", item.MaxQty)
                OleDbCommand.Parameters.AddWithValue("?", item.MinQty)
                OleDbCommand.Parameters.AddWithValue("?", item.MinReQty)
                OleDbCommand.Parameters.AddWithValue("?", item.MedReQty)
                OleDbCommand.Parameters.AddWithValue("?", item.MaxReQty)
                OleDbCommand.Parameters.AddWithValue("?", If(item.RackCode, ""))
                OleDbCommand.Parameters.AddWithValue("?", If(item.ItemCode, ""))
                OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
                OleDbCommand.ExecuteNonQuery()

                ' The sixteen columns take fixed literals except the seven "?" values, which are
                ' APC_DOCNO, PT_NO, US_CODE, CREATED_US_CODE, apc_mhcode, apc_machine and
                ' apc_osuser, in that order.
                StrSql = " INSERT INTO APPLOG (APC_MODULE, "
                StrSql += "                    APD_DATE, "
                StrSql += "                    APC_DOCNO, "
                StrSql += "                    APD_DOCDATE, "
                StrSql += "                    APC_TYPE, "
                StrSql += "                    APC_BEFORE, "
                StrSql += "                    APC_ACTION, "
                StrSql += "                    APC_AFTER, "
                StrSql += "                    PT_NO, "
                StrSql += "                    US_CODE, "
                StrSql += "                    APC_REASON, "
                StrSql += "                    CREATED_US_CODE, "
                StrSql += "                    apc_mhcode, "
                StrSql += "                    apc_machine, "
                StrSql += "                    apc_osuser, "
                StrSql += "                    apc_modulefrom) "
                StrSql += "     VALUES ('PS', "
                StrSql += "             SYSDATE, "
                StrSql += "             ?, "
                ' APD_DOCDATE holds only the web server's current calendar date, built as a
                ' dd/MM/yyyy string. APD_DATE holds the database server's SYSDATE with its time.
                StrSql += "             TO_DATE('" & New ClassDbFunctions().GetDateString(DateTime.Now, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                StrSql += "             'Reorder level updation', "
                StrSql += "             'Reorder level updation', "
                StrSql += "             'M', "
                StrSql += "             'Reorder level updation', "
                StrSql += "             ?, "
                StrSql += "             ?, "
                StrSql += "             'Reorder level updation', "
                StrSql += "             ?, "
                StrSql += "             ?, "
                StrSql += "             ?, "
                StrSql += "             ?, "
                ' apc_modulefrom records "Store Ver. " followed by the application's version
                ' number.
                StrSql += "             'Store Ver. " & ClsAppSettings.GetVersionNumber().ToString() & "'"
                StrSql += "               )"
                OleDbCommand.CommandText = StrSql
                OleDbCommand.Parameters.Clear()
                ' ItemCode fills both APC_DOCNO and PT_NO, and the session UserCode fills both
                ' US_CODE and CREATED_US_CODE. HoCode, the GetClientIPAddress value and the server
                ' process's Environment.UserName follow.
                OleDbCommand.Parameters.AddWithValue("?", If(item.ItemCode, ""))
                OleDbCommand.Parameters.AddWithValue("?", If(item.ItemCode, ""))
                OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
                OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
                OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
                OleDbCommand.Parameters.AddWithValue("?", If(ClsAppSettings.GetClientIPAddress, ""))
                OleDbCommand.Parameters.AddWithValue("?", Environment.UserName)
                OleDbCommand.ExecuteNonQuery()

            Next

            ' Commit happens only after every item's update and log insert have succeeded, so the
            ' batch applies all at once or not at all.
            OleDbTrans.Commit()
            sqlCon.Close()

            Return True
        Catch ex As Exception
            ' Rollback discards the updates and log rows of every earlier item in the list, not
            ' just the one that failed.
            OleDbTrans.Rollback()
            ClsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            OleDbCommand.Dispose()
            sqlCon.Dispose()
        End Try

    End Function

    'function     : SaveReOrderUpdationAsZero
    ' To save the reorder levels of the items as zero

    Public Function SaveReOrderUpdationAsZero(ByVal ReOrderUpdationList As List(Of ReOrderUpdationStoreDTO), StoreCode As String)
        ' Uses the same transaction and logging flow as SaveReOrderUpdation, but sets all five
        ' quantity and level columns to zero and leaves RK_CODE untouched. Only ItemCode is read
        ' from each DTO.
        Dim ClsAppSettings As New AppSettings
        Dim dtInward As New DataTable
        Dim OleDbCommand As New OleDbCommand
        Dim sqlCon As New OleDbConnection
        Dim dtStkInfo As New DataTable
        Dim StrSql As String = ""
        Dim stkstrSql As String = "", StkstrFields As String = ""

        Dim OleDbTrans As OleDb.OleDbTransaction
        sqlCon.ConnectionString = ClsAppSettings.GetConnectionString
        sqlCon.Open()
        OleDbCommand.Connection = sqlCon
        OleDbTrans = sqlCon.BeginTransaction()
        OleDbCommand.Transaction = OleDbTrans

        Try
            For Each item In ReOrderUpdationList

                StrSql = " UPDATE PSTMEDDETL "
                ' The zeros are written as the quoted literal '0', which Oracle converts when
                ' assigning to the columns. Only item and store are bound as parameters.
                StrSql += "   SET ITN_MAXQTY = '" & 0 & "', "
                StrSql += "       ITN_MINQTY = '" & 0 & "', "
                StrSql += "       ITN_REMINLVL = '" & 0 & "', "
                StrSql += "       ITN_REMEDLVL = '" & 0 & "', "
                StrSql += "       ITN_REMAXLVL = '" & 0 & "' "
                StrSql += " WHERE IT_CODE = ? AND ST_CODE = ? "
                OleDbCommand.CommandText = StrSql
                OleDbCommand.Parameters.Clear()
                OleDbCommand.Parameters.AddWithValue("?", If(item.ItemCode, ""))
                OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
                OleDbCommand.ExecuteNonQuery()

                ' The APPLOG row uses the same fixed texts as SaveReOrderUpdation, so log entries
                ' from the two save methods look the same.
                StrSql = " INSERT INTO APPLOG (APC_MODULE, "
                StrSql += "                    APD_DATE, "
                StrSql += "                    APC_DOCNO, "
                StrSql += "                    APD_DOCDATE, "
                StrSql += "                    APC_TYPE, "
                StrSql += "                    APC_BEFORE, "
                StrSql += "                    APC_ACTION, "
                StrSql += "                    APC_AFTER, "
                StrSql += "                    PT_NO, "
                StrSql += "                    US_CODE, "
                StrSql += "                    APC_REASON, "
                StrSql += "                    CREATED_US_CODE, "
                StrSql += "                    apc_mhcode, "
                StrSql += "                    apc_machine, "
                StrSql += "                    apc_osuser, "
                StrSql += "                    apc_modulefrom) "
                StrSql += "     VALUES ('PS', "
                StrSql += "             SYSDATE, "
                StrSql += "             ?, "
                StrSql += "             TO_DATE('" & New ClassDbFunctions().GetDateString(DateTime.Now, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                StrSql += "             'Reorder level updation', "
                StrSql += "             'Reorder level updation', "
                StrSql += "             'M', "
                StrSql += "             'Reorder level updation', "
                StrSql += "             ?, "
                StrSql += "             ?, "
                StrSql += "             'Reorder level updation', "
                StrSql += "             ?, "
                StrSql += "             ?, "
                StrSql += "             ?, "
                StrSql += "             ?, "
                StrSql += "             'Store Ver. " & ClsAppSettings.GetVersionNumber().ToString() & "'"
                StrSql += "               )"
                OleDbCommand.CommandText = StrSql
                OleDbCommand.Parameters.Clear()
                OleDbCommand.Parameters.AddWithValue("?", If(item.ItemCode, ""))
                OleDbCommand.Parameters.AddWithValue("?", If(item.ItemCode, ""))
                OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
                OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
                OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
                OleDbCommand.Parameters.AddWithValue("?", If(ClsAppSettings.GetClientIPAddress, ""))
                OleDbCommand.Parameters.AddWithValue("?", Environment.UserName)
                OleDbCommand.ExecuteNonQuery()

            Next

            OleDbTrans.Commit()
            sqlCon.Close()

            Return True
        Catch ex As Exception
            ' Any failure undoes the zeroing and logging of every item in the batch before
            ' returning False.
            OleDbTrans.Rollback()
            ClsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            OleDbCommand.Dispose()
            sqlCon.Dispose()
        End Try

    End Function
#End Region

End Class
