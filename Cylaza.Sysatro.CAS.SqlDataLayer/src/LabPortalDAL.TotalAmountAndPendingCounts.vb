' Builds and runs aggregate SQL queries over bills, bill detail lines, test results and scan
' results for one RH_CODE, and returns per-product rows in a DataTable for a chosen period. Both
' methods follow the same pattern: read the connection string from AppSettings, open an OleDb
' connection, append SQL fragments while adding an RHCode parameter for each ? in text order, then
' load the reader into a DataTable. DayType chooses the period: 'D' for one day, 'W' and 'M' for
' windows ending today, and any other value for no date limit. Failures are logged with the
' request URL and rethrown as a plain Exception that carries only the message, and the connection
' is closed on every path.
Imports System.Data.OleDb
Imports System.Web.HttpContext
Imports System.Data
Imports System.Reflection.MethodBase
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LabPortalDAL

    ''' <summary>
    ''' Returns rows of PDC_DESC, cnt, PD_CODE, PDC_ALIAS and Amount from two UNION ALL branches
    ''' with no outer grouping. A product that has both bill lines and matching scan results
    ''' therefore appears in two rows, and callers that want one figure per product must combine
    ''' them.
    ''' </summary>
    Public Function GetTotalAmount(RHCode As String, DayType As String, ProcessDate As DateTime) As DataTable
        Dim sql As String = ""
        Dim oRes As New DataTable
        Dim dToday As DateTime = DateTime.Now

        ' The AppSettings instance supplies the connection string and is also the logger used in
        ' the Catch block, so it is created before the Try.
        Dim oAppSett As New AppSettings()
        ' Declared outside the Try so the Finally block can close it even when Open or the query
        ' fails.
        Dim oConnection As New OleDbConnection()
        Dim oOleCmd As New OleDbCommand()
        Dim oDBF As New ClassDbFunctions

        Try
            oConnection.ConnectionString = oAppSett.GetConnectionString()
            oConnection.Open()
            oOleCmd.Connection = oConnection

            ' Branch one counts bill detail lines per product and sums their net amounts, over
            ' bills of the given RH_CODE. Each fragment starts or ends with a space because the
            ' pieces are joined without separators.
            sql &= "( SELECT PRODESCRIPTION.PDC_DESC, "
            sql &= "  COUNT(BILLDETL.PD_CODE) cnt, "
            sql &= "  PRODESCRIPTION.PD_CODE, "
            sql &= "  PRODESCRIPTION.PDC_ALIAS, "
            sql &= "  SUM(BILLDETL.BMN_NETAMT) Amount "
            sql &= "FROM BILLMAST, "
            sql &= "  BILLDETL, "
            sql &= "  PRODESCRIPTION "
            sql &= "WHERE BILLMAST.BMC_SLNO      =BILLDETL.BMC_SLNO "
            sql &= "AND BILLDETL.PD_CODE       = PRODESCRIPTION.PD_CODE "
            sql &= " AND BILLMAST.RH_CODE          =? "
            ' OleDb binds parameters by position, not by name, so each AddWithValue must come in
            ' the same order as its ? in the final text. This one fills the first ?, and the one
            ' in the second branch fills the second.
            oOleCmd.Parameters.AddWithValue("?", Convert.ToString(RHCode))

            ' Filters BMD_DATE by period. Only literals and SYSDATE are added here, with no ?
            ' placeholders, so parameter order is unaffected. A DayType other than D, W or M adds
            ' no condition and counts every date.
            Select Case DayType
                Case "D"
                    ' DateTime.MinValue signals that no date was given, so D then falls back to
                    ' the database's current day.
                    If ProcessDate <> DateTime.MinValue Then
                        ' Only the date part of ProcessDate is used. It is formatted with the
                        ' invariant culture so the text always matches the dd/MM/yyyy mask, and a
                        ' ProcessDate at 14:30 still selects that whole day from 00:00:00 to
                        ' 23:59:59.
                        sql &= "       AND  (BILLMAST.BMD_DATE BETWEEN TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                        sql &= "                                AND TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')) "
                    Else
                        ' SYSDATE is read from the database server's clock, so here "today"
                        ' follows the server, not the web host.
                        sql &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        sql &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
                    End If
                Case "M"
                    ' The window starts at midnight 30 days back and ends at 23:59:59 today, so it
                    ' spans 31 calendar days. ProcessDate is ignored for M and W.
                    sql &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE-30,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    sql &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
                Case "W"
                    ' Same shape as M: from midnight seven days back through today, eight calendar
                    ' days in all.
                    sql &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE-7,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    sql &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End Select
            sql &= "GROUP BY PRODESCRIPTION.PDC_DESC, "
            sql &= "  PRODESCRIPTION.PD_CODE, "
            sql &= "  PRODESCRIPTION.PDC_ALIAS )"
            ' UNION ALL keeps duplicate rows, so identical rows from the two branches are not
            ' merged into one.
            sql &= " UNION ALL "
            ' Branch two counts scan results per scanned product, limited to products in a group
            ' whose category has type 'R'. The matching bill detail line's net amount is summed
            ' once per scan row.
            sql &= "( SELECT PRODESCRIPTION.PDC_DESC, "
            sql &= "  COUNT(SCANRESULT.PD_CODE) cnt, "
            sql &= "  PRODESCRIPTION.PD_CODE, "
            sql &= "  PRODESCRIPTION.PDC_ALIAS, "
            sql &= "  SUM(BILLDETL.BMN_NETAMT) Amount "
            sql &= "FROM BILLMAST, "
            sql &= "  BILLDETL, "
            sql &= "  SCANRESULT, "
            sql &= "  PRODESCRIPTION, "
            sql &= "  PROCATEGORY, "
            sql &= "  PROGROUP "
            sql &= "WHERE BILLMAST.BMC_SLNO      =BILLDETL.BMC_SLNO "
            sql &= "AND BILLDETL.BMC_SLNO        = SCANRESULT.BMC_SLNO "
            sql &= "AND SCANRESULT.PD_CODE       = PRODESCRIPTION.PD_CODE "
            sql &= "AND PRODESCRIPTION.PG_CODE    = PROGROUP.PG_CODE "
            sql &= "AND PROGROUP.PC_CODE          = PROCATEGORY.PC_CODE "
            sql &= "AND PROCATEGORY.PCC_TYPE      ='R' "
            ' Scan rows that carry a sub code are left out; only rows where TSC_PDCODESUB is null
            ' are counted.
            sql &= "AND SCANRESULT.TSC_PDCODESUB IS NULL "
            sql &= " AND BILLMAST.RH_CODE          =? "
            oOleCmd.Parameters.AddWithValue("?", Convert.ToString(RHCode))
            ' Ties each scan row to the detail line of the same bill and product. Without it,
            ' every scan row would pair with every line of its bill and inflate both cnt and
            ' Amount.
            sql &= "AND SCANRESULT.PD_CODE       =BILLDETL.PD_CODE "
            ' The date block is repeated word for word because each branch must filter its own
            ' BILLMAST rows. A change to the window has to be made in every copy.
            Select Case DayType
                Case "D"
                    If ProcessDate <> DateTime.MinValue Then
                        sql &= "       AND  (BILLMAST.BMD_DATE BETWEEN TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                        sql &= "                                AND TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')) "
                    Else
                        sql &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        sql &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
                    End If
                Case "M"
                    sql &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE-30,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    sql &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
                Case "W"
                    sql &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE-7,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    sql &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End Select
            sql &= "GROUP BY PRODESCRIPTION.PDC_DESC, "
            sql &= "  PRODESCRIPTION.PD_CODE, "
            sql &= "  PRODESCRIPTION.PDC_ALIAS )"

            oOleCmd.CommandText = sql

            ' Load reads the whole result before the reader is disposed, so the returned DataTable
            ' stays usable after the Finally block closes the connection.
            Using dr As OleDbDataReader = oOleCmd.ExecuteReader
                oRes.Load(dr)
            End Using

            Return oRes
        Catch ex As Exception
            ' The log entry holds the declaring type, the method name, the exception message and
            ' the raw URL of HttpContext.Current's request, and the exception itself is passed to
            ' the logger.
            oAppSett.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & _
                                    GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                    Current.Request.RawUrl & " - " & GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The new Exception carries only the message; the original exception type and stack
            ' trace reach only the log.
            Throw New Exception(ex.Message)
        Finally
            ' Runs after the return value is taken and after the Catch rethrows, so the connection
            ' is closed on both success and failure.
            oConnection.Close()
        End Try

    End Function


    ''' <summary>
    ''' Returns one row per product with PDC_DESC, CNTCOMP, CNTPEND, PD_CODE and PDC_ALIAS, sorted
    ''' by description. Four UNION ALL branches each fill one count and put 0 in the other, and the
    ''' outer query collapses them with MAX. For example, if the bill branches give product X
    ''' CNTPEND 3 and CNTCOMP 5 and a scan branch gives CNTCOMP 2, the row reads CNTCOMP 5, CNTPEND
    ''' 3. Counts from the bill and scan branches are not added; the larger one wins.
    ''' </summary>
    Public Function GetCountCompPending(RHCode As String, DayType As String, ProcessDate As DateTime) As DataTable
        Dim sql As String = ""
        Dim oRes As New DataTable
        Dim dToday As DateTime = DateTime.Now

        Dim oAppSett As New AppSettings()
        Dim oConnection As New OleDbConnection()
        Dim oOleCmd As New OleDbCommand()
        Dim oDBF As New ClassDbFunctions

        Try
            oConnection.ConnectionString = oAppSett.GetConnectionString()
            oConnection.Open()
            oOleCmd.Connection = oConnection

            sql &= "SELECT PDC_DESC, "
            sql &= "  MAX(CNTCOMP) CNTCOMP, "
            sql &= "  MAX(CNTPEND) CNTPEND, "
            sql &= "  PD_CODE, "
            sql &= "  PDC_ALIAS "
            sql &= "FROM ( "
            ' Branch one, pending tests, counts bill detail lines that have at least one test
            ' result with the same bill serial and BMC_CNT whose TSC_PRINTED is not 'Y'.
            sql &= "  ( SELECT  PRODESCRIPTION.PDC_DESC,0 CNTCOMP,COUNT(BILLDETL.PD_CODE ) CNTPEND  , "
            sql &= "   PRODESCRIPTION.PD_CODE ,PRODESCRIPTION.PDC_ALIAS  "
            sql &= "   FROM BILLMAST,billdetl ,PRODESCRIPTION  "
            sql &= "   where BILLMAST.bmc_slno = billdetl.bmc_slno "
            sql &= "    and PRODESCRIPTION.PD_CODE = BILLDETL.PD_CODE "

            Select Case DayType
                Case "D"
                    If ProcessDate <> DateTime.MinValue Then
                        sql &= "       AND  (BILLMAST.BMD_DATE BETWEEN TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                        sql &= "                                AND TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')) "
                    Else
                        sql &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        sql &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
                    End If
                Case "M"
                    sql &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE-30,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    sql &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
                Case "W"
                    sql &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE-7,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    sql &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End Select
            ' The subquery is correlated per bill and per BMC_CNT of the detail line. NVL makes a
            ' null TSC_PRINTED count as 'N', so results with no printed flag set are pending.
            sql &= "  and BILLMAST.bmc_slno  in (select testresult.bmc_slno from testresult where testresult.bmc_slno = BILLMAST.bmc_slno  "
            sql &= "  And billdetl.BMC_CNT = testresult.BMC_CNT   AND NVL(TESTRESULT.TSC_PRINTED,'N')     ='N'    ) "
            sql &= "  AND BILLMAST.RH_CODE          =? "
            ' First of four RHCode parameters; the ? in each following branch takes the next
            ' AddWithValue in order.
            oOleCmd.Parameters.AddWithValue("?", Convert.ToString(RHCode))

            sql &= "  GROUP BY PRODESCRIPTION.PDC_DESC, "
            sql &= "    PRODESCRIPTION.PD_CODE, "
            sql &= "    PRODESCRIPTION.PDC_ALIAS "
            sql &= "  ) "
            sql &= "UNION ALL "
            ' Branch two, completed tests, uses the same joins and date window as branch one, but
            ' the test result must be printed ('Y'). A detail line with both printed and unprinted
            ' results is counted in both branches.
            sql &= "  ( SELECT  PRODESCRIPTION.PDC_DESC,COUNT(BILLDETL.PD_CODE ) CNTCOMP,0 CNTPEND  , "
            sql &= "   PRODESCRIPTION.PD_CODE ,PRODESCRIPTION.PDC_ALIAS  "
            sql &= "   FROM BILLMAST,billdetl ,PRODESCRIPTION  "
            sql &= "   where BILLMAST.bmc_slno = billdetl.bmc_slno "
            sql &= "    and PRODESCRIPTION.PD_CODE = BILLDETL.PD_CODE "

            Select Case DayType
                Case "D"
                    If ProcessDate <> DateTime.MinValue Then
                        sql &= "       AND  (BILLMAST.BMD_DATE BETWEEN TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                        sql &= "                                AND TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')) "
                    Else
                        sql &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        sql &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
                    End If
                Case "M"
                    sql &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE-30,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    sql &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
                Case "W"
                    sql &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE-7,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    sql &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End Select
            sql &= "  and BILLMAST.bmc_slno  in (select testresult.bmc_slno from testresult where testresult.bmc_slno = BILLMAST.bmc_slno  "
            sql &= "  And billdetl.BMC_CNT = testresult.BMC_CNT    AND NVL(TESTRESULT.TSC_PRINTED,'N')     ='Y'    ) "
            sql &= "  AND BILLMAST.RH_CODE          =? "
            oOleCmd.Parameters.AddWithValue("?", Convert.ToString(RHCode))

            sql &= "  GROUP BY PRODESCRIPTION.PDC_DESC, "
            sql &= "    PRODESCRIPTION.PD_CODE, "
            sql &= "    PRODESCRIPTION.PDC_ALIAS "
            sql &= "  ) "
            sql &= "UNION ALL "
            ' Branch three, completed scans, counts scan results of category type 'R' with no sub
            ' code whose SCAN_PRINTED is 'Y'. A null flag fails this test, so such rows are not
            ' counted here.
            sql &= "  (SELECT PRODESCRIPTION.PDC_DESC, "
            sql &= "    COUNT(SCANRESULT.PD_CODE) CNTCOMP, "
            sql &= "    0 CNTPEND, "
            sql &= "    PRODESCRIPTION.PD_CODE, "
            sql &= "    PRODESCRIPTION.PDC_ALIAS "
            sql &= "  FROM BILLMAST, "
            sql &= "    BILLDETL, "
            sql &= "    SCANRESULT, "
            sql &= "    PRODESCRIPTION, "
            sql &= "  PROCATEGORY, "
            sql &= "  PROGROUP "
            sql &= "  WHERE BILLMAST.BMC_SLNO      =BILLDETL.BMC_SLNO "
            sql &= "  AND BILLDETL.BMC_SLNO        = SCANRESULT.BMC_SLNO "
            sql &= "  AND SCANRESULT.PD_CODE       = PRODESCRIPTION.PD_CODE "

            sql &= "AND PRODESCRIPTION.PG_CODE    = PROGROUP.PG_CODE "
            sql &= "AND PROGROUP.PC_CODE          = PROCATEGORY.PC_CODE "
            sql &= "AND PROCATEGORY.PCC_TYPE      ='R' "
            sql &= "AND SCANRESULT.TSC_PDCODESUB IS NULL "
            sql &= " AND BILLMAST.RH_CODE          =? "
            oOleCmd.Parameters.AddWithValue("?", Convert.ToString(RHCode))

            sql &= "  AND SCANRESULT.SCAN_PRINTED   ='Y' "
            sql &= "  AND SCANRESULT.PD_CODE       =BILLDETL.PD_CODE "

            Select Case DayType
                Case "D"
                    If ProcessDate <> DateTime.MinValue Then
                        sql &= "       AND  (BILLMAST.BMD_DATE BETWEEN TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                        sql &= "                                AND TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')) "
                    Else
                        sql &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        sql &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
                    End If
                Case "M"
                    sql &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE-30,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    sql &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
                Case "W"
                    sql &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE-7,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    sql &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End Select

            sql &= "  GROUP BY PRODESCRIPTION.PDC_DESC, "
            sql &= "    PRODESCRIPTION.PD_CODE, "
            sql &= "    PRODESCRIPTION.PDC_ALIAS "
            sql &= "  ) "
            sql &= "UNION ALL "
            ' Branch four, pending scans, uses the same scan joins as branch three but puts its
            ' count in CNTPEND.
            sql &= "  (SELECT PRODESCRIPTION.PDC_DESC, "
            sql &= "    0 CNTCOMP, "
            sql &= "    COUNT(SCANRESULT.PD_CODE) CNTPEND, "
            sql &= "    PRODESCRIPTION.PD_CODE, "
            sql &= "    PRODESCRIPTION.PDC_ALIAS "
            sql &= "  FROM BILLMAST, "
            sql &= "    BILLDETL, "
            sql &= "    SCANRESULT, "
            sql &= "    PRODESCRIPTION, "
            sql &= "  PROCATEGORY, "
            sql &= "  PROGROUP "
            sql &= "  WHERE BILLMAST.BMC_SLNO                 =BILLDETL.BMC_SLNO "
            sql &= "  AND BILLDETL.BMC_SLNO                   = SCANRESULT.BMC_SLNO "
            sql &= "  AND SCANRESULT.PD_CODE                  = PRODESCRIPTION.PD_CODE "

            sql &= "AND PRODESCRIPTION.PG_CODE    = PROGROUP.PG_CODE "
            sql &= "AND PROGROUP.PC_CODE          = PROCATEGORY.PC_CODE "
            sql &= "AND PROCATEGORY.PCC_TYPE      ='R' "
            sql &= "AND SCANRESULT.TSC_PDCODESUB IS NULL "

            sql &= " AND BILLMAST.RH_CODE          =? "
            oOleCmd.Parameters.AddWithValue("?", Convert.ToString(RHCode))
            sql &= "  AND SCANRESULT.PD_CODE                  =BILLDETL.PD_CODE "

            Select Case DayType
                Case "D"
                    If ProcessDate <> DateTime.MinValue Then
                        sql &= "       AND  (BILLMAST.BMD_DATE BETWEEN TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                        sql &= "                                AND TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')) "
                    Else
                        sql &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        sql &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
                    End If
                Case "M"
                    sql &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE-30,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    sql &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
                Case "W"
                    sql &= "                AND ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE-7,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    sql &= "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End Select

            ' To count as pending, a scan must be entered and not printed, with null treated as
            ' 'N' for both flags. Scans whose SCAN_ENTERED is not 'Y' appear in neither scan
            ' branch.
            sql &= "  AND NVL(SCANRESULT.SCAN_ENTERED,'N')     = 'Y' "
            sql &= "  AND NVL(SCANRESULT.SCAN_PRINTED,'N')     ='N' "
            sql &= "  GROUP BY PRODESCRIPTION.PDC_DESC, "
            sql &= "    PRODESCRIPTION.PD_CODE, "
            sql &= "    PRODESCRIPTION.PDC_ALIAS "
            sql &= "  )) "
            ' The outer grouping merges the branch rows for each product. Counts are never
            ' negative, so MAX passes over the zero placeholders and each column takes the largest
            ' real count.
            sql &= "GROUP BY PDC_DESC, "
            sql &= "  PD_CODE, "
            sql &= "  PDC_ALIAS "
            ' The sort is by description alone, so products that share a description come out in
            ' no set order among themselves.
            sql &= "ORDER BY PDC_DESC ASC"

            oOleCmd.CommandText = sql

            Using dr As OleDbDataReader = oOleCmd.ExecuteReader
                oRes.Load(dr)
            End Using

            Return oRes
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & _
                                    GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                    Current.Request.RawUrl & " - " & GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            oConnection.Close()
        End Try

    End Function

End Class
