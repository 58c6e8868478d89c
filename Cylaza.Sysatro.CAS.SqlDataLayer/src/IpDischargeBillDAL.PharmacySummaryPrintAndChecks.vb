' Reads inpatient discharge-bill data through OLE DB with Oracle-style SQL (NVL, DECODE, (+)
' joins). It covers live refund counts, block-log rows, release requests, a user name lookup and
' the pharmacy and service totals for a summary print. Each method opens its own connection from
' AppSettings.GetConnectionString, binds positional '?' parameters, runs one statement, and
' disposes the command and connection in Finally. The methods share no state;
' PharmacyDataForSummaryPrint also reads HoCode from the web session. Failures are logged through
' SaveTextToFile with the request URL, and only CheckIPRefundStatus rethrows.
Imports Cylaza.Sysatro.CAS.CoreBusinessObjects
Imports Cylaza.Sysatro.CAS.CoreInterfaces
Imports Cylaza.Sysatro.CAS.CoreUtilities
Imports System.Reflection

Partial Public Class IpDischargeBillDAL
    ''' <summary>
    ''' Counts refund rows for the discharge bill that are not cancelled. A failure is logged and
    ''' passed on, so callers do not see it as "no refunds".
    ''' </summary>
    Public Function CheckIPRefundStatus(ByVal dmcslno As String) As Integer
        Dim Conn As OleDb.OleDbConnection
        Dim Cmd As New OleDb.OleDbCommand
        Dim D As New AppSettings
        Dim SQL As String = ""
        Dim rowcount As Integer = 0
        Conn = New OleDb.OleDbConnection
        Try
            Conn.ConnectionString = D.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn
            ' NVL treats a null RIC_CANCEL as 'N', so both null and 'N' rows are counted. For
            ' example, rows flagged null, 'N' and 'Y' give a count of 2.
            SQL = "select count(dmc_slno)  from IPREFUNDMAST where nvl(RIC_CANCEL,'N') ='N' and dmc_slno=?  "
            ' OleDb binds parameters by position, not by name, so "?" is only a label. A Nothing
            ' key is bound as an empty string, so the parameter always has a value.
            Cmd.Parameters.AddWithValue("?", If(dmcslno, ""))
            Cmd.CommandText = SQL
            ' ExecuteScalar returns the COUNT as an Object, and VB converts it implicitly into the
            ' Integer.
            rowcount = Cmd.ExecuteScalar
            Return rowcount
        Catch Ex As Exception
            D.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Throw
        Finally
            ' Finally runs after both the Return and the Throw, so the command and connection are
            ' disposed on every path.
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts transblckIPlog rows with module 'IP' and screen 'CNGN' whose trc_pkslno equals the
    ''' bill serial. The count is returned as text, so callers compare strings such as "0".
    ''' </summary>
    Public Function GetModuleCount(ByVal dmcslno As String) As String
        Dim Cmd As New OleDb.OleDbCommand
        Dim Conn As New OleDb.OleDbConnection
        Dim D As New AppSettings
        Dim SQL As String = ""
        ' The "0" default is replaced by the query result on success.
        Dim rowcount As String = "0"

        Try
            Conn.ConnectionString = D.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn
            SQL = " SELECT count(trc_module) from transblckIPlog where trc_module ='IP' and trc_screen='CNGN' and trc_pkslno=? "
            Cmd.Parameters.AddWithValue("?", If(dmcslno, ""))
            Cmd.CommandText = SQL
            ' The numeric COUNT is converted implicitly to String here.
            rowcount = Cmd.ExecuteScalar
            Return rowcount
        Catch Ex As Exception
            D.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Return False
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns machine, OS user, user code and release flag from DBED block-log rows for the bill.
    ''' Rows flagged trc_notrelease = 'Y' are left out. The result is an empty table when nothing
    ''' matches.
    ''' </summary>
    Public Function Checksystem(ByVal dmcslno As String) As DataTable
        Dim Dt As New DataTable
        Dim D As New AppSettings
        Dim Conn As New OleDb.OleDbConnection
        Dim Cmd As New OleDb.OleDbCommand
        Dim SQL As String = ""
        Try
            Conn.ConnectionString = D.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn
            SQL = " SELECT trc_MACHINE, "
            SQL = SQL & "       trc_OSUSER, "
            SQL = SQL & "       trc_EDUSCODE, "
            SQL = SQL & "       NVL (trc_notrelease, 'N') "
            SQL = SQL & "  FROM transblckIPlog "
            SQL = SQL & " WHERE     trc_module = 'IP' "
            SQL = SQL & "       AND trc_screen = 'DBED' "
            ' A null trc_notrelease reads as 'N', so such rows stay in. This filter is the only
            ' difference from ChecksystemDetails.
            SQL = SQL & "       AND  NVL (trc_notrelease, 'N') <> 'Y' "
            SQL = SQL & "       AND trc_pkslno = ? "
            Cmd.Parameters.AddWithValue("?", If(dmcslno, ""))
            Cmd.CommandText = SQL
            ' Load reads every row into Dt, and Using closes the reader before Finally disposes
            ' the connection.
            Using Dr As OleDb.OleDbDataReader = Cmd.ExecuteReader
                Dt.Load(Dr)
            End Using
            Return Dt
        Catch Ex As Exception
            D.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up usc_name by us_code. ExecuteScalar returns the first column of the first row, and
    ''' Nothing when no user matches.
    ''' </summary>
    Public Function GetUserById(ByVal uscode As String) As String
        Dim Dt As New DataTable
        Dim D As New AppSettings
        Dim Conn As New OleDb.OleDbConnection
        Dim Cmd As New OleDb.OleDbCommand
        Dim SQL As String = ""
        Dim username As String = "0"
        Try
            Conn.ConnectionString = D.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn
            SQL = " select usc_name from users where us_code=? "
            Cmd.Parameters.AddWithValue("?", If(uscode, ""))
            Cmd.CommandText = SQL
            username = Cmd.ExecuteScalar
            Return username
        Catch Ex As Exception
            D.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Return False
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Runs the same live-refund count as CheckIPRefundStatus, but returns it as text and logs
    ''' failures without rethrowing.
    ''' </summary>
    Public Function CheckCreditnotetatus(ByVal dmcslno As String) As String
        Dim Dt As New DataTable
        Dim D As New AppSettings
        Dim Conn As New OleDb.OleDbConnection
        Dim Cmd As New OleDb.OleDbCommand
        Dim SQL As String = ""
        Dim status As String = "0"
        Try
            Conn.ConnectionString = D.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn
            SQL = " select  count(dmc_slno)  from IPREFUNDMAST  where  nvl(RIC_CANCEL,'N') ='N' and dmc_slno= ? "
            Cmd.Parameters.AddWithValue("?", If(dmcslno, ""))
            Cmd.CommandText = SQL
            status = Cmd.ExecuteScalar
            Return status
        Catch Ex As Exception
            D.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Return False
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts release requests for the bill whose IRC_CANCEL is null or 'N'. When this is "0",
    ''' GetPatientReleaseRequestStatus finds no row.
    ''' </summary>
    Public Function GetPatientReleaseRequest(ByVal dmcslno As String) As String
        Dim Dt As New DataTable
        Dim D As New AppSettings
        Dim Conn As New OleDb.OleDbConnection
        Dim Cmd As New OleDb.OleDbCommand
        Dim SQL As String = ""
        Dim Serverdate As String = "0"
        Try
            Conn.ConnectionString = D.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn
            SQL = "   SELECT Count(*) FROM IPPATIENTRELEASEREQ WHERE DMC_SLNO =  ?  AND NVL(IRC_CANCEL,'N')='N' "
            Cmd.Parameters.AddWithValue("?", If(dmcslno, ""))
            Cmd.CommandText = SQL
            Serverdate = Cmd.ExecuteScalar
            Return Serverdate
        Catch Ex As Exception
            D.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Return False
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns IRC_MARK from the first row found, with a null mark read as 'N'. Cancelled requests
    ''' are skipped, and with several live rows and no ORDER BY, which row is used is not fixed.
    ''' If there is no request, Nothing is returned.
    ''' </summary>
    Public Function GetPatientReleaseRequestStatus(ByVal dmcslno As String) As String
        Dim Dt As New DataTable
        Dim D As New AppSettings
        Dim Conn As New OleDb.OleDbConnection
        Dim Cmd As New OleDb.OleDbCommand
        Dim SQL As String = ""
        Dim Serverdate As String = "0"
        Try
            Conn.ConnectionString = D.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn
            ' The NVL result is aliased back to IRC_MARK, and ExecuteScalar takes it from the
            ' first returned row.
            SQL = "SELECT NVL(IRC_MARK,'N')IRC_MARK  FROM IPPATIENTRELEASEREQ WHERE DMC_SLNO = ?  AND NVL(IRC_CANCEL,'N')='N' "
            Cmd.Parameters.AddWithValue("?", If(dmcslno, ""))
            Cmd.CommandText = SQL
            Serverdate = Cmd.ExecuteScalar
            Return Serverdate
        Catch Ex As Exception
            D.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Return False
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same columns and filters as Checksystem, but without the trc_notrelease test, so released
    ''' and unreleased DBED rows both come back.
    ''' </summary>
    Public Function ChecksystemDetails(ByVal dmcslno As String) As DataTable
        Dim Dt As New DataTable
        Dim D As New AppSettings
        Dim Conn As New OleDb.OleDbConnection
        Dim Cmd As New OleDb.OleDbCommand
        Dim SQL As String = ""
        Try
            Conn.ConnectionString = D.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn
            SQL = " SELECT trc_MACHINE, "
            SQL = SQL & "       trc_OSUSER, "
            SQL = SQL & "       trc_EDUSCODE, "
            SQL = SQL & "       NVL (trc_notrelease, 'N') "
            SQL = SQL & "  FROM transblckIPlog "
            SQL = SQL & " WHERE     trc_module = 'IP' "
            SQL = SQL & "       AND trc_screen = 'DBED' "
            SQL = SQL & "       AND trc_pkslno = ? "
            Cmd.Parameters.AddWithValue("?", If(dmcslno, ""))
            Cmd.CommandText = SQL
            Using Dr As OleDb.OleDbDataReader = Cmd.ExecuteReader
                Dt.Load(Dr)
            End Using
            Return Dt
        Catch Ex As Exception
            D.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds one query: pharmacy bill totals for the bill's IP numbers, then UNION ALL with
    ''' service charges in the pharmacy category. GroupBy picks the label and grouping: "O" outlet,
    ''' "P" pharmacy, "MC" medicine category, "MT" medicine type, "C" Medicine versus Consumables.
    ''' Any other value, including the default "N", gives one ungrouped row. Each row carries
    ''' Pcc_Desc, Net, Ret, Discount, Gross, Taxamt, Taxret and Taxableret.
    ''' </summary>
    Public Function PharmacyDataForSummaryPrint(ByVal dmcslno As String, Optional ByVal GroupBy As String = "N") As DataTable
        Dim Dt As New DataTable
        Dim D As New AppSettings
        Dim Conn As New OleDb.OleDbConnection
        Dim Cmd As New OleDb.OleDbCommand
        Dim SQL As String = ""
        Try
            Conn.ConnectionString = D.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn
            ' Parameters must be added in the same order as their '?' marks appear in the final
            ' text. The "O", "P" and default branches bind HoCode first. "MC", "MT" and "C" bind
            ' nothing here, so they end with seven parameters instead of eight.
            If GroupBy = "O" Then
                SQL = SQL & "SELECT (Select Initcap(Pcc_Desc) From Procategory Where Pc_Code = (Select Ipc_Phcode From Ipparam Where Mh_Code =?)) "
                Cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
                ' The label is the pharmacy category description, then " -", then the outlet
                ' description.
                SQL = SQL & " ||' -' || Initcap(ouc_desc) Pcc_Desc,"
            ElseIf GroupBy = "P" Then
                SQL = SQL & "SELECT (Select Initcap(Pcc_Desc) From Procategory Where Pc_Code = (Select Ipc_Phcode From Ipparam Where Mh_Code =?)) "
                Cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
                SQL = SQL & " ||' -' || Initcap(phc_name) Pcc_Desc,"
            ElseIf GroupBy = "MC" Then
                SQL = SQL & "Select Initcap(Medcategory.Mcc_Desc) Pcc_Desc,"
            ElseIf GroupBy = "MT" Then
                SQL = SQL & "Select Initcap(Medtype.Mtc_Desc) Pcc_Desc,"
            ElseIf GroupBy = "C" Then
                SQL = SQL & "Select Decode(Nvl(Itc_Medicine,'N'),'Y','Medicine','Consumables') Pcc_Desc, "
            Else
                ' The default branch wraps the aggregates in an inline view that is closed further
                ' down. An aggregate with no GROUP BY yields a single row, labelled with the
                ' pharmacy category.
                SQL = SQL & "Select (Select Initcap(Pcc_Desc) Pcc_Desc From Procategory Where Pc_Code = (Select Ipc_Phcode From Ipparam Where Mh_Code =?)) Pcc_Desc, "
                Cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
                SQL = SQL & "Net,Ret,Discount,Gross,Taxamt,Taxret,Taxableret From ( Select "
            End If
            '--------- IP Pharamcy Data
            SQL = SQL & "Sum(Nvl(Pbilldetl.Bdn_Amount,0)) - Sum(Nvl( ( "
            SQL = SQL & "Select "
            ' Each Mretdetl subquery ties returns to one bill line by bill serial, item, doc
            ' number, doc type and item serial. Only uncancelled returns with Mrc_Cacr 'I' are
            ' included, and the outer Nvl makes lines without returns count as 0. Example:
            ' Bdn_Amount 100, return amount 30, return discount 3 gives Net = 100 - (30 - 3) = 73.
            SQL = SQL & "(Sum(Nvl(Mretdetl.Mrn_Amount,0)- Nvl(Mretdetl.Mrn_Disamt,0) ) ) Detlnet "
            SQL = SQL & "From "
            SQL = SQL & "Mretdetl "
            SQL = SQL & "Where "
            SQL = SQL & "Mretdetl.Bmc_Slno = Pbilldetl.Bmc_Slno "
            SQL = SQL & "And Pbilldetl.It_Code = Mretdetl.It_Code "
            SQL = SQL & "And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno "
            SQL = SQL & "And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype "
            SQL = SQL & "And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno "
            SQL = SQL & "And   Mrc_Cacr = 'I' "
            SQL = SQL & "And   Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' "
            SQL = SQL & "),0) ) Net, "
            SQL = SQL & "Sum(Nvl( ( "
            SQL = SQL & "Select "
            ' Ret is the gross return amount, before return discount; in the example above it is
            ' 30.
            SQL = SQL & "(Sum(Nvl(Mretdetl.Mrn_Amount,0) ) ) Detlnet "
            SQL = SQL & "From "
            SQL = SQL & "Mretdetl "
            SQL = SQL & "Where "
            SQL = SQL & "Mretdetl.Bmc_Slno = Pbilldetl.Bmc_Slno "
            SQL = SQL & "And Pbilldetl.It_Code = Mretdetl.It_Code "
            SQL = SQL & "And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno "
            SQL = SQL & "And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype "
            SQL = SQL & "And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno "
            SQL = SQL & "And   Mrc_Cacr = 'I' "
            SQL = SQL & "And   Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' "
            SQL = SQL & "),0) ) Ret, "
            ' Discount is the bill discount minus the discount returned. For example, Bmn_Disamt
            ' 10 with a return discount of 3 gives 7.
            SQL = SQL & "Sum(Nvl(Pbilldetl.Bmn_Disamt,0) ) - Sum(Nvl( ( "
            SQL = SQL & "Select "
            SQL = SQL & "Sum(Nvl(Mrn_Disamt,0) ) "
            SQL = SQL & "From "
            SQL = SQL & "Mretdetl "
            SQL = SQL & "Where "
            SQL = SQL & "Mretdetl.Bmc_Slno = Pbilldetl.Bmc_Slno "
            SQL = SQL & "And Pbilldetl.It_Code = Mretdetl.It_Code "
            SQL = SQL & "And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno "
            SQL = SQL & "And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype "
            SQL = SQL & "And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno "
            SQL = SQL & "And   Mrc_Cacr = 'I' "
            SQL = SQL & "And   Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' "
            SQL = SQL & "  ),0)) Discount,"
            ' Gross adds the discount back onto the billed amount, so 100 + 10 = 110.
            SQL = SQL & "Sum(Nvl(Pbilldetl.Bdn_Amount,0) + Nvl(Pbilldetl.Bmn_Disamt,0)) Gross, "
            ' Taxamt sums Bdn_Tottaxch, Bmn_Cess and Bdn_Tottaxcr, with a null component read as
            ' 0.
            SQL = SQL & "Sum(Nvl(Bdn_Tottaxch,0) + Nvl(Bmn_Cess,0) + Nvl(Bdn_Tottaxcr,0)  ) Taxamt, "
            SQL = SQL & "Sum(Nvl( ( "
            SQL = SQL & "Select "
            ' Taxret is the sale tax plus cess on the matching uncancelled returns.
            SQL = SQL & "Sum(Nvl(Mrn_Saletax,0) + Nvl(Mrn_Cess,0) ) "
            SQL = SQL & "From "
            SQL = SQL & "Mretdetl "
            SQL = SQL & "Where "
            SQL = SQL & "Mretdetl.Bmc_Slno = Pbilldetl.Bmc_Slno "
            SQL = SQL & "And Pbilldetl.It_Code = Mretdetl.It_Code "
            SQL = SQL & "And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno "
            SQL = SQL & "And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype "
            SQL = SQL & "And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno "
            SQL = SQL & "And   Mrc_Cacr = 'I' "
            SQL = SQL & "And   Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' "
            SQL = SQL & "  ),0)) Taxret, "
            ' Taxableret is the constant 0 in both branches of the union.
            SQL = SQL & "  0 Taxableret "
            SQL = SQL & "From "
            SQL = SQL & "Pbillmast, "
            SQL = SQL & "Pbilldetl "
            If GroupBy = "O" Then
                SQL = SQL & "  ,Outlet "
                ' The (+) outer join keeps bills that have no matching Outlet row; these fall into
                ' a group with a null outlet description.
                SQL = SQL & "Where Pbillmast.Ou_Code   = Outlet.Ou_Code(+) And "
            ElseIf GroupBy = "P" Then
                SQL = SQL & "  ,Pharmacy "
                SQL = SQL & "Where Pbillmast.Ou_Code   = Pharmacy.Ou_Code(+) And "
            ElseIf GroupBy = "MC" Then
                SQL = SQL & " ,Meddesc,Medcategory "
                ' These are inner joins, so bill lines whose item has no Meddesc or category row
                ' drop out of the "MC", "MT" and "C" totals.
                SQL = SQL & "Where Meddesc.It_Code   = Pbilldetl.It_Code And "
                SQL = SQL & " Medcategory.Mc_Code    = Meddesc.Mc_Code And "
            ElseIf GroupBy = "MT" Then
                SQL = SQL & " ,Meddesc,Medtype "
                SQL = SQL & "Where Meddesc.It_Code   = Pbilldetl.It_Code And "
                SQL = SQL & " Medtype.Mt_Code    = Meddesc.Mt_Code And "
            ElseIf GroupBy = "C" Then
                SQL = SQL & " ,Meddesc "
                SQL = SQL & "Where Meddesc.It_Code   = Pbilldetl.It_Code And "
            Else
                ' The default branch adds no extra table, so the WHERE clause starts here.
                SQL = SQL & " Where "
            End If
            SQL = SQL & "Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno "
            ' Takes bills for every IP number listed in Disbillmast under this discharge serial.
            SQL = SQL & "And   Pbillmast.Ip_No In ( "
            SQL = SQL & "Select "
            SQL = SQL & "Ip_No "
            SQL = SQL & "From "
            SQL = SQL & "Disbillmast "
            SQL = SQL & "Where "
            SQL = SQL & "Dmc_Slno = ? "
            Cmd.Parameters.AddWithValue("?", If(dmcslno, ""))
            SQL = SQL & ") "
            SQL = SQL & "And   Pbillmast.Bmc_Cancel = 'N' "
            SQL = SQL & "And   Pbillmast.Bmc_Cacr = 'I' "
            ' NVL with the same value on both sides matches bills not yet attached to any
            ' discharge bill, as well as those attached to this one. For key D1, a null Dmc_Slno
            ' becomes D1 and matches, while D2 does not.
            SQL = SQL & "And   Nvl(Pbillmast.Dmc_Slno,?) = ? "
            Cmd.Parameters.AddWithValue("?", If(dmcslno, ""))
            ' Two values are bound, one for each '?' in the NVL comparison, in text order.
            Cmd.Parameters.AddWithValue("?", If(dmcslno, ""))
            ' Only bill lines with a null Pk_Code are totalled.
            SQL = SQL & "And   Pbilldetl.Pk_Code Is Null "
            If GroupBy = "O" Then
                SQL = SQL & "Group By Outlet.Ouc_Desc "
                ' HAVING drops any group whose summed billed amount is zero or negative; the same
                ' rule applies in every grouped branch.
                SQL = SQL & "Having Sum(Nvl(Pbilldetl.Bdn_Amount,0)) > 0 "
            ElseIf GroupBy = "P" Then
                SQL = SQL & "Group By Pharmacy.Phc_Name "
                SQL = SQL & "Having Sum(Nvl(Pbilldetl.Bdn_Amount,0)) > 0 "
            ElseIf GroupBy = "MC" Then
                SQL = SQL & "Group By Medcategory.Mcc_Desc "
                SQL = SQL & "Having Sum(Nvl(Pbilldetl.Bdn_Amount,0)) > 0 "
            ElseIf GroupBy = "MT" Then
                SQL = SQL & "Group By Medtype.Mtc_Desc "
                SQL = SQL & "Having Sum(Nvl(Pbilldetl.Bdn_Amount,0)) > 0 "
            ElseIf GroupBy = "C" Then
                SQL = SQL & "Group By Decode(Nvl(Itc_Medicine,'N'),'Y','Medicine','Consumables') "
                SQL = SQL & "Having Sum(Nvl(Pbilldetl.Bdn_Amount,0)) > 0 "
            Else
                ' Closes the inline view opened by the default branch. No HAVING applies here, so
                ' the single row comes back even when the totals are zero or null.
                SQL = SQL & ") "
            End If
            ' UNION ALL matches columns by position, takes the column names from the first branch
            ' and keeps duplicate rows.
            SQL = SQL & "UNION ALL "
            '--------------------- IP Service Data
            SQL = SQL & "SELECT Procategory.Pcc_Desc, "
            ' Service Net is quantity times rate minus discount, for example 2 × 50 - 5 = 95.
            ' Discount is 5 and Gross is 100; Ret and all tax columns are 0.
            SQL = SQL & "  SUM((NVL(Patservice.Svn_Qty,0) * NVL(Patservice.Svn_Rate,0)) - NVL(Patservice.Svn_Disamt,0)), "
            SQL = SQL & "  SUM(0), "
            SQL = SQL & "  SUM( NVL(Patservice.Svn_Disamt,0)), "
            SQL = SQL & "  SUM(NVL(Patservice.Svn_Qty,0) * NVL(Patservice.Svn_Rate,0)) , "
            SQL = SQL & "  SUM(0), "
            SQL = SQL & "  SUM(0), "
            SQL = SQL & "  SUM(0) "
            SQL = SQL & "FROM Patservice, "
            SQL = SQL & "  Prodescription, "
            SQL = SQL & "  Progroup, "
            SQL = SQL & "  Procategory, "
            SQL = SQL & "  Ipparam "
            SQL = SQL & "WHERE Prodescription.Pd_Code               = Patservice.Pd_Code "
            SQL = SQL & "AND Progroup.Pg_Code                       = Prodescription.Pg_Code "
            SQL = SQL & "AND Progroup.Pc_Code                       = Procategory.Pc_Code "
            ' Keeps only services in the category that Ipparam names as Ipc_Phcode, the same
            ' category used for the pharmacy label.
            SQL = SQL & "AND Procategory.Pc_Code                    = Ipparam.Ipc_Phcode "
            SQL = SQL & "AND Patservice.Ip_No                       IN (SELECT Ip_No From Disbillmast WHERE Dmc_Slno = ?) "
            Cmd.Parameters.AddWithValue("?", If(dmcslno, ""))
            SQL = SQL & "AND Patservice.Svc_Cancel                 IS NULL "
            ' Uses the same NVL match as the bill branch: unattached services plus those attached
            ' to this discharge bill.
            SQL = SQL & "AND NVL(Patservice.Dmc_Slno, ?) = ? "
            Cmd.Parameters.AddWithValue("?", If(dmcslno, ""))
            Cmd.Parameters.AddWithValue("?", If(dmcslno, ""))
            SQL = SQL & "AND Ipparam.Mh_Code = ? "
            ' Final parameter order for "O", "P" and default: HoCode, three bill keys, three
            ' service keys, then HoCode, eight in all. "MC", "MT" and "C" have the same order
            ' without the leading HoCode.
            Cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            ' Groups by the raw Pcc_Desc without Initcap, so its case can differ from the labels
            ' in the first branch.
            SQL = SQL & "GROUP BY Procategory.Pcc_Desc"
            Cmd.CommandText = SQL
            Using Dr As OleDb.OleDbDataReader = Cmd.ExecuteReader
                Dt.Load(Dr)
            End Using
            ' The filled table is returned; on failure the exception is logged and not rethrown.
            Return Dt
        Catch Ex As Exception
            D.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
End Class
