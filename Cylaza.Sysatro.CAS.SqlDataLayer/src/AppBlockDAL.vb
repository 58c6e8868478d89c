' Reads and writes appointment block rows in the APPBLOCK table over OleDb, building every
' statement as SQL text in which quoted values go through EscapeSql. CreateBlock and CancelBlock
' each open their own connection and transaction. They write the APPBLOCK row and then an APPLOG
' audit row, and commit both together or roll back. The readers turn a Criteria object into a
' WHERE clause through GetFilterConditions, or build one directly, and run it through GetAppBlock
' or GetDatatable. GetSessionID, GetSheduleSlotDuration and GetDoctorName are lookups that open
' separate connections outside any transaction, log their own failures and return a default
' instead of throwing.
Imports System.Data.OleDb
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Globalization

''' <summary>
''' The class declares no fields; each method creates its own AppSettings, connection and command,
''' so nothing carries over between calls.
''' </summary>
Public Class AppBlockDAL

    ''' <summary>
    ''' Inserts a new block and its audit entry in one transaction and returns the same dto with
    ''' APBLK_NO set to the number just assigned. On failure the transaction is rolled back, the
    ''' error is logged, and a new Exception wrapping the original is thrown.
    ''' </summary>
    Public Function CreateBlock(apDto As AppBlockDto) As AppBlockDto
        Dim sqlTransaction As OleDbTransaction
        Dim _AppSettings As New AppSettings
        Dim fun1 As New ClassDbFunctions
        Dim Conn As New OleDbConnection
        Dim cmd As New OleDbCommand

        Dim sSQL As String = ""
        Try

            Conn.ConnectionString = _AppSettings.GetConnectionString()
            Conn.Open()
            cmd.Connection = Conn
            ' Both inserts below run on this transaction, so a failure in the log insert also
            ' undoes the block insert.
            sqlTransaction = Conn.BeginTransaction
            cmd.Transaction = sqlTransaction
            'Get the Max Blk No
            sSQL = "select nvl(max(APBLK_NO),0)+1 MaxSlNo from APPBLOCK  WHERE LH_CODE='" & EscapeSql(apDto.AB_LocalHospitalCode) & "'"
            cmd.CommandText = sSQL
            apDto.APBLK_NO = cmd.ExecuteScalar
            'Save the Appointment
            sSQL = " INSERT INTO APPBLOCK (APBLK_NO, MH_CODE, DO_CODE, "
            sSQL = sSQL & "   CS_CODE, APD_DATE, APD_DATETIME,  "
            sSQL = sSQL & "   APD_TODATETIME, APC_REMARKS, APC_CANCELED,  "
            sSQL = sSQL & "   US_CODE, LH_CODE, ADV_EDDATE,  DTD_EDDATE,APN_FROMTOKEN,APN_TOTOKEN)  "
            sSQL = sSQL & "VALUES (  @APBLK_NO, @MH_CODE, @DO_CODE, "
            sSQL = sSQL & "   @CS_CODE, @BLOCK_DATE, @APD_DATETIME,  "
            sSQL = sSQL & "   @APD_TODATETIME, @APC_REMARKS, @APC_CANCELED,  "
            sSQL = sSQL & "   @US_CODE, @LH_CODE, SYSDATE,  SYSDATE,@APN_FROMTOKEN,@APN_TOTOKEN) "

            ' The @ names are text placeholders replaced with String.Replace, not OleDb
            ' parameters, so each value is spliced in as a literal. The block number goes in
            ' unquoted as a number.
            sSQL = sSQL.Replace("@APBLK_NO", apDto.APBLK_NO)
            sSQL = sSQL.Replace("@MH_CODE", "'" & EscapeSql(apDto.AB_BlockHospitalCode) & "'")
            sSQL = sSQL.Replace("@DO_CODE", "'" & EscapeSql(apDto.AB_DoctorCode) & "'")
            ' A positive to-token marks a token-range block, so the dto's session code is used as
            ' given. Otherwise the session is looked up from the start time: AB_AppFrom 09:30
            ' passes "09:30" to GetSessionID, which looks for the csession whose span contains
            ' 930.
            If apDto.nToToken > 0 Then
                sSQL = sSQL.Replace("@CS_CODE", "'" & EscapeSql(apDto.AB_SessionCode) & "'")
            Else
                sSQL = sSQL.Replace("@CS_CODE", "'" & EscapeSql(GetSessionID(apDto.AB_AppFrom.ToString("HH:mm", CultureInfo.InvariantCulture))) & "'")
            End If
            ' Only the date part goes into APD_DATE, through to_date with a matching dd/MM/yyyy
            ' mask. The invariant culture keeps the slashes regardless of the server locale.
            sSQL = sSQL.Replace("@BLOCK_DATE", "to_date('" & apDto.AB_AppDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')")
            ' Ticks of 0 means the DateTime was left at its default value, and that case stores
            ' NULL. Oracle's to_date with only an hh24:mi mask fills in the first day of the
            ' current month, so only the time of day in the two time columns carries meaning.
            If apDto.AB_AppFrom.Ticks = 0 Then
                sSQL = sSQL.Replace("@APD_DATETIME", "null")
            Else
                sSQL = sSQL.Replace("@APD_DATETIME", "to_date('" & apDto.AB_AppFrom.ToString("HH:mm", CultureInfo.InvariantCulture) & "','hh24:mi')")
            End If

            If apDto.AB_AppTo.Ticks = 0 Then
                sSQL = sSQL.Replace("@APD_TODATETIME", "null")
            Else
                ' The stored end time is AB_AppTo minus one slot of the schedule given by
                ' AB_ScheduleSerial, so the column holds the start of the last blocked slot.
                ' Example: 11:00 with a 15-minute slot stores 10:45. When the lookup yields 0,
                ' 11:00 is stored unchanged.
                sSQL = sSQL.Replace("@APD_TODATETIME", "to_date('" & apDto.AB_AppTo.AddMinutes(-1 * GetSheduleSlotDuration(apDto.AB_ScheduleSerial)).ToString("HH:mm", CultureInfo.InvariantCulture) & "','hh24:mi')")
            End If
            sSQL = sSQL.Replace("@APC_REMARKS", "'" & EscapeSql(apDto.AB_BlockRemarks) & "'")
            sSQL = sSQL.Replace("@APC_CANCELED", "'" & EscapeSql(apDto.AB_BlockCancel) & "'")
            sSQL = sSQL.Replace("@US_CODE", "'" & EscapeSql(apDto.UserCode) & "'")
            sSQL = sSQL.Replace("@LH_CODE", "'" & EscapeSql(apDto.AB_LocalHospitalCode) & "'")
            ' Token numbers are concatenated unquoted, as numeric literals.
            sSQL = sSQL.Replace("@APN_FROMTOKEN", "" & apDto.nFromToken & "")
            sSQL = sSQL.Replace("@APN_TOTOKEN", "" & apDto.nToToken & "")

            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()


            ' This audit row is written in the same transaction. It holds module 'WP', the doctor
            ' code as document number, type 'New App Block', a before text with the date and
            ' range, action 'C', an after text with the doctor name, the user, and the remarks as
            ' reason.
            sSQL = " INSERT INTO APPLOG ( "
            sSQL = sSQL & "   APC_MODULE, APD_DATE,  "
            sSQL = sSQL & "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
            sSQL = sSQL & "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
            sSQL = sSQL & "   PT_NO, US_CODE, APC_REASON,  "
            sSQL = sSQL & "   DA_CODE)  "
            sSQL = sSQL & "VALUES ("
            sSQL = sSQL & " 'WP', "
            sSQL = sSQL & " SYSDATE , "
            sSQL = sSQL & " '" & EscapeSql(apDto.AB_DoctorCode) & "', "
            sSQL = sSQL & " SYSDATE , "
            sSQL = sSQL & " 'New App Block', "
            ' The before text mirrors how the block was saved, either 'From Token 3-8' or a time
            ' range. A time range shows AB_AppTo as passed in, not the slot-reduced value that was
            ' stored.
            If apDto.nToToken > 0 Then
                sSQL = sSQL & " 'New Block: " & apDto.AB_AppDate.ToString("dd/MMM/yyyy", CultureInfo.InvariantCulture) & "- From Token " & apDto.nFromToken & "-" & apDto.nToToken & "', "
            Else
                sSQL = sSQL & " 'New Block: " & apDto.AB_AppDate.ToString("dd/MMM/yyyy", CultureInfo.InvariantCulture) & "- From " & apDto.AB_AppFrom.ToString("HH:mm", CultureInfo.InvariantCulture) & "-" & apDto.AB_AppTo.ToString("HH:mm", CultureInfo.InvariantCulture) & "', "
            End If

            sSQL = sSQL & " 'C', "
            ' GetDoctorName uses its own connection outside this transaction. When it yields an
            ' empty string or Nothing, the text simply ends after 'Dr. '.
            sSQL = sSQL & " '" & "Blocked For : Dr. " & EscapeSql(GetDoctorName(apDto.AB_DoctorCode)) & "', "
            sSQL = sSQL & " ' ', "
            sSQL = sSQL & " '" & EscapeSql(apDto.UserCode) & "' , "
            ' Left cuts the remarks to 50 characters before the quotes are doubled.
            sSQL = sSQL & " '" & EscapeSql(Left(apDto.AB_BlockRemarks, 50)) & "', "
            sSQL = sSQL & " ' ') "

            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()

            sqlTransaction.Commit()
            Conn.Close()

            Return apDto

        Catch ex As Exception

            ' sqlTransaction is only assigned after Open and BeginTransaction succeed, so an
            ' earlier failure leaves it Nothing and skips the rollback.
            If sqlTransaction IsNot Nothing Then sqlTransaction.Rollback()


            ' The log text reads the request URL from HttpContext.Current.
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A database message that names the PK_APBLK_NO constraint is reported as a duplicate
            ' key. Every other failure gets a generic message, and in both cases the original
            ' stays available as InnerException.
            If ex.Message.Contains("PK_APBLK_NO") Then
                Throw New Exception("Primary Key Violation Found.", ex)
            Else
                Throw New Exception("Failed to Save Block.", ex)
            End If

        Finally
            ' These run after the Return or the Throw, so the connection is disposed even when
            ' Close was never reached.
            cmd.Dispose()
            Conn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Sets remarks, cancel flag, user and edit date on the block identified by local hospital code
    ''' and APBLK_NO, then writes an APPLOG row in the same transaction. The affected-row count is
    ''' not checked, so the log row is written even when no block matches.
    ''' </summary>
    Public Function CancelBlock(apDto As AppBlockDto) As AppBlockDto
        Dim sqlTransaction As OleDbTransaction
        Dim _AppSettings As New AppSettings
        Dim fun1 As New ClassDbFunctions
        Dim Conn As New OleDbConnection
        Dim cmd As New OleDbCommand

        Dim sSQL As String = ""
        Try

            Conn.ConnectionString = _AppSettings.GetConnectionString()
            Conn.Open()
            cmd.Connection = Conn
            sqlTransaction = Conn.BeginTransaction
            cmd.Transaction = sqlTransaction
            'Save the Cancel Appointment
            sSQL = " UPDATE APPBLOCK "
            sSQL = sSQL & "SET   "
            sSQL = sSQL & "       APC_REMARKS    = @APC_REMARKS, "
            sSQL = sSQL & "       APC_CANCELED   = @APC_CANCELED, "
            sSQL = sSQL & "       US_CODE        = @US_CODE, "
            sSQL = sSQL & "       ADV_EDDATE     = SYSDATE "
            ' The key is the pair LH_CODE and APBLK_NO, because CreateBlock numbers blocks
            ' separately for each hospital.
            sSQL = sSQL & " WHERE  LH_CODE        = @LH_CODE "
            sSQL = sSQL & "        AND  APBLK_NO = @APBLK_NO "

            sSQL = sSQL.Replace("@APC_REMARKS", "'" & EscapeSql(apDto.AB_BlockRemarks) & "'")
            sSQL = sSQL.Replace("@APC_CANCELED", "'" & EscapeSql(apDto.AB_BlockCancel) & "'")
            sSQL = sSQL.Replace("@US_CODE", "'" & EscapeSql(apDto.UserCode) & "'")
            sSQL = sSQL.Replace("@APBLK_NO", apDto.APBLK_NO)
            sSQL = sSQL.Replace("@LH_CODE", "'" & EscapeSql(apDto.AB_LocalHospitalCode) & "'")

            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()


            sSQL = " INSERT INTO APPLOG ( "
            sSQL = sSQL & "   APC_MODULE, APD_DATE,  "
            sSQL = sSQL & "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
            sSQL = sSQL & "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
            sSQL = sSQL & "   PT_NO, US_CODE, APC_REASON,  "
            sSQL = sSQL & "   DA_CODE)  "
            sSQL = sSQL & "VALUES ("
            ' This log row uses module 'AP' and type 'App Block Cancelled', where CreateBlock uses
            ' 'WP' and 'New App Block'.
            sSQL = sSQL & " 'AP', "
            sSQL = sSQL & " SYSDATE , "
            sSQL = sSQL & " '" & EscapeSql(apDto.AB_DoctorCode) & "', "
            sSQL = sSQL & " SYSDATE , "
            sSQL = sSQL & " 'App Block Cancelled', "

            If apDto.nToToken > 0 Then
                sSQL = sSQL & " 'Cancelled Block: " & apDto.AB_AppDate.ToString("dd/MMM/yyyy", CultureInfo.InvariantCulture) & "- From Token " & apDto.nFromToken & "-" & apDto.nToToken & "', "
            Else
                sSQL = sSQL & " 'Cancelled Block: " & apDto.AB_AppDate.ToString("dd/MMM/yyyy", CultureInfo.InvariantCulture) & "- From " & apDto.AB_AppFrom.ToString("HH:mm", CultureInfo.InvariantCulture) & "-" & apDto.AB_AppTo.ToString("HH:mm", CultureInfo.InvariantCulture) & "', "
            End If

            sSQL = sSQL & " 'C', "
            sSQL = sSQL & " '" & "Cancelled For : Dr. " & EscapeSql(GetDoctorName(apDto.AB_DoctorCode)) & "', "
            sSQL = sSQL & " ' ', "
            sSQL = sSQL & " '" & EscapeSql(apDto.UserCode) & "' , "
            ' The remarks are trimmed here, so Nothing in AB_BlockRemarks throws at this point and
            ' rolls back the update.
            sSQL = sSQL & " '" & EscapeSql(Left(apDto.AB_BlockRemarks.Trim, 50)) & "', "
            sSQL = sSQL & " ' ') "

            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()

            sqlTransaction.Commit()
            Conn.Close()


            Return apDto

        Catch ex As Exception

            If sqlTransaction IsNot Nothing Then sqlTransaction.Rollback()


            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If ex.Message.Contains("PK_APBLK_NO") Then
                Throw New Exception("Primary Key Violation Found.", ex)
            Else
                Throw New Exception("Failed to Unblock Appointment.", ex)
            End If

        Finally
            cmd.Dispose()
            Conn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns one typed dto per row matching the criteria, or every row when the criteria produce
    ''' no text. Any error is logged and Nothing is returned instead of an exception.
    ''' </summary>
    Public Function GetAppBlock(_Criteria As Criteria) As IEnumerable(Of AppBlockDto)
        Dim _AppSettings As New AppSettings

        Dim Conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim lstAppBlock As New List(Of AppBlockDto)

        ' This runs before the Try, so an exception from GetFilterConditions reaches the caller
        ' unlogged.
        Dim sFilterConditions As String = GetFilterConditions(_Criteria)

        Dim sSQL As String = ""
        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString()
            Conn.Open()
            cmd.Connection = Conn

            sSQL = " SELECT  "
            sSQL = sSQL & "    APBLK_NO APBLK_NO, MH_CODE AB_BlockHospitalCode, DO_CODE AB_DoctorCode,  CS_CODE AB_SessionCode, "
            sSQL = sSQL & "    APD_DATE AB_AppDate, APD_DATETIME AB_AppFrom,   APD_TODATETIME AB_AppTo, "
            sSQL = sSQL & "    APC_REMARKS AB_BlockRemarks, APC_CANCELED AB_BlockCancel,  "
            sSQL = sSQL & "   US_CODE UserCode, LH_CODE AB_LocalHospitalCode, ADV_EDDATE EditDate ,DTD_EDDATE CreatedOn "
            sSQL = sSQL & "FROM AppBlock "

            If sFilterConditions.Length > 0 Then sSQL = sSQL & " where " & sFilterConditions
            cmd.CommandText = sSQL

            ' Columns are read by position, so the SELECT list order must match indexes 0 to 12. A
            ' NULL in any of them makes the Get call throw, which ends in the Nothing return.
            Using reader As OleDbDataReader = cmd.ExecuteReader
                While reader.Read()
                    Dim apDto As AppBlockDto = New AppBlockDto

                    apDto.APBLK_NO = reader.GetDecimal(0)
                    apDto.AB_BlockHospitalCode = reader.GetString(1)
                    apDto.AB_DoctorCode = reader.GetString(2)
                    apDto.AB_SessionCode = reader.GetString(3)

                    apDto.AB_AppDate = reader.GetDateTime(4)
                    apDto.AB_AppFrom = reader.GetDateTime(5)
                    apDto.AB_AppTo = reader.GetDateTime(6)
                    apDto.AB_BlockRemarks = reader.GetString(7)
                    apDto.AB_BlockCancel = reader.GetString(8)
                    apDto.UserCode = reader.GetString(9)
                    apDto.AB_LocalHospitalCode = reader.GetString(10)
                    apDto.EditDate = reader.GetDateTime(11)
                    apDto.CreatedOn = reader.GetDateTime(12)

                    lstAppBlock.Add(apDto)

                End While
            End Using
            Conn.Close()
            Return lstAppBlock
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' An empty filter makes GetDatatable leave out the WHERE clause.
    ''' </summary>
    Public Function GetAppBlockAsDt() As DataTable
        Return GetDatatable("")
    End Function

    Public Function GetAppBlockAsDt(_Criteria As Criteria) As DataTable
        Dim sFilterConditions As String = GetFilterConditions(_Criteria)
        Return GetDatatable(sFilterConditions)
    End Function

    ''' <summary>
    ''' Turns each criteria item into column, operator and value followed by the item's own link
    ''' operator, and concatenates them in order. Example: field AB_DoctorCode, operator =, value
    ''' D01 and link AND give "DO_CODE = 'D01' AND". The last item's link operator therefore ends
    ''' the returned text.
    ''' </summary>
    Private Function GetFilterConditions(_Criteria As Criteria) As String
        Dim sFilterConditions As String = "", elementValue As String = ""

        For Each item In _Criteria.GetCriteria()

            ' Dto property names map to APPBLOCK column names. An unmatched field leaves
            ' elementValue empty, so only the operator and value are added.
            Select Case item.Field
                Case "APBLK_NO"
                    elementValue = "APBLK_NO"
                Case "AB_BlockHospitalCode"
                    elementValue = "MH_CODE"
                Case "AB_DoctorCode"
                    elementValue = "DO_CODE"
                Case "AB_AppDate"
                    elementValue = "APD_DATE"
                Case "AB_SessionCode"
                    elementValue = "CS_CODE"
                Case "AB_AppFrom"
                    elementValue = "APD_DATETIME"
                Case "AB_AppTo"
                    elementValue = "APD_TODATETIME"
                Case "AB_BlockRemarks"
                    elementValue = "APC_REMARKS"
                Case "AB_BlockCancel"
                    elementValue = "APC_CANCELED"
                Case "UserCode"
                    elementValue = "US_CODE"
                Case "AB_LocalHospitalCode"
                    elementValue = "LH_CODE"
                Case "EditDate"
                    elementValue = "ADV_EDDATE"
                Case "CreatedOn"
                    elementValue = "DTD_EDDATE"

            End Select

            ' ----- add value
            Select Case item.Operators.ToUpper
                ' LIKE wraps the value in % on both sides, so remarks value leave gives
                ' APC_REMARKS LIKE '%leave%'.
                Case "LIKE"
                    elementValue = elementValue & " " & item.Operators & " '%" & EscapeSql(CStr(item.FieldValue)) & "%'"
                Case Else
                    ' The runtime type name decides the quoting: strings are quoted and escaped,
                    ' and the listed numeric types are written bare. A type name not matched
                    ' exactly adds no operator or value. A Nothing FieldValue throws at GetType.
                    Select Case item.FieldValue.GetType.ToString
                        Case "System.String"
                            elementValue = elementValue & " " & item.Operators & " '" & EscapeSql(CStr(item.FieldValue)) & "'"
                        Case "System.Decimal", "System.Int64", "System.Int32"
                            elementValue = elementValue & " " & item.Operators & " " & item.FieldValue & ""
                        Case "System.Datetime"
                            elementValue = elementValue & " " & item.Operators & " " & item.FieldValue & ""
                    End Select
            End Select

            ' Clearing elementValue keeps one item's text from leaking into the next.
            If elementValue.Length > 0 Then
                sFilterConditions = sFilterConditions & elementValue & " " & item.LinkOperators
                elementValue = ""
            End If

        Next

        Return sFilterConditions
    End Function

    ''' <summary>
    ''' Serves all the DataTable readers. Besides the raw columns it returns datestring as
    ''' dd/MM/yyyy text, and the from and to times as HHMI numbers, so 09:30 becomes 930. The cancel
    ''' flag defaults to 'N', the block type to 'A' and the tokens to 0. Returns Nothing after
    ''' logging on any error.
    ''' </summary>
    Private Function GetDatatable(Optional sFilterConditions As String = "") As DataTable
        Dim _AppSettings As New AppSettings

        Dim Conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim lstUserGroup As New List(Of UserGroupDto)

        Dim dtAppBlock As New DataTable

        Dim sSQL As String = ""
        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString()
            Conn.Open()
            cmd.Connection = Conn

            sSQL = " SELECT  "
            sSQL = sSQL & "    APBLK_NO APBLK_NO, MH_CODE AB_BlockHospitalCode, DO_CODE AB_DoctorCode,  CS_CODE AB_SessionCode, "
            sSQL = sSQL & "    APD_DATE AB_AppDate,to_char(APD_DATE,'dd/MM/yyyy') datestring, APD_DATETIME AB_AppFrom,   APD_TODATETIME AB_AppTo, "
            ' The numeric HHMI form compares times of day without the date part that to_date put
            ' into these columns.
            sSQL = sSQL & "   TO_NUMBER(TO_CHAR(APD_DATETIME,'HH24MI')) AB_AppNFrom, TO_NUMBER(TO_CHAR(APD_TODATETIME,'HH24MI')) AB_AppNTo, "
            sSQL = sSQL & "    APC_REMARKS AB_BlockRemarks, NVL(APC_CANCELED,'N') AB_BlockCancel,  "
            sSQL = sSQL & "   US_CODE UserCode, LH_CODE AB_LocalHospitalCode, ADV_EDDATE EditDate ,DTD_EDDATE CreatedOn,nvl(APC_BLOCKTYPE,'A') APC_BLOCKTYPE, "
            sSQL = sSQL & "   nvl(APN_FROMTOKEN,0) APN_FROMTOKEN, nvl(APN_TOTOKEN,0) APN_TOTOKEN "
            sSQL = sSQL & "FROM AppBlock "

            If sFilterConditions.Length > 0 Then sSQL = sSQL & " where " & sFilterConditions
            cmd.CommandText = sSQL

            Using reader As OleDbDataReader = cmd.ExecuteReader
                ' DataTable.Load takes both schema and rows from the reader, so NULLs arrive as
                ' DBNull instead of throwing as they do in GetAppBlock.
                dtAppBlock.Load(reader)
            End Using
            Conn.Close()
            Return dtAppBlock
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' DoctorId may be a comma-separated list: D1,D2 becomes 'D1','D2' inside IN (...). Quotes are
    ''' doubled before the commas are replaced, so the added quotes stay single. The range covers
    ''' whole days from FromDate 00:00:00 through toDate 23:59:59. Only uncancelled rows of the
    ''' given block hospital are returned.
    ''' </summary>
    Public Function GetAppBlockForDoctor(Hospital As String, DoctorId As String, FromDate As Date, toDate As Date) As DataTable
        Dim sTempCriteria As String = ""

        DoctorId = "'" & EscapeSql(DoctorId).Replace(",", "','") & "'"
        sTempCriteria = " DO_CODE in (" & DoctorId & ") and APD_DATE between to_date('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
        sTempCriteria = sTempCriteria & " and to_date('" & toDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  And APC_CANCELED = 'N'"
        sTempCriteria = sTempCriteria & " and MH_CODE='" & EscapeSql(Hospital) & "'"
        Return GetDatatable(sTempCriteria)
    End Function

    ''' <summary>
    ''' Maps an HH:mm time to the cs_code of the csession whose start and end, as HHMI numbers,
    ''' contain it, with both bounds included. Val stops at the colon, so "09:30" gives 9 and passes
    ''' the check, while "00:15" gives 0 and returns an empty string. When several sessions match,
    ''' order by 1 takes the earliest start. When none match, GetString on an unread row throws, and
    ''' the catch logs and returns Nothing.
    ''' </summary>
    Public Function GetSessionID(gSlotTime As String) As String
        Dim _AppSettings As New AppSettings

        Dim Conn As New OleDbConnection
        Dim cmd As New OleDbCommand

        If Val(gSlotTime) = 0 Then
            GetSessionID = ""
        Else
            Try

                ' Removing the colon turns "09:30" into 930 for the numeric comparison.
                Dim TheSlotTime As Long = Val(gSlotTime.Trim.Replace(":", ""))
                Conn.ConnectionString = _AppSettings.GetConnectionString()
                Conn.Open()
                cmd.Connection = Conn

                Dim sSQL As String = "select to_char(CSN_STIME, 'hh24:mi:ss') session_st,   to_char(CSN_ETIME, 'hh24:mi:ss') session_end, csc_desc,  cs_code " _
                                & " from csession  where " & TheSlotTime & " between  TO_NUMBER(to_char(CSN_STIME, 'hh24mi')) and  TO_NUMBER(to_char(CSN_ETIME, 'hh24mi'))" _
                                & " order by 1"

                cmd.CommandText = sSQL
                Using dr As OleDbDataReader = cmd.ExecuteReader
                    dr.Read()
                    GetSessionID = dr.GetString(3)
                End Using
            Catch ex As Exception
                _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return Nothing
            Finally
                cmd.Dispose()
                Conn.Dispose()
            End Try
        End If

    End Function

    ''' <summary>
    ''' Returns DON_DURATION for the schedule, which CreateBlock treats as minutes. nvl turns a NULL
    ''' into 0. A missing row makes ExecuteScalar return Nothing, which converts to 0, as does
    ''' Return Nothing in the catch.
    ''' </summary>
    Private Function GetSheduleSlotDuration(ScheduleId As String) As Integer
        Dim _AppSettings As New AppSettings

        Dim Conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Try

            Conn.ConnectionString = _AppSettings.GetConnectionString()
            Conn.Open()
            cmd.Connection = Conn

            Dim sSQL As String = "Select nvl(DON_DURATION,0) DON_DURATION from DOCAPPSCHEDULEMAST where DOC_SLNO='" & EscapeSql(ScheduleId) & "'"


            cmd.CommandText = sSQL
            GetSheduleSlotDuration = cmd.ExecuteScalar

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Looks up DOC_NAME by the trimmed code. A missing row yields Nothing, and a failure,
    ''' including Nothing passed as DoctorCode, is logged and yields an empty string.
    ''' </summary>
    Private Function GetDoctorName(DoctorCode As String) As String
        Dim _AppSettings As New AppSettings

        Dim Conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Try

            Conn.ConnectionString = _AppSettings.GetConnectionString()
            Conn.Open()
            cmd.Connection = Conn

            Dim sSQL As String = " select DOC_NAME from doctor where DO_CODE='" & EscapeSql(DoctorCode.Trim) & "' "

            cmd.CommandText = sSQL
            GetDoctorName = cmd.ExecuteScalar

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a single-quoted SQL literal: it's
    ''' becomes it''s. Nothing is passed back unchanged.
    ''' </summary>
    Private Shared Function EscapeSql(value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace("'", "''")
    End Function

End Class
