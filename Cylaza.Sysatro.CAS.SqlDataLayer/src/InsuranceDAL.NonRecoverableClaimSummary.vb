' Builds and runs one SQL query that totals denied claim amounts by calendar month, pulling the
' denial rows from several bill-master tables and returning the result as a DataTable.
' GetNonRecoverableClaimSummery assembles a UNION ALL of subqueries chosen by the modules
' argument, and each subquery appends its own optional filters. AddInParameters turns a
' comma-separated filter list into "?" placeholders and adds the matching values to the same
' command as it goes. OleDb binds "?" parameters by position, so every clause must be appended to
' the text in the same order its parameters are added to the command. On any failure, the error
' and the SQL built so far are logged and Nothing is returned.
Imports Cylaza.Sysatro.CAS.CoreFx40
Imports System.Data.OleDb
Imports System.Data.SqlClient


Partial Public Class InsuranceDAL

    ''' <summary>
    ''' modules "IP" adds the IP subqueries, "OP" adds the OP subqueries, and "All" adds those plus
    ''' the PBILLMAST, BILLMAST and ReceiptMAST subqueries; any other value adds no SELECT inside
    ''' the parentheses. SelCriter "REM" filters on the remittance submission date, and any other
    ''' value filters on each table's own bill date. An empty filter argument leaves that filter out
    ''' of every subquery.
    ''' </summary>
    Public Function GetNonRecoverableClaimSummery(ByVal fdte As DateTime, ByVal tdte As DateTime, Optional ByVal Docode As String = "", Optional ByVal SelCriter As String = "", Optional ByVal modules As String = "", Optional ByVal clinic As String = "", Optional ByVal customer As String = "", Optional ByVal denial As String = "") As DataTable
        ' Supplies the connection string here and the logging calls in the Catch block.
        Dim _app As AppSettings = New AppSettings()
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim dtreturn As New DataTable
        ' Declared outside Try so the Catch block can log whatever SQL had been built when the
        ' error occurred.
        Dim qury As String = ""
        Dim condition As String = ""
        Try

            ' The command gets its connection before any text is built; only ExecuteReader needs
            ' it, but it must be set before that call.
            cn.ConnectionString = _app.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            ' Every inner SELECT must expose RejectedAmt, billdate, Slno and BILLNO in this order,
            ' because UNION ALL matches columns by position. The outer query keeps only the month
            ' name of billdate, so a January bill from one year and a January bill from the next
            ' year both add into the same JANUARY row when the date range covers both.
            qury = "select to_char(billdate,'MONTH')billdate ,SUM(RejectedAmt) WriteoffAmt  "
            qury = qury & "FROM "
            qury = qury & "  ( "

            ' The IP part has two subqueries that differ only in ECC_TOPUPCLAIM ('N' or 'Y') and
            ' in which customer column the customer filter checks.
            If modules = "IP" Or modules = "All" Then
                qury = qury & "SELECT  "
                qury = qury & "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                qury = qury & "    DisBILLMAST.DMD_DATE billdate "
                qury = qury & "    ,DisBILLMAST.DMC_SLNO Slno "
                qury = qury & "    ,ECLAIMDENIAL.BILLNO BILLNO "
                qury = qury & "  FROM  "
                qury = qury & "    DisBILLMAST, "
                qury = qury & "    eclaimremitance, "
                qury = qury & "    eclaimdenial, "
                qury = qury & "    IPADMISS "

                ' Joins the denial to its bill by building a key from the first four characters of
                ' DMC_SLNO followed by DM_NO; for example, DMC_SLNO "ABCD123" and DM_NO "45" give
                ' BILLNO "ABCD45".
                qury = qury & " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                qury = qury & "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                qury = qury & "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                qury = qury & "  AND ECLAIMDENIAL.MODULE                    = 'IPC' "
                qury = qury & " AND ECLAIMDENIAL.SAVESTATUS   = 'N' "
                ' NVL counts a null top-up flag as 'N'. Each denial row therefore falls into
                ' exactly one of the two IP subqueries, never both.
                qury = qury & " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "
                ' These three denial codes are left out in every subquery of the union, not only
                ' here.
                qury = qury & " AND eclaimdenial.Denialcode not in('PRICE-003','DUP-001','DUP-002') "


                ' The clinic values are added to cmd at this point. Their "?" marks come before
                ' the Docode mark in the text, so they must also be added before the Docode
                ' parameter.
                If clinic <> "" Then
                    qury = qury & " AND DisBILLMAST.MH_CODE  in(" & AddInParameters(cmd, "clinic", clinic) & ") "
                End If

                ' Each subquery adds its own Docode parameter, because every "?" in the text needs
                ' its own entry in cmd.Parameters, even when the value repeats.
                If Docode <> "" Then
                    qury = qury & "  AND DisBILLMAST.DO_CODE                    = ? "
                    cmd.Parameters.AddWithValue("@Docode", Docode)
                End If

                ' In the non-top-up half, the customer filter matches the bill's cu_CODE.
                If customer <> "" Then
                    qury = qury & " AND DisBILLMAST.cu_CODE  in(" & AddInParameters(cmd, "customer", customer) & ") "
                End If

                ' Only the first four characters of Denialcode are compared, so the list entries
                ' work as four-character prefixes; an entry "ABCD" matches both "ABCD-001" and
                ' "ABCD-7".
                If denial <> "" Then
                    qury = qury & " AND SUBSTR (eclaimdenial.Denialcode, 1, 4)  in(" & AddInParameters(cmd, "denial", denial) & ") "
                End If

                ' Also removes rows whose copay is null, since a comparison with null is never
                ' true.
                qury = qury & " AND eclaimdenial.copay >= 0 "

                ' Dates go into the text as literals rather than parameters, so they do not shift
                ' the positions of the "?" marks. The 00:00:00 and 23:59:59 times make both ends
                ' of the range include the whole day.
                If SelCriter = "REM" Then
                    qury = qury & "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    qury = qury & "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    qury = qury & "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    qury = qury & "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
                ' UNION ALL keeps duplicate rows, so every matching denial line adds to the
                ' monthly sum.
                qury = qury & " Union All "

                qury = qury & "SELECT  "
                qury = qury & "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                qury = qury & "    DisBILLMAST.DMD_DATE billdate "
                qury = qury & "    ,DisBILLMAST.DMC_SLNO Slno "
                qury = qury & "    ,ECLAIMDENIAL.BILLNO BILLNO "
                qury = qury & "  FROM  "
                qury = qury & "    DisBILLMAST, "
                qury = qury & "    eclaimremitance, "
                qury = qury & "    eclaimdenial, "
                qury = qury & "    IPADMISS "

                qury = qury & " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
                qury = qury & "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                qury = qury & "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO "
                qury = qury & "  AND ECLAIMDENIAL.MODULE                    = 'IPC' "
                qury = qury & " AND ECLAIMDENIAL.SAVESTATUS   = 'N' "
                ' This is the top-up half, with the same joins and filters as the subquery above.
                qury = qury & " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "
                qury = qury & " AND eclaimdenial.Denialcode not in('PRICE-003','DUP-001','DUP-002') "

                If clinic <> "" Then
                    qury = qury & " AND DisBILLMAST.MH_CODE  in(" & AddInParameters(cmd, "clinic", clinic) & ") "
                End If

                If Docode <> "" Then
                    qury = qury & "  AND DisBILLMAST.DO_CODE                    = ? "
                    cmd.Parameters.AddWithValue("@Docode", Docode)
                End If

                If customer <> "" Then
                    ' In the top-up half, the customer filter matches DMC_COPAYDED_CUCODE instead
                    ' of cu_CODE.
                    qury = qury & " AND DisBILLMAST.DMC_COPAYDED_CUCODE  in(" & AddInParameters(cmd, "customer", customer) & ") "
                End If

                If denial <> "" Then
                    qury = qury & " AND SUBSTR (eclaimdenial.Denialcode, 1, 4)  in(" & AddInParameters(cmd, "denial", denial) & ") "
                End If

                qury = qury & " AND eclaimdenial.copay >= 0 "

                If SelCriter = "REM" Then
                    qury = qury & "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    qury = qury & "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    qury = qury & "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    qury = qury & "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
            End If
            '------------------OP Bill Select----------------------
            If modules = "OP" Or modules = "All" Then
                ' A UNION ALL is needed only when the IP subqueries were already written. When
                ' modules is "OP", this SELECT is the first one inside the parentheses.
                If modules = "All" Then
                    qury = qury & " Union All "
                End If
                qury = qury & "  SELECT  "
                qury = qury & "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                qury = qury & "    OPBILLMAST.OPD_DATE billdate "
                qury = qury & "    ,OPBILLMAST.OPC_SLNO Slno "
                qury = qury & "    ,ECLAIMDENIAL.BILLNO BILLNO "
                qury = qury & "  FROM  "
                qury = qury & "    OPBILLMAST, "
                qury = qury & "    eclaimremitance, "
                qury = qury & "    eclaimdenial "

                ' Same key scheme as the IP part: first four characters of OPC_SLNO followed by
                ' OP_NO.
                qury = qury & " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                qury = qury & "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                qury = qury & "  AND ECLAIMDENIAL.MODULE                    = 'OPC' "
                qury = qury & " AND ECLAIMDENIAL.SAVESTATUS   = 'N' "
                ' Non-top-up OP rows; the top-up OP rows come in the second OP subquery.
                qury = qury & " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "
                qury = qury & " AND eclaimdenial.Denialcode not in('PRICE-003','DUP-001','DUP-002') "


                If clinic <> "" Then
                    qury = qury & " AND OPBILLMAST.MH_CODE  in(" & AddInParameters(cmd, "clinic", clinic) & ") "
                End If

                If Docode <> "" Then
                    qury = qury & "  AND OPBILLMAST.DO_CODE                    = ? "
                    cmd.Parameters.AddWithValue("@Docode", Docode)
                End If

                If customer <> "" Then
                    qury = qury & " AND OPBILLMAST.cu_CODE  in(" & AddInParameters(cmd, "customer", customer) & ") "
                End If

                If denial <> "" Then
                    qury = qury & " AND SUBSTR (eclaimdenial.Denialcode, 1, 4)  in(" & AddInParameters(cmd, "denial", denial) & ") "
                End If

                qury = qury & " AND eclaimdenial.copay >= 0 "

                If SelCriter = "REM" Then
                    qury = qury & "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    qury = qury & "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    qury = qury & "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    qury = qury & "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
                ' The second OP subquery selects the top-up rows ('Y').
                qury = qury & " UNION ALL "
                qury = qury & "  SELECT  "
                qury = qury & "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                qury = qury & "    OPBILLMAST.OPD_DATE billdate "
                qury = qury & "    ,OPBILLMAST.OPC_SLNO Slno "
                qury = qury & "    ,ECLAIMDENIAL.BILLNO BILLNO "
                qury = qury & "  FROM  "
                qury = qury & "    OPBILLMAST, "
                qury = qury & "    eclaimremitance, "
                qury = qury & "    eclaimdenial "

                qury = qury & " WHERE ECLAIMDENIAL.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
                qury = qury & "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                qury = qury & "  AND ECLAIMDENIAL.MODULE                    = 'OPC' "
                qury = qury & " AND ECLAIMDENIAL.SAVESTATUS   = 'N' "
                qury = qury & " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "
                qury = qury & " AND eclaimdenial.Denialcode not in('PRICE-003','DUP-001','DUP-002') "


                If clinic <> "" Then
                    qury = qury & " AND OPBILLMAST.MH_CODE  in(" & AddInParameters(cmd, "clinic", clinic) & ") "
                End If

                If Docode <> "" Then
                    qury = qury & "  AND OPBILLMAST.DO_CODE                    = ? "
                    cmd.Parameters.AddWithValue("@Docode", Docode)
                End If

                If customer <> "" Then
                    ' As in the IP part, the top-up half matches the customer on the co-pay
                    ' deduction customer column.
                    qury = qury & " AND OPBILLMAST.OPC_COPAYDED_CUCODE  in(" & AddInParameters(cmd, "customer", customer) & ") "
                End If

                If denial <> "" Then
                    qury = qury & " AND SUBSTR (eclaimdenial.Denialcode, 1, 4)  in(" & AddInParameters(cmd, "denial", denial) & ") "
                End If

                qury = qury & " AND eclaimdenial.copay >= 0 "

                If SelCriter = "REM" Then
                    qury = qury & "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    qury = qury & "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    qury = qury & "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    qury = qury & "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
            End If
            '-------------------------P Bill Select------------------------
            If modules = "All" Then

                ' This point is reached only when modules is "All", so the IP and OP subqueries
                ' already exist and a UNION ALL always comes first.
                qury = qury & "  UNION ALL "
                qury = qury & "  SELECT  "
                qury = qury & "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                qury = qury & "    PBILLMAST.BMD_DATE billdate "
                qury = qury & "    ,PBILLMAST.BMC_SLNO Slno "
                qury = qury & "    ,ECLAIMDENIAL.BILLNO BILLNO "
                qury = qury & "  FROM  "
                qury = qury & "    PBILLMAST, "
                qury = qury & "    eclaimremitance, "
                qury = qury & "    eclaimdenial "
                ' PBILLMAST uses the same key scheme as the other masters: first four characters
                ' of BMC_SLNO followed by BM_NO.
                qury = qury & "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
                qury = qury & "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                qury = qury & "  AND ECLAIMDENIAL.MODULE                    = 'PBL' "
                qury = qury & " AND ECLAIMDENIAL.SAVESTATUS   = 'N' "
                ' PBILLMAST is also split into non-top-up ('N', here) and top-up ('Y', next)
                ' subqueries.
                qury = qury & " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='N' "
                qury = qury & " AND eclaimdenial.Denialcode not in('PRICE-003','DUP-001','DUP-002') "

                If clinic <> "" Then
                    qury = qury & " AND PBILLMAST.MH_CODE  in(" & AddInParameters(cmd, "clinic", clinic) & ") "
                End If

                If Docode <> "" Then
                    qury = qury & "  AND PBILLMAST.DO_CODE                      = ? "
                    cmd.Parameters.AddWithValue("@Docode", Docode)
                End If

                If customer <> "" Then
                    ' Only the top-up PBILLMAST subquery below switches the customer match to
                    ' BMC_COPAYDED_CUCODE.
                    qury = qury & " AND PBILLMAST.cu_CODE  in(" & AddInParameters(cmd, "customer", customer) & ") "
                End If

                If denial <> "" Then
                    qury = qury & " AND SUBSTR (eclaimdenial.Denialcode, 1, 4)  in(" & AddInParameters(cmd, "denial", denial) & ") "
                End If

                qury = qury & " AND eclaimdenial.copay >= 0 "

                If SelCriter = "REM" Then
                    qury = qury & "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    qury = qury & "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    qury = qury & "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    qury = qury & "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If

                qury = qury & "  UNION ALL "
                qury = qury & "  SELECT  "
                qury = qury & "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                qury = qury & "    PBILLMAST.BMD_DATE billdate "
                qury = qury & "    ,PBILLMAST.BMC_SLNO Slno "
                qury = qury & "    ,ECLAIMDENIAL.BILLNO BILLNO "
                qury = qury & "  FROM  "
                qury = qury & "    PBILLMAST, "
                qury = qury & "    eclaimremitance, "
                qury = qury & "    eclaimdenial "
                qury = qury & "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO"
                qury = qury & "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no "
                qury = qury & "  AND ECLAIMDENIAL.MODULE                    = 'PBL' "
                qury = qury & " AND ECLAIMDENIAL.SAVESTATUS   = 'N' "
                ' Top-up PBILLMAST rows; the joins and filters match the subquery above.
                qury = qury & " AND nvl(ECLAIMDENIAL.ECC_TOPUPCLAIM,'N') ='Y' "
                qury = qury & " AND eclaimdenial.Denialcode not in('PRICE-003','DUP-001','DUP-002') "

                If clinic <> "" Then
                    qury = qury & " AND PBILLMAST.MH_CODE  in(" & AddInParameters(cmd, "clinic", clinic) & ") "
                End If

                If Docode <> "" Then
                    qury = qury & "  AND PBILLMAST.DO_CODE                      = ? "
                    cmd.Parameters.AddWithValue("@Docode", Docode)
                End If

                If customer <> "" Then
                    ' The customer filter for top-up PBILLMAST rows checks BMC_COPAYDED_CUCODE.
                    qury = qury & " AND PBILLMAST.BMC_COPAYDED_CUCODE  in(" & AddInParameters(cmd, "customer", customer) & ") "
                End If

                If denial <> "" Then
                    qury = qury & " AND SUBSTR (eclaimdenial.Denialcode, 1, 4)  in(" & AddInParameters(cmd, "denial", denial) & ") "
                End If

                qury = qury & " AND eclaimdenial.copay >= 0 "

                If SelCriter = "REM" Then
                    qury = qury & "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    qury = qury & "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    qury = qury & "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    qury = qury & "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If


                '------------------Bill Mast-----------------------
                qury = qury & "  UNION ALL "
                ' BILLMAST rows have no ECC_TOPUPCLAIM condition, so this single subquery takes
                ' denials with any top-up flag. Its customer filter always uses cu_CODE.
                qury = qury & "  SELECT  "
                qury = qury & "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                qury = qury & "    BILLMAST.BMD_DATE billdate "
                qury = qury & "    ,BILLMAST.BMC_SLNO Slno "
                qury = qury & "    ,ECLAIMDENIAL.BILLNO BILLNO "
                qury = qury & "  FROM  "
                qury = qury & "    BILLMAST, "
                qury = qury & "    eclaimremitance, "
                qury = qury & "    eclaimdenial "

                ' The key is built from the first four characters of BMC_SLNO followed by BM_NO of
                ' BILLMAST.
                qury = qury & "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (BILLMAST.BMC_SLNO, 1, 4) || BILLMAST.BM_NO"
                qury = qury & "  AND eclaimdenial.rem_no                = eclaimremitance.rem_no "
                qury = qury & "  AND ECLAIMDENIAL.MODULE                = 'BIL' "
                qury = qury & " AND ECLAIMDENIAL.SAVESTATUS   = 'N' "
                qury = qury & " AND eclaimdenial.Denialcode not in('PRICE-003','DUP-001','DUP-002') "


                If clinic <> "" Then
                    qury = qury & " AND BILLMAST.MH_CODE  in(" & AddInParameters(cmd, "clinic", clinic) & ") "
                End If

                If Docode <> "" Then
                    qury = qury & "  AND BILLMAST.DO_CODE                        = ? "
                    cmd.Parameters.AddWithValue("@Docode", Docode)
                End If

                If customer <> "" Then
                    qury = qury & " AND BILLMAST.cu_CODE  in(" & AddInParameters(cmd, "customer", customer) & ") "
                End If

                If denial <> "" Then
                    qury = qury & " AND SUBSTR (eclaimdenial.Denialcode, 1, 4)  in(" & AddInParameters(cmd, "denial", denial) & ") "
                End If

                qury = qury & " AND eclaimdenial.copay >= 0 "

                If SelCriter = "REM" Then
                    qury = qury & "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    qury = qury & "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    qury = qury & "  AND BILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    qury = qury & "  AND BILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If

                '------------------Receipt Mast-----------------------
                qury = qury & "  UNION ALL "
                ' ReceiptMAST rows also have no top-up split, and their bill date is taken from
                ' RPD_DATE.
                qury = qury & "  SELECT  "
                qury = qury & "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt, "
                qury = qury & "    ReceiptMAST.RPD_DATE billdate "
                qury = qury & "    ,ReceiptMAST.RPC_SLNO Slno "
                qury = qury & "    ,ECLAIMDENIAL.BILLNO BILLNO "
                qury = qury & "  FROM  "
                qury = qury & "    ReceiptMAST, "
                qury = qury & "    eclaimremitance, "
                qury = qury & "    eclaimdenial "
                ' The key is built from the first four characters of RPC_SLNO followed by RP_NO.
                qury = qury & "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) || ReceiptMAST.RP_NO"
                qury = qury & "  AND eclaimdenial.rem_no                = eclaimremitance.rem_no "
                ' Each subquery limits ECLAIMDENIAL.MODULE to one value, so a denial row joins
                ' only to the master table of its own module.
                qury = qury & "  AND ECLAIMDENIAL.MODULE                = 'OPR' "
                qury = qury & " AND ECLAIMDENIAL.SAVESTATUS   = 'N' "
                qury = qury & " AND eclaimdenial.Denialcode not in('PRICE-003','DUP-001','DUP-002') "


                If clinic <> "" Then
                    qury = qury & " AND ReceiptMAST.MH_CODE  in(" & AddInParameters(cmd, "clinic", clinic) & ") "
                End If

                If Docode <> "" Then
                    qury = qury & "  AND ReceiptMAST.DO_CODE                = ? "
                    cmd.Parameters.AddWithValue("@Docode", Docode)
                End If

                If customer <> "" Then
                    qury = qury & " AND ReceiptMAST.cu_CODE  in(" & AddInParameters(cmd, "customer", customer) & ") "
                End If

                If denial <> "" Then
                    qury = qury & " AND SUBSTR (eclaimdenial.Denialcode, 1, 4)  in(" & AddInParameters(cmd, "denial", denial) & ") "
                End If

                qury = qury & " AND eclaimdenial.copay >= 0 "

                If SelCriter = "REM" Then
                    qury = qury & "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    qury = qury & "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    qury = qury & "  AND ReceiptMAST.RPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    qury = qury & "  AND ReceiptMAST.RPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
            End If
            ' Closes the inline view that holds all the chosen subqueries.
            qury = qury & "  ) "
            ' The result has one row per month name that has matching data, with WriteoffAmt as
            ' the sum of RejectedAmt; months with no rows do not appear.
            qury = qury & " GROUP BY to_char(billdate,'MONTH')"
            ' Turns the month name back into a date so the rows sort in calendar order rather than
            ' alphabetically.
            qury = qury & " ORDER BY to_date(billdate,'MONTH')"

            ' The text is set only after every clause is appended, so the number of "?" marks now
            ' equals cmd.Parameters.Count and both are in the same order.
            cmd.CommandText = qury

            ' The Using block closes the reader once Load has copied all rows into dtreturn.
            Using dr = cmd.ExecuteReader()
                dtreturn.Load(dr)
            End Using

            ' Closes the connection on success; the Finally block also disposes it on every path.
            cn.Close()


            Return dtreturn

        Catch ex As Exception
            ' Logs the declaring type, method name, exception message and the current request's
            ' raw URL, together with the exception object.
            _app.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The SQL is logged separately. It holds only "?" marks, not the bound values, and it
            ' may be incomplete if the error happened while it was being built.
            _app.SaveTextToFile(qury, Nothing, "", "")
            ' Nothing, not an empty table, tells the caller that the query failed, so callers must
            ' check for it before use.
            Return Nothing
        Finally
            ' Runs after both Return statements, so the command and connection are disposed on
            ' success and on failure.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    Private Function AddInParameters(ByVal cmd As OleDbCommand, ByVal name As String, ByVal list As String) As String
        Dim marks As String = ""
        Dim index As Integer = 0
        ' Splits on every comma, including commas inside quotes: "'A,B'" becomes "'A" and "B'",
        ' and neither piece has its quote removed because each has only one.
        For Each item As String In list.Split(","c)
            Dim v As String = item.Trim()
            ' The length check stops a lone "'" from being treated as both the opening and closing
            ' quote.
            If v.Length >= 2 AndAlso v.StartsWith("'") AndAlso v.EndsWith("'") Then
                v = v.Substring(1, v.Length - 2).Replace("''", "'")
            End If
            ' OleDb matches parameters to "?" by position and ignores their names, so reusing
            ' names such as @clinic0 in later subqueries does not make them collide.
            cmd.Parameters.AddWithValue("@" & name & index.ToString(), v)
            ' Puts a comma only between marks, so a single item returns just "?".
            If marks <> "" Then marks = marks & ","
            marks = marks & "?"
            index = index + 1
        Next
        Return marks
    End Function

End Class
