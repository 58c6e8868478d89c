' Reads microscopy culture results for a bill so they can be printed, and records print events
' against those results. GetMicroscopyResultForPrint joins billing, doctor, department, specimen
' and microscopy tables in two UNION ALL branches. Its comma-separated filter lists are turned
' into positional OleDb placeholders by AddInListParameters. UpdatePrintStatus sets the printed
' flag on checked test rows and writes one APPLOG audit row per input row, while InsertDupPrintLog
' writes only the audit rows; each works inside its own transaction. Every method opens its own
' connection from AppSettings and logs failures through SaveTextToFile, which reads the current
' HTTP request.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Utility
Imports Cylaza.Sysatro.CAS.CoreFx40
Imports System.Web
Imports System.Net

Partial Public Class LabResultDAL

#Region "Class Variables"

#End Region

    ''' <summary>
    ''' bmccnt, mastpdcode and pdcode are comma-separated lists whose items may be wrapped in single
    ''' quotes, for example "'1','2'". Returns one row per antibiotic taken for each matching
    ''' microscopy record, or one row for a record with no antibiotic taken. Returns Nothing, not an
    ''' empty table, when anything fails.
    ''' </summary>
    Public Function GetMicroscopyResultForPrint(ByVal bmcslno As String, ByVal bmccnt As String, ByVal mastpdcode As String, ByVal pdcode As String) As DataTable
        Dim oDbCommand As New OleDbCommand
        Dim appSettings As New AppSettings
        Dim oDbConnection As New OleDbConnection
        Dim oDt As New DataTable
        Dim sSql As String = ""
        Dim sBookNumber As String = ""
        Try
            oDbConnection.ConnectionString = appSettings.GetConnectionString()
            oDbConnection.Open()

            ' Refreshes the instance's clinical-user value from settings each time results are
            ' read for printing.
            Me.sClinicalUser = appSettings.GetClinicalUser

            oDbCommand.Connection = oDbConnection

            ' First branch: records that have antibiotic-taken detail rows. The age column shows
            ' whole years, for example PTN_YEARAGE 34 gives '34Y'. A null or zero year falls
            ' through to the inner month/day expression.
            sSql = " SELECT BILLMAST.PTC_NAME, "
            sSql = sSql & "       BILLMAST.PT_NO, "
            sSql = sSql & "       DOC_NAME, "
            sSql = sSql & "       DECODE ( "
            sSql = sSql & "          NVL (PTN_YEARAGE, 0), "
            sSql = sSql & "          0, DECODE (NVL (PTN_MONTHAGE, '0'), "
            sSql = sSql & "                     PTN_DAYAGE || 'D', PTN_MONTHAGE || 'M'), "
            sSql = sSql & "          TO_CHAR (PTN_YEARAGE) || 'Y') "
            sSql = sSql & "          PTN_YEARAGE, "
            sSql = sSql & "       PTC_SEX, "
            sSql = sSql & "       TESTRESULT.SMC_SLNO, "
            sSql = sSql & "       CLINICAL_DETL, "
            sSql = sSql & "       SPECIMEN.SMC_DESC, "
            sSql = sSql & "       DEPARTMENT.DPC_DESC, "
            sSql = sSql & "       MRD_RECEIPT, "
            sSql = sSql & "       MRC_SITE, "
            sSql = sSql & "       PDC_DESC, "
            sSql = sSql & "       MRC_REPORT, "
            sSql = sSql & "       MRC_OPINION, "
            sSql = sSql & "       MRC_LABNO, "
            sSql = sSql & "       MRD_COLLDATE, "
            sSql = sSql & "       MRD_RECEIPT TIMEDATE, "
            ' The nursing-station column is filled only for inpatient bills. A null IP_NO becomes
            ' '0', which maps to an empty value; otherwise the station is found through the
            ' admission's bed.
            sSql = sSql & "       DECODE ( "
            sSql = sSql & "          NVL (BILLMAST.IP_NO, '0'), "
            sSql = sSql & "          '0', '', "
            sSql = sSql & "          (SELECT NURSTATION.NSC_DESC "
            sSql = sSql & "             FROM IPADMISS, BED, NURSTATION "
            sSql = sSql & "            WHERE     IPADMISS.BD_CODE = BED.BD_CODE "
            sSql = sSql & "                  AND BED.NS_CODE = NURSTATION.NS_CODE "
            sSql = sSql & "                  AND IPADMISS.IP_NO = BILLMAST.IP_NO)) "
            sSql = sSql & "          NS, "
            sSql = sSql & "       MRC_PRELIMINARY, "
            sSql = sSql & "       MRC_DIAGNOSIS, "
            sSql = sSql & "       PRELIMINARY_DATE, "
            sSql = sSql & "       MICRODETL.DOZE, "
            sSql = sSql & "       MICRODETL.DURATION, "
            sSql = sSql & "       ANTIBIOTICS.ANC_DESC, "
            sSql = sSql & "       BILLMAST.BMC_MLC, "
            sSql = sSql & "       BILLMAST.BMC_PTCODE, "
            ' NVL defaults give callers a definite 'N' or 'NO' to compare against instead of a
            ' null.
            sSql = sSql & "       NVL (TESTRESULT.TSC_CHECKED, 'N') TSC_CHECKED, "
            sSql = sSql & "       NVL (TESTRESULT.TSC_RESULTHIDE, 'N') TSC_RESULTHIDE, "
            sSql = sSql & "       NVL (TTC_PTTYPE, 'NO') TTC_PTTYPE, NVL(TESTRESULT.TSC_PRINTED,'N') TSC_PRINTED , "
            sSql = sSql & "       (SELECT PROGROUP.PGC_DESC "
            sSql = sSql & "          FROM PROGROUP "
            sSql = sSql & "         WHERE PROGROUP.PG_CODE = TESTRESULT.PG_CODE) "
            sSql = sSql & "          TESTGROUPNAME,TESTRESULT.LT_CODE  "
            ' Listing MICRODETL and ANTIBIOTICS here makes each antibiotic-taken detail row
            ' multiply the record's row. A record with three such antibiotics yields three rows
            ' that differ only in DOZE, DURATION and ANC_DESC.
            sSql = sSql & "  FROM ANTIBIOTICS, "
            sSql = sSql & "       MICROMAST, "
            sSql = sSql & "       BILLMAST, "
            sSql = sSql & "       TESTRESULT, "
            sSql = sSql & "       DOCTOR, "
            sSql = sSql & "       SPECIALITY, "
            sSql = sSql & "       DEPARTMENT, "
            sSql = sSql & "       SPECIMEN, "
            sSql = sSql & "       PRODESCRIPTION, "
            sSql = sSql & "       MICRODETL "
            sSql = sSql & " WHERE     (MICROMAST.BMC_SLNO = BILLMAST.BMC_SLNO) "
            sSql = sSql & "       AND TESTRESULT.BMC_SLNO = MICROMAST.BMC_SLNO "
            sSql = sSql & "       AND TESTRESULT.BMC_CNT = MICROMAST.BMC_CNT "
            sSql = sSql & "       AND TESTRESULT.TSC_PDCODESUB = MICROMAST.PD_CODE "
            sSql = sSql & "       AND BILLMAST.DO_CODE = DOCTOR.DO_CODE "
            sSql = sSql & "       AND SPECIALITY.SP_CODE = DOCTOR.SP_CODE "
            sSql = sSql & "       AND DEPARTMENT.DP_CODE = SPECIALITY.DP_CODE "
            sSql = sSql & "       AND SPECIMEN.SM_CODE = MICROMAST.SM_CODE "
            sSql = sSql & "       AND PRODESCRIPTION.PD_CODE = MICROMAST.PD_CODE "
            sSql = sSql & "       AND MICRODETL.AN_CODE = ANTIBIOTICS.AN_CODE "
            sSql = sSql & "       AND MICRODETL.MRC_SLNO = MICROMAST.MRC_SLNO "
            sSql = sSql & "       AND MICRODETL.MRC_ANTITAKEN = 'Y' "
            ' OleDb binds parameters by position, not by name. Each AddWithValue must therefore
            ' run in exactly the order its ? appears in the text, which is why parameters are
            ' added while the string is being built.
            sSql = sSql & "       AND TESTRESULT.BMC_SLNO = ? "
            oDbCommand.Parameters.AddWithValue("@BmcSlno1", If(bmcslno, ""))
            ' Each list adds one parameter per item. The "1_" and "2_" prefixes keep the names
            ' distinct when the same list is bound again for the second branch.
            sSql = sSql & "       AND TESTRESULT.BMC_CNT IN(" & AddInListParameters(oDbCommand, "BmcCnt1_", bmccnt) & ") "
            sSql = sSql & "       AND TESTRESULT.PD_CODE IN(" & AddInListParameters(oDbCommand, "MastPdCode1_", mastpdcode) & ") "
            sSql = sSql & "       AND TESTRESULT.TSC_PDCODESUB IN (" & AddInListParameters(oDbCommand, "PdCode1_", pdcode) & ") "
            ' Second branch: records with no antibiotic taken. Its column list must match the
            ' first branch in count and order for UNION ALL.
            sSql = sSql & "UNION ALL "
            sSql = sSql & "SELECT BILLMAST.PTC_NAME, "
            sSql = sSql & "       BILLMAST.PT_NO, "
            sSql = sSql & "       DOC_NAME, "
            sSql = sSql & "       DECODE ( "
            sSql = sSql & "          NVL (PTN_YEARAGE, 0), "
            sSql = sSql & "          0, DECODE (NVL (PTN_MONTHAGE, '0'), "
            sSql = sSql & "                     PTN_DAYAGE || 'D', PTN_MONTHAGE || 'M'), "
            sSql = sSql & "          TO_CHAR (PTN_YEARAGE) || 'Y') "
            sSql = sSql & "          PTN_YEARAGE, "
            sSql = sSql & "       PTC_SEX, "
            sSql = sSql & "       TESTRESULT.SMC_SLNO, "
            sSql = sSql & "       CLINICAL_DETL, "
            sSql = sSql & "       SPECIMEN.SMC_DESC, "
            sSql = sSql & "       DEPARTMENT.DPC_DESC, "
            sSql = sSql & "       MRD_RECEIPT, "
            sSql = sSql & "       MRC_SITE, "
            sSql = sSql & "       PDC_DESC, "
            sSql = sSql & "       MRC_REPORT, "
            sSql = sSql & "       MRC_OPINION, "
            sSql = sSql & "       MRC_LABNO, "
            sSql = sSql & "       MRD_COLLDATE, "
            sSql = sSql & "       MRD_RECEIPT TIMEDATE, "
            sSql = sSql & "       DECODE ( "
            sSql = sSql & "          NVL (BILLMAST.IP_NO, '0'), "
            sSql = sSql & "          '0', '', "
            sSql = sSql & "          (SELECT NURSTATION.NSC_DESC "
            sSql = sSql & "             FROM IPADMISS, BED, NURSTATION "
            sSql = sSql & "            WHERE     IPADMISS.BD_CODE = BED.BD_CODE "
            sSql = sSql & "                  AND BED.NS_CODE = NURSTATION.NS_CODE "
            sSql = sSql & "                  AND IPADMISS.IP_NO = BILLMAST.IP_NO)) "
            sSql = sSql & "          NS, "
            sSql = sSql & "       MRC_PRELIMINARY, "
            sSql = sSql & "       MRC_DIAGNOSIS, "
            sSql = sSql & "       PRELIMINARY_DATE, "
            ' Empty literals fill the antibiotic columns so the positions line up with the first
            ' branch.
            sSql = sSql & "       '' DOZE, "
            sSql = sSql & "       '' DURATION, "
            sSql = sSql & "       '' ANC_DESC, "
            sSql = sSql & "       BILLMAST.BMC_MLC, "
            sSql = sSql & "       BILLMAST.BMC_PTCODE, "
            sSql = sSql & "       NVL (TESTRESULT.TSC_CHECKED, 'N') TSC_CHECKED, "
            sSql = sSql & "       NVL (TESTRESULT.TSC_RESULTHIDE, 'N') TSC_RESULTHIDE, "
            sSql = sSql & "       NVL (TTC_PTTYPE, 'NO') TTC_PTTYPE, NVL(TESTRESULT.TSC_PRINTED,'N') TSC_PRINTED , "
            sSql = sSql & "       (SELECT PROGROUP.PGC_DESC "
            sSql = sSql & "          FROM PROGROUP "
            sSql = sSql & "         WHERE PROGROUP.PG_CODE = TESTRESULT.PG_CODE) "
            sSql = sSql & "          TESTGROUPNAME,TESTRESULT.LT_CODE  "
            sSql = sSql & "  FROM MICROMAST, "
            sSql = sSql & "       BILLMAST, "
            sSql = sSql & "       TESTRESULT, "
            sSql = sSql & "       DOCTOR, "
            sSql = sSql & "       SPECIALITY, "
            sSql = sSql & "       DEPARTMENT, "
            sSql = sSql & "       SPECIMEN, "
            sSql = sSql & "       PRODESCRIPTION "
            sSql = sSql & " WHERE     (MICROMAST.BMC_SLNO = BILLMAST.BMC_SLNO) "
            sSql = sSql & "       AND TESTRESULT.BMC_SLNO = MICROMAST.BMC_SLNO "
            sSql = sSql & "       AND TESTRESULT.BMC_CNT = MICROMAST.BMC_CNT "
            sSql = sSql & "       AND TESTRESULT.TSC_PDCODESUB = MICROMAST.PD_CODE "
            sSql = sSql & "       AND BILLMAST.DO_CODE = DOCTOR.DO_CODE "
            sSql = sSql & "       AND SPECIALITY.SP_CODE = DOCTOR.SP_CODE "
            sSql = sSql & "       AND DEPARTMENT.DP_CODE = SPECIALITY.DP_CODE "
            sSql = sSql & "       AND SPECIMEN.SM_CODE = MICROMAST.SM_CODE "
            sSql = sSql & "       AND PRODESCRIPTION.PD_CODE = MICROMAST.PD_CODE "
            sSql = sSql & "       AND TESTRESULT.BMC_SLNO = ? "
            ' The bill serial and every list are bound a second time because each ? consumes its
            ' own parameter.
            oDbCommand.Parameters.AddWithValue("@BmcSlno2", If(bmcslno, ""))
            sSql = sSql & "       AND TESTRESULT.BMC_CNT IN (" & AddInListParameters(oDbCommand, "BmcCnt2_", bmccnt) & ") "
            sSql = sSql & "       AND TESTRESULT.PD_CODE IN (" & AddInListParameters(oDbCommand, "MastPdCode2_", mastpdcode) & ") "
            sSql = sSql & "       AND TESTRESULT.TSC_PDCODESUB IN(" & AddInListParameters(oDbCommand, "PdCode2_", pdcode) & ") "
            ' Keeps only records with no antibiotic-taken detail. Together with the first branch's
            ' MRC_ANTITAKEN filter, this makes the branches disjoint, so no record appears in
            ' both.
            sSql = sSql & "       AND 0 = "
            sSql = sSql & "              (SELECT COUNT (*) "
            sSql = sSql & "                 FROM MICRODETL "
            sSql = sSql & "                WHERE MRC_SLNO = MICROMAST.MRC_SLNO "
            sSql = sSql & "                      AND MICRODETL.MRC_ANTITAKEN = 'Y') "

            oDbCommand.CommandText = sSql
            ' Load consumes the reader fully before the using block closes it.
            Using oReader = oDbCommand.ExecuteReader()
                oDt.Load(oReader)
            End Using
            oDbConnection.Close()

            Return oDt

        Catch ex As Exception
            ' Building the log message reads HttpContext.Current.Request, so this method expects
            ' to run inside a web request.
            appSettings.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & (System.Reflection.MethodBase.GetCurrentMethod().Name) & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            ' Dispose runs on both the success and failure paths; the explicit Close before it
            ' applies only on success.
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' DtDist must have the columns BmcSlno, BmcCnt, PdCode and PdSubCode. Every row is updated and
    ''' logged inside one transaction, so all of them commit together or none do. Returns True after
    ''' commit and False after rollback.
    ''' </summary>
    Public Function UpdatePrintStatus(ByVal DtDist As DataTable, Optional ByVal PrintStatus As String = "Y")
        Dim oDbCommand As New OleDbCommand
        Dim appSettings As New AppSettings
        Dim oDbConnection As New OleDbConnection
        Dim oDbTransaction As OleDbTransaction
        Dim sSql As String = ""
        Dim oDtobj As DataTable
        Dim sBmcslno As String
        Dim oDt As DataTable

        ' The connection is opened and the transaction begun before the Try. A failure at this
        ' point reaches the caller as an exception rather than as a False result.
        oDbConnection.ConnectionString = appSettings.GetConnectionString()
        oDbConnection.Open()
        oDbCommand.Connection = oDbConnection
        oDbTransaction = oDbConnection.BeginTransaction()
        ' The reused command must carry the transaction, or OleDb refuses to execute it while the
        ' connection has a transaction pending.
        oDbCommand.Transaction = oDbTransaction
        Try
            oDtobj = New DataTable
            For i As Integer = 0 To DtDist.Rows.Count - 1
                ' Only rows with TSC_CHECKED = 'Y' change. An unchecked result keeps its flag, but
                ' an audit row is still written for it below.
                sSql = " UPDATE TESTRESULT "
                sSql = sSql & "   SET TSC_PRINTED = ? "
                sSql = sSql & " WHERE     BMC_SLNO = ? "
                sSql = sSql & "       AND BMC_CNT = ? "
                sSql = sSql & "       AND PD_CODE = ? "
                sSql = sSql & "       AND TSC_PDCODESUB = ?  and TSC_CHECKED = 'Y' "
                oDbCommand.CommandText = sSql
                ' One command object serves every statement in the loop, so parameters are cleared
                ' before each new text.
                oDbCommand.Parameters.Clear()
                oDbCommand.Parameters.AddWithValue("@PrintStatus", If(PrintStatus, ""))
                oDbCommand.Parameters.AddWithValue("@BmcSlno", Convert.ToString(DtDist.Rows(i).Item("BmcSlno")))
                oDbCommand.Parameters.AddWithValue("@BmcCnt", Convert.ToString(DtDist.Rows(i).Item("BmcCnt")))
                oDbCommand.Parameters.AddWithValue("@PdCode", Convert.ToString(DtDist.Rows(i).Item("PdCode")))
                oDbCommand.Parameters.AddWithValue("@PdSubCode", Convert.ToString(DtDist.Rows(i).Item("PdSubCode")))
                oDbCommand.ExecuteNonQuery()

                ' The bill lookup reruns only when the serial differs from the previous row's
                ' serial. Rows in the order A, A, B therefore query BILLMAST twice, with the
                ' second A row reusing the first lookup. Grouping DtDist by serial keeps repeat
                ' queries down.
                If sBmcslno <> DtDist.Rows(i).Item("BmcSlno") Then
                    sSql = "SELECT  PT_NO,BMD_DATE FROM BILLMAST WHERE BMC_SLNO=?"
                    oDbCommand.CommandText = sSql
                    oDbCommand.Parameters.Clear()
                    oDbCommand.Parameters.AddWithValue("@BmcSlno", Convert.ToString(DtDist.Rows(i).Item("BmcSlno")))
                    oDtobj = New DataTable
                    Using oReader = oDbCommand.ExecuteReader()
                        oDtobj.Load(oReader)
                    End Using
                    sBmcslno = DtDist.Rows(i).Item("BmcSlno")
                End If

                ' The description of the sub-procedure code is looked up for every row and feeds
                ' the audit row's before-value.
                sSql = "SELECT  PDC_DESC FROM PRODESCRIPTION WHERE PD_CODE=?"
                oDbCommand.CommandText = sSql
                oDbCommand.Parameters.Clear()
                oDbCommand.Parameters.AddWithValue("@PdSubCode", Convert.ToString(DtDist.Rows(i).Item("PdSubCode")))
                oDt = New DataTable
                Using oReader = oDbCommand.ExecuteReader()
                    oDt.Load(oReader)
                End Using


                ' The INSERT text is assembled piece by piece. Each ? gets its parameter added
                ' right alongside, keeping text order and parameter order the same.
                oDbCommand.Parameters.Clear()
                sSql = "  INSERT INTO APPLOG (APC_MODULE, "
                sSql = sSql & "                    APD_DATE, "
                sSql = sSql & "                    APC_DOCNO, "
                sSql = sSql & "                    APD_DOCDATE, "
                sSql = sSql & "                    APC_TYPE, "
                sSql = sSql & "                    APC_BEFORE, "
                sSql = sSql & "                    APC_ACTION, "
                sSql = sSql & "                    APC_AFTER, "
                sSql = sSql & "                    PT_NO, "
                sSql = sSql & "                    US_CODE, "
                sSql = sSql & "                    APC_REASON, "
                sSql = sSql & "                    APC_MHCODE, "
                sSql = sSql & "                    apc_machine, "
                sSql = sSql & "                    apc_osuser, "
                sSql = sSql & "                    apc_modulefrom) "
                sSql = sSql & "     VALUES ( "
                sSql = sSql & "               'LR', "
                sSql = sSql & "               sysdate, "
                sSql = sSql & "               ?, "
                oDbCommand.Parameters.AddWithValue("@DocNo", Convert.ToString(DtDist.Rows(i).Item("BmcSlno")))

                ' The bill date is written as dd/MM/yyyy text and read back by TO_DATE with the
                ' same mask. When no bill row was found, the document date is NULL.
                If oDtobj.Rows.Count > 0 Then
                    sSql = sSql & "              to_date('" & New ClassDbFunctions().GetDateString(CDate(oDtobj.Rows(0)("BMD_DATE")), "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                Else
                    sSql = sSql & "              NULL, "
                End If

                sSql = sSql & "               'RESULT PRINTING', "

                ' The before-value joins the description and the code; for example, description
                ' "Culture" with code "P12" gives "Culture-P12". With no description row the value
                ' is NULL and no parameter is added.
                If oDt.Rows.Count > 0 Then
                    sSql = sSql & "            ?, "
                    oDbCommand.Parameters.AddWithValue("@Before", CStr(oDt.Rows(0)("PDC_DESC") & "-" & DtDist.Rows(i).Item("PdSubCode")))
                Else
                    sSql = sSql & "              NULL, "
                End If

                sSql = sSql & "               'M', "
                sSql = sSql & "               'PRINTING' , "

                ' A DBNull PT_NO is bound as an empty string. A missing bill row puts an inline
                ' empty literal in the text instead of a placeholder.
                If oDtobj.Rows.Count > 0 Then
                    sSql = sSql & "               ?, "
                    oDbCommand.Parameters.AddWithValue("@PtNo", Convert.ToString(IIf(Not IsDBNull(oDtobj.Rows(0)("PT_NO")), oDtobj.Rows(0)("PT_NO"), "")))
                Else
                    sSql = sSql & "              '', "
                End If

                sSql = sSql & "               ?, "
                ' The user code, branch code and user name come from the ASP.NET session.
                ' Convert.ToString turns a missing session entry into an empty string rather than
                ' Nothing.
                oDbCommand.Parameters.AddWithValue("@UserCode", Convert.ToString(HttpContext.Current.Session("UserCode")))
                sSql = sSql & "               'Result Print update', "
                sSql = sSql & "               ?, "
                oDbCommand.Parameters.AddWithValue("@HoCode", Convert.ToString(HttpContext.Current.Session("HoCode")))
                ' The machine column records the web server's host name from Dns.GetHostName,
                ' written into the text as a literal.
                sSql = sSql & "               '" & Dns.GetHostName() & "', "
                sSql = sSql & "               ?, "
                oDbCommand.Parameters.AddWithValue("@UserName", Convert.ToString(HttpContext.Current.Session("UserName")))
                ' The module-from value is assembled by the database with the || operator.
                sSql = sSql & "               'labresult.web' || 'Ver. 15.')  "
                oDbCommand.CommandText = sSql
                oDbCommand.ExecuteNonQuery()
            Next
            oDbTransaction.Commit()
            oDbConnection.Close()
            Return True
        Catch ex As Exception
            ' Rollback discards the flag updates and audit rows of every row processed so far, not
            ' just the row that failed.
            oDbTransaction.Rollback()
            appSettings.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & (System.Reflection.MethodBase.GetCurrentMethod().Name) & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return False
        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes the same APPLOG audit rows as UpdatePrintStatus but leaves TSC_PRINTED untouched.
    ''' From DtDist it reads only the BmcSlno and PdSubCode columns. Everything runs in one
    ''' transaction; the method returns True on commit and False on rollback.
    ''' </summary>
    Public Function InsertDupPrintLog(ByVal DtDist As DataTable, Optional ByVal PrintStatus As String = "Y")
        Dim oDbCommand As New OleDbCommand
        Dim appSettings As New AppSettings
        Dim oDbConnection As New OleDbConnection
        Dim oDbTransaction As OleDbTransaction
        Dim sSql As String = ""

        ' As in UpdatePrintStatus, opening the connection and beginning the transaction happen
        ' outside the Try, so failures here propagate to the caller.
        oDbConnection.ConnectionString = appSettings.GetConnectionString()
        oDbConnection.Open()
        oDbCommand.Connection = oDbConnection
        oDbTransaction = oDbConnection.BeginTransaction()
        oDbCommand.Transaction = oDbTransaction

        Try
            For i As Integer = 0 To DtDist.Rows.Count - 1

                ' The bill is looked up for every row, with no reuse across rows that share a
                ' serial.
                sSql = "SELECT  PT_NO,BMD_DATE FROM BILLMAST WHERE BMC_SLNO=?"
                oDbCommand.CommandText = sSql
                oDbCommand.Parameters.Clear()
                oDbCommand.Parameters.AddWithValue("@BmcSlno", Convert.ToString(DtDist.Rows(i).Item("BmcSlno")))
                ' A fresh table is created each iteration, so a row never sees a previous row's
                ' bill or description data.
                Dim oDtobj As New DataTable
                Using oReader = oDbCommand.ExecuteReader()
                    oDtobj.Load(oReader)
                End Using


                sSql = "SELECT  PDC_DESC FROM PRODESCRIPTION WHERE PD_CODE=?"
                oDbCommand.CommandText = sSql
                oDbCommand.Parameters.Clear()
                oDbCommand.Parameters.AddWithValue("@PdSubCode", Convert.ToString(DtDist.Rows(i).Item("PdSubCode")))
                Dim oDt As New DataTable
                Using oReader = oDbCommand.ExecuteReader()
                    oDt.Load(oReader)
                End Using


                oDbCommand.Parameters.Clear()
                ' This INSERT matches the one in UpdatePrintStatus column for column; a change to
                ' the audit layout needs to be made in both places.
                sSql = "  INSERT INTO APPLOG (APC_MODULE, "
                sSql = sSql & "                    APD_DATE, "
                sSql = sSql & "                    APC_DOCNO, "
                sSql = sSql & "                    APD_DOCDATE, "
                sSql = sSql & "                    APC_TYPE, "
                sSql = sSql & "                    APC_BEFORE, "
                sSql = sSql & "                    APC_ACTION, "
                sSql = sSql & "                    APC_AFTER, "
                sSql = sSql & "                    PT_NO, "
                sSql = sSql & "                    US_CODE, "
                sSql = sSql & "                    APC_REASON, "
                sSql = sSql & "                    APC_MHCODE, "
                sSql = sSql & "                    apc_machine, "
                sSql = sSql & "                    apc_osuser, "
                sSql = sSql & "                    apc_modulefrom) "
                sSql = sSql & "     VALUES ( "
                sSql = sSql & "               'LR', "
                sSql = sSql & "               sysdate, "
                sSql = sSql & "               ?, "
                oDbCommand.Parameters.AddWithValue("@DocNo", Convert.ToString(DtDist.Rows(i).Item("BmcSlno")))

                ' Same date handling as the print-status log: dd/MM/yyyy text parsed back with
                ' TO_DATE, or NULL when the bill is missing.
                If oDtobj.Rows.Count > 0 Then
                    sSql = sSql & "              to_date('" & New ClassDbFunctions().GetDateString(CDate(oDtobj.Rows(0)("BMD_DATE")), "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                Else
                    sSql = sSql & "              NULL, "
                End If

                sSql = sSql & "               'RESULT PRINTING', "

                If oDt.Rows.Count > 0 Then
                    sSql = sSql & "            ?, "
                    oDbCommand.Parameters.AddWithValue("@Before", CStr(oDt.Rows(0)("PDC_DESC") & "-" & DtDist.Rows(i).Item("PdSubCode")))
                Else
                    sSql = sSql & "              NULL, "
                End If

                sSql = sSql & "               'M', "
                sSql = sSql & "               'PRINTING' , "

                ' Each conditional placeholder adds its parameter only on the branch that emits a
                ' ?, so the parameter count always matches the placeholders.
                If oDtobj.Rows.Count > 0 Then
                    sSql = sSql & "               ?, "
                    oDbCommand.Parameters.AddWithValue("@PtNo", Convert.ToString(IIf(Not IsDBNull(oDtobj.Rows(0)("PT_NO")), oDtobj.Rows(0)("PT_NO"), "")))
                Else
                    sSql = sSql & "              '', "
                End If

                sSql = sSql & "               ?, "
                ' Reads from the ASP.NET session, so this method needs a current request with
                ' session state.
                oDbCommand.Parameters.AddWithValue("@UserCode", Convert.ToString(HttpContext.Current.Session("UserCode")))
                sSql = sSql & "               'Result Print update', "
                sSql = sSql & "               ?, "
                oDbCommand.Parameters.AddWithValue("@HoCode", Convert.ToString(HttpContext.Current.Session("HoCode")))
                sSql = sSql & "               '" & Dns.GetHostName() & "', "
                sSql = sSql & "               ?, "
                oDbCommand.Parameters.AddWithValue("@UserName", Convert.ToString(HttpContext.Current.Session("UserName")))
                sSql = sSql & "               'labresult.web' || 'Ver. 15.')  "
                oDbCommand.CommandText = sSql
                oDbCommand.ExecuteNonQuery()
            Next
            ' Commits only after every row's audit insert has succeeded.
            oDbTransaction.Commit()
            oDbConnection.Close()
            Return True
        Catch ex As Exception
            ' Any failed lookup or insert undoes every audit row already written in this call.
            oDbTransaction.Rollback()
            appSettings.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & (System.Reflection.MethodBase.GetCurrentMethod().Name) & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return False
        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Expands a comma-separated list into "?,?,..." and adds one parameter per item to oDbCommand,
    ''' in the same order as the placeholders. For example, "'01', '02'" yields items 01 and 02 and
    ''' returns "?,?". A null or empty list still produces a single placeholder bound to an empty
    ''' string. Items cannot contain commas, because splitting happens before quotes are removed.
    ''' </summary>
    Private Function AddInListParameters(ByVal oDbCommand As OleDbCommand, ByVal sName As String, ByVal sList As String) As String
        Dim sPlaceholders As String = ""
        Dim aItems() As String = If(sList, "").Split(","c)
        For j As Integer = 0 To aItems.Length - 1
            Dim sItem As String = aItems(j).Trim()
            ' The length check keeps a lone quote character from being stripped into an invalid
            ' substring. Inside a quoted item, doubled quotes collapse to one, so 'O''Neil'
            ' becomes O'Neil.
            If sItem.Length >= 2 AndAlso sItem.StartsWith("'") AndAlso sItem.EndsWith("'") Then
                sItem = sItem.Substring(1, sItem.Length - 2).Replace("''", "'")
            End If
            ' The index suffix gives each parameter a distinct name, but binding still follows the
            ' order in which parameters are added.
            oDbCommand.Parameters.AddWithValue("@" & sName & j.ToString(), sItem)
            sPlaceholders = sPlaceholders & If(j = 0, "?", ",?")
        Next
        Return sPlaceholders
    End Function

End Class
