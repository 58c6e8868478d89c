' Builds Oracle-style reporting queries over CRM tickets and returns each result as a DataTable of
' counts. Every method takes the same path: it sets the shared _sqlCon connection string from
' _appSetting, opens it, attaches it to the shared _OleDbCommand, assembles SQL text with the date
' range written in as dd/MM/yyyy literals, binds the agent code where the text has ? placeholders,
' and loads a reader into a new DataTable. On failure each method rolls back any live transaction
' held in the shared _oleDbTrans field, writes a log entry through _appSetting.SaveTextToFile and
' throws a new Exception with the same message. The Finally block disposes the shared command and
' connection on every exit.
Imports System.Data.OleDb

Partial Public Class CrmDAL

#Region "Get status count based on date for agent"

    'this Function return the Individual Agent Status Counts based on FromDate and ToDate
    Public Function GetStatusCountSingle(ByVal DFromDate As Date, ByVal DToDate As Date, ByVal Agent As String) As DataTable
        ' Returns one row per calendar day in the range for a single agent, with that agent's
        ' ticket counts in status OPN (cntopn), CLD (cntclose) and PDG (cntpend); a day with no
        ' ticket in any of these statuses has no row.
        Dim strSQL As String = ""
        Dim dtstatuscount As New DataTable
        Try
            ' The connection string is assigned on every call, just before Open, on the
            ' class-level connection that all these methods share.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The query has three UNION ALL branches, one per status; each branch puts its count
            ' in its own column and a literal 0 in the other two, so the outer SUM per tsdate
            ' folds them into one row. Example: a day with 3 OPN and 2 CLD tickets yields branch
            ' rows (3,0,0) and (0,2,0), summed to cntopn 3, cntclose 2, cntpend 0.
            strSQL += "SELECT tsdate, "
            strSQL += "  SUM(CNTOPN) cntopn, "
            strSQL += "  SUM(CNTCLOSE) cntclose, "
            strSQL += "  SUM(CNTPEND) cntpend "
            strSQL += "  FROM( "
            strSQL += "  (SELECT tsdate, "
            strSQL += "    tstatus, "
            strSQL += "    SUM(cnt) cntopn, "
            strSQL += "    0 cntclose, "
            strSQL += "    0 cntpend "
            strSQL += "  FROM "
            ' The innermost query groups on the untruncated TSD_DATE, so tickets at different
            ' times of one day come out as separate rows; the GROUP BY on the truncated tsdate
            ' just above adds them back together, e.g. counts 1 and 2 on the same day become 3.
            strSQL += "    (SELECT TRUNC(CRMTICKETS.TSD_DATE) tsdate, "
            strSQL += "      CRMTICKETSTATUS.TSC_STATUS tstatus, "
            strSQL += "      COUNT(*) cnt "
            strSQL += "    FROM CRMTICKETS, "
            strSQL += "      CRMTICKETSTATUS, "
            strSQL += "      CRMAGENTMAPPING, "
            strSQL += "      USERS "
            ' As in every query here, the Date is turned into text with the format dd/MM/yyyy
            ' and read back by TO_DATE with the mask dd/mm/yyyy. That text must come out as
            ' day/month/year, or the bound is read as another date or rejected.
            strSQL += "    WHERE TRUNC(CRMTICKETS.TSD_DATE)>= TO_DATE ('" & DFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            strSQL += "    AND TRUNC(CRMTICKETS.TSD_DATE)  <= TO_DATE ('" & DToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            ' First of three ? placeholders, one per branch; OleDb binds them by position, so the
            ' parameter list below must hold one value per placeholder in the same order.
            strSQL += "    AND Crmtickets.Ctc_Agentuscode=? "
            strSQL += "    AND CRMTICKETS.TSC_ID            = CRMTICKETSTATUS.TSC_ID "
            ' The (+) marks make these Oracle outer joins, so a ticket is still counted when it
            ' has no CRMAGENTMAPPING or USERS row.
            strSQL += "    AND CRMTICKETS.CTC_AGENTUSCODE   = CRMAGENTMAPPING.US_CODE(+) "
            strSQL += "    AND CRMAGENTMAPPING.US_CODE      =USERS.US_CODE(+) "
            strSQL += "    AND Crmticketstatus.Tsc_Id       ='OPN' "
            strSQL += "    GROUP BY CRMTICKETS.TSD_DATE, "
            strSQL += "      CRMTICKETSTATUS.TSC_STATUS "
            ' This inner ORDER BY does not decide the order of the returned rows; the final ORDER
            ' BY tsdate does.
            strSQL += "    ORDER BY TSD_DATE ASC "
            strSQL += "    ) "
            strSQL += "  GROUP BY tsdate, "
            strSQL += "    tstatus "
            strSQL += "  ) "
            ' UNION ALL lines columns up by position, so every branch must keep the order tsdate,
            ' tstatus, cntopn, cntclose, cntpend.
            strSQL += "UNION ALL "
            strSQL += "  (SELECT tsdate, "
            strSQL += "    tstatus, "
            strSQL += "    0 cntopn, "
            strSQL += "    SUM(cnt) cntclose, "
            strSQL += "    0 cntpend "
            strSQL += "  FROM "
            strSQL += "    (SELECT TRUNC(CRMTICKETS.TSD_DATE) tsdate, "
            strSQL += "      CRMTICKETSTATUS.TSC_STATUS tstatus, "
            strSQL += "      COUNT(*) cnt "
            strSQL += "    FROM CRMTICKETS, "
            strSQL += "      CRMTICKETSTATUS, "
            strSQL += "      CRMAGENTMAPPING, "
            strSQL += "      USERS "
            strSQL += "    WHERE TRUNC(CRMTICKETS.TSD_DATE)>= TO_DATE ('" & DFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            strSQL += "    AND TRUNC(CRMTICKETS.TSD_DATE)  <= TO_DATE ('" & DToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            strSQL += "    AND Crmtickets.Ctc_Agentuscode=? "
            strSQL += "    AND CRMTICKETS.TSC_ID            = CRMTICKETSTATUS.TSC_ID "
            strSQL += "    AND CRMTICKETS.CTC_AGENTUSCODE   = CRMAGENTMAPPING.US_CODE(+) "
            strSQL += "    AND CRMAGENTMAPPING.US_CODE      =USERS.US_CODE(+) "
            ' CLD branch: its count lands in cntclose, with zeros in the other two columns.
            strSQL += "    AND Crmticketstatus.Tsc_Id       ='CLD' "
            strSQL += "    GROUP BY CRMTICKETS.TSD_DATE, "
            strSQL += "      CRMTICKETSTATUS.TSC_STATUS "
            strSQL += "    ORDER BY TSD_DATE ASC "
            strSQL += "    ) "
            strSQL += "  GROUP BY tsdate, "
            strSQL += "    tstatus "
            strSQL += "  ) "
            strSQL += "UNION ALL "
            strSQL += "  (SELECT tsdate, "
            strSQL += "    tstatus, "
            strSQL += "    0 cntopn, "
            strSQL += "    0 cntclose, "
            strSQL += "    SUM(cnt) cntpend "
            strSQL += "  FROM "
            strSQL += "    (SELECT TRUNC(CRMTICKETS.TSD_DATE) tsdate, "
            strSQL += "      CRMTICKETSTATUS.TSC_STATUS tstatus, "
            strSQL += "      COUNT(*) cnt "
            strSQL += "    FROM CRMTICKETS, "
            strSQL += "      CRMTICKETSTATUS, "
            strSQL += "      CRMAGENTMAPPING, "
            strSQL += "      USERS "
            strSQL += "    WHERE TRUNC(CRMTICKETS.TSD_DATE)>= TO_DATE ('" & DFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            strSQL += "    AND TRUNC(CRMTICKETS.TSD_DATE)  <= TO_DATE ('" & DToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            strSQL += "    AND Crmtickets.Ctc_Agentuscode=? "
            strSQL += "    AND CRMTICKETS.TSC_ID            = CRMTICKETSTATUS.TSC_ID "
            strSQL += "    AND CRMTICKETS.CTC_AGENTUSCODE   = CRMAGENTMAPPING.US_CODE(+) "
            strSQL += "    AND CRMAGENTMAPPING.US_CODE      =USERS.US_CODE(+) "
            ' PDG branch: its count lands in cntpend.
            strSQL += "    AND Crmticketstatus.Tsc_Id       ='PDG' "
            strSQL += "    GROUP BY CRMTICKETS.TSD_DATE, "
            strSQL += "      CRMTICKETSTATUS.TSC_STATUS "
            strSQL += "    ORDER BY TSD_DATE ASC "
            strSQL += "    ) "
            strSQL += "  GROUP BY tsdate, "
            strSQL += "    tstatus "
            ' The outer query groups by day only and drops tstatus, which is what merges the three
            ' status rows of a day into one.
            strSQL += "  )) "
            strSQL += "GROUP BY tsdate "
            strSQL += "ORDER BY tsdate"
            _OleDbCommand.CommandText = strSQL
            ' The command object is shared across methods, so its parameter list is cleared before
            ' this query's values are added.
            _OleDbCommand.Parameters.Clear()
            ' If(Agent, String.Empty) turns a null Agent into an empty string; the three identical
            ' additions feed the OPN, CLD and PDG branches in that order.
            _OleDbCommand.Parameters.AddWithValue("?", If(Agent, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("?", If(Agent, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("?", If(Agent, String.Empty))
            ' DataTable.Load reads every row from the reader, and the Using block closes the
            ' reader before the table is returned.
            Using rdr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtstatuscount.Load(rdr)
            End Using
            ' Returning from inside Try still runs the Finally block, after the table already
            ' holds all rows.
            Return dtstatuscount
        Catch ex As Exception
            ' Only a transaction stored in the shared _oleDbTrans field and still tied to a
            ' connection is rolled back; this query starts no transaction itself.
            If _oleDbTrans IsNot Nothing AndAlso _oleDbTrans.Connection IsNot Nothing Then _oleDbTrans.Rollback()
            ' The log entry names the declaring type and method and includes the raw URL from
            ' HttpContext.Current.Request, so this path relies on running within a web request.
            _appSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers receive a new Exception carrying only the message; the original exception
            ' object goes only to the log.
            Throw New System.Exception(ex.Message)
        Finally
            ' Both shared objects are disposed on every exit, whether the query returned or threw.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region

#Region "Get status count based on date for all agents"

    'this Function return the All Agent Status Counts based on FromDate and ToDate
    Public Function GetStatusCountAllAgents(ByVal DFromDate As Date, ByVal DToDate As Date) As DataTable

        ' Returns one row per agent for the date range, with uname, uscode and counts summed over
        ' all days: opn for OPN, pend for PDG and CLOSE for CLD.
        Dim strSQL As String = ""
        Dim dtstatuscount As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' Same three-branch layout as GetStatusCountSingle, but grouped by agent instead of by
            ' day; the outer SUM per usc_name and uscode merges the branch rows. Example: an agent
            ' with 4 OPN and 1 CLD tickets gives rows (4,0,0) and (0,0,1), summed to opn 4, pend
            ' 0, CLOSE 1.
            strSQL += "SELECT usc_name uname, "
            strSQL += "  uscode, "
            strSQL += "  SUM(OPEN) opn, "
            strSQL += "  SUM(pending) pend, "
            strSQL += "  SUM(CLOSE) CLOSE "
            strSQL += "FROM( "
            strSQL += "  (SELECT usc_name, "
            strSQL += "    status, "
            strSQL += "    uscode, "
            strSQL += "    SUM(cnt) OPEN, "
            strSQL += "    0 pending, "
            strSQL += "    0 CLOSE "
            strSQL += "  FROM "
            strSQL += "    (SELECT CRMTICKETS.TSD_DATE, "
            strSQL += "      CRMTICKETS.CTC_AGENTUSCODE uscode, "
            strSQL += "      CRMTICKETS.TSC_ID, "
            strSQL += "      Crmticketstatus.Tsc_Status status, "
            strSQL += "      Users.Usc_Name, "
            strSQL += "      COUNT(*) cnt "
            strSQL += "    FROM CRMTICKETS, "
            strSQL += "      USERS, "
            strSQL += "      CRMTICKETSTATUS "
            ' A plain inner join to USERS, unlike the outer joins in GetStatusCountSingle, so
            ' tickets whose agent code has no USERS row are left out of every count.
            strSQL += "    WHERE Crmtickets.Ctc_Agentuscode=Users.Us_Code "
            strSQL += "    AND Crmtickets.Tsc_Id           =Crmticketstatus.Tsc_Id "
            strSQL += "    AND Crmticketstatus.Tsc_Id      ='OPN' "
            strSQL += "    AND TRUNC(CRMTICKETS.TSD_DATE) >= TO_DATE ('" & DFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            strSQL += "    AND TRUNC(CRMTICKETS.TSD_DATE) <= TO_DATE ('" & DToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            ' Grouping first on the full TSD_DATE gives one count per date-time, agent and status;
            ' the middle GROUP BY on usc_name, status and uscode sums these per agent and status.
            strSQL += "    GROUP BY CRMTICKETS.TSD_DATE, "
            strSQL += "      CRMTICKETS.CTC_AGENTUSCODE, "
            strSQL += "      CRMTICKETS.TSC_ID, "
            strSQL += "      Crmticketstatus.Tsc_Status, "
            strSQL += "      Users.Usc_Name "
            strSQL += "    ) "
            strSQL += "  GROUP BY usc_name, "
            strSQL += "    status, "
            strSQL += "    uscode "
            strSQL += "  ) "
            strSQL += "UNION ALL "
            strSQL += "  (SELECT usc_name, "
            strSQL += "    status, "
            strSQL += "    uscode, "
            strSQL += "    0 OPEN, "
            strSQL += "    SUM(cnt) pending, "
            strSQL += "    0 CLOSE "
            strSQL += "  FROM "
            strSQL += "    (SELECT CRMTICKETS.TSD_DATE, "
            strSQL += "      CRMTICKETS.CTC_AGENTUSCODE uscode, "
            strSQL += "      CRMTICKETS.TSC_ID, "
            strSQL += "      Crmticketstatus.Tsc_Status status, "
            strSQL += "      Users.Usc_Name, "
            strSQL += "      COUNT(*) cnt "
            strSQL += "    FROM CRMTICKETS, "
            strSQL += "      USERS, "
            strSQL += "      CRMTICKETSTATUS "
            strSQL += "    WHERE Crmtickets.Ctc_Agentuscode=Users.Us_Code "
            strSQL += "    AND Crmtickets.Tsc_Id           =Crmticketstatus.Tsc_Id "
            ' Pending branch: its count sits in the second count column, which lines up by
            ' position with the pending column of the other branches.
            strSQL += "    AND Crmticketstatus.Tsc_Id      ='PDG' "
            strSQL += "    AND TRUNC(CRMTICKETS.TSD_DATE) >= TO_DATE ('" & DFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            strSQL += "    AND TRUNC(CRMTICKETS.TSD_DATE) <= TO_DATE ('" & DToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            strSQL += "    GROUP BY CRMTICKETS.TSD_DATE, "
            strSQL += "      CRMTICKETS.CTC_AGENTUSCODE, "
            strSQL += "      CRMTICKETS.TSC_ID, "
            strSQL += "      Crmticketstatus.Tsc_Status, "
            strSQL += "      Users.Usc_Name "
            strSQL += "    ) "
            strSQL += "  GROUP BY usc_name, "
            strSQL += "    status, "
            strSQL += "    uscode "
            strSQL += "  ) "
            strSQL += "UNION ALL "
            strSQL += "  (SELECT usc_name, "
            strSQL += "    status, "
            strSQL += "    uscode, "
            strSQL += "    0 OPEN, "
            strSQL += "    0 pending, "
            strSQL += "    SUM(cnt) CLOSE "
            strSQL += "  FROM "
            strSQL += "    (SELECT CRMTICKETS.TSD_DATE, "
            strSQL += "      CRMTICKETS.CTC_AGENTUSCODE uscode, "
            strSQL += "      CRMTICKETS.TSC_ID, "
            strSQL += "      Crmticketstatus.Tsc_Status status, "
            strSQL += "      Users.Usc_Name, "
            strSQL += "      COUNT(*) cnt "
            strSQL += "    FROM CRMTICKETS, "
            strSQL += "      USERS, "
            strSQL += "      CRMTICKETSTATUS "
            strSQL += "    WHERE Crmtickets.Ctc_Agentuscode=Users.Us_Code "
            strSQL += "    AND Crmtickets.Tsc_Id           =Crmticketstatus.Tsc_Id "
            strSQL += "    AND Crmticketstatus.Tsc_Id      ='CLD' "
            strSQL += "    AND TRUNC(CRMTICKETS.TSD_DATE) >= TO_DATE ('" & DFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            strSQL += "    AND TRUNC(CRMTICKETS.TSD_DATE) <= TO_DATE ('" & DToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            strSQL += "    GROUP BY CRMTICKETS.TSD_DATE, "
            strSQL += "      CRMTICKETS.CTC_AGENTUSCODE, "
            strSQL += "      CRMTICKETS.TSC_ID, "
            strSQL += "      Crmticketstatus.Tsc_Status, "
            strSQL += "      Users.Usc_Name "
            strSQL += "    ) "
            strSQL += "  GROUP BY usc_name, "
            strSQL += "    status, "
            strSQL += "    uscode "
            strSQL += "  )) "
            ' With no ORDER BY, the row order is left to the database; an agent with no OPN, PDG
            ' or CLD ticket in range produces no row.
            strSQL += "GROUP BY usc_name, "
            strSQL += "  uscode"
            ' Both dates are written into the SQL text, so this query binds no parameters.
            _OleDbCommand.CommandText = strSQL
            Using rdr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtstatuscount.Load(rdr)
            End Using
            Return dtstatuscount
        Catch ex As Exception
            If _oleDbTrans IsNot Nothing AndAlso _oleDbTrans.Connection IsNot Nothing Then _oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function
#End Region

#Region "This Function Is Used To Get Agent Wise Issue Graph Details"
    'this function used for get agent wise issue graph details

    Public Function GetAgentIssueGraphDtl(ByVal DFromDate As Date, ByVal DToDate As Date, ByVal Agent As String) As DataTable
        ' Returns, for one agent and the date range, one row per issue option with issno, issue
        ' text and cnt, the number of that agent's tickets of any status, largest cnt first.
        Dim Str As String = ""
        Dim dtAgentIssue As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Str += "SELECT issno, "
            Str += "  issue, "
            Str += "  SUM(cntissue) cnt "
            Str += " FROM "
            ' The inner query counts tickets per date-time and option; the outer GROUP BY on issno
            ' and issue adds those counts, e.g. 2 tickets on one day and 1 on another under the
            ' same option give cnt 3.
            Str += "  (SELECT crmtickets.tsd_date dt, "
            Str += "    Crmtickets.Pfop_Slno issno, "
            Str += "    Pfoptions.Pfc_Option issue, "
            Str += "    COUNT(*) cntissue "
            Str += "  FROM crmtickets, "
            Str += "    pfoptions "
            ' Inner join to PFOPTIONS, so a ticket whose PFOP_SLNO has no option row is not
            ' counted.
            Str += "  WHERE Crmtickets.Pfop_Slno    =Pfoptions.Pfop_Slno "
            Str += "    AND TRUNC(CRMTICKETS.TSD_DATE) >= TO_DATE ('" & DFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            Str += "    AND TRUNC(CRMTICKETS.TSD_DATE) <= TO_DATE ('" & DToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            ' The one placeholder here is bound to the agent code below; no status filter applies,
            ' so every status counts.
            Str += "  AND Crmtickets.Ctc_Agentuscode=? "
            Str += "  GROUP BY crmtickets.tsd_date, "
            Str += "    Crmtickets.Pfop_Slno, "
            Str += "    Pfoptions.Pfc_Option "
            Str += "  ) "
            Str += " GROUP BY issno, "
            Str += "  issue "
            ' Rows with equal cnt have no defined order among themselves.
            Str += " ORDER BY cnt DESC"
            _OleDbCommand.CommandText = Str
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(Agent, String.Empty))
            Using rdr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtAgentIssue.Load(rdr)
            End Using
            Return dtAgentIssue
        Catch ex As Exception
            ' The failure path is the same as in the other methods: roll back a live shared
            ' transaction, log, then rethrow with the message only.
            If _oleDbTrans IsNot Nothing AndAlso _oleDbTrans.Connection IsNot Nothing Then _oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region

#Region "This Function Is Used To Get Agent Wise Issue DepartmentWise Details"

    ''' <summary>
    ''' Returns, for one agent and the date range, ticket counts per FBGROUP entry as grdesc,
    ''' gralias and depcnt, largest count first; a ticket whose GR_CODE matches no FBGROUP row is
    ''' not counted.
    ''' </summary>
    Public Function GetAgentDeptWise(ByVal DFromDate As Date, ByVal DToDate As Date, ByVal Agent As String) As DataTable
        Dim dtAgntDept As New DataTable
        Dim Str As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Str += "SELECT grdesc, "
            Str += "  gralias, "
            Str += "  SUM(cnt) depcnt "
            Str += "FROM "
            ' TSD_DATE and grcode appear in the inner GROUP BY but not in the outer one, so they
            ' only split the inner counts, which the outer SUM adds back together.
            Str += "  (SELECT crmtickets.TSD_DATE dt, "
            Str += "    crmtickets.GR_CODE grcode, "
            Str += "    Fbgroup.Grc_Desc grdesc, "
            Str += "    Fbgroup.GRC_ALIAS gralias, "
            Str += "    COUNT(*) cnt "
            Str += "  FROM crmtickets, "
            Str += "    FBGROUP "
            Str += "  WHERE Crmtickets.Gr_Code      =Fbgroup.Gr_Code "
            Str += "    AND TRUNC(CRMTICKETS.TSD_DATE) >= TO_DATE ('" & DFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            Str += "    AND TRUNC(CRMTICKETS.TSD_DATE) <= TO_DATE ('" & DToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            Str += "  AND Crmtickets.Ctc_Agentuscode=? "
            Str += "  GROUP BY crmtickets.TSD_DATE, "
            Str += "    crmtickets.GR_CODE, "
            Str += "    Fbgroup.GRC_ALIAS, "
            Str += "    Fbgroup.Grc_Desc "
            Str += "  ) "
            ' The outer query groups only by description and alias, so two group codes that share
            ' both values are reported as one row with their counts added.
            Str += "GROUP BY grdesc, "
            Str += "  gralias "
            Str += "ORDER BY depcnt DESC"
            _OleDbCommand.CommandText = Str
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(Agent, String.Empty))
            Using rdr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtAgntDept.Load(rdr)
            End Using
            Return dtAgntDept
        Catch ex As Exception
            If _oleDbTrans IsNot Nothing AndAlso _oleDbTrans.Connection IsNot Nothing Then _oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

#Region "This Function Is Used To Get Agent Wise Issue GroupWise Details"

    ''' <summary>
    ''' Returns, for one agent and the date range, ticket counts per FBSUBGROUP description as
    ''' sgdesc and cnt, largest first; a ticket whose SG_CODE matches no FBSUBGROUP row is left out.
    ''' </summary>
    Public Function GetAgentGroupdetl(ByVal DFromDate As Date, ByVal DToDate As Date, ByVal Agent As String) As DataTable
        Dim dtAgntGrp As New DataTable
        Dim Str As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Str += "SELECT sgdesc, "
            Str += "  SUM(cnt) cnt "
            Str += "FROM "
            Str += "  (SELECT crmtickets.Tsd_Date tdate, "
            Str += "    crmtickets.SG_CODE sgcode, "
            Str += "    Fbsubgroup.Sgc_Desc sgdesc, "
            Str += "    COUNT(*) cnt "
            Str += "  FROM crmtickets, "
            Str += "    FBSUBGROUP "
            Str += "  WHERE crmtickets.SG_CODE      =FBSUBGROUP.sg_code "
            Str += "    AND TRUNC(CRMTICKETS.TSD_DATE) >= TO_DATE ('" & DFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            Str += "    AND TRUNC(CRMTICKETS.TSD_DATE) <= TO_DATE ('" & DToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            Str += "  AND Crmtickets.Ctc_Agentuscode=? "
            Str += "  GROUP BY crmtickets.Tsd_Date, "
            Str += "    crmtickets.SG_CODE, "
            Str += "    Fbsubgroup.Sgc_Desc "
            Str += "  ) "
            ' Grouping by sgdesc alone merges subgroups that share a description, e.g. two codes
            ' with 3 and 4 tickets give one row with cnt 7.
            Str += "GROUP BY sgdesc "
            Str += "ORDER BY cnt DESC"
            _OleDbCommand.CommandText = Str
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(Agent, String.Empty))
            Using rdr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtAgntGrp.Load(rdr)
            End Using
            Return dtAgntGrp
        Catch ex As Exception
            If _oleDbTrans IsNot Nothing AndAlso _oleDbTrans.Connection IsNot Nothing Then _oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

#Region "This Function Is Used To View the Department Graph - All"
    'this function is used for view the department graph - all
    Public Function GetDeptGraphAll(ByVal DFromDt As Date, ByVal DToDt As Date) As DataTable
        ' Returns one row per FBGROUP group across all agents in the date range, with grdesc,
        ' GR_CODE and ticket counts cntopn for OPN, cntpend for PDG and cntclose for CLD.
        Dim Str As String = ""
        Dim dtDeptGraphAll As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' Unlike the other union queries, each branch applies COUNT(*) directly, grouped by
            ' group code and status, with no nested subquery; the outer SUM per GRC_DESC and
            ' GR_CODE merges the branch rows of a group. Example: a group with 5 OPN and 2 PDG
            ' tickets gives (5,0,0) and (0,2,0), summed to 5, 2, 0.
            Str += "SELECT GRC_DESC grdesc, "
            Str += "  GR_CODE, "
            Str += "  SUM(cntopn) cntopn, "
            Str += "  SUM(cntpend) cntpend, "
            Str += "  SUM(cntclose) cntclose "
            Str += "FROM( "
            Str += "  (SELECT crmtickets.GR_CODE, "
            Str += "    FBGROUP.GRC_DESC, "
            Str += "    crmtickets.TSC_ID, "
            Str += "    CRMTICKETSTATUS.TSC_STATUS, "
            Str += "    COUNT(*) cntopn, "
            Str += "    0 cntpend, "
            Str += "    0 cntclose "
            Str += "  FROM crmtickets, "
            Str += "    CRMTICKETSTATUS, "
            Str += "    FBGROUP "
            ' Inner joins to FBGROUP and CRMTICKETSTATUS, so a ticket without a matching group or
            ' status row is not counted; no agent filter applies.
            Str += "  WHERE crmtickets.GR_CODE        =FBGROUP.GR_CODE "
            Str += "  AND crmtickets.TSC_ID           =CRMTICKETSTATUS.TSC_ID "
            Str += "  AND Crmticketstatus.Tsc_Id      ='OPN' "
            Str += "  AND TRUNC(CRMTICKETS.TSD_DATE) >= TO_DATE ('" & DFromDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            Str += "  AND TRUNC(CRMTICKETS.TSD_DATE) <= TO_DATE ('" & DToDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            ' The filter fixes TSC_ID to a single value, so grouping on it adds no further split
            ' within a branch.
            Str += "  GROUP BY crmtickets.GR_CODE, "
            Str += "    FBGROUP.GRC_DESC, "
            Str += "    crmtickets.TSC_ID, "
            Str += "    CRMTICKETSTATUS.TSC_STATUS "
            Str += "  ) "
            Str += "UNION ALL "
            Str += "  (SELECT crmtickets.GR_CODE, "
            Str += "    FBGROUP.GRC_DESC, "
            Str += "    crmtickets.TSC_ID, "
            Str += "    CRMTICKETSTATUS.TSC_STATUS, "
            Str += "    0 cntopn, "
            Str += "    COUNT(*) cntpend, "
            Str += "    0 cntclose "
            Str += "  FROM crmtickets, "
            Str += "    CRMTICKETSTATUS, "
            Str += "    FBGROUP "
            Str += "  WHERE crmtickets.GR_CODE        =FBGROUP.GR_CODE "
            Str += "  AND crmtickets.TSC_ID           =CRMTICKETSTATUS.TSC_ID "
            Str += "  AND Crmticketstatus.Tsc_Id      ='PDG' "
            Str += "  AND TRUNC(CRMTICKETS.TSD_DATE) >= TO_DATE ('" & DFromDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            Str += "  AND TRUNC(CRMTICKETS.TSD_DATE) <= TO_DATE ('" & DToDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            Str += "  GROUP BY crmtickets.GR_CODE, "
            Str += "    FBGROUP.GRC_DESC, "
            Str += "    crmtickets.TSC_ID, "
            Str += "    CRMTICKETSTATUS.TSC_STATUS "
            Str += "  ) "
            Str += "UNION ALL "
            Str += "  (SELECT crmtickets.GR_CODE, "
            Str += "    FBGROUP.GRC_DESC, "
            Str += "    crmtickets.TSC_ID, "
            Str += "    CRMTICKETSTATUS.TSC_STATUS, "
            Str += "    0 cntopn, "
            Str += "    0 cntpend, "
            Str += "    COUNT(*) cntclose "
            Str += "  FROM crmtickets, "
            Str += "    CRMTICKETSTATUS, "
            Str += "    FBGROUP "
            Str += "  WHERE crmtickets.GR_CODE        =FBGROUP.GR_CODE "
            Str += "  AND crmtickets.TSC_ID           =CRMTICKETSTATUS.TSC_ID "
            Str += "  AND Crmticketstatus.Tsc_Id      ='CLD' "
            Str += "  AND TRUNC(CRMTICKETS.TSD_DATE) >= TO_DATE ('" & DFromDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            Str += "  AND TRUNC(CRMTICKETS.TSD_DATE) <= TO_DATE ('" & DToDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            Str += "  GROUP BY crmtickets.GR_CODE, "
            Str += "    FBGROUP.GRC_DESC, "
            Str += "    crmtickets.TSC_ID, "
            Str += "    CRMTICKETSTATUS.TSC_STATUS "
            Str += "  )) "
            ' A group with no ticket in these three statuses produces no row, and with no ORDER BY
            ' the row order is left to the database.
            Str += "GROUP BY GRC_DESC, "
            Str += "  GR_CODE"
            ' As in GetStatusCountAllAgents, the dates are the only inputs and sit in the SQL
            ' text, so nothing is bound before execution.
            _OleDbCommand.CommandText = Str
            Using rdr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtDeptGraphAll.Load(rdr)
            End Using
            Return dtDeptGraphAll
        Catch ex As Exception
            If _oleDbTrans IsNot Nothing AndAlso _oleDbTrans.Connection IsNot Nothing Then _oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception(ex.Message)
        Finally
            ' The shared command and connection are disposed here as well, on success and on
            ' failure.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function
#End Region

End Class
