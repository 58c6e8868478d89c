' Three read-only Oracle queries run through OleDb and feed a lab dashboard: test counts per
' work-group start character, the fifteen most frequent procedures, and today's pending tests
' ranked by how far past due they are. Each method opens its own connection from AppSettings and
' builds the SQL text piece by piece. It adds one positional parameter each time a "?" is
' appended, then loads the reader into a new DataTable. On any exception the method logs both the
' message and the SQL text built so far and returns Nothing, so callers can tell a failure
' (Nothing) from no matching rows (an empty table).
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Entity
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.ConnectionState
Imports System.Reflection
Imports Microsoft.VisualBasic

Partial Public Class LabResultDAL

#Region " Methods "

    ''' <summary>
    ''' Counts test results per WGC_STARTCHAR over four date columns (sample accepted, BMD_COLL,
    ''' entry, check), one UNION ALL branch each, then sums the branches. A result whose four dates
    ''' all fall in the window therefore adds 4 to its group. Type "D" covers today from 00:00:00 to
    ''' 23:59:59, "W" starts at midnight seven days back and "M" thirty days back, all ending at
    ''' 23:59:59 today. Any other Type adds no date filter, so every result for MhCode is counted. A
    ''' Nothing MhCode is bound as DBNull, and "= NULL" matches no rows.
    ''' </summary>
    Public Function GetLabDepartmetwiseDataForDashBoard(ByVal MhCode As Object, ByVal Type As String) As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim dbcommand As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strQuery As String = ""
        Dim strcondition As String = ""
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbcommand.Connection = dbConnection
            strQuery = " SELECT SUM (SACCCEPT) GRPCOUNT, WGC_STARTCHAR "
            strQuery += "    FROM (  SELECT COUNT (*) SACCCEPT, WORKGROUPMAST.WGC_STARTCHAR "
            strQuery += "              FROM TESTRESULT, WORKGROUPMAST "
            strQuery += "             WHERE WORKGROUPMAST.WG_CODE = TESTRESULT.WG_CODE "
            ' TO_CHAR then TO_DATE with a fixed time strips SYSDATE's clock time, so a "W" call at
            ' any hour on day N starts at 00:00:00 on day N-7 and ends at 23:59:59 on day N.
            Select Case Type
                Case "D"
                    strQuery += "                   AND (TESTRESULT.TSD_SMPACCEPTEDDT) >= "
                    strQuery += "                          TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strQuery += "                   AND (TESTRESULT.TSD_SMPACCEPTEDDT) <=TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Case "M"
                    strQuery += "                   AND (TESTRESULT.TSD_SMPACCEPTEDDT) >= "
                    strQuery += "                          TO_DATE(TO_CHAR (SYSDATE - 30,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strQuery += "                   AND (TESTRESULT.TSD_SMPACCEPTEDDT) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Case "W"
                    strQuery += "                   AND (TESTRESULT.TSD_SMPACCEPTEDDT) >= "
                    strQuery += "                          TO_DATE(TO_CHAR (SYSDATE - 7,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strQuery += "                   AND (TESTRESULT.TSD_SMPACCEPTEDDT) <=TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End Select
            strQuery += "                   AND TESTRESULT.TSC_MHCODE = ? "
            ' OleDb binds parameters by position, not by name, so each AddWithValue must come in
            ' the same order as its "?" in the text; each branch needs its own copy of the value.
            dbcommand.Parameters.AddWithValue("MhCode1", If(MhCode, DBNull.Value))
            strQuery += "          GROUP BY WORKGROUPMAST.WGC_STARTCHAR "
            ' UNION ALL keeps duplicate rows; plain UNION would merge two branches that returned
            ' the same count for the same start character and undercount the total.
            strQuery += "          UNION ALL "
            strQuery += "            SELECT COUNT (*) SACCCEPT, WORKGROUPMAST.WGC_STARTCHAR "
            strQuery += "              FROM TESTRESULT, WORKGROUPMAST "
            strQuery += "             WHERE     WORKGROUPMAST.WG_CODE = TESTRESULT.WG_CODE "
            Select Case Type
                Case "D"
                    strQuery += "                   AND (TESTRESULT.BMD_COLL) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strQuery += "                   AND (TESTRESULT.BMD_COLL) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Case "M"
                    strQuery += "                   AND (TESTRESULT.BMD_COLL) >= TO_DATE(TO_CHAR (SYSDATE - 30,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strQuery += "                   AND (TESTRESULT.BMD_COLL) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Case "W"
                    strQuery += "                   AND (TESTRESULT.BMD_COLL) >= TO_DATE(TO_CHAR (SYSDATE - 7,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strQuery += "                   AND (TESTRESULT.BMD_COLL) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End Select
            strQuery += "                   AND TESTRESULT.TSC_MHCODE = ? "
            dbcommand.Parameters.AddWithValue("MhCode2", If(MhCode, DBNull.Value))
            strQuery += "          GROUP BY WORKGROUPMAST.WGC_STARTCHAR "
            strQuery += "          UNION ALL "
            strQuery += "            SELECT COUNT (*) SACCCEPT, WORKGROUPMAST.WGC_STARTCHAR "
            strQuery += "              FROM TESTRESULT, WORKGROUPMAST "
            strQuery += "             WHERE     WORKGROUPMAST.WG_CODE = TESTRESULT.WG_CODE "
            Select Case Type
                Case "D"
                    strQuery += "                   AND (TESTRESULT.TSD_ENTDATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strQuery += "                   AND (TESTRESULT.TSD_ENTDATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Case "M"
                    strQuery += "                   AND (TESTRESULT.TSD_ENTDATE) >= TO_DATE(TO_CHAR (SYSDATE - 30,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strQuery += "                   AND (TESTRESULT.TSD_ENTDATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Case "W"
                    strQuery += "                   AND (TESTRESULT.TSD_ENTDATE) >= TO_DATE(TO_CHAR (SYSDATE - 7,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strQuery += "                   AND (TESTRESULT.TSD_ENTDATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End Select
            strQuery += "                   AND TESTRESULT.TSC_MHCODE = ? "
            dbcommand.Parameters.AddWithValue("MhCode3", If(MhCode, DBNull.Value))
            strQuery += "          GROUP BY WORKGROUPMAST.WGC_STARTCHAR "
            strQuery += "          UNION ALL "
            strQuery += "            SELECT COUNT (*) SACCCEPT, WORKGROUPMAST.WGC_STARTCHAR "
            strQuery += "              FROM TESTRESULT, WORKGROUPMAST "
            strQuery += "             WHERE     WORKGROUPMAST.WG_CODE = TESTRESULT.WG_CODE "
            Select Case Type
                Case "D"
                    strQuery += "                   AND (TESTRESULT.TSD_CHECKDATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strQuery += "                   AND (TESTRESULT.TSD_CHECKDATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Case "M"
                    strQuery += "                   AND (TESTRESULT.TSD_CHECKDATE) >= TO_DATE(TO_CHAR (SYSDATE - 30,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strQuery += "                   AND (TESTRESULT.TSD_CHECKDATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Case "W"
                    strQuery += "                   AND (TESTRESULT.TSD_CHECKDATE) >= TO_DATE(TO_CHAR (SYSDATE - 7,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strQuery += "                   AND (TESTRESULT.TSD_CHECKDATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End Select
            strQuery += "                   AND TESTRESULT.TSC_MHCODE = ? "
            dbcommand.Parameters.AddWithValue("MhCode4", If(MhCode, DBNull.Value))
            ' The outer GROUP BY adds the branch counts per start character: 5 accepted, 3
            ' collected and 2 entered with none checked gives GRPCOUNT 10, because a branch with
            ' no rows simply contributes nothing.
            strQuery += "          GROUP BY WORKGROUPMAST.WGC_STARTCHAR) "
            strQuery += " GROUP BY WGC_STARTCHAR "
            strQuery += "ORDER BY WGC_STARTCHAR "
            dbcommand.CommandText = strQuery
            ' dt.Load reads every row; the Using block closes the reader before the connection is
            ' closed.
            Using dr As OleDb.OleDbDataReader = dbcommand.ExecuteReader
                dt.Load(dr)
            End Using
            dbConnection.Close()
            Return dt
        Catch exp As Exception
            ' The log line reads HttpContext.Current.Request.RawUrl, so it expects to run inside a
            ' web request.
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            ' The query text is logged separately so the exact SQL that failed can be rerun by
            ' hand.
            appSettings.SaveTextToFile(strQuery, Nothing, "", "")
            Return Nothing
        Finally
            ' Finally runs after both the normal Return and the catch, so command and connection
            ' are disposed on every path.
            dbcommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns up to 15 procedure descriptions with their test counts, largest first, for bills
    ''' dated in the window and belonging to MhCode on both the test result and the bill. LastVal
    ''' pages through the list: pass the smallest CNT from the previous page to get counts strictly
    ''' below it.
    ''' </summary>
    Public Function GetTopLabProcedures(ByVal MhCode As String, ByVal Type As String, Optional ByVal LastVal As String = "-1") As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim dbcommand As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strQuery As String = ""
        Dim strcondition As String = ""
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbcommand.Connection = dbConnection
            strQuery = " SELECT CNT, PDC_DESC "
            strQuery += "  FROM (  SELECT COUNT (*) CNT, PRODESCRIPTION.PDC_DESC "
            strQuery += "            FROM TESTRESULT, PRODESCRIPTION, BILLMAST "
            strQuery += "           WHERE     TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
            ' Together with the next join, this counts only test results whose PD_CODE equals
            ' their TSC_PDCODESUB, since both must match the same PRODESCRIPTION row.
            strQuery += "                 AND TESTRESULT.TSC_PDCODESUB = PRODESCRIPTION.PD_CODE "
            strQuery += "                 AND TESTRESULT.PD_CODE = PRODESCRIPTION.PD_CODE "
            ' Type only sets the lower bound here; the upper bound is always the end of today. Any
            ' other Type leaves no lower bound, so all bills up to today are counted.
            Select Case Type
                Case "D"
                    strQuery += "                 AND (BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Case "M"
                    strQuery += "                 AND (BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE - 30,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Case "W"
                    strQuery += "                 AND (BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE - 7,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            End Select
            strQuery += "                 AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strQuery += "                 AND TESTRESULT.TSC_MHCODE = ? "
            ' CObj gives both If operands type Object, so a Nothing MhCode becomes DBNull instead
            ' of failing to compile or bind.
            dbcommand.Parameters.AddWithValue("MhCode1", If(CObj(MhCode), DBNull.Value))
            strQuery += "                 AND BILLMAST.MH_CODE = ? "
            dbcommand.Parameters.AddWithValue("MhCode2", If(CObj(MhCode), DBNull.Value))
            strQuery += "        GROUP BY PRODESCRIPTION.PDC_DESC "
            ' "-1" is the default meaning first page; for example, if the first page ended at CNT
            ' 12, passing "12" returns counts of 11 and below.
            If LastVal <> "-1" Then
                ' CInt converts LastVal before it is concatenated, so only an integer reaches the
                ' SQL; non-numeric text throws, and the catch returns Nothing.
                strQuery += "        HAVING COUNT (*) < " & CInt(LastVal) & " "
            End If
            strQuery += "        ORDER BY CNT DESC) "
            ' ROWNUM is applied in the outer query after the inner ORDER BY, so it keeps the 15
            ' highest counts; filtering ROWNUM at the same level as the ORDER BY would cut rows
            ' before sorting.
            strQuery += " WHERE ROWNUM <= 15 "
            dbcommand.CommandText = strQuery
            Using dr As OleDb.OleDbDataReader = dbcommand.ExecuteReader
                dt.Load(dr)
            End Using
            dbConnection.Close()
            Return dt
        Catch exp As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            appSettings.SaveTextToFile(strQuery, Nothing, "", "")
            Return Nothing
        Finally
            dbcommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists today's tests for MhCode that have no entered result, with each test's due time and
    ''' the hours elapsed since it, most overdue first. Only procedures with both a duration and a
    ''' duration type are included.
    ''' </summary>
    Public Function GetAlertData(ByVal MhCode As String) As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim dbcommand As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strQuery As String = ""
        Dim strcondition As String = ""
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbcommand.Connection = dbConnection
            strQuery = "  SELECT TESTOUTERTABLE.*, "
            ' Oracle date subtraction yields days, so multiplying by 24 gives hours: a test due at
            ' 10:30 and read at 12:00 shows 1.5. A negative value means the test is not yet due.
            strQuery += "         ROUND (TO_NUMBER ( (SYSDATE) - (DELAYDURATION)) * 24, 2) DELAYTIMEINHR "
            strQuery += "    FROM (SELECT ACCPTDATE, "
            strQuery += "                 PDC_DESC, "
            strQuery += "                 TSC_PDCODESUB, "
            strQuery += "                 PDN_DURATION, "
            strQuery += "                 BM_NO, "
            strQuery += "                 PT_NO, "
            strQuery += "                 PTC_PTNAME, "
            ' DELAYDURATION is the start date plus the allowed duration, converted to days:
            ' minutes divide by 1440 and hours by 24. Example: start 09:00 with 90 minutes gives
            ' 0.0625 day, so due 10:30. Any other PDN_DURTYPE makes DECODE return NULL, leaving
            ' DELAYTIMEINHR NULL.
            strQuery += "                 DECODE (PDN_DURTYPE, "
            strQuery += "                         'M', (ACCPTDATE + (PDN_DURATION / 1440)), "
            strQuery += "                         'H', (ACCPTDATE + (PDN_DURATION / 24)), "
            strQuery += "                         'D', ( (ACCPTDATE + (PDN_DURATION)))) "
            strQuery += "                    DELAYDURATION "
            ' The start time depends on BILLCOUNTER.SMP_REQUIRED: 'A' uses the sample-accepted
            ' time, 'Y' the bill-detail collection time, and anything else, including NULL, the
            ' bill date.
            strQuery += "            FROM (SELECT DECODE (BILLCOUNTER.SMP_REQUIRED, "
            strQuery += "                                 'A', TESTRESULT.TSD_SMPACCEPTEDDT, "
            strQuery += "                                 'Y', BILLDETL.BMD_COLL, "
            strQuery += "                                 BILLMAST.BMD_DATE) "
            strQuery += "                            ACCPTDATE, "
            strQuery += "                         PRODESCRIPTION.PDC_DESC, "
            strQuery += "                         TESTRESULT.TSC_PDCODESUB, "
            strQuery += "                         PRODESCRIPTION.PDN_DURATION, "
            strQuery += "                         PRODESCRIPTION.PDN_DURTYPE, "
            strQuery += "                         BILLMAST.BM_NO, "
            strQuery += "                         TESTRESULT.PT_NO, "
            strQuery += "                         PATIENT.PTC_PTNAME "
            strQuery += "                    FROM BILLCOUNTER, "
            strQuery += "                         TESTRESULT, "
            strQuery += "                         BILLMAST, "
            strQuery += "                         BILLDETL, "
            strQuery += "                         PRODESCRIPTION, "
            strQuery += "                         PATIENT "
            ' The lab outlet links to its billing counter, and BILLDETL is matched on serial
            ' number, count and procedure code to give the bill line of each test result.
            strQuery += "                   WHERE     BILLCOUNTER.OU_CODE = TESTRESULT.LABOUTLET "
            strQuery += "                         AND TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
            strQuery += "                         AND BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "
            strQuery += "                         AND TESTRESULT.BMC_CNT = BILLDETL.BMC_CNT "
            strQuery += "                         AND TESTRESULT.PD_CODE = BILLDETL.PD_CODE "
            strQuery += "                         AND PRODESCRIPTION.PD_CODE = TESTRESULT.TSC_PDCODESUB "
            strQuery += "                         AND PRODESCRIPTION.PDN_DURATION IS NOT NULL "
            strQuery += "                         AND PRODESCRIPTION.PDN_DURTYPE IS NOT NULL "
            strQuery += "                         AND TESTRESULT.TSC_MHCODE = ? "
            dbcommand.Parameters.AddWithValue("MhCode1", If(CObj(MhCode), DBNull.Value))
            strQuery += "                         AND BILLMAST.MH_CODE = ? "
            dbcommand.Parameters.AddWithValue("MhCode2", If(CObj(MhCode), DBNull.Value))
            ' NVL treats a NULL TSC_ENTERED as 'N', so tests with no entry flag still count as
            ' pending.
            strQuery += "                         AND NVL (TESTRESULT.TSC_ENTERED, 'N') = 'N' "
            strQuery += "                         AND TESTRESULT.PT_NO = PATIENT.PT_NO) TESTTABLE "
            ' The today filter sits one level out because ACCPTDATE is an alias that cannot be
            ' used in the WHERE clause that defines it; it therefore applies to whichever date
            ' DECODE picked.
            strQuery += "           WHERE (ACCPTDATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strQuery += "                 AND (ACCPTDATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) TESTOUTERTABLE "
            ' In Oracle a descending sort puts NULLs first, so rows with an unrecognised duration
            ' type appear above the most overdue tests.
            strQuery += "ORDER BY DELAYTIMEINHR DESC "
            dbcommand.CommandText = strQuery
            Using dr As OleDb.OleDbDataReader = dbcommand.ExecuteReader
                dt.Load(dr)
            End Using
            dbConnection.Close()
            Return dt
        Catch exp As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            appSettings.SaveTextToFile(strQuery, Nothing, "", "")
            ' Returning Nothing rather than an empty table signals failure; every caller has to
            ' check for Nothing before reading rows.
            Return Nothing
        Finally
            dbcommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

#End Region

End Class
