' Builds one Oracle-syntax report query (NVL, SUBSTR, To_Date, ||), runs it over an OleDb
' connection, and totals rejected claim amounts per denial code for a date range.
' GetRejctiondetail appends SQL text piece by piece. Each module branch selects denial rows joined
' to its bill table, drops activities found in the fully-paid table, and the branches are combined
' with UNION ALL inside a ranked WITH block, which a final SELECT filters, groups and sums.
' Optional filters are bound as positional "?" parameters. AddInListParameters adds the parameters
' for comma-separated lists at the moment its markers are placed, so the parameter order follows
' the text order. The result is a DataTable with denialcode and RejectedAmt columns, or Nothing
' after any exception has been logged.
#Region "   .: NameSpaces :."

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
#End Region

Partial Public Class InsuranceDAL

    ''' <summary>
    ''' Returns one row per upper-cased four-character denial code with the summed rejected amount.
    ''' fdte and tdte bound whole days, from 00:00:00 on fdte to 23:59:59 on tdte. modules "IP" adds
    ''' the inpatient branch and "OP" adds the outpatient branch. "All" adds both of those plus the
    ''' PBILLMAST, BILLMAST and ReceiptMAST branches. SelCriter "REM" filters on remittance
    ''' submission date instead of the bill date, and "BIL" adds a copay &gt;= 0 condition. Type is
    ''' either "Initial" or "Final". A non-empty customer splits the IP, OP and PBL branches into
    ''' non-top-up and top-up halves.
    ''' </summary>
    Public Function GetRejctiondetail(ByVal fdte As Date, ByVal tdte As Date, Optional ByVal Docode As String = "", Optional ByVal SelCriter As String = "", Optional ByVal Type As String = "", Optional ByVal modules As String = "", Optional ByVal clinic As String = "", Optional ByVal customer As String = "", Optional ByVal denial As String = "") As DataTable
        ' AppSettings supplies the connection string and the error log writer used in the Catch
        ' block.
        Dim objSettings As New AppSettings
        Dim objDatatable As DataTable
        ' The connection and command are created before Try so that Finally can dispose them
        ' whether the query succeeds or fails.
        Dim DbConn As New System.Data.OleDb.OleDbConnection
        Dim DbComm As New System.Data.OleDb.OleDbCommand
        objDatatable = New DataTable
        Dim objDT As DataTable
        ' strsql is declared outside Try because the Catch block logs the partly or fully built
        ' text.
        Dim strsql As String = ""
        Dim strcri As String = ""
        Try

            ' The connection is opened before any text is built, so a connection failure goes
            ' straight to the Catch block with an empty strsql.
            DbConn.ConnectionString = objSettings.GetConnectionString()
            DbConn.Open()
            With DbComm
                .Connection = DbConn
                ' rnkdata wraps the whole union of module branches so that the ranking and the
                ' inssubno filter apply to all branches alike.
                strsql = "WITH rnkdata AS " & _
                " ( "
                ' UPPER makes codes that differ only in case fall into the same group in the final
                ' GROUP BY.
                strsql += " SELECT upper(denialcode) denialcode, "
                strsql += "  RejectedAmt, "
                strsql += "inssubno,"
                strsql += "BILLNO, "
                ' Ranking is per bill and activity, newest inssubno first; ACTIVITYID in the ORDER
                ' BY is constant inside each partition. Example: one activity with inssubno 1, 2
                ' and 3 gets ranks 3, 2 and 1, so only the inssubno 3 row has rnk 1. Rows with
                ' equal inssubno share a rank.
                strsql += "  rank() over (partition BY BILLNO,ACTIVITYID order by ACTIVITYID,inssubno DESC ) rnk "
                strsql += "FROM "
                strsql += "  ( "
                ' Inpatient branch, used for "IP" and "All". Every branch must select the same six
                ' columns in the same order for UNION ALL to line up. The bill number is rebuilt
                ' as the first four characters of DMC_SLNO followed by DM_NO; for example,
                ' DMC_SLNO 'AB12X' with DM_NO '77' matches BILLNO 'AB1277'.
                If modules = "IP" Or modules = "All" Then
                    strsql += "SELECT " & _
                              " " & _
                              "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, " & _
                              "    SUBSTR (eclaimdenial.Denialcode, 1, 4) denialcode " & _
                              "    ,DisBILLMAST.DMC_SLNO Slno " & _
                              "    ,ECLAIMDENIAL.BILLNO BILLNO " & _
                              ",eclaimdenial.inssubno " & _
                              ",eclaimdenial.ACTIVITYID " & _
                              "  FROM " & _
                              " " & _
                              "    DisBILLMAST," & _
                              " " & _
                              "    eclaimremitance," & _
                              " " & _
                              "    eclaimdenial," & _
                              " " & _
                              "    IPADMISS" & _
                              " " & _
                    " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO " & _
                    "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no " & _
                    "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO " & _
                    "  AND ECLAIMDENIAL.MODULE                    = 'IPC' "
                    ' For "BIL", only denial rows with a non-negative copay enter this branch. The
                    ' fully-paid subquery has no such condition.
                    If SelCriter = "BIL" Then
                        strsql += "  AND eclaimdenial.copay          >=0 "
                    End If
                    ' When a customer list is given, this half takes only rows that are not top-up
                    ' claims, with NULL counted as 'N'. The top-up rows come from the second half
                    ' added further down.
                    If customer <> "" Then
                        strsql += " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "
                    End If
                    ' Removes any activity that has a fully-paid record on the same bill under
                    ' the same module and filters. The subquery joins its own copies of the
                    ' tables and is paired with the outer row by bill. If the subquery returns a
                    ' NULL ACTIVITYID, NOT IN is never true and that bill's rows drop out.
                    strsql += "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN " & _
                    "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID " & _
                    "FROM eclaimfullypaid, " & _
                    "  ECLAIMDENIAL, " & _
                    "  DisBILLMAST, " & _
                    "  eclaimremitance " & _
                    "WHERE eclaimfullypaid.MODULE = 'IPC' " & _
                    "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno " & _
                    "AND eclaimfullypaid.BILLNO   =SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) " & _
                    "  || DisBILLMAST.DM_NO "
                    ' The subquery needs its own remittance join so that the REM date filter below
                    ' can refer to ECLAIMREMITANCE inside it.
                    strsql += "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                    ' The top-up flag in the subquery matches the outer half, so non-top-up
                    ' denials are only excluded by non-top-up fully-paid records.
                    If customer <> "" Then
                        strsql += " AND nvl(eclaimfullypaid.ECC_TOPUPCLAIM,'N') ='N' "
                    End If
                    ' The subquery repeats the outer date, clinic, doctor and customer filters.
                    ' This limits the exclusion list to fully-paid records in the same window and
                    ' selection.
                    If SelCriter = "REM" Then
                        strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        strsql += "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strsql += "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    If clinic <> "" Then
                        ' AddInListParameters adds one parameter per list item right now, before
                        ' any later "?" is written. This keeps OleDb's positional binding in step
                        ' with the markers in the text.
                        strsql += " AND DisBILLMAST.MH_CODE  in(" + AddInListParameters(DbComm, clinic) + ") "
                    End If
                    If Docode <> "" Then
                        ' OleDb ignores the "?" name and binds by position, so this value must be
                        ' added immediately after its marker is appended.
                        strsql += "  AND DisBILLMAST.DO_CODE                    = ? "
                        .Parameters.AddWithValue("?", Docode)
                    End If
                    If customer <> "" Then
                        strsql += " AND DisBILLMAST.cu_CODE  in(" + AddInListParameters(DbComm, customer) + ") "
                    End If
                    ' Inside the subquery, "Initial" limits exclusions to fully-paid records with
                    ' inssubno 2. "Final" keeps only fully-paid records whose inssubno is higher
                    ' than that of the subquery's own joined denial row. Any other Type adds no
                    ' condition.
                    If Type = "Initial" Then
                        strsql += " AND eclaimfullypaid.INSSUBNO=2 "
                    ElseIf Type = "Final" Then
                        strsql += "  AND eclaimfullypaid.inssubno > eclaimdenial.inssubno "
                    End If
                    ' Closes the NOT IN subquery. The filters that follow apply to the outer
                    ' denial row of this branch, so the clinic, doctor and customer parameters are
                    ' added a second time.
                    strsql += ")"
                    ' Calling AddInListParameters again for the same list adds a second set of
                    ' parameters. This is required because the markers appear twice in the text,
                    ' once inside the subquery and once outside.
                    If clinic <> "" Then
                        strsql += " AND DisBILLMAST.MH_CODE  in(" + AddInListParameters(DbComm, clinic) + ") "
                    End If
                    If Docode <> "" Then
                        strsql += "  AND DisBILLMAST.DO_CODE                    = ? "
                        .Parameters.AddWithValue("?", Docode)
                    End If
                    If customer <> "" Then
                        strsql += " AND DisBILLMAST.cu_CODE  in(" + AddInListParameters(DbComm, customer) + ") "
                    End If
                    ' The outer date filter uses the same column choice as the subquery. With
                    ' "REM" both ends use the remittance submission date; otherwise both use
                    ' DMD_DATE.
                    If SelCriter = "REM" Then
                        strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        strsql += "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strsql += "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    ' Top-up half of the inpatient branch, joined with UNION ALL. It is identical
                    ' in shape but keeps only ECC_TOPUPCLAIM 'Y' rows and matches the customer on
                    ' DMC_COPAYDED_CUCODE instead of cu_CODE.
                    If customer <> "" Then
                        strsql += "  UNION ALL "
                        strsql += "SELECT " & _
                        " " & _
                        "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, " & _
                        "    SUBSTR (eclaimdenial.Denialcode, 1, 4) denialcode " & _
                        "    ,DisBILLMAST.DMC_SLNO Slno " & _
                        "    ,ECLAIMDENIAL.BILLNO BILLNO " & _
                        ",eclaimdenial.inssubno " & _
                        ",eclaimdenial.ACTIVITYID " & _
                        "  FROM " & _
                        " " & _
                        "    DisBILLMAST," & _
                        " " & _
                        "    eclaimremitance," & _
                        " " & _
                        "    eclaimdenial," & _
                        " " & _
                        "    IPADMISS" & _
                        " " & _
                        " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO " & _
                        "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no " & _
                        "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO " & _
                        "  AND ECLAIMDENIAL.MODULE                    = 'IPC' "
                        If SelCriter = "BIL" Then
                            strsql += "  AND eclaimdenial.copay          >=0 "
                        End If
                        ' No customer check wraps this line because the whole half is already
                        ' inside the customer test.
                        strsql += " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "
                        strsql += "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN " & _
                        "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID " & _
                        "FROM eclaimfullypaid, " & _
                        "  ECLAIMDENIAL, " & _
                        "  DisBILLMAST, " & _
                        "  eclaimremitance " & _
                        "WHERE eclaimfullypaid.MODULE = 'IPC' " & _
                        "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno " & _
                        "AND eclaimfullypaid.BILLNO   =SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) " & _
                        "  || DisBILLMAST.DM_NO "
                        strsql += "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                        ' The subquery of the top-up half also takes only top-up fully-paid
                        ' records, mirroring the outer flag.
                        strsql += " AND nvl(eclaimfullypaid.ECC_TOPUPCLAIM,'N') ='Y' "
                        If SelCriter = "REM" Then
                            strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            strsql += "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            strsql += "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        If clinic <> "" Then
                            strsql += " AND DisBILLMAST.MH_CODE  in(" + AddInListParameters(DbComm, clinic) + ") "
                        End If
                        If Docode <> "" Then
                            strsql += "  AND DisBILLMAST.DO_CODE                    = ? "
                            .Parameters.AddWithValue("?", Docode)
                        End If
                        If customer <> "" Then
                            ' Top-up rows match the customer list against the copay-deducted
                            ' customer code, so a customer can collect top-up denials from bills
                            ' registered under another cu_CODE.
                            strsql += " AND DisBILLMAST.DMC_COPAYDED_CUCODE  in(" + AddInListParameters(DbComm, customer) + ") "
                        End If
                        If Type = "Initial" Then
                            strsql += " AND eclaimfullypaid.INSSUBNO=2 "
                        ElseIf Type = "Final" Then
                            strsql += "  AND eclaimfullypaid.inssubno > eclaimdenial.inssubno "
                        End If
                        ' Closes the top-up subquery. The outer filters below repeat the
                        ' subquery's filters and add another copy of each list parameter set.
                        strsql += ")"
                        If clinic <> "" Then
                            strsql += " AND DisBILLMAST.MH_CODE  in(" + AddInListParameters(DbComm, clinic) + ") "
                        End If
                        If Docode <> "" Then
                            strsql += "  AND DisBILLMAST.DO_CODE                    = ? "
                            .Parameters.AddWithValue("?", Docode)
                        End If
                        If customer <> "" Then
                            strsql += " AND DisBILLMAST.DMC_COPAYDED_CUCODE  in(" + AddInListParameters(DbComm, customer) + ") "
                        End If
                        ' This is the last filter of the inpatient branch. Nothing closes here,
                        ' because the derived table stays open for further branches.
                        If SelCriter = "REM" Then
                            strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            strsql += "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            strsql += "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                    End If
                End If
                ' Outpatient branch, used for "OP" and "All". The UNION ALL is written only for
                ' "All", because with "OP" this is the first SELECT inside the derived table.
                If modules = "OP" Or modules = "All" Then
                    If modules = "All" Then
                        strsql += "  UNION ALL "
                    End If
                    ' The outpatient select has no admission table join; the bill number is built
                    ' from OPC_SLNO and OP_NO in the same way as the inpatient branch.
                    strsql += "  SELECT " & _
                     " " & _
                     "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, " & _
                     "    SUBSTR (eclaimdenial.Denialcode, 1, 4) denialcode " & _
                     "    ,OPBILLMAST.OPC_SLNO Slno " & _
                     "    ,ECLAIMDENIAL.BILLNO BILLNO " & _
                     ",eclaimdenial.inssubno " & _
                     ",eclaimdenial.ACTIVITYID " & _
                     "  FROM " & _
                     " " & _
                     "    OPBILLMAST," & _
                     " " & _
                     "    eclaimremitance," & _
                     " " & _
                     "    eclaimdenial" & _
                     " " & _
                     " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO " & _
                     "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no " & _
                     "  AND ECLAIMDENIAL.MODULE                    = 'OPC' "
                    ' With SelCriter "BIL", the same copay condition applies in every branch.
                    If SelCriter = "BIL" Then
                        strsql += "  AND eclaimdenial.copay          >=0 "
                    End If
                    ' The non-top-up split works as in the inpatient branch, so with a customer
                    ' list each outpatient denial row lands in exactly one of the two halves by
                    ' its flag.
                    If customer <> "" Then
                        strsql += " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "
                    End If
                    strsql += "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN " & _
                    "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID " & _
                    "FROM eclaimfullypaid, " & _
                    "  ECLAIMDENIAL, " & _
                    "  OPBILLMAST, " & _
                    "  eclaimremitance " & _
                    "WHERE eclaimfullypaid.MODULE = 'OPC' " & _
                    "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno " & _
                    "AND eclaimfullypaid.BILLNO   =SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) " & _
                    "  || OPBILLMAST.OP_NO "
                    ' Same remittance join inside the subquery as in the inpatient branch, needed
                    ' for the REM date filter.
                    strsql += "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                    If customer <> "" Then
                        strsql += " AND nvl(eclaimfullypaid.ECC_TOPUPCLAIM,'N') ='N' "
                    End If
                    If SelCriter = "REM" Then
                        strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        ' Outpatient bills are dated by OPD_DATE, so the non-REM window uses that
                        ' column in both the subquery and the outer filters.
                        strsql += "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strsql += "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    If clinic <> "" Then
                        strsql += " AND OPBILLMAST.MH_CODE  in(" + AddInListParameters(DbComm, clinic) + ") "
                    End If
                    If Docode <> "" Then
                        strsql += "  AND OPBILLMAST.DO_CODE                    = ? "
                        .Parameters.AddWithValue("?", Docode)
                    End If
                    If customer <> "" Then
                        strsql += " AND OPBILLMAST.cu_CODE  in(" + AddInListParameters(DbComm, customer) + ") "
                    End If
                    ' Same Type handling as the inpatient subquery; it only restricts which
                    ' fully-paid records cause exclusion.
                    If Type = "Initial" Then
                        strsql += " AND eclaimfullypaid.INSSUBNO=2 "
                    ElseIf Type = "Final" Then
                        strsql += "  AND eclaimfullypaid.inssubno > eclaimdenial.inssubno "
                    End If
                    ' Closes the outpatient subquery; each clinic, doctor and customer filter is
                    ' repeated outside with fresh parameters.
                    strsql += ")"
                    If clinic <> "" Then
                        strsql += " AND OPBILLMAST.MH_CODE  in(" + AddInListParameters(DbComm, clinic) + ") "
                    End If
                    If Docode <> "" Then
                        strsql += "  AND OPBILLMAST.DO_CODE                    = ? "
                        .Parameters.AddWithValue("?", Docode)
                    End If
                    If customer <> "" Then
                        strsql += " AND OPBILLMAST.cu_CODE  in(" + AddInListParameters(DbComm, customer) + ") "
                    End If
                    If SelCriter = "REM" Then
                        strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        strsql += "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strsql += "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    ' Outpatient top-up half, which matches the customer on OPC_COPAYDED_CUCODE
                    ' and both flags on 'Y'.
                    If customer <> "" Then
                        strsql += "  UNION ALL "
                        strsql += "  SELECT " & _
                         " " & _
                         "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, " & _
                         "    SUBSTR (eclaimdenial.Denialcode, 1, 4) denialcode " & _
                         "    ,OPBILLMAST.OPC_SLNO Slno " & _
                         "    ,ECLAIMDENIAL.BILLNO BILLNO " & _
                         ",eclaimdenial.inssubno " & _
                         ",eclaimdenial.ACTIVITYID " & _
                         "  FROM " & _
                         " " & _
                         "    OPBILLMAST," & _
                         " " & _
                         "    eclaimremitance," & _
                         " " & _
                         "    eclaimdenial" & _
                         " " & _
                         " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO " & _
                         "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no " & _
                         "  AND ECLAIMDENIAL.MODULE                    = 'OPC' "
                        If SelCriter = "BIL" Then
                            strsql += "  AND eclaimdenial.copay          >=0 "
                        End If
                        ' Keeps top-up denial rows only; NVL means a NULL flag never reaches this
                        ' half.
                        strsql += " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "
                        strsql += "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN " & _
                        "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID " & _
                        "FROM eclaimfullypaid, " & _
                        "  ECLAIMDENIAL, " & _
                        "  OPBILLMAST, " & _
                        "  eclaimremitance " & _
                        "WHERE eclaimfullypaid.MODULE = 'OPC' " & _
                        "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno " & _
                        "AND eclaimfullypaid.BILLNO   =SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) " & _
                        "  || OPBILLMAST.OP_NO "
                        strsql += "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                        strsql += " AND nvl(eclaimfullypaid.ECC_TOPUPCLAIM,'N') ='Y' "

                        If SelCriter = "REM" Then
                            strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            strsql += "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            strsql += "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        If clinic <> "" Then
                            strsql += " AND OPBILLMAST.MH_CODE  in(" + AddInListParameters(DbComm, clinic) + ") "
                        End If
                        If Docode <> "" Then
                            strsql += "  AND OPBILLMAST.DO_CODE                    = ? "
                            .Parameters.AddWithValue("?", Docode)
                        End If
                        If customer <> "" Then
                            ' Inside the subquery, this is the copay-deducted customer match for
                            ' outpatient top-up records.
                            strsql += " AND OPBILLMAST.OPC_COPAYDED_CUCODE  in(" + AddInListParameters(DbComm, customer) + ") "
                        End If
                        If Type = "Initial" Then
                            strsql += " AND eclaimfullypaid.INSSUBNO=2 "
                        ElseIf Type = "Final" Then
                            strsql += "  AND eclaimfullypaid.inssubno > eclaimdenial.inssubno "
                        End If
                        ' Closes the outpatient top-up subquery. The outer filters that follow
                        ' mirror it, so the parameters for each list are added twice in this half.
                        strsql += ")"
                        If clinic <> "" Then
                            strsql += " AND OPBILLMAST.MH_CODE  in(" + AddInListParameters(DbComm, clinic) + ") "
                        End If
                        If Docode <> "" Then
                            strsql += "  AND OPBILLMAST.DO_CODE                    = ? "
                            .Parameters.AddWithValue("?", Docode)
                        End If
                        If customer <> "" Then
                            strsql += " AND OPBILLMAST.OPC_COPAYDED_CUCODE  in(" + AddInListParameters(DbComm, customer) + ") "
                        End If
                        ' Last filter of the outpatient branch. The text must stay balanced: every
                        ' branch ends without closing the derived table opened at the start.
                        If SelCriter = "REM" Then
                            strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            strsql += "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            strsql += "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                    End If
                End If

                ' Only "All" reaches these three extra branches: PBL from PBILLMAST, BIL from
                ' BILLMAST and OPR from ReceiptMAST. They always follow at least one earlier
                ' SELECT, so each one starts with UNION ALL.
                If modules = "All" Then

                    strsql += "  UNION ALL "
                    ' The PBL branch joins on BMC_SLNO and BM_NO and keeps ECLAIMDENIAL rows with
                    ' MODULE 'PBL'.
                    strsql += "  SELECT " & _
                     " " & _
                     "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, " & _
                     "    SUBSTR (eclaimdenial.Denialcode, 1, 4) denialcode " & _
                     "    ,PBILLMAST.BMC_SLNO Slno " & _
                     "    ,ECLAIMDENIAL.BILLNO BILLNO " & _
                     ",eclaimdenial.inssubno " & _
                     ",eclaimdenial.ACTIVITYID " & _
                     "  FROM " & _
                     " " & _
                     "    PBILLMAST," & _
                     " " & _
                     "    eclaimremitance," & _
                     " " & _
                     "    eclaimdenial" & _
                     " " & _
                     "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO" & _
                     "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no " & _
                     "  AND ECLAIMDENIAL.MODULE                    = 'PBL' "
                    If SelCriter = "BIL" Then
                        strsql += "  AND eclaimdenial.copay          >=0 "
                    End If
                    ' Non-top-up half of the PBL branch when a customer list is given, as in the
                    ' inpatient and outpatient branches.
                    If customer <> "" Then
                        strsql += " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "
                    End If
                    strsql += "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN " & _
                    "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID " & _
                    "FROM eclaimfullypaid, " & _
                    "  ECLAIMDENIAL, " & _
                    "  PBILLMAST, " & _
                    "  eclaimremitance " & _
                    "WHERE eclaimfullypaid.MODULE = 'PBL' " & _
                    "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno " & _
                    "AND eclaimfullypaid.BILLNO   =SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) " & _
                    "  || PBILLMAST.BM_NO "
                    strsql += "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                    If customer <> "" Then
                        strsql += " AND nvl(eclaimfullypaid.ECC_TOPUPCLAIM,'N') ='N' "
                    End If
                    If SelCriter = "REM" Then
                        strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        ' PBL bills are dated by BMD_DATE of PBILLMAST when the filter is not on
                        ' remittance date.
                        strsql += "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strsql += "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    If clinic <> "" Then
                        strsql += " AND PBILLMAST.MH_CODE  in(" + AddInListParameters(DbComm, clinic) + ") "
                    End If
                    If Docode <> "" Then
                        strsql += "  AND PBILLMAST.DO_CODE                      = ? "
                        .Parameters.AddWithValue("?", Docode)
                    End If
                    If customer <> "" Then
                        strsql += " AND PBILLMAST.cu_CODE  in(" + AddInListParameters(DbComm, customer) + ") "
                    End If
                    If Type = "Initial" Then
                        strsql += " AND eclaimfullypaid.INSSUBNO=2 "
                    ElseIf Type = "Final" Then
                        strsql += "  AND eclaimfullypaid.inssubno > eclaimdenial.inssubno "
                    End If
                    ' Closes the PBL subquery; the outer copies of the filters and their
                    ' parameters follow.
                    strsql += ")"
                    If clinic <> "" Then
                        strsql += " AND PBILLMAST.MH_CODE  in(" + AddInListParameters(DbComm, clinic) + ") "
                    End If
                    If Docode <> "" Then
                        strsql += "  AND PBILLMAST.DO_CODE                      = ? "
                        .Parameters.AddWithValue("?", Docode)
                    End If
                    If customer <> "" Then
                        strsql += " AND PBILLMAST.cu_CODE  in(" + AddInListParameters(DbComm, customer) + ") "
                    End If
                    If SelCriter = "REM" Then
                        strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        strsql += "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strsql += "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    ' PBL top-up half, which matches the customer on BMC_COPAYDED_CUCODE.
                    If customer <> "" Then
                        strsql += "  UNION ALL "
                        strsql += "  SELECT " & _
                         " " & _
                         "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, " & _
                         "    SUBSTR (eclaimdenial.Denialcode, 1, 4) denialcode " & _
                         "    ,PBILLMAST.BMC_SLNO Slno " & _
                         "    ,ECLAIMDENIAL.BILLNO BILLNO " & _
                         ",eclaimdenial.inssubno " & _
                         ",eclaimdenial.ACTIVITYID " & _
                         "  FROM " & _
                         " " & _
                         "    PBILLMAST," & _
                         " " & _
                         "    eclaimremitance," & _
                         " " & _
                         "    eclaimdenial" & _
                         " " & _
                         "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO" & _
                         "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no " & _
                         "  AND ECLAIMDENIAL.MODULE                    = 'PBL' "
                        If SelCriter = "BIL" Then
                            strsql += "  AND eclaimdenial.copay          >=0 "
                        End If
                        strsql += " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "
                        strsql += "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN " & _
                        "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID " & _
                        "FROM eclaimfullypaid, " & _
                        "  ECLAIMDENIAL, " & _
                        "  PBILLMAST, " & _
                        "  eclaimremitance " & _
                        "WHERE eclaimfullypaid.MODULE = 'PBL' " & _
                        "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno " & _
                        "AND eclaimfullypaid.BILLNO   =SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) " & _
                        "  || PBILLMAST.BM_NO "
                        strsql += "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                        ' Both the denial and the fully-paid side of this half require the top-up
                        ' flag 'Y'.
                        strsql += " AND nvl(eclaimfullypaid.ECC_TOPUPCLAIM,'N') ='Y' "
                        If SelCriter = "REM" Then
                            strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            strsql += "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            strsql += "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        If clinic <> "" Then
                            strsql += " AND PBILLMAST.MH_CODE  in(" + AddInListParameters(DbComm, clinic) + ") "
                        End If
                        If Docode <> "" Then
                            strsql += "  AND PBILLMAST.DO_CODE                      = ? "
                            .Parameters.AddWithValue("?", Docode)
                        End If
                        If customer <> "" Then
                            strsql += " AND PBILLMAST.BMC_COPAYDED_CUCODE  in(" + AddInListParameters(DbComm, customer) + ") "
                        End If
                        If Type = "Initial" Then
                            strsql += " AND eclaimfullypaid.INSSUBNO=2 "
                        ElseIf Type = "Final" Then
                            strsql += "  AND eclaimfullypaid.inssubno > eclaimdenial.inssubno "
                        End If
                        ' Closes the PBL top-up subquery, followed by outer filters with another
                        ' copy of each list's parameters.
                        strsql += ")"
                        If clinic <> "" Then
                            strsql += " AND PBILLMAST.MH_CODE  in(" + AddInListParameters(DbComm, clinic) + ") "
                        End If
                        If Docode <> "" Then
                            strsql += "  AND PBILLMAST.DO_CODE                      = ? "
                            .Parameters.AddWithValue("?", Docode)
                        End If
                        If customer <> "" Then
                            strsql += " AND PBILLMAST.BMC_COPAYDED_CUCODE  in(" + AddInListParameters(DbComm, customer) + ") "
                        End If
                        If SelCriter = "REM" Then
                            strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            strsql += "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            strsql += "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                    End If


                    ' The BILLMAST branch is not split by top-up flag and always matches the
                    ' customer on cu_CODE, so all its rows are included whatever ECC_TOPUPCLAIM
                    ' holds.
                    strsql += "  UNION ALL "
                    strsql += "  SELECT " & _
                     " " & _
                     "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, " & _
                     "    SUBSTR (eclaimdenial.Denialcode, 1, 4) denialcode " & _
                     "    ,BILLMAST.BMC_SLNO Slno " & _
                     "    ,ECLAIMDENIAL.BILLNO BILLNO " & _
                     ",eclaimdenial.inssubno " & _
                     ",eclaimdenial.ACTIVITYID " & _
                     "  FROM " & _
                     " " & _
                     "    BILLMAST," & _
                     " " & _
                     "    eclaimremitance," & _
                     " " & _
                     "    eclaimdenial" & _
                     " " & _
                     "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (BILLMAST.BMC_SLNO, 1, 4) || BILLMAST.BM_NO" & _
                     "  AND eclaimdenial.rem_no                = eclaimremitance.rem_no " & _
                     "  AND ECLAIMDENIAL.MODULE                = 'BIL' "
                    If SelCriter = "BIL" Then
                        strsql += "  AND eclaimdenial.copay          >=0 "
                    End If
                    ' Same exclusion of fully-paid activities, using module 'BIL' and BILLMAST
                    ' inside the subquery.
                    strsql += "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN " & _
                    "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID " & _
                    "FROM eclaimfullypaid, " & _
                    "  ECLAIMDENIAL, " & _
                    "  BILLMAST, " & _
                    "  eclaimremitance " & _
                    "WHERE eclaimfullypaid.MODULE = 'BIL' " & _
                    "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno " & _
                    "AND eclaimfullypaid.BILLNO   =SUBSTR (BILLMAST.BMC_SLNO, 1, 4) " & _
                    "  || BILLMAST.BM_NO "
                    strsql += "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "
                    If SelCriter = "REM" Then
                        strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        strsql += "  AND BILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strsql += "  AND BILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    If clinic <> "" Then
                        strsql += " AND BILLMAST.MH_CODE  in(" + AddInListParameters(DbComm, clinic) + ") "
                    End If
                    If Docode <> "" Then
                        strsql += "  AND BILLMAST.DO_CODE                        = ? "
                        .Parameters.AddWithValue("?", Docode)
                    End If
                    If customer <> "" Then
                        strsql += " AND BILLMAST.cu_CODE  in(" + AddInListParameters(DbComm, customer) + ") "
                    End If
                    ' The Type restriction on the fully-paid records works here as in the other
                    ' branches.
                    If Type = "Initial" Then
                        strsql += " AND eclaimfullypaid.INSSUBNO=2 "
                    ElseIf Type = "Final" Then
                        strsql += "  AND eclaimfullypaid.inssubno > eclaimdenial.inssubno "
                    End If
                    strsql += ")"
                    If clinic <> "" Then
                        strsql += " AND BILLMAST.MH_CODE  in(" + AddInListParameters(DbComm, clinic) + ") "
                    End If
                    If Docode <> "" Then
                        strsql += "  AND BILLMAST.DO_CODE                        = ? "
                        .Parameters.AddWithValue("?", Docode)
                    End If
                    If customer <> "" Then
                        strsql += " AND BILLMAST.cu_CODE  in(" + AddInListParameters(DbComm, customer) + ") "
                    End If
                    ' Outer date filter of the BILLMAST branch, on BMD_DATE unless the filter is
                    ' on remittance date.
                    If SelCriter = "REM" Then
                        strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        strsql += "  AND BILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strsql += "  AND BILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If

                    ' Receipt branch, with ECLAIMDENIAL MODULE 'OPR' and the bill number built
                    ' from RPC_SLNO and RP_NO. Like the BILLMAST branch, it has no top-up split.
                    strsql += "  UNION ALL "
                    strsql += "  SELECT " & _
                     " " & _
                     "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, " & _
                     "    SUBSTR (eclaimdenial.Denialcode, 1, 4) denialcode " & _
                     "    ,ReceiptMAST.RPC_SLNO Slno " & _
                     "    ,ECLAIMDENIAL.BILLNO BILLNO " & _
                     ",eclaimdenial.inssubno " & _
                     ",eclaimdenial.ACTIVITYID " & _
                     "  FROM " & _
                     " " & _
                     "    ReceiptMAST," & _
                     " " & _
                     "    eclaimremitance," & _
                     " " & _
                     "    eclaimdenial" & _
                     " " & _
                     "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) || ReceiptMAST.RP_NO" & _
                     "  AND eclaimdenial.rem_no                = eclaimremitance.rem_no " & _
                     "  AND ECLAIMDENIAL.MODULE                = 'OPR' "
                    If SelCriter = "BIL" Then
                        strsql += "  AND eclaimdenial.copay          >=0 "
                    End If
                    ' This subquery joins ReceiptMAST so that its RPD_DATE, clinic, doctor and
                    ' customer filters mirror the outer receipt filters.
                    strsql += "AND (ECLAIMDENIAL.BILLNO, ECLAIMDENIAL.ACTIVITYID) NOT IN " & _
                    "(SELECT eclaimfullypaid.BILLNO BILLNO, eclaimfullypaid.ACTIVITYID ACTIVITYID " & _
                    "FROM eclaimfullypaid, " & _
                    "  ECLAIMDENIAL, " & _
                    "  ReceiptMAST, " & _
                    "  eclaimremitance " & _
                    "WHERE eclaimfullypaid.MODULE = 'OPR' " & _
                    "AND ECLAIMDENIAL.BILLNO      = eclaimfullypaid.billno " & _
                    "AND eclaimfullypaid.BILLNO   =SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) " & _
                    "  || ReceiptMAST.RP_NO "
                    strsql += "AND eclaimfullypaid.rem_no = eclaimremitance.rem_no "

                    If SelCriter = "REM" Then
                        strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        strsql += "  AND ReceiptMAST.RPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strsql += "  AND ReceiptMAST.RPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                    If clinic <> "" Then
                        strsql += " AND ReceiptMAST.MH_CODE  in(" + AddInListParameters(DbComm, clinic) + ") "
                    End If
                    If Docode <> "" Then
                        strsql += "  AND ReceiptMAST.DO_CODE                = ? "
                        .Parameters.AddWithValue("?", Docode)
                    End If
                    If customer <> "" Then
                        strsql += " AND ReceiptMAST.cu_CODE  in(" + AddInListParameters(DbComm, customer) + ") "
                    End If
                    ' Type handling for receipt fully-paid records.
                    If Type = "Initial" Then
                        strsql += " AND eclaimfullypaid.INSSUBNO=2 "
                    ElseIf Type = "Final" Then
                        strsql += "  AND eclaimfullypaid.inssubno > eclaimdenial.inssubno "
                    End If
                    ' Closes the receipt subquery. The outer filters below are the last text of
                    ' the union.
                    strsql += ")"
                    If clinic <> "" Then
                        strsql += " AND ReceiptMAST.MH_CODE  in(" + AddInListParameters(DbComm, clinic) + ") "
                    End If
                    If Docode <> "" Then
                        strsql += "  AND ReceiptMAST.DO_CODE                = ? "
                        .Parameters.AddWithValue("?", Docode)
                    End If
                    If customer <> "" Then
                        strsql += " AND ReceiptMAST.cu_CODE  in(" + AddInListParameters(DbComm, customer) + ") "
                    End If
                    ' RPD_DATE is used for the receipt window unless SelCriter is "REM".
                    If SelCriter = "REM" Then
                        strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" + Format(fdte, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strsql += "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" + Format(tdte, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        strsql += "  AND ReceiptMAST.RPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strsql += "  AND ReceiptMAST.RPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If

                End If
                ' Closes the derived table that holds all branch rows.
                strsql += "  ) "
                ' The WHERE clause runs before the rank is computed. With "Initial", only inssubno
                ' 2 rows are ranked, so each of them gets rank 1 unless a bill and activity has
                ' several such rows. "Final" adds no row filter here.
                If Type = "Initial" Then
                    strsql += "  WHERE inssubno=2 "
                ElseIf Type = "Final" Then
                End If
                ' Closes the WITH block. The last SELECT reads only from rnkdata.
                strsql += "  ) "
                ' Sums RejectedAmt per denial code; NVL in each branch has already turned missing
                ' net amounts into 0.
                strsql += "select denialcode,SUM(RejectedAmt) RejectedAmt "
                strsql += "FROM rnkdata "
                ' A denial row whose code is NULL gives a NULL SUBSTR, and this line drops it.
                strsql += " WHERE denialcode IS NOT NULL"
                ' The denial list is compared with the upper-cased four-character code. Its
                ' parameters are added last, matching the position of its markers at the end of
                ' the text.
                If denial <> "" Then
                    strsql += " AND denialcode in(" + AddInListParameters(DbComm, denial) + ") "
                End If
                ' Keeps only the newest submission of each bill and activity, plus all zero-amount
                ' rows, which add nothing to the sum. Example: an activity denied for 50 at
                ' inssubno 1 and for 30 at inssubno 2 contributes 30. If the inssubno 1 row had a
                ' different code, that code loses the 50.
                strsql += "  and (rnk=1 or rejectedamt=0 ) "
                strsql += " GROUP BY denialcode"
                ' Rows come back in denial code order, one per code.
                strsql += " ORDER BY denialcode"

                ' The text is assigned only after every parameter has been added; the number and
                ' order of parameters must equal the "?" markers in strsql.
                .CommandText = strsql

                ' Load reads all rows and builds the columns from the reader's schema before the
                ' Using block disposes the reader.
                Using dr As Data.OleDb.OleDbDataReader = .ExecuteReader()
                    objDatatable.Load(dr)
                End Using

            End With
            ' Closing here returns the connection before Return; Finally still disposes the
            ' command and connection.
            DbConn.Close()
            objDT = objDatatable


            Return objDT

        Catch Excep As Exception
            ' Logs the method name, the exception message and the request's raw URL. This reads
            ' HttpContext.Current.Request, so it depends on running inside a web request.
            objSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + Excep.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Excep, "", "")
            ' The logged SQL shows "?" markers without their bound values, but the date literals
            ' appear inline.
            objSettings.SaveTextToFile(strsql, Nothing, "", "")
            ' Callers receive Nothing rather than an empty table on failure and must check for it
            ' before use.
            Return Nothing
        Finally
            ' Finally runs on both the success and the failure path, after the Return value has
            ' been set.
            DbComm.Dispose()
            DbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated list into one OleDb parameter per item and returns the matching
    ''' markers joined by commas. Each item is trimmed, and one pair of enclosing single quotes is
    ''' removed, with doubled quotes inside turned back into one. Example: "'A1', 'B''C',D" adds A1,
    ''' B'C and D and returns "?,?,?". An empty item, as in "A,,B", is added as an empty string.
    ''' </summary>
    Private Function AddInListParameters(ByVal cmd As System.Data.OleDb.OleDbCommand, ByVal list As String) As String
        Dim markers As New System.Collections.Generic.List(Of String)
        For Each item As String In list.Split(","c)
            Dim value As String = item.Trim()
            ' The length check keeps a lone "'" from being stripped, because Substring(1, -1)
            ' would throw. Such an item is passed through as "'".
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2).Replace("''", "'")
            End If
            ' Parameters are appended to the command as a side effect, so the place in the SQL
            ' text where the returned markers are concatenated must match the moment this method
            ' is called.
            cmd.Parameters.AddWithValue("?", value)
            markers.Add("?")
        Next
        ' Because one "?" is joined per Split item, a list with no commas returns a single "?".
        Return String.Join(",", markers.ToArray())
    End Function


End Class
