' Reads laundry uniform collection-washing records, laundry settings and dashboard data from an
' Oracle database over OleDb, returning DataTables or a scalar. Each function opens its own
' connection from AppSettings, builds the SQL text piece by piece, binds positional ? parameters,
' loads a reader into a DataTable (or reads one value), and disposes the command and connection in
' Finally. The site filter MH_CODE comes from the session value "HoCode" in the two washing
' queries and from a caller argument in the others. Department and employee names come from
' payroll tables reached through the GetPayrollUser prefix. On any exception a function logs
' through SaveTextToFile and returns Nothing (0 for the back-days lookup), so callers must check
' for that as well as for an empty table.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Data.OleDb
Imports System.Web

Partial Public Class LaundryDAL
    ''' <summary>
    ''' Returns one row per washing document (DocNo) with its total received and returned uniform
    ''' quantities. An inner query builds per-document, per-department, per-employee rows like
    ''' NameWiseCollectionWashing, and the outer query sums them by DocNo. Filters are the session
    ''' site, cancelled documents excluded, an optional entry-date range, a remarks substring and a
    ''' document number.
    ''' </summary>
    Public Function NameWiseCollectionWashingReciveReturnSum(ByVal RefDT As Date, ByVal EntryDT As Date, ByVal Remarks As String, ByVal docno As Integer) As DataTable
        Dim objAppSettings As New AppSettings()
        Dim objTable As DataTable
        Dim objOleDbConnection As New OleDbConnection()
        Dim objOleDbCommand As New OleDbCommand()
        Dim strSQL As String = ""
        objTable = New DataTable()

        Try

            Dim strPayrollUser As String
            ' The prefix is joined straight onto DEPTMAST and EMPLOYMAST with no separator, so it
            ' must be empty or already end with one, such as a dot.
            strPayrollUser = objAppSettings.GetPayrollUser()


            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection


            ' The correlated name lookups are legal in a grouped query only because
            ' DTL.UCWC_DP_CODE and DTL.UCWC_US_CODE are GROUP BY keys, and each must match at most
            ' one master row. The quoted outer aliases become DataTable column names exactly as
            ' spelled, spaces included.
            strSQL = "select sum(ReceivedUniforms) ""Uniform Recieved"",sum(ReturnedUniforms) ""Uniform Returned"",DocNo from (  SELECT HDR.UCWN_SERIAL DocNo,         (SELECT " & strPayrollUser & "DEPTMAST.DPC_ALIAS            FROM " & strPayrollUser & "DEPTMAST           WHERE " & _
                     strPayrollUser & "DEPTMAST.DP_CODE = DTL.UCWC_DP_CODE)            DeptAlias,         (SELECT " & strPayrollUser & "DEPTMAST.DPC_DESC            FROM " & strPayrollUser & "DEPTMAST           WHERE " & _
                     strPayrollUser & "DEPTMAST.DP_CODE = DTL.UCWC_DP_CODE)            DeptDesc,         DTL.UCWC_US_CODE EmployeeCode,         (SELECT " & strPayrollUser & "EMPLOYMAST.EMC_NAME            FROM " & strPayrollUser & "EMPLOYMAST           WHERE " & _
                     strPayrollUser & "EMPLOYMAST.EM_CODE = DTL.UCWC_US_CODE)            EmployeeName,         COUNT (DISTINCT UCWC_ITEM_CODE) NoUniformTypes,         SUM (DTL.UCWN_ITEM_RECEIVED_QTY) ReceivedUniforms,         SUM (DTL.UCWN_ITEM_RETURNED_QTY) ReturnedUniforms,         TO_CHAR (UCWD_REFDATE, 'dd/mm/yyyy') ReferenceDate,         TO_CHAR (UCWD_ENTDATE, 'dd/mm/yyyy') EntryDate,         NVL (UCWC_REMARKS, '--') Remarks    FROM LL_UNIFORM_CW_HDR HDR, LL_UNIFORM_CW_DTL DTL   WHERE HDR.UCWN_SERIAL = DTL.UCWN_SERIAL and HDR.MH_CODE=? " & _
                     " AND NVL(UCWC_CANCEL,'N') <> 'Y' "
            ' OleDb binds ? markers by position, not by name, so every AddWithValue must follow
            ' the order in which its ? appears in strSQL. This one binds MH_CODE, and a missing
            ' session value is sent as "".
            objOleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
            ' An unset Date equals Date.MinValue, so the range applies only when both dates are
            ' set. Both bounds are applied to UCWD_ENTDATE: RefDT is the start and EntryDT the
            ' end.
            If Not (RefDT = Nothing) And Not (EntryDT = Nothing) Then
                strSQL += " and (UCWD_ENTDATE >= to_date(?,'dd/MM/yyyy hh24:mi:ss') and "
                ' The start is pinned to 00:00:00 and the end to 23:59:59, so passing the same day
                ' for both covers that whole day inclusive. InvariantCulture keeps the '/'
                ' separators that the to_date mask expects.
                objOleDbCommand.Parameters.AddWithValue("?", RefDT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00")
                strSQL += " UCWD_ENTDATE <= to_date(?,'dd/MM/yyyy hh24:mi:ss'))  "
                objOleDbCommand.Parameters.AddWithValue("?", EntryDT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59")
            End If
            ' A Nothing string also compares equal to "" in VB, so a null Remarks adds no filter.
            ' Uppercasing both sides makes the match case-insensitive, and any % or _ in the text
            ' still acts as a LIKE wildcard.
            If Not (Remarks = "") Then
                strSQL += " AND Upper(HDR.UCWC_REMARKS) like '%' || ? || '%' "
                objOleDbCommand.Parameters.AddWithValue("?", Remarks.ToUpper())
            End If
            ' Zero or a negative number means every document.
            If docno > 0 Then
                strSQL += " AND HDR.UCWN_SERIAL = ? "
                objOleDbCommand.Parameters.AddWithValue("?", docno)
            End If
            ' Closes the inline view. The outer GROUP BY folds the per-employee rows of a document
            ' into one row; for example, two employees with 3 and 5 received become 8 for that
            ' DocNo.
            strSQL += "GROUP BY HDR.UCWN_SERIAL,         UCWD_REFDATE,         UCWD_ENTDATE,         HDR.UCWC_REMARKS,         DTL.UCWC_DP_CODE,         DTL.UCWC_US_CODE) group by  DocNo"


            objOleDbCommand.CommandText = strSQL

            Using rdr As OleDbDataReader = objOleDbCommand.ExecuteReader()
                objTable.Load(rdr)
            End Using
            Return objTable
        Catch ex As Exception
            ' Returns Nothing, not an empty table, so callers cannot treat a failure as "no data".
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally also runs after the Return statements, so the connection is released on both
            ' success and failure.
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the detailed washing rows, one per document, reference date, entry date, remarks,
    ''' department and employee, with the count of distinct item codes and the summed received and
    ''' returned quantities. The optional EntryDate and RefDate select single days instead of the
    ''' RefDT/EntryDT range.
    ''' </summary>
    Public Function NameWiseCollectionWashing(ByVal RefDT As Date, ByVal EntryDT As Date, ByVal Remarks As String, ByVal docno As Integer, Optional ByVal RefDate As Date = Nothing, Optional ByVal EntryDate As Date = Nothing) As DataTable
        Dim objAppSettings As New AppSettings()
        Dim objTable As DataTable
        Dim objOleDbConnection As New OleDbConnection()
        Dim objOleDbCommand As New OleDbCommand()
        Dim strSQL As String = ""
        objTable = New DataTable()

        Try

            Dim strPayrollUser As String
            strPayrollUser = objAppSettings.GetPayrollUser()


            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection


            strSQL = "  SELECT HDR.UCWN_SERIAL DocNo, "
            strSQL += "         ( select " & strPayrollUser & "DEPTMAST.DPC_ALIAS from " & strPayrollUser & "DEPTMAST where " & strPayrollUser & "DEPTMAST.DP_CODE= DTL.UCWC_DP_CODE) DeptAlias, "
            strSQL += "       ( select " & strPayrollUser & "DEPTMAST.DPC_DESC from " & strPayrollUser & "DEPTMAST where " & strPayrollUser & "DEPTMAST.DP_CODE= DTL.UCWC_DP_CODE) DeptDesc, "
            strSQL += "  DTL.UCWC_US_CODE EmployeeCode , ( select " & strPayrollUser & "EMPLOYMAST.EMC_NAME from " & strPayrollUser & "EMPLOYMAST where " & strPayrollUser & "EMPLOYMAST.EM_CODE = DTL.UCWC_US_CODE) EmployeeName,  "


            strSQL += "         COUNT (DISTINCT UCWC_ITEM_CODE) NoUniformTypes, "
            strSQL += "         SUM (DTL.UCWN_ITEM_RECEIVED_QTY) ReceivedUniforms, "
            strSQL += "         SUM (DTL.UCWN_ITEM_RETURNED_QTY) ReturnedUniforms, "
            strSQL += "         TO_CHAR (UCWD_REFDATE, 'dd/mm/yyyy') ReferenceDate, "
            strSQL += "         TO_CHAR (UCWD_ENTDATE, 'dd/mm/yyyy') EntryDate, "
            strSQL += "         NVL (UCWC_REMARKS, '--') Remarks "



            strSQL += "    FROM LL_UNIFORM_CW_HDR HDR, LL_UNIFORM_CW_DTL DTL "
            strSQL += "   WHERE HDR.UCWN_SERIAL = DTL.UCWN_SERIAL  AND  NVL(UCWC_CANCEL,'N') <> 'Y' AND HDR.MH_CODE=? "
            ' Only two values are ever bound here, MH_CODE and then Remarks; the date and document
            ' filters are written into the text as literals, so no other ? may be placed between
            ' them.
            objOleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
            ' When EntryDate is set, it replaces the RefDT/EntryDT range with an exact-day match,
            ' and trunc drops the time of day so any entry on that date matches.
            If EntryDate = Nothing Then
                If Not (RefDT = Nothing) And Not (EntryDT = Nothing) Then
                    Dim dt As Date = RefDT
                    Dim dt1 As Date = EntryDT
                    strSQL += " and (UCWD_ENTDATE >= to_date('" & dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and "
                    strSQL += " UCWD_ENTDATE <= to_date('" & dt1.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))  "

                End If
            Else
                strSQL += " AND "
                strSQL += "trunc(UCWD_ENTDATE) = to_date('" & EntryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            End If
            ' The reference-date filter is independent and is ANDed with whichever entry-date
            ' filter applies.
            If RefDate <> Nothing Then
                strSQL += " AND "
                strSQL += "trunc(UCWD_REFDATE) = to_date('" & RefDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If
            If Not (Remarks = "") Then
                strSQL += " AND "
                strSQL += "Upper(HDR.UCWC_REMARKS) like '%' || ? || '%'"
                objOleDbCommand.Parameters.AddWithValue("?", Remarks.ToUpper())
            End If
            If docno > 0 Then
                strSQL += " AND "
                ' The number goes into the text directly, so no parameter is added and the
                ' positional order of Remarks is unaffected.
                strSQL += "HDR.UCWN_SERIAL = " & docno
            End If
            ' Every non-aggregated column in the select must be one of these keys or derived only
            ' from them; a new plain column needs to be added here as well.
            strSQL += "GROUP BY HDR.UCWN_SERIAL, "
            strSQL += "         UCWD_REFDATE, "
            strSQL += "         UCWD_ENTDATE, "
            strSQL += "         HDR.UCWC_REMARKS,DTL.UCWC_DP_CODE, DTL.UCWC_US_CODE "

            objOleDbCommand.CommandText = strSQL

            Using rdr As OleDbDataReader = objOleDbCommand.ExecuteReader()
                objTable.Load(rdr)
            End Using
            Return objTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the laundry query back-days setting for the given site code, 7 when the column is
    ''' null, and 0 when no site row matches or the query fails.
    ''' </summary>
    Public Function GetLaundryQueryBackdays(Optional ByVal MhCode As String = "") As Integer
        Dim objAppSettings As New AppSettings()
        Dim objOleDbConnection As New OleDbConnection()
        Dim objOleDbCommand As New OleDbCommand()
        Dim dbDataTable As DataTable
        dbDataTable = New DataTable()
        Dim strSQL As String = ""
        Dim strCondition As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            strSQL = " SELECT NVL (MHC_LAUNDRYQUERYBACKDAYS, 7) MHC_LAUNDRYQUERYBACKDAYS "
            strSQL += "  FROM MULTIHOSPITAL "
            strSQL += " WHERE MH_CODE = ? "
            objOleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))
            objOleDbCommand.CommandText = strSQL
            ' ExecuteScalar reads the first column of the first row. With no matching row it
            ' yields Nothing, which the implicit conversion on return turns into 0, the same value
            ' as the failure path.
            Dim result = objOleDbCommand.ExecuteScalar()
            objOleDbConnection.Close()
            Return result
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the active dashboards of a module that the given user group has rights to, with
    ''' display settings taken from the group's rights row when present and from the dashboard
    ''' master otherwise, sorted by the resulting display order.
    ''' </summary>
    Public Function GetDashboardSettings(ByVal UserGrp As String, ByVal CModule As String) As DataTable
        Dim objAppSettings As New AppSettings()
        Dim objOleDbConnection As New OleDbConnection()
        Dim objOleDbCommand As New OleDbCommand()
        Dim dbdatatable As DataTable
        dbdatatable = New DataTable()
        Dim strSQL As String = ""
        Dim strCondition As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            strSQL = " SELECT DASHBOARDMASTER.DB_CODE, "
            strSQL += "       DASHBOARDMASTER.DBC_DISPLAYNAME, "
            strSQL += "       DASHBOARDMASTER.DBC_DASHBOARDNOTE, "
            ' CHR(10) is a line feed, so the combined column shows the display name and the note
            ' on separate lines.
            strSQL += "       (   DASHBOARDMASTER.DBC_DISPLAYNAME "
            strSQL += "        || CHR (10) "
            strSQL += "        || DASHBOARDMASTER.DBC_DASHBOARDNOTE) "
            strSQL += "          DASHBOARDNAOTES, "
            ' Each NVL prefers the per-group value and falls back to the master default only where
            ' the rights column is null.
            strSQL += "       NVL (DASHBOARDRIGHTS.DRN_DISPLAYORDER, "
            strSQL += "            DASHBOARDMASTER.DBN_DEFAULTORDER) "
            strSQL += "          DISPLAYORDER, "
            strSQL += "       NVL (DASHBOARDRIGHTS.DRC_GRAPHTYPE, "
            strSQL += "            DASHBOARDMASTER.DBC_DEFAULTGRAPHTYPE) "
            strSQL += "          GRAPHTYPE, "
            strSQL += "       NVL (DASHBOARDRIGHTS.DRC_GRAPHDIMENSION, "
            strSQL += "            DASHBOARDMASTER.DBC_GRAPHDIMENSION) "
            strSQL += "          GRAPHDIMENSION, "
            strSQL += "          DBC_UNIQUEID "
            strSQL += "  FROM DASHBOARDMASTER, DASHBOARDRIGHTS "
            ' This is an inner join, so a dashboard with no rights row for the group is left out
            ' entirely.
            strSQL += " WHERE     DASHBOARDMASTER.DB_CODE = DASHBOARDRIGHTS.DB_CODE "
            strSQL += "       AND DASHBOARDRIGHTS.UG_KEY = ? "
            objOleDbCommand.Parameters.AddWithValue("?", If(UserGrp, ""))
            strSQL += "       AND DASHBOARDMASTER.CMODULE = ? "
            objOleDbCommand.Parameters.AddWithValue("?", If(CModule, ""))
            ' A null DBC_ACTIVE counts as inactive.
            strSQL += "       AND NVL (DASHBOARDMASTER.DBC_ACTIVE, 'N') = 'Y' "
            ' Sorts by the fifth select column, DISPLAYORDER: DB_CODE, DBC_DISPLAYNAME,
            ' DBC_DASHBOARDNOTE and DASHBOARDNAOTES come first. Inserting a column before it
            ' changes the sort key.
            strSQL += "       ORDER BY  5 "
            objOleDbCommand.CommandText = strSQL
            Using dr As OleDbDataReader = objOleDbCommand.ExecuteReader()
                dbdatatable.Load(dr)
            End Using
            objOleDbConnection.Close()
            Return dbdatatable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A second log entry records the full SQL text.
            objAppSettings.SaveTextToFile(strSQL, Nothing, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists the active items with non-zero live stock at the given site, with the item type shown
    ''' as text and the rows ordered by item name.
    ''' </summary>
    Public Function GetCurrentStockForDashboard(ByVal HoCode As String) As DataTable
        Dim objAppSettings As New AppSettings()
        Dim objTable As DataTable
        Dim objOleDbConnection As New OleDbConnection()
        Dim objOleDbCommand As New OleDbCommand()
        Dim strSQL As String = ""
        objTable = New DataTable()

        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            strSQL = " SELECT LL_ITEMMASTER.ITEMNAME, "
            ' Type code 1 maps to 'Uniform' and 2 to 'Others'; any other code gives null.
            strSQL += "       DECODE (LL_ITEMMASTER.ITEM_TYPE, " _
                               & " 1, 'Uniform', " _
                               & " 2, 'Others') " _
                               & "          ITEM_TYPE, "
            strSQL += "       LL_ITEMLIVESTOCK.LLN_STOCK "
            strSQL += "  FROM LL_ITEMMASTER, LL_ITEMLIVESTOCK "
            ' Items with a null or non-'Y' status are excluded. A null stock counts as 0 and is
            ' excluded, while negative stock still appears because the test is <> 0.
            strSQL += " WHERE LL_ITEMLIVESTOCK.ITEMCODE = LL_ITEMMASTER.ITEMCODE  AND NVL(LL_ITEMMASTER.STATUS,'N')='Y' AND NVL(LL_ITEMLIVESTOCK.LLN_STOCK,0)<>0"
            strSQL += "       AND LL_ITEMLIVESTOCK.MH_CODE = ? "
            objOleDbCommand.Parameters.AddWithValue("?", If(HoCode, ""))
            strSQL += "       ORDER BY  LL_ITEMMASTER.ITEMNAME ASC "


            objOleDbCommand.CommandText = strSQL

            Using rdr As OleDbDataReader = objOleDbCommand.ExecuteReader()
                objTable.Load(rdr)
            End Using
            Return objTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts issue and return transaction lines per department or outlet name for the given site
    ''' over today, the last week or the last month. An inline view pairs each detail line with its
    ''' name and transaction type, and the outer query turns the types into two counts.
    ''' </summary>
    Public Function GetTodaysIssueAndReceiptForDashboard(ByVal HoCode As String, ByVal Type As String, ByVal DayType As String) As DataTable
        Dim objAppSettings As New AppSettings()
        Dim objTable As DataTable
        Dim objOleDbConnection As New OleDbConnection()
        Dim objOleDbCommand As New OleDbCommand()
        Dim strSQL As String = ""
        objTable = New DataTable()

        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            Dim strPayrollUser As String = objAppSettings.GetPayrollUser()

            ' These are counts of detail lines, not quantities: 'I' adds to the issue count, 'P'
            ' to the return count, and any other type to neither.
            strSQL = "SELECT OUTLETNAME, "
            strSQL += "  SUM ( "
            strSQL += "  CASE "
            strSQL += "    WHEN IRC_TRANSTYPE='I' "
            strSQL += "    THEN 1 "
            strSQL += "    ELSE 0 "
            strSQL += "  END) AS ISSUE_ITEMCOUNT, "
            strSQL += "  SUM ( "
            strSQL += "  CASE "
            strSQL += "    WHEN IRC_TRANSTYPE='P' "
            strSQL += "    THEN 1 "
            strSQL += "    ELSE 0 "
            strSQL += "  END) AS RETURN_ITEMCOUNT "
            strSQL += "FROM "
            strSQL += "  (SELECT "

            ' Type "D" uses the payroll department master; any other value uses OUTLET. The select
            ' column here, the FROM table and the join condition below must stay in agreement.
            If Type = "D" Then
                strSQL += "  " & strPayrollUser & "DEPTMAST.DPC_DESC OUTLETNAME, "
            Else
                strSQL += "                   OUTLET.OUC_DESC OUTLETNAME ,"
            End If

            strSQL += "    LL_ISSUERECEIPTDTL.IRC_TRANSTYPE, "
            strSQL += "    LL_ISSUERECEIPTDTL.IRN_SERIAL "
            strSQL += "  FROM LL_ISSUERECEIPTHDR, "
            strSQL += "    LL_ISSUERECEIPTDTL, "

            If Type = "D" Then
                strSQL += "               " & strPayrollUser & "DEPTMAST "
            Else
                strSQL += "               OUTLET "
            End If

            strSQL += "  WHERE LL_ISSUERECEIPTHDR.IRN_SERIAL        = LL_ISSUERECEIPTDTL.IRN_SERIAL "

            If Type = "D" Then
                strSQL += "               AND LL_ISSUERECEIPTHDR.IRC_DP_CODE = "
                strSQL += "                      " & strPayrollUser & "DEPTMAST.DP_CODE "
            Else
                strSQL += "               AND LL_ISSUERECEIPTHDR.IRC_OU_CODE = OUTLET.OU_CODE "
            End If

            strSQL += "               AND LL_ISSUERECEIPTHDR.MH_CODE = ? "
            objOleDbCommand.Parameters.AddWithValue("?", If(HoCode, ""))
            ' Type is also bound as the IRC_TYPE filter. The bind order is HoCode and then Type,
            ' matching the order of the two ? markers.
            strSQL += " AND LL_ISSUERECEIPTHDR.IRC_TYPE=? "
            objOleDbCommand.Parameters.AddWithValue("?", If(Type, ""))

            ' Each case also closes the inline view's parenthesis, so a new case must do the same.
            ' TRUNC compares whole days, so "W" spans SYSDATE-7 to today, 8 calendar days, and "M"
            ' spans 31.
            Select Case DayType
                Case "D"
                    strSQL += "               AND TRUNC (LL_ISSUERECEIPTHDR.IRD_REFDATE) =  TRUNC (SYSDATE))"
                Case "M"
                    strSQL += "                   AND TRUNC (LL_ISSUERECEIPTHDR.IRD_REFDATE) >= "
                    strSQL += "                          TRUNC (SYSDATE - 30) "
                    strSQL += "                   AND TRUNC (LL_ISSUERECEIPTHDR.IRD_REFDATE) <= TRUNC (SYSDATE)) "
                Case "W"
                    strSQL += "                   AND TRUNC (LL_ISSUERECEIPTHDR.IRD_REFDATE) >= "
                    strSQL += "                          TRUNC (SYSDATE - 7) "
                    strSQL += "                   AND TRUNC (LL_ISSUERECEIPTHDR.IRD_REFDATE) <= TRUNC (SYSDATE)) "
            End Select
            ' Groups by the name from the inline view, so departments or outlets that share a
            ' description are counted together in one row.
            strSQL += "GROUP BY OUTLETNAME"


            objOleDbCommand.CommandText = strSQL
            Using rdr As OleDbDataReader = objOleDbCommand.ExecuteReader()
                objTable.Load(rdr)
            End Using
            Return objTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

End Class
