' Reads purchase rankings, stock alerts and pending store returns from an Oracle database over OLE
' DB, and marks store-return lines as received. The two dashboard methods open their own
' connection on each call, choose a query from short code letters, and bind the store code and the
' session "HoCode" value as positional parameters. The store-return readers instead use the
' class's shared _sqlCon and _OleDbCommand members, clearing parameters before use and disposing
' both in Finally. UpdateStoreDetails runs all line and header updates in one transaction. On
' failure every method logs through SaveTextToFile and returns Nothing, so callers must check for
' Nothing before using the result.
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Web

Imports Cylaza.Sysatro.CAS.Core
Partial Public Class PharmacyStoreDAL

#Region "Dashboard"
    ''' <summary>
    ''' Picks one of four queries: CompType "I" ranks items and "S" ranks suppliers, and Type
    ''' "COUNT" ranks by number of rows while "COST" ranks by value. Any other combination leaves
    ''' sSql empty. The command is then still executed with that empty text.
    ''' </summary>
    Public Function GetTop10ItemsAndSuppliersForDashboard(ByVal StoreCode As String, ByVal CompType As String, ByVal Type As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objSqlConnection As OleDbConnection = New OleDbConnection()
        Dim objSqlCommand As OleDbCommand = New OleDbCommand
        Dim SqlDataReader As OleDbDataReader
        Dim oDataTable As New DataTable
        Dim oCrDnDataTable As New DataTable
        Dim sSql As String = ""
        Dim sAddItem As String = ""
        Try
            ' A fresh connection is made per call, so nothing here depends on the shared _sqlCon
            ' member used by the store-return methods.
            objSqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            objSqlConnection.Open()
            objSqlCommand.Connection = objSqlConnection
            Select Case CompType
                Case "I"
                    Select Case Type
                        Case "COUNT"
                            ' COUNT joins PURMAST to PURDETL, so it counts purchase detail lines
                            ' per item rather than distinct bills. An item bought on three lines
                            ' of one bill scores 3. The inner ORDER BY runs before the outer
                            ' ROWNUM filter, so the ten rows kept are the ten highest, with ties
                            ' broken by item name ascending.
                            sSql = " SELECT *  FROM (SELECT MEDDESC.ITC_DESC NAME,MEDDESC.ITC_ALIAS ALIASNAME, COUNT (PURMAST.puc_slno) CNT "
                            sSql = sSql & "    FROM PURMAST, PURDETL, MEDDESC "
                            sSql = sSql & "   WHERE     PURDETL.it_code = MEDDESC.it_code "
                            sSql = sSql & "         AND PURMAST.puc_slno = PURDETL.puc_slno"
                            sSql = sSql & "         AND NVL(PURMAST.PUC_CANCEL,'N') = 'N' "
                            sSql = sSql & "         AND PURDETL.ST_CODE = ? "
                            sSql = sSql & "         AND PURDETL.PUC_MHCODE = ?"
                            ' trunc(SYSDATE,'MM') gives the first day of the current month. The
                            ' text round trip pins the lower bound to 00:00:00 and the upper bound
                            ' to today at 23:59:59. On the 15th, for example, the window runs from
                            ' the 1st at 00:00:00 to the 15th at 23:59:59.
                            sSql = sSql & "         AND PURMAST.PUD_DATE >= to_date(to_char(trunc(SYSDATE,'MM'),'DD/MM/YYYY')||' 00:00:00','dd/MM/yyyy hh24:mi:ss')  "
                            sSql = sSql & "         AND PURMAST.PUD_DATE <= to_date(to_char(SYSDATE,'DD/MM/YYYY')||' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                            sSql = sSql & "GROUP BY MEDDESC.ITC_DESC,MEDDESC.ITC_ALIAS "
                            sSql = sSql & "ORDER BY CNT DESC, MEDDESC.ITC_DESC ASC) WHERE ROWNUM <= 10 "
                        Case "COST"
                            ' COST sums stock value times quantity over each item's detail lines.
                            ' Lines of qty 10 at 2.5 and qty 4 at 5 give 25 + 20 = 45 for that
                            ' item.
                            sSql = " SELECT *  FROM (SELECT MEDDESC.ITC_DESC NAME,MEDDESC.ITC_ALIAS ALIASNAME, Sum(PURDETL.PDN_STVAL * PURDETL.PDN_QTY) CNT "
                            sSql = sSql & "    FROM PURMAST, PURDETL, MEDDESC "
                            sSql = sSql & "   WHERE     PURDETL.it_code = MEDDESC.it_code "
                            sSql = sSql & "         AND PURMAST.puc_slno = PURDETL.puc_slno"
                            sSql = sSql & "         AND NVL(PURMAST.PUC_CANCEL,'N') = 'N' "
                            sSql = sSql & "         AND PURDETL.ST_CODE = ? "
                            sSql = sSql & "         AND PURDETL.PUC_MHCODE = ?"
                            sSql = sSql & "         AND PURMAST.PUD_DATE >= to_date(to_char(trunc(SYSDATE,'MM'),'DD/MM/YYYY')||' 00:00:00','dd/MM/yyyy hh24:mi:ss')   "
                            sSql = sSql & "         AND PURMAST.PUD_DATE <= to_date(to_char(SYSDATE,'DD/MM/YYYY')||' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                            sSql = sSql & "GROUP BY MEDDESC.ITC_DESC,MEDDESC.ITC_ALIAS "
                            sSql = sSql & "ORDER BY CNT DESC, MEDDESC.ITC_DESC ASC) WHERE ROWNUM <= 10 "
                        Case Else

                    End Select
                Case "S"
                    Select Case Type
                        Case "COUNT"
                            ' The supplier queries read PURMAST alone, so COUNT here is the number
                            ' of non-cancelled bills per supplier, and the store filter is on the
                            ' master row rather than the detail row.
                            sSql = "   SELECT *  FROM (SELECT SUPPLIER.SUC_NAME NAME,SUPPLIER.SUC_ALIAS ALIASNAME, COUNT (PURMAST.puc_slno) CNT "
                            sSql = sSql & "    FROM PURMAST, SUPPLIER "
                            sSql = sSql & "   WHERE     PURMAST.SU_CODE = SUPPLIER.SU_CODE "
                            sSql = sSql & "         AND PURMAST.ST_CODE = ? "
                            sSql = sSql & "         AND PURMAST.PUC_MHCODE = ? "
                            sSql = sSql & "         AND NVL (PURMAST.PUC_CANCEL, 'N') = 'N' "
                            sSql = sSql & "         AND PURMAST.PUD_DATE >= to_date(to_char(trunc(SYSDATE,'MM'),'DD/MM/YYYY')||' 00:00:00','dd/MM/yyyy hh24:mi:ss')  "
                            sSql = sSql & "         AND PURMAST.PUD_DATE <= to_date(to_char(SYSDATE,'DD/MM/YYYY')||' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                            sSql = sSql & "GROUP BY SUPPLIER.SUC_NAME,SUPPLIER.SUC_ALIAS "
                            sSql = sSql & "ORDER BY CNT DESC, SUPPLIER.SUC_NAME ASC) WHERE ROWNUM <= 10 "
                        Case "COST"
                            ' Supplier COST sums the bill-level PUN_AMOUNT, not line values, so it
                            ' may differ from the item COST totals for the same bills.
                            sSql = "   SELECT *  FROM (SELECT SUPPLIER.SUC_NAME NAME,SUPPLIER.SUC_ALIAS ALIASNAME, sum(PURMAST.PUN_AMOUNT) CNT "
                            sSql = sSql & "    FROM PURMAST, SUPPLIER "
                            sSql = sSql & "   WHERE     PURMAST.SU_CODE = SUPPLIER.SU_CODE "
                            sSql = sSql & "         AND PURMAST.ST_CODE = ? "
                            sSql = sSql & "         AND PURMAST.PUC_MHCODE = ? "
                            sSql = sSql & "         AND NVL (PURMAST.PUC_CANCEL, 'N') = 'N' "
                            sSql = sSql & "         AND PURMAST.PUD_DATE >= to_date(to_char(trunc(SYSDATE,'MM'),'DD/MM/YYYY')||' 00:00:00','dd/MM/yyyy hh24:mi:ss')  "
                            sSql = sSql & "         AND PURMAST.PUD_DATE <= to_date(to_char(SYSDATE,'DD/MM/YYYY')||' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                            sSql = sSql & "GROUP BY SUPPLIER.SUC_NAME,SUPPLIER.SUC_ALIAS "
                            sSql = sSql & "ORDER BY CNT DESC, SUPPLIER.SUC_NAME ASC) WHERE ROWNUM <= 10 "
                        Case Else

                    End Select
                Case Else

            End Select
            objSqlCommand.CommandText = sSql
            ' OLE DB binds "?" markers by position, not by name. The store code must be added
            ' first and the HoCode second, matching the ST_CODE-then-MHCODE order in all four
            ' queries. A Nothing store code is sent as an empty string.
            objSqlCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
            ' Convert.ToString turns a missing session entry into an empty string. This needs a
            ' live web request because it reads HttpContext.Current.
            objSqlCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            SqlDataReader = objSqlCommand.ExecuteReader()
            ' The reader is disposed before the connection is closed, after Load has copied all
            ' rows into the DataTable.
            Using (SqlDataReader)
                oDataTable.Load(SqlDataReader)
            End Using
            objSqlConnection.Close()
            Return oDataTable
        Catch ex As Exception
            ' Logs the class and method name, the message and the request URL. The method then
            ' returns Nothing instead of rethrowing.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                     & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                     & " , Exception: " & ex.Message _
                                     & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                     & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, _
                                      ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after both the Return and the Catch, so the command and connection are
            ' disposed on every path.
            objSqlCommand.Dispose()
            objSqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' TabType "E" lists batches near or past expiry, "M" lists items below their minimum quantity,
    ''' and "O" lists items above their maximum. Other values leave sSql empty, as in the method
    ''' above.
    ''' </summary>
    Public Function GetAlertMessagesForDashboard(ByVal StoreCode As String, ByVal TabType As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objSqlConnection As OleDbConnection = New OleDbConnection()
        Dim objSqlCommand As OleDbCommand = New OleDbCommand
        Dim SqlDataReader As OleDbDataReader
        Dim oDataTable As New DataTable
        Dim oCrDnDataTable As New DataTable
        Dim sSql As String = ""
        Dim sAddItem As String = ""
        Try
            objSqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            objSqlConnection.Open()
            objSqlCommand.Connection = objSqlConnection
            Select Case TabType
                Case "E"
                    ' The DAYS column is built in two steps. The CASE yields -1 when fewer than
                    ' one day remains, the day difference when more than one remains, and NULL
                    ' when exactly one remains. DECODE then maps -1 to 'Expired' and passes
                    ' everything else through as the raw difference. Traced: a difference of 0
                    ' gives 'Expired', 10 gives 10, and 1 gives NULL in the CASE, which then falls
                    ' to the default of 1. Because the first DECODE result is text, Oracle returns
                    ' the whole column as character data.
                    sSql = " SELECT MEDDESC.ITC_DESC,PSTMEDSTOCK.ITC_BATCHNO, "
                    sSql = sSql & "         PSTMEDSTOCK.ITD_EXPDATE, "
                    sSql = sSql & "         DECODE ( "
                    sSql = sSql & "            (CASE "
                    sSql = sSql & "                WHEN TRUNC (PSTMEDSTOCK.ITD_EXPDATE) - TRUNC (SYSDATE) < 1 "
                    sSql = sSql & "                THEN "
                    sSql = sSql & "                   -1 "
                    sSql = sSql & "                WHEN TRUNC (PSTMEDSTOCK.ITD_EXPDATE) - TRUNC (SYSDATE) > 1 "
                    sSql = sSql & "                THEN "
                    sSql = sSql & "                   (TRUNC (PSTMEDSTOCK.ITD_EXPDATE) - TRUNC (SYSDATE)) "
                    sSql = sSql & "             END), "
                    sSql = sSql & "            -1, 'Expired', "
                    sSql = sSql & "            TRUNC (PSTMEDSTOCK.ITD_EXPDATE) - TRUNC (SYSDATE)) "
                    sSql = sSql & "            DAYS "
                    sSql = sSql & "    FROM PSTMEDSTOCK, MEDDESC "
                    ' Only batches that still have stock on hand are listed.
                    sSql = sSql & "   WHERE     PSTMEDSTOCK.IT_CODE = MEDDESC.IT_CODE AND (PSTMEDSTOCK.ITN_QTY > 0)"
                    sSql = sSql & "         AND PSTMEDSTOCK.ST_CODE = ? "
                    sSql = sSql & "         AND PSTMEDSTOCK.PSC_MHCODE = ?"
                    ' The window covers expiry dates from 30 days before today through 30 days
                    ' after. The to_char/to_date round trip drops the time of day from both
                    ' bounds.
                    sSql = sSql & "         AND PSTMEDSTOCK.ITD_EXPDATE >= to_date(to_char(SYSDATE - 30,'DD/MM/YYYY'),'DD/MM/YYYY') "
                    sSql = sSql & "              AND PSTMEDSTOCK.ITD_EXPDATE <= to_date(to_char(SYSDATE + 30,'DD/MM/YYYY'),'DD/MM/YYYY') "
                    sSql = sSql & "ORDER BY PSTMEDSTOCK.ITD_EXPDATE ASC "
                Case "M"
                    ' Rows are items whose quantity on hand is below the minimum, with the highest
                    ' on-hand quantity listed first.
                    sSql = "  SELECT MEDDESC.ITC_DESC, PSTMEDDETL.ITN_QOH, PSTMEDDETL.ITN_MINQTY "
                    sSql = sSql & "    FROM PSTMEDDETL, MEDDESC "
                    sSql = sSql & "   WHERE     PSTMEDDETL.IT_CODE = MEDDESC.IT_CODE "
                    sSql = sSql & "         AND PSTMEDDETL.ITN_QOH < PSTMEDDETL.ITN_MINQTY "
                    sSql = sSql & "         AND PSTMEDDETL.ST_CODE = ? "
                    sSql = sSql & "         AND PSTMEDDETL.PSC_MHCODE = ?"
                    sSql = sSql & "ORDER BY PSTMEDDETL.ITN_QOH DESC "
                Case "O"
                    ' Rows are items holding more than their maximum quantity, again with the
                    ' largest on-hand quantity first.
                    sSql = "  SELECT MEDDESC.ITC_DESC, PSTMEDDETL.ITN_QOH, PSTMEDDETL.ITN_MAXQTY "
                    sSql = sSql & "    FROM PSTMEDDETL, MEDDESC "
                    sSql = sSql & "   WHERE     PSTMEDDETL.IT_CODE = MEDDESC.IT_CODE "
                    sSql = sSql & "         AND PSTMEDDETL.ITN_QOH > PSTMEDDETL.ITN_MAXQTY "
                    sSql = sSql & "         AND PSTMEDDETL.ST_CODE = ? "
                    sSql = sSql & "         AND PSTMEDDETL.PSC_MHCODE = ?"
                    sSql = sSql & "ORDER BY PSTMEDDETL.ITN_QOH DESC "
                Case Else

            End Select
            objSqlCommand.CommandText = sSql
            objSqlCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
            objSqlCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            SqlDataReader = objSqlCommand.ExecuteReader()
            Using (SqlDataReader)
                oDataTable.Load(SqlDataReader)
            End Using
            objSqlConnection.Close()
            Return oDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                     & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                     & " , Exception: " & ex.Message _
                                     & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                     & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, _
                                      ex, "", "")
            ' Unlike the other methods, this one also writes the failing SQL text to the log.
            objAppSettings.SaveTextToFile(sSql, Nothing, "", "")
            Return Nothing
        Finally
            objSqlCommand.Dispose()
            objSqlConnection.Dispose()
        End Try
    End Function
#End Region

#Region "StoreReturn"

    ''' <summary>
    ''' Returns headers of returns not yet received (SMC_MARK 'N') and not cancelled for one store.
    ''' The join to STORERETDETL repeats a header once per line, so DISTINCT collapses those
    ''' repeats. A non-blank itcode keeps only returns that contain that item.
    ''' </summary>
    Public Function GetStoreReturnMasterDetails(ByVal St_Code As String, Optional ByVal itcode As String = "") As DataTable
        Dim sSql As String = ""
        Dim oDt As New DataTable

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' _OleDbCommand is shared by the class, so any parameters left from an earlier call
            ' are removed before new ones are added.
            _OleDbCommand.Parameters.Clear()
            sSql = "    SELECT DISTINCT STORERETMAST.SMC_SLNO,     "
            ' SM_NO is converted to a number, so ORDER BY SM_NO sorts numerically: 9 comes before
            ' 10, whereas as text "10" would sort before "9".
            sSql = sSql & "         to_number(STORERETMAST.SM_NO)SM_NO,     "
            sSql = sSql & "         STORERETMAST.SMD_DATE,     "
            sSql = sSql & "         STORERETMAST.SMC_RETURBY,     "
            sSql = sSql & "         STORERETMAST.SMC_RECVDBY,     "
            sSql = sSql & "         STORERETMAST.SMC_MARK,     "
            sSql = sSql & "         OUTLET.OUC_DESC            ,  "
            sSql = sSql & "         MULTIHOSPITAL.MHC_DESC, MULTIHOSPITAL.MHC_ALIAS,    "
            sSql = sSql & "    STORERETMAST.ST_CODE,STORERETMAST.SMC_ENTREMARKS          "
            sSql = sSql & "    FROM STORERETMAST, MULTIHOSPITAL,STORERETDETL,     "
            sSql = sSql & "    OUTLET "
            sSql = sSql & "WHERE STORERETMAST.SMC_MARK = 'N' AND  "
            sSql = sSql & "STORERETMAST.SMC_SLNO = STORERETDETL.SMC_SLNO AND  "
            sSql = sSql & "OUTLET.OU_CODE = STORERETMAST.OU_CODE AND  "
            sSql = sSql & " STORERETMAST.SMC_MHCODE = MULTIHOSPITAL.MH_CODE AND "
            sSql = sSql & "        nvl(STORERETMAST.SMC_CANCEL,'N') = 'N' and  "
            ' The item marker is written into the text before the store marker, so its parameter
            ' must be added first to keep positional binding aligned. An itcode that is empty or
            ' only spaces skips the filter.
            If itcode.Trim.Length > 0 Then
                sSql = sSql & "STORERETDETL.IT_CODE = ? and "
                _OleDbCommand.Parameters.AddWithValue("?", itcode)
            End If
            sSql = sSql & "STORERETMAST.ST_CODE = ? "
            _OleDbCommand.Parameters.AddWithValue("?", If(St_Code, ""))
            sSql = sSql & "ORDER BY SM_NO,STORERETMAST.SMD_DATE  "
            _OleDbCommand.CommandText = sSql
            Using objOleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                oDt.Load(objOleDbDataReader)
            End Using
            Return oDt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                     & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                     & " , Exception: " & ex.Message _
                                     & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                     & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, _
                                      ex, "", "")
            Return Nothing
        Finally
            ' Parameters are cleared and the shared command and connection disposed on every path,
            ' including after the Return.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' slNo is a comma-separated list of return serial numbers, each optionally wrapped in single
    ''' quotes. Every non-empty entry becomes its own "?" marker and parameter. The result is the
    ''' pending, non-cancelled lines of those returns for the store, with item, category, supplier
    ''' and return number, sorted by item description.
    ''' </summary>
    Public Function GetStoreReturnDetails(ByVal St_Code As String, ByVal slNo As String) As DataTable
        Dim sSql As String = ""
        Dim oDt As New DataTable

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            sSql = " SELECT STORERETDETL.SMC_SLNO, "
            sSql = sSql & "       STORERETDETL.IT_CODE, "
            sSql = sSql & "       MEDDESC.ITC_DESC, "
            sSql = sSql & "       MEDCATEGORY.MCC_ALIAS, "
            ' Categories with no batch-required flag are reported as 'Y'.
            sSql = sSql & "       NVL(MEDCATEGORY.MCC_BATCHRQD,'Y')MCC_BATCHRQD, "
            sSql = sSql & "       STORERETDETL.ITC_BATCHNO, "
            sSql = sSql & "       STORERETDETL.ITD_EXPDATE, "
            sSql = sSql & "       STORERETDETL.ITD_DOCDT, "
            sSql = sSql & "       STORERETDETL.SDN_QTY, "
            sSql = sSql & "       STORERETDETL.ITN_MRP, "
            sSql = sSql & "       STORERETDETL.SMC_MARK, "
            sSql = sSql & "       STORERETDETL.ITC_DOCTYPE, "
            sSql = sSql & "       STORERETDETL.ITC_DOCNO, "
            sSql = sSql & "       STORERETDETL.itc_slno, "
            sSql = sSql & "       STORERETDETL.st_code, "
            sSql = sSql & "       SUPPLIER.SUC_NAME, "
            sSql = sSql & "       STORERETMAST.SM_NO "
            sSql = sSql & "  FROM STORERETDETL, "
            sSql = sSql & "       MEDDESC, "
            sSql = sSql & "       MEDCATEGORY, "
            sSql = sSql & "       SUPPLIER, "
            sSql = sSql & "       STORERETMAST "
            sSql = sSql & " WHERE     (MEDDESC.IT_CODE = STORERETDETL.IT_CODE) "
            sSql = sSql & "       AND (MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE) "
            sSql = sSql & "       AND (SUPPLIER.SU_CODE = STORERETDETL.su_code) "
            sSql = sSql & "       AND (STORERETDETL.SMC_MARK = 'N') "
            ' This test has no NVL, so lines whose cancel flag is NULL are left out. The
            ' master-detail query above treats NULL as not cancelled.
            sSql = sSql & "       AND (STORERETDETL.SMC_CANCEL = 'N') "
            sSql = sSql & "       AND (STORERETDETL.ST_CODE = ?) "
            ' The store parameter goes first because its marker precedes the IN list in the text.
            _OleDbCommand.Parameters.AddWithValue("?", If(St_Code, ""))
            Dim slNoMarkers As New List(Of String)
            For Each slNoValue As String In If(slNo, "").Split(","c)
                Dim slNoItem As String = slNoValue.Trim()
                ' One pair of surrounding quotes is stripped only when both ends carry one. For
                ' example, " 'R1' " becomes R1, while a lone "'" of length 1 is kept and bound as
                ' is.
                If slNoItem.Length >= 2 AndAlso slNoItem.StartsWith("'") AndAlso slNoItem.EndsWith("'") Then
                    slNoItem = slNoItem.Substring(1, slNoItem.Length - 2)
                End If
                ' Empty entries, such as those from trailing or doubled commas, add no marker. For
                ' example, "'R1',,'R2'," yields two markers and the parameters R1 and R2.
                If slNoItem.Length > 0 Then
                    slNoMarkers.Add("?")
                    _OleDbCommand.Parameters.AddWithValue("?", slNoItem)
                End If
            Next
            ' The markers are joined in the same order their parameters were added, so marker
            ' count and parameter count always match.
            sSql = sSql & "       AND (STORERETDETL.SMC_SLNO IN (" & String.Join(",", slNoMarkers.ToArray()) & "))  "
            sSql = sSql & "       AND (STORERETMAST.SMC_SLNO = STORERETDETL.SMC_SLNO) "
            sSql = sSql & "        order by MEDDESC.ITC_DESC "
            _OleDbCommand.CommandText = sSql
            Using objOleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                oDt.Load(objOleDbDataReader)
            End Using

            Return oDt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                     & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                     & " , Exception: " & ex.Message _
                                     & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                     & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, _
                                      ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Expects rows with SmcSlno, ItCode, ItcDocNo and ItcDocType columns. It marks each matching
    ''' return line as received, stamped with the session user code and sysdate. A return header is
    ''' marked only when none of its non-cancelled lines remain unmarked. On success it returns
    ''' True; the Catch has no Return, so a failure returns Nothing.
    ''' </summary>
    Public Function UpdateStoreDetails(ByVal Storedetails As DataTable)
        Dim objAppSettings As New AppSettings

        Dim objSqlConnection As OleDbConnection = New OleDbConnection()
        Dim objSqlCommand As OleDbCommand = New OleDbCommand
        Dim objSqlTransaction As OleDbTransaction = Nothing
        Dim RowAffect As Integer = 0
        Dim sSql As String = ""
        Try
            objSqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            objSqlConnection.Open()
            objSqlCommand.Connection = objSqlConnection
            ' Every update and count below runs on this one transaction, so the counts see the
            ' line updates just made.
            objSqlTransaction = objSqlConnection.BeginTransaction()
            objSqlCommand.Transaction = objSqlTransaction

            Dim view As DataView = New DataView(Storedetails)
            ' ToTable with distinct set to True gives each serial number once, so each return's
            ' lines and header are handled in a single pass.
            Dim distinctValues As DataTable = view.ToTable(True, "SmcSlno")
            Dim rowIns As Integer = 0
            For i As Integer = 0 To distinctValues.Rows.Count - 1
                Dim rowins1 As Integer = 0
                ' The filter wraps the value in quotes as a string literal; a serial of R1 gives
                ' "SmcSlno = 'R1'".
                Dim itemrow() As DataRow = Storedetails.Select("SmcSlno = '" & distinctValues.Rows(i).Item("SmcSlno") & "'")
                For Each item As DataRow In itemrow
                    ' The update is keyed by serial, item, document number and document type, so
                    ' every line matching all four keys is marked, not just one.
                    sSql = "  UPDATE STORERETDETL SET SMC_MARK ='Y',Smc_Markeddate = sysdate,Smc_Markeduscode = ? "
                    sSql = sSql & "WHERE SMC_SLNO = ? AND IT_CODE =?"
                    sSql = sSql & " AND ITC_DOCNO = ?"
                    sSql = sSql & " AND  ITC_DOCTYPE=?"
                    objSqlCommand.CommandText = sSql
                    objSqlCommand.Parameters.Clear()
                    objSqlCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
                    objSqlCommand.Parameters.AddWithValue("?", Convert.ToString(distinctValues.Rows(i).Item("SmcSlno")))
                    objSqlCommand.Parameters.AddWithValue("?", Convert.ToString(item("ItCode")))
                    objSqlCommand.Parameters.AddWithValue("?", Convert.ToString(item("ItcDocNo")))
                    objSqlCommand.Parameters.AddWithValue("?", Convert.ToString(item("ItcDocType")))
                    objSqlCommand.ExecuteNonQuery()
                    rowins1 += 1
                Next
                ' The count includes only lines still unmarked with a cancel flag of exactly 'N'.
                ' For example, in a return of three lines where two are marked now, the count is 1
                ' and the header stays 'N'. A later call that marks the last line brings it to 0.
                sSql = " SELECT count(SMC_SLNO) FROM STORERETDETL WHERE SMC_SLNO =? AND STORERETDETL.SMC_MARK = 'N' AND STORERETDETL.SMC_CANCEL = 'N' "
                objSqlCommand.CommandText = sSql
                objSqlCommand.Parameters.Clear()
                objSqlCommand.Parameters.AddWithValue("?", Convert.ToString(distinctValues.Rows(i).Item("SmcSlno")))
                ' Oracle returns COUNT as a number type, and CInt converts it for the zero test.
                rowIns = CInt(objSqlCommand.ExecuteScalar())
                If rowIns = 0 Then
                    sSql = " UPDATE STORERETMAST SET SMC_MARK ='Y' WHERE SMC_SLNO = ?"
                    objSqlCommand.CommandText = sSql
                    objSqlCommand.Parameters.Clear()
                    objSqlCommand.Parameters.AddWithValue("?", Convert.ToString(distinctValues.Rows(i).Item("SmcSlno")))
                    objSqlCommand.ExecuteNonQuery()
                End If
                rowIns = 0
            Next

            ' The commit comes only after every serial number has been processed, so an error on
            ' any line rolls back all lines and headers from this call.
            objSqlTransaction.Commit()
            objSqlConnection.Close()

            Return True
        Catch ex As Exception
            If objSqlTransaction IsNot Nothing Then
                ' The rollback runs only when the transaction was begun; a failure while opening
                ' the connection leaves objSqlTransaction as Nothing.
                If objSqlTransaction IsNot Nothing Then objSqlTransaction.Rollback()
            End If
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                    & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                    & " , Exception: " & ex.Message _
                                    & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                    & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, _
                                     ex, "", "")
        Finally
            ' The command and connection are disposed after either the commit or the rollback.
            objSqlCommand.Dispose()
            objSqlConnection.Dispose()
        End Try
    End Function

#End Region

End Class
