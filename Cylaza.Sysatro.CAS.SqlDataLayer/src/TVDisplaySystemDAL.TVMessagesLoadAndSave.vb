' Reads and writes scheduled TV display messages and a few related lookups in an Oracle database
' through OleDb. Most public methods create and open their own connection from AppSettings, build
' SQL text with positional "?" placeholders filled in order by AddTextParameter, and load the
' reader into a DataTable. SaveTVMessages instead runs several statements in one transaction. A
' schedule row in TVDISPLAYSchedule links by TSN_SLNO to zero or more TVDISPLAYSETTINGS rows,
' which link by TDN_SLNO to TVDISPLAYDEVICE, and the load queries walk that chain with outer
' joins. Failures inside each method's Try block are logged through AppSettings.SaveTextToFile and
' reported as Nothing or False rather than rethrown.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Partial Public Class TVDisplaySystemDAL
    ''' <summary>
    ''' Date formatter used by LoadDrLeave to write the leave date in the dd/MM/yyyy form that the
    ''' query's TO_DATE mask expects.
    ''' </summary>
    Private _genFun As ClassDbFunctions
    ''' <summary>
    ''' Returns the TDC_IPADDRESS rows of TVDISPLAYDEVICE whose MH_CODE and address both match, so a
    ''' caller can treat an empty table as an unregistered device and a non-empty one as registered.
    ''' A failed query returns Nothing, which callers must tell apart from an empty table.
    ''' </summary>
    Public Function CheckIPAddress(Optional mhcode As String = "", Optional ByVal IPAddress As String = "") As DataTable
        Dim _appSetting As New AppSettings()
        Dim _sqlCon As New System.Data.OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim dtCheckLogin As New DataTable

        Dim strQry As String = ""
        Dim ls_str As String = ""
        Dim ls_Condition As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strQry += "SELECT TVDISPLAYDEVICE.TDC_IPADDRESS FROM TVDISPLAYDEVICE"
            strQry += "    WHERE TVDISPLAYDEVICE.MH_CODE= ?"
            strQry += "    AND  TVDISPLAYDEVICE.TDC_IPADDRESS= ?"
            _OleDbCommand.CommandText = strQry
            ' OleDb binds "?" placeholders by position, so mhcode must be added before IPAddress
            ' to follow the MH_CODE then TDC_IPADDRESS order in the text.
            AddTextParameter(_OleDbCommand, mhcode)
            AddTextParameter(_OleDbCommand, IPAddress)
            ' DataTable.Load reads the whole result before the reader is disposed, so the returned
            ' table does not depend on the connection staying open.
            Using _SQLReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtCheckLogin.Load(_SQLReader)
            End Using
            _sqlCon.Close()
            Return dtCheckLogin
        Catch ex As Exception
            ' The log entry names this class, the method and the current request URL; the method
            ' then returns Nothing instead of rethrowing.
            Call _appSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            ' Runs on success and failure alike, so the command and connection are released even
            ' when Open or the query throws.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active text messages, those with TSC_DISPLAYTYPE 'TT' and TSC_STATUS 'Y', with their
    ''' target settings and the device's scroll and video options, optionally leaving out messages
    ''' whose text the caller already has.
    ''' </summary>
    Public Function LoadTVMessages(Optional msg As String = "") As DataTable
        Dim _appSetting As New AppSettings()
        Dim _sqlCon As New System.Data.OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim dtCheckLogin As New DataTable

        Dim strQry As String = ""
        Dim ls_str As String = ""
        Dim ls_Condition As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon


            strQry += "SELECT TVDISPLAYSCHEDULE.*, "
            strQry += "  TVDISPLAYSETTINGS.MH_CODE, "
            strQry += "  TVDISPLAYSETTINGS.TSN_SLNO, "
            strQry += "  TVDISPLAYSETTINGS.US_CODE, "
            strQry += "  TVDISPLAYSETTINGS.TDN_SLNO, "
            strQry += "  TVDISPLAYDEVICE.TDC_SCROLLNEWS ,TVDISPLAYDEVICE.TDC_VIDEODISPLAY,TVDISPLAYDEVICE.TDC_VIDEOPOS"
            strQry += "   FROM TVDISPLAYSCHEDULE, "
            strQry += "  TVDISPLAYSETTINGS, "
            strQry += "  TVDISPLAYDEVICE "
            ' The Oracle (+) marks make both joins outer joins. A schedule row with no settings
            ' still appears with null settings and device columns, and a row with several settings
            ' appears once per settings row, so one message assigned to three displays yields
            ' three rows.
            strQry += "   WHERE TVDISPLAYSCHEDULE.TSN_SLNO=TVDISPLAYSETTINGS.TSN_SLNO(+) "
            strQry += "    AND TVDISPLAYSETTINGS.TDN_SLNO  =TVDISPLAYDEVICE.TDN_SLNO(+)"
            ' msg is a comma-separated list of message texts, and each item gets its own
            ' placeholder and parameter, so "A,B" becomes NOT IN(?,?) bound to "A" and "B". Items
            ' are not trimmed, so "A, B" excludes " B" with its leading space. An empty msg skips
            ' the filter.
            If msg <> "" Then
                Dim msgPlaceholders As New List(Of String)
                For Each msgItem As String In msg.Split(","c)
                    msgPlaceholders.Add("?")
                    ' Parameters are added before CommandText is set, which still works because
                    ' binding happens at execution. These are the only placeholders in the query,
                    ' so their order alone decides the binding.
                    AddTextParameter(_OleDbCommand, msgItem)
                Next
                strQry += "  AND TVDISPLAYSCHEDULE.TSC_TEXTMESSAGE NOT IN(" + String.Join(",", msgPlaceholders) + ")"
            End If
            ' The type and status filters are literals appended after the optional NOT IN clause,
            ' so they add no parameters.
            strQry += "  AND TSC_DISPLAYTYPE='TT'    "
            strQry += "   AND TSC_STATUS='Y'"
            _OleDbCommand.CommandText = strQry
            Using _SQLReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtCheckLogin.Load(_SQLReader)

            End Using
            _sqlCon.Close()
            Return dtCheckLogin
        Catch ex As Exception
            Call _appSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per distinct combination of doctor name, department description, doctor code
    ''' and salutation alias for doctors with a leave entry on DateFrm, sorted by name descending.
    ''' Omitting DateFrm passes Date's default value, midnight on 1 January of year 1.
    ''' </summary>
    Public Function LoadDrLeave(Optional ByVal DateFrm As Date = Nothing) As DataTable
        Dim _appSetting As New AppSettings()
        Dim _sqlCon As New System.Data.OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim dtCheckLogin As New DataTable

        Dim strQry As String = ""
        Dim ls_str As String = ""
        Dim ls_Condition As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon


            ' DISTINCT applies to the whole selected row, not only DOC_NAME, so a doctor appears
            ' more than once only when another selected column differs.
            strQry += "SELECT DISTINCT(DOCTOR.DOC_NAME), department.dpc_desc,"
            strQry += "  DOCLEAVE.DO_CODE, "
            ' SALUTATION is outer-joined, so a doctor without a matching salutation still appears,
            ' and NVL supplies 'Dr.' as the alias.
            strQry += "  NVL(SALUTATION.SAC_ALIAS,'Dr.') SAC_ALIAS "
            strQry += "FROM DOCLEAVE, "
            strQry += "  DOCTOR, "
            strQry += "  SALUTATION,SPECIALITY,department  "
            strQry += "  WHERE DOCLEAVE.DO_CODE =DOCTOR.DO_CODE "
            strQry += "  AND SPECIALITY.SP_CODE=DOCTOR.SP_CODE "
            strQry += "  and department.dp_code=SPECIALITY.dp_code "
            strQry += "  AND DOCTOR.SA_CODE     =SALUTATION.SA_CODE(+)"
            ' TRUNC drops the time part of DO_DATE, so any leave entry on that calendar day
            ' matches. The formatted string and the TO_DATE mask both use dd/MM/yyyy, so day and
            ' month are read in the same order.
            strQry += "  AND TRUNC (DOCLEAVE.DO_DATE)= TO_DATE ('" + _genFun.GetDateString(DateFrm, "dd/MM/yyyy") + "', 'dd/MM/yyyy') "
            strQry += "  ORDER BY DOCTOR.DOC_NAME DESC"

            _OleDbCommand.CommandText = strQry
            Using _SQLReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtCheckLogin.Load(_SQLReader)
            End Using
            _sqlCon.Close()
            Return dtCheckLogin
        Catch ex As Exception
            Call _appSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Inserts a new message when Tsn_SLNO is 0 and otherwise updates the message with that serial,
    ''' writing the schedule row and its TVDISPLAYSETTINGS targets in one transaction. Returns True
    ''' after commit and False after rollback. Exceptions while opening the connection or starting
    ''' the transaction happen before the Try and reach the caller.
    ''' </summary>
    Public Function SaveTVMessages(_tvMessages As TVMessagesDto) As Boolean
        Dim _appSetting As New AppSettings()
        Dim _OleDbCommand As New OleDbCommand
        Dim _sqlCon As New System.Data.OleDb.OleDbConnection
        Dim _oledbTrans As OleDbTransaction
        Dim strQry As String = ""
        _sqlCon.ConnectionString = _appSetting.GetConnectionString()
        _sqlCon.Open()
        _OleDbCommand.Connection = _sqlCon
        ' Every statement below runs on this one command enlisted in the transaction, so the lock,
        ' schedule row, settings rows and log row commit or roll back together.
        _oledbTrans = _sqlCon.BeginTransaction
        _OleDbCommand.Transaction = _oledbTrans
        Dim flag As Integer = 0
        Try
            If (_tvMessages.Tsn_SLNO = 0) Then
                ' A new serial is the current maximum plus one. An empty table gives 1, and a
                ' maximum of 41 gives 42.
                ' The table lock is held until commit or rollback, so concurrent saves take turns.
                strQry = "LOCK TABLE TVDISPLAYSchedule IN EXCLUSIVE MODE"
                _OleDbCommand.CommandText = strQry
                _OleDbCommand.ExecuteNonQuery()
                strQry = "select NVL(MAX(TSN_SLNO),0) from TVDISPLAYSchedule"
                _OleDbCommand.CommandText = strQry
                Dim TsnSlno As Integer = _OleDbCommand.ExecuteScalar + 1

                ' The placeholders here and the parameters added below must stay in the same
                ' order: display type, text (only when non-empty), status, user, schedule type,
                ' displayed-in, hospital code, file link and file name (each only when non-empty),
                ' then file type. The serial and the three dates are written as literals and take
                ' no parameters.
                strQry = "INSERT INTO TVDISPLAYSchedule(TSN_SLNO , "
                strQry += "    TSC_DISPLAYTYPE  , "
                strQry += "    TSC_TEXTMESSAGE  , "
                strQry += "    TSC_STATUS , "
                strQry += "    US_CODE , "
                strQry += "    TSC_SCHTYPE, "
                strQry += "    TSC_DISPLAYIN, "
                strQry += "    TSD_STARTTIME, "
                strQry += "    TSD_ENDTIME, "
                strQry += "    TSD_EDDATE,TSC_MHCODE,TSC_FILELINK,TSC_FILENAME,TSC_FILETYPE ) "
                strQry += "  VALUES ( "
                strQry += " " & TsnSlno & ", "
                strQry += " ?, "
                ' An empty text emits no placeholder here, and the matching check below adds no
                ' parameter, which keeps the two lists aligned. The file link and file name follow
                ' the same pattern.
                If _tvMessages.TscTextMessage <> "" Then
                    strQry += " ?, "
                Else
                    strQry += " '" + _tvMessages.TscTextMessage + "', "
                End If

                strQry += " ?, "
                strQry += " ? ,"
                strQry += " ? ,"
                strQry += " ? ,"
                ' PeriodFrom and PeriodTo keep the time of day, because the invariant-culture
                ' pattern HH:mm:ss matches Oracle's hh24:mi:ss, so 14:30:00 is stored as half past
                ' two in the afternoon. Tsc_Date keeps only the date.
                strQry += "TO_DATE ('" + _tvMessages.PeriodFrom.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh24:mi:ss')  ,"
                strQry += "TO_DATE ('" + _tvMessages.PeriodTo.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh24:mi:ss')  ,"
                strQry += " TO_DATE ('" + _tvMessages.Tsc_Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy'), "
                strQry += " ? ,"
                If _tvMessages.TSC_FILELINK <> "" Then
                    strQry += " ?, "
                Else
                    strQry += " '" + _tvMessages.TSC_FILELINK + "', "
                End If
                If _tvMessages.TSC_FILENAME <> "" Then
                    strQry += " ?, "
                Else
                    strQry += " '" + _tvMessages.TSC_FILENAME + "', "
                End If
                strQry += " ? )"
                _OleDbCommand.CommandText = strQry
                ' Clears the parameters left on the shared command by earlier statements before
                ' this insert's own parameters are added.
                _OleDbCommand.Parameters.Clear()
                AddTextParameter(_OleDbCommand, _tvMessages.Tsc_MsgType)
                If _tvMessages.TscTextMessage <> "" Then
                    ' Binds the text directly as VarWChar, the type AddTextParameter uses, without
                    ' its Nothing substitution. The surrounding check already excludes both
                    ' Nothing and empty values, since VB compares Nothing equal to "".
                    Dim parameter = New System.Data.OleDb.OleDbParameter("", System.Data.OleDb.OleDbType.VarWChar)
                    parameter.Value = _tvMessages.TscTextMessage
                    _OleDbCommand.Parameters.Add(parameter)
                End If
                AddTextParameter(_OleDbCommand, CStr(_tvMessages.TscStatus))
                AddTextParameter(_OleDbCommand, _tvMessages.UserCode)
                AddTextParameter(_OleDbCommand, _tvMessages.SheduleType)
                AddTextParameter(_OleDbCommand, _tvMessages.DisplayedIn)
                AddTextParameter(_OleDbCommand, _tvMessages.MhCode)
                If _tvMessages.TSC_FILELINK <> "" Then
                    Dim parameter1 = New System.Data.OleDb.OleDbParameter("", System.Data.OleDb.OleDbType.VarWChar)
                    parameter1.Value = _tvMessages.TSC_FILELINK
                    _OleDbCommand.Parameters.Add(parameter1)
                End If
                If _tvMessages.TSC_FILENAME <> "" Then
                    Dim parameter2 = New System.Data.OleDb.OleDbParameter("", System.Data.OleDb.OleDbType.VarWChar)
                    parameter2.Value = _tvMessages.TSC_FILENAME
                    _OleDbCommand.Parameters.Add(parameter2)
                End If
                AddTextParameter(_OleDbCommand, _tvMessages.TSC_FILETYPE)
                _OleDbCommand.ExecuteNonQuery()

                ' The targets depend on DisplayedIn. "SC" writes one settings row per MultiClinics
                ' entry, using its Clinics value as MH_CODE. "SD" writes one per Displays entry,
                ' using its DisplayDevices value as TDN_SLNO and the message's MhCode. Any other
                ' value writes none. For example, "SD" with three displays adds three rows, all
                ' carrying the new TsnSlno.
                If _tvMessages.DisplayedIn = "SC" Then
                    If _tvMessages.MultiClinics.Count > 0 Then
                        For Each mc In _tvMessages.MultiClinics
                            ' Each settings row reuses the TsnSlno computed under the lock, which
                            ' ties it to the schedule row inserted just above.
                            strQry = "INSERT INTO TVDISPLAYSETTINGS(TSN_SLNO , "
                            strQry += "    MH_CODE  , "
                            strQry += "    US_CODE , "
                            strQry += "    TDD_EDDATE ) "
                            strQry += "  VALUES ( "
                            strQry += " " & TsnSlno & ", "
                            strQry += " ?, "
                            strQry += " ?, "
                            strQry += " TO_DATE ('" + _tvMessages.Tsc_Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy')) "
                            _OleDbCommand.CommandText = strQry
                            _OleDbCommand.Parameters.Clear()
                            AddTextParameter(_OleDbCommand, mc.Clinics)
                            AddTextParameter(_OleDbCommand, _tvMessages.UserCode)
                            _OleDbCommand.ExecuteNonQuery()
                        Next
                    End If
                ElseIf _tvMessages.DisplayedIn = "SD" Then
                    If _tvMessages.Displays.Count > 0 Then
                        For Each dd In _tvMessages.Displays
                            strQry = "INSERT INTO TVDISPLAYSETTINGS(TSN_SLNO , "
                            strQry += "    TDN_SLNO  , "
                            strQry += "    MH_CODE  , "
                            strQry += "    US_CODE , "
                            strQry += "    TDD_EDDATE ) "
                            strQry += "  VALUES ( "
                            strQry += " " & TsnSlno & ", "
                            strQry += " ?, "
                            strQry += " ?, "
                            strQry += " ?, "
                            strQry += " TO_DATE ('" + _tvMessages.Tsc_Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy')) "
                            _OleDbCommand.CommandText = strQry
                            _OleDbCommand.Parameters.Clear()
                            AddTextParameter(_OleDbCommand, dd.DisplayDevices)
                            AddTextParameter(_OleDbCommand, _tvMessages.MhCode)
                            AddTextParameter(_OleDbCommand, _tvMessages.UserCode)
                            _OleDbCommand.ExecuteNonQuery()
                        Next

                    End If
                End If
                ' Only the update branch below writes an APPLOG entry.
                strQry = ""
            Else
                ' The update's placeholder order differs from the insert's: text (when non-empty),
                ' display type, status, user, schedule type, displayed-in, file link and file name
                ' (when non-empty), then file type. TSC_MHCODE is not part of the update, so its
                ' stored value stays.
                strQry = "UPDATE TVDISPLAYSchedule SET "

                If _tvMessages.TscTextMessage <> "" Then
                    strQry += "TSC_TEXTMESSAGE= ?,"
                Else
                    strQry += "TSC_TEXTMESSAGE='" + _tvMessages.TscTextMessage + "',"
                End If

                strQry += "TSC_DISPLAYTYPE= ?,TSC_STATUS= ?,"
                strQry += "US_CODE= ?,TSC_SCHTYPE= ?,TSC_DISPLAYIN= ?,"
                strQry += "TSD_STARTTIME=  TO_DATE ('" + _tvMessages.PeriodFrom.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh24:mi:ss')  ,"
                strQry += "TSD_ENDTIME=TO_DATE ('" + _tvMessages.PeriodTo.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh24:mi:ss') ,"
                strQry += "TSD_EDDATE= TO_DATE ('" + _tvMessages.Tsc_Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy'),"
                If _tvMessages.TSC_FILELINK <> "" Then
                    strQry += "TSC_FILELINK= ?,"
                Else
                    strQry += "TSC_FILELINK='" + _tvMessages.TSC_FILELINK + "',"
                End If
                If _tvMessages.TSC_FILENAME <> "" Then
                    strQry += "TSC_FILENAME= ?,"
                Else
                    strQry += "TSC_FILENAME='" + _tvMessages.TSC_FILENAME + "',"
                End If
                strQry += "  TSC_FILETYPE= ?"

                ' The row is chosen by the serial written into the WHERE clause, so it takes no
                ' parameter.
                strQry += " WHERE TSN_SLNO='" & _tvMessages.Tsn_SLNO & "' "
                _OleDbCommand.CommandText = strQry
                _OleDbCommand.Parameters.Clear()
                If _tvMessages.TscTextMessage <> "" Then
                    Dim parameter = New System.Data.OleDb.OleDbParameter("", System.Data.OleDb.OleDbType.VarWChar)
                    parameter.Value = _tvMessages.TscTextMessage
                    _OleDbCommand.Parameters.Add(parameter)
                End If
                AddTextParameter(_OleDbCommand, _tvMessages.Tsc_MsgType)
                AddTextParameter(_OleDbCommand, CStr(_tvMessages.TscStatus))
                AddTextParameter(_OleDbCommand, _tvMessages.UserCode)
                AddTextParameter(_OleDbCommand, _tvMessages.SheduleType)
                AddTextParameter(_OleDbCommand, _tvMessages.DisplayedIn)
                If _tvMessages.TSC_FILELINK <> "" Then
                    Dim parameter1 = New System.Data.OleDb.OleDbParameter("", System.Data.OleDb.OleDbType.VarWChar)
                    parameter1.Value = _tvMessages.TSC_FILELINK
                    _OleDbCommand.Parameters.Add(parameter1)
                End If
                If _tvMessages.TSC_FILENAME <> "" Then
                    Dim parameter2 = New System.Data.OleDb.OleDbParameter("", System.Data.OleDb.OleDbType.VarWChar)
                    parameter2.Value = _tvMessages.TSC_FILENAME
                    _OleDbCommand.Parameters.Add(parameter2)
                End If
                AddTextParameter(_OleDbCommand, _tvMessages.TSC_FILETYPE)
                _OleDbCommand.ExecuteNonQuery()

                ' For "SC" and "SD", the existing settings rows for this serial are deleted and
                ' rebuilt from the new list only when that list is non-empty. An empty list leaves
                ' the previous targets in place.
                If _tvMessages.DisplayedIn = "SC" Then
                    If _tvMessages.MultiClinics.Count > 0 Then
                        strQry = "DELETE FROM TVDISPLAYSETTINGS WHERE TVDISPLAYSETTINGS.TSN_SLNO=" & _tvMessages.Tsn_SLNO & " "
                        _OleDbCommand.CommandText = strQry
                        _OleDbCommand.ExecuteNonQuery()
                        For Each mc In _tvMessages.MultiClinics
                            strQry = "INSERT INTO TVDISPLAYSETTINGS(TSN_SLNO , "
                            strQry += "    MH_CODE  , "
                            strQry += "    US_CODE , "
                            strQry += "    TDD_EDDATE ) "
                            strQry += "  VALUES ( "
                            ' The update path keeps the caller's serial for the rebuilt settings
                            ' rows, so no new serial and no table lock are needed.
                            strQry += " " & _tvMessages.Tsn_SLNO & ", "
                            strQry += " ?, "
                            strQry += " ?, "
                            strQry += " TO_DATE ('" + _tvMessages.Tsc_Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy')) "
                            _OleDbCommand.CommandText = strQry
                            _OleDbCommand.Parameters.Clear()
                            AddTextParameter(_OleDbCommand, mc.Clinics)
                            AddTextParameter(_OleDbCommand, _tvMessages.UserCode)
                            _OleDbCommand.ExecuteNonQuery()
                        Next
                    End If
                ElseIf _tvMessages.DisplayedIn = "SD" Then
                    If _tvMessages.Displays.Count > 0 Then
                        strQry = "DELETE FROM TVDISPLAYSETTINGS WHERE TVDISPLAYSETTINGS.TSN_SLNO=" & _tvMessages.Tsn_SLNO & " "
                        _OleDbCommand.CommandText = strQry
                        _OleDbCommand.ExecuteNonQuery()
                        For Each dd In _tvMessages.Displays
                            strQry = "INSERT INTO TVDISPLAYSETTINGS(TSN_SLNO , "
                            strQry += "    TDN_SLNO  , "
                            strQry += "    MH_CODE  , "
                            strQry += "    US_CODE , "
                            strQry += "    TDD_EDDATE ) "
                            strQry += "  VALUES ( "
                            strQry += " " & _tvMessages.Tsn_SLNO & ", "
                            strQry += " ?, "
                            strQry += " ?, "
                            strQry += " ?, "
                            strQry += " TO_DATE ('" + _tvMessages.Tsc_Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy')) "
                            _OleDbCommand.CommandText = strQry
                            _OleDbCommand.Parameters.Clear()
                            AddTextParameter(_OleDbCommand, dd.DisplayDevices)
                            AddTextParameter(_OleDbCommand, _tvMessages.MhCode)
                            AddTextParameter(_OleDbCommand, _tvMessages.UserCode)
                            _OleDbCommand.ExecuteNonQuery()
                        Next
                    End If
                ElseIf _tvMessages.DisplayedIn = "AC" Then
                    strQry = "DELETE FROM TVDISPLAYSETTINGS WHERE TVDISPLAYSETTINGS.TSN_SLNO=" & _tvMessages.Tsn_SLNO & " "
                    _OleDbCommand.CommandText = strQry
                    _OleDbCommand.ExecuteNonQuery()
                End If
                strQry = ""

                ' The audit row records module 'TV', the serial as document number, type 'TV
                ' MESSAGES', action 'M' and the user. Both dates come from the database clock
                ' through SYSDATE.
                strQry = " INSERT INTO APPLOG ( "
                strQry += "   APC_MODULE,APD_DATE,"
                strQry += "   APC_DOCNO,APD_DOCDATE,APC_TYPE,"
                strQry += "   APC_ACTION,"
                strQry += "   US_CODE"
                strQry += "   )  "
                strQry += "VALUES ("
                strQry += " 'TV', "
                strQry += " SYSDATE , "
                strQry += " '" & _tvMessages.Tsn_SLNO & "', "
                strQry += " SYSDATE , "
                strQry += " 'TV MESSAGES', "
                strQry += " 'M', "
                strQry += " ?"
                strQry += " ) "

                _OleDbCommand.CommandText = strQry
                _OleDbCommand.Parameters.Clear()
                AddTextParameter(_OleDbCommand, _tvMessages.UserCode)
                _OleDbCommand.ExecuteNonQuery()
            End If
            ' Reached only after every statement has succeeded. Committing also releases the table
            ' lock taken on the insert path.
            _oledbTrans.Commit()
            _sqlCon.Close()
            Return True
        Catch ex As Exception
            ' Undoes every statement already run, including a schedule row inserted before a
            ' failing settings insert, and releases the table lock.
            _oledbTrans.Rollback()
            Call _appSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally

            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns schedule rows joined to their settings, optionally limited to one serial. Each
    ''' message yields one row per settings row, or a single row with null settings columns when it
    ''' has none. DisplayType turns the codes TT, VD, PT and IG into readable labels and gives null
    ''' for any other code. Message is the text with each word capitalized by initcap.
    ''' </summary>
    Public Function GetTVMessageDetails(Optional TsnSlNo As String = "") As DataTable
        Dim strQry As String = ""
        Dim dtTvMessages As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strQry = "SELECT TVDISPLAYSchedule.TSN_SLNO , "
            strQry += "  TVDISPLAYSETTINGS.MH_CODE , "
            strQry += "  TVDISPLAYSETTINGS.TDN_SLNO , "
            strQry += "  TVDISPLAYSchedule.TSC_DISPLAYIN ,NVL (TVDISPLAYSchedule.TSC_DISPLAYTYPE, '') Type, "
            strQry += "  DECODE (NVL (TVDISPLAYSchedule.TSC_DISPLAYTYPE, ''), 'TT', 'Text', 'VD', 'Video', 'PT', 'Power Point', 'IG', 'Image') DisplayType, "
            strQry += "  TVDISPLAYSchedule.TSC_FILETYPE, "
            strQry += "  TVDISPLAYSchedule.TSC_SCHTYPE , "
            strQry += "  TVDISPLAYSchedule.TSC_STATUS, "
            strQry += "  initcap(TVDISPLAYSchedule.TSC_TEXTMESSAGE) Message , "
            strQry += "  nvl(TSD_STARTTIME,null) starttime, "
            strQry += "  nvl(TSD_ENDTIME,null) endtime, "
            strQry += "  TVDISPLAYSchedule.TSD_EDDATE,TSC_FILELINK,TSC_FILENAME "
            strQry += " FROM TVDISPLAYSchedule,TVDISPLAYSETTINGS"
            strQry += " where  TVDISPLAYSchedule.TSN_SLNO=TVDISPLAYSETTINGS.TSN_SLNO(+) "
            ' An empty TsnSlNo returns every schedule row. Otherwise the serial is bound as text
            ' to the single placeholder.
            If Not IsNothing(TsnSlNo) And TsnSlNo <> "" Then
                strQry += " and TVDISPLAYSchedule.TSN_SLNO= ?"
                _OleDbCommand.Parameters.Clear()
                AddTextParameter(_OleDbCommand, TsnSlNo)
            End If

            _OleDbCommand.CommandText = strQry
            Using _SQLReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtTvMessages.Load(_SQLReader)
            End Using
            Return dtTvMessages
        Catch ex As Exception
            Call _appSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Appends an unnamed VarWChar parameter. OleDb matches parameters to "?" placeholders by
    ''' position, so callers must add them in the order the placeholders appear in the SQL text. A
    ''' Nothing value is bound as an empty string.
    ''' </summary>
    Private Sub AddTextParameter(ByVal command As OleDbCommand, ByVal value As String)
        Dim parameter = New System.Data.OleDb.OleDbParameter("", System.Data.OleDb.OleDbType.VarWChar)
        parameter.Value = If(value, "")
        command.Parameters.Add(parameter)
    End Sub
End Class
