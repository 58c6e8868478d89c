' Queries the billing and test-result tables for counts belonging to one RH code. It gives printed
' and unprinted line counts for a day, per-procedure counts over a day, week or month, and
' per-bill completed and pending lists for the current day. Each method stands alone: it opens its
' own OleDb connection from AppSettings, builds an Oracle SQL string by concatenation, binds the
' RH code to every positional ? placeholder, executes, and closes the connection in Finally. No
' state is shared between calls and no call order is needed. Failures are logged through
' AppSettings.SaveTextToFile and rethrown as a plain Exception that carries only the message.
Imports System.Data.OleDb
Imports System.Data
Imports System.Globalization
Imports System.Reflection
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core.OrderResult
Imports Cylaza.Sysatro.CAS.Core.Masters
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LabPortalDAL

    ''' <summary>
    ''' Return number of printed reports
    ''' MAX-UI-001
    ''' </summary>
    Public Function GetTestPrntCnt(ByVal ProcessDate As DateTime, ByVal RHCode As String) As Integer

        Dim strSQL As String = ""
        Dim objSettings As New AppSettings
        Dim objDBConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand
        Dim objClsDbFn As New ClassDbFunctions
        Dim intCnt As Long
        Dim intCount As Integer

        Try

            ' A fresh connection per call keeps the method independent of the others in this
            ' class, and the connection string is read from AppSettings each time.
            objDBConnection.ConnectionString = objSettings.GetConnectionString
            objDBConnection.Open()
            oleDbCommand.Connection = objDBConnection

            ' Modified query for Max-536
            strSQL = strSQL & "  SELECT COUNT(billdetl.bmc_cnt ) cnt FROM BILLMAST,billdetl  where BILLMAST.bmc_slno = billdetl.bmc_slno  "
            ' ProcessDate = Nothing is true only for the default DateTime (DateTime.MinValue), so
            ' passing Nothing means the database server's current day via SYSDATE; any other value
            ' selects that calendar day.
            If ProcessDate = Nothing Then
                ' SYSDATE is reduced to its date text and rebuilt with 00:00:00 and 23:59:59, so
                ' the window spans the whole day; run on the 15th, it covers the 15th 00:00:00
                ' through the 15th 23:59:59.
                strSQL = strSQL & "               and  ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL = strSQL & "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            Else
                ' InvariantCulture keeps the dd/MM/yyyy text in step with the TO_DATE mask
                ' whatever the server culture is; for example, day 5 of month 3 yields text
                ' starting 05/03/. Only the date part is used, so any time of day on ProcessDate
                ' is ignored.
                strSQL = strSQL & "       and  (BILLMAST.BMD_DATE BETWEEN TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                strSQL = strSQL & "                                AND TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')) "
            End If
            ' The correlated subquery keeps a billdetl line only if a testresult row with the same
            ' bmc_slno and BMC_CNT has TSC_PRINTED 'Y', and NVL makes a null flag count as
            ' unprinted. COUNT(billdetl.bmc_cnt) therefore counts printed lines, not bills.
            strSQL = strSQL & " and BILLMAST.bmc_slno  in (select testresult.bmc_slno from testresult where testresult.bmc_slno = BILLMAST.bmc_slno  "
            strSQL = strSQL & " And billdetl.BMC_CNT = testresult.BMC_CNT AND NVL(TESTRESULT.TSC_PRINTED,'N')='Y' ) AND BILLMAST.RH_CODE        =?"
            ' The RH code test is the only ? in the statement, so exactly one parameter is bound.
            oleDbCommand.CommandText = strSQL
            ' An empty string is bound when RHCode is Nothing.
            oleDbCommand.Parameters.AddWithValue("?", If(RHCode, ""))

            ' COUNT without GROUP BY always returns one row, so ExecuteScalar yields 0 rather than
            ' Nothing when no lines match; the Object result is converted implicitly to Long and
            ' then to Integer.
            intCnt = oleDbCommand.ExecuteScalar()
            ' Closing here and again in Finally does no harm, because Close on an already closed
            ' connection does nothing.
            objDBConnection.Close()
            intCount = intCnt
            Return intCount

        Catch ex As Exception
            ' The log entry records the declaring type, method name, message and the current
            ' request's RawUrl, so this path relies on running inside an HTTP request.
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Only the message is passed on, so callers get a plain Exception without the original
            ' type or stack trace; those reach only the log.
            Throw New Exception(ex.Message)
        Finally
            objDBConnection.Close()
        End Try

    End Function
    ''' <summary>
    ''' Returns number of reports pending
    ''' </summary>
    Public Function GetTestPendingCnt(ByVal ProcessDate As DateTime, ByVal RHCode As String) As Integer

        Dim strSQL As String = ""
        Dim objSettings As New AppSettings
        Dim objDBConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand
        Dim objClsDbFn As New ClassDbFunctions
        Dim intCnt As Long
        Dim intCount As Integer

        Try

            objDBConnection.ConnectionString = objSettings.GetConnectionString
            objDBConnection.Open()
            oleDbCommand.Connection = objDBConnection


            strSQL = strSQL & "  SELECT  COUNT(billdetl.bmc_cnt ) cnt FROM BILLMAST,billdetl  where BILLMAST.bmc_slno = billdetl.bmc_slno    "
            ' Day selection matches GetTestPrntCnt: the default DateTime means the database's
            ' current day, and any other value means that calendar day from 00:00:00 to 23:59:59.
            If ProcessDate = Nothing Then
                strSQL = strSQL & "                and ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL = strSQL & "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            Else
                strSQL = strSQL & "       and  (BILLMAST.BMD_DATE BETWEEN TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                strSQL = strSQL & "       AND TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')) "
            End If
            ' The printed-flag test is inverted here: a line counts when a matching testresult row
            ' has TSC_PRINTED 'N' or null, so lines with no testresult row appear in neither
            ' count.
            strSQL = strSQL & " and BILLMAST.bmc_slno  in (select testresult.bmc_slno  from testresult where testresult.bmc_slno = BILLMAST.bmc_slno "
            strSQL = strSQL & " And billdetl.BMC_CNT = testresult.BMC_CNT and  NVL(TESTRESULT.TSC_PRINTED,'N')='N') "
            ' The RH code filter comes last, so the single ? is bound once the whole string is
            ' built.
            strSQL = strSQL & " AND BILLMAST.RH_CODE  = ?"


            oleDbCommand.CommandText = strSQL
            oleDbCommand.Parameters.AddWithValue("?", If(RHCode, ""))

            intCnt = oleDbCommand.ExecuteScalar()
            objDBConnection.Close()
            intCount = intCnt
            Return intCount

        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            objDBConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns per-procedure line counts for one RH code as two result sets stacked with UNION ALL:
    ''' all billed lines per procedure, then billed lines whose scan result is entered for a
    ''' procedure in an 'R' category. DayType picks the date window, and the columns are PDC_DESC,
    ''' CNT, PD_CODE and PDC_ALIAS.
    ''' </summary>
    Public Function GetDailyProCount(ByVal RHcode As String, ByVal DayType As String, ByVal ProcessDate As DateTime) As DataTable
        Dim strSQL As String = ""
        Dim dtResults As New DataTable
        Dim objSettings As New AppSettings
        Dim objDBConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand
        Dim objClsDbFn As New ClassDbFunctions
        Dim dtStart As DateTime = DateTime.Now
        Try
            objDBConnection.ConnectionString = objSettings.GetConnectionString
            objDBConnection.Open()
            oleDbCommand.Connection = objDBConnection

            strSQL &= "( SELECT PRODESCRIPTION.PDC_DESC, "
            strSQL &= "  COUNT(*) cnt, "
            strSQL &= "  PRODESCRIPTION.PD_CODE, "
            strSQL &= "  PRODESCRIPTION.PDC_ALIAS "
            strSQL &= "FROM BILLMAST, "
            strSQL &= "  BILLDETL, "
            strSQL &= "  PRODESCRIPTION "
            strSQL &= "WHERE BILLMAST.BMC_SLNO        =BILLDETL.BMC_SLNO "
            ' This is the first of two positional placeholders, and OleDb binds by order, so the
            ' two AddWithValue calls below must stay matched to the two ? marks.
            strSQL &= "AND BILLMAST.RH_CODE            =? "
            strSQL &= "AND PRODESCRIPTION.PD_CODE         =BILLDETL.PD_CODE "

            ' DayType is matched exactly. 'D' is one day: ProcessDate, or SYSDATE's day when
            ' ProcessDate is the default. 'M' and 'W' ignore ProcessDate. Any other value adds no
            ' date filter, so every date for the RH code is counted.
            Select Case DayType
                Case "D"
                    If ProcessDate <> Nothing Then
                        strSQL &= "       AND  (BILLMAST.BMD_DATE BETWEEN TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                        strSQL &= "                                AND TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')) "
                    Else
                        strSQL &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strSQL &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
                    End If
                ' SYSDATE-30 up to the end of today spans 31 calendar days inclusive; run on the
                ' 31st, the window starts on the 1st at 00:00:00.
                Case "M"
                    strSQL &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE-30,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
                ' SYSDATE-7 gives 8 calendar days inclusive; run on the 15th, the window covers
                ' the 8th 00:00:00 through the 15th 23:59:59.
                Case "W"
                    strSQL &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE-7,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End Select

            strSQL &= "GROUP BY PRODESCRIPTION.PDC_DESC, "
            strSQL &= "  PRODESCRIPTION.PD_CODE, "
            strSQL &= "  PRODESCRIPTION.PDC_ALIAS )"
            ' UNION ALL keeps both halves as separate rows, so one procedure can appear twice with
            ' different counts, and no column marks which half a row came from.
            strSQL &= " UNION ALL "
            strSQL &= "( SELECT PRODESCRIPTION.PDC_DESC, "
            strSQL &= "  COUNT(*) cnt, "
            strSQL &= "  PRODESCRIPTION.PD_CODE, "
            strSQL &= "  PRODESCRIPTION.PDC_ALIAS "
            strSQL &= "FROM BILLMAST, "
            strSQL &= "  BILLDETL, "
            ' The second half counts only lines that have a scan result with SCAN_ENTERED 'Y' and
            ' no TSC_PDCODESUB, for a procedure whose group belongs to a category of type 'R'.
            strSQL &= "  SCANRESULT, "
            strSQL &= "  PRODESCRIPTION, "
            strSQL &= "  PROCATEGORY, "
            strSQL &= "  PROGROUP "
            strSQL &= "WHERE BILLMAST.BMC_SLNO        =BILLDETL.BMC_SLNO "
            strSQL &= "AND BILLDETL.BMC_SLNO          = SCANRESULT.BMC_SLNO "
            strSQL &= "AND SCANRESULT.PD_CODE         = PRODESCRIPTION.PD_CODE "
            strSQL &= "AND PRODESCRIPTION.PG_CODE    = PROGROUP.PG_CODE "
            strSQL &= "AND PROGROUP.PC_CODE          = PROCATEGORY.PC_CODE "
            strSQL &= "AND PROCATEGORY.PCC_TYPE      ='R' "
            strSQL &= "AND SCANRESULT.TSC_PDCODESUB IS NULL "
            strSQL &= "AND BILLMAST.RH_CODE            =? "
            strSQL &= "AND SCANRESULT.SCAN_ENTERED ='Y' "
            ' Matching SCANRESULT.PD_CODE to BILLDETL.PD_CODE ties each scan row to its own billed
            ' line; joining on BMC_SLNO alone would pair every scan on a bill with every line of
            ' that bill.
            strSQL &= "AND SCANRESULT.PD_CODE         =BILLDETL.PD_CODE "

            ' This date window repeats the first half's logic so both halves cover the same
            ' period, and a change to one Select Case must also be made to the other.
            Select Case DayType
                Case "D"
                    If ProcessDate <> Nothing Then
                        strSQL &= "       AND  (BILLMAST.BMD_DATE BETWEEN TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                        strSQL &= "                                AND TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')) "
                    Else
                        strSQL &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strSQL &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
                    End If
                Case "M"
                    strSQL &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE-30,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
                Case "W"
                    strSQL &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE-7,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End Select

            strSQL &= "GROUP BY PRODESCRIPTION.PDC_DESC, "
            strSQL &= "  PRODESCRIPTION.PD_CODE, "
            strSQL &= "  PRODESCRIPTION.PDC_ALIAS )"

            oleDbCommand.CommandText = strSQL
            ' The two identical bindings fill the ? in the first half and the ? in the second
            ' half, in that order.
            oleDbCommand.Parameters.AddWithValue("?", If(RHcode, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(RHcode, ""))
            ' DataTable.Load reads the whole reader before it is disposed, so the table is filled
            ' before the connection closes in Finally.
            Using dtr = oleDbCommand.ExecuteReader
                dtResults.Load(dtr)
            End Using
            Return dtResults

        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            objDBConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Lists today's test counts for one RH code, one row per procedure per bill, each labelled
    ''' 'Completed' or 'Pending'.
    ''' </summary>
    Public Function GetDailyProCountCompleted(ByVal RHcode As String) As DataTable
        Dim strSQL As String = ""
        Dim dtResults As New DataTable
        Dim objSettings As New AppSettings
        Dim objDBConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand
        Dim objClsDbFn As New ClassDbFunctions
        Dim dtStart As DateTime = DateTime.Now
        Try
            objDBConnection.ConnectionString = objSettings.GetConnectionString
            objDBConnection.Open()
            oleDbCommand.Connection = objDBConnection

            strSQL &= "SELECT PDC_DESC, "
            strSQL &= "  CNT, "
            strSQL &= "  PD_CODE, "
            strSQL &= "  PDC_ALIAS, "
            strSQL &= "  BMD_DATE, "
            strSQL &= "  BMC_SLNO, "
            strSQL &= "  STATUS "
            strSQL &= "FROM ( "
            strSQL &= "  (SELECT PRODESCRIPTION.PDC_DESC, "
            strSQL &= "    COUNT(TESTRESULT.PD_CODE) cnt, "
            strSQL &= "    PRODESCRIPTION.PD_CODE, "
            strSQL &= "    PRODESCRIPTION.PDC_ALIAS, "
            strSQL &= "    BILLMAST.BMD_DATE, "
            strSQL &= "    BILLMAST.BMC_SLNO, "
            ' Completed rows require TSC_PRINTED to be exactly 'Y', and grouping includes BMC_SLNO
            ' and BMD_DATE, so each row is one procedure on one bill.
            strSQL &= "    'Completed' Status "
            strSQL &= "  FROM BILLMAST, "
            strSQL &= "    BILLDETL, "
            strSQL &= "    TESTRESULT, "
            strSQL &= "    PRODESCRIPTION "

            strSQL &= "  WHERE BILLMAST.BMC_SLNO      =BILLDETL.BMC_SLNO "
            strSQL &= "  AND BILLDETL.BMC_SLNO        = TESTRESULT.BMC_SLNO "
            strSQL &= "  AND TESTRESULT.PD_CODE       = PRODESCRIPTION.PD_CODE "

            strSQL &= " AND BILLMAST.RH_CODE          =? "

            strSQL &= "  AND TESTRESULT.TSC_PRINTED   ='Y' "
            strSQL &= "  AND TESTRESULT.PD_CODE       =BILLDETL.PD_CODE "
            ' Today is the application server's date, unlike the SYSDATE used by the methods
            ' above, and TRUNC drops the time from BMD_DATE so any time on that day matches.
            strSQL &= "   AND TRUNC(BILLMAST.BMD_DATE) = TO_DATE('" & Today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','DD/MM/YYYY') "
            strSQL &= "  GROUP BY PRODESCRIPTION.PDC_DESC, "
            strSQL &= "    PRODESCRIPTION.PD_CODE, "
            strSQL &= "    PRODESCRIPTION.PDC_ALIAS, "
            strSQL &= "    BILLMAST.BMD_DATE, "
            strSQL &= "    BILLMAST.BMC_SLNO "
            strSQL &= "  ) "
            strSQL &= "UNION ALL "
            strSQL &= "  (SELECT PRODESCRIPTION.PDC_DESC, "
            strSQL &= "    COUNT(TESTRESULT.PD_CODE) cnt, "
            strSQL &= "    PRODESCRIPTION.PD_CODE, "
            strSQL &= "    PRODESCRIPTION.PDC_ALIAS, "
            strSQL &= "    BILLMAST.BMD_DATE, "
            strSQL &= "    BILLMAST.BMC_SLNO, "
            strSQL &= "    'Pending' Status "
            strSQL &= "  FROM BILLMAST, "
            strSQL &= "    BILLDETL, "
            strSQL &= "    TESTRESULT, "
            strSQL &= "    PRODESCRIPTION "
            strSQL &= "  WHERE BILLMAST.BMC_SLNO                 =BILLDETL.BMC_SLNO "
            strSQL &= "  AND BILLDETL.BMC_SLNO                   = TESTRESULT.BMC_SLNO "
            strSQL &= "  AND TESTRESULT.PD_CODE                  = PRODESCRIPTION.PD_CODE "
            strSQL &= " AND BILLMAST.RH_CODE          =? "
            strSQL &= "  AND TESTRESULT.PD_CODE                  =BILLDETL.PD_CODE "
            strSQL &= "   AND TRUNC(BILLMAST.BMD_DATE) = TO_DATE('" & Today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','DD/MM/YYYY') "
            ' Pending here means neither entered nor printed, with nulls counted as 'N'; a test
            ' that is entered but not yet printed falls in neither branch.
            strSQL &= "  AND NVL(TESTRESULT.TSC_ENTERED,'N')     = 'N' "
            strSQL &= "  AND NVL(TESTRESULT.TSC_PRINTED,'N')     ='N' "
            strSQL &= "  GROUP BY PRODESCRIPTION.PDC_DESC, "
            strSQL &= "    PRODESCRIPTION.PD_CODE, "
            strSQL &= "    PRODESCRIPTION.PDC_ALIAS, "
            strSQL &= "    BILLMAST.BMD_DATE, "
            strSQL &= "    BILLMAST.BMC_SLNO "
            strSQL &= "  )) "
            strSQL &= "GROUP BY PDC_DESC, "
            strSQL &= "  CNT, "
            strSQL &= "  PD_CODE, "
            strSQL &= "  PDC_ALIAS, "
            strSQL &= "  BMD_DATE, "
            strSQL &= "  BMC_SLNO, "
            strSQL &= "  STATUS "
            ' Within each description, Status sorts 'Completed' before 'Pending' alphabetically.
            strSQL &= "ORDER BY PDC_DESC, "
            strSQL &= "  Status ASC"

            oleDbCommand.CommandText = strSQL
            ' One binding per branch, in the order the ? marks appear in the string.
            oleDbCommand.Parameters.AddWithValue("?", If(RHcode, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(RHcode, ""))
            Using dtr = oleDbCommand.ExecuteReader
                dtResults.Load(dtr)
            End Using
            Return dtResults

        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            objDBConnection.Close()
        End Try

    End Function
    ''' <summary>
    ''' Lists today's tests awaiting results for one RH code, one row per procedure per bill: the
    ''' sample is accepted but the test is neither entered nor printed.
    ''' </summary>
    Public Function GetDailyProCountPending(ByVal RHcode As String) As DataTable
        Dim strSQL As String = ""
        Dim dtResults As New DataTable
        Dim objSettings As New AppSettings
        Dim objDBConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand
        Dim objClsDbFn As New ClassDbFunctions
        Dim dtStart As DateTime = DateTime.Now
        Try
            objDBConnection.ConnectionString = objSettings.GetConnectionString
            objDBConnection.Open()
            oleDbCommand.Connection = objDBConnection

            strSQL &= "SELECT PRODESCRIPTION.PDC_DESC, "
            strSQL &= "  COUNT(TESTRESULT.PD_CODE) cnt, "
            strSQL &= "  PRODESCRIPTION.PD_CODE, "
            strSQL &= "  PRODESCRIPTION.PDC_ALIAS, "
            strSQL &= "  BILLMAST.BMD_DATE, "
            strSQL &= "  BILLMAST.BMC_SLNO "
            strSQL &= "FROM BILLMAST, "
            strSQL &= "  BILLDETL, "
            strSQL &= "  TESTRESULT, "
            strSQL &= "  PRODESCRIPTION "
            strSQL &= "WHERE BILLMAST.BMC_SLNO        =BILLDETL.BMC_SLNO "
            strSQL &= "AND BILLDETL.BMC_SLNO          = TESTRESULT.BMC_SLNO "
            strSQL &= "AND TESTRESULT.PD_CODE         = PRODESCRIPTION.PD_CODE "
            strSQL &= " AND BILLMAST.RH_CODE          =? "
            strSQL &= "AND TESTRESULT.PD_CODE         =BILLDETL.PD_CODE "
            ' Uses the application server's Today, as GetDailyProCountCompleted does, so both
            ' lists refer to the same day.
            strSQL &= " AND TRUNC(BILLMAST.BMD_DATE) = TO_DATE('" & Today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','DD/MM/YYYY') "
            ' The TSC_SMPACCEPTED test makes this list narrower than the 'Pending' branch of
            ' GetDailyProCountCompleted, which does not check sample acceptance, so the two
            ' pending figures can differ for the same bill.
            strSQL &= " AND NVL(TESTRESULT.TSC_SMPACCEPTED,'N')  = 'Y' "
            strSQL &= " AND NVL(TESTRESULT.TSC_ENTERED,'N') = 'N' "
            strSQL &= " AND NVL(TESTRESULT.TSC_PRINTED,'N')='N' "
            strSQL &= "GROUP BY PRODESCRIPTION.PDC_DESC, "
            strSQL &= "  PRODESCRIPTION.PD_CODE, "
            strSQL &= "  PRODESCRIPTION.PDC_ALIAS, "
            strSQL &= "  BILLMAST.BMD_DATE, "
            strSQL &= "  BILLMAST.BMC_SLNO"

            oleDbCommand.CommandText = strSQL
            ' This statement has only one ?, so only one parameter is bound.
            oleDbCommand.Parameters.AddWithValue("?", If(RHcode, ""))
            Using dtr = oleDbCommand.ExecuteReader
                dtResults.Load(dtr)
            End Using
            Return dtResults

        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            objDBConnection.Close()
        End Try

    End Function
End Class
