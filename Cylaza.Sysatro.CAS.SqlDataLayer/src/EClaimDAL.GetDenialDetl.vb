' Builds and runs one Oracle query through OLE DB that lists, per bill, the reconciliation figures
' for an e-claim reference and remittance. There are three kinds of figure: copay amounts on
' denied claim lines, net amounts on fully paid lines, and the unsettled balance of lines flagged
' for collection. GetDenialdetl chooses one of five query shapes from the Modules code, each
' joining the claim tables to that module's own bill master. It appends SQL text and positional
' parameters side by side so they stay in step. Results come back as a DataTable, or as Nothing
' after the error is logged.
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Web
Imports System.Web.UI

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page

#Region "Claim_Reconciliation"

    ''' <summary>
    ''' Modules picks the query shape: BIL, OPC, OPR, PBL or IPC. Any other value leaves strsql
    ''' empty. strferenceno filters REFERENCENO in every sub-query, but remno filters REM_NO only in
    ''' the sub-queries over lines whose PRPC_COLLECTION is 'N'. cuscode is compared with the bill
    ''' master's customer column, or with its copay-deducted customer column in the second sub-query
    ''' of each pair for OPC, PBL and IPC. PayDate1 and chkexneg take effect only when chkrej is
    ''' False. chkrej True switches to the rejection view.
    ''' </summary>
    Public Function GetDenialdetl(ByVal Modules As String, ByVal cuscode As String, ByVal PayDate1 As Date, _
                       ByVal remno As String, ByVal strferenceno As String, ByVal chkrej As Boolean, ByVal chkexneg As Boolean) As DataTable
        ' AppSettings is created before the Try because the Catch also uses it to write the error
        ' log. Inside the Try it supplies the connection string.
        Dim MySettings As New AppSettings
        ' The connection and command are declared outside the Try so the Finally can dispose both,
        ' even when opening the connection or building the SQL throws part-way through.
        Dim MyOledbConnection As New OleDbConnection
        Dim MyOledbCommand As New OleDbCommand
        ' Load fills this table at the end of the Try, and it is returned only on success. Every
        ' failure path returns Nothing instead, so callers have to test for Nothing as well as for
        ' an empty table.
        Dim dtbilldetl As New DataTable
        ' Each module branch below overwrites this text with its first assignment. If Modules
        ' matches none of the five codes, the text stays empty, ExecuteReader rejects the empty
        ' command, and the Catch logs the error and returns Nothing.
        Dim strsql As String = ""
        Try
            ' The connection is opened before any SQL is built. A connection failure therefore
            ' reaches the Catch before GetMultihosp or the session is consulted.
            MyOledbConnection.ConnectionString = MySettings.GetConnectionString()
            MyOledbConnection.Open()
            ' OLE DB binds "?" markers by position, not by name, so every AddWithValue below must
            ' be called in exactly the order in which its "?" appears in the finished text. Each
            ' fragment is appended and its parameter added straight after it. Example: BIL with
            ' chkrej False and Multihosp "Y" ends with fourteen markers and fourteen parameters.
            ' With chkrej True and Multihosp not "Y" it has five of each.
            MyOledbCommand.Connection = MyOledbConnection
            ' Read once and reused by every branch. When it returns exactly "Y", each sub-query
            ' appends an mh_code test and binds the trimmed session HoCode. Any other result,
            ' Nothing included, leaves the hospital test out. With "Y", a session that lacks
            ' HoCode makes ToString throw, which lands in the Catch and returns Nothing.
            Dim Multihosp As String = GetMultihosp()
            ' BIL joins the claim tables to BILLMAST. Its query unions three parts under an outer
            ' GROUP BY. The first covers denial lines not flagged for collection, the second fully
            ' paid lines (left out when chkrej is True), and the third is a nested set measuring
            ' the unsettled master balance of lines flagged for collection.
            If Modules = "BIL" Then
                ' The outer SELECT regroups the union by bill. Amounts taken from claim lines are
                ' summed across the parts. Billamount and collamount come from BILLMAST and are
                ' repeated by every part that finds the bill, so MAX keeps one copy: a bill found
                ' in two parts with BMN_CREDIT 500 shows 500 where SUM would show 1000.
                strsql = " SELECT BILLNO, "
                strsql = strsql & "         ACT_BILLNO, "
                strsql = strsql & "         SUM (netamount) Netamt, "
                strsql = strsql & "         SUM (Extraamt) Extraamt, "
                strsql = strsql & "         SUM (pendamt) pendamt, "
                strsql = strsql & "         MAX(Billamount) Billamount, "
                strsql = strsql & "         MAX (Collamount) collamount, "
                strsql = strsql & "         PTC_PTNAME, "
                strsql = strsql & "         BILLDATE, "
                strsql = strsql & "         PT_NO, "
                strsql = strsql & "         Bmcslno, "
                strsql = strsql & "         PAYDATE, "
                strsql = strsql & "         REM_NO, "
                strsql = strsql & "         OU_CODE, "
                strsql = strsql & "         CN_CODE "
                ' First part: denial lines whose PRPC_COLLECTION is 'N'. SUBSTR(BILLNO, 5, 10)
                ' takes characters 5 to 14 of the claim bill number as the short BILLNO used to
                ' reach BILLMAST. ACT_BILLNO carries the full claim bill number alongside it, and
                ' both are grouping keys all the way out.
                strsql = strsql & "    FROM (  SELECT SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) BILLNO, "
                strsql = strsql & "                   ECLAIMDENIAL.BILLNO ACT_BILLNO, "
                ' Three line amounts are totalled per group: copay becomes netamount,
                ' CORRECTIONCOPAY becomes Extraamt and NETAMOUNT becomes pendamt. NVL turns each
                ' NULL into 0 before summing. A group whose copays are all NULL therefore totals 0
                ' instead of NULL, and one with 30, NULL and 20 totals 50.
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.copay, 0)) netamount, "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.CORRECTIONCOPAY, 0)) Extraamt, "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.NETAMOUNT, 0)) pendamt, "
                ' BMN_CREDIT and BMN_OUTCOLL are both in this part's GROUP BY, so each group
                ' carries the single value from its bill master row. The outer MAX relies on that
                ' single value per part.
                strsql = strsql & "                   BILLMAST.BMN_CREDIT Billamount, "
                strsql = strsql & "                   BILLMAST.BMN_OUTCOLL Collamount, "
                ' Trunc drops the time of day, so a bill timed 17:45 reports only its date. Every
                ' part applies the same Trunc to the same master date, so the outer GROUP BY sees
                ' equal BILLDATE values for one bill and can merge its rows.
                strsql = strsql & "                   Trunc(BILLMAST.BMD_DATE) BILLDATE, "
                strsql = strsql & "                   Eclaimdenial.PT_NO PT_NO, "
                ' INITCAP capitalises each word, so 'ABC DEF' and 'abc def' both become 'Abc Def'.
                ' This part's GROUP BY still uses the raw column, so such rows stay apart here and
                ' merge only in the outer grouping.
                strsql = strsql & "                   INITCAP (Eclaimdenial.PTC_PTNAME) PTC_PTNAME, "
                strsql = strsql & "                   BILLMAST.BMC_SLNO Bmcslno, "
                strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                strsql = strsql & "                   Eclaimdenial.REM_NO REM_NO, "
                strsql = strsql & "                   BILLMAST.OU_CODE OU_CODE, "
                strsql = strsql & "                   BILLMAST.CN_CODE CN_CODE "
                ' These are comma joins, and every join condition lives in the WHERE text that
                ' follows. Leaving one out would pair every row of two tables with each other and
                ' inflate every sum in this part.
                strsql = strsql & "              FROM Eclaimdenial, billmast, ECLAIMDENIALMAST "
                ' ECLAIMDENIALMAST is matched on both BILLNO and REM_NO, which yields the PAYDATE
                ' of this bill within this remittance. Matching on BILLNO alone would repeat each
                ' line once per remittance of the same bill.
                strsql = strsql & "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strsql = strsql & "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                ' BILLMAST.BM_NO must equal the ten characters that follow the first four of the
                ' claim bill number. For a claim bill number PPPP0000012345, BM_NO is compared
                ' with 0000012345.
                strsql = strsql & "                   AND BILLMAST.BM_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                ' The first four characters of BMC_SLNO must equal the first four of the master's
                ' BILLNO. In the PPPP0000012345 example, only BILLMAST rows whose BMC_SLNO starts
                ' with PPPP qualify, which keeps apart bills that share a number but have
                ' different prefixes.
                strsql = strsql & "                   AND SUBSTR (billmast.bmc_slno, 1, 4) = "
                strsql = strsql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                ' Lines flagged 'Y' are excluded here. They are measured instead by the balance
                ' part further down, which uses the master's shortfall rather than line copays.
                strsql = strsql & "                   AND Eclaimdenial.PRPC_COLLECTION = 'N' "
                ' This is the first "?" of the BIL text, so cuscode must be the first parameter
                ' added. The customer test is made against BILLMAST, the bill's own customer
                ' column.
                strsql = strsql & " AND BILLMAST.CU_CODE=? "
                ' If(cuscode, "") binds an empty string instead of Nothing. The "?" passed as the
                ' name has no effect on matching; only the order of the calls does.
                MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                ' This is the hospital test for the first part. Its marker sits after CU_CODE and
                ' before REFERENCENO in the text, which is why the HoCode parameter is added
                ' between those two.
                If Multihosp = "Y" Then
                    strsql = strsql & "AND BILLMAST.mh_code=? "
                    MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                ' One fragment holds two markers, REFERENCENO first and then REM_NO, matching the
                ' two AddWithValue calls that follow. MODULE is fixed to 'BIL', so claim rows of
                ' other modules that share the reference number are left out.
                strsql = strsql & " AND ECLAIMDENIAL.REFERENCENO=?  AND Eclaimdenial.REM_NO= ? AND ECLAIMDENIAL.MODULE='BIL'  "
                MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                MyOledbCommand.Parameters.AddWithValue("?", If(remno, ""))
                ' In the rejection view (chkrej True) there is no pay-date test in any part. Rows
                ' may then span every pay date stored for the reference, and because PAYDATE is an
                ' outer grouping key, a bill can appear once per pay date.
                If chkrej = False Then
                    ' The pay date is written into the text as a literal instead of being bound,
                    ' so it adds no "?" and leaves the parameter order alone. The .NET mask
                    ' dd/MM/yyyy hh:mm:ss tt pairs with Oracle's dd/MM/yyyy hh:mi:ss AM: both use
                    ' a 12-hour clock and a day-half designator, so 14:30:05 is written as
                    ' 02:30:05 followed by the invariant culture's designator, AM or PM. The test is
                    ' equality to the second, so PayDate1 must carry the exact stored time, not
                    ' just the day.
                    strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                ' Zerobill is read from the application configuration on each call. A missing key
                ' comes back as Nothing and is replaced by "N" just below.
                Dim ZeroBill = System.Configuration.ConfigurationManager.AppSettings.Get("Zerobill")
                If IsNothing(ZeroBill) Then
                    ZeroBill = "N"
                End If

                ' This is the copay filter for the first part. The rejection view keeps lines
                ' whose copay is 0 or NULL. Otherwise Zerobill and chkexneg decide. For copays 5,
                ' 0, -3 and NULL: Y with chkexneg keeps 5 and 0; Y without keeps all four; N with
                ' keeps 5; N without keeps 5 and -3. A Zerobill value that is neither Y nor N
                ' matches no branch, so no filter is added.
                If chkrej = True Then
                    strsql = strsql & "                    AND NVL (Eclaimdenial.copay, 0) = 0   "
                ElseIf ZeroBill = "Y" And chkexneg = True Then
                    ' Zero and positive copays are kept. A NULL copay fails the comparison and is
                    ' dropped, unlike in the rejection test, which wraps copay in NVL.
                    strsql = strsql & "                   AND Eclaimdenial.copay >= 0 "
                ElseIf ZeroBill = "Y" And chkexneg = False Then
                    ' Only a space is appended. With Zerobill Y and chkexneg False, every copay is
                    ' kept, including negative and NULL values.
                    strsql = strsql & " "
                ElseIf ZeroBill = "N" And chkexneg = True Then
                    ' Only strictly positive copays pass, so zero, negative and NULL copays are
                    ' all dropped from this part.
                    strsql = strsql & "                   AND Eclaimdenial.copay > 0 "
                ElseIf ZeroBill = "N" And chkexneg = False Then
                    ' Any non-zero copay passes, negative ones included. A NULL copay is dropped
                    ' because comparing NULL with 0 is not true in SQL.
                    strsql = strsql & "                   AND Eclaimdenial.copay <> 0 "
                End If
                ' The GROUP BY lists every non-aggregated column of this part, including
                ' BMN_CREDIT and BMN_OUTCOLL. Adding a column to the select list without also
                ' adding it here makes Oracle reject the statement as not a GROUP BY expression.
                strsql = strsql & "          GROUP BY Eclaimdenial.BILLNO, "
                strsql = strsql & "                   Eclaimdenial.PTC_PTNAME, "
                strsql = strsql & "                   BILLMAST.BMD_DATE, "
                strsql = strsql & "                   Eclaimdenial.PT_NO, "
                strsql = strsql & "                   BILLMAST.BMC_SLNO, "
                strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE, "
                strsql = strsql & "                   Eclaimdenial.REM_NO, "
                strsql = strsql & "                   BILLMAST.OU_CODE, "
                strsql = strsql & "                   BILLMAST.CN_CODE, "
                strsql = strsql & "                   BILLMAST.BMN_CREDIT, "
                strsql = strsql & "                   BILLMAST.BMN_OUTCOLL "

                ' The fully paid part is appended only when chkrej is False. The rejection view
                ' therefore shows denial copays and collection balances but no fully paid amounts.
                If chkrej = False Then
                    ' UNION ALL keeps duplicate rows, and the outer SUM depends on that. If this
                    ' part and the first part each yield an identical row carrying 50, UNION ALL
                    ' gives a total of 100, whereas UNION would keep one row and report 50.
                    strsql = strsql & "          UNION ALL "
                    ' ECLAIMFULLYPAID lines fill the same column positions as the first part.
                    ' Their NETAMOUNT becomes netamount, and SUM(0) supplies zero Extraamt and
                    ' pendamt so the column count and order still match, since UNION ALL pairs
                    ' columns by position, not by name.
                    strsql = strsql & "            SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.BILLNO ACT_BILLNO, "
                    strsql = strsql & "                   SUM (NVL (ECLAIMFULLYPAID.NETAMOUNT, 0)) netamount, "
                    strsql = strsql & "                   SUM (0) Extraamt, "
                    strsql = strsql & "                   SUM (0) pendamt, "
                    strsql = strsql & "                   BILLMAST.BMN_CREDIT Billamount, "
                    strsql = strsql & "                   BILLMAST.BMN_OUTCOLL Collamount, "
                    strsql = strsql & "                   Trunc(BILLMAST.BMD_DATE) BILLDATE, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                   INITCAP (ECLAIMFULLYPAID.PTC_PTNAME) PTC_PTNAME, "
                    strsql = strsql & "                   BILLMAST.BMC_SLNO Bmcslno, "
                    strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.REM_NO REM_NO, "
                    strsql = strsql & "                   BILLMAST.OU_CODE OU_CODE, "
                    strsql = strsql & "                   BILLMAST.CN_CODE CN_CODE "
                    ' This part uses the same three-table pattern as the first, with
                    ' ECLAIMFULLYPAID as the line table. Its join conditions are split, and the
                    ' ones that carry no marker are appended after the bound tests.
                    strsql = strsql & "              FROM ECLAIMFULLYPAID, ECLAIMDENIALMAST, billmast "
                    ' Only BILLNO is joined here. The REM_NO join to the master is appended
                    ' further down, after the date literal, which SQL evaluates the same as if it
                    ' were written here.
                    strsql = strsql & "             WHERE     ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO "
                    strsql = strsql & "                   AND ECLAIMFULLYPAID.PRPC_COLLECTION = 'N' "
                    ' This is the second CU_CODE marker of the BIL text, coming after the four
                    ' markers of the first part. cuscode is bound again because each positional
                    ' marker needs its own parameter and cannot refer to an earlier one.
                    strsql = strsql & " AND BILLMAST.CU_CODE=? "
                    MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                    If Multihosp = "Y" Then
                        strsql = strsql & "AND BILLMAST.mh_code=? "
                        MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    End If
                    ' The reference and remittance markers are bound by the next two calls in that
                    ' order. MODULE is again fixed to 'BIL'.
                    strsql = strsql & " AND ECLAIMFULLYPAID.REFERENCENO=? AND ECLAIMFULLYPAID.REM_NO= ? AND ECLAIMFULLYPAID.MODULE='BIL' "
                    MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                    MyOledbCommand.Parameters.AddWithValue("?", If(remno, ""))
                    ' chkrej is already False inside this block, so this date literal is always
                    ' appended here. It carries no marker, so the parameter count is unchanged.
                    If chkrej = False Then
                        strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    ' These join conditions contain no markers, so appending them after the bound
                    ' tests does not disturb the positional order of the parameters.
                    strsql = strsql & "                   AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO "
                    strsql = strsql & "                   AND BILLMAST.BM_NO = SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) "
                    strsql = strsql & "                   AND SUBSTR (billmast.bmc_slno, 1, 4) = "
                    strsql = strsql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                    ' Lines are grouped per fully paid bill and pay date. BMN_CREDIT and
                    ' BMN_OUTCOLL are grouping columns again, so Billamount and Collamount stay
                    ' single-valued for the outer MAX.
                    strsql = strsql & "          GROUP BY ECLAIMFULLYPAID.BILLNO, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PTC_PTNAME, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                   BILLMAST.BMD_DATE, "
                    strsql = strsql & "                   BILLMAST.BMC_SLNO, "
                    strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.REM_NO, "
                    strsql = strsql & "                   BILLMAST.OU_CODE, "
                    strsql = strsql & "                   BILLMAST.CN_CODE, "
                    strsql = strsql & "                   BILLMAST.BMN_CREDIT, "
                    strsql = strsql & "                   BILLMAST.BMN_OUTCOLL "
                End If

                ' The third part is a derived table that itself combines fully paid and denial
                ' lines flagged 'Y' for collection. Per bill, it reports ACTUAL_AMOUNT minus
                ' SETTLED_AMOUNT from ECLAIMDENIALMAST as netamount. Its Extraamt and pendamt are
                ' always zero.
                strsql = strsql & "          UNION ALL "
                ' This is SELECT DISTINCT with a GROUP BY over every non-aggregated column. The
                ' grouping already gives one row per key, and at this level the shortfall that the
                ' fully paid and denial halves each produce for the same bill key is summed.
                strsql = strsql & "            SELECT DISTINCT BILLNO, "
                strsql = strsql & "                            ACT_BILLNO, "
                strsql = strsql & "                            SUM (netamount) netamount, "
                strsql = strsql & "                            SUM (Extraamt) Extraamt, "
                strsql = strsql & "                            SUM (pendamt) pendamt, "
                strsql = strsql & "                            MAX(Billamount) Billamount, "
                strsql = strsql & "                            MAX (Collamount) collamount, "
                strsql = strsql & "                            BILLDATE, "
                strsql = strsql & "                            PT_NO, "
                strsql = strsql & "                            PTC_PTNAME, "
                strsql = strsql & "                            Bmcslno, "
                strsql = strsql & "                            PAYDATE, "
                strsql = strsql & "                            REM_NO, "
                strsql = strsql & "                            OU_CODE, "
                strsql = strsql & "                            CN_CODE "
                ' The derived table opened here closes at the parenthesis after the last GROUP BY
                ' of the denial half. Everything appended in between must form a single query
                ' expression.
                strsql = strsql & "              FROM ( "

                ' This is the fully paid half of the balance part, skipped in the rejection view.
                ' When it is skipped, the derived table holds the denial half alone, and the UNION
                ' that would join the halves is not appended either.
                If chkrej = False Then
                    strsql = strsql & "      SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.BILLNO ACT_BILLNO, "
                    ' netamount here is the shortfall on the master row. ACTUAL_AMOUNT 1000 and
                    ' SETTLED_AMOUNT 750 give 250 for each row that joins the master. Extraamt and
                    ' pendamt stay zero, as in the fully paid part.
                    strsql = strsql & "                             SUM ( "
                    strsql = strsql & "                                NVL (ECLAIMDENIALMAST.ACTUAL_AMOUNT, 0) "
                    strsql = strsql & "                                - NVL (ECLAIMDENIALMAST.SETTLED_AMOUNT, 0)) "
                    strsql = strsql & "                                netamount, "
                    strsql = strsql & "                             SUM (0) Extraamt, "
                    strsql = strsql & "                             SUM (0) pendamt, "
                    strsql = strsql & "                             BILLMAST.BMN_CREDIT Billamount, "
                    strsql = strsql & "                             BILLMAST.BMN_OUTCOLL Collamount, "
                    strsql = strsql & "                             Trunc(BILLMAST.BMD_DATE) BILLDATE, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                             INITCAP (ECLAIMFULLYPAID.PTC_PTNAME) PTC_PTNAME, "
                    strsql = strsql & "                             BILLMAST.BMC_SLNO Bmcslno, "
                    strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.REM_NO REM_NO, "
                    strsql = strsql & "                             BILLMAST.OU_CODE OU_CODE, "
                    strsql = strsql & "                             BILLMAST.CN_CODE CN_CODE "
                    ' The inner DISTINCT reduces ECLAIMFULLYPAID to one row per REM_NO, BILLNO,
                    ' PT_NO and name before the join. Without it, a bill with three lines would
                    ' join its master row three times and report 750 rather than 250 in the
                    ' example above.
                    strsql = strsql & "                        FROM (SELECT DISTINCT REM_NO, "
                    strsql = strsql & "                                              BILLNO, "
                    strsql = strsql & "                                              PT_NO, "
                    strsql = strsql & "                                              PTC_PTNAME "
                    strsql = strsql & "                                FROM ECLAIMFULLYPAID "
                    ' This sub-query filters by reference number, collection flag 'Y' and module,
                    ' but not by remno. Lines of other remittances under the same reference can
                    ' therefore enter, and the pay-date test on the master row is what narrows
                    ' them.
                    strsql = strsql & " WHERE ECLAIMFULLYPAID.REFERENCENO=? AND ECLAIMFULLYPAID.PRPC_COLLECTION ='Y'  AND ECLAIMFULLYPAID.MODULE='BIL' "
                    MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                    ' The derived table takes the name ECLAIMFULLYPAID, so the column references
                    ' below resolve to its four distinct columns rather than to the base table.
                    strsql = strsql & "                                ) ECLAIMFULLYPAID, "
                    strsql = strsql & "                             ECLAIMDENIALMAST, "
                    strsql = strsql & "                             billmast "
                    ' The joins repeat the first part's pattern: the first four characters of
                    ' BMC_SLNO against the master bill prefix, and BM_NO against characters 5 to
                    ' 14 of the master's BILLNO.
                    strsql = strsql & "                       WHERE SUBSTR (billmast.bmc_slno, 1, 4) = "
                    strsql = strsql & "                                SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                    ' Only master rows still short of their actual amount are kept. When either
                    ' amount is NULL the comparison is not true and the row drops out, so within
                    ' this half both amounts are present whenever the SUM runs.
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.ACTUAL_AMOUNT > "
                    strsql = strsql & "                                    ECLAIMDENIALMAST.SETTLED_AMOUNT "
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO "
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO "
                    strsql = strsql & "                             AND BILLMAST.BM_NO = "
                    strsql = strsql & "                                    SUBSTR (ECLAIMDENIALMAST.BILLNO, 5, 10) "
                    ' chkrej is False throughout this block, so the pay date is always tested
                    ' here. The literal has no marker and sits between the reference parameter and
                    ' the customer parameter without shifting them.
                    If chkrej = False Then
                        strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    ' This is the CU_CODE marker of the fully paid balance half. It follows the
                    ' sub-query's REFERENCENO marker in the text, matching the order of the
                    ' AddWithValue calls around it.
                    strsql = strsql & " AND BILLMAST.CU_CODE=? "
                    MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                    If Multihosp = "Y" Then
                        strsql = strsql & "AND BILLMAST.mh_code=? "
                        MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    End If
                    ' Lines are grouped per fully paid bill inside the balance part. BMD_DATE is
                    ' grouped raw and truncated only in the select list, which Oracle accepts
                    ' because Trunc is applied to a grouped column.
                    strsql = strsql & "                    GROUP BY ECLAIMFULLYPAID.BILLNO, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PTC_PTNAME, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                             BILLMAST.BMD_DATE, "
                    strsql = strsql & "                             BILLMAST.BMC_SLNO, "
                    strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.REM_NO, "
                    strsql = strsql & "                             BILLMAST.OU_CODE, "
                    strsql = strsql & "                             BILLMAST.CN_CODE, "
                    strsql = strsql & "                   BILLMAST.BMN_CREDIT, "
                    strsql = strsql & "                   BILLMAST.BMN_OUTCOLL "
                    ' UNION, not UNION ALL, joins the halves, so a fully paid row and a denial row
                    ' with exactly the same values count once. A bill in both tables with a
                    ' shortfall of 250 and identical other columns adds 250, not 500, to the
                    ' middle sum.
                    strsql = strsql & "                    UNION "
                End If

                ' This is the denial half of the balance part and is present in both views. It
                ' measures the same master shortfall, but reaches the master through distinct
                ' denial lines flagged 'Y'.
                strsql = strsql & "                      SELECT SUBSTR (Eclaimdenial.BILLNO, 5, 10) BILLNO, "
                strsql = strsql & "                             Eclaimdenial.BILLNO ACT_BILLNO, "
                strsql = strsql & "                             SUM ( "
                strsql = strsql & "                                NVL (ECLAIMDENIALMAST.ACTUAL_AMOUNT, 0) "
                strsql = strsql & "                                - NVL (ECLAIMDENIALMAST.SETTLED_AMOUNT, 0)) "
                strsql = strsql & "                                netamount, "
                strsql = strsql & "                             SUM (0) Extraamt, "
                strsql = strsql & "                             SUM (0) pendamt, "
                strsql = strsql & "                             BILLMAST.BMN_CREDIT Billamount, "
                strsql = strsql & "                             BILLMAST.BMN_OUTCOLL Collamount, "
                strsql = strsql & "                             Trunc(BILLMAST.BMD_DATE) BILLDATE, "
                strsql = strsql & "                             Eclaimdenial.PT_NO, "
                strsql = strsql & "                             INITCAP (Eclaimdenial.PTC_PTNAME) PTC_PTNAME, "
                strsql = strsql & "                             BILLMAST.BMC_SLNO Bmcslno, "
                strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                strsql = strsql & "                             Eclaimdenial.REM_NO REM_NO, "
                strsql = strsql & "                             BILLMAST.OU_CODE OU_CODE, "
                strsql = strsql & "                             BILLMAST.CN_CODE CN_CODE "
                strsql = strsql & "                        FROM (SELECT DISTINCT REM_NO, "
                strsql = strsql & "                                              BILLNO, "
                strsql = strsql & "                                              PT_NO, "
                strsql = strsql & "                                              PTC_PTNAME "
                strsql = strsql & "                                FROM Eclaimdenial "
                ' The test on reference, collection flag and module matches the fully paid half.
                ' remno is not applied here either, so the remittance is limited only through the
                ' pay date when chkrej is False.
                strsql = strsql & " WHERE ECLAIMDENIAL.REFERENCENO=? AND ECLAIMDENIAL.PRPC_COLLECTION ='Y' AND ECLAIMDENIAL.MODULE='BIL'  "
                MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                ' In the rejection view, the distinct denial lines are limited to copay 0 or NULL
                ' before the join. The fragment is appended inside the sub-query, before the
                ' parenthesis that closes it.
                If chkrej = True Then
                    strsql = strsql & "                    AND NVL (Eclaimdenial.copay, 0) = 0   "
                End If
                ' This closes the distinct sub-query and names it Eclaimdenial, so the joins that
                ' follow refer to its four columns.
                strsql = strsql & "                                ) Eclaimdenial, "
                strsql = strsql & "                             ECLAIMDENIALMAST, "
                strsql = strsql & "                             billmast "
                strsql = strsql & "                       WHERE SUBSTR (billmast.bmc_slno, 1, 4) = "
                strsql = strsql & "                                SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.ACTUAL_AMOUNT > "
                strsql = strsql & "                                    ECLAIMDENIALMAST.SETTLED_AMOUNT "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                strsql = strsql & "                             AND BILLMAST.BM_NO = "
                strsql = strsql & "                                    SUBSTR (ECLAIMDENIALMAST.BILLNO, 5, 10) "
                ' Outside the rejection view, the shortfall is tied to the requested pay date. In
                ' the rejection view, every master row for the reference that has a shortfall
                ' contributes, whatever its pay date.
                If chkrej = False Then
                    strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                ' This is the last customer marker of the BIL text. With chkrej True and no
                ' hospital test, it is the fifth and final parameter.
                strsql = strsql & " AND BILLMAST.CU_CODE=? "
                MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                If Multihosp = "Y" Then
                    strsql = strsql & "AND BILLMAST.mh_code=? "
                    MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                ' Lines are grouped per denial bill inside the balance part. The column list
                ' mirrors the select list, so the UNION with the fully paid half pairs like
                ' columns.
                strsql = strsql & "                    GROUP BY Eclaimdenial.BILLNO, "
                strsql = strsql & "                             Eclaimdenial.PTC_PTNAME, "
                strsql = strsql & "                             BILLMAST.BMD_DATE, "
                strsql = strsql & "                             Eclaimdenial.PT_NO, "
                strsql = strsql & "                             BILLMAST.BMC_SLNO, "
                strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE, "
                strsql = strsql & "                             Eclaimdenial.REM_NO, "
                strsql = strsql & "                             BILLMAST.OU_CODE, "
                strsql = strsql & "                   BILLMAST.BMN_CREDIT, "
                strsql = strsql & "                   BILLMAST.BMN_OUTCOLL, "
                ' This parenthesis closes the derived table opened after FROM in the balance part.
                strsql = strsql & "                             BILLMAST.CN_CODE) "
                ' The balance rows are grouped per bill key. The shortfalls of the two halves are
                ' summed, and MAX is taken of the master amounts, which both halves read from the
                ' same BILLMAST row.
                strsql = strsql & "          GROUP BY BILLNO, "
                strsql = strsql & "                   ACT_BILLNO, "
                strsql = strsql & "                   PTC_PTNAME, "
                strsql = strsql & "                   BILLDATE, "
                strsql = strsql & "                   PT_NO, "
                strsql = strsql & "                   Bmcslno, "
                strsql = strsql & "                   PAYDATE, "
                strsql = strsql & "                   REM_NO, "
                strsql = strsql & "                   OU_CODE, "
                ' This parenthesis closes the derived table that the outer SELECT reads from.
                strsql = strsql & "                   CN_CODE) "
                ' This is the final grouping per bill. For a bill with denial copay 40 and fully
                ' paid NETAMOUNT 60, plus a shortfall of 250 in the balance part, all under the
                ' same keys, Netamt is 350. Rows that differ in any grouping column, such as
                ' PAYDATE or REM_NO, stay on separate rows.
                strsql = strsql & "GROUP BY BILLNO, "
                strsql = strsql & "         ACT_BILLNO, "
                strsql = strsql & "         PTC_PTNAME, "
                strsql = strsql & "         BILLDATE, "
                strsql = strsql & "         PT_NO, "
                strsql = strsql & "         Bmcslno, "
                strsql = strsql & "         PAYDATE, "
                strsql = strsql & "         REM_NO, "
                strsql = strsql & "         OU_CODE, "
                strsql = strsql & "         CN_CODE "
                ' BILLNO is text produced by SUBSTR, so the sort is by characters. Zero-padded
                ' numbers of equal length sort numerically, but '99' would sort after '100'.
                strsql = strsql & "ORDER BY BILLNO "

            ElseIf Modules = "OPC" Then

                ' OPC reads OPBILLMAST. Each source is split in two: rows reached through the
                ' bill's own CU_CODE with OPN_CREDIT and OPN_CRRECVD, and rows reached through
                ' OPC_COPAYDED_CUCODE with the copay-deducted amounts. The outer structure has the
                ' same three levels as BIL.
                strsql = "  SELECT BILLNO,  "
                strsql = strsql & "         ACT_BILLNO,  "
                strsql = strsql & "         SUM (netamount) Netamt,  "
                strsql = strsql & "         SUM (Extraamt) Extraamt,  "
                strsql = strsql & "         SUM (pendamt) pendamt,  "
                strsql = strsql & "         MAX(Billamount) Billamount, "
                strsql = strsql & "         MAX (Collamount) collamount, "
                strsql = strsql & "         PTC_PTNAME,  "
                strsql = strsql & "         BILLDATE,  "
                strsql = strsql & "         PT_NO,  "
                strsql = strsql & "         Bmcslno,  "
                strsql = strsql & "         PAYDATE,  "
                strsql = strsql & "         REM_NO,  "
                ' OU_CODE does not come from the bill master here. It comes from VW_OPPARAM for
                ' the session's hospital code, so every row carries the same value. With no
                ' matching view row OU_CODE is NULL, and with several Oracle raises an error that
                ' the Catch turns into Nothing.
                strsql = strsql & "        (select opc_oucode from VW_OPPARAM where MH_CODE=?) OU_CODE,  "
                ' This marker is the first in the OPC text, so its parameter must be added before
                ' any other. The session value is bound as it is, without the Trim applied to
                ' mh_code values, and a missing HoCode binds an empty string.
                MyOledbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
                strsql = strsql & "         CN_CODE  "
                ' The first inner part covers denial lines not flagged for collection, charged to
                ' the bill's own customer. It has no OU_CODE column; the outer select supplies one
                ' from the view.
                strsql = strsql & "    FROM (  SELECT SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) BILLNO,  "
                strsql = strsql & "                   ECLAIMDENIAL.BILLNO ACT_BILLNO,  "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.copay, 0)) netamount,  "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.CORRECTIONCOPAY, 0)) Extraamt,  "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.NETAMOUNT, 0)) pendamt,  "
                ' OPN_CREDIT and OPN_CRRECVD serve as Billamount and Collamount for the customer
                ' side of an OPC bill.
                strsql = strsql & "                   OPBILLMAST.OPN_CREDIT Billamount, "
                strsql = strsql & "                   OPBILLMAST.OPN_CRRECVD Collamount, "
                strsql = strsql & "                   Trunc(OPBILLMAST.OPD_DATE) BILLDATE,  "
                strsql = strsql & "                   Eclaimdenial.PT_NO PT_NO,  "
                strsql = strsql & "                   INITCAP (Eclaimdenial.PTC_PTNAME) PTC_PTNAME,  "
                strsql = strsql & "                   OPBILLMAST.OPC_SLNO Bmcslno,  "
                strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE,  "
                strsql = strsql & "                   Eclaimdenial.REM_NO REM_NO,  "
                strsql = strsql & "                   OPBILLMAST.CN_CODE CN_CODE  "
                ' The same comma-join pattern as BIL is used, with OPBILLMAST in place of
                ' BILLMAST, so every join condition below is needed to avoid multiplied rows.
                strsql = strsql & "              FROM Eclaimdenial, OPBILLMAST, ECLAIMDENIALMAST  "
                strsql = strsql & "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO  "
                strsql = strsql & "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO  "
                ' OP_NO takes the place of BM_NO and must equal characters 5 to 14 of the claim
                ' bill number. The prefix test that follows compares the first four characters of
                ' OPC_SLNO with the master bill's first four.
                strsql = strsql & "                   AND OPBILLMAST.OP_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10)  "
                strsql = strsql & "                   AND SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) =  "
                strsql = strsql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4)  "
                strsql = strsql & "                   AND Eclaimdenial.PRPC_COLLECTION = 'N'  "
                ' In the OPC text, the reference and remittance markers come before the customer
                ' marker, the reverse of BIL. strferenceno and remno are therefore added before
                ' cuscode here.
                strsql = strsql & " AND ECLAIMDENIAL.REFERENCENO=? AND Eclaimdenial.REM_NO= ?  AND ECLAIMDENIAL.MODULE='OPC'  "
                MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                MyOledbCommand.Parameters.AddWithValue("?", If(remno, ""))
                ' ECC_TOPUPCLAIM = 'N' limits this part to lines that are not top-up claims. The
                ' copay-deducted denial part below takes the 'Y' lines, so a line with either flag
                ' lands in at most one of the two.
                strsql = strsql & " AND OPBILLMAST.CU_CODE=? AND Eclaimdenial.ECC_TOPUPCLAIM='N' "
                MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                ' The hospital marker follows the customer marker here, so the trimmed HoCode is
                ' added after cuscode.
                If Multihosp = "Y" Then
                    strsql = strsql & "AND OPBILLMAST.mh_code=? "
                    MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                ' The pay-date literal is appended after all markers of this part, so it does not
                ' shift any parameter.
                If chkrej = False Then
                    strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                ' Zerobill is read here and read again before the second denial part. Each read
                ' replaces a missing key with N.
                Dim ZeroBill = System.Configuration.ConfigurationManager.AppSettings.Get("Zerobill")
                If IsNothing(ZeroBill) Then
                    ZeroBill = "N"
                End If
                ' The same four-way copay rules as BIL are applied to the customer-side denial
                ' lines. The copay-deducted part repeats them for its own lines.
                If chkrej = True Then
                    strsql = strsql & "                    AND NVL (Eclaimdenial.copay, 0) = 0   "
                ElseIf ZeroBill = "Y" And chkexneg = True Then
                    strsql = strsql & "                   AND Eclaimdenial.copay >= 0 "
                ElseIf ZeroBill = "Y" And chkexneg = False Then
                    strsql = strsql & " "
                ElseIf ZeroBill = "N" And chkexneg = True Then
                    strsql = strsql & "                   AND Eclaimdenial.copay > 0 "
                ElseIf ZeroBill = "N" And chkexneg = False Then
                    strsql = strsql & "                   AND Eclaimdenial.copay <> 0 "
                End If

                ' The grouping includes OPN_CREDIT and OPN_CRRECVD, so each group carries one
                ' credit value and one received value.
                strsql = strsql & "          GROUP BY Eclaimdenial.BILLNO,  "
                strsql = strsql & "                   Eclaimdenial.PTC_PTNAME,  "
                strsql = strsql & "                   OPBILLMAST.OPD_DATE,  "
                strsql = strsql & "                   Eclaimdenial.PT_NO,  "
                strsql = strsql & "                   OPBILLMAST.OPC_SLNO,  "
                strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE,  "
                strsql = strsql & "                   Eclaimdenial.REM_NO,  "
                strsql = strsql & "                   OPBILLMAST.CN_CODE,  "
                strsql = strsql & "                   OPBILLMAST.OPN_CREDIT, "
                strsql = strsql & "                   OPBILLMAST.OPN_CRRECVD "
                ' The second denial part covers the same kind of lines, matched this time through
                ' OPC_COPAYDED_CUCODE and limited to top-up lines.
                strsql = strsql & " UNION ALL "
                strsql = strsql & "SELECT SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) BILLNO,  "
                strsql = strsql & "                   ECLAIMDENIAL.BILLNO ACT_BILLNO,  "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.copay, 0)) netamount,  "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.CORRECTIONCOPAY, 0)) Extraamt,  "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.NETAMOUNT, 0)) pendamt,  "
                ' Billamount and Collamount come from the copay-deducted columns here. If a bill
                ' appears in both denial parts within one outer group, the outer MAX keeps the
                ' larger of OPN_CREDIT and OPN_COPAYDED_CREDIT: 500 against 120 gives 500.
                strsql = strsql & "                   OPBILLMAST.OPN_COPAYDED_CREDIT Billamount, "
                strsql = strsql & "                   OPBILLMAST.OPN_COPAYDED_CRRECVD Collamount, "
                strsql = strsql & "                   Trunc(OPBILLMAST.OPD_DATE) BILLDATE,  "
                strsql = strsql & "                   Eclaimdenial.PT_NO PT_NO,  "
                strsql = strsql & "                   INITCAP (Eclaimdenial.PTC_PTNAME) PTC_PTNAME,  "
                strsql = strsql & "                   OPBILLMAST.OPC_SLNO Bmcslno,  "
                strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE,  "
                strsql = strsql & "                   Eclaimdenial.REM_NO REM_NO,  "
                strsql = strsql & "                   OPBILLMAST.CN_CODE CN_CODE  "
                strsql = strsql & "              FROM Eclaimdenial, OPBILLMAST, ECLAIMDENIALMAST  "
                strsql = strsql & "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO  "
                strsql = strsql & "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO  "
                strsql = strsql & "                   AND OPBILLMAST.OP_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10)  "
                strsql = strsql & "                   AND SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) =  "
                strsql = strsql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4)  "
                strsql = strsql & "                   AND Eclaimdenial.PRPC_COLLECTION = 'N'  "
                ' The markers of this part run reference, remittance, copay-deducted customer and
                ' then hospital, and the calls below follow that order.
                strsql = strsql & " AND ECLAIMDENIAL.REFERENCENO=? AND Eclaimdenial.REM_NO= ?  AND ECLAIMDENIAL.MODULE='OPC'  "
                MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                MyOledbCommand.Parameters.AddWithValue("?", If(remno, ""))
                ' The customer test moves to OPC_COPAYDED_CUCODE, and ECC_TOPUPCLAIM must be 'Y'.
                ' A line whose flag is NULL matches neither denial part.
                strsql = strsql & " AND OPBILLMAST.OPC_COPAYDED_CUCODE=? AND Eclaimdenial.ECC_TOPUPCLAIM='Y' "
                MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                If Multihosp = "Y" Then
                    strsql = strsql & "AND OPBILLMAST.mh_code=? "
                    MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                If chkrej = False Then
                    strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                ' The setting is read again into the variable declared for the first part, and a
                ' missing key again becomes N.
                ZeroBill = System.Configuration.ConfigurationManager.AppSettings.Get("Zerobill")
                If IsNothing(ZeroBill) Then
                    ZeroBill = "N"
                End If
                ' This is the copay filter for the copay-deducted denial part, with the same four
                ' cases as the customer-side part.
                If chkrej = True Then
                    strsql = strsql & "                    AND NVL (Eclaimdenial.copay, 0) = 0   "
                ElseIf ZeroBill = "Y" And chkexneg = True Then
                    strsql = strsql & "                   AND Eclaimdenial.copay >= 0 "
                ElseIf ZeroBill = "Y" And chkexneg = False Then
                    strsql = strsql & " "
                ElseIf ZeroBill = "N" And chkexneg = True Then
                    strsql = strsql & "                   AND Eclaimdenial.copay > 0 "
                ElseIf ZeroBill = "N" And chkexneg = False Then
                    strsql = strsql & "                   AND Eclaimdenial.copay <> 0 "
                End If

                ' Lines are grouped by the copay-deducted amounts instead of OPN_CREDIT and
                ' OPN_CRRECVD.
                strsql = strsql & "          GROUP BY Eclaimdenial.BILLNO,  "
                strsql = strsql & "                   Eclaimdenial.PTC_PTNAME,  "
                strsql = strsql & "                   OPBILLMAST.OPD_DATE,  "
                strsql = strsql & "                   Eclaimdenial.PT_NO,  "
                strsql = strsql & "                   OPBILLMAST.OPC_SLNO,  "
                strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE,  "
                strsql = strsql & "                   Eclaimdenial.REM_NO,  "
                strsql = strsql & "                   OPBILLMAST.CN_CODE,  "
                strsql = strsql & "                   OPBILLMAST.OPN_COPAYDED_CREDIT, "
                strsql = strsql & "                   OPBILLMAST.OPN_COPAYDED_CRRECVD "

                ' Two fully paid parts follow, again split by customer column. Neither tests
                ' ECC_TOPUPCLAIM, so a fully paid line reaches both when the bill's CU_CODE and
                ' OPC_COPAYDED_CUCODE both equal cuscode.
                If chkrej = False Then
                    strsql = strsql & "          UNION ALL  "
                    strsql = strsql & "            SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO,  "
                    strsql = strsql & "                   ECLAIMFULLYPAID.BILLNO ACT_BILLNO,  "
                    ' The fully paid NETAMOUNT fills netamount, and Extraamt and pendamt are zero
                    ' placeholders that keep the columns aligned with the first part.
                    strsql = strsql & "                   SUM (NVL (ECLAIMFULLYPAID.NETAMOUNT, 0)) netamount,  "
                    strsql = strsql & "                   SUM (0) Extraamt,  "
                    strsql = strsql & "                   SUM (0) pendamt,  "
                    strsql = strsql & "                   OPBILLMAST.OPN_CREDIT Billamount, "
                    strsql = strsql & "                   OPBILLMAST.OPN_CRRECVD Collamount, "
                    strsql = strsql & "                   Trunc(OPBILLMAST.OPD_DATE) BILLDATE,  "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PT_NO,  "
                    strsql = strsql & "                   INITCAP (ECLAIMFULLYPAID.PTC_PTNAME) PTC_PTNAME,  "
                    strsql = strsql & "                   OPBILLMAST.OPC_SLNO Bmcslno,  "
                    strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE,  "
                    strsql = strsql & "                   ECLAIMFULLYPAID.REM_NO REM_NO,  "
                    strsql = strsql & "                   OPBILLMAST.CN_CODE CN_CODE  "
                    ' ECLAIMFULLYPAID joins the master here on BILLNO, and joins it on REM_NO
                    ' after the date literal.
                    strsql = strsql & "              FROM ECLAIMFULLYPAID, ECLAIMDENIALMAST, OPBILLMAST  "
                    strsql = strsql & "             WHERE     ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO  "
                    strsql = strsql & "                   AND ECLAIMFULLYPAID.PRPC_COLLECTION = 'N'  "
                    ' In the fully paid parts the markers run reference, remittance, customer and
                    ' then hospital, the same order the calls below use.
                    strsql = strsql & " AND ECLAIMFULLYPAID.REFERENCENO=? AND ECLAIMFULLYPAID.REM_NO= ?  AND ECLAIMFULLYPAID.MODULE='OPC' "
                    MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                    MyOledbCommand.Parameters.AddWithValue("?", If(remno, ""))
                    strsql = strsql & " AND OPBILLMAST.CU_CODE=? "
                    MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                    If Multihosp = "Y" Then
                        strsql = strsql & "AND OPBILLMAST.mh_code=? "
                        MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    End If
                    ' This literal is always appended, because the whole block already requires
                    ' chkrej to be False.
                    If chkrej = False Then
                        strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    ' The joins appended after the date literal carry no markers, so their
                    ' position has no effect on the parameters.
                    strsql = strsql & "                   AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO  "
                    strsql = strsql & "                   AND OPBILLMAST.OP_NO = SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10)  "
                    strsql = strsql & "                   AND SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) =  "
                    strsql = strsql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4)  "
                    ' Lines are grouped per fully paid bill, with OPN_CREDIT and OPN_CRRECVD as
                    ' keys so the master amounts stay single-valued.
                    strsql = strsql & "          GROUP BY ECLAIMFULLYPAID.BILLNO,  "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PTC_PTNAME,  "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PT_NO,  "
                    strsql = strsql & "                   OPBILLMAST.OPD_DATE,  "
                    strsql = strsql & "                   OPBILLMAST.OPC_SLNO,  "
                    strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE,  "
                    strsql = strsql & "                   ECLAIMFULLYPAID.REM_NO,  "
                    strsql = strsql & "                   OPBILLMAST.CN_CODE,  "
                    strsql = strsql & "                   OPBILLMAST.OPN_CREDIT, "
                    strsql = strsql & "                   OPBILLMAST.OPN_CRRECVD "
                    ' The second fully paid part is read through OPC_COPAYDED_CUCODE and reports
                    ' the copay-deducted credit and received amounts.
                    strsql = strsql & "          UNION ALL  "
                    strsql = strsql & "            SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO,  "
                    strsql = strsql & "                   ECLAIMFULLYPAID.BILLNO ACT_BILLNO,  "
                    strsql = strsql & "                   SUM (NVL (ECLAIMFULLYPAID.NETAMOUNT, 0)) netamount,  "
                    strsql = strsql & "                   SUM (0) Extraamt,  "
                    strsql = strsql & "                   SUM (0) pendamt,  "
                    strsql = strsql & "                   OPBILLMAST.OPN_COPAYDED_CREDIT Billamount, "
                    strsql = strsql & "                   OPBILLMAST.OPN_COPAYDED_CRRECVD Collamount, "
                    strsql = strsql & "                   Trunc(OPBILLMAST.OPD_DATE) BILLDATE,  "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PT_NO,  "
                    strsql = strsql & "                   INITCAP (ECLAIMFULLYPAID.PTC_PTNAME) PTC_PTNAME,  "
                    strsql = strsql & "                   OPBILLMAST.OPC_SLNO Bmcslno,  "
                    strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE,  "
                    strsql = strsql & "                   ECLAIMFULLYPAID.REM_NO REM_NO,  "
                    strsql = strsql & "                   OPBILLMAST.CN_CODE CN_CODE  "
                    strsql = strsql & "              FROM ECLAIMFULLYPAID, ECLAIMDENIALMAST, OPBILLMAST  "
                    strsql = strsql & "             WHERE     ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO  "
                    strsql = strsql & "                   AND ECLAIMFULLYPAID.PRPC_COLLECTION = 'N'  "
                    strsql = strsql & " AND ECLAIMFULLYPAID.REFERENCENO=? AND ECLAIMFULLYPAID.REM_NO= ?  AND ECLAIMFULLYPAID.MODULE='OPC' "
                    MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                    MyOledbCommand.Parameters.AddWithValue("?", If(remno, ""))
                    ' Only the customer column differs from the fully paid part above; the
                    ' parameter sequence is the same.
                    strsql = strsql & " AND OPBILLMAST.OPC_COPAYDED_CUCODE=? "
                    MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                    If Multihosp = "Y" Then
                        strsql = strsql & "AND OPBILLMAST.mh_code=? "
                        MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    End If
                    If chkrej = False Then
                        strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    strsql = strsql & "                   AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO  "
                    strsql = strsql & "                   AND OPBILLMAST.OP_NO = SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10)  "
                    strsql = strsql & "                   AND SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) =  "
                    strsql = strsql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4)  "
                    ' The grouping uses the copay-deducted amounts, matching this part's select
                    ' list.
                    strsql = strsql & "          GROUP BY ECLAIMFULLYPAID.BILLNO,  "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PTC_PTNAME,  "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PT_NO,  "
                    strsql = strsql & "                   OPBILLMAST.OPD_DATE,  "
                    strsql = strsql & "                   OPBILLMAST.OPC_SLNO,  "
                    strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE,  "
                    strsql = strsql & "                   ECLAIMFULLYPAID.REM_NO,  "
                    strsql = strsql & "                   OPBILLMAST.CN_CODE,  "
                    strsql = strsql & "                   OPBILLMAST.OPN_COPAYDED_CREDIT, "
                    strsql = strsql & "                   OPBILLMAST.OPN_COPAYDED_CRRECVD "
                End If
                ' This is the balance part for OPC. The derived table opened below holds up to
                ' four halves: fully paid and denial, each split by customer column.
                strsql = strsql & "          UNION ALL  "
                ' No OU_CODE is selected here, matching the OPC inner parts. The fourteen columns
                ' must keep the same positions as the first part's for UNION ALL.
                strsql = strsql & "            SELECT DISTINCT BILLNO,  "
                strsql = strsql & "                            ACT_BILLNO,  "
                strsql = strsql & "                            SUM (netamount) netamount,  "
                strsql = strsql & "                            SUM (Extraamt) Extraamt,  "
                strsql = strsql & "                            SUM (pendamt) pendamt,  "
                strsql = strsql & "                            MAX(Billamount) Billamount, "
                strsql = strsql & "                            MAX (Collamount) collamount, "
                strsql = strsql & "                            BILLDATE,  "
                strsql = strsql & "                            PT_NO,  "
                strsql = strsql & "                            PTC_PTNAME,  "
                strsql = strsql & "                            Bmcslno,  "
                strsql = strsql & "                            PAYDATE,  "
                strsql = strsql & "                            REM_NO,  "
                strsql = strsql & "                            CN_CODE  "
                strsql = strsql & "              FROM ( "
                ' Both fully paid halves, and the UNION that ties them to the denial halves, are
                ' appended only outside the rejection view.
                If chkrej = False Then
                    ' This is the master shortfall for fully paid lines flagged for collection,
                    ' charged to the bill's own customer.
                    strsql = strsql & "           SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO,  "
                    strsql = strsql & "                             ECLAIMFULLYPAID.BILLNO ACT_BILLNO,  "
                    strsql = strsql & "                             SUM (  "
                    strsql = strsql & "                                NVL (ECLAIMDENIALMAST.ACTUAL_AMOUNT, 0)  "
                    strsql = strsql & "                                - NVL (ECLAIMDENIALMAST.SETTLED_AMOUNT, 0))  "
                    strsql = strsql & "                                netamount,  "
                    strsql = strsql & "                             SUM (0) Extraamt,  "
                    strsql = strsql & "                             SUM (0) pendamt,  "
                    strsql = strsql & "                   OPBILLMAST.OPN_CREDIT Billamount, "
                    strsql = strsql & "                   OPBILLMAST.OPN_CRRECVD Collamount, "
                    strsql = strsql & "                             Trunc(OPBILLMAST.OPD_DATE) BILLDATE,  "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PT_NO,  "
                    strsql = strsql & "                             INITCAP (ECLAIMFULLYPAID.PTC_PTNAME) PTC_PTNAME,  "
                    strsql = strsql & "                             OPBILLMAST.OPC_SLNO Bmcslno,  "
                    strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE PAYDATE,  "
                    strsql = strsql & "                             ECLAIMFULLYPAID.REM_NO REM_NO,  "
                    strsql = strsql & "                             OPBILLMAST.CN_CODE CN_CODE  "
                    strsql = strsql & "                        FROM (SELECT DISTINCT REM_NO,  "
                    strsql = strsql & "                                              BILLNO,  "
                    strsql = strsql & "                                              PT_NO,  "
                    strsql = strsql & "                                              PTC_PTNAME  "
                    strsql = strsql & "                                FROM ECLAIMFULLYPAID  "
                    ' The distinct-line sub-query is filtered by reference, flag 'Y' and module
                    ' 'OPC' only. Neither remno nor the top-up flag is applied anywhere in the
                    ' balance part.
                    strsql = strsql & " WHERE ECLAIMFULLYPAID.REFERENCENO=? AND ECLAIMFULLYPAID.PRPC_COLLECTION ='Y'  AND ECLAIMFULLYPAID.MODULE='OPC'  "
                    MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                    strsql = strsql & "                                ) ECLAIMFULLYPAID,  "
                    strsql = strsql & "                             ECLAIMDENIALMAST,  "
                    strsql = strsql & "                             OPBILLMAST  "
                    ' The same prefix and number joins as in the other OPC parts apply, plus the
                    ' shortfall test ACTUAL_AMOUNT > SETTLED_AMOUNT.
                    strsql = strsql & "                       WHERE SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) =  "
                    strsql = strsql & "                                SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4)  "
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.ACTUAL_AMOUNT >  "
                    strsql = strsql & "                                    ECLAIMDENIALMAST.SETTLED_AMOUNT  "
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO  "
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO  "
                    strsql = strsql & "                             AND OPBILLMAST.OP_NO =  "
                    strsql = strsql & "                                    SUBSTR (ECLAIMDENIALMAST.BILLNO, 5, 10)  "
                    ' In the balance part the customer marker comes after the sub-query's
                    ' reference marker, so cuscode is added after strferenceno.
                    strsql = strsql & " AND OPBILLMAST.CU_CODE=? "
                    MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                    If Multihosp = "Y" Then
                        strsql = strsql & "AND OPBILLMAST.mh_code=? "
                        MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    End If
                    ' The pay-date literal comes after the markers. As elsewhere in this block, it
                    ' is always appended.
                    If chkrej = False Then
                        strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    ' Lines are grouped per bill for the customer-side fully paid half.
                    strsql = strsql & "                    GROUP BY ECLAIMFULLYPAID.BILLNO,  "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PTC_PTNAME,  "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PT_NO,  "
                    strsql = strsql & "                             OPBILLMAST.OPD_DATE,  "
                    strsql = strsql & "                             OPBILLMAST.OPC_SLNO,  "
                    strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE,  "
                    strsql = strsql & "                             ECLAIMFULLYPAID.REM_NO,  "
                    strsql = strsql & "                             OPBILLMAST.CN_CODE,  "
                    strsql = strsql & "                   OPBILLMAST.OPN_CREDIT, "
                    strsql = strsql & "                   OPBILLMAST.OPN_CRRECVD "
                    ' Set operators run left to right with equal precedence. The UNION appended
                    ' after the second fully paid half therefore removes duplicates across both
                    ' fully paid halves and the first denial half, not only between the fully paid
                    ' and denial rows. The final UNION ALL adds the copay-deducted denial half
                    ' without removing duplicates.
                    strsql = strsql & "                    UNION ALL "
                    ' This is the copay-deducted fully paid half, reached through
                    ' OPC_COPAYDED_CUCODE and reporting OPN_COPAYDED_CREDIT and
                    ' OPN_COPAYDED_CRRECVD.
                    strsql = strsql & "           SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO,  "
                    strsql = strsql & "                             ECLAIMFULLYPAID.BILLNO ACT_BILLNO,  "
                    strsql = strsql & "                             SUM (  "
                    strsql = strsql & "                                NVL (ECLAIMDENIALMAST.ACTUAL_AMOUNT, 0)  "
                    strsql = strsql & "                                - NVL (ECLAIMDENIALMAST.SETTLED_AMOUNT, 0))  "
                    strsql = strsql & "                                netamount,  "
                    strsql = strsql & "                             SUM (0) Extraamt,  "
                    strsql = strsql & "                             SUM (0) pendamt,  "
                    strsql = strsql & "                   OPBILLMAST.OPN_COPAYDED_CREDIT Billamount, "
                    strsql = strsql & "                   OPBILLMAST.OPN_COPAYDED_CRRECVD Collamount, "
                    strsql = strsql & "                             Trunc(OPBILLMAST.OPD_DATE) BILLDATE,  "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PT_NO,  "
                    strsql = strsql & "                             INITCAP (ECLAIMFULLYPAID.PTC_PTNAME) PTC_PTNAME,  "
                    strsql = strsql & "                             OPBILLMAST.OPC_SLNO Bmcslno,  "
                    strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE PAYDATE,  "
                    strsql = strsql & "                             ECLAIMFULLYPAID.REM_NO REM_NO,  "
                    strsql = strsql & "                             OPBILLMAST.CN_CODE CN_CODE  "
                    strsql = strsql & "                        FROM (SELECT DISTINCT REM_NO,  "
                    strsql = strsql & "                                              BILLNO,  "
                    strsql = strsql & "                                              PT_NO,  "
                    strsql = strsql & "                                              PTC_PTNAME  "
                    strsql = strsql & "                                FROM ECLAIMFULLYPAID  "
                    ' This half has its own reference marker and parameter; its distinct lines are
                    ' selected the same way as the half above.
                    strsql = strsql & " WHERE ECLAIMFULLYPAID.REFERENCENO=? AND ECLAIMFULLYPAID.PRPC_COLLECTION ='Y'  AND ECLAIMFULLYPAID.MODULE='OPC'  "
                    MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                    strsql = strsql & "                                ) ECLAIMFULLYPAID,  "
                    strsql = strsql & "                             ECLAIMDENIALMAST,  "
                    strsql = strsql & "                             OPBILLMAST  "
                    strsql = strsql & "                       WHERE SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) =  "
                    strsql = strsql & "                                SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4)  "
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.ACTUAL_AMOUNT >  "
                    strsql = strsql & "                                    ECLAIMDENIALMAST.SETTLED_AMOUNT  "
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO  "
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO  "
                    strsql = strsql & "                             AND OPBILLMAST.OP_NO =  "
                    strsql = strsql & "                                    SUBSTR (ECLAIMDENIALMAST.BILLNO, 5, 10)  "
                    ' This customer marker belongs to the copay-deducted half and is bound after
                    ' this half's reference parameter.
                    strsql = strsql & " AND OPBILLMAST.OPC_COPAYDED_CUCODE=? "
                    MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                    If Multihosp = "Y" Then
                        strsql = strsql & "AND OPBILLMAST.mh_code=? "
                        MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    End If
                    ' The date literal is appended after this half's markers.
                    If chkrej = False Then
                        strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    strsql = strsql & "                    GROUP BY ECLAIMFULLYPAID.BILLNO,  "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PTC_PTNAME,  "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PT_NO,  "
                    strsql = strsql & "                             OPBILLMAST.OPD_DATE,  "
                    strsql = strsql & "                             OPBILLMAST.OPC_SLNO,  "
                    strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE,  "
                    strsql = strsql & "                             ECLAIMFULLYPAID.REM_NO,  "
                    strsql = strsql & "                             OPBILLMAST.CN_CODE,  "
                    strsql = strsql & "                   OPBILLMAST.OPN_COPAYDED_CREDIT, "
                    strsql = strsql & "                   OPBILLMAST.OPN_COPAYDED_CRRECVD "
                    ' This UNION joins the denial halves to the fully paid ones. Because it is
                    ' evaluated after the UNION ALL above, it removes exact duplicates among
                    ' everything to its left together with the customer-side denial half.
                    strsql = strsql & "                    UNION  "
                End If
                ' This is the customer-side denial half of the balance part. It is present in both
                ' views, and in the rejection view the derived table starts here.
                strsql = strsql & "                      SELECT SUBSTR (Eclaimdenial.BILLNO, 5, 10) BILLNO,  "
                strsql = strsql & "                             Eclaimdenial.BILLNO ACT_BILLNO,  "
                strsql = strsql & "                             SUM (  "
                strsql = strsql & "                                NVL (ECLAIMDENIALMAST.ACTUAL_AMOUNT, 0)  "
                strsql = strsql & "                                - NVL (ECLAIMDENIALMAST.SETTLED_AMOUNT, 0))  "
                strsql = strsql & "                                netamount,  "
                strsql = strsql & "                             SUM (0) Extraamt,  "
                strsql = strsql & "                             SUM (0) pendamt,  "
                strsql = strsql & "                   OPBILLMAST.OPN_CREDIT Billamount, "
                strsql = strsql & "                   OPBILLMAST.OPN_CRRECVD Collamount, "
                strsql = strsql & "                             Trunc(OPBILLMAST.OPD_DATE) BILLDATE,  "
                strsql = strsql & "                             Eclaimdenial.PT_NO,  "
                strsql = strsql & "                             INITCAP (Eclaimdenial.PTC_PTNAME) PTC_PTNAME,  "
                strsql = strsql & "                             OPBILLMAST.OPC_SLNO Bmcslno,  "
                strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE PAYDATE,  "
                strsql = strsql & "                             Eclaimdenial.REM_NO REM_NO,  "
                strsql = strsql & "                             OPBILLMAST.CN_CODE CN_CODE  "
                strsql = strsql & "                        FROM (SELECT DISTINCT REM_NO,  "
                strsql = strsql & "                                              BILLNO,  "
                strsql = strsql & "                                              PT_NO,  "
                strsql = strsql & "                                              PTC_PTNAME  "
                strsql = strsql & "                                FROM Eclaimdenial  "
                ' Reference, flag 'Y' and module 'OPC' define the distinct denial lines. As in the
                ' fully paid halves, no remno or top-up test is applied.
                strsql = strsql & " WHERE ECLAIMDENIAL.REFERENCENO=?  AND ECLAIMDENIAL.PRPC_COLLECTION ='Y' AND ECLAIMDENIAL.MODULE='OPC' "
                MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                ' In the rejection view, only lines with copay 0 or NULL are kept before the join,
                ' so their master shortfall appears without any pay-date restriction.
                If chkrej = True Then
                    strsql = strsql & "                    AND NVL (Eclaimdenial.copay, 0) = 0   "
                End If
                strsql = strsql & "                                ) Eclaimdenial,  "
                strsql = strsql & "                             ECLAIMDENIALMAST,  "
                strsql = strsql & "                             OPBILLMAST  "
                strsql = strsql & "                       WHERE SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) =  "
                strsql = strsql & "                                SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4)  "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.ACTUAL_AMOUNT >  "
                strsql = strsql & "                                    ECLAIMDENIALMAST.SETTLED_AMOUNT  "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO  "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO  "
                strsql = strsql & "                             AND OPBILLMAST.OP_NO =  "
                strsql = strsql & "                                    SUBSTR (ECLAIMDENIALMAST.BILLNO, 5, 10)  "
                ' The marker order for this half is reference, customer, then hospital when
                ' enabled.
                strsql = strsql & " AND OPBILLMAST.CU_CODE=? "
                MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                If Multihosp = "Y" Then
                    strsql = strsql & "AND OPBILLMAST.mh_code=? "
                    MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                ' The pay date is tested only outside the rejection view.
                If chkrej = False Then
                    strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                ' Lines are grouped per bill for the customer-side denial half.
                strsql = strsql & "                    GROUP BY Eclaimdenial.BILLNO,  "
                strsql = strsql & "                             Eclaimdenial.PTC_PTNAME,  "
                strsql = strsql & "                             OPBILLMAST.OPD_DATE,  "
                strsql = strsql & "                             Eclaimdenial.PT_NO,  "
                strsql = strsql & "                             OPBILLMAST.OPC_SLNO,  "
                strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE,  "
                strsql = strsql & "                             Eclaimdenial.REM_NO,  "
                strsql = strsql & "                   OPBILLMAST.OPN_CREDIT, "
                strsql = strsql & "                   OPBILLMAST.OPN_CRRECVD, "
                strsql = strsql & "                             OPBILLMAST.CN_CODE "
                ' UNION ALL appends the copay-deducted denial half without removing duplicates,
                ' unlike the UNION before it.
                strsql = strsql & " UNION ALL "
                ' This is the copay-deducted denial half, which reports OPN_COPAYDED_CREDIT and
                ' OPN_COPAYDED_CRRECVD as the bill amounts.
                strsql = strsql & "                      SELECT SUBSTR (Eclaimdenial.BILLNO, 5, 10) BILLNO,  "
                strsql = strsql & "                             Eclaimdenial.BILLNO ACT_BILLNO,  "
                strsql = strsql & "                             SUM (  "
                strsql = strsql & "                                NVL (ECLAIMDENIALMAST.ACTUAL_AMOUNT, 0)  "
                strsql = strsql & "                                - NVL (ECLAIMDENIALMAST.SETTLED_AMOUNT, 0))  "
                strsql = strsql & "                                netamount,  "
                strsql = strsql & "                             SUM (0) Extraamt,  "
                strsql = strsql & "                             SUM (0) pendamt,  "
                strsql = strsql & "                   OPBILLMAST.OPN_COPAYDED_CREDIT Billamount, "
                strsql = strsql & "                   OPBILLMAST.OPN_COPAYDED_CRRECVD Collamount, "
                strsql = strsql & "                             Trunc(OPBILLMAST.OPD_DATE) BILLDATE,  "
                strsql = strsql & "                             Eclaimdenial.PT_NO,  "
                strsql = strsql & "                             INITCAP (Eclaimdenial.PTC_PTNAME) PTC_PTNAME,  "
                strsql = strsql & "                             OPBILLMAST.OPC_SLNO Bmcslno,  "
                strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE PAYDATE,  "
                strsql = strsql & "                             Eclaimdenial.REM_NO REM_NO,  "
                strsql = strsql & "                             OPBILLMAST.CN_CODE CN_CODE  "
                strsql = strsql & "                        FROM (SELECT DISTINCT REM_NO,  "
                strsql = strsql & "                                              BILLNO,  "
                strsql = strsql & "                                              PT_NO,  "
                strsql = strsql & "                                              PTC_PTNAME  "
                strsql = strsql & "                                FROM Eclaimdenial  "
                ' This half has its own reference marker, with the same flag and module tests as
                ' the half above.
                strsql = strsql & " WHERE ECLAIMDENIAL.REFERENCENO=?  AND ECLAIMDENIAL.PRPC_COLLECTION ='Y' AND ECLAIMDENIAL.MODULE='OPC' "
                MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                If chkrej = True Then
                    strsql = strsql & "                    AND NVL (Eclaimdenial.copay, 0) = 0   "
                End If
                strsql = strsql & "                                ) Eclaimdenial,  "
                strsql = strsql & "                             ECLAIMDENIALMAST,  "
                strsql = strsql & "                             OPBILLMAST  "
                strsql = strsql & "                       WHERE SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) =  "
                strsql = strsql & "                                SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4)  "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.ACTUAL_AMOUNT >  "
                strsql = strsql & "                                    ECLAIMDENIALMAST.SETTLED_AMOUNT  "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO  "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO  "
                strsql = strsql & "                             AND OPBILLMAST.OP_NO =  "
                strsql = strsql & "                                    SUBSTR (ECLAIMDENIALMAST.BILLNO, 5, 10)  "
                ' The customer is matched on OPC_COPAYDED_CUCODE. A bill whose CU_CODE and
                ' OPC_COPAYDED_CUCODE both equal cuscode reaches both denial halves. The middle
                ' GROUP BY then adds both shortfalls, while MAX keeps the larger credit.
                strsql = strsql & " AND OPBILLMAST.OPC_COPAYDED_CUCODE=? "
                MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                If Multihosp = "Y" Then
                    strsql = strsql & "AND OPBILLMAST.mh_code=? "
                    MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                If chkrej = False Then
                    strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                strsql = strsql & "                    GROUP BY Eclaimdenial.BILLNO,  "
                strsql = strsql & "                             Eclaimdenial.PTC_PTNAME,  "
                strsql = strsql & "                             OPBILLMAST.OPD_DATE,  "
                strsql = strsql & "                             Eclaimdenial.PT_NO,  "
                strsql = strsql & "                             OPBILLMAST.OPC_SLNO,  "
                strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE,  "
                strsql = strsql & "                             Eclaimdenial.REM_NO,  "
                strsql = strsql & "                   OPBILLMAST.OPN_COPAYDED_CREDIT, "
                strsql = strsql & "                   OPBILLMAST.OPN_COPAYDED_CRRECVD, "
                strsql = strsql & "                             OPBILLMAST.CN_CODE"
                ' This closes the derived table after the last denial half.
                strsql = strsql & ")  "
                ' This is the middle grouping per bill. OPC has no OU_CODE at this level, so
                ' CN_CODE is the last key.
                strsql = strsql & "          GROUP BY BILLNO,  "
                strsql = strsql & "                   ACT_BILLNO,  "
                strsql = strsql & "                   PTC_PTNAME,  "
                strsql = strsql & "                   BILLDATE,  "
                strsql = strsql & "                   PT_NO,  "
                strsql = strsql & "                   Bmcslno,  "
                strsql = strsql & "                   PAYDATE,  "
                strsql = strsql & "                   REM_NO,  "
                strsql = strsql & "                   CN_CODE)  "
                ' The outer grouping uses the same keys. OU_CODE is the value of the scalar
                ' sub-query and is not listed.
                strsql = strsql & "GROUP BY BILLNO,  "
                strsql = strsql & "         ACT_BILLNO,  "
                strsql = strsql & "         PTC_PTNAME,  "
                strsql = strsql & "         BILLDATE,  "
                strsql = strsql & "         PT_NO,  "
                strsql = strsql & "         Bmcslno,  "
                strsql = strsql & "         PAYDATE,  "
                strsql = strsql & "         REM_NO,  "
                strsql = strsql & "         CN_CODE  "
                ' Rows are sorted by bill number text, as in BIL.
                strsql = strsql & "ORDER BY BILLNO  "

            ElseIf Modules = "OPR" Then
                ' OPR reads RECEIPTMAST, matched on RP_NO and the RPC_SLNO prefix. It has a single
                ' customer column, so each source appears once: denial lines, fully paid lines,
                ' and a two-half balance part.
                strsql = "   SELECT BILLNO, "
                strsql = strsql & "         ACT_BILLNO, "
                strsql = strsql & "         SUM (netamount) Netamt, "
                strsql = strsql & "         SUM (Extraamt) Extraamt, "
                strsql = strsql & "         SUM (pendamt) pendamt, "
                ' PTC_PTNAME is listed before Billamount here, so the OPR table's column order
                ' differs from the other modules. Code that reads columns by name is unaffected,
                ' but code that reads them by index is affected.
                strsql = strsql & "         PTC_PTNAME, "
                strsql = strsql & "         MAX(Billamount) Billamount, "
                strsql = strsql & "         MAX (Collamount) collamount, "
                strsql = strsql & "         BILLDATE, "
                strsql = strsql & "         PT_NO, "
                strsql = strsql & "         Bmcslno, "
                strsql = strsql & "         PAYDATE, "
                strsql = strsql & "         REM_NO, "
                ' OU_CODE comes from VW_OPPARAM for the session's hospital, as in OPC. Its marker
                ' is first in the text and is bound first.
                strsql = strsql & "         (select opc_oucode from VW_OPPARAM where MH_CODE=?) OU_CODE, "
                MyOledbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
                strsql = strsql & "         CN_CODE "
                strsql = strsql & "    FROM (  SELECT SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) BILLNO, "
                strsql = strsql & "                   ECLAIMDENIAL.BILLNO ACT_BILLNO, "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.copay, 0)) netamount, "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.CORRECTIONCOPAY, 0)) Extraamt, "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.NETAMOUNT, 0)) pendamt, "
                ' RPN_CREDIT and RPN_OUTCOLL serve as Billamount and Collamount for receipts.
                strsql = strsql & "                   RECEIPTMAST.RPN_CREDIT Billamount, "
                strsql = strsql & "                   RECEIPTMAST.RPN_OUTCOLL Collamount, "
                strsql = strsql & "                   Trunc(RECEIPTMAST.RPD_DATE) BILLDATE, "
                strsql = strsql & "                   Eclaimdenial.PT_NO PT_NO, "
                strsql = strsql & "                   INITCAP (Eclaimdenial.PTC_PTNAME) PTC_PTNAME, "
                strsql = strsql & "                   RECEIPTMAST.RPC_SLNO Bmcslno, "
                strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                strsql = strsql & "                   Eclaimdenial.REM_NO REM_NO, "
                strsql = strsql & "                   RECEIPTMAST.CN_CODE CN_CODE "
                strsql = strsql & "              FROM Eclaimdenial, RECEIPTMAST, ECLAIMDENIALMAST "
                strsql = strsql & "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strsql = strsql & "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                ' RP_NO must equal characters 5 to 14 of the claim bill number. Together with the
                ' RPC_SLNO prefix test, this finds the receipt row for the claim bill number.
                strsql = strsql & "                   AND RECEIPTMAST.RP_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                strsql = strsql & "                   AND SUBSTR (RECEIPTMAST.RPC_SLNO, 1, 4) = "
                strsql = strsql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                strsql = strsql & "                   AND Eclaimdenial.PRPC_COLLECTION = 'N' "
                ' The markers run reference, remittance, then the RECEIPTMAST customer and the
                ' optional hospital, and the AddWithValue calls follow the same sequence.
                strsql = strsql & " AND ECLAIMDENIAL.REFERENCENO=? AND ECLAIMDENIAL.REM_NO= ?  AND ECLAIMDENIAL.MODULE='OPR'  "
                MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                MyOledbCommand.Parameters.AddWithValue("?", If(remno, ""))
                strsql = strsql & " AND RECEIPTMAST.CU_CODE=? "
                MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                If Multihosp = "Y" Then
                    strsql = strsql & "AND RECEIPTMAST.mh_code=? "
                    MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                ' The pay-date literal for the denial part is appended after its last marker.
                If chkrej = False Then
                    strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                ' Zerobill drives the copay filter below in the same way as in the other modules,
                ' with N when the key is missing.
                Dim ZeroBill = System.Configuration.ConfigurationManager.AppSettings.Get("Zerobill")
                If IsNothing(ZeroBill) Then
                    ZeroBill = "N"
                End If
                ' OPR has no copay-deducted split, so this is the only copay filter on denial
                ' lines not flagged for collection.
                If chkrej = True Then
                    strsql = strsql & "                    AND NVL (Eclaimdenial.copay, 0) = 0   "
                ElseIf ZeroBill = "Y" And chkexneg = True Then
                    strsql = strsql & "                   AND Eclaimdenial.copay >= 0 "
                ElseIf ZeroBill = "Y" And chkexneg = False Then
                    strsql = strsql & " "
                ElseIf ZeroBill = "N" And chkexneg = True Then
                    strsql = strsql & "                   AND Eclaimdenial.copay > 0 "
                ElseIf ZeroBill = "N" And chkexneg = False Then
                    strsql = strsql & "                   AND Eclaimdenial.copay <> 0 "
                End If
                ' Lines are grouped with RPN_CREDIT and RPN_OUTCOLL, so the master amounts stay
                ' single-valued.
                strsql = strsql & "          GROUP BY Eclaimdenial.BILLNO, "
                strsql = strsql & "                   Eclaimdenial.PTC_PTNAME, "
                strsql = strsql & "                   RECEIPTMAST.RPD_DATE, "
                strsql = strsql & "                   Eclaimdenial.PT_NO, "
                strsql = strsql & "                   RECEIPTMAST.RPC_SLNO, "
                strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE, "
                strsql = strsql & "                   Eclaimdenial.REM_NO, "
                strsql = strsql & "                   RECEIPTMAST.CN_CODE, "
                strsql = strsql & "                   RECEIPTMAST.RPN_CREDIT, "
                strsql = strsql & "                   RECEIPTMAST.RPN_OUTCOLL "

                ' The fully paid part of OPR is appended only outside the rejection view.
                If chkrej = False Then
                    strsql = strsql & "          UNION ALL "
                    strsql = strsql & "            SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.BILLNO ACT_BILLNO, "
                    strsql = strsql & "                   SUM (NVL (ECLAIMFULLYPAID.NETAMOUNT, 0)) netamount, "
                    strsql = strsql & "                   SUM (0) Extraamt, "
                    strsql = strsql & "                   SUM (0) pendamt, "
                    strsql = strsql & "                   RECEIPTMAST.RPN_CREDIT Billamount, "
                    strsql = strsql & "                   RECEIPTMAST.RPN_OUTCOLL Collamount, "
                    strsql = strsql & "                   Trunc(RECEIPTMAST.RPD_DATE) BILLDATE, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                   INITCAP (ECLAIMFULLYPAID.PTC_PTNAME) PTC_PTNAME, "
                    strsql = strsql & "                   RECEIPTMAST.RPC_SLNO Bmcslno, "
                    strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.REM_NO REM_NO, "
                    strsql = strsql & "                   RECEIPTMAST.CN_CODE CN_CODE "
                    ' ECLAIMFULLYPAID joins the master here on BILLNO, and on REM_NO after the
                    ' date literal.
                    strsql = strsql & "              FROM ECLAIMFULLYPAID, ECLAIMDENIALMAST, RECEIPTMAST "
                    strsql = strsql & "             WHERE     ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO "
                    strsql = strsql & "                   AND ECLAIMFULLYPAID.PRPC_COLLECTION = 'N' "
                    ' MODULE is fixed to 'OPR'. Reference and remittance are bound in the order of
                    ' their markers.
                    strsql = strsql & " AND ECLAIMFULLYPAID.REFERENCENO=? AND ECLAIMFULLYPAID.REM_NO= ?  AND ECLAIMFULLYPAID.MODULE='OPR' "
                    MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                    MyOledbCommand.Parameters.AddWithValue("?", If(remno, ""))
                    strsql = strsql & " AND RECEIPTMAST.CU_CODE=? "
                    MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                    If Multihosp = "Y" Then
                        strsql = strsql & "AND RECEIPTMAST.mh_code=? "
                        MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    End If
                    ' This literal is always appended inside this block.
                    If chkrej = False Then
                        strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    ' The remaining joins carry no markers and may come after the date test.
                    strsql = strsql & "                   AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO "
                    strsql = strsql & "                   AND RECEIPTMAST.RP_NO = SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) "
                    strsql = strsql & "                   AND SUBSTR (RECEIPTMAST.RPC_SLNO, 1, 4) = "
                    strsql = strsql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                    strsql = strsql & "          GROUP BY ECLAIMFULLYPAID.BILLNO, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PTC_PTNAME, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                   RECEIPTMAST.RPD_DATE, "
                    strsql = strsql & "                   RECEIPTMAST.RPC_SLNO, "
                    strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.REM_NO, "
                    strsql = strsql & "                   RECEIPTMAST.CN_CODE, "
                    strsql = strsql & "                   RECEIPTMAST.RPN_CREDIT, "
                    strsql = strsql & "                   RECEIPTMAST.RPN_OUTCOLL "
                End If

                ' This is the balance part for OPR: a fully paid half and a denial half combined
                ' with UNION.
                strsql = strsql & "          UNION ALL "
                ' The fourteen columns line up by position with the first part, without an OU_CODE
                ' column.
                strsql = strsql & "            SELECT DISTINCT BILLNO, "
                strsql = strsql & "                            ACT_BILLNO, "
                strsql = strsql & "                            SUM (netamount) netamount, "
                strsql = strsql & "                            SUM (Extraamt) Extraamt, "
                strsql = strsql & "                            SUM (pendamt) pendamt, "
                strsql = strsql & "         MAX(Billamount) Billamount, "
                strsql = strsql & "         MAX (Collamount) collamount, "
                strsql = strsql & "                            BILLDATE, "
                strsql = strsql & "                            PT_NO, "
                strsql = strsql & "                            PTC_PTNAME, "
                strsql = strsql & "                            Bmcslno, "
                strsql = strsql & "                            PAYDATE, "
                strsql = strsql & "                            REM_NO, "
                strsql = strsql & "                            CN_CODE "
                ' The derived table opened here closes after the denial half's GROUP BY.
                strsql = strsql & "              FROM (  "
                ' This half is skipped, together with its trailing UNION, in the rejection view.
                If chkrej = False Then
                    strsql = strsql & "                   SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.BILLNO ACT_BILLNO, "
                    strsql = strsql & "                             SUM ( "
                    strsql = strsql & "                                NVL (ECLAIMDENIALMAST.ACTUAL_AMOUNT, 0) "
                    strsql = strsql & "                                - NVL (ECLAIMDENIALMAST.SETTLED_AMOUNT, 0)) "
                    strsql = strsql & "                                netamount, "
                    strsql = strsql & "                             SUM (0) Extraamt, "
                    strsql = strsql & "                             SUM (0) pendamt, "
                    strsql = strsql & "                   RECEIPTMAST.RPN_CREDIT Billamount, "
                    strsql = strsql & "                   RECEIPTMAST.RPN_OUTCOLL Collamount, "
                    strsql = strsql & "                             Trunc(RECEIPTMAST.RPD_DATE) BILLDATE, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                             INITCAP (ECLAIMFULLYPAID.PTC_PTNAME) PTC_PTNAME, "
                    strsql = strsql & "                             RECEIPTMAST.RPC_SLNO Bmcslno, "
                    strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.REM_NO REM_NO, "
                    strsql = strsql & "                             RECEIPTMAST.CN_CODE CN_CODE "
                    ' There is one row per remittance, bill, patient number and name, so each
                    ' master shortfall is summed once per distinct combination rather than once
                    ' per line.
                    strsql = strsql & "                        FROM (SELECT DISTINCT REM_NO, "
                    strsql = strsql & "                                              BILLNO, "
                    strsql = strsql & "                                              PT_NO, "
                    strsql = strsql & "                                              PTC_PTNAME "
                    strsql = strsql & "                                FROM ECLAIMFULLYPAID "
                    ' The lines are filtered by reference, flag 'Y' and module only; remno is not
                    ' bound anywhere in the balance part.
                    strsql = strsql & " WHERE ECLAIMFULLYPAID.REFERENCENO=?  AND ECLAIMFULLYPAID.PRPC_COLLECTION ='Y' AND ECLAIMFULLYPAID.MODULE='OPR'  "
                    MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                    strsql = strsql & "                             ) ECLAIMFULLYPAID, "
                    strsql = strsql & "                             ECLAIMDENIALMAST, "
                    strsql = strsql & "                             RECEIPTMAST "
                    strsql = strsql & "                       WHERE SUBSTR (RECEIPTMAST.RPC_SLNO, 1, 4) = "
                    strsql = strsql & "                                SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                    ' A shortfall is required, so master rows settled in full, or with NULL
                    ' amounts, are excluded.
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.ACTUAL_AMOUNT > "
                    strsql = strsql & "                                    ECLAIMDENIALMAST.SETTLED_AMOUNT "
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO "
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO "
                    strsql = strsql & "                             AND RECEIPTMAST.RP_NO = "
                    strsql = strsql & "                                    SUBSTR (ECLAIMDENIALMAST.BILLNO, 5, 10) "
                    ' The customer marker follows the reference marker of the sub-query above.
                    strsql = strsql & " AND RECEIPTMAST.CU_CODE=? "
                    MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                    If Multihosp = "Y" Then
                        strsql = strsql & "AND RECEIPTMAST.mh_code=? "
                        MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    End If
                    ' The pay-date literal is always appended in this half.
                    If chkrej = False Then
                        strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    strsql = strsql & "                    GROUP BY ECLAIMFULLYPAID.BILLNO, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PTC_PTNAME, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                             RECEIPTMAST.RPD_DATE, "
                    strsql = strsql & "                             RECEIPTMAST.RPC_SLNO, "
                    strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.REM_NO, "
                    strsql = strsql & "                             RECEIPTMAST.CN_CODE, "
                    strsql = strsql & "                   RECEIPTMAST.RPN_CREDIT, "
                    strsql = strsql & "                   RECEIPTMAST.RPN_OUTCOLL "
                    ' UNION drops rows that the fully paid and denial halves produce with
                    ' identical values.
                    strsql = strsql & "                    UNION "
                End If
                ' This is the denial half of the OPR balance part, present in both views.
                strsql = strsql & "                      SELECT SUBSTR (Eclaimdenial.BILLNO, 5, 10) BILLNO, "
                strsql = strsql & "                             Eclaimdenial.BILLNO ACT_BILLNO, "
                strsql = strsql & "                             SUM ( "
                strsql = strsql & "                                NVL (ECLAIMDENIALMAST.ACTUAL_AMOUNT, 0) "
                strsql = strsql & "                                - NVL (ECLAIMDENIALMAST.SETTLED_AMOUNT, 0)) "
                strsql = strsql & "                                netamount, "
                strsql = strsql & "                             SUM (0) Extraamt, "
                strsql = strsql & "                             SUM (0) pendamt, "
                strsql = strsql & "                   RECEIPTMAST.RPN_CREDIT Billamount, "
                strsql = strsql & "                   RECEIPTMAST.RPN_OUTCOLL Collamount, "
                strsql = strsql & "                             Trunc(RECEIPTMAST.RPD_DATE) BILLDATE, "
                strsql = strsql & "                             Eclaimdenial.PT_NO, "
                strsql = strsql & "                             INITCAP (Eclaimdenial.PTC_PTNAME) PTC_PTNAME, "
                strsql = strsql & "                             RECEIPTMAST.RPC_SLNO Bmcslno, "
                strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                strsql = strsql & "                             Eclaimdenial.REM_NO REM_NO, "
                strsql = strsql & "                             RECEIPTMAST.CN_CODE CN_CODE "
                strsql = strsql & "                        FROM (SELECT DISTINCT REM_NO, "
                strsql = strsql & "                                              BILLNO, "
                strsql = strsql & "                                              PT_NO, "
                strsql = strsql & "                                              PTC_PTNAME "
                strsql = strsql & "                                FROM Eclaimdenial "
                ' The reference marker for the denial half; its parameter is added before the
                ' customer parameter below.
                strsql = strsql & " WHERE ECLAIMDENIAL.REFERENCENO=?  AND ECLAIMDENIAL.PRPC_COLLECTION ='Y' AND ECLAIMDENIAL.MODULE='OPR'  "
                MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                ' In the rejection view, only lines with copay 0 or NULL are kept.
                If chkrej = True Then
                    strsql = strsql & "                    AND NVL (Eclaimdenial.copay, 0) = 0   "
                End If
                strsql = strsql & "                             ) Eclaimdenial, "
                strsql = strsql & "                             ECLAIMDENIALMAST, "
                strsql = strsql & "                             RECEIPTMAST "
                strsql = strsql & "                       WHERE SUBSTR (RECEIPTMAST.RPC_SLNO, 1, 4) = "
                strsql = strsql & "                                SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.ACTUAL_AMOUNT > "
                strsql = strsql & "                                    ECLAIMDENIALMAST.SETTLED_AMOUNT "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                strsql = strsql & "                             AND RECEIPTMAST.RP_NO = "
                strsql = strsql & "                                    SUBSTR (ECLAIMDENIALMAST.BILLNO, 5, 10) "
                ' The customer marker and the optional hospital marker close the denial half's
                ' parameter list.
                strsql = strsql & " AND RECEIPTMAST.CU_CODE=? "
                MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                If Multihosp = "Y" Then
                    strsql = strsql & "AND RECEIPTMAST.mh_code=? "
                    MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                ' The pay date is tested only outside the rejection view.
                If chkrej = False Then
                    strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                strsql = strsql & "                    GROUP BY Eclaimdenial.BILLNO, "
                strsql = strsql & "                             Eclaimdenial.PTC_PTNAME, "
                strsql = strsql & "                             RECEIPTMAST.RPD_DATE, "
                strsql = strsql & "                             Eclaimdenial.PT_NO, "
                strsql = strsql & "                             RECEIPTMAST.RPC_SLNO, "
                strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE, "
                strsql = strsql & "                             Eclaimdenial.REM_NO, "
                strsql = strsql & "                   RECEIPTMAST.RPN_CREDIT, "
                strsql = strsql & "                   RECEIPTMAST.RPN_OUTCOLL, "
                ' The closing parenthesis ends the derived table of the balance part.
                strsql = strsql & "                             RECEIPTMAST.CN_CODE) "
                ' This is the middle grouping per bill, which sums the shortfalls of both halves.
                strsql = strsql & "          GROUP BY BILLNO, "
                strsql = strsql & "                   ACT_BILLNO, "
                strsql = strsql & "                   PTC_PTNAME, "
                strsql = strsql & "                   BILLDATE, "
                strsql = strsql & "                   PT_NO, "
                strsql = strsql & "                   Bmcslno, "
                strsql = strsql & "                   PAYDATE, "
                strsql = strsql & "                   REM_NO, "
                strsql = strsql & "                   CN_CODE) "
                ' The outer grouping uses the same keys as the middle level. OU_CODE is not listed
                ' because it comes from the scalar sub-query.
                strsql = strsql & "GROUP BY BILLNO, "
                strsql = strsql & "         ACT_BILLNO, "
                strsql = strsql & "         PTC_PTNAME, "
                strsql = strsql & "         BILLDATE, "
                strsql = strsql & "         PT_NO, "
                strsql = strsql & "         Bmcslno, "
                strsql = strsql & "         PAYDATE, "
                strsql = strsql & "         REM_NO, "
                strsql = strsql & "         CN_CODE "
                ' Rows are sorted by bill number text.
                strsql = strsql & "ORDER BY BILLNO "

            ElseIf Modules = "PBL" Then

                ' PBL reads PBILLMAST, matched on BM_NO and the BMC_SLNO prefix. Like OPC, it
                ' splits every source by customer column: CU_CODE with BMN_CREDIT and BMN_CRRECVD,
                ' and BMC_COPAYDED_CUCODE with the copay-deducted amounts.
                strsql = "   SELECT BILLNO, "
                strsql = strsql & "         ACT_BILLNO, "
                strsql = strsql & "         SUM (netamount) Netamt, "
                strsql = strsql & "         SUM (Extraamt) Extraamt, "
                strsql = strsql & "         SUM (pendamt) pendamt, "
                strsql = strsql & "         MAX(Billamount) Billamount, "
                strsql = strsql & "         MAX (Collamount) collamount, "
                strsql = strsql & "         PTC_PTNAME, "
                strsql = strsql & "         BILLDATE, "
                strsql = strsql & "         PT_NO, "
                strsql = strsql & "         Bmcslno, "
                strsql = strsql & "         PAYDATE, "
                strsql = strsql & "         REM_NO, "
                ' OU_CODE comes from PBILLMAST itself in this module and is carried through every
                ' inner part.
                strsql = strsql & "         OU_CODE, "
                ' The inner parts carry pc_cntrcode instead of CN_CODE. Renaming it here gives the
                ' result the same CN_CODE column name as the other modules.
                strsql = strsql & "       pc_cntrcode  CN_CODE "
                strsql = strsql & "    FROM (  SELECT SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) BILLNO, "
                strsql = strsql & "                   ECLAIMDENIAL.BILLNO ACT_BILLNO, "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.copay, 0)) netamount, "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.CORRECTIONCOPAY, 0)) Extraamt, "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.NETAMOUNT, 0)) pendamt, "
                ' The collected amount for PBL is BMN_CRRECVD, where BIL uses BMN_OUTCOLL.
                strsql = strsql & "                   PBILLMAST.BMN_CREDIT Billamount, "
                strsql = strsql & "                   PBILLMAST.BMN_CRRECVD Collamount, "
                strsql = strsql & "                   Trunc(PBILLMAST.BMD_DATE) BILLDATE, "
                strsql = strsql & "                   Eclaimdenial.PT_NO PT_NO, "
                strsql = strsql & "                   INITCAP (Eclaimdenial.PTC_PTNAME) PTC_PTNAME, "
                strsql = strsql & "                   PBILLMAST.BMC_SLNO Bmcslno, "
                strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                strsql = strsql & "                   Eclaimdenial.REM_NO REM_NO, "
                strsql = strsql & "                   PBILLMAST.OU_CODE OU_CODE, "
                strsql = strsql & "                   PBILLMAST.pc_cntrcode pc_cntrcode "
                ' Comma joins again: each join condition below is needed to stop the three tables
                ' from multiplying rows.
                strsql = strsql & "              FROM Eclaimdenial, PBILLMAST, ECLAIMDENIALMAST "
                strsql = strsql & "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strsql = strsql & "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                ' Characters 5 to 14 of the claim bill number must equal BM_NO. A PBILLMAST row
                ' with the same number but another BMC_SLNO prefix is excluded by the next test.
                strsql = strsql & "                   AND PBILLMAST.BM_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                strsql = strsql & "                   AND SUBSTR (PBILLMAST.bmc_slno, 1, 4) = "
                strsql = strsql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                strsql = strsql & "                   AND Eclaimdenial.PRPC_COLLECTION = 'N' "
                ' The marker order is reference, remittance, customer, then hospital. MODULE is
                ' 'PBL'.
                strsql = strsql & " AND ECLAIMDENIAL.REFERENCENO=? AND ECLAIMDENIAL.REM_NO= ?  AND ECLAIMDENIAL.MODULE='PBL' "
                MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                MyOledbCommand.Parameters.AddWithValue("?", If(remno, ""))
                ' The customer-side denial part is matched on the bill's own CU_CODE. Unlike OPC
                ' there is no top-up flag test, so the two denial parts are told apart only by
                ' which customer column matches cuscode.
                strsql = strsql & " AND PBILLMAST.CU_CODE=? "
                MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                If Multihosp = "Y" Then
                    strsql = strsql & "AND PBILLMAST.mh_code=? "
                    MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                ' The pay-date literal is appended after the markers of this part.
                If chkrej = False Then
                    strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                ' The setting is read for the first PBL part; a missing key means N.
                Dim ZeroBill = System.Configuration.ConfigurationManager.AppSettings.Get("Zerobill")
                If IsNothing(ZeroBill) Then
                    ZeroBill = "N"
                End If
                ' The same four-way copay filter is used as in the other modules.
                If chkrej = True Then
                    strsql = strsql & "                    AND NVL (Eclaimdenial.copay, 0) = 0   "
                ElseIf ZeroBill = "Y" And chkexneg = True Then
                    strsql = strsql & "                   AND Eclaimdenial.copay >= 0 "
                ElseIf ZeroBill = "Y" And chkexneg = False Then
                    strsql = strsql & " "
                ElseIf ZeroBill = "N" And chkexneg = True Then
                    strsql = strsql & "                   AND Eclaimdenial.copay > 0 "
                ElseIf ZeroBill = "N" And chkexneg = False Then
                    strsql = strsql & "                   AND Eclaimdenial.copay <> 0 "
                End If
                ' The grouping includes OU_CODE and pc_cntrcode, which the select list carries.
                strsql = strsql & "          GROUP BY Eclaimdenial.BILLNO, "
                strsql = strsql & "                   Eclaimdenial.PTC_PTNAME, "
                strsql = strsql & "                   PBILLMAST.BMD_DATE, "
                strsql = strsql & "                   Eclaimdenial.PT_NO, "
                strsql = strsql & "                   PBILLMAST.BMC_SLNO, "
                strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE, "
                strsql = strsql & "                   Eclaimdenial.REM_NO, "
                strsql = strsql & "                   PBILLMAST.OU_CODE, "
                strsql = strsql & "                   PBILLMAST.pc_cntrcode, "
                strsql = strsql & "                   PBILLMAST.BMN_CREDIT, "
                strsql = strsql & "                   PBILLMAST.BMN_CRRECVD "

                ' The copay-deducted denial part covers the same kind of lines, reached through
                ' BMC_COPAYDED_CUCODE.
                strsql = strsql & " UNION ALL "
                strsql = strsql & "SELECT SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) BILLNO, "
                strsql = strsql & "                   ECLAIMDENIAL.BILLNO ACT_BILLNO, "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.copay, 0)) netamount, "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.CORRECTIONCOPAY, 0)) Extraamt, "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.NETAMOUNT, 0)) pendamt, "
                ' Billamount and Collamount come from BMN_COPAYDED_CREDIT and
                ' BMN_COPAYDED_CRRECVD. A bill whose CU_CODE and BMC_COPAYDED_CUCODE both equal
                ' cuscode yields a row from each denial part. The outer grouping then sums both
                ' copays while MAX keeps the larger bill amount.
                strsql = strsql & "                   PBILLMAST.BMN_COPAYDED_CREDIT Billamount, "
                strsql = strsql & "                   PBILLMAST.BMN_COPAYDED_CRRECVD Collamount, "
                strsql = strsql & "                   Trunc(PBILLMAST.BMD_DATE) BILLDATE, "
                strsql = strsql & "                   Eclaimdenial.PT_NO PT_NO, "
                strsql = strsql & "                   INITCAP (Eclaimdenial.PTC_PTNAME) PTC_PTNAME, "
                strsql = strsql & "                   PBILLMAST.BMC_SLNO Bmcslno, "
                strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                strsql = strsql & "                   Eclaimdenial.REM_NO REM_NO, "
                strsql = strsql & "                   PBILLMAST.OU_CODE OU_CODE, "
                strsql = strsql & "                   PBILLMAST.pc_cntrcode pc_cntrcode "
                strsql = strsql & "              FROM Eclaimdenial, PBILLMAST, ECLAIMDENIALMAST "
                strsql = strsql & "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strsql = strsql & "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                strsql = strsql & "                   AND PBILLMAST.BM_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                strsql = strsql & "                   AND SUBSTR (PBILLMAST.bmc_slno, 1, 4) = "
                strsql = strsql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                strsql = strsql & "                   AND Eclaimdenial.PRPC_COLLECTION = 'N' "
                strsql = strsql & " AND ECLAIMDENIAL.REFERENCENO=? AND ECLAIMDENIAL.REM_NO= ?  AND ECLAIMDENIAL.MODULE='PBL' "
                MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                MyOledbCommand.Parameters.AddWithValue("?", If(remno, ""))
                ' The customer test is on the copay-deducted column; parameters still run
                ' reference, remittance, customer, hospital.
                strsql = strsql & " AND PBILLMAST.BMC_COPAYDED_CUCODE=? "
                MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                If Multihosp = "Y" Then
                    strsql = strsql & "AND PBILLMAST.mh_code=? "
                    MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                If chkrej = False Then
                    strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                ' The setting is read again into the same variable, and a missing key gives N
                ' again.
                ZeroBill = System.Configuration.ConfigurationManager.AppSettings.Get("Zerobill")
                If IsNothing(ZeroBill) Then
                    ZeroBill = "N"
                End If
                ' This is the copay filter for the copay-deducted denial part.
                If chkrej = True Then
                    strsql = strsql & "                    AND NVL (Eclaimdenial.copay, 0) = 0   "
                ElseIf ZeroBill = "Y" And chkexneg = True Then
                    strsql = strsql & "                   AND Eclaimdenial.copay >= 0 "
                ElseIf ZeroBill = "Y" And chkexneg = False Then
                    strsql = strsql & " "
                ElseIf ZeroBill = "N" And chkexneg = True Then
                    strsql = strsql & "                   AND Eclaimdenial.copay > 0 "
                ElseIf ZeroBill = "N" And chkexneg = False Then
                    strsql = strsql & "                   AND Eclaimdenial.copay <> 0 "
                End If
                ' Lines are grouped with the copay-deducted amounts.
                strsql = strsql & "          GROUP BY Eclaimdenial.BILLNO, "
                strsql = strsql & "                   Eclaimdenial.PTC_PTNAME, "
                strsql = strsql & "                   PBILLMAST.BMD_DATE, "
                strsql = strsql & "                   Eclaimdenial.PT_NO, "
                strsql = strsql & "                   PBILLMAST.BMC_SLNO, "
                strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE, "
                strsql = strsql & "                   Eclaimdenial.REM_NO, "
                strsql = strsql & "                   PBILLMAST.OU_CODE, "
                strsql = strsql & "                   PBILLMAST.pc_cntrcode, "
                strsql = strsql & "                   PBILLMAST.BMN_COPAYDED_CREDIT, "
                strsql = strsql & "                   PBILLMAST.BMN_COPAYDED_CRRECVD "

                ' Both PBL fully paid parts are appended only when chkrej is False.
                If chkrej = False Then
                    strsql = strsql & "          UNION ALL "
                    ' This is the customer-side fully paid part, with BMN_CREDIT and BMN_CRRECVD.
                    strsql = strsql & "            SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.BILLNO ACT_BILLNO, "
                    strsql = strsql & "                   SUM (NVL (ECLAIMFULLYPAID.NETAMOUNT, 0)) netamount, "
                    strsql = strsql & "                   SUM (0) Extraamt, "
                    strsql = strsql & "                   SUM (0) pendamt, "
                    strsql = strsql & "                   PBILLMAST.BMN_CREDIT Billamount, "
                    strsql = strsql & "                   PBILLMAST.BMN_CRRECVD Collamount, "
                    strsql = strsql & "                   Trunc(PBILLMAST.BMD_DATE) BILLDATE, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                   INITCAP (ECLAIMFULLYPAID.PTC_PTNAME) PTC_PTNAME, "
                    strsql = strsql & "                   PBILLMAST.BMC_SLNO Bmcslno, "
                    strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.REM_NO REM_NO, "
                    strsql = strsql & "                   PBILLMAST.OU_CODE OU_CODE, "
                    strsql = strsql & "                   PBILLMAST.pc_cntrcode pc_cntrcode "
                    strsql = strsql & "              FROM ECLAIMFULLYPAID, ECLAIMDENIALMAST, PBILLMAST "
                    strsql = strsql & "             WHERE     ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO "
                    strsql = strsql & "                   AND ECLAIMFULLYPAID.PRPC_COLLECTION = 'N' "
                    strsql = strsql & " AND ECLAIMFULLYPAID.REFERENCENO=? AND ECLAIMFULLYPAID.REM_NO= ?  AND ECLAIMFULLYPAID.MODULE='PBL' "
                    MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                    MyOledbCommand.Parameters.AddWithValue("?", If(remno, ""))
                    ' The customer marker follows the remittance marker in this part.
                    strsql = strsql & " AND PBILLMAST.CU_CODE=? "
                    MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                    If Multihosp = "Y" Then
                        strsql = strsql & "AND PBILLMAST.mh_code=? "
                        MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    End If
                    ' This literal is always appended inside this block.
                    If chkrej = False Then
                        strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    strsql = strsql & "                   AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO "
                    strsql = strsql & "                   AND PBILLMAST.BM_NO = SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) "
                    strsql = strsql & "                   AND SUBSTR (PBILLMAST.bmc_slno, 1, 4) = "
                    strsql = strsql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                    ' Lines are grouped per fully paid bill, keeping OU_CODE and pc_cntrcode as
                    ' keys.
                    strsql = strsql & "          GROUP BY ECLAIMFULLYPAID.BILLNO, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PTC_PTNAME, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                   PBILLMAST.BMD_DATE, "
                    strsql = strsql & "                   PBILLMAST.BMC_SLNO, "
                    strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.REM_NO, "
                    strsql = strsql & "                   PBILLMAST.OU_CODE, "
                    strsql = strsql & "                   PBILLMAST.pc_cntrcode,  "
                    strsql = strsql & "                   PBILLMAST.BMN_CREDIT, "
                    strsql = strsql & "                   PBILLMAST.BMN_CRRECVD "
                    ' This is the copay-deducted fully paid part. UNION ALL keeps its rows even
                    ' when they equal the part above, so the outer SUM adds both.
                    strsql = strsql & "          UNION ALL "
                    strsql = strsql & "            SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.BILLNO ACT_BILLNO, "
                    strsql = strsql & "                   SUM (NVL (ECLAIMFULLYPAID.NETAMOUNT, 0)) netamount, "
                    strsql = strsql & "                   SUM (0) Extraamt, "
                    strsql = strsql & "                   SUM (0) pendamt, "
                    ' The copay-deducted amounts fill Billamount and Collamount for this part.
                    strsql = strsql & "                   PBILLMAST.BMN_COPAYDED_CREDIT Billamount, "
                    strsql = strsql & "                   PBILLMAST.BMN_COPAYDED_CRRECVD Collamount, "
                    strsql = strsql & "                   Trunc(PBILLMAST.BMD_DATE) BILLDATE, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                   INITCAP (ECLAIMFULLYPAID.PTC_PTNAME) PTC_PTNAME, "
                    strsql = strsql & "                   PBILLMAST.BMC_SLNO Bmcslno, "
                    strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.REM_NO REM_NO, "
                    strsql = strsql & "                   PBILLMAST.OU_CODE OU_CODE, "
                    strsql = strsql & "                   PBILLMAST.pc_cntrcode pc_cntrcode "
                    strsql = strsql & "              FROM ECLAIMFULLYPAID, ECLAIMDENIALMAST, PBILLMAST "
                    strsql = strsql & "             WHERE     ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO "
                    strsql = strsql & "                   AND ECLAIMFULLYPAID.PRPC_COLLECTION = 'N' "
                    strsql = strsql & " AND ECLAIMFULLYPAID.REFERENCENO=? AND ECLAIMFULLYPAID.REM_NO= ?  AND ECLAIMFULLYPAID.MODULE='PBL' "
                    MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                    MyOledbCommand.Parameters.AddWithValue("?", If(remno, ""))
                    ' The copay-deducted customer column is used here, with reference and
                    ' remittance markers before it as in the part above.
                    strsql = strsql & " AND PBILLMAST.BMC_COPAYDED_CUCODE=? "
                    MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                    If Multihosp = "Y" Then
                        strsql = strsql & "AND PBILLMAST.mh_code=? "
                        MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    End If
                    ' This literal is always appended, since chkrej is False here.
                    If chkrej = False Then
                        strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    strsql = strsql & "                   AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO "
                    strsql = strsql & "                   AND PBILLMAST.BM_NO = SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) "
                    strsql = strsql & "                   AND SUBSTR (PBILLMAST.bmc_slno, 1, 4) = "
                    strsql = strsql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                    strsql = strsql & "          GROUP BY ECLAIMFULLYPAID.BILLNO, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PTC_PTNAME, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                   PBILLMAST.BMD_DATE, "
                    strsql = strsql & "                   PBILLMAST.BMC_SLNO, "
                    strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.REM_NO, "
                    strsql = strsql & "                   PBILLMAST.OU_CODE, "
                    strsql = strsql & "                   PBILLMAST.pc_cntrcode,  "
                    strsql = strsql & "                   PBILLMAST.BMN_COPAYDED_CREDIT, "
                    strsql = strsql & "                   PBILLMAST.BMN_COPAYDED_CRRECVD "
                End If
                ' This is the balance part for PBL. Its derived table holds four halves when
                ' chkrej is False and two when it is True.
                strsql = strsql & "          UNION ALL "
                strsql = strsql & "            SELECT DISTINCT BILLNO, "
                strsql = strsql & "                            ACT_BILLNO, "
                strsql = strsql & "                            SUM (netamount) netamount, "
                strsql = strsql & "                            SUM (Extraamt) Extraamt, "
                strsql = strsql & "                            SUM (pendamt) pendamt, "
                strsql = strsql & "         MAX(Billamount) Billamount, "
                strsql = strsql & "         MAX (Collamount) collamount, "
                strsql = strsql & "                            BILLDATE, "
                strsql = strsql & "                            PT_NO, "
                strsql = strsql & "                            PTC_PTNAME, "
                strsql = strsql & "                            Bmcslno, "
                strsql = strsql & "                            PAYDATE, "
                strsql = strsql & "                            REM_NO, "
                strsql = strsql & "                            OU_CODE, "
                ' OU_CODE and pc_cntrcode are carried in the same positions as in the first part,
                ' so UNION ALL lines up all fifteen columns.
                strsql = strsql & "                            pc_cntrcode "
                strsql = strsql & "              FROM (  "
                ' The fully paid halves of the balance part are left out in the rejection view,
                ' together with the UNION that follows them.
                If chkrej = False Then
                    strsql = strsql & "                              SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.BILLNO ACT_BILLNO, "
                    strsql = strsql & "                             SUM ( "
                    strsql = strsql & "                                NVL (ECLAIMDENIALMAST.ACTUAL_AMOUNT, 0) "
                    strsql = strsql & "                                - NVL (ECLAIMDENIALMAST.SETTLED_AMOUNT, 0)) "
                    strsql = strsql & "                                netamount, "
                    strsql = strsql & "                             SUM (0) Extraamt, "
                    strsql = strsql & "                             SUM (0) pendamt, "
                    strsql = strsql & "                   PBILLMAST.BMN_CREDIT Billamount, "
                    strsql = strsql & "                   PBILLMAST.BMN_CRRECVD Collamount, "
                    strsql = strsql & "                             Trunc(PBILLMAST.BMD_DATE) BILLDATE, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                             INITCAP (ECLAIMFULLYPAID.PTC_PTNAME) PTC_PTNAME, "
                    strsql = strsql & "                             PBILLMAST.BMC_SLNO Bmcslno, "
                    strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.REM_NO REM_NO, "
                    strsql = strsql & "                             PBILLMAST.OU_CODE OU_CODE, "
                    strsql = strsql & "                   PBILLMAST.pc_cntrcode pc_cntrcode "
                    ' The distinct sub-query gives one row per remittance, bill, patient number
                    ' and name. A bill with four fully paid lines therefore adds its master
                    ' shortfall once per distinct combination, not four times.
                    strsql = strsql & "                        FROM (SELECT DISTINCT REM_NO, "
                    strsql = strsql & "                                              BILLNO, "
                    strsql = strsql & "                                              PT_NO, "
                    strsql = strsql & "                                              PTC_PTNAME "
                    strsql = strsql & "                                FROM ECLAIMFULLYPAID "
                    ' The lines are filtered by reference, flag 'Y' and module 'PBL'; remno is not
                    ' applied.
                    strsql = strsql & " WHERE ECLAIMFULLYPAID.REFERENCENO=? AND ECLAIMFULLYPAID.PRPC_COLLECTION ='Y'   AND ECLAIMFULLYPAID.MODULE='PBL' "
                    MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                    strsql = strsql & "                             ) ECLAIMFULLYPAID, "
                    strsql = strsql & "                             ECLAIMDENIALMAST, "
                    strsql = strsql & "                             PBILLMAST "
                    strsql = strsql & "                       WHERE SUBSTR (PBILLMAST.bmc_slno, 1, 4) = "
                    strsql = strsql & "                                SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                    ' Only master rows whose actual amount exceeds the settled amount contribute.
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.ACTUAL_AMOUNT > "
                    strsql = strsql & "                                    ECLAIMDENIALMAST.SETTLED_AMOUNT "
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO "
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO "
                    strsql = strsql & "                             AND PBILLMAST.BM_NO = "
                    strsql = strsql & "                                    SUBSTR (ECLAIMDENIALMAST.BILLNO, 5, 10) "
                    ' The customer marker follows the sub-query's reference marker, and the
                    ' hospital marker follows it when enabled.
                    strsql = strsql & " AND PBILLMAST.CU_CODE=? "
                    MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                    If Multihosp = "Y" Then
                        strsql = strsql & "AND PBILLMAST.mh_code=? "
                        MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    End If
                    ' This literal is always appended in this half.
                    If chkrej = False Then
                        strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    strsql = strsql & "                    GROUP BY ECLAIMFULLYPAID.BILLNO, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PTC_PTNAME, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                             PBILLMAST.BMD_DATE, "
                    strsql = strsql & "                             PBILLMAST.BMC_SLNO, "
                    strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.REM_NO, "
                    strsql = strsql & "                             PBILLMAST.OU_CODE, "
                    strsql = strsql & "                   PBILLMAST.BMN_CREDIT, "
                    strsql = strsql & "                   PBILLMAST.BMN_CRRECVD, "
                    strsql = strsql & "                   PBILLMAST.pc_cntrcode  "
                    ' The next fragment starts with spaces, so the keyword does not run into
                    ' SELECT even though it has no trailing space. As in OPC, operators run left
                    ' to right: the UNION after the second fully paid half removes duplicates
                    ' across both fully paid halves and the first denial half.
                    strsql = strsql & "                    UNION ALL"
                    ' This is the copay-deducted fully paid half of the balance part.
                    strsql = strsql & "                              SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.BILLNO ACT_BILLNO, "
                    strsql = strsql & "                             SUM ( "
                    strsql = strsql & "                                NVL (ECLAIMDENIALMAST.ACTUAL_AMOUNT, 0) "
                    strsql = strsql & "                                - NVL (ECLAIMDENIALMAST.SETTLED_AMOUNT, 0)) "
                    strsql = strsql & "                                netamount, "
                    strsql = strsql & "                             SUM (0) Extraamt, "
                    strsql = strsql & "                             SUM (0) pendamt, "
                    strsql = strsql & "                   PBILLMAST.BMN_COPAYDED_CREDIT Billamount, "
                    strsql = strsql & "                   PBILLMAST.BMN_COPAYDED_CRRECVD Collamount, "
                    strsql = strsql & "                             Trunc(PBILLMAST.BMD_DATE) BILLDATE, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                             INITCAP (ECLAIMFULLYPAID.PTC_PTNAME) PTC_PTNAME, "
                    strsql = strsql & "                             PBILLMAST.BMC_SLNO Bmcslno, "
                    strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.REM_NO REM_NO, "
                    strsql = strsql & "                             PBILLMAST.OU_CODE OU_CODE, "
                    strsql = strsql & "                   PBILLMAST.pc_cntrcode pc_cntrcode "
                    strsql = strsql & "                        FROM (SELECT DISTINCT REM_NO, "
                    strsql = strsql & "                                              BILLNO, "
                    strsql = strsql & "                                              PT_NO, "
                    strsql = strsql & "                                              PTC_PTNAME "
                    strsql = strsql & "                                FROM ECLAIMFULLYPAID "
                    strsql = strsql & " WHERE ECLAIMFULLYPAID.REFERENCENO=? AND ECLAIMFULLYPAID.PRPC_COLLECTION ='Y'   AND ECLAIMFULLYPAID.MODULE='PBL' "
                    MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                    strsql = strsql & "                             ) ECLAIMFULLYPAID, "
                    strsql = strsql & "                             ECLAIMDENIALMAST, "
                    strsql = strsql & "                             PBILLMAST "
                    strsql = strsql & "                       WHERE SUBSTR (PBILLMAST.bmc_slno, 1, 4) = "
                    strsql = strsql & "                                SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.ACTUAL_AMOUNT > "
                    strsql = strsql & "                                    ECLAIMDENIALMAST.SETTLED_AMOUNT "
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO "
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO "
                    strsql = strsql & "                             AND PBILLMAST.BM_NO = "
                    strsql = strsql & "                                    SUBSTR (ECLAIMDENIALMAST.BILLNO, 5, 10) "
                    ' The customer is matched on BMC_COPAYDED_CUCODE for this half.
                    strsql = strsql & " AND PBILLMAST.BMC_COPAYDED_CUCODE=? "
                    MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                    If Multihosp = "Y" Then
                        strsql = strsql & "AND PBILLMAST.mh_code=? "
                        MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    End If
                    If chkrej = False Then
                        strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    strsql = strsql & "                    GROUP BY ECLAIMFULLYPAID.BILLNO, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PTC_PTNAME, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                             PBILLMAST.BMD_DATE, "
                    strsql = strsql & "                             PBILLMAST.BMC_SLNO, "
                    strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.REM_NO, "
                    strsql = strsql & "                             PBILLMAST.OU_CODE, "
                    strsql = strsql & "                   PBILLMAST.BMN_COPAYDED_CREDIT, "
                    strsql = strsql & "                   PBILLMAST.BMN_COPAYDED_CRRECVD, "
                    strsql = strsql & "                   PBILLMAST.pc_cntrcode  "
                    ' This UNION merges the fully paid halves with the customer-side denial half
                    ' and drops exact duplicates among them.
                    strsql = strsql & "                    UNION "
                End If
                ' This is the customer-side denial half. In the rejection view, the derived table
                ' begins here.
                strsql = strsql & "                      SELECT SUBSTR (Eclaimdenial.BILLNO, 5, 10) BILLNO, "
                strsql = strsql & "                             Eclaimdenial.BILLNO ACT_BILLNO, "
                strsql = strsql & "                             SUM ( "
                strsql = strsql & "                                NVL (ECLAIMDENIALMAST.ACTUAL_AMOUNT, 0) "
                strsql = strsql & "                                - NVL (ECLAIMDENIALMAST.SETTLED_AMOUNT, 0)) "
                strsql = strsql & "                                netamount, "
                strsql = strsql & "                             SUM (0) Extraamt, "
                strsql = strsql & "                             SUM (0) pendamt, "
                strsql = strsql & "                   PBILLMAST.BMN_CREDIT Billamount, "
                strsql = strsql & "                   PBILLMAST.BMN_CRRECVD Collamount, "
                strsql = strsql & "                             Trunc(PBILLMAST.BMD_DATE) BILLDATE, "
                strsql = strsql & "                             Eclaimdenial.PT_NO, "
                strsql = strsql & "                             INITCAP (Eclaimdenial.PTC_PTNAME) PTC_PTNAME, "
                strsql = strsql & "                             PBILLMAST.BMC_SLNO Bmcslno, "
                strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                strsql = strsql & "                             Eclaimdenial.REM_NO REM_NO, "
                strsql = strsql & "                             PBILLMAST.OU_CODE OU_CODE, "
                strsql = strsql & "                   PBILLMAST.pc_cntrcode pc_cntrcode "
                strsql = strsql & "                        FROM (SELECT DISTINCT REM_NO, "
                strsql = strsql & "                                              BILLNO, "
                strsql = strsql & "                                              PT_NO, "
                strsql = strsql & "                                              PTC_PTNAME "
                strsql = strsql & "                                FROM Eclaimdenial "
                strsql = strsql & " WHERE ECLAIMDENIAL.REFERENCENO=? AND ECLAIMDENIAL.PRPC_COLLECTION ='Y' AND ECLAIMDENIAL.MODULE='PBL'  "
                MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                ' In the rejection view, the distinct denial lines are limited to copay 0 or NULL
                ' before the join.
                If chkrej = True Then
                    strsql = strsql & "                    AND NVL (Eclaimdenial.copay, 0) = 0   "
                End If
                strsql = strsql & "                             ) Eclaimdenial, "
                strsql = strsql & "                             ECLAIMDENIALMAST, "
                strsql = strsql & "                             PBILLMAST "
                strsql = strsql & "                       WHERE SUBSTR (PBILLMAST.bmc_slno, 1, 4) = "
                strsql = strsql & "                                SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.ACTUAL_AMOUNT > "
                strsql = strsql & "                                    ECLAIMDENIALMAST.SETTLED_AMOUNT "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                strsql = strsql & "                             AND PBILLMAST.BM_NO = "
                strsql = strsql & "                                    SUBSTR (ECLAIMDENIALMAST.BILLNO, 5, 10) "
                ' These are the customer marker and optional hospital marker for this half.
                strsql = strsql & " AND PBILLMAST.CU_CODE=? "
                MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                If Multihosp = "Y" Then
                    strsql = strsql & "AND PBILLMAST.mh_code=? "
                    MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                ' The pay-date test is appended only outside the rejection view.
                If chkrej = False Then
                    strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If

                strsql = strsql & "                    GROUP BY Eclaimdenial.BILLNO, "
                strsql = strsql & "                             Eclaimdenial.PTC_PTNAME, "
                strsql = strsql & "                             PBILLMAST.BMD_DATE, "
                strsql = strsql & "                             Eclaimdenial.PT_NO, "
                strsql = strsql & "                             PBILLMAST.BMC_SLNO, "
                strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE, "
                strsql = strsql & "                             Eclaimdenial.REM_NO, "
                strsql = strsql & "                             PBILLMAST.OU_CODE, "
                strsql = strsql & "                   PBILLMAST.BMN_CREDIT, "
                strsql = strsql & "                   PBILLMAST.BMN_CRRECVD, "
                strsql = strsql & "                   PBILLMAST.pc_cntrcode "
                ' UNION ALL appends the copay-deducted denial half without removing duplicates.
                strsql = strsql & " UNION ALL "
                ' This is the copay-deducted denial half, matched on BMC_COPAYDED_CUCODE and
                ' reporting the copay-deducted amounts.
                strsql = strsql & "                      SELECT SUBSTR (Eclaimdenial.BILLNO, 5, 10) BILLNO, "
                strsql = strsql & "                             Eclaimdenial.BILLNO ACT_BILLNO, "
                strsql = strsql & "                             SUM ( "
                strsql = strsql & "                                NVL (ECLAIMDENIALMAST.ACTUAL_AMOUNT, 0) "
                strsql = strsql & "                                - NVL (ECLAIMDENIALMAST.SETTLED_AMOUNT, 0)) "
                strsql = strsql & "                                netamount, "
                strsql = strsql & "                             SUM (0) Extraamt, "
                strsql = strsql & "                             SUM (0) pendamt, "
                strsql = strsql & "                   PBILLMAST.BMN_COPAYDED_CREDIT Billamount, "
                strsql = strsql & "                   PBILLMAST.BMN_COPAYDED_CRRECVD Collamount, "
                strsql = strsql & "                             Trunc(PBILLMAST.BMD_DATE) BILLDATE, "
                strsql = strsql & "                             Eclaimdenial.PT_NO, "
                strsql = strsql & "                             INITCAP (Eclaimdenial.PTC_PTNAME) PTC_PTNAME, "
                strsql = strsql & "                             PBILLMAST.BMC_SLNO Bmcslno, "
                strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                strsql = strsql & "                             Eclaimdenial.REM_NO REM_NO, "
                strsql = strsql & "                             PBILLMAST.OU_CODE OU_CODE, "
                strsql = strsql & "                   PBILLMAST.pc_cntrcode pc_cntrcode "
                strsql = strsql & "                        FROM (SELECT DISTINCT REM_NO, "
                strsql = strsql & "                                              BILLNO, "
                strsql = strsql & "                                              PT_NO, "
                strsql = strsql & "                                              PTC_PTNAME "
                strsql = strsql & "                                FROM Eclaimdenial "
                strsql = strsql & " WHERE ECLAIMDENIAL.REFERENCENO=? AND ECLAIMDENIAL.PRPC_COLLECTION ='Y' AND ECLAIMDENIAL.MODULE='PBL'  "
                MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                ' In the rejection view, the copay 0 or NULL limit applies to this half as well.
                If chkrej = True Then
                    strsql = strsql & "                    AND NVL (Eclaimdenial.copay, 0) = 0   "
                End If
                strsql = strsql & "                             ) Eclaimdenial, "
                strsql = strsql & "                             ECLAIMDENIALMAST, "
                strsql = strsql & "                             PBILLMAST "
                strsql = strsql & "                       WHERE SUBSTR (PBILLMAST.bmc_slno, 1, 4) = "
                strsql = strsql & "                                SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.ACTUAL_AMOUNT > "
                strsql = strsql & "                                    ECLAIMDENIALMAST.SETTLED_AMOUNT "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                strsql = strsql & "                             AND PBILLMAST.BM_NO = "
                strsql = strsql & "                                    SUBSTR (ECLAIMDENIALMAST.BILLNO, 5, 10) "
                strsql = strsql & " AND PBILLMAST.BMC_COPAYDED_CUCODE=? "
                MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                If Multihosp = "Y" Then
                    strsql = strsql & "AND PBILLMAST.mh_code=? "
                    MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                If chkrej = False Then
                    strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                strsql = strsql & "                    GROUP BY Eclaimdenial.BILLNO, "
                strsql = strsql & "                             Eclaimdenial.PTC_PTNAME, "
                strsql = strsql & "                             PBILLMAST.BMD_DATE, "
                strsql = strsql & "                             Eclaimdenial.PT_NO, "
                strsql = strsql & "                             PBILLMAST.BMC_SLNO, "
                strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE, "
                strsql = strsql & "                             Eclaimdenial.REM_NO, "
                strsql = strsql & "                             PBILLMAST.OU_CODE, "
                strsql = strsql & "                   PBILLMAST.BMN_COPAYDED_CREDIT, "
                strsql = strsql & "                   PBILLMAST.BMN_COPAYDED_CRRECVD, "
                strsql = strsql & "                   PBILLMAST.pc_cntrcode"
                ' This closes the balance part's derived table.
                strsql = strsql & ") "
                ' This is the middle grouping per bill, keeping OU_CODE and pc_cntrcode as keys.
                strsql = strsql & "          GROUP BY BILLNO, "
                strsql = strsql & "                   ACT_BILLNO, "
                strsql = strsql & "                   PTC_PTNAME, "
                strsql = strsql & "                   BILLDATE, "
                strsql = strsql & "                   PT_NO, "
                strsql = strsql & "                   Bmcslno, "
                strsql = strsql & "                   PAYDATE, "
                strsql = strsql & "                   REM_NO, "
                strsql = strsql & "                   OU_CODE, "
                strsql = strsql & "                   pc_cntrcode) "
                ' This is the outer grouping per bill. pc_cntrcode leaves the query as CN_CODE
                ' through the alias in the outer select.
                strsql = strsql & "GROUP BY BILLNO, "
                strsql = strsql & "         ACT_BILLNO, "
                strsql = strsql & "         PTC_PTNAME, "
                strsql = strsql & "         BILLDATE, "
                strsql = strsql & "         PT_NO, "
                strsql = strsql & "         Bmcslno, "
                strsql = strsql & "         PAYDATE, "
                strsql = strsql & "         REM_NO, "
                strsql = strsql & "         OU_CODE, "
                strsql = strsql & "                  pc_cntrcode "
                ' Rows are sorted by bill number text.
                strsql = strsql & "ORDER BY BILLNO "

            ElseIf Modules = "IPC" Then
                ' IPC reads DISBILLMAST, matched on DM_NO and the DMC_SLNO prefix, with the same
                ' customer-column split as PBL.
                strsql = "   SELECT BILLNO, "
                strsql = strsql & "         ACT_BILLNO, "
                strsql = strsql & "         SUM (netamount) Netamt, "
                strsql = strsql & "         SUM (Extraamt) Extraamt, "
                strsql = strsql & "         SUM (pendamt) pendamt, "
                strsql = strsql & "         MAX(Billamount) Billamount, "
                strsql = strsql & "         MAX (Collamount) collamount, "
                strsql = strsql & "         PTC_PTNAME, "
                strsql = strsql & "         BILLDATE, "
                strsql = strsql & "         PT_NO, "
                strsql = strsql & "         Bmcslno, "
                strsql = strsql & "         PAYDATE, "
                strsql = strsql & "         REM_NO, "
                ' OU_CODE comes from ipparam for the session's hospital, not from DISBILLMAST. Its
                ' marker is first, so the session value is bound first and untrimmed. Several
                ' matching ipparam rows make Oracle raise an error, which ends in the Catch.
                strsql = strsql & "         (select OU_CODE from ipparam  where MH_CODE=?) OU_CODE, "
                MyOledbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
                strsql = strsql & "         CN_CODE "
                strsql = strsql & "    FROM (  SELECT SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) BILLNO, "
                strsql = strsql & "                   ECLAIMDENIAL.BILLNO ACT_BILLNO, "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.copay, 0)) netamount, "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.CORRECTIONCOPAY, 0)) Extraamt, "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.NETAMOUNT, 0)) pendamt, "
                ' DMN_CREDIT and DMN_CRRECVD are the customer-side bill amounts.
                strsql = strsql & "                   DISBILLMAST.DMN_CREDIT Billamount, "
                strsql = strsql & "                   DISBILLMAST.DMN_CRRECVD Collamount, "
                strsql = strsql & "                   Trunc(DISBILLMAST.DMD_DATE) BILLDATE, "
                strsql = strsql & "                   Eclaimdenial.PT_NO PT_NO, "
                strsql = strsql & "                   INITCAP (Eclaimdenial.PTC_PTNAME) PTC_PTNAME, "
                strsql = strsql & "                   DISBILLMAST.DMC_SLNO Bmcslno, "
                strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                strsql = strsql & "                   Eclaimdenial.REM_NO REM_NO, "
                strsql = strsql & "                   DISBILLMAST.CN_CODE CN_CODE "
                strsql = strsql & "              FROM Eclaimdenial, DISBILLMAST, ECLAIMDENIALMAST "
                strsql = strsql & "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strsql = strsql & "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                ' DM_NO is compared with characters 5 to 14 of the claim bill number, and the
                ' DMC_SLNO prefix with the first four.
                strsql = strsql & "                   AND DISBILLMAST.DM_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                strsql = strsql & "                   AND SUBSTR (DISBILLMAST.DMC_SLNO, 1, 4) = "
                strsql = strsql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                strsql = strsql & "                   AND Eclaimdenial.PRPC_COLLECTION = 'N' "
                ' The marker order for the first IPC part is reference, remittance, customer,
                ' hospital. MODULE is 'IPC'.
                strsql = strsql & " AND ECLAIMDENIAL.REFERENCENO=? AND ECLAIMDENIAL.REM_NO= ?   AND ECLAIMDENIAL.MODULE='IPC' "
                MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                MyOledbCommand.Parameters.AddWithValue("?", If(remno, ""))
                strsql = strsql & " AND DISBILLMAST.CU_CODE=? "
                MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                If Multihosp = "Y" Then
                    strsql = strsql & "AND DISBILLMAST.mh_code=? "
                    MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                ' The pay-date literal comes after this part's markers.
                If chkrej = False Then
                    strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                ' A missing Zerobill key defaults to N, as in every module.
                Dim ZeroBill = System.Configuration.ConfigurationManager.AppSettings.Get("Zerobill")
                If IsNothing(ZeroBill) Then
                    ZeroBill = "N"
                End If
                ' This is the copay filter for customer-side denial lines.
                If chkrej = True Then
                    strsql = strsql & "                    AND NVL (Eclaimdenial.copay, 0) = 0   "
                ElseIf ZeroBill = "Y" And chkexneg = True Then
                    strsql = strsql & "                   AND Eclaimdenial.copay >= 0 "
                ElseIf ZeroBill = "Y" And chkexneg = False Then
                    strsql = strsql & " "
                ElseIf ZeroBill = "N" And chkexneg = True Then
                    strsql = strsql & "                   AND Eclaimdenial.copay > 0 "
                ElseIf ZeroBill = "N" And chkexneg = False Then
                    strsql = strsql & "                   AND Eclaimdenial.copay <> 0 "
                End If
                ' Lines are grouped with DMN_CREDIT and DMN_CRRECVD as keys.
                strsql = strsql & "          GROUP BY Eclaimdenial.BILLNO, "
                strsql = strsql & "                   Eclaimdenial.PTC_PTNAME, "
                strsql = strsql & "                   DISBILLMAST.DMD_DATE, "
                strsql = strsql & "                   Eclaimdenial.PT_NO, "
                strsql = strsql & "                   DISBILLMAST.DMC_SLNO, "
                strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE, "
                strsql = strsql & "                   Eclaimdenial.REM_NO, "
                strsql = strsql & "                   DISBILLMAST.CN_CODE, "
                strsql = strsql & "                   DISBILLMAST.DMN_CREDIT, "
                strsql = strsql & "                   DISBILLMAST.DMN_CRRECVD "
                ' This is the copay-deducted denial part, matched on DMC_COPAYDED_CUCODE. No
                ' top-up test separates it from the part above.
                strsql = strsql & " UNION ALL "
                strsql = strsql & "SELECT SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) BILLNO, "
                strsql = strsql & "                   ECLAIMDENIAL.BILLNO ACT_BILLNO, "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.copay, 0)) netamount, "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.CORRECTIONCOPAY, 0)) Extraamt, "
                strsql = strsql & "                   SUM (NVL (Eclaimdenial.NETAMOUNT, 0)) pendamt, "
                ' Billamount and Collamount switch to DMN_COPAYDED_CREDIT and
                ' DMN_COPAYDED_CRRECVD.
                strsql = strsql & "                   DISBILLMAST.DMN_COPAYDED_CREDIT Billamount, "
                strsql = strsql & "                   DISBILLMAST.DMN_COPAYDED_CRRECVD Collamount, "
                strsql = strsql & "                   Trunc(DISBILLMAST.DMD_DATE) BILLDATE, "
                strsql = strsql & "                   Eclaimdenial.PT_NO PT_NO, "
                strsql = strsql & "                   INITCAP (Eclaimdenial.PTC_PTNAME) PTC_PTNAME, "
                strsql = strsql & "                   DISBILLMAST.DMC_SLNO Bmcslno, "
                strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                strsql = strsql & "                   Eclaimdenial.REM_NO REM_NO, "
                strsql = strsql & "                   DISBILLMAST.CN_CODE CN_CODE "
                strsql = strsql & "              FROM Eclaimdenial, DISBILLMAST, ECLAIMDENIALMAST "
                strsql = strsql & "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strsql = strsql & "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                strsql = strsql & "                   AND DISBILLMAST.DM_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                strsql = strsql & "                   AND SUBSTR (DISBILLMAST.DMC_SLNO, 1, 4) = "
                strsql = strsql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                strsql = strsql & "                   AND Eclaimdenial.PRPC_COLLECTION = 'N' "
                strsql = strsql & " AND ECLAIMDENIAL.REFERENCENO=? AND ECLAIMDENIAL.REM_NO= ?   AND ECLAIMDENIAL.MODULE='IPC' "
                MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                MyOledbCommand.Parameters.AddWithValue("?", If(remno, ""))
                strsql = strsql & " AND DISBILLMAST.DMC_COPAYDED_CUCODE=? "
                MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                If Multihosp = "Y" Then
                    strsql = strsql & "AND DISBILLMAST.mh_code=? "
                    MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                If chkrej = False Then
                    strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                ' The setting is read a second time for the copay-deducted part.
                ZeroBill = System.Configuration.ConfigurationManager.AppSettings.Get("Zerobill")
                If IsNothing(ZeroBill) Then
                    ZeroBill = "N"
                End If
                ' This is the copay filter for copay-deducted denial lines.
                If chkrej = True Then
                    strsql = strsql & "                    AND NVL (Eclaimdenial.copay, 0) = 0   "
                ElseIf ZeroBill = "Y" And chkexneg = True Then
                    strsql = strsql & "                   AND Eclaimdenial.copay >= 0 "
                ElseIf ZeroBill = "Y" And chkexneg = False Then
                    strsql = strsql & " "
                ElseIf ZeroBill = "N" And chkexneg = True Then
                    strsql = strsql & "                   AND Eclaimdenial.copay > 0 "
                ElseIf ZeroBill = "N" And chkexneg = False Then
                    strsql = strsql & "                   AND Eclaimdenial.copay <> 0 "
                End If
                ' Lines are grouped with the copay-deducted amounts.
                strsql = strsql & "          GROUP BY Eclaimdenial.BILLNO, "
                strsql = strsql & "                   Eclaimdenial.PTC_PTNAME, "
                strsql = strsql & "                   DISBILLMAST.DMD_DATE, "
                strsql = strsql & "                   Eclaimdenial.PT_NO, "
                strsql = strsql & "                   DISBILLMAST.DMC_SLNO, "
                strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE, "
                strsql = strsql & "                   Eclaimdenial.REM_NO, "
                strsql = strsql & "                   DISBILLMAST.CN_CODE, "
                strsql = strsql & "                   DISBILLMAST.DMN_COPAYDED_CREDIT, "
                strsql = strsql & "                   DISBILLMAST.DMN_COPAYDED_CRRECVD "

                ' The fully paid parts are skipped in the rejection view.
                If chkrej = False Then
                    strsql = strsql & "          UNION ALL "
                    strsql = strsql & "            SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.BILLNO ACT_BILLNO, "
                    strsql = strsql & "                   SUM (NVL (ECLAIMFULLYPAID.NETAMOUNT, 0)) netamount, "
                    strsql = strsql & "                   SUM (0) Extraamt, "
                    strsql = strsql & "                   SUM (0) pendamt, "
                    strsql = strsql & "                   DISBILLMAST.DMN_CREDIT Billamount, "
                    strsql = strsql & "                   DISBILLMAST.DMN_CRRECVD Collamount, "
                    strsql = strsql & "                   Trunc(DISBILLMAST.DMD_DATE) BILLDATE, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                   INITCAP (ECLAIMFULLYPAID.PTC_PTNAME) PTC_PTNAME, "
                    strsql = strsql & "                   DISBILLMAST.DMC_SLNO Bmcslno, "
                    strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.REM_NO REM_NO, "
                    strsql = strsql & "                   DISBILLMAST.CN_CODE CN_CODE "
                    strsql = strsql & "              FROM ECLAIMFULLYPAID, ECLAIMDENIALMAST, DISBILLMAST "
                    strsql = strsql & "             WHERE     ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO "
                    strsql = strsql & "                   AND ECLAIMFULLYPAID.PRPC_COLLECTION = 'N' "
                    strsql = strsql & " AND ECLAIMFULLYPAID.REFERENCENO=? AND ECLAIMFULLYPAID.REM_NO= ?   AND ECLAIMFULLYPAID.MODULE='IPC'  "
                    MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                    MyOledbCommand.Parameters.AddWithValue("?", If(remno, ""))
                    ' This is the customer-side fully paid part, matched on DISBILLMAST.CU_CODE.
                    strsql = strsql & " AND DISBILLMAST.CU_CODE=? "
                    MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                    If Multihosp = "Y" Then
                        strsql = strsql & "AND DISBILLMAST.mh_code=? "
                        MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    End If
                    If chkrej = False Then
                        strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    strsql = strsql & "                   AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO "
                    strsql = strsql & "                   AND DISBILLMAST.DM_NO = SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) "
                    strsql = strsql & "                   AND SUBSTR (DISBILLMAST.DMC_SLNO, 1, 4) = "
                    strsql = strsql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                    strsql = strsql & "          GROUP BY ECLAIMFULLYPAID.BILLNO, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PTC_PTNAME, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                   DISBILLMAST.DMD_DATE, "
                    strsql = strsql & "                   DISBILLMAST.DMC_SLNO, "
                    strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.REM_NO, "
                    strsql = strsql & "                   DISBILLMAST.CN_CODE, "
                    strsql = strsql & "                   DISBILLMAST.DMN_CREDIT, "
                    strsql = strsql & "                   DISBILLMAST.DMN_CRRECVD "
                    ' This is the copay-deducted fully paid part. UNION ALL keeps its rows
                    ' alongside the part above.
                    strsql = strsql & "          UNION ALL "
                    strsql = strsql & "            SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.BILLNO ACT_BILLNO, "
                    strsql = strsql & "                   SUM (NVL (ECLAIMFULLYPAID.NETAMOUNT, 0)) netamount, "
                    strsql = strsql & "                   SUM (0) Extraamt, "
                    strsql = strsql & "                   SUM (0) pendamt, "
                    strsql = strsql & "                   DISBILLMAST.DMN_COPAYDED_CREDIT Billamount, "
                    strsql = strsql & "                   DISBILLMAST.DMN_COPAYDED_CRRECVD Collamount, "
                    strsql = strsql & "                   Trunc(DISBILLMAST.DMD_DATE) BILLDATE, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                   INITCAP (ECLAIMFULLYPAID.PTC_PTNAME) PTC_PTNAME, "
                    strsql = strsql & "                   DISBILLMAST.DMC_SLNO Bmcslno, "
                    strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.REM_NO REM_NO, "
                    strsql = strsql & "                   DISBILLMAST.CN_CODE CN_CODE "
                    strsql = strsql & "              FROM ECLAIMFULLYPAID, ECLAIMDENIALMAST, DISBILLMAST "
                    strsql = strsql & "             WHERE     ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO "
                    strsql = strsql & "                   AND ECLAIMFULLYPAID.PRPC_COLLECTION = 'N' "
                    strsql = strsql & " AND ECLAIMFULLYPAID.REFERENCENO=? AND ECLAIMFULLYPAID.REM_NO= ?   AND ECLAIMFULLYPAID.MODULE='IPC'  "
                    MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                    MyOledbCommand.Parameters.AddWithValue("?", If(remno, ""))
                    ' The copay-deducted customer column is used for fully paid lines.
                    strsql = strsql & " AND DISBILLMAST.DMC_COPAYDED_CUCODE=? "
                    MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                    If Multihosp = "Y" Then
                        strsql = strsql & "AND DISBILLMAST.mh_code=? "
                        MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    End If
                    If chkrej = False Then
                        strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    strsql = strsql & "                   AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO "
                    strsql = strsql & "                   AND DISBILLMAST.DM_NO = SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) "
                    strsql = strsql & "                   AND SUBSTR (DISBILLMAST.DMC_SLNO, 1, 4) = "
                    strsql = strsql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                    strsql = strsql & "          GROUP BY ECLAIMFULLYPAID.BILLNO, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PTC_PTNAME, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                   DISBILLMAST.DMD_DATE, "
                    strsql = strsql & "                   DISBILLMAST.DMC_SLNO, "
                    strsql = strsql & "                   ECLAIMDENIALMAST.PAYDATE, "
                    strsql = strsql & "                   ECLAIMFULLYPAID.REM_NO, "
                    strsql = strsql & "                   DISBILLMAST.CN_CODE, "
                    strsql = strsql & "                   DISBILLMAST.DMN_COPAYDED_CREDIT, "
                    strsql = strsql & "                   DISBILLMAST.DMN_COPAYDED_CRRECVD "
                End If

                ' This is the balance part for IPC, built like PBL's but without OU_CODE, which
                ' the outer select supplies from ipparam.
                strsql = strsql & "          UNION ALL "
                strsql = strsql & "            SELECT DISTINCT BILLNO, "
                strsql = strsql & "                            ACT_BILLNO, "
                strsql = strsql & "                            SUM (netamount) netamount, "
                strsql = strsql & "                            SUM (Extraamt) Extraamt, "
                strsql = strsql & "                            SUM (pendamt) pendamt, "
                strsql = strsql & "         MAX(Billamount) Billamount, "
                strsql = strsql & "         MAX (Collamount) collamount, "
                strsql = strsql & "                            BILLDATE, "
                strsql = strsql & "                            PT_NO, "
                strsql = strsql & "                            PTC_PTNAME, "
                strsql = strsql & "                            Bmcslno, "
                strsql = strsql & "                            PAYDATE, "
                strsql = strsql & "                            REM_NO, "
                strsql = strsql & "                            CN_CODE "
                strsql = strsql & "              FROM ( "
                ' The fully paid halves and their closing UNION are appended only outside the
                ' rejection view.
                If chkrej = False Then
                    strsql = strsql & "                     SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.BILLNO ACT_BILLNO, "
                    strsql = strsql & "                             SUM ( "
                    strsql = strsql & "                                NVL (ECLAIMDENIALMAST.ACTUAL_AMOUNT, 0) "
                    strsql = strsql & "                                - NVL (ECLAIMDENIALMAST.SETTLED_AMOUNT, 0)) "
                    strsql = strsql & "                                netamount, "
                    strsql = strsql & "                             SUM (0) Extraamt, "
                    strsql = strsql & "                             SUM (0) pendamt, "
                    strsql = strsql & "                   DISBILLMAST.DMN_CREDIT Billamount, "
                    strsql = strsql & "                   DISBILLMAST.DMN_CRRECVD Collamount, "
                    strsql = strsql & "                             Trunc(DISBILLMAST.DMD_DATE) BILLDATE, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                             INITCAP (ECLAIMFULLYPAID.PTC_PTNAME) PTC_PTNAME, "
                    strsql = strsql & "                             DISBILLMAST.DMC_SLNO Bmcslno, "
                    strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.REM_NO REM_NO, "
                    strsql = strsql & "                             DISBILLMAST.CN_CODE CN_CODE "
                    strsql = strsql & "                        FROM (SELECT DISTINCT REM_NO, "
                    strsql = strsql & "                                              BILLNO, "
                    strsql = strsql & "                                              PT_NO, "
                    strsql = strsql & "                                              PTC_PTNAME "
                    strsql = strsql & "                                FROM ECLAIMFULLYPAID "
                    ' Reference, flag 'Y' and module 'IPC' define the distinct fully paid lines;
                    ' remno is not applied.
                    strsql = strsql & " WHERE ECLAIMFULLYPAID.REFERENCENO=?  AND ECLAIMFULLYPAID.PRPC_COLLECTION ='Y' AND ECLAIMFULLYPAID.MODULE='IPC'  "
                    MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                    strsql = strsql & "                             ) ECLAIMFULLYPAID, "
                    strsql = strsql & "                             ECLAIMDENIALMAST, "
                    strsql = strsql & "                             DISBILLMAST "
                    strsql = strsql & "                       WHERE SUBSTR (DISBILLMAST.DMC_SLNO, 1, 4) = "
                    strsql = strsql & "                                SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                    ' This is the shortfall test on the master row.
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.ACTUAL_AMOUNT > "
                    strsql = strsql & "                                    ECLAIMDENIALMAST.SETTLED_AMOUNT "
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO "
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO "
                    strsql = strsql & "                             AND DISBILLMAST.DM_NO = "
                    strsql = strsql & "                                    SUBSTR (ECLAIMDENIALMAST.BILLNO, 5, 10) "
                    ' The customer marker comes after the sub-query's reference marker.
                    strsql = strsql & " AND DISBILLMAST.CU_CODE=? "
                    MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                    If Multihosp = "Y" Then
                        strsql = strsql & "AND DISBILLMAST.mh_code=? "
                        MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    End If
                    If chkrej = False Then
                        strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    strsql = strsql & "                    GROUP BY ECLAIMFULLYPAID.BILLNO, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PTC_PTNAME, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                             DISBILLMAST.DMD_DATE, "
                    strsql = strsql & "                             DISBILLMAST.DMC_SLNO, "
                    strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.REM_NO, "
                    strsql = strsql & "                             DISBILLMAST.CN_CODE, "
                    strsql = strsql & "                   DISBILLMAST.DMN_CREDIT, "
                    strsql = strsql & "                   DISBILLMAST.DMN_CRRECVD "
                    ' Left-to-right evaluation applies again: duplicates between the two fully
                    ' paid halves are removed by the UNION that follows the second half.
                    strsql = strsql & "                    UNION ALL"
                    strsql = strsql & "                     SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.BILLNO ACT_BILLNO, "
                    strsql = strsql & "                             SUM ( "
                    strsql = strsql & "                                NVL (ECLAIMDENIALMAST.ACTUAL_AMOUNT, 0) "
                    strsql = strsql & "                                - NVL (ECLAIMDENIALMAST.SETTLED_AMOUNT, 0)) "
                    strsql = strsql & "                                netamount, "
                    strsql = strsql & "                             SUM (0) Extraamt, "
                    strsql = strsql & "                             SUM (0) pendamt, "
                    strsql = strsql & "                   DISBILLMAST.DMN_COPAYDED_CREDIT Billamount, "
                    strsql = strsql & "                   DISBILLMAST.DMN_COPAYDED_CRRECVD Collamount, "
                    strsql = strsql & "                             Trunc(DISBILLMAST.DMD_DATE) BILLDATE, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                             INITCAP (ECLAIMFULLYPAID.PTC_PTNAME) PTC_PTNAME, "
                    strsql = strsql & "                             DISBILLMAST.DMC_SLNO Bmcslno, "
                    strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.REM_NO REM_NO, "
                    strsql = strsql & "                             DISBILLMAST.CN_CODE CN_CODE "
                    strsql = strsql & "                        FROM (SELECT DISTINCT REM_NO, "
                    strsql = strsql & "                                              BILLNO, "
                    strsql = strsql & "                                              PT_NO, "
                    strsql = strsql & "                                              PTC_PTNAME "
                    strsql = strsql & "                                FROM ECLAIMFULLYPAID "
                    strsql = strsql & " WHERE ECLAIMFULLYPAID.REFERENCENO=?  AND ECLAIMFULLYPAID.PRPC_COLLECTION ='Y' AND ECLAIMFULLYPAID.MODULE='IPC'  "
                    MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                    strsql = strsql & "                             ) ECLAIMFULLYPAID, "
                    strsql = strsql & "                             ECLAIMDENIALMAST, "
                    strsql = strsql & "                             DISBILLMAST "
                    strsql = strsql & "                       WHERE SUBSTR (DISBILLMAST.DMC_SLNO, 1, 4) = "
                    strsql = strsql & "                                SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.ACTUAL_AMOUNT > "
                    strsql = strsql & "                                    ECLAIMDENIALMAST.SETTLED_AMOUNT "
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO "
                    strsql = strsql & "                             AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO "
                    strsql = strsql & "                             AND DISBILLMAST.DM_NO = "
                    strsql = strsql & "                                    SUBSTR (ECLAIMDENIALMAST.BILLNO, 5, 10) "
                    ' This is the copay-deducted customer match.
                    strsql = strsql & " AND DISBILLMAST.DMC_COPAYDED_CUCODE=? "
                    MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                    If Multihosp = "Y" Then
                        strsql = strsql & "AND DISBILLMAST.mh_code=? "
                        MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    End If
                    If chkrej = False Then
                        strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    strsql = strsql & "                    GROUP BY ECLAIMFULLYPAID.BILLNO, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PTC_PTNAME, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.PT_NO, "
                    strsql = strsql & "                             DISBILLMAST.DMD_DATE, "
                    strsql = strsql & "                             DISBILLMAST.DMC_SLNO, "
                    strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE, "
                    strsql = strsql & "                             ECLAIMFULLYPAID.REM_NO, "
                    strsql = strsql & "                             DISBILLMAST.CN_CODE, "
                    strsql = strsql & "                   DISBILLMAST.DMN_COPAYDED_CREDIT, "
                    strsql = strsql & "                   DISBILLMAST.DMN_COPAYDED_CRRECVD "
                    ' This merges the fully paid halves with the customer-side denial half and
                    ' drops exact duplicates.
                    strsql = strsql & "                    UNION "
                End If
                ' This is the customer-side denial half; in the rejection view the derived table
                ' starts here.
                strsql = strsql & "                      SELECT SUBSTR (Eclaimdenial.BILLNO, 5, 10) BILLNO, "
                strsql = strsql & "                             Eclaimdenial.BILLNO ACT_BILLNO, "
                strsql = strsql & "                             SUM ( "
                strsql = strsql & "                                NVL (ECLAIMDENIALMAST.ACTUAL_AMOUNT, 0) "
                strsql = strsql & "                                - NVL (ECLAIMDENIALMAST.SETTLED_AMOUNT, 0)) "
                strsql = strsql & "                                netamount, "
                strsql = strsql & "                             SUM (0) Extraamt, "
                strsql = strsql & "                             SUM (0) pendamt, "
                strsql = strsql & "                   DISBILLMAST.DMN_CREDIT Billamount, "
                strsql = strsql & "                   DISBILLMAST.DMN_CRRECVD Collamount, "
                strsql = strsql & "                             Trunc(DISBILLMAST.DMD_DATE) BILLDATE, "
                strsql = strsql & "                             Eclaimdenial.PT_NO, "
                strsql = strsql & "                             INITCAP (Eclaimdenial.PTC_PTNAME) PTC_PTNAME, "
                strsql = strsql & "                             DISBILLMAST.DMC_SLNO Bmcslno, "
                strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                strsql = strsql & "                             Eclaimdenial.REM_NO REM_NO, "
                strsql = strsql & "                             DISBILLMAST.CN_CODE CN_CODE "
                strsql = strsql & "                        FROM (SELECT DISTINCT REM_NO, "
                strsql = strsql & "                                              BILLNO, "
                strsql = strsql & "                                              PT_NO, "
                strsql = strsql & "                                              PTC_PTNAME "
                strsql = strsql & "                                FROM Eclaimdenial "
                strsql = strsql & " WHERE ECLAIMDENIAL.REFERENCENO=?  AND ECLAIMDENIAL.PRPC_COLLECTION ='Y'  AND ECLAIMDENIAL.MODULE='IPC' "
                MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                ' In the rejection view, only copay 0 or NULL lines are kept.
                If chkrej = True Then
                    strsql = strsql & "                    AND NVL (Eclaimdenial.copay, 0) = 0   "
                End If
                strsql = strsql & "                             ) Eclaimdenial, "
                strsql = strsql & "                             ECLAIMDENIALMAST, "
                strsql = strsql & "                             DISBILLMAST "
                strsql = strsql & "                       WHERE SUBSTR (DISBILLMAST.DMC_SLNO, 1, 4) = "
                strsql = strsql & "                                SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.ACTUAL_AMOUNT > "
                strsql = strsql & "                                    ECLAIMDENIALMAST.SETTLED_AMOUNT "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                strsql = strsql & "                             AND DISBILLMAST.DM_NO = "
                strsql = strsql & "                                    SUBSTR (ECLAIMDENIALMAST.BILLNO, 5, 10) "
                ' These are the customer marker and the optional hospital marker.
                strsql = strsql & " AND DISBILLMAST.CU_CODE=? "
                MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                If Multihosp = "Y" Then
                    strsql = strsql & "AND DISBILLMAST.mh_code=? "
                    MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                If chkrej = False Then
                    strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                strsql = strsql & "                    GROUP BY Eclaimdenial.BILLNO, "
                strsql = strsql & "                             Eclaimdenial.PTC_PTNAME, "
                strsql = strsql & "                             DISBILLMAST.DMD_DATE, "
                strsql = strsql & "                             Eclaimdenial.PT_NO, "
                strsql = strsql & "                             DISBILLMAST.DMC_SLNO, "
                strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE, "
                strsql = strsql & "                             Eclaimdenial.REM_NO, "
                strsql = strsql & "                   DISBILLMAST.DMN_CREDIT, "
                strsql = strsql & "                   DISBILLMAST.DMN_CRRECVD, "
                strsql = strsql & "                             DISBILLMAST.CN_CODE "
                ' The copay-deducted denial half is appended with UNION ALL.
                strsql = strsql & " UNION ALL "
                strsql = strsql & "                      SELECT SUBSTR (Eclaimdenial.BILLNO, 5, 10) BILLNO, "
                strsql = strsql & "                             Eclaimdenial.BILLNO ACT_BILLNO, "
                strsql = strsql & "                             SUM ( "
                strsql = strsql & "                                NVL (ECLAIMDENIALMAST.ACTUAL_AMOUNT, 0) "
                strsql = strsql & "                                - NVL (ECLAIMDENIALMAST.SETTLED_AMOUNT, 0)) "
                strsql = strsql & "                                netamount, "
                strsql = strsql & "                             SUM (0) Extraamt, "
                strsql = strsql & "                             SUM (0) pendamt, "
                strsql = strsql & "                   DISBILLMAST.DMN_COPAYDED_CREDIT Billamount, "
                strsql = strsql & "                   DISBILLMAST.DMN_COPAYDED_CRRECVD Collamount, "
                strsql = strsql & "                             Trunc(DISBILLMAST.DMD_DATE) BILLDATE, "
                strsql = strsql & "                             Eclaimdenial.PT_NO, "
                strsql = strsql & "                             INITCAP (Eclaimdenial.PTC_PTNAME) PTC_PTNAME, "
                strsql = strsql & "                             DISBILLMAST.DMC_SLNO Bmcslno, "
                strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                strsql = strsql & "                             Eclaimdenial.REM_NO REM_NO, "
                strsql = strsql & "                             DISBILLMAST.CN_CODE CN_CODE "
                strsql = strsql & "                        FROM (SELECT DISTINCT REM_NO, "
                strsql = strsql & "                                              BILLNO, "
                strsql = strsql & "                                              PT_NO, "
                strsql = strsql & "                                              PTC_PTNAME "
                strsql = strsql & "                                FROM Eclaimdenial "
                strsql = strsql & " WHERE ECLAIMDENIAL.REFERENCENO=?  AND ECLAIMDENIAL.PRPC_COLLECTION ='Y'  AND ECLAIMDENIAL.MODULE='IPC' "
                MyOledbCommand.Parameters.AddWithValue("?", If(strferenceno, ""))
                If chkrej = True Then
                    strsql = strsql & "                    AND NVL (Eclaimdenial.copay, 0) = 0   "
                End If
                strsql = strsql & "                             ) Eclaimdenial, "
                strsql = strsql & "                             ECLAIMDENIALMAST, "
                strsql = strsql & "                             DISBILLMAST "
                strsql = strsql & "                       WHERE SUBSTR (DISBILLMAST.DMC_SLNO, 1, 4) = "
                strsql = strsql & "                                SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.ACTUAL_AMOUNT > "
                strsql = strsql & "                                    ECLAIMDENIALMAST.SETTLED_AMOUNT "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strsql = strsql & "                             AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                strsql = strsql & "                             AND DISBILLMAST.DM_NO = "
                strsql = strsql & "                                    SUBSTR (ECLAIMDENIALMAST.BILLNO, 5, 10) "
                ' This is the copay-deducted customer match for denial lines.
                strsql = strsql & " AND DISBILLMAST.DMC_COPAYDED_CUCODE=? "
                MyOledbCommand.Parameters.AddWithValue("?", If(cuscode, ""))
                If Multihosp = "Y" Then
                    strsql = strsql & "AND DISBILLMAST.mh_code=? "
                    MyOledbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                If chkrej = False Then
                    strsql = strsql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" + PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                strsql = strsql & "                    GROUP BY Eclaimdenial.BILLNO, "
                strsql = strsql & "                             Eclaimdenial.PTC_PTNAME, "
                strsql = strsql & "                             DISBILLMAST.DMD_DATE, "
                strsql = strsql & "                             Eclaimdenial.PT_NO, "
                strsql = strsql & "                             DISBILLMAST.DMC_SLNO, "
                strsql = strsql & "                             ECLAIMDENIALMAST.PAYDATE, "
                strsql = strsql & "                             Eclaimdenial.REM_NO, "
                strsql = strsql & "                   DISBILLMAST.DMN_COPAYDED_CREDIT, "
                strsql = strsql & "                   DISBILLMAST.DMN_COPAYDED_CRRECVD, "
                strsql = strsql & "                             DISBILLMAST.CN_CODE"
                ' This closes the derived table.
                strsql = strsql & ") "
                ' This is the middle grouping per bill.
                strsql = strsql & "          GROUP BY BILLNO, "
                strsql = strsql & "                   ACT_BILLNO, "
                strsql = strsql & "                   PTC_PTNAME, "
                strsql = strsql & "                   BILLDATE, "
                strsql = strsql & "                   PT_NO, "
                strsql = strsql & "                   Bmcslno, "
                strsql = strsql & "                   PAYDATE, "
                strsql = strsql & "                   REM_NO, "
                strsql = strsql & "                   CN_CODE) "
                ' This is the outer grouping per bill.
                strsql = strsql & "GROUP BY BILLNO, "
                strsql = strsql & "         ACT_BILLNO, "
                strsql = strsql & "         PTC_PTNAME, "
                strsql = strsql & "         BILLDATE, "
                strsql = strsql & "         PT_NO, "
                strsql = strsql & "         Bmcslno, "
                strsql = strsql & "         PAYDATE, "
                strsql = strsql & "         REM_NO, "
                strsql = strsql & "         CN_CODE "
                ' IPC is the only module ordered by the summed Netamt, ascending, rather than by
                ' bill number.
                strsql = strsql & "ORDER BY NETAMT "
            End If

            ' The command text is assigned only after every parameter has been added. The number
            ' of parameters must equal the number of "?" markers in this text.
            MyOledbCommand.CommandText = strsql
            ' Using closes the reader once Load has consumed it, before the connection is closed.
            Using oledbreader As OleDbDataReader = MyOledbCommand.ExecuteReader()
                ' Load builds the columns from the reader. Oracle returns unquoted aliases in
                ' upper case, so the columns are named BILLNO, NETAMT, COLLAMOUNT and so on, in
                ' the order of the outer select list.
                dtbilldetl.Load(oledbreader)
            End Using
            ' The connection is closed explicitly on success; on failure, the Dispose in the
            ' Finally closes it.
            MyOledbConnection.Close()
            Return dtbilldetl
        Catch ex As Exception
            ' The log records the type and method names, the exception message and the request's
            ' raw URL through AppSettings.SaveTextToFile. Reading HttpContext.Current.Request here
            ' assumes there is a current HTTP request.
            MySettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, not an empty table, signals failure to the caller.
            Return Nothing
        Finally
            ' This runs on both paths, after the return value has been set.
            MyOledbCommand.Dispose()
            MyOledbConnection.Dispose()
        End Try
    End Function

#End Region

End Class
