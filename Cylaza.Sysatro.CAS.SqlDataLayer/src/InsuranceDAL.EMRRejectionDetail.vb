' Totals rejected claim amounts per denial code over a date range, taken from eclaimdenial rows
' tied to five bill tables: DisBILLMAST, OPBILLMAST, PBILLMAST, BILLMAST and ReceiptMAST. One
' method first reads a hospital flag, then builds the Oracle SQL text piece by piece. Each time it
' writes a positional OleDb placeholder it adds the matching parameter, so text and parameter
' order stay in step. Every table feeds one UNION ALL branch of the same shape, a rank over bill
' and activity keeps the highest-inssubno denial, and the rows are summed by code. Any failure is
' logged, and the caller gets Nothing.
#Region "Imports"

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports Cylaza.Sysatro.CAS.Core.Insurance
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.XMedical.Utils
Imports Cylaza.Sysatro.CAS.Core.XMedical.SessionContainer
Imports System.Data.OleDb
Imports System.Web


#End Region


Partial Public Class InsuranceDAL

#Region "Functions"



#End Region
#Region "functions"

    ''' <summary>
    ''' Returns one row per upper-cased four-character denial code, with the summed NETAMOUNT in
    ''' RejectedAmt, sorted by code. fdte and tdte bound the range from 00:00:00 on fdte to 23:59:59
    ''' on tdte. Docode, when not empty, filters every branch on DO_CODE. SelCriter "REM" filters on
    ''' the remittance SUBMISSIONDATE; any other value filters on each bill table's own date column.
    ''' "BIL" also adds the copay&gt;=0 test. The caller must handle a Nothing result, which is
    ''' returned on any exception.
    ''' </summary>
    Public Function GetEMRRejctiondetail(ByVal fdte As Date, ByVal tdte As Date, Optional ByVal Docode As String = "", Optional ByVal SelCriter As String = "") As DataTable

        ' Supplies the connection string and the SaveTextToFile logger used in the Catch block.
        Dim MyDatabase As New AppSettings
        Dim sSql As String
        Dim oConnection As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim rejectiondetail As New DataTable


        Dim sSqlBuilder As String = ""
        Dim accpcode As String = ""
        Try

            oConnection.ConnectionString = MyDatabase.GetConnectionString()
            oConnection.Open()

            oCmd.Connection = oConnection


            Dim hocode As Object


            ' The first column of the first HOSPITAL row decides whether MH_CODE filters are
            ' added; NVL turns a NULL flag into 'N', so only a stored 'Y' enables them.
            sSql = "SELECT NVL(HOC_CENTRALHOSPITAL,'N') FROM HOSPITAL"

            oCmd.CommandText = sSql
            ' ExecuteScalar runs on the same command object that later carries the main query,
            ' before any parameters are added to it.
            hocode = oCmd.ExecuteScalar

            ' Structure: WITH rnkdata AS (SELECT ... rank ... FROM (branch UNION ALL branch ...)),
            ' followed by the final aggregate at the end of the text; the two closing brackets are
            ' appended after the last branch.
            sSqlBuilder = "WITH rnkdata AS  ( "
            sSqlBuilder += " SELECT Upper(denialcode) denialcode, "
            sSqlBuilder += "  RejectedAmt, "
            sSqlBuilder += "inssubno,"
            sSqlBuilder += "BILLNO, "
            ' ACTIVITYID is fixed inside each partition, so the ordering is effectively inssubno
            ' descending. Example: bill B, activity A with denial rows at inssubno 1 and 2 gives
            ' rnk 1 to inssubno 2 and rnk 2 to inssubno 1; equal inssubno values share rank 1.
            sSqlBuilder += " rank() over (partition BY BILLNO,ACTIVITYID order by ACTIVITYID,inssubno DESC ) rnk "
            sSqlBuilder += "FROM "
            ' The derived table has no alias and unions five branches; each branch must list
            ' RejectedAmt, denialcode, Slno, BILLNO, inssubno, ACTIVITYID in this order, because
            ' UNION ALL matches columns by position.
            sSqlBuilder += "  (SELECT  "
            ' A NULL net amount counts as 0, which also lets such rows pass the rejectedamt=0 test
            ' in the final filter.
            sSqlBuilder += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
            ' Only the first four characters of the code are kept, so longer codes that share a
            ' prefix are summed together; the outer Upper also merges codes that differ only in
            ' case.
            sSqlBuilder += "    SUBSTR (eclaimdenial.Denialcode, 1, 4) denialcode "
            sSqlBuilder += "    ,DisBILLMAST.DMC_SLNO Slno "
            sSqlBuilder += "    ,ECLAIMDENIAL.BILLNO BILLNO "
            sSqlBuilder += ",eclaimdenial.inssubno,eclaimdenial.ACTIVITYID "
            sSqlBuilder += "  FROM  "
            sSqlBuilder += "    DisBILLMAST, "
            sSqlBuilder += "    eclaimremitance, "
            sSqlBuilder += "    eclaimdenial, "
            sSqlBuilder += "    IPADMISS "
            ' The claim bill number is the first four characters of the serial number followed by
            ' the bill number; for example, DMC_SLNO "ABCD01" with DM_NO "55" matches BILLNO
            ' "ABCD55".
            sSqlBuilder += " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
            sSqlBuilder += "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
            ' Only this branch joins IPADMISS, so a DisBILLMAST bill with no IPADMISS row under
            ' the same DMC_SLNO contributes nothing.
            sSqlBuilder += "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
            sSqlBuilder += "  AND ECLAIMDENIAL.MODULE                    = 'IPC' "
            ' The copay test is added to the outer part of every branch, not inside the NOT IN
            ' subqueries.
            If SelCriter = "BIL" Then
                sSqlBuilder += "and eclaimdenial.copay>=0 "
            End If
            ' An activity is dropped when eclaimfullypaid holds it for the same bill under a
            ' higher inssubno than a denial row of that bill. The ECD inside this subquery is
            ' its own table reference, and ECLAIMDENIAL there is the outer row. If the subquery
            ' returns a NULL ACTIVITYID, NOT IN matches nothing and that bill's rows drop out of
            ' this branch.
            sSqlBuilder += "AND ECLAIMDENIAL.ACTIVITYID NOT IN "
            sSqlBuilder += "(SELECT eclaimfullypaid.ACTIVITYID ACTIVITYID "
            sSqlBuilder += "FROM eclaimfullypaid, "
            sSqlBuilder += "  ECLAIMDENIAL ECD, "
            sSqlBuilder += "  DisBILLMAST, "
            sSqlBuilder += "  eclaimremitance "
            sSqlBuilder += "WHERE eclaimfullypaid.MODULE = 'IPC' "
            sSqlBuilder += "AND ECD.BILLNO      = eclaimfullypaid.billno "
            sSqlBuilder += "AND eclaimfullypaid.billno = ECLAIMDENIAL.BILLNO "
            sSqlBuilder += "AND eclaimfullypaid.BILLNO   =SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) "
            sSqlBuilder += "  || DisBILLMAST.DM_NO "
            sSqlBuilder += " AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
            sSqlBuilder += " AND eclaimfullypaid.inssubno > ECD.inssubno "

            ' Still inside the NOT IN subquery, so these date bounds restrict the subquery's own
            ' DisBILLMAST and eclaimremitance rows, not the outer denial row.
            If SelCriter = "REM" Then
                sSqlBuilder += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBuilder += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                sSqlBuilder += "  AND DisBILLMAST.DMD_DATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBuilder += "  AND DisBILLMAST.DMD_DATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' hocode is an Object compared late-bound with the string "Y"; every MH_CODE
            ' placeholder below depends on this same test.
            If hocode = "Y" Then
                sSqlBuilder += " AND DisBILLMAST.MH_CODE  = ?"
                ' OleDb binds "?" placeholders by position, not by name, so each AddWithValue must
                ' run in the order its placeholder appears in the text; moving a fragment without
                ' moving its parameter shifts every later value.
                oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            ' Closes the NOT IN subquery; the conditions that follow filter the outer branch row.
            sSqlBuilder += ") "

            ' The same MH_CODE value is bound twice per branch, once inside the subquery and once
            ' here, so a branch with the flag set holds two of the placeholders.
            If hocode = "Y" Then
                sSqlBuilder += " AND DisBILLMAST.MH_CODE  = ?"
                oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If

            ' The doctor filter is applied only to the outer row, so the exclusion subquery still
            ' considers fully-paid activities of every DO_CODE.
            If Docode <> "" Then
                sSqlBuilder += "  AND DisBILLMAST.DO_CODE                    = ? "
                oCmd.Parameters.AddWithValue("?", Docode)

            End If
            ' This outer date range is what limits the reported denials; the identical range above
            ' only limits which fully-paid rows can exclude them.
            If SelCriter = "REM" Then
                sSqlBuilder += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBuilder += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                sSqlBuilder += "  AND DisBILLMAST.DMD_DATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBuilder += "  AND DisBILLMAST.DMD_DATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' Same shape as the branch above, over OPBILLMAST and module 'OPC', without the
            ' IPADMISS join.
            sSqlBuilder += "  UNION ALL "
            sSqlBuilder += "  SELECT  "
            sSqlBuilder += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
            sSqlBuilder += "    SUBSTR (eclaimdenial.Denialcode, 1, 4) denialcode "
            sSqlBuilder += "    ,OPBILLMAST.OPC_SLNO Slno "
            sSqlBuilder += "    ,ECLAIMDENIAL.BILLNO BILLNO "
            sSqlBuilder += ",eclaimdenial.inssubno,eclaimdenial.ACTIVITYID "
            sSqlBuilder += "  FROM  "
            sSqlBuilder += "    OPBILLMAST, "
            sSqlBuilder += "    eclaimremitance, "
            sSqlBuilder += "    eclaimdenial "
            ' Same key rule as above: the first four characters of OPC_SLNO followed by OP_NO.
            sSqlBuilder += " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
            sSqlBuilder += "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
            sSqlBuilder += "  AND ECLAIMDENIAL.MODULE                    = 'OPC' "
            If SelCriter = "BIL" Then
                sSqlBuilder += "and eclaimdenial.copay>=0 "
            End If
            ' The same exclusion as in the first branch, with this branch's module and bill table.
            sSqlBuilder += "AND ECLAIMDENIAL.ACTIVITYID NOT IN "
            sSqlBuilder += "(SELECT eclaimfullypaid.ACTIVITYID ACTIVITYID "
            sSqlBuilder += "FROM eclaimfullypaid, "
            sSqlBuilder += "  ECLAIMDENIAL ECD, "
            sSqlBuilder += "  OPBILLMAST, "
            sSqlBuilder += "  eclaimremitance "
            sSqlBuilder += "WHERE eclaimfullypaid.MODULE = 'OPC' "
            sSqlBuilder += "AND ECD.BILLNO      = eclaimfullypaid.billno "
            sSqlBuilder += "AND eclaimfullypaid.billno = ECLAIMDENIAL.BILLNO "
            sSqlBuilder += "AND eclaimfullypaid.BILLNO   =SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) "
            sSqlBuilder += "  || OPBILLMAST.OP_NO "
            sSqlBuilder += " AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
            sSqlBuilder += " AND eclaimfullypaid.inssubno > ECD.inssubno "

            ' Inside the subquery, as in the first branch: these bounds apply to the subquery's
            ' own OPBILLMAST and eclaimremitance.
            If SelCriter = "REM" Then
                sSqlBuilder += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBuilder += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                sSqlBuilder += "  AND OPBILLMAST.OPD_DATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBuilder += "  AND OPBILLMAST.OPD_DATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            If hocode = "Y" Then
                sSqlBuilder += " AND OPBILLMAST.MH_CODE  = ?"
                oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            ' Closes this branch's NOT IN subquery.
            sSqlBuilder += ") "
            If hocode = "Y" Then
                sSqlBuilder += " AND OPBILLMAST.MH_CODE  = ?"
                oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If

            ' Parameter order for this branch is subquery MH_CODE, outer MH_CODE, then DO_CODE,
            ' matching the placeholder order in the text.
            If Docode <> "" Then
                sSqlBuilder += "  AND OPBILLMAST.DO_CODE                    = ? "
                oCmd.Parameters.AddWithValue("?", Docode)

            End If
            If SelCriter = "REM" Then
                sSqlBuilder += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBuilder += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                sSqlBuilder += "  AND OPBILLMAST.OPD_DATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBuilder += "  AND OPBILLMAST.OPD_DATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' Branch for PBILLMAST rows with module 'PBL'.
            sSqlBuilder += "  UNION ALL "
            sSqlBuilder += "  SELECT  "
            sSqlBuilder += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
            sSqlBuilder += "    SUBSTR (eclaimdenial.Denialcode, 1, 4) denialcode "
            sSqlBuilder += "    ,PBILLMAST.BMC_SLNO Slno "
            sSqlBuilder += "    ,ECLAIMDENIAL.BILLNO BILLNO "
            sSqlBuilder += ",eclaimdenial.inssubno,eclaimdenial.ACTIVITYID "
            sSqlBuilder += "  FROM  "
            sSqlBuilder += "    PBILLMAST, "
            sSqlBuilder += "    eclaimremitance, "
            sSqlBuilder += "    eclaimdenial "
            ' This fragment ends without a trailing space, so it relies on the leading spaces of
            ' the next fragment to separate tokens; every fragment needs a space on one side of
            ' each join.
            sSqlBuilder += "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
            sSqlBuilder += "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
            sSqlBuilder += "  AND ECLAIMDENIAL.MODULE                    = 'PBL' "

            If SelCriter = "BIL" Then
                sSqlBuilder += "and eclaimdenial.copay>=0 "
            End If
            ' The same exclusion as in the first branch, over PBILLMAST and module 'PBL'.
            sSqlBuilder += "AND ECLAIMDENIAL.ACTIVITYID NOT IN "
            sSqlBuilder += "(SELECT eclaimfullypaid.ACTIVITYID ACTIVITYID "
            sSqlBuilder += "FROM eclaimfullypaid, "
            sSqlBuilder += "  ECLAIMDENIAL ECD, "
            sSqlBuilder += "  PBILLMAST, "
            sSqlBuilder += "  eclaimremitance "
            sSqlBuilder += "WHERE eclaimfullypaid.MODULE = 'PBL' "
            sSqlBuilder += "AND ECD.BILLNO      = eclaimfullypaid.billno "
            sSqlBuilder += "AND eclaimfullypaid.billno = ECLAIMDENIAL.BILLNO "
            sSqlBuilder += "AND eclaimfullypaid.BILLNO   =SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) "
            sSqlBuilder += "  || PBILLMAST.BM_NO "
            sSqlBuilder += " AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
            sSqlBuilder += " AND eclaimfullypaid.inssubno > ECD.inssubno "

            If SelCriter = "REM" Then
                sSqlBuilder += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBuilder += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                sSqlBuilder += "  AND PBILLMAST.BMD_DATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBuilder += "  AND PBILLMAST.BMD_DATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If hocode = "Y" Then
                sSqlBuilder += " AND PBILLMAST.MH_CODE  = ?"
                oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            ' Closes this branch's NOT IN subquery.
            sSqlBuilder += ") "

            If hocode = "Y" Then
                sSqlBuilder += " AND PBILLMAST.MH_CODE  = ?"
                oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            If Docode <> "" Then
                sSqlBuilder += "  AND PBILLMAST.DO_CODE                      = ? "
                oCmd.Parameters.AddWithValue("?", Docode)
            End If
            If SelCriter = "REM" Then
                sSqlBuilder += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBuilder += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                sSqlBuilder += "  AND PBILLMAST.BMD_DATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBuilder += "  AND PBILLMAST.BMD_DATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' Branch for BILLMAST rows with module 'BIL'.
            sSqlBuilder += "  UNION ALL "
            sSqlBuilder += "  SELECT  "
            sSqlBuilder += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
            sSqlBuilder += "    SUBSTR (eclaimdenial.Denialcode, 1, 4) denialcode "
            sSqlBuilder += "    ,BILLMAST.BMC_SLNO Slno "
            sSqlBuilder += "    ,ECLAIMDENIAL.BILLNO BILLNO "
            sSqlBuilder += ",eclaimdenial.inssubno,eclaimdenial.ACTIVITYID "
            sSqlBuilder += "  FROM  "
            sSqlBuilder += "    BILLMAST, "
            sSqlBuilder += "    eclaimremitance, "
            sSqlBuilder += "    eclaimdenial "
            sSqlBuilder += "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (BILLMAST.BMC_SLNO, 1, 4) || BILLMAST.BM_NO"
            sSqlBuilder += "  AND eclaimdenial.rem_no                = eclaimremitance.rem_no "
            sSqlBuilder += "  AND ECLAIMDENIAL.MODULE                = 'BIL' "
            ' SelCriter "BIL" and the module value 'BIL' are separate tests; the copay filter is
            ' added to all five branches whatever the module.
            If SelCriter = "BIL" Then
                sSqlBuilder += "and eclaimdenial.copay>=0 "
            End If
            ' The same exclusion as in the first branch, over BILLMAST and module 'BIL'.
            sSqlBuilder += "AND ECLAIMDENIAL.ACTIVITYID NOT IN "
            sSqlBuilder += "(SELECT eclaimfullypaid.ACTIVITYID ACTIVITYID "
            sSqlBuilder += "FROM eclaimfullypaid, "
            sSqlBuilder += "  ECLAIMDENIAL ECD, "
            sSqlBuilder += "  BILLMAST, "
            sSqlBuilder += "  eclaimremitance "
            sSqlBuilder += "WHERE eclaimfullypaid.MODULE = 'BIL' "
            sSqlBuilder += "AND ECD.BILLNO      = eclaimfullypaid.billno "
            sSqlBuilder += "AND eclaimfullypaid.billno = ECLAIMDENIAL.BILLNO "
            sSqlBuilder += "AND eclaimfullypaid.BILLNO   =SUBSTR (BILLMAST.BMC_SLNO, 1, 4) "
            sSqlBuilder += "  || BILLMAST.BM_NO "
            sSqlBuilder += " AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
            sSqlBuilder += " AND eclaimfullypaid.inssubno > ECD.inssubno "

            If SelCriter = "REM" Then
                sSqlBuilder += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBuilder += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                sSqlBuilder += "  AND BILLMAST.BMD_DATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBuilder += "  AND BILLMAST.BMD_DATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            If hocode = "Y" Then
                sSqlBuilder += " AND BILLMAST.MH_CODE  = ?"
                oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            ' Closes this branch's NOT IN subquery.
            sSqlBuilder += ") "
            If hocode = "Y" Then
                sSqlBuilder += " AND BILLMAST.MH_CODE  = ?"
                oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            If Docode <> "" Then
                sSqlBuilder += "  AND BILLMAST.DO_CODE                        = ? "
                oCmd.Parameters.AddWithValue("?", Docode)

            End If

            If SelCriter = "REM" Then
                sSqlBuilder += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBuilder += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                sSqlBuilder += "  AND BILLMAST.BMD_DATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBuilder += "  AND BILLMAST.BMD_DATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If


            ' Branch for ReceiptMAST rows with module 'OPR'; its key is the first four characters
            ' of RPC_SLNO followed by RP_NO.
            sSqlBuilder += "  UNION ALL "
            sSqlBuilder += "  SELECT  "
            sSqlBuilder += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
            sSqlBuilder += "    SUBSTR (eclaimdenial.Denialcode, 1, 4) denialcode "
            sSqlBuilder += "    ,ReceiptMAST.RPC_SLNO Slno "
            sSqlBuilder += "    ,ECLAIMDENIAL.BILLNO BILLNO "
            sSqlBuilder += ",eclaimdenial.inssubno,eclaimdenial.ACTIVITYID "
            sSqlBuilder += "  FROM  "
            sSqlBuilder += "    ReceiptMAST, "
            sSqlBuilder += "    eclaimremitance, "
            sSqlBuilder += "    eclaimdenial "
            sSqlBuilder += "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) || ReceiptMAST.RP_NO"
            sSqlBuilder += "  AND eclaimdenial.rem_no                = eclaimremitance.rem_no "
            sSqlBuilder += "  AND ECLAIMDENIAL.MODULE                = 'OPR' "
            If SelCriter = "BIL" Then
                sSqlBuilder += "and eclaimdenial.copay>=0 "
            End If
            ' The same exclusion as in the first branch, over ReceiptMAST and module 'OPR'.
            sSqlBuilder += "AND ECLAIMDENIAL.ACTIVITYID NOT IN "
            sSqlBuilder += "(SELECT eclaimfullypaid.ACTIVITYID ACTIVITYID "
            sSqlBuilder += "FROM eclaimfullypaid, "
            sSqlBuilder += "  ECLAIMDENIAL ECD, "
            sSqlBuilder += "  ReceiptMAST, "
            sSqlBuilder += "  eclaimremitance "
            sSqlBuilder += "WHERE eclaimfullypaid.MODULE = 'OPR' "
            sSqlBuilder += "AND ECD.BILLNO      = eclaimfullypaid.billno "
            sSqlBuilder += "AND eclaimfullypaid.billno = ECLAIMDENIAL.BILLNO "
            sSqlBuilder += "AND eclaimfullypaid.BILLNO   =SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) "
            sSqlBuilder += "  || ReceiptMAST.RP_NO "
            sSqlBuilder += " AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
            sSqlBuilder += " AND eclaimfullypaid.inssubno > ECD.inssubno "

            If SelCriter = "REM" Then
                sSqlBuilder += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBuilder += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                sSqlBuilder += "  AND ReceiptMAST.RPD_DATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBuilder += "  AND ReceiptMAST.RPD_DATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            If hocode = "Y" Then
                sSqlBuilder += " AND ReceiptMAST.MH_CODE  = ?"
                oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            ' Closes the last NOT IN subquery.
            sSqlBuilder += ") "

            If hocode = "Y" Then
                sSqlBuilder += " AND ReceiptMAST.MH_CODE  = ?"
                oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)

            End If

            If Docode <> "" Then
                sSqlBuilder += "  AND ReceiptMAST.DO_CODE                = ? "
                oCmd.Parameters.AddWithValue("?", Docode)

            End If

            If SelCriter = "REM" Then
                sSqlBuilder += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBuilder += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                sSqlBuilder += "  AND ReceiptMAST.RPD_DATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBuilder += "  AND ReceiptMAST.RPD_DATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If


            ' The first bracket closes the unaliased derived table and the second closes the
            ' rnkdata CTE.
            sSqlBuilder += "  )) "
            ' Works on the ranked rows, where denialcode is already upper-cased.
            sSqlBuilder += "select SUM(RejectedAmt) RejectedAmt,denialcode "
            sSqlBuilder += "FROM rnkdata "
            ' Rows whose code is NULL, or whose SUBSTR gives NULL, are left out of the totals.
            sSqlBuilder += " WHERE denialcode IS NOT NULL"
            ' Keeps the highest-inssubno row per bill and activity, plus any zero-amount row.
            ' Example: rows (inssubno 2, 60, Y) and (inssubno 1, 100, X) yield Y=60 only. If the
            ' inssubno-1 row had amount 0, X would still appear with a total of 0.
            sSqlBuilder += "  and (rnk=1 or rejectedamt=0 ) "
            sSqlBuilder += " GROUP BY denialcode"
            sSqlBuilder += " ORDER BY denialcode"
            ' With the flag set and Docode given, the finished text holds fifteen placeholders,
            ' three per branch, in the same order as the parameters added above.
            oCmd.CommandText = sSqlBuilder
            ' Load builds the table's columns from the reader schema, and the Using block closes
            ' the reader before the connection is closed.
            Using dr As OleDbDataReader = oCmd.ExecuteReader()
                rejectiondetail.Load(dr)
            End Using
            ' On success the connection is closed here, and Finally still disposes it.
            oConnection.Close()
            Return rejectiondetail
        Catch ex As Exception
            ' Logs the declaring type, method name, exception message and request RawUrl; this
            ' reads HttpContext.Current, as the HoCode session lookups above also do.
            MyDatabase.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Logs the SQL text built so far, which ends at whatever fragment was last appended
            ' before the failure.
            MyDatabase.SaveTextToFile(sSqlBuilder, Nothing, "", "")
            ' Callers cannot tell an error from success except by this Nothing, since an empty
            ' result still returns an empty DataTable.
            Return Nothing
        Finally
            ' Runs on both paths, so the command and connection are released even when the method
            ' returns Nothing.
            oCmd.Dispose()
            oConnection.Dispose()
        End Try

    End Function

#End Region



End Class
