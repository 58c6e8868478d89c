' Reads and checks a dialysis machine's schedule in an Oracle database over OleDb, for an
' appointment view. Two readers return a day-bounded range of bookings and of equipment blocks for
' a list of machines, and a checker counts overlaps of one proposed time window with bookings,
' blocks and the machine's break slot, turning them into a numeric code. Each method opens its own
' connection from AppSettings and disposes the command and connection in its Finally. Failures are
' written through AppSettings.SaveTextToFile; the two readers then return Nothing, while the
' checker rethrows.
Imports Cylaza.Sysatro.CAS.Core
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Reflection

Partial Public Class DialysisDAL

#Region "Appointment Tab Related Code"


    ''' <summary>
    ''' Returns every booking row for the given machines whose book date falls in the range, joined
    ''' to machine name and type, ordered by date and start time, or Nothing after a logged failure.
    ''' </summary>
    Public Function GetAppointmentForMachine(ByVal MachineCode As String, ByVal FromDate As DateTime, ByVal toDate As DateTime) As DataTable
        Dim Query As String = ""
        Dim app As New AppSettings
        Dim Connection As New OleDbConnection
        Dim Command As New OleDbCommand
        Dim dtTable As New DataTable
        Dim Sql As String = ""
        Dim Param As String = ""
        Dim ParamCount As Integer = 0
        Try
            ' Turns a comma-separated code list into a quoted SQL IN list after doubling any
            ' single quote, so "M1,M2" becomes 'M1','M2'; spaces around commas are kept and become
            ' part of the codes.
            MachineCode = "'" + MachineCode.Replace("'", "''").Replace(",", "','") + "'"
            ' The range covers whole days: it starts at 00:00:00 of FromDate, and the next line
            ' ends it at 23:59:59 of toDate, so a one-day range works when both dates are the same
            ' day.
            Query = " DIALYSISBOOKING.EQ_CODE in (" & MachineCode & ") and DBD_BOOKDATE between to_date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            Query = Query & " and to_date('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            Connection.ConnectionString = app.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection
            Sql = Sql & " SELECT DBN_SLNO,"
            Sql = Sql & "        DIALYSISBOOKING.EQ_CODE,"
            Sql = Sql & "        DIALYSISBOOKING.EQ_TYPE_CODE,"
            Sql = Sql & "        DBC_REFDOCODE,"
            Sql = Sql & "        RD_CODE,"
            Sql = Sql & "        PT_NO,"
            Sql = Sql & "        SA_CODE,"
            Sql = Sql & "        DBC_PTNAME,"
            Sql = Sql & "        DBC_PTADD1,"
            Sql = Sql & "        DBC_PTADD2,"
            Sql = Sql & "        DBC_PTMOBILE,"
            Sql = Sql & "        DBC_PTEMAIL,"
            Sql = Sql & "        DBC_PTSEX,"
            Sql = Sql & "        DBC_PTPREFIX,"
            Sql = Sql & "        DBD_PTDOB,"
            Sql = Sql & "        DBN_PTDAYAGE,"
            Sql = Sql & "        DBN_PTMONTHAGE,"
            Sql = Sql & "        DBN_PTYEARAGE,"
            Sql = Sql & "        DBC_REMARKS,"
            Sql = Sql & "        DBC_CONFIRM,"
            Sql = Sql & "        DBC_CONFIRMREMARKS,"
            Sql = Sql & "        DBC_RDNOTES,"
            Sql = Sql & "        DBD_BOOKDATE,"
            Sql = Sql & "        DBD_BOOKFRMTIME,"
            Sql = Sql & "        DBD_BOOKTOTIME,"
            Sql = Sql & "        DBC_BOOKSTATUS as BOOK_STATUS,"
            Sql = Sql & "        DBC_BOOKCANCEL,"
            Sql = Sql & "        DBC_ISDNA,"
            Sql = Sql & "        DBD_COMPLETEDTIME,"
            Sql = Sql & "        DBD_ARRIVEDTIME,"
            Sql = Sql & "        DV_SLNO,"
            Sql = Sql & "        RH_CODE,"
            Sql = Sql & "        DBD_ENTDATE,"
            Sql = Sql & "        DBD_EDITDATE,"
            Sql = Sql & "       DIALYSISBOOKING. US_CODE,"
            Sql = Sql & "        DBC_MARK,"
            Sql = Sql & "        IP_NO,"
            Sql = Sql & "        DBC_EMERGENCYMARK,"
            Sql = Sql & "        DBD_ADVEDDATE,"
            Sql = Sql & "        DBC_PROCCOMPLETEREMARKS,"
            Sql = Sql & "        EQ_NAME,"
            Sql = Sql & "        EQ_TYPE,"
            ' Start and end times are also returned as HHMM integers, so 09:30 becomes 930 and
            ' 14:05 becomes 1405, which lets rows be compared numerically; the blocking query uses
            ' the same aliases.
            Sql = Sql & "   TO_NUMBER(TO_CHAR(DBD_BOOKFRMTIME,'HH24MI')) ApBk_AppNFrom, TO_NUMBER(TO_CHAR(DBD_BOOKTOTIME,'HH24MI')) ApBk_AppNTo"
            Sql = Sql & "   FROM DIALYSISBOOKING,"
            Sql = Sql & "        equipments,"
            Sql = Sql & "        equipment_types"
            ' The Oracle (+) markers make these outer joins, so a booking whose machine or type
            ' code has no match is still returned, with EQ_NAME or EQ_TYPE as null.
            Sql = Sql & "  WHERE DIALYSISBOOKING.EQ_CODE = EQUIPMENTS.EQ_CODE(+)"
            Sql = Sql & "        AND DIALYSISBOOKING.EQ_TYPE_CODE = EQUIPMENT_TYPES.EQ_TYPE_CODE(+)"
            If Query.Length > 0 Then
                Sql = Sql & " and " & Query
            End If
            Sql = Sql & " order by DBD_BOOKDATE ,DBD_BOOKFRMTIME "

            Command.CommandText = Sql
            Using dr As OleDbDataReader = Command.ExecuteReader
                dtTable.Load(dr)
            End Using
            ' The DataTable is fully loaded before the connection closes; the Finally block
            ' disposes the command and connection on both the success and failure paths.
            Connection.Close()
            Return dtTable
        Catch ex As Exception
            ' The log entry names the declaring class and method and includes the URL of the
            ' current web request.
            app.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the equipment block rows for the given machines whose block date falls in the
    ''' whole-day range, ordered by date and start time; cancelled blocks are not filtered out and
    ''' BLOCK_CANCEL is returned with them.
    ''' </summary>
    Public Function GetAppSlotBlockingForMachine(ByVal sMachines As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim Query As String = ""
        Dim app As New AppSettings
        Dim Connection As New OleDbConnection
        Dim Command As New OleDbCommand
        Dim dtTable As New DataTable
        Dim Sql As String = ""
        Dim Param As String = ""
        Dim ParamCount As Integer = 0
        Try
            ' Builds the same quoted IN list as in the appointment query, for example "A,B"
            ' becomes 'A','B'.
            sMachines = "'" + sMachines.Replace("'", "''").Replace(",", "','") + "'"
            Query = " EQ_CODE in (" & sMachines & ") and EQ_BLOCKDATE between to_date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            Query = Query & " and to_date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            Connection.ConnectionString = app.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection

            Sql = " SELECT  "
            Sql = Sql & "EQ_BLOCK_NO, EQ_TYPE_CODE, EQ_CODE,  "
            Sql = Sql & "   EQ_BLOCKDATE, EQ_BLOCKFROMTIME, EQ_BLOCKTOTIME,  "
            ' Uses the same ApBk_AppNFrom and ApBk_AppNTo aliases as the booking query, so a block
            ' from 13:00 to 14:30 reads as 1300 and 1430.
            Sql = Sql & "   TO_NUMBER(TO_CHAR(EQ_BLOCKFROMTIME,'HH24MI')) ApBk_AppNFrom, TO_NUMBER(TO_CHAR(EQ_BLOCKTOTIME,'HH24MI')) ApBk_AppNTo,"
            Sql = Sql & "   REMARKS, BLOCK_CANCEL, ENT_DATE,  "
            Sql = Sql & "   EDIT_DATE, US_CODE "
            Sql = Sql & "FROM EQUIPMENTBLOCK "
            If Query.Length > 0 Then
                Sql = Sql & " where " & Query
            End If
            Sql = Sql & " order by EQ_BLOCKDATE, EQ_BLOCKFROMTIME "
            Command.CommandText = Sql
            Using dr As OleDbDataReader = Command.ExecuteReader
                dtTable.Load(dr)
            End Using
            Connection.Close()
            Return dtTable
        Catch ex As Exception
            app.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing rather than an exception here, so they must test for it before
            ' using the table.
            Return Nothing
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Checks a proposed window on one machine and returns 1 or 2 for a clash with bookings, 3 or 4
    ''' for blocks, 5 or 6 for the break slot, or 0 for none; an even code means only one end hit,
    ''' and the earlier group wins when several apply.
    ''' </summary>
    Public Function CheckDialTimeDuplication(ByVal EQ_Code As String, ByVal FrmTime As DateTime, ByVal ToTime As DateTime, Optional ByVal EQType_Code As String = "", Optional ByVal EditMode As String = "") As Integer
        Dim app As New AppSettings
        Dim cn As New OleDbConnection
        ' The connection is opened before the Try, so a failure to open it propagates without
        ' being logged.
        cn.ConnectionString = app.GetConnectionString
        cn.Open()
        Dim cm As New OleDbCommand
        cm.Connection = cn
        Dim str As String = ""
        Try
            ' Holds 0 unless the start-time booking query runs, and the query is skipped whenever
            ' EditMode is non-empty, so in edit mode the booking result can only be 0 or 2.
            Dim IsFrmTimeExistBooking As Integer = 0
            Dim IsToTimeExistBooking As Object
            Dim IsFrmTimeExistBlocking As Object
            Dim IsToTimeExistBlocking As Object
            Dim IsFrmTimeExistBreakSlot As Object
            Dim IsToTimeExistBreakSlot As Object
            'query to Check start time is within any booking time slot 
            If EditMode = "" Then
                ' Counts active bookings that contain the start time or that start inside the
                ' window, so a request from 08:00 to 11:00 around a booking from 09:00 to 10:00
                ' still counts once.
                str = "SELECT COUNT (*) "
                str = str & " FROM DIALYSISBOOKING "
                ' The start moves one second later and the end one second earlier, so windows that
                ' only touch do not clash: after a booking from 09:00 to 10:00, a request from
                ' 10:00 to 11:00 probes 10:00:01, which falls outside.
                str = str & " WHERE (TO_DATE ('" & FrmTime.AddSeconds(1).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM') BETWEEN DBD_BOOKFRMTIME "
                str = str & "  AND DBD_BOOKTOTIME "
                str = str & "  OR DBD_BOOKFRMTIME BETWEEN TO_DATE ('" & FrmTime.AddSeconds(1).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM') AND TO_DATE ('" & ToTime.AddSeconds(-1).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM')) "
                ' Only bookings not cancelled (DBC_BOOKCANCEL='N') count. The code is trimmed before
                ' quoting.
                str = str & "AND EQ_CODE = '" & EQ_Code.Trim().Replace("'", "''") & "' AND DBC_BOOKCANCEL='N'"
                cm.CommandText = str
                IsFrmTimeExistBooking = CInt(cm.ExecuteScalar())
            End If

            'query to Check end time is within any booking time slot 
            str = "SELECT COUNT (*) "
            str = str & " FROM DIALYSISBOOKING "
            ' Only checks whether the end time, minus one second, falls inside an active booking
            ' on this machine.
            str = str & " WHERE TO_DATE ('" & ToTime.AddSeconds(-1).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM') BETWEEN DBD_BOOKFRMTIME "
            str = str & "  AND DBD_BOOKTOTIME "
            str = str & "AND EQ_CODE = '" & EQ_Code.Trim().Replace("'", "''") & "' AND DBC_BOOKCANCEL='N'"
            cm.CommandText = str
            IsToTimeExistBooking = cm.ExecuteScalar()

            'query to Check start time is within any blocking time slot
            str = "SELECT COUNT (*) "
            str = str & " FROM EQUIPMENTBLOCK "
            ' The start time plus one second is tested against each active, uncancelled block of
            ' this machine.
            str = str & " WHERE TO_DATE ('" & FrmTime.AddSeconds(1).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yy HH12:MI:SS AM') BETWEEN EQ_BLOCKFROMTIME "
            str = str & "  AND EQ_BLOCKTOTIME "
            str = str & "AND EQ_CODE = '" & EQ_Code.Trim().Replace("'", "''") & "' AND BLOCK_CANCEL='N'"
            cm.CommandText = str
            IsFrmTimeExistBlocking = cm.ExecuteScalar()

            'query to Check end time is within any blokcing time slot
            str = "SELECT COUNT (*) "
            str = str & " FROM EQUIPMENTBLOCK "
            str = str & " WHERE TO_DATE ('" & ToTime.AddSeconds(-1).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM') BETWEEN EQ_BLOCKFROMTIME "
            str = str & "  AND EQ_BLOCKTOTIME "
            str = str & "AND EQ_CODE = '" & EQ_Code.Trim().Replace("'", "''") & "' AND BLOCK_CANCEL='N' "
            cm.CommandText = str
            IsToTimeExistBlocking = cm.ExecuteScalar()

            'query to Check start time is within any breakslot time slot 
            str = " SELECT COUNT (*)  "
            str = str & " FROM EQUIPMENTS  "
            ' The break window comes from the machine's own SCH_BREAK_FROM and SCH_BREAK_TO
            ' columns on the EQUIPMENTS row, not from the booking or block tables.
            str = str & " WHERE TO_DATE ('" & FrmTime.AddSeconds(1).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM') BETWEEN SCH_BREAK_FROM  "
            str = str & "  AND SCH_BREAK_TO  "
            str = str & "AND EQ_CODE = '" & EQ_Code.Trim().Replace("'", "''") & "'"
            cm.CommandText = str
            IsFrmTimeExistBreakSlot = cm.ExecuteScalar()

            'query to Check end time is within any breakslot time slot 
            str = " SELECT COUNT (*)  "
            str = str & " FROM EQUIPMENTS  "
            str = str & " WHERE TO_DATE ('" & ToTime.AddSeconds(-1).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM') BETWEEN SCH_BREAK_FROM  "
            str = str & "  AND SCH_BREAK_TO  "
            str = str & "AND EQ_CODE = '" & EQ_Code.Trim().Replace("'", "''") & "'"
            cm.CommandText = str
            IsToTimeExistBreakSlot = cm.ExecuteScalar()

            ' The scalar results are compared through late binding, and any count of one or more
            ' counts as a hit; with a booking from 09:00 to 10:00, a request from 09:30 to 09:45
            ' has both ends inside and gives 1.
            If IsFrmTimeExistBooking >= 1 AndAlso IsToTimeExistBooking >= 1 Then
                Return 1
            ElseIf (IsFrmTimeExistBooking = 0 AndAlso IsToTimeExistBooking >= 1) Or (IsFrmTimeExistBooking >= 1 AndAlso IsToTimeExistBooking = 0) Then
                Return 2
            ElseIf IsFrmTimeExistBlocking >= 1 AndAlso IsToTimeExistBlocking >= 1 Then
                Return 3
            ElseIf (IsFrmTimeExistBlocking = 0 AndAlso IsToTimeExistBlocking >= 1) Or (IsFrmTimeExistBlocking >= 1 AndAlso IsToTimeExistBlocking = 0) Then
                Return 4
            ElseIf IsFrmTimeExistBreakSlot >= 1 AndAlso IsToTimeExistBreakSlot >= 1 Then
                Return 5
            ElseIf (IsFrmTimeExistBreakSlot = 0 AndAlso IsToTimeExistBreakSlot >= 1) Or (IsFrmTimeExistBreakSlot >= 1 AndAlso IsToTimeExistBreakSlot = 0) Then
                Return 6
            Else
                ' Zero means no booking, block or break covered either probe time.
                Return 0
            End If
        Catch ex As Exception
            app.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the two readers, this method rethrows after logging, so callers see the
            ' original exception.
            Throw
        Finally
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function

#End Region

End Class
