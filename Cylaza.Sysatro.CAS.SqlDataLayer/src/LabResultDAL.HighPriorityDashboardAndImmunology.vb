' Runs three read-only lab result queries, each with its own OLE DB connection, positional "?"
' parameters and a DataTable filled from a reader. The dashboard query counts today's urgent items
' at each stage of the lab flow. The print query lists one bill's test results, filtered by print
' state and entry state. The immunology query returns normal-value ranges, taking those stored
' with the bill first and the test's defaults second. Errors are logged through
' AppSettings.SaveTextToFile and the method returns Nothing, while Finally disposes the command
' and connection.
Imports System.IO
Imports System.Configuration
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class LabResultDAL

    ''' <summary>
    ''' Returns one row for each of the groups PR, WL, RE, RV, RP and RD, with a count and a label.
    ''' Every branch is a COUNT(*) with no GROUP BY, so each one yields exactly one row, even when
    ''' its count is 0.
    ''' </summary>
    Public Function GetHighPriorityPendingDataForDashBoard(ByVal MhCode As String) As DataTable
        Dim ObjAppSet As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim dbCmd As New OleDbCommand
        Dim dt As New DataTable()
        Dim sSql As String = ""
        Dim Coltype As String = ""

        Try
            dbConn.ConnectionString = ObjAppSet.GetConnectionString()
            dbConn.Open()
            dbCmd.Connection = dbConn
            ' The PR count adds two parts. A counts inpatient request details, joined through
            ' IPADMISS, whose samples are not yet collected and whose detail priority is H. B
            ' counts requests with no bill and no IP number, joined through PATIENT, whose master
            ' priority is H. A and B each return one row, so their comma join gives one row. For
            ' example, 2 and 3 give REQCOUNT 5.
            sSql = " SELECT GRP, REQCOUNT, LABELNAME "
            sSql += "  FROM ( (SELECT GRP, A.ONE + B.TWO REQCOUNT, 'Procedure Request' LABELNAME "
            sSql += "            FROM (SELECT 'PR' GRP, COUNT (*) ONE "
            sSql += "                    FROM PATPROCDREQMST, PATPROCDREQDET, IPADMISS "
            sSql += "                   WHERE     PATPROCDREQMST.PR_SLNO = PATPROCDREQDET.PR_SLNO "
            sSql += "                         AND (PATPROCDREQMST.IP_NO = IPADMISS.IP_NO) "
            sSql += "                         AND NVL (PRC_CANCEL, 'N') = 'N' "
            sSql += "                         AND NVL (PAC_SMPCOLLECTED, 'N') = 'N' "
            sSql += "                         AND PATPROCDREQMST.PRC_MHCODE = ? "
            sSql += "                         AND NVL (PATPROCDREQDET.PROCEDURE_PRIORITY, 'L') = "
            sSql += "                                'H' "
            ' Today's range is built from SYSDATE's date with 00:00:00 and 23:59:59, so "today"
            ' follows the database server's clock and not the web server's.
            sSql += "                         AND (PRD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sSql += "                         AND (PRD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) A, "
            sSql += "                 (SELECT 'PR' GRP1, COUNT (*) TWO "
            sSql += "                    FROM PATPROCDREQMST, PATPROCDREQDET, PATIENT "
            sSql += "                   WHERE     PATPROCDREQMST.PR_SLNO = PATPROCDREQDET.PR_SLNO "
            sSql += "                         AND (PATPROCDREQMST.PT_NO = PATIENT.PT_NO) "
            sSql += "                         AND NVL (PRC_CANCEL, 'N') = 'N' "
            sSql += "                         AND PATPROCDREQMST.BMC_SLNO IS NULL "
            ' NVL maps a null IP number to 'N', so only requests with no IP number pass this test.
            sSql += "                         AND NVL (PATPROCDREQMST.IP_NO, 'N') = 'N' "
            sSql += "                         AND PATPROCDREQMST.PRC_MHCODE = ? "
            sSql += "                         AND NVL (PATPROCDREQMST.PRC_PRIORITY, 'L') = "
            sSql += "                                'H' "
            sSql += "                         AND (PRD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sSql += "                         AND (PRD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) B) "
            sSql += "        UNION ALL "
            ' WL counts urgent tests that have a sample number but no worklist number yet. Joining
            ' WORKGROUPDETL counts a test once for each work group row that lists its
            ' sub-procedure.
            sSql += "        (SELECT 'WL' GRP, COUNT (*), 'Work List' LABELNAME "
            sSql += "           FROM BILLMAST, "
            sSql += "                TESTRESULT, "
            sSql += "                PRODESCRIPTION, "
            sSql += "                WORKGROUPDETL "
            sSql += "          WHERE     BILLMAST.BMC_SLNO = TESTRESULT.BMC_SLNO "
            sSql += "                AND TESTRESULT.TSC_PDCODESUB = PRODESCRIPTION.PD_CODE "
            sSql += "                AND TESTRESULT.TSC_PDCODESUB = WORKGROUPDETL.PD_CODE "
            sSql += "                AND TESTRESULT.LABOUTLET = "
            ' The lab outlet comes from the hospital's MULTIHOSPITAL row. If more than one row had
            ' this MH_CODE, the scalar subquery would fail and the method would return Nothing.
            sSql += "                       (SELECT MULTIHOSPITAL.LABOUTLET "
            sSql += "                          FROM MULTIHOSPITAL "
            sSql += "                         WHERE MULTIHOSPITAL.MH_CODE = ?) "
            sSql += "                AND TSC_WORKLISTNO IS NULL "
            sSql += "                AND SMC_SLNO IS NOT NULL "
            sSql += "                AND BILLMAST.BMC_CANCEL IS NULL "
            sSql += "                AND NVL (TESTRESULT.TSC_URGENT, 'L') = 'H' "
            sSql += "                AND (BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sSql += "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            sSql += "        UNION ALL "
            ' RE counts urgent tests not yet entered whose checked flag, with null read as N, is
            ' not Y, F or O.
            sSql += "        (SELECT 'RE' GRP, COUNT (*), 'Result Entry' LABELNAME "
            sSql += "           FROM BILLMAST, TESTRESULT, PRODESCRIPTION "
            sSql += "          WHERE BILLMAST.BMC_SLNO = TESTRESULT.BMC_SLNO "
            sSql += "                AND TESTRESULT.TSC_PDCODESUB = PRODESCRIPTION.PD_CODE "
            sSql += "                AND TESTRESULT.LABOUTLET = "
            sSql += "                       (SELECT MULTIHOSPITAL.LABOUTLET "
            sSql += "                          FROM MULTIHOSPITAL "
            sSql += "                         WHERE MULTIHOSPITAL.MH_CODE = ?) "
            sSql += "                AND BILLMAST.BMC_CANCEL IS NULL "
            sSql += "                AND NVL (TESTRESULT.TSC_ENTERED, 'N') <> 'Y' "
            sSql += "                AND NVL (TESTRESULT.TSC_CHECKED, 'N') NOT IN ('Y', 'F', 'O') "
            sSql += "                AND NVL (TESTRESULT.TSC_URGENT, 'L') = 'H' "
            sSql += "                AND (BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sSql += "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss'))) "

            ' The bracket before this point closes the group of the first three branches. RV, RP
            ' and RD are then appended with UNION ALL at the top level, which groups the branches
            ' without changing any count.
            sSql += "UNION ALL "
            sSql += "(SELECT 'RV' GRP, COUNT (*), 'Result Verification' LABELNAME "
            sSql += "   FROM BILLMAST, TESTRESULT, PRODESCRIPTION "
            sSql += "  WHERE     BILLMAST.BMC_SLNO = TESTRESULT.BMC_SLNO "
            sSql += "        AND TESTRESULT.TSC_PDCODESUB = PRODESCRIPTION.PD_CODE "
            sSql += "        AND TESTRESULT.LABOUTLET = (SELECT MULTIHOSPITAL.LABOUTLET "
            sSql += "                                      FROM MULTIHOSPITAL "
            sSql += "                                     WHERE MULTIHOSPITAL.MH_CODE = ?) "
            sSql += "        AND BILLMAST.BMC_CANCEL IS NULL "
            ' These two comparisons have no NVL, unlike RE. A null TSC_CHECKED drops the row, and
            ' a null TSC_ENTERED passes only when PDC_VIEWINCHECKING is Y.
            sSql += "        AND (TESTRESULT.TSC_ENTERED <> 'N' OR PDC_VIEWINCHECKING = 'Y') "
            sSql += "        AND TESTRESULT.TSC_CHECKED NOT IN ('Y', 'O') "
            sSql += "        AND NVL (TESTRESULT.TSC_URGENT, 'L') = 'H' "
            sSql += "        AND (BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sSql += "        AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "

            sSql += "UNION ALL "


            ' RP counts entered, unprinted urgent tests. Here a bill counts as not cancelled when
            ' BMC_CANCEL is null or 'N', while WL, RE and RV accept only null.
            sSql += "(SELECT 'RP' GRP, COUNT (*), 'Result Print' LABELNAME "
            sSql += "   FROM BILLMAST, TESTRESULT "
            sSql += "  WHERE     TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
            sSql += "        AND TESTRESULT.LABOUTLET = (SELECT MULTIHOSPITAL.LABOUTLET "
            sSql += "                                      FROM MULTIHOSPITAL "
            sSql += "                                     WHERE MULTIHOSPITAL.MH_CODE = ?) "
            sSql += "        AND NVL (BILLMAST.BMC_CANCEL, 'N') = 'N' "
            sSql += "        AND (TESTRESULT.TSC_ENTERED = 'Y') "
            sSql += "        AND (NVL (TESTRESULT.TSC_PRINTED, 'N') = 'N') "
            sSql += "        AND NVL (TESTRESULT.TSC_URGENT, 'L') = 'H' "
            sSql += "        AND (BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sSql += "        AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            sSql += "UNION ALL "
            ' RD counts urgent tests that are entered, verified and printed but not yet delivered.
            sSql += "(SELECT 'RD' GRP, COUNT (*), 'Result Delivery' LABELNAME "
            sSql += "   FROM BILLMAST, TESTRESULT "
            sSql += "  WHERE     TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
            sSql += "        AND TESTRESULT.LABOUTLET = (SELECT MULTIHOSPITAL.LABOUTLET "
            sSql += "                                      FROM MULTIHOSPITAL "
            sSql += "                                     WHERE MULTIHOSPITAL.MH_CODE = ?) "
            sSql += "        AND NVL (BILLMAST.BMC_CANCEL, 'N') = 'N' "
            'Checking the Result Delivery condition as Entered and Verified 
            sSql += "        AND (NVL (TESTRESULT.TSC_ENTERED, 'N') = 'Y') "
            sSql += "        AND (NVL (TESTRESULT.TSC_CHECKED, 'N') = 'Y') "
            sSql += "        AND (NVL (TESTRESULT.TSC_PRINTED, 'N') = 'Y') "
            sSql += "        AND (NVL (TESTRESULT.TSC_DELIVERED, 'N') = 'N') "
            sSql += "        AND NVL (TESTRESULT.TSC_URGENT, 'L') = 'H' "
            sSql += "        AND (BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sSql += "        AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy') || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "

            dbCmd.CommandText = sSql
            ' The text holds seven placeholders: two in PR and one in each of the five lab-outlet
            ' subqueries. All seven take the same hospital code, so the loop binds seven copies by
            ' position. Adding or removing a branch means changing this count too.
            For i As Integer = 1 To 7
                dbCmd.Parameters.AddWithValue("?", If(MhCode, ""))
            Next
            Using sdr = dbCmd.ExecuteReader()
                dt.Load(sdr)
            End Using
            dbConn.Close()
            Return dt

        Catch ex As Exception
            ObjAppSet.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The statement text is logged on its own so the failing SQL can be read back. It
            ' shows only "?" placeholders, not the bound hospital code.
            ObjAppSet.SaveTextToFile(sSql, Nothing, "", "")

            Return Nothing
        Finally
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the printable results of one bill book number. PrintStat is a comma-separated list of
    ''' TSC_PRINTED values, such as N or 'Y','N'.
    ''' </summary>
    Public Function GetTestForPrint(ByVal BmscSlno As String, Optional ByVal PrintStat As String = "N") As DataTable
        Dim ObjAppSet As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim dbCmd As New OleDbCommand
        Dim dt As New DataTable()
        Dim sSql As String = ""
        Dim Coltype As String = ""

        Try
            dbConn.ConnectionString = ObjAppSet.GetConnectionString()
            dbConn.Open()
            sClinicalUser = ObjAppSet.GetClinicalUser()
            dbCmd.Connection = dbConn

            ' First reads the hospital's MHC_LABTGWISEFILTER flag, with null read as Y. The
            ' hospital code comes from the session item HoCode, not from a parameter. If no
            ' hospital row matches, ExecuteScalar returns Nothing.
            sSql = " SELECT NVL(MHC_LABTGWISEFILTER,'Y') MHC_LABTGWISEFILTER FROM MULTIHOSPITAL WHERE MH_CODE=?"
            dbCmd.CommandText = sSql
            dbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").trim)
            Dim sResFilter As Object = dbCmd.ExecuteScalar()
            ' The command is reused for the main query, so the hospital code must be cleared
            ' first. Otherwise it would bind to the main query's first placeholder.
            dbCmd.Parameters.Clear()

            'Order by PDN_ORDER is added 
            sSql = " SELECT TESTRESULT.BMC_SLNO,    " 'BMSC_SLNO
            sSql += " PRODESCRIPTION.PDC_DESC ResultTest, "
            sSql += " P1.PDC_DESC   ResultGrpTest, "
            sSql += " P2.PDC_DESC   ResultMainTest, "
            sSql += "TESTRESULT.BMC_CNT,    " 'RSC_NO
            sSql += "TESTRESULT.PT_NO,    "
            sSql += "TESTRESULT.PD_CODE,    "
            sSql += "TESTRESULT.SMC_SLNO,    "
            sSql += "TESTRESULT.TSC_PDCODESUB,TSC_MAIN_PDCODESUB,    "
            sSql += "BILLMAST.BM_NO,    "
            sSql += "BILLMAST.BMD_DATE,    "
            sSql += "BILLMAST.PTC_NAME,    "
            sSql += "TESTRESULT.TSC_PRINTED,    "
            sSql += "'Y' select_flg,    "
            sSql += "'N' r_protect,    "
            sSql += "TESTRESULT.TSC_UNITS,    "
            sSql += "TESTRESULT.TSC_RESULT || ' ' || NVL(TESTRESULT.TSC_RESULTSYMBOL,'') TSC_RESULT,    "
            'To fix the issue for the result value starts with zero and have numeric values less than 1 => ex : 0.45,0.123
            sSql += "TRIM( (CASE WHEN TSN_RESULT > 0 AND TSN_RESULT < 1 THEN TO_CHAR(TSN_RESULT,CONCAT('0D',(SELECT SYS_CONNECT_BY_PATH('','9') FROM DUAL WHERE LEVEL = decode(PRODESCRIPTION.PDN_RESULTROUND,0,3,PRODESCRIPTION.PDN_RESULTROUND) CONNECT BY level <= decode(PRODESCRIPTION.PDN_RESULTROUND,0,3,PRODESCRIPTION.PDN_RESULTROUND) ))) || ' '|| NVL(TESTRESULT.TSC_RESULTSYMBOL,'') ELSE TSN_RESULT || ' ' || NVL(TESTRESULT.TSC_RESULTSYMBOL,'')  END)) TSN_RESULT, "
            sSql += "TESTRESULT.TSC_NORMAL,    "
            sSql += "TESTRESULT.TSC_CHECKED, NVL(TESTRESULT.TSC_ENTERED,'N') TSC_ENTERED,   "
            sSql += "TESTRESULT.PDC_TESTREPTYPE PDC_REPTYPE,    "
            ' This CASE holds the first placeholder in the text, so the flag is bound first. It
            ' uses the same flag as the PROGROUP join below, so PG_CODE matches the group the row
            ' was joined through.
            sSql += "(CASE WHEN ?='Y' THEN  TESTRESULT.PG_CODE ELSE PRODESCRIPTION.PG_CODE END) PG_CODE,    "
            sSql += "'Y' select_all,    "
            sSql += "TESTRESULT.TSC_DOUBLEVERIFICATION, "
            sSql += "nvl(TESTRESULT.TSC_NORMTYPE,'N') TSC_NORMTYPE, "
            sSql += "NVL(TTC_PTTYPE,'NO') ptc_pttype, "
            sSql += "NVL(TESTRESULT.TSC_RESULTHIDE,'N') TSC_RESULTHIDE, "
            ' seq_no is 1 for the listed report types and 2 for any other type, including null.
            sSql += "DECODE(TESTRESULT.PDC_TESTREPTYPE,'N',1,'B',1,'G',1,'F',1,'U',1,'S',1,'D',1,'A',1,'Y',1,'X',1,'I',1,2) seq_no,TGN_NO, "
            sSql += "NVL(PRODESCRIPTION.PDC_NABL, 'N') PDC_NABL, "
            ' BDC_DOCATTACHED takes MAX over the matching bill detail rows, so one Y among N rows
            ' gives Y. With no matching row the result is null, which becomes N.
            sSql += "PROGROUP.PGC_DESC,PROGROUP.PGN_ORDER,PRODESCRIPTION.PDN_ORDER,NVL(TSC_TESTOUTSIDE,'N') TSC_TESTOUTSIDE,TESTRESULT.TSC_TESTOUTSIDEREMARKS,TESTRESULT.LABOUTLET,(SELECT NVL(MAX(BDC_DOCATTACHED),'N') FROM BILLDETL WHERE BILLDETL.BMC_SLNO=TESTRESULT.BMC_SLNO AND BILLDETL.PD_CODE=TESTRESULT.PD_CODE AND BILLDETL.BMC_CNT = TESTRESULT.BMC_CNT) BDC_DOCATTACHED,testresult.tsc_frlaboutlet "
            sSql += "FROM TESTRESULT,    "
            sSql += "BILLMAST,   "
            sSql += "PRODESCRIPTION,   "
            sSql += "PRODESCRIPTION P1,   "
            sSql += "PRODESCRIPTION P2,   "
            sSql += "PROGROUP ,BILLDETL  "
            sSql += "WHERE ( ( TESTRESULT.BMC_SLNO = ? ) AND   "
            sSql += "        (TESTRESULT.TSC_PDCODESUB = PRODESCRIPTION.PD_CODE) AND   "
            sSql += "        (TESTRESULT.TSC_MAIN_PDCODESUB = P1.PD_CODE) AND   "
            sSql += "        (TESTRESULT.PD_CODE = P2.PD_CODE) AND   "

            ' sResFilter is an Object. A missing hospital row leaves it Nothing, which VB compares
            ' as an empty string, so the join falls back to the procedure's PG_CODE. The empty
            ' value bound later makes the CASE above choose the same column.
            If sResFilter = "Y" Then
                sSql += "        (TESTRESULT.PG_CODE = PROGROUP.PG_CODE) AND   "
            Else
                sSql += "        (PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE) AND   "
            End If

            ' Each comma-separated value is trimmed, has its single quotes stripped and gets its
            ' own placeholder. For example, "'Y', 'N'" becomes Y and N with IN (?,?). An empty
            ' PrintStat gives one empty value.
            Dim printStatValues() As String = PrintStat.Trim.Split(","c)
            Dim printStatMarks As String = ""
            For i As Integer = 0 To printStatValues.Length - 1
                printStatValues(i) = printStatValues(i).Trim.Trim("'"c)
                printStatMarks += If(i = 0, "?", ",?")
            Next
            sSql += "        (TESTRESULT.TSC_PRINTED IN (" & printStatMarks & ") )AND   "
            ' When the app setting DefaultAllInLabResultPrint is 1, tests not yet entered (N) are
            ' also included. A missing setting is treated as 0, which keeps only the entered
            ' states Y and J.
            Dim _ResultPrintDefaultEnteredStat As String = System.Configuration.ConfigurationManager.AppSettings("DefaultAllInLabResultPrint")
            If IsNothing(_ResultPrintDefaultEnteredStat) Then _ResultPrintDefaultEnteredStat = 0
            If _ResultPrintDefaultEnteredStat = 1 Then
                sSql += "( NVL(TESTRESULT.TSC_ENTERED,'N')  IN ('Y','J','N') ) ) and     "
            Else
                sSql += "( NVL(TESTRESULT.TSC_ENTERED,'N') IN ('Y','J') ) ) and     "
            End If

            ' The brackets opened at the WHERE close in the TSC_ENTERED line above, so this join
            ' and the ones below are plain AND conditions.
            sSql += "( BILLMAST.BMC_SLNO = TESTRESULT.BMC_SLNO ) "
            'For discount blocking
            sSql += "    AND BILLMAST.BMC_SLNO=BILLDETL.BMC_SLNO "
            sSql += "AND TESTRESULT.BMC_SLNO=BILLDETL.BMC_SLNO "
            sSql += "AND TESTRESULT.PD_CODE=BILLDETL.PD_CODE AND TESTRESULT.BMC_CNT=BILLDETL.BMC_CNT "
            ' Keeps a bill detail line when its net amount minus refunds is still positive, or
            ' when its net amount is 0. For example, net 500 with refund 200 is kept, net 500 with
            ' refund 500 is dropped, and net 0 is kept.
            sSql += "AND (((NVL(BILLDETL.BMN_NETAMT,0) - NVL(BILLDETL.BDN_REFUNDAMT,0)) > 0) OR (NVL(BILLDETL.BMN_NETAMT,0)=0)) "
            sSql += "ORDER BY PGN_ORDER ASC,PGC_DESC ASC,PRODESCRIPTION.PDN_ORDER ASC,PRODESCRIPTION.PD_CODE ASC, TGN_NO ASC "
            dbCmd.CommandText = sSql
            ' Values are bound in the order their placeholders appear: the flag, then the trimmed
            ' bill number, then one value per print state.
            dbCmd.Parameters.AddWithValue("?", If(sResFilter, ""))
            dbCmd.Parameters.AddWithValue("?", Trim(BmscSlno))
            For Each sPrintStat As String In printStatValues
                dbCmd.Parameters.AddWithValue("?", sPrintStat)
            Next
            ' The statement text is logged only when the session item Debug exists and evaluates
            ' true.
            If Not IsNothing(HttpContext.Current.Session("Debug")) Then
                If HttpContext.Current.Session("Debug") Then
                    ObjAppSet.SaveTextToFile("Get Test for Print Home : " & sSql, Nothing, "", "")
                End If
            End If
            Using sdr = dbCmd.ExecuteReader()
                dt.Load(sdr)
            End Using
            dbConn.Close()
            Return dt

        Catch ex As Exception
            ObjAppSet.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the normal-value rows of one test. It first reads the copy stored against the bill,
    ''' by test, bill book and count. Only when that gives no rows does it read the test's defaults
    ''' from IMMUNOLOGYNORMVALUE.
    ''' </summary>
    Public Function GetImmunologyNormalValues(ByVal BmcSlno As String, ByVal BmcCnt As String, ByVal pd_code As String, Optional ByVal _filter As String = "") As DataTable
        Dim ObjAppSet As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim dbCmd As New OleDbCommand
        Dim dt As New DataTable()
        Dim sSql As String = ""
        Dim Coltype As String = ""

        Try
            dbConn.ConnectionString = ObjAppSet.GetConnectionString()
            dbConn.Open()
            sClinicalUser = ObjAppSet.GetClinicalUser()
            dbCmd.Connection = dbConn

            ' Both bill keys must be non-blank to read the stored copy. Otherwise the method goes
            ' straight to the defaults. A null in either key throws at Trim, and the method
            ' returns Nothing.
            If BmcSlno.Trim.Length > 0 And BmcCnt.Trim.Length > 0 Then
                sSql = " SELECT testresultimmunorm.NRC_VAL,  "
                sSql += "      nvl( testresultimmunorm.NRN_VAL_FROM,0) NRN_VAL_FROM,  "
                sSql += "       nvl(testresultimmunorm.NRN_VAL_TO,0) NRN_VAL_TO,  "
                sSql += "       testresultimmunorm.NVL_DESC,  "
                sSql += "       DECODE (NVL (testresultimmunorm.NVL_TYPE, 'O'),  "
                sSql += "               'O', 'Others',  "
                sSql += "               'M', 'Male',  "
                sSql += "               'F', 'Female',  "
                ' This DECODE has no default, so NVL_TYPE codes other than O, M, F and G give a
                ' null TYPE. The raw NVL_TYPE column is still returned.
                sSql += "               'G', 'General')  "
                sSql += "          TYPE,  "
                sSql += "       prodescription.pdc_desc,  "
                sSql += "       NVL (testresultimmunorm.NVL_TYPE, 'O') NVL_TYPE,NVL_CODE, "
                sSql += "       NVL(NRC_ABPANSTATUS,'N') NRC_ABPANSTATUS"
                sSql += "  FROM testresultimmunorm, Prodescription  "
                sSql += " WHERE testresultimmunorm.TSC_PDCODESUB = Prodescription.pd_code  "
                sSql += "       AND testresultimmunorm.TSC_PDCODESUB =?  "
                sSql += "       and testresultimmunorm.bmc_slno=? "
                sSql += "       and testresultimmunorm.bmc_cnt=? "
                ' _filter is appended as given, after the last bound condition and before ORDER
                ' BY. It must therefore begin with its own connector, such as AND.
                If _filter.Trim.Length > 0 Then
                    sSql += _filter.Trim
                End If
                sSql += " order by  testresultimmunorm.NVL_CODE asc "
                dbCmd.CommandText = sSql
                dbCmd.Parameters.AddWithValue("?", pd_code.Trim)
                dbCmd.Parameters.AddWithValue("?", BmcSlno)
                dbCmd.Parameters.AddWithValue("?", BmcCnt)

                Using sdr = dbCmd.ExecuteReader()
                    dt.Load(sdr)
                End Using
            End If

            ' dt is always a table here, so the row count decides. The fallback runs both when the
            ' stored copy is empty and when the first query was skipped.
            If IsNothing(dt) Or dt.Rows.Count = 0 Then

                sSql = " SELECT IMMUNOLOGYNORMVALUE.NRC_VAL, "
                sSql += "      nvl( IMMUNOLOGYNORMVALUE.NRN_VAL_FROM,0) NRN_VAL_FROM, "
                sSql += "       nvl(IMMUNOLOGYNORMVALUE.NRN_VAL_TO,0) NRN_VAL_TO, "
                sSql += "       IMMUNOLOGYNORMVALUE.NVL_DESC, "
                sSql += "       DECODE (NVL (IMMUNOLOGYNORMVALUE.NVL_TYPE, 'O'), "
                sSql += "               'O', 'Others', "
                sSql += "               'M', 'Male', "
                sSql += "               'F', 'Female', "
                sSql += "               'G', 'General') "
                sSql += "          TYPE, "
                sSql += "       prodescription.pdc_desc, "
                sSql += "       NVL (IMMUNOLOGYNORMVALUE.NVL_TYPE, 'O') NVL_TYPE,NVL_CODE, "
                sSql += "       NVL(NRC_ABPANSTATUS,'N') NRC_ABPANSTATUS"
                sSql += "  FROM IMMUNOLOGYNORMVALUE, Prodescription "
                sSql += " WHERE IMMUNOLOGYNORMVALUE.pd_code = Prodescription.pd_code "
                ' Only pd_code is bound here, since the default table is keyed by test alone. The
                ' same _filter text is appended, so it must also be valid against
                ' IMMUNOLOGYNORMVALUE.
                sSql += "       AND IMMUNOLOGYNORMVALUE.pd_code = ?"
                If _filter.Trim.Length > 0 Then
                    sSql += _filter.Trim
                End If
                sSql += " order by  IMMUNOLOGYNORMVALUE.NVL_CODE asc "
                dbCmd.CommandText = sSql
                ' Clearing removes the three values bound for the first query, so the single
                ' placeholder here receives pd_code.
                dbCmd.Parameters.Clear()
                dbCmd.Parameters.AddWithValue("?", pd_code.Trim)
                Using sdr = dbCmd.ExecuteReader()
                    dt.Load(sdr)
                End Using
            End If

            dbConn.Close()
            Return dt

        Catch ex As Exception
            ObjAppSet.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

End Class
