' Reads and updates radiology report-return and order-acceptance data through OLE DB, using Oracle
' SQL (NVL, DECODE, TO_DATE, SYSDATE, (+) outer joins). GetReportReturnData lists printed reports
' and issued films that can still be returned. SaveReportReturn takes rows picked from that list
' and marks each one returned, writing a movement or delivery record for it, all in one
' transaction. GetListOfTestForOrderAcceptance lists billed tests that radiology has not yet
' accepted. Each method opens its own connection from AppSettings and builds its SQL by
' concatenation, doubling single quotes in literals. On error it logs through SaveTextToFile and
' returns Nothing or False.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class RadiologyDAL

    ''' <summary>
    ''' Returns the rows of two UNION ALL branches. Branch '1' holds issued report results with
    ''' their latest delivery record, and branch '2' holds issued films with their latest movement
    ''' record. Report rows carry an empty FL_CODE and film rows carry a real one, which matches the
    ''' FlCode test SaveReportReturn uses to pick its branch. Returns Nothing on any error, so
    ''' callers must check for it.
    ''' </summary>
    Public Function GetReportReturnData(ByVal MhCode As String, ByVal OutletCode As String, ByVal UserCode As String, ByVal SearchVal As String, _
                                         ByVal SearchType As String, Optional ByVal FrmDate As DateTime = #12:00:00 AM#, Optional ByVal ToDate As DateTime = #12:00:00 AM#) As DataTable
        Dim objAppset As New AppSettings
        Dim oleCn As New OleDbConnection
        Dim oleCmd As New OleDbCommand
        Dim dt As New DataTable

        Dim strSql As String = ""
        Try
            oleCn.ConnectionString = objAppset.GetConnectionString()
            oleCn.Open()
            oleCmd.Connection = oleCn

            ' The outer SELECT only returns every column of the inline view REPORTDATA, where the
            ' union and its ordering are done.
            strSql = " SELECT REPORTDATA.* "
            strSql = strSql & "  FROM (SELECT SCANRESULT.SCAN_NO, "
            ' The literal '1' tags report rows; the film branch uses '2', and the final ORDER BY
            ' sorts on it as the second key.
            strSql = strSql & "               '1', "
            strSql = strSql & "               SCANRESULT.SRC_RADORDERNO, "
            strSql = strSql & "               SCANRESULT.IP_NO, "
            strSql = strSql & "               SCANRESULT.BMC_CNT, "
            strSql = strSql & "               BILLMAST.BMC_SLNO, "
            strSql = strSql & "               BILLMAST.BM_NO, "
            strSql = strSql & "               BILLMAST.BMD_DATE, "
            strSql = strSql & "               BILLMAST.PT_NO, "
            strSql = strSql & "               BILLMAST.PTC_NAME, "
            strSql = strSql & "               SCANRESULT.PD_CODE, "
            strSql = strSql & "               PRODESCRIPTION.PDC_DESC, "
            ' The blank FLC_DESC and FL_CODE and the zero FLN_USED pad report rows to the film
            ' branch's column list, because UNION ALL needs matching column counts and compatible
            ' types in both branches.
            strSql = strSql & "               '' FLC_DESC, "
            strSql = strSql & "               SALUTATION.SAC_ALIAS, "
            strSql = strSql & "               '' FL_CODE, "
            strSql = strSql & "               0 FLN_USED, "
            strSql = strSql & "               TD.TSC_DELIVEREDTO, "
            strSql = strSql & "               TD.TSD_DELIVERYTIME "
            strSql = strSql & "          FROM SCANRESULT, "
            strSql = strSql & "               BILLMAST, "
            strSql = strSql & "               PRODESCRIPTION, "
            strSql = strSql & "               SALUTATION, "
            strSql = strSql & "               TESTRESULTDELIVERY TD "
            strSql = strSql & "         WHERE     SCANRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
            strSql = strSql & "               AND PRODESCRIPTION.PD_CODE = SCANRESULT.PD_CODE "
            strSql = strSql & "               AND SALUTATION.SA_CODE = SCANRESULT.SA_CODE "
            ' NVL turns a null flag into 'N'. A row therefore needs entered = 'Y', checked = 'Y'
            ' or 'P', and printed = 'Y', and any null flag drops it.
            strSql = strSql & "               AND NVL (SCANRESULT.SCAN_ENTERED, 'N') = 'Y' "
            strSql = strSql & "               AND ( (NVL (SCANRESULT.SCAN_CHECKED, 'N') = 'Y') "
            strSql = strSql & "                    OR (NVL (SCANRESULT.SCAN_CHECKED, 'N') = 'P')) "
            strSql = strSql & "               AND NVL (SCANRESULT.SCAN_PRINTED, 'N') = 'Y' "
            ' Only results with no sub-procedure code are listed.
            strSql = strSql & "               AND SCANRESULT.TSC_PDCODESUB IS NULL "
            ' Limits procedure groups to those granted in module 'RD' to the user's group key.
            ' When HOSPITAL.HOC_CENTRALHOSPITAL is 'Y', the key is read from USERCLINICS for this
            ' user and MhCode; otherwise it comes from USERS. The comparison uses '=', so a
            ' HOSPITAL table with more than one row raises a database error, and the method then
            ' returns Nothing.
            strSql = strSql & "               AND PRODESCRIPTION.PG_CODE IN "
            strSql = strSql & "                      (SELECT PG_CODE "
            strSql = strSql & "                         FROM USERGROUP_PGS "
            strSql = strSql & "                        WHERE CMODULE = 'RD' "
            strSql = strSql & "                              AND USERGROUP_PGS.GRP_KEY = "
            strSql = strSql & "                                     (SELECT (CASE "
            strSql = strSql & "                                                 WHEN HOC_CENTRALHOSPITAL = "
            strSql = strSql & "                                                         'Y' "
            strSql = strSql & "                                                 THEN "
            strSql = strSql & "                                                    (SELECT USERCLINICS.GRP_KEY "
            strSql = strSql & "                                                       FROM USERCLINICS "
            ' Values are trimmed and single quotes are doubled so they stay inside the literal;
            ' for example, O'NE becomes 'O''NE'.
            strSql = strSql & "                                                      WHERE US_CODE = '" & UserCode.Trim().Replace("'", "''") & "' "
            strSql = strSql & "                                                            AND MH_CODE = "
            strSql = strSql & "                                                                   '" & MhCode.Trim().Replace("'", "''") & "') "
            strSql = strSql & "                                                 ELSE "
            strSql = strSql & "                                                    (SELECT GRP_KEY "
            strSql = strSql & "                                                       FROM USERS "
            strSql = strSql & "                                                      WHERE US_CODE = '" & UserCode.Trim().Replace("'", "''") & "') "
            strSql = strSql & "                                              END) "
            strSql = strSql & "                                        FROM HOSPITAL)) "
            ' SearchType "B" searches by bill number and "P" by patient number. Any other value,
            ' including lower-case letters, falls to a name search with a date range.
            Select Case SearchType
                Case "B"
                    strSql = strSql & "       AND BILLMAST.BMC_SLNO = "
                    ' From the non-cancelled BILLDETL rows for that bill number at OutletCode,
                    ' only the highest serial is matched. If BM_NO has serials 101 and 105, only
                    ' 105 is used. If no row qualifies, MAX yields null and nothing matches.
                    strSql = strSql & "              (SELECT MAX (BMC_SLNO) BMC_SLNO "
                    strSql = strSql & "                 FROM BILLDETL "
                    strSql = strSql & "                WHERE     BM_NO = '" & SearchVal.Trim().Replace("'", "''") & "' "
                    strSql = strSql & "                      AND (ORIGINAL_OUCODE = '" & OutletCode.Trim().Replace("'", "''") & "') "
                    strSql = strSql & "                      AND BMC_CANCEL IS NULL)  "
                Case "P"
                    strSql = strSql & "       AND BILLMAST.PT_NO = '" & SearchVal.Trim().Replace("'", "''") & "' "
                Case Else
                    ' The search text is upper-cased and wrapped in % for a contains match, so it
                    ' matches only names stored in upper case. An empty SearchVal gives LIKE '%%',
                    ' which matches every non-null name in the date range.
                    strSql = strSql & "       AND BILLMAST.PTC_NAME LIKE '%" & SearchVal.Trim().ToUpper().Replace("'", "''") & "%' "
                    ' The range runs from FrmDate at midnight to ToDate at 23:59:59, so the whole
                    ' last day counts: 01/03 to 05/03 covers 01/03 00:00:00 through 05/03
                    ' 23:59:59. Both defaults are midnight of 1 January 0001.
                    strSql = strSql & "       AND BILLMAST.BMD_DATE >= TO_DATE('" & New ClassDbFunctions().GetDateString(FrmDate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
                    strSql = strSql & "       AND BILLMAST.BMD_DATE <= TO_DATE('" & New ClassDbFunctions().GetDateString(ToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End Select
            ' Only reports with status 'I' are listed. SaveReportReturn sets this status to 'R',
            ' which takes a returned report off this list.
            strSql = strSql & "               AND NVL (SCANRESULT.SRC_REPSTATUS, 'N') = 'I' "
            strSql = strSql & "               AND SCANRESULT.BMC_SLNO = TD.BMC_SLNO "
            strSql = strSql & "               AND SCANRESULT.PD_CODE = TD.PD_CODE "
            ' Keeps only the newest delivery row for each bill serial, procedure and count. If two
            ' rows share that newest time, both join and the report appears twice.
            strSql = strSql & "               AND TD.TSD_DELIVERYTIME = "
            strSql = strSql & "                      (SELECT MAX (TSD_DELIVERYTIME) "
            strSql = strSql & "                         FROM TESTRESULTDELIVERY "
            strSql = strSql & "                        WHERE     TD.BMC_SLNO = TESTRESULTDELIVERY.BMC_SLNO "
            strSql = strSql & "                              AND TD.PD_CODE = TESTRESULTDELIVERY.PD_CODE "
            strSql = strSql & "                              AND TD.BMC_CNT = TESTRESULTDELIVERY.BMC_CNT) "
            ' UNION ALL keeps duplicates and skips the sort-and-dedupe step that UNION would add.
            strSql = strSql & "        UNION ALL "
            strSql = strSql & "        SELECT SCANRESULT.SCAN_NO, "
            strSql = strSql & "               '2', "
            strSql = strSql & "               SCANRESULT.SRC_RADORDERNO, "
            strSql = strSql & "               SCANRESULT.IP_NO, "
            strSql = strSql & "               SCANRESULT.BMC_CNT, "
            strSql = strSql & "               BILLMAST.BMC_SLNO, "
            strSql = strSql & "               BILLMAST.BM_NO, "
            strSql = strSql & "               BILLMAST.BMD_DATE, "
            strSql = strSql & "               BILLMAST.PT_NO, "
            strSql = strSql & "               BILLMAST.PTC_NAME, "
            strSql = strSql & "               SCANRESULT.PD_CODE, "
            strSql = strSql & "               PRODESCRIPTION.PDC_DESC, "
            strSql = strSql & "               FILMSIZE.FLC_DESC, "
            strSql = strSql & "               SALUTATION.SAC_ALIAS, "
            strSql = strSql & "               RADIOLOGYFILMDETL.FL_CODE, "
            strSql = strSql & "               RADIOLOGYFILMDETL.FLN_USED, "
            ' Movement remarks and movement date fill the delivered-to and delivery-time
            ' positions, so both branches expose the same columns.
            strSql = strSql & "               TD.RFC_REMARKS TSC_DELIVEREDTO, "
            strSql = strSql & "               TD.RFD_DATE TSD_DELIVERYTIME "
            strSql = strSql & "          FROM SCANRESULT, "
            strSql = strSql & "               BILLMAST, "
            strSql = strSql & "               PRODESCRIPTION, "
            strSql = strSql & "               SALUTATION, "
            strSql = strSql & "               RADIOLOGYFILMDETL, "
            strSql = strSql & "               FILMSIZE, "
            strSql = strSql & "               radiologyfilmmovementdetl TD "
            strSql = strSql & "         WHERE     SCANRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
            strSql = strSql & "               AND PRODESCRIPTION.PD_CODE = SCANRESULT.PD_CODE "
            strSql = strSql & "               AND SALUTATION.SA_CODE = SCANRESULT.SA_CODE "
            ' A film detail row must match the scan on bill serial, count and procedure. FILMSIZE
            ' supplies the film description through FL_CODE.
            strSql = strSql & "               AND RADIOLOGYFILMDETL.BMC_SLNO = BILLMAST.BMC_SLNO "
            strSql = strSql & "               AND RADIOLOGYFILMDETL.BMC_SLNO = SCANRESULT.BMC_SLNO "
            strSql = strSql & "               AND RADIOLOGYFILMDETL.BMC_CNT = SCANRESULT.BMC_CNT "
            strSql = strSql & "               AND RADIOLOGYFILMDETL.PD_CODE = SCANRESULT.PD_CODE "
            strSql = strSql & "               AND RADIOLOGYFILMDETL.FL_CODE = FILMSIZE.FL_CODE "
            strSql = strSql & "               AND NVL (SCANRESULT.SCAN_ENTERED, 'N') = 'Y' "
            strSql = strSql & "               AND ( (NVL (SCANRESULT.SCAN_CHECKED, 'N') = 'Y') "
            strSql = strSql & "                    OR (NVL (SCANRESULT.SCAN_CHECKED, 'N') = 'P')) "
            strSql = strSql & "               AND NVL (SCANRESULT.SCAN_PRINTED, 'N') = 'Y' "
            strSql = strSql & "               AND SCANRESULT.TSC_PDCODESUB IS NULL "
            strSql = strSql & "               AND PRODESCRIPTION.PG_CODE IN "
            strSql = strSql & "                      (SELECT PG_CODE "
            strSql = strSql & "                         FROM USERGROUP_PGS "
            strSql = strSql & "                        WHERE CMODULE = 'RD' "
            strSql = strSql & "                              AND USERGROUP_PGS.GRP_KEY = "
            strSql = strSql & "                                     (SELECT (CASE "
            strSql = strSql & "                                                 WHEN HOC_CENTRALHOSPITAL = "
            strSql = strSql & "                                                         'Y' "
            strSql = strSql & "                                                 THEN "
            strSql = strSql & "                                                    (SELECT USERCLINICS.GRP_KEY "
            strSql = strSql & "                                                       FROM USERCLINICS "
            strSql = strSql & "                                                      WHERE US_CODE = '" & UserCode.Trim().Replace("'", "''") & "' "
            strSql = strSql & "                                                            AND MH_CODE = "
            strSql = strSql & "                                                                   '" & MhCode.Trim().Replace("'", "''") & "') "
            strSql = strSql & "                                                 ELSE "
            strSql = strSql & "                                                    (SELECT GRP_KEY "
            strSql = strSql & "                                                       FROM USERS "
            strSql = strSql & "                                                      WHERE US_CODE = '" & UserCode.Trim().Replace("'", "''") & "') "
            strSql = strSql & "                                              END) "
            strSql = strSql & "                                        FROM HOSPITAL)) "
            Select Case SearchType
                Case "B"
                    strSql = strSql & "       AND BILLMAST.BMC_SLNO = "
                    strSql = strSql & "              (SELECT MAX (BMC_SLNO) BMC_SLNO "
                    strSql = strSql & "                 FROM BILLDETL "
                    strSql = strSql & "                WHERE     BM_NO = '" & SearchVal.Trim().Replace("'", "''") & "' "
                    strSql = strSql & "                      AND (ORIGINAL_OUCODE = '" & OutletCode.Trim().Replace("'", "''") & "') "
                    strSql = strSql & "                      AND BMC_CANCEL IS NULL)  "
                Case "P"
                    strSql = strSql & "       AND BILLMAST.PT_NO = '" & SearchVal.Trim().Replace("'", "''") & "' "
                Case Else
                    strSql = strSql & "       AND BILLMAST.PTC_NAME LIKE '%" & SearchVal.Trim().ToUpper().Replace("'", "''") & "%' "
                    strSql = strSql & "       AND BILLMAST.BMD_DATE >= TO_DATE('" & New ClassDbFunctions().GetDateString(FrmDate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
                    strSql = strSql & "       AND BILLMAST.BMD_DATE <= TO_DATE('" & New ClassDbFunctions().GetDateString(ToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End Select
            ' Only films flagged 'I' are listed. SaveReportReturn sets the flag to 'R', so
            ' returned films drop out.
            strSql = strSql & "               AND NVL (RADIOLOGYFILMDETL.FLC_ISSUED, 'N') = 'I' "
            strSql = strSql & "               AND SCANRESULT.BMC_SLNO = TD.BMC_SLNO "
            strSql = strSql & "               AND RADIOLOGYFILMDETL.FL_CODE = TD.FL_CODE "
            strSql = strSql & "               AND SCANRESULT.PD_CODE = TD.PD_CODE "
            ' Keeps only the newest movement row for each bill serial, procedure, count and film
            ' code, as the delivery subquery does for reports.
            strSql = strSql & "               AND TD.RFD_DATE = "
            strSql = strSql & "                      (SELECT MAX (RFD_DATE) "
            strSql = strSql & "                         FROM radiologyfilmmovementdetl "
            strSql = strSql & "                        WHERE TD.BMC_SLNO = "
            strSql = strSql & "                                 radiologyfilmmovementdetl.BMC_SLNO "
            strSql = strSql & "                              AND TD.PD_CODE = "
            strSql = strSql & "                                     radiologyfilmmovementdetl.PD_CODE "
            strSql = strSql & "                              AND TD.BMC_CNT = "
            strSql = strSql & "                                     radiologyfilmmovementdetl.BMC_CNT "
            strSql = strSql & "                              AND TD.FL_CODE = "
            strSql = strSql & "                                     RADIOLOGYFILMMOVEMENTDETL.FL_CODE) "
            ' Sorts by scan number, then by the branch tag, so a scan's report row comes before
            ' its film rows.
            strSql = strSql & "        ORDER BY 1, 2) REPORTDATA "
            oleCmd.CommandText = strSql
            ' Load reads every row into the table before the Using block disposes the reader.
            Using oleDr As OleDbDataReader = oleCmd.ExecuteReader
                dt.Load(oleDr)
            End Using
            oleCn.Close()
            Return dt
        Catch ex As Exception
            ' Logs the declaring type, method name, message and the current request's RawUrl, then
            ' returns Nothing instead of rethrowing.
            objAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
             HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Close is repeated here so the connection is released on the error path too; closing
            ' an already closed OleDbConnection does not throw.
            oleCn.Close()
            oleCmd.Dispose()
            oleCn.Dispose()
            objAppset = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Processes every row in one transaction and returns True after commit, including for an empty
    ''' list. Any failure rolls back all rows and returns False. The connection is opened and the
    ''' transaction started before the Try, so a failure there reaches the caller as an exception.
    ''' </summary>
    Public Function SaveReportReturn(ByVal LstReportReturn As List(Of RadiologyReportReturnDTO)) As Boolean

        Dim ObjAppSet As New AppSettings
        Dim dt As DataTable
        Dim Evn_cn As OleDbConnection
        Dim oleCmd As New OleDbCommand
        Evn_cn = New OleDbConnection
        Dim strSql As String = ""
        Dim IsSaved As Boolean
        Dim blnSaveStatus As Integer
        dt = New DataTable
        Evn_cn.ConnectionString = ObjAppSet.GetConnectionString()
        Evn_cn.Open()
        oleCmd.Connection = Evn_cn
        Dim trnOle As OleDbTransaction
        ' OleDb needs the pending transaction assigned to every command on this connection;
        ' without it, execution throws.
        trnOle = Evn_cn.BeginTransaction()
        oleCmd.Transaction = trnOle

        Try
            Dim iRows As Integer
            Dim iInsertCnt As Integer
            Dim iUpdateCnt As Integer
            Dim reportRow As RadiologyReportReturnDTO

            For Each reportRow In LstReportReturn
                With reportRow
                    ' Clears the previous row's parameter so the positional ? placeholder binds
                    ' only this row's value.
                    oleCmd.Parameters.Clear()
                    ' A non-blank film code makes this a film return; otherwise the row is treated
                    ' as a report return.
                    If reportRow.FlCode.Trim().Length > 0 Then
                        strSql = ""
                        ' Setting FLC_ISSUED to 'R' removes the film from GetReportReturnData,
                        ' which needs 'I'. The update count is not checked, so the insert below
                        ' runs even when no row matched.
                        strSql = " UPDATE RADIOLOGYFILMDETL "
                        strSql = strSql & "   SET FLC_ISSUED = 'R' "
                        strSql = strSql & " WHERE BMC_SLNO = '" & Replace(reportRow.BmcSlno, "'", "''") & "' AND BMC_CNT = '" & Replace(reportRow.BmcCnt, "'", "''") & "' AND PD_CODE = '" & Replace(reportRow.PdCode, "'", "''") & "' and FL_CODE='" & reportRow.FlCode.Trim().Replace("'", "''") & "' "
                        oleCmd.CommandText = strSql
                        iUpdateCnt = oleCmd.ExecuteNonQuery()

                        ' Records the return as a movement row stamped with SYSDATE and typed 'R'.
                        ' Its remarks column takes the delivered-to text.
                        strSql = "                        INSERT INTO radiologyfilmmovementdetl (BMC_SLNO,"
                        strSql = strSql & "                                       BMC_CNT,"
                        strSql = strSql & "                                       PD_CODE,"
                        strSql = strSql & "                                       fl_code,"
                        strSql = strSql & "                                       rfd_date,"
                        strSql = strSql & "                                       scan_no,"
                        strSql = strSql & "                                       rfc_remarks,"
                        strSql = strSql & "                                       rfc_type)"
                        strSql = strSql & "     VALUES ('" & reportRow.BmcSlno.Trim().Replace("'", "''") & "',"
                        strSql = strSql & "                        '" & reportRow.BmcCnt.Trim().Replace("'", "''") & "',"
                        strSql = strSql & "                        '" & reportRow.PdCode.Trim().Replace("'", "''") & "',"
                        strSql = strSql & "                        '" & reportRow.FlCode.Trim().Replace("'", "''") & "',"
                        strSql = strSql & "             sysdate,"
                        strSql = strSql & "             '" & Replace(reportRow.ScanNo, "'", "''") & "',"
                        ' The ? is filled by the single unnamed parameter added below; OleDb binds
                        ' parameters by position, not by name.
                        strSql = strSql & "                      ?,"
                        strSql = strSql & "                        'R')"
                        oleCmd.CommandText = strSql
                        oleCmd.Parameters.Clear()

                        Dim oleParam As New OleDbParameter("", OleDbType.VarChar)
                        ' Only in this branch is the delivered-to text trimmed before binding.
                        oleParam.Value = reportRow.DeliveredTo.Trim()
                        oleCmd.Parameters.Add(oleParam)
                        iRows = oleCmd.ExecuteNonQuery()

                    Else


                        strSql = ""
                        ' Resets SRC_DELIVERED to 'N' and sets SRC_REPSTATUS to 'R', so the report
                        ' drops out of the report branch, which needs 'I'.
                        strSql = " UPDATE SCANRESULT "
                        strSql = strSql & "   SET SRC_DELIVERED = 'N', SRC_REPSTATUS = 'R' "
                        strSql = strSql & " WHERE BMC_SLNO = '" & Replace(reportRow.BmcSlno, "'", "''") & "' AND BMC_CNT = '" & Replace(reportRow.BmcCnt, "'", "''") & "' AND PD_CODE = '" & Replace(reportRow.PdCode, "'", "''") & "' "
                        oleCmd.CommandText = strSql
                        blnSaveStatus = oleCmd.ExecuteNonQuery()

                        ' Update Result Delivery Details 
                        strSql = " INSERT INTO TESTRESULTDELIVERY (BMC_SLNO, "
                        strSql = strSql & "                                BMC_CNT, "
                        strSql = strSql & "                                PD_CODE, "
                        strSql = strSql & "                                TSC_PDCODESUB, "
                        strSql = strSql & "                                TSD_DELIVERYTIME, "
                        strSql = strSql & "                                TSC_DELIVEREDBY, "
                        strSql = strSql & "                                TSC_DELIVEREDTO, "
                        strSql = strSql & "                                TSC_TRANSMODE, "
                        strSql = strSql & "                                TSC_TYPE) "
                        ' Stores the return with SYSDATE as the delivery time, 'R' as the transfer
                        ' mode and 'RAD' as the type. Unlike the film branch, these values are not
                        ' trimmed.
                        strSql = strSql & "     VALUES ('" & Replace(reportRow.BmcSlno, "'", "''") & "', "
                        strSql = strSql & "             '" & Replace(reportRow.BmcCnt, "'", "''") & "', "
                        strSql = strSql & "             '" & Replace(reportRow.PdCode, "'", "''") & "', "
                        strSql = strSql & "             '" & Replace(reportRow.PdCodeSub, "'", "''") & "', "
                        strSql = strSql & "             SYSDATE,"
                        strSql = strSql & " "
                        strSql = strSql & "             '" & Replace(reportRow.DeleiveredBy, "'", "''") & "', "
                        strSql = strSql & "             ?, "
                        strSql = strSql & "             'R', "
                        strSql = strSql & "             'RAD') "
                        oleCmd.CommandText = strSql
                        oleCmd.Parameters.Clear()

                        Dim olep As New OleDbParameter("", OleDbType.VarChar)
                        ' DeliveredTo is bound untrimmed through the positional ? placeholder.
                        olep.Value = reportRow.DeliveredTo

                        oleCmd.Parameters.Add(olep)

                        iInsertCnt = oleCmd.ExecuteNonQuery()

                    End If

                End With
            Next

            ' The commit runs only after every row succeeds, so a partial set of returns is never
            ' saved.
            trnOle.Commit()
            Evn_cn.Close()
            IsSaved = True

            Return IsSaved
        Catch ex As Exception

            ' Rolls back the updates and inserts of all rows processed so far, not just the one
            ' that failed.
            trnOle.Rollback()

            ObjAppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
           System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
            HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            IsSaved = False
            Return IsSaved
        Finally
            ' Disposing the connection also closes it, on both the success path and the error
            ' path.
            oleCmd.Dispose()
            Evn_cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists billed tests still awaiting radiology acceptance on non-cancelled bills, newest bill
    ''' date first. Each optional filter is skipped when left empty. Returns Nothing on error.
    ''' </summary>
    Public Function GetListOfTestForOrderAcceptance(Optional ByVal Ou_Code As String = "", Optional ByVal pg_codes As String = "", _
                                          Optional ByVal frmDT As DateTime = #12:00:00 AM#, Optional ByVal toDT As DateTime = #12:00:00 AM#, _
                                          Optional ByVal Mh_Code As String = "", Optional ByVal sFilter As String = "", Optional ByVal rightFilter As String = "") As DataTable
        Dim objAppset As New AppSettings
        Dim oleCn As New OleDbConnection
        Dim oleCmd As New OleDbCommand
        Dim dt As New DataTable

        Dim strSql As String = ""
        Try
            oleCn.ConnectionString = objAppset.GetConnectionString()
            oleCn.Open()
            oleCmd.Connection = oleCn

            ' The ER and priority flags default to 'N' through NVL, so null values read as not
            ' urgent.
            strSql = "SELECT billmast.do_code, billmast.bmc_ptcode, PATIENT.PTC_PTTYPE, PATIENT.PTC_PATIENTIMAGENAME, nvl(billmast.BMC_ER,'N') BMC_ER, nvl(billdetl.BMC_PRIORITY,'N') BMC_PRIORITY, "
            strSql += "billdetl.bdc_oncall, "
            strSql += "billdetl.bmc_Slno, "
            strSql += "billdetl.bmc_cnt, "
            strSql += "billdetl.pd_code, "
            strSql += "billdetl.bdc_radaccepted, "
            strSql += "billdetl.bdc_radorderno, "
            strSql += "billdetl.bdc_radaccepteduscode, "
            strSql += "billmast.PT_NO, "
            ' Builds the display name from the patient record: the salutation alias with its dots
            ' removed, plus '. ', then the name, passed through initcap. For example, 'Mr.' and
            ' 'ABC DEF' give 'Mr. Abc Def'. Without a patient record it uses the bill's name and
            ' salutation, and a missing salutation leaves the text starting with '. '.
            strSql += "NVL( (SELECT initcap(REPLACE(salutation.sac_alias,'.','') || '. '  || PATIENT.PTC_PTNAME  ) FROM PATIENT,salutation  WHERE PATIENT.PT_NO(+)=billmast.PT_NO AND PATIENT.sa_code = salutation.sa_code ), initcap(REPLACE(salutation.sac_alias,'.','') || '. ' || BILLMAST.PTC_NAME )) PTC_NAME, "
            strSql += "billmast.bm_no, "
            strSql += "billmast.bmd_date, billmast.bmc_ipop, "
            ' Any sex code other than M, F or T, including null, shows as 'Other'.
            strSql += " decode(billmast.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') PTC_SEX, "
            ' This DECODE has no default, so a payment code outside C, I, O, R and M comes back
            ' null.
            strSql += "DECODE (billmast.bmc_cacr, "
            strSql += "'C', 'Cash', "
            strSql += "'I', 'Inpatient', "
            strSql += "'O', 'OP-Credit', "
            strSql += "'R', 'Credit', "
            strSql += "'M', 'Complimentary') "
            strSql += "bmc_cacr, "
            strSql += "prodescription.pdc_desc, "
            strSql += "progroup.pgc_Radordstartchar ,"
            ' Uses the bill-line remarks when they exist. Otherwise it takes the request-detail
            ' remarks matched on bill serial, procedure, request serial and item number equal to
            ' the numeric BMC_CNT.
            strSql += " NVL(billdetl.BDC_PEREMARKS, "
            strSql += "(SELECT remarks FROM PATPROCDREQDET  WHERE PATPROCDREQDET.BMC_SLNO(+) = billdetl.bmc_Slno"
            strSql += " AND PATPROCDREQDET.PD_CODE (+)  = BILLDETL.PD_CODE   AND PATPROCDREQDET.PR_SLNO (+)  = billdetl.PR_SLNO And   To_Number(Billdetl.Bmc_Cnt) =  patprocdreqdet.prn_itemslno  )) Remarks,"
            strSql += "        UPPER(BILLDETL.BDC_PRODESC) PRODESC, "
            strSql += "        BILLDETL.BDC_INSTRUCTIONS TECHINSTNS ,billmast.BMC_REMARKS BillingRemark,"
            strSql += "   (select doc_name from doctor where do_code=billmast.do_code)doc_name,"

            ' Gives the outlet of the request that produced this bill line. DISTINCT merges
            ' repeated matches, but two different outlets would raise a single-row subquery error.
            strSql += "(Select Distinct Ouc_Desc "
            strSql += "From Patprocdreqdet,Patprocdreqmst,Outlet "
            strSql += "Where Patprocdreqmst.Ou_Code = Outlet.Ou_Code "
            strSql += "And Patprocdreqmst.Pr_Slno = Patprocdreqdet.Pr_Slno "
            strSql += "And Patprocdreqdet.Bmc_Slno(+) = Billdetl.Bmc_Slno "
            strSql += "And Patprocdreqdet.Pd_Code (+) = Billdetl.Pd_Code "

            strSql += "And Patprocdreqdet.Pr_Slno (+) = Billdetl.Pr_Slno "
            strSql += "And To_Number(Billdetl.Bmc_Cnt) = Patprocdreqdet.Prn_Itemslno ) OutletName "


            strSql += " FROM billmast, "
            strSql += " prodescription, "
            strSql += " billdetl, "
            strSql += " salutation, "
            strSql += " progroup, patient "
            ' PATIENT and SALUTATION are outer-joined, so bills without a patient record or
            ' salutation still appear.
            strSql += " WHERE PATIENT.PT_NO(+)=BILLMAST.PT_NO and billmast.sa_code = salutation.sa_code(+) "
            strSql += " AND prodescription.pg_code = progroup.pg_code "
            strSql += " AND prodescription.pd_code = billdetl.pd_code "
            strSql += " AND billdetl.bmc_slno = billmast.bmc_slno "
            strSql += " AND PKC_STATUS = 'Y' "
            ' Keeps lines with a positive net after refunds, or with a zero net amount. A net of
            ' 500 fully refunded by 500 is excluded, while a net of 0 is kept.
            strSql += " AND nvl(billmast.bmc_cancel,'N')='N' AND ((NVL(BILLDETL.BMN_NETAMT,0) - NVL(BILLDETL.BDN_REFUNDAMT,0)) > 0 or NVL(BILLDETL.BMN_NETAMT,0)=0) "

            ' Len returns 0 for both "" and Nothing, so either value skips this filter; the same
            ' holds for Mh_Code and pg_codes.
            If Len(Ou_Code) > 0 Then
                strSql = strSql + "AND billdetl.original_oucode = '" & Ou_Code.Replace("'", "''") & "' "
            End If
            If Len(Mh_Code) > 0 Then
                strSql = strSql + "AND billdetl.mh_code = '" & Mh_Code.Replace("'", "''") & "' "
            End If
            If Len(pg_codes) > 0 Then
                ' Turns a comma-separated list into an IN list, so "01,02" becomes ('01','02').
                ' Spaces are kept, so "01, 02" looks for ' 02'.
                pg_codes = pg_codes.Replace("'", "''").Replace(",", "','")
                strSql += "AND prodescription.pg_code IN "
                strSql = strSql + "('" & pg_codes & "') "
            End If
            ' The date filter applies only when both dates differ from the default midnight of 1
            ' January 0001; if only one is given, no date limit is used. InvariantCulture keeps
            ' the dd/MM/yyyy text matching the TO_DATE mask.
            If frmDT <> #12:00:00 AM# And toDT <> #12:00:00 AM# Then
                strSql = strSql + "AND (billdetl.bmd_date >= TO_DATE ('" & frmDT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss')) "
                strSql = strSql + "AND (billdetl.bmd_date <=TO_DATE ('" & toDT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss')) "
            End If
            ' Rows with BDC_RADACCEPTED null or 'N' count as not yet accepted.
            strSql += "AND (NVL (billdetl.BDC_RADACCEPTED, 'N') = 'N') "

            If Len(rightFilter) > 0 Then
                ' The keys match exactly and are case-sensitive after trimming. An unknown key
                ' adds no condition, so every row passes that filter.
                Select Case Trim(rightFilter)
                    Case "vip"
                        strSql += "AND nvl(PATIENT.PTC_PTTYPE,'NO')='VI' "
                    Case "vvip"
                        strSql += "AND nvl(PATIENT.PTC_PTTYPE,'NO')='VV' "
                    Case "ip"
                        strSql += "AND nvl(BILLMAST.BMC_IPOP,'NO')='I' "
                    Case "op"
                        strSql += "AND nvl(BILLMAST.BMC_IPOP,'NO')='O' "
                    Case "hp"
                        strSql += "AND nvl(billdetl.BMC_PRIORITY,'L')='H' "
                    Case "emergency"
                        strSql += "AND nvl(billmast.BMC_ER,'N')='Y' "
                End Select
            End If
            ' sFilter is appended as raw SQL before ORDER BY, so it must be a complete clause
            ' starting with AND.
            If sFilter.Trim.Length > 0 Then
                strSql += sFilter.Trim() & " "
            End If
            ' bmd_date and bm_no are unqualified; the sort uses whichever joined table Oracle
            ' resolves them to.
            strSql += "ORDER BY bmd_date DESC, bm_no "
            oleCmd.CommandText = strSql
            Using oleDr As OleDbDataReader = oleCmd.ExecuteReader
                dt.Load(oleDr)
            End Using
            oleCn.Close()
            Return dt
        Catch ex As Exception
            ' Logs the method, message and request URL, then returns Nothing.
            objAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
             HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCn.Close()
            oleCmd.Dispose()
            oleCn.Dispose()
            objAppset = Nothing
        End Try
    End Function



End Class
