' Builds and runs one Oracle query that lists, one row per bill, patient, pay date and remittance,
' the e-claim denial and fully paid lines under a payment reference and remittance for a customer.
' LoadClaims picks a bill master table from the module code, unions denial lines with fully paid
' lines for the bill customer and, in most modules, the co-pay customer, and totals them in an
' outer GROUP BY. A correlated subquery adds the amount already collected against each bill.
' Inputs are spliced into the SQL text, so quoted values first pass through EscapeSqlLiteral and
' the remittance number through a numeric check. Any failure is logged and returns Nothing.
Imports System
Imports Cylaza.Sysatro.CAS.CoreDAL
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.IO
Imports System.Reflection
Imports System.Web

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page
#Region "Load Account Statics Claim "

    ''' <summary>
    '''       This method is used to Load Account Statics Claim
    ''' </summary>
    ''' <param name="strferenceno">Pass the strferenceno </param>
    ''' <param name="cusCode">Pass the Customer Code</param>
    ''' <param name="Modules">Pass the Modules Name </param>
    ''' <param name="remno">Pass the Related Rem Slno</param>
    ''' <param name="PayDate1">Pass Todate for Paydate</param>
    Public Function LoadClaims(ByVal strferenceno As String, ByVal cusCode As String, ByVal Modules As String, _
                               ByVal remno As String, ByVal Schkval As Boolean, ByVal hosmulti As String, _
                               ByVal smhcode As String, ByVal PayDate1 As Date) As DataTable
        ' The connection, command and table are created before Try, so Finally can dispose the
        ' first two on every path, including a failure inside Open.
        Dim objAppset As New AppSettings
        Dim Myconn As New OleDbConnection
        Dim Mycmd As New OleDbCommand

        ' Load builds MyDt's columns from the reader's schema. A query that runs but matches
        ' nothing still returns a table with the full column set and zero rows.
        Dim MyDt As New DataTable
        ' Each module branch starts by assigning strSql its first fragment rather than appending
        ' to it, so no text carries over from one branch to another.
        Dim strSql As String = ""
        ' Everything from input cleaning to Load is inside Try. Even the session read for HoCode,
        ' which throws when there is no session, therefore ends in the catch and a Nothing result.
        Try
            ' Each value that is placed inside single quotes has its quotes doubled before
            ' splicing. remno is not quoted, so it goes through the numeric check below
            ' instead.
            cusCode = EscapeSqlLiteral(cusCode)
            strferenceno = EscapeSqlLiteral(strferenceno)
            smhcode = EscapeSqlLiteral(smhcode)
            ' REM_NO is spliced in without quotes, so only numeric text is kept. Anything else
            ' becomes the SQL keyword NULL. Because "REM_NO = NULL" is never true, every
            ' branch then returns no rows and the method returns an empty table rather than
            ' Nothing.
            If Not IsNumeric(remno) Then remno = "NULL"

            ' GetConnectionString supplies the OLE DB connection string; the same AppSettings
            ' instance is used later for the error log.
            Myconn.ConnectionString = objAppset.GetConnectionString
            ' Open comes after the inputs are cleaned, so a failed connection is logged and
            ' returned as Nothing in the same way as a query error.
            Myconn.Open()
            Mycmd.Connection = Myconn
            ' Modules chooses the bill master table. BIL uses billmast, OPC uses OPBILLMAST,
            ' OPR uses RECEIPTMAST, PBL uses PBILLMAST and IPC uses DISBILLMAST. Every module
            ' returns the same column names in the same order. Callers can bind one layout
            ' whichever module they ask for.
            If Modules = "BIL" Then
                ' The module comparisons are exact and case-sensitive, so "bil" or " BIL" falls
                ' through all five tests and leaves strSql empty.
                strSql = " SELECT BILLNO, "
                strSql = strSql & "         ACT_BILLNO, "
                ' SUM(netamount) adds together the subtotals that each union branch produced for
                ' the same key. For example, a denial subtotal of 50 and a fully paid subtotal of
                ' 200 for the same bill, patient, pay date and remittance give Netamt 250.
                strSql = strSql & "         SUM (netamount) Netamt, "
                ' The settled column is correlated on A.Bmcslno and A.REM_NO, both grouping
                ' columns of the outer query. That is what lets a non-aggregated subquery sit
                ' in the grouped select list. It sums collections for the same customer,
                ' payment reference and module. With no matching collection it yields NULL,
                ' not 0.
                strSql = strSql & "       (SELECT SUM (RECPCOLLECTIONDETL.rcn_amount) "
                ' The detail and master collection tables are inner-joined on RCC_SLNO, so a
                ' detail line with no master row is not counted.
                strSql = strSql & "            FROM recpcollectiondetl, recpcollectionmast "
                strSql = strSql & "           WHERE     RECPCOLLECTIONDETL.RCC_SLNO = RECPCOLLECTIONMAST.RCC_SLNO "
                strSql = strSql & "                 AND RECPCOLLECTIONDETL.MODULESLNO = A.Bmcslno "
                ' Restricting MODULES keeps collections of another module out of the sum when
                ' they share the same MODULESLNO value.
                strSql = strSql & "                 AND MODULES = 'BIL' "
                ' Only collections recorded under cusCode itself are counted here. That holds even
                ' for bills that reached the result through the co-pay customer branch further
                ' down.
                strSql = strSql & "                 AND RECPCOLLECTIONMAST.CU_CODE = '" & cusCode & "' "
                ' The hospital filter applies only when hosmulti is "Y"; any other value
                ' ignores smhcode. The same condition is repeated in every branch and in the
                ' settled subquery, so claimed and collected amounts cover the same hospital.
                If hosmulti = "Y" Then
                    strSql = strSql & "AND RECPCOLLECTIONMAST.mh_code='" & smhcode & "' "
                End If
                strSql = strSql & "                 AND E_PAYREFERNCENO = '" & strferenceno & "' "
                strSql = strSql & "                 AND recpcollectiondetl.REM_NO = A.REM_NO "
                If Schkval = False Then
                    ' This settlement-date filter mirrors the PAYDATE filter in the inner
                    ' branches, so the collected sum and the claimed amounts refer to the same
                    ' settlement. With Schkval True neither filter is applied and settled
                    ' covers every settlement date for the reference.
                    strSql = strSql & "                 AND E_PAYSETTLEMENTDATE =To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If

                ' A NULL settled reaches the DataTable as DBNull.Value, so arithmetic on it in the
                ' caller needs a DBNull check first.
                strSql = strSql & "                                  ) settled, "

                ' Extraamt and pendamt come only from the denial branches. The fully paid branches
                ' add zeros, so a bill with only fully paid lines shows 0 for both, while its
                ' Netamt equals the paid NETAMOUNT total.
                strSql = strSql & "         SUM (Extraamt) Extraamt, "
                strSql = strSql & "         SUM (pendamt) pendamt, SAC_ALIAS, "
                ' Each inner branch applies INITCAP to the name while grouping on the raw name.
                ' Oracle allows this because the selected expression is built only from a grouped
                ' column.
                strSql = strSql & "         PTC_PTNAME, "
                ' BILLDATE is returned as dd/MM/yyyy text, while PAYDATE stays a date value.
                ' Sorting or comparing BILLDATE in the caller works on text.
                strSql = strSql & "         to_char(BILLDATE,'dd/MM/yyyy') BILLDATE , "
                strSql = strSql & "         PT_NO, "
                strSql = strSql & "         Bmcslno, "
                ' PAYDATE is returned as a full date with its time of day. A caller can pass it
                ' back as PayDate1 to select exactly this settlement on a later call with Schkval
                ' False.
                strSql = strSql & "         PAYDATE, "
                ' Every branch filters on the single remno, so REM_NO has the same value on all
                ' rows. It is still selected and grouped because the settled subquery correlates
                ' on A.REM_NO.
                strSql = strSql & "         REM_NO, "
                strSql = strSql & "         OU_CODE, "
                strSql = strSql & "         CN_CODE "
                ' BILLNO here is the ten characters after the four-character prefix, while
                ' ACT_BILLNO keeps the full stored value. Grouping on both in the outer query
                ' splits nothing further, because BILLNO is derived from ACT_BILLNO.
                strSql = strSql & "    FROM (  SELECT SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) BILLNO, "
                strSql = strSql & "                   ECLAIMDENIAL.BILLNO ACT_BILLNO, "
                ' SUM already skips nulls, so NVL matters only when every line of a group is
                ' null; the result is then 0 instead of NULL. For example, copay 40 and 10 on
                ' two lines of one bill give netamount 50. If both lines had a null copay the
                ' result would be 0.
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.copay, 0)) netamount, "
                ' Extraamt and pendamt are summed the same way as netamount. For example, two
                ' lines with CORRECTIONCOPAY 5 and null and NETAMOUNT 120 and 80 give Extraamt 5
                ' and pendamt 200.
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.CORRECTIONCOPAY, 0)) Extraamt, "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.NETAMOUNT, 0)) pendamt, "
                ' BILLDATE comes from the bill master's BMD_DATE, not from the claim. It is
                ' grouped as a full date here and only turned into text by the outer select.
                strSql = strSql & "                   BILLMAST.BMD_DATE BILLDATE, "
                ' SALUTATION.SAC_ALIAS is grouped in every branch and again outside. GROUP BY puts
                ' all nulls in one group, so lines without a salutation still combine instead of
                ' staying separate.
                strSql = strSql & "                   Eclaimdenial.PT_NO PT_NO, SALUTATION.SAC_ALIAS , "
                strSql = strSql & "                   INITCAP (patient.PTC_PTNAME) PTC_PTNAME, "
                ' The bill master serial is given the alias Bmcslno in every module because the
                ' settled subquery refers to A.Bmcslno by that name. Giving it a different alias
                ' in any branch would break the correlated lookup.
                strSql = strSql & "                   BILLMAST.BMC_SLNO Bmcslno, "
                ' PAYDATE comes from the denial master row matched on BILLNO and REM_NO. If
                ' several master rows match one claim line, that line is counted once per master
                ' row in every sum.
                strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                strSql = strSql & "                   Eclaimdenial.REM_NO REM_NO, "
                strSql = strSql & "                   BILLMAST.OU_CODE OU_CODE, "
                strSql = strSql & "                   BILLMAST.CN_CODE CN_CODE "
                ' Eclaimdenial, billmast and ECLAIMDENIALMAST are inner-joined, while patient and
                ' SALUTATION are reached only through (+) outer joins. A claim line must therefore
                ' find both its master row and its bill master row to appear.
                strSql = strSql & "              FROM Eclaimdenial, billmast, ECLAIMDENIALMAST,patient ,  SALUTATION "
                strSql = strSql & "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strSql = strSql & "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                ' The stored e-claim BILLNO is split in two. SUBSTR(…,5,10) takes characters 5
                ' to 14 and must equal BM_NO. SUBSTR(…,1,4) takes characters 1 to 4 and must
                ' equal the first four characters of bmc_slno. For a 14-character value the
                ' first is its last ten characters and the second its first four. Characters
                ' past the 14th are dropped. Both conditions are needed to pick one bill
                ' master row.
                strSql = strSql & "                   AND BILLMAST.BM_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                strSql = strSql & "                   AND SUBSTR (billmast.bmc_slno, 1, 4) = "
                strSql = strSql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                ' The (+) puts patient on the outer side, so a claim line with no patient row
                ' is kept with a null name. SALUTATION is outer-joined on PATIENT.SA_CODE the
                ' same way, giving a null SAC_ALIAS when no salutation matches.
                strSql = strSql & " AND BILLMAST.CU_CODE='" & cusCode & "' and patient.pt_no(+)=Eclaimdenial.pt_no "
                ' The MODULE condition keeps denial lines of other modules that share the
                ' reference and remittance number out of this module's rows.
                strSql = strSql & " AND ECLAIMDENIAL.REFERENCENO='" & strferenceno & "' AND Eclaimdenial.REM_NO= " & remno & " AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE AND ECLAIMDENIAL.MODULE='BIL'  "
                If hosmulti = "Y" Then
                    strSql = strSql & "AND BILLMAST.mh_code='" & smhcode & "' "
                End If
                ' Schkval True keeps only denial lines whose copay is zero or null. NVL makes
                ' a null copay count as zero. The same flag also drops the paydate filter and,
                ' further down, the fully-paid branches.
                If Schkval = True Then
                    ' With Schkval True, only zero- or null-copay denial lines remain and no fully
                    ' paid branch is added. Every group's netamount is then 0, so Netamt is 0 on
                    ' every returned row, whichever module is chosen.
                    strSql = strSql & "       AND NVL (Eclaimdenial.copay, 0) = 0   "
                End If
                If Schkval = False Then
                    ' This is equality on the full date and time to the second, so PayDate1
                    ' must carry the exact stored time of day. A date at midnight matches only
                    ' rows stored at midnight. Fractions of a second are not in the format
                    ' string and are dropped.
                    strSql = strSql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                ' The grouping includes PT_NO and PAYDATE. When Schkval is True and no date
                ' filter applies, a bill settled on two pay dates gives two rows.
                strSql = strSql & "          GROUP BY Eclaimdenial.BILLNO, SALUTATION.SAC_ALIAS ,  "
                strSql = strSql & "                   patient.PTC_PTNAME, "
                strSql = strSql & "                   BILLMAST.BMD_DATE, "
                strSql = strSql & "                   Eclaimdenial.PT_NO, "
                strSql = strSql & "                   BILLMAST.BMC_SLNO, "
                strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE, "
                strSql = strSql & "                   Eclaimdenial.REM_NO, "
                strSql = strSql & "                   BILLMAST.OU_CODE, "
                ' BMC_SLNO is already grouped, so OU_CODE and CN_CODE split a group only if rows
                ' with the same BMC_SLNO carry different values. They are listed here so they can
                ' be selected without aggregation.
                strSql = strSql & "                   BILLMAST.CN_CODE "
                ' The second branch repeats the first but picks bills where cusCode is the
                ' co-pay customer (BMC_COPAYDED_CUCODE) instead of the bill customer
                ' (CU_CODE). UNION ALL keeps the rows of both branches and the outer GROUP BY
                ' adds them together. A bill that matches both conditions therefore
                ' contributes both rows to Netamt, Extraamt and pendamt.
                strSql = strSql & "UNION ALL "
                ' UNION ALL takes column names from the first branch and pairs the later branches
                ' by position only. The aliases written in this and later branches are ignored, so
                ' when editing a branch only the position of each expression matters.
                strSql = strSql & "SELECT SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) BILLNO, "
                strSql = strSql & "                   ECLAIMDENIAL.BILLNO ACT_BILLNO, "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.copay, 0)) netamount, "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.CORRECTIONCOPAY, 0)) Extraamt, "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.NETAMOUNT, 0)) pendamt, "
                strSql = strSql & "                   BILLMAST.BMD_DATE BILLDATE, "
                strSql = strSql & "                   Eclaimdenial.PT_NO PT_NO, SALUTATION.SAC_ALIAS , "
                strSql = strSql & "                   INITCAP (patient.PTC_PTNAME) PTC_PTNAME, "
                strSql = strSql & "                   BILLMAST.BMC_SLNO Bmcslno, "
                strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                strSql = strSql & "                   Eclaimdenial.REM_NO REM_NO, "
                strSql = strSql & "                   BILLMAST.OU_CODE OU_CODE, "
                strSql = strSql & "                   BILLMAST.CN_CODE CN_CODE "
                strSql = strSql & "              FROM Eclaimdenial, billmast, ECLAIMDENIALMAST,patient , SALUTATION "
                strSql = strSql & "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strSql = strSql & "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                strSql = strSql & "                   AND BILLMAST.BM_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                strSql = strSql & "                   AND SUBSTR (billmast.bmc_slno, 1, 4) = "
                strSql = strSql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                strSql = strSql & " AND BILLMAST.BMC_COPAYDED_CUCODE='" & cusCode & "' and patient.pt_no(+)=Eclaimdenial.pt_no "
                strSql = strSql & " AND ECLAIMDENIAL.REFERENCENO='" & strferenceno & "' AND Eclaimdenial.REM_NO= " & remno & " AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE AND ECLAIMDENIAL.MODULE='BIL'  "
                If hosmulti = "Y" Then
                    strSql = strSql & "AND BILLMAST.mh_code='" & smhcode & "' "
                End If
                If Schkval = True Then
                    strSql = strSql & "       AND NVL (Eclaimdenial.copay, 0) = 0   "
                End If
                If Schkval = False Then
                    strSql = strSql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                strSql = strSql & "          GROUP BY Eclaimdenial.BILLNO, SALUTATION.SAC_ALIAS , "
                strSql = strSql & "                   patient.PTC_PTNAME, "
                strSql = strSql & "                   BILLMAST.BMD_DATE, "
                strSql = strSql & "                   Eclaimdenial.PT_NO, "
                strSql = strSql & "                   BILLMAST.BMC_SLNO, "
                strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE, "
                strSql = strSql & "                   Eclaimdenial.REM_NO, "
                strSql = strSql & "                   BILLMAST.OU_CODE, "
                strSql = strSql & "                   BILLMAST.CN_CODE "
                ' Fully paid bills are included only when Schkval is False, that is, when a
                ' pay date is given. These branches still join ECLAIMDENIALMAST to get PAYDATE
                ' and to apply the date filter. A fully paid bill with no master row for the
                ' same BILLNO and REM_NO is therefore left out.
                If Schkval = False Then
                    ' UNION ALL rather than UNION matters here. UNION would drop a fully paid row
                    ' that happens to equal a denial row in every column, and its amount would
                    ' then be missing from the outer sums.
                    strSql = strSql & "          UNION ALL "
                    ' Fully paid bill numbers are split at the same SUBSTR positions as denial
                    ' lines. The fully paid and denied lines of one bill therefore land under the
                    ' same outer BILLNO and ACT_BILLNO.
                    strSql = strSql & "            SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.BILLNO ACT_BILLNO, "
                    ' For fully paid bills netamount is the claim's NETAMOUNT. The denial
                    ' branches put copay in netamount and NETAMOUNT in pendamt, so Netamt
                    ' mixes the two sources by design of the union.
                    strSql = strSql & "                   SUM (NVL (ECLAIMFULLYPAID.NETAMOUNT, 0)) netamount, "
                    ' Fully paid rows have no correction or pending amount. SUM(0) keeps the
                    ' column count, order and numeric type the same as the denial branches,
                    ' which UNION ALL requires position by position.
                    strSql = strSql & "                   SUM (0) Extraamt, "
                    strSql = strSql & "                   SUM (0) pendamt, "
                    strSql = strSql & "                   BILLMAST.BMD_DATE BILLDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.PT_NO, SALUTATION.SAC_ALIAS ,  "
                    strSql = strSql & "                   INITCAP (patient.PTC_PTNAME) PTC_PTNAME, "
                    strSql = strSql & "                   BILLMAST.BMC_SLNO Bmcslno, "
                    ' PAYDATE in the fully paid branches still comes from ECLAIMDENIALMAST. Fully
                    ' paid and denied lines of one remittance therefore share a pay date and merge
                    ' into one outer row.
                    strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.REM_NO REM_NO, "
                    strSql = strSql & "                   BILLMAST.OU_CODE OU_CODE, "
                    strSql = strSql & "                   BILLMAST.CN_CODE CN_CODE "
                    strSql = strSql & "              FROM ECLAIMFULLYPAID, ECLAIMDENIALMAST, billmast,patient , SALUTATION "
                    strSql = strSql & "             WHERE     ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO "
                    strSql = strSql & " AND BILLMAST.CU_CODE='" & cusCode & "' and patient.pt_no(+)=ECLAIMFULLYPAID.pt_no "
                    ' ECLAIMFULLYPAID has its own REFERENCENO, REM_NO and MODULE columns. They are
                    ' filtered with the same reference, remittance and module code as the denial
                    ' lines, so both sources describe the same remittance.
                    strSql = strSql & " AND ECLAIMFULLYPAID.REFERENCENO='" & strferenceno & "' AND ECLAIMFULLYPAID.REM_NO= " & remno & " AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE AND ECLAIMFULLYPAID.MODULE='BIL' "
                    If hosmulti = "Y" Then
                        strSql = strSql & "AND BILLMAST.mh_code='" & smhcode & "' "
                    End If

                    If Schkval = False Then
                        strSql = strSql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    ' Joining the master on REM_NO as well as BILLNO ties PAYDATE to the same
                    ' remittance as the fully paid line. A bill that appears in several
                    ' remittances gets only the matching master row.
                    strSql = strSql & "                   AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO "
                    ' The prefix test uses the master's BILLNO, which the join above makes equal
                    ' to ECLAIMFULLYPAID.BILLNO. It therefore gives the same result as testing the
                    ' fully paid line's own number.
                    strSql = strSql & "                   AND BILLMAST.BM_NO = SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) "
                    strSql = strSql & "                   AND SUBSTR (billmast.bmc_slno, 1, 4) = "
                    strSql = strSql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                    strSql = strSql & "          GROUP BY ECLAIMFULLYPAID.BILLNO, SALUTATION.SAC_ALIAS ,  "
                    strSql = strSql & "                   patient.PTC_PTNAME, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.PT_NO, "
                    strSql = strSql & "                   BILLMAST.BMD_DATE, "
                    strSql = strSql & "                   BILLMAST.BMC_SLNO, "
                    strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.REM_NO, "
                    strSql = strSql & "                   BILLMAST.OU_CODE, "
                    strSql = strSql & "                   BILLMAST.CN_CODE "
                    ' This second fully paid branch matches bills whose co-pay customer is
                    ' cusCode, the fully paid counterpart of the second denial branch. Both are
                    ' needed for the co-pay side to show paid and denied amounts together.
                    strSql = strSql & "          UNION ALL "
                    strSql = strSql & "            SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.BILLNO ACT_BILLNO, "
                    strSql = strSql & "                   SUM (NVL (ECLAIMFULLYPAID.NETAMOUNT, 0)) netamount, "
                    strSql = strSql & "                   SUM (0) Extraamt, "
                    strSql = strSql & "                   SUM (0) pendamt, "
                    strSql = strSql & "                   BILLMAST.BMD_DATE BILLDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.PT_NO, SALUTATION.SAC_ALIAS ,  "
                    strSql = strSql & "                   INITCAP (patient.PTC_PTNAME) PTC_PTNAME, "
                    strSql = strSql & "                   BILLMAST.BMC_SLNO Bmcslno, "
                    strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.REM_NO REM_NO, "
                    strSql = strSql & "                   BILLMAST.OU_CODE OU_CODE, "
                    strSql = strSql & "                   BILLMAST.CN_CODE CN_CODE "
                    strSql = strSql & "              FROM ECLAIMFULLYPAID, ECLAIMDENIALMAST, billmast,patient ,  SALUTATION "
                    strSql = strSql & "             WHERE     ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO "
                    strSql = strSql & " AND BILLMAST.BMC_COPAYDED_CUCODE='" & cusCode & "' and patient.pt_no(+)=ECLAIMFULLYPAID.pt_no "
                    strSql = strSql & " AND ECLAIMFULLYPAID.REFERENCENO='" & strferenceno & "' AND ECLAIMFULLYPAID.REM_NO= " & remno & " AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE AND ECLAIMFULLYPAID.MODULE='BIL' "
                    If hosmulti = "Y" Then
                        strSql = strSql & "AND BILLMAST.mh_code='" & smhcode & "' "
                    End If


                    If Schkval = False Then
                        strSql = strSql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    strSql = strSql & "                   AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO "
                    strSql = strSql & "                   AND BILLMAST.BM_NO = SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) "
                    strSql = strSql & "                   AND SUBSTR (billmast.bmc_slno, 1, 4) = "
                    strSql = strSql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                    strSql = strSql & "          GROUP BY ECLAIMFULLYPAID.BILLNO, SALUTATION.SAC_ALIAS , "
                    strSql = strSql & "                   patient.PTC_PTNAME, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.PT_NO, "
                    strSql = strSql & "                   BILLMAST.BMD_DATE, "
                    strSql = strSql & "                   BILLMAST.BMC_SLNO, "
                    strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.REM_NO, "
                    strSql = strSql & "                   BILLMAST.OU_CODE, "
                    strSql = strSql & "                   BILLMAST.CN_CODE "
                End If
                ' The outer query folds the rows from all branches into one row per bill,
                ' patient, pay date and remittance. Netamt, Extraamt and pendamt are the
                ' totals over those branch rows. OU_CODE and CN_CODE come from the bill master
                ' and are part of the key.
                strSql = strSql & "                   ) A "
                ' Every non-aggregated column of the outer select must appear here, except
                ' settled, which is a correlated subquery on grouped columns. Adding a column to
                ' the outer select list means adding it to this list as well.
                strSql = strSql & "GROUP BY BILLNO, "
                strSql = strSql & "         ACT_BILLNO, SAC_ALIAS , "
                strSql = strSql & "         PTC_PTNAME, "
                strSql = strSql & "         BILLDATE, "
                strSql = strSql & "         PT_NO, "
                strSql = strSql & "         Bmcslno, "
                strSql = strSql & "         PAYDATE, "
                strSql = strSql & "         REM_NO, "
                strSql = strSql & "         OU_CODE, "
                strSql = strSql & "         CN_CODE "
                ' BILLNO is the ten-character substring here, so rows are ordered as text on
                ' the bill number without its four-character prefix.
                strSql = strSql & "ORDER BY BILLNO "
            ElseIf Modules = "OPC" Then
                ' OPC keeps the BIL outer shape over OPBILLMAST, using OPD_DATE as the bill date
                ' and OPC_SLNO as the serial. Its inner branches carry no OU_CODE column, because
                ' the outer select looks OU_CODE up separately.
                strSql = "  SELECT BILLNO,  "
                strSql = strSql & "         ACT_BILLNO,  "
                strSql = strSql & "         SUM (netamount) Netamt,  "
                strSql = strSql & "       (SELECT SUM (RECPCOLLECTIONDETL.rcn_amount) "
                strSql = strSql & "            FROM recpcollectiondetl, recpcollectionmast "
                strSql = strSql & "           WHERE     RECPCOLLECTIONDETL.RCC_SLNO = RECPCOLLECTIONMAST.RCC_SLNO "
                strSql = strSql & "                 AND RECPCOLLECTIONDETL.MODULESLNO = A.Bmcslno "
                ' The module code 'OPC' here has to match the ECLAIMDENIAL.MODULE and
                ' ECLAIMFULLYPAID.MODULE values used below. That is what makes settled and the
                ' claim amounts describe bills of one module.
                strSql = strSql & "                 AND MODULES = 'OPC' "
                strSql = strSql & "                 AND RECPCOLLECTIONMAST.CU_CODE = '" & cusCode & "' "
                If hosmulti = "Y" Then
                    strSql = strSql & "AND RECPCOLLECTIONMAST.mh_code='" & smhcode & "' "
                End If
                strSql = strSql & "                 AND E_PAYREFERNCENO = '" & strferenceno & "' "
                strSql = strSql & "                 AND recpcollectiondetl.REM_NO = A.REM_NO "


                If Schkval = False Then
                    strSql = strSql & "                 AND E_PAYSETTLEMENTDATE =To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                strSql = strSql & "                                  ) settled, "

                strSql = strSql & "         SUM (Extraamt) Extraamt,  "
                strSql = strSql & "         SUM (pendamt) pendamt, SAC_ALIAS , "
                strSql = strSql & "         PTC_PTNAME,  "
                strSql = strSql & "         to_char(BILLDATE,'dd/MM/yyyy') BILLDATE,  "
                strSql = strSql & "         PT_NO,  "
                strSql = strSql & "         Bmcslno,  "
                strSql = strSql & "         PAYDATE,  "
                strSql = strSql & "         REM_NO,  "
                ' OPC takes OU_CODE from VW_OPPARAM for the session's HoCode, not from the
                ' bill, which is why OU_CODE is absent from this module's outer GROUP BY. The
                ' method therefore needs a current request with session state. The view must
                ' return at most one row for that code. Oracle raises an error for a scalar
                ' subquery that returns more than one, and the method then returns Nothing.
                strSql = strSql & "        (select opc_oucode from VW_OPPARAM where MH_CODE='" & EscapeSqlLiteral(Convert.ToString(System.Web.HttpContext.Current.Session("HoCode"))) & "') OU_CODE,  "
                ' The OU_CODE subquery above does not refer to any column of A, so it yields the
                ' same value on every row of the result. CN_CODE, by contrast, comes from each
                ' bill and is grouped.
                strSql = strSql & "         CN_CODE  "
                strSql = strSql & "    FROM (  SELECT SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) BILLNO,  "
                strSql = strSql & "                   ECLAIMDENIAL.BILLNO ACT_BILLNO,  "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.copay, 0)) netamount,  "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.CORRECTIONCOPAY, 0)) Extraamt,  "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.NETAMOUNT, 0)) pendamt,  "
                strSql = strSql & "                   OPBILLMAST.OPD_DATE BILLDATE,  "
                strSql = strSql & "                   Eclaimdenial.PT_NO PT_NO, SALUTATION.SAC_ALIAS ,  "
                strSql = strSql & "                   INITCAP (patient.PTC_PTNAME) PTC_PTNAME,  "
                strSql = strSql & "                   OPBILLMAST.OPC_SLNO Bmcslno,  "
                strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE,  "
                strSql = strSql & "                   Eclaimdenial.REM_NO REM_NO,  "
                ' The inner OPC branches select twelve columns, one fewer than the BIL branches,
                ' because OU_CODE is supplied by the outer scalar subquery. All four OPC branches
                ' must keep this same twelve-column list.
                strSql = strSql & "                   OPBILLMAST.CN_CODE CN_CODE  "
                strSql = strSql & "              FROM Eclaimdenial, OPBILLMAST, ECLAIMDENIALMAST,patient ,  SALUTATION  "
                strSql = strSql & "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO  "
                strSql = strSql & "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO  "
                ' For OPC the bill number part is matched against OP_NO and the prefix against
                ' the first four characters of OPC_SLNO. This follows the same split as for
                ' BIL.
                strSql = strSql & "                   AND OPBILLMAST.OP_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10)  "
                strSql = strSql & "                   AND SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) =  "
                strSql = strSql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4)  "
                strSql = strSql & " AND ECLAIMDENIAL.REFERENCENO='" & strferenceno & "' AND ECLAIMDENIAL.REM_NO= " & remno & " AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE AND ECLAIMDENIAL.MODULE='OPC'  "
                If hosmulti = "Y" Then
                    strSql = strSql & "AND OPBILLMAST.mh_code='" & smhcode & "' "
                End If
                If Schkval = True Then
                    strSql = strSql & "       AND NVL (Eclaimdenial.copay, 0) = 0   "
                End If
                ' Here the customer filter follows the optional filters. The order of AND
                ' conditions does not change the result, but each fragment must begin with a
                ' space.
                strSql = strSql & " AND OPBILLMAST.CU_CODE='" & cusCode & "' and patient.pt_no(+)=ECLAIMDENIAL.pt_no "

                If Schkval = False Then
                    strSql = strSql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                ' The inner GROUP BY names OPBILLMAST.OPD_DATE and OPC_SLNO, the columns behind
                ' the BILLDATE and Bmcslno aliases. Oracle requires this because those selected
                ' columns are not aggregated.
                strSql = strSql & "          GROUP BY Eclaimdenial.BILLNO, SALUTATION.SAC_ALIAS,  "
                strSql = strSql & "                   patient.PTC_PTNAME,  "
                strSql = strSql & "                   OPBILLMAST.OPD_DATE,  "
                strSql = strSql & "                   Eclaimdenial.PT_NO,  "
                strSql = strSql & "                   OPBILLMAST.OPC_SLNO,  "
                strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE,  "
                strSql = strSql & "                   Eclaimdenial.REM_NO,  "
                strSql = strSql & "                   OPBILLMAST.CN_CODE  "

                strSql = strSql & "          UNION ALL  "

                strSql = strSql & "  SELECT SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) BILLNO,  "
                strSql = strSql & "                   ECLAIMDENIAL.BILLNO ACT_BILLNO,  "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.copay, 0)) netamount,  "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.CORRECTIONCOPAY, 0)) Extraamt,  "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.NETAMOUNT, 0)) pendamt,  "
                strSql = strSql & "                   OPBILLMAST.OPD_DATE BILLDATE,  "
                strSql = strSql & "                   Eclaimdenial.PT_NO PT_NO, SALUTATION.SAC_ALIAS ,  "
                strSql = strSql & "                   INITCAP (patient.PTC_PTNAME) PTC_PTNAME,  "
                strSql = strSql & "                   OPBILLMAST.OPC_SLNO Bmcslno,  "
                strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE,  "
                strSql = strSql & "                   Eclaimdenial.REM_NO REM_NO,  "
                strSql = strSql & "                   OPBILLMAST.CN_CODE CN_CODE  "
                strSql = strSql & "              FROM Eclaimdenial, OPBILLMAST, ECLAIMDENIALMAST,patient , SALUTATION  "
                strSql = strSql & "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO  "
                strSql = strSql & "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO  "
                strSql = strSql & "                   AND OPBILLMAST.OP_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10)  "
                strSql = strSql & "                   AND SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) =  "
                strSql = strSql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4)  "
                strSql = strSql & " AND ECLAIMDENIAL.REFERENCENO='" & strferenceno & "' AND ECLAIMDENIAL.REM_NO= " & remno & " AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE AND ECLAIMDENIAL.MODULE='OPC'  "
                If hosmulti = "Y" Then
                    strSql = strSql & "AND OPBILLMAST.mh_code='" & smhcode & "' "
                End If
                If Schkval = True Then
                    strSql = strSql & "       AND NVL (Eclaimdenial.copay, 0) = 0   "
                End If
                strSql = strSql & " AND OPBILLMAST.OPC_COPAYDED_CUCODE='" & cusCode & "' and patient.pt_no(+)=ECLAIMDENIAL.pt_no "

                If Schkval = False Then
                    strSql = strSql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                strSql = strSql & "          GROUP BY Eclaimdenial.BILLNO, SALUTATION.SAC_ALIAS,  "
                strSql = strSql & "                   patient.PTC_PTNAME,  "
                strSql = strSql & "                   OPBILLMAST.OPD_DATE,  "
                strSql = strSql & "                   Eclaimdenial.PT_NO,  "
                strSql = strSql & "                   OPBILLMAST.OPC_SLNO,  "
                strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE,  "
                strSql = strSql & "                   Eclaimdenial.REM_NO,  "
                strSql = strSql & "                   OPBILLMAST.CN_CODE  "

                ' Like BIL, OPC adds two fully paid branches when a pay date is given: one for
                ' OPBILLMAST.CU_CODE and one for OPC_COPAYDED_CUCODE.
                If Schkval = False Then
                    strSql = strSql & "          UNION ALL  "

                    strSql = strSql & "            SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO,  "
                    strSql = strSql & "                   ECLAIMFULLYPAID.BILLNO ACT_BILLNO,  "
                    strSql = strSql & "                   SUM (NVL (ECLAIMFULLYPAID.NETAMOUNT, 0)) netamount,  "
                    strSql = strSql & "                   SUM (0) Extraamt,  "
                    strSql = strSql & "                   SUM (0) pendamt,  "
                    strSql = strSql & "                   OPBILLMAST.OPD_DATE BILLDATE,  "
                    strSql = strSql & "                   ECLAIMFULLYPAID.PT_NO, SALUTATION.SAC_ALIAS ,   "
                    strSql = strSql & "                   INITCAP (patient.PTC_PTNAME) PTC_PTNAME,  "
                    strSql = strSql & "                   OPBILLMAST.OPC_SLNO Bmcslno,  "
                    strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE,  "
                    strSql = strSql & "                   ECLAIMFULLYPAID.REM_NO REM_NO,  "
                    strSql = strSql & "                   OPBILLMAST.CN_CODE CN_CODE  "

                    strSql = strSql & "              FROM ECLAIMFULLYPAID, ECLAIMDENIALMAST, OPBILLMAST,patient , SALUTATION  "
                    strSql = strSql & "             WHERE     ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO  "
                    strSql = strSql & " AND ECLAIMFULLYPAID.REFERENCENO='" & strferenceno & "' AND ECLAIMFULLYPAID.REM_NO= " & remno & " AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE AND ECLAIMFULLYPAID.MODULE='OPC' "
                    strSql = strSql & " AND OPBILLMAST.CU_CODE='" & cusCode & "' and patient.pt_no(+)=ECLAIMFULLYPAID.pt_no "

                    If hosmulti = "Y" Then
                        strSql = strSql & "AND OPBILLMAST.mh_code='" & smhcode & "' "
                    End If

                    If Schkval = False Then
                        strSql = strSql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If

                    strSql = strSql & "                   AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO  "
                    strSql = strSql & "                   AND OPBILLMAST.OP_NO = SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10)  "
                    strSql = strSql & "                   AND SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) =  "
                    strSql = strSql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4)  "
                    strSql = strSql & "          GROUP BY ECLAIMFULLYPAID.BILLNO, SALUTATION.SAC_ALIAS , "
                    strSql = strSql & "                   patient.PTC_PTNAME,  "
                    strSql = strSql & "                   ECLAIMFULLYPAID.PT_NO,  "
                    strSql = strSql & "                   OPBILLMAST.OPD_DATE,  "
                    strSql = strSql & "                   OPBILLMAST.OPC_SLNO,  "
                    strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE,  "
                    strSql = strSql & "                   ECLAIMFULLYPAID.REM_NO,  "
                    strSql = strSql & "                   OPBILLMAST.CN_CODE  "

                    strSql = strSql & "          UNION ALL  "

                    strSql = strSql & "            SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO,  "
                    strSql = strSql & "                   ECLAIMFULLYPAID.BILLNO ACT_BILLNO,  "
                    strSql = strSql & "                   SUM (NVL (ECLAIMFULLYPAID.NETAMOUNT, 0)) netamount,  "
                    strSql = strSql & "                   SUM (0) Extraamt,  "
                    strSql = strSql & "                   SUM (0) pendamt,  "
                    strSql = strSql & "                   OPBILLMAST.OPD_DATE BILLDATE,  "
                    strSql = strSql & "                   ECLAIMFULLYPAID.PT_NO, SALUTATION.SAC_ALIAS ,  "
                    strSql = strSql & "                   INITCAP (patient.PTC_PTNAME) PTC_PTNAME,  "
                    strSql = strSql & "                   OPBILLMAST.OPC_SLNO Bmcslno,  "
                    strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE,  "
                    strSql = strSql & "                   ECLAIMFULLYPAID.REM_NO REM_NO,  "
                    strSql = strSql & "                   OPBILLMAST.CN_CODE CN_CODE  "
                    strSql = strSql & "              FROM ECLAIMFULLYPAID, ECLAIMDENIALMAST, OPBILLMAST,patient ,  SALUTATION  "
                    strSql = strSql & "             WHERE     ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO  "
                    strSql = strSql & " AND ECLAIMFULLYPAID.REFERENCENO='" & strferenceno & "' AND ECLAIMFULLYPAID.REM_NO= " & remno & " AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE AND ECLAIMFULLYPAID.MODULE='OPC' "
                    strSql = strSql & " AND OPBILLMAST.OPC_COPAYDED_CUCODE='" & cusCode & "' and patient.pt_no(+)=ECLAIMFULLYPAID.pt_no "
                    If hosmulti = "Y" Then
                        strSql = strSql & "AND OPBILLMAST.mh_code='" & smhcode & "' "
                    End If

                    If Schkval = False Then
                        strSql = strSql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If

                    strSql = strSql & "                   AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO  "
                    strSql = strSql & "                   AND OPBILLMAST.OP_NO = SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10)  "
                    strSql = strSql & "                   AND SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) =  "
                    strSql = strSql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4)  "
                    strSql = strSql & "          GROUP BY ECLAIMFULLYPAID.BILLNO, SALUTATION.SAC_ALIAS ,  "
                    strSql = strSql & "                   patient.PTC_PTNAME,  "
                    strSql = strSql & "                   ECLAIMFULLYPAID.PT_NO,  "
                    strSql = strSql & "                   OPBILLMAST.OPD_DATE,  "
                    strSql = strSql & "                   OPBILLMAST.OPC_SLNO,  "
                    strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE,  "
                    strSql = strSql & "                   ECLAIMFULLYPAID.REM_NO,  "
                    strSql = strSql & "                   OPBILLMAST.CN_CODE  "

                End If
                ' Every module closes its inline view with the alias A. The settled subquery and
                ' the outer select both refer to that alias.
                strSql = strSql & "                   ) A  "
                strSql = strSql & "GROUP BY BILLNO,  "
                strSql = strSql & "         ACT_BILLNO, SAC_ALIAS ,  "
                strSql = strSql & "         PTC_PTNAME,  "
                strSql = strSql & "         BILLDATE,  "
                strSql = strSql & "         PT_NO,  "
                strSql = strSql & "         Bmcslno,  "
                strSql = strSql & "         PAYDATE,  "
                strSql = strSql & "         REM_NO,  "
                strSql = strSql & "         CN_CODE  "
                ' The ordering is on text, so bill numbers such as 100 and 20 come out with 100
                ' first. Callers needing numeric order have to sort again.
                strSql = strSql & "ORDER BY BILLNO  "

            ElseIf Modules = "OPR" Then
                ' OPR has one denial branch and, when a pay date is given, one fully paid branch,
                ' both matched on RECEIPTMAST.CU_CODE. Unlike the other four modules, it has no
                ' co-pay customer branch, so a receipt appears only through its own customer.
                strSql = "   SELECT BILLNO, "
                strSql = strSql & "         ACT_BILLNO, "
                strSql = strSql & "         SUM (netamount) Netamt, "
                strSql = strSql & "       (SELECT SUM (RECPCOLLECTIONDETL.rcn_amount) "
                strSql = strSql & "            FROM recpcollectiondetl, recpcollectionmast "
                strSql = strSql & "           WHERE     RECPCOLLECTIONDETL.RCC_SLNO = RECPCOLLECTIONMAST.RCC_SLNO "
                strSql = strSql & "                 AND RECPCOLLECTIONDETL.MODULESLNO = A.Bmcslno "
                strSql = strSql & "                 AND MODULES = 'OPR' "
                strSql = strSql & "                 AND RECPCOLLECTIONMAST.CU_CODE = '" & cusCode & "' "
                If hosmulti = "Y" Then
                    strSql = strSql & "AND RECPCOLLECTIONMAST.mh_code='" & smhcode & "' "
                End If
                strSql = strSql & "                 AND E_PAYREFERNCENO = '" & strferenceno & "' "
                strSql = strSql & "                 AND recpcollectiondetl.REM_NO = A.REM_NO "

                If Schkval = False Then
                    strSql = strSql & "                 AND E_PAYSETTLEMENTDATE =To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                strSql = strSql & "                                  ) settled, "

                strSql = strSql & "         SUM (Extraamt) Extraamt, "
                strSql = strSql & "         SUM (pendamt) pendamt, SAC_ALIAS , "
                strSql = strSql & "         PTC_PTNAME, "
                strSql = strSql & "        to_char(BILLDATE,'dd/MM/yyyy') BILLDATE, "
                strSql = strSql & "         PT_NO, "
                strSql = strSql & "         Bmcslno, "
                strSql = strSql & "         PAYDATE, "
                strSql = strSql & "         REM_NO, "
                ' OPR reads OU_CODE the same way as OPC, from VW_OPPARAM for the session's
                ' HoCode, under the same one-row requirement.
                strSql = strSql & "         (select opc_oucode from VW_OPPARAM where MH_CODE='" & EscapeSqlLiteral(Convert.ToString(System.Web.HttpContext.Current.Session("HoCode"))) & "') OU_CODE, "
                strSql = strSql & "         CN_CODE "
                strSql = strSql & "    FROM (  SELECT SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) BILLNO, "
                strSql = strSql & "                   ECLAIMDENIAL.BILLNO ACT_BILLNO, "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.copay, 0)) netamount, "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.CORRECTIONCOPAY, 0)) Extraamt, "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.NETAMOUNT, 0)) pendamt, "
                ' For receipts the bill date is RPD_DATE and the serial is RPC_SLNO. They are
                ' aliased BILLDATE and Bmcslno so that the shared outer query and the settled
                ' lookup work unchanged.
                strSql = strSql & "                   RECEIPTMAST.RPD_DATE BILLDATE, "
                strSql = strSql & "                   Eclaimdenial.PT_NO PT_NO, SALUTATION.SAC_ALIAS ,  "
                strSql = strSql & "                   INITCAP (patient.PTC_PTNAME) PTC_PTNAME, "
                strSql = strSql & "                   RECEIPTMAST.RPC_SLNO Bmcslno, "
                strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                strSql = strSql & "                   Eclaimdenial.REM_NO REM_NO, "
                ' CN_CODE comes from RECEIPTMAST, while OU_CODE is again left to the outer
                ' VW_OPPARAM lookup, so the OPR inner select has twelve columns like OPC.
                strSql = strSql & "                   RECEIPTMAST.CN_CODE CN_CODE "
                strSql = strSql & "              FROM Eclaimdenial, RECEIPTMAST, ECLAIMDENIALMAST,patient , SALUTATION "
                strSql = strSql & "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strSql = strSql & "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                ' For OPR the bill number part is matched against RP_NO and the prefix against
                ' the first four characters of RPC_SLNO.
                strSql = strSql & "                   AND RECEIPTMAST.RP_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                strSql = strSql & "                   AND SUBSTR (RECEIPTMAST.RPC_SLNO, 1, 4) = "
                strSql = strSql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                strSql = strSql & " AND ECLAIMDENIAL.REFERENCENO='" & strferenceno & "' AND ECLAIMDENIAL.REM_NO= " & remno & " AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE AND ECLAIMDENIAL.MODULE='OPR'  "
                If hosmulti = "Y" Then
                    strSql = strSql & "AND RECEIPTMAST.mh_code='" & smhcode & "' "
                End If
                If Schkval = True Then
                    strSql = strSql & "       AND NVL (Eclaimdenial.copay, 0) = 0   "
                End If
                strSql = strSql & " AND RECEIPTMAST.CU_CODE='" & cusCode & "' and patient.pt_no(+)=ECLAIMDENIAL.pt_no "
                If Schkval = False Then
                    strSql = strSql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                strSql = strSql & "          GROUP BY Eclaimdenial.BILLNO, SALUTATION.SAC_ALIAS , "
                strSql = strSql & "                   patient.PTC_PTNAME, "
                strSql = strSql & "                   RECEIPTMAST.RPD_DATE, "
                strSql = strSql & "                   Eclaimdenial.PT_NO, "
                strSql = strSql & "                   RECEIPTMAST.RPC_SLNO, "
                strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE, "
                strSql = strSql & "                   Eclaimdenial.REM_NO, "
                strSql = strSql & "                   RECEIPTMAST.CN_CODE "

                ' With Schkval False, the fully paid receipts of the same reference and remittance
                ' are added. With Schkval True, an OPR result holds only zero-copay denial lines,
                ' each with Netamt 0.
                If Schkval = False Then
                    strSql = strSql & "          UNION ALL "
                    strSql = strSql & "            SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.BILLNO ACT_BILLNO, "
                    strSql = strSql & "                   SUM (NVL (ECLAIMFULLYPAID.NETAMOUNT, 0)) netamount, "
                    strSql = strSql & "                   SUM (0) Extraamt, "
                    strSql = strSql & "                   SUM (0) pendamt, "
                    strSql = strSql & "                   RECEIPTMAST.RPD_DATE BILLDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.PT_NO, SALUTATION.SAC_ALIAS ,  "
                    strSql = strSql & "                   INITCAP (patient.PTC_PTNAME) PTC_PTNAME, "
                    strSql = strSql & "                   RECEIPTMAST.RPC_SLNO Bmcslno, "
                    strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.REM_NO REM_NO, "
                    strSql = strSql & "                   RECEIPTMAST.CN_CODE CN_CODE "
                    strSql = strSql & "              FROM ECLAIMFULLYPAID, ECLAIMDENIALMAST, RECEIPTMAST,patient , SALUTATION "
                    strSql = strSql & "             WHERE     ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO "
                    strSql = strSql & " AND ECLAIMFULLYPAID.REFERENCENO='" & strferenceno & "' AND ECLAIMFULLYPAID.REM_NO= " & remno & " AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE AND ECLAIMFULLYPAID.MODULE='OPR' "

                    strSql = strSql & " AND RECEIPTMAST.CU_CODE='" & cusCode & "' and patient.pt_no(+)=ECLAIMFULLYPAID.pt_no "
                    If hosmulti = "Y" Then
                        strSql = strSql & "AND RECEIPTMAST.mh_code='" & smhcode & "' "
                    End If

                    If Schkval = False Then
                        strSql = strSql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    strSql = strSql & "                   AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO "
                    strSql = strSql & "                   AND RECEIPTMAST.RP_NO = SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) "
                    strSql = strSql & "                   AND SUBSTR (RECEIPTMAST.RPC_SLNO, 1, 4) = "
                    strSql = strSql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                    strSql = strSql & "          GROUP BY ECLAIMFULLYPAID.BILLNO, SALUTATION.SAC_ALIAS , "
                    strSql = strSql & "                   patient.PTC_PTNAME, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.PT_NO, "
                    strSql = strSql & "                   RECEIPTMAST.RPD_DATE, "
                    strSql = strSql & "                   RECEIPTMAST.RPC_SLNO, "
                    strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.REM_NO, "
                    strSql = strSql & "                   RECEIPTMAST.CN_CODE "
                End If
                strSql = strSql & "                   ) A "
                strSql = strSql & "GROUP BY BILLNO, "
                strSql = strSql & "         ACT_BILLNO, SAC_ALIAS , "
                strSql = strSql & "         PTC_PTNAME, "
                strSql = strSql & "         BILLDATE, "
                strSql = strSql & "         PT_NO, "
                strSql = strSql & "         Bmcslno, "
                strSql = strSql & "         PAYDATE, "
                strSql = strSql & "         REM_NO, "
                strSql = strSql & "         CN_CODE "
                strSql = strSql & "ORDER BY BILLNO "
            ElseIf Modules = "PBL" Then
                ' PBL joins PBILLMAST, the bill master that GetInvoicePBLdetails also reads,
                ' matching BM_NO and bmc_slno as BIL does with billmast. As in BIL, OU_CODE comes
                ' from the bill row itself.
                strSql = "   SELECT BILLNO, "
                strSql = strSql & "         ACT_BILLNO, "
                strSql = strSql & "         SUM (netamount) Netamt, "
                strSql = strSql & "       (SELECT SUM (RECPCOLLECTIONDETL.rcn_amount) "
                strSql = strSql & "            FROM recpcollectiondetl, recpcollectionmast "
                strSql = strSql & "           WHERE     RECPCOLLECTIONDETL.RCC_SLNO = RECPCOLLECTIONMAST.RCC_SLNO "
                strSql = strSql & "                 AND RECPCOLLECTIONDETL.MODULESLNO = A.Bmcslno "
                strSql = strSql & "                 AND MODULES = 'PBL' "
                strSql = strSql & "                 AND RECPCOLLECTIONMAST.CU_CODE = '" & cusCode & "' "
                If hosmulti = "Y" Then
                    strSql = strSql & "AND RECPCOLLECTIONMAST.mh_code='" & smhcode & "' "
                End If
                strSql = strSql & "                 AND E_PAYREFERNCENO = '" & strferenceno & "' "
                strSql = strSql & "                 AND recpcollectiondetl.REM_NO = A.REM_NO "
                If Schkval = False Then
                    strSql = strSql & "                 AND E_PAYSETTLEMENTDATE =To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                strSql = strSql & "                                  ) settled, "

                strSql = strSql & "         SUM (Extraamt) Extraamt, "
                strSql = strSql & "         SUM (pendamt) pendamt, SAC_ALIAS , "
                strSql = strSql & "         PTC_PTNAME, "
                strSql = strSql & "         to_char(BILLDATE,'dd/MM/yyyy') BILLDATE, "
                strSql = strSql & "         PT_NO, "
                strSql = strSql & "         Bmcslno, "
                strSql = strSql & "         PAYDATE, "
                strSql = strSql & "         REM_NO, "
                ' For PBL, OU_CODE is a real column of A, so it is selected directly and appears
                ' in the outer GROUP BY, unlike OPC, OPR and IPC.
                strSql = strSql & "         OU_CODE, "
                ' PBL bills carry the center in pc_cntrcode. Renaming it CN_CODE here gives
                ' callers the same column name as the other modules, while the GROUP BY still
                ' uses the inner name pc_cntrcode.
                strSql = strSql & "       pc_cntrcode  CN_CODE "
                strSql = strSql & "    FROM (  SELECT SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) BILLNO, "
                strSql = strSql & "                   ECLAIMDENIAL.BILLNO ACT_BILLNO, "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.copay, 0)) netamount, "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.CORRECTIONCOPAY, 0)) Extraamt, "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.NETAMOUNT, 0)) pendamt, "
                strSql = strSql & "                   PBILLMAST.BMD_DATE BILLDATE, "
                strSql = strSql & "                   Eclaimdenial.PT_NO PT_NO, SALUTATION.SAC_ALIAS ,  "
                strSql = strSql & "                   INITCAP (patient.PTC_PTNAME) PTC_PTNAME, "
                strSql = strSql & "                   PBILLMAST.BMC_SLNO Bmcslno, "
                strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                strSql = strSql & "                   Eclaimdenial.REM_NO REM_NO, "
                strSql = strSql & "                   PBILLMAST.OU_CODE OU_CODE, "
                strSql = strSql & "                   PBILLMAST.pc_cntrcode pc_cntrcode "
                strSql = strSql & "              FROM Eclaimdenial, PBILLMAST, ECLAIMDENIALMAST,patient , SALUTATION "
                strSql = strSql & "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strSql = strSql & "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                ' For PBL the bill number part is matched against PBILLMAST.BM_NO and the
                ' prefix against the first four characters of its bmc_slno.
                strSql = strSql & "                   AND PBILLMAST.BM_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                strSql = strSql & "                   AND SUBSTR (PBILLMAST.bmc_slno, 1, 4) = "
                strSql = strSql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                ' PBL lines are chosen with MODULE 'PBL', the same code GetInvoicePBLdetails
                ' requires of V.Module in the bill view.
                strSql = strSql & " AND ECLAIMDENIAL.REFERENCENO='" & strferenceno & "' AND ECLAIMDENIAL.REM_NO= " & remno & " AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE AND ECLAIMDENIAL.MODULE='PBL' "
                If hosmulti = "Y" Then
                    strSql = strSql & "AND PBILLMAST.mh_code='" & smhcode & "' "
                End If
                If Schkval = True Then
                    strSql = strSql & "       AND NVL (Eclaimdenial.copay, 0) = 0   "
                End If
                strSql = strSql & " AND PBILLMAST.CU_CODE='" & cusCode & "' and patient.pt_no(+)=ECLAIMDENIAL.pt_no "
                If Schkval = False Then
                    strSql = strSql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                strSql = strSql & "          GROUP BY Eclaimdenial.BILLNO, SALUTATION.SAC_ALIAS ,  "
                strSql = strSql & "                   patient.PTC_PTNAME, "
                strSql = strSql & "                   PBILLMAST.BMD_DATE, "
                strSql = strSql & "                   Eclaimdenial.PT_NO, "
                strSql = strSql & "                   PBILLMAST.BMC_SLNO, "
                strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE, "
                strSql = strSql & "                   Eclaimdenial.REM_NO, "
                strSql = strSql & "                   PBILLMAST.OU_CODE, "
                strSql = strSql & "                   PBILLMAST.pc_cntrcode "
                strSql = strSql & "          UNION ALL "
                strSql = strSql & "    SELECT SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) BILLNO, "
                strSql = strSql & "                   ECLAIMDENIAL.BILLNO ACT_BILLNO, "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.copay, 0)) netamount, "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.CORRECTIONCOPAY, 0)) Extraamt, "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.NETAMOUNT, 0)) pendamt, "
                strSql = strSql & "                   PBILLMAST.BMD_DATE BILLDATE, "
                strSql = strSql & "                   Eclaimdenial.PT_NO PT_NO, SALUTATION.SAC_ALIAS , "
                strSql = strSql & "                   INITCAP (patient.PTC_PTNAME) PTC_PTNAME, "
                strSql = strSql & "                   PBILLMAST.BMC_SLNO Bmcslno, "
                strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                strSql = strSql & "                   Eclaimdenial.REM_NO REM_NO, "
                strSql = strSql & "                   PBILLMAST.OU_CODE OU_CODE, "
                strSql = strSql & "                   PBILLMAST.pc_cntrcode pc_cntrcode "
                strSql = strSql & "              FROM Eclaimdenial, PBILLMAST, ECLAIMDENIALMAST,patient , SALUTATION "
                strSql = strSql & "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strSql = strSql & "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                strSql = strSql & "                   AND PBILLMAST.BM_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                strSql = strSql & "                   AND SUBSTR (PBILLMAST.bmc_slno, 1, 4) = "
                strSql = strSql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                strSql = strSql & " AND ECLAIMDENIAL.REFERENCENO='" & strferenceno & "' AND ECLAIMDENIAL.REM_NO= " & remno & " AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE AND ECLAIMDENIAL.MODULE='PBL' "
                If hosmulti = "Y" Then
                    strSql = strSql & "AND PBILLMAST.mh_code='" & smhcode & "' "
                End If
                If Schkval = True Then
                    strSql = strSql & "       AND NVL (Eclaimdenial.copay, 0) = 0   "
                End If
                strSql = strSql & " AND PBILLMAST.BMC_COPAYDED_CUCODE='" & cusCode & "' and patient.pt_no(+)=ECLAIMDENIAL.pt_no "
                If Schkval = False Then
                    strSql = strSql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                strSql = strSql & "          GROUP BY Eclaimdenial.BILLNO, SALUTATION.SAC_ALIAS, "
                strSql = strSql & "                   patient.PTC_PTNAME, "
                strSql = strSql & "                   PBILLMAST.BMD_DATE, "
                strSql = strSql & "                   Eclaimdenial.PT_NO, "
                strSql = strSql & "                   PBILLMAST.BMC_SLNO, "
                strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE, "
                strSql = strSql & "                   Eclaimdenial.REM_NO, "
                strSql = strSql & "                   PBILLMAST.OU_CODE, "
                strSql = strSql & "                   PBILLMAST.pc_cntrcode "
                ' Like BIL and OPC, PBL adds two fully paid branches, one for PBILLMAST.CU_CODE
                ' and one for BMC_COPAYDED_CUCODE, only when a pay date is given.
                If Schkval = False Then
                    strSql = strSql & "          UNION ALL "
                    strSql = strSql & "            SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.BILLNO ACT_BILLNO, "
                    strSql = strSql & "                   SUM (NVL (ECLAIMFULLYPAID.NETAMOUNT, 0)) netamount, "
                    strSql = strSql & "                   SUM (0) Extraamt, "
                    strSql = strSql & "                   SUM (0) pendamt, "
                    strSql = strSql & "                   PBILLMAST.BMD_DATE BILLDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.PT_NO, SALUTATION.SAC_ALIAS , "
                    strSql = strSql & "                   INITCAP (patient.PTC_PTNAME) PTC_PTNAME, "
                    strSql = strSql & "                   PBILLMAST.BMC_SLNO Bmcslno, "
                    strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.REM_NO REM_NO, "
                    strSql = strSql & "                   PBILLMAST.OU_CODE OU_CODE, "
                    strSql = strSql & "                   PBILLMAST.pc_cntrcode pc_cntrcode "
                    strSql = strSql & "              FROM ECLAIMFULLYPAID, ECLAIMDENIALMAST, PBILLMAST,patient , SALUTATION "
                    strSql = strSql & "             WHERE     ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO "
                    strSql = strSql & " AND ECLAIMFULLYPAID.REFERENCENO='" & strferenceno & "'  AND ECLAIMFULLYPAID.REM_NO= " & remno & "  AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE AND ECLAIMFULLYPAID.MODULE='PBL' "
                    If hosmulti = "Y" Then
                        strSql = strSql & "AND PBILLMAST.mh_code='" & smhcode & "' "
                    End If
                    strSql = strSql & " AND PBILLMAST.CU_CODE='" & cusCode & "' and patient.pt_no(+)=ECLAIMFULLYPAID.pt_no "
                    If Schkval = False Then
                        strSql = strSql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    strSql = strSql & "                   AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO "
                    strSql = strSql & "                   AND PBILLMAST.BM_NO = SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) "
                    strSql = strSql & "                   AND SUBSTR (PBILLMAST.bmc_slno, 1, 4) = "
                    strSql = strSql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                    strSql = strSql & "          GROUP BY ECLAIMFULLYPAID.BILLNO, SALUTATION.SAC_ALIAS, "
                    strSql = strSql & "                   patient.PTC_PTNAME, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.PT_NO, "
                    strSql = strSql & "                   PBILLMAST.BMD_DATE, "
                    strSql = strSql & "                   PBILLMAST.BMC_SLNO, "
                    strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.REM_NO, "
                    strSql = strSql & "                   PBILLMAST.OU_CODE, "
                    strSql = strSql & "                   PBILLMAST.pc_cntrcode  "

                    strSql = strSql & "          UNION ALL "
                    strSql = strSql & "            SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.BILLNO ACT_BILLNO, "
                    strSql = strSql & "                   SUM (NVL (ECLAIMFULLYPAID.NETAMOUNT, 0)) netamount, "
                    strSql = strSql & "                   SUM (0) Extraamt, "
                    strSql = strSql & "                   SUM (0) pendamt, "
                    strSql = strSql & "                   PBILLMAST.BMD_DATE BILLDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.PT_NO, SALUTATION.SAC_ALIAS , "
                    strSql = strSql & "                   INITCAP (patient.PTC_PTNAME) PTC_PTNAME, "
                    strSql = strSql & "                   PBILLMAST.BMC_SLNO Bmcslno, "
                    strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.REM_NO REM_NO, "
                    strSql = strSql & "                   PBILLMAST.OU_CODE OU_CODE, "
                    strSql = strSql & "                   PBILLMAST.pc_cntrcode pc_cntrcode "
                    strSql = strSql & "              FROM ECLAIMFULLYPAID, ECLAIMDENIALMAST, PBILLMAST,patient , SALUTATION "
                    strSql = strSql & "             WHERE     ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO "
                    strSql = strSql & " AND ECLAIMFULLYPAID.REFERENCENO='" & strferenceno & "'  AND ECLAIMFULLYPAID.REM_NO= " & remno & " AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE AND ECLAIMFULLYPAID.MODULE='PBL' "
                    If hosmulti = "Y" Then
                        strSql = strSql & "AND PBILLMAST.mh_code='" & smhcode & "' "
                    End If
                    strSql = strSql & " AND PBILLMAST.BMC_COPAYDED_CUCODE='" & cusCode & "' and patient.pt_no(+)=ECLAIMFULLYPAID.pt_no "
                    If Schkval = False Then
                        strSql = strSql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    strSql = strSql & "                   AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO "
                    strSql = strSql & "                   AND PBILLMAST.BM_NO = SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) "
                    strSql = strSql & "                   AND SUBSTR (PBILLMAST.bmc_slno, 1, 4) = "
                    strSql = strSql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                    strSql = strSql & "          GROUP BY ECLAIMFULLYPAID.BILLNO, SALUTATION.SAC_ALIAS, "
                    strSql = strSql & "                   patient.PTC_PTNAME, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.PT_NO, "
                    strSql = strSql & "                   PBILLMAST.BMD_DATE, "
                    strSql = strSql & "                   PBILLMAST.BMC_SLNO, "
                    strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.REM_NO, "
                    strSql = strSql & "                   PBILLMAST.OU_CODE, "
                    strSql = strSql & "                   PBILLMAST.pc_cntrcode  "

                End If
                strSql = strSql & "                   ) A "
                strSql = strSql & "GROUP BY BILLNO, "
                strSql = strSql & "         ACT_BILLNO, SAC_ALIAS , "
                strSql = strSql & "         PTC_PTNAME, "
                strSql = strSql & "         BILLDATE, "
                strSql = strSql & "         PT_NO, "
                strSql = strSql & "         Bmcslno, "
                strSql = strSql & "         PAYDATE, "
                strSql = strSql & "         REM_NO, "
                strSql = strSql & "         OU_CODE, "
                ' Oracle does not accept a select-list alias in GROUP BY. The outer grouping must
                ' therefore name pc_cntrcode, the column of A, even though the row shows it as
                ' CN_CODE.
                strSql = strSql & "                  pc_cntrcode "
                strSql = strSql & "ORDER BY BILLNO "
            ElseIf Modules = "IPC" Then
                ' IPC reads DISBILLMAST and has two denial branches and, when a pay date is given,
                ' two fully paid branches, matched on CU_CODE and DMC_COPAYDED_CUCODE. OU_CODE
                ' comes from the outer ipparam lookup.
                strSql = "   SELECT BILLNO, "
                strSql = strSql & "         ACT_BILLNO, "
                strSql = strSql & "         SUM (netamount) Netamt, "
                strSql = strSql & "       (SELECT SUM (RECPCOLLECTIONDETL.rcn_amount) "
                strSql = strSql & "            FROM recpcollectiondetl, recpcollectionmast "
                strSql = strSql & "           WHERE     RECPCOLLECTIONDETL.RCC_SLNO = RECPCOLLECTIONMAST.RCC_SLNO "
                strSql = strSql & "                 AND RECPCOLLECTIONDETL.MODULESLNO = A.Bmcslno "
                strSql = strSql & "                 AND MODULES = 'IPC' "
                strSql = strSql & "                 AND RECPCOLLECTIONMAST.CU_CODE = '" & cusCode & "' "
                If hosmulti = "Y" Then
                    strSql = strSql & "AND RECPCOLLECTIONMAST.mh_code='" & smhcode & "' "
                End If
                strSql = strSql & "                 AND E_PAYREFERNCENO = '" & strferenceno & "' "
                strSql = strSql & "                 AND recpcollectiondetl.REM_NO = A.REM_NO "

                If Schkval = False Then
                    strSql = strSql & "                 AND E_PAYSETTLEMENTDATE =To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                strSql = strSql & "                                  ) settled, "

                strSql = strSql & "         SUM (Extraamt) Extraamt, "
                strSql = strSql & "         SUM (pendamt) pendamt, SAC_ALIAS, "
                strSql = strSql & "         PTC_PTNAME, "
                strSql = strSql & "        to_char(BILLDATE,'dd/MM/yyyy') BILLDATE, "
                strSql = strSql & "         PT_NO, "
                strSql = strSql & "         Bmcslno, "
                strSql = strSql & "         PAYDATE, "
                strSql = strSql & "         REM_NO, "
                ' IPC reads OU_CODE from ipparam for the session's HoCode. The same one-row
                ' requirement applies, and OU_CODE is again left out of the outer GROUP BY.
                strSql = strSql & "         (select OU_CODE from ipparam  where MH_CODE='" & EscapeSqlLiteral(Convert.ToString(System.Web.HttpContext.Current.Session("HoCode"))) & "') OU_CODE, "

                strSql = strSql & "         CN_CODE "
                strSql = strSql & "    FROM (  SELECT SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) BILLNO, "
                strSql = strSql & "                   ECLAIMDENIAL.BILLNO ACT_BILLNO, "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.copay, 0)) netamount, "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.CORRECTIONCOPAY, 0)) Extraamt, "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.NETAMOUNT, 0)) pendamt, "
                ' For IPC the bill date is DMD_DATE and the serial DMC_SLNO. CN_CODE comes from
                ' DISBILLMAST, so the inner select has twelve columns like OPC and OPR.
                strSql = strSql & "                   DISBILLMAST.DMD_DATE BILLDATE, "
                strSql = strSql & "                   Eclaimdenial.PT_NO PT_NO, SALUTATION.SAC_ALIAS , "
                strSql = strSql & "                   INITCAP (patient.PTC_PTNAME) PTC_PTNAME, "
                strSql = strSql & "                   DISBILLMAST.DMC_SLNO Bmcslno, "
                strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                strSql = strSql & "                   Eclaimdenial.REM_NO REM_NO, "
                strSql = strSql & "                   DISBILLMAST.CN_CODE CN_CODE "
                strSql = strSql & "              FROM Eclaimdenial, DISBILLMAST, ECLAIMDENIALMAST,patient , SALUTATION "
                strSql = strSql & "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strSql = strSql & "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                ' For IPC the bill number part is matched against DM_NO and the prefix against
                ' the first four characters of DMC_SLNO.
                strSql = strSql & "                   AND DISBILLMAST.DM_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                strSql = strSql & "                   AND SUBSTR (DISBILLMAST.DMC_SLNO, 1, 4) = "
                strSql = strSql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                strSql = strSql & " AND ECLAIMDENIAL.REFERENCENO='" & strferenceno & "' AND ECLAIMDENIAL.REM_NO= " & remno & " AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE AND ECLAIMDENIAL.MODULE='IPC' "
                If hosmulti = "Y" Then
                    strSql = strSql & " AND DISBILLMAST.mh_code='" & smhcode & "' "
                End If
                If Schkval = True Then
                    strSql = strSql & "       AND NVL (Eclaimdenial.copay, 0) = 0   "
                End If
                strSql = strSql & " AND DISBILLMAST.CU_CODE='" & cusCode & "'  "
                ' This fragment ends without a space. The next fragment, whichever branch
                ' follows, must start with one so that "pt_no" and the following keyword stay
                ' separate tokens.
                strSql = strSql & "and patient.pt_no(+)=ECLAIMDENIAL.pt_no"
                If Schkval = False Then
                    strSql = strSql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If

                strSql = strSql & "          GROUP BY Eclaimdenial.BILLNO, SALUTATION.SAC_ALIAS , "
                strSql = strSql & "                   patient.PTC_PTNAME, "
                strSql = strSql & "                   DISBILLMAST.DMD_DATE, "
                strSql = strSql & "                   Eclaimdenial.PT_NO, "
                strSql = strSql & "                   DISBILLMAST.DMC_SLNO, "
                strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE, "
                strSql = strSql & "                   Eclaimdenial.REM_NO, "
                strSql = strSql & "                   DISBILLMAST.CN_CODE "

                strSql = strSql & "          UNION ALL "

                strSql = strSql & "  SELECT SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) BILLNO, "
                strSql = strSql & "                   ECLAIMDENIAL.BILLNO ACT_BILLNO, "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.copay, 0)) netamount, "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.CORRECTIONCOPAY, 0)) Extraamt, "
                strSql = strSql & "                   SUM (NVL (Eclaimdenial.NETAMOUNT, 0)) pendamt, "
                strSql = strSql & "                   DISBILLMAST.DMD_DATE BILLDATE, "
                strSql = strSql & "                   Eclaimdenial.PT_NO PT_NO, SALUTATION.SAC_ALIAS , "
                strSql = strSql & "                   INITCAP (patient.PTC_PTNAME) PTC_PTNAME, "
                strSql = strSql & "                   DISBILLMAST.DMC_SLNO Bmcslno, "
                strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                strSql = strSql & "                   Eclaimdenial.REM_NO REM_NO, "
                strSql = strSql & "                   DISBILLMAST.CN_CODE CN_CODE "
                strSql = strSql & "              FROM Eclaimdenial, DISBILLMAST, ECLAIMDENIALMAST,patient ,  SALUTATION "
                strSql = strSql & "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strSql = strSql & "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                strSql = strSql & "                   AND DISBILLMAST.DM_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                strSql = strSql & "                   AND SUBSTR (DISBILLMAST.DMC_SLNO, 1, 4) = "
                strSql = strSql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                strSql = strSql & " AND ECLAIMDENIAL.REFERENCENO='" & strferenceno & "' AND ECLAIMDENIAL.REM_NO= " & remno & " AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE AND ECLAIMDENIAL.MODULE='IPC' "
                If hosmulti = "Y" Then
                    strSql = strSql & "AND DISBILLMAST.mh_code='" & smhcode & "' "
                End If
                If Schkval = True Then
                    strSql = strSql & "       AND NVL (Eclaimdenial.copay, 0) = 0   "
                End If
                ' The co-pay customer column is DMC_COPAYDED_CUCODE for IPC. The other modules
                ' use BMC_COPAYDED_CUCODE, or OPC_COPAYDED_CUCODE for OPC.
                strSql = strSql & " AND DISBILLMAST.DMC_COPAYDED_CUCODE='" & cusCode & "'  "
                ' No trailing space here either; the GROUP BY fragment below starts with
                ' spaces, which keeps the tokens apart.
                strSql = strSql & "and patient.pt_no(+)=ECLAIMDENIAL.pt_no"

                If Schkval = False Then
                    strSql = strSql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                End If
                strSql = strSql & "          GROUP BY Eclaimdenial.BILLNO, SALUTATION.SAC_ALIAS , "
                strSql = strSql & "                   patient.PTC_PTNAME, "
                strSql = strSql & "                   DISBILLMAST.DMD_DATE, "
                strSql = strSql & "                   Eclaimdenial.PT_NO, "
                strSql = strSql & "                   DISBILLMAST.DMC_SLNO, "
                strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE, "
                strSql = strSql & "                   Eclaimdenial.REM_NO, "
                strSql = strSql & "                   DISBILLMAST.CN_CODE "

                If Schkval = False Then
                    strSql = strSql & "          UNION ALL "
                    strSql = strSql & "            SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.BILLNO ACT_BILLNO, "
                    strSql = strSql & "                   SUM (NVL (ECLAIMFULLYPAID.NETAMOUNT, 0)) netamount, "
                    strSql = strSql & "                   SUM (0) Extraamt, "
                    strSql = strSql & "                   SUM (0) pendamt, "
                    strSql = strSql & "                   DISBILLMAST.DMD_DATE BILLDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.PT_NO, SALUTATION.SAC_ALIAS ,  "
                    strSql = strSql & "                   INITCAP (patient.PTC_PTNAME) PTC_PTNAME, "
                    strSql = strSql & "                   DISBILLMAST.DMC_SLNO Bmcslno, "
                    strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.REM_NO REM_NO, "
                    strSql = strSql & "                   DISBILLMAST.CN_CODE CN_CODE "
                    strSql = strSql & "              FROM ECLAIMFULLYPAID, ECLAIMDENIALMAST, DISBILLMAST,patient ,  SALUTATION "
                    strSql = strSql & "             WHERE     ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO "
                    strSql = strSql & " AND ECLAIMFULLYPAID.REFERENCENO='" & strferenceno & "' AND ECLAIMFULLYPAID.REM_NO= " & remno & " AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE AND ECLAIMFULLYPAID.MODULE='IPC'  "
                    strSql = strSql & " AND DISBILLMAST.CU_CODE='" & cusCode & "'  "
                    strSql = strSql & "and patient.pt_no(+)=ECLAIMFULLYPAID.pt_no "
                    If hosmulti = "Y" Then
                        strSql = strSql & " AND DISBILLMAST.mh_code='" & smhcode & "' "
                    End If
                    If Schkval = False Then
                        strSql = strSql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    strSql = strSql & "                   AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO "
                    strSql = strSql & "                   AND DISBILLMAST.DM_NO = SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) "
                    strSql = strSql & "                   AND SUBSTR (DISBILLMAST.DMC_SLNO, 1, 4) = "
                    strSql = strSql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                    strSql = strSql & "          GROUP BY ECLAIMFULLYPAID.BILLNO, SALUTATION.SAC_ALIAS , "
                    strSql = strSql & "                   patient.PTC_PTNAME, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.PT_NO, "
                    strSql = strSql & "                   DISBILLMAST.DMD_DATE, "
                    strSql = strSql & "                   DISBILLMAST.DMC_SLNO, "
                    strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.REM_NO, "
                    strSql = strSql & "                   DISBILLMAST.CN_CODE "
                    strSql = strSql & "          UNION ALL "
                    strSql = strSql & "            SELECT SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) BILLNO, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.BILLNO ACT_BILLNO, "
                    strSql = strSql & "                   SUM (NVL (ECLAIMFULLYPAID.NETAMOUNT, 0)) netamount, "
                    strSql = strSql & "                   SUM (0) Extraamt, "
                    strSql = strSql & "                   SUM (0) pendamt, "
                    strSql = strSql & "                   DISBILLMAST.DMD_DATE BILLDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.PT_NO, SALUTATION.SAC_ALIAS , "
                    strSql = strSql & "                   INITCAP (patient.PTC_PTNAME) PTC_PTNAME, "
                    strSql = strSql & "                   DISBILLMAST.DMC_SLNO Bmcslno, "
                    strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE PAYDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.REM_NO REM_NO, "
                    strSql = strSql & "                   DISBILLMAST.CN_CODE CN_CODE "
                    strSql = strSql & "              FROM ECLAIMFULLYPAID, ECLAIMDENIALMAST, DISBILLMAST,patient ,  SALUTATION "
                    strSql = strSql & "             WHERE     ECLAIMDENIALMAST.BILLNO = ECLAIMFULLYPAID.BILLNO "
                    strSql = strSql & " AND ECLAIMFULLYPAID.REFERENCENO='" & strferenceno & "' AND ECLAIMFULLYPAID.REM_NO= " & remno & " AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE AND ECLAIMFULLYPAID.MODULE='IPC'  "
                    strSql = strSql & " AND DISBILLMAST.DMC_COPAYDED_CUCODE='" & cusCode & "'  "
                    strSql = strSql & "and patient.pt_no(+)=ECLAIMFULLYPAID.pt_no "
                    If hosmulti = "Y" Then
                        strSql = strSql & " AND DISBILLMAST.mh_code='" & smhcode & "' "
                    End If
                    If Schkval = False Then
                        strSql = strSql & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & PayDate1.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                    End If

                    strSql = strSql & "                   AND ECLAIMDENIALMAST.REM_NO = ECLAIMFULLYPAID.REM_NO "
                    strSql = strSql & "                   AND DISBILLMAST.DM_NO = SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) "
                    strSql = strSql & "                   AND SUBSTR (DISBILLMAST.DMC_SLNO, 1, 4) = "
                    strSql = strSql & "                          SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) "
                    strSql = strSql & "          GROUP BY ECLAIMFULLYPAID.BILLNO, SALUTATION.SAC_ALIAS, "
                    strSql = strSql & "                   patient.PTC_PTNAME, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.PT_NO, "
                    strSql = strSql & "                   DISBILLMAST.DMD_DATE, "
                    strSql = strSql & "                   DISBILLMAST.DMC_SLNO, "
                    strSql = strSql & "                   ECLAIMDENIALMAST.PAYDATE, "
                    strSql = strSql & "                   ECLAIMFULLYPAID.REM_NO, "
                    strSql = strSql & "                   DISBILLMAST.CN_CODE "

                End If
                strSql = strSql & "                   ) A "
                strSql = strSql & "GROUP BY BILLNO, "
                strSql = strSql & "         ACT_BILLNO, SAC_ALIAS, "
                strSql = strSql & "         PTC_PTNAME, "
                strSql = strSql & "         BILLDATE, "
                strSql = strSql & "         PT_NO, "
                strSql = strSql & "         Bmcslno, "
                strSql = strSql & "         PAYDATE, "
                strSql = strSql & "         REM_NO, "
                strSql = strSql & "         CN_CODE "
                strSql = strSql & "ORDER BY BILLNO  "

            End If
            ' If Modules matches none of BIL, OPC, OPR, PBL or IPC, strSql is still empty
            ' here. ExecuteReader then throws on the empty CommandText, the catch logs it, and
            ' the caller receives Nothing.
            Mycmd.CommandText = strSql
            ' Load runs inside Using, so the reader is closed before the connection is closed
            ' below.
            Using DtrBilltoGo As OleDbDataReader = Mycmd.ExecuteReader()
                MyDt.Load(DtrBilltoGo)
            End Using
            Myconn.Close()

            Return MyDt
        Catch ex As Exception
            ' The log entry records the declaring type, method name, exception message and request
            ' URL, and passes the exception itself to SaveTextToFile.
            objAppset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Any failure returns Nothing instead of a table. That includes an unknown module
            ' code, a database error or a scalar subquery returning several rows. Callers must
            ' test for Nothing separately from an empty result.
            Return Nothing
        Finally
            ' Dispose runs on every path. On success it follows the Close above. When an
            ' exception skips Close, it releases the connection and command here.
            Mycmd.Dispose() : Myconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' EscapeSqlLiteral doubles each single quote, so "a'b" becomes "a''b" and reads back as
    ''' "a'b" once wrapped in quotes inside the SQL text. A Nothing value is returned as
    ''' Nothing.
    ''' </summary>
    Private Shared Function EscapeSqlLiteral(ByVal value As String) As String
        ' The Nothing check comes first because calling Replace on Nothing would throw.
        If value Is Nothing Then Return Nothing
        ' Only the single quote is doubled and every other character passes through unchanged. The
        ' result is meant for text placed inside single quotes, not for values spliced without
        ' quotes, such as remno.
        Return value.Replace("'", "''")
    End Function
#End Region
End Class
