' Reads and writes central sterile (CSSD) data over OLE DB: active machines by category, machine
' schedules for a day, staff names, and sterilization batch headers with their item lines. Each
' method opens its own connection from AppSettings.GetConnectionString, builds SQL text (Oracle
' functions such as TO_DATE, TRUNC, NVL and to_char), and disposes the command and connection in
' Finally. Text values are put into the SQL with single quotes doubled, while numbers and serials
' go through positional "?" parameters bound in the order they are added. SaveCSSDprocessStart and
' deleteprocessStartItem run all their statements in one transaction and keep
' PRODUCTIONMAST.PMC_CSSDSTATUS in step with the detail rows: 'S' when an item batch is added, 'N'
' when it is removed. Errors are written to the log through SaveTextToFile; most methods then
' return Nothing or False, but GetScheduleForMachine rethrows.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Reflection

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.SettingsDto
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core.CssdDto

Partial Public Class CssdDAL

    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Returns active machines (EQ_STATUS 'Y') of one equipment category, joined to their type,
    ''' sorted by machine name, or Nothing after logging any error. A query that matches no rows
    ''' returns an empty DataTable, not Nothing.
    ''' </summary>
    Function GetMachines(ByVal MachineCategory As String, Optional ByVal sFilter As String = "") As DataTable

        Dim _appSettings As AppSettings = New AppSettings()
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim dt As DataTable = New DataTable

        Dim sCmd As String = ""

        Try
            cn.ConnectionString = _appSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            sCmd = ""
            sCmd = sCmd + " SELECT  "
            sCmd = sCmd + "    A.EQ_CODE,  "
            sCmd = sCmd + "    A.EQ_NAME,  "
            sCmd = sCmd + "    A.EQ_MANUFACTURER,   "
            sCmd = sCmd + "    A.EQ_STATUS,  "
            sCmd = sCmd + "    A.HRSDURATION,  "
            sCmd = sCmd + "    A.MINSDURATION, "
            sCmd = sCmd + "    B.CATEGORY, "
            sCmd = sCmd + "    B.EQ_TYPE_CODE, "
            sCmd = sCmd + "    B.EQ_TYPE "
            sCmd = sCmd + "FROM EQUIPMENTS  A,  EQUIPMENT_TYPES B "
            sCmd = sCmd + "WHERE  "
            sCmd = sCmd + "    A.EQ_TYPE_CODE=B.EQ_TYPE_CODE "
            sCmd = sCmd + "    AND  A.EQ_STATUS='Y' "
            ' The category is trimmed and upper-cased before comparison, so " autoclave " matches
            ' CATEGORY 'AUTOCLAVE'; it must not be Nothing, or the Trim call throws and the method
            ' returns Nothing.
            sCmd = sCmd + "    AND  B.CATEGORY ='" & Replace(MachineCategory.Trim.ToUpper, "'", "''") & "' "

            If sFilter <> "" Then
                ' The filter is a case-insensitive substring match on either name or code: sFilter
                ' "aut" becomes LIKE '%AUT%' against both UPPER(EQ_NAME) and UPPER(EQ_CODE).
                sCmd = sCmd & "       AND (UPPER(A.EQ_NAME) LIKE '%" & Replace(sFilter.ToUpper, "'", "''") & "%' OR  UPPER(A.EQ_CODE) LIKE '%" & Replace(sFilter.ToUpper, "'", "''") & "%') "
            End If

            'order by 
            sCmd = sCmd + " order by A.EQ_NAME  "

            cmd.CommandText = sCmd
            ' DataTable.Load takes its columns from the reader, so the column names are the SELECT
            ' aliases (EQ_CODE, CATEGORY and so on).
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using

            cn.Close()

            Return dt
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns time slots for one or more machines on the calendar day of FromDate. The result
    ''' unions two sources: the default times stored on EQUIPMENTS (tagged 'MS') and day-specific
    ''' rows from EQUIPMENTSCHEDULE (tagged 'TS'). Unlike the other readers, a failure is logged and
    ''' then rethrown.
    ''' </summary>
    Function GetScheduleForMachine(ByVal EquipmentId As String, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal MhCode As String = "") As DataTable

        Dim _appSettings As AppSettings = New AppSettings()
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim dt As DataTable = New DataTable
        Dim scmd As String = ""

        Try
            cn.ConnectionString = _appSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            ' An empty EquipmentId skips the query and returns an empty table with no columns.
            If EquipmentId.Length > 0 Then

                ' Turns a comma-separated code list into an SQL IN list: "M1,M2" becomes
                ' "'M1','M2'", and a quote inside a code is doubled first. Spaces are kept, so
                ' "M1, M2" yields ' M2' with a leading space; codes should be passed without
                ' spaces after the commas.
                EquipmentId = "'" + EquipmentId.Replace("'", "''").Replace(",", "','") + "'"

                sCmd = " SELECT EQ_CODE MACHINECODE, "
                sCmd = sCmd & "       EQ_NAME MACHINENAME, "
                sCmd = sCmd & "       SCH_TIME_FROM FROMTIME, "
                sCmd = sCmd & "       SCH_TIME_TO TOTIME, "
                ' A default schedule reports no break ('N') when the break start is NULL or equals
                ' the break end, for example 13:00 to 13:00; any other pair gives 'Y'.
                sCmd = sCmd & "    (CASE WHEN (SCH_BREAK_FROM = SCH_BREAK_TO OR SCH_BREAK_FROM IS NULL) "
                sCmd = sCmd & "       THEN 'N' "
                sCmd = sCmd & "       ELSE 'Y' END) ISBREAK, "
                sCmd = sCmd & "       SCH_BREAK_FROM BREAKSTARTTIME, "
                sCmd = sCmd & "       SCH_BREAK_TO BREAKENDTIME, "
                sCmd = sCmd & "       SCH_DURATION SLOTDUATION, "
                ' The SCHEDULEFROM tag tells callers which branch a row came from: 'MS' for the
                ' EQUIPMENTS defaults, 'TS' for an EQUIPMENTSCHEDULE entry.
                sCmd = sCmd & "       'MS' SCHEDULEFROM "
                sCmd = sCmd & "  FROM EQUIPMENTS "
                sCmd = sCmd & " WHERE EQ_CODE IN (" + EquipmentId + ") "
                ' The optional MhCode is checked against EQC_MHCODE on EQUIPMENTS here and against
                ' MH_CODE in the two EQUIPMENTSCHEDULE clauses below.
                If MhCode <> "" Then
                    sCmd = sCmd & "       AND EQC_MHCODE = '" + Replace(MhCode, "'", "''") + "' "
                End If
                ' A machine's default times are returned only when it has no EQUIPMENTSCHEDULE row
                ' for that day, so a day-specific schedule replaces the default instead of being
                ' listed next to it.
                sCmd = sCmd & "       AND NOT EXISTS "
                sCmd = sCmd & "                  (SELECT EQUIPMENTSCHEDULE.EQ_CODE "
                sCmd = sCmd & "                     FROM EQUIPMENTSCHEDULE "
                sCmd = sCmd & "                    WHERE EQUIPMENTSCHEDULE.EQ_CODE = EQUIPMENTS.EQ_CODE "
                sCmd = sCmd & "                          AND EQUIPMENTSCHEDULE.EQ_CODE IN "
                sCmd = sCmd & "                                 (" + EquipmentId + ") "
                If MhCode <> "" Then
                    sCmd = sCmd & "                          AND MH_CODE = '" + Replace(MhCode, "'", "''") + "' "
                End If
                ' TRUNC drops the time of day from ESD_SCHDATE, so any entry on the same calendar
                ' date as FromDate matches the date built with the dd/MM/yyyy mask.
                sCmd = sCmd & "                          AND TRUNC (ESD_SCHDATE) = TO_DATE('" & New ClassDbFunctions().GetDateString(FromDate, "dd/MM/yyyy") & "','dd/MM/yyyy')) "
                ' The second branch returns the day-specific slots, with a NULL break flag read as
                ' 'N'.
                sCmd = sCmd & "UNION ALL "
                sCmd = sCmd & "SELECT EQUIPMENTSCHEDULE.EQ_CODE MACHINECODE, "
                sCmd = sCmd & "       EQUIPMENTS.EQ_NAME MACHINENAME, "
                sCmd = sCmd & "       ESD_FROM FROMTIME, "
                sCmd = sCmd & "       ESD_TO TOTIME, "
                sCmd = sCmd & "       NVL( EQUIPMENTSCHEDULE.ESC_BREAK,'N') ISBREAK, "
                sCmd = sCmd & "       ESD_BREAKFROM BREAKSTARTTIME, "
                sCmd = sCmd & "       ESD_BREAKTO BREAKENDTIME, "
                sCmd = sCmd & "       ESN_DURATION SLOTDUATION, "
                sCmd = sCmd & "       'TS' SCHEDULEFROM "
                sCmd = sCmd & "  FROM EQUIPMENTSCHEDULE, EQUIPMENTS "
                sCmd = sCmd & " WHERE EQUIPMENTSCHEDULE.EQ_CODE = EQUIPMENTS.EQ_CODE "
                sCmd = sCmd & "       AND EQUIPMENTSCHEDULE.EQ_CODE IN "
                sCmd = sCmd & "              (" + EquipmentId + ") "
                If MhCode <> "" Then
                    sCmd = sCmd & "       AND MH_CODE = '" + Replace(MhCode, "'", "''") + "' "
                End If
                sCmd = sCmd & "                          AND TRUNC (ESD_SCHDATE) = TO_DATE('" & New ClassDbFunctions().GetDateString(FromDate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
                ' Rows whose ESC_CANCEL flag is 'Y' are left out; a NULL flag counts as not
                ' cancelled.
                sCmd = sCmd & " AND NVL(ESC_CANCEL,'N') = 'N' "
                ' Within one machine, rows are ordered by start time, and on equal times the
                ' descending tag puts 'TS' before 'MS'.
                sCmd = sCmd & "ORDER BY MACHINENAME,FROMTIME, SCHEDULEFROM DESC "

                cmd.CommandText = sCmd

                Using reader As OleDbDataReader = cmd.ExecuteReader()
                    dt.Load(reader)
                End Using

                If dt.Rows.Count > 0 Then
                    Return dt
                Else
                    Return dt
                End If

            Else
                cn.Close()
                Return dt
            End If

        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The logged exception is wrapped and rethrown, so callers must handle failures here,
            ' unlike the other readers, which return Nothing.
            Throw New Exception(ex.Message, ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Like GetMachines, but returns each machine's default schedule with the times formatted as
    ''' text for display. Returns Nothing after logging any error.
    ''' </summary>
    Function GetMachinesWithScheduleTimes(ByVal MachineCategory As String, Optional ByVal sFilter As String = "") As DataTable

        Dim _appSettings As AppSettings = New AppSettings()
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim dt As DataTable = New DataTable

        Dim sCmd As String = ""

        Try
            cn.ConnectionString = _appSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            ' In the mask 'FMHH12FM:MIPM' the first FM drops the leading zero of the hour and the
            ' second FM turns padding back on for the minutes, so 09:05 reads "9:05AM" and 14:30
            ' reads "2:30PM".
            sCmd = " Select A.EQ_CODE, A.EQ_NAME, A.EQ_CODE, A.EQ_NAME,to_char(A.SCH_TIME_FROM, 'FMHH12FM:MIPM') ""SCH_TIME_FROM"",to_char(A.SCH_TIME_TO, 'FMHH12FM:MIPM') ""SCH_TIME_TO"",to_char(A.SCH_BREAK_FROM, 'FMHH12FM:MIPM') ""SCH_BREAK_FROM"",to_char(A.SCH_BREAK_TO, 'FMHH12FM:MIPM') ""SCH_BREAK_TO"",A.SCH_DURATION from EQUIPMENTS A, EQUIPMENT_TYPES B where A.EQ_TYPE_CODE=B.EQ_TYPE_CODE "
            ' The category is compared as given, without the Trim and ToUpper that GetMachines
            ' applies, so the caller must pass it in the stored case.
            sCmd = sCmd + "and A.EQ_STATUS='Y' and B.CATEGORY='" & Replace(MachineCategory, "'", "''") & "' "

            If sFilter <> "" Then
                ' This filter matches machine names only, not codes: "ster" becomes LIKE '%STER%'
                ' against UPPER(EQ_NAME).
                sCmd = sCmd & "       AND UPPER(A.EQ_NAME) LIKE '%" & Replace(sFilter.ToUpper, "'", "''") & "%' "
            End If

            'order by 
            sCmd = sCmd + " order by A.EQ_NAME  "

            cmd.CommandText = sCmd
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using

            cn.Close()

            Return dt
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the staff codes and names whose name contains sFilter (all when it is empty), sorted by
    ''' name. Returns Nothing on error.
    ''' </summary>
    Function GetStaff(Optional ByVal sFilter As String = "") As DataTable

        Dim _appSettings As AppSettings = New AppSettings()
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim dt As DataTable = New DataTable

        Dim sCmd As String = ""

        Try
            cn.ConnectionString = _appSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            sCmd = "select EM_Code, EMC_Name from EMPMASTER"
            If sFilter <> "" Then
                ' The single positional parameter is bound to the upper-cased filter wrapped in
                ' wildcards. When the filter is empty, no WHERE clause and no parameter are added,
                ' so all staff are returned.
                sCmd = sCmd + " where UPPER(EMC_Name) LIKE ? "
                cmd.Parameters.AddWithValue("?", "%" & sFilter.ToUpper & "%")
            End If

            'order by 
            sCmd = sCmd + " order by EMC_Name  "

            cmd.CommandText = sCmd
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using

            cn.Close()

            Return dt
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves a sterilization batch in one transaction and returns True on commit or False after
    ''' rollback. An action of "goForAdd" (compared case-insensitively, ignoring surrounding spaces)
    ''' inserts a new header, marks the booking and adds the item lines. Any other action value
    ''' rewrites the existing batch: it replaces its item lines and updates the header's process
    ''' readings.
    ''' </summary>
    Function SaveCSSDprocessStart(_CSSDstartEndProcessDto As CSSDstartEndProcessDto, currentaction As String) As Boolean

        Dim _AppSettings As New AppSettings()
        Dim _Connection As New OleDb.OleDbConnection()
        Dim _COm As New OleDb.OleDbCommand()
        Dim _Transaction As OleDbTransaction
        Dim sSql As String = ""

        _Connection.ConnectionString = _AppSettings.GetConnectionString()
        _Connection.Open()
        _COm.Connection = _Connection
        ' The connection and transaction are opened before the Try block, so a failure to connect
        ' goes to the caller as an exception instead of returning False.
        _Transaction = _Connection.BeginTransaction
        _COm.Transaction = _Transaction

        Try

            If String.Compare(currentaction.ToLower.Trim, "goForAdd".ToLower.Trim) = 0 Then
                sSql = "insert into CSSDSTERILIZATIONMAST(EQ_CODE,STD_STARTTIME,STD_ENDTIME,STC_PROCESSEDBY,US_CODE,CSN_SLNO,STN_SLNO,STC_BATCHNO,"
                sSql = sSql & "STN_EXUAST,STN_PREVACCUM,STN_LASTVACCUM,STN_STERILTEMP,STC_STERILPRESSURE,STN_STERILTIME,STD_EXPIRYDATE,STD_REALSTARTTIME,CSN_HUMIDITY) values("

                sSql = sSql & "'" & Replace(_CSSDstartEndProcessDto.MachineCode, "'", "''") & "', "
                ' With InvariantCulture, a start time of 14:30 becomes "02:30:00 PM", which the
                ' Oracle mask reads back through hh, mi, ss and the AM/PM indicator.
                sSql = sSql & "to_date('" & _CSSDstartEndProcessDto.StartTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss PM'), "
                sSql = sSql & "to_date('" & _CSSDstartEndProcessDto.EndTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss PM'), "
                sSql = sSql & "'" & Replace(_CSSDstartEndProcessDto.ProcessedBy, "'", "''") & "', "
                sSql = sSql & "'" & Replace(_CSSDstartEndProcessDto.User, "'", "''") & "', "
                ' OLE DB binds "?" by position, so the eight AddWithValue calls below must stay in
                ' column order: AppointMentNo, serialHdr, exuast, prevaccum, lastvaccum, Strtemp,
                ' Strtime, humidity. Inserting or moving a placeholder without moving its
                ' AddWithValue shifts every later value.
                sSql = sSql & "?, "
                sSql = sSql & "?,"
                sSql = sSql & "'" & Replace(_CSSDstartEndProcessDto.sterilizationbatch, "'", "''") & "', "
                sSql = sSql & "?, "
                sSql = sSql & "?, "
                sSql = sSql & "?, "
                sSql = sSql & "?, "
                sSql = sSql & "'" & Replace(_CSSDstartEndProcessDto.pressure, "'", "''") & "', "
                sSql = sSql & "?, "
                ' Date.MinValue marks an expiry date that was not set, and it is stored as NULL.
                If _CSSDstartEndProcessDto.expirydate <> Date.MinValue Then
                    sSql = sSql & "to_date('" & _CSSDstartEndProcessDto.expirydate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss PM') ,"
                Else
                    sSql = sSql & " NULL,"
                End If
                If _CSSDstartEndProcessDto.RealStartTime <> Date.MinValue Then
                    ' The real start time is formatted without seconds, so it is stored with
                    ' minute precision, unlike the start and end times.
                    sSql = sSql & "to_date('" & _CSSDstartEndProcessDto.RealStartTime.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi PM'), "
                Else
                    sSql = sSql & " NULL,"
                End If
                sSql = sSql & "? "
                sSql = sSql & " )"

                _COm.CommandText = sSql
                ' The same command object is reused for every statement, so its parameters are
                ' cleared each time. Otherwise, stale values would be sent with the next
                ' statement.
                _COm.Parameters.Clear()
                _COm.Parameters.AddWithValue("?", _CSSDstartEndProcessDto.AppointMentNo)
                _COm.Parameters.AddWithValue("?", _CSSDstartEndProcessDto.serialHdr)
                _COm.Parameters.AddWithValue("?", _CSSDstartEndProcessDto.exuast)
                _COm.Parameters.AddWithValue("?", _CSSDstartEndProcessDto.prevaccum)
                _COm.Parameters.AddWithValue("?", _CSSDstartEndProcessDto.lastvaccum)
                _COm.Parameters.AddWithValue("?", _CSSDstartEndProcessDto.Strtemp)
                _COm.Parameters.AddWithValue("?", _CSSDstartEndProcessDto.Strtime)
                _COm.Parameters.AddWithValue("?", _CSSDstartEndProcessDto.humidity)
                _COm.ExecuteNonQuery()

                sSql = ""

                ' The booking identified by the appointment number is flagged as having its items
                ' added. The number is bound as a string here, whereas the header insert binds it
                ' with its own type.
                sSql = "update cssdbooking set CSC_ITEMADDED='Y' where CSN_SLNO=?"
                _COm.CommandText = sSql
                _COm.Parameters.Clear()
                _COm.Parameters.AddWithValue("?", Convert.ToString(_CSSDstartEndProcessDto.AppointMentNo))
                _COm.ExecuteNonQuery()

            End If
            If String.Compare(currentaction.ToLower.Trim, "goForAdd".ToLower.Trim) = 0 Then
                ' Each item line is inserted and its production batch marked 'S'. An empty
                ' ItemList leaves only the header and booking changes.
                For Each aItem As CSSDstartEndProcessDtoDetails In _CSSDstartEndProcessDto.ItemList
                    ' STN_SLNO for each line comes from the item's serialDtl, not from the
                    ' header's serialHdr, so the caller must set serialDtl for the line to belong
                    ' to this header.
                    sSql = "insert into CSSDSTERILIZATIONDETL(STN_SLNO,IT_CODE,PMC_BATCHNO,STN_QTY) values("
                    sSql = sSql & "?, "
                    sSql = sSql & "'" & Replace(aItem.Item, "'", "''") & "', "
                    sSql = sSql & "'" & Replace(aItem.Batch, "'", "''") & "', "
                    sSql = sSql & "?)"
                    _COm.CommandText = sSql
                    _COm.Parameters.Clear()
                    _COm.Parameters.AddWithValue("?", aItem.serialDtl)
                    _COm.Parameters.AddWithValue("?", aItem.Quantity)
                    _COm.ExecuteNonQuery()

                    ' The production batch is matched by item code and batch number; no parameters
                    ' are bound, so the collection is cleared just before.
                    sSql = "update PRODUCTIONMAST set PMC_CSSDSTATUS='S' where PRODUCTIONMAST.IT_CODE='" & Replace(aItem.Item, "'", "''") _
                     & "' and PRODUCTIONMAST.PMC_BATCHNO='" & Replace(aItem.Batch, "'", "''") & "'"
                    _COm.CommandText = sSql
                    _COm.Parameters.Clear()
                    _COm.ExecuteNonQuery()
                Next
            Else
                ' Edit path: all existing lines of the header are deleted by serialHdr and then
                ' rebuilt from ItemList. The new lines carry each item's serialDtl, so it must
                ' equal serialHdr for them to stay under this header. Items no longer in the list
                ' keep PMC_CSSDSTATUS 'S'; only deleteprocessStartItem sets a batch back to 'N'.
                sSql = "delete CSSDSTERILIZATIONDETL where STN_SLNO=?"
                _COm.CommandText = sSql
                _COm.Parameters.Clear()
                _COm.Parameters.AddWithValue("?", _CSSDstartEndProcessDto.serialHdr)
                _COm.ExecuteNonQuery()

                For Each aItem As CSSDstartEndProcessDtoDetails In _CSSDstartEndProcessDto.ItemList
                    sSql = "insert into CSSDSTERILIZATIONDETL(STN_SLNO,IT_CODE,PMC_BATCHNO,STN_QTY) values("
                    sSql = sSql & "?, "
                    sSql = sSql & "'" & Replace(aItem.Item, "'", "''") & "', "
                    sSql = sSql & "'" & Replace(aItem.Batch, "'", "''") & "', "
                    sSql = sSql & "?)"
                    _COm.CommandText = sSql
                    _COm.Parameters.Clear()
                    _COm.Parameters.AddWithValue("?", aItem.serialDtl)
                    _COm.Parameters.AddWithValue("?", aItem.Quantity)
                    _COm.ExecuteNonQuery()

                    sSql = "update PRODUCTIONMAST set PMC_CSSDSTATUS='S' where PRODUCTIONMAST.IT_CODE='" & Replace(aItem.Item, "'", "''") _
                     & "' and PRODUCTIONMAST.PMC_BATCHNO='" & Replace(aItem.Batch, "'", "''") & "' "
                    _COm.CommandText = sSql
                    _COm.Parameters.Clear()
                    _COm.ExecuteNonQuery()
                Next

                ' Only the batch number (upper-cased here, though the insert stores it as given),
                ' the pressure, the vacuum, exhaust, temperature and time readings, the expiry,
                ' the real start time and the humidity are updated. The machine, start and end
                ' times, operator and user keep their inserted values.
                sSql = "update CSSDSTERILIZATIONMAST set STC_BATCHNO='" & Replace(_CSSDstartEndProcessDto.sterilizationbatch.ToUpper, "'", "''") & "',  "
                sSql = sSql & " STC_STERILPRESSURE='" & Replace(_CSSDstartEndProcessDto.pressure, "'", "''") & "',  "
                ' The seven parameters below follow the SET order and end with serialHdr for the
                ' WHERE clause: prevaccum, lastvaccum, exuast, Strtemp, Strtime, humidity,
                ' serialHdr.
                sSql = sSql & " STN_PREVACCUM=?,  "

                sSql = sSql & " STN_LASTVACCUM=?,  "
                sSql = sSql & " STN_EXUAST=?,  "
                sSql = sSql & " STN_STERILTEMP=?,  "
                sSql = sSql & " STN_STERILTIME =?,  "

                If _CSSDstartEndProcessDto.expirydate <> Date.MinValue Then
                    sSql = sSql & " STD_EXPIRYDATE=to_date('" & _CSSDstartEndProcessDto.expirydate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss PM'), "
                Else
                    sSql = sSql & " STD_EXPIRYDATE=NULL,   "
                End If
                If _CSSDstartEndProcessDto.RealStartTime <> Date.MinValue Then
                    sSql = sSql & " STD_REALSTARTTIME=to_date('" & _CSSDstartEndProcessDto.RealStartTime.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi PM'), "
                Else
                    sSql = sSql & " STD_REALSTARTTIME=NULL,   "
                End If
                sSql = sSql & " CSN_HUMIDITY =? "
                sSql = sSql & "    where STN_SLNO = ?"
                _COm.CommandText = sSql
                _COm.Parameters.Clear()
                _COm.Parameters.AddWithValue("?", _CSSDstartEndProcessDto.prevaccum)
                _COm.Parameters.AddWithValue("?", _CSSDstartEndProcessDto.lastvaccum)
                _COm.Parameters.AddWithValue("?", _CSSDstartEndProcessDto.exuast)
                _COm.Parameters.AddWithValue("?", _CSSDstartEndProcessDto.Strtemp)
                _COm.Parameters.AddWithValue("?", _CSSDstartEndProcessDto.Strtime)
                _COm.Parameters.AddWithValue("?", _CSSDstartEndProcessDto.humidity)
                _COm.Parameters.AddWithValue("?", _CSSDstartEndProcessDto.serialHdr)
                _COm.ExecuteNonQuery()
            End If

            ' Header, booking, line and production status changes are committed together; any
            ' failure before this point rolls them all back.
            _Transaction.Commit()
            _Connection.Close()

            Return True

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The rollback undoes every statement already run in this call, and the caller only
            ' sees False; the error details go to the log.
            _Transaction.Rollback()
            Return False
        Finally
            _COm.Dispose()
            _Connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Removes the given item lines from a sterilization batch and sets each one's production batch
    ''' back to PMC_CSSDSTATUS 'N', all in one transaction. Returns True on commit or False after
    ''' rollback; the header row is never touched.
    ''' </summary>
    Function deleteprocessStartItem(_CSSDstartEndProcessDto As CSSDstartEndProcessDto) As Boolean

        Dim _AppSettings As New AppSettings()
        Dim _Connection As New OleDb.OleDbConnection()
        Dim _COm As New OleDb.OleDbCommand()
        Dim _Transaction As OleDbTransaction
        Dim sSql As String = ""

        _Connection.ConnectionString = _AppSettings.GetConnectionString()
        _Connection.Open()
        _COm.Connection = _Connection
        _Transaction = _Connection.BeginTransaction
        _COm.Transaction = _Transaction

        Try

            For Each aItem As CSSDstartEndProcessDtoDetails In _CSSDstartEndProcessDto.ItemList
                ' A line is matched by its serialDtl, item code and batch number together, so only
                ' that item batch is removed from that header; a line that matches nothing deletes
                ' zero rows without error.
                sSql = "delete CSSDSTERILIZATIONDETL where STN_SLNO=?"
                sSql = sSql & " and IT_CODE='" & Replace(aItem.Item, "'", "''") & "' "
                sSql = sSql & " and PMC_BATCHNO= '" & Replace(aItem.Batch, "'", "''") & "' "
                _COm.CommandText = sSql
                _COm.Parameters.Clear()
                _COm.Parameters.AddWithValue("?", aItem.serialDtl)
                _COm.ExecuteNonQuery()

                ' The status goes back to 'N' for the item batch even when no line was deleted
                ' above, since this update does not depend on the delete's row count.
                sSql = "update PRODUCTIONMAST set PMC_CSSDSTATUS='N' where PRODUCTIONMAST.IT_CODE='" & Replace(aItem.Item, "'", "''") _
                & "' and PRODUCTIONMAST.PMC_BATCHNO='" & Replace(aItem.Batch, "'", "''") & "'"
                _COm.CommandText = sSql
                _COm.Parameters.Clear()
                _COm.ExecuteNonQuery()
            Next

            ' An empty ItemList commits an empty transaction and still returns True.
            _Transaction.Commit()
            _Connection.Close()

            Return True

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            _Transaction.Rollback()
            Return False
        Finally
            _COm.Dispose()
            _Connection.Dispose()
        End Try

    End Function

End Class
