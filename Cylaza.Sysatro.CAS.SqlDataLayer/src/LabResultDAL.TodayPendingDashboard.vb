' Counts today's pending laboratory workflow items for one hospital code with a single Oracle
' query over OLE DB, and returns one row per stage with columns REQCOUNT, GRP and EXPN. The stages
' are procedure request, sample collection, work list, result entry, result verification, result
' print and result delivery. The method reads the connection string and clinical user from
' AppSettings, binds the same hospital code to all eight positional placeholders, and loads the
' reader into a DataTable. On any exception it logs through AppSettings.SaveTextToFile and returns
' Nothing.
Imports Microsoft.VisualBasic
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Web
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

Partial Public Class LabResultDAL

#Region " Public Function - GetTodayPendingDataForDashBoard "
    ''' <summary>
    ''' Gives the caller a table whose GRP codes (PR, SC, WL, RE, RV, RP, RD) identify each count,
    ''' for example REQCOUNT 4 with GRP SC. Callers must test for Nothing, because failures are
    ''' logged here and not rethrown.
    ''' </summary>
    Public Function GetTodayPendingDataForDashBoard(ByVal MhCode As String) As DataTable

        Dim AppSettings As New AppSettings
        Dim dt As New DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection

        Try
            con.ConnectionString = AppSettings.GetConnectionString
            con.Open()
            ' Assigns the class-level sClinicalUser field as a side effect, so this call changes
            ' state shared by the partial class.
            sClinicalUser = AppSettings.GetClinicalUser
            cmd.Connection = con

            Dim sQry As String = ""
            Dim sUser As String = ""
            sQry = " SELECT  REQCOUNT,GRP,EXPN "
            ' The PR row adds two one-row aggregates joined without a condition. A counts
            ' inpatient requests through IPADMISS, and B counts requests through PATIENT that have
            ' no bill and no IP_NO. For example, A=2 and B=3 give REQCOUNT 5.
            sQry = sQry + "  FROM ( (SELECT A.ONE + B.TWO REQCOUNT, GRP,EXPN "
            sQry = sQry + "            FROM (SELECT COUNT (*) ONE, 'PR' GRP,'PROCEDURE REQUEST' EXPN "
            sQry = sQry + "                    FROM PATPROCDREQMST, PATPROCDREQDET, IPADMISS "
            sQry = sQry + "                   WHERE     PATPROCDREQMST.PR_SLNO = PATPROCDREQDET.PR_SLNO "
            sQry = sQry + "                         AND (PATPROCDREQMST.IP_NO = IPADMISS.IP_NO) "
            sQry = sQry + "                         AND NVL (PRC_CANCEL, 'N') = 'N' "
            sQry = sQry + "                         AND NVL (PAC_SMPCOLLECTED, 'N') = 'N' "
            sQry = sQry + "                         AND PATPROCDREQMST.PRC_MHCODE = ? "
            ' Today's window runs from SYSDATE's calendar date at 00:00:00 to 23:59:59, both
            ' inclusive, on the database server's clock. Every branch below repeats this same pair
            ' of bounds on its own date column.
            sQry = sQry + "                         AND (PRD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sQry = sQry + "                         AND (PRD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) A, "
            sQry = sQry + "                 (SELECT  COUNT (*) TWO,'PR' GRP1,'PROCEDURE REQUEST' EXPN1   "
            sQry = sQry + "                    FROM PATPROCDREQMST, PATPROCDREQDET, PATIENT "
            sQry = sQry + "                   WHERE     PATPROCDREQMST.PR_SLNO = PATPROCDREQDET.PR_SLNO "
            sQry = sQry + "                         AND (PATPROCDREQMST.PT_NO = PATIENT.PT_NO) "
            sQry = sQry + "                         AND NVL (PRC_CANCEL, 'N') = 'N' "
            sQry = sQry + "                         AND PATPROCDREQMST.BMC_SLNO IS NULL "
            ' NVL maps a null IP_NO to 'N', so only requests without an admission number reach
            ' count B, which keeps them apart from count A.
            sQry = sQry + "                         AND NVL (PATPROCDREQMST.IP_NO, 'N') = 'N' "
            sQry = sQry + "                         AND PATPROCDREQMST.PRC_MHCODE = ? "
            sQry = sQry + "                         AND (PRD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sQry = sQry + "                         AND (PRD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) B) "
            sQry = sQry + "        UNION ALL "
            ' SC counts uncollected bill detail lines for the lab outlet mapped to the hospital in
            ' MULTIHOSPITAL. If the scalar subquery finds no row, the comparison is unknown and
            ' nothing is counted. If it finds several rows, Oracle raises an error and the catch
            ' block runs.
            sQry = sQry + "        (SELECT  COUNT (*) REQCOUNT,'SC' GRP,'SAMPLE COLLECTION' EXPN  "
            sQry = sQry + "           FROM BILLMAST, BILLDETL, PRODESCRIPTION "
            sQry = sQry + "          WHERE     BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "
            sQry = sQry + "                AND BILLDETL.PD_CODE = PRODESCRIPTION.PD_CODE "
            sQry = sQry + "                AND BILLDETL.BMC_SCOLL = 'N' "
            sQry = sQry + "                AND BILLDETL.ORIGINAL_OUCODE = "
            sQry = sQry + "                       (SELECT MULTIHOSPITAL.LABOUTLET "
            sQry = sQry + "                          FROM MULTIHOSPITAL "
            sQry = sQry + "                         WHERE MULTIHOSPITAL.MH_CODE = ?) "
            sQry = sQry + "                AND NVL (BILLMAST.BMC_CANCEL, 'N') = 'N' "
            ' A null PKC_STATUS counts as active here, because NVL defaults it to 'Y'.
            sQry = sQry + "                AND NVL (BILLDETL.PKC_STATUS, 'Y') = 'Y' "
            sQry = sQry + "                AND (BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sQry = sQry + "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            sQry = sQry + "        UNION ALL "
            ' WL counts results that already have a sample number but are not yet on a work list.
            sQry = sQry + "        (SELECT  COUNT (*),'WL' GRP,'WORK LIST' EXPN  "
            sQry = sQry + "           FROM BILLMAST, "
            sQry = sQry + "                TESTRESULT "
            sQry = sQry + "          WHERE     BILLMAST.BMC_SLNO = TESTRESULT.BMC_SLNO "
            sQry = sQry + "                AND TESTRESULT.LABOUTLET = "
            sQry = sQry + "                       (SELECT MULTIHOSPITAL.LABOUTLET "
            sQry = sQry + "                          FROM MULTIHOSPITAL "
            sQry = sQry + "                         WHERE MULTIHOSPITAL.MH_CODE = ?) "
            sQry = sQry + "                AND TSC_WORKLISTNO IS NULL "
            sQry = sQry + "                AND SMC_SLNO IS NOT NULL "
            sQry = sQry + "                AND BILLMAST.BMC_CANCEL IS NULL "
            sQry = sQry + "                AND (BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sQry = sQry + "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            sQry = sQry + "        UNION ALL "
            ' RE treats a null TSC_ENTERED or TSC_CHECKED as 'N'. A result therefore stays pending
            ' until it is entered and its check status is Y, F or O.
            sQry = sQry + "        (SELECT  COUNT (*),'RE' GRP,'RESULT ENTRY' EXPN  "
            sQry = sQry + "           FROM BILLMAST, TESTRESULT "
            sQry = sQry + "          WHERE BILLMAST.BMC_SLNO = TESTRESULT.BMC_SLNO "
            sQry = sQry + "                AND TESTRESULT.LABOUTLET = "
            sQry = sQry + "                       (SELECT MULTIHOSPITAL.LABOUTLET "
            sQry = sQry + "                          FROM MULTIHOSPITAL "
            sQry = sQry + "                         WHERE MULTIHOSPITAL.MH_CODE = ?) "
            sQry = sQry + "                AND BILLMAST.BMC_CANCEL IS NULL "
            sQry = sQry + "                AND NVL (TESTRESULT.TSC_ENTERED, 'N') <> 'Y' "
            sQry = sQry + "                AND NVL (TESTRESULT.TSC_CHECKED, 'N') NOT IN ('Y', 'F', 'O') "
            sQry = sQry + "                AND (BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            ' The closing parenthesis ends the derived table read by the outer SELECT. RV, RP and
            ' RD are appended by UNION ALL at the top level, so their column names come from that
            ' first SELECT.
            sQry = sQry + "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss'))) "
            sQry = sQry + "UNION ALL "
            ' RV uses plain comparisons without NVL. Rows whose TSC_ENTERED or TSC_CHECKED is null
            ' yield unknown and are not counted, unless PDC_VIEWINCHECKING is 'Y' for the entered
            ' test.
            sQry = sQry + "(SELECT COUNT (*), 'RV' GRP,'RESULT VERIFICATION' EXPN  "
            sQry = sQry + "   FROM BILLMAST, TESTRESULT,PRODESCRIPTION "
            sQry = sQry + "  WHERE     BILLMAST.BMC_SLNO = TESTRESULT.BMC_SLNO "
            sQry = sQry + "        AND TESTRESULT.TSC_PDCODESUB = PRODESCRIPTION.PD_CODE  "
            sQry = sQry + "        AND TESTRESULT.LABOUTLET = (SELECT MULTIHOSPITAL.LABOUTLET "
            sQry = sQry + "                                      FROM MULTIHOSPITAL "
            sQry = sQry + "                                     WHERE MULTIHOSPITAL.MH_CODE = ?) "
            sQry = sQry + "        AND BILLMAST.BMC_CANCEL IS NULL "
            sQry = sQry + "        AND (TESTRESULT.TSC_ENTERED <> 'N' OR PDC_VIEWINCHECKING = 'Y') "
            sQry = sQry + "        AND TESTRESULT.TSC_CHECKED NOT IN ('Y', 'O') "
            sQry = sQry + "        AND (BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sQry = sQry + "        AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            sQry = sQry + "UNION ALL "
            ' RP counts bills, not result rows. The inner query groups printable results by
            ' BMC_SLNO, and the outer COUNT(*) counts those groups. For example, one bill with
            ' three such results and another with one give REQCOUNT 2.
            sQry = sQry + "(SELECT DISTINCT COUNT(*),'RP' GRP,'RESULT PRINT' EXPN  FROM(SELECT  COUNT (*),BILLMAST.BMC_SLNO "
            sQry = sQry + "   FROM BILLMAST, TESTRESULT "
            sQry = sQry + "  WHERE     TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
            sQry = sQry + "        AND TESTRESULT.LABOUTLET = (SELECT MULTIHOSPITAL.LABOUTLET "
            sQry = sQry + "                                      FROM MULTIHOSPITAL "
            sQry = sQry + "                                     WHERE MULTIHOSPITAL.MH_CODE = ?) "
            sQry = sQry + "        AND NVL (BILLMAST.BMC_CANCEL, 'N') = 'N' "
            sQry = sQry + "        AND (TESTRESULT.TSC_ENTERED = 'Y') "
            sQry = sQry + "        AND (NVL (TESTRESULT.TSC_PRINTED, 'N') = 'N') "
            ' Both 'Y' and 'P' check states qualify a result for printing.
            sQry = sQry + "        AND(TESTRESULT.TSC_CHECKED='Y' OR TESTRESULT.TSC_CHECKED = 'P') "
            sQry = sQry + "        AND (BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sQry = sQry + "        AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
            sQry = sQry + "        GROUP BY BILLMAST.BMC_SLNO)) "
            sQry = sQry + "UNION ALL "
            ' RD counts results that are entered, checked and printed but not delivered, with
            ' every null flag read as 'N'.
            sQry = sQry + "(SELECT COUNT (*), 'RD' GRP,'RESULT DELIVERY' EXPN  "
            sQry = sQry + "   FROM BILLMAST, TESTRESULT "
            sQry = sQry + "  WHERE     TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
            sQry = sQry + "        AND TESTRESULT.LABOUTLET = (SELECT MULTIHOSPITAL.LABOUTLET "
            sQry = sQry + "                                      FROM MULTIHOSPITAL "
            sQry = sQry + "                                     WHERE MULTIHOSPITAL.MH_CODE = ?) "
            sQry = sQry + "        AND NVL (BILLMAST.BMC_CANCEL, 'N') = 'N' "
            sQry = sQry + "        AND (NVL (TESTRESULT.TSC_ENTERED, 'N') = 'Y') "
            sQry = sQry + "        AND (NVL (TESTRESULT.TSC_CHECKED, 'N') = 'Y') "
            sQry = sQry + "        AND (NVL (TESTRESULT.TSC_PRINTED, 'N') = 'Y') "
            sQry = sQry + "        AND (NVL (TESTRESULT.TSC_DELIVERED, 'N') = 'N') "
            sQry = sQry + "        AND (BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sQry = sQry + "        AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "

            cmd.CommandText = sQry
            ' OLE DB binds '?' placeholders by position, so exactly eight values are added, in
            ' query order: PR twice, then SC, WL, RE, RV, RP and RD. A null MhCode is replaced
            ' before binding.
            For i As Integer = 1 To 8
                cmd.Parameters.AddWithValue("?", If(MhCode, ""))
            Next
            ' Using disposes the reader once DataTable.Load has consumed it, before the connection
            ' is closed.
            Using rdr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(rdr)
            End Using

            ' Close runs only on the success path; on the error path the Finally block's Dispose
            ' releases the connection.
            con.Close()
            Return dt
        Catch ex As Exception
            ' The log message reads HttpContext.Current.Request, so this path expects to run
            ' inside an ASP.NET request.
            AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "", ex, "", "")
            ' Returning Nothing hides the exception from the caller, which can only tell failure
            ' apart from an empty result by this value.
            Return Nothing
        Finally
            ' Finally runs after either Return, so the command and the connection are disposed on
            ' both paths.
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
#End Region

End Class
