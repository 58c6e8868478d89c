' Reads and writes scheduling data for equipment: CSSD sterilization runs and bookings,
' physiotherapy machine bookings, equipment blocks and breaks, and the doctor, staff, hospital,
' procedure and bill lookups these screens need. Each public method opens its own OLE DB
' connection from AppSettings.GetConnectionString, builds an Oracle SQL string by concatenation,
' runs it, and disposes the command and connection in Finally. Text values go through SqlText,
' which doubles single quotes, while numbers and formatted dates are pasted in directly. Writers
' run inside one transaction and report success as a Boolean. Failures are logged through
' AppSettings.SaveTextToFile; most methods then return Nothing or False, while a few rethrow. The
' only shared state is sClinicalUser, a table-name prefix that some methods load from
' AppSettings.GetClinicalUser before they use it.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web
''' <summary>
''' Holds no connection between calls, so one instance can be reused freely; the only thing carried
''' from one call to the next is the sClinicalUser prefix.
''' </summary>
Public Class PhysioDAL
    ''' <summary>
    ''' Prefix placed directly in front of clinical table names such as PHYSIOTHERAPY and
    ''' physiotherapyresult. Methods that use it reload it from AppSettings.GetClinicalUser first,
    ''' so its value never depends on which method ran earlier.
    ''' </summary>
    Dim sClinicalUser As String
    ''' <summary>
    ''' Starts the prefix empty, so any table name built with it before a method reloads it is used
    ''' without a prefix.
    ''' </summary>
    Sub New()
        sClinicalUser = ""
    End Sub
    ''' <summary>
    ''' Lists active machines (EQ_STATUS 'Y') of one equipment-type category, with type details
    ''' joined from EQUIPMENT_TYPES and rows sorted by name. An optional name fragment narrows the
    ''' list. Returns Nothing instead of an empty table when anything fails, so callers must test
    ''' for Nothing.
    ''' </summary>
    Public Function GetMachines(ByVal MachineCategory As String, Optional ByVal sFilter As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New DataTable
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            sSql = " SELECT  "
            sSql += "    A.EQ_CODE,  "
            sSql += "    A.EQ_NAME,  "
            sSql += "    A.EQ_MANUFACTURER,   "
            sSql += "    A.EQ_STATUS,  "
            sSql += "    A.HRSDURATION,  "
            sSql += "    A.MINSDURATION, "
            sSql += "    B.CATEGORY, "
            sSql += "    B.EQ_TYPE_CODE, "
            sSql += "    B.EQ_TYPE "
            sSql += "FROM EQUIPMENTS  A,  EQUIPMENT_TYPES B "
            sSql += "WHERE  "
            sSql += "    A.EQ_TYPE_CODE=B.EQ_TYPE_CODE "
            sSql += "    AND  A.EQ_STATUS='Y' "
            ' The category is trimmed and upper-cased before it is compared, so an argument of "
            ' abc " matches a stored CATEGORY of 'ABC' but not 'Abc'.
            sSql += "    AND  B.CATEGORY ='" & SqlText(MachineCategory.Trim.ToUpper) & "' "
            ' Name filtering is a case-insensitive substring match: both the stored name and the
            ' fragment are upper-cased, so "ray" becomes LIKE '%RAY%'. Percent and underscore
            ' characters in the fragment still act as LIKE wildcards.
            If sFilter <> "" Then
                sSql += "       AND UPPER(A.EQ_NAME) LIKE '%" & SqlText(sFilter.ToUpper) & "%' "
            End If
            sSql += " order by A.EQ_NAME  "
            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _Table.Load(reader)
            End Using
            ' Closes the connection before returning; the Dispose calls in Finally also run on
            ' this path and on the error path.
            _OleDbConnection.Close()
            Return _Table
        Catch ex As Exception
            ' Writes the method name, the exception message and the current request's raw URL to
            ' the log. Reading HttpContext.Current here means the logging step expects to run
            ' inside a web request.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns working hours, break times and slot length for one or more machines given as a
    ''' comma-separated code list, sorted by name. Unlike most methods here, a failure is logged and
    ''' then rethrown, wrapped in a new exception that carries the same message.
    ''' </summary>
    Public Function GetScheduleForMachine(ByVal EquipmentId As String, FromDate As Date, ToDate As Date) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New DataTable
        Dim sGetEquipCode As String = ""
        Dim sSql As String = ""
        _Table = New DataTable
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            If EquipmentId.Length > 0 Then
                ' Turns the code list into a quoted SQL IN list. SqlText runs first, so quotes
                ' inside codes are doubled before the commas are replaced. For example "12,15"
                ' becomes '12','15'. Spaces are kept, so "12, 15" becomes '12',' 15', and the
                ' second value then carries a leading space.
                EquipmentId = "'" + SqlText(EquipmentId).Replace(",", "','") & "'"
                sGetEquipCode = " SELECT EQ_CODE MachineCode, "
                sGetEquipCode += "       EQ_NAME MachineName, "
                sGetEquipCode += "       SCH_TIME_FROM FromTime, "
                sGetEquipCode += "       SCH_TIME_TO ToTime, "
                sGetEquipCode += "       SCH_BREAK_FROM BreakStartTime, "
                sGetEquipCode += "       SCH_BREAK_TO BreakEndTime, "
                ' The alias SlotDuation is the column name callers see in the returned table;
                ' renaming it changes what they must read.
                sGetEquipCode += "       SCH_DURATION SlotDuation "
                sGetEquipCode += "  FROM EQUIPMENTS "
                sGetEquipCode += " WHERE EQ_CODE in (" & EquipmentId & ")"
                sGetEquipCode += " ORDER BY EQ_NAME  "
                _OleDbCommand.CommandText = sGetEquipCode
                Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                    _Table.Load(reader)
                End Using

                ' Both branches return the same table, so a list that matches no machines yields
                ' an empty table rather than Nothing.
                If _Table.Rows.Count > 0 Then

                    Return _Table
                Else
                    Return _Table
                End If
            Else
                ' An empty code list skips the query entirely; control falls through to the final
                ' Return, which hands back the empty table created at the start.
                _OleDbConnection.Close()
            End If


        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message, ex)
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
        Return _Table
    End Function
    ''' <summary>
    ''' Same machine list as GetMachines, but adds the schedule and break times formatted as short
    ''' 12-hour text. Oracle's 'FMHH12FM:MIPM' renders 09:30 as "9:30AM" and 14:05 as "2:05PM": the
    ''' first FM drops the hour's leading zero, and the second FM restores padding for the minutes.
    ''' </summary>
    Public Function GetMachinesWithScheduleTimes(ByVal MachineCategory As String, Optional ByVal sFilter As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New DataTable
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            sSql = " Select A.EQ_CODE, A.EQ_NAME, A.EQ_CODE, A.EQ_NAME,to_char(A.SCH_TIME_FROM, 'FMHH12FM:MIPM') ""SCH_TIME_FROM"",to_char(A.SCH_TIME_TO, 'FMHH12FM:MIPM') ""SCH_TIME_TO"",to_char(A.SCH_BREAK_FROM, 'FMHH12FM:MIPM') ""SCH_BREAK_FROM"",to_char(A.SCH_BREAK_TO, 'FMHH12FM:MIPM') ""SCH_BREAK_TO"",A.SCH_DURATION from EQUIPMENTS A, EQUIPMENT_TYPES B where A.EQ_TYPE_CODE=B.EQ_TYPE_CODE "
            ' Unlike GetMachines, the category is neither trimmed nor upper-cased here, so it must
            ' match the stored CATEGORY exactly.
            sSql += "and A.EQ_STATUS='Y' and B.CATEGORY='" & SqlText(MachineCategory) & "' "
            If sFilter <> "" Then
                sSql += "       AND UPPER(A.EQ_NAME) LIKE '%" & SqlText(sFilter.ToUpper) & "%' "
            End If
            sSql += " order by A.EQ_NAME  "
            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _Table.Load(reader)
            End Using
            _OleDbConnection.Close()
            Return _Table
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns employee codes and names from EMPMASTER, sorted by name, with an optional
    ''' case-insensitive substring filter on the name; it serves as the staff pick-list for the CSSD
    ''' screens.
    ''' </summary>
    Public Function GetStaff(Optional ByVal sFilter As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New DataTable
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            sSql = "select EM_Code, EMC_Name from EMPMASTER"
            If sFilter <> "" Then
                sSql += " where UPPER(EMC_Name) LIKE '%" & SqlText(sFilter.ToUpper) & "%' "
            End If
            sSql += " order by EMC_Name  "
            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _Table.Load(reader)
            End Using
            _OleDbConnection.Close()
            Return _Table
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Saves a CSSD sterilization run. In "goForAdd" mode it inserts one CSSDSTERILIZATIONMAST
    ''' header and then one CSSDSTERILIZATIONDETL row per item. In any other mode it leaves the
    ''' header alone and upserts each item's quantity. All statements share one transaction, so the
    ''' whole save commits or rolls back together.
    ''' </summary>
    Public Function SaveCSSDprocessStart(ByVal _CSSDstartEndProcessDto As CSSDstartEndProcessDto, ByVal currentaction As String) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbTransaction As OleDbTransaction
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim sSql As String = ""
        ' Opening the connection and starting the transaction happen before Try, so a failure here
        ' reaches the caller as an exception rather than being logged and turned into False.
        _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
        _OleDbConnection.Open()
        _OleDbCommand.Connection = _OleDbConnection
        _OleDbTransaction = _OleDbConnection.BeginTransaction
        _OleDbCommand.Transaction = _OleDbTransaction
        Try

            ' The action is compared after trimming and lower-casing both sides, so " GoForAdd "
            ' also selects add mode.
            If String.Compare(currentaction.ToLower.Trim, "goForAdd".ToLower.Trim) = 0 Then
                sSql = "insert into CSSDSTERILIZATIONMAST(EQ_CODE,STD_STARTTIME,STD_ENDTIME,STC_PROCESSEDBY,US_CODE,STN_SLNO) values("
                sSql += "'" & SqlText(_CSSDstartEndProcessDto.MachineCode) & "', "
                ' Start and end times are sent as invariant-culture 12-hour text and parsed back
                ' by to_date with the same layout. A 14:30:00 start is sent as "... 02:30:00 PM".
                ' The PM in the Oracle mask accepts either meridian, so morning times parse as
                ' well.
                sSql += "to_date('" & _CSSDstartEndProcessDto.StartTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss PM'), "
                sSql += "to_date('" & _CSSDstartEndProcessDto.EndTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss PM'), "
                sSql += "'" & SqlText(_CSSDstartEndProcessDto.ProcessedBy) & "', "
                sSql += "'" & SqlText(_CSSDstartEndProcessDto.User) & "', "
                ' The header serial is pasted in without quotes, so serialHdr must already be
                ' numeric text; it is also the key that ties the detail rows to this header.
                sSql += _CSSDstartEndProcessDto.serialHdr & ")"

                _OleDbCommand.CommandText = sSql
                _OleDbCommand.ExecuteNonQuery()
                sSql = ""
            End If
            ' Detail rows are handled after the header insert because they carry the same
            ' STN_SLNO; in add mode every item is inserted without checking whether it already
            ' exists.
            If String.Compare(currentaction.ToLower.Trim, "goForAdd".ToLower.Trim) = 0 Then
                For Each itm As CSSDstartEndProcessDtoDetails In _CSSDstartEndProcessDto.ItemList
                    sSql = "insert into CSSDSTERILIZATIONDETL(STN_SLNO,IT_CODE,STN_QTY) values("
                    sSql += itm.serialDtl & ", "
                    sSql += "'" & SqlText(itm.Item) & "', "
                    sSql += itm.Quantity & ")"

                    _OleDbCommand.CommandText = sSql
                    _OleDbCommand.ExecuteNonQuery()
                Next
            Else
                ' In any other mode each item is upserted. A count on serial plus item code
                ' decides between updating the quantity and inserting a new row, so items already
                ' saved change in place while new items are appended. Rows no longer in ItemList
                ' are left untouched.
                For Each itm As CSSDstartEndProcessDtoDetails In _CSSDstartEndProcessDto.ItemList
                    Dim count As Integer = 0
                    count = 0

                    sSql = "select count(*) from CSSDSTERILIZATIONDETL where STN_SLNO=" & itm.serialDtl & " and IT_CODE='" & SqlText(itm.Item) & "'"
                    _OleDbCommand.CommandText = sSql
                    ' ExecuteScalar returns Oracle's count as an Object, which the late-bound
                    ' assignment converts to Integer.
                    count = _OleDbCommand.ExecuteScalar
                    sSql = ""
                    If count > 0 Then
                        sSql = "update CSSDSTERILIZATIONDETL set STN_QTY=" & itm.Quantity & " where "
                        sSql += "STN_SLNO=" & itm.serialDtl & " and IT_CODE='" & SqlText(itm.Item) & "'"
                    Else
                        sSql = "insert into CSSDSTERILIZATIONDETL(STN_SLNO,IT_CODE,STN_QTY) values("
                        sSql += itm.serialDtl & ", "
                        sSql += "'" & SqlText(itm.Item) & "', "
                        sSql += itm.Quantity & ")"
                    End If
                    _OleDbCommand.CommandText = sSql
                    _OleDbCommand.ExecuteNonQuery()
                Next
            End If
            ' The commit comes only after every statement has run, so a partial save is never
            ' visible.
            _OleDbTransaction.Commit()
            _OleDbConnection.Close()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rolls back the header and all detail statements, then reports False to the caller.
            _OleDbTransaction.Rollback()
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Tells whether a sterilization header with the given serial exists: the result table has one
    ''' row when it does and none when it does not. Only the "ProcessStart" sender builds a query.
    ''' Any other sender leaves the command text empty; ExecuteReader then throws, and the method
    ''' logs it and returns Nothing.
    ''' </summary>
    Public Function HeaderSearchResultDATA(ByVal serialno As Integer, Optional ByVal senderName As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As OleDbConnection
        _OleDbCommand = New OleDbCommand
        _OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim _DataTable As New DataTable
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            Select Case senderName
                Case "ProcessStart"
                    sSql = "Select STN_SLNO from CSSDSTERILIZATIONMAST where STN_SLNO=" & serialno
            End Select

            _OleDbCommand.CommandText = sSql
            Using ODataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DataTable.Load(ODataReader)
            End Using
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Proposes the next sterilization serial as zero-padded text. NVL(MAX+1, 1) starts at 1 on an
    ''' empty table. The value is prefixed with eight zeros and the last NoOfDigits characters are
    ''' kept: with a current maximum of 41 and NoOfDigits 6, 42 becomes "0000000042" and then
    ''' "000042". The value is read without reserving it.
    ''' </summary>
    Public Function NextDocNo(ByVal NoOfDigits As Integer) As String
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As OleDbConnection
        _OleDbCommand = New OleDbCommand
        _OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim _DataTable As New DataTable
        Try
            Dim _DocNo As String = ""
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' The negative start position (0 minus NoOfDigits) makes SUBSTR count from the right
            ' end. Because the padding is eight zeros, widths are only zero-filled up to eight
            ' characters beyond the number's own length.
            sSql = "Select substr( '00000000'||NVL(Max(STN_SLNO)+1,1),0-" & NoOfDigits & ") NextDocNo from CSSDSTERILIZATIONMAST"
            _OleDbCommand.CommandText = sSql
            _DocNo = _OleDbCommand.ExecuteScalar
            Return _DocNo
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds the search grid for sterilization runs. "ProcessStart" returns machine, date, slot,
    ''' duration, operator, item-type count and total quantity; "ProcessEnd" adds batch number and
    ''' expiry. Each non-empty criterion adds one AND clause before the GROUP BY tail. The inner
    ''' join to CSSDSTERILIZATIONDETL leaves out headers that have no detail rows.
    ''' </summary>
    Public Function SearchGridInfo(ByVal Serial As Integer, ByVal Machine As String, ByVal ScheduleDate As Date, ByVal TimeSlot As String, ByVal Duration As Integer, ByVal ProcessdedBy As String, ByVal SenderName As String, Optional ByVal viewTypeInfo As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As OleDbConnection
        _OleDbCommand = New OleDbCommand
        _OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim _DataTable As New DataTable
        Dim sEndpartSql As String = ""
        sEndpartSql = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            Select Case SenderName
                Case "ProcessStart"
                    ' Oracle date subtraction gives days, so multiplying by 24*60 gives minutes: a
                    ' run from 10:00 to 11:30 differs by 0.0625 days, which is 90 minutes.
                    ' count(D.IT_CODE) counts detail rows and sum(D.STN_QTY) totals their
                    ' quantities. The aliases, including "Serail", are the grid's column names.
                    sSql = "select M.STN_SLNO ""Serail"",E.EQ_NAME ""Machine"",to_char(M.STD_STARTTIME, 'dd/MM/yyyy') ""ScheduledDate"",to_char(M.STD_STARTTIME, 'FMHH12FM:MIPM') ""TimeSlot"",round(((M.STD_ENDTIME-M.STD_STARTTIME)* 24 * 60),0) ""Duration"",EMPM.EMC_NAME ""ProcessedBy"", count(D.IT_CODE) ""ItemTypes"", sum(D.STN_QTY) ""TotalItems"" from CSSDSTERILIZATIONMAST M, CSSDSTERILIZATIONDETL  D, EQUIPMENTS  E, EMPMASTER EMPM where EMPM.EM_CODE=M.STC_PROCESSEDBY and  E.EQ_CODE = M.EQ_CODE and M.STN_SLNO=D.STN_SLNO "
                    ' The GROUP BY and ORDER BY tail is held apart and appended last, so that the
                    ' optional filters below can be added to the WHERE clause first; newest
                    ' serials come first.
                    sEndpartSql = "group by M.STN_SLNO,E.EQ_NAME,M.STD_STARTTIME,M.STD_ENDTIME,EMPM.EMC_NAME Order by  M.STN_SLNO desc"
                Case "ProcessEnd"
                    sSql = "select M.STN_SLNO ""Serail"",E.EQ_NAME ""Machine"",to_char(M.STD_STARTTIME, 'dd/MM/yyyy') ""ScheduledDate"",to_char(M.STD_STARTTIME, 'FMHH12FM:MIPM') ""TimeSlot"",round(((M.STD_ENDTIME-M.STD_STARTTIME)* 24 * 60),0) ""Duration"",EMPM.EMC_NAME ""ProcessedBy"", count(D.IT_CODE) ""ItemTypes"", sum(D.STN_QTY) ""TotalItems"",M.STC_BATCHNO ""BatchNo"", to_char(M.STD_EXPIRYDATE,'dd/MM/yyyy') ""Expiry"" from CSSDSTERILIZATIONMAST M, CSSDSTERILIZATIONDETL  D, EQUIPMENTS  E, EMPMASTER EMPM where EMPM.EM_CODE=M.STC_PROCESSEDBY and  E.EQ_CODE = M.EQ_CODE and M.STN_SLNO=D.STN_SLNO "
                    sEndpartSql = "group by M.STN_SLNO,E.EQ_NAME,M.STD_STARTTIME,M.STD_ENDTIME,EMPM.EMC_NAME,M.STC_BATCHNO,M.STD_EXPIRYDATE Order by  M.STN_SLNO desc"

            End Select
            ' A serial of zero or less means "any serial"; the query never runs without a sender's
            ' SELECT, since an unknown sender leaves a string starting with " AND" that fails and
            ' yields Nothing.
            If Serial > 0 Then
                sSql += " AND "
                sSql += "M.STN_SLNO = " & Serial
            End If
            If Machine <> "" Then
                sSql += " AND "
                ' Upper(initcap(x)) equals Upper(x), so this is a case-insensitive substring match
                ' on the machine name.
                sSql += "Upper(initcap(E.EQ_NAME)) like '%" & SqlText(Machine.ToUpper) & "%'"
            End If

            ' A Date compared with Nothing tests against the type's default value, so passing the
            ' default date means "no date filter". Both sides are rendered as MM/DD/YYYY text,
            ' which compares only the calendar day.
            If ScheduleDate <> Nothing Then
                sSql += " AND "
                sSql += "TO_CHAR(M.STD_STARTTIME, 'MM/DD/YYYY') = '" & ScheduleDate.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) & "'"
            End If

            If TimeSlot <> "" Then
                sSql += " AND "
                ' The slot must match the same 'FMHH12FM:MIPM' text the grid shows, for example
                ' "9:30AM"; "09:30 AM" would not match.
                sSql += "to_char(M.STD_STARTTIME, 'FMHH12FM:MIPM') = '" & SqlText(TimeSlot) & "'"
            End If
            If Duration > 0 Then
                sSql += " AND "
                ' Duration is matched exactly in whole minutes, using the same rounded expression
                ' as the grid column, so 90 matches only runs that round to 90.
                sSql += "round(((M.STD_ENDTIME-M.STD_STARTTIME)* 24 * 60),0) = " & Duration
            End If
            If ProcessdedBy <> "" Then
                sSql += " AND "
                sSql += "Upper(initcap(EMPM.EMC_NAME)) like '%" & SqlText(ProcessdedBy.ToUpper) & "%'"
            End If
            If viewTypeInfo <> "" Then
                ' "yes" keeps runs with both a batch number and an expiry, "no" keeps runs with
                ' neither, and "all" or any other value adds no condition. A run with only one of
                ' the two set is returned only when no condition is added.
                Select Case viewTypeInfo
                    Case "yes"
                        sSql += " AND "
                        sSql += "M.STC_BATCHNO  IS NOT NULL and M.STD_EXPIRYDATE IS NOT NULL"
                    Case "no"
                        sSql += " AND "
                        sSql += "M.STC_BATCHNO  IS  NULL and M.STD_EXPIRYDATE IS NULL"
                    Case "all"

                End Select
            End If
            sSql += " " & sEndpartSql

            _OleDbCommand.CommandText = sSql
            Using ODataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DataTable.Load(ODataReader)
            End Using
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads a saved sterilization run for editing. "CSSDprocessStartHDR" returns the header with
    ''' machine and operator codes alongside their names, and the raw start date-time.
    ''' "CSSDprocessStartDTL" returns the item rows. Any other sender leaves the SQL empty, which
    ''' fails and returns Nothing.
    ''' </summary>
    Public Function HeaderSearchResult(ByVal Serial As Integer, ByVal senderName As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As OleDbConnection
        _OleDbCommand = New OleDbCommand
        _OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim _DataTable As New DataTable
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            Select Case senderName
                Case "CSSDprocessStartHDR"
                    sSql = "select M.STN_SLNO ""Serial"",E.EQ_NAME ""Machine"",E.EQ_Code ""Mcode"",M.STD_STARTTIME ""ScheduledDate"",to_char(M.STD_STARTTIME, 'FMHH12FM:MIPM') ""TimeSlot"",round(((M.STD_ENDTIME-M.STD_STARTTIME)* 24 * 60),0) ""Duration"",EMPM.EMC_NAME ""ProcessedBy"",EMPM.EM_CODE ""PBYcode"" from CSSDSTERILIZATIONMAST M, EQUIPMENTS  E, EMPMASTER EMPM where EMPM.EM_CODE=M.STC_PROCESSEDBY and  E.EQ_CODE = M.EQ_CODE and M.STN_SLNO=" & Serial
                Case "CSSDprocessStartDTL"
                    ' Rows are numbered 1, 2, 3 in item-description order by ROW_NUMBER, matching
                    ' the final ORDER BY. Items without a MEDDESC entry are left out by the inner
                    ' join.
                    sSql = "select ROW_NUMBER()  OVER (ORDER BY M.ITC_DESC ASC) ""SLno"", D.IT_Code ""ItemCode"",M.ITC_DESC ""ItemName"", STN_QTY ""Qty"" from CSSDSTERILIZATIONDETL D, MEDDESC M where M.IT_CODE=D.IT_CODE and D.STN_SLNO=" & Serial & " order by M.ITC_DESC"
            End Select
            _OleDbCommand.CommandText = sSql
            Using ODataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DataTable.Load(ODataReader)
            End Using
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Records the batch number (upper-cased) and expiry on a finished run. A DocNo of zero or less
    ''' runs no statement, yet still commits and returns True. The connection and transaction are
    ''' opened before Try, so failures there propagate to the caller.
    ''' </summary>
    Public Function UpdateBatchNoExpiry(ByVal DocNo As Integer, ByVal BatchNo As String, ByVal expiryDate As Date) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbTransaction As OleDbTransaction
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim sSql As String = ""

        _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
        _OleDbConnection.Open()
        _OleDbCommand.Connection = _OleDbConnection
        _OleDbTransaction = _OleDbConnection.BeginTransaction
        _OleDbCommand.Transaction = _OleDbTransaction
        Try
            If DocNo > 0 Then
                ' The expiry travels as invariant 12-hour text parsed back by to_date, the same
                ' round trip that SaveCSSDprocessStart uses for start and end times.
                sSql = "update CSSDSTERILIZATIONMAST set STC_BATCHNO='" & SqlText(BatchNo.ToUpper) & "', " & " STD_EXPIRYDATE=to_date('" & expiryDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss PM') where STN_SLNO=" & DocNo
                _OleDbCommand.CommandText = sSql
                _OleDbCommand.ExecuteNonQuery()
                sSql = ""
            End If
            _OleDbTransaction.Commit()
            _OleDbConnection.Close()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            _OleDbTransaction.Rollback()
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Creates a CSSD booking when Mode is empty; otherwise it only moves the end time of the
    ''' booking identified by Slno. Both paths run in one transaction and return True on commit or
    ''' False after rollback.
    ''' </summary>
    Public Function SaveCSSDbooking(ByVal _CSSDbookingSaveDto As CSSDbookingSaveDto, Optional ByVal Mode As String = "") As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbTransaction As OleDbTransaction
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand

        Dim sSql As String = ""
        Dim NeXTSLNO As String = ""

        _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
        _OleDbConnection.Open()
        _OleDbCommand.Connection = _OleDbConnection
        _OleDbTransaction = _OleDbConnection.BeginTransaction
        _OleDbCommand.Transaction = _OleDbTransaction
        Try
            If Mode = "" Then
                ' The exclusive table lock is held until the transaction commits or rolls back.
                ' This keeps other sessions from inserting between reading MAX(CSN_SLNO) and
                ' inserting the new row, so two concurrent bookings cannot receive the same
                ' serial.
                _OleDbCommand.CommandText = "LOCK TABLE cssdbooking IN EXCLUSIVE MODE"
                _OleDbCommand.ExecuteNonQuery()
                sSql = "Select NVL(Max(CSN_SLNO)+1,1) NextDocNo from cssdbooking"
                _OleDbCommand.CommandText = sSql
                ' NVL(MAX+1, 1) yields 1 for an empty table; Val turns the scalar into a number,
                ' which is then written quoted and left to Oracle to convert back.
                NeXTSLNO = _OleDbCommand.ExecuteScalar

                sSql = ""
                sSql = "insert into cssdbooking(CSN_SLNO, EQ_CODE, CSD_STARTTIME, CSD_ENDTIME, CSC_REMARKS, CSC_BOOKEDBY, US_CODE) values("
                sSql += "'" & Val(NeXTSLNO) & "', "
                sSql += "'" & SqlText(_CSSDbookingSaveDto.Equipment) & "', "
                sSql += "to_date('" & _CSSDbookingSaveDto.startTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss PM'), "
                sSql += "to_date('" & _CSSDbookingSaveDto.endTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss PM'), "
                sSql += "'" & SqlText(_CSSDbookingSaveDto.Remarks) & "', "
                sSql += "'" & SqlText(_CSSDbookingSaveDto.BookedBy) & "', "
                sSql += "'" & SqlText(_CSSDbookingSaveDto.user) & "')"
                _OleDbCommand.CommandText = sSql
                _OleDbCommand.ExecuteNonQuery()
                sSql = ""
            Else

                ' Edit mode changes only CSD_ENDTIME; machine, start time, remarks and booker are
                ' kept, so extending or shortening a booking never moves its start.
                sSql = "UPDATE CSSDBOOKING SET "
                sSql += " CSD_ENDTIME=to_date('" & _CSSDbookingSaveDto.endTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss PM')"
                sSql += " WHERE "
                sSql += " CSN_SLNO=" & _CSSDbookingSaveDto.Slno & " "
                _OleDbCommand.CommandText = sSql
                _OleDbCommand.ExecuteNonQuery()
            End If

            _OleDbTransaction.Commit()
            _OleDbConnection.Close()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            _OleDbTransaction.Rollback()
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reports whether a machine already has a CSSD booking starting at exactly the given moment.
    ''' Both sides are rendered as text to the second: Oracle's 'FMHH12FM:MI:ss PM' and .NET's
    ''' "h:mm:ss tt" both render 14:05:00 as "2:05:00 PM". Overlapping bookings with other start
    ''' times are not detected, and CSC_CANCELLED is not consulted.
    ''' </summary>
    Public Function checkWhetherBooked(ByVal MachineCode As String, ByVal startDTtime As Date) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New DataTable
        Dim sSql As String = ""
        Dim checkStatus As Boolean = False
        Dim count As Integer = 0
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            sSql = "select count(*) from cssdbooking B where B.eq_code='" & SqlText(MachineCode) & "' and to_char(B.CSD_STARTTIME, 'dd/MM/yyyy FMHH12FM:MI:ss PM')='" & startDTtime.ToString("dd/MM/yyyy h:mm:ss tt", CultureInfo.InvariantCulture) & "'"
            _OleDbCommand.CommandText = sSql
            count = _OleDbCommand.ExecuteScalar
            ' Any positive count counts as booked; a failure is logged and reported as False,
            ' which callers cannot tell apart from "not booked".
            If count > 0 Then
                checkStatus = True
            End If
            _OleDbConnection.Close()
            Return checkStatus
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns who booked the machine at that exact start moment, matched the same way as
    ''' checkWhetherBooked and returned in initcap. With no match, Convert.ToString turns the empty
    ''' scalar into an empty string; with several matches, the first row's value is used.
    ''' </summary>
    Public Function GetPersonName(ByVal MachineCode As String, ByVal startDTtime As Date) As String
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New DataTable
        Dim sSql As String = ""
        Dim Name As String = ""
        Dim count As Integer = 0
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            sSql = "select initcap(CSC_BOOKEDBY) Result from cssdbooking B where B.eq_code='" & SqlText(MachineCode) & "' and to_char(B.CSD_STARTTIME, 'dd/MM/yyyy FMHH12FM:MI:ss PM')='" & startDTtime.ToString("dd/MM/yyyy h:mm:ss tt", CultureInfo.InvariantCulture) & "'"
            _OleDbCommand.CommandText = sSql
            Name = Convert.ToString(_OleDbCommand.ExecuteScalar)
            _OleDbConnection.Close()
            Return Name
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns CSSD bookings for a comma-separated machine list whose entry date (ENT_DATE, not the
    ''' booked start) falls within the inclusive day range. The upper bound is ToDate at 23:59:59,
    ''' so the whole last day is included. Cancelled bookings are returned too, with CSC_CANCELLED
    ''' left for the caller to read.
    ''' </summary>
    Public Function GetAppointmentForCSSDMachine(ByVal MachineCode As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New DataTable
        Dim sSql As String = ""
        Dim sSqlCondition As String = ""
        Dim nCount As Integer = 0
        Try
            ' EQ_CODE in (45) and ENT_DATE between to_date('13/02/2016','dd/MM/yyyy') and to_date('13/02/2016','dd/MM/yyyy')
            MachineCode = "'" + SqlText(MachineCode).Replace(",", "','") & "'"
            sSqlCondition = " EQ_CODE in (" & MachineCode & ") and ENT_DATE between to_date('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            sSqlCondition += " and to_date('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            sSql = " SELECT  "
            sSql += "   CSN_SLNO,  "
            sSql += "   EQ_CODE,  "
            sSql += "   CSD_STARTTIME,  "
            sSql += "   CSD_ENDTIME,  "
            sSql += "   CSC_BOOKEDBY,  "
            sSql += "   CSC_REMARKS,  "
            sSql += "   CSC_CANCELLED,  "
            ' Start and end times are also returned as HHMM integers, so 14:05 becomes 1405; these
            ' numbers can be compared directly against slot times without date handling.
            sSql += "   TO_NUMBER (TO_CHAR (CSD_STARTTIME, 'HH24MI')) APBK_APPNFROM,  "
            sSql += "   TO_NUMBER (TO_CHAR (CSD_ENDTIME, 'HH24MI')) APBK_APPNTO,"
            sSql += "   ENT_DATE,trunc(ENT_DATE) AS EntDate  "
            sSql += " FROM CSSDBOOKING "
            ' The condition built above is never empty, so the WHERE clause is always added.
            If sSqlCondition.Length > 0 Then
                sSql += " WHERE " & sSqlCondition
            End If
            sSql += " ORDER BY  ENT_DATE ,CSD_STARTTIME "
            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _Table.Load(reader)
            End Using
            _OleDbConnection.Close()
            Return _Table
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns physiotherapy bookings for a comma-separated machine list whose BOOK_DATE falls
    ''' within the inclusive day range, sorted by date and start time. Cancelled rows are included,
    ''' with BOOK_CANCEL returned. The HHMM columns follow the same scheme as the CSSD version, so
    ''' the two tables can feed the same slot logic.
    ''' </summary>
    Public Function GetAppointmentForMachine(ByVal MachineCode As String, ByVal FromDate As Date, ByVal toDate As Date) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New DataTable
        Dim sSql As String = ""
        Dim sSqlCondition As String = ""
        Dim nCount As Integer = 0
        Try
            ' EQ_CODE in (45) and ENT_DATE between to_date('13/02/2016','dd/MM/yyyy') and to_date('13/02/2016','dd/MM/yyyy')
            MachineCode = "'" + SqlText(MachineCode).Replace(",", "','") & "'"
            sSqlCondition = " EQ_CODE in (" & MachineCode & ") and BOOK_DATE between to_date('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            sSqlCondition += " and to_date('" & toDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            sSql = " SELECT  "
            sSql += "   BK_SLNO, EQ_CODE, EQ_TYPE_CODE,  "
            sSql += "   REF_DOCODE, RD_CODE, PTC_NAME, PTC_PREFIX, "
            sSql += "   PT_NO, PTC_ADD1, PTC_ADD2,  "
            sSql += "   PTC_MOBILE, PTC_EMAIL, PTC_SEX,  "
            sSql += "   SA_CODE,  PTC_DOB, PTN_DAYAGE,  "
            sSql += "   PTN_MONTHAGE, PTN_YEARAGE, PTC_CONFIRM,  "
            sSql += "   REMARKS, RD_NOTES, BOOK_DATE,  "
            sSql += "   BOOK_FRMTIME, BOOK_TOTIME, BOOK_STATUS,  "
            sSql += "   TO_NUMBER(TO_CHAR(BOOK_FRMTIME,'HH24MI')) ApBk_AppNFrom, TO_NUMBER(TO_CHAR(BOOK_TOTIME,'HH24MI')) ApBk_AppNTo,"
            sSql += "   BOOK_CANCEL, IS_DNA, COMPLETED_TIME,  "
            sSql += "   ARRIVED_TIME, BMC_SLNO, RH_CODE,  "
            sSql += "   PG_CODE, ENT_DATE, EDIT_DATE,  "
            sSql += "   US_CODE, PTC_MARK, EMERGENCY_MARK,  "
            ' The procedure name comes from a correlated scalar subquery, so a booking with no
            ' procedure or an unknown code still appears, with an empty PROCNAME.
            sSql += "   ADV_EDDATE, DOD_EDDATE, PD_CODE,(SELECT PDC_DESC FROM PRODESCRIPTION WHERE PHYSIOBOOKING.PD_CODE=PRODESCRIPTION.PD_CODE) AS PROCNAME,  "
            sSql += "   DO_CODE, BC_CODE, OU_CODE,  "
            sSql += "   PROC_COMPLETE_REMARKS,PTC_CONFIRM AS CONFIRMAPP,IP_NO "
            sSql += " FROM PHYSIOBOOKING "
            If sSqlCondition.Length > 0 Then
                sSql += " where " & sSqlCondition
            End If
            sSql += " order by BOOK_DATE ,BOOK_FRMTIME "
            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _Table.Load(reader)
            End Using
            _OleDbConnection.Close()
            Return _Table
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns display-ready details for one booking, or for every non-cancelled booking when
    ''' BookNo is empty. Lookups such as user, salutation, procedure, doctors and hospital use
    ''' Oracle (+) outer joins, so gaps in them leave blank columns. The equipment join is inner, so
    ''' a booking whose machine is missing is dropped.
    ''' </summary>
    Public Function GetAppointmentDetailsByBookNo(ByVal BookNo As String, Optional ByVal _sFilter As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New DataTable
        Dim sSql As String = ""
        Dim sSqlCondition As String = ""
        Dim nCount As Integer = 0
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection


            sSql = "SELECT BOOK_DATE, "
            sSql += "       EMERGENCY_MARK, "
            sSql += "       PT_NO ""Patient Id"", "
            sSql += "       INITCAP (SALUTATION.SAC_ALIAS || PTC_NAME) ""Patient Name"", "
            ' Gender codes map to words; any other code yields NULL.
            sSql += "       DECODE (PTC_SEX,  'M', 'Male',  'F', 'Female','T','Transgender','O','Other') ""Gender"", "
            ' Age shows the largest non-zero unit: years 5 gives "5 Yrs"; years 0 and months 3
            ' gives "3 Months"; years 0, months 0 and days 12 gives "12 Days". NVL treats missing
            ' ages as 0.
            sSql += "       DECODE ( "
            sSql += "          NVL (ptn_yearage, 0), "
            sSql += "          0, DECODE (NVL (ptn_monthage, 0), "
            sSql += "                     0, NVL (ptn_dayage, 0) || ' Days', "
            sSql += "                     ptn_monthage || ' Months'), "
            sSql += "          ptn_yearage || ' Yrs') "
            sSql += "          ""Age"", "
            sSql += "       INITCAP ( "
            ' Oracle treats '' as NULL and DECODE matches NULL with NULL, so an empty address part
            ' contributes nothing, while a present part is followed by a space before both are
            ' initcapped.
            sSql += "          DECODE (NVL (PTC_add1, ''), '', '', PTC_add1 || ' ') "
            sSql += "          || DECODE (NVL (PTC_Add2, ''), '', '', PTC_add2 || ' ')) "
            sSql += "          ""Address"", "
            sSql += "       INITCAP (DOCTOR.DOC_NAME) ""Consult Doctor"", "
            sSql += "       INITCAP (REFHOSP.RHC_DESC) ""Reference Hospital"", "
            sSql += "       INITCAP (REFDOCTOR.DOC_NAME) ""Reference Doctor"", "
            sSql += "       INITCAP (PRODESCRIPTION.PDC_DESC) ""Procedure"", "
            sSql += "       INITCAP (EQUIPMENTS.EQ_NAME) ""Equipment"", "
            sSql += "       INITCAP (EQUIPMENT_TYPES.EQ_TYPE) ""Equipment Type"", "
            sSql += "       PTC_MOBILE ""Mobile"", "
            sSql += "       RD_NOTES ""Radiology Note"", "
            sSql += "       PRODESCRIPTION.PDN_RATE ""ProcedureRate"","
            ' 'A' reads Arrived and 'C' Completed. With no status, PTC_MARK 'Y' reads Arrived and
            ' no mark reads Non Show. Any other status or mark gives NULL.
            sSql += "       DECODE (BOOK_STATUS, "
            sSql += "               'A', 'Arrived', "
            sSql += "               'C', 'Completed', "
            sSql += "               '', DECODE (PTC_MARK,  'Y', 'Arrived',  '', 'Non Show')) "
            sSql += "          ""Status"", "
            sSql += "       TO_CHAR (BOOK_FRMTIME, 'HH:MI:SS AM') ""From"", "
            sSql += "       TO_CHAR (BOOK_TOTIME, 'HH:MI:SS AM') ""To"", "
            sSql += "       REMARKS, "
            sSql += "       COMPLETED_TIME ""Completed Time"", "
            sSql += "       USERS.USC_NAME ""User"",PHYSIOBOOKING.PD_CODE,PHYSIOBOOKING.IP_NO "
            sSql += "  FROM PHYSIOBOOKING, "
            sSql += "       EQUIPMENTS, "
            sSql += "       EQUIPMENT_TYPES, "
            sSql += "       REFDOCTOR, "
            sSql += "       REFHOSP, "
            sSql += "       DOCTOR, "
            sSql += "       PRODESCRIPTION, "
            sSql += "       SALUTATION, "
            sSql += "       USERS "
            sSql += " WHERE     USERS.US_CODE(+) = PHYSIOBOOKING.US_CODE "
            sSql += "       AND SALUTATION.SA_CODE(+) = PHYSIOBOOKING.SA_CODE "
            sSql += "       AND PRODESCRIPTION.PD_CODE(+) = PHYSIOBOOKING.PD_CODE "
            sSql += "       AND EQUIPMENTS.EQ_CODE = PHYSIOBOOKING.EQ_CODE "
            sSql += "       AND EQUIPMENT_TYPES.EQ_TYPE_CODE(+) = PHYSIOBOOKING.EQ_TYPE_CODE "
            sSql += "       AND REFDOCTOR.DO_CODE(+) = PHYSIOBOOKING.REF_DOCODE "
            sSql += "       AND REFHOSP.RH_CODE(+) = PHYSIOBOOKING.RH_CODE "
            sSql += "       AND DOCTOR.DO_CODE(+) = PHYSIOBOOKING.DO_CODE "
            ' NVL makes a NULL cancel flag count as not cancelled, so only rows explicitly marked
            ' 'Y' are hidden.
            sSql += "       AND NVL (PHYSIOBOOKING.BOOK_CANCEL, 'N') <> 'Y' "
            If BookNo <> "" Then
                sSql += " AND PHYSIOBOOKING.BK_SLNO='" & SqlText(BookNo) & "' "
            End If
            ' The extra filter is appended verbatim after the last condition, so callers must
            ' start it with AND and escape their own values.
            If _sFilter <> "" Then
                sSql += _sFilter
            End If

            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _Table.Load(reader)
            End Using
            _OleDbConnection.Close()
            Return _Table
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the active checklist entries (RCC_STATUS 'Y') for one procedure code.
    ''' </summary>
    Public Function GetRadiologyCheckList(Optional ByVal Pd_Code As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New DataTable
        Dim sSql As String = ""
        Dim sSqlCondition As String = ""
        Dim nCount As Integer = 0
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            sSql = " SELECT RCC_CHECKLIST, "
            sSql += "       RCC_STATUS, "
            sSql += "       RCC_US_CODE, "
            sSql += "       RC_SLNO "
            sSql += "  FROM RADIOCHECKLISTMAST WHERE RCC_STATUS='Y'AND PD_CODE='" & SqlText(Pd_Code) & "' "
            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _Table.Load(reader)
            End Using
            _OleDbConnection.Close()
            Return _Table
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns equipment blocks for a comma-separated machine list whose block date falls within
    ''' the inclusive day range, sorted by date and start time. Cancelled blocks are included, with
    ''' BLOCK_CANCEL returned. It uses the same ApBk_AppNFrom and ApBk_AppNTo HHMM columns as the
    ''' booking queries, so blocks and bookings can be laid on one slot grid.
    ''' </summary>
    Public Function GetAppSlotBlockingForMachine(ByVal sMachines As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New DataTable
        Dim sSql As String = ""
        Dim sSqlCondition As String = ""
        Dim nCount As Integer = 0
        Try
            ' EQ_CODE in (45) and ENT_DATE between to_date('13/02/2016','dd/MM/yyyy') and to_date('13/02/2016','dd/MM/yyyy')
            sMachines = "'" + SqlText(sMachines).Replace(",", "','") & "'"
            sSqlCondition = " EQ_CODE in (" & sMachines & ") and EQ_BLOCKDATE between to_date('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            sSqlCondition += " and to_date('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            sSql = " SELECT  "
            sSql += "EQ_BLOCK_NO, EQ_TYPE_CODE, EQ_CODE,  "
            sSql += "   EQ_BLOCKDATE, EQ_BLOCKFROMTIME, EQ_BLOCKTOTIME,  "
            sSql += "   TO_NUMBER(TO_CHAR(EQ_BLOCKFROMTIME,'HH24MI')) ApBk_AppNFrom, TO_NUMBER(TO_CHAR(EQ_BLOCKTOTIME,'HH24MI')) ApBk_AppNTo,"
            sSql += "   REMARKS, BLOCK_CANCEL, ENT_DATE,  "
            sSql += "   EDIT_DATE, US_CODE "
            sSql += "FROM EQUIPMENTBLOCK "
            If sSqlCondition.Length > 0 Then
                sSql += " where " & sSqlCondition

            End If
            sSql += " order by EQ_BLOCKDATE, EQ_BLOCKFROMTIME "
            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _Table.Load(reader)
            End Using
            _OleDbConnection.Close()
            Return _Table
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one patient's machine booking history, newest first, with a running serial, machine
    ''' name, visit status and a reserved/previous flag. With FutureApp, only bookings from today
    ''' onward are returned. Otherwise bookings from nBackDays before ToDate onward are returned,
    ''' and ToDate sets only that lower bound, so later bookings are included too.
    ''' </summary>
    Public Function GetMachineAppointmentHistory(ByVal PTNO As String, ByVal ToDate As Date, ByVal nBackDays As Integer, Optional ByVal FutureApp As Boolean = False) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New List(Of UserGroupDto)
        Dim _DataTable As New DataTable
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            Dim FromDate As New Date
            If FutureApp = False Then
                ' For example, with nBackDays 30 the lower bound is 30 days before ToDate. When
                ' FutureApp is True, FromDate keeps its default value but is not used.
                FromDate = ToDate.AddDays(-1 * nBackDays)
            End If
            _OleDbCommand.Connection = _OleDbConnection
            sSql = "   SELECT ROW_NUMBER() OVER (ORDER BY PTD_DATETIME DESC) SLNO, PTD_DATETIME , INITCAP(EQ_NAME) DOC_NAME , STATUS ,PTC_REMARKS, VAL, APPSTATUS,  "
            sSql += "  PT_NO, PATIENTNAME  "
            sSql += " FROM (  "
            sSql += " SELECT  "
            sSql += " PHYSIOBOOKING.BOOK_DATE,  "
            ' Combines the booking date with the start time's hours and minutes into one
            ' date-time, so rows from different days sort correctly even though BOOK_FRMTIME alone
            ' may carry another date.
            sSql += " TO_DATE(TO_CHAR(PHYSIOBOOKING.BOOK_DATE,'dd/MM/yyyy') || ' ' || TO_CHAR(PHYSIOBOOKING.BOOK_FRMTIME,'hh24:mi') || ':00','dd/MM/yyyy hh24:mi:ss') PTD_DATETIME, "
            sSql += " EQUIPMENTS.EQ_NAME , "
            ' Status precedence is Visited (PTC_MARK 'Y'), then Cancelled, then by day: a booking
            ' day before today reads Not Visited, and today or later reads Pending.
            sSql += " DECODE(PHYSIOBOOKING.PTC_MARK ,'Y','Visited',DECODE( PHYSIOBOOKING.BOOK_CANCEL,'Y','Cancelled',DECODE(sign(trunc(PHYSIOBOOKING.BOOK_DATE)-trunc(sysdate)),-1,'Not Visited','Pending'))) Status ,  "
            sSql += " PHYSIOBOOKING.REMARKS PTC_REMARKS,  "
            ' VAL is 1 when the patient was marked visited or the booking is completed, otherwise
            ' 0. APPSTATUS reads Reserved while the booking's end time is still in the future.
            sSql += " DECODE(PHYSIOBOOKING.PTC_MARK,'Y',1,DECODE( PHYSIOBOOKING.BOOK_STATUS,'C',1,0)) val , CASE WHEN PHYSIOBOOKING.BOOK_TOTIME >sysdate THEN 'Reserved' ELSE 'Previous Appointments' END AS  APPSTATUS,  "
            sSql += " PHYSIOBOOKING.PT_NO, INITCAP(PATIENT.PTC_PTNAME) PATIENTNAME  "
            sSql += " FROM PHYSIOBOOKING, EQUIPMENTS,PATIENT "
            sSql += " WHERE EQUIPMENTS.EQ_CODE =PHYSIOBOOKING.EQ_CODE AND PHYSIOBOOKING.PT_NO=PATIENT.PT_NO   "
            If FutureApp = True Then
                sSql += "AND PHYSIOBOOKING.BOOK_DATE >= trunc(SYSDATE)  "
            Else
                sSql += "AND PHYSIOBOOKING.BOOK_DATE >= To_Date('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If
            sSql += " AND PHYSIOBOOKING.PT_NO = '" & SqlText(PTNO.Trim) & "'"
            sSql += ") order by  PTD_DATETIME desc "
            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DataTable.Load(reader)
            End Using
            _OleDbConnection.Close()
            Return _DataTable
        Catch ex As Exception
            ' The failing SQL text is logged before the exception details, so the exact statement
            ' can be inspected.
            _AppSettings.SaveTextToFile(sSql, Nothing, "", "")
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every column of EQUIPMENTS, or only the row whose code matches the trimmed EquipCode
    ''' when one is given.
    ''' </summary>
    Public Function RetrieveEquipDt(Optional ByVal EquipCode As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New List(Of UserGroupDto)
        Dim _DataTable As New DataTable
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            sSql = "select * from EQUIPMENTS "
            If EquipCode.Trim.Length > 0 Then
                sSql += " where EQ_CODE='" & SqlText(EquipCode.Trim) & "'"
            End If

            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DataTable.Load(reader)
            End Using
            _OleDbConnection.Close()
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile(sSql, Nothing, "", "")
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Sets the remarks, cancel flag and user on one equipment block, stamps EDIT_DATE, and returns
    ''' the same DTO on success. On failure it rolls back if a transaction was started, logs the
    ''' error and leaves the function without a Return, so the caller receives Nothing.
    ''' </summary>
    Public Function CancelBlockApp(ByVal _PhyDTO As PhysiAppoinmentDTO) As PhysiAppoinmentDTO
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        Dim _OleDbTransaction As OleDbTransaction
        _OleDbCommand = New OleDbCommand
        Dim _Table As New ClassDbFunctions
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _OleDbTransaction = _OleDbConnection.BeginTransaction
            _OleDbCommand.Transaction = _OleDbTransaction

            sSql = " UPDATE EQUIPMENTBLOCK "
            sSql += "SET   "
            sSql += "       REMARKS    = '" & SqlText(_PhyDTO.EQBLK_Remarks.Trim) & "', "
            sSql += "       BLOCK_CANCEL   = '" & SqlText(_PhyDTO.EQBLK_Cancel) & "', "
            sSql += "       US_CODE        ='" & SqlText(_PhyDTO.EQBLK_User.Trim) & "', "
            sSql += "       EDIT_DATE     = SYSDATE "
            sSql += " WHERE  EQ_BLOCK_NO        =" & _PhyDTO.EQBLK_No & " "
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.ExecuteNonQuery()
            _OleDbTransaction.Commit()
            _OleDbConnection.Close()
            Return _PhyDTO
        Catch ex As Exception
            If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same history as GetMachineAppointmentHistory with the same status rules, but with doctor and
    ''' machine outer-joined, so bookings missing either still appear. APPSTATUS here is the letter
    ''' 'R' or 'O', and the date-time is taken wholly from BOOK_FRMTIME instead of BOOK_DATE.
    ''' </summary>
    Public Function GetRadioAppointmentHistory(ByVal PTNO As String, ByVal ToDate As Date, ByVal nBackDays As Integer, Optional ByVal FutureApp As Boolean = False) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New List(Of UserGroupDto)
        Dim _DataTable As New DataTable
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            Dim FromDate As New Date
            If FutureApp = False Then
                FromDate = ToDate.AddDays(-1 * nBackDays)
            End If
            _OleDbCommand.Connection = _OleDbConnection
            sSql = "   SELECT ROW_NUMBER () OVER (ORDER BY ptd_datetime DESC) slno, "
            sSql += "         ptd_datetime Ptd_datetime, "
            sSql += "         INITCAP (DOC_NAME) DOC_NAME, "
            sSql += "         Status, "
            sSql += "         REMARKS, "
            sSql += "         val, "
            sSql += "         APPSTATUS, "
            sSql += "         PT_NO, "
            sSql += "         PatientName, "
            sSql += "        initcap(MechName) MechName "
            sSql += "    FROM (SELECT PHYSIOBOOKING.BOOK_DATE, "
            sSql += "                 TO_DATE ( "
            sSql += "                       TO_CHAR (PHYSIOBOOKING.BOOK_FRMTIME, 'dd/MM/yyyy') "
            sSql += "                    || ' ' "
            sSql += "                    || TO_CHAR (BOOK_FRMTIME, 'hh24:mi') "
            sSql += "                    || ':00', "
            sSql += "                    'dd/MM/yyyy hh24:mi:ss') "
            sSql += "                    ptd_datetime, "
            sSql += "                 DOC_NAME, "
            sSql += "                 DECODE ( "
            sSql += "                    PTC_MARK, "
            sSql += "                    'Y', 'Visited', "
            sSql += "                    DECODE ( "
            sSql += "                       BOOK_CANCEL, "
            sSql += "                       'Y', 'Cancelled', "
            sSql += "                       DECODE ( "
            sSql += "                          SIGN ( "
            sSql += "                             TRUNC (PHYSIOBOOKING.BOOK_DATE) "
            sSql += "                             - TRUNC (SYSDATE)), "
            sSql += "                          -1, 'Not Visited', "
            sSql += "                          'Pending'))) "
            sSql += "                    Status, "
            sSql += "                 REMARKS, "
            sSql += "                 DECODE (PTC_MARK, 'Y', 1, DECODE (BOOK_STATUS, 'C', 1, 0)) val, "
            sSql += "                 CASE WHEN BOOK_TOTIME > SYSDATE THEN 'R' ELSE 'O' END "
            sSql += "                    AS APPSTATUS, "
            sSql += "                 PHYSIOBOOKING.PT_NO, "
            sSql += "                 INITCAP (Patient.PTC_PTNAME) PatientName, "
            sSql += "                 EQUIPMENTS.EQ_NAME MechName "
            sSql += "            FROM PHYSIOBOOKING, doctor, Patient,equipments "
            sSql += "           WHERE     PHYSIOBOOKING.do_code = doctor.do_code(+) "
            sSql += "           and PHYSIOBOOKING.EQ_CODE=EQUIPMENTS.EQ_CODE(+) "
            sSql += "                 AND PHYSIOBOOKING.PT_NO = Patient.PT_NO "

            If FutureApp = True Then
                ' Both branches end with "and", because the patient condition appended next
                ' completes the WHERE clause.
                sSql += "                 AND PHYSIOBOOKING.BOOK_DATE >= TRUNC (SYSDATE) and "
            Else
                sSql += " AND PHYSIOBOOKING.BOOK_DATE >= To_Date('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') and "
            End If
            sSql += "        PHYSIOBOOKING.pt_no= '" & SqlText(PTNO.Trim) & "'"
            sSql += ") order by  ptd_datetime desc "
            _OleDbCommand.CommandText = sSql


            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DataTable.Load(reader)
            End Using
            _OleDbConnection.Close()
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile(sSql, Nothing, "", "")
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the active procedures (PDC_STATUS 'Y') that are marked for one machine of one
    ''' equipment type in the mapping table, sorted by description. Both flags are upper-cased, so
    ''' 'y' also counts.
    ''' </summary>
    Public Function GetProceduresOfEquipment(ByVal MachineCode As String, ByVal EquipmenttypeCode As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New DataTable
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            sSql = " SELECT  "
            sSql += "     P.PDC_DESC,   "
            sSql += "    P.PD_CODE  "
            sSql += " FROM    PRODESCRIPTION P,  EQUIPMENT_PROCEDUREMAPPING M "
            sSql += "WHERE  "
            sSql += "    P.PD_CODE = M.PD_CODE "
            sSql += "    AND   M.EQ_TYPE_CODE = '" & SqlText(EquipmenttypeCode) & "' "
            sSql += "    AND   M.EQ_CODE = '" & SqlText(MachineCode) & "' "
            sSql += "    AND   UPPER (P.PDC_STATUS) = 'Y' "
            sSql += "    AND   UPPER (M.PROCMARKED) = 'Y' "
            sSql += " ORDER BY P.PDC_DESC  "
            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _Table.Load(reader)
            End Using
            _OleDbConnection.Close()
            Return _Table
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists doctors whose speciality belongs to a department of type 'P' and who are active in
    ''' vw_doctor for the given MH_CODE, sorted by name. The default code "0" is used as is.
    ''' </summary>
    Public Function GetDoctorsForPhysio(Optional ByVal HoCode As String = "0") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New DataTable
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            sSql = " SELECT  "
            sSql += "    D.DO_CODE,    "
            sSql += "   INITCAP(D.DOC_NAME) DOC_NAME, "
            sSql += " DM.DOC_STATUS "
            sSql += " FROM DOCTOR D,SPECIALITY S,department P,vw_doctor DM"
            sSql += " WHERE  "
            sSql += " DM.DO_CODE = D.DO_CODE AND"
            sSql += "     D.SP_CODE = S.SP_CODE AND "
            sSql += "     P.DP_CODE = S.DP_CODE AND "
            sSql += "     P.DPC_DPTYPE = 'P' AND "
            sSql += "     DM.DOC_STATUS = 'Y' AND "
            sSql += "   DM.MH_CODE = '" & SqlText(HoCode) & "' "
            sSql += " ORDER BY D.DOC_NAME  "
            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _Table.Load(reader)
            End Using
            _OleDbConnection.Close()
            Return _Table
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active reference hospitals (RHC_STATUS 'Y'), sorted by description.
    ''' </summary>
    Public Function GetReferenceHospitals() As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New DataTable
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            sSql = " SELECT  "
            sSql += "     RH_CODE,    "
            sSql += "   RHC_DESC  "
            sSql += " FROM    REFHOSP "
            sSql += "WHERE  "
            sSql += "    RHC_STATUS = 'Y' "
            sSql += " ORDER BY RHC_DESC  "
            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _Table.Load(reader)
            End Using
            _OleDbConnection.Close()
            Return _Table
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active reference doctors (DOC_STATUS 'Y'), sorted by name.
    ''' </summary>
    Public Function GetReferenceDoctors() As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New DataTable
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            sSql = " SELECT  "
            sSql += "     DO_CODE,    "
            sSql += "    DOC_NAME  "
            sSql += " FROM  REFDOCTOR "
            sSql += "WHERE  "
            sSql += "   DOC_STATUS = 'Y' "
            sSql += " ORDER BY DOC_NAME "
            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _Table.Load(reader)
            End Using
            _OleDbConnection.Close()
            Return _Table
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Saves a physiotherapy booking, then keeps related records in step. Any EditMode other than
    ''' "E" inserts a new booking under a fresh serial; "E" updates the existing one. When
    ''' PhysioCode is positive, the doctor on that day's clinical result is updated. An APPLOG audit
    ''' row is added in both modes. Everything runs in one transaction; the connection and
    ''' transaction are opened before Try, so failures there reach the caller.
    ''' </summary>
    Public Function SavePHYSIOBOOKING(ByVal PhyDTO As PhysioDTO) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbTransaction As OleDbTransaction
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As DataTable
        Dim sSql As String = ""
        Dim sCondition As String = ""
        ' The clinical prefix is reloaded here because the physiotherapy result update below uses
        ' it.
        sClinicalUser = _AppSettings.GetClinicalUser
        _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
        _OleDbConnection.Open()
        _OleDbCommand.Connection = _OleDbConnection
        _OleDbTransaction = _OleDbConnection.BeginTransaction
        _OleDbCommand.Transaction = _OleDbTransaction
        _Table = New DataTable
        Try
            If PhyDTO.EditMode <> "E" Then
                ' The exclusive lock lasts until commit or rollback, so the MAX+1 serial read next
                ' cannot be taken by a concurrent insert. The new serial is written back into
                ' PhyDTO.BK_SlNo, so the caller sees the number that was used.
                _OleDbCommand.CommandText = "LOCK TABLE PHYSIOBOOKING IN EXCLUSIVE MODE"
                _OleDbCommand.ExecuteNonQuery()
                sSql = "SELECT NVL (MAX (BK_SLNO) + 1, 1) AS MAXSLNO FROM PHYSIOBOOKING"
                _OleDbCommand.CommandText = sSql
                PhyDTO.BK_SlNo = _OleDbCommand.ExecuteScalar()

                sSql = "SELECT FIND_ADMIT_IPNO('" & SqlText(PhyDTO.PatientNo) & "','" & SqlText(PhyDTO.MultiHospitalCode) & "') FROM DUAL"
                _OleDbCommand.CommandText = sSql
                ' Concatenating an empty string turns a Nothing or DBNull result from
                ' FIND_ADMIT_IPNO into a string; a patient with no result is therefore stored with
                ' an empty IP_NO.
                Dim IPno As Object = _OleDbCommand.ExecuteScalar() & ""

                With PhyDTO

                    sSql = "INSERT INTO PHYSIOBOOKING ("
                    sSql += " BK_SLNO,EQ_CODE,EQ_TYPE_CODE, "
                    sSql += " REF_DOCODE,RD_CODE,PTC_NAME, "
                    sSql += " PT_NO,PTC_ADD1,PTC_ADD2, "
                    sSql += " PTC_MOBILE,PTC_EMAIL,PTC_SEX, "
                    sSql += " PTC_PREFIX,PTC_DOB,PTN_DAYAGE, "
                    sSql += " PTN_MONTHAGE,PTN_YEARAGE,REMARKS, "
                    sSql += " RD_NOTES,BOOK_DATE,BOOK_FRMTIME, "
                    sSql += " BOOK_TOTIME, BOOK_STATUS,RH_CODE, "
                    sSql += " PD_CODE,ENT_DATE,US_CODE,ADV_EDDATE, "
                    sSql += " DOD_EDDATE,DO_CODE,BC_CODE,OU_CODE, "
                    sSql += " PROC_REQ,REF_APPMT,PTC_CONFIRM,CONFIRMREMARKS,BOOK_CANCEL,SA_CODE,IP_NO,PHYSIOCODE )"
                    sSql += " VALUES ("
                    ' Age parts and the serial are pasted in unquoted, so they must be numeric.
                    ' RD_NOTES, RD_CODE and BOOK_STATUS start empty; PROC_REQ and BOOK_CANCEL
                    ' start as 'N'; the entry and two ED dates take SYSDATE.
                    sSql += "" & .BK_SlNo & ",'" & SqlText(.EquipmentCode) & "','" & SqlText(.EquipmentTypeCode) & "', "
                    sSql += "'" & SqlText(.RefDoctorCode) & "','','" & SqlText(.PatientName) & "', "
                    sSql += "'" & SqlText(.PatientNo) & "','" & SqlText(.Address1) & "','" & SqlText(.Address2) & "', "
                    sSql += "'" & SqlText(.Mobile) & "','" & SqlText(.Email) & "','" & SqlText(.Gender) & "', "
                    sSql += "'" & SqlText(.Salutation) & "',TO_DATE('" & .DOB.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')," & .DayAge & ", "
                    sSql += "" & .MonthAge & "," & .YearAge & ",'" & SqlText(.Remarks) & "', "
                    sSql += "'',TO_DATE('" & .BookDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),TO_DATE('" & .FromTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'), "
                    sSql += "TO_DATE('" & .ToTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yy HH12:MI:SS AM'),'','" & SqlText(.RefHospCode) & "', "
                    sSql += "'" & SqlText(.ProcCode) & "',SYSDATE,'" & SqlText(.UserCode) & "',SYSDATE, "
                    sSql += "SYSDATE,'" & SqlText(.DoCode) & "','" & SqlText(.BillCounterCode) & "','" & SqlText(.OutletCode) & "', "
                    sSql += "'N','" & SqlText(.Reference) & "','" & SqlText(.PTC_CONFIRM) & "','" & SqlText(.ConfirmationRemarks) & "','N','" & SqlText(.SalutationCode) & "','" & SqlText(IPno) & "',"
                    ' A PhysioCode of 0 stores NULL, meaning the booking is not tied to a
                    ' physiotherapy request.
                    sSql += "" & IIf(.PhysioCode = 0, "null", .PhysioCode) & ""
                    sSql += " )"
                End With


            Else
                sSql = "SELECT FIND_IPNO('" & SqlText(PhyDTO.PatientNo) & "','" & SqlText(PhyDTO.MultiHospitalCode) & "') FROM DUAL"
                _OleDbCommand.CommandText = sSql
                Dim IPno As Object = _OleDbCommand.ExecuteScalar()

                ' The current doctor and physio codes are read before the update, so the audit row
                ' written later can show the values that existed before the edit.
                sSql = "Select Do_Code,Physiocode From Physiobooking Where Bk_Slno = '" & PhyDTO.BK_SlNo & "'"
                _OleDbCommand.CommandText = sSql

                Using ODataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                    _Table.Load(ODataReader)
                End Using

                ' An edit rewrites contact, demographic, time, procedure, doctor and confirmation
                ' fields, but not the machine, booking date or patient name, so moving a booking
                ' to another machine or day needs a new booking.
                sSql = "UPDATE PHYSIOBOOKING SET "
                sSql += " REF_DOCODE='" & SqlText(PhyDTO.RefDoctorCode) & "',"
                sSql += " PTC_MOBILE='" & SqlText(PhyDTO.Mobile) & "',"
                sSql += " PTC_EMAIL = '" & SqlText(PhyDTO.Email) & "',"
                sSql += " PTC_DOB =TO_DATE('" & PhyDTO.DOB.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                sSql += " PTC_SEX ='" & SqlText(PhyDTO.Gender) & "', "
                sSql += " REMARKS='" & SqlText(PhyDTO.Remarks) & "',"
                sSql += " BOOK_FRMTIME=TO_DATE('" & PhyDTO.FromTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'),"
                sSql += " BOOK_TOTIME=TO_DATE('" & PhyDTO.ToTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'),"
                sSql += " PTC_CONFIRM='" & SqlText(PhyDTO.PTC_CONFIRM) & "',"
                sSql += " PD_CODE='" & SqlText(PhyDTO.ProcCode) & "',"
                sSql += " DO_CODE='" & SqlText(PhyDTO.DoCode) & "',"
                sSql += " REF_APPMT='" & SqlText(PhyDTO.Reference) & "',"
                sSql += " CONFIRMREMARKS='" & SqlText(PhyDTO.ConfirmationRemarks) & "', "
                sSql += " EDIT_DATE=SYSDATE "
                sSql += " WHERE "
                sSql += " BK_SLNO='" & PhyDTO.BK_SlNo & "'"
                ' When a patient number is known, the update also requires it to match, so a
                ' serial that belongs to another patient changes no row; the transaction still
                ' commits.
                If PhyDTO.PatientNo <> "" Then
                    sSql += "AND PT_NO='" & SqlText(PhyDTO.PatientNo) & "'"
                End If

            End If


            _OleDbCommand.CommandText = sSql
            _OleDbCommand.ExecuteNonQuery()

            ' Keeps the linked clinical result for the same request and day pointed at the
            ' booking's doctor; with no matching result row, the update changes nothing.
            If PhyDTO.PhysioCode > 0 Then
                sSql = "UPDATE " & sClinicalUser & "physiotherapyresult SET PHYSIODO_CODE='" & SqlText(PhyDTO.DoCode) & "' where PHYSIOCODE=" & PhyDTO.PhysioCode & ""
                sSql += " AND PHY_RESULTDATE=TO_DATE('" & PhyDTO.BookDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                _OleDbCommand.CommandText = sSql
                _OleDbCommand.ExecuteNonQuery()
            End If

            If PhyDTO.EditMode <> "E" Then
                ' The insert audit row records module 'PT', the serial, action 'I' and the
                ' patient. The "before" text shows the new doctor and physio codes, for example
                ' "Do_Code D1 Physiocode 7".
                sSql = " INSERT INTO APPLOG ( "
                sSql += "   APC_MODULE,APD_DATE,"
                sSql += "   APC_DOCNO,APD_DOCDATE,APC_TYPE,"
                sSql += "   APC_BEFORE,APC_ACTION,APC_AFTER,"
                sSql += "   PT_NO,US_CODE,APC_REASON,"
                sSql += "   DA_CODE)  "
                sSql += "VALUES ("
                sSql += " 'PT', "
                sSql += " SYSDATE , "
                sSql += " '" & PhyDTO.BK_SlNo & "', "
                sSql += " SYSDATE , "
                sSql += " 'PHYSIOTHERAPY BOOKING', "
                sSql += " 'Do_Code " & SqlText(PhyDTO.DoCode) & " Physiocode " & IIf(PhyDTO.PhysioCode = 0, "", PhyDTO.PhysioCode) & "', "
                sSql += " 'I', "
                sSql += " 'APP BOOKING " & SqlText(PhyDTO.PatientNo) & "', "
                sSql += " '" & SqlText(PhyDTO.PatientNo) & "', "
                ' The audit user comes from the web session's UserCode; if it is missing, ToString
                ' throws and the whole save, booking included, is rolled back.
                sSql += " '" & SqlText((HttpContext.Current.Session("UserCode")).ToString) & "' , "
                sSql += " 'BOOKING', "
                sSql += " ' ') "
                _OleDbCommand.CommandText = sSql
                _OleDbCommand.ExecuteNonQuery()

            Else
                Dim Before As String
                ' Builds "Do_Code X Physiocode Y" from the row read earlier, skipping NULL parts.
                ' With no row, Before stays Nothing, SqlText passes Nothing through, and
                ' APC_BEFORE is written as an empty string.
                If _Table.Rows.Count > 0 Then
                    If Not IsDBNull(_Table.Rows(0)("Do_Code")) Then Before = "Do_Code " & _Table.Rows(0)("Do_Code")
                    If Not IsDBNull(_Table.Rows(0)("Physiocode")) Then Before = Before & " Physiocode " & _Table.Rows(0)("Physiocode")
                End If

                sSql = " INSERT INTO APPLOG ( "
                sSql += "   APC_MODULE,APD_DATE,"
                sSql += "   APC_DOCNO,APD_DOCDATE,APC_TYPE,"
                sSql += "   APC_BEFORE,APC_ACTION,APC_AFTER,"
                sSql += "   PT_NO,US_CODE,APC_REASON,"
                sSql += "   DA_CODE)  "
                sSql += "VALUES ("
                sSql += " 'PT', "
                sSql += " SYSDATE , "
                sSql += " '" & PhyDTO.BK_SlNo & "', "
                sSql += " SYSDATE , "
                sSql += " 'EDIT PHYSIOTHERAPY BOOKING', "
                sSql += " '" & SqlText(Before) & "', "
                sSql += " 'M', "
                sSql += " 'APP BOOKING " & SqlText(PhyDTO.PatientNo) & " Do_Code " & SqlText(PhyDTO.DoCode) & " ', "
                sSql += " '" & SqlText(PhyDTO.PatientNo) & "', "
                sSql += " '" & SqlText((HttpContext.Current.Session("UserCode")).ToString) & "' , "
                sSql += " 'BOOKING', "
                sSql += " ' ') "
                _OleDbCommand.CommandText = sSql
                _OleDbCommand.ExecuteNonQuery()

            End If
            _OleDbTransaction.Commit()
            _OleDbConnection.Close()
            Return True
        Catch ex As Exception
            ' The rollback undoes the booking, the result update and the audit row together, so a
            ' failed audit leaves no booking behind.
            _OleDbTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reports whether the same patient already has a non-cancelled booking starting at the same
    ''' date-time on the same booking date. The check runs only for an empty EditMode; any other
    ''' mode returns False. Errors are logged and rethrown, and the connection is opened before Try.
    ''' </summary>
    Public Function CheckMultiDevice(ByVal PhyDTO As PhysioDTO) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim sSql As String = ""
        Dim sCondition As String = ""
        Dim count As Integer = 0


        _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
        _OleDbConnection.Open()
        _OleDbCommand.Connection = _OleDbConnection

        Try
            Dim Number As Integer = 0
            If PhyDTO.EditMode = "" Then
                sSql = "SELECT COUNT(*)"
                sSql += " FROM PHYSIOBOOKING "
                ' Here the time is sent in 24-hour form with matching 'hh24:mi:ss', unlike the
                ' 12-hour round trip used by the save methods.
                sSql += " WHERE BOOK_FRMTIME=TO_DATE('" & PhyDTO.FromTime.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') "
                sSql += " AND BOOK_DATE=TO_DATE('" & PhyDTO.BookDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sSql += " AND PT_NO='" & SqlText(PhyDTO.PatientNo) & "' "
                sSql += " AND BOOK_CANCEL='N'"
                _OleDbCommand.CommandText = sSql
                count = Convert.ToInt64(_OleDbCommand.ExecuteScalar)
            End If


            If count <= 0 Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Checks a proposed machine slot and returns a code. 1 means both ends overlap existing
    ''' bookings, 2 one end; 3 and 4 mean the same for equipment blocks; 5 and 6 for the machine's
    ''' scheduled break; 0 means free. Bookings are tested first, then blocks, then breaks, so the
    ''' first kind that clashes decides the code. Errors are logged and rethrown.
    ''' </summary>
    Public Function CheckPhyTimeDuplication(ByVal EQ_Code As String, ByVal FrmTime As Date, ByVal ToTime As Date, Optional ByVal EQType_Code As String = "", Optional ByVal EditMode As String = "") As Integer
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand

        _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
        _OleDbConnection.Open()
        _OleDbCommand.Connection = _OleDbConnection
        Dim sSql As String = ""

        Try
            Dim Number As Integer = 0
            ' The start-side booking test runs only when EditMode is empty. In edit mode Number
            ' stays 0, so a booking clash can show up only through the end-side test, and then as
            ' code 2.
            If EditMode = "" Then
                sSql = "SELECT COUNT (*) "
                sSql += " FROM PHYSIOBOOKING "
                ' The start is moved one second later and the end one second earlier, so slots
                ' that only touch do not clash. Existing 10:00-10:30 against new 10:30-11:00:
                ' 10:30:01 is not within the booking, 10:00 is not within 10:30:01-10:59:59, and
                ' 10:59:59 is not within the booking, so every count is 0.
                sSql += " WHERE (TO_DATE ('" & FrmTime.AddSeconds(1).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM') BETWEEN BOOK_FRMTIME "
                sSql += "  AND BOOK_TOTIME "
                ' The second part catches an existing booking that starts inside the new slot,
                ' which covers the case of a new slot that fully encloses a shorter booking.
                sSql += "  OR BOOK_FRMTIME BETWEEN TO_DATE ('" & FrmTime.AddSeconds(1).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM') AND TO_DATE ('" & ToTime.AddSeconds(-1).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM')) "
                sSql += "AND EQ_CODE = '" & SqlText(EQ_Code.Trim) & "' AND BOOK_CANCEL='N'"
                _OleDbCommand.CommandText = sSql
                Number = _OleDbCommand.ExecuteScalar
            End If


            sSql = "SELECT COUNT (*) "
            sSql += " FROM PHYSIOBOOKING "
            ' Tests whether the new slot's last second falls inside a non-cancelled booking on the
            ' same machine.
            sSql += " WHERE TO_DATE ('" & ToTime.AddSeconds(-1).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM') BETWEEN BOOK_FRMTIME "
            sSql += "  AND BOOK_TOTIME "
            sSql += "AND EQ_CODE = '" & SqlText(EQ_Code.Trim) & "' AND BOOK_CANCEL='N'"
            _OleDbCommand.CommandText = sSql
            Dim Number1 As Object = _OleDbCommand.ExecuteScalar()


            'Check blocked time
            sSql = "SELECT COUNT (*) "
            sSql += " FROM EQUIPMENTBLOCK "
            ' Block tests look only at whether the shifted start or end falls inside a
            ' non-cancelled block; a block lying wholly inside the new slot is not counted.
            sSql += " WHERE TO_DATE ('" & FrmTime.AddSeconds(1).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "', 'dd/MM/yy HH12:MI:SS AM') BETWEEN EQ_BLOCKFROMTIME "
            sSql += "  AND EQ_BLOCKTOTIME "
            sSql += "AND EQ_CODE = '" & SqlText(EQ_Code.Trim) & "' AND BLOCK_CANCEL='N'"
            _OleDbCommand.CommandText = sSql
            Dim Number3 As Object = _OleDbCommand.ExecuteScalar()

            sSql = "SELECT COUNT (*) "
            sSql += " FROM EQUIPMENTBLOCK "
            sSql += " WHERE TO_DATE ('" & ToTime.AddSeconds(-1).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM') BETWEEN EQ_BLOCKFROMTIME "
            sSql += "  AND EQ_BLOCKTOTIME "
            sSql += "AND EQ_CODE = '" & SqlText(EQ_Code.Trim) & "' AND BLOCK_CANCEL='N' "
            _OleDbCommand.CommandText = sSql
            Dim Number4 As Object = _OleDbCommand.ExecuteScalar()
            'Scheduled Break Time checking in Machine
            sSql = " SELECT COUNT (*)  "
            sSql += " FROM EQUIPMENTS  "
            ' Break tests compare the shifted times with SCH_BREAK_FROM and SCH_BREAK_TO as stored
            ' on the machine, including their date part.
            sSql += " WHERE TO_DATE ('" & FrmTime.AddSeconds(1).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM') BETWEEN SCH_BREAK_FROM  "
            sSql += "  AND SCH_BREAK_TO  "
            sSql += "AND EQ_CODE = '" & SqlText(EQ_Code.Trim) & "'"
            _OleDbCommand.CommandText = sSql
            Dim Number5 As Object = _OleDbCommand.ExecuteScalar()

            sSql = " SELECT COUNT (*)  "
            sSql += " FROM EQUIPMENTS  "
            sSql += " WHERE TO_DATE ('" & ToTime.AddSeconds(-1).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM') BETWEEN SCH_BREAK_FROM  "
            sSql += "  AND SCH_BREAK_TO  "
            sSql += "AND EQ_CODE = '" & SqlText(EQ_Code.Trim) & "'"
            _OleDbCommand.CommandText = sSql
            Dim Number6 As Object = _OleDbCommand.ExecuteScalar()

            ' The counts are Objects compared by late binding. For example, start count 0 and end
            ' count 1 gives 2, while both at 1 gives 1.
            If Number >= 1 AndAlso Number1 >= 1 Then
                Return 1
            ElseIf ((Number = 0 AndAlso Number1 >= 1) Or (Number >= 1 AndAlso Number1 = 0)) Then
                Return 2
            ElseIf Number3 >= 1 AndAlso Number4 >= 1 Then
                Return 3
            ElseIf ((Number3 = 0 AndAlso Number4 >= 1) Or (Number3 >= 1 AndAlso Number4 = 0)) Then
                Return 4
            ElseIf Number5 >= 1 AndAlso Number6 >= 1 Then
                Return 5
            ElseIf ((Number5 = 0 AndAlso Number6 >= 1) Or (Number5 >= 1 AndAlso Number6 = 0)) Then
                Return 6
            Else
                Return 0
            End If

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns equipment blocks, with a NULL cancel flag shown as 'N'. A non-empty filter is placed
    ''' verbatim after WHERE, so it must be a complete condition without a leading AND.
    ''' </summary>
    Public Function GetBlockDatatable(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New List(Of UserGroupDto)
        Dim _DataTable As New DataTable
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            sSql = " SELECT EQ_BLOCK_NO,EQ_CODE, "
            sSql += "       EQ_TYPE_CODE, "
            sSql += "       EQ_BLOCKDATE, "
            sSql += "       EQ_BLOCKFROMTIME, "
            sSql += "       EQ_BLOCKTOTIME, "
            sSql += "       REMARKS, "
            sSql += "       NVL (BLOCK_CANCEL, 'N') BLOCK_CANCEL, "
            sSql += "       US_CODE, "
            sSql += "       ENT_DATE "
            sSql += "  FROM EQUIPMENTBLOCK "
            If sFilterConditions.Length > 0 Then
                sSql += " where " & sFilterConditions
            End If

            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DataTable.Load(reader)
            End Using
            _OleDbConnection.Close()
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active daily remarks (REMARK_STATUS 'Y') with their keys, sorted by text.
    ''' </summary>
    Public Function GetRemarks(ByVal sWord As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New List(Of UserGroupDto)
        Dim _DataTable As New DataTable
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            sSql = " SELECT REMARKS_KEY,REMARKS "
            sSql += "  FROM DAILYREMARKS "
            sSql += "  WHERE  REMARK_STATUS='Y' "
            sSql += "  ORDER BY  REMARKS "
            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DataTable.Load(reader)
            End Using
            _OleDbConnection.Close()
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads one booking into a PhysioDTO for editing. Columns are read by position, so the order
    ''' of the SELECT list must stay as it is. Each row overwrites the DTO, so when AppSlNo is empty
    ''' and several rows come back, the last one in date and start-time order wins; with no rows, a
    ''' fresh DTO is returned.
    ''' </summary>
    Public Function GetAppoinmentDTO(ByVal AppSlNo As String) As PhysioDTO
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _ReturnDTO As New PhysioDTO
        Dim _DataTable As New DataTable
        Dim ncount As Integer = 0
        Dim sSql As String = ""
        Dim sFilterconditions As String = ""
        ncount = 0
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            sSql = " SELECT BK_SLNO, "
            sSql += "    PHYSIOBOOKING.EQ_CODE, "
            sSql += "      PHYSIOBOOKING.EQ_TYPE_CODE, "
            sSql += "       REF_DOCODE, "
            sSql += "       PTC_NAME, "
            sSql += "       PT_NO, "
            sSql += "       PTC_MOBILE, "
            sSql += "       REMARKS, "
            sSql += "       BOOK_DATE, "
            sSql += "       BOOK_FRMTIME, "
            sSql += "       BOOK_TOTIME, "
            sSql += "       INITCAP (EQUIPMENTS.EQ_NAME) EQ_NAME, "
            sSql += "       INITCAP (EQUIPMENT_TYPES.EQ_TYPE) EQ_TYPE, "
            sSql += "       INITCAP (PRODESCRIPTION.PDC_DESC) PDC_DESC ,"
            sSql += "              INITCAP ( "
            sSql += "          DECODE (NVL (PTC_add1, ''), '', '', PTC_add1 || ' ') "
            sSql += "          || DECODE (NVL (PTC_Add2, ''), '', '', PTC_add2 || ' ')) "
            sSql += "          Address , "
            sSql += "   PTC_EMAIL,PTC_CONFIRM,"
            sSql += "   REF_DOCODE,PTC_SEX,RH_CODE,"
            sSql += "   PHYSIOBOOKING.PD_CODE,DO_CODE,"
            ' REF_DOCODE appears twice in the list, at positions 3 and 17. The reader uses
            ' position 17, so inserting a column before it shifts every later index.
            sSql += "   REF_APPMT,CONFIRMREMARKS,SA_CODE,PTC_MARK,PHYSIOBOOKING.ENT_DATE,PHYSIOBOOKING.EDIT_DATE,PHYSIOBOOKING.US_CODE,PHYSIOBOOKING.PTC_DOB,PHYSIOBOOKING.PTN_DAYAGE,PHYSIOBOOKING.PTN_MONTHAGE,PHYSIOBOOKING.PTN_YEARAGE"
            sSql += "  FROM PHYSIOBOOKING, equipments, equipment_types,prodescription "
            sSql += " WHERE PHYSIOBOOKING.EQ_CODE = EQUIPMENTS.EQ_CODE(+) "
            sSql += "       AND PHYSIOBOOKING.EQ_TYPE_CODE = EQUIPMENT_TYPES.EQ_TYPE_CODE(+) "
            sSql += "       and PHYSIOBOOKING.PD_CODE= PRODESCRIPTION.PD_CODE(+) "


            If (AppSlNo.Length > 0) Then
                sSql += " and BK_SLNO='" + SqlText(AppSlNo.Trim) + "'"
            End If
            sSql += " order by BOOK_DATE ,BOOK_FRMTIME "

            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                While (reader.Read())
                    ' The serial and booking date are read without a NULL check, unlike the other
                    ' fields.
                    _ReturnDTO.BK_SlNo = reader.GetValue(0)
                    _ReturnDTO.BookDate = reader.GetValue(8)
                    ' IIf evaluates both branches, which is harmless here because GetValue on a
                    ' NULL column returns DBNull rather than throwing.
                    _ReturnDTO.EquipmentCode = IIf(reader.IsDBNull(1), "", reader.GetValue(1))
                    _ReturnDTO.EquipmentTypeCode = IIf(reader.IsDBNull(2), "", reader.GetValue(2))
                    _ReturnDTO.Remarks = IIf(reader.IsDBNull(7), "", reader.GetValue(7))
                    _ReturnDTO.PatientName = IIf(reader.IsDBNull(4), "", reader.GetValue(4))
                    _ReturnDTO.PatientNo = IIf(reader.IsDBNull(5), "", reader.GetValue(5))
                    _ReturnDTO.FromTime = IIf(reader.IsDBNull(9), "", reader.GetValue(9))
                    _ReturnDTO.ToTime = IIf(reader.IsDBNull(10), "", reader.GetValue(10))
                    _ReturnDTO.EquipmentName = IIf(reader.IsDBNull(11), "", reader.GetValue(11))
                    _ReturnDTO.EquipmentTypeName = IIf(reader.IsDBNull(12), "", reader.GetValue(12))
                    _ReturnDTO.ProName = IIf(reader.IsDBNull(13), "", reader.GetValue(13))
                    _ReturnDTO.Mobile = IIf(reader.IsDBNull(6), "", reader.GetValue(6))
                    ' Address1 receives the combined and initcapped address built in the query,
                    ' not the raw first line, so saving this DTO back writes the combined text
                    ' into PTC_ADD1.
                    _ReturnDTO.Address1 = IIf(reader.IsDBNull(14), "", reader.GetValue(14))
                    _ReturnDTO.Email = IIf(reader.IsDBNull(15), "", reader.GetValue(15))
                    _ReturnDTO.PTC_CONFIRM = CStr(IIf(reader.IsDBNull(16), "", reader.GetValue(16)))
                    _ReturnDTO.RefDoctorCode = IIf(reader.IsDBNull(17), "", reader.GetValue(17))
                    _ReturnDTO.Gender = CStr(IIf(reader.IsDBNull(18), "", reader.GetValue(18)))
                    _ReturnDTO.RefHospCode = IIf(reader.IsDBNull(19), "", reader.GetValue(19))
                    _ReturnDTO.ProcCode = IIf(reader.IsDBNull(20), "", reader.GetValue(20))
                    _ReturnDTO.DoCode = IIf(reader.IsDBNull(21), "", reader.GetValue(21))
                    _ReturnDTO.Reference = IIf(reader.IsDBNull(22), "", reader.GetValue(22))
                    _ReturnDTO.ConfirmationRemarks = IIf(reader.IsDBNull(23), "", reader.GetValue(23))
                    _ReturnDTO.SalutationCode = IIf(reader.IsDBNull(24), "", reader.GetValue(24))
                    _ReturnDTO.PTC_MARK = IIf(reader.IsDBNull(25), "", reader.GetValue(25))
                    _ReturnDTO.EntryDate = IIf(reader.IsDBNull(26), "", reader.GetValue(26))
                    _ReturnDTO.EditDate = IIf(reader.IsDBNull(27), Nothing, reader.GetValue(27))
                    _ReturnDTO.UserCode = IIf(reader.IsDBNull(28), "", reader.GetValue(28))
                    _ReturnDTO.DOB = IIf(reader.IsDBNull(29), Nothing, reader.GetValue(29))
                    _ReturnDTO.DayAge = IIf(reader.IsDBNull(30), 0, reader.GetValue(30))
                    _ReturnDTO.MonthAge = IIf(reader.IsDBNull(31), 0, reader.GetValue(31))
                    _ReturnDTO.YearAge = IIf(reader.IsDBNull(32), 0, reader.GetValue(32))
                End While
            End Using
            _OleDbConnection.Close()
            Return _ReturnDTO
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Marks a booking cancelled with the remarks and user, and stamps EDIT_DATE, only when
    ''' Cancelled is True. Otherwise nothing is written and the function ends without a Return,
    ''' yielding False. A failure rolls back and likewise yields False.
    ''' </summary>
    Public Function CancelAppoinment(ByVal RadioAppDTO As PhysioDTO) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        Dim _OleDbTransaction As OleDbTransaction
        _OleDbCommand = New OleDbCommand
        Dim _Table As New ClassDbFunctions
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _OleDbTransaction = _OleDbConnection.BeginTransaction
            _OleDbCommand.Transaction = _OleDbTransaction
            If RadioAppDTO.Cancelled = True Then

                sSql = " UPDATE PHYSIOBOOKING "
                sSql += "SET   "
                sSql += "       BOOK_CANCEL    = 'Y', "
                sSql += "       REMARKS   = '" & SqlText(RadioAppDTO.Remarks.Trim) & "', "
                sSql += "       US_CODE        ='" & SqlText(RadioAppDTO.UserCode.Trim) & "', "
                sSql += "       EDIT_DATE     = SYSDATE "
                sSql += " WHERE  BK_SLNO        =" & RadioAppDTO.BK_SlNo & " "
                _OleDbCommand.CommandText = sSql
                _OleDbCommand.ExecuteNonQuery()
                _OleDbTransaction.Commit()
                _OleDbConnection.Close()
                Return True
            End If

        Catch ex As Exception
            If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a patient's recent bill lines for procedures mapped to the machine that still have
    ''' sessions left to book. Bills count when they are not cancelled, dated within the last 90
    ''' days and not yet radiology-accepted. PhysioQty counts the non-cancelled bookings already
    ''' made against the same patient, bill and procedure.
    ''' </summary>
    Public Function GetBillDetailsForMachineBypatient(ByVal Pt_no As String, ByVal MachineCode As String, Optional ByVal BillNo As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New List(Of UserGroupDto)
        Dim _DataTable As New DataTable
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' Rows are numbered before the outer PDN_QTY filter, so the returned SLNO values can
            ' have gaps.
            sSql = " select * from (SELECT  ROW_NUMBER () OVER (ORDER BY  BILLMAST.BMC_SLNO DESC) AS SLNO, "
            sSql += "        BILLMAST.PT_NO, "
            sSql += "       BILLMAST.BMC_SLNO AS BILLNO, "
            sSql += "       BILLMAST.BM_NO AS BMNO, "
            sSql += "       TO_CHAR(BILLMAST.BMD_DATE,'dd/MM/yyyy') AS BILLDATE, "
            sSql += "       (SELECT PDC_DESC "
            sSql += "       FROM PRODESCRIPTION "
            sSql += "        WHERE BILLDETL.PD_CODE = PRODESCRIPTION.PD_CODE) "
            sSql += "       AS PROCNAME, "
            sSql += "        BILLDETL.PD_CODE AS PROCCODE,BILLDETL.BMC_CNT, "
            sSql += "  BILLDETL.PDN_QTY,"
            sSql += "  (select nvl(Count(BK_SLNO),0) from PHYSIOBOOKING where PHYSIOBOOKING.pt_no= BILLMAST.PT_NO  "
            sSql += "  and PHYSIOBOOKING.bmc_slno= BILLMAST.bmc_slno  and nvl(BOOK_CANCEL,'N')='N' And Physiobooking.Pd_Code  = Billdetl.Pd_Code) PhysioQty "
            sSql += "  FROM BILLMAST, BILLDETL "
            sSql += "  WHERE     BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "

            If Pt_no <> "" Then
                sSql += "  AND BILLMAST.PT_NO = '" & SqlText(Pt_no) & "' "
            End If
            If BillNo <> "" Then
                ' Bill number matching is a substring LIKE, so "12" matches any bill number
                ' containing 12.
                sSql += "  AND BILLMAST.BM_NO LIKE '%" & SqlText(BillNo) & "%'"
            End If
            sSql += "  AND BILLMAST.BMC_CANCEL IS NULL "
            sSql += "  AND BILLMAST.BMD_DATE>trunc(sysdate)-90 "
            sSql += "  AND NVL(BILLDETL.BDC_RADACCEPTED,'N')='N' "
            sSql += "  AND BILLDETL.PD_CODE IN "
            sSql += "   (SELECT PRODESCRIPTION.PD_CODE "
            sSql += "  FROM PRODESCRIPTION, EQUIPMENT_PROCEDUREMAPPING "
            sSql += "  WHERE PRODESCRIPTION.PD_CODE = "
            sSql += "  EQUIPMENT_PROCEDUREMAPPING.PD_CODE "
            sSql += "  AND EQUIPMENT_PROCEDUREMAPPING.EQ_CODE = '" & SqlText(MachineCode) & "' "
            ' Keeps a line only while quantity exceeds bookings: PDN_QTY 10 with 7 bookings stays,
            ' while 10 with 10 bookings drops out.
            sSql += "  AND EQUIPMENT_PROCEDUREMAPPING.PROCMARKED = 'Y')) where PDN_QTY>PhysioQty "
            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DataTable.Load(reader)
            End Using
            _OleDbConnection.Close()
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Records a patient's arrival: it sets PTC_MARK 'Y' and BOOK_STATUS 'A', stamps ARRIVED_TIME,
    ''' and stores the bill serial, bill count, doctor and emergency flag on the booking. The
    ''' history and details queries then show the booking as Arrived or Visited.
    ''' </summary>
    Public Function MarkAsArrived(ByVal PhyDTO As PhysioDTO) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbTransaction As OleDbTransaction
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim sSql As String = ""
        Dim sCondition As String = ""

        _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
        _OleDbConnection.Open()
        _OleDbCommand.Connection = _OleDbConnection
        _OleDbTransaction = _OleDbConnection.BeginTransaction
        _OleDbCommand.Transaction = _OleDbTransaction
        Try
            With PhyDTO
                sSql = "UPDATE PHYSIOBOOKING SET "
                sSql += " PTC_MARK='Y', "
                sSql += " BOOK_STATUS='A', "
                sSql += " BMC_SLNO='" & SqlText(.BMCSlNo) & "', "
                sSql += " ARRIVED_TIME=SYSDATE, "
                sSql += " DO_CODE='" & SqlText(.DoCode) & "', "
                sSql += " BMC_CNT='" & SqlText(.BMC_CNT) & "', "
                sSql += " EMERGENCY_MARK='" & SqlText(.Emergecy) & "' "
                sSql += " WHERE BK_SLNO=" & .BK_SlNo & ""
            End With

            _OleDbCommand.CommandText = sSql
            _OleDbCommand.ExecuteNonQuery()
            _OleDbTransaction.Commit()
            _OleDbConnection.Close()
            Return True
        Catch ex As Exception
            _OleDbTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns non-cancelled bookings with procedure descriptions, sorted by date and start time.
    ''' The filter is appended after the last condition, so it must start with AND.
    ''' BOOK_CANCEL&lt;&gt;'Y' is not true for NULL in SQL, so rows with no cancel flag are excluded
    ''' too.
    ''' </summary>
    Public Function RetrieveAppoinmentAsDt(ByVal Filter As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _Table As New List(Of UserGroupDto)
        Dim _DataTable As New DataTable
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            sSql = "  SELECT   "
            sSql += "   BK_SLNO, EQ_CODE, EQ_TYPE_CODE,   "
            sSql += "   REF_DOCODE, RD_CODE, INITCAP(PTC_NAME) PTC_NAME,   "
            sSql += "   PT_NO, PTC_ADD1, PTC_ADD2,   "
            sSql += "   PTC_MOBILE, PTC_EMAIL, PTC_SEX,   "
            sSql += "   SA_CODE,  PTC_DOB, PTN_DAYAGE,   "
            sSql += "   PTN_MONTHAGE, PTN_YEARAGE, PTC_CONFIRM,   "
            sSql += "   REMARKS, RD_NOTES, BOOK_DATE,   "
            sSql += "   BOOK_FRMTIME, BOOK_TOTIME, BOOK_STATUS,   "
            sSql += "   TO_NUMBER(TO_CHAR(BOOK_FRMTIME,'HH24MI')) ApBk_AppNFrom, TO_NUMBER(TO_CHAR(BOOK_TOTIME,'HH24MI')) ApBk_AppNTo, "
            sSql += "   BOOK_CANCEL, IS_DNA, COMPLETED_TIME,   "
            sSql += "   ARRIVED_TIME, BMC_SLNO, RH_CODE,   "
            sSql += "  PHYSIOBOOKING. PG_CODE, ENT_DATE, EDIT_DATE,   "
            sSql += "   PHYSIOBOOKING.US_CODE, PTC_MARK, EMERGENCY_MARK,   "
            sSql += "   ADV_EDDATE, DOD_EDDATE, PHYSIOBOOKING.PD_CODE,   "
            sSql += "   DO_CODE, BC_CODE,PHYSIOBOOKING. OU_CODE,   "
            sSql += "   PROC_COMPLETE_REMARKS,PTC_CONFIRM AS CONFIRMAPP,IP_NO,PDC_DESC  "
            sSql += " FROM PHYSIOBOOKING,prodescription "
            sSql += " where PRODESCRIPTION.PD_CODE(+)=PHYSIOBOOKING.PD_CODE "

            sSql += " and BOOK_CANCEL<>'Y' "
            If Filter.Length > 0 Then
                sSql += " " & Filter.Trim
            End If
            sSql += " order by BOOK_DATE ,BOOK_FRMTIME "

            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DataTable.Load(reader)
            End Using

            _OleDbConnection.Close()
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Cancels a CSSD booking in place. It sets the flag, date, user and cancel remarks, and keeps
    ''' the row, so the booking lists still return it with CSC_CANCELLED 'Y'.
    ''' </summary>
    Public Function CancelCSSDAppoinment(ByVal cssdsavedto As CSSDbookingSaveDto) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbTransaction As OleDbTransaction
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand

        Dim sSql As String = ""
        Dim sCondition As String = ""

        _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
        _OleDbConnection.Open()
        _OleDbCommand.Connection = _OleDbConnection
        _OleDbTransaction = _OleDbConnection.BeginTransaction
        _OleDbCommand.Transaction = _OleDbTransaction
        Try
            With cssdsavedto
                sSql = "UPDATE CSSDBOOKING SET "
                sSql += " CSC_CANCELLED='Y', "
                sSql += " CSD_CANCELLED_DATE=SYSDATE, "
                sSql += " CSC_CANCELLED_US_CODE='" & SqlText(.UserCode) & "', "
                sSql += " CSC_CANCELREMARKS='" & SqlText(.Remarks) & "' "
                sSql += " WHERE CSN_SLNO=" & .Slno & ""
            End With

            _OleDbCommand.CommandText = sSql
            _OleDbCommand.ExecuteNonQuery()
            _OleDbTransaction.Commit()
            _OleDbConnection.Close()
            Return True
        Catch ex As Exception
            _OleDbTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()

        End Try
    End Function


    ''' <summary>
    ''' Loads a CSSD booking into a CSSDbookingSaveDto, filling only serial, machine, start, end,
    ''' booker and remarks. As in GetAppoinmentDTO, each row overwrites the DTO, so with an empty
    ''' Slno the last row by entry date and start time wins; with no rows, a fresh DTO is returned.
    ''' </summary>
    Public Function GetAppointmentDetailsDto(Optional ByVal Slno As String = "") As CSSDbookingSaveDto
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _ReturnDTO As New CSSDbookingSaveDto
        Dim _DataTable As New DataTable
        Dim ncount As Integer = 0
        Dim sSql As String = ""
        Dim sFilterconditions As String = ""
        ncount = 0
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            sSql = " SELECT  "
            sSql += "   CSN_SLNO,  "
            sSql += "   EQ_CODE,  "
            sSql += "   CSD_STARTTIME,  "
            sSql += "   CSD_ENDTIME,  "
            sSql += "   CSC_BOOKEDBY,  "
            sSql += "   CSC_REMARKS,  "
            sSql += "   CSC_CANCELLED,  "
            sSql += "   TO_NUMBER (TO_CHAR (CSD_STARTTIME, 'HH24MI')) APBK_APPNFROM,  "
            sSql += "   TO_NUMBER (TO_CHAR (CSD_ENDTIME, 'HH24MI')) APBK_APPNTO,"
            sSql += "   ENT_DATE,trunc(ENT_DATE) AS EntDate  "
            sSql += " FROM CSSDBOOKING "
            If (Slno.Length > 0) Then
                sSql += " WHERE CSN_SLNO='" + SqlText(Slno) + "'"
            End If
            sSql += " ORDER BY  ENT_DATE ,CSD_STARTTIME "


            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                While (reader.Read())
                    _ReturnDTO.Slno = CLng(reader.GetValue(0))
                    _ReturnDTO.Equipment = IIf(reader.IsDBNull(1), "", reader.GetValue(1))
                    _ReturnDTO.startTime = IIf(reader.IsDBNull(2), "", reader.GetValue(2))
                    _ReturnDTO.endTime = IIf(reader.IsDBNull(3), "", reader.GetValue(3))
                    _ReturnDTO.BookedBy = IIf(reader.IsDBNull(4), "", reader.GetValue(4))
                    _ReturnDTO.Remarks = IIf(reader.IsDBNull(5), "", reader.GetValue(5))

                End While
            End Using
            _OleDbConnection.Close()
            Return _ReturnDTO
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists doctors active in vw_doctor for the given MH_CODE, sorted by name. An optional
    ''' fragment is upper-cased and matched with LIKE against DOC_NAME as stored, so only names
    ''' stored in upper case match it.
    ''' </summary>
    Public Function GetDoctors(Optional ByVal HoCode As String = "0", Optional ByVal _Filter As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _DataTable As DataTable
        Dim sSql As String = ""
        _DataTable = New DataTable
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbCommand.Connection = _OleDbConnection


            sSql = "SELECT D.DO_CODE, INITCAP (D.DOC_NAME) DOC_NAME,DM.DOC_STATUS "
            sSql += " FROM DOCTOR D, vw_doctor DM"
            sSql += " WHERE   DM.DO_CODE=D.DO_CODE "
            sSql += "      AND DM.MH_CODE='" & SqlText(HoCode) & "'"
            sSql += "  AND DM.DOC_STATUS = 'Y'"

            If _Filter.Trim <> "" Then
                sSql += " and  DOC_NAME like '%" + SqlText(_Filter.Trim.ToUpper) + "%'"
            End If
            sSql += "ORDER BY D.DOC_NAME"

            _OleDbCommand.CommandText = sSql
            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DataTable.Load(reader)
            End Using


            _OleDbConnection.Close()
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists open physiotherapy requests (REQ_STATUS 'Y') with patient, requesting doctor, physio
    ''' doctor and admission data. Requests are joined to a per-procedure count of scheduled days
    ''' from today onward (Penddays), so a request appears once for each procedure that still has
    ''' future days and disappears when none remain.
    ''' </summary>
    Public Function SearchPhysioRequests(Optional ByVal _Filter As String = "", Optional ByVal _FilterProc As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _DataTable As DataTable
        Dim sSql As String = ""

        _DataTable = New DataTable

        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbCommand.Connection = _OleDbConnection

            sSql = "   SELECT IPADMISS.IPD_DISC, "
            sSql += "         PHYSIOTHERAPY.PHYSIOCODE, "
            sSql += "         PHYSIOTHERAPY.PT_NO, "
            sSql += "         PHYSIOTHERAPY.DO_CODE, "
            sSql += "         PATIENT.PTC_PTNAME, "
            sSql += "         DOCTOR.DOC_NAME REQDOCTOR, "
            sSql += "         PHYSIOTHERAPY.ADM_DATE, "
            sSql += "         PHYSIOTHERAPY.VSD_DATE, "
            sSql += "         PHYSIOTHERAPY.PAT_TYPE, "
            sSql += "         PHY_STARTDATE, "
            sSql += "         PHYSIOTHERAPY.PHY_ENDDATE, "
            sSql += "         PHYSIOTHERAPY.IP_NO AS VISITNO, "
            sSql += "         PHY_REQDATE, "
            sSql += "         PHYSIOTHERAPY.PHYSIO_DOCODE, "
            sSql += "         PHYDOC.DOC_NAME PHYSIODOCTOR,Pd_Code,Pdc_Desc,Penddays "
            sSql += "    FROM " & sClinicalUser & "PHYSIOTHERAPY, "
            sSql += "    (Select Pdc_Desc,Prodescription.Pd_Code,Physiocode,Count(Physiotherapy_Procedure.Pd_Code) Penddays "
            sSql += "    From Prodescription,  " & sClinicalUser & "Physiotherapy_Procedure "
            sSql += "    Where Physiotherapy_Procedure.Pd_Code = Prodescription.Pd_Code(+) "
            sSql += "    And Phy_Date >= Trunc(Sysdate) Group By Pdc_Desc,Prodescription.Pd_Code,Physiocode) Physiotherapy_Procedure,"
            sSql += "         PATIENT, "
            sSql += "         DOCTOR, "
            sSql += "         IPADMISS, "
            sSql += "         DOCTOR PHYDOC "
            sSql += "   WHERE     PATIENT.PT_NO = PHYSIOTHERAPY.PT_NO "
            sSql += "         AND PHYSIOTHERAPY.IP_NO = IPADMISS.IP_NO(+) "
            sSql += "         AND PHYSIOTHERAPY.DO_CODE = DOCTOR.DO_CODE "
            sSql += "         AND PHYSIOTHERAPY.PHYSIO_DOCODE = PHYDOC.DO_CODE(+) "
            sSql += "         And   Physiotherapy_Procedure.Physiocode = Physiotherapy.Physiocode "
            ' _Filter is appended verbatim and must start with AND. _FilterProc is a bare
            ' condition placed inside the procedure subquery's WHERE, selecting requests that have
            ' at least one matching procedure row.
            If _Filter.Trim <> "" Then
                sSql += _Filter.Trim
            End If
            If _FilterProc.Trim <> "" Then
                sSql += " And   Physiotherapy.Physiocode In (Select Physiocode From " & sClinicalUser & "Physiotherapy_Procedure  Where " & _FilterProc.Trim & ") "
            End If
            sSql += "         AND PHYSIOTHERAPY.REQ_STATUS = 'Y' "
            sSql += "ORDER BY PHYSIOTHERAPY.PHY_REQDATE desc, REQDOCTOR, PTC_PTNAME "

            _OleDbCommand.CommandText = sSql

            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DataTable.Load(reader)
            End Using

            _OleDbConnection.Close()
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Prefills a new booking from one physiotherapy request: patient details from PATIENT, the
    ''' requesting and physio doctors, and optionally the procedure scheduled on a given day. Fields
    ''' are read by position, and the last matching row wins; with no match, a fresh DTO is
    ''' returned.
    ''' </summary>
    Public Function GetAppoinmentDetailsFrmPhysioRequest(ByVal PhyCode As String, Optional ByVal phyDate As Date = Nothing, Optional ByVal pdCode As String = "") As PhysioDTO
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand
        Dim _ReturnDTO As New PhysioDTO
        Dim _DataTable As New DataTable
        Dim sSql As String = ""
        _DataTable = New DataTable
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbCommand.Connection = _OleDbConnection

            sSql = "   SELECT IPADMISS.IPD_DISC, "
            sSql += "         PHYSIOTHERAPY.PHYSIOCODE, "
            sSql += "         PHYSIOTHERAPY.PT_NO, "
            sSql += "         PHYSIOTHERAPY.DO_CODE, "
            sSql += "         PATIENT.PTC_PTNAME, "
            sSql += "         DOCTOR.DOC_NAME REQDOCTOR, "
            sSql += "         PHYSIOTHERAPY.ADM_DATE, "
            sSql += "         PHYSIOTHERAPY.VSD_DATE, "
            sSql += "         PHYSIOTHERAPY.PAT_TYPE, "
            sSql += "         PHY_STARTDATE, "
            sSql += "         PHYSIOTHERAPY.PHY_ENDDATE, "
            sSql += "         PHYSIOTHERAPY.IP_NO AS VISITNO, "
            sSql += "         PHY_REQDATE, "
            ' PENDDAYS at position 13 counts the request's procedure rows dated today or later; it
            ' shifts PHYSIO_DOCODE to position 14, which the reader relies on.
            sSql += "         Nvl((Select Count(Physiocode) From " & sClinicalUser & "PHYSIOTHERAPY_PROCEDURE Where Physiocode =PHYSIOTHERAPY.PHYSIOCODE And Phy_Date >= Trunc(Sysdate)),0) "
            sSql += "            PENDDAYS, "
            sSql += "         PHYSIOTHERAPY.PHYSIO_DOCODE, "
            sSql += "         PHYDOC.DOC_NAME PHYSIODOCTOR ,"
            sSql += "         PATIENT.PTN_DAYAGE PTN_DAYAGE ,"
            sSql += "         PATIENT.PTN_MONTHAGE PTN_MONTHAGE ,"
            sSql += "         PATIENT.PTN_YEARAGE PTN_YEARAGE ,"
            sSql += "         PATIENT.PTC_MOBILE PTC_MOBILE ,"
            sSql += "         PATIENT.PTC_EMAIL PTC_EMAIL ,"
            sSql += "         PATIENT.PTC_SEX PTC_SEX ,"
            sSql += "         PATIENT.SA_CODE SA_CODE,"
            sSql += "         PATIENT.PTD_DOB PTD_DOB,"
            sSql += "  INITCAP(NVL(PATIENT.PTC_LOADD1,'')) Address1, "
            sSql += "  INITCAP (NVL(PATIENT.PTC_LOADD2,'')) Address2, "
            ' With a day given, pdcode is the lowest procedure code scheduled for the request on
            ' that day, optionally limited to pdCode; without a day, it is an empty literal, so
            ' the column count and positions stay the same.
            If phyDate <> Nothing Then
                sSql += "  (select min(pd_code) from " & sClinicalUser & "PHYSIOTHERAPY_PROCEDURE "
                sSql += "  where PHYSIOTHERAPY_PROCEDURE.PHYSIOCODE = PHYSIOTHERAPY.PHYSIOCODE And PHY_DATE = to_date('" & phyDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/mm/yyyy') "
                If pdCode <> "" Then
                    sSql += " And Pd_Code = '" & SqlText(pdCode) & "' "
                End If
                sSql += " ) pdcode "
            Else
                sSql += " '' pdcode "
            End If


            sSql += "    FROM " & sClinicalUser & "PHYSIOTHERAPY, "
            sSql += "         PATIENT, "
            sSql += "         DOCTOR, "
            sSql += "         IPADMISS, "
            sSql += "         DOCTOR PHYDOC "
            sSql += "   WHERE     PATIENT.PT_NO = PHYSIOTHERAPY.PT_NO "
            sSql += "         AND PHYSIOTHERAPY.IP_NO = IPADMISS.IP_NO(+) "
            sSql += "         AND PHYSIOTHERAPY.DO_CODE = DOCTOR.DO_CODE "
            sSql += "         AND PHYSIOTHERAPY.PHYSIO_DOCODE = PHYDOC.DO_CODE(+) "
            sSql += "         AND PHYSIOTHERAPY.PHYSIOCODE = '" + SqlText(PhyCode.Trim) + "' "
            sSql += "         AND PHYSIOTHERAPY.REQ_STATUS = 'Y' "
            sSql += "ORDER BY PHYSIOTHERAPY.PHY_REQDATE desc, REQDOCTOR, PTC_PTNAME "
            _OleDbCommand.CommandText = sSql


            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                While (reader.Read())
                    _ReturnDTO.PatientNo = IIf(reader.IsDBNull(2), "", reader.GetValue(2))
                    _ReturnDTO.DoCode = IIf(reader.IsDBNull(3), "", reader.GetValue(3))
                    _ReturnDTO.PatientName = IIf(reader.IsDBNull(4), "", reader.GetValue(4))
                    _ReturnDTO.PhysioDoCode = IIf(reader.IsDBNull(14), "", reader.GetValue(14))
                    _ReturnDTO.DayAge = IIf(reader.IsDBNull(16), 0, reader.GetValue(16))
                    _ReturnDTO.MonthAge = IIf(reader.IsDBNull(17), 0, reader.GetValue(17))
                    _ReturnDTO.YearAge = IIf(reader.IsDBNull(18), 0, reader.GetValue(18))
                    _ReturnDTO.Mobile = IIf(reader.IsDBNull(19), "", reader.GetValue(19))
                    _ReturnDTO.Email = IIf(reader.IsDBNull(20), "", reader.GetValue(20))
                    _ReturnDTO.Gender = CStr(IIf(reader.IsDBNull(21), "", reader.GetValue(21)))
                    _ReturnDTO.SalutationCode = IIf(reader.IsDBNull(22), "", reader.GetValue(22))
                    _ReturnDTO.DOB = IIf(reader.IsDBNull(23), Nothing, reader.GetValue(23))
                    _ReturnDTO.Address1 = IIf(reader.IsDBNull(24), "", reader.GetValue(24))
                    _ReturnDTO.Address2 = IIf(reader.IsDBNull(25), "", reader.GetValue(25))
                    _ReturnDTO.ProcCode = IIf(reader.IsDBNull(26), "", reader.GetValue(26))
                End While
            End Using

            _OleDbConnection.Close()
            Return _ReturnDTO
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Doubles each single quote so that a value can sit inside a quoted SQL literal, for example
    ''' it's becomes it''s. Nothing is returned unchanged, and concatenating Nothing into the SQL
    ''' string yields an empty literal.
    ''' </summary>
    Private Shared Function SqlText(ByVal sValue As String) As String
        If sValue Is Nothing Then Return sValue
        Return sValue.Replace("'", "''")
    End Function

End Class
