' Reads and writes CRM ticket data in an Oracle database through OLE DB, as part of the CrmDAL
' class. Each method opens a connection from the connection string supplied by AppSettings, runs
' one SQL statement (or, when saving, a short sequence inside one transaction), loads any result
' into a DataTable and disposes the command and connection in Finally. Some methods work on the
' class-level _OleDbCommand, and GetCountDetails also on the class-level _sqlCon and _appSetting,
' while others declare locals with the same names that shadow them. The lookup readers return
' code/description pairs whose codes are the ones SaveTickets writes into CRMTICKETS and
' GetTicketDetails joins back to descriptions. Errors are logged through SaveTextToFile; most
' readers rethrow, while SaveTickets returns False and GetCrmAgents returns Nothing.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class CrmDAL

    ''' <summary>
    ''' Returns one row holding six totals: DEPARTMENT from FBGROUP, GROUPS from FBSUBGROUP, ISSUES
    ''' from PFOPTIONS, SLAPOLICY, REQUESTTYPES and AGENTS from CRMAGENTMAPPING. It declares no
    ''' connection, command or settings locals and works on _sqlCon, _OleDbCommand and _appSetting
    ''' from the class.
    ''' </summary>
    Public Function GetCountDetails() As DataTable
        Dim _StrSql As String = ""
        Dim CountDetail As New DataTable()
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' Each parenthesised subquery yields exactly one row, so listing them comma-separated
            ' in FROM cross-joins six one-row sets and the outer SELECT returns one row.
            ' COUNT(column) counts only non-null values. The outer column order differs from the
            ' subquery order, so AGENTS is the fourth column when read by index.
            _StrSql += "  SELECT DEPARTMENT ,GROUPS,ISSUES,AGENTS,SLAPOLICY,REQUESTTYPES  FROM("
            _StrSql += "SELECT COUNT(GR_CODE)DEPARTMENT FROM FBGROUP),"
            _StrSql += "(SELECT COUNT(SG_CODE)GROUPS FROM FBSUBGROUP) , "
            _StrSql += " (SELECT COUNT(PFOP_SLNO)ISSUES FROM PFOPTIONS)  ,"
            _StrSql += " (SELECT COUNT(SLA_CODE)SLAPOLICY FROM CRMSLAPOLICYMAST) ,"
            _StrSql += " (SELECT COUNT(CR_CODE)REQUESTTYPES FROM CRMREQUESTTYPES) ,"
            _StrSql += "(SELECT COUNT(CRMAGENTMAPPING.SG_CODE)AGENTS FROM CRMAGENTMAPPING) "

            _OleDbCommand.CommandText = _StrSql
            Using oleDbreader = _OleDbCommand.ExecuteReader()
                CountDetail.Load(oleDbreader)
            End Using

            Return CountDetail
        Catch ex As Exception
            ' The log line records class and method name, the exception text and the request's
            ' RawUrl from HttpContext.Current; the exception then reaches the caller as a new
            ' plain Exception carrying only the message.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception(ex.Message)
        Finally

            ' Runs on success and failure alike; disposing the connection also closes it, so only
            ' the already loaded DataTable outlives the call.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Creates a ticket in CRMTICKETS and links any listed attachments to it inside one
    ''' transaction, returning True after commit and False after rollback. The slno argument is not
    ''' read; new-versus-existing is decided by _ticket.CT_SLNO, and on the insert path the
    ''' generated number is written back into _ticket, so the caller sees it afterwards.
    ''' </summary>
    Public Function SaveTickets(ByVal _ticket As CrmTickets, Optional ByVal slno As String = "") As Boolean
        ' These locals shadow the class-level objects of the same names, so this method's
        ' connection, command and transaction are independent of the ones other methods use.
        Dim _appSetting As New AppSettings()
        Dim _sqlCon As New OleDb.OleDbConnection()
        Dim _oleDbTrans As OleDb.OleDbTransaction
        Dim _OleDbCommand As New OleDb.OleDbCommand()
        Dim _StrSql As String = ""
        _sqlCon.ConnectionString = _appSetting.GetConnectionString()
        ' Opening the connection and beginning the transaction happen before Try, so a failure
        ' there reaches the caller as an exception rather than a False return, and no rollback
        ' runs.
        _sqlCon.Open()
        _OleDbCommand.Connection = _sqlCon
        _oleDbTrans = _sqlCon.BeginTransaction()
        ' In ADO.NET a command on a connection with a pending local transaction must carry that
        ' transaction, so every statement below runs inside _oleDbTrans.
        _OleDbCommand.Transaction = _oleDbTrans
        Try
            ' An empty CT_SLNO marks a new ticket, whose number is produced by the database
            ' function GEN_CRMTICKETS before the insert.
            If _ticket.CT_SLNO = "" Then
                ' The current year is formatted with InvariantCulture as four digits and spliced
                ' in as a literal, while MH_CODE is bound to the one placeholder; CStr of the
                ' scalar result becomes the ticket's CT_SLNO.
                _StrSql = " select GEN_CRMTICKETS(" & Date.Now.Date.ToString("yyyy", Global.System.Globalization.CultureInfo.InvariantCulture) & ",?) from dual "
                ' Trim() throws when MH_CODE is Nothing, which lands in the Catch and rolls the
                ' transaction back.
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = _ticket.MH_CODE.Trim()
                _OleDbCommand.CommandText = _StrSql
                _ticket.CT_SLNO = CStr(_OleDbCommand.ExecuteScalar())
                ' OLE DB binds ? placeholders by position, not by name, so the Parameters.Add
                ' calls below must follow the order of ? in VALUES. The column list has 25
                ' entries: 23 placeholders, CTD_LASTVISITDATE inlined as a literal or NULL, and
                ' TSD_DATE set to SYSDATE.
                _StrSql = "INSERT INTO CRMTICKETS "
                _StrSql += "  ( "
                _StrSql += "    CT_SLNO, "
                _StrSql += "    MH_CODE, "
                _StrSql += "    SA_CODE, "
                _StrSql += "    PT_NO , "
                _StrSql += "    CTC_NAME, "
                _StrSql += "    CTC_GENDER, "
                _StrSql += "    CTC_MOBILE, "
                _StrSql += "    IS_CODE, "
                _StrSql += "    DO_CODE, "
                _StrSql += "    CTD_LASTVISITDATE, "
                _StrSql += "    CR_CODE, "
                _StrSql += "    SG_CODE, "
                _StrSql += "    GR_CODE, "
                _StrSql += "    PFOP_SLNO, "
                _StrSql += "    CP_CODE, "
                _StrSql += "    US_CODE, "
                _StrSql += "    TSC_ID, "
                _StrSql += "    TSC_SUBJECT, "
                _StrSql += "    TSC_DETAIL, "
                _StrSql += "    TSC_CANCEL, "
                _StrSql += "    TSD_DATE, "
                _StrSql += "    CTC_AGENTUSCODE, "
                _StrSql += "    CTN_DAYAGE, "
                _StrSql += "    CTN_MONTHAGE, "
                _StrSql += "    CTN_YEARAGE "
                _StrSql += "  ) "
                _StrSql += "  VALUES "
                _StrSql += "  ( "
                _StrSql += "    ?, "
                _StrSql += "   ?, "
                _StrSql += "    ? , "
                _StrSql += "    ?, "
                _StrSql += "   ?, "
                _StrSql += "    ?, "
                _StrSql += "   ?, "
                _StrSql += "   ?, "
                _StrSql += "    ?, "
                ' DateTime.MinValue stands for no last-visit date and stores NULL; otherwise the
                ' date is formatted as day/month/four-digit year and parsed back by TO_DATE with
                ' the same mask. Either way this column consumes no parameter.
                If (_ticket.CTD_LASTVISITDATE <> DateTime.MinValue) Then
                    _StrSql += "  TO_DATE('" & New ClassDbFunctions().GetDateString(_ticket.CTD_LASTVISITDATE, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                Else
                    _StrSql += "            NULL, "
                End If
                ' These ten placeholders take CR_CODE, SG_CODE, GR_CODE, PFOP_SLNO, CP_CODE,
                ' US_CODE, TSC_ID, TSC_SUBJECT, TSC_DETAIL and TSC_CANCEL in that order.
                _StrSql += "   ?, "
                _StrSql += "   ?, "
                _StrSql += "   ?, "
                _StrSql += "   ?, "
                _StrSql += "   ?, "
                _StrSql += "    ?, "
                _StrSql += "    ?, "
                _StrSql += "  ? , "
                _StrSql += "  ? , "
                _StrSql += "    ?, "
                ' TSD_DATE is stamped by the database clock at insert time, not by the caller or
                ' the web server.
                _StrSql += " SYSDATE ,"
                ' The last four placeholders take CTC_AGENTUSCODE and the day, month and year
                ' ages.
                _StrSql += "    ?, "
                _StrSql += "    ?, "
                _StrSql += "    ?, "
                _StrSql += "    ?"
                _StrSql += "  )"
                ' Clearing removes the MH_CODE parameter left from the numbering query, so
                ' positional binding restarts at the first insert placeholder.
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.CommandText = _StrSql
                ' If(x, "") substitutes an empty string when the property is Nothing. The first
                ' nine values fill the placeholders before the inlined date, and the values from
                ' CR_CODE onward continue after it.
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(_ticket.CT_SLNO, "")
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(_ticket.MH_CODE, "")
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(_ticket.SA_CODE, "")
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(_ticket.PT_NO, "")
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(_ticket.CTC_NAME, "")
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(_ticket.CTC_GENDER, "")
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(_ticket.CTC_MOBILE, "")
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(_ticket.IS_CODE, "")
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(_ticket.DO_CODE, "")
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(_ticket.CR_CODE, "")
                ' SG_CODE, GR_CODE and PFOP_SLNO go through CStr and are sent as VarChar, so
                ' Oracle converts them to the column types.
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = CStr(_ticket.SG_CODE)
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = CStr(_ticket.GR_CODE)
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = CStr(_ticket.PFOP_SLNO)
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(_ticket.CP_CODE, "")
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(_ticket.US_CODE, "")
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(_ticket.TSC_ID, "")
                Dim param As OleDbParameter
                Dim param1 As OleDbParameter
                ' Subject and detail are bound through explicit OleDbParameter objects, without
                ' the If(..., "") substitution used for the other string values.
                param1 = New OleDbParameter("?", OleDbType.VarChar)
                param1.Value = _ticket.TSC_SUBJECT 'the value
                _OleDbCommand.Parameters.Add(param1)

                param = New OleDbParameter("?", OleDbType.VarChar)
                param.Value = _ticket.TSC_DETAIL 'the value
                _OleDbCommand.Parameters.Add(param)
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(_ticket.TSC_CANCEL, "")
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(_ticket.AgentUserCode, "")
                ' The three ages are converted with CStr and fill CTN_DAYAGE, CTN_MONTHAGE and
                ' CTN_YEARAGE, the final three placeholders.
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = CStr(_ticket.DayAge)
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = CStr(_ticket.MonthAge)
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = CStr(_ticket.YearAge)
                _OleDbCommand.ExecuteNonQuery()
                _StrSql = ""
            Else
                _OleDbCommand.CommandText = _StrSql
                _OleDbCommand.ExecuteNonQuery()
                _StrSql = ""
            End If

            With _ticket
                ' CA_SLNO holds a comma-separated list of attachment keys. When present, each
                ' matching CRMTICKATTACHMENTS row is re-pointed to this ticket's CT_SLNO inside
                ' the same transaction, so attachments are linked only if the ticket insert also
                ' commits.
                If .CA_SLNO <> "" Then
                    _StrSql = ""
                    _StrSql = "UPDATE CRMTICKATTACHMENTS SET CT_SLNO=? "
                    _OleDbCommand.Parameters.Clear()
                    ' CT_SLNO is added first because its placeholder in SET precedes the IN list.
                    _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(.CT_SLNO, "")
                    If (.CA_SLNO <> "") Then
                        Dim placeholders As New System.Collections.Generic.List(Of String)
                        ' Example: "'A1', 'A2'" splits into "'A1'" and " 'A2'". Each is trimmed of
                        ' spaces and then of single quotes, giving A1 and A2, so the statement
                        ' becomes WHERE CA_SLNO IN(?,?) with parameters CT_SLNO, A1, A2 in that
                        ' order.
                        For Each attachmentId As String In .CA_SLNO.Split(","c)
                            placeholders.Add("?")
                            _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = attachmentId.Trim().Trim("'"c)
                        Next
                        _StrSql += "  WHERE CA_SLNO IN(" & String.Join(",", placeholders.ToArray()) & ")"
                    End If

                    _OleDbCommand.CommandText = _StrSql
                    _OleDbCommand.ExecuteNonQuery()
                End If
            End With

            ' Commit makes the generated number, the ticket row and the attachment links visible
            ' together.
            _oleDbTrans.Commit()
            _sqlCon.Close()
            Return True
        Catch ex As Exception
            ' Any failure after the transaction began undoes every statement in it, and the caller
            ' sees only False plus a log entry.
            _oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns non-cancelled tickets with their lookup descriptions, newest TSD_DATE first,
    ''' optionally narrowed to one agent, one ticket number or an extra SQL condition. It uses a
    ''' local connection but the class-level _OleDbCommand, clearing that command's parameters
    ''' before and after use so no earlier values shift the positional binding.
    ''' </summary>
    Public Function GetTicketDetails(Optional ByVal UserCode As String = "", Optional ByVal TicketSlNo As String = "", Optional ByVal filter As String = "") As DataTable
        Dim _appSetting As New AppSettings()
        Dim _sqlCon As New OleDb.OleDbConnection()
        Dim oleCommand As New OleDb.OleDbCommand()
        Dim tickets As New DataTable()
        Dim _StrSql As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            _StrSql = "SELECT CRMTICKETS.CT_SLNO, MULTIHOSPITAL.MHC_DESC, "
            _StrSql += "  CRMTICKETS.CTC_NAME, "
            _StrSql += "  CRMTICKETS.CTC_GENDER, "
            _StrSql += "  CRMTICKETS.CTC_MOBILE, "
            _StrSql += "  INTRODUCTIONSOURCE.IS_DESC, "
            _StrSql += "  INTRODUCTIONSOURCE.IS_CODE , "
            _StrSql += "  CRMTICKETS.MH_CODE, "
            _StrSql += "  CRMTICKETS.SA_CODE, "
            _StrSql += "  CRMTICKETS.PT_NO, "
            _StrSql += "  CRMTICKETS.DO_CODE, "
            _StrSql += "  CRMTICKETS.CR_CODE, "
            _StrSql += "  CRMTICKETS.SG_CODE, "
            _StrSql += "  CRMTICKETS.GR_CODE, "
            _StrSql += "  CRMTICKETS.PFOP_SLNO, "
            _StrSql += "  CRMTICKETS.CP_CODE, "
            _StrSql += "  CRMTICKETS.TSC_ID, "
            _StrSql += "  DOCTOR.DOC_NAME, "
            _StrSql += "  SALUTATION.SAC_DESC , "
            _StrSql += "  PATIENT.PTC_PTNAME, "
            _StrSql += "  CTD_LASTVISITDATE, "
            _StrSql += "  CRMREQUESTTYPES.CRC_DESC, "
            _StrSql += "  FBSUBGROUP.SGC_DESC, "
            _StrSql += "  FBGROUP.GRC_DESC, "
            _StrSql += "  PFOPTIONS.PFC_OPTION, "
            _StrSql += "  CRMPRIORITY.CPC_PRIORITY, "
            _StrSql += "  CRMTICKETS.US_CODE, "
            _StrSql += "  CRMTICKETSTATUS.TSC_STATUS, "
            _StrSql += "  CRMTICKETS.TSC_SUBJECT, "
            _StrSql += "  CRMTICKETS.TSC_DETAIL, "
            _StrSql += "  CRMTICKETS.TSC_CANCEL, "
            _StrSql += "  CRMTICKETS.TSC_CANCELUSCODE, "
            _StrSql += "  TSD_CANCELDATE, "
            _StrSql += "  CRMTICKETS.TSD_DATE, "
            _StrSql += "  CRMTICKETS.CTN_DAYAGE , "
            _StrSql += "  CRMTICKETS.CTN_MONTHAGE, "
            _StrSql += "  CRMTICKETS.CTN_YEARAGE, "
            ' The agent's name and email come from USERS through CTC_AGENTUSCODE, aliased
            ' AGENTNAME and AGENTEMAIL; the ticket's US_CODE is returned as a plain column and is
            ' not joined.
            _StrSql += "  USERS.USC_NAME AGENTNAME,USERS.USC_EMAIL AGENTEMAIL,CRMTICKETS.CTC_AGENTUSCODE "
            ' The joins use Oracle's comma-FROM syntax. The (+) marks make DOCTOR, SALUTATION,
            ' PATIENT, CRMREQUESTTYPES, CRMPRIORITY and USERS optional, so a ticket without a
            ' match there still appears with NULL columns. A ticket lacking a match in any
            ' unmarked table is left out.
            _StrSql += "FROM MULTIHOSPITAL, "
            _StrSql += "  CRMTICKETS, "
            _StrSql += "  INTRODUCTIONSOURCE, "
            _StrSql += "  DOCTOR, "
            _StrSql += "  SALUTATION, "
            _StrSql += "  PATIENT, "
            _StrSql += "  CRMREQUESTTYPES, "
            _StrSql += "  FBSUBGROUP, "
            _StrSql += "  FBGROUP, "
            _StrSql += "  PFOPTIONS, "
            _StrSql += "  CRMPRIORITY, "
            _StrSql += "  CRMTICKETSTATUS, "
            _StrSql += "  USERS "
            _StrSql += "WHERE CRMTICKETS.MH_CODE      =MULTIHOSPITAL.MH_CODE "
            _StrSql += "AND CRMTICKETS.IS_CODE        =INTRODUCTIONSOURCE.IS_CODE "
            _StrSql += "AND CRMTICKETS.DO_CODE        =DOCTOR.DO_CODE(+) "
            _StrSql += "AND CRMTICKETS.SA_CODE        =SALUTATION.SA_CODE(+) "
            _StrSql += "AND CRMTICKETS.PT_NO          =PATIENT.PT_NO (+) "
            _StrSql += "AND CRMTICKETS.CR_CODE        =CRMREQUESTTYPES.CR_CODE(+) "
            _StrSql += "AND CRMTICKETS.SG_CODE        =FBSUBGROUP.SG_CODE "
            _StrSql += "AND CRMTICKETS.GR_CODE        =FBGROUP.GR_CODE "
            _StrSql += "AND CRMTICKETS.PFOP_SLNO      =PFOPTIONS.PFOP_SLNO "
            _StrSql += "AND CRMTICKETS.CP_CODE        =CRMPRIORITY.CP_CODE(+) "
            _StrSql += "AND CRMTICKETS.TSC_ID         =CRMTICKETSTATUS.TSC_ID "
            _StrSql += "AND CRMTICKETS.CTC_AGENTUSCODE =USERS.US_CODE(+) "
            ' NVL treats a NULL cancel flag as 'N', so only tickets whose flag is set to something
            ' other than 'N' are excluded.
            _StrSql += "AND NVL(CRMTICKETS.TSC_CANCEL,'N')   ='N' "
            ' Placeholders are appended in the same order as their values, agent before ticket
            ' number, which positional binding relies on.
            If UserCode <> "" And UserCode.Trim.Length > 0 Then
                _StrSql += " AND CRMTICKETS.CTC_AGENTUSCODE=?"
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = UserCode
            End If
            If TicketSlNo <> "" And TicketSlNo.Trim.Length > 0 Then
                _StrSql += " AND CRMTICKETS.CT_SLNO=?"
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = TicketSlNo
            End If

            ' filter is appended verbatim, so it must be a complete condition that begins with a
            ' space and AND and ends with a space, because ORDER BY is appended right after it.
            If filter.Trim.Length > 0 Then
                _StrSql += filter
            End If

            _StrSql += "ORDER BY TSD_DATE DESC"
            _OleDbCommand.CommandText = _StrSql
            Using oleDbreader = _OleDbCommand.ExecuteReader()
                tickets.Load(oleDbreader)
            End Using
            Return tickets
        Catch ex As Exception
            ' The class-level _oleDbTrans is rolled back only when it belongs to this method's own
            ' connection; this method begins no transaction of its own.
            If _oleDbTrans IsNot Nothing AndAlso _oleDbTrans.Connection Is _sqlCon Then _oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception(ex.Message)
        Finally
            ' Clearing here leaves the shared command without stale parameters for the next method
            ' that uses it.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active introduction sources as code/description pairs; NVL makes a NULL active flag
    ''' count as inactive. Oracle returns unquoted identifiers in upper case, so the columns are
    ''' IS_CODE and IS_DESC.
    ''' </summary>
    Public Function GetSourceOfInfo() As DataTable
        Dim _appSetting As New AppSettings()
        Dim _sqlCon As New OleDb.OleDbConnection()
        Dim oleCommand As New OleDb.OleDbCommand()
        Dim sources As New DataTable()
        Dim _StrSql As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _StrSql = "SELECT IS_code,is_desc FROM introductionsource WHERE NVL(active,'N')='Y'"
            _OleDbCommand.CommandText = _StrSql
            Using oleDbreader = _OleDbCommand.ExecuteReader()
                sources.Load(oleDbreader)
            End Using
            Return sources
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active request types; NVL on CRC_STATUS leaves out rows whose status is NULL. These
    ''' CR_CODE values are the ones GetTicketDetails outer-joins to CRMREQUESTTYPES.
    ''' </summary>
    Public Function GetRequestTypes() As DataTable
        Dim _appSetting As New AppSettings()
        Dim _sqlCon As New OleDb.OleDbConnection()
        Dim oleCommand As New OleDb.OleDbCommand()
        Dim types As New DataTable()
        Dim _StrSql As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _StrSql = "SELECT CR_CODE,CRC_DESC FROM CRMREQUESTTYPES WHERE NVL(CRC_STATUS,'N')='Y'"
            _OleDbCommand.CommandText = _StrSql
            Using oleDbreader = _OleDbCommand.ExecuteReader()
                types.Load(oleDbreader)
            End Using
            Return types
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns agent-to-subgroup mappings with the subgroup description and user name; a GroupCode
    ''' of zero or below returns every mapping. A failure returns Nothing instead of throwing, so
    ''' callers must check for Nothing before using the table.
    ''' </summary>
    Public Function GetCrmAgents(Optional ByVal GroupCode As Integer = 0) As DataTable
        Dim _appSetting As New AppSettings()
        Dim _sqlCon As New OleDb.OleDbConnection()
        Dim _OleDbCommand As New OleDb.OleDbCommand()
        Dim dt As New DataTable()
        Dim _StrSql As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            _StrSql += "SELECT CRMAGENTMAPPING.SG_CODE, "
            _StrSql += "  FBSUBGROUP.SGC_DESC, "
            _StrSql += "  CRMAGENTMAPPING.US_CODE, "
            _StrSql += "  USERS.USC_NAME "
            _StrSql += "FROM CRMAGENTMAPPING, "
            _StrSql += "  USERS, "
            _StrSql += "  FBSUBGROUP "
            _StrSql += "WHERE CRMAGENTMAPPING.SG_CODE=FBSUBGROUP.SG_CODE "
            _StrSql += "AND CRMAGENTMAPPING.US_CODE  =USERS.US_CODE"
            If GroupCode > 0 Then
                ' GroupCode is an Integer, so the concatenation only ever adds digits to the SQL.
                _StrSql += "   AND CRMAGENTMAPPING.SG_CODE=" & GroupCode & ""
            End If
            _OleDbCommand.CommandText = _StrSql
            Using oleDbreader = _OleDbCommand.ExecuteReader()
                dt.Load(oleDbreader)
            End Using
            _sqlCon.Close()
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active ticket statuses as TSC_ID/TSC_STATUS pairs, with NULL TSC_ACTIVE counted as
    ''' inactive; GetTicketDetails joins tickets against CRMTICKETSTATUS on the same TSC_ID.
    ''' </summary>
    Public Function GetCrmStatus() As DataTable
        Dim _appSetting As New AppSettings()
        Dim _sqlCon As New OleDb.OleDbConnection()
        Dim oleCommand As New OleDb.OleDbCommand()
        Dim dt As New DataTable()
        Dim _StrSql As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _StrSql = "SELECT TSC_ID,TSC_STATUS FROM CRMTICKETSTATUS WHERE NVL(TSC_ACTIVE,'N')='Y'"
            _OleDbCommand.CommandText = _StrSql
            Using oleDbreader = _OleDbCommand.ExecuteReader()
                dt.Load(oleDbreader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns at most the three most recent visit dates for the patient number, newest first, in
    ''' one VSD_DATE column; a patient with no visits gives an empty table.
    ''' </summary>
    Public Function GetLastVisitByPtID(ByVal PatId As String) As DataTable
        Dim _appSetting As New AppSettings()
        Dim _sqlCon As New OleDb.OleDbConnection()
        Dim oleCommand As New OleDb.OleDbCommand()
        Dim dt As New DataTable()
        Dim _StrSql As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            ' ORDER BY sits in the inner query because Oracle assigns ROWNUM before an ORDER BY at
            ' the same level. Filtering ROWNUM<4 outside therefore keeps the first three sorted
            ' rows, so a patient with five visits yields the latest three.
            _StrSql = "SELECT VSD_DATE FROM ( SELECT VSD_DATE FROM VISITMAST WHERE PT_NO=?  ORDER BY VSD_DATE DESC) WHERE  ROWNUM<4 "
            _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(PatId, "")
            _OleDbCommand.CommandText = _StrSql
            Using oleDbreader = _OleDbCommand.ExecuteReader()
                dt.Load(oleDbreader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the PFOPTIONS issue options mapped through CRMISSUEMAPPING. The GroupCode argument is
    ''' matched against CRMISSUEMAPPING.SG_CODE, and a code with no mappings yields an empty table.
    ''' </summary>
    Public Function GetCrmNatureOfIssueByGroupCode(ByVal GroupCode As Integer) As DataTable
        Dim _appSetting As New AppSettings()
        Dim _sqlCon As New OleDb.OleDbConnection()
        Dim oleCommand As New OleDb.OleDbCommand()
        Dim dt As New DataTable()
        Dim _StrSql As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _StrSql = "SELECT PFOPTIONS.PFOP_SLNO, "
            _StrSql += "  PFOPTIONS.PFC_OPTION "
            _StrSql += "FROM PFOPTIONS, "
            _StrSql += "  CRMISSUEMAPPING "
            _StrSql += "WHERE CRMISSUEMAPPING.PFOP_SLNO=PFOPTIONS.PFOP_SLNO "
            ' GroupCode is an Integer, so it is concatenated as digits rather than bound as a
            ' parameter.
            _StrSql += "AND CRMISSUEMAPPING.SG_CODE    =" & GroupCode & ""
            _OleDbCommand.CommandText = _StrSql
            Using oleDbreader = _OleDbCommand.ExecuteReader()
                dt.Load(oleDbreader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

End Class
