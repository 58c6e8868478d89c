' Builds and runs one Oracle-dialect report query that lists claim write-off amounts per customer
' and payment date. The amounts come from the denial tables joined to whichever billing modules
' the caller names. The comma-separated bill type string becomes five flags, and each flag appends
' one or two SELECT branches to an inner UNION ALL. An outer SELECT then numbers and formats the
' combined rows. When the multi-hospital filter is on, the same command collects one positional
' parameter per branch, so the SQL text and the parameter list must grow in step.
#Region " Imports "
Imports System.Web
Imports System.Data.OleDb
Imports System.IO
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.Data.OleDb.OleDbType
Imports System.Globalization

#End Region

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page

#Region "Writeoff"

    ''' <summary>
    ''' Returns write-off rows for fdte to tdte, with both days included. The columns are Slno,
    ''' CU_CODE, custname, Writeoffamt, PayDate and module, sorted by customer name. billtype
    ''' selects the modules, and hosmulti "Y" limits every branch to the hospital code stored in the
    ''' session as "HoCode". On any exception the method logs through AppSettings and returns
    ''' Nothing instead of throwing, so callers must test for Nothing before using the table.
    ''' </summary>
    Public Function Getwriteoffdetails(ByVal billtype As String, ByVal hosmulti As String, ByVal MHCode As String, ByVal fdte As Date, ByVal tdte As Date) As DataTable
        ' AppSettings supplies both the connection string and the error-log writer used in the
        ' Catch block, so it is created before the Try.
        Dim appset As New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings
        ' Connection and command are declared outside the Try so the Finally block can dispose
        ' them whether the query succeeds or fails.
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dtout As New DataTable
        Dim billary As String()
        ' One flag per recognised bill type; together they decide which branches are written into
        ' the inner query.
        Dim blnBil, blnIP, blnOpc, blnOPD, blnPBL As Boolean
        Dim strsql As String = ""
        ' Records whether any branch has been written yet, so each later branch knows whether it
        ' must be preceded by UNION ALL.
        Dim blnFirst As Boolean = False
        blnBil = False : blnIP = False : blnOpc = False : blnOPD = False : blnPBL = False
        Try
            ' Splitting on a comma gives exact tokens with no trimming, so "BIL,OPC" sets two
            ' flags while "BIL, OPC" yields " OPC", which matches nothing. Tokens are
            ' case-sensitive, and a repeated token only sets the same flag again.
            billary = billtype.Split(",")

            ' Unrecognised tokens are ignored. If none of the five codes appears, no branch is
            ' appended and the inner query is empty. The database then rejects the statement and
            ' the Catch block returns Nothing.
            For i As Integer = 0 To billary.Length - 1
                If billary(i) = "BIL" Then
                    blnBil = True
                Else
                    If billary(i) = "OPC" Then
                        blnOpc = True
                    Else
                        If billary(i) = "OPD" Then
                            blnOPD = True
                        Else
                            If billary(i) = "PBL" Then
                                blnPBL = True
                            Else
                                If billary(i) = "IP" Then
                                    blnIP = True
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' The connection opens only after parsing, so a null billtype fails in Split before
            ' any connection is made, and still ends in the Catch path.
            con.ConnectionString = appset.GetConnectionString
            con.Open()
            cmd.Connection = con

            ' The outer SELECT wraps the union. ROW_NUMBER ordered by custname numbers the
            ' combined rows 1, 2, 3 and so on across all modules, so Slno is a display sequence
            ' rather than a key.
            strsql = "   SELECT ROW_NUMBER () OVER (ORDER BY custname) Slno, "
            strsql = strsql + "         CU_CODE, "
            strsql = strsql + "         custname, "
            strsql = strsql + "         Writeoffamt, "
            ' PAYDATE is turned into text in day/month/year order with a 12-hour clock and an
            ' AM/PM marker, so the returned PayDate column is a string, not a date.
            strsql = strsql + "         TO_CHAR (PAYDATE,'dd/MM/yyyy hh:mi:ss AM')PayDate, "
            strsql = strsql + "         module "
            ' Everything appended from here up to the closing parenthesis forms the inner derived
            ' table. Branches appear in the order of the If blocks below (BIL, OPC, IP, OPD, PBL),
            ' not in the order of the tokens in billtype.
            strsql = strsql + "    FROM ( "

            ' The BIL branch is written first, so it never needs a leading UNION ALL; it only sets
            ' blnFirst for the branches after it.
            If blnBil = True Then
                blnFirst = True
                strsql = strsql + " SELECT CUSTOMER.CU_CODE CU_CODE, "
                strsql = strsql + "                   INITCAP (CUSTOMER.CUC_NAME) custname, "
                ' NVL turns a null write-off into 0 before summing; rows with a null write-off are
                ' in any case excluded by the "> 0" filter further down.
                strsql = strsql + "                   SUM (NVL (Eclaimdenial.ECLAIMWRITEOFF, 0)) Writeoffamt, "
                strsql = strsql + "                  ECLAIMDENIALMAST.PAYDATE PayDate, "
                ' Each branch tags its rows with a literal module code, which is also the value it
                ' requires in ECLAIMDENIALMAST.MODULE.
                strsql = strsql + "                   'BIL' module "
                strsql = strsql + "              FROM Eclaimdenial, "
                strsql = strsql + "                   billmast, "
                strsql = strsql + "                   ECLAIMDENIALMAST, "
                strsql = strsql + "                   CUSTOMER "
                strsql = strsql + "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strsql = strsql + "                   AND ECLAIMDENIALMAST.MODULE = 'BIL' "
                strsql = strsql + "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                ' The denial bill number is a composite. Characters 1 to 4 are compared with the
                ' first four characters of the bill's serial column, and characters 5 to 14 with
                ' the bill number itself. For a value such as "AB120000001234", "AB12" must match
                ' the start of bmc_slno and "0000001234" must equal BM_NO.
                strsql = strsql + "                   AND BILLMAST.BM_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                strsql = strsql + "                   AND Eclaimdenial.ECLAIMWRITEOFF > 0 "
                strsql = strsql + "                   AND SUBSTR (billmast.bmc_slno, 1, 4) = "
                strsql = strsql + "                          SUBSTR (ECLAIMDENIAL.BILLNO, 1, 4) "
                ' Only write-offs whose PRPC_WRITEOFF flag is 'N' are reported.
                strsql = strsql + "                   AND Eclaimdenial.PRPC_WRITEOFF = 'N' "
                ' Dates are formatted with the invariant culture so the text always matches the
                ' 'dd/MM/yyyy' mask given to To_Date, whatever the server culture. The lower bound
                ' is midnight at the start of fdte and the upper bound is 23:59:59 on tdte, so
                ' both whole days are included. Any time-of-day part of fdte and tdte is
                ' discarded.
                strsql = strsql + "      And ECLAIMDENIALMAST.PAYDATE >=To_Date('" & fdte.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strsql = strsql + "      And ECLAIMDENIALMAST.PAYDATE <=To_Date('" & tdte.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                strsql = strsql + "                   AND CUSTOMER.CU_CODE = BILLMAST.CU_CODE "
                ' OleDb binds "?" markers by position, not by name, so each branch adds its
                ' parameter at the same moment it adds its marker, and the repeated "@mh_code"
                ' names do not conflict. With hosmulti "Y" and billtype "BIL,OPC", three markers
                ' and three parameters are added, in matching order.
                If hosmulti = "Y" Then
                    strsql = strsql + "AND BILLMAST.mh_code=? "
                    ' The session must hold "HoCode" whenever hosmulti is "Y"; if it is missing,
                    ' the ToString call throws and the method returns Nothing through the Catch
                    ' block.
                    cmd.Parameters.AddWithValue("@mh_code", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                ' Grouping by customer and pay date gives one row per customer per payment date
                ' within this branch, and the sum adds all matching denial lines for that pair.
                strsql = strsql + "          GROUP BY CUSTOMER.CU_CODE, CUSTOMER.CUC_NAME, PayDate "
            End If
            If blnOpc = True Then
                ' From the second branch onward a UNION ALL is inserted first. UNION ALL keeps
                ' duplicates, so identical rows from two branches are both reported.
                If blnFirst = True Then
                    strsql = strsql + "          UNION ALL "
                End If
                blnFirst = True
                ' OPC writes two branches over the same denial and bill rows that differ only in
                ' the customer join. This one matches the bill's CU_CODE, and the second matches
                ' OPC_COPAYDED_CUCODE. A bill whose two codes name different customers therefore
                ' counts toward both customers' totals.
                strsql = strsql + "            SELECT CUSTOMER.CU_CODE CU_CODE, "
                strsql = strsql + "                   INITCAP (CUSTOMER.CUC_NAME) custname, "
                strsql = strsql + "                   SUM (NVL (Eclaimdenial.ECLAIMWRITEOFF, 0)) Writeoffamt, "
                strsql = strsql + "                  ECLAIMDENIALMAST.PAYDATE PayDate, "
                strsql = strsql + "                   'OPC' module "
                strsql = strsql + "              FROM Eclaimdenial, "
                strsql = strsql + "                   opbillmast, "
                strsql = strsql + "                   ECLAIMDENIALMAST, "
                strsql = strsql + "                   CUSTOMER "
                strsql = strsql + "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strsql = strsql + "                   AND ECLAIMDENIALMAST.MODULE = 'OPC' "
                strsql = strsql + "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                strsql = strsql + "                   AND opbillmast.op_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                strsql = strsql + "                   AND Eclaimdenial.ECLAIMWRITEOFF > 0 "
                strsql = strsql + "                   AND SUBSTR (opbillmast.opc_slno, 1, 4) = "
                strsql = strsql + "                          SUBSTR (ECLAIMDENIAL.BILLNO, 1, 4) "
                strsql = strsql + "                   AND Eclaimdenial.PRPC_WRITEOFF = 'N' "
                strsql = strsql + "      And ECLAIMDENIALMAST.PAYDATE >=To_Date('" & fdte.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strsql = strsql + "      And ECLAIMDENIALMAST.PAYDATE <=To_Date('" & tdte.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                strsql = strsql + "                   AND CUSTOMER.CU_CODE = opbillmast.CU_CODE "
                If hosmulti = "Y" Then
                    strsql = strsql + "AND OPBILLMAST.mh_code=? "
                    cmd.Parameters.AddWithValue("@mh_code", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                strsql = strsql + "          GROUP BY CUSTOMER.CU_CODE, CUSTOMER.CUC_NAME, PayDate "
                ' The second OPC branch always needs UNION ALL, because the first OPC branch has
                ' just been written.
                strsql = strsql + " UNION ALL "
                strsql = strsql + "            SELECT CUSTOMER.CU_CODE CU_CODE, "
                strsql = strsql + "                   INITCAP (CUSTOMER.CUC_NAME) custname, "
                strsql = strsql + "                   SUM (NVL (Eclaimdenial.ECLAIMWRITEOFF, 0)) Writeoffamt, "
                strsql = strsql + "                  ECLAIMDENIALMAST.PAYDATE PayDate, "
                strsql = strsql + "                   'OPC' module "
                strsql = strsql + "              FROM Eclaimdenial, "
                strsql = strsql + "                   opbillmast, "
                strsql = strsql + "                   ECLAIMDENIALMAST, "
                strsql = strsql + "                   CUSTOMER "
                strsql = strsql + "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strsql = strsql + "                   AND ECLAIMDENIALMAST.MODULE = 'OPC' "
                strsql = strsql + "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                strsql = strsql + "                   AND opbillmast.op_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                strsql = strsql + "                   AND Eclaimdenial.ECLAIMWRITEOFF > 0 "
                strsql = strsql + "                   AND SUBSTR (opbillmast.opc_slno, 1, 4) = "
                strsql = strsql + "                          SUBSTR (ECLAIMDENIAL.BILLNO, 1, 4) "
                strsql = strsql + "                   AND Eclaimdenial.PRPC_WRITEOFF = 'N' "
                strsql = strsql + "      And ECLAIMDENIALMAST.PAYDATE >=To_Date('" & fdte.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strsql = strsql + "      And ECLAIMDENIALMAST.PAYDATE <=To_Date('" & tdte.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                ' This join is the only difference from the branch above; the parameter added
                ' below again matches the marker appended just before it.
                strsql = strsql + "                   AND CUSTOMER.CU_CODE = opbillmast.OPC_COPAYDED_CUCODE "
                If hosmulti = "Y" Then
                    strsql = strsql + "AND OPBILLMAST.mh_code=? "
                    cmd.Parameters.AddWithValue("@mh_code", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                strsql = strsql + "          GROUP BY CUSTOMER.CU_CODE, CUSTOMER.CUC_NAME, PayDate "
            End If
            ' The IP token selects discharge-bill rows, but the module code written to the output
            ' and required in ECLAIMDENIALMAST is 'IPC', not 'IP'.
            If blnIP = True Then
                If blnFirst = True Then
                    strsql = strsql + "          UNION ALL "
                End If
                blnFirst = True
                strsql = strsql + "            SELECT CUSTOMER.CU_CODE CU_CODE, "
                strsql = strsql + "                   INITCAP (CUSTOMER.CUC_NAME) custname, "
                strsql = strsql + "                   SUM (NVL (Eclaimdenial.ECLAIMWRITEOFF, 0)) Writeoffamt, "
                strsql = strsql + "                  ECLAIMDENIALMAST.PAYDATE PayDate, "
                strsql = strsql + "                   'IPC' module "
                strsql = strsql + "              FROM Eclaimdenial, "
                strsql = strsql + "                   disbillmast, "
                strsql = strsql + "                   ECLAIMDENIALMAST, "
                strsql = strsql + "                   CUSTOMER "
                strsql = strsql + "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strsql = strsql + "                   AND ECLAIMDENIALMAST.MODULE = 'IPC' "
                strsql = strsql + "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                strsql = strsql + "                   AND disbillmast.dm_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                strsql = strsql + "                   AND Eclaimdenial.ECLAIMWRITEOFF > 0 "
                strsql = strsql + "                   AND SUBSTR (disbillmast.dmc_slno, 1, 4) = "
                strsql = strsql + "                          SUBSTR (ECLAIMDENIAL.BILLNO, 1, 4) "
                strsql = strsql + "                   AND Eclaimdenial.PRPC_WRITEOFF = 'N' "
                strsql = strsql + "      And ECLAIMDENIALMAST.PAYDATE >=To_Date('" & fdte.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strsql = strsql + "      And ECLAIMDENIALMAST.PAYDATE <=To_Date('" & tdte.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                strsql = strsql + "                   AND CUSTOMER.CU_CODE = disbillmast.CU_CODE "
                If hosmulti = "Y" Then
                    strsql = strsql + "AND disbillmast.mh_code=? "
                    cmd.Parameters.AddWithValue("@mh_code", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                strsql = strsql + "          GROUP BY CUSTOMER.CU_CODE, CUSTOMER.CUC_NAME, PayDate "
                strsql = strsql + " UNION ALL "
                strsql = strsql + "            SELECT CUSTOMER.CU_CODE CU_CODE, "
                strsql = strsql + "                   INITCAP (CUSTOMER.CUC_NAME) custname, "
                strsql = strsql + "                   SUM (NVL (Eclaimdenial.ECLAIMWRITEOFF, 0)) Writeoffamt, "
                strsql = strsql + "                  ECLAIMDENIALMAST.PAYDATE PayDate, "
                strsql = strsql + "                   'IPC' module "
                strsql = strsql + "              FROM Eclaimdenial, "
                strsql = strsql + "                   disbillmast, "
                strsql = strsql + "                   ECLAIMDENIALMAST, "
                strsql = strsql + "                   CUSTOMER "
                strsql = strsql + "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strsql = strsql + "                   AND ECLAIMDENIALMAST.MODULE = 'IPC' "
                strsql = strsql + "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                strsql = strsql + "                   AND disbillmast.dm_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                strsql = strsql + "                   AND Eclaimdenial.ECLAIMWRITEOFF > 0 "
                strsql = strsql + "                   AND SUBSTR (disbillmast.dmc_slno, 1, 4) = "
                strsql = strsql + "                          SUBSTR (ECLAIMDENIAL.BILLNO, 1, 4) "
                strsql = strsql + "                   AND Eclaimdenial.PRPC_WRITEOFF = 'N' "
                strsql = strsql + "      And ECLAIMDENIALMAST.PAYDATE >=To_Date('" & fdte.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strsql = strsql + "      And ECLAIMDENIALMAST.PAYDATE <=To_Date('" & tdte.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                ' As with OPC, the second IP branch credits the customer held in
                ' DMC_COPAYDED_CUCODE instead of the bill's own customer.
                strsql = strsql + "                   AND CUSTOMER.CU_CODE = disbillmast.DMC_COPAYDED_CUCODE "
                If hosmulti = "Y" Then
                    strsql = strsql + "AND disbillmast.mh_code=? "
                    cmd.Parameters.AddWithValue("@mh_code", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                strsql = strsql + "          GROUP BY CUSTOMER.CU_CODE, CUSTOMER.CUC_NAME, PayDate "
            End If
            ' The OPD token reads from the receipt master table and labels its rows 'OPR'. Only
            ' one branch is written for this module, joined on the receipt's CU_CODE.
            If blnOPD = True Then
                If blnFirst = True Then
                    strsql = strsql + "          UNION ALL "
                End If
                blnFirst = True
                strsql = strsql + "            SELECT CUSTOMER.CU_CODE CU_CODE, "
                strsql = strsql + "                   INITCAP (CUSTOMER.CUC_NAME) custname, "
                strsql = strsql + "                   SUM (NVL (Eclaimdenial.ECLAIMWRITEOFF, 0)) Writeoffamt, "
                strsql = strsql + "                  ECLAIMDENIALMAST.PAYDATE PayDate, "
                strsql = strsql + "                   'OPR' module "
                strsql = strsql + "              FROM Eclaimdenial, "
                strsql = strsql + "                   receiptmast, "
                strsql = strsql + "                   ECLAIMDENIALMAST, "
                strsql = strsql + "                   CUSTOMER "
                strsql = strsql + "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strsql = strsql + "                   AND ECLAIMDENIALMAST.MODULE = 'OPR' "
                strsql = strsql + "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                strsql = strsql + "                   AND receiptmast.rp_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                strsql = strsql + "                   AND Eclaimdenial.ECLAIMWRITEOFF > 0 "
                strsql = strsql + "                   AND SUBSTR (receiptmast.rpc_slno, 1, 4) = "
                strsql = strsql + "                          SUBSTR (ECLAIMDENIAL.BILLNO, 1, 4) "
                strsql = strsql + "                   AND Eclaimdenial.PRPC_WRITEOFF = 'N' "
                strsql = strsql + "      And ECLAIMDENIALMAST.PAYDATE >=To_Date('" & fdte.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strsql = strsql + "      And ECLAIMDENIALMAST.PAYDATE <=To_Date('" & tdte.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                strsql = strsql + "                   AND CUSTOMER.CU_CODE = receiptmast.CU_CODE "
                If hosmulti = "Y" Then
                    strsql = strsql + "AND RECEIPTMAST.mh_code=? "
                    cmd.Parameters.AddWithValue("@mh_code", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                strsql = strsql + "          GROUP BY CUSTOMER.CU_CODE, CUSTOMER.CUC_NAME, PayDate "
            End If
            ' PBL, like OPC and IP, writes a pair of branches: the first joins on
            ' pbillmast.CU_CODE and the second on BMC_COPAYDED_CUCODE.
            If blnPBL = True Then
                If blnFirst = True Then
                    strsql = strsql + "          UNION ALL "
                End If
                blnFirst = True
                strsql = strsql + "            SELECT CUSTOMER.CU_CODE CU_CODE, "
                strsql = strsql + "                   INITCAP (CUSTOMER.CUC_NAME) custname, "
                strsql = strsql + "                   SUM (NVL (Eclaimdenial.ECLAIMWRITEOFF, 0)) Writeoffamt, "
                strsql = strsql + "                  ECLAIMDENIALMAST.PAYDATE PayDate, "
                strsql = strsql + "                   'PBL'  module "
                strsql = strsql + "              FROM Eclaimdenial, "
                strsql = strsql + "                   pbillmast, "
                strsql = strsql + "                   ECLAIMDENIALMAST, "
                strsql = strsql + "                   CUSTOMER "
                strsql = strsql + "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strsql = strsql + "                   AND ECLAIMDENIALMAST.MODULE = 'PBL' "
                strsql = strsql + "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                strsql = strsql + "                   AND pbillmast.bm_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                strsql = strsql + "                   AND Eclaimdenial.ECLAIMWRITEOFF > 0 "
                strsql = strsql + "                   AND SUBSTR (pbillmast.bmc_slno, 1, 4) = "
                strsql = strsql + "                          SUBSTR (ECLAIMDENIAL.BILLNO, 1, 4) "
                strsql = strsql + "                   AND Eclaimdenial.PRPC_WRITEOFF = 'N' "
                strsql = strsql + "      And ECLAIMDENIALMAST.PAYDATE >=To_Date('" & fdte.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strsql = strsql + "      And ECLAIMDENIALMAST.PAYDATE <=To_Date('" & tdte.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                strsql = strsql + "                   AND CUSTOMER.CU_CODE = pbillmast.CU_CODE "
                If hosmulti = "Y" Then
                    strsql = strsql + "AND pbillmast.mh_code=? "
                    cmd.Parameters.AddWithValue("@mh_code", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                strsql = strsql + "          GROUP BY CUSTOMER.CU_CODE, CUSTOMER.CUC_NAME, PayDate"
                strsql = strsql + " UNION ALL "
                strsql = strsql + "            SELECT CUSTOMER.CU_CODE CU_CODE, "
                strsql = strsql + "                   INITCAP (CUSTOMER.CUC_NAME) custname, "
                strsql = strsql + "                   SUM (NVL (Eclaimdenial.ECLAIMWRITEOFF, 0)) Writeoffamt, "
                strsql = strsql + "                  ECLAIMDENIALMAST.PAYDATE PayDate, "
                strsql = strsql + "                   'PBL'  module "
                strsql = strsql + "              FROM Eclaimdenial, "
                strsql = strsql + "                   pbillmast, "
                strsql = strsql + "                   ECLAIMDENIALMAST, "
                strsql = strsql + "                   CUSTOMER "
                strsql = strsql + "             WHERE     ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO "
                strsql = strsql + "                   AND ECLAIMDENIALMAST.MODULE = 'PBL' "
                strsql = strsql + "                   AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                strsql = strsql + "                   AND pbillmast.bm_NO = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) "
                strsql = strsql + "                   AND Eclaimdenial.ECLAIMWRITEOFF > 0 "
                strsql = strsql + "                   AND SUBSTR (pbillmast.bmc_slno, 1, 4) = "
                strsql = strsql + "                          SUBSTR (ECLAIMDENIAL.BILLNO, 1, 4) "
                strsql = strsql + "                   AND Eclaimdenial.PRPC_WRITEOFF = 'N' "
                strsql = strsql + "      And ECLAIMDENIALMAST.PAYDATE >=To_Date('" & fdte.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strsql = strsql + "      And ECLAIMDENIALMAST.PAYDATE <=To_Date('" & tdte.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                strsql = strsql + "                   AND CUSTOMER.CU_CODE = pbillmast.BMC_COPAYDED_CUCODE "
                If hosmulti = "Y" Then
                    strsql = strsql + "AND pbillmast.mh_code=? "
                    cmd.Parameters.AddWithValue("@mh_code", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                strsql = strsql + "          GROUP BY CUSTOMER.CU_CODE, CUSTOMER.CUC_NAME, PayDate"
            End If
            ' Closes the derived table opened at "FROM (".
            strsql = strsql + ") "
            ' The final ORDER BY uses the same key as the ROW_NUMBER window, so Slno runs in step
            ' with the returned row order.
            strsql = strsql + "ORDER BY custname "
            cmd.CommandText = strsql
            ' Load reads the whole reader into dtout, and the Using block closes the reader before
            ' the connection is closed below.
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader
                dtout.Load(reader)
            End Using
            ' Close runs only on success; on failure the connection is released by Dispose in the
            ' Finally block.
            con.Close()
            Return dtout
        Catch ex As Exception
            ' The log entry records the declaring type, the method name, the exception message and
            ' the current request URL. HttpContext.Current must therefore be available here, just
            ' as it is for the session lookups above.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Because the method returns Nothing instead of rethrowing, a failed query and an
            ' unusable billtype look the same to the caller.
            Return Nothing
        Finally
            ' Disposal runs on both the success and failure paths, after Return has already
            ' captured its value.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function


#End Region
End Class
