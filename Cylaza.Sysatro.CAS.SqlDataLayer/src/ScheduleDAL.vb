' Reads doctor appointment schedules from the database over OLE DB, using Oracle SQL syntax
' (To_DATE, trunc, NVL, (+) outer joins). Each public method opens its own connection from
' AppSettings, runs one query (or one per doctor), and disposes the command and connection in
' Finally, so no state carries over between calls. Schedule master rows (A) are joined to detail
' rows (B), keeping only rows not cancelled on either side and whose day falls in a date range
' sent as dd-MM-yyyy text. Positional "?" parameters must be added in the same order their markers
' appear in the SQL. Failures are logged through AppSettings.SaveTextToFile and rethrown as a new
' Exception that keeps the original message.
Imports System.Web
Imports System.Reflection
Imports System.Data.OleDb
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization
Imports System.Transactions
Public Class ScheduleDAL


    ''' <summary>
    ''' Returns True when no listed doctor has a non-cancelled schedule overlapping the requested
    ''' consult times within FromDate..ToDate, and throws, naming the first clashing doctor,
    ''' otherwise. Codes of zero or below are skipped, so an empty or all-nonpositive DoctorCode
    ''' returns True without running any query.
    ''' </summary>
    Public Function CheckAvailability(_schdto As ScheduleDto) As Boolean
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim logId As String = ""
        ' The table is shared across loop iterations, but any loaded row ends the method by
        ' throwing, so each later doctor starts with an empty table.
        Dim dt As New DataTable
        Try



            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection


            For Each item As Long In _schdto.DoctorCode
                If item > 0 Then

                    sSql = "SELECT D.DOC_NAME,dDate,fromTime,ToTime,BreakStartTime,BreakEndTime from (  "
                    sSql += " Select distinct  B.DO_CODE, trunc(b.DOD_DATE)  dDate,  "
                    sSql += "DOD_CON_FROM  FromTime,  "
                    sSql += "DOD_CON_TO  ToTime,  "
                    sSql += "DOD_BREAK_FROM  BreakStartTime,  "
                    sSql += "DOD_BREAK_TO BreakEndTime  "
                    sSql += "  from  DOCAPPSCHEDULEMAST A,DOCAPPSCHEDULEDETL B where A.DOC_SLNO=B.DOC_SLNO  "
                    sSql += "and A.DOC_CANCEL='N' and b.DOC_CANCEL='N' and trunc(b.DOD_DATE) between "
                    sSql &= " To_DATE('" & _schdto.FromDate.ToString("dd-MM-yyyy", CultureInfo.InvariantCulture) & "','dd-MM-yyyy') and "
                    sSql &= " To_DATE('" & _schdto.ToDate.ToString("dd-MM-yyyy", CultureInfo.InvariantCulture) & "','dd-MM-yyyy')  "
                    sSql &= " AND B.DO_CODE='" & item & "' "
                    sSql &= ") C, doctor D  where C.DO_CODE=D.DO_CODE "

                    Dim ConsulStart As String = _schdto.ConsultStartTime.ToString("HH:mm", CultureInfo.InvariantCulture)
                    ' Overlap test on HH24:MI strings, existing start before requested end and
                    ' existing end after requested start. Example: existing 09:00–12:00 against
                    ' requested 11:30–13:00 gives "09:00" < "13:00" and "12:00" > "11:30", a
                    ' clash. Requested 12:00–13:00 gives "12:00" > "12:00" false, so back-to-back
                    ' slots are allowed. Only clock times are compared here; the date range is
                    ' filtered separately above.
                    sSql &= " AND TO_CHAR(C.FromTime,'HH24:MI') < ? AND TO_CHAR(C.ToTime,'HH24:MI') > ? "
                    ' The command is reused for every doctor, so parameters from the previous
                    ' iteration must be removed before adding these.
                    oCommand.Parameters.Clear()
                    ' The first marker takes the requested end time and the second the requested
                    ' start, matching their order in the SQL text.
                    oCommand.Parameters.AddWithValue("?", _schdto.ConsultEndTime.ToString("HH:mm", CultureInfo.InvariantCulture))
                    oCommand.Parameters.AddWithValue("?", ConsulStart)

                    oCommand.CommandText = sSql
                    Using odr As OleDbDataReader = oCommand.ExecuteReader
                        dt.Load(odr)
                    End Using
                    If dt.Rows.Count > 0 Then
                        ' Caught by the Catch below, logged and rethrown, so the caller still sees
                        ' this message.
                        Throw New Exception("Doctor [" & dt.Rows(0)("DOC_NAME") & "] is already scheduled")
                    End If

                End If
            Next
            oConnection.Close()
            Return True


        Catch ex As Exception
            ' Builds the log text from HttpContext.Current.Request, so this logging expects to run
            ' inside an ASP.NET request.
            oAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex)

            Throw New Exception(ex.Message, ex)
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' DoctorId is a comma-separated list of doctor codes. Each piece becomes one "?" in the IN
    ''' clause, e.g. "12,15" gives doctorIds {"12","15"} and the list "?,?". Pieces are not trimmed,
    ''' so "12, 15" binds " 15". An empty DoctorId skips the query and returns an empty table.
    ''' </summary>
    Public Function GetScheduleForDoctor(DoctorId As String, FromDate As DateTime, toDate As DateTime, Hospital As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim logId As String = ""
        Dim dt As New DataTable
        Try



            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection

            If DoctorId.Length > 0 Then
                Dim doctorIds As String() = DoctorId.Split(","c)
                DoctorId = String.Join(",", Enumerable.Repeat("?", doctorIds.Length))

                sSql = "  Select C.DOC_SLNO ScheduleCode, D.DOC_NAME DocName,dDate, "

                sSql += " To_char(dDate,'dd/MM/yyyy') datestring, "
                sSql += "FromTime,ToTime,BreakStartTime,BreakEndTime "
                sSql += " , C.DO_CODE DocCode,C.DON_DURATION SlotDuation,Initcap(E.SPC_DESC) Speciality,  "
                sSql += " C.OPDC_CODE OPDC_CODE, Initcap(C.OPDC_DESC) OPDescription, Initcap(C.OPDC_ALIAS) OPShort, Initcap(C.DOC_SCHTITLE) ScheduleTitle,FromDate,ToDate  from ( Select B.DO_CODE,trunc(b.DOD_DATE) dDate,"
                sSql += " DOD_CON_FROM fromTime, DOD_CON_TO ToTime, DOD_BREAK_FROM BreakStartTime, DOD_BREAK_TO BreakEndTime,A.DOC_SLNO, A.DON_DURATION,    "
                sSql += "  NVL(X.OPDC_DESC,'') OPDC_DESC, NVL(X.OPDC_ALIAS,'') OPDC_ALIAS, NVL(A.DOC_SCHTITLE,'') DOC_SCHTITLE, A.OPDC_CODE OPDC_CODE,DOD_FROMDT FromDate,DOD_TODT ToDate "
                sSql += " from  DOCAPPSCHEDULEMAST A,DOCAPPSCHEDULEDETL B,OPDMASTER X where A.DOC_SLNO=B.DOC_SLNO and A.DOC_CANCEL='N' and  "
                sSql &= " b.DOC_CANCEL='N'  AND A.OPDC_CODE = X.OPDC_CODE(+)  "
                ' OPDMASTER is outer-joined, and NVL defaulting to 'N' keeps schedules with no OPD
                ' while dropping those whose OPD is token-based.
                sSql += " AND NVL(X.OPC_TOKENBASED(+),'N')='N' and Trunc(b.DOD_DATE) between  To_DATE('" & FromDate.ToString("dd-MM-yyyy", CultureInfo.InvariantCulture) & "','dd-MM-yyyy') and   "
                sSql &= "To_DATE('" & toDate.ToString("dd-MM-yyyy", CultureInfo.InvariantCulture) & "','dd-MM-yyyy')   "
                If Hospital.Trim.Length > 0 Then
                    ' This marker sits before the IN list in the SQL, so the hospital value must
                    ' be added before the doctor codes.
                    sSql &= " AND A.MH_CODE=?"
                    oCommand.Parameters.AddWithValue("?", Hospital.Trim())
                End If
                sSql &= " AND B.DO_CODE in (" & DoctorId & ")) C, doctor D,speciality E "
                sSql &= "where C.DO_CODE=D.DO_CODE and D.Sp_Code=E.sp_code order by D.DOC_NAME, dDate,fromTime,ToTime  "
                ' Doctor codes are bound after the optional hospital value, one per "?" in the IN
                ' list.
                For Each doctorIdValue As String In doctorIds
                    oCommand.Parameters.AddWithValue("?", doctorIdValue)
                Next

                oCommand.CommandText = sSql
                Using odr As OleDbDataReader = oCommand.ExecuteReader
                    dt.Load(odr)
                End Using
                If dt.Rows.Count > 0 Then
                    Return dt
                End If
                Return dt
            End If
            oConnection.Close()

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex)

            Throw New Exception(ex.Message, ex)
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns the slot duration (DON_DURATION) stored on the schedule master row, or 0 for an
    ''' empty id without querying.
    ''' </summary>
    Public Function GetScheduleDuration(sScheduleID As String) As Long
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim logId As String = ""
        Try


            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection

            If sScheduleID.Length > 0 Then

                sSql = " select DON_DURATION from DOCAPPSCHEDULEMAST where DOC_SLNO=? "
                oCommand.Parameters.AddWithValue("?", sScheduleID.Trim())

                oCommand.CommandText = sSql
                ' When no row matches, ExecuteScalar returns Nothing and CLng yields 0. A NULL
                ' duration comes back as DBNull, which CLng cannot convert, so it throws and is
                ' handled by the Catch.
                Return CLng(oCommand.ExecuteScalar)

            Else
                Return 0
            End If

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex)

            Throw New Exception(ex.Message, ex)

        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Lists every doctor's non-cancelled schedule days in the date range, optionally limited to
    ''' one hospital. The result has the same columns as GetScheduleForDoctor, plus DoCode.
    ''' </summary>
    Public Function GetScheduledDoctors(FromDate As DateTime, toDate As DateTime, Hospital As String, Optional ByVal filter As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim sSql As String = ""

        Dim logId As String = ""
        Dim dt As New DataTable

        Try

            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection


            ' DO_CODE is returned under both DoCode and DocCode, so callers can read either column
            ' name.
            sSql = "  Select C.DOC_SLNO ScheduleCode, initcap(D.DOC_NAME) DocName,dDate,C.DO_CODE DoCode, "

            sSql += " To_char(dDate,'dd/MM/yyyy') datestring, "
            sSql += "FromTime,ToTime,BreakStartTime,BreakEndTime "
            sSql += " , C.DO_CODE DocCode,C.DON_DURATION SlotDuation,Initcap(E.SPC_DESC) Speciality,  "
            sSql += " C.OPDC_CODE OPDC_CODE, Initcap(C.OPDC_DESC) OPDescription, Initcap(C.OPDC_ALIAS) OPShort, Initcap(C.DOC_SCHTITLE) ScheduleTitle,FromDate,ToDate  from ( Select B.DO_CODE,trunc(b.DOD_DATE) dDate,"
            sSql += " DOD_CON_FROM fromTime, DOD_CON_TO ToTime, DOD_BREAK_FROM BreakStartTime, DOD_BREAK_TO BreakEndTime,A.DOC_SLNO, A.DON_DURATION,    "
            sSql += "  NVL(X.OPDC_DESC,'') OPDC_DESC, NVL(X.OPDC_ALIAS,'') OPDC_ALIAS, NVL(A.DOC_SCHTITLE,'') DOC_SCHTITLE, A.OPDC_CODE OPDC_CODE,DOD_FROMDT FromDate,DOD_TODT ToDate "
            sSql += " from  DOCAPPSCHEDULEMAST A,DOCAPPSCHEDULEDETL B,OPDMASTER X where A.DOC_SLNO=B.DOC_SLNO and A.DOC_CANCEL='N' and  "
            sSql &= " b.DOC_CANCEL='N'  AND A.OPDC_CODE = X.OPDC_CODE(+)  "
            sSql += " AND NVL(X.OPC_TOKENBASED,'N')='N' and Trunc(b.DOD_DATE) between  To_DATE('" & FromDate.ToString("dd-MM-yyyy", CultureInfo.InvariantCulture) & "','dd-MM-yyyy') and   "
            sSql &= "To_DATE('" & toDate.ToString("dd-MM-yyyy", CultureInfo.InvariantCulture) & "','dd-MM-yyyy')   "
            If Hospital.Trim.Length > 0 Then
                sSql &= " AND A.MH_CODE=?"
                oCommand.Parameters.AddWithValue("?", Hospital.Trim())
            End If
            ' The department is outer-joined, so doctors whose speciality has no department still
            ' appear. Its columns are not selected and can only be reached through the filter
            ' text.
            sSql &= " ) C, doctor D,speciality E,department F "
            sSql &= "where C.DO_CODE=D.DO_CODE and D.Sp_Code=E.sp_code and   E.DP_CODE=F.DP_CODE(+) "
            ' The filter is appended as-is after the join conditions, so it must start with its
            ' own connector such as AND. No parameters are added for it; the hospital value is the
            ' only bound "?".
            If filter.Trim.Length > 0 Then
                sSql &= filter
            End If
            ' Rows are ordered by doctor name, then day, then consult times, which groups each
            ' doctor's schedule together.
            sSql &= " order by D.DOC_NAME, dDate,fromTime,ToTime  "

            oCommand.CommandText = sSql
            Using odr As OleDbDataReader = oCommand.ExecuteReader
                dt.Load(odr)

            End Using
            If dt.Rows.Count > 0 Then
                Return dt
            End If

            Return dt

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex)

            Throw New Exception(ex.Message, ex)
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function


End Class
