' Reads dialysis bookings, patient booking history and machine schedule settings through OleDb,
' using Oracle SQL syntax (the (+) outer join, DECODE, SYSDATE, INITCAP). Each function opens its
' own connection from AppSettings.GetConnectionString, builds SQL text, binds positional ?
' parameters, reads the result and disposes the command and connection in Finally, so no state is
' shared between calls. GetAppoinmentDTO maps a booking row onto a DialAppoinment object.
' GetMachineAppointmentHistory and GetScheduleForMachine return DataTables whose column names come
' from SQL aliases. Failures are logged through SaveTextToFile with the current request's RawUrl;
' the first two functions then return Nothing, while GetScheduleForMachine rethrows.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Reflection
Partial Public Class DialysisDAL

    ''' <summary>
    ''' getting DialAppointmentDTO
    ''' </summary>
    ''' <param name="ReqSlno">selected ReqSlno</param>
    ''' <returns>The return value as DialAppoinment</returns>
    Public Function GetAppoinmentDTO(ByVal ReqSlno As String) As DialAppoinment
        ' objAppsettings supplies the connection string and also writes the error log in the Catch
        ' block.
        Dim objAppsettings As New AppSettings
        Dim objDBconn As New OleDbConnection
        Dim DbCommand As New OleDbCommand
        Dim objDTO As New DialAppoinment
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim ErrPath As String = ""
        Dim FuturePast As Integer = 0

        Try
            ' If the connection string or Open fails, control goes straight to the Catch, which
            ' logs the error and returns Nothing.
            objDBconn.ConnectionString = objAppsettings.GetConnectionString()
            objDBconn.Open()
            DbCommand.Connection = objDBconn

            ' The reader below reads these columns by position, 0 to 41. Adding, removing or
            ' reordering a column here shifts every index in the mapping loop.
            sSql = sSql & "          SELECT DBN_SLNO,"
            sSql = sSql & "       DIALYSISBOOKING.EQ_CODE,"
            sSql = sSql & "       DIALYSISBOOKING.EQ_TYPE_CODE,"
            sSql = sSql & "       DBC_REFDOCODE,"
            sSql = sSql & "       RD_CODE,"
            sSql = sSql & "       PT_NO,"
            sSql = sSql & "       SA_CODE,"
            sSql = sSql & "       DBC_PTNAME,"
            sSql = sSql & "       DBC_PTADD1,"
            sSql = sSql & "       DBC_PTADD2,"
            sSql = sSql & "       DBC_PTMOBILE,"
            sSql = sSql & "       DBC_PTEMAIL,"
            sSql = sSql & "       DBC_PTSEX,"
            sSql = sSql & "       DBC_PTPREFIX,"
            sSql = sSql & "       DBD_PTDOB,"
            sSql = sSql & "       DBN_PTDAYAGE,"
            sSql = sSql & "       DBN_PTMONTHAGE,"
            sSql = sSql & "       DBN_PTYEARAGE,"
            sSql = sSql & "       DBC_REMARKS,"
            sSql = sSql & "       DBC_CONFIRM,"
            sSql = sSql & "       DBC_CONFIRMREMARKS,"
            sSql = sSql & "       DBC_RDNOTES,"
            sSql = sSql & "       DBD_BOOKDATE,"
            sSql = sSql & "       DBD_BOOKFRMTIME,"
            sSql = sSql & "       DBD_BOOKTOTIME,"
            sSql = sSql & "       DBC_BOOKSTATUS,"
            sSql = sSql & "       DBC_BOOKCANCEL,"
            sSql = sSql & "       DBC_ISDNA,"
            sSql = sSql & "       DBD_COMPLETEDTIME,"
            sSql = sSql & "       DBD_ARRIVEDTIME,"
            sSql = sSql & "       DV_SLNO,"
            sSql = sSql & "       RH_CODE,"
            sSql = sSql & "       DBD_ENTDATE,"
            sSql = sSql & "       DBD_EDITDATE,"
            sSql = sSql & "      DIALYSISBOOKING. US_CODE,"
            sSql = sSql & "       DBC_MARK,"
            sSql = sSql & "       IP_NO,"
            sSql = sSql & "       DBC_EMERGENCYMARK,"
            sSql = sSql & "       DBD_ADVEDDATE,"
            sSql = sSql & "       DBC_PROCCOMPLETEREMARKS,"
            sSql = sSql & "       EQ_NAME,"
            sSql = sSql & "       EQ_TYPE"
            sSql = sSql & "  FROM DIALYSISBOOKING,"
            sSql = sSql & "       equipments,"
            sSql = sSql & "       equipment_types"
            ' The Oracle (+) outer joins keep bookings that have no matching equipment or
            ' equipment type. EQ_NAME and EQ_TYPE then come back null and are mapped to "".
            sSql = sSql & " WHERE DIALYSISBOOKING.EQ_CODE = EQUIPMENTS.EQ_CODE(+)"
            sSql = sSql & "       AND DIALYSISBOOKING.EQ_TYPE_CODE = EQUIPMENT_TYPES.EQ_TYPE_CODE(+)"

            ' With an empty ReqSlno there is no filter, so every booking is read. Because the loop
            ' overwrites the same objDTO for each row, the result holds the last row in date and
            ' start-time order. A Nothing ReqSlno throws here and ends in the Catch.
            If ReqSlno.Length > 0 Then
                ' OleDb binds ? markers by position, not by name, so the order of AddWithValue
                ' calls must match the order of the markers in the SQL.
                sSql = sSql & " and DBN_SLNO=?"
                DbCommand.Parameters.AddWithValue("@DBN_SLNO", ReqSlno.Trim)
            End If

            sSql = sSql & " order by  DBD_BOOKDATE, DBD_BOOKFRMTIME"
            DbCommand.CommandText = sSql

            Using dr As OleDbDataReader = DbCommand.ExecuteReader()
                ' When no row matches, the freshly constructed DialAppoinment is returned with its
                ' default values rather than Nothing.
                Do While dr.Read()
                    objDTO.DBN_SLNO = CLng(dr.GetValue(0))
                    ' IIf evaluates both branches, so GetValue runs even for null columns. Null
                    ' becomes "" and otherwise the Object value is converted to the property's
                    ' type on assignment.
                    objDTO.EQ_CODE = IIf(dr.IsDBNull(1), "", dr.GetValue(1))
                    objDTO.EQ_TYPE_CODE = IIf(dr.IsDBNull(2), "", dr.GetValue(2))
                    objDTO.DBC_REFDOCODE = IIf(dr.IsDBNull(3), "", dr.GetValue(3))
                    objDTO.RD_CODE = IIf(dr.IsDBNull(4), "", dr.GetValue(4))
                    objDTO.PT_NO = IIf(dr.IsDBNull(5), "", dr.GetValue(5))
                    objDTO.SA_CODE = IIf(dr.IsDBNull(6), "", dr.GetValue(6))
                    objDTO.DBC_PTNAME = IIf(dr.IsDBNull(7), "", dr.GetValue(7))
                    objDTO.DBC_PTADD1 = IIf(dr.IsDBNull(8), "", dr.GetValue(8))
                    objDTO.DBC_PTADD2 = IIf(dr.IsDBNull(9), "", dr.GetValue(9))
                    objDTO.DBC_PTMOBILE = IIf(dr.IsDBNull(10), "", dr.GetValue(10))
                    objDTO.DBC_PTEMAIL = IIf(dr.IsDBNull(11), "", dr.GetValue(11))
                    objDTO.DBC_PTSEX = CStr(IIf(dr.IsDBNull(12), "", dr.GetValue(12)))
                    objDTO.DBC_PTPREFIX = IIf(dr.IsDBNull(13), "", dr.GetValue(13))
                    objDTO.DBD_PTDOB = IIf(dr.IsDBNull(14), "", dr.GetValue(14))
                    objDTO.DBN_PTDAYAGE = IIf(dr.IsDBNull(15), "", dr.GetValue(15))
                    objDTO.DBN_PTMONTHAGE = IIf(dr.IsDBNull(16), "", dr.GetValue(16))
                    objDTO.DBN_PTYEARAGE = IIf(dr.IsDBNull(17), "", dr.GetValue(17))
                    objDTO.DBC_REMARKS = IIf(dr.IsDBNull(18), "", dr.GetValue(18))
                    objDTO.DBC_CONFIRM = CStr(IIf(dr.IsDBNull(19), "", dr.GetValue(19)))
                    objDTO.DBC_CONFIRMREMARKS = IIf(dr.IsDBNull(20), "", dr.GetValue(20))
                    objDTO.DBC_RDNOTES = IIf(dr.IsDBNull(21), "", dr.GetValue(21))
                    ' Unlike their neighbours, the booking date, start time and end time have no
                    ' DBNull fallback, so the raw value is assigned as read.
                    objDTO.DBD_BOOKDATE = dr.GetValue(22)
                    objDTO.DBD_BOOKFRMTIME = dr.GetValue(23)
                    objDTO.DBD_BOOKTOTIME = dr.GetValue(24)
                    objDTO.DBC_BOOKSTATUS = CStr(IIf(dr.IsDBNull(25), "", dr.GetValue(25)))
                    objDTO.DBC_BOOKCANCEL = CStr(IIf(dr.IsDBNull(26), "", dr.GetValue(26)))
                    objDTO.DBC_ISDNA = CStr(IIf(dr.IsDBNull(27), "", dr.GetValue(27)))
                    ' Date-like columns such as completed, arrived, entry and edit times fall back
                    ' to Nothing instead of "".
                    objDTO.DBD_COMPLETEDTIME = IIf(dr.IsDBNull(28), Nothing, dr.GetValue(28))
                    objDTO.DBD_ARRIVEDTIME = IIf(dr.IsDBNull(29), Nothing, dr.GetValue(29))
                    objDTO.DV_SLNO = IIf(dr.IsDBNull(30), "", dr.GetValue(30))
                    objDTO.RH_CODE = IIf(dr.IsDBNull(31), "", dr.GetValue(31))
                    objDTO.DBD_ENTDATE = IIf(dr.IsDBNull(32), Nothing, dr.GetValue(32))
                    objDTO.DBD_EDITDATE = IIf(dr.IsDBNull(33), Nothing, dr.GetValue(33))
                    objDTO.US_CODE = IIf(dr.IsDBNull(34), "", dr.GetValue(34))
                    objDTO.DBC_MARK = CStr(IIf(dr.IsDBNull(35), "", dr.GetValue(35)))
                    objDTO.IP_NO = IIf(dr.IsDBNull(36), "", dr.GetValue(36))
                    objDTO.DBC_EMERGENCYMARK = CStr(IIf(dr.IsDBNull(37), "", dr.GetValue(37)))
                    objDTO.DBD_ADVEDDATE = IIf(dr.IsDBNull(38), "", dr.GetValue(38))
                    objDTO.DBC_PROCCOMPLETEREMARKS = IIf(dr.IsDBNull(39), "", dr.GetValue(39))
                    objDTO.EQ_NAME = IIf(dr.IsDBNull(40), "", dr.GetValue(40))
                    objDTO.EQ_TYPE = IIf(dr.IsDBNull(41), "", dr.GetValue(41))
                Loop
            End Using

            ' Close runs only on the success path; the Finally block disposes the command and
            ' connection in every case.
            objDBconn.Close()

            Return objDTO

        Catch ex As Exception
            ' The log message reads HttpContext.Current.Request, so logging needs an active web
            ' request; without one, this line itself throws out of the Catch.
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing on any failure lets callers tell an error apart from an empty DTO.
            Return Nothing
        Finally
            DbCommand.Dispose()
            objDBconn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Description:get the Machine Appointment History
    ''' </summary>
    ''' <param name="PTNO">PTNO</param>
    ''' <param name="ToDate">ToDate</param>
    ''' <param name="nBackDays">nBackDays</param>
    ''' <param name="FutureApp">FutureApp</param>
    Public Function GetMachineAppointmentHistory(ByVal PTNO As String, ByVal ToDate As Date, ByVal nBackDays As Integer, ByVal FutureApp As Boolean) As DataTable
        Dim objAppsettings As New AppSettings
        Dim objDBconn As New OleDbConnection
        Dim DbCommand As New OleDbCommand
        Dim strSQL As String = ""
        Dim objList As New List(Of UserGroupDto)
        Dim objTable As New DataTable
        Dim FromDate As Date
        Try
            objDBconn.ConnectionString = objAppsettings.GetConnectionString()
            objDBconn.Open()
            ' FromDate is ToDate moved back nBackDays days; for example, nBackDays 7 gives the
            ' date one week before ToDate. ToDate serves only as this anchor, so the query has no
            ' upper bound. In future mode FromDate keeps its default and is never used.
            If FutureApp = False Then
                FromDate = ToDate.AddDays(-1 * nBackDays)
            End If
            DbCommand.Connection = objDBconn
            ' ROW_NUMBER numbers the rows 1 to n from the newest PTD_DATETIME down.
            strSQL = strSQL & "             SELECT ROW_NUMBER () OVER (ORDER BY PTD_DATETIME DESC) SLNO,"
            strSQL = strSQL & "        PTD_DATETIME,"
            strSQL = strSQL & "        INITCAP (EQ_NAME) DOC_NAME,"
            strSQL = strSQL & "        STATUS,"
            strSQL = strSQL & "        PTC_REMARKS,"
            strSQL = strSQL & "        VAL,"
            strSQL = strSQL & "        APPSTATUS,"
            strSQL = strSQL & "        PT_NO,"
            strSQL = strSQL & "        PATIENTNAME"
            strSQL = strSQL & "   FROM (SELECT DIALYSISBOOKING.DBD_BOOKDATE,"
            ' PTD_DATETIME joins the day of DBD_BOOKDATE with the hour and minute of
            ' DBD_BOOKFRMTIME, with seconds set to 00. It is built by a string round trip through
            ' matching dd/MM/yyyy hh24 masks.
            strSQL = strSQL & "                TO_DATE ("
            strSQL = strSQL & "                      TO_CHAR (DIALYSISBOOKING.DBD_BOOKDATE, 'dd/MM/yyyy')"
            strSQL = strSQL & "                   || ' '"
            strSQL = strSQL & "                   || TO_CHAR (DIALYSISBOOKING.DBD_BOOKFRMTIME, 'hh24:mi')"
            strSQL = strSQL & "                                       || ':00',"
            strSQL = strSQL & "               'dd/MM/yyyy hh24:mi:ss')"
            strSQL = strSQL & "                   PTD_DATETIME,"
            strSQL = strSQL & "                EQUIPMENTS.EQ_NAME,"
            ' Status precedence: a DBC_MARK of 'Y' gives Visited, otherwise a DBC_BOOKCANCEL of
            ' 'Y' gives Cancelled, otherwise the day difference is checked. SIGN yields -1, 0 or
            ' 1. For a booking dated yesterday, the difference is -1, so Status is Not Visited;
            ' today or any later day falls to Pending.
            strSQL = strSQL & "                DECODE ("
            strSQL = strSQL & "                   DIALYSISBOOKING.DBC_MARK,"
            strSQL = strSQL & "                   'Y', 'Visited',"
            strSQL = strSQL & "                   DECODE ("
            strSQL = strSQL & "                      DIALYSISBOOKING.DBC_BOOKCANCEL,"
            strSQL = strSQL & "                      'Y', 'Cancelled',"
            strSQL = strSQL & "                      DECODE ("
            strSQL = strSQL & "                         SIGN ("
            strSQL = strSQL & "                            TRUNC (DIALYSISBOOKING.DBD_BOOKDATE)"
            strSQL = strSQL & "                            - TRUNC (SYSDATE)),"
            strSQL = strSQL & "                         -1, 'Not Visited',"
            strSQL = strSQL & "               'Pending')))"
            strSQL = strSQL & "                   Status,"
            strSQL = strSQL & "                DIALYSISBOOKING.DBC_REMARKS PTC_REMARKS,"
            ' VAL is 1 when DBC_MARK is 'Y' or DBC_BOOKSTATUS is 'C' (completed), and 0 otherwise.
            strSQL = strSQL & "                DECODE (DIALYSISBOOKING.DBC_MARK,"
            strSQL = strSQL & "                        'Y', 1,"
            strSQL = strSQL & "                        DECODE (DIALYSISBOOKING.DBC_BOOKSTATUS, 'C', 1, 0))"
            strSQL = strSQL & "                   val,"
            ' APPSTATUS compares the full end time with SYSDATE, not whole days. A booking for
            ' today is therefore Reserved until its end time passes, while Status stays Pending
            ' all day.
            strSQL = strSQL & "                CASE"
            strSQL = strSQL & "                   WHEN DIALYSISBOOKING.DBD_BOOKTOTIME > SYSDATE THEN 'Reserved'"
            strSQL = strSQL & "                   ELSE 'Previous Appointments'"
            strSQL = strSQL & "                   End"
            strSQL = strSQL & "                   AS APPSTATUS,"
            strSQL = strSQL & "                DIALYSISBOOKING.PT_NO,"
            strSQL = strSQL & "                INITCAP (PATIENT.PTC_PTNAME) PATIENTNAME"
            ' These are inner joins, so bookings without a matching equipment or patient row are
            ' left out, unlike in GetAppoinmentDTO.
            strSQL = strSQL & "                   FROM DIALYSISBOOKING, EQUIPMENTS, PATIENT"
            strSQL = strSQL & "                   WHERE EQUIPMENTS.EQ_CODE = DIALYSISBOOKING.EQ_CODE "
            strSQL = strSQL & "                AND DIALYSISBOOKING.PT_NO = PATIENT.PT_NO"
            ' Future mode starts at the beginning of today. Past mode starts at FromDate, written
            ' with InvariantCulture in the same dd/MM/yyyy mask that TO_DATE parses, so the
            ' literal does not depend on the server's culture.
            If FutureApp = True Then
                strSQL = strSQL & " AND DIALYSISBOOKING.DBD_BOOKDATE  >= trunc(SYSDATE)  "
            Else
                strSQL = strSQL & " AND DIALYSISBOOKING.DBD_BOOKDATE  >= To_Date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If

            ' This is the only ? marker and the only parameter. A Nothing PTNO throws on Trim and
            ' ends in the Catch.
            strSQL = strSQL & " AND DIALYSISBOOKING.PT_NO = ?"
            DbCommand.Parameters.AddWithValue("@PT_NO", PTNO.Trim)
            ' The closing parenthesis ends the subquery opened after FROM. The outer ordering
            ' matches ROW_NUMBER, so SLNO ascends down the table.
            strSQL = strSQL & ") order by  PTD_DATETIME desc "
            DbCommand.CommandText = strSQL

            Using dr As OleDbDataReader = DbCommand.ExecuteReader()
                ' DataTable.Load names the columns from the SQL aliases (SLNO, PTD_DATETIME,
                ' DOC_NAME, STATUS, PTC_REMARKS, VAL, APPSTATUS, PT_NO, PATIENTNAME), and callers
                ' read them by these names.
                objTable.Load(dr)
            End Using

            objDBconn.Close()
            Return objTable
        Catch ex As Exception
            ' The SQL text, including the embedded date literal, is logged before the exception;
            ' the bound PT_NO value does not appear in it.
            objAppsettings.SaveTextToFile(strSQL, Nothing, "", "")
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            DbCommand.Dispose()
            objDBconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Description: Gets the schedule settings of the given machines
    ''' </summary>
    Public Function GetScheduleForMachine(ByVal EquipmentId As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim objAppsettings As New AppSettings
        Dim objDBconn As New OleDbConnection
        Dim DbCommand As New OleDbCommand
        Dim strDate As String = ""
        Dim strSQL As String = ""
        Dim objTable As New DataTable
        Try

            objDBconn.ConnectionString = objAppsettings.GetConnectionString()
            objDBconn.Open()
            DbCommand.Connection = objDBconn
            ' An empty EquipmentId skips the query, and Exit Try falls through to the final Return
            ' with a DataTable that has no columns. A Nothing EquipmentId throws here and is
            ' rethrown from the Catch.
            If EquipmentId.Length > 0 Then
                Dim placeholders As New List(Of String)
                ' Each comma-separated code gets one ? and one parameter, added in the same order.
                ' For example, "M1,M2,M3" gives "in (?,?,?)" bound to @EQ_CODE1 to @EQ_CODE3.
                ' Codes are not trimmed, so "M1, M2" binds " M2" with a leading space, and a
                ' trailing comma binds an empty code.
                For Each equipmentCode As String In EquipmentId.Split(","c)
                    placeholders.Add("?")
                    DbCommand.Parameters.AddWithValue("@EQ_CODE" & placeholders.Count, equipmentCode)
                Next
                ' The aliases, including the spelling SlotDuation, become the DataTable column
                ' names that callers look up.
                strSQL = " SELECT EQ_CODE MachineCode, "
                strSQL = strSQL & "       EQ_NAME MachineName, "
                strSQL = strSQL & "       SCH_TIME_FROM FromTime, "
                strSQL = strSQL & "       SCH_TIME_TO ToTime, "
                strSQL = strSQL & "       SCH_BREAK_FROM BreakStartTime, "
                strSQL = strSQL & "       SCH_BREAK_TO BreakEndTime, "
                strSQL = strSQL & "       SCH_DURATION SlotDuation "
                strSQL = strSQL & "  FROM EQUIPMENTS "
                strSQL = strSQL & " WHERE EQ_CODE in (" & String.Join(",", placeholders) & ")"
                strSQL = strSQL & " ORDER BY EQ_NAME  "

                DbCommand.CommandText = strSQL
                Using dr As OleDbDataReader = DbCommand.ExecuteReader()
                    objTable.Load(dr)
                End Using
                ' Both branches return the same table, which is empty when no code matched. A
                ' Return inside Try still runs the Finally disposal.
                If objTable.Rows.Count > 0 Then
                    Return objTable
                Else
                    Return objTable
                End If
            Else
                objDBconn.Close()
                Exit Try
            End If
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the other two functions, this one rethrows a new exception carrying the same
            ' message, with the original as its inner exception.
            Throw New Exception(ex.Message, ex)
        Finally
            DbCommand.Dispose()
            objDBconn.Dispose()
        End Try
        ' This line is reached only through the Exit Try taken for an empty EquipmentId.
        Return objTable
    End Function

End Class
