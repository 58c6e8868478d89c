' Builds one Oracle query as text and runs it to produce a month-by-month rejection report for
' claims. GetInitialRejctionTrenddetail first opens the connection. It then turns the clinic and
' customer code lists into quoted IN lists through QuoteList. Next it appends one SELECT per
' billing module and claim state to a derived table, wraps that in a WITH block named rnkdata, and
' adds an outer query that groups by month name. The finished text goes to an OleDb command whose
' reader is loaded into a DataTable. All state lives in locals (the connection, the command and
' the growing SQL string), and the error path writes that string to the log.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.CAS.Core.ConfigReader
Imports Cylaza.Sysatro.CAS.Core.CAS.Core.FormControls
Imports Cylaza.Sysatro.CAS.Core.CAS.Core.Reports
Imports Cylaza.Sysatro.CAS.Core.CAS.Core.SystemManagement
Imports System.Data.OleDb

Partial Public Class InsuranceDAL

#Region " Business Function "

    ''' <summary>
    ''' Returns one row per month name with the summed rejected amount, the summed base amount
    ''' and the rejection percentage, truncated to two decimals. amounttype picks the base:
    ''' "Claim Amount" uses claimed amounts from the remittance records, and "Credit Amount"
    ''' uses credit bill amounts. modules must be "IP", "OP" or "All", because the UNION ALL
    ''' joins below assume one of those three. On any database error the method logs and returns
    ''' Nothing rather than an empty table, so callers must test for Nothing.
    ''' </summary>
    Public Function GetInitialRejctionTrenddetail(ByVal fdte As Date, ByVal tdte As Date, Optional ByVal Docode As String = "", Optional ByVal SelCriter As String = "", Optional ByVal Type As String = "", Optional ByVal modules As String = "", Optional ByVal clinic As String = "", Optional ByVal customer As String = "", Optional ByVal denial As String = "", Optional ByVal amounttype As String = "") As DataTable
        ' AppSettings is used twice: GetConnectionString feeds the connection before Open, and
        ' SaveTextToFile writes both log entries in the Catch block. It is created before Try
        ' because a variable declared inside a Try block is not in scope in its Catch.
        Dim Config As New AppSettings
        ' The connection is created closed here and opened inside Try. Declaring it, and the
        ' command below, outside the Try block lets Finally dispose both whether Open, the query
        ' building or the read fails.
        Dim Connection As New OleDbConnection
        ' One command runs exactly one statement, the WITH query built below. It receives its
        ' connection and its text later and never gets parameters.
        Dim Command As New OleDbCommand
        ' dt is the only successful result. It is filled once by Load, so a query that matches
        ' nothing still returns this table with no rows. Callers can tell that case apart from a
        ' failure, which returns Nothing.
        Dim dt As New DataTable
        Dim strtrim As String = ""
        ' str collects the whole SQL statement piece by piece. It is declared outside Try so the
        ' Catch block can write it to the log. When Open throws, nothing has been appended yet and
        ' the logged query is blank.
        Dim str As String = ""
        ' Everything from opening the connection to reading the rows sits in one Try, so any
        ' failure along the way ends in the same two log entries and the same Nothing result.
        Try
            ' The query uses Oracle syntax (NVL, To_Date, ||, rank() over), so the configured
            ' connection must reach an Oracle database.
            Connection.ConnectionString = Config.GetConnectionString
            ' The connection is opened before the SQL is built, so a bad connection string or an
            ' unreachable server fails first and the query text is never assembled.
            Connection.Open()
            ' Binding the command now leaves only CommandText to set once the branches below have
            ' finished appending.
            Command.Connection = Connection
            ' Docode goes straight into a quoted literal, so its single quotes are doubled
            ' first. For example, D'1 becomes D''1.
            Docode = Replace(Docode, "'", "''")
            ' clinic and customer arrive as comma-separated code lists and are turned into
            ' quoted lists for IN (...). An empty string adds no condition, so every clinic or
            ' customer is included.
            If clinic <> "" Then
                ' QuoteList's result replaces clinic, so every later part reuses the same quoted
                ' list. For example, "C1, C2" becomes 'C1','C2' and is spliced into each part's
                ' MH_CODE test, credit parts included.
                clinic = QuoteList(clinic)
            End If
            ' An empty customer leaves out every customer column test in every part. That includes
            ' the co-pay deducted customer tests on top-up claims and split credits.
            If customer <> "" Then
                ' The same quoted list is compared with cu_CODE for ordinary claims and credit
                ' bills, and with the module's COPAYDED_CUCODE column for top-up claims and split
                ' co-pay credits. One code list can therefore match a bill through either column.
                customer = QuoteList(customer)
            End If

            ' amounttype selects one of two query shapes. Any other value leaves the command
            ' text empty, so execution fails and the method returns Nothing.
            If amounttype = "Claim Amount" Then
                ' The inner derived table unions one SELECT per module and claim state. UNION
                ' ALL matches columns by position, so every part must yield RejectedAmt,
                ' remdate, Slno, BILLNO, inssubno and total in that order.
                str = "WITH rnkdata AS  ( "
                ' rnkdata picks the union's columns by name. A UNION ALL takes its column names
                ' from its first SELECT, so the aliases of that first part must read remdate,
                ' RejectedAmt, inssubno, BILLNO and total. The first part is the IP denial part,
                ' or the OP denial part when modules is "OP".
                str += " SELECT remdate, "
                str += "  RejectedAmt, "
                ' inssubno is carried out of the union so that the optional "Initial" filter and
                ' the rank can both read it.
                str += "inssubno,"
                ' BILLNO is the partition key of the rank below, so each row is ranked only
                ' against other rows carrying the same bill number.
                str += "BILLNO, "
                ' total carries the base of the percentage. Which rows put a value into it is the
                ' main difference between the two amounttype branches.
                str += "total, "
                ' Within each BILLNO, rank gives 1 to the row with the highest inssubno. Equal
                ' values share a rank and the next number is skipped. For example, inssubno values
                ' 3, 2 and 2 get ranks 1, 2 and 2.
                str += "rank() over (partition BY (BILLNO) order by inssubno DESC ) rnk "
                str += "FROM "
                ' This parenthesis opens the derived table that holds the whole union. It is
                ' closed just before the optional inssubno filter, so every module block in
                ' between must append only complete SELECT parts.
                str += "  ( "
                ' Only the IP block opens without UNION ALL. Blocks after it add the keyword
                ' only when something came before, so a modules value other than "IP", "OP" or
                ' "All" leaves the inner query empty.
                If modules = "IP" Or modules = "All" Then
                    ' First IP part: denials of non top-up inpatient claims. With modules "IP" or
                    ' "All" this is the first SELECT in the union, so its aliases become the
                    ' union's column names.
                    str += "SELECT  "
                    str += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    ' remdate is the discharge bill date, not a remittance date. Rows are
                    ' therefore grouped into the month of the bill even when SelCriter is "REM"
                    ' and the filter runs on the submission date.
                    str += "    DisBILLMAST.DMD_DATE remdate "
                    str += "    ,DisBILLMAST.DMC_SLNO Slno "
                    str += "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    ' inssubno comes from the denial row, so a bill denied on more than one
                    ' submission gives one row per denial here. Without the "Initial" filter, each
                    ' of those rows adds its amount to the month.
                    str += ",eclaimdenial.inssubno "
                    ' For a denial the base is co-pay plus net. For example, copay 50 and net
                    ' 200 give a total of 250 against a rejected 200. NVL turns a null on
                    ' either side into 0, so one missing value does not null the whole row.
                    str += ",(nvl(eclaimdenial.copay,0)+NVL (ECLAIMDENIAL.NETAMOUNT, 0))total "
                    ' The tables are listed with commas and joined only through the WHERE
                    ' conditions. Each link condition below is therefore needed: leaving one out
                    ' pairs every row of one table with every row of another and inflates the
                    ' sums.
                    str += "  FROM  "
                    str += "    DisBILLMAST, "
                    ' eclaimremitance provides only the rem_no link and the SUBMISSIONDATE used
                    ' when SelCriter is "REM". None of its columns are selected.
                    str += "    eclaimremitance, "
                    str += "    eclaimdenial, "
                    str += "    IPADMISS "
                    ' Bills link to claim rows through a composed key: the first four
                    ' characters of the serial number followed by the bill number. For
                    ' example, SUBSTR('ABCD9', 1, 4) || '17' gives 'ABCD17'. Every module part
                    ' repeats this pattern against its own master table.
                    str += " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                    ' rem_no ties each denial to its remittance row. A denial whose rem_no has no
                    ' remittance row is left out of the report even when the bill date qualifies.
                    str += "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    ' The inner join to IPADMISS drops any discharge bill that has no
                    ' admission row with the same serial number.
                    str += "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                    ' Denials of every module share eclaimdenial, so the MODULE code keeps
                    ' outpatient, pharmacy, billing and receipt denials out of the inpatient
                    ' parts.
                    str += "  AND ECLAIMDENIAL.MODULE                    = 'IPC' "
                    ' NVL sends a claim with a null top-up flag to this 'N' part, not to the
                    ' top-up part below. Each claim flagged N or Y is therefore counted once.
                    str += " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "
                    ' MH_CODE is matched against the quoted clinic list. Each part tests the
                    ' clinic on its own master table, for claims and credit bills alike.
                    If clinic <> "" Then
                        str += " AND DisBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    ' Docode is matched by equality, so only one doctor code can be chosen.
                    ' Clinics and customers, by contrast, take lists.
                    If Docode <> "" Then
                        str += "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    ' Non top-up denials match the customer list on the bill's own cu_CODE.
                    If customer <> "" Then
                        str += " AND DisBILLMAST.cu_CODE  in(" + customer + ") "
                    End If
                    ' "REM" filters on the remittance submission date, and any other SelCriter
                    ' filters on the bill date. Both bounds cover whole days, from 00:00:00 on
                    ' fdte through 23:59:59 on tdte inclusive.
                    If SelCriter = "REM" Then
                        ' The To_Date mask must match the "dd/MM/yyyy" Format string. Changing
                        ' one without the other shifts or rejects the dates.
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        ' The To_Date masks use hh24, so 23:59:59 is read as the last second of
                        ' the day and not as a twelve-hour value.
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        ' Outside "REM", the same DMD_DATE both filters and groups the row, so the
                        ' month a row is shown under lies inside the chosen range.
                        str += "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    ' Each denial row passes at most one of the two flag tests. NVL maps null to
                    ' 'N', so only a stored flag other than 'N' or 'Y' keeps a row out of both
                    ' parts.
                    str += " UNION ALL "
                    ' Second IP part: denials of top-up inpatient claims, selected with the same
                    ' columns in the same order as the first part.
                    str += "SELECT  "
                    str += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    str += "    DisBILLMAST.DMD_DATE remdate "
                    str += "    ,DisBILLMAST.DMC_SLNO Slno "
                    str += "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    str += ",eclaimdenial.inssubno "
                    ' As in the first part, total adds co-pay and net. A top-up denial with copay
                    ' 0 and net 120 therefore adds 120 to both RejectedAmt and total.
                    str += ",(nvl(eclaimdenial.copay,0)+NVL (ECLAIMDENIAL.NETAMOUNT, 0))total "
                    str += "  FROM  "
                    str += "    DisBILLMAST, "
                    str += "    eclaimremitance, "
                    str += "    eclaimdenial, "
                    str += "    IPADMISS "
                    str += " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                    str += "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    str += "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                    str += "  AND ECLAIMDENIAL.MODULE                    = 'IPC' "
                    ' Top-up claims are filtered by DMC_COPAYDED_CUCODE instead of cu_CODE.
                    ' The customer list therefore matches them on the co-pay deducted
                    ' customer.
                    str += " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "
                    If clinic <> "" Then
                        str += " AND DisBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND DisBILLMAST.DMC_COPAYDED_CUCODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    ' Fully paid claims add nothing to RejectedAmt but put their net amount
                    ' into total, so they lower the month's percentage.
                    str += " UNION ALL "
                    ' Third IP part: fully paid non top-up claims from ECLAIMFULLYPAID. The
                    ' literal 0 fills the RejectedAmt position. The alias renames nothing, because
                    ' names come from the first SELECT.
                    str += "SELECT  "
                    str += "    0 RejectedAmt, "
                    str += "    DisBILLMAST.DMD_DATE remdate "
                    str += "    ,DisBILLMAST.DMC_SLNO Slno "
                    ' BILLNO comes from the fully paid row and links through the same composed
                    ' key. A bill denied on one submission and fully paid on another therefore
                    ' appears in both kinds of part.
                    str += "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    str += ",ECLAIMFULLYPAID.inssubno "
                    ' Here total is the net amount alone, with no co-pay added. For example, one
                    ' denial with copay 50 and net 200 plus one fully paid claim of 750 in the
                    ' same month give RejectedAmt 200, total 1000 and a percentage of 20.
                    str += ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    str += "  FROM  "
                    str += "    DisBILLMAST, "
                    str += "    eclaimremitance, "
                    str += "    ECLAIMFULLYPAID, "
                    str += "    IPADMISS "
                    str += " WHERE ECLAIMFULLYPAID.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                    ' Fully paid rows also need a remittance row through rem_no. Under "REM" they
                    ' are filtered on that remittance's submission date.
                    str += "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                    str += "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                    str += "  AND ECLAIMFULLYPAID.MODULE                    = 'IPC' "
                    ' Non top-up fully paid claims match the customer list on cu_CODE. The top-up
                    ' part below uses DMC_COPAYDED_CUCODE instead.
                    str += " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='N' "
                    If clinic <> "" Then
                        str += " AND DisBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND DisBILLMAST.cu_CODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If

                    str += " UNION ALL "
                    ' Fourth IP part: fully paid top-up inpatient claims. It closes the IP block
                    ' without a trailing UNION ALL, so the next block decides whether one is
                    ' needed.
                    str += "SELECT  "
                    str += "    0 RejectedAmt, "
                    str += "    DisBILLMAST.DMD_DATE remdate "
                    str += "    ,DisBILLMAST.DMC_SLNO Slno "
                    str += "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    str += ",ECLAIMFULLYPAID.inssubno "
                    str += ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    str += "  FROM  "
                    str += "    DisBILLMAST, "
                    str += "    eclaimremitance, "
                    str += "    ECLAIMFULLYPAID, "
                    str += "    IPADMISS "
                    str += " WHERE ECLAIMFULLYPAID.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                    str += "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                    str += "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                    str += "  AND ECLAIMFULLYPAID.MODULE                    = 'IPC' "
                    str += " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='Y' "
                    If clinic <> "" Then
                        str += " AND DisBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND DisBILLMAST.DMC_COPAYDED_CUCODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If

                End If
                ' OP parts are added for "OP" and "All". The value "IP" skips this block and the
                ' All-only block below, so an IP report holds only the four inpatient parts.
                If modules = "OP" Or modules = "All" Then
                    ' UNION ALL is written only when the IP block above has already produced
                    ' parts. For "OP" alone, this block starts the inner query.
                    If modules = "All" Then
                        str += " UNION ALL "
                    End If
                    ' First OP part: non top-up outpatient denials. When modules is "OP" it opens
                    ' the union, so its aliases become the column names.
                    str += "  SELECT  "
                    str += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    ' Outpatient rows are dated by OPD_DATE, which groups them and, outside "REM",
                    ' also filters them.
                    str += "    OPBILLMAST.OPD_DATE remdate "
                    str += "    ,OPBILLMAST.OPC_SLNO Slno "
                    str += "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    str += ",eclaimdenial.inssubno "
                    str += ",(nvl(eclaimdenial.copay,0)+NVL (ECLAIMDENIAL.NETAMOUNT, 0))total "
                    str += "  FROM  "
                    str += "    OPBILLMAST, "
                    str += "    eclaimremitance, "
                    str += "    eclaimdenial "
                    ' Outpatient parts have no admission join, so every OP bill whose composed
                    ' key matches a claim row is counted.
                    str += " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                    str += "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    ' MODULE 'OPC' selects outpatient claims from the shared denial table.
                    str += "  AND ECLAIMDENIAL.MODULE                    = 'OPC' "
                    str += " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "
                    If clinic <> "" Then
                        str += " AND OPBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND OPBILLMAST.cu_CODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    ' The top-up denial part for OP mirrors the IP one and filters the
                    ' customer on OPC_COPAYDED_CUCODE.
                    str += " UNION ALL "
                    ' Second OP part: top-up outpatient denials, with the same column order as the
                    ' first.
                    str += "  SELECT  "
                    str += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    str += "    OPBILLMAST.OPD_DATE remdate "
                    str += "    ,OPBILLMAST.OPC_SLNO Slno "
                    str += "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    str += ",eclaimdenial.inssubno "
                    str += ",(nvl(eclaimdenial.copay,0)+NVL (ECLAIMDENIAL.NETAMOUNT, 0))total "
                    str += "  FROM  "
                    str += "    OPBILLMAST, "
                    str += "    eclaimremitance, "
                    str += "    eclaimdenial "
                    str += " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                    str += "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    str += "  AND ECLAIMDENIAL.MODULE                    = 'OPC' "
                    str += " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "
                    If clinic <> "" Then
                        str += " AND OPBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND OPBILLMAST.OPC_COPAYDED_CUCODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    str += " UNION ALL "
                    ' Third OP part: fully paid non top-up outpatient claims. Like the IP version,
                    ' it adds only its net amount to total and nothing to RejectedAmt.
                    str += "  SELECT  "
                    str += "    0 RejectedAmt, "
                    str += "    OPBILLMAST.OPD_DATE remdate "
                    str += "    ,OPBILLMAST.OPC_SLNO Slno "
                    str += "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    str += ",ECLAIMFULLYPAID.inssubno "
                    str += ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    str += "  FROM  "
                    str += "    OPBILLMAST, "
                    str += "    eclaimremitance, "
                    str += "    ECLAIMFULLYPAID "
                    str += " WHERE ECLAIMFULLYPAID.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                    str += "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                    str += "  AND ECLAIMFULLYPAID.MODULE                    = 'OPC' "
                    str += " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='N' "
                    If clinic <> "" Then
                        str += " AND OPBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND OPBILLMAST.cu_CODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If

                    str += " UNION ALL "
                    ' Fourth OP part: fully paid top-up outpatient claims, with the customer
                    ' matched on OPC_COPAYDED_CUCODE. It ends the OP block without a trailing
                    ' UNION ALL.
                    str += "  SELECT  "
                    str += "    0 RejectedAmt, "
                    str += "    OPBILLMAST.OPD_DATE remdate "
                    str += "    ,OPBILLMAST.OPC_SLNO Slno "
                    str += "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    str += ",ECLAIMFULLYPAID.inssubno "
                    str += ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    str += "  FROM  "
                    str += "    OPBILLMAST, "
                    str += "    eclaimremitance, "
                    str += "    ECLAIMFULLYPAID "
                    str += " WHERE ECLAIMFULLYPAID.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                    str += "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                    str += "  AND ECLAIMFULLYPAID.MODULE                    = 'OPC' "
                    str += " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='Y' "
                    If clinic <> "" Then
                        str += " AND OPBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND OPBILLMAST.OPC_COPAYDED_CUCODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If

                End If
                ' Pharmacy, general billing and receipt claims appear only under "All". This
                ' block always opens with UNION ALL because the IP and OP blocks have already
                ' run.
                If modules = "All" Then
                    str += "  UNION ALL "
                    ' First pharmacy part: non top-up denials for PBILLMAST bills. Pharmacy rows
                    ' use BMD_DATE as their date and build the composed key from BMC_SLNO and
                    ' BM_NO.
                    str += "  SELECT  "
                    str += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    str += "    PBILLMAST.BMD_DATE remdate "
                    str += "    ,PBILLMAST.BMC_SLNO Slno "
                    str += "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    str += ",eclaimdenial.inssubno "
                    str += ",(nvl(eclaimdenial.copay,0)+NVL (ECLAIMDENIAL.NETAMOUNT, 0))total "
                    str += "  FROM  "
                    str += "    PBILLMAST, "
                    str += "    eclaimremitance, "
                    str += "    eclaimdenial "
                    ' PBILLMAST and BILLMAST share column names. Only the table prefix keeps
                    ' the pharmacy parts and the general billing parts apart.
                    str += "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
                    str += "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    ' MODULE 'PBL' picks pharmacy claims from the shared denial table.
                    str += "  AND ECLAIMDENIAL.MODULE                    = 'PBL' "
                    str += " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "
                    If clinic <> "" Then
                        str += " AND PBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND PBILLMAST.cu_CODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If

                    str += "  UNION ALL "
                    ' Second pharmacy part: top-up denials, with the customer matched on
                    ' BMC_COPAYDED_CUCODE.
                    str += "  SELECT  "
                    str += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    str += "    PBILLMAST.BMD_DATE remdate "
                    str += "    ,PBILLMAST.BMC_SLNO Slno "
                    str += "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    str += ",eclaimdenial.inssubno "
                    str += ",(nvl(eclaimdenial.copay,0)+NVL (ECLAIMDENIAL.NETAMOUNT, 0))total "
                    str += "  FROM  "
                    str += "    PBILLMAST, "
                    str += "    eclaimremitance, "
                    str += "    eclaimdenial "
                    str += "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
                    str += "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    str += "  AND ECLAIMDENIAL.MODULE                    = 'PBL' "
                    str += " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "
                    If clinic <> "" Then
                        str += " AND PBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND PBILLMAST.BMC_COPAYDED_CUCODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If

                    str += "  UNION ALL "
                    ' Third pharmacy part: fully paid non top-up claims, adding their net amount
                    ' to total only.
                    str += "  SELECT  "
                    str += "    0 RejectedAmt, "
                    str += "    PBILLMAST.BMD_DATE remdate "
                    str += "    ,PBILLMAST.BMC_SLNO Slno "
                    str += "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    str += ",ECLAIMFULLYPAID.inssubno "
                    str += ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    str += "  FROM  "
                    str += "    PBILLMAST, "
                    str += "    eclaimremitance, "
                    str += "    ECLAIMFULLYPAID "
                    str += "  WHERE ECLAIMFULLYPAID.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
                    str += "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                    str += "  AND ECLAIMFULLYPAID.MODULE                    = 'PBL' "
                    str += " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='N' "
                    If clinic <> "" Then
                        str += " AND PBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND PBILLMAST.cu_CODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If

                    str += "  UNION ALL "
                    ' Fourth pharmacy part: fully paid top-up claims, again matched to customers
                    ' on BMC_COPAYDED_CUCODE.
                    str += "  SELECT  "
                    str += "    0 RejectedAmt, "
                    str += "    PBILLMAST.BMD_DATE remdate "
                    str += "    ,PBILLMAST.BMC_SLNO Slno "
                    str += "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    str += ",ECLAIMFULLYPAID.inssubno "
                    str += ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    str += "  FROM  "
                    str += "    PBILLMAST, "
                    str += "    eclaimremitance, "
                    str += "    ECLAIMFULLYPAID "
                    str += "  WHERE ECLAIMFULLYPAID.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
                    str += "  AND ECLAIMFULLYPAID.rem_no                    = eclaimremitance.rem_no "
                    str += "  AND ECLAIMFULLYPAID.MODULE                    = 'PBL' "
                    str += " AND nvl(ECLAIMFULLYPAID.ECC_TOPUPCLAIM,'N') ='Y' "
                    If clinic <> "" Then
                        str += " AND PBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND PBILLMAST.BMC_COPAYDED_CUCODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If

                    str += "  UNION ALL "
                    ' General billing denial part. Every BIL denial in range falls here whatever
                    ' its top-up flag, because this part has no flag test.
                    str += "  SELECT  "
                    str += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    str += "    BILLMAST.BMD_DATE remdate "
                    str += "    ,BILLMAST.BMC_SLNO Slno "
                    str += "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    str += ",eclaimdenial.inssubno "
                    str += ",(nvl(eclaimdenial.copay,0)+NVL (ECLAIMDENIAL.NETAMOUNT, 0))total "
                    str += "  FROM  "
                    str += "    BILLMAST, "
                    str += "    eclaimremitance, "
                    str += "    eclaimdenial "
                    str += "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (BILLMAST.BMC_SLNO, 1, 4) || BILLMAST.BM_NO"
                    str += "  AND eclaimdenial.rem_no                = eclaimremitance.rem_no "
                    ' BIL claims have no top-up split, so this module has one denial part and
                    ' one fully paid part, with no ECC_TOPUPCLAIM test.
                    str += "  AND ECLAIMDENIAL.MODULE                = 'BIL' "
                    If clinic <> "" Then
                        str += " AND BILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND BILLMAST.DO_CODE                        = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND BILLMAST.cu_CODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND BILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND BILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If

                    str += "  UNION ALL "
                    ' General billing fully paid part. It likewise takes every BIL fully paid row
                    ' regardless of its top-up flag.
                    str += "  SELECT  "
                    str += "    0 RejectedAmt, "
                    str += "    BILLMAST.BMD_DATE remdate "
                    str += "    ,BILLMAST.BMC_SLNO Slno "
                    str += "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    str += ",ECLAIMFULLYPAID.inssubno "
                    str += ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    str += "  FROM  "
                    str += "    BILLMAST, "
                    str += "    eclaimremitance, "
                    str += "    ECLAIMFULLYPAID "
                    str += "  WHERE ECLAIMFULLYPAID.BILLNO= SUBSTR (BILLMAST.BMC_SLNO, 1, 4) || BILLMAST.BM_NO"
                    str += "  AND ECLAIMFULLYPAID.rem_no                = eclaimremitance.rem_no "
                    str += "  AND ECLAIMFULLYPAID.MODULE                = 'BIL' "
                    If clinic <> "" Then
                        str += " AND BILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND BILLMAST.DO_CODE                        = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND BILLMAST.cu_CODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND BILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND BILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If

                    str += "  UNION ALL "
                    ' Receipt denial part from ReceiptMAST, dated by RPD_DATE and keyed by
                    ' RPC_SLNO and RP_NO.
                    str += "  SELECT  "
                    str += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    str += "    ReceiptMAST.RPD_DATE remdate "
                    str += "    ,ReceiptMAST.RPC_SLNO Slno "
                    str += "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    str += ",eclaimdenial.inssubno "
                    str += ",(nvl(eclaimdenial.copay,0)+NVL (ECLAIMDENIAL.NETAMOUNT, 0))total "
                    str += "  FROM  "
                    str += "    ReceiptMAST, "
                    str += "    eclaimremitance, "
                    str += "    eclaimdenial "
                    ' The receipt key follows the same pattern: the first four characters of
                    ' RPC_SLNO followed by RP_NO.
                    str += "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) || ReceiptMAST.RP_NO"
                    str += "  AND eclaimdenial.rem_no                = eclaimremitance.rem_no "
                    ' Receipt claims are matched by MODULE 'OPR' and, like BIL, have no top-up
                    ' split.
                    str += "  AND ECLAIMDENIAL.MODULE                = 'OPR' "
                    If clinic <> "" Then
                        str += " AND ReceiptMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND ReceiptMAST.DO_CODE                = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND ReceiptMAST.cu_CODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND ReceiptMAST.RPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ReceiptMAST.RPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If

                    str += "  UNION ALL "
                    ' Receipt fully paid part. It is the last SELECT of the claim branch, so the
                    ' derived table is closed right after it.
                    str += "  SELECT  "
                    str += "    0 RejectedAmt, "
                    str += "    ReceiptMAST.RPD_DATE remdate "
                    str += "    ,ReceiptMAST.RPC_SLNO Slno "
                    str += "    ,ECLAIMFULLYPAID.BILLNO BILLNO "
                    str += ",ECLAIMFULLYPAID.inssubno "
                    str += ",nvl(ECLAIMFULLYPAID.NETAMOUNT,0)total "
                    str += "  FROM  "
                    str += "    ReceiptMAST, "
                    str += "    eclaimremitance, "
                    str += "    ECLAIMFULLYPAID "
                    str += "  WHERE ECLAIMFULLYPAID.BILLNO= SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) || ReceiptMAST.RP_NO"
                    str += "  AND ECLAIMFULLYPAID.rem_no                = eclaimremitance.rem_no "
                    str += "  AND ECLAIMFULLYPAID.MODULE                = 'OPR' "
                    If clinic <> "" Then
                        str += " AND ReceiptMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND ReceiptMAST.DO_CODE                = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND ReceiptMAST.cu_CODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND ReceiptMAST.RPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ReceiptMAST.RPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                End If


                ' This closes the derived table, so the optional WHERE below filters the union
                ' as a whole and not any single part.
                str += "  ) "
                ' Under "Initial" only rows with inssubno 2 survive. The filter sits outside
                ' the inner UNION, so it applies to every module and every part at once.
                If Type = "Initial" Then
                    str += "  WHERE inssubno=2 "
                End If

                ' This closes rnkdata. The outer query reads only remdate, RejectedAmt and
                ' total from it.
                str += "  ) "
                ' to_char with 'MONTH' yields the blank-padded month name with no year. When
                ' the range spans more than twelve months, the same month from different years
                ' falls into one group.
                str += "select to_char(remdate,'MONTH')remdate ,SUM(RejectedAmt) RejectedAmt, "
                ' For example, a month with 250 rejected against 1000 total gives 25, and 1
                ' against 3 gives 33.33 because trunc cuts rather than rounds. If a month's
                ' total sums to zero, Oracle raises a divide-by-zero error, the Catch runs,
                ' and the whole report comes back as Nothing.
                str += "sum(total)total,  trunc(((SUM(RejectedAmt)/sum(total))*100),2) as percentage "
                ' The month sums are taken from rnkdata after the optional inssubno filter, so
                ' "Initial" changes both the rejected sum and the base.
                str += "FROM rnkdata "
                ' Rows are grouped only by month name, and to_char computes that name in the
                ' session's date language. The result therefore holds at most twelve rows, and a
                ' month with no rows in range is absent.
                str += " GROUP BY to_char(remdate,'MONTH')"
                ' Ordering turns the month name back into a date, so months sort January to
                ' December instead of alphabetically.
                str += " ORDER BY to_date(remdate,'MONTH')"
            ElseIf amounttype = "Credit Amount" Then
                ' This is the same layout as the claim branch with two changes: denial rows
                ' carry a total of 0, and credit bill rows replace the fully paid parts as the
                ' source of the base.
                str = "WITH rnkdata AS  ( "
                str += " SELECT remdate, "
                str += "  RejectedAmt, "
                str += "inssubno,"
                str += "BILLNO, "
                str += "total, "
                str += "rank() over (partition BY (BILLNO) order by inssubno DESC ) rnk "
                str += "FROM "
                str += "  ( "
                ' Under "IP" or "All" this block adds two denial parts and two discharge credit
                ' parts. Its first SELECT opens the union and names its columns.
                If modules = "IP" Or modules = "All" Then
                    ' Non top-up IP denials, filtered exactly as in the claim branch but
                    ' contributing nothing to total.
                    str += "SELECT  "
                    str += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    str += "    DisBILLMAST.DMD_DATE remdate "
                    str += "    ,DisBILLMAST.DMC_SLNO Slno "
                    str += "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    str += ",eclaimdenial.inssubno "
                    ' In the credit branch, denial rows add only to RejectedAmt. The base
                    ' comes entirely from the credit bill rows, so the percentage is rejected
                    ' over credited.
                    str += ",0 total "
                    str += "  FROM  "
                    str += "    DisBILLMAST, "
                    str += "    eclaimremitance, "
                    str += "    eclaimdenial, "
                    str += "    IPADMISS "
                    str += " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                    str += "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    str += "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                    str += "  AND ECLAIMDENIAL.MODULE                    = 'IPC' "
                    str += " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "
                    If clinic <> "" Then
                        str += " AND DisBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND DisBILLMAST.cu_CODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    str += " UNION ALL "
                    ' Top-up IP denials, again with a total of 0 and the customer matched on
                    ' DMC_COPAYDED_CUCODE.
                    str += "SELECT  "
                    str += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    str += "    DisBILLMAST.DMD_DATE remdate "
                    str += "    ,DisBILLMAST.DMC_SLNO Slno "
                    str += "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    str += ",eclaimdenial.inssubno "
                    str += ",0 total "
                    str += "  FROM  "
                    str += "    DisBILLMAST, "
                    str += "    eclaimremitance, "
                    str += "    eclaimdenial, "
                    str += "    IPADMISS "
                    str += " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                    str += "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    str += "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                    str += "  AND ECLAIMDENIAL.MODULE                    = 'IPC' "
                    str += " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "
                    If clinic <> "" Then
                        str += " AND DisBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND DisBILLMAST.DMC_COPAYDED_CUCODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If


                    str += "UNION ALL "
                    ' First discharge credit part: one row per credit bill. The literal 0 keeps
                    ' credit bills out of RejectedAmt, so they only raise the base.
                    str += "SELECT 0 RejectedAmt, "
                    str += "  DisBILLMAST.DMD_DATE remdate , "
                    str += "  DisBILLMAST.DMC_SLNO Slno , "
                    ' BILLNO here is DM_NO alone, not the composed key carried by the denial
                    ' parts. For the rank, these rows therefore sit in partitions of their own.
                    str += "  DisBILLMAST.DM_NO BILLNO , "
                    ' The inssubno is a constant 2 so that these rows survive the "Initial"
                    ' filter.
                    str += "  2 inssubno , "
                    ' NVL turns a missing credit into 0, so such a bill still produces a row but
                    ' adds nothing to total.
                    str += "  NVL(DisBILLMAST.DMN_CREDIT,0) total "
                    ' Only DisBILLMAST is read, with no IPADMISS join. A discharge credit bill
                    ' therefore counts here even when the inpatient denial parts would drop it for
                    ' lack of an admission row.
                    str += "FROM DisBILLMAST "
                    ' Every discharge bill with DMC_CACR 'R' adds its credit amount to total.
                    ' These rows have no remittance, so they are filtered on the bill date
                    ' even when SelCriter is "REM".
                    str += "WHERE DisBILLMAST.DMC_CACR           ='R' "
                    If clinic <> "" Then
                        str += " AND DisBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        ' This part matches the customer list on cu_CODE. The split part below
                        ' matches it on DMC_COPAYDED_CUCODE.
                        str += " AND DisBILLMAST.cu_CODE  in(" + customer + ") "
                    End If
                    ' Under "REM", the denial rows and the credit rows of one month are selected
                    ' by different dates: denials by submission date and credits by bill date.
                    str += "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    str += "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

                    str += "UNION ALL "
                    ' Second discharge credit part: one more row for the same bill, carrying its
                    ' co-pay deducted credit.
                    str += "SELECT 0 RejectedAmt, "
                    str += "  DisBILLMAST.DMD_DATE remdate , "
                    str += "  DisBILLMAST.DMC_SLNO Slno , "
                    str += "  DisBILLMAST.DM_NO BILLNO , "
                    str += "  2 inssubno , "
                    ' For example, a split bill with DMN_CREDIT 800 and DMN_COPAYDED_CREDIT 200
                    ' adds 1000 to total when no customer list is given. With a list naming only
                    ' its co-pay deducted customer, only the 200 row passes.
                    str += "  NVL(DisBILLMAST.DMN_COPAYDED_CREDIT,0)total "
                    str += "FROM DisBILLMAST "
                    str += "WHERE DisBILLMAST.DMC_CACR                   ='R' "
                    ' This part adds a second row for bills whose co-pay was split, carrying
                    ' the co-pay deducted credit.
                    str += "AND DisBILLMAST.DMC_COPAYDED_SPLIT='Y' "
                    If clinic <> "" Then
                        str += " AND DisBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND DisBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND DisBILLMAST.DMC_COPAYDED_CUCODE  in(" + customer + ") "
                    End If
                    str += "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    str += "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
                ' Under "OP" this block runs alone and its first SELECT opens the union. Under
                ' "All" the IP block has already run, and the UNION ALL below joins the two.
                If modules = "OP" Or modules = "All" Then
                    If modules = "All" Then
                        str += " UNION ALL "
                    End If
                    ' Non top-up OP denials with a total of 0. With modules "OP", its aliases name
                    ' the union's columns.
                    str += "  SELECT  "
                    str += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    str += "    OPBILLMAST.OPD_DATE remdate "
                    str += "    ,OPBILLMAST.OPC_SLNO Slno "
                    str += "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    str += ",eclaimdenial.inssubno "
                    str += ",0 total "
                    str += "  FROM  "
                    str += "    OPBILLMAST, "
                    str += "    eclaimremitance, "
                    str += "    eclaimdenial "
                    str += " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                    str += "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    str += "  AND ECLAIMDENIAL.MODULE                    = 'OPC' "
                    str += " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "
                    If clinic <> "" Then
                        str += " AND OPBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND OPBILLMAST.cu_CODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    str += " UNION ALL "
                    ' Top-up OP denials, matched to customers on OPC_COPAYDED_CUCODE.
                    str += "  SELECT  "
                    str += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    str += "    OPBILLMAST.OPD_DATE remdate "
                    str += "    ,OPBILLMAST.OPC_SLNO Slno "
                    str += "    ,ECLAIMDENIAL.BILLNO BILLNO "
                    str += ",eclaimdenial.inssubno "
                    str += ",0 total "
                    str += "  FROM  "
                    str += "    OPBILLMAST, "
                    str += "    eclaimremitance, "
                    str += "    eclaimdenial "
                    str += " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                    str += "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    str += "  AND ECLAIMDENIAL.MODULE                    = 'OPC' "
                    str += " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "
                    If clinic <> "" Then
                        str += " AND OPBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND OPBILLMAST.OPC_COPAYDED_CUCODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If

                    ' OP credit bills with OPC_CACR 'R' add OPN_CREDIT to the base and are
                    ' matched to the customer list on CU_CODE.
                    str += "UNION ALL "
                    str += "SELECT 0 RejectedAmt, "
                    str += "  OPBILLMAST.OPD_DATE remdate , "
                    str += "  OPBILLMAST.OPC_SLNO Slno , "
                    ' BILLNO is OP_NO alone, so these rows are ranked apart from the denial rows
                    ' that carry the composed key.
                    str += "  OPBILLMAST.OP_NO BILLNO , "
                    str += "  2 inssubno , "
                    ' OPN_CREDIT has no table prefix. It resolves against opbillmast, the only
                    ' table in this FROM.
                    str += "  NVL(OPN_CREDIT,0)total "
                    ' Oracle folds unquoted names to upper case, so opbillmast here names the same
                    ' table as OPBILLMAST elsewhere.
                    str += "FROM opbillmast "
                    str += "WHERE OPC_CACR           ='R' "
                    If clinic <> "" Then
                        str += " AND OPBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND OPBILLMAST.CU_CODE  in(" + customer + ") "
                    End If
                    str += "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    str += "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

                    ' Split OP bills also add their co-pay deducted credit, matched on
                    ' OPC_COPAYDED_CUCODE. A bill with OPC_COPAYDED_SPLIT 'Y' therefore
                    ' appears in both OP credit parts.
                    str += "UNION ALL "
                    str += "SELECT 0 RejectedAmt, "
                    str += "  OPBILLMAST.OPD_DATE remdate , "
                    str += "  OPBILLMAST.OPC_SLNO Slno , "
                    str += "  OPBILLMAST.OP_NO BILLNO , "
                    str += "  2 inssubno , "
                    ' NVL makes a split bill with no co-pay deducted credit add 0 through this
                    ' row.
                    str += "  NVL(OPN_COPAYDED_CREDIT,0)total "
                    str += "FROM opbillmast "
                    str += "WHERE OPC_CACR                   ='R' "
                    str += "AND OPBILLMAST.OPC_COPAYDED_SPLIT='Y' "
                    If clinic <> "" Then
                        str += " AND OPBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND OPBILLMAST.DO_CODE                    = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND OPBILLMAST.OPC_COPAYDED_CUCODE  in(" + customer + ") "
                    End If
                    str += "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    str += "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

                End If
                ' The pharmacy, general billing and receipt parts of the credit branch are added
                ' only under "All", and always after a UNION ALL.
                If modules = "All" Then
                    str += "  UNION ALL "
                    ' Non top-up pharmacy denials, contributing only to RejectedAmt in this
                    ' branch.
                    str += "  SELECT  "
                    str += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    str += "    PBILLMAST.BMD_DATE remdate, "
                    str += "    PBILLMAST.BMC_SLNO Slno, "
                    str += "    ECLAIMDENIAL.BILLNO BILLNO, "
                    str += "eclaimdenial.inssubno, "
                    str += "0 total "
                    str += "  FROM  "
                    str += "    PBILLMAST, "
                    str += "    eclaimremitance, "
                    str += "    eclaimdenial "
                    str += "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
                    str += "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    str += "  AND ECLAIMDENIAL.MODULE                    = 'PBL' "
                    str += " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "
                    If clinic <> "" Then
                        str += " AND PBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND PBILLMAST.cu_CODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If

                    str += "  UNION ALL "
                    ' Top-up pharmacy denials, matched on BMC_COPAYDED_CUCODE.
                    str += "  SELECT  "
                    str += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    str += "    PBILLMAST.BMD_DATE remdate, "
                    str += "    PBILLMAST.BMC_SLNO Slno, "
                    str += "    ECLAIMDENIAL.BILLNO BILLNO, "
                    str += "eclaimdenial.inssubno, "
                    str += "0 total "
                    str += "  FROM  "
                    str += "    PBILLMAST, "
                    str += "    eclaimremitance, "
                    str += "    eclaimdenial "
                    str += "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
                    str += "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                    str += "  AND ECLAIMDENIAL.MODULE                    = 'PBL' "
                    str += " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "
                    If clinic <> "" Then
                        str += " AND PBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND PBILLMAST.BMC_COPAYDED_CUCODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If

                    ' Pharmacy credit bills follow the OP pattern: BMN_CREDIT by CU_CODE, plus
                    ' BMN_COPAYDED_CREDIT by BMC_COPAYDED_CUCODE for split bills.
                    str += "UNION ALL "
                    ' Pharmacy credit bill part: PBILLMAST rows with BMC_CACR 'R' add BMN_CREDIT,
                    ' under BILLNO BM_NO and a fixed inssubno of 2.
                    str += "SELECT 0 RejectedAmt, "
                    str += "    PBILLMAST.BMD_DATE remdate, "
                    str += "    PBILLMAST.BMC_SLNO Slno, "
                    str += "  PBILLMAST.BM_NO BILLNO , "
                    str += "  2 inssubno , "
                    str += "  NVL(BMN_CREDIT,0)total "
                    str += "FROM PBILLMAST "
                    ' BMC_CACR has no prefix and resolves against PBILLMAST, the only table in
                    ' this FROM. The BILLMAST part below uses the same unprefixed names against
                    ' its own table.
                    str += "WHERE BMC_CACR           ='R' "
                    If clinic <> "" Then
                        str += " AND PBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND PBILLMAST.CU_CODE  in(" + customer + ") "
                    End If
                    str += "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    str += "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

                    str += "UNION ALL "
                    ' Second pharmacy credit part, for bills with BMC_COPAYDED_SPLIT 'Y'. Such a
                    ' bill contributes two rows, one for each credit column.
                    str += "SELECT 0 RejectedAmt, "
                    str += "    PBILLMAST.BMD_DATE remdate, "
                    str += "    PBILLMAST.BMC_SLNO Slno, "
                    str += "  PBILLMAST.BM_NO BILLNO , "
                    str += "  2 inssubno , "
                    str += "  NVL(BMN_COPAYDED_CREDIT,0)total "
                    str += "FROM PBILLMAST "
                    str += "WHERE BMC_CACR           ='R' "
                    str += " AND BMC_COPAYDED_SPLIT='Y' "
                    If clinic <> "" Then
                        str += " AND PBILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND PBILLMAST.DO_CODE                      = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND PBILLMAST.BMC_COPAYDED_CUCODE  in(" + customer + ") "
                    End If
                    str += "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    str += "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

                    str += "  UNION ALL "
                    ' General billing denials, with no top-up test and a total of 0.
                    str += "  SELECT  "
                    str += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    str += "    BILLMAST.BMD_DATE remdate, "
                    str += "    BILLMAST.BMC_SLNO Slno, "
                    str += "    ECLAIMDENIAL.BILLNO BILLNO, "
                    str += "eclaimdenial.inssubno, "
                    str += "0 total "
                    str += "  FROM  "
                    str += "    BILLMAST, "
                    str += "    eclaimremitance, "
                    str += "    eclaimdenial "
                    str += "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (BILLMAST.BMC_SLNO, 1, 4) || BILLMAST.BM_NO"
                    str += "  AND eclaimdenial.rem_no                = eclaimremitance.rem_no "
                    str += "  AND ECLAIMDENIAL.MODULE                = 'BIL' "
                    If clinic <> "" Then
                        str += " AND BILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND BILLMAST.DO_CODE                        = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND BILLMAST.cu_CODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND BILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND BILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If

                    ' General billing credit has a single part because this module has no
                    ' co-pay split.
                    str += "UNION ALL "
                    ' General billing credit bills, matched to customers on cu_CODE only.
                    str += "SELECT 0 RejectedAmt, "
                    str += "  BILLMAST.BMD_DATE remdate , "
                    str += "  BILLMAST.BMC_SLNO Slno , "
                    str += "  BILLMAST.BM_NO BILLNO , "
                    str += "  2 inssubno , "
                    str += "  NVL(BMN_CREDIT,0)total "
                    str += "FROM BILLMAST "
                    str += "WHERE BMC_CACR           ='R' "
                    If clinic <> "" Then
                        str += " AND BILLMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND BILLMAST.DO_CODE                        = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND BILLMAST.cu_CODE  in(" + customer + ") "
                    End If
                    str += "  AND BILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    str += "  AND BILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

                    str += "  UNION ALL "
                    ' Receipt denials from ReceiptMAST, with a total of 0.
                    str += "  SELECT  "
                    str += "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                    str += "    ReceiptMAST.RPD_DATE remdate, "
                    str += "    ReceiptMAST.RPC_SLNO Slno, "
                    str += "    ECLAIMDENIAL.BILLNO BILLNO, "
                    str += "eclaimdenial.inssubno, "
                    str += "0 total "
                    str += "  FROM  "
                    str += "    ReceiptMAST, "
                    str += "    eclaimremitance, "
                    str += "    eclaimdenial "
                    str += "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) || ReceiptMAST.RP_NO"
                    str += "  AND eclaimdenial.rem_no                = eclaimremitance.rem_no "
                    str += "  AND ECLAIMDENIAL.MODULE                = 'OPR' "
                    If clinic <> "" Then
                        str += " AND ReceiptMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND ReceiptMAST.DO_CODE                = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND ReceiptMAST.cu_CODE  in(" + customer + ") "
                    End If
                    If SelCriter = "REM" Then
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        str += "  AND ReceiptMAST.RPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        str += "  AND ReceiptMAST.RPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If

                    ' Receipt credit rows add RPN_CREDIT for receipts with RPC_CACR 'R', again
                    ' filtered on the receipt date whatever SelCriter is.
                    str += "UNION ALL "
                    str += "SELECT 0 RejectedAmt, "
                    str += "  ReceiptMAST.RPD_DATE remdate , "
                    str += "  ReceiptMAST.RPC_SLNO Slno , "
                    ' BILLNO is RP_NO alone, so receipt credit rows form their own rank
                    ' partitions.
                    str += "  ReceiptMAST.RP_NO BILLNO , "
                    str += "  2 inssubno , "
                    str += "  NVL(RPN_CREDIT,0)total "
                    str += "FROM ReceiptMAST "
                    str += "WHERE RPC_CACR           ='R' "
                    If clinic <> "" Then
                        str += " AND ReceiptMAST.MH_CODE  in(" + clinic + ") "
                    End If
                    If Docode <> "" Then
                        str += "  AND ReceiptMAST.DO_CODE                = '" & Docode & "' "
                    End If
                    If customer <> "" Then
                        str += " AND ReceiptMAST.cu_CODE  in(" + customer + ") "
                    End If
                    str += "  AND ReceiptMAST.RPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    str += "  AND ReceiptMAST.RPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

                End If
                ' This closes the derived table that FROM opened. The rnkdata block closes after
                ' the optional filter below.
                str += "  ) "
                ' In this branch the credit bill rows carry a literal inssubno of 2. They
                ' always pass this filter and stay in the base, while the denial rows are
                ' narrowed to inssubno 2.
                If Type = "Initial" Then
                    str += "  WHERE inssubno=2 "
                End If

                ' From here on, the statement matches the outer query of the claim branch, apart
                ' from the percentage expression.
                str += "  ) "
                str += "select to_char(remdate,'MONTH')remdate ,SUM(RejectedAmt) RejectedAmt, "
                ' NULLIF turns a zero base into null, and dividing by null gives null. A month
                ' with denials but no credit bills therefore returns a null percentage instead of
                ' failing the query. For example, 300 rejected against 1200 credited gives 25,
                ' while 300 against 0 gives null.
                str += "sum(total)total,  trunc(((SUM(RejectedAmt)/NULLIF(sum(total),0))*100),2) as percentage "
                str += "FROM rnkdata "
                str += " GROUP BY to_char(remdate,'MONTH')"
                str += " ORDER BY to_date(remdate,'MONTH')"

            End If
            ' The command carries no parameters. Dates, codes and lists are already part of
            ' the text built above.
            Command.CommandText = str

            ' DataTable.Load reads every row before the Using block disposes the reader, so dt
            ' stays usable after the connection closes.
            Using reader As OleDbDataReader = Command.ExecuteReader
                ' Load builds dt's columns from the reader's schema. Oracle returns unquoted
                ' aliases in upper case, so the columns arrive as REMDATE, REJECTEDAMT, TOTAL and
                ' PERCENTAGE. DataTable lookups by name still find them in other casing when no
                ' two columns differ only by case.
                dt.Load(reader)
            End Using
            ' Close runs only on the success path. The Finally block disposes the command and
            ' the connection whatever happens.
            Connection.Close()
            ' REMDATE holds the blank-padded month name as text, so a caller that looks up a
            ' particular month should compare it trimmed.
            Return dt
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so this method expects to run
            ' within an ASP.NET request.
            Config.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The generated SQL is logged on its own so a failing query can be rerun exactly
            ' as it was built.
            Config.SaveTextToFile(str, Nothing, "", "")

            ' Nothing, not an empty DataTable, is the failure signal. A range with no matching
            ' rows returns an empty table instead.
            Return Nothing
        Finally
            ' Dispose runs after the return value is fixed, so callers receive dt or Nothing
            ' either way. dt already holds its rows and does not need the command or the
            ' connection.
            Command.Dispose()
            ' Disposing the connection closes it if it is still open. This covers the path where
            ' the Catch returned before Close ran.
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns "A, 'B', C" into "'A','B','C'" for an IN list. Each item is trimmed, one
    ''' surrounding pair of quotes is removed and its doubled quotes undone, and then the value
    ''' is requoted with its quotes doubled. Quoted and unquoted forms of a list therefore give
    ''' the same result: "'B''2'" and "B'2" both become 'B''2'.
    ''' </summary>
    Private Shared Function QuoteList(ByVal list As String) As String
        ' QuoteList is Shared and reads only its argument, so it keeps no state between the clinic
        ' and customer calls.
        Dim result As String = ""
        ' Every comma splits, including one inside quotes, so "'X,Y'" becomes two items. Empty
        ' items, as in "A,,B", become '' entries in the output.
        For Each item As String In list.Split(","c)
            ' Trim runs before the quote test, so " 'B' " with spaces outside the quotes counts as
            ' quoted. Spaces inside the quotes, as in "' B '", are kept in the value.
            Dim value As String = item.Trim()
            ' The length check keeps a lone quote from being stripped to nothing. It is
            ' escaped and kept as a one-character value instead.
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                ' For example, "'X'" becomes X, and "'O''K'" becomes O'K before it is requoted as
                ' 'O''K'.
                value = value.Substring(1, value.Length - 2).Replace("''", "'")
            End If
            ' A comma goes before every item except the first, so the result has no leading or
            ' trailing separator.
            If result <> "" Then
                result &= ","
            End If
            ' Quotes inside the value are doubled so the literal ends only at the closing
            ' quote added here.
            result &= "'" & value.Replace("'", "''") & "'"
        Next
        ' The result has one quoted value per comma-separated item, so "A" gives 'A' and "A,B"
        ' gives 'A','B'.
        Return result
    End Function

#End Region

End Class
