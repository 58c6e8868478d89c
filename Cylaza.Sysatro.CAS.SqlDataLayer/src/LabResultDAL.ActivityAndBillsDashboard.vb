' Counts lab dashboard figures for one hospital code by running Oracle queries over OleDb and
' returning each result as a DataTable with one count row per category. Both methods work the same
' way. They open a connection from AppSettings, then build the SQL text fragment by fragment,
' adding one positional parameter for each "?" as it is written. They load the reader into a
' table, and on any exception they log through AppSettings and return Nothing. Counts are limited
' to the lab outlet found in MULTIHOSPITAL for the code, or to PRC_MHCODE for procedure requests.
' Date windows are worked out on the database server from SYSDATE: the activity query takes a D, W
' or M window, and the bills query covers today only.
Imports FentaVo.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Linq

Partial Public Class LabResultDAL

    ''' <summary>
    ''' Returns six rows (REQCOUNT, GRP, EXPN), one for each stage: PR, SC, WL, RE, RV and RD. Each
    ''' row counts activity for MhCode inside the window picked by Type: "D" is today, "W" runs from
    ''' midnight seven days back and "M" from midnight thirty days back, both to 23:59:59 today.
    ''' Each branch is an ungrouped COUNT(*), so it yields one row with 0 even when nothing matches.
    ''' On failure the method logs the error and returns Nothing.
    ''' </summary>
    Public Function GetActivityDataForDashBoard(ByVal MhCode As String, ByVal Type As String) As DataTable
        Dim txtAppSetting As New AppSettings
        Dim orcConnection As New OleDbConnection
        Dim orcCmdSelect As New OleDb.OleDbCommand
        Dim dtUserMaster As New DataTable
        Dim Sql As String = ""
        Dim GrpSql As String = ""

        Try
            ' The connection string comes from AppSettings, and the connection is opened before
            ' the command is bound to it.
            orcConnection.ConnectionString = txtAppSetting.GetConnectionString()
            orcConnection.Open()
            sClinicalUser = txtAppSetting.GetClinicalUser()
            orcCmdSelect.Connection = orcConnection

            ' The result column names come from the first branch of the union only. Later branches
            ' that use an unaliased COUNT(*) take the names REQCOUNT, GRP and EXPN by position.
            Sql = " SELECT REQCOUNT, GRP,EXPN "
            ' The PR count is A.ONE + B.TWO. A and B are single-row aggregates joined with no
            ' condition, so their product is still exactly one row.
            Sql = Sql & "  FROM ( (SELECT A.ONE + B.TWO REQCOUNT, GRP,EXPN "
            ' Subquery A counts procedure-request detail rows tied to an admission through
            ' IPADMISS that are neither cancelled nor sample-collected. NVL makes a null flag
            ' count as 'N'.
            Sql = Sql & "            FROM (SELECT COUNT (*) ONE, 'PR' GRP,'PROCEDURE REQUEST' EXPN "
            Sql = Sql & "                    FROM PATPROCDREQMST, PATPROCDREQDET, IPADMISS "
            Sql = Sql & "                   WHERE     PATPROCDREQMST.PR_SLNO = PATPROCDREQDET.PR_SLNO "
            Sql = Sql & "                         AND (PATPROCDREQMST.IP_NO = IPADMISS.IP_NO) "
            Sql = Sql & "                         AND NVL (PRC_CANCEL, 'N') = 'N' "
            Sql = Sql & "                         AND NVL (PAC_SMPCOLLECTED, 'N') = 'N' "
            ' OleDb matches "?" placeholders by position, not by name. Each AddWithValue must
            ' therefore be called in the order its "?" appears in the final text. Because every
            ' value bound here is MhCode, the order only starts to matter once a different
            ' parameter is added.
            Sql = Sql & "                         AND PATPROCDREQMST.PRC_MHCODE = ? "
            ' A null MhCode is bound as String.Empty instead of Nothing.
            orcCmdSelect.Parameters.AddWithValue("?", If(MhCode, String.Empty))
            ' Each Type branch also supplies the ") A," that closes subquery A. The three branches
            ' must stay parallel, or the parentheses stop matching.
            If Type = "D" Then
                ' TO_CHAR to 'dd/MM/yyyy' drops the time part of SYSDATE, so this line plus the
                ' next cover today from 00:00:00 to 23:59:59.
                Sql = Sql & "                         AND (PRD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sql = Sql & "                         AND (PRD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) A, "
            End If
            If Type = "W" Then
                ' Subtracting 7 from SYSDATE before truncating gives eight calendar days
                ' inclusive. If today is day 10 of a month, the window runs from day 3 at 00:00:00
                ' to day 10 at 23:59:59.
                Sql = Sql & "                         AND (PRD_DATE) >= TO_DATE(TO_CHAR (SYSDATE - 7,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sql = Sql & "                         AND (PRD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) A, "
            End If
            If Type = "M" Then
                ' SYSDATE - 30 gives 31 calendar days inclusive. For day 31 of a month, the window
                ' starts at midnight on day 1.
                Sql = Sql & "                         AND (PRD_DATE) >= TO_DATE(TO_CHAR (SYSDATE - 30,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sql = Sql & "                         AND (PRD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) A, "
            End If
            ' Subquery B counts outpatient request detail rows joined to PATIENT that have no bill
            ' (BMC_SLNO IS NULL) and an IP_NO that is null or 'N'. Its columns are renamed GRP1
            ' and EXPN1 so that GRP and EXPN in the select above refer only to A.
            Sql = Sql & "                 (SELECT COUNT (*) TWO, 'PR' GRP1,'PROCEDURE REQUEST' EXPN1 "
            Sql = Sql & "                    FROM PATPROCDREQMST, PATPROCDREQDET, PATIENT "
            Sql = Sql & "                   WHERE     PATPROCDREQMST.PR_SLNO = PATPROCDREQDET.PR_SLNO "
            Sql = Sql & "                         AND (PATPROCDREQMST.PT_NO = PATIENT.PT_NO) "
            Sql = Sql & "                         AND NVL (PRC_CANCEL, 'N') = 'N' "
            Sql = Sql & "                         AND PATPROCDREQMST.BMC_SLNO IS NULL "
            Sql = Sql & "                         AND NVL (PATPROCDREQMST.IP_NO, 'N') = 'N' "
            Sql = Sql & "                         AND PATPROCDREQMST.PRC_MHCODE = ? "
            orcCmdSelect.Parameters.AddWithValue("?", If(MhCode, String.Empty))
            If Type = "D" Then
                Sql = Sql & "                         AND (PRD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                ' The first ")" after the TO_DATE closes B, and the final ")" closes the bracketed
                ' PR branch that the union continues from.
                Sql = Sql & "                         AND (PRD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) B) "
            End If
            If Type = "W" Then
                Sql = Sql & "                         AND (PRD_DATE) >= TO_DATE(TO_CHAR (SYSDATE - 7,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sql = Sql & "                         AND (PRD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) B) "
            End If
            If Type = "M" Then
                Sql = Sql & "                         AND (PRD_DATE) >= TO_DATE(TO_CHAR (SYSDATE - 30,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sql = Sql & "                         AND (PRD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) B) "
            End If
            Sql = Sql & "        UNION ALL "
            ' SC counts bill-detail rows joined to their test results on both BMC_SLNO and
            ' PD_CODE, where the sample is flagged collected. The window is tested on
            ' TESTRESULT.BMD_COLL, the collection time.
            Sql = Sql & "        (SELECT COUNT (*) REQCOUNT, 'SC' GRP,'SAMPLE COLLECTION' EXPN "
            Sql = Sql & "           FROM BILLMAST, BILLDETL, TESTRESULT "
            Sql = Sql & "          WHERE     BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "
            Sql = Sql & "                AND TESTRESULT.BMC_SLNO = BILLDETL.BMC_SLNO "
            Sql = Sql & "                AND BILLDETL.PD_CODE = TESTRESULT.PD_CODE "
            Sql = Sql & "                AND BILLDETL.BMC_SCOLL = 'Y' "
            ' For this stage the outlet is matched against BILLDETL.ORIGINAL_OUCODE, not
            ' TESTRESULT.LABOUTLET as in the later stages.
            Sql = Sql & "                AND BILLDETL.ORIGINAL_OUCODE = "
            ' This scalar subquery must return at most one row. If no MULTIHOSPITAL row exists for
            ' the code, it yields null, nothing matches, and the count is 0. If it returns several
            ' rows, Oracle raises an error that lands in the Catch below.
            Sql = Sql & "                       (SELECT MULTIHOSPITAL.LABOUTLET "
            Sql = Sql & "                          FROM MULTIHOSPITAL "
            Sql = Sql & "                         WHERE MULTIHOSPITAL.MH_CODE = ?) "
            orcCmdSelect.Parameters.AddWithValue("?", If(MhCode, String.Empty))
            Sql = Sql & "                AND NVL (BILLMAST.BMC_CANCEL, 'N') = 'N' "
            ' NVL with 'Y' means a null PKC_STATUS is counted as active.
            Sql = Sql & "                AND NVL (BILLDETL.PKC_STATUS, 'Y') = 'Y' "
            If Type = "D" Then
                Sql = Sql & "                AND (TESTRESULT.BMD_COLL) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sql = Sql & "                AND (TESTRESULT.BMD_COLL) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End If
            If Type = "W" Then
                Sql = Sql & "                AND (TESTRESULT.BMD_COLL) >= TO_DATE(TO_CHAR (SYSDATE - 7,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sql = Sql & "                AND (TESTRESULT.BMD_COLL) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End If
            If Type = "M" Then
                Sql = Sql & "                AND (TESTRESULT.BMD_COLL) >= TO_DATE(TO_CHAR (SYSDATE - 30,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sql = Sql & "                AND (TESTRESULT.BMD_COLL) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End If
            Sql = Sql & "        UNION ALL "
            ' WL counts sub-test rows (TSC_PDCODESUB) that have both a worklist number and an
            ' SMC_SLNO. Because of the join to WORKGROUPDETL, a sub-test code appearing in several
            ' WORKGROUPDETL rows adds one to the count per row.
            Sql = Sql & "        (SELECT COUNT (*), 'WL' GRP,'WORK LIST' EXPN "
            Sql = Sql & "           FROM BILLMAST, "
            Sql = Sql & "                TESTRESULT, "
            Sql = Sql & "                PRODESCRIPTION, "
            Sql = Sql & "                WORKGROUPDETL "
            Sql = Sql & "          WHERE     BILLMAST.BMC_SLNO = TESTRESULT.BMC_SLNO "
            Sql = Sql & "                AND TESTRESULT.TSC_PDCODESUB = PRODESCRIPTION.PD_CODE "
            Sql = Sql & "                AND TESTRESULT.TSC_PDCODESUB = WORKGROUPDETL.PD_CODE "
            Sql = Sql & "                AND TESTRESULT.LABOUTLET = "
            Sql = Sql & "                       (SELECT MULTIHOSPITAL.LABOUTLET "
            Sql = Sql & "                          FROM MULTIHOSPITAL "
            Sql = Sql & "                         WHERE MULTIHOSPITAL.MH_CODE = ?) "
            orcCmdSelect.Parameters.AddWithValue("?", If(MhCode, String.Empty))
            Sql = Sql & "                AND TSC_WORKLISTNO IS NOT NULL "
            Sql = Sql & "                AND SMC_SLNO IS NOT NULL "
            ' Only a null BMC_CANCEL passes this test. A bill whose flag is stored as 'N' is left
            ' out here, while the NVL test in the SC branch would count it.
            Sql = Sql & "                AND BILLMAST.BMC_CANCEL IS NULL "
            ' For work lists, the window is tested on the bill date BILLMAST.BMD_DATE rather than
            ' on any TESTRESULT time.
            If Type = "D" Then
                Sql = Sql & "                AND (BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sql = Sql & "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End If
            If Type = "W" Then
                Sql = Sql & "                AND (BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE - 7,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sql = Sql & "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End If
            If Type = "M" Then
                Sql = Sql & "                AND (BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE - 30,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sql = Sql & "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End If
            Sql = Sql & "        UNION ALL "
            ' RE counts test-result rows marked entered, with the window tested on the entry time
            ' TSD_ENTDATE.
            Sql = Sql & "        (SELECT COUNT (*), 'RE' GRP,'RESULT ENTRY' EXPN "
            Sql = Sql & "           FROM BILLMAST, TESTRESULT "
            Sql = Sql & "          WHERE BILLMAST.BMC_SLNO = TESTRESULT.BMC_SLNO "
            Sql = Sql & "                AND TESTRESULT.LABOUTLET = "
            Sql = Sql & "                       (SELECT MULTIHOSPITAL.LABOUTLET "
            Sql = Sql & "                          FROM MULTIHOSPITAL "
            Sql = Sql & "                         WHERE MULTIHOSPITAL.MH_CODE = ?) "
            orcCmdSelect.Parameters.AddWithValue("?", If(MhCode, String.Empty))
            Sql = Sql & "                AND BILLMAST.BMC_CANCEL IS NULL "
            Sql = Sql & "                AND NVL (TESTRESULT.TSC_ENTERED, 'N') = 'Y' "
            If Type = "D" Then
                Sql = Sql & "                AND (TESTRESULT.TSD_ENTDATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                ' The third ")" closes the inline view opened right after the outer FROM. RV and
                ' RD below are therefore unioned onto the outer SELECT at the top level. They
                ' still add one row each under the names REQCOUNT, GRP and EXPN.
                Sql = Sql & "                AND (TESTRESULT.TSD_ENTDATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss'))) "
            End If
            If Type = "W" Then
                Sql = Sql & "                AND (TESTRESULT.TSD_ENTDATE) >= TO_DATE(TO_CHAR (SYSDATE - 7,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sql = Sql & "                AND (TESTRESULT.TSD_ENTDATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss'))) "
            End If
            If Type = "M" Then
                Sql = Sql & "                AND (TESTRESULT.TSD_ENTDATE) >= TO_DATE(TO_CHAR (SYSDATE - 30,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sql = Sql & "                AND (TESTRESULT.TSD_ENTDATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss'))) "
            End If
            Sql = Sql & "UNION ALL "
            ' RV counts checked results by TSD_CHECKDATE, and TSC_CHECKED must be exactly 'Y'.
            ' When TSC_ENTERED is null, the test TSC_ENTERED <> 'N' is unknown rather than true.
            ' Such a row is then counted only if PDC_VIEWINCHECKING = 'Y'.
            Sql = Sql & "(SELECT COUNT (*), 'RV' GRP,'RESULT VERIFICATION' EXPN "
            Sql = Sql & "   FROM BILLMAST, TESTRESULT, PRODESCRIPTION "
            Sql = Sql & "  WHERE     BILLMAST.BMC_SLNO = TESTRESULT.BMC_SLNO "
            Sql = Sql & "        AND TESTRESULT.TSC_PDCODESUB = PRODESCRIPTION.PD_CODE "
            Sql = Sql & "        AND TESTRESULT.LABOUTLET = (SELECT MULTIHOSPITAL.LABOUTLET "
            Sql = Sql & "                                      FROM MULTIHOSPITAL "
            Sql = Sql & "                                     WHERE MULTIHOSPITAL.MH_CODE = ?) "
            orcCmdSelect.Parameters.AddWithValue("?", If(MhCode, String.Empty))
            Sql = Sql & "        AND BILLMAST.BMC_CANCEL IS NULL "
            Sql = Sql & "        AND (TESTRESULT.TSC_ENTERED <> 'N' OR PDC_VIEWINCHECKING = 'Y') "
            Sql = Sql & "        AND TESTRESULT.TSC_CHECKED = 'Y' "
            If Type = "D" Then
                Sql = Sql & "        AND (TESTRESULT.TSD_CHECKDATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sql = Sql & "        AND (TESTRESULT.TSD_CHECKDATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End If
            If Type = "W" Then
                Sql = Sql & "        AND (TESTRESULT.TSD_CHECKDATE) >= TO_DATE(TO_CHAR (SYSDATE - 7,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sql = Sql & "        AND (TESTRESULT.TSD_CHECKDATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End If
            If Type = "M" Then
                Sql = Sql & "        AND (TESTRESULT.TSD_CHECKDATE) >= TO_DATE(TO_CHAR (SYSDATE - 30,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sql = Sql & "        AND (TESTRESULT.TSD_CHECKDATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End If
            Sql = Sql & "UNION ALL "
            ' RD matches delivery rows on BMC_SLNO, PD_CODE and TSC_PDCODESUB, and requires the
            ' entered, checked, printed and delivered flags all to be 'Y'. Each matching
            ' TESTRESULTDELIVERY row whose delivery time falls in the window adds one.
            Sql = Sql & "(SELECT COUNT (*), 'RD' GRP,'RESULT DELIVERY' EXPN "
            Sql = Sql & "   FROM TESTRESULT, TESTRESULTDELIVERY "
            Sql = Sql & "  WHERE     TESTRESULT.BMC_SLNO = TESTRESULTDELIVERY.BMC_SLNO "
            Sql = Sql & "        AND TESTRESULT.PD_CODE = TESTRESULTDELIVERY.PD_CODE "
            Sql = Sql & "        AND TESTRESULT.TSC_PDCODESUB = TESTRESULTDELIVERY.TSC_PDCODESUB "
            Sql = Sql & "        AND TESTRESULT.LABOUTLET = (SELECT MULTIHOSPITAL.LABOUTLET "
            Sql = Sql & "                                      FROM MULTIHOSPITAL "
            Sql = Sql & "                                     WHERE MULTIHOSPITAL.MH_CODE = ?) "
            orcCmdSelect.Parameters.AddWithValue("?", If(MhCode, String.Empty))
            Sql = Sql & "        AND (NVL (TESTRESULT.TSC_ENTERED, 'N') = 'Y') "
            Sql = Sql & "        AND (NVL (TESTRESULT.TSC_CHECKED, 'N') = 'Y') "
            Sql = Sql & "        AND (NVL (TESTRESULT.TSC_PRINTED, 'N') = 'Y') "
            Sql = Sql & "        AND (NVL (TESTRESULT.TSC_DELIVERED, 'N') = 'Y') "
            If Type = "D" Then
                Sql = Sql & "        AND (TESTRESULTDELIVERY.TSD_DELIVERYTIME) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sql = Sql & "        AND (TESTRESULTDELIVERY.TSD_DELIVERYTIME) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End If
            If Type = "W" Then
                Sql = Sql & "        AND (TESTRESULTDELIVERY.TSD_DELIVERYTIME) >= TO_DATE(TO_CHAR (SYSDATE - 7,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sql = Sql & "        AND (TESTRESULTDELIVERY.TSD_DELIVERYTIME) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End If
            If Type = "M" Then
                Sql = Sql & "        AND (TESTRESULTDELIVERY.TSD_DELIVERYTIME) >= TO_DATE(TO_CHAR (SYSDATE- 30,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sql = Sql & "        AND (TESTRESULTDELIVERY.TSD_DELIVERYTIME) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End If

            ' The text is assigned only after every fragment is appended, so the parameters
            ' collected along the way line up with the placeholders in the finished statement.
            orcCmdSelect.CommandText = Sql
            ' DataTable.Load reads every row and builds its columns from the reader's schema.
            ' Using closes the reader before the connection is closed.
            Using orcDataReader As OleDbDataReader = orcCmdSelect.ExecuteReader
                dtUserMaster.Load(orcDataReader)
            End Using

            ' The connection is closed on success. The Finally block also disposes the command and
            ' connection on every path, including after this Return.
            orcConnection.Close()
            Return dtUserMaster

        Catch ex As Exception
            ' The log entry combines the declaring class name, the method name, the exception
            ' message and the raw URL of the current HTTP request, with the exception object
            ' passed alongside.
            txtAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing, not an empty table, when the query or the connection fails, so
            ' they must test for Nothing before reading rows.
            Return Nothing
        Finally
            ' Finally runs after either Return, so the command and connection are released whether
            ' the method succeeds or fails.
            orcCmdSelect.Dispose()
            orcConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns six rows (CNT, RES) for VVIP, VIP, NORMAL, HP, LP and MLC. Each counts uncancelled
    ''' TESTRESULT and BILLMAST join rows at the hospital's lab outlet whose bill date BMD_DATE is
    ''' today. There is no Type argument, so the window is fixed to the current day. Counts are per
    ''' joined test-result row, not per bill, and the categories overlap. For example, a VI test
    ''' marked urgent 'H' on an MLC bill adds 1 to VIP, 1 to HP and 1 to MLC.
    ''' </summary>
    Public Function GetLabBillsDataForDashBoard(ByVal MhCode As String) As DataTable
        Dim txtAppSetting As New AppSettings
        Dim orcConnection As New OleDbConnection
        Dim orcCmdSelect As New OleDb.OleDbCommand
        Dim dtUserMaster As New DataTable
        Dim Sql As String = ""
        Dim GrpSql As String = ""

        Try
            orcConnection.ConnectionString = txtAppSetting.GetConnectionString()
            orcConnection.Open()
            sClinicalUser = txtAppSetting.GetClinicalUser()
            orcCmdSelect.Connection = orcConnection

            Sql = " SELECT CNT, RES "
            ' Each branch is an ungrouped COUNT(*), so every category returns a row even when its
            ' count is 0.
            Sql = Sql & "  FROM (SELECT COUNT (*) CNT, 'VVIP' RES "
            Sql = Sql & "          FROM TESTRESULT, BILLMAST "
            ' NVL with 'N' treats a null BMC_CANCEL as not cancelled, so both null and 'N' are
            ' counted.
            Sql = Sql & "         WHERE     TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO and nvl(BILLMAST.BMC_CANCEL,'N') = 'N'  "
            Sql = Sql & "               AND TESTRESULT.LABOUTLET = (SELECT MULTIHOSPITAL.LABOUTLET "
            Sql = Sql & "                                             FROM MULTIHOSPITAL "
            Sql = Sql & "                                            WHERE MH_CODE = ?) "
            ' The statement has six placeholders, one per branch. Each AddWithValue follows its
            ' fragment so that the positional order matches.
            orcCmdSelect.Parameters.AddWithValue("?", If(MhCode, String.Empty))
            ' Today only: SYSDATE truncated to midnight through 23:59:59 of the same day.
            Sql = Sql & "               AND (BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            Sql = Sql & "               AND (BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' Only test rows with patient type 'VV' count as VVIP.
            Sql = Sql & "               AND NVL (TESTRESULT.TTC_PTTYPE, 'NO') = 'VV' "
            Sql = Sql & "        UNION ALL "
            Sql = Sql & "        SELECT COUNT (*) CNT, 'VIP' RES "
            Sql = Sql & "          FROM TESTRESULT, BILLMAST "
            Sql = Sql & "         WHERE     TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO and nvl(BILLMAST.BMC_CANCEL,'N') = 'N'  "
            Sql = Sql & "               AND TESTRESULT.LABOUTLET = (SELECT MULTIHOSPITAL.LABOUTLET "
            Sql = Sql & "                                             FROM MULTIHOSPITAL "
            Sql = Sql & "                                            WHERE MH_CODE = ?) "
            orcCmdSelect.Parameters.AddWithValue("?", If(MhCode, String.Empty))
            Sql = Sql & "               AND (BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            Sql = Sql & "               AND (BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' Only test rows with patient type 'VI' count as VIP.
            Sql = Sql & "               AND NVL (TESTRESULT.TTC_PTTYPE, 'NO') = 'VI' "
            Sql = Sql & "        UNION ALL "
            Sql = Sql & "        SELECT COUNT (*) CNT, 'NORMAL' RES "
            Sql = Sql & "          FROM TESTRESULT, BILLMAST "
            Sql = Sql & "         WHERE     TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO and nvl(BILLMAST.BMC_CANCEL,'N') = 'N'  "
            Sql = Sql & "               AND TESTRESULT.LABOUTLET = (SELECT MULTIHOSPITAL.LABOUTLET "
            Sql = Sql & "                                             FROM MULTIHOSPITAL "
            Sql = Sql & "                                            WHERE MH_CODE = ?) "
            orcCmdSelect.Parameters.AddWithValue("?", If(MhCode, String.Empty))
            Sql = Sql & "               AND (BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            Sql = Sql & "               AND (BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' The NVL default 'NO' puts a null TTC_PTTYPE into NORMAL. VVIP, VIP and NORMAL
            ' together cover rows whose type is VV, VI, NO or null, and any other code is counted
            ' in none of them.
            Sql = Sql & "               AND NVL (TESTRESULT.TTC_PTTYPE, 'NO') = 'NO' "
            Sql = Sql & "        UNION ALL "
            Sql = Sql & "        SELECT COUNT (*) CNT, 'HP' RES "
            Sql = Sql & "          FROM TESTRESULT, BILLMAST "
            Sql = Sql & "         WHERE     TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO and nvl(BILLMAST.BMC_CANCEL,'N') = 'N'  "
            Sql = Sql & "               AND TESTRESULT.LABOUTLET = (SELECT MULTIHOSPITAL.LABOUTLET "
            Sql = Sql & "                                             FROM MULTIHOSPITAL "
            Sql = Sql & "                                            WHERE MH_CODE = ?) "
            orcCmdSelect.Parameters.AddWithValue("?", If(MhCode, String.Empty))
            Sql = Sql & "               AND (BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            Sql = Sql & "               AND (BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' HP counts rows whose TSC_URGENT is 'H'.
            Sql = Sql & "               AND NVL (TESTRESULT.TSC_URGENT, 'L') = 'H' "
            Sql = Sql & "        UNION ALL "
            Sql = Sql & "        SELECT COUNT (*) CNT, 'LP' RES "
            Sql = Sql & "          FROM TESTRESULT, BILLMAST "
            Sql = Sql & "         WHERE     TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO and nvl(BILLMAST.BMC_CANCEL,'N') = 'N'  "
            Sql = Sql & "               AND TESTRESULT.LABOUTLET = (SELECT MULTIHOSPITAL.LABOUTLET "
            Sql = Sql & "                                             FROM MULTIHOSPITAL "
            Sql = Sql & "                                            WHERE MH_CODE = ?) "
            orcCmdSelect.Parameters.AddWithValue("?", If(MhCode, String.Empty))
            Sql = Sql & "               AND (BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            Sql = Sql & "               AND (BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' The NVL default 'L' puts a null TSC_URGENT into LP. HP plus LP covers H, L and null,
            ' and any other value falls in neither.
            Sql = Sql & "               AND NVL (TESTRESULT.TSC_URGENT, 'L') = 'L' "
            Sql = Sql & "        UNION ALL "
            ' This unaliased COUNT(*) is reported under CNT, the name taken from the first branch.
            ' A null BMC_MLC is treated as 'N' and not counted.
            Sql = Sql & "        SELECT COUNT (*), 'MLC' RES "
            Sql = Sql & "          FROM TESTRESULT, BILLMAST "
            Sql = Sql & "         WHERE     TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO and nvl(BILLMAST.BMC_CANCEL,'N') = 'N'  "
            Sql = Sql & "               AND TESTRESULT.LABOUTLET = (SELECT MULTIHOSPITAL.LABOUTLET "
            Sql = Sql & "                                             FROM MULTIHOSPITAL "
            Sql = Sql & "                                            WHERE MH_CODE = ?) "
            orcCmdSelect.Parameters.AddWithValue("?", If(MhCode, String.Empty))
            Sql = Sql & "               AND (BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            Sql = Sql & "               AND (BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' The last ")" closes the inline view opened after the outer FROM, which wraps all six
            ' branches.
            Sql = Sql & "               AND NVL (BMC_MLC, 'N') = 'Y') "

            ' The text is assigned once complete, with its six parameters already attached in
            ' placeholder order.
            orcCmdSelect.CommandText = Sql
            Using orcDataReader As OleDbDataReader = orcCmdSelect.ExecuteReader
                ' DataTable.Load builds the CNT and RES columns from the reader's schema.
                dtUserMaster.Load(orcDataReader)
            End Using

            orcConnection.Close()
            Return dtUserMaster

        Catch ex As Exception
            ' The same logging as the activity query: class name, method name, exception message
            ' and request URL.
            txtAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing signals failure, so callers must check for it before using the table.
            Return Nothing
        Finally
            orcCmdSelect.Dispose()
            orcConnection.Dispose()
        End Try

    End Function


End Class
