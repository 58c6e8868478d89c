' Builds one Oracle statement that reports, per month of a date range, the amount denied on claim
' lines, a monthly total and the denied share as a percentage. After IsSqlLiteralList checks the
' clinic and customer lists, the statement is concatenated as a WITH clause: billtotal sums each
' month's total, rnkdata ranks denial and fully paid lines within each bill and activity, and a
' final select sums the rank-1 denials and outer-joins the totals by month name. modules picks the
' bill tables, amounttype the source of the totals, and SelCriter the filtered date column. Every
' failure is logged and returned as Nothing.
#Region " Imports "

Imports System.Data.OleDb
Imports System.Reflection
Imports System.Text.RegularExpressions

#End Region


Partial Public Class InsuranceDAL
    ''' <summary>
    ''' Builds a monthly denial trend. For each month of the range it returns the denied amount of
    ''' the kept claim lines, the month's total, and the denied share as a percentage. amounttype
    ''' picks the total: claimed amounts from the claim tables, or credit-billed amounts from the
    ''' bill tables. SelCriter picks which date places a claim in a month. Returns Nothing on any
    ''' failure.
    ''' </summary>
    Public Function GetFinalRejctionTrenddetail(ByVal fdte As DateTime, ByVal tdte As DateTime, Optional ByVal Docode As String = "", Optional ByVal SelCriter As String = "", Optional ByVal Type As String = "", Optional ByVal modules As String = "", Optional ByVal clinic As String = "", Optional ByVal customer As String = "", Optional ByVal denial As String = "", Optional ByVal amounttype As String = "") As DataTable
        ' mySettings is declared outside the Try so that the connection string lookup and the two
        ' SaveTextToFile calls in the Catch use the same instance. If constructing AppSettings
        ' itself throws, that happens before the Try, so the exception leaves the method instead
        ' of becoming a Nothing result.
        Dim mySettings As New AppSettings
        ' The connection is created without a connection string and is filled in and opened only
        ' after both list checks pass. Because it is declared before the Try, the Finally block
        ' can dispose it on every path, including the one where Open was never reached.
        Dim myConnection As New OleDbConnection
        ' A single command carries the whole statement. Its Connection is assigned right after
        ' Open and its CommandText only after every append has run, so it always executes the
        ' complete text built for one amounttype.
        Dim myCmd As New OleDbCommand
        ' The table is returned only on the success path. An empty table means the statement ran
        ' and found no month rows, while Nothing means something failed, so callers can tell the
        ' two cases apart.
        Dim mydt As New DataTable
        ' qry is built strictly by appending. Its final shape is WITH billtotal, then rnkdata,
        ' then the final select, and each piece relies on the parentheses and commas appended
        ' before it. Because the Catch logs this variable, the log shows how much of the statement
        ' existed when the failure happened.
        Dim qry As String = ""
        Dim DocQry As String = ""

        ' One Try covers validation, connecting, building and reading. A rejected list, a
        ' connection error, unparsable SQL and an Oracle runtime error such as a divide by zero
        ' all end in the same handler and reach the caller as Nothing.
        Try
            ' Docode is pasted between single quotes in every branch, so doubling each quote keeps
            ' it a single string literal. In VB, <> treats Nothing as equal to an empty string, so
            ' a missing code adds no doctor filter anywhere below.
            Docode = Replace(Docode, "'", "''")
            ' Clinic and customer are pasted unquoted inside IN ( ), so each must already be a
            ' comma list of quoted strings or numbers. The exception is thrown inside the Try, so
            ' the caller never receives it: the Catch logs it and the method returns Nothing.
            If Not IsSqlLiteralList(clinic) Then
                ' ArgumentException keeps the second argument as the parameter name and includes
                ' it in its Message, so the log line written from ex.Message shows whether clinic
                ' or customer was the rejected list.
                Throw New ArgumentException("Invalid list value.", "clinic")
            End If
            ' For example, customer = "101, 102" passes and later becomes in(101, 102), and
            ' "'C1','C2'" becomes in('C1','C2'). A value such as C1 without quotes, "101;102" or
            ' "1e5" fails here, and the method returns Nothing before any connection is opened.
            If Not IsSqlLiteralList(customer) Then
                Throw New ArgumentException("Invalid list value.", "customer")
            End If
            ' The connection opens only after both lists pass the check, so a rejected list never
            ' opens one.
            myConnection.ConnectionString = mySettings.GetConnectionString()
            ' Open is the first call that reaches the database. If it throws, the Catch logs an
            ' empty query text, since nothing has been appended yet, and the Finally block still
            ' disposes the unopened command and connection.
            myConnection.Open()
            myCmd.Connection = myConnection
            ' Any amounttype other than "Claim Amount" or "Credit Amount" leaves the query text
            ' empty.
            If amounttype = "Claim Amount" Then
                ' billtotal yields one row per month name, holding the denominator of the
                ' percentage: net plus co-pay of denied lines, plus the net of fully paid lines.
                qry = qry + "WITH billtotal AS "
                ' Each member fills remdate with its bill's own date (DMD_DATE, OPD_DATE, BMD_DATE
                ' or RPD_DATE), even when SelCriter is "REM" and rows are picked by submission
                ' date. Example: a discharge bill dated 28 February and submitted on 3 March, with
                ' a 1 to 31 March range under "REM", passes the filter and adds to FEBRUARY, a
                ' month outside the range.
                qry = qry + "  (SELECT TO_CHAR(remdate,'MONTH')billdate, "
                ' Each member already turns a null amount into zero with NVL, so every row adds a
                ' number. A month gets a billtotal row only when at least one member row falls in
                ' it; a month with no rows has no billtotal row, which the final select's outer
                ' join later shows as a null total.
                qry = qry + "    SUM(total)total "
                qry = qry + "  FROM "
                ' This parenthesis opens the derived table that the module blocks below fill with
                ' UNION ALL members. Its closing parenthesis is appended after the last block, so
                ' a valid statement needs at least one member between the two.
                qry = qry + "  ( "
                ' Only "IP", "OP" and "All" add rows. Any other value leaves the inner select
                ' empty, Oracle rejects the statement, and the method returns Nothing.
                If modules = "IP" Or modules = "All" Then
                    ' UNION ALL pairs columns by position, not by alias, so every member of this
                    ' union must list the same six columns in the same order: RejectedAmt,
                    ' remdate, Slno, BILLNO, inssubno, total. A column added to or moved in one
                    ' member has to be changed in every other member, here and in the credit
                    ' branch's billtotal alike.
                    qry = qry + "SELECT  "
                    qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    qry = qry + "    DisBILLMAST.DMD_DATE remdate "
                    qry = qry + "    ,DisBILLMAST.DMC_SLNO Slno "
                    qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    qry = qry + ",eclaimdenial.inssubno "
                    ' The claimed amount of a denied line is net plus co-pay. For example, net 300
                    ' with co-pay 50 adds 350 to the month's total.
                    qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                    ' The FROM list separates tables with commas and joins them only through WHERE
                    ' conditions. Every join condition in a member is therefore required: leaving
                    ' one out pairs each claim line with every row of that table and multiplies
                    ' the month's total accordingly.
                    qry = qry + "  FROM  "
                    qry = qry + "    DisBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    eclaimdenial, "
                    ' IPADMISS adds no column; it is listed only so the WHERE clause can require
                    ' an admission. Because that join is on DMC_SLNO alone, each IPADMISS row
                    ' sharing a discharge bill's serial yields its own copy of the claim line, and
                    ' each copy adds its total again.
                    qry = qry + "    IPADMISS "
                    ' The claim tables key a bill as the first four characters of the serial
                    ' number followed by the bill number. For example, serial 'ABCD0001' with
                    ' number '5678' gives 'ABCD5678'. Every join of this shape in the method
                    ' depends on that layout.
                    qry = qry + " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                    ' rem_no ties the denial line to its remittance, which supplies SUBMISSIONDATE
                    ' for the "REM" criterion. The join stays under the bill-date criterion too,
                    ' so a line whose rem_no has no remittance row never counts, whichever date
                    ' filters the range.
                    qry = qry + "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    ' The admission join keeps only discharge bills that have an IPADMISS row with
                    ' the same serial number.
                    qry = qry + "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                    ' MODULE keeps each claim line with the bill table it is keyed against: IPC
                    ' lines with discharge bills, OPC with outpatient bills, PBL with PBILLMAST,
                    ' BIL with BILLMAST and OPR with receipts. A claim line whose module code is
                    ' none of these five never enters the report.
                    qry = qry + "  AND ECLAIMDENIAL.MODULE                    = 'IPC' "
                    ' NVL makes a null ECC_TOPUPCLAIM count as 'N', so every claim line falls into
                    ' exactly one of these paired branches: plain claims here, 'Y' claims in the
                    ' next one. The pair differ only in which customer column the customer list is
                    ' matched against.
                    qry = qry + " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "
                    If clinic <> "" Then
                        ' clinic has already passed IsSqlLiteralList, so it is a comma list of
                        ' literals such as 'M1','M2', producing MH_CODE in('M1','M2'). An empty
                        ' list adds no condition, and every clinic counts.
                        qry = qry + " AND DisBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        ' Only one doctor code can be given, because the filter is an equality
                        ' test. Its quotes were doubled at the top, so a code such as D'01 arrives
                        ' here as 'D''01' and Oracle reads it back as D'01.
                        qry = qry + "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND DisBILLMAST.cu_CODE  in(" & customer & ") "
                    End If
                    ' "REM" filters on the remittance submission date. Any other value, including
                    ' an empty one, filters on the bill date.
                    If SelCriter = "REM" Then
                        ' The range covers whole days, from midnight of fdte to the last second of
                        ' tdte, whatever time of day the parameters carry. The "/" in this .NET
                        ' custom format stands for the current culture's date separator, not a
                        ' fixed slash, so the text matches the Oracle mask only when that
                        ' separator is a slash.
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        ' If fdte is later than tdte, both bounds are still emitted and no row can
                        ' meet them, so every member is empty, the final select returns no months,
                        ' and the caller receives an empty table rather than Nothing.
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        ' Under the bill-date criterion the filtered column and the month column
                        ' are the same, so every row lands in a month of the range. Example: fdte
                        ' 15 January and tdte 10 March keep bills from 15 January 00:00:00 to 10
                        ' March 23:59:59, so JANUARY and MARCH hold only part of their days.
                        qry = qry + "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    ' The totals count only inssubno 2. The ranked denial rows in rnkdata carry no
                    ' inssubno filter, so the two halves of the percentage are drawn from
                    ' different row sets.
                    qry = qry & "AND eclaimdenial.inssubno=2 "
                    ' A null copay fails this comparison, so such denial rows drop out, even
                    ' though the total column treats a null copay as zero. Rows with a negative
                    ' copay are left out of both the totals and the ranked denials.
                    qry = qry + " AND eclaimdenial.copay >= 0 "
                    ' UNION ALL keeps every row of every member, including exact duplicates, so
                    ' two identical claim lines both add their amount to the month. A plain UNION
                    ' would collapse them into one row and add the amount once.
                    qry = qry + " UNION ALL "
                    ' Top-up denials of inpatient bills. The columns and filters match the block
                    ' above, except for the top-up flag and the customer column.
                    qry = qry + "SELECT  "
                    qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    qry = qry + "    DisBILLMAST.DMD_DATE remdate "
                    qry = qry + "    ,DisBILLMAST.DMC_SLNO Slno "
                    qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    qry = qry + ",eclaimdenial.inssubno "
                    ' The total of a top-up denial line is also net plus co-pay, as for a plain
                    ' one. The denied amount that rnkdata later sums is the net alone, so the
                    ' co-pay appears only in the denominator.
                    qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                    qry = qry + "  FROM  "
                    qry = qry + "    DisBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    eclaimdenial, "
                    qry = qry + "    IPADMISS "
                    qry = qry + " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                    qry = qry + "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    ' The admission join applies to top-up lines too, so a top-up claim on a
                    ' discharge bill with no IPADMISS row is left out of the total just as a plain
                    ' one is.
                    qry = qry + "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                    qry = qry + "  AND ECLAIMDENIAL.MODULE                    = 'IPC' "
                    qry = qry + " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "
                    If clinic <> "" Then
                        qry = qry + " AND DisBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        ' For top-up claims, the customer list is matched against the co-pay
                        ' deducted customer code instead of CU_CODE. The same bill can therefore
                        ' count under a different customer depending on which claim row is read.
                        qry = qry + " AND DisBILLMAST.DMC_COPAYDED_CUCODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    qry = qry & "AND eclaimdenial.inssubno=2 "
                    qry = qry + " AND eclaimdenial.copay >= 0 "
                    ' Each UNION ALL is appended at the end of the member before it, never at the
                    ' start of the next. The last member of a block therefore ends without one,
                    ' and the next block adds its own leading separator only when something
                    ' already precedes it.
                    qry = qry + " UNION ALL "
                    ' Fully paid inpatient lines that are not top-up claims. The customer list is
                    ' matched against CU_CODE.
                    qry = qry + "SELECT  "
                    ' Fully paid lines add their net to the month's total but nothing to its
                    ' denied amount.
                    qry = qry + "    0 RejectedAmt, "
                    ' Fully paid lines take their month from the same DMD_DATE as the denial lines
                    ' of the same bill, so both kinds of line from one bill always add to the same
                    ' month.
                    qry = qry + "    DisBILLMAST.DMD_DATE remdate "
                    qry = qry + "    ,DisBILLMAST.DMC_SLNO Slno "
                    qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    qry = qry + ",ECLAIMFULLYPAID.inssubno "
                    ' A fully paid line adds only its net amount, with no co-pay. Example: a month
                    ' with one denial of net 300 and co-pay 50 and one fully paid line of net 650
                    ' gets a total of 350 + 650 = 1,000.
                    qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    qry = qry + "  FROM  "
                    qry = qry + "    DisBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    ' ECLAIMFULLYPAID takes the place of eclaimdenial but reaches the bill and the
                    ' remittance through the same BILLNO and rem_no keys, so the fully paid and
                    ' denied lines of one bill face the same filters.
                    qry = qry + "    ECLAIMFULLYPAID, "
                    qry = qry + "    IPADMISS "
                    qry = qry + " WHERE ECLAIMFULLYPAID.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                    qry = qry + "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                    qry = qry + "  AND ECLAIMFULLYPAID.MODULE                    = 'IPC' "
                    qry = qry + " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='N' "
                    If clinic <> "" Then
                        qry = qry + " AND DisBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND DisBILLMAST.cu_CODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    ' Only inssubno 2 fully paid lines feed the total, the same rule as for the
                    ' denial lines.
                    qry = qry + " AND ECLAIMFULLYPAID.inssubno=2 "
                    qry = qry + " UNION ALL "
                    ' Fully paid inpatient top-up lines. The customer list is matched through the
                    ' co-pay deducted code.
                    qry = qry + "SELECT  "
                    qry = qry + "    0 RejectedAmt, "
                    qry = qry + "    DisBILLMAST.DMD_DATE remdate "
                    qry = qry + "    ,DisBILLMAST.DMC_SLNO Slno "
                    qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    qry = qry + ",ECLAIMFULLYPAID.inssubno "
                    qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    qry = qry + "  FROM  "
                    qry = qry + "    DisBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    ECLAIMFULLYPAID, "
                    qry = qry + "    IPADMISS "
                    qry = qry + " WHERE ECLAIMFULLYPAID.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                    qry = qry + "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                    qry = qry + "  AND ECLAIMFULLYPAID.MODULE                    = 'IPC' "
                    qry = qry + " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='Y' "
                    If clinic <> "" Then
                        qry = qry + " AND DisBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        ' Top-up fully paid lines are matched to customers through
                        ' DMC_COPAYDED_CUCODE, as top-up denial lines are. A customer list naming
                        ' only a bill's CU_CODE therefore leaves out both the top-up denials and
                        ' the top-up payments of that bill.
                        qry = qry + " AND DisBILLMAST.DMC_COPAYDED_CUCODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    ' This is the last inpatient member and ends without a separator. With modules
                    ' "IP" the derived table is closed after this block; with "All" the outpatient
                    ' block opens with its own UNION ALL.
                    qry = qry + " AND ECLAIMFULLYPAID.inssubno=2 "
                End If
                If modules = "OP" Or modules = "All" Then
                    ' UNION ALL is needed only when the IP block above was emitted, which happens
                    ' only for "All". With "OP" alone, this block opens the list.
                    If modules = "All" Then
                        qry = qry & " UNION ALL "
                    End If
                    ' Outpatient denial lines, keyed on OPC_SLNO and OP_NO. They use no admission
                    ' join, so every outpatient bill with a matching claim counts.
                    qry = qry + "  SELECT  "
                    qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    qry = qry + "    OPBILLMAST.OPD_DATE remdate "
                    qry = qry + "    ,OPBILLMAST.OPC_SLNO Slno "
                    qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    qry = qry + ",eclaimdenial.inssubno "
                    qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                    qry = qry + "  FROM  "
                    qry = qry + "    OPBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    eclaimdenial "
                    ' The outpatient key has the same layout as the inpatient one, the first four
                    ' characters of OPC_SLNO followed by OP_NO, so an outpatient claim line's
                    ' BILLNO has to be built the same way to find its bill.
                    qry = qry + " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                    qry = qry + "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND ECLAIMDENIAL.MODULE                    = 'OPC' "
                    qry = qry + " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "
                    If clinic <> "" Then
                        qry = qry + " AND OPBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND OPBILLMAST.cu_CODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        ' Under the default criterion outpatient rows filter and group on
                        ' OPD_DATE, so an outpatient line and an inpatient line dated the same day
                        ' always share a month.
                        qry = qry + "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    qry = qry & " AND eclaimdenial.inssubno=2 "
                    qry = qry + " AND eclaimdenial.copay >= 0 "
                    qry = qry + " UNION ALL "
                    ' Outpatient top-up denial lines. The customer list is matched through
                    ' OPC_COPAYDED_CUCODE.
                    qry = qry + "  SELECT  "
                    qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    qry = qry + "    OPBILLMAST.OPD_DATE remdate "
                    qry = qry + "    ,OPBILLMAST.OPC_SLNO Slno "
                    qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    qry = qry + ",eclaimdenial.inssubno "
                    qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                    qry = qry + "  FROM  "
                    qry = qry + "    OPBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    eclaimdenial "
                    qry = qry + " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                    qry = qry + "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND ECLAIMDENIAL.MODULE                    = 'OPC' "
                    qry = qry + " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "
                    If clinic <> "" Then
                        qry = qry + " AND OPBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND OPBILLMAST.OPC_COPAYDED_CUCODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    ' Only the value 2 passes. A null inssubno makes the comparison unknown, so
                    ' such lines leave the outpatient total along with every other inssubno value.
                    qry = qry & " AND eclaimdenial.inssubno=2 "
                    qry = qry + " AND eclaimdenial.copay >= 0 "
                    qry = qry + " UNION ALL "
                    ' Fully paid outpatient lines that are not top-up claims.
                    qry = qry + "  SELECT  "
                    qry = qry + "    0 RejectedAmt, "
                    qry = qry + "    OPBILLMAST.OPD_DATE remdate "
                    qry = qry + "    ,OPBILLMAST.OPC_SLNO Slno "
                    qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    qry = qry + ",ECLAIMFULLYPAID.inssubno "
                    qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    qry = qry + "  FROM  "
                    qry = qry + "    OPBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    ECLAIMFULLYPAID "
                    qry = qry + " WHERE ECLAIMFULLYPAID.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                    qry = qry + "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND ECLAIMFULLYPAID.MODULE                    = 'OPC' "
                    qry = qry + " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='N' "
                    If clinic <> "" Then
                        qry = qry + " AND OPBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND OPBILLMAST.cu_CODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    qry = qry + " AND ECLAIMFULLYPAID.inssubno=2 "

                    qry = qry + " UNION ALL "
                    ' Fully paid outpatient top-up lines, matched to customers through the co-pay
                    ' deducted code.
                    qry = qry + "  SELECT  "
                    qry = qry + "    0 RejectedAmt, "
                    qry = qry + "    OPBILLMAST.OPD_DATE remdate "
                    qry = qry + "    ,OPBILLMAST.OPC_SLNO Slno "
                    qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    qry = qry + ",ECLAIMFULLYPAID.inssubno "
                    qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    qry = qry + "  FROM  "
                    qry = qry + "    OPBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    ECLAIMFULLYPAID "
                    qry = qry + " WHERE ECLAIMFULLYPAID.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                    qry = qry + "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND ECLAIMFULLYPAID.MODULE                    = 'OPC' "
                    qry = qry + " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='Y' "
                    If clinic <> "" Then
                        qry = qry + " AND OPBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND OPBILLMAST.OPC_COPAYDED_CUCODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    ' This is the last outpatient member. With modules "OP" nothing else is
                    ' appended before the union is closed, so the month totals come from
                    ' outpatient claim lines alone, matching the outpatient-only rnkdata built
                    ' below.
                    qry = qry + " AND ECLAIMFULLYPAID.inssubno=2 "
                End If
                ' PBILLMAST, BILLMAST and ReceiptMAST rows are read only for "All"; no modules
                ' value selects them on their own. The UNION ALL below needs no check, because
                ' "All" has always emitted the IP and OP blocks first.
                If modules = "All" Then
                    qry = qry + "  UNION ALL "
                    ' Members from here on exist only for "All". Their SELECT lists keep the same
                    ' six columns in the same positions as the inpatient and outpatient members,
                    ' taking remdate from BMD_DATE or RPD_DATE.
                    qry = qry + "  SELECT  "
                    ' PBILLMAST denial lines for module 'PBL', excluding top-up claims, keyed on
                    ' BMC_SLNO and BM_NO.
                    qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    qry = qry + "    PBILLMAST.BMD_DATE remdate "
                    qry = qry + "    ,PBILLMAST.BMC_SLNO Slno "
                    qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    qry = qry + ",eclaimdenial.inssubno "
                    qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                    qry = qry + "  FROM  "
                    qry = qry + "    PBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    eclaimdenial "
                    ' This literal ends at BM_NO with no trailing space, so the next append must
                    ' begin with a space to keep AND apart from the column name; the next line
                    ' does. The same holds for the other PBILLMAST, BILLMAST and receipt key
                    ' lines.
                    qry = qry + "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
                    qry = qry + "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    ' PBL lines are matched only to PBILLMAST. BILLMAST rows, although they use
                    ' the same column names, are matched through the separate module code 'BIL'
                    ' further down.
                    qry = qry + "  AND ECLAIMDENIAL.MODULE                    = 'PBL' "
                    qry = qry + " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "
                    If clinic <> "" Then
                        qry = qry + " AND PBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND PBILLMAST.cu_CODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    qry = qry & " AND eclaimdenial.inssubno=2 "
                    qry = qry + " AND eclaimdenial.copay >= 0 "
                    qry = qry + "  UNION ALL "
                    ' PBILLMAST top-up denial lines. The customer list is matched through
                    ' BMC_COPAYDED_CUCODE.
                    qry = qry + "  SELECT  "
                    qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    qry = qry + "    PBILLMAST.BMD_DATE remdate "
                    qry = qry + "    ,PBILLMAST.BMC_SLNO Slno "
                    qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    qry = qry + ",eclaimdenial.inssubno "
                    qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                    qry = qry + "  FROM  "
                    qry = qry + "    PBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    eclaimdenial "
                    qry = qry + "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
                    qry = qry + "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND ECLAIMDENIAL.MODULE                    = 'PBL' "
                    qry = qry + " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "
                    If clinic <> "" Then
                        qry = qry + " AND PBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        ' For top-up PBILLMAST lines the customer list is matched through
                        ' BMC_COPAYDED_CUCODE, the PBILLMAST counterpart of DMC_COPAYDED_CUCODE
                        ' and OPC_COPAYDED_CUCODE.
                        qry = qry + " AND PBILLMAST.BMC_COPAYDED_CUCODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    qry = qry & " AND eclaimdenial.inssubno=2 "
                    qry = qry + " AND eclaimdenial.copay >= 0 "

                    qry = qry + "  UNION ALL "
                    ' Fully paid PBILLMAST lines that are not top-up claims.
                    qry = qry + "  SELECT  "
                    qry = qry + "    0 RejectedAmt, "
                    qry = qry + "    PBILLMAST.BMD_DATE remdate "
                    qry = qry + "    ,PBILLMAST.BMC_SLNO Slno "
                    qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    qry = qry + ",ECLAIMFULLYPAID.inssubno "
                    ' Like every other fully paid member, this one adds only the net amount. A
                    ' month's total therefore mixes net plus co-pay for denied lines with net
                    ' alone for paid ones.
                    qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    qry = qry + "  FROM  "
                    qry = qry + "    PBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    ECLAIMFULLYPAID "
                    qry = qry + "  WHERE ECLAIMFULLYPAID.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
                    qry = qry + "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND ECLAIMFULLYPAID.MODULE                    = 'PBL' "
                    qry = qry + " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='N' "
                    If clinic <> "" Then
                        qry = qry + " AND PBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND PBILLMAST.cu_CODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    qry = qry & " AND ECLAIMFULLYPAID.inssubno=2 "
                    qry = qry + "  UNION ALL "
                    ' Fully paid PBILLMAST top-up lines, matched to customers through the co-pay
                    ' deducted code.
                    qry = qry + "  SELECT  "
                    qry = qry + "    0 RejectedAmt, "
                    qry = qry + "    PBILLMAST.BMD_DATE remdate "
                    qry = qry + "    ,PBILLMAST.BMC_SLNO Slno "
                    qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    qry = qry + ",ECLAIMFULLYPAID.inssubno "
                    qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    qry = qry + "  FROM  "
                    qry = qry + "    PBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    ECLAIMFULLYPAID "
                    qry = qry + "  WHERE ECLAIMFULLYPAID.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
                    qry = qry + "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND ECLAIMFULLYPAID.MODULE                    = 'PBL' "
                    qry = qry + " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='Y' "
                    If clinic <> "" Then
                        qry = qry + " AND PBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND PBILLMAST.BMC_COPAYDED_CUCODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    qry = qry & " AND ECLAIMFULLYPAID.inssubno=2 "
                    qry = qry + "  UNION ALL "
                    ' BILLMAST denial lines for module 'BIL', keyed on BILLMAST's own serial and
                    ' number, which are separate from PBILLMAST's.
                    qry = qry + "  SELECT  "
                    qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    qry = qry + "    BILLMAST.BMD_DATE remdate "
                    qry = qry + "    ,BILLMAST.BMC_SLNO Slno "
                    qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    qry = qry + ",eclaimdenial.inssubno "
                    qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                    qry = qry + "  FROM  "
                    qry = qry + "    BILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    eclaimdenial "
                    ' BILLMAST uses the same column names as PBILLMAST (BMC_SLNO, BM_NO,
                    ' BMD_DATE), so only the table prefix keeps the two joins apart; copying a
                    ' member from one table to the other needs every prefix changed.
                    qry = qry + "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (BILLMAST.BMC_SLNO, 1, 4) || BILLMAST.BM_NO"
                    qry = qry + "  AND eclaimdenial.rem_no                = eclaimremitance.rem_no "
                    ' BIL claims have no top-up split, so no ECC_TOPUPCLAIM test applies and the
                    ' customer list is always matched against CU_CODE.
                    qry = qry + "  AND ECLAIMDENIAL.MODULE                = 'BIL' "
                    If clinic <> "" Then
                        qry = qry + " AND BILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND BILLMAST.DO_CODE                        = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND BILLMAST.cu_CODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND BILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND BILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    qry = qry & " AND eclaimdenial.inssubno=2 "
                    qry = qry + " AND eclaimdenial.copay >= 0 "
                    qry = qry + "  UNION ALL "
                    qry = qry + "  SELECT  "
                    qry = qry + "    NVL (ECLAIMFULLYPAID.NETAMOUNT, 0) RejectedAmt, "
                    qry = qry + "    BILLMAST.BMD_DATE remdate "
                    qry = qry + "    ,BILLMAST.BMC_SLNO Slno "
                    qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    qry = qry + ",ECLAIMFULLYPAID.inssubno "
                    qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    qry = qry + "  FROM  "
                    qry = qry + "    BILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    ECLAIMFULLYPAID "
                    qry = qry + "  WHERE ECLAIMFULLYPAID.BILLNO= SUBSTR (BILLMAST.BMC_SLNO, 1, 4) || BILLMAST.BM_NO"
                    qry = qry + "  AND ECLAIMFULLYPAID.rem_no                = eclaimremitance.rem_no "
                    ' With no top-up test, every fully paid BIL line in range with inssubno 2 adds
                    ' its net amount to the total, matched to customers through cu_CODE alone.
                    qry = qry + "  AND ECLAIMFULLYPAID.MODULE                = 'BIL' "
                    If clinic <> "" Then
                        qry = qry + " AND BILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND BILLMAST.DO_CODE                        = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND BILLMAST.cu_CODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND BILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND BILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    qry = qry & " AND ECLAIMFULLYPAID.inssubno=2 "
                    qry = qry + "  UNION ALL "
                    ' ReceiptMAST denial lines for module 'OPR', keyed on RPC_SLNO and RP_NO.
                    qry = qry + "  SELECT  "
                    qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    qry = qry + "    ReceiptMAST.RPD_DATE remdate "
                    qry = qry + "    ,ReceiptMAST.RPC_SLNO Slno "
                    qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    qry = qry + ",eclaimdenial.inssubno "
                    qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                    qry = qry + "  FROM  "
                    qry = qry + "    ReceiptMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    eclaimdenial "
                    ' Receipts key on the first four characters of RPC_SLNO followed by RP_NO, so
                    ' the BILLNO of an OPR claim line has to be built from a receipt's serial and
                    ' number to be found here.
                    qry = qry + "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) || ReceiptMAST.RP_NO"
                    qry = qry + "  AND eclaimdenial.rem_no                = eclaimremitance.rem_no "
                    ' OPR claims join to receipts rather than bills, using the same
                    ' serial-plus-number key. They have no top-up split.
                    qry = qry + "  AND ECLAIMDENIAL.MODULE                = 'OPR' "
                    If clinic <> "" Then
                        qry = qry + " AND ReceiptMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND ReceiptMAST.DO_CODE                = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND ReceiptMAST.cu_CODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND ReceiptMAST.RPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ReceiptMAST.RPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    qry = qry & " AND eclaimdenial.inssubno=2 "
                    qry = qry + " AND eclaimdenial.copay >= 0 "
                    qry = qry + "  UNION ALL "
                    qry = qry + "  SELECT  "
                    qry = qry + "    NVL (ECLAIMFULLYPAID.NETAMOUNT, 0) RejectedAmt, "
                    qry = qry + "    ReceiptMAST.RPD_DATE remdate "
                    qry = qry + "    ,ReceiptMAST.RPC_SLNO Slno "
                    qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    qry = qry + ",ECLAIMFULLYPAID.inssubno "
                    qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    qry = qry + "  FROM  "
                    qry = qry + "    ReceiptMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    ECLAIMFULLYPAID "
                    qry = qry + "  WHERE ECLAIMFULLYPAID.BILLNO= SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) || ReceiptMAST.RP_NO"
                    qry = qry + "  AND ECLAIMFULLYPAID.rem_no                = eclaimremitance.rem_no "
                    qry = qry + "  AND ECLAIMFULLYPAID.MODULE                = 'OPR' "
                    If clinic <> "" Then
                        qry = qry + " AND ReceiptMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND ReceiptMAST.DO_CODE                = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND ReceiptMAST.cu_CODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND ReceiptMAST.RPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ReceiptMAST.RPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    ' This is the last member of the union for "All". The derived table is closed
                    ' right after it, so no separator may be appended here.
                    qry = qry & " AND ECLAIMFULLYPAID.inssubno=2 "
                End If
                ' Closes the union feeding billtotal. Every branch must supply remdate and total
                ' under these names for the grouping to work.
                qry = qry + "  ) "
                ' Months are keyed by name only, with no year. A range longer than twelve months
                ' folds, for example, two Marches into one row, both here and in the final select.
                ' TO_CHAR with 'MONTH' pads names to a fixed width and follows the session's date
                ' language. Every comparison uses this same expression, so the names still match.
                qry = qry + "  GROUP BY TO_CHAR(remdate,'MONTH') "
                ' The comma after the CTE's closing parenthesis continues the same WITH clause, so
                ' rnkdata is declared next and both CTEs are visible to the final select.
                qry = qry + "  ),"
                ' rnkdata lists every claim line that may count as denied, along with its rank
                ' within its bill and activity. Only rank-1 rows reach the sum.
                qry = qry & " rnkdata AS  ( "
                ' rnkdata passes its union's rows through and adds rnk. The final select keeps
                ' only rows whose rnk is 1 and sums their RejectedAmt per month of remdate, so a
                ' row that does not reach rank 1 adds nothing.
                qry = qry & " SELECT remdate, "
                qry = qry & "  RejectedAmt, "
                qry = qry & "inssubno,"
                qry = qry & "BILLNO, "
                qry = qry & "total, "
                ' Ranks the rows of each bill and activity by RejectedAmt, smallest first, and
                ' then by inssubno, highest first. RANK gives tied rows the same number, so two
                ' rows with equal RejectedAmt and inssubno both get 1 and both reach the sum.
                ' Ordering by ACTIVITYID inside a partition on ACTIVITYID never breaks a tie.
                ' Example: rows of 0, 120 and 120 for one activity keep only the 0 row.
                qry = qry & " rank() over (partition BY BILLNO,ACTIVITYID order by RejectedAmt,ACTIVITYID,inssubno DESC ) rnk "
                ' The ranking runs over the whole union below, not per member, so rows from
                ' different modules that share a BILLNO and ACTIVITYID fall into the same
                ' partition and compete with each other.
                qry = qry & "FROM "
                qry = qry & "  ( "
                ' rnkdata follows the same modules tests as billtotal: inpatient rows for "IP" or
                ' "All", outpatient rows for "OP" or "All", and the other bill tables only for
                ' "All". Any other value leaves this union empty as well.
                If modules = "IP" Or modules = "All" Then
                    ' Inpatient denial lines for ranking. They keep the join and filters of the
                    ' totals branch and add ACTIVITYID, but they carry no inssubno filter and drop
                    ' activities that have a fully paid row.
                    qry = qry + "SELECT  "
                    ' Each rnkdata member returns seven columns in this order: RejectedAmt,
                    ' remdate, Slno, BILLNO, inssubno, ACTIVITYID, total. The union matches them
                    ' by position, so a billtotal member cannot be reused here without inserting
                    ' ACTIVITYID in the sixth place.
                    qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    qry = qry + "    DisBILLMAST.DMD_DATE remdate "
                    qry = qry + "    ,DisBILLMAST.DMC_SLNO Slno "
                    qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    qry = qry + ",eclaimdenial.inssubno "
                    ' ACTIVITYID is the second half of the partition key. Lines of the same bill
                    ' but different activities are ranked separately, so each activity of a bill
                    ' can contribute its own rank-1 amount.
                    qry = qry + ",eclaimdenial.ACTIVITYID "
                    qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                    qry = qry + "  FROM  "
                    qry = qry + "    DisBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    eclaimdenial, "
                    ' The admission join is kept in the ranked rows, so a denial on a discharge
                    ' bill with no IPADMISS row is left out of the numerator just as it is left
                    ' out of billtotal.
                    qry = qry + "    IPADMISS "
                    qry = qry + " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                    qry = qry + "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                    qry = qry + "  AND ECLAIMDENIAL.MODULE                    = 'IPC' "
                    qry = qry + " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "
                    ' The excluded list pairs each bill with its activity. An activity with a
                    ' fully paid row on a bill of this module, within the same filters, drops out
                    ' of that bill's denial rows here. NOT IN also drops all of a bill's rows once
                    ' the list holds a null ACTIVITYID for it, so this branch depends on that
                    ' column never being null.
                    qry = qry & "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                    ' The list's FROM names its own eclaimfullypaid, ECLAIMDENIAL, DisBILLMAST and
                    ' eclaimremitance, and every column inside resolves to those, so none of its
                    ' conditions refers to the outer row. It is one fixed set of bill and activity
                    ' pairs for the whole query.
                    qry = qry & "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                    qry = qry & "FROM eclaimfullypaid, "
                    ' The inner ECLAIMDENIAL is joined only on BILLNO, which limits the list to
                    ' fully paid rows on bills that also have some denial row. It can repeat a
                    ' pair many times; NOT IN gives the same answer with or without repeats.
                    qry = qry & "  ECLAIMDENIAL, "
                    qry = qry & "  DisBILLMAST, "
                    qry = qry & "  eclaimremitance "
                    ' The list takes fully paid IPC rows of any inssubno and does not join
                    ' IPADMISS, so it can hold pairs that billtotal would not count.
                    qry = qry & "WHERE eclaimfullypaid.MODULE = 'IPC' "
                    qry = qry & "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                    qry = qry & "AND eclaimfullypaid.BILLNO   =SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) "
                    qry = qry & "  || DisBILLMAST.DM_NO "
                    qry = qry & "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                    qry = qry & " AND nvl(eclaimfullypaid.ECC_TOPUPCLAIM,'N') ='N' "
                    ' This date filter belongs to the excluded-activity list, so only fully paid
                    ' rows inside the same window remove a denial.
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    If clinic <> "" Then
                        qry = qry + " AND DisBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND DisBILLMAST.cu_CODE  in(" & customer & ") "
                    End If
                    ' Closes the excluded-activity list. The filters after it apply to the outer
                    ' denial row. The ones inside the list bind only the list's own tables, which
                    ' is why both sets are written out.
                    qry = qry & ")"
                    ' These filters bind the outer denial row. Before the NOT IN its WHERE clause
                    ' held only joins and flags, so without this second copy the ranked inpatient
                    ' denials would ignore clinic, doctor, customer and date.
                    If clinic <> "" Then
                        qry = qry + " AND DisBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND DisBILLMAST.cu_CODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    ' The copay test applies to the outer denial row only. The fully paid rows
                    ' that build the list above are not checked for copay, and neither are the
                    ' fully paid members that follow.
                    qry = qry + " AND eclaimdenial.copay >= 0 "
                    qry = qry + " UNION ALL "
                    ' Top-up inpatient denial lines for ranking. They are excluded when the same
                    ' activity has a top-up fully paid row.
                    qry = qry + "SELECT  "
                    qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    qry = qry + "    DisBILLMAST.DMD_DATE remdate "
                    qry = qry + "    ,DisBILLMAST.DMC_SLNO Slno "
                    qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    ' inssubno breaks ties, highest first. Example: one bill and activity with a
                    ' 100 denial at inssubno 1 and a 100 denial at inssubno 2 gives rank 1 to the
                    ' inssubno 2 row, so 100 is counted once; with amounts 100 and 40, the 40 row
                    ' ranks first whatever its inssubno, and only 40 is counted.
                    qry = qry + ",eclaimdenial.inssubno "
                    qry = qry + ",eclaimdenial.ACTIVITYID "
                    qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                    qry = qry + "  FROM  "
                    qry = qry + "    DisBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    eclaimdenial, "
                    qry = qry + "    IPADMISS "
                    qry = qry + " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                    qry = qry + "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                    qry = qry + "  AND ECLAIMDENIAL.MODULE                    = 'IPC' "
                    qry = qry + " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "
                    ' The top-up list is built only from top-up fully paid rows, so a plain fully
                    ' paid row does not remove a top-up denial here. That plain row still joins
                    ' the ranking below with a zero amount, and within a shared bill and activity
                    ' it takes rank 1.
                    qry = qry & "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                    qry = qry & "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                    qry = qry & "FROM eclaimfullypaid, "
                    qry = qry & "  ECLAIMDENIAL, "
                    qry = qry & "  DisBILLMAST, "
                    qry = qry & "  eclaimremitance "
                    qry = qry & "WHERE eclaimfullypaid.MODULE = 'IPC' "
                    qry = qry & "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                    qry = qry & "AND eclaimfullypaid.BILLNO   =SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) "
                    qry = qry & "  || DisBILLMAST.DM_NO "
                    qry = qry & "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                    qry = qry & " AND nvl(eclaimfullypaid.ECC_TOPUPCLAIM,'N') ='Y' "
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    If clinic <> "" Then
                        qry = qry + " AND DisBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        ' Inside the top-up list the customer filter uses DMC_COPAYDED_CUCODE, the
                        ' same column the outer top-up row is filtered on after the list closes.
                        qry = qry + " AND DisBILLMAST.DMC_COPAYDED_CUCODE  in(" & customer & ") "
                    End If
                    qry = qry & ")"
                    If clinic <> "" Then
                        qry = qry + " AND DisBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND DisBILLMAST.DMC_COPAYDED_CUCODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    qry = qry + " AND eclaimdenial.copay >= 0 "
                    qry = qry + " UNION ALL "
                    ' Fully paid rows rank with a RejectedAmt of zero. Under the same bill and
                    ' activity they come first, ahead of any denial row with a positive amount.
                    qry = qry + "SELECT  "
                    qry = qry + "    0 RejectedAmt, "
                    qry = qry + "    DisBILLMAST.DMD_DATE remdate "
                    qry = qry + "    ,DisBILLMAST.DMC_SLNO Slno "
                    qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    qry = qry + ",ECLAIMFULLYPAID.inssubno "
                    qry = qry + ",eclaimfullypaid.ACTIVITYID "
                    qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    qry = qry + "  FROM  "
                    qry = qry + "    DisBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    ECLAIMFULLYPAID, "
                    qry = qry + "    IPADMISS "
                    qry = qry + " WHERE ECLAIMFULLYPAID.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                    qry = qry + "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                    qry = qry + "  AND ECLAIMFULLYPAID.MODULE                    = 'IPC' "
                    qry = qry + " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='N' "
                    If clinic <> "" Then
                        qry = qry + " AND DisBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND DisBILLMAST.cu_CODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    ' The fully paid members carry neither a copay test nor an inssubno test, so
                    ' every fully paid row in range and within the filters enters the ranking,
                    ' including one that billtotal leaves out.
                    qry = qry + " UNION ALL "
                    ' Fully paid inpatient top-up rows for ranking, matched to customers through
                    ' the co-pay deducted code.
                    qry = qry + "SELECT  "
                    qry = qry + "    0 RejectedAmt, "
                    qry = qry + "    DisBILLMAST.DMD_DATE remdate "
                    qry = qry + "    ,DisBILLMAST.DMC_SLNO Slno "
                    qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    qry = qry + ",ECLAIMFULLYPAID.inssubno "
                    ' The shared ACTIVITYID lets a top-up payment mask a plain denial. Example:
                    ' bill B, activity A has a top-up fully paid row and a plain denial of 120
                    ' that the plain list did not remove; both land in partition (B, A), the zero
                    ' row takes rank 1, and the 120 never reaches the sum.
                    qry = qry + ",eclaimfullypaid.ACTIVITYID "
                    qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    qry = qry + "  FROM  "
                    qry = qry + "    DisBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    ECLAIMFULLYPAID, "
                    qry = qry + "    IPADMISS "
                    qry = qry + " WHERE ECLAIMFULLYPAID.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                    qry = qry + "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                    qry = qry + "  AND ECLAIMFULLYPAID.MODULE                    = 'IPC' "
                    qry = qry + " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='Y' "
                    If clinic <> "" Then
                        qry = qry + " AND DisBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND DisBILLMAST.DMC_COPAYDED_CUCODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                End If
                ' The modules tests here mirror those of billtotal, so the numerator and the
                ' denominator always cover the same kinds of bills.
                If modules = "OP" Or modules = "All" Then
                    If modules = "All" Then
                        qry = qry & " UNION ALL "
                    End If
                    ' Outpatient denial lines for ranking. The activity exclusion uses fully paid
                    ' OPC rows under the same filters.
                    qry = qry + "  SELECT  "
                    qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    qry = qry + "    OPBILLMAST.OPD_DATE remdate "
                    qry = qry + "    ,OPBILLMAST.OPC_SLNO Slno "
                    qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    qry = qry + ",eclaimdenial.inssubno "
                    qry = qry + ",eclaimdenial.ACTIVITYID "
                    qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                    qry = qry + "  FROM  "
                    qry = qry + "    OPBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    eclaimdenial "
                    qry = qry + " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                    qry = qry + "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND ECLAIMDENIAL.MODULE                    = 'OPC' "
                    qry = qry + " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "

                    ' Outpatient denials use the same exclusion: the outer row's bill and activity
                    ' pair is compared with pairs from fully paid OPC rows of the same top-up
                    ' kind, within the date window and filters.
                    qry = qry & "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                    qry = qry & "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                    qry = qry & "FROM eclaimfullypaid, "
                    qry = qry & "  ECLAIMDENIAL, "
                    qry = qry & "  OPBILLMAST, "
                    qry = qry & "  eclaimremitance "
                    qry = qry & "WHERE eclaimfullypaid.MODULE = 'OPC' "
                    qry = qry & "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                    qry = qry & "AND eclaimfullypaid.BILLNO   =SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) "
                    qry = qry & "  || OPBILLMAST.OP_NO "
                    qry = qry & "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                    qry = qry & " AND nvl(eclaimfullypaid.ECC_TOPUPCLAIM,'N') ='N' "
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    If clinic <> "" Then
                        qry = qry + " AND OPBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND OPBILLMAST.cu_CODE  in(" & customer & ") "
                    End If
                    ' This parenthesis ends the NOT IN list. The clinic, doctor, customer and date
                    ' conditions that follow bind the outer OPBILLMAST and eclaimremitance, not
                    ' the list's own copies.
                    qry = qry & ")"
                    If clinic <> "" Then
                        qry = qry + " AND OPBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND OPBILLMAST.cu_CODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    qry = qry + " AND eclaimdenial.copay >= 0 "
                    qry = qry + " UNION ALL "
                    ' Outpatient top-up denial lines for ranking. The customer list is matched
                    ' through OPC_COPAYDED_CUCODE, both inside the exclusion and outside it.
                    qry = qry + "  SELECT  "
                    qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    qry = qry + "    OPBILLMAST.OPD_DATE remdate "
                    qry = qry + "    ,OPBILLMAST.OPC_SLNO Slno "
                    qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    qry = qry + ",eclaimdenial.inssubno "
                    qry = qry + ",eclaimdenial.ACTIVITYID "
                    qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                    qry = qry + "  FROM  "
                    qry = qry + "    OPBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    eclaimdenial "
                    qry = qry + " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                    qry = qry + "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND ECLAIMDENIAL.MODULE                    = 'OPC' "
                    qry = qry + " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "

                    qry = qry & "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                    qry = qry & "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                    qry = qry & "FROM eclaimfullypaid, "
                    qry = qry & "  ECLAIMDENIAL, "
                    qry = qry & "  OPBILLMAST, "
                    qry = qry & "  eclaimremitance "
                    qry = qry & "WHERE eclaimfullypaid.MODULE = 'OPC' "
                    qry = qry & "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                    qry = qry & "AND eclaimfullypaid.BILLNO   =SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) "
                    qry = qry & "  || OPBILLMAST.OP_NO "
                    qry = qry & "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                    qry = qry & " AND nvl(eclaimfullypaid.ECC_TOPUPCLAIM,'N') ='Y' "
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    If clinic <> "" Then
                        qry = qry + " AND OPBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND OPBILLMAST.OPC_COPAYDED_CUCODE  in(" & customer & ") "
                    End If
                    qry = qry & ")"
                    If clinic <> "" Then
                        qry = qry + " AND OPBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND OPBILLMAST.OPC_COPAYDED_CUCODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    qry = qry + " AND eclaimdenial.copay >= 0 "
                    qry = qry + " UNION ALL "
                    ' Fully paid outpatient rows for ranking, each with a RejectedAmt of zero.
                    qry = qry + "  SELECT  "
                    qry = qry + "    0 RejectedAmt, "
                    qry = qry + "    OPBILLMAST.OPD_DATE remdate "
                    qry = qry + "    ,OPBILLMAST.OPC_SLNO Slno "
                    qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    qry = qry + ",ECLAIMFULLYPAID.inssubno "
                    qry = qry + ",eclaimfullypaid.ACTIVITYID "
                    qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    qry = qry + "  FROM  "
                    qry = qry + "    OPBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    ECLAIMFULLYPAID "
                    qry = qry + " WHERE ECLAIMFULLYPAID.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                    qry = qry + "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND ECLAIMFULLYPAID.MODULE                    = 'OPC' "
                    qry = qry + " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='N' "
                    If clinic <> "" Then
                        qry = qry + " AND OPBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND OPBILLMAST.cu_CODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    ' Top-up fully paid outpatient rows enter the ranking like the plain ones, so
                    ' they share partitions with plain outpatient denial rows of the same bill and
                    ' activity.
                    qry = qry + " UNION ALL "
                    qry = qry + "  SELECT  "
                    qry = qry + "    0 RejectedAmt, "
                    qry = qry + "    OPBILLMAST.OPD_DATE remdate "
                    qry = qry + "    ,OPBILLMAST.OPC_SLNO Slno "
                    qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    qry = qry + ",ECLAIMFULLYPAID.inssubno "
                    qry = qry + ",eclaimfullypaid.ACTIVITYID "
                    qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    qry = qry + "  FROM  "
                    qry = qry + "    OPBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    ECLAIMFULLYPAID "
                    qry = qry + " WHERE ECLAIMFULLYPAID.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                    qry = qry + "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND ECLAIMFULLYPAID.MODULE                    = 'OPC' "
                    qry = qry + " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='Y' "
                    If clinic <> "" Then
                        qry = qry + " AND OPBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND OPBILLMAST.OPC_COPAYDED_CUCODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                End If
                If modules = "All" Then
                    qry = qry + "  UNION ALL "
                    ' PBILLMAST denial lines for ranking, restricted to non top-up claims and to
                    ' activities with no fully paid PBL row.
                    qry = qry + "  SELECT  "
                    qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    qry = qry + "    PBILLMAST.BMD_DATE remdate "
                    qry = qry + "    ,PBILLMAST.BMC_SLNO Slno "
                    qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    ' Oracle sorts nulls first under DESC, so among rows with equal RejectedAmt in
                    ' one bill and activity, a row with a null inssubno would take rank 1 ahead of
                    ' an inssubno 2 row.
                    qry = qry + ",eclaimdenial.inssubno "
                    qry = qry + ",eclaimdenial.ACTIVITYID "
                    qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                    qry = qry + "  FROM  "
                    qry = qry + "    PBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    eclaimdenial "
                    qry = qry + "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
                    qry = qry + "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND ECLAIMDENIAL.MODULE                    = 'PBL' "
                    qry = qry + " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "
                    qry = qry & "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                    qry = qry & "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                    qry = qry & "FROM eclaimfullypaid, "
                    qry = qry & "  ECLAIMDENIAL, "
                    qry = qry & "  PBILLMAST, "
                    qry = qry & "  eclaimremitance "
                    qry = qry & "WHERE eclaimfullypaid.MODULE = 'PBL' "
                    qry = qry & "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                    qry = qry & "AND eclaimfullypaid.BILLNO   =SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) "
                    qry = qry & "  || PBILLMAST.BM_NO "
                    qry = qry & "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                    qry = qry & " AND nvl(eclaimfullypaid.ECC_TOPUPCLAIM,'N') ='N' "
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    If clinic <> "" Then
                        qry = qry + " AND PBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND PBILLMAST.cu_CODE  in(" & customer & ") "
                    End If
                    qry = qry & ")"
                    If clinic <> "" Then
                        qry = qry + " AND PBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND PBILLMAST.cu_CODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    qry = qry + " AND eclaimdenial.copay >= 0 "
                    qry = qry + "  UNION ALL "
                    ' PBILLMAST top-up denial lines for ranking.
                    qry = qry + "  SELECT  "
                    qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    qry = qry + "    PBILLMAST.BMD_DATE remdate "
                    qry = qry + "    ,PBILLMAST.BMC_SLNO Slno "
                    qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    qry = qry + ",eclaimdenial.inssubno "
                    qry = qry + ",eclaimdenial.ACTIVITYID "
                    qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                    qry = qry + "  FROM  "
                    qry = qry + "    PBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    eclaimdenial "
                    qry = qry + "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
                    qry = qry + "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND ECLAIMDENIAL.MODULE                    = 'PBL' "
                    qry = qry + " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "

                    qry = qry & "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                    qry = qry & "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                    qry = qry & "FROM eclaimfullypaid, "
                    qry = qry & "  ECLAIMDENIAL, "
                    qry = qry & "  PBILLMAST, "
                    qry = qry & "  eclaimremitance "
                    qry = qry & "WHERE eclaimfullypaid.MODULE = 'PBL' "
                    qry = qry & "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                    qry = qry & "AND eclaimfullypaid.BILLNO   =SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) "
                    qry = qry & "  || PBILLMAST.BM_NO "
                    qry = qry & "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                    qry = qry & " AND nvl(eclaimfullypaid.ECC_TOPUPCLAIM,'N') ='Y' "
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    If clinic <> "" Then
                        qry = qry + " AND PBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND PBILLMAST.BMC_COPAYDED_CUCODE  in(" & customer & ") "
                    End If
                    qry = qry & ")"
                    If clinic <> "" Then
                        qry = qry + " AND PBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND PBILLMAST.BMC_COPAYDED_CUCODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    qry = qry + " AND eclaimdenial.copay >= 0 "
                    qry = qry + "  UNION ALL "
                    ' Fully paid PBILLMAST rows for ranking, each with a RejectedAmt of zero.
                    qry = qry + "  SELECT  "
                    qry = qry + "    0 RejectedAmt, "
                    qry = qry + "    PBILLMAST.BMD_DATE remdate "
                    qry = qry + "    ,PBILLMAST.BMC_SLNO Slno "
                    qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    qry = qry + ",ECLAIMFULLYPAID.inssubno "
                    qry = qry + ",eclaimfullypaid.ACTIVITYID "
                    qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    qry = qry + "  FROM  "
                    qry = qry + "    PBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    ECLAIMFULLYPAID "
                    qry = qry + "  WHERE ECLAIMFULLYPAID.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
                    qry = qry + "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND ECLAIMFULLYPAID.MODULE                    = 'PBL' "
                    qry = qry + " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='N' "
                    If clinic <> "" Then
                        qry = qry + " AND PBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND PBILLMAST.cu_CODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    ' Top-up fully paid PBILLMAST rows follow, matched to customers through
                    ' BMC_COPAYDED_CUCODE; both kinds of PBILLMAST fully paid row share partitions
                    ' with PBILLMAST denials.
                    qry = qry + "  UNION ALL "
                    qry = qry + "  SELECT  "
                    qry = qry + "    0 RejectedAmt, "
                    qry = qry + "    PBILLMAST.BMD_DATE remdate "
                    qry = qry + "    ,PBILLMAST.BMC_SLNO Slno "
                    qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    qry = qry + ",ECLAIMFULLYPAID.inssubno "
                    qry = qry + ",eclaimfullypaid.ACTIVITYID "
                    qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    qry = qry + "  FROM  "
                    qry = qry + "    PBILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    ECLAIMFULLYPAID "
                    qry = qry + "  WHERE ECLAIMFULLYPAID.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
                    qry = qry + "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                    qry = qry + "  AND ECLAIMFULLYPAID.MODULE                    = 'PBL' "
                    qry = qry + " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='Y' "
                    If clinic <> "" Then
                        qry = qry + " AND PBILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND PBILLMAST.BMC_COPAYDED_CUCODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    qry = qry + "  UNION ALL "
                    ' BILLMAST denial lines for ranking. The exclusion has no top-up test, because
                    ' BIL claims carry no split.
                    qry = qry + "  SELECT  "
                    qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    qry = qry + "    BILLMAST.BMD_DATE remdate "
                    qry = qry + "    ,BILLMAST.BMC_SLNO Slno "
                    qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    qry = qry + ",eclaimdenial.inssubno "
                    qry = qry + ",eclaimdenial.ACTIVITYID "
                    qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                    qry = qry + "  FROM  "
                    qry = qry + "    BILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    eclaimdenial "
                    qry = qry + "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (BILLMAST.BMC_SLNO, 1, 4) || BILLMAST.BM_NO"
                    qry = qry + "  AND eclaimdenial.rem_no                = eclaimremitance.rem_no "
                    qry = qry + "  AND ECLAIMDENIAL.MODULE                = 'BIL' "
                    ' BIL has no top-up flag, so this list is built from every fully paid BIL row
                    ' in range and removes a BIL denial whenever the same bill and activity was
                    ' also paid.
                    qry = qry & "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                    qry = qry & "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                    qry = qry & "FROM eclaimfullypaid, "
                    qry = qry & "  ECLAIMDENIAL, "
                    qry = qry & "  BILLMAST, "
                    qry = qry & "  eclaimremitance "
                    qry = qry & "WHERE eclaimfullypaid.MODULE = 'BIL' "
                    qry = qry & "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                    qry = qry & "AND eclaimfullypaid.BILLNO   =SUBSTR (BILLMAST.BMC_SLNO, 1, 4) "
                    qry = qry & "  || BILLMAST.BM_NO "
                    qry = qry & "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND BILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND BILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    If clinic <> "" Then
                        qry = qry + " AND BILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND BILLMAST.DO_CODE                        = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND BILLMAST.cu_CODE  in(" & customer & ") "
                    End If
                    qry = qry & ")"
                    If clinic <> "" Then
                        qry = qry + " AND BILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND BILLMAST.DO_CODE                        = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND BILLMAST.cu_CODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND BILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND BILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    qry = qry + " AND eclaimdenial.copay >= 0 "
                    qry = qry + "  UNION ALL "
                    qry = qry + "  SELECT  "
                    qry = qry + "    0 RejectedAmt, "
                    qry = qry + "    BILLMAST.BMD_DATE remdate "
                    qry = qry + "    ,BILLMAST.BMC_SLNO Slno "
                    qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    qry = qry + ",ECLAIMFULLYPAID.inssubno "
                    qry = qry + ",eclaimfullypaid.ACTIVITYID "
                    qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    qry = qry + "  FROM  "
                    qry = qry + "    BILLMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    ECLAIMFULLYPAID "
                    qry = qry + "  WHERE ECLAIMFULLYPAID.BILLNO= SUBSTR (BILLMAST.BMC_SLNO, 1, 4) || BILLMAST.BM_NO"
                    qry = qry + "  AND ECLAIMFULLYPAID.rem_no                = eclaimremitance.rem_no "
                    qry = qry + "  AND ECLAIMFULLYPAID.MODULE                = 'BIL' "
                    If clinic <> "" Then
                        qry = qry + " AND BILLMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND BILLMAST.DO_CODE                        = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND BILLMAST.cu_CODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND BILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND BILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    qry = qry + "  UNION ALL "
                    ' ReceiptMAST denial lines for ranking. The exclusion is built from fully paid
                    ' OPR rows.
                    qry = qry + "  SELECT  "
                    qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    qry = qry + "    ReceiptMAST.RPD_DATE remdate "
                    qry = qry + "    ,ReceiptMAST.RPC_SLNO Slno "
                    qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    qry = qry + ",eclaimdenial.inssubno "
                    qry = qry + ",eclaimdenial.ACTIVITYID "
                    qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                    qry = qry + "  FROM  "
                    qry = qry + "    ReceiptMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    eclaimdenial "
                    qry = qry + "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) || ReceiptMAST.RP_NO"
                    qry = qry + "  AND eclaimdenial.rem_no                = eclaimremitance.rem_no "
                    qry = qry + "  AND ECLAIMDENIAL.MODULE                = 'OPR' "
                    ' The OPR list is built from fully paid receipt lines joined through RPC_SLNO
                    ' and RP_NO, so only a paid line on the same receipt and activity removes an
                    ' OPR denial.
                    qry = qry & "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                    qry = qry & "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                    qry = qry & "FROM eclaimfullypaid, "
                    qry = qry & "  ECLAIMDENIAL, "
                    qry = qry & "  ReceiptMAST, "
                    qry = qry & "  eclaimremitance "
                    qry = qry & "WHERE eclaimfullypaid.MODULE = 'OPR' "
                    qry = qry & "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                    qry = qry & "AND eclaimfullypaid.BILLNO   =SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) "
                    qry = qry & "  || ReceiptMAST.RP_NO "
                    qry = qry & "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND ReceiptMAST.RPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ReceiptMAST.RPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    If clinic <> "" Then
                        qry = qry + " AND ReceiptMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND ReceiptMAST.DO_CODE                = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND ReceiptMAST.cu_CODE  in(" & customer & ") "
                    End If
                    qry = qry & ")"
                    If clinic <> "" Then
                        qry = qry + " AND ReceiptMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND ReceiptMAST.DO_CODE                = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND ReceiptMAST.cu_CODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND ReceiptMAST.RPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ReceiptMAST.RPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    qry = qry + " AND eclaimdenial.copay >= 0 "
                    qry = qry + "  UNION ALL "
                    ' Fully paid receipt rows are the last member of rnkdata for "All", so this
                    ' member ends without a separator before the two closing parentheses.
                    qry = qry + "  SELECT  "
                    qry = qry + "    0 RejectedAmt, "
                    qry = qry + "    ReceiptMAST.RPD_DATE remdate "
                    qry = qry + "    ,ReceiptMAST.RPC_SLNO Slno "
                    qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    qry = qry + ",ECLAIMFULLYPAID.inssubno "
                    qry = qry + ",eclaimfullypaid.ACTIVITYID "
                    qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    qry = qry + "  FROM  "
                    qry = qry + "    ReceiptMAST, "
                    qry = qry + "    eclaimremitance, "
                    qry = qry + "    ECLAIMFULLYPAID "
                    qry = qry + "  WHERE ECLAIMFULLYPAID.BILLNO= SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) || ReceiptMAST.RP_NO"
                    qry = qry + "  AND ECLAIMFULLYPAID.rem_no                = eclaimremitance.rem_no "
                    qry = qry + "  AND ECLAIMFULLYPAID.MODULE                = 'OPR' "
                    If clinic <> "" Then
                        qry = qry + " AND ReceiptMAST.MH_CODE  in(" & clinic & ") "
                    End If
                    If Docode <> "" Then
                        qry = qry + "  AND ReceiptMAST.DO_CODE                = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        qry = qry + " AND ReceiptMAST.cu_CODE  in(" & customer & ") "
                    End If
                    If SelCriter = "REM" Then
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        qry = qry + "  AND ReceiptMAST.RPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry + "  AND ReceiptMAST.RPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                End If

                ' The first parenthesis closes the union and the second closes the rnkdata CTE;
                ' the final select must follow both.
                qry = qry + "  ) "
                qry = qry + "  ) "
                ' Sums the denied amount of the kept rows for each month and pairs it with that
                ' month's single billtotal figure. Grouping by the total keeps it one value per
                ' month.
                qry = qry + "select to_char(remdate,'MONTH')remdate ,SUM(RejectedAmt) RejectedAmt,billtotal.total total, "
                ' The denied share of the month's total is truncated to two places, not rounded:
                ' 1,250 denied against 8,000 gives 15.625, returned as 15.62. If a month's total
                ' sums to exactly zero, Oracle raises a divide-by-zero error, the Catch logs it,
                ' and the caller gets Nothing. A month with no total row gets a null percentage
                ' instead.
                qry = qry + "  trunc(((SUM(RejectedAmt)/billtotal.total)*100),2) as percentage "
                ' Example: in one month the rank-1 rows hold denials of 300 and 150 and any number
                ' of fully paid zeros, so RejectedAmt is 450; if billtotal for that month is
                ' 3,000, percentage is 450 / 3,000 × 100 = 15.00.
                qry = qry + "FROM rnkdata,billtotal "
                ' Only the top-ranked rows of each bill and activity are summed; tied top rows are
                ' all kept.
                qry = qry + " WHERE  rnk=1  "
                ' This outer join keeps rnkdata as the driving side. A month with kept denial rows
                ' but no billtotal row still appears, with a null total and percentage. A month
                ' that has a total but no rnkdata rows does not appear.
                qry = qry + " and TO_CHAR(remdate,'MONTH')=billtotal.billdate(+) "
                ' Example of the resulting order: a range from November to the following February
                ' returns JANUARY, FEBRUARY, NOVEMBER, DECEMBER, because only the month name is
                ' kept.
                qry = qry + " GROUP BY to_char(remdate,'MONTH'),billtotal.total"
                ' Turns the padded month name back into a date so that rows come out January to
                ' December rather than in alphabetical order. TO_DATE of a month alone takes day
                ' one of that month in the current year, so the year of the data plays no part in
                ' the order.
                qry = qry + " ORDER BY to_date(remdate,'MONTH')"
            Else
                ' Credit Amount uses the same ranked denial rows as the claim branch, so the
                ' denied amounts agree between the two amount types. Only the total differs: it
                ' comes from the bills' credit columns instead of the claim tables.
                If amounttype = "Credit Amount" Then
                    ' The credit statement keeps the claim branch's layout: the same billtotal
                    ' header and month key, the same rnkdata and the same final select. Only the
                    ' members of this billtotal union differ.
                    qry = qry + "WITH billtotal AS "
                    qry = qry + "  (SELECT TO_CHAR(remdate,'MONTH')billdate, "
                    qry = qry + "    SUM(total)total "
                    qry = qry + "  FROM "
                    qry = qry + "  ( "
                    ' Credit members read the bill tables alone, with no claim, remittance or
                    ' admission join, so every credit-billed bill in the window counts toward the
                    ' total whether or not any claim line exists for it.
                    If modules = "IP" Or modules = "All" Then
                        qry = qry & "SELECT 0 RejectedAmt, "
                        qry = qry & "  DisBILLMAST.DMD_DATE remdate , "
                        qry = qry & "  DisBILLMAST.DMC_SLNO Slno , "
                        qry = qry & "  DisBILLMAST.DM_NO BILLNO , "
                        ' RejectedAmt and inssubno are constants here. They keep the row shape of
                        ' the claim branches, although only the date and total are read from
                        ' billtotal.
                        qry = qry & "  2 inssubno , "
                        ' DMN_CREDIT is the amount this member adds for the bill; NVL turns a
                        ' missing credit into zero, so the bill still yields a row but adds
                        ' nothing.
                        qry = qry & "  NVL(DisBILLMAST.DMN_CREDIT,0) total "
                        qry = qry & "FROM DisBILLMAST "
                        ' Only bills whose CACR flag is 'R' count toward the credit total. All
                        ' other bills stay out of the denominator.
                        qry = qry & "WHERE DisBILLMAST.DMC_CACR           ='R' "
                        If clinic <> "" Then
                            qry = qry + " AND DisBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND DisBILLMAST.CU_CODE  in(" & customer & ") "
                        End If
                        ' In this branch the total always uses the bill date. SelCriter moves only
                        ' the date filter of the denial rows below, so with "REM" a month's
                        ' numerator and denominator come from different date fields.
                        qry = qry & "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry & "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        ' A split bill appears in both members when both of its customer codes
                        ' pass the filter. Example: credit 800 and co-pay deducted credit 200 with
                        ' no customer filter adds 1,000 to its month; with a customer list naming
                        ' only its CU_CODE it adds 800.
                        qry = qry & "UNION ALL "
                        qry = qry & "SELECT 0 RejectedAmt, "
                        qry = qry & "  DisBILLMAST.DMD_DATE remdate , "
                        qry = qry & "  DisBILLMAST.DMC_SLNO Slno , "
                        qry = qry & "  DisBILLMAST.DM_NO BILLNO , "
                        qry = qry & "  2 inssubno , "
                        qry = qry & "  NVL(DisBILLMAST.DMN_COPAYDED_CREDIT,0)total "
                        qry = qry & "FROM DisBILLMAST "
                        ' The split member repeats the CACR test, so only a bill that is both
                        ' credit-billed and split adds its co-pay deducted credit. A split bill
                        ' with any other CACR value adds nothing to either member.
                        qry = qry & "WHERE DisBILLMAST.DMC_CACR                   ='R' "
                        ' A bill whose co-pay deducted split flag is 'Y' is read a second time
                        ' here, matched to the customer list through its co-pay deducted customer
                        ' code rather than CU_CODE.
                        qry = qry & "AND DisBILLMAST.DMC_COPAYDED_SPLIT='Y' "
                        If clinic <> "" Then
                            qry = qry + " AND DisBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND DisBILLMAST.DMC_COPAYDED_CUCODE  in(" & customer & ") "
                        End If
                        ' The split member uses the same bill-date window as the main one, so both
                        ' credits of a split bill land in the same month.
                        qry = qry & "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry & "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    ' For "OP" alone, billtotal holds only outpatient credit bills and rnkdata
                    ' only outpatient claim lines, so the percentage relates the two outpatient
                    ' figures.
                    If modules = "OP" Or modules = "All" Then
                        If modules = "All" Then
                            qry = qry & " UNION ALL "
                        End If
                        ' Outpatient credit-billed bills. The UNION ALL above is added only when
                        ' the IP rows came first.
                        qry = qry & "SELECT 0 RejectedAmt, "
                        qry = qry & "  OPBILLMAST.OPD_DATE remdate , "
                        qry = qry & "  OPBILLMAST.OPC_SLNO Slno , "
                        qry = qry & "  OPBILLMAST.OP_NO BILLNO , "
                        qry = qry & "  2 inssubno , "
                        ' OPN_CREDIT and OPC_CACR are written without a table prefix; they resolve
                        ' to opbillmast because it is the only table in this FROM.
                        qry = qry & "  NVL(OPN_CREDIT,0)total "
                        ' The table name is in lower case here. Oracle folds unquoted identifiers
                        ' to upper case, so it names the same table as OPBILLMAST elsewhere.
                        qry = qry & "FROM opbillmast "
                        qry = qry & "WHERE OPC_CACR           ='R' "
                        If clinic <> "" Then
                            qry = qry + " AND OPBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND OPBILLMAST.CU_CODE  in(" & customer & ") "
                        End If
                        qry = qry & "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry & "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry & "UNION ALL "
                        qry = qry & "SELECT 0 RejectedAmt, "
                        qry = qry & "  OPBILLMAST.OPD_DATE remdate , "
                        qry = qry & "  OPBILLMAST.OPC_SLNO Slno , "
                        qry = qry & "  OPBILLMAST.OP_NO BILLNO , "
                        qry = qry & "  2 inssubno , "
                        ' Split outpatient rows add the co-pay deducted credit rather than the
                        ' main credit.
                        qry = qry & "  NVL(OPN_COPAYDED_CREDIT,0)total "
                        qry = qry & "FROM opbillmast "
                        qry = qry & "WHERE OPC_CACR                   ='R' "
                        ' A split outpatient bill is read a second time, adding its co-pay
                        ' deducted credit under the co-pay deducted customer.
                        qry = qry & "AND OPBILLMAST.OPC_COPAYDED_SPLIT='Y' "
                        If clinic <> "" Then
                            qry = qry + " AND OPBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND OPBILLMAST.OPC_COPAYDED_CUCODE  in(" & customer & ") "
                        End If
                        qry = qry & "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry & "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

                    End If
                    If modules = "All" Then
                        qry = qry + "UNION ALL "
                        ' PBILLMAST credit-billed bills; these are read only for "All".
                        qry = qry & "SELECT 0 RejectedAmt, "
                        qry = qry & "    PBILLMAST.BMD_DATE remdate, "
                        qry = qry & "    PBILLMAST.BMC_SLNO Slno, "
                        qry = qry & "  PBILLMAST.BM_NO BILLNO , "
                        qry = qry & "  2 inssubno , "
                        ' BMN_CREDIT is unprefixed here and in the BILLMAST member; each resolves
                        ' to the single table named in its own FROM, PBILLMAST here and BILLMAST
                        ' below.
                        qry = qry & "  NVL(BMN_CREDIT,0)total "
                        qry = qry & "FROM PBILLMAST "
                        qry = qry & "WHERE BMC_CACR           ='R' "
                        If clinic <> "" Then
                            qry = qry + " AND PBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND PBILLMAST.CU_CODE  in(" & customer & ") "
                        End If
                        qry = qry & "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry & "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry & "UNION ALL "
                        ' Split PBILLMAST rows add the co-pay deducted credit under the co-pay
                        ' deducted customer.
                        qry = qry & "SELECT 0 RejectedAmt, "
                        qry = qry & "    PBILLMAST.BMD_DATE remdate, "
                        qry = qry & "    PBILLMAST.BMC_SLNO Slno, "
                        qry = qry & "  PBILLMAST.BM_NO BILLNO , "
                        qry = qry & "  2 inssubno , "
                        qry = qry & "  NVL(BMN_COPAYDED_CREDIT,0)total "
                        qry = qry & "FROM PBILLMAST "
                        qry = qry & "WHERE BMC_CACR           ='R' "
                        ' Split PBILLMAST bills are read twice, like split inpatient and
                        ' outpatient bills: once for BMN_CREDIT under CU_CODE and once for
                        ' BMN_COPAYDED_CREDIT under BMC_COPAYDED_CUCODE.
                        qry = qry & " AND BMC_COPAYDED_SPLIT='Y' "
                        If clinic <> "" Then
                            qry = qry + " AND PBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND PBILLMAST.BMC_COPAYDED_CUCODE  in(" & customer & ") "
                        End If
                        qry = qry & "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry & "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry & "UNION ALL "
                        ' BILLMAST credit-billed bills. They have no split row, so each counts
                        ' once.
                        qry = qry & "SELECT 0 RejectedAmt, "
                        qry = qry & "  BILLMAST.BMD_DATE remdate , "
                        qry = qry & "  BILLMAST.BMC_SLNO Slno , "
                        qry = qry & "  BILLMAST.BM_NO BILLNO , "
                        qry = qry & "  2 inssubno , "
                        qry = qry & "  NVL(BMN_CREDIT,0)total "
                        qry = qry & "FROM BILLMAST "
                        qry = qry & "WHERE BMC_CACR           ='R' "
                        If clinic <> "" Then
                            qry = qry + " AND BILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND BILLMAST.DO_CODE                        = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND BILLMAST.cu_CODE  in(" & customer & ") "
                        End If
                        qry = qry & "  AND BILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry & "  AND BILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry & "UNION ALL "
                        ' ReceiptMAST credit-billed receipts. They have no split row.
                        qry = qry & "SELECT 0 RejectedAmt, "
                        qry = qry & "  ReceiptMAST.RPD_DATE remdate , "
                        qry = qry & "  ReceiptMAST.RPC_SLNO Slno , "
                        qry = qry & "  ReceiptMAST.RP_NO BILLNO , "
                        qry = qry & "  2 inssubno , "
                        qry = qry & "  NVL(RPN_CREDIT,0)total "
                        qry = qry & "FROM ReceiptMAST "
                        qry = qry & "WHERE RPC_CACR           ='R' "
                        If clinic <> "" Then
                            qry = qry + " AND ReceiptMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND ReceiptMAST.DO_CODE                = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND ReceiptMAST.cu_CODE  in(" & customer & ") "
                        End If
                        qry = qry & "  AND ReceiptMAST.RPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        qry = qry & "  AND ReceiptMAST.RPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

                    End If
                    ' Closes the credit union. The grouping, the comma and the rnkdata header that
                    ' follow are the same text as in the claim branch.
                    qry = qry + "  ) "
                    qry = qry + "  GROUP BY TO_CHAR(remdate,'MONTH') "
                    qry = qry + "  ),"
                    qry = qry & " rnkdata AS  ( "
                    qry = qry & " SELECT remdate, "
                    qry = qry & "  RejectedAmt, "
                    qry = qry & "inssubno,"
                    qry = qry & "BILLNO, "
                    qry = qry & "total, "
                    ' The ranking expression repeats the claim branch's text. A change to its
                    ' partition or ordering there has to be made here too, or the two amount types
                    ' will report different denied amounts for the same filters.
                    qry = qry & " rank() over (partition BY BILLNO,ACTIVITYID order by RejectedAmt,ACTIVITYID,inssubno DESC ) rnk "
                    qry = qry & "FROM "
                    qry = qry & "  ( "
                    ' These rnkdata rows repeat those of the claim branch exactly, so that both
                    ' amount types report the same denied amounts.
                    If modules = "IP" Or modules = "All" Then
                        qry = qry + "SELECT  "
                        qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                        qry = qry + "    DisBILLMAST.DMD_DATE remdate "
                        qry = qry + "    ,DisBILLMAST.DMC_SLNO Slno "
                        qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                        qry = qry + ",eclaimdenial.inssubno "
                        qry = qry + ",eclaimdenial.ACTIVITYID "
                        qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                        qry = qry + "  FROM  "
                        qry = qry + "    DisBILLMAST, "
                        qry = qry + "    eclaimremitance, "
                        qry = qry + "    eclaimdenial, "
                        qry = qry + "    IPADMISS "
                        qry = qry + " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                        qry = qry + "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                        qry = qry + "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                        qry = qry + "  AND ECLAIMDENIAL.MODULE                    = 'IPC' "
                        qry = qry + " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "

                        qry = qry & "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                        qry = qry & "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                        qry = qry & "FROM eclaimfullypaid, "
                        qry = qry & "  ECLAIMDENIAL, "
                        qry = qry & "  DisBILLMAST, "
                        qry = qry & "  eclaimremitance "
                        qry = qry & "WHERE eclaimfullypaid.MODULE = 'IPC' "
                        qry = qry & "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                        qry = qry & "AND eclaimfullypaid.BILLNO   =SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) "
                        qry = qry & "  || DisBILLMAST.DM_NO "
                        qry = qry & "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                        qry = qry & " AND nvl(eclaimfullypaid.ECC_TOPUPCLAIM,'N') ='N' "
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        If clinic <> "" Then
                            qry = qry + " AND DisBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND DisBILLMAST.cu_CODE  in(" & customer & ") "
                        End If
                        qry = qry & ")"
                        If clinic <> "" Then
                            qry = qry + " AND DisBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND DisBILLMAST.cu_CODE  in(" & customer & ") "
                        End If
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        qry = qry + " AND eclaimdenial.copay >= 0 "
                        qry = qry + " UNION ALL "
                        qry = qry + "SELECT  "
                        qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                        qry = qry + "    DisBILLMAST.DMD_DATE remdate "
                        qry = qry + "    ,DisBILLMAST.DMC_SLNO Slno "
                        qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                        qry = qry + ",eclaimdenial.inssubno "
                        qry = qry + ",eclaimdenial.ACTIVITYID "
                        qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                        qry = qry + "  FROM  "
                        qry = qry + "    DisBILLMAST, "
                        qry = qry + "    eclaimremitance, "
                        qry = qry + "    eclaimdenial, "
                        qry = qry + "    IPADMISS "
                        qry = qry + " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                        qry = qry + "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                        qry = qry + "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                        qry = qry + "  AND ECLAIMDENIAL.MODULE                    = 'IPC' "
                        qry = qry + " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "
                        qry = qry & "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                        qry = qry & "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                        qry = qry & "FROM eclaimfullypaid, "
                        qry = qry & "  ECLAIMDENIAL, "
                        qry = qry & "  DisBILLMAST, "
                        qry = qry & "  eclaimremitance "
                        qry = qry & "WHERE eclaimfullypaid.MODULE = 'IPC' "
                        qry = qry & "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                        qry = qry & "AND eclaimfullypaid.BILLNO   =SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) "
                        qry = qry & "  || DisBILLMAST.DM_NO "
                        qry = qry & "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                        qry = qry & " AND nvl(eclaimfullypaid.ECC_TOPUPCLAIM,'N') ='Y' "
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        If clinic <> "" Then
                            qry = qry + " AND DisBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND DisBILLMAST.DMC_COPAYDED_CUCODE  in(" & customer & ") "
                        End If
                        qry = qry & ")"
                        If clinic <> "" Then
                            qry = qry + " AND DisBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND DisBILLMAST.DMC_COPAYDED_CUCODE  in(" & customer & ") "
                        End If
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        qry = qry + " AND eclaimdenial.copay >= 0 "
                        qry = qry + " UNION ALL "
                        qry = qry + "SELECT  "
                        qry = qry + "    0 RejectedAmt, "
                        qry = qry + "    DisBILLMAST.DMD_DATE remdate "
                        qry = qry + "    ,DisBILLMAST.DMC_SLNO Slno "
                        qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                        qry = qry + ",ECLAIMFULLYPAID.inssubno "
                        qry = qry + ",eclaimfullypaid.ACTIVITYID "
                        qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                        qry = qry + "  FROM  "
                        qry = qry + "    DisBILLMAST, "
                        qry = qry + "    eclaimremitance, "
                        qry = qry + "    ECLAIMFULLYPAID, "
                        qry = qry + "    IPADMISS "
                        qry = qry + " WHERE ECLAIMFULLYPAID.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                        qry = qry + "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                        qry = qry + "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                        qry = qry + "  AND ECLAIMFULLYPAID.MODULE                    = 'IPC' "
                        qry = qry + " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='N' "
                        If clinic <> "" Then
                            qry = qry + " AND DisBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND DisBILLMAST.cu_CODE  in(" & customer & ") "
                        End If
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        qry = qry + " UNION ALL "
                        qry = qry + "SELECT  "
                        qry = qry + "    0 RejectedAmt, "
                        qry = qry + "    DisBILLMAST.DMD_DATE remdate "
                        qry = qry + "    ,DisBILLMAST.DMC_SLNO Slno "
                        qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                        qry = qry + ",ECLAIMFULLYPAID.inssubno "
                        qry = qry + ",eclaimfullypaid.ACTIVITYID "
                        qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                        qry = qry + "  FROM  "
                        qry = qry + "    DisBILLMAST, "
                        qry = qry + "    eclaimremitance, "
                        qry = qry + "    ECLAIMFULLYPAID, "
                        qry = qry + "    IPADMISS "
                        qry = qry + " WHERE ECLAIMFULLYPAID.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                        qry = qry + "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                        qry = qry + "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                        qry = qry + "  AND ECLAIMFULLYPAID.MODULE                    = 'IPC' "
                        qry = qry + " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='Y' "
                        If clinic <> "" Then
                            qry = qry + " AND DisBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND DisBILLMAST.DMC_COPAYDED_CUCODE  in(" & customer & ") "
                        End If
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                    End If
                    If modules = "OP" Or modules = "All" Then
                        If modules = "All" Then
                            qry = qry & " UNION ALL "
                        End If
                        qry = qry + "  SELECT  "
                        qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                        qry = qry + "    OPBILLMAST.OPD_DATE remdate "
                        qry = qry + "    ,OPBILLMAST.OPC_SLNO Slno "
                        qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                        qry = qry + ",eclaimdenial.inssubno "
                        qry = qry + ",eclaimdenial.ACTIVITYID "
                        qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                        qry = qry + "  FROM  "
                        qry = qry + "    OPBILLMAST, "
                        qry = qry + "    eclaimremitance, "
                        qry = qry + "    eclaimdenial "
                        qry = qry + " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                        qry = qry + "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                        qry = qry + "  AND ECLAIMDENIAL.MODULE                    = 'OPC' "
                        qry = qry + " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "
                        qry = qry & "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                        qry = qry & "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                        qry = qry & "FROM eclaimfullypaid, "
                        qry = qry & "  ECLAIMDENIAL, "
                        qry = qry & "  OPBILLMAST, "
                        qry = qry & "  eclaimremitance "
                        qry = qry & "WHERE eclaimfullypaid.MODULE = 'OPC' "
                        qry = qry & "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                        qry = qry & "AND eclaimfullypaid.BILLNO   =SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) "
                        qry = qry & "  || OPBILLMAST.OP_NO "
                        qry = qry & "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                        qry = qry & " AND nvl(eclaimfullypaid.ECC_TOPUPCLAIM,'N') ='N' "
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        If clinic <> "" Then
                            qry = qry + " AND OPBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND OPBILLMAST.cu_CODE  in(" & customer & ") "
                        End If
                        qry = qry & ")"
                        If clinic <> "" Then
                            qry = qry + " AND OPBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND OPBILLMAST.cu_CODE  in(" & customer & ") "
                        End If
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        qry = qry + " AND eclaimdenial.copay >= 0 "
                        qry = qry + " UNION ALL "
                        qry = qry + "  SELECT  "
                        qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                        qry = qry + "    OPBILLMAST.OPD_DATE remdate "
                        qry = qry + "    ,OPBILLMAST.OPC_SLNO Slno "
                        qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                        qry = qry + ",eclaimdenial.inssubno "
                        qry = qry + ",eclaimdenial.ACTIVITYID "
                        qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                        qry = qry + "  FROM  "
                        qry = qry + "    OPBILLMAST, "
                        qry = qry + "    eclaimremitance, "
                        qry = qry + "    eclaimdenial "
                        qry = qry + " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                        qry = qry + "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                        qry = qry + "  AND ECLAIMDENIAL.MODULE                    = 'OPC' "
                        qry = qry + " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "
                        qry = qry & "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                        qry = qry & "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                        qry = qry & "FROM eclaimfullypaid, "
                        qry = qry & "  ECLAIMDENIAL, "
                        qry = qry & "  OPBILLMAST, "
                        qry = qry & "  eclaimremitance "
                        qry = qry & "WHERE eclaimfullypaid.MODULE = 'OPC' "
                        qry = qry & "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                        qry = qry & "AND eclaimfullypaid.BILLNO   =SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) "
                        qry = qry & "  || OPBILLMAST.OP_NO "
                        qry = qry & "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                        qry = qry & " AND nvl(eclaimfullypaid.ECC_TOPUPCLAIM,'N') ='Y' "
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        If clinic <> "" Then
                            qry = qry + " AND OPBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND OPBILLMAST.OPC_COPAYDED_CUCODE  in(" & customer & ") "
                        End If
                        qry = qry & ")"
                        If clinic <> "" Then
                            qry = qry + " AND OPBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND OPBILLMAST.OPC_COPAYDED_CUCODE  in(" & customer & ") "
                        End If
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        qry = qry + " AND eclaimdenial.copay >= 0 "
                        qry = qry + " UNION ALL "
                        qry = qry + "  SELECT  "
                        qry = qry + "    0 RejectedAmt, "
                        qry = qry + "    OPBILLMAST.OPD_DATE remdate "
                        qry = qry + "    ,OPBILLMAST.OPC_SLNO Slno "
                        qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                        qry = qry + ",ECLAIMFULLYPAID.inssubno "
                        qry = qry + ",eclaimfullypaid.ACTIVITYID "
                        qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                        qry = qry + "  FROM  "
                        qry = qry + "    OPBILLMAST, "
                        qry = qry + "    eclaimremitance, "
                        qry = qry + "    ECLAIMFULLYPAID "
                        qry = qry + " WHERE ECLAIMFULLYPAID.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                        qry = qry + "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                        qry = qry + "  AND ECLAIMFULLYPAID.MODULE                    = 'OPC' "
                        qry = qry + " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='N' "
                        If clinic <> "" Then
                            qry = qry + " AND OPBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND OPBILLMAST.cu_CODE  in(" & customer & ") "
                        End If
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        qry = qry + " UNION ALL "
                        qry = qry + "  SELECT  "
                        qry = qry + "    0 RejectedAmt, "
                        qry = qry + "    OPBILLMAST.OPD_DATE remdate "
                        qry = qry + "    ,OPBILLMAST.OPC_SLNO Slno "
                        qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                        qry = qry + ",ECLAIMFULLYPAID.inssubno "
                        qry = qry + ",eclaimfullypaid.ACTIVITYID "
                        qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                        qry = qry + "  FROM  "
                        qry = qry + "    OPBILLMAST, "
                        qry = qry + "    eclaimremitance, "
                        qry = qry + "    ECLAIMFULLYPAID "
                        qry = qry + " WHERE ECLAIMFULLYPAID.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                        qry = qry + "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                        qry = qry + "  AND ECLAIMFULLYPAID.MODULE                    = 'OPC' "
                        qry = qry + " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='Y' "
                        If clinic <> "" Then
                            qry = qry + " AND OPBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND OPBILLMAST.OPC_COPAYDED_CUCODE  in(" & customer & ") "
                        End If
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                    End If
                    ' For "All", PBILLMAST, BILLMAST and receipt denials are ranked exactly as in
                    ' the claim branch, while this statement's billtotal counts those tables'
                    ' credit-billed bills instead of their claim lines.
                    If modules = "All" Then
                        qry = qry + "  UNION ALL "
                        qry = qry + "  SELECT  "
                        qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                        qry = qry + "    PBILLMAST.BMD_DATE remdate "
                        qry = qry + "    ,PBILLMAST.BMC_SLNO Slno "
                        qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                        qry = qry + ",eclaimdenial.inssubno "
                        qry = qry + ",eclaimdenial.ACTIVITYID "
                        qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                        qry = qry + "  FROM  "
                        qry = qry + "    PBILLMAST, "
                        qry = qry + "    eclaimremitance, "
                        qry = qry + "    eclaimdenial "
                        qry = qry + "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
                        qry = qry + "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                        qry = qry + "  AND ECLAIMDENIAL.MODULE                    = 'PBL' "
                        qry = qry + " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "

                        qry = qry & "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                        qry = qry & "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                        qry = qry & "FROM eclaimfullypaid, "
                        qry = qry & "  ECLAIMDENIAL, "
                        qry = qry & "  PBILLMAST, "
                        qry = qry & "  eclaimremitance "
                        qry = qry & "WHERE eclaimfullypaid.MODULE = 'PBL' "
                        qry = qry & "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                        qry = qry & "AND eclaimfullypaid.BILLNO   =SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) "
                        qry = qry & "  || PBILLMAST.BM_NO "
                        qry = qry & "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                        qry = qry & " AND nvl(eclaimfullypaid.ECC_TOPUPCLAIM,'N') ='N' "
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        If clinic <> "" Then
                            qry = qry + " AND PBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND PBILLMAST.cu_CODE  in(" & customer & ") "
                        End If
                        qry = qry & ")"
                        If clinic <> "" Then
                            qry = qry + " AND PBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND PBILLMAST.cu_CODE  in(" & customer & ") "
                        End If
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        qry = qry + " AND eclaimdenial.copay >= 0 "
                        qry = qry + "  UNION ALL "
                        qry = qry + "  SELECT  "
                        qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                        qry = qry + "    PBILLMAST.BMD_DATE remdate "
                        qry = qry + "    ,PBILLMAST.BMC_SLNO Slno "
                        qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                        qry = qry + ",eclaimdenial.inssubno "
                        qry = qry + ",eclaimdenial.ACTIVITYID "
                        qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                        qry = qry + "  FROM  "
                        qry = qry + "    PBILLMAST, "
                        qry = qry + "    eclaimremitance, "
                        qry = qry + "    eclaimdenial "
                        qry = qry + "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
                        qry = qry + "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                        qry = qry + "  AND ECLAIMDENIAL.MODULE                    = 'PBL' "
                        qry = qry + " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "
                        qry = qry & "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                        qry = qry & "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                        qry = qry & "FROM eclaimfullypaid, "
                        qry = qry & "  ECLAIMDENIAL, "
                        qry = qry & "  PBILLMAST, "
                        qry = qry & "  eclaimremitance "
                        qry = qry & "WHERE eclaimfullypaid.MODULE = 'PBL' "
                        qry = qry & "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                        qry = qry & "AND eclaimfullypaid.BILLNO   =SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) "
                        qry = qry & "  || PBILLMAST.BM_NO "
                        qry = qry & "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                        qry = qry & " AND nvl(eclaimfullypaid.ECC_TOPUPCLAIM,'N') ='Y' "
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        If clinic <> "" Then
                            qry = qry + " AND PBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND PBILLMAST.BMC_COPAYDED_CUCODE  in(" & customer & ") "
                        End If
                        qry = qry & ")"
                        If clinic <> "" Then
                            qry = qry + " AND PBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND PBILLMAST.BMC_COPAYDED_CUCODE  in(" & customer & ") "
                        End If
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        qry = qry + " AND eclaimdenial.copay >= 0 "
                        qry = qry + "  UNION ALL "
                        qry = qry + "  SELECT  "
                        qry = qry + "    0 RejectedAmt, "
                        qry = qry + "    PBILLMAST.BMD_DATE remdate "
                        qry = qry + "    ,PBILLMAST.BMC_SLNO Slno "
                        qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                        qry = qry + ",ECLAIMFULLYPAID.inssubno "
                        qry = qry + ",eclaimfullypaid.ACTIVITYID "
                        qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                        qry = qry + "  FROM  "
                        qry = qry + "    PBILLMAST, "
                        qry = qry + "    eclaimremitance, "
                        qry = qry + "    ECLAIMFULLYPAID "
                        qry = qry + "  WHERE ECLAIMFULLYPAID.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
                        qry = qry + "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                        qry = qry + "  AND ECLAIMFULLYPAID.MODULE                    = 'PBL' "
                        qry = qry + " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='N' "
                        If clinic <> "" Then
                            qry = qry + " AND PBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND PBILLMAST.cu_CODE  in(" & customer & ") "
                        End If
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        qry = qry + "  UNION ALL "
                        qry = qry + "  SELECT  "
                        qry = qry + "    0 RejectedAmt, "
                        qry = qry + "    PBILLMAST.BMD_DATE remdate "
                        qry = qry + "    ,PBILLMAST.BMC_SLNO Slno "
                        qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                        qry = qry + ",ECLAIMFULLYPAID.inssubno "
                        qry = qry + ",eclaimfullypaid.ACTIVITYID "
                        qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                        qry = qry + "  FROM  "
                        qry = qry + "    PBILLMAST, "
                        qry = qry + "    eclaimremitance, "
                        qry = qry + "    ECLAIMFULLYPAID "
                        qry = qry + "  WHERE ECLAIMFULLYPAID.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
                        qry = qry + "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                        qry = qry + "  AND ECLAIMFULLYPAID.MODULE                    = 'PBL' "
                        qry = qry + " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='Y' "
                        If clinic <> "" Then
                            qry = qry + " AND PBILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND PBILLMAST.BMC_COPAYDED_CUCODE  in(" & customer & ") "
                        End If
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        qry = qry + "  UNION ALL "
                        qry = qry + "  SELECT  "
                        qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                        qry = qry + "    BILLMAST.BMD_DATE remdate "
                        qry = qry + "    ,BILLMAST.BMC_SLNO Slno "
                        qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                        qry = qry + ",eclaimdenial.inssubno "
                        qry = qry + ",eclaimdenial.ACTIVITYID "
                        qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                        qry = qry + "  FROM  "
                        qry = qry + "    BILLMAST, "
                        qry = qry + "    eclaimremitance, "
                        qry = qry + "    eclaimdenial "
                        qry = qry + "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (BILLMAST.BMC_SLNO, 1, 4) || BILLMAST.BM_NO"
                        qry = qry + "  AND eclaimdenial.rem_no                = eclaimremitance.rem_no "
                        qry = qry + "  AND ECLAIMDENIAL.MODULE                = 'BIL' "
                        qry = qry & "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                        qry = qry & "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                        qry = qry & "FROM eclaimfullypaid, "
                        qry = qry & "  ECLAIMDENIAL, "
                        qry = qry & "  BILLMAST, "
                        qry = qry & "  eclaimremitance "
                        qry = qry & "WHERE eclaimfullypaid.MODULE = 'BIL' "
                        qry = qry & "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                        qry = qry & "AND eclaimfullypaid.BILLNO   =SUBSTR (BILLMAST.BMC_SLNO, 1, 4) "
                        qry = qry & "  || BILLMAST.BM_NO "
                        qry = qry & "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND BILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND BILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        If clinic <> "" Then
                            qry = qry + " AND BILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND BILLMAST.DO_CODE                        = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND BILLMAST.cu_CODE  in(" & customer & ") "
                        End If
                        qry = qry & ")"
                        If clinic <> "" Then
                            qry = qry + " AND BILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND BILLMAST.DO_CODE                        = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND BILLMAST.cu_CODE  in(" & customer & ") "
                        End If
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND BILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND BILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        qry = qry + " AND eclaimdenial.copay >= 0 "
                        qry = qry + "  UNION ALL "
                        qry = qry + "  SELECT  "
                        qry = qry + "    0 RejectedAmt, "
                        qry = qry + "    BILLMAST.BMD_DATE remdate "
                        qry = qry + "    ,BILLMAST.BMC_SLNO Slno "
                        qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                        qry = qry + ",ECLAIMFULLYPAID.inssubno "
                        qry = qry + ",eclaimfullypaid.ACTIVITYID "
                        qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                        qry = qry + "  FROM  "
                        qry = qry + "    BILLMAST, "
                        qry = qry + "    eclaimremitance, "
                        qry = qry + "    ECLAIMFULLYPAID "
                        qry = qry + "  WHERE ECLAIMFULLYPAID.BILLNO= SUBSTR (BILLMAST.BMC_SLNO, 1, 4) || BILLMAST.BM_NO"
                        qry = qry + "  AND ECLAIMFULLYPAID.rem_no                = eclaimremitance.rem_no "
                        qry = qry + "  AND ECLAIMFULLYPAID.MODULE                = 'BIL' "
                        If clinic <> "" Then
                            qry = qry + " AND BILLMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND BILLMAST.DO_CODE                        = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND BILLMAST.cu_CODE  in(" & customer & ") "
                        End If
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND BILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND BILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        qry = qry + "  UNION ALL "
                        qry = qry + "  SELECT  "
                        qry = qry + "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                        qry = qry + "    ReceiptMAST.RPD_DATE remdate "
                        qry = qry + "    ,ReceiptMAST.RPC_SLNO Slno "
                        qry = qry + "    ,ECLAIMDENIAL.BILLNO BILLNO "
                        qry = qry + ",eclaimdenial.inssubno "
                        qry = qry + ",eclaimdenial.ACTIVITYID "
                        qry = qry + ",(NVL (ECLAIMDENIAL.NETAMOUNT, 0)+nvl(eclaimdenial.copay,0))total "
                        qry = qry + "  FROM  "
                        qry = qry + "    ReceiptMAST, "
                        qry = qry + "    eclaimremitance, "
                        qry = qry + "    eclaimdenial "
                        qry = qry + "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) || ReceiptMAST.RP_NO"
                        qry = qry + "  AND eclaimdenial.rem_no                = eclaimremitance.rem_no "
                        qry = qry + "  AND ECLAIMDENIAL.MODULE                = 'OPR' "
                        qry = qry & "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN "
                        qry = qry & "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID "
                        qry = qry & "FROM eclaimfullypaid, "
                        qry = qry & "  ECLAIMDENIAL, "
                        qry = qry & "  ReceiptMAST, "
                        qry = qry & "  eclaimremitance "
                        qry = qry & "WHERE eclaimfullypaid.MODULE = 'OPR' "
                        qry = qry & "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno "
                        qry = qry & "AND eclaimfullypaid.BILLNO   =SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) "
                        qry = qry & "  || ReceiptMAST.RP_NO "
                        qry = qry & "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND ReceiptMAST.RPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ReceiptMAST.RPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        If clinic <> "" Then
                            qry = qry + " AND ReceiptMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND ReceiptMAST.DO_CODE                = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND ReceiptMAST.cu_CODE  in(" & customer & ") "
                        End If
                        qry = qry & ")"
                        If clinic <> "" Then
                            qry = qry + " AND ReceiptMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND ReceiptMAST.DO_CODE                = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND ReceiptMAST.cu_CODE  in(" & customer & ") "
                        End If
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND ReceiptMAST.RPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ReceiptMAST.RPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        qry = qry + " AND eclaimdenial.copay >= 0 "
                        qry = qry + "  UNION ALL "
                        qry = qry + "  SELECT  "
                        qry = qry + "    0 RejectedAmt, "
                        qry = qry + "    ReceiptMAST.RPD_DATE remdate "
                        qry = qry + "    ,ReceiptMAST.RPC_SLNO Slno "
                        qry = qry + "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                        qry = qry + ",ECLAIMFULLYPAID.inssubno "
                        qry = qry + ",eclaimfullypaid.ACTIVITYID "
                        qry = qry + ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                        qry = qry + "  FROM  "
                        qry = qry + "    ReceiptMAST, "
                        qry = qry + "    eclaimremitance, "
                        qry = qry + "    ECLAIMFULLYPAID "
                        qry = qry + "  WHERE ECLAIMFULLYPAID.BILLNO= SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) || ReceiptMAST.RP_NO"
                        qry = qry + "  AND ECLAIMFULLYPAID.rem_no                = eclaimremitance.rem_no "
                        qry = qry + "  AND ECLAIMFULLYPAID.MODULE                = 'OPR' "
                        If clinic <> "" Then
                            qry = qry + " AND ReceiptMAST.MH_CODE  in(" & clinic & ") "
                        End If
                        If Docode <> "" Then
                            qry = qry + "  AND ReceiptMAST.DO_CODE                = '" & Docode & "' "
                        End If
                        If customer <> "" Then
                            qry = qry + " AND ReceiptMAST.cu_CODE  in(" & customer & ") "
                        End If
                        If SelCriter = "REM" Then
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            qry = qry + "  AND ReceiptMAST.RPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            qry = qry + "  AND ReceiptMAST.RPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                    End If
                    qry = qry & "  ) "
                    qry = qry + "  ) "
                    ' The same monthly denied sum as the claim branch, divided here by the month's
                    ' credit-billed total. A month with no credit-billed bills gets a null total
                    ' and percentage.
                    qry = qry + "select to_char(remdate,'MONTH')remdate ,SUM(RejectedAmt) RejectedAmt,billtotal.total total, "
                    ' The numerator comes from the claim tables and the denominator from the
                    ' bills' credit columns, so a month whose denied claim amounts exceed its
                    ' credit-billed total gets a percentage above 100.
                    qry = qry + "  trunc(((SUM(RejectedAmt)/billtotal.total)*100),2) as percentage "
                    qry = qry + "FROM rnkdata,billtotal "
                    qry = qry + " WHERE  rnk=1  "
                    qry = qry + " and TO_CHAR(remdate,'MONTH')=billtotal.billdate(+) "
                    qry = qry + " GROUP BY to_char(remdate,'MONTH'),billtotal.total"
                    qry = qry + " ORDER BY to_date(remdate,'MONTH')"
                End If

            End If

            ' With an unknown amount type the text is empty here, so ExecuteReader throws and the
            ' method returns Nothing.
            myCmd.CommandText = qry
            ' Using closes the reader before the table is returned. Load takes the columns
            ' remdate, RejectedAmt, total and percentage from the final select.
            Using dr As OleDbDataReader = myCmd.ExecuteReader()
                ' When the statement returns no months, Load still creates the four columns, so
                ' the caller gets a table with columns and no rows.
                mydt.Load(dr)
            End Using
            ' This close runs only on success. Dispose in the Finally block closes the connection
            ' on every path.
            myConnection.Close()
            ' mydt is returned only after the reader has been fully read and closed, so the caller
            ' receives a disconnected DataTable that no longer needs the connection.
            Return mydt
        Catch ex As Exception
            ' The log entry reads HttpContext.Current.Request, so this handler needs a live
            ' ASP.NET request. Outside one, this logging line throws, and that exception leaves
            ' the method instead of Nothing being returned.
            mySettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Logs the query text built so far. After a rejected list it is still empty, because
            ' the check runs before any text is added.
            mySettings.SaveTextToFile(qry, Nothing, "", "")
            ' Every failure, from a bad list or unknown option to a database error, reaches the
            ' caller only as Nothing. Callers must test for it before using the table.
            Return Nothing
        Finally
            ' The Finally block runs after the Catch has returned too, so the command and
            ' connection are released however the method ends.
            myCmd.Dispose()
            myConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns True when the text is empty or a comma-separated list of SQL literals, each either a
    ''' single-quoted string or a plain decimal number. For example, "'A1', 'B2'" and "12,-3.5"
    ''' pass, while "'A1'," with a trailing comma, "1e5" and ".5" fail.
    ''' </summary>
    Private Shared Function IsSqlLiteralList(ByVal value As String) As Boolean
        ' An empty value or Nothing counts as valid because every caller adds no IN clause when
        ' the list is empty.
        If String.IsNullOrEmpty(value) Then Return True
        ' Inside quotes any character except a quote may appear, and a quote only as a doubled
        ' pair, so a lone quote cannot end the string early. A number may start with a minus sign,
        ' and a fractional part needs digits on both sides of the dot.
        Const item As String = "(?:'(?:[^']|'')*'|-?[0-9]+(?:\.[0-9]+)?)"
        ' The pattern is anchored at both ends, so the whole value must be a list. Spaces around
        ' items and commas are allowed. In .NET the closing $ also matches before one final line
        ' feed, so a value ending in a single newline still passes.
        Return Regex.IsMatch(value, "^\s*" & item & "\s*(?:,\s*" & item & "\s*)*$")
    End Function
End Class
