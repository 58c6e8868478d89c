' Reads and changes an admitted patient's nursing procedure schedules over OleDb. Schedule master
' rows (PATNURSCHMAST) each own per-dose rows (PATNURPROGIVEN) that nurses mark as given, and
' request rows (PATPROCDREQMST/PATPROCDREQDET) link a schedule to its procedure request. Every
' public method opens its own connection from AppSettings, binds positional ? parameters through
' AddTextParameter in placeholder order, and disposes the command and connection in Finally. The
' three writers run all their statements in one transaction, returning True on commit or False
' after rollback. The completion flag links the methods: StopProcedures sets it to 'S', and the
' schedule list queries keep only rows whose flag is null or 'N'.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Public Class ProcedureScheduleDAL
    ''' <summary>
    ''' Set from AppSettings.GetClinicalUser at the start of several read methods; as an instance
    ''' field it is shared by every call made on the same ProcedureScheduleDAL object.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' OleDb ignores the "?" name and matches parameters by position, so callers must add them in
    ''' the order the placeholders appear in the SQL text; a Nothing value is bound as String.Empty,
    ''' so Value is never Nothing.
    ''' </summary>
    Private Shared Sub AddTextParameter(ByVal command As OleDbCommand, ByVal value As String)
        command.Parameters.Add("?", OleDbType.VarChar).Value = If(value, String.Empty)
    End Sub

    ''' <summary>
    ''' Returns a table with exactly one row and one column, LastScheduleDate: the latest dose time
    ''' for the patient and procedure as a 12-hour text. With no dose rows, MAX yields NULL, so the
    ''' row holds DBNull rather than the table being empty.
    ''' </summary>
    Public Function CheckToGiveProcedureLastDate(ByVal ipNo As String, ByVal ProcCode As String) As DataTable
        Dim ApplicationSettings = New AppSettings
        Dim MyCommand As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim dt As DataTable
        Dim query As String = ""
        dt = New DataTable()
        Try
            sClinicalUser = ApplicationSettings.GetClinicalUser()
            Connection.ConnectionString = ApplicationSettings.GetConnectionString()
            Connection.Open()
            MyCommand.Connection = Connection
            ' The aggregate has no GROUP BY, which is why one row always comes back. The value is
            ' formatted text, so callers that need a date must parse the 'dd/MM/yyyy hh12:mi:ss
            ' am' layout.
            query = " SELECT to_char(MAX(PATNURPROGIVEN.PND_DATE),'dd/MM/yyyy hh12:mi:ss am') as LastScheduleDate"
            query += "  FROM PATNURPROGIVEN "
            query += " WHERE PATNURPROGIVEN.IP_NO = ? "
            query += "AND  PATNURPROGIVEN.PD_CODE=? "


            MyCommand.CommandText = query
            AddTextParameter(MyCommand, ipNo)
            AddTextParameter(MyCommand, ProcCode)
            Using reader As OleDbDataReader = MyCommand.ExecuteReader()
                dt.Load(reader)
            End Using


            Return dt
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request.RawUrl, so this catch block assumes
            ' it runs inside a web request; the same pattern repeats in every method below.
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            MyCommand.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts dose rows for the patient and procedure that are not yet given, where a null
    ''' PNC_GIVEN counts as 'N'. For example, three doses with one marked 'Y' return 2.
    ''' </summary>
    Public Function CheckBalanceProcdQty(ByVal IPNo As String, ByVal ProcCode As String) As Integer
        Dim ApplicationSettings = New AppSettings
        Dim Connection As New OleDbConnection
        Dim MyCommand As New OleDbCommand
        Dim query As String = ""
        Try
            Connection.ConnectionString = ApplicationSettings.GetConnectionString()
            Connection.Open()
            MyCommand.Connection = Connection
            query = "SELECT COUNT (*) markedcnt"
            query = query & "     FROM PATNURPROGIVEN"
            query = query & "  WHERE IP_NO =? AND PD_CODE =?"
            query = query & "  AND NVL (PNC_GIVEN, 'N') = 'N'"

            MyCommand.CommandText = query
            AddTextParameter(MyCommand, IPNo)
            AddTextParameter(MyCommand, ProcCode)
            ' ExecuteScalar returns an Object, so iCount is late-bound; the comparison and the
            ' negation below convert it at run time, and Return converts it to Integer.
            Dim iCount = MyCommand.ExecuteScalar()
            If iCount < 0 Then
                iCount = iCount * (-1)
            End If
            Return iCount
        Catch ex As Exception
            ' No Return runs after this log call, so a failed query makes the function end with
            ' the Integer default, and the caller receives 0.
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            Connection.Close()
            MyCommand.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists today's schedule masters for one patient that are not completed, with procedure and
    ''' frequency descriptions and each schedule's first and last dose times, ordered by schedule
    ''' serial.
    ''' </summary>
    Public Function GetProcedureScheduledToday(ByVal _ipno As String) As DataTable
        Dim ApplicationSettings = New AppSettings
        Dim MyCommand As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim dt As DataTable
        Dim query As String = ""
        dt = New DataTable()
        Try
            sClinicalUser = ApplicationSettings.GetClinicalUser()
            Connection.ConnectionString = ApplicationSettings.GetConnectionString()
            Connection.Open()
            MyCommand.Connection = Connection
            query = "SELECT "
            ' The column aliased Billed carries PRC_CANCEL from the linked request, defaulted to
            ' 'N' when the value is null or no request row matches.
            query = query & "PATNURSCHMAST.PD_CODE,NVL(PATProcdreqmst.PRC_CANCEL,'N') As Billed,PATNURSCHMAST.PNC_SLNO,FREQMAST.FMC_DESC as FMC_DESC,"
            query = query & "PRODESCRIPTION.PDC_DESC,"
            query = query & "to_char(PATNURSCHMAST.PND_DATE,'dd/MM/yyyy') as PND_DATE_TIME,"
            query = query & "PATNURSCHMAST.PNN_DAYS,PATNURSCHMAST.PNN_GIVEDAYS,nvl(PATNURSCHMAST.PNC_COMPLETED,'N') as PNC_COMPLETED,PATNURSCHMAST.PR_SLNO,"
            ' These two correlated subqueries scan the schedule's own dose rows, matched on
            ' patient, procedure and serial, and report the earliest and latest dose times as the
            ' start and end of the schedule.
            query = query & " (SELECT to_char(MIN(PATNURPROGIVEN.PND_DATE),'dd/MM/yyyy hh:mi:ss am') FROM PATNURPROGIVEN WHERE PATNURPROGIVEN.ip_no=PATNURSCHMAST.ip_no AND PATNURPROGIVEN.PD_CODE=PATNURSCHMAST.PD_CODE AND PATNURPROGIVEN.PNC_SLNO=PATNURSCHMAST.PNC_SLNO ) as ScheduleStartDate,"
            query = query & " (SELECT to_char(MAX(PATNURPROGIVEN.PND_DATE),'dd/MM/yyyy hh:mi:ss am') FROM PATNURPROGIVEN WHERE PATNURPROGIVEN.ip_no=PATNURSCHMAST.ip_no AND PATNURPROGIVEN.PD_CODE=PATNURSCHMAST.PD_CODE AND PATNURPROGIVEN.PNC_SLNO=PATNURSCHMAST.PNC_SLNO ) as ScheduleEndDate"
            query = query & " FROM PATNURSCHMAST, PRODESCRIPTION,FREQMAST,PATProcdreqmst"
            ' Today's date is built on the application server's clock in the invariant dd/MM/yyyy
            ' layout and compared as text against the day part of PND_DATE. A schedule dated 23:10
            ' on the current day still matches, because the time is dropped on both sides.
            query = query & " WHERE to_char(PATNURSCHMAST.PND_DATE,'DD/MM/YYYY')='" & Date.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            query = query & " AND PATNURSCHMAST.IP_NO=?"
            query = query & " AND PRODESCRIPTION.PD_CODE=PATNURSCHMAST.PD_CODE(+)"
            query = query & " AND nvl(PATNURSCHMAST.PNC_COMPLETED,'N')='N'"
            query = query & " AND FREQMAST.FM_CODE=PATNURSCHMAST.FM_CODE"
            ' The (+) is the Oracle outer-join marker. A schedule with no matching request row is
            ' still returned, with the request columns null.
            query = query & " AND PATNURSCHMAST.PR_SLNO= PATProcdreqmst.PR_SLNO(+)"
            query = query & " ORDER BY PATNURSCHMAST.PNC_SLNO"


            MyCommand.CommandText = query
            AddTextParameter(MyCommand, _ipno)
            Using reader As OleDbDataReader = MyCommand.ExecuteReader()
                dt.Load(reader)
            End Using


            Return dt
        Catch ex As Exception
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            MyCommand.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns dose rows for one patient from uncompleted schedules, joined to admission,
    ''' salutation, procedure and frequency data. The rows are narrowed by the optional filter and
    ''' ordered by scheduled time.
    ''' </summary>
    Public Function GetProcedureScheduledList(ByVal _ipno As String, Optional ByVal _filter As String = "") As DataTable
        Dim ApplicationSettings = New AppSettings
        Dim MyCommand As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim dt As DataTable
        Dim query As String = ""
        dt = New DataTable()
        Try
            sClinicalUser = ApplicationSettings.GetClinicalUser()
            Connection.ConnectionString = ApplicationSettings.GetConnectionString()
            Connection.Open()
            MyCommand.Connection = Connection
            ' RowSlno numbers the rows by dose time. It follows the same ordering as the final
            ' ORDER BY, so the numbers run 1, 2, 3 down the returned table.
            query = "SELECT ROW_NUMBER () OVER (ORDER BY PATNURPROGIVEN.PND_DATE ASC) AS RowSlno,"
            query = query & "PATNURPROGIVEN.PNC_SLNO,"
            ' The raw date is kept as reqDate for sorting, while the TO_CHAR columns give 12-hour
            ' and 24-hour text forms of the same instant.
            query = query & "PATNURPROGIVEN.PND_DATE reqDate,"
            query = query & "TO_CHAR (PATNURPROGIVEN.PND_DATE, 'dd/MM/yyyy hh12:mi:ss am') AS PND_DATE,"
            query = query & "TO_CHAR (PATNURPROGIVEN.PND_DATE, 'dd/MM/yyyy hh24:mi:ss')    AS PTD_DATE24HRS,"
            query = query & "TO_CHAR (PATNURPROGIVEN.PND_DATE, 'dd/MM/yyyy hh12:mi:ss am') AS PTD_DATETIME,"
            query = query & "PATNURPROGIVEN.IP_NO,"
            query = query & "IPADMISS.PT_NO AS PtNo,"
            ' Dots are stripped from the salutation alias before '. ' is appended, and INITCAP
            ' then capitalises each word. For example, alias 'MR.' and name 'A B' become 'Mr. A
            ' B'.
            query = query & "INITCAP ( REPLACE (SALUTATION.SAC_ALIAS, '.', '')"
            query = query & "|| '. '"
            query = query & "|| IPADMISS.PTC_PTNAME) PTC_PTNAME,"
            query = query & "PATNURPROGIVEN.PD_CODE,"
            query = query & "PRODESCRIPTION.PDC_DESC,"
            query = query & "FREQMAST.FM_CODE, FREQMAST.FMC_DESC AS FMC_DESC,                                "
            query = query & "PATNURSCHMAST.PNN_DAYS,"
            query = query & "PATNURSCHMAST.PNN_GIVEDAYS,"
            query = query & "NVL (PATNURPROGIVEN.PNC_GIVEN, 'N')                              AS PNC_GIVEN, "
            query = query & "TO_CHAR (PATNURPROGIVEN.PND_GIVTIME, 'dd/MM/yyyy hh12:mi:ss am') AS GivenTime, "
            query = query & "TO_CHAR (PATNURPROGIVEN.PND_GIVTIME, 'dd/MM/yyyy hh24:mi:ss')    AS GivenTime24, "
            query = query & "PATNURPROGIVEN.PNC_GIVENBY,"
            query = query & "PATNURPROGIVEN.PNC_GIVENREMARKS AS PNC_GIVENREMARKS  "
            query = query & "FROM PATNURPROGIVEN,"
            query = query & "ipadmiss,"
            query = query & "PRODESCRIPTION,"
            query = query & "PATNURSCHMAST,"
            query = query & "SALUTATION,"
            query = query & "FREQMAST "
            query = query & "WHERE IPADMISS.IP_NO = PATNURPROGIVEN.IP_NO "
            query = query & "AND PATNURSCHMAST.PD_CODE                  = PATNURPROGIVEN.PD_CODE "
            query = query & "AND PATNURSCHMAST.PNC_SLNO                 = PATNURPROGIVEN.PNC_SLNO "
            query = query & "AND PATNURSCHMAST.IP_NO                    = PATNURPROGIVEN.IP_NO "
            ' Schedules that StopProcedures has marked 'S' fail this test, so their remaining dose
            ' rows drop out of every filter below.
            query = query & "AND NVL (PATNURSCHMAST.PNC_COMPLETED, 'N') = 'N' "
            query = query & "AND IPADMISS.SA_CODE                       = SALUTATION.SA_CODE "
            query = query & "AND PRODESCRIPTION.PD_CODE                 = PATNURPROGIVEN.PD_CODE "
            query = query & "AND FREQMAST.FM_CODE                       =PATNURSCHMAST.FM_CODE "
            query = query & "AND PATNURPROGIVEN.IP_NO                   =? "

            Dim dateVal As Date = DateTime.Now
            ' The filter is trimmed and upper-cased, so " present " behaves like "PRESENT". An
            ' empty filter, or any value not matched below, adds no condition, and the result then
            ' includes given doses and future doses.
            If Not String.IsNullOrEmpty(_filter) Then
                If _filter.Trim.ToUpper() = "PRESENT" Then
                    ' PRESENT keeps ungiven doses within two hours either side of now. At 14:30,
                    ' the window runs from 12:30 to 16:30 inclusive, because BETWEEN includes both
                    ' ends.
                    Dim tmeStart As Date = CDate(DateTime.Now).AddHours(-2)
                    Dim tmeEnd As Date = CDate(DateTime.Now).AddHours(2)
                    query = query & " AND nvl(PATNURPROGIVEN.PNC_GIVEN,'N')='N'"
                    ' The .NET pattern "dd/MM/yyyy hh:mm:ss tt" under the invariant culture
                    ' produces text that the Oracle mask 'dd/MM/yyyy hh12:mi:ss am' parses back,
                    ' so both masks must change together.
                    query = query & " AND PATNURPROGIVEN.PND_DATE BETWEEN to_date('" & tmeStart.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am') AND to_date('" & tmeEnd.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am')"
                ElseIf _filter.Trim.ToUpper() = "PENDING" Then
                    ' PENDING keeps ungiven doses whose calendar day is today, whatever their time
                    ' of day.
                    query = query & " AND nvl(PATNURPROGIVEN.PNC_GIVEN,'N')='N'"
                    query = query & " AND trunc(PATNURPROGIVEN.PND_DATE) = to_date('" & dateVal.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                ElseIf _filter.Trim.ToUpper() = "ALL" Then
                    ' ALL keeps ungiven doses dated today or earlier, which includes overdue doses
                    ' from previous days.
                    query = query & " AND nvl(PATNURPROGIVEN.PNC_GIVEN,'N')='N'"
                    query = query & " AND trunc(PATNURPROGIVEN.PND_DATE)<=to_date('" & dateVal.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                ElseIf _filter.Trim.ToUpper() = "ALLREQUEST" Then

                End If
            End If

            ' This appends straight onto whichever condition came last. The only placeholder is
            ' the patient number, so the single parameter below matches it in every branch.
            query = query & "ORDER BY reqDate ASC"


            MyCommand.CommandText = query
            AddTextParameter(MyCommand, _ipno)
            Using reader As OleDbDataReader = MyCommand.ExecuteReader()
                dt.Load(reader)
            End Using


            Return dt
        Catch ex As Exception
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            MyCommand.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists schedule masters dated before today for one patient that have at least one dose row,
    ''' with the same columns as GetProcedureScheduledToday. The procedure code, schedule serial and
    ''' schedule date can narrow the result further.
    ''' </summary>
    Public Function GetPreviousDayProcedureList(ByVal _inPatCode As String, Optional ByVal strProCode As String = "", Optional ByVal strPatProSchMastSlno As String = "", Optional ByVal strSchedureDate As String = "") As DataTable
        Dim ApplicationSettings = New AppSettings
        Dim MyCommand As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim dt As DataTable
        Dim query As String = ""
        dt = New DataTable()
        Try
            sClinicalUser = ApplicationSettings.GetClinicalUser()
            Connection.ConnectionString = ApplicationSettings.GetConnectionString()
            Connection.Open()
            MyCommand.Connection = Connection
            query = "SELECT "
            ' DISTINCT folds the one result row per dose into one row per schedule, since the
            ' selected columns come from the schedule and not from individual doses.
            query = query & "distinct PATNURPROGIVEN.PD_CODE,NVL(PATProcdreqmst.PRC_CANCEL,'N') As Billed, PATNURSCHMAST.PNC_SLNO,FREQMAST.FMC_DESC as FMC_DESC,"
            query = query & "PRODESCRIPTION.PDC_DESC,"
            query = query & "to_char(PATNURSCHMAST.PND_DATE,'dd/MM/yyyy') as PND_DATE_TIME,"
            query = query & "PATNURSCHMAST.PNN_DAYS,PATNURSCHMAST.PNN_GIVEDAYS, nvl(PATNURSCHMAST.PNC_COMPLETED,'N') as PNC_COMPLETED,PATNURSCHMAST.PR_SLNO,"
            query = query & " (SELECT to_char(MIN(PATNURPROGIVEN.PND_DATE),'dd/MM/yyyy hh:mi:ss am') FROM PATNURPROGIVEN WHERE PATNURPROGIVEN.ip_no=PATNURSCHMAST.ip_no AND PATNURPROGIVEN.PD_CODE=PATNURSCHMAST.PD_CODE AND PATNURPROGIVEN.PNC_SLNO=PATNURSCHMAST.PNC_SLNO ) as ScheduleStartDate,"
            query = query & " (SELECT to_char(MAX(PATNURPROGIVEN.PND_DATE),'dd/MM/yyyy hh:mi:ss am') FROM PATNURPROGIVEN WHERE PATNURPROGIVEN.ip_no=PATNURSCHMAST.ip_no AND PATNURPROGIVEN.PD_CODE=PATNURSCHMAST.PD_CODE AND PATNURPROGIVEN.PNC_SLNO=PATNURSCHMAST.PNC_SLNO ) as ScheduleEndDate"
            query = query & " FROM PATNURPROGIVEN, PATNURSCHMAST, PRODESCRIPTION,FREQMAST, PATProcdreqmst"
            ' to_date of today's dd/MM/yyyy text is midnight today, so any schedule dated earlier
            ' today is excluded and yesterday at 23:59 is included.
            query = query & " WHERE PATNURSCHMAST.PND_DATE <to_date('" & Date.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            query = query & " AND PATNURSCHMAST.IP_NO=?"
            ' Each parameter is added right after its placeholder is appended, so the optional
            ' filters below stay aligned with their ? markers whatever combination is supplied.
            AddTextParameter(MyCommand, _inPatCode)
            query = query & " AND PATNURSCHMAST.PNC_SLNO=PATNURPROGIVEN.PNC_SLNO"
            query = query & " AND PATNURSCHMAST.PD_CODE=PATNURPROGIVEN.PD_CODE"
            query = query & " AND  PATNURPROGIVEN.IP_NO=PATNURSCHMAST.IP_NO"
            query = query & " AND PRODESCRIPTION.PD_CODE=PATNURPROGIVEN.PD_CODE(+)"
            query = query & " AND FREQMAST.FM_CODE=PATNURSCHMAST.FM_CODE"
            query = query & " AND PATNURSCHMAST.PR_SLNO= PATProcdreqmst.PR_SLNO(+)"
            If Not String.IsNullOrEmpty(strProCode) Then
                query = query & " AND PATNURPROGIVEN.PD_CODE=?"
                AddTextParameter(MyCommand, strProCode)
            End If
            If Not String.IsNullOrEmpty(strPatProSchMastSlno) Then
                query = query & " AND PATNURSCHMAST.PNC_SLNO=?"
                AddTextParameter(MyCommand, strPatProSchMastSlno)
            End If
            ' The date must be given as dd/MM/yyyy text, because it is compared with the schedule
            ' date formatted the same way.
            If Not String.IsNullOrEmpty(strSchedureDate) Then
                query = query & " AND to_char(PATNURSCHMAST.PND_DATE,'dd/MM/yyyy')=?"
                AddTextParameter(MyCommand, strSchedureDate)
            End If
            query = query & " ORDER BY PATNURSCHMAST.PNC_SLNO ASC"

            MyCommand.CommandText = query
            Using reader As OleDbDataReader = MyCommand.ExecuteReader()
                dt.Load(reader)
            End Using


            Return dt
        Catch ex As Exception
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            MyCommand.Dispose()
            Connection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Stops a schedule. Within one transaction, it deletes the doses not yet given and then sets
    ''' the schedule's completion flag to 'S' with today's date in PND_PROCESS. Doses already given
    ''' are kept.
    ''' </summary>
    Public Function StopProcedures(ByVal _inPatCode As String, ByVal strProcCode As String, ByVal strPatProcSchMastSlno As String, ByVal strSchedureDate As String) As Boolean

        Dim MyCommand As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim InsertTransaction As OleDbTransaction
        Dim ApplicationSettings = New AppSettings
        Dim query As String
        Try
            Connection.ConnectionString = ApplicationSettings.GetConnectionString()
            Connection.Open()
            MyCommand.Connection = Connection
            ' The delete and the update share this transaction, so a failure in the update also
            ' restores the deleted dose rows.
            InsertTransaction = Connection.BeginTransaction()
            MyCommand.Transaction = InsertTransaction
            query = "DELETE FROM PATNURPROGIVEN "
            query = query & " WHERE IP_NO=?"
            query = query & " AND PNC_SLNO=?"
            query = query & " AND PD_CODE=?"
            query = query & " AND nvl(PATNURPROGIVEN.PNC_GIVEN,'N')='N'"

            MyCommand.CommandText = query
            MyCommand.Parameters.Clear()
            ' The placeholder order is IP_NO, PNC_SLNO, PD_CODE, which differs from the method's
            ' argument order, so the serial is bound before the procedure code.
            AddTextParameter(MyCommand, _inPatCode)
            AddTextParameter(MyCommand, strPatProcSchMastSlno)
            AddTextParameter(MyCommand, strProcCode)
            MyCommand.ExecuteNonQuery()

            query = "UPDATE PATNURSCHMAST"
            ' Once the flag is 'S', the NVL(...,'N')='N' tests in GetProcedureScheduledToday and
            ' GetProcedureScheduledList hide the schedule.
            query = query & " SET PATNURSCHMAST.PNC_COMPLETED='S',"
            query = query & " PND_PROCESS = to_date('" & Date.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            query = query & " WHERE PATNURSCHMAST.IP_NO=?"
            query = query & " AND PATNURSCHMAST.PNC_SLNO=?"
            query = query & " AND PATNURSCHMAST.PD_CODE=?"

            MyCommand.CommandText = query
            MyCommand.Parameters.Clear()
            AddTextParameter(MyCommand, _inPatCode)
            AddTextParameter(MyCommand, strPatProcSchMastSlno)
            AddTextParameter(MyCommand, strProcCode)
            MyCommand.ExecuteNonQuery()

            InsertTransaction.Commit()
            Return True
        Catch ex As Exception
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' If the failure happened before BeginTransaction, for example while opening the
            ' connection, there is no transaction, so the rollback is skipped.
            If InsertTransaction IsNot Nothing Then InsertTransaction.Rollback()
            Return False
        Finally
            MyCommand.Dispose()
            Connection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Removes a schedule completely in one transaction. It deletes the request detail line,
    ''' deletes the request header once it has no detail lines left, then deletes the schedule
    ''' detail, the schedule master and every dose row, including doses already given.
    ''' </summary>
    Public Function DeleteProcedures(ByVal _inPatCode As String, Optional ByVal strProcCode As String = "", Optional ByVal strPatProcSchMastSlno As String = "", Optional ByVal strSchedureDate As String = "", Optional ByVal PR_SLNO As String = "") As Boolean

        Dim MyCommand As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim InsertTransaction As OleDbTransaction
        Dim ApplicationSettings = New AppSettings
        Dim query As String
        Try
            Connection.ConnectionString = ApplicationSettings.GetConnectionString()
            Connection.Open()
            MyCommand.Connection = Connection
            InsertTransaction = Connection.BeginTransaction()
            MyCommand.Transaction = InsertTransaction
            ' The request detail row for this procedure is deleted first, so that the count below
            ' sees only the lines that remain.
            query = "DELETE FROM PATPROCDREQDET "
            query = query & " WHERE PR_SLNO=?"
            query = query & " AND PD_CODE=?"
            MyCommand.CommandText = query
            MyCommand.Parameters.Clear()
            AddTextParameter(MyCommand, PR_SLNO)
            AddTextParameter(MyCommand, strProcCode)
            MyCommand.ExecuteNonQuery()

            query = "SELECT COUNT(*) FROM PATPROCDREQDET WHERE PR_SLNO=?"
            MyCommand.CommandText = query
            MyCommand.Parameters.Clear()
            AddTextParameter(MyCommand, PR_SLNO)
            Dim iCount As Integer = MyCommand.ExecuteScalar()
            ' The header goes only when its last line is gone. For a request with two lines,
            ' deleting one leaves a count of 1 and the header stays; deleting the second gives 0
            ' and the header is removed.
            If iCount <= 0 Then
                query = "DELETE  FROM PATPROCDREQMST WHERE PR_SLNO=?"
                MyCommand.CommandText = query
                MyCommand.Parameters.Clear()
                AddTextParameter(MyCommand, PR_SLNO)
                MyCommand.ExecuteNonQuery()
            End If

            ' Schedule detail rows are matched on serial and patient only, with no procedure code.
            query = "DELETE FROM PATNURSCHDETL "
            query = query & " WHERE PNC_SLNO=?"
            query = query & " AND IP_NO=?"
            MyCommand.CommandText = query
            MyCommand.Parameters.Clear()
            AddTextParameter(MyCommand, strPatProcSchMastSlno)
            AddTextParameter(MyCommand, _inPatCode)
            MyCommand.ExecuteNonQuery()


            query = "DELETE FROM PATNURSCHMAST"
            query = query & " WHERE PATNURSCHMAST.IP_NO=?"
            query = query & " AND PATNURSCHMAST.PNC_SLNO=?"
            query = query & " AND PATNURSCHMAST.PD_CODE=?"

            MyCommand.CommandText = query
            MyCommand.Parameters.Clear()
            AddTextParameter(MyCommand, _inPatCode)
            AddTextParameter(MyCommand, strPatProcSchMastSlno)
            AddTextParameter(MyCommand, strProcCode)
            MyCommand.ExecuteNonQuery()

            ' Unlike StopProcedures, this has no PNC_GIVEN test, so given doses are deleted as
            ' well.
            query = "DELETE FROM PATNURPROGIVEN "
            query = query & " WHERE IP_NO=?"
            query = query & " AND PNC_SLNO=?"
            query = query & " AND PD_CODE=?"

            MyCommand.CommandText = query
            MyCommand.Parameters.Clear()
            AddTextParameter(MyCommand, _inPatCode)
            AddTextParameter(MyCommand, strPatProcSchMastSlno)
            AddTextParameter(MyCommand, strProcCode)
            MyCommand.ExecuteNonQuery()

            ' All five statements commit together. An exception in any of them rolls back every
            ' earlier delete in the catch block below.
            InsertTransaction.Commit()
            Return True
        Catch ex As Exception
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If InsertTransaction IsNot Nothing Then InsertTransaction.Rollback()
            Return False
        Finally
            MyCommand.Dispose()
            Connection.Dispose()

        End Try
    End Function


    ''' <summary>
    ''' Looks up one procedure code in the VW_PRODESCRIPTION view, but only when that code is
    ''' flagged as a nursing procedure. A code without the 'Y' flag returns an empty table, not
    ''' Nothing.
    ''' </summary>
    Public Function GetNurseProceduresbyCode(ByVal ProCode As String) As DataTable
        Dim ApplicationSettings = New AppSettings
        Dim Connection As New OleDbConnection
        Dim MyCommand As New OleDbCommand
        Dim datatable As New DataTable
        Dim strQuery As String = ""


        Try
            Connection.ConnectionString = ApplicationSettings.GetConnectionString()
            Connection.Open()
            sClinicalUser = ApplicationSettings.GetClinicalUser()

            MyCommand.Connection = Connection

            strQuery = "   SELECT PRODESCRIPTION.PD_CODE, PRODESCRIPTION.OU_CODE,PRODESCRIPTION.MH_CODE, "
            strQuery = strQuery & "         PRODESCRIPTION.PDC_DESC, PRODESCRIPTION.PDC_ALIAS  "
            strQuery = strQuery & " FROM VW_PRODESCRIPTION PRODESCRIPTION "
            strQuery = strQuery & " WHERE PDC_NURSPROCEDURE='Y' "
            strQuery = strQuery & "         AND PRODESCRIPTION.PD_CODE = ? "
            strQuery = strQuery & "ORDER BY PRODESCRIPTION.PDC_DESC ASC "

            MyCommand.CommandText = strQuery
            AddTextParameter(MyCommand, ProCode)

            Using reader As OleDbDataReader = MyCommand.ExecuteReader()
                datatable.Load(reader)
            End Using
            Connection.Close()
            Return datatable
        Catch ex As Exception
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            MyCommand.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True when no dose of this schedule has been given yet, and False once at least one
    ''' dose has PNC_GIVEN = 'Y'.
    ''' </summary>
    Public Function GetIfNotProMarked(ByVal _inPatCode As String, ByVal strProCode As String, ByVal _PNC_SLNO As String) As Boolean
        Dim ApplicationSettings = New AppSettings
        Dim MyCommand As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim query As String = ""
        Dim dt As DataTable
        dt = New DataTable

        Try
            Connection.ConnectionString = ApplicationSettings.GetConnectionString()
            Connection.Open()
            query = "select count(*) as ProCount FROM PATNURPROGIVEN "
            query = query & " WHERE PATNURPROGIVEN.IP_NO=?"
            query = query & " AND PATNURPROGIVEN.PD_CODE=?"
            query = query & " AND PATNURPROGIVEN.PNC_SLNO=?"
            ' This checks for exactly 'Y', so a null PNC_GIVEN counts as not given here, just as
            ' NVL treats it elsewhere.
            query = query & " AND PATNURPROGIVEN.PNC_GIVEN='Y'"
            MyCommand.Connection = Connection
            MyCommand.CommandText = query
            AddTextParameter(MyCommand, _inPatCode)
            AddTextParameter(MyCommand, strProCode)
            AddTextParameter(MyCommand, _PNC_SLNO)
            Dim ProCount As Integer = MyCommand.ExecuteScalar()
            If ProCount > 0 Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' An error also returns False, so callers treat a failed check the same way as a
            ' schedule that already has a given dose.
            Return False
        Finally
            MyCommand.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the request header rows matching patient, patient number and request serial. The
    ''' doctor's name and the billing counter's description are added through scalar subqueries.
    ''' </summary>
    Public Function GetInfoBilledProc(ByVal _inPatCode As String, ByVal Pt_No As String, ByVal PR_SLNO As String) As DataTable
        Dim ApplicationSettings = New AppSettings
        Dim MyCommand As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim strQuery As String = ""

        Dim datatable As New DataTable
        Try
            Connection.ConnectionString = ApplicationSettings.GetConnectionString()
            Connection.Open()
            strQuery = "  SELECT ROW_NUMBER() OVER(ORDER BY PR_SLNO DESC) AS Slno, "
            strQuery = strQuery & "         PR_SLNO AS ReqNo, DO_CODE AS DoctorCode,nvl(PRC_CANCEL,'N') PRC_CANCEL,  "
            ' Each scalar subquery yields null when nothing matches, and it raises a database
            ' error if more than one row matches its code.
            strQuery = strQuery & "        (SELECT "
            strQuery = strQuery & "             DOC_NAME "
            strQuery = strQuery & "            FROM DOCTOR "
            strQuery = strQuery & "            WHERE DOCTOR.DO_CODE = PATPROCDREQMST.DO_CODE) AS DoctorName ,LB_CODE AS OutletCode,"
            strQuery = strQuery & "            (SELECT "
            strQuery = strQuery & "              BCC_DESC"
            strQuery = strQuery & "    FROM BILLCOUNTER   "
            strQuery = strQuery & "             WHERE BILLCOUNTER.OU_CODE = PATPROCDREQMST.LB_CODE) AS OutletName,PRD_DATE AS ProcedureDate "
            strQuery = strQuery & "           FROM PATPROCDREQMST "
            strQuery = strQuery & "             WHERE IP_NO = ? "
            strQuery = strQuery & "             AND PT_NO = ? AND PR_SLNO=?   ORDER BY PRD_DATE DESC"

            MyCommand.Connection = Connection
            MyCommand.CommandText = strQuery
            AddTextParameter(MyCommand, _inPatCode)
            AddTextParameter(MyCommand, Pt_No)
            AddTextParameter(MyCommand, PR_SLNO)

            Using reader As OleDbDataReader = MyCommand.ExecuteReader()
                datatable.Load(reader)
            End Using
            Connection.Close()
            Return datatable

        Catch ex As Exception
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            MyCommand.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Applies a batch of given or not-given marks to individual dose rows. Each item produces one
    ''' UPDATE, and all the updates share one transaction, so the batch is either fully applied or
    ''' not applied at all.
    ''' </summary>
    Public Function MarkProcedureToPatient(ByVal _ProceudreMarkingList As List(Of ProcedureMarkingDto)) As Boolean

        Dim MyCommand As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim InsertTransaction As OleDbTransaction
        Dim ApplicationSettings = New AppSettings

        'String for storing query to run against Database
        Dim query As String
        Try
            Connection.ConnectionString = ApplicationSettings.GetConnectionString()
            Connection.Open()
            MyCommand.Connection = Connection
            InsertTransaction = Connection.BeginTransaction()

            MyCommand.Transaction = InsertTransaction

            ' One command object is reused for every item, so its parameters are cleared at the
            ' start of each pass before the new placeholders are bound.
            For Each proceMarkingObj As ProcedureMarkingDto In _ProceudreMarkingList
                MyCommand.Parameters.Clear()
                query = " UPDATE PATNURPROGIVEN SET"
                ' Marking a dose records the dose time from the item, the current time as the
                ' entry time, and the user code and the name of the person who gave it. Both of
                ' these are bound in their placeholder order, ahead of the WHERE parameters.
                If proceMarkingObj.Marked = "Y" Then
                    query = query & " PATNURPROGIVEN.PNC_GIVEN='Y',"
                    query = query & " PATNURPROGIVEN.PND_GIVTIME=to_date('" & proceMarkingObj.GivenTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'),"
                    query = query & " PATNURPROGIVEN.PND_GIVENEDDATE=to_date('" & Date.Now().ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'),"
                    query = query & " PATNURPROGIVEN.PNC_GIVENUSCODE=?,"
                    AddTextParameter(MyCommand, proceMarkingObj.UserCode)
                    query = query & " PATNURPROGIVEN.PNC_GIVENBY=?"
                    AddTextParameter(MyCommand, proceMarkingObj.MarkedUser)

                Else
                    ' Unmarking clears the given flag and both times. PNC_GIVENUSCODE and
                    ' PNC_GIVENBY are not set on this path, so they keep their earlier values.
                    query = query & " PATNURPROGIVEN.PNC_GIVEN='N',"
                    query = query & " PATNURPROGIVEN.PND_GIVTIME=NULL,"
                    query = query & " PATNURPROGIVEN.PND_GIVENEDDATE=NULL"

                End If

                ' Remarks that are blank after trimming are stored as NULL. Any other remarks are
                ' stored untrimmed as a literal, with each single quote doubled, so "it's" becomes
                ' 'it''s'. A Nothing remarks value throws on Trim and rolls back the whole batch.
                If Not String.IsNullOrEmpty(proceMarkingObj.PtcGivenRemarks.Trim()) Then
                    query = query & " ,PATNURPROGIVEN.PNC_GIVENREMARKS='" & proceMarkingObj.PtcGivenRemarks.Replace("'", "''") & "'"
                Else
                    query = query & " ,PATNURPROGIVEN.PNC_GIVENREMARKS=NULL"
                End If
                query = query & " WHERE PATNURPROGIVEN.IP_NO=?"
                AddTextParameter(MyCommand, proceMarkingObj.ipNo)
                ' The dose row is identified by patient, exact scheduled time to the second,
                ' procedure and schedule serial. The time is written as a literal, so the only
                ' bound WHERE parameters are the patient, code and serial, in that order.
                query = query & " AND PATNURPROGIVEN.PND_DATE=to_date('" & proceMarkingObj.dateTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am')"
                query = query & " AND PATNURPROGIVEN.PD_CODE=?"
                AddTextParameter(MyCommand, proceMarkingObj.itemCode)
                query = query & " AND PATNURPROGIVEN.PNC_SLNO=?"
                AddTextParameter(MyCommand, proceMarkingObj.PrcdMrkSlno)
                MyCommand.CommandText = query
                MyCommand.ExecuteNonQuery()
            Next
            ' Commit runs only after every item has updated. An item that matches no row is not an
            ' error, and the method still returns True.
            InsertTransaction.Commit()
            Return True
        Catch ex As Exception
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If InsertTransaction IsNot Nothing Then InsertTransaction.Rollback()
            Return False
        Finally
            MyCommand.Dispose()
            Connection.Dispose()

        End Try
    End Function

End Class
