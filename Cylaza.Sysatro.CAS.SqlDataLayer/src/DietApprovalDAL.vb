' Reads and updates patient diet bookings for the approval screens through an OleDb connection to
' an Oracle-style database. Each public method opens its own connection from AppSettings and
' builds SQL by concatenation. Values go in through positional "?" parameters, so parameters must
' be added in the same order as their placeholders appear. The session supplies the hospital code
' (hoCode) and the acting user (UserCode). On any exception the method logs through
' AppSettings.SaveTextToFile and returns Nothing or False instead of throwing, so callers must
' check the result.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Web.HttpContext

''' <summary>
''' Holds no state between calls; every method creates, uses and disposes its own connection,
''' command and AppSettings instance.
''' </summary>
Public Class DietApprovalDAL
    ''' <summary>
    ''' Returns one row per uncancelled patient ("P") diet booking of the current hospital, approved
    ''' or pending depending on _DietStatus, optionally narrowed by nursing stations and date range;
    ''' returns Nothing if any step fails.
    ''' </summary>
    Public Function LoadDietApprovalList(Optional ByVal _Nscode As String = "",
                                Optional ByVal FromDate As DateTime = #12:00:00 AM#, Optional ByVal ToDate As DateTime = #12:00:00 AM#, Optional ByVal spstatus As String = "", Optional ByVal _DietStatus As String = "") As DataTable
        Dim Conn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim dsRes As New DataTable
        ' AppSettings provides both the connection string and the error logger used in the Catch
        ' block.
        Dim _AppSett As New AppSettings
        Dim sqlstr As String = ""
        Try
            Conn.ConnectionString = _AppSett.GetConnectionString()
            Conn.Open()
            Cmd.Connection = Conn
            ' The name is built by stripping dots from the salutation alias and re-adding ". "
            ' before the patient name, then INITCAP; an alias of "dr." becomes "Dr. " followed by
            ' the capitalised name.
            sqlstr = " SELECT initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || IPADMISS.PTC_PTNAME) PTC_PTNAME, "
            sqlstr = sqlstr & "         dietbookingmast.db_slno, "
            sqlstr = sqlstr & "         dbc_approval, "
            sqlstr = sqlstr & "         dietbookingmast.pt_no, "
            sqlstr = sqlstr & "         dietbookingmast.ip_no, "
            sqlstr = sqlstr & "         NVL(dietbookingmast.DBN_TOTALCALORY,'') DBN_TOTALCALORY, "
            sqlstr = sqlstr & "         usc_approved, "
            sqlstr = sqlstr & "         dbd_date, "
            sqlstr = sqlstr & "         ou_code, "
            sqlstr = sqlstr & "         ipadmiss.bd_code, "
            ' Constant 'N' on every row, giving the caller a per-row flag column that it can
            ' change.
            sqlstr = sqlstr & "         'N' mark, "
            sqlstr = sqlstr & "         dbc_type, "
            sqlstr = sqlstr & "         ipadmiss.IPD_DATE,"
            sqlstr = sqlstr & "         NVL(DBC_DIETTYPE,'U') DBC_DIETTYPE, "
            sqlstr = sqlstr & "         DBC_REMARKS, "
            sqlstr = sqlstr & "         DBC_DIETCHANGE, "
            sqlstr = sqlstr & "         BDC_NO, "
            ' The advance view is outer-joined, so bookings with no advance row still appear, with
            ' NVL turning the missing amounts into 0.
            sqlstr = sqlstr & "          BDC_NO,NVL(vw_pathtadvance.ADVANCE,0) ADVANCE,"
            sqlstr = sqlstr & "          NVL(vw_pathtadvance.BALANCE,0) BALANCE,"
            sqlstr = sqlstr & "          NVL(vw_pathtadvance.REFUND,0) REFUND,"
            sqlstr = sqlstr & "          NVL(vw_pathtadvance.SETTLED,0) SETTLED,"
            ' Correlated count of all detail rows for the booking, taken without the cancel and
            ' stop filters applied to the outer query.
            sqlstr = sqlstr & "         (select count(*) from dietbookingdetl where dietbookingdetl.db_slno = dietbookingmast.DB_SLNO) DietDetlCount, "
            sqlstr = sqlstr & "    Patient.PTC_PATIENTIMAGENAME PatientPhoto"
            sqlstr = sqlstr & "    FROM dietbookingmast, "
            sqlstr = sqlstr & "         SALUTATION, "
            sqlstr = sqlstr & "         ipadmiss, "
            sqlstr = sqlstr & "         dietbookingdetl, "
            sqlstr = sqlstr & "         bed,vw_pathtadvance,Patient "
            ' Old-style comma joins: these predicates define the joins, and the detail join
            ' multiplies rows per booking until the GROUP BY below collapses them.
            sqlstr = sqlstr & "   WHERE     ipadmiss.ip_no = dietbookingmast.ip_no "
            sqlstr = sqlstr & "   And     ipadmiss.pt_no = Patient.pt_no "
            sqlstr = sqlstr & "         AND bed.bd_code = ipadmiss.BD_CODE "
            sqlstr = sqlstr & "         AND SALUTATION.SA_CODE = ipadmiss.SA_CODE  "
            sqlstr = sqlstr & "         AND dietbookingdetl.db_slno = dietbookingmast.db_slno "
            ' Cancelled bookings are excluded; a null cancel flag counts as not cancelled.
            sqlstr = sqlstr & "         AND NVL(dietbookingmast.dbc_cancel,'N') = 'N' "

            ' "A" selects approved bookings; any other value, including the default empty string,
            ' selects bookings whose approval flag is 'N' or null.
            If _DietStatus = "A" Then
                sqlstr = sqlstr & "         AND NVL(dietbookingmast.dbc_approval,'N') = 'Y' "
            Else
                sqlstr = sqlstr & "         AND NVL(dietbookingmast.dbc_approval,'N') = 'N' "
            End If

            sqlstr = sqlstr & "         AND NVL(dietbookingdetl.dbc_cancel,'N') = 'N' "
            sqlstr = sqlstr & "         AND dbc_type = 'P' "
            sqlstr = sqlstr & "         And dietbookingmast.DMC_MHCODE = ?"
            ' This must be the first parameter added, because its "?" is the first placeholder in
            ' the SQL; the station placeholders come after it.
            Cmd.Parameters.AddWithValue("@hoCode", HttpContext.Current.Session("hoCode") & "")
            sqlstr = sqlstr & "         AND nvl(dietbookingdetl.DBC_STOP, 'N') = 'N' "
            ' The (+) makes the advance view an outer join on IP number.
            sqlstr = sqlstr & "         AND dietbookingmast.ip_no=vw_pathtadvance.IP_NO(+)"
            If Not String.IsNullOrEmpty(_Nscode) Then
                ' Placeholders and their parameters are added together here, after hoCode, keeping
                ' positional order intact.
                sqlstr = sqlstr & "         AND bed.ns_code IN(" & AddInListParameters(Cmd, _Nscode, "@NsCode") & ") "
            End If
            ' The optional default is DateTime.MinValue, so the date filter is applied only when
            ' the caller passes a real FromDate; ToDate is then assumed to be set as well.
            If FromDate > #12:00:00 AM# Then


                ' Empty spstatus keeps the range exactly FromDate 00:00:00 to ToDate 23:59:59.
                If spstatus = "" Then

                    sqlstr = sqlstr & " AND dbd_date  BETWEEN "
                    sqlstr = sqlstr & " TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
                    sqlstr = sqlstr & " TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                Else
                    ' Any non-empty spstatus widens the upper bound by three days: a ToDate of day
                    ' D gives an upper bound of day D+3 at 23:59:59.
                    sqlstr = sqlstr & " AND dbd_date BETWEEN "
                    sqlstr = sqlstr & " TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
                    sqlstr = sqlstr & " TO_DATE ('" & ToDate.AddDays(3).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')  "
                End If
            End If


            ' Grouping on every non-aggregate column collapses the repeated rows produced by the
            ' detail join, leaving one row per booking.
            sqlstr = sqlstr & " GROUP BY dietbookingmast.db_slno, "
            sqlstr = sqlstr & "          SALUTATION.SAC_ALIAS, "
            sqlstr = sqlstr & "         ipadmiss.ptc_ptname, "
            sqlstr = sqlstr & "         dietbookingmast.pt_no, "
            sqlstr = sqlstr & "         dietbookingmast.ip_no, "
            sqlstr = sqlstr & "         dietbookingmast.DBN_TOTALCALORY, "
            sqlstr = sqlstr & "         dbc_approval, "
            sqlstr = sqlstr & "         usc_approved, "
            sqlstr = sqlstr & "         dbd_date, "
            sqlstr = sqlstr & "         ou_code, "
            sqlstr = sqlstr & "         ipadmiss.bd_code, "
            sqlstr = sqlstr & "         dbc_type, "
            sqlstr = sqlstr & "         ipadmiss.IPD_DATE, "
            sqlstr = sqlstr & "         DBC_DIETTYPE, "
            sqlstr = sqlstr & "         DBC_REMARKS, "
            sqlstr = sqlstr & "         DBC_DIETCHANGE, "
            sqlstr = sqlstr & "         BDC_NO,ADVANCE,BALANCE,REFUND,SETTLED,Patient.PTC_PATIENTIMAGENAME "
            sqlstr = sqlstr & "ORDER BY dbd_date ASC "


            Cmd.CommandText() = sqlstr
            ' DataTable.Load consumes the reader; the Using closes it before the connection is
            ' disposed in Finally.
            Using Dr As OleDb.OleDbDataReader = Cmd.ExecuteReader()
                dsRes.Load(Dr)
            End Using
            Return dsRes
        Catch ex As Exception
            _AppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on success and failure alike, releasing the connection even when Return Nothing
            ' is taken.
            Cmd.Dispose()
            Conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists the food lines of one pending or approved patient booking, including each line's
    ''' diet-group description; returns Nothing on failure.
    ''' </summary>
    Public Function LoadDietDetl(ByVal _Dbslno As String, Optional ByVal _DietStatus As String = "") As DataTable
        Dim Conn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim dsRes As New DataTable
        Dim _AppSett As New AppSettings
        Dim sqlStr As String = ""
        Try
            Conn.ConnectionString = _AppSett.GetConnectionString()
            Conn.Open()
            Cmd.Connection = Conn
            ' First half of a UNION ALL: detail rows with no specific food item (DB_FICODE null)
            ' are expanded into the component foods of their diet composition, with Extra_Item
            ' left empty.
            sqlStr = "  SELECT dietbookingdetl.db_slno, "
            sqlStr = sqlStr & "         dietbookingdetl.dt_code, "
            sqlStr = sqlStr & "         dietbookingdetl.db_ficode, "
            sqlStr = sqlStr & "         dietbookingdetl.cs_code, "
            sqlStr = sqlStr & "         dietcompdetl.fi_code, "
            sqlStr = sqlStr & "         dietcompdetl.dcn_qty, "
            sqlStr = sqlStr & "         dbc_approval, "
            sqlStr = sqlStr & "         dietcomp.dc_code, "
            sqlStr = sqlStr & "         FOODITEM.FIC_DESC, "
            sqlStr = sqlStr & "         CSC_DESC,DTC_DESC, "
            sqlStr = sqlStr & "       '' Extra_Item, "
            sqlStr = sqlStr & "       NVL(DBC_STOP,'N') DBC_STOP, "
            sqlStr = sqlStr & "       DietGroup.DGC_DESC "
            sqlStr = sqlStr & "    FROM dietbookingdetl, "
            sqlStr = sqlStr & "         dietbookingmast, "
            sqlStr = sqlStr & "         dietcomp, "
            sqlStr = sqlStr & "         dietcompdetl, "
            sqlStr = sqlStr & "         FOODITEM, "
            sqlStr = sqlStr & "         CanSupplytime, "
            sqlStr = sqlStr & "         DietType, "
            sqlStr = sqlStr & "         DietGroup "
            ' The composition is matched on both diet type and supply time (CS_CODE), so the same
            ' diet type can expand into different foods at different supply times.
            sqlStr = sqlStr & "   WHERE     dietbookingdetl.dt_code = dietcomp.dt_code(+) "
            sqlStr = sqlStr & "         AND dietbookingdetl.db_slno = dietbookingmast.db_slno "
            sqlStr = sqlStr & "         AND dietcomp.dc_code = dietcompdetl.dc_code(+) "
            sqlStr = sqlStr & "         AND dietbookingdetl.CS_CODE = dietcomp.CS_CODE(+) "
            sqlStr = sqlStr & "         AND dietcomp.CS_CODE = CanSupplytime.CS_CODE(+) "
            sqlStr = sqlStr & "         AND dietcompdetl.fi_code = FOODITEM.fi_code(+) "
            sqlStr = sqlStr & "         AND dietcomp.dt_code = DietType.dt_code(+) "
            ' A line is kept if it is not cancelled, or if it is marked stopped even when
            ' cancelled, so stopped items still show.
            sqlStr = sqlStr & "         AND(NVL(dietbookingdetl.dbc_cancel,'N') = 'N'  OR  NVL(dietbookingdetl.DBC_STOP,'N') = 'Y') "
            ' The (+) on the status filter keeps it inside the outer join, so only active
            ' compositions are joined rather than rows being removed.
            sqlStr = sqlStr & "         AND dietcomp.dcc_status(+) = 'Y' "
            sqlStr = sqlStr & "         AND dietbookingdetl.DBC_TYPE = 'P' "
            ' Both halves of the union filter on the same booking number, so the value is bound
            ' twice, once per placeholder in order.
            sqlStr = sqlStr & "         AND dietbookingdetl.db_slno = ?"
            Cmd.Parameters.AddWithValue("@DbSlno1", _Dbslno & "")

            ' Same approval switch as the list query: "A" means approved, anything else means
            ' pending.
            If _DietStatus = "A" Then
                sqlStr = sqlStr & "       AND NVL (dietbookingmast.dbc_approval, 'N') = 'Y' "
            Else
                sqlStr = sqlStr & "       AND NVL (dietbookingmast.dbc_approval, 'N') = 'N' "
            End If

            sqlStr = sqlStr & "         AND dietbookingdetl.DB_FICODE is null "
            sqlStr = sqlStr & "         AND dietbookingdetl.DG_Code=DietGroup.DG_CODE "
            ' This group join carries no (+), so in this half a row is returned only when a
            ' composition with a matching diet group was joined.
            sqlStr = sqlStr & "         AND dietcomp.DG_Code=DietGroup.DG_CODE "
            ' UNION ALL keeps duplicates; both halves select the same column count in the same
            ' order.
            sqlStr = sqlStr & "  UNION ALL "

            ' Second half: detail rows that name a single food item directly, using the line's own
            ' quantity and marked Extra_Item 'Y'.
            sqlStr = sqlStr & "  SELECT dietbookingdetl.db_slno, "
            sqlStr = sqlStr & "       dietbookingdetl.dt_code, "
            sqlStr = sqlStr & "       dietbookingdetl.db_ficode, "
            sqlStr = sqlStr & "       dietbookingdetl.cs_code, "
            sqlStr = sqlStr & "       '' fi_code, "
            sqlStr = sqlStr & "       dietbookingdetl.dbn_qty dcn_qty, "
            sqlStr = sqlStr & "       dbc_approval, "
            sqlStr = sqlStr & "       '' dc_code, "
            sqlStr = sqlStr & "       FOODITEM.FIC_DESC, "
            sqlStr = sqlStr & "       CSC_DESC, "
            sqlStr = sqlStr & "       '' DTC_DESC, "
            sqlStr = sqlStr & "       'Y' Extra_Item, "
            sqlStr = sqlStr & "       NVL(DBC_STOP,'N') DBC_STOP,DGC_DESC "
            sqlStr = sqlStr & "  FROM dietbookingdetl, "
            sqlStr = sqlStr & "       dietbookingmast, "
            sqlStr = sqlStr & "       FOODITEM, "
            sqlStr = sqlStr & "       CanSupplytime, "
            sqlStr = sqlStr & "       DietGroup "
            sqlStr = sqlStr & " WHERE     dietbookingmast.db_slno = dietbookingdetl.db_slno "
            sqlStr = sqlStr & "       AND dietbookingdetl.CS_CODE = CanSupplytime.CS_CODE "
            sqlStr = sqlStr & "       AND dietbookingdetl.db_ficode = FOODITEM.fi_code "
            sqlStr = sqlStr & "       AND dietbookingdetl.DBC_TYPE = 'P' "
            sqlStr = sqlStr & "       AND dietbookingdetl.db_slno = ?"
            ' Bound second because its placeholder comes after the first half's placeholder in the
            ' final SQL text.
            Cmd.Parameters.AddWithValue("@DbSlno2", _Dbslno & "")
            sqlStr = sqlStr & "        AND( NVL (dietbookingdetl.dbc_cancel, 'N') = 'N'  OR  NVL (dietbookingdetl.DBC_STOP, 'N') = 'Y') "
            If _DietStatus = "A" Then
                sqlStr = sqlStr & "       AND NVL (dietbookingmast.dbc_approval, 'N') = 'Y' "
            Else
                sqlStr = sqlStr & "       AND NVL (dietbookingmast.dbc_approval, 'N') = 'N' "
            End If
            sqlStr = sqlStr & "       AND dietbookingdetl.dg_code = DietGroup.DG_CODE "
            ' The NOT NULL test makes the two halves disjoint, so a detail row appears in only one
            ' of them.
            sqlStr = sqlStr & "       AND  DB_FICODE  is NOT null  "
            Cmd.CommandText() = sqlStr
            Using Dr As OleDbDataReader = Cmd.ExecuteReader()
                dsRes.Load(Dr)
            End Using
            Return dsRes
        Catch ex As Exception
            _AppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Same two-part food listing as LoadDietDetl but without the diet-group join, so it returns no
    ''' DGC_DESC column and does not require a diet-group match.
    ''' </summary>
    Public Function LoadDietDetails(ByVal _Dbslno As String, Optional ByVal _DietStatus As String = "") As DataTable
        Dim Conn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim dsRes As New DataTable
        Dim _AppSett As New AppSettings
        Dim sqlStr As String = ""
        Try
            Conn.ConnectionString = _AppSett.GetConnectionString()
            Conn.Open()
            Cmd.Connection = Conn
            sqlStr = "  SELECT dietbookingdetl.db_slno, "
            sqlStr = sqlStr & "         dietbookingdetl.dt_code, "
            sqlStr = sqlStr & "         dietbookingdetl.db_ficode, "
            sqlStr = sqlStr & "         dietbookingdetl.cs_code, "
            sqlStr = sqlStr & "         dietcompdetl.fi_code, "
            sqlStr = sqlStr & "         dietcompdetl.dcn_qty, "
            sqlStr = sqlStr & "         dbc_approval, "
            sqlStr = sqlStr & "         dietcomp.dc_code, "
            sqlStr = sqlStr & "         FOODITEM.FIC_DESC, "
            sqlStr = sqlStr & "         CSC_DESC,DTC_DESC, "
            sqlStr = sqlStr & "       '' Extra_Item, "
            ' Column list ends here without a group description, unlike LoadDietDetl.
            sqlStr = sqlStr & "       NVL(DBC_STOP,'N') DBC_STOP "
            sqlStr = sqlStr & "    FROM dietbookingdetl, "
            sqlStr = sqlStr & "         dietbookingmast, "
            sqlStr = sqlStr & "         dietcomp, "
            sqlStr = sqlStr & "         dietcompdetl, "
            sqlStr = sqlStr & "         FOODITEM, "
            sqlStr = sqlStr & "         CanSupplytime, "
            sqlStr = sqlStr & "         DietType "
            sqlStr = sqlStr & "   WHERE     dietbookingdetl.dt_code = dietcomp.dt_code(+) "
            sqlStr = sqlStr & "         AND dietbookingdetl.db_slno = dietbookingmast.db_slno "
            sqlStr = sqlStr & "         AND dietcomp.dc_code = dietcompdetl.dc_code(+) "
            sqlStr = sqlStr & "         AND dietbookingdetl.CS_CODE = dietcomp.CS_CODE(+) "
            sqlStr = sqlStr & "         AND dietcomp.CS_CODE = CanSupplytime.CS_CODE(+) "
            sqlStr = sqlStr & "         AND dietcompdetl.fi_code = FOODITEM.fi_code(+) "
            sqlStr = sqlStr & "         AND dietcomp.dt_code = DietType.dt_code(+) "
            sqlStr = sqlStr & "         AND(NVL(dietbookingdetl.dbc_cancel,'N') = 'N'  OR  NVL(dietbookingdetl.DBC_STOP,'N') = 'Y') "
            sqlStr = sqlStr & "         AND dietcomp.dcc_status(+) = 'Y' "
            sqlStr = sqlStr & "         AND dietbookingdetl.DBC_TYPE = 'P' "
            sqlStr = sqlStr & "         AND dietbookingdetl.db_slno = ?"
            Cmd.Parameters.AddWithValue("@DbSlno1", _Dbslno & "")

            If _DietStatus = "A" Then
                sqlStr = sqlStr & "       AND NVL (dietbookingmast.dbc_approval, 'N') = 'Y' "
            Else
                sqlStr = sqlStr & "       AND NVL (dietbookingmast.dbc_approval, 'N') = 'N' "
            End If


            ' Limits the first half to composition-based lines; specific items come from the
            ' second half.
            sqlStr = sqlStr & "         AND dietbookingdetl.DB_FICODE is null "
            ' Both halves must keep identical column counts and order for the union to work.
            sqlStr = sqlStr & "  UNION ALL "

            sqlStr = sqlStr & "  SELECT dietbookingdetl.db_slno, "
            sqlStr = sqlStr & "       dietbookingdetl.dt_code, "
            sqlStr = sqlStr & "       dietbookingdetl.db_ficode, "
            sqlStr = sqlStr & "       dietbookingdetl.cs_code, "
            sqlStr = sqlStr & "       '' fi_code, "
            sqlStr = sqlStr & "       dietbookingdetl.dbn_qty dcn_qty, "
            sqlStr = sqlStr & "       dbc_approval, "
            sqlStr = sqlStr & "       '' dc_code, "
            sqlStr = sqlStr & "       FOODITEM.FIC_DESC, "
            sqlStr = sqlStr & "       CSC_DESC, "
            sqlStr = sqlStr & "       '' DTC_DESC, "
            sqlStr = sqlStr & "       'Y' Extra_Item, "
            sqlStr = sqlStr & "       NVL(DBC_STOP,'N') DBC_STOP "
            sqlStr = sqlStr & "  FROM dietbookingdetl, "
            sqlStr = sqlStr & "       dietbookingmast, "
            sqlStr = sqlStr & "       FOODITEM, "
            sqlStr = sqlStr & "       CanSupplytime "
            sqlStr = sqlStr & " WHERE     dietbookingmast.db_slno = dietbookingdetl.db_slno "
            sqlStr = sqlStr & "       AND dietbookingdetl.CS_CODE = CanSupplytime.CS_CODE "
            sqlStr = sqlStr & "       AND dietbookingdetl.db_ficode = FOODITEM.fi_code "
            sqlStr = sqlStr & "       AND dietbookingdetl.DBC_TYPE = 'P' "
            ' Same booking number bound again for the second placeholder.
            sqlStr = sqlStr & "       AND dietbookingdetl.db_slno = ?"
            Cmd.Parameters.AddWithValue("@DbSlno2", _Dbslno & "")
            sqlStr = sqlStr & "        AND( NVL (dietbookingdetl.dbc_cancel, 'N') = 'N'  OR  NVL (dietbookingdetl.DBC_STOP, 'N') = 'Y') "
            If _DietStatus = "A" Then
                sqlStr = sqlStr & "       AND NVL (dietbookingmast.dbc_approval, 'N') = 'Y' "
            Else
                sqlStr = sqlStr & "       AND NVL (dietbookingmast.dbc_approval, 'N') = 'N' "
            End If
            sqlStr = sqlStr & "       AND  DB_FICODE  is NOT null  "
            Cmd.CommandText() = sqlStr
            Using Dr As OleDbDataReader = Cmd.ExecuteReader()
                dsRes.Load(Dr)
            End Using
            Return dsRes
        Catch ex As Exception
            _AppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Sets the approval flag on each listed booking inside one transaction and records the session
    ''' user; returns True only when at least one booking was updated and the commit succeeded.
    ''' </summary>
    Public Function SaveDietApproval(ByVal _DietApprovallst As List(Of String), Optional ByVal _DietStatus As String = "") As Boolean
        Dim Conn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim dsRes As New DataTable
        Dim _AppSett As New AppSettings
        Dim SqlTrans As System.Data.OleDb.OleDbTransaction = Nothing
        Dim sqlstr As String = ""
        Dim cntFood As Integer = 0
        Dim SaveCnt As Integer = 0
        Try
            Conn.ConnectionString = _AppSett.GetConnectionString()
            Conn.Open()
            Cmd.Connection = Conn
            ' All updates share this transaction, so an exception for any booking rolls back every
            ' earlier update in the batch.
            SqlTrans = Conn.BeginTransaction
            Cmd.Transaction = SqlTrans
            ' Entries are booking numbers (DB_SLNO); duplicates are simply updated twice.
            For Each DBSLNO As String In _DietApprovallst
                ' A booking is updated only if it has at least one detail row with a supply time
                ' that is uncancelled or stopped.
                sqlstr = "select count(*) from dietbookingdetl where db_slno=? and cs_code is not null AND ( NVL (dietbookingdetl.dbc_cancel, 'N') = 'N'  OR  NVL (dietbookingdetl.DBC_STOP, 'N') = 'Y') "
                Cmd.CommandText = sqlstr
                ' The command is reused across iterations, so parameters are cleared before each
                ' new statement.
                Cmd.Parameters.Clear()
                Cmd.Parameters.AddWithValue("@DbSlno", DBSLNO & "")
                cntFood = Cmd.ExecuteScalar
                ' With three numbers where one has no qualifying detail rows, two are updated and
                ' the method returns True.
                If (cntFood > 0) Then
                    sqlstr = "UPDATE DIETBOOKINGMAST SET DBC_APPROVAL = ?, "
                    ' "Y" records the user in USC_APPROVED; any other status value records the
                    ' user in DBC_AprveCanUscode instead.
                    If (_DietStatus = "Y") Then
                        sqlstr = sqlstr & " USC_APPROVED =?"
                    Else
                        sqlstr = sqlstr & " DBC_AprveCanUscode =?"
                    End If
                    sqlstr = sqlstr & " WHERE DB_SLNO = ?"
                    Cmd.CommandText = sqlstr
                    Cmd.Parameters.Clear()
                    ' Parameters follow placeholder order: status, user code, booking number.
                    Cmd.Parameters.AddWithValue("@DietStatus", _DietStatus & "")
                    Cmd.Parameters.AddWithValue("@UserCode", HttpContext.Current.Session("UserCode") & "")
                    Cmd.Parameters.AddWithValue("@DbSlno", DBSLNO & "")
                    Cmd.ExecuteNonQuery()
                    ' Counts only bookings that passed the food check; bookings skipped by the
                    ' check do not change it.
                    SaveCnt = SaveCnt + 1
                End If
            Next
            ' Commit happens even when nothing was updated; an empty list therefore commits
            ' nothing and returns False.
            SqlTrans.Commit()
            Conn.Close()
            If (SaveCnt > 0) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' SqlTrans stays Nothing if the failure happened before the transaction began, so
            ' rollback is skipped then.
            If SqlTrans IsNot Nothing Then SqlTrans.Rollback()
            _AppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the active nursing stations of the session's hospital, ordered by description, or
    ''' Nothing on failure; _fltr does not affect the query.
    ''' </summary>
    Public Function LoadNurStation(Optional ByVal _fltr As String = "") As DataTable
        Dim Conn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim dsRes As New DataTable
        Dim _AppSett As New AppSettings
        Dim sqlstr As String = ""
        Try
            Conn.ConnectionString = _AppSett.GetConnectionString()
            Conn.Open()
            Cmd.Connection = Conn
            ' Statuses other than 'Y' are excluded; NSC_MHCODE ties stations to the hospital code
            ' held in session.
            sqlstr = " select NS_Code,NSC_DESC,nsc_alias  " & _
                      " from NurStation " & _
                      " where nsc_status='Y' And NSC_MHCODE=?" & _
                      " order by NSC_DESC "
            ' Session value concatenated with "" so a missing session entry binds as an empty
            ' string.
            Cmd.Parameters.AddWithValue("@hoCode", HttpContext.Current.Session("hoCode") & "")

            Cmd.CommandText = sqlstr
            Using Dr As OleDbDataReader = Cmd.ExecuteReader()
                dsRes.Load(Dr)
            End Using
            Return dsRes
        Catch ex As Exception
            _AppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Cancels every detail line of a booking and then the booking itself, optionally moving the
    ''' auto-repeat flag to an earlier booking of the same admission; returns False on any failure
    ''' after rolling back.
    ''' </summary>
    Public Function CancelDiet(ByVal Dbslno As String, Optional ByVal autorepeate As String = "", Optional ByVal ipno As String = "") As Boolean
        Dim Conn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim dsRes As New DataTable
        Dim _AppSett As New AppSettings
        Dim sqlstr As String = ""
        Dim sqlTrans As System.Data.OleDb.OleDbTransaction = Nothing
        Try
            Conn.ConnectionString = _AppSett.GetConnectionString()
            Conn.Open()
            Cmd.Connection = Conn
            ' The detail cancel, master cancel and auto-repeat update commit or roll back
            ' together.
            sqlTrans = Conn.BeginTransaction
            Cmd.Transaction = sqlTrans
            ' Marks all detail rows of the booking with 'C', the database time and the cancelling
            ' user.
            sqlstr = "UPDATE DIETBOOKINGDETL SET DBC_CANCEL = 'C', DBD_CANCELDATE = sysdate, DBC_CANUSCODE = ?" &
                     " WHERE DB_SLNO = ?"
            Cmd.CommandText() = sqlstr
            Cmd.Parameters.Clear()
            Cmd.Parameters.AddWithValue("@UserCode", HttpContext.Current.Session("UserCode") & "")
            Cmd.Parameters.AddWithValue("@DbSlno", Dbslno & "")
            ' The master is cancelled only when at least one detail row was updated; a booking
            ' with no detail rows is left unchanged.
            If (Cmd.ExecuteNonQuery <> 0) Then
                ' Cancelling also clears the master's auto-repeat flag.
                sqlstr = "UPDATE DIETBOOKINGMAST SET DBC_CANCEL = 'C', DBC_AUTOREPEATREQRD  = 'N' " &
                         " WHERE DB_SLNO = ?"
                Cmd.CommandText() = sqlstr
                Cmd.Parameters.Clear()
                Cmd.Parameters.AddWithValue("@DbSlno", Dbslno & "")
                Cmd.ExecuteNonQuery()
            End If

            ' Only the exact value "Y" triggers the hand-over; ipno is needed then.
            If autorepeate = "Y" Then
                ' Targets the highest uncancelled booking with dbc_ReqToday 'N' for the admission,
                ' excluding the single highest such booking regardless of cancel state; with
                ' bookings 10, 11 and 12 where 12 is highest, 11 gets the flag if its dbc_cancel
                ' is 'N'.
                sqlstr = "update dietbookingmast set DBC_AUTOREPEATREQRD  = 'Y' where "
                sqlstr = sqlstr & " db_slno = (select max(db_slno) from dietbookingmast where db_slno "
                sqlstr = sqlstr & " not in (select max(db_slno) from dietbookingmast where  "
                sqlstr = sqlstr & " ip_no = ? and  dbc_ReqToday = 'N') and ip_no = ? and dbc_ReqToday = 'N' and dbc_cancel = 'N') "
                Cmd.CommandText() = sqlstr
                Cmd.Parameters.Clear()
                ' The same IP number fills both placeholders, inner subquery first.
                Cmd.Parameters.AddWithValue("@IpNo1", ipno & "")
                Cmd.Parameters.AddWithValue("@IpNo2", ipno & "")
                Cmd.ExecuteNonQuery()
            End If

            ' Reached only if every statement succeeded; any error jumps to the rollback in Catch.
            sqlTrans.Commit()
            Conn.Close()
            Return True
        Catch ex As Exception
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            _AppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists each active-bed, not-discharged inpatient with any uncancelled diet booking in the
    ''' date range, optionally filtered by nursing stations and patient number, ordered by bed
    ''' number; returns Nothing on failure.
    ''' </summary>
    Public Function DietOrderList(Optional ByVal _Nscode As String = "", Optional ByVal _FromDate As DateTime = #12:00:00 AM#, Optional ByVal _ToDate As DateTime = #12:00:00 AM#, Optional ByVal _PtNo As String = "") As DataTable
        Dim Conn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim dsRes As New DataTable
        Dim _AppSett As New AppSettings
        Dim sqlstr As String = ""
        Try
            Conn.ConnectionString = _AppSett.GetConnectionString()
            Conn.Open()
            Cmd.Connection = Conn
            sqlstr = "SELECT IPADMISS.PT_NO PTNO,NURSTATION.ns_code,IPADMISS.IP_NO IPNO,"
            ' When the dot-stripped salutation is null, NVL yields 'N' and DECODE drops the
            ' prefix; otherwise the alias plus "." precedes the name, then INITCAP applies.
            sqlstr = sqlstr & "INITCAP(decode(nvl(replace(SALUTATION.SAC_ALIAS,'.',''),'N'),'N','',replace(SALUTATION.SAC_ALIAS,'.','')||'.' )  || PTC_PTNAME)   PTNAME,"
            sqlstr = sqlstr & "NSC_DESC,"
            sqlstr = sqlstr & "BED.BDC_NO,"
            sqlstr = sqlstr & "DIETBOOKINGMAST.DB_SLNO,"
            ' Picks the highest diet-group description among the booking's detail rows, giving one
            ' value even when lines have different groups.
            sqlstr = sqlstr & "(SELECT MAX (DGC_DESC) "
            sqlstr = sqlstr & "FROM DIETBOOKINGDETL,dietgroup "
            sqlstr = sqlstr & "WHERE DIETBOOKINGDETL.DG_CODE = dietgroup.DG_CODE "
            sqlstr = sqlstr & "AND DIETBOOKINGMAST.DB_SLNO = DIETBOOKINGDETL.DB_SLNO "
            sqlstr = sqlstr & "GROUP BY DB_SLNO) DGCDESC,"
            sqlstr = sqlstr & "dbc_remarks,NVL(dietbookingmast.dbc_approval,'N') Approval, "
            ' 'NO' means no booking joined; otherwise 'NS' when a nurse-station user code is
            ' recorded and 'DT' when it is null.
            sqlstr = sqlstr & "decode(NVL(DB_SLNO,'N'),'N','NO',DECODE(nvl(DBC_NSUSCODE,'N'),'N','DT','NS')) BOOKEDFROM, "
            ' Detail-row count for the booking, with NVL giving 0 when the booking has no detail
            ' rows or no booking joined.
            sqlstr = sqlstr & "NVL((SELECT Count(DB_SLNO) "
            sqlstr = sqlstr & "FROM DIETBOOKINGDETL WHERE "
            sqlstr = sqlstr & "DIETBOOKINGDETL.DB_SLNO = DIETBOOKINGMAST.DB_SLNO "
            sqlstr = sqlstr & "GROUP BY DB_SLNO),0) DietCount "
            sqlstr = sqlstr & "FROM IPADMISS,NURSTATION,BED,DIETBOOKINGMAST,SALUTATION "
            sqlstr = sqlstr & "WHERE IPADMISS.bd_code = Bed.bd_Code "
            sqlstr = sqlstr & "AND bed.ns_code = NURSTATION.ns_code "
            ' Outer join on the booking so patients without a booking in range still appear, with
            ' null booking columns.
            sqlstr = sqlstr & "AND IPADMISS.IP_NO = DIETBOOKINGMAST.IP_NO(+) "
            sqlstr = sqlstr & "AND IPADMISS.SA_CODE=SALUTATION.SA_CODE(+) "
            sqlstr = sqlstr & "AND nsc_status = 'Y' "
            sqlstr = sqlstr & "AND bdc_status = 'Y' "
            sqlstr = sqlstr & "AND IPd_DISC IS NULL "
            ' A patient with no joined booking has a null cancel flag, which NVL turns into 'N',
            ' so such patients are kept.
            sqlstr = sqlstr & "AND NVL(Dietbookingmast.dbc_cancel,'N')='N' "
            ' The (+) places the date range inside the outer join; unlike LoadDietApprovalList
            ' this range is always applied, even with default dates.
            sqlstr = sqlstr & "AND DIETBOOKINGMAST.DBD_DATE(+) BETWEEN  "
            sqlstr = sqlstr & "TO_DATE ('" & _FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
            sqlstr = sqlstr & "TO_DATE ('" & _ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            If Not String.IsNullOrEmpty(_Nscode) Then
                ' Station placeholders are added before any patient-number placeholder, matching
                ' their position in the SQL.
                sqlstr = sqlstr & "         AND bed.ns_code IN(" & AddInListParameters(Cmd, _Nscode, "@NsCode") & ") "
            End If

            ' Patient-number placeholder comes last in the text, so its parameter is added last.
            If Not String.IsNullOrEmpty(_PtNo) Then
                sqlstr = sqlstr & "AND Ipadmiss.pt_no=? "
                Cmd.Parameters.AddWithValue("@PtNo", _PtNo)
            End If
            ' Sorting by bed number lets the caller display the ward in bed order.
            sqlstr = sqlstr & "ORDER BY BDC_NO"

            Cmd.CommandText = sqlstr
            Using Dr As OleDb.OleDbDataReader = Cmd.ExecuteReader()
                dsRes.Load(Dr)
            End Using
            Return dsRes
        Catch ex As Exception
            _AppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same row shape as DietOrderList but for bystanders ("B" occupancy) of not-discharged
    ''' patients whose own bed is in an ICU room type; group description is always empty and
    ''' BOOKEDFROM is always 'NO'.
    ''' </summary>
    Public Function DietOrderListBystandersIcuPat(Optional ByVal _Nscode As String = "", Optional ByVal _FromDate As DateTime = #12:00:00 AM#, Optional ByVal _ToDate As DateTime = #12:00:00 AM#, Optional ByVal _PtNo As String = "") As DataTable
        Dim Conn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim dsRes As New DataTable
        Dim _AppSett As New AppSettings
        Dim sqlstr As String = ""
        Try
            Conn.ConnectionString = _AppSett.GetConnectionString()
            Conn.Open()
            Cmd.Connection = Conn
            sqlstr = "SELECT IPADMISS.PT_NO PTNO,nurstation.ns_code,IPADMISS.IP_NO IPNO,"
            sqlstr = sqlstr & "INITCAP(decode(nvl(replace(SALUTATION.SAC_ALIAS,'.',''),'N'),'N','',replace(SALUTATION.SAC_ALIAS,'.','')||'.' )  || PTC_PTNAME)   PTNAME,"
            sqlstr = sqlstr & "NSC_DESC,"
            sqlstr = sqlstr & "BED.BDC_NO,"
            sqlstr = sqlstr & "DIETBOOKINGMAST.DB_SLNO,"
            ' Constant placeholders keep the columns aligned with DietOrderList so callers can
            ' treat both results alike.
            sqlstr = sqlstr & "'' DGCDESC,"
            sqlstr = sqlstr & "dbc_remarks,NVL(dietbookingmast.dbc_approval,'N') Approval,  "
            sqlstr = sqlstr & "'NO' BOOKEDFROM, "
            sqlstr = sqlstr & "NVL((SELECT Count(DB_SLNO) "
            sqlstr = sqlstr & "FROM DIETBOOKINGDETL WHERE "
            sqlstr = sqlstr & "DIETBOOKINGDETL.DB_SLNO = DIETBOOKINGMAST.DB_SLNO "
            sqlstr = sqlstr & "GROUP BY DB_SLNO),0) DietCount "
            sqlstr = sqlstr & "FROM IPADMISS,"
            sqlstr = sqlstr & "NURSTATION,"
            sqlstr = sqlstr & "BED,"
            sqlstr = sqlstr & "DIETBOOKINGMAST, rmall,SALUTATION "
            ' The bed, and so the station and bed number, comes from the room allocation row
            ' rather than the patient's admission bed.
            sqlstr = sqlstr & "WHERE IPADMISS.ip_no = rmall.ip_no "
            sqlstr = sqlstr & "AND rmall.bd_code = Bed.bd_Code  "
            sqlstr = sqlstr & "AND bed.ns_code = nurstation.ns_code "
            sqlstr = sqlstr & "AND IPADMISS.IP_NO = DIETBOOKINGMAST.IP_NO(+) "
            sqlstr = sqlstr & "AND IPADMISS.SA_CODE=SALUTATION.SA_CODE(+) "
            sqlstr = sqlstr & "AND nsc_status = 'Y' "
            sqlstr = sqlstr & "AND bdc_status = 'Y' "
            ' Only allocations occupied by a bystander and not yet released (null release type)
            ' are listed.
            sqlstr = sqlstr & "AND RMC_OCCUPBY='B' "
            sqlstr = sqlstr & "AND IPd_DISC IS NULL "
            sqlstr = sqlstr & "AND RMC_RELESETYPE is null "
            sqlstr = sqlstr & "AND DIETBOOKINGMAST.DBD_DATE(+) BETWEEN  "
            sqlstr = sqlstr & "TO_DATE ('" & _FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
            sqlstr = sqlstr & "TO_DATE ('" & _ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            If Not String.IsNullOrEmpty(_Nscode) Then
                ' Keeps rows whose admission bed code matches a bed the same admission holds as a
                ' bystander allocation in one of the listed stations.
                sqlstr = sqlstr & " AND IPADMISS.bd_code IN ( select bed.bd_code from rmall rm,bed where rm.ip_no=IPADMISS.ip_no and rm.RMC_OCCUPBY='B' and bed.bd_code=rm.bd_code and bed.ns_code IN(" & AddInListParameters(Cmd, _Nscode, "@NsCode") & ") )"
            End If

            If Not String.IsNullOrEmpty(_PtNo) Then
                sqlstr = sqlstr & "AND Ipadmiss.pt_no=? "
                Cmd.Parameters.AddWithValue("@PtNo", _PtNo)
            End If
            ' Restricts to admissions whose admission bed is in a room type flagged ICU 'Y' and
            ' that are not discharged.
            sqlstr = sqlstr & "AND IPADMISS.IP_NO IN (SELECT IPADM.IP_NO FROM IPADMISS IPADM,BED BD,ROOMTYPE RMTYPE WHERE    IPADM.bd_code = BD.bd_Code "
            sqlstr = sqlstr & "AND BD.RT_CODE = RMTYPE.RT_CODE AND RMTYPE.ICU='Y' AND IPD_DISC IS NULL ) "
            sqlstr = sqlstr & "ORDER BY BDC_NO "

            Cmd.CommandText = sqlstr
            Using Dr As OleDb.OleDbDataReader = Cmd.ExecuteReader()
                dsRes.Load(Dr)
            End Using
            Return dsRes
        Catch ex As Exception
            _AppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns a list of values joined by the three-character separator ',' into one positional
    ''' placeholder per value, adding matching parameters to Cmd and returning the placeholder text.
    ''' </summary>
    Private Shared Function AddInListParameters(ByVal Cmd As OleDbCommand, ByVal values As String, ByVal name As String) As String
        ' "N1','N2" splits into N1 and N2; a value without the separator stays a single part, and
        ' callers only call this with non-empty input.
        Dim parts() As String = values.Split(New String() {"','"}, StringSplitOptions.None)
        Dim marks As New List(Of String)
        For i As Integer = 0 To parts.Length - 1
            marks.Add("?")
            ' Names like @NsCode0 and @NsCode1 keep parameters distinct; OleDb binds by position,
            ' so this must be called where the placeholders appear in the SQL being built.
            Cmd.Parameters.AddWithValue(name & i.ToString(CultureInfo.InvariantCulture), parts(i))
        Next
        ' Two parts return "?,?", which the caller wraps in IN( ... ).
        Return String.Join(",", marks.ToArray())
    End Function

End Class
