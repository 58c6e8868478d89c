' Runs Oracle-dialect dashboard queries over OleDb for a pharmacy store. They return recent
' purchase orders filtered by status, purchase and issue totals per month or year, and items
' ranked by quantity issued. Each function follows the same path: open a connection from
' AppSettings.GetConnectionString, pick a SQL text by a type code, bind the session's HoCode and
' the given store code to the positional ? placeholders, and load the reader into a DataTable. No
' state is shared between calls, since each creates and disposes its own connection and command.
' On any exception the error is logged through SaveTextToFile and Nothing is returned, so callers
' must test for Nothing as well as for an empty table.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CoreObject
Imports System.Web
Partial Public Class PharmacyStoreDAL

#Region "Decision Support system"

    ''' <summary>
    ''' Returns the store's purchase orders dated from Days days ago through today, newest first.
    ''' TRUNC on both sides drops the time of day, so Days = 7 covers eight calendar dates counting
    ''' today. A negative Days puts the lower bound after today and yields no rows. Days is written
    ''' into the SQL text rather than bound as a parameter.
    ''' </summary>
    Public Function GetPurchaseOrderForDashboard(ByVal StoreCode As String, ByVal OrderType As String, ByVal Days As Integer) As DataTable

        Dim objDAL As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCMD As New OleDbCommand
        Dim dt As New DataTable
        Dim strSQL As String = ""

        Try
            oConn.ConnectionString = objDAL.GetConnectionString()
            oConn.Open()
            oCMD.Connection = oConn
            ' "RO" applies no close-flag filter, "PO" keeps orders whose POC_CLOSE is null or 'N',
            ' and "CO" keeps only 'Y'. Any other code leaves strSQL empty, so ExecuteReader fails
            ' on the empty CommandText and the method returns Nothing through the Catch.
            Select Case OrderType
                Case "RO"
                    strSQL = " SELECT SUPPLIER.SUC_NAME, "
                    strSQL += "       PORDMAST.PO_NO, "
                    strSQL += "       PORDMAST.POD_EDITDATE,"
                    ' AMOUNT comes back as formatted text, not a number, so a caller that sorts or
                    ' totals it must parse it. Oracle renders a value too wide for the format as
                    ' '#' characters.
                    strSQL += "       TO_CHAR (PORDMAST.PON_AMOUNT, '9,999,999.00') AMOUNT, "
                    strSQL += "       USERS.USC_NAME,PORDMAST.POD_DATE "
                    strSQL += "  FROM PORDMAST, SUPPLIER, USERS "
                    strSQL += " WHERE     PORDMAST.SU_CODE = SUPPLIER.SU_CODE "
                    ' OleDb binds ? placeholders by position and ignores parameter names, so
                    ' parameters must be added in the order the marks appear: HoCode first, then
                    ' StoreCode.
                    strSQL += "       AND PORDMAST.US_CODE = USERS.US_CODE AND PORDMAST.POC_MHCODE=?"
                    strSQL += "       AND PORDMAST.ST_CODE = ? "
                    strSQL += "                   AND TRUNC (PORDMAST.POD_DATE) >= "
                    strSQL += "                          TRUNC (SYSDATE - " & Days & ") "
                    strSQL += "                   AND TRUNC (PORDMAST.POD_DATE) <= TRUNC (SYSDATE) "
                    strSQL += "  ORDER BY PORDMAST.POD_DATE DESC "

                Case "PO"
                    strSQL = " SELECT SUPPLIER.SUC_NAME, "
                    strSQL += "       PORDMAST.PO_NO, "
                    strSQL += "       PORDMAST.POD_EDITDATE, "
                    strSQL += "       TO_CHAR (PORDMAST.PON_AMOUNT, '9,999,999.00') AMOUNT, "
                    strSQL += "       USERS.USC_NAME,PORDMAST.POD_DATE "
                    strSQL += "  FROM PORDMAST, SUPPLIER, USERS "
                    strSQL += " WHERE     PORDMAST.SU_CODE = SUPPLIER.SU_CODE "
                    strSQL += "       AND PORDMAST.US_CODE = USERS.US_CODE AND PORDMAST.POC_MHCODE=?"
                    strSQL += "       AND PORDMAST.ST_CODE = ? "
                    ' NVL makes a null close flag count as open.
                    strSQL += "       AND NVL (PORDMAST.POC_CLOSE, 'N') = 'N' "
                    strSQL += "                   AND TRUNC (PORDMAST.POD_DATE) >= "
                    strSQL += "                          TRUNC (SYSDATE - " & Days & ") "
                    strSQL += "                   AND TRUNC (PORDMAST.POD_DATE) <= TRUNC (SYSDATE) "
                    strSQL += "  ORDER BY PORDMAST.POD_DATE DESC "

                Case "CO"
                    strSQL = " SELECT SUPPLIER.SUC_NAME, "
                    strSQL += "       PORDMAST.PO_NO, "
                    strSQL += "       PORDMAST.POD_EDITDATE, "
                    strSQL += "       TO_CHAR (PORDMAST.PON_AMOUNT, '9,999,999.00') AMOUNT, "
                    strSQL += "       USERS.USC_NAME,PORDMAST.POD_DATE "
                    strSQL += "  FROM PORDMAST, SUPPLIER, USERS "
                    strSQL += " WHERE     PORDMAST.SU_CODE = SUPPLIER.SU_CODE "
                    strSQL += "       AND PORDMAST.US_CODE = USERS.US_CODE AND PORDMAST.POC_MHCODE=?"
                    strSQL += "       AND PORDMAST.ST_CODE = ? "
                    ' Plain equality here means orders with a null POC_CLOSE are in neither "CO"
                    ' nor its complement "PO" treats them as open.
                    strSQL += "       AND PORDMAST.POC_CLOSE = 'Y' "
                    strSQL += "                   AND TRUNC (PORDMAST.POD_DATE) >= "
                    strSQL += "                          TRUNC (SYSDATE - " & Days & ") "
                    strSQL += "                   AND TRUNC (PORDMAST.POD_DATE) <= TRUNC (SYSDATE) "
                    strSQL += "  ORDER BY PORDMAST.POD_DATE DESC "
            End Select

            If strSQL <> "" Then
                ' Convert.ToString turns a missing session value into an empty string, and If
                ' turns a Nothing StoreCode into one. Oracle treats '' as NULL, so either case
                ' matches no rows instead of raising an error.
                oCMD.Parameters.AddWithValue("HoCode", Convert.ToString(HttpContext.Current.Session("HoCode")))
                oCMD.Parameters.AddWithValue("StoreCode", If(StoreCode, ""))
            End If

            oCMD.CommandText = strSQL
            ' Load consumes the whole reader, and the Using block closes the reader before the
            ' connection is closed.
            Using dr As OleDbDataReader = oCMD.ExecuteReader
                dt.Load(dr)
            End Using
            oConn.Close()
            Return dt
        Catch ex As Exception
            objDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " " & _
                                    ", Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                     & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The SQL text is logged in a second entry so the failing statement can be rerun by
            ' hand.
            objDAL.SaveTextToFile(strSQL, Nothing, "", "")
            Return Nothing
        Finally
            ' Finally runs on both the success and failure paths, so the command and connection
            ' are disposed even after an early Return.
            oCMD.Dispose()
            oConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Sums purchase amounts from PURMAST and marked issue amounts from SISMEDMAST per period. It
    ''' then folds them into one row per period with P_Amount and I_AMount columns. Type "M" gives
    ''' one row per month of the current year up to today, and "Y" gives one row per year over
    ''' roughly the last four calendar years. Any other Type fails like an unknown code in
    ''' GetPurchaseOrderForDashboard and returns Nothing.
    ''' </summary>
    Public Function GetPurchaseAndIssueForDashboard(ByVal StoreCode As String, ByVal Type As String) As DataTable

        Dim objDAL As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCMD As New OleDbCommand
        Dim dt As New DataTable
        Dim dr As OleDbDataReader
        Dim dt1 As New DataTable
        Dim strSQL As String = ""
        Dim strSQL1 As String = ""

        Try

            oConn.ConnectionString = objDAL.GetConnectionString()
            oConn.Open()
            oCMD.Connection = oConn
            Select Case Type

                Case "M"
                    strSQL = " SELECT MONTHS, "
                    ' CASE has no ELSE, so a period with purchases but no issues, or the reverse,
                    ' gets DBNull in the missing column rather than 0. The inner NVL only covers
                    ' groups that exist.
                    strSQL += "         SUM (CASE WHEN typ = 'P' THEN amount END) AS P_Amount, "
                    strSQL += "         SUM (CASE WHEN typ = 'I' THEN amount END) AS I_AMount "
                    strSQL += "    FROM (         "
                    ' UNION removes duplicate rows, but no rows can collide because the two
                    ' branches carry different TYP values and each branch is already grouped by
                    ' period.
                    strSQL += "          Select  NVL (SUM (purmast.PUN_AMOUNT), 0) AMOUNT, "
                    ' The period key is text such as 'JAN-YYYY'. This is why the final ORDER BY
                    ' converts it back with TO_DATE: sorting the strings would put APR before JAN.
                    strSQL += "                   TO_CHAR (purmast.PUD_DATE, 'MON-YYYY') MONTHS, "
                    strSQL += "                   'P' TYP "
                    strSQL += "                   from purmast where PURMAST.PUC_MHCODE=?"
                    strSQL += "          and PURMAST.ST_CODE= ? "
                    ' The bounds are built by formatting SYSDATE to text and parsing it back. They
                    ' run from midnight of 1 January of the current year to 23:59:59 today,
                    ' inclusive.
                    strSQL += "         AND PURMAST.PUD_DATE >= to_date(to_char(trunc(SYSDATE,'YYYY'),'DD/MM/YYYY')||' 00:00:00','dd/MM/yyyy hh24:mi:ss')   "
                    strSQL += "         AND PURMAST.PUD_DATE <= to_date(to_char(SYSDATE,'DD/MM/YYYY')||' 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
                    strSQL += "          GROUP BY TO_CHAR (PURMAST.PUD_DATE, 'MON-YYYY')                    "
                    strSQL += "          UNION "
                    strSQL += "            SELECT NVL (SUM (SISMEDMAST.SIN_AMOUNT), 0) AMOUNT, "
                    strSQL += "                   TO_CHAR (SISMEDMAST.SID_DATE, 'MON-YYYY') MONTHS, "
                    strSQL += "                   'I' TYP "
                    strSQL += "              FROM SISMEDMAST "
                    ' Only issues with SIC_MARK = 'Y' are counted, while the purchase branch has
                    ' no matching filter.
                    strSQL += "             WHERE     SISMEDMAST.SIC_MARK = 'Y' "
                    strSQL += "                   AND SISMEDMAST.SIC_MHCODE = ?"
                    strSQL += "                   AND SISMEDMAST.ST_CODE = ? "
                    strSQL += "                  AND SISMEDMAST.SID_DATE >= to_date(to_char(trunc(SYSDATE,'YYYY'),'DD/MM/YYYY')||' 00:00:00','dd/MM/yyyy hh24:mi:ss')   "
                    strSQL += "                  AND SISMEDMAST.SID_DATE <= to_date(to_char(SYSDATE,'DD/MM/YYYY')||' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    strSQL += "          GROUP BY TO_CHAR (SISMEDMAST.SID_DATE, 'MON-YYYY')) "
                    strSQL += "GROUP BY MONTHS "
                    strSQL += "ORDER BY TO_DATE (months, 'MON-YYYY') ASC "

                Case "Y"
                    strSQL = " SELECT MONTHS, "
                    strSQL += "         SUM (CASE WHEN typ = 'P' THEN amount END) AS P_Amount, "
                    strSQL += "         SUM (CASE WHEN typ = 'I' THEN amount END) AS I_AMount "
                    strSQL += "    FROM (         "
                    strSQL += "          Select  NVL (SUM (purmast.PUN_AMOUNT), 0) AMOUNT, "
                    ' Here the column still named MONTHS holds only the year, so callers read the
                    ' same column name for both Types.
                    strSQL += "                   TO_CHAR (purmast.PUD_DATE, 'YYYY') MONTHS, "
                    strSQL += "                   'P' TYP "
                    strSQL += "                   from purmast where PURMAST.PUC_MHCODE=?"
                    strSQL += "          and PURMAST.ST_CODE= ? "
                    ' The start is 1 January of the year containing the date 1095 days ago. This
                    ' is usually three years back, giving up to four yearly rows including the
                    ' current partial year.
                    strSQL += "         AND PURMAST.PUD_DATE >= to_date(to_char(trunc(SYSDATE-(365*3),'YYYY'),'DD/MM/YYYY')||' 00:00:00','dd/MM/yyyy hh24:mi:ss')   "
                    strSQL += "         AND PURMAST.PUD_DATE <= to_date(to_char(SYSDATE,'DD/MM/YYYY')||' 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
                    strSQL += "          GROUP BY TO_CHAR (PURMAST.PUD_DATE, 'YYYY')                    "
                    strSQL += "          UNION "
                    strSQL += "            SELECT NVL (SUM (SISMEDMAST.SIN_AMOUNT), 0) AMOUNT, "
                    strSQL += "                   TO_CHAR (SISMEDMAST.SID_DATE, 'YYYY') MONTHS, "
                    strSQL += "                   'I' TYP "
                    strSQL += "              FROM SISMEDMAST "
                    strSQL += "             WHERE     SISMEDMAST.SIC_MARK = 'Y' "
                    strSQL += "                   AND SISMEDMAST.SIC_MHCODE = ?"
                    strSQL += "                   AND SISMEDMAST.ST_CODE = ? "
                    strSQL += "                  AND SISMEDMAST.SID_DATE >= to_date(to_char(trunc(SYSDATE-(365*3),'YYYY'),'DD/MM/YYYY')||' 00:00:00','dd/MM/yyyy hh24:mi:ss')   "
                    strSQL += "                  AND SISMEDMAST.SID_DATE <= to_date(to_char(SYSDATE,'DD/MM/YYYY')||' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    strSQL += "          GROUP BY TO_CHAR (SISMEDMAST.SID_DATE, 'YYYY')) "
                    strSQL += "GROUP BY MONTHS "
                    strSQL += "ORDER BY TO_DATE (months, 'YYYY') ASC "


            End Select
            ' There are four ? marks, so four values are bound in order: purchase head-office
            ' code, purchase store, issue head-office code, issue store. Reordering these lines
            ' would swap the filters silently.
            If strSQL <> "" Then
                oCMD.Parameters.AddWithValue("HoCode1", Convert.ToString(HttpContext.Current.Session("HoCode")))
                oCMD.Parameters.AddWithValue("StoreCode1", If(StoreCode, ""))
                oCMD.Parameters.AddWithValue("HoCode2", Convert.ToString(HttpContext.Current.Session("HoCode")))
                oCMD.Parameters.AddWithValue("StoreCode2", If(StoreCode, ""))
            End If
            oCMD.CommandText = strSQL
            Using dr1 As OleDbDataReader = oCMD.ExecuteReader
                dt.Load(dr1)
            End Using
            oConn.Close()
            Return dt
        Catch ex As Exception
            objDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " " & _
                                    ", Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                     & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike GetPurchaseOrderForDashboard, this path logs only the exception and not the
            ' SQL text.
            Return Nothing
        Finally
            oCMD.Dispose()
            oConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Ranks items by units issued and returns at most Count rows. Units for each detail line are
    ''' ITN_PACK × ITN_STRIP × SIN_QTY: a line with 10, 1 and 3 adds 30. FsnType "F" lists the
    ''' highest totals first and "S" the lowest. Type picks the date window, and any other FsnType
    ''' fails with Nothing returned.
    ''' </summary>
    Public Function GetFSNAnalysisForDashboard(ByVal StoreCode As String, ByVal FsnType As String, ByVal Type As String, ByVal Count As Integer) As DataTable

        Dim objDAL As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCMD As New OleDbCommand
        Dim dt As New DataTable
        Dim dr As OleDbDataReader
        Dim dt1 As New DataTable
        Dim strSQL As String = ""
        Dim strSQL1 As String = ""

        Try

            oConn.ConnectionString = objDAL.GetConnectionString()
            oConn.Open()
            oCMD.Connection = oConn

            Select Case FsnType


                Case "F" ' FAST MOVING ITEMS

                    ' ROWNUM is applied in the outer query, after the inner ORDER BY. Putting it
                    ' in the inner query would cut rows before they are sorted and return an
                    ' arbitrary Count items.
                    strSQL = " SELECT * "
                    strSQL += "  FROM (  SELECT INITCAP (MEDDESC.ITC_DESC) ITC_DESC, "
                    strSQL += "                 SUM ( "
                    strSQL += "                      SISMEDDETL.ITN_PACK "
                    strSQL += "                    * SISMEDDETL.ITN_STRIP "
                    strSQL += "                    * SISMEDDETL.SIN_QTY) "
                    strSQL += "                    QTY "
                    strSQL += "            FROM SISMEDMAST, SISMEDDETL, MEDDESC "
                    strSQL += "           WHERE     SISMEDMAST.SIC_SLNO = SISMEDDETL.SIC_SLNO "
                    strSQL += "                 AND SISMEDDETL.IT_CODE = MEDDESC.IT_CODE "
                    ' Both the header and the detail line must be uncancelled, and a null cancel
                    ' flag counts as not cancelled.
                    strSQL += "                 AND NVL (SISMEDMAST.SIC_CANCEL, 'N') = 'N' "
                    strSQL += "                 AND SISMEDMAST.SIC_MHCODE = ? "
                    strSQL += "                 AND NVL (SISMEDDETL.SIC_CANCEL, 'N') = 'N' "
                    strSQL += "                 AND SISMEDDETL.ST_CODE = ?"
                    ' Lines with zero or negative quantity are excluded. Items with no issue in
                    ' the window never appear, so the slow list covers only items issued at least
                    ' once.
                    strSQL += "                 AND SISMEDDETL.SIN_QTY > 0 "
                    ' A Type other than "D", "M" or "W" adds no date condition, and the whole
                    ' issue history is ranked.
                    Select Case Type


                        Case "D" 'BASED ON DAY

                            strSQL += "                   AND SISMEDMAST.SID_DATE between "
                            ' "D" runs from midnight today to 23:59:59 today.
                            strSQL += "                          TRUNC (SYSDATE) and to_date(to_char(SYSDATE,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')"

                        Case "M" 'BASED ON MONTH

                            strSQL += "                   AND SISMEDMAST.SID_DATE between "
                            ' "M" is a rolling window from midnight 30 days ago through today, not
                            ' the calendar month.
                            strSQL += "                          TRUNC (SYSDATE)-30 and to_date(to_char(SYSDATE,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')"

                        Case "W" 'BASED ON LAST WEEK ISSUE

                            strSQL += "                   AND SISMEDMAST.SID_DATE between "
                            ' "W" starts at midnight seven days ago and ends at 23:59:59 today.
                            strSQL += "                          TRUNC (SYSDATE)-7 and to_date(to_char(SYSDATE,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')"

                    End Select
                    ' Grouping is on the raw description, so distinct item codes that share a
                    ' description are merged into one row. INITCAP only changes how the name is
                    ' displayed.
                    strSQL += "        GROUP BY MEDDESC.ITC_DESC "
                    ' Ties on QTY are broken alphabetically by description, which keeps the cut at
                    ' Count repeatable.
                    strSQL += "        ORDER BY QTY DESC, MEDDESC.ITC_DESC) "
                    ' Count is written into the text, so Count 0 or less returns no rows and Count
                    ' 10 returns at most ten.
                    strSQL += " WHERE ROWNUM <= " & Count & " "


                Case "S" 'SLOW MOVING ITEMS

                    ' This branch matches the fast-moving one except for the ascending sort below.
                    strSQL = " SELECT * "
                    strSQL += "  FROM (  SELECT INITCAP (MEDDESC.ITC_DESC) ITC_DESC, "
                    strSQL += "                 SUM ( "
                    strSQL += "                      SISMEDDETL.ITN_PACK "
                    strSQL += "                    * SISMEDDETL.ITN_STRIP "
                    strSQL += "                    * SISMEDDETL.SIN_QTY) "
                    strSQL += "                    QTY "
                    strSQL += "            FROM SISMEDMAST, SISMEDDETL, MEDDESC "
                    strSQL += "           WHERE     SISMEDMAST.SIC_SLNO = SISMEDDETL.SIC_SLNO "
                    strSQL += "                 AND SISMEDDETL.IT_CODE = MEDDESC.IT_CODE "
                    strSQL += "                 AND NVL (SISMEDMAST.SIC_CANCEL, 'N') = 'N' "
                    strSQL += "                 AND SISMEDMAST.SIC_MHCODE = ? "
                    strSQL += "                 AND NVL (SISMEDDETL.SIC_CANCEL, 'N') = 'N' "
                    strSQL += "                 AND SISMEDDETL.ST_CODE = ? "
                    strSQL += "                 AND SISMEDDETL.SIN_QTY > 0 "

                    Select Case Type

                        Case "D" 'BASED ON DAY

                            strSQL += "                   AND SISMEDMAST.SID_DATE between "
                            strSQL += "                          TRUNC (SYSDATE) and to_date(to_char(SYSDATE,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')"

                        Case "M" 'BASED ON MONTH

                            strSQL += "                   AND SISMEDMAST.SID_DATE between "
                            strSQL += "                          TRUNC (SYSDATE)-30 and to_date(to_char(SYSDATE,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')"

                        Case "W" 'BASED ON LAST WEEK ISSUE

                            strSQL += "                   AND SISMEDMAST.SID_DATE between "
                            strSQL += "                          TRUNC (SYSDATE)-7 and to_date(to_char(SYSDATE,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                    End Select

                    strSQL += "        GROUP BY MEDDESC.ITC_DESC "
                    ' Ascending order puts the least-issued items first, so Count keeps the
                    ' slowest movers.
                    strSQL += "        ORDER BY QTY ASC, MEDDESC.ITC_DESC) "
                    strSQL += " WHERE ROWNUM <= " & Count & " "

            End Select

            ' An unknown FsnType leaves strSQL empty with no parameters bound, so ExecuteReader
            ' fails and the Catch returns Nothing.
            If strSQL <> "" Then
                oCMD.Parameters.AddWithValue("HoCode", Convert.ToString(HttpContext.Current.Session("HoCode")))
                oCMD.Parameters.AddWithValue("StoreCode", If(StoreCode, ""))
            End If

            ' The same two parameters serve both branches because each has exactly two ? marks, in
            ' the order head-office code, then store.
            oCMD.CommandText = strSQL

            Using dr1 As OleDbDataReader = oCMD.ExecuteReader
                dt.Load(dr1)
            End Using

            oConn.Close()
            Return dt

        Catch ex As Exception
            objDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " " & _
                                    ", Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                     & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The Catch path logs only the exception and not the SQL text.
            Return Nothing
        Finally
            oCMD.Dispose()
            oConn.Dispose()
        End Try

    End Function

#End Region

End Class
