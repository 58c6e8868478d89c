' Builds and runs one Oracle query, over an OleDb connection, that totals insurance claim
' rejection amounts per doctor speciality for a date range. Five UNION ALL branches pull denial
' rows for inpatient, outpatient, PBILLMAST, BILLMAST and receipt bills, each linked to its bill
' master, remittance, doctor and speciality. Denied activities that show up as fully paid are
' dropped, and ranking keeps only the latest submission per bill and activity. A central-hospital
' flag read first decides whether every branch is also limited to the session's hospital code,
' which adds positional parameters in the same order their placeholders appear.
Imports Cylaza.Sysatro.CAS.SqlDataLayer.EnumCollection
Imports System.Web
Imports System.Web.Mail
Imports Cylaza.Sysatro.CAS.CoreObjects
Imports Cylaza.Sysatro.CAS.CoreUtility

Partial Public Class InsuranceDAL

    ''' <summary>
    ''' Returns one row per speciality with RejectedAmt, Spc_desc and sp_code, sorted by Spc_desc,
    ''' or Nothing if anything throws. SelCriter "REM" filters on remittance submission date and any
    ''' other value filters on the bill date. "BIL" also adds a copay &gt;= 0 condition to all five
    ''' branches, not just the BIL module.
    ''' </summary>
    Public Function GetSpecialityRejection(ByVal fdte As Date, ByVal tdte As Date, Optional ByVal SelCriter As String = "") As DataTable
        ' Provides both the connection string and the SaveTextToFile logging used in the Catch
        ' block.
        Dim objAppset As New AppSettings
        Dim objOraCon As New OleDb.OleDbConnection
        Dim objOraCmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        ' Declared outside the Try so the Catch block can write the partly or fully built SQL to
        ' the log.
        Dim strSQL As String = ""
        Dim ssql As String = ""
        Try
            With objOraCon
                .ConnectionString = objAppset.GetConnectionString
                .Open()
                objOraCmd.Connection = objOraCon
                ' Left untyped (Object) so the late-bound comparison with "Y" below works on
                ' whatever ExecuteScalar returns. If HOSPITAL has no rows the value is Nothing,
                ' which compares unequal to "Y", so no hospital filter is added.
                Dim tmpCheck
                ' NVL turns a null flag into 'N', so only an explicit 'Y' turns on the
                ' per-hospital filters. ExecuteScalar reads only the first column of the first
                ' row.
                Dim strSQL1 As String = "SELECT NVL(HOC_CENTRALHOSPITAL,'N') FROM HOSPITAL"
                objOraCmd.CommandText = strSQL1
                tmpCheck = objOraCmd.ExecuteScalar
                ' The query text is one CTE, rnkdata, that wraps a derived table made of five
                ' UNION ALL branches. The outer SELECT that follows the CTE does the summing, and
                ' the "  )) " appended near the end closes both the derived table and the CTE.
                strSQL = "WITH rnkdata AS  ( "
                strSQL &= " SELECT Spc_desc, "
                strSQL &= "  RejectedAmt "
                strSQL &= ",sp_code "
                strSQL &= "    ,BILLNO "
                strSQL &= ",inssubno,"
                ' Within each bill and activity, the row with the highest inssubno gets rank 1.
                ' Example: activity A on bill B denied under inssubno 1 for 100 and inssubno 2 for
                ' 40 gives ranks 2 and 1, so only 40 is counted. Rows that tie on the top inssubno
                ' all get rank 1 and are all counted. ACTIVITYID in the ORDER BY is constant
                ' inside each partition and has no effect.
                strSQL &= "rank() over (partition BY BILLNO,ACTIVITYID order by ACTIVITYID,inssubno DESC ) rnk "
                strSQL &= "FROM "
                strSQL &= "  (SELECT  "
                ' A null NETAMOUNT becomes 0. Such a row still passes the final "rejectedamt=0"
                ' test whatever its rank, but adds nothing to the sum.
                strSQL &= "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                ' Initcap normalises the description's case so that GROUP BY merges spellings that
                ' differ only in case, as long as sp_code also matches.
                strSQL &= "    Initcap(Speciality.Spc_desc) Spc_desc,Speciality.sp_code "
                strSQL &= "    ,ECLAIMDENIAL.BILLNO BILLNO "
                strSQL &= ",inssubno,eclaimdenial.ACTIVITYID "
                strSQL &= "  FROM "
                strSQL &= "    DisBILLMAST, "
                strSQL &= "    eclaimremitance, "
                strSQL &= "    eclaimdenial, "
                strSQL &= "    IPADMISS,Speciality,Doctor "
                ' The claim bill number is built as the first four characters of the serial number
                ' followed by the bill number. For example, DMC_SLNO 'X1Y2Z' and DM_NO '88' give
                ' 'X1Y288'. Every branch and subquery uses the same rule with its own master
                ' table's columns.
                strSQL &= "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                strSQL &= "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                ' Only the inpatient branch joins IPADMISS, so an inpatient bill with no matching
                ' admission row is left out.
                strSQL &= "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                strSQL &= "  AND ECLAIMDENIAL.MODULE                    = 'IPC' "
                ' The string has no leading space and relies on the trailing space of the previous
                ' piece. Keep that space if the lines are reordered.
                If SelCriter = "BIL" Then
                    strSQL &= "AND eclaimdenial.copay          >=0"
                End If
                strSQL &= "  AND DisBILLMAST.DO_CODE                    = Doctor.DO_CODE "
                strSQL &= "  AND Doctor.SP_CODE                         = Speciality.SP_CODE "
                ' Drops activity IDs that a later submission (higher inssubno) on the same
                ' bill reports as fully paid. If this subquery ever yields a NULL ACTIVITYID,
                ' NOT IN removes every row of that bill in this branch.
                strSQL &= "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                strSQL &= "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                strSQL &= "FROM eclaimfullypaid, "
                strSQL &= "  ECLAIMDENIAL, "
                strSQL &= "  DisBILLMAST, "
                strSQL &= "  eclaimremitance "
                strSQL &= "WHERE eclaimfullypaid.MODULE = 'IPC' "
                strSQL &= "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                strSQL &= "AND eclaimfullypaid.BILLNO   =SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) "
                strSQL &= "  || DisBILLMAST.DM_NO "
                strSQL &= " AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                ' The unqualified eclaimdenial here resolves to the ECLAIMDENIAL named in this
                ' subquery's own FROM. That table is tied to eclaimfullypaid only by bill number,
                ' and the same holds in the other four branches.
                strSQL &= " AND eclaimfullypaid.inssubno > eclaimdenial.inssubno "
                ' The same date filter used by the outer branch, limiting which fully-paid rows
                ' can exclude a denial. With fdte 5 March and tdte 7 March the range runs from
                ' 05/03 at 00:00:00 to 07/03 at 23:59:59, so both end days are included whole.
                If SelCriter = "REM" Then
                    strSQL &= "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    strSQL &= "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
                ' OleDb binds "?" placeholders by position, not by name. Each AddWithValue must
                ' therefore run in the same order its placeholder is appended to the text. With
                ' the flag set, each branch adds two, ten in all.
                If tmpCheck = "Y" Then
                    strSQL &= " AND DisBILLMAST.MH_CODE  = ?"
                    ' HttpContext.Current.Session returns Nothing for a missing "HoCode" key.
                    ' ToString would then throw, and the Catch block would return Nothing.
                    objOraCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                End If
                ' Closes the NOT IN subquery. The hospital and date conditions that follow apply
                ' to the branch's own denial rows.
                strSQL &= ") "
                If tmpCheck = "Y" Then
                    strSQL &= " AND DisBILLMAST.MH_CODE  = ?"
                    objOraCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                End If
                ' Outer copy of the date filter. Without it the branch would return denials from
                ' every date.
                If SelCriter = "REM" Then
                    strSQL &= "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    strSQL &= "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
                ' UNION ALL keeps duplicate rows, and the SUM depends on that. UNION would
                ' collapse identical amount, speciality, bill, submission and activity rows from
                ' different branches.
                strSQL &= "  UNION ALL "
                strSQL &= "  SELECT  "
                strSQL &= "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                strSQL &= "    Initcap(Speciality.Spc_desc) Spc_desc,Speciality.sp_code "
                strSQL &= "    ,ECLAIMDENIAL.BILLNO BILLNO "
                strSQL &= ",inssubno,eclaimdenial.ACTIVITYID "
                strSQL &= "  FROM "
                ' Outpatient branch: the same shape as the inpatient one, keyed on OPC_SLNO and
                ' OP_NO, filtered on OPD_DATE, with MODULE 'OPC' and no admission join.
                strSQL &= "    OPBILLMAST, "
                strSQL &= "    eclaimremitance, "
                strSQL &= "    eclaimdenial, "
                strSQL &= "    Speciality,Doctor "
                strSQL &= "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                strSQL &= "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                strSQL &= "  AND ECLAIMDENIAL.MODULE                    = 'OPC' "
                If SelCriter = "BIL" Then
                    strSQL &= "AND eclaimdenial.copay          >=0"
                End If
                strSQL &= "  AND OPBILLMAST.DO_CODE                    = Doctor.DO_CODE "
                strSQL &= "  AND Doctor.SP_CODE                         = Speciality.SP_CODE "
                strSQL &= "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                strSQL &= "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                strSQL &= "FROM eclaimfullypaid, "
                strSQL &= "  ECLAIMDENIAL, "
                strSQL &= "  OPBILLMAST, "
                strSQL &= "  eclaimremitance "
                strSQL &= "WHERE eclaimfullypaid.MODULE = 'OPC' "
                strSQL &= "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                strSQL &= "AND eclaimfullypaid.BILLNO   =SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) "
                strSQL &= "  || OPBILLMAST.OP_NO "
                strSQL &= " AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                strSQL &= " AND eclaimfullypaid.inssubno > eclaimdenial.inssubno "
                If SelCriter = "REM" Then
                    strSQL &= "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    strSQL &= "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
                ' Third placeholder in the text when the flag is set. It must stay in this
                ' position relative to the AddWithValue calls before and after it.
                If tmpCheck = "Y" Then
                    strSQL &= " AND OPBILLMAST.MH_CODE  = ?"
                    objOraCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                End If
                strSQL &= ") "
                If tmpCheck = "Y" Then
                    strSQL &= " AND OPBILLMAST.MH_CODE  = ?"
                    objOraCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                End If
                If SelCriter = "REM" Then
                    strSQL &= "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    strSQL &= "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
                strSQL &= "  UNION ALL "
                strSQL &= "  SELECT  "
                strSQL &= "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                strSQL &= "    Initcap(Speciality.Spc_desc) Spc_desc,Speciality.sp_code "
                strSQL &= "    ,ECLAIMDENIAL.BILLNO BILLNO "
                strSQL &= ",inssubno,eclaimdenial.ACTIVITYID "
                strSQL &= "  FROM "
                ' PBILLMAST branch for MODULE 'PBL', keyed on BMC_SLNO and BM_NO and dated by
                ' BMD_DATE.
                strSQL &= "    PBILLMAST, "
                strSQL &= "    eclaimremitance, "
                strSQL &= "    eclaimdenial, "
                strSQL &= "    Speciality,Doctor "
                strSQL &= "  WHERE ECLAIMDENIAL.BILLNO=SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO "
                strSQL &= "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                strSQL &= "  AND ECLAIMDENIAL.MODULE                    = 'PBL' "
                If SelCriter = "BIL" Then
                    strSQL &= "AND eclaimdenial.copay          >=0"
                End If
                strSQL &= "  AND PBILLMAST.DO_CODE                    = Doctor.DO_CODE "
                strSQL &= "  AND Doctor.SP_CODE                         = Speciality.SP_CODE "
                strSQL &= "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                strSQL &= "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                strSQL &= "FROM eclaimfullypaid, "
                strSQL &= "  ECLAIMDENIAL, "
                strSQL &= "  PBILLMAST, "
                strSQL &= "  eclaimremitance "
                strSQL &= "WHERE eclaimfullypaid.MODULE = 'PBL' "
                strSQL &= "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                strSQL &= "AND eclaimfullypaid.BILLNO   =SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) "
                strSQL &= "  || PBILLMAST.BM_NO "
                strSQL &= " AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                strSQL &= " AND eclaimfullypaid.inssubno > eclaimdenial.inssubno "
                If SelCriter = "REM" Then
                    strSQL &= "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    strSQL &= "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
                If tmpCheck = "Y" Then
                    strSQL &= " AND PBILLMAST.MH_CODE  = ?"
                    objOraCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                End If
                strSQL &= ") "
                If tmpCheck = "Y" Then
                    strSQL &= " AND PBILLMAST.MH_CODE  = ?"
                    objOraCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                End If
                If SelCriter = "REM" Then
                    strSQL &= "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    strSQL &= "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
                strSQL &= "  UNION ALL "
                strSQL &= "  SELECT  "
                strSQL &= "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                strSQL &= "    Initcap(Speciality.Spc_desc) Spc_desc,Speciality.sp_code "
                strSQL &= "    ,ECLAIMDENIAL.BILLNO BILLNO "
                strSQL &= ",inssubno,eclaimdenial.ACTIVITYID "
                strSQL &= "  FROM "
                ' BILLMAST branch for MODULE 'BIL'. It uses the same column names as the PBILLMAST
                ' branch, so edits to either must keep the table prefix right.
                strSQL &= "    BILLMAST, "
                strSQL &= "    eclaimremitance, "
                strSQL &= "    eclaimdenial, "
                strSQL &= "    Speciality,Doctor "
                strSQL &= "  WHERE ECLAIMDENIAL.BILLNO=SUBSTR (BILLMAST.BMC_SLNO, 1, 4) || BILLMAST.BM_NO "
                strSQL &= "  AND eclaimdenial.rem_no                = eclaimremitance.rem_no "
                strSQL &= "  AND ECLAIMDENIAL.MODULE                = 'BIL' "
                If SelCriter = "BIL" Then
                    strSQL &= "AND eclaimdenial.copay          >=0"
                End If
                strSQL &= "  AND BILLMAST.DO_CODE                    = Doctor.DO_CODE "
                strSQL &= "  AND Doctor.SP_CODE                         = Speciality.SP_CODE "
                strSQL &= "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                strSQL &= "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                strSQL &= "FROM eclaimfullypaid, "
                strSQL &= "  ECLAIMDENIAL, "
                strSQL &= "  BILLMAST, "
                strSQL &= "  eclaimremitance "
                strSQL &= "WHERE eclaimfullypaid.MODULE = 'BIL' "
                strSQL &= "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                strSQL &= "AND eclaimfullypaid.BILLNO   =SUBSTR (BILLMAST.BMC_SLNO, 1, 4) "
                strSQL &= "  || BILLMAST.BM_NO "
                strSQL &= " AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                strSQL &= " AND eclaimfullypaid.inssubno > eclaimdenial.inssubno "
                If SelCriter = "REM" Then
                    strSQL &= "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    strSQL &= "  AND BILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "  AND BILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
                If tmpCheck = "Y" Then
                    strSQL &= " AND BILLMAST.MH_CODE  = ?"
                    objOraCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                End If
                strSQL &= ") "
                If tmpCheck = "Y" Then
                    strSQL &= " AND BILLMAST.MH_CODE  = ?"
                    objOraCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                End If
                If SelCriter = "REM" Then
                    strSQL &= "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    strSQL &= "  AND BILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "  AND BILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
                strSQL &= "  UNION ALL "
                strSQL &= "  SELECT  "
                strSQL &= "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                strSQL &= "    Initcap(Speciality.Spc_desc) Spc_desc,Speciality.sp_code "
                strSQL &= "    ,ECLAIMDENIAL.BILLNO BILLNO "
                strSQL &= ",inssubno,eclaimdenial.ACTIVITYID "
                strSQL &= "  FROM "
                ' Receipt branch for MODULE 'OPR', keyed on RPC_SLNO and RP_NO and dated by
                ' RPD_DATE.
                strSQL &= "    ReceiptMAST, "
                strSQL &= "    eclaimremitance, "
                strSQL &= "    eclaimdenial, "
                strSQL &= "    Speciality,Doctor "
                ' No trailing space here, but the next piece begins with spaces, so the SQL stays
                ' valid.
                strSQL &= "  WHERE ECLAIMDENIAL.BILLNO=SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) || ReceiptMAST.RP_NO"
                strSQL &= "  AND eclaimdenial.rem_no                = eclaimremitance.rem_no "
                strSQL &= "  AND ECLAIMDENIAL.MODULE                = 'OPR' "
                If SelCriter = "BIL" Then
                    strSQL &= "AND eclaimdenial.copay          >=0"
                End If
                strSQL &= "  AND ReceiptMAST.DO_CODE                    = Doctor.DO_CODE "
                strSQL &= "  AND Doctor.SP_CODE                         = Speciality.SP_CODE "
                strSQL &= "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                strSQL &= "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                strSQL &= "FROM eclaimfullypaid, "
                strSQL &= "  ECLAIMDENIAL, "
                strSQL &= "  ReceiptMAST, "
                strSQL &= "  eclaimremitance "
                strSQL &= "WHERE eclaimfullypaid.MODULE = 'OPR' "
                strSQL &= "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                strSQL &= "AND eclaimfullypaid.BILLNO   =SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) "
                strSQL &= "  || ReceiptMAST.RP_NO "
                strSQL &= " AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                strSQL &= " AND eclaimfullypaid.inssubno > eclaimdenial.inssubno "
                If SelCriter = "REM" Then
                    strSQL &= "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    strSQL &= "  AND ReceiptMAST.RPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "  AND ReceiptMAST.RPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
                If tmpCheck = "Y" Then
                    strSQL &= " AND ReceiptMAST.MH_CODE  = ?"
                    objOraCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                End If
                strSQL &= ") "
                If tmpCheck = "Y" Then
                    strSQL &= " AND ReceiptMAST.MH_CODE  = ?"
                    objOraCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                End If
                If SelCriter = "REM" Then
                    strSQL &= "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    strSQL &= "  AND ReceiptMAST.RPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL &= "  AND ReceiptMAST.RPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
                ' The first parenthesis closes the derived table opened by "(SELECT" in the CTE,
                ' and the second closes "WITH rnkdata AS (".
                strSQL &= "  )) "
                ' Groups on both description and code, so two codes sharing a description give two
                ' rows with the same Spc_desc.
                strSQL &= "select SUM(RejectedAmt) RejectedAmt,Spc_desc,sp_code "
                strSQL &= "FROM rnkdata "
                ' Drops rows whose speciality description is null.
                strSQL &= " WHERE Spc_desc IS NOT NULL "
                ' Keeps only the latest submission per bill and activity, plus zero-amount rows at
                ' any rank. Zero rows don't change the totals. Continuing the earlier example, the
                ' total for the speciality gets 40, not 140.
                strSQL &= "  and (rnk=1 or rejectedamt=0 ) "
                strSQL &= " GROUP BY Spc_desc,sp_code "
                strSQL &= " ORDER BY Spc_desc"
                objOraCmd.CommandText = strSQL
                ' DataTable.Load takes its columns from the reader: RejectedAmt, Spc_desc and
                ' sp_code. The Using block closes the reader before the connection is closed.
                Using dr As OleDb.OleDbDataReader = objOraCmd.ExecuteReader
                    dt.Load(dr)
                End Using
                ' Closed here on the success path. The Finally block's Dispose also releases the
                ' connection when an exception skips this line.
                objOraCon.Close()
                Return dt
            End With
        Catch ex As Exception
            ' Logs the class name, the method name, the exception message and the current
            ' request's URL, so a web request context must be present here too.
            objAppset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Logs the SQL text as far as it was built, which shows which branch failed or what
            ' was sent to the database.
            objAppset.SaveTextToFile(strSQL, Nothing, "", "")
            ' Callers get Nothing rather than an empty table on failure, so they must check for it
            ' before using the result.
            Return Nothing
        Finally
            ' Runs after either Return, so the command and connection are always disposed whether
            ' the query succeeded or failed.
            objOraCmd.Dispose()
            objOraCon.Dispose()
        End Try
    End Function

End Class
