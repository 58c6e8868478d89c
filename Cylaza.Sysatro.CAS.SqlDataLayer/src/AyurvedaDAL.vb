' Reads and writes appointment data for bookable equipment in an Oracle database through OleDb. It
' loads equipment schedules, bookings, equipment blocks, bill lines, doctors, technicians and
' procedures into DataTables, fills an AyurvedaDto for one booking, and saves, cancels and marks
' bookings as arrived. Every database method opens its own connection from
' AppSettings.GetConnectionString, builds its SQL by string concatenation with text values passed
' through SqlText, and disposes the command and connection in Finally, so no state carries from
' one call to the next. Write methods run their statements in one OleDbTransaction and commit only
' after the last statement succeeds. On error most methods log through AppSettings.SaveTextToFile
' and return Nothing or False; GetScheduleForMachine, CheckRadiologyTimeDuplication and
' GetDatatableAyur log and rethrow instead.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web

''' <summary>
''' The class declares no fields, so an instance holds nothing between calls and a new instance
''' behaves the same as a reused one; all state lives in locals of each method.
''' </summary>
Public Class AyurvedaDAL


    ''' <summary>
    ''' Returns the working-hours and break settings of one or more machines from EQUIPMENTS, sorted
    ''' by machine name, with the columns renamed to MachineCode, MachineName, FromTime, ToTime,
    ''' BreakStartTime, BreakEndTime and SlotDuation. Only EquipmentId shapes the query. An empty
    ''' EquipmentId runs no query and the method returns an empty table with no columns.
    ''' </summary>
    Function GetScheduleForMachine(ByVal EquipmentId As String, _
                                        ByVal FromDate As Date, _
                                        ByVal ToDate As Date _
                            ) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand


        Dim _DataTableOrder As New DataTable
        Dim _sqlstmt As String = ""
        Dim _Filter As String = ""

        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            _DBCommand.Connection = _DBConnection
            ' Length is read directly, so EquipmentId must not be Nothing; a Nothing value ends in
            ' the Catch block, which rethrows.
            If EquipmentId.Length > 0 Then


                ' Turns a comma-separated list into a quoted SQL IN list: "EQ1,EQ2" becomes
                ' 'EQ1','EQ2'. Quotes are doubled by SqlText before the commas are replaced, so
                ' only the commas added here act as separators; spaces around the codes are kept
                ' and become part of each code.
                EquipmentId = "'" & SqlText(EquipmentId).Replace(",", "','") & "'"

                _sqlstmt = " SELECT EQ_CODE MachineCode, "

                _sqlstmt = _sqlstmt & "       EQ_NAME MachineName, "
                _sqlstmt = _sqlstmt & "       SCH_TIME_FROM FromTime, "
                _sqlstmt = _sqlstmt & "       SCH_TIME_TO ToTime, "
                _sqlstmt = _sqlstmt & "       SCH_BREAK_FROM BreakStartTime, "
                _sqlstmt = _sqlstmt & "       SCH_BREAK_TO BreakEndTime, "
                _sqlstmt = _sqlstmt & "       SCH_DURATION SlotDuation "
                _sqlstmt = _sqlstmt & "  FROM EQUIPMENTS "
                _sqlstmt = _sqlstmt & " WHERE EQ_CODE in (" & EquipmentId & ")"
                _sqlstmt = _sqlstmt & " ORDER BY EQ_NAME  "


                _DBCommand.CommandText = _sqlstmt
                ' DataTable.Load reads every row from the reader and builds the columns from the
                ' reader's schema; the Using block closes the reader before the connection is
                ' disposed in Finally.
                Using _oleReader As OleDb.OleDbDataReader = _DBCommand.ExecuteReader()
                    _DataTableOrder.Load(_oleReader)
                End Using
                If _DataTableOrder.Rows.Count > 0 Then
                    Return _DataTableOrder
                Else
                    Return _DataTableOrder
                End If
            Else
                ' With no codes given the connection is closed here and control falls through to
                ' the final Return, which hands back the still empty table.
                _DBConnection.Close()
            End If


        Catch ex As Exception
            ' The log line names the class and method through reflection and adds
            ' HttpContext.Current.Request.RawUrl, so the call presumes a current web request; the
            ' same message shape is repeated in every Catch block of the class.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike most readers in this class, a failure here is rethrown, wrapped with the
            ' original message, so callers see an exception rather than Nothing.
            Throw New Exception(ex.Message, ex)
        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
        Return _DataTableOrder
    End Function

    ''' <summary>
    ''' Returns every booking row of AYURBOOKING for a list of machines whose BOOK_DATE lies within
    ''' the given day range, ordered by date and start time. Cancelled bookings are not filtered out
    ''' here; BOOK_CANCEL is returned for the caller to inspect.
    ''' </summary>
    Function GetAppointmentForMachine(ByVal MachineCode As String, _
                                        ByVal FromDate As Date, _
                                        ByVal toDate As Date _
                            ) As DataTable
        Dim _Filter As String = ""
        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand


        Dim _DataTableBill As New DataTable
        Dim _sqlstmt As String = ""
        Dim _Sorting As String = ""
        Dim _Counter As Integer = 0

        Try
            ' Same comma-to-IN-list conversion as in GetScheduleForMachine, so "M1,M2" yields
            ' EQ_CODE in ('M1','M2').
            MachineCode = "'" & SqlText(MachineCode).Replace(",", "','") & "'"
            ' The range runs from 00:00:00 of FromDate to 23:59:59 of toDate, so passing the same
            ' day for both bounds covers that whole day. InvariantCulture keeps the '/' separator
            ' and the digits fixed whatever the thread culture, which the 'dd/MM/yyyy hh24:mi:ss'
            ' mask on the Oracle side depends on.
            _Filter = " EQ_CODE in (" & MachineCode & ") and BOOK_DATE between to_date('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            _Filter = _Filter & " and to_date('" & toDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            _DBCommand.Connection = _DBConnection

            _sqlstmt = " SELECT  "
            _sqlstmt = _sqlstmt & "   BK_SLNO, EQ_CODE, EQ_TYPE_CODE,  "
            _sqlstmt = _sqlstmt & "   REF_DOCODE, RD_CODE, PTC_NAME,PTC_PREFIX,  "
            _sqlstmt = _sqlstmt & "   PT_NO, PTC_ADD1, PTC_ADD2,  "
            _sqlstmt = _sqlstmt & "   PTC_MOBILE, PTC_EMAIL, PTC_SEX,  "
            _sqlstmt = _sqlstmt & "   SA_CODE,  PTC_DOB, PTN_DAYAGE,  "
            _sqlstmt = _sqlstmt & "   PTN_MONTHAGE, PTN_YEARAGE, PTC_CONFIRM,  "
            _sqlstmt = _sqlstmt & "   REMARKS, RD_NOTES, BOOK_DATE,  "
            _sqlstmt = _sqlstmt & "   BOOK_FRMTIME, BOOK_TOTIME, BOOK_STATUS,  "
            ' TO_NUMBER(TO_CHAR(time,'HH24MI')) turns a clock time into an integer hour-minute
            ' value: 14:30 gives 1430 and 09:05 gives 905, so start and end times can be compared
            ' as plain numbers. GetAppSlotBlockingForMachine uses the same two alias names for its
            ' block times.
            _sqlstmt = _sqlstmt & "   TO_NUMBER(TO_CHAR(BOOK_FRMTIME,'HH24MI')) ApBk_AppNFrom, TO_NUMBER(TO_CHAR(BOOK_TOTIME,'HH24MI')) ApBk_AppNTo,"
            _sqlstmt = _sqlstmt & "   BOOK_CANCEL, IS_DNA, COMPLETED_TIME,  "
            _sqlstmt = _sqlstmt & "   ARRIVED_TIME, BMC_SLNO, RH_CODE,  "
            _sqlstmt = _sqlstmt & "   PG_CODE, ENT_DATE, EDIT_DATE,  "
            _sqlstmt = _sqlstmt & "   US_CODE, PTC_MARK, EMERGENCY_MARK,  "
            ' The scalar subquery looks up the procedure description for each booking; it yields
            ' NULL when no PRODESCRIPTION row matches, and Oracle raises an error if more than one
            ' row shares the PD_CODE.
            _sqlstmt = _sqlstmt & "   ADV_EDDATE, DOD_EDDATE, PD_CODE,(SELECT PDC_DESC FROM PRODESCRIPTION WHERE AYURBOOKING.PD_CODE=PRODESCRIPTION.PD_CODE) AS PROCNAME,  "
            _sqlstmt = _sqlstmt & "   DO_CODE, BC_CODE, OU_CODE,  "
            _sqlstmt = _sqlstmt & "   PROC_COMPLETE_REMARKS,PTC_CONFIRM AS CONFIRMAPP,IP_NO "
            _sqlstmt = _sqlstmt & " FROM AYURBOOKING "


            ' _Filter is always set above, so the WHERE clause is always appended in this method.
            If _Filter.Length > 0 Then
                _sqlstmt = _sqlstmt & " where " & _Filter
            End If

            _sqlstmt = _sqlstmt & " order by BOOK_DATE ,BOOK_FRMTIME "

            _DBCommand.CommandText = _sqlstmt


            Using _oleReader As OleDb.OleDbDataReader = _DBCommand.ExecuteReader()
                _DataTableBill.Load(_oleReader)
            End Using

            ' The connection is closed before returning; the Finally block still disposes both the
            ' command and the connection on every path.
            _DBConnection.Close()
            Return _DataTableBill

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure the caller gets Nothing instead of an empty table, so callers must tell
            ' the two apart.
            Return Nothing

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Builds a display-ready view of non-cancelled bookings, with joined names for doctor,
    ''' referring doctor, hospital, procedure, equipment and user, and column aliases containing
    ''' spaces such as "Patient Name" and "Consult Doctor". Callers reading the returned table must
    ''' use these exact quoted alias names.
    ''' </summary>
    Function GetAppointmentDetailsByBookNo(ByVal BookNo As String, Optional ByVal _sFilter As String = "") As DataTable
        Dim _Filter As String = ""
        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand


        Dim _DataTableBill As New DataTable
        Dim _sqlstmt As String = ""
        Dim _Sorting As String = ""
        Dim _Counter As Integer = 0

        Try


            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            _DBCommand.Connection = _DBConnection

            _sqlstmt = "SELECT  ayurbooking.bk_slno, BOOK_DATE, "
            _sqlstmt = _sqlstmt & "       EMERGENCY_MARK, "
            _sqlstmt = _sqlstmt & "       PT_NO ""Patient Id"", "
            ' The salutation alias is placed directly in front of the patient name and INITCAP
            ' then capitalises the first letter of each word of the combined text.
            _sqlstmt = _sqlstmt & "       INITCAP (SALUTATION.SAC_ALIAS ||'' || PTC_NAME) ""Patient Name"", "
            ' Sex codes M, F, T and O are mapped to words; any other code gives NULL in the Gender
            ' column.
            _sqlstmt = _sqlstmt & "       DECODE (PTC_SEX,  'M', 'Male',  'F', 'Female','T','Transgender','O','Other') ""Gender"", "
            ' The Age text prefers years, then months, then days: yearage 42 gives "42 Yrs";
            ' yearage 0 with monthage 3 gives "3 Months"; yearage and monthage both 0 or NULL with
            ' dayage 10 gives "10 Days". NULL ages count as 0 through NVL.
            _sqlstmt = _sqlstmt & "       DECODE ( "
            _sqlstmt = _sqlstmt & "          NVL (ptn_yearage, 0), "
            _sqlstmt = _sqlstmt & "          0, DECODE (NVL (ptn_monthage, 0), "
            _sqlstmt = _sqlstmt & "                     0, NVL (ptn_dayage, 0) || ' Days', "
            _sqlstmt = _sqlstmt & "                     ptn_monthage || ' Months'), "
            _sqlstmt = _sqlstmt & "          ptn_yearage || ' Yrs') "
            _sqlstmt = _sqlstmt & "          ""Age"", "
            ' The two address lines are joined, each followed by a space, into one capitalised
            ' Address column.
            _sqlstmt = _sqlstmt & "       INITCAP ( "
            _sqlstmt = _sqlstmt & "          DECODE (NVL (PTC_add1, ''), '', '', PTC_add1 || ' ') "
            _sqlstmt = _sqlstmt & "          || DECODE (NVL (PTC_Add2, ''), '', '', PTC_add2 || ' ')) "
            _sqlstmt = _sqlstmt & "          ""Address"", "
            _sqlstmt = _sqlstmt & "       INITCAP (DOCTOR.DOC_NAME) ""Consult Doctor"", "
            _sqlstmt = _sqlstmt & "       INITCAP (REFHOSP.RHC_DESC) ""Reference Hospital"", "
            _sqlstmt = _sqlstmt & "       INITCAP (REFDOCTOR.DOC_NAME) ""Reference Doctor"", "
            _sqlstmt = _sqlstmt & "       INITCAP (PRODESCRIPTION.PDC_DESC) ""Procedure"", "
            _sqlstmt = _sqlstmt & "       INITCAP (EQUIPMENTS.EQ_NAME) ""Equipment"", "
            _sqlstmt = _sqlstmt & "       INITCAP (EQUIPMENT_TYPES.EQ_TYPE) ""Equipment Type"", "
            _sqlstmt = _sqlstmt & "       PTC_MOBILE ""Mobile"", "
            _sqlstmt = _sqlstmt & "       RD_NOTES ""Radiology Note"", "
            ' BOOK_STATUS 'A' reads Arrived and 'C' reads Completed; the remaining branch falls
            ' back to PTC_MARK, where 'Y' also reads Arrived.
            _sqlstmt = _sqlstmt & "       DECODE (BOOK_STATUS, "
            _sqlstmt = _sqlstmt & "               'A', 'Arrived', "
            _sqlstmt = _sqlstmt & "               'C', 'Completed', "
            _sqlstmt = _sqlstmt & "               '', DECODE (PTC_MARK,  'Y', 'Arrived',  '', 'Non Show')) "
            _sqlstmt = _sqlstmt & "          ""Status"", "
            ' Start and end times are returned as 12-hour text with AM or PM rather than as dates,
            ' so they cannot be compared or sorted as times by the caller.
            _sqlstmt = _sqlstmt & "       TO_CHAR (BOOK_FRMTIME, 'HH:MI:SS AM') ""From"", "
            _sqlstmt = _sqlstmt & "       TO_CHAR (BOOK_TOTIME, 'HH:MI:SS AM') ""To"", "
            _sqlstmt = _sqlstmt & "       REMARKS, "
            _sqlstmt = _sqlstmt & "       COMPLETED_TIME ""Completed Time"", "
            _sqlstmt = _sqlstmt & "       USERS.USC_NAME ""User"",PRODESCRIPTION.PDN_RATE,AYURBOOKING.PD_CODE,AYURBOOKING.IP_NO "
            _sqlstmt = _sqlstmt & "  FROM AYURBOOKING, "
            _sqlstmt = _sqlstmt & "       EQUIPMENTS, "
            _sqlstmt = _sqlstmt & "       EQUIPMENT_TYPES, "
            _sqlstmt = _sqlstmt & "       REFDOCTOR, "
            _sqlstmt = _sqlstmt & "       REFHOSP, "
            _sqlstmt = _sqlstmt & "       DOCTOR, "
            _sqlstmt = _sqlstmt & "       PRODESCRIPTION, "
            _sqlstmt = _sqlstmt & "       SALUTATION, "
            _sqlstmt = _sqlstmt & "       USERS "
            ' The (+) marker is Oracle's outer-join syntax: a booking is kept even when it has no
            ' matching user, salutation, procedure, equipment type, referring doctor, hospital or
            ' doctor, and those columns come back NULL.
            _sqlstmt = _sqlstmt & " WHERE     USERS.US_CODE(+) = AYURBOOKING.US_CODE "
            _sqlstmt = _sqlstmt & "       AND SALUTATION.SA_CODE(+) = AYURBOOKING.SA_CODE "
            _sqlstmt = _sqlstmt & "       AND PRODESCRIPTION.PD_CODE(+) = AYURBOOKING.PD_CODE "
            ' This is the only inner join in the list, so a booking whose EQ_CODE has no
            ' EQUIPMENTS row is left out of the result.
            _sqlstmt = _sqlstmt & "       AND EQUIPMENTS.EQ_CODE = AYURBOOKING.EQ_CODE "
            _sqlstmt = _sqlstmt & "       AND EQUIPMENT_TYPES.EQ_TYPE_CODE(+) = AYURBOOKING.EQ_TYPE_CODE "
            _sqlstmt = _sqlstmt & "       AND REFDOCTOR.DO_CODE(+) = AYURBOOKING.REF_DOCODE "
            _sqlstmt = _sqlstmt & "       AND REFHOSP.RH_CODE(+) = AYURBOOKING.RH_CODE "
            _sqlstmt = _sqlstmt & "       AND DOCTOR.DO_CODE(+) = AYURBOOKING.DO_CODE "
            ' NVL treats a NULL BOOK_CANCEL as 'N', so only rows explicitly marked 'Y' are
            ' excluded.
            _sqlstmt = _sqlstmt & "       AND NVL (AYURBOOKING.BOOK_CANCEL, 'N') <> 'Y' "

            ' An empty BookNo does not restrict the booking number, so the query returns every
            ' non-cancelled booking that the optional filter allows.
            If (BookNo) <> "" Then
                _sqlstmt = _sqlstmt & " AND AYURBOOKING.BK_SLNO='" & SqlText(BookNo) & "' "
            End If
            ' _sFilter is appended as raw SQL with no separator, so it must start with a space and
            ' a conjunction, for example " AND BOOK_DATE = ...".
            If _sFilter <> "" Then
                _sqlstmt = _sqlstmt & _sFilter
            End If


            _DBCommand.CommandText = _sqlstmt

            Using _oleReader As OleDb.OleDbDataReader = _DBCommand.ExecuteReader()
                _DataTableBill.Load(_oleReader)
            End Using

            _DBConnection.Close()
            Return _DataTableBill

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the active checklist entries (RCC_STATUS 'Y') of RADIOCHECKLISTMAST for one
    ''' procedure code.
    ''' </summary>
    Public Function GetRadiologyCheckList(Optional ByVal Pd_Code As String = "") As DataTable
        Dim _Filter As String = ""
        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand


        Dim _DataTableBill As New DataTable
        Dim _sqlstmt As String = ""
        Dim _Sorting As String = ""
        Dim _Counter As Integer = 0

        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            _DBCommand.Connection = _DBConnection
            _sqlstmt = " SELECT RCC_CHECKLIST, "
            _sqlstmt = _sqlstmt & "       RCC_STATUS, "
            _sqlstmt = _sqlstmt & "       RCC_US_CODE, "
            _sqlstmt = _sqlstmt & "       RC_SLNO "
            ' The procedure code passes through SqlText, so an apostrophe in it is doubled rather
            ' than closing the literal.
            _sqlstmt = _sqlstmt & "  FROM RADIOCHECKLISTMAST WHERE RCC_STATUS='Y'" & "AND PD_CODE='" & SqlText(Pd_Code) & "' "

            _DBCommand.CommandText = _sqlstmt

            Using _oleReader As OleDb.OleDbDataReader = _DBCommand.ExecuteReader()
                _DataTableBill.Load(_oleReader)
            End Using
            _DBConnection.Close()
            Return _DataTableBill

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns equipment block rows for a list of machines within a day range, ordered by block
    ''' date and start time. The filter does not exclude cancelled blocks; BLOCK_CANCEL is returned
    ''' so the caller can decide.
    ''' </summary>
    Function GetAppSlotBlockingForMachine(ByVal sMachines As String, _
                                        ByVal FromDate As Date, _
                                        ByVal ToDate As Date _
                            ) As DataTable
        Dim _Filter As String = ""
        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand


        Dim _DataTableBill As New DataTable
        Dim _sqlstmt As String = ""
        Dim _Sorting As String = ""
        Dim _Counter As Integer = 0

        Try
            ' Same comma-to-IN-list conversion as the booking reader, applied here to
            ' EQUIPMENTBLOCK.EQ_CODE.
            sMachines = "'" & SqlText(sMachines).Replace(",", "','") & "'"
            ' The range covers 00:00:00 of FromDate through 23:59:59 of ToDate, formatted with
            ' InvariantCulture to match the Oracle mask.
            _Filter = " EQ_CODE in (" & sMachines & ") and EQ_BLOCKDATE between to_date('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            _Filter = _Filter & " and to_date('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            _DBCommand.Connection = _DBConnection

            _sqlstmt = " SELECT  "
            _sqlstmt = _sqlstmt & "EQ_BLOCK_NO, EQ_TYPE_CODE, EQ_CODE,  "
            _sqlstmt = _sqlstmt & "   EQ_BLOCKDATE, EQ_BLOCKFROMTIME, EQ_BLOCKTOTIME,  "
            ' The block times are exposed under the same ApBk_AppNFrom and ApBk_AppNTo names as
            ' bookings in GetAppointmentForMachine, as integer hour-minute values such as 1430 for
            ' 14:30.
            _sqlstmt = _sqlstmt & "   TO_NUMBER(TO_CHAR(EQ_BLOCKFROMTIME,'HH24MI')) ApBk_AppNFrom, TO_NUMBER(TO_CHAR(EQ_BLOCKTOTIME,'HH24MI')) ApBk_AppNTo,"
            _sqlstmt = _sqlstmt & "   REMARKS, BLOCK_CANCEL, ENT_DATE,  "
            _sqlstmt = _sqlstmt & "   EDIT_DATE, US_CODE "
            _sqlstmt = _sqlstmt & "FROM EQUIPMENTBLOCK "


            If _Filter.Length > 0 Then
                _sqlstmt = _sqlstmt & " where " & _Filter
            End If

            _sqlstmt = _sqlstmt & " order by EQ_BLOCKDATE, EQ_BLOCKFROMTIME "

            _DBCommand.CommandText = _sqlstmt


            Using _oleReader As OleDb.OleDbDataReader = _DBCommand.ExecuteReader()
                _DataTableBill.Load(_oleReader)
            End Using

            _DBConnection.Close()
            Return _DataTableBill

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function



    ''' <summary>
    ''' Returns one patient's bookings, newest first, with a running SLNO, the machine name under
    ''' the DOC_NAME alias, a readable status and a reserved-or-past flag. With FutureApp True the
    ''' list starts at today; otherwise it starts nBackDays before ToDate. There is no upper bound
    ''' in either case, so future bookings are included.
    ''' </summary>
    Function GetMachineAppointmentHistory(ByVal PTNO As String, ByVal ToDate As DateTime, ByVal nBackDays As Integer, Optional ByVal FutureApp As Boolean = False) As DataTable


        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand


        Dim _ListOfOrderDTO As New List(Of UserGroupDto)
        Dim _DataTableXrayAppHist As New DataTable


        Dim _sqlstmt As String = ""

        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            Dim BackDaysFrom As Date
            ' For nBackDays 30 the lower bound is ToDate minus 30 days; only the date part is sent
            ' to the query, so the time of day in ToDate has no effect. With FutureApp True
            ' BackDaysFrom is left at its default and is not read.
            If Not FutureApp Then
                BackDaysFrom = ToDate.AddDays(-1 * (nBackDays))
            End If

            _DBCommand.Connection = _DBConnection
            ' The outer query numbers the rows with ROW_NUMBER ordered by PTD_DATETIME descending,
            ' so SLNO 1 is the latest booking.
            _sqlstmt = "   SELECT ROW_NUMBER() OVER (ORDER BY PTD_DATETIME DESC) SLNO, PTD_DATETIME , INITCAP(EQ_NAME) DOC_NAME , STATUS ,PTC_REMARKS, VAL, APPSTATUS,  "
            _sqlstmt = _sqlstmt & "  PT_NO, PATIENTNAME  "
            _sqlstmt = _sqlstmt & " FROM (  "
            _sqlstmt = _sqlstmt & " SELECT  "
            _sqlstmt = _sqlstmt & " AYURBOOKING.BOOK_DATE,  "
            ' PTD_DATETIME joins the date of BOOK_DATE with the hour and minute of BOOK_FRMTIME
            ' and zero seconds, giving one sortable datetime per booking.
            _sqlstmt = _sqlstmt & " TO_DATE(TO_CHAR(AYURBOOKING.BOOK_DATE,'dd/MM/yyyy') || ' ' || TO_CHAR(AYURBOOKING.BOOK_FRMTIME,'hh24:mi') || ':00','dd/MM/yyyy hh24:mi:ss') PTD_DATETIME, "
            _sqlstmt = _sqlstmt & " EQUIPMENTS.EQ_NAME , "
            ' Status is chosen in order: PTC_MARK 'Y' gives Visited; otherwise BOOK_CANCEL 'Y'
            ' gives Cancelled; otherwise a BOOK_DATE before today gives Not Visited and today or
            ' later gives Pending. A booking that is both visited and cancelled therefore reads
            ' Visited.
            _sqlstmt = _sqlstmt & " DECODE(AYURBOOKING.PTC_MARK ,'Y','Visited',DECODE( AYURBOOKING.BOOK_CANCEL,'Y','Cancelled',DECODE(sign(trunc(AYURBOOKING.BOOK_DATE)-trunc(sysdate)),-1,'Not Visited','Pending'))) Status ,  "
            _sqlstmt = _sqlstmt & " AYURBOOKING.REMARKS PTC_REMARKS,  "
            ' val is 1 when the patient was marked or the booking is completed (BOOK_STATUS 'C'),
            ' else 0. APPSTATUS is Reserved while the booking's end time is after the database
            ' clock and Previous Appointments otherwise.
            _sqlstmt = _sqlstmt & " DECODE(AYURBOOKING.PTC_MARK,'Y',1,DECODE( AYURBOOKING.BOOK_STATUS,'C',1,0)) val , CASE WHEN AYURBOOKING.BOOK_TOTIME >sysdate THEN 'Reserved' ELSE 'Previous Appointments' END AS  APPSTATUS,  "
            _sqlstmt = _sqlstmt & " AYURBOOKING.PT_NO, INITCAP(PATIENT.PTC_PTNAME) PATIENTNAME  "
            _sqlstmt = _sqlstmt & " FROM AYURBOOKING, EQUIPMENTS,PATIENT "
            ' The PATIENT join is an inner join, so bookings whose PT_NO has no PATIENT row are
            ' not listed.
            _sqlstmt = _sqlstmt & " WHERE EQUIPMENTS.EQ_CODE =AYURBOOKING.EQ_CODE AND AYURBOOKING.PT_NO=PATIENT.PT_NO   "

            If FutureApp Then
                _sqlstmt = _sqlstmt & "AND AYURBOOKING.BOOK_DATE >= trunc(SYSDATE)  "
            Else
                _sqlstmt = _sqlstmt & "AND AYURBOOKING.BOOK_DATE >= To_Date('" & BackDaysFrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If

            ' PTNO is trimmed before quoting; Trim is called on it directly, so PTNO must not be
            ' Nothing.
            _sqlstmt = _sqlstmt & " AND AYURBOOKING.PT_NO = '" & SqlText(PTNO.Trim) & "'"
            _sqlstmt = _sqlstmt & ") order by  PTD_DATETIME desc "

            _DBCommand.CommandText = _sqlstmt
            Using _oleReader As OleDb.OleDbDataReader = _DBCommand.ExecuteReader()
                _DataTableXrayAppHist.Load(_oleReader)
            End Using
            _DBConnection.Close()
            Return _DataTableXrayAppHist

        Catch ex As Exception
            ' The failing SQL text is written to the log first, with no exception, then the usual
            ' method and message line.
            _AppSettings.SaveTextToFile(_sqlstmt, Nothing, "", "")
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns all columns of EQUIPMENTS, for every machine when EquipCode is empty or blank, or
    ''' for the one machine whose code equals the trimmed EquipCode.
    ''' </summary>
    Function RetrieveEquipDt(Optional ByVal EquipCode As String = "") As DataTable


        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand


        Dim _ListOfOrderDTO As New List(Of UserGroupDto)
        Dim _DataTableOrder As New DataTable
        Dim _sqlstmt As String = ""

        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            _DBCommand.Connection = _DBConnection
            _sqlstmt = "select * from EQUIPMENTS "
            If EquipCode.Trim.Length > 0 Then
                _sqlstmt = _sqlstmt & " where EQ_CODE='" & SqlText(EquipCode.Trim) & "'"
            End If
            _DBCommand.CommandText = _sqlstmt
            Using _oleReader As OleDb.OleDbDataReader = _DBCommand.ExecuteReader()
                _DataTableOrder.Load(_oleReader)
            End Using
            _DBConnection.Close()
            Return _DataTableOrder

        Catch ex As Exception
            ' The SQL text is logged before the error line, as in the history readers.
            _AppSettings.SaveTextToFile(_sqlstmt, Nothing, "", "")
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Updates one EQUIPMENTBLOCK row, found by EQ_BLOCK_NO, with new remarks, cancel flag and
    ''' user, stamping EDIT_DATE with the database time. On success the same DTO is returned; on
    ''' failure the transaction is rolled back, the error logged, and the function ends without a
    ''' Return, so the caller gets Nothing.
    ''' </summary>
    Function CancelBlockApp(ByVal _RadiologyAppDTO As AyurvedaDto) As AyurvedaDto

        Dim _AppSettings As New AppSettings
        Dim _ClsDbFunctions As New ClassDbFunctions
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand
        Dim _DBTransaction As OleDb.OleDbTransaction
        Dim _sqlstmt As String = ""

        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            _DBCommand.Connection = _DBConnection
            ' The transaction must be attached to the command before ExecuteNonQuery, because
            ' OleDb requires a command on a connection with a pending transaction to carry that
            ' transaction.
            _DBTransaction = _DBConnection.BeginTransaction
            _DBCommand.Transaction = _DBTransaction
            _sqlstmt = " UPDATE EQUIPMENTBLOCK "
            _sqlstmt = _sqlstmt & "SET   "
            ' Trim is called on EQBLK_Remarks and UserCode, so both must be set; a Nothing value
            ' raises before the update runs and takes the rollback path.
            _sqlstmt = _sqlstmt & "       REMARKS    = '" & SqlText(_RadiologyAppDTO.EQBLK_Remarks.Trim) & "', "
            _sqlstmt = _sqlstmt & "       BLOCK_CANCEL   = '" & CStr(_RadiologyAppDTO.EQBLK_Cancel) & "', "
            _sqlstmt = _sqlstmt & "       US_CODE        ='" & SqlText(_RadiologyAppDTO.UserCode.Trim) & "', "
            _sqlstmt = _sqlstmt & "       EDIT_DATE     = SYSDATE "
            ' EQBLK_No is concatenated without quotes, so it is compared as a number against
            ' EQ_BLOCK_NO.
            _sqlstmt = _sqlstmt & " WHERE  EQ_BLOCK_NO        =" & _RadiologyAppDTO.EQBLK_No & " "
            _DBCommand.CommandText = _sqlstmt
            _DBCommand.ExecuteNonQuery()
            _DBTransaction.Commit()
            _DBConnection.Close()
            Return _RadiologyAppDTO

        Catch ex As Exception
            ' The Nothing check matters because a failure in Open or BeginTransaction reaches the
            ' Catch before any transaction exists.
            If _DBTransaction IsNot Nothing Then _DBTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one patient's booking history like GetMachineAppointmentHistory, but with the
    ''' treating doctor's name in DOC_NAME, the machine name in MechName, and APPSTATUS as the codes
    ''' 'R' (end time still ahead) and 'O' (otherwise). Doctor and equipment are outer-joined, so
    ''' bookings without them stay in the list with NULL names.
    ''' </summary>
    Function GetRadioAppointmentHistory(ByVal PTNO As String, ByVal ToDate As DateTime, ByVal nBackDays As Integer, Optional ByVal FutureApp As Boolean = False) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand

        Dim _ListOfOrderDTO As New List(Of UserGroupDto)
        Dim _DataTableXrayAppHist As New DataTable
        Dim _sqlstmt As String = ""
        Dim BackDaysFrom As Date

        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            ' As in the other history reader, the lower bound is ToDate minus nBackDays, used only
            ' when FutureApp is False.
            If Not FutureApp Then
                BackDaysFrom = ToDate.AddDays(-1 * (nBackDays))
            End If

            _DBCommand.Connection = _DBConnection
            _sqlstmt = "   SELECT ROW_NUMBER () OVER (ORDER BY ptd_datetime DESC) slno, "
            _sqlstmt = _sqlstmt & "         ptd_datetime Ptd_datetime, "
            _sqlstmt = _sqlstmt & "         INITCAP (DOC_NAME) DOC_NAME, "
            _sqlstmt = _sqlstmt & "         Status, "
            _sqlstmt = _sqlstmt & "         REMARKS, "
            _sqlstmt = _sqlstmt & "         val, "
            _sqlstmt = _sqlstmt & "         APPSTATUS, "
            _sqlstmt = _sqlstmt & "         PT_NO, "
            _sqlstmt = _sqlstmt & "         PatientName, "
            _sqlstmt = _sqlstmt & "        initcap(MechName) MechName "
            ' Here PTD_DATETIME takes its date from BOOK_FRMTIME rather than BOOK_DATE, combined
            ' with the hour and minute of BOOK_FRMTIME and zero seconds.
            _sqlstmt = _sqlstmt & "    FROM (SELECT AYURBOOKING.BOOK_DATE, "
            _sqlstmt = _sqlstmt & "                 TO_DATE ( "
            _sqlstmt = _sqlstmt & "                       TO_CHAR (AYURBOOKING.BOOK_FRMTIME, 'dd/MM/yyyy') "
            _sqlstmt = _sqlstmt & "                    || ' ' "
            _sqlstmt = _sqlstmt & "                    || TO_CHAR (BOOK_FRMTIME, 'hh24:mi') "
            _sqlstmt = _sqlstmt & "                    || ':00', "
            _sqlstmt = _sqlstmt & "                    'dd/MM/yyyy hh24:mi:ss') "
            _sqlstmt = _sqlstmt & "                    ptd_datetime, "
            _sqlstmt = _sqlstmt & "                 DOC_NAME, "
            ' Status follows the same order as the other history query: Visited, then Cancelled,
            ' then Not Visited for past dates, else Pending.
            _sqlstmt = _sqlstmt & "                 DECODE ( "
            _sqlstmt = _sqlstmt & "                    PTC_MARK, "
            _sqlstmt = _sqlstmt & "                    'Y', 'Visited', "
            _sqlstmt = _sqlstmt & "                    DECODE ( "
            _sqlstmt = _sqlstmt & "                       BOOK_CANCEL, "
            _sqlstmt = _sqlstmt & "                       'Y', 'Cancelled', "
            _sqlstmt = _sqlstmt & "                       DECODE ( "
            _sqlstmt = _sqlstmt & "                          SIGN ( "
            _sqlstmt = _sqlstmt & "                             TRUNC (AYURBOOKING.BOOK_DATE) "
            _sqlstmt = _sqlstmt & "                             - TRUNC (SYSDATE)), "
            _sqlstmt = _sqlstmt & "                          -1, 'Not Visited', "
            _sqlstmt = _sqlstmt & "                          'Pending'))) "
            _sqlstmt = _sqlstmt & "                    Status, "
            _sqlstmt = _sqlstmt & "                 REMARKS, "
            _sqlstmt = _sqlstmt & "                 DECODE (PTC_MARK, 'Y', 1, DECODE (BOOK_STATUS, 'C', 1, 0)) val, "
            _sqlstmt = _sqlstmt & "                 CASE WHEN BOOK_TOTIME > SYSDATE THEN 'R' ELSE 'O' END "
            _sqlstmt = _sqlstmt & "                    AS APPSTATUS, "
            _sqlstmt = _sqlstmt & "                 AYURBOOKING.PT_NO, "
            _sqlstmt = _sqlstmt & "                 INITCAP (Patient.PTC_PTNAME) PatientName, "
            _sqlstmt = _sqlstmt & "                 EQUIPMENTS.EQ_NAME MechName "
            _sqlstmt = _sqlstmt & "            FROM AYURBOOKING, doctor, Patient,equipments "
            _sqlstmt = _sqlstmt & "           WHERE     AYURBOOKING.do_code = doctor.do_code(+) "
            _sqlstmt = _sqlstmt & "           and AYURBOOKING.EQ_CODE=EQUIPMENTS.EQ_CODE(+) "
            ' The PATIENT join is an inner join, so a booking needs a matching patient row to
            ' appear.
            _sqlstmt = _sqlstmt & "                 AND AYURBOOKING.PT_NO = Patient.PT_NO "

            If FutureApp Then
                ' Both branches end with a trailing "and", which the PT_NO condition on the next
                ' statement completes; removing either side breaks the SQL.
                _sqlstmt = _sqlstmt & "                 AND AYURBOOKING.BOOK_DATE >= TRUNC (SYSDATE) and "
            Else
                _sqlstmt = _sqlstmt & " AND AYURBOOKING.BOOK_DATE >= To_Date('" & BackDaysFrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') and "
            End If

            _sqlstmt = _sqlstmt & "        AYURBOOKING.pt_no= '" & SqlText(PTNO.Trim) & "'"
            _sqlstmt = _sqlstmt & ") order by  ptd_datetime desc "

            _DBCommand.CommandText = _sqlstmt

            Using _oleReader As OleDb.OleDbDataReader = _DBCommand.ExecuteReader()
                _DataTableXrayAppHist.Load(_oleReader)
            End Using

            _DBConnection.Close()
            Return _DataTableXrayAppHist

        Catch ex As Exception
            _AppSettings.SaveTextToFile(_sqlstmt, Nothing, "", "")
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Saves one booking and its procedure list in a single transaction and returns True on commit.
    ''' EditMode "E" updates the existing booking identified by BK_SlNo; any other EditMode inserts
    ''' a new booking with a freshly numbered BK_SLNO. In both modes the booking's AYURPROCEDURES
    ''' rows are deleted and rewritten from AyurProcedureList.
    ''' </summary>
    Function SaveAyurBooking(ByVal AyurAppDTO As AyurvedaDto) As Boolean

        Dim _AppSettings As New AppSettings
        Dim _DBCommand As New OleDb.OleDbCommand
        Dim _DBTransaction As OleDb.OleDbTransaction
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _sqlstmt As String = ""
        Dim _sIpno As String = ""


        ' The connection is opened and the transaction begun before the Try block, so a failure
        ' here propagates as an exception instead of returning False.
        _DBConnection.ConnectionString = _AppSettings.GetConnectionString
        _DBConnection.Open()

        _DBCommand.Connection = _DBConnection
        _DBTransaction = _DBConnection.BeginTransaction
        _DBCommand.Transaction = _DBTransaction

        Try


            If AyurAppDTO.EditMode <> "E" Then
                ' The exclusive table lock is held until commit or rollback, so no other session
                ' can insert a booking between reading MAX(BK_SLNO) and inserting the new row,
                ' which keeps the next number unique.
                _DBCommand.CommandText = "LOCK TABLE AYURBOOKING IN EXCLUSIVE MODE"
                _DBCommand.ExecuteNonQuery()
                ' NVL(MAX(BK_SLNO) + 1, 1) gives 1 for an empty table; with a current maximum of
                ' 120 the new booking gets 121.
                _sqlstmt = "SELECT NVL (MAX (BK_SLNO) + 1, 1) AS MAXSLNO FROM AYURBOOKING"
                _DBCommand.CommandText = _sqlstmt
                ' The new number is written into AyurAppDTO.BK_SlNo, which the INSERT and the
                ' procedure statements below read.
                AyurAppDTO.BK_SlNo = _DBCommand.ExecuteScalar()
                ' FIND_ADMIT_IPNO is a database function called with the patient number and the
                ' HoCode held in the web session; its result is stored in IP_NO of the new row, so
                ' this call needs a current HTTP session.
                _sqlstmt = "SELECT FIND_ADMIT_IPNO('" & SqlText(AyurAppDTO.PatientNo) & "','" & SqlText(CStr(System.Web.HttpContext.Current.Session("HoCode"))) & "') FROM DUAL"
                _DBCommand.CommandText = _sqlstmt
                Dim IPno As Object = _DBCommand.ExecuteScalar()
                With AyurAppDTO

                    ' Besides the DTO values, the insert fixes RD_CODE, RD_NOTES and BOOK_STATUS
                    ' to empty literals, PROC_REQ and BOOK_CANCEL to 'N', and ENT_DATE, ADV_EDDATE
                    ' and DOD_EDDATE to SYSDATE. The explicit 'N' in BOOK_CANCEL is what
                    ' CheckRadiologyTimeDuplication's BOOK_CANCEL='N' condition counts.
                    _sqlstmt = "INSERT INTO AYURBOOKING ("
                    _sqlstmt = _sqlstmt & " BK_SLNO,EQ_CODE,EQ_TYPE_CODE, "
                    _sqlstmt = _sqlstmt & " REF_DOCODE,RD_CODE,PTC_NAME, "
                    _sqlstmt = _sqlstmt & " PT_NO,PTC_ADD1,PTC_ADD2, "
                    _sqlstmt = _sqlstmt & " PTC_MOBILE,PTC_EMAIL,PTC_SEX, "
                    _sqlstmt = _sqlstmt & " PTC_PREFIX,PTC_DOB,PTN_DAYAGE, "
                    _sqlstmt = _sqlstmt & " PTN_MONTHAGE,PTN_YEARAGE,REMARKS, "
                    _sqlstmt = _sqlstmt & " RD_NOTES,BOOK_DATE,BOOK_FRMTIME, "
                    _sqlstmt = _sqlstmt & " BOOK_TOTIME, BOOK_STATUS,RH_CODE, "
                    _sqlstmt = _sqlstmt & " PD_CODE,ENT_DATE,US_CODE,ADV_EDDATE, "
                    _sqlstmt = _sqlstmt & " DOD_EDDATE,DO_CODE,BC_CODE,OU_CODE, "
                    _sqlstmt = _sqlstmt & " PROC_REQ,REF_APPMT,PTC_CONFIRM,CONFIRMREMARKS,BOOK_CANCEL,SA_CODE,IP_NO )"
                    _sqlstmt = _sqlstmt & " VALUES ("
                    _sqlstmt = _sqlstmt & "" & (.BK_SlNo)
                    _sqlstmt = _sqlstmt & ",'" & SqlText(.EquipmentCode)
                    _sqlstmt = _sqlstmt & "','" & SqlText(.EquipmentTypeCode)
                    _sqlstmt = _sqlstmt & "', "
                    _sqlstmt = _sqlstmt & "'" & SqlText(.RefDoctorCode)
                    _sqlstmt = _sqlstmt & "','','" & SqlText(.PatientName)
                    _sqlstmt = _sqlstmt & "', "
                    _sqlstmt = _sqlstmt & "'" & SqlText(.PatientNo)
                    _sqlstmt = _sqlstmt & "','" & SqlText(.Address1)
                    _sqlstmt = _sqlstmt & "','" & SqlText(.Address2)
                    _sqlstmt = _sqlstmt & "', "
                    _sqlstmt = _sqlstmt & "'" & SqlText(.Mobile)
                    _sqlstmt = _sqlstmt & "','" & SqlText(.Email)
                    ' Gender is concatenated without SqlText, so the value must not contain an
                    ' apostrophe; the same holds for PTC_CONFIRM below.
                    _sqlstmt = _sqlstmt & "','" & (.Gender)
                    _sqlstmt = _sqlstmt & "', "
                    _sqlstmt = _sqlstmt & "'" & SqlText(.Salutation)
                    _sqlstmt = _sqlstmt & "',TO_DATE('" & (.DOB.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                    _sqlstmt = _sqlstmt & "','dd/MM/yyyy')," & (.DayAge)
                    _sqlstmt = _sqlstmt & ", "
                    _sqlstmt = _sqlstmt & "" & (.MonthAge)
                    _sqlstmt = _sqlstmt & "," & (.YearAge)
                    _sqlstmt = _sqlstmt & ",'" & SqlText(.Remarks)
                    _sqlstmt = _sqlstmt & "', "
                    _sqlstmt = _sqlstmt & "'',TO_DATE('" & (.BookDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                    ' Start and end times are sent as 12-hour text with AM or PM, for example
                    ' 02:30:00 PM, and parsed back with the HH12:MI:SS AM mask; the full date is
                    ' part of each value, not just the clock time.
                    _sqlstmt = _sqlstmt & "','dd/MM/yyyy'),TO_DATE('" & (.FromTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                    _sqlstmt = _sqlstmt & "','dd/MM/yyyy HH12:MI:SS AM'), "
                    _sqlstmt = _sqlstmt & "TO_DATE('" & (.ToTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                    _sqlstmt = _sqlstmt & "','dd/MM/yy HH12:MI:SS AM'),'','" & SqlText(.RefHospCode)
                    _sqlstmt = _sqlstmt & "', "
                    _sqlstmt = _sqlstmt & "'" & SqlText(.ProcCode)
                    _sqlstmt = _sqlstmt & "',SYSDATE,'" & SqlText(.UserCode)
                    _sqlstmt = _sqlstmt & "',SYSDATE, "
                    _sqlstmt = _sqlstmt & "SYSDATE,'" & SqlText(.DoCode)
                    _sqlstmt = _sqlstmt & "','" & SqlText(.BillCounterCode)
                    _sqlstmt = _sqlstmt & "','" & SqlText(.OutletCode)
                    _sqlstmt = _sqlstmt & "', "
                    _sqlstmt = _sqlstmt & "'N','" & SqlText(.Reference)
                    _sqlstmt = _sqlstmt & "','" & (.PTC_CONFIRM)
                    _sqlstmt = _sqlstmt & "','" & SqlText(.ConfirmationRemarks)
                    _sqlstmt = _sqlstmt & "','N','" & SqlText(.SalutationCode)
                    _sqlstmt = _sqlstmt & "','" & IPno & "' )"

                End With
                _DBCommand.CommandText = _sqlstmt
                _DBCommand.ExecuteNonQuery()


                ' The procedure list is replaced as a whole: existing rows for the booking are
                ' deleted and every item of AyurProcedureList is inserted. An empty list leaves
                ' the booking with no procedure rows; a Nothing list raises and rolls back the
                ' whole save.
                _sqlstmt = "DELETE FROM AYURPROCEDURES WHERE BK_SLNO='" & AyurAppDTO.BK_SlNo & "'"
                _DBCommand.CommandText = _sqlstmt
                Dim deletedRows As Integer = _DBCommand.ExecuteNonQuery()
                If deletedRows >= 0 Then
                    For Each item As AyurProcedures In AyurAppDTO.AyurProcedureList
                        With item
                            _sqlstmt = "INSERT INTO AYURPROCEDURES(BK_SLNO,PD_CODE, US_CODE) VALUES('" & AyurAppDTO.BK_SlNo & "','" & SqlText(.PdCode) & "','" & SqlText(.UserCode) & "')"
                            _DBCommand.CommandText = _sqlstmt
                            _DBCommand.ExecuteNonQuery()
                        End With
                    Next
                End If
            Else
                _sqlstmt = "SELECT FIND_ADMIT_IPNO('" & SqlText(AyurAppDTO.PatientNo) & "','" & SqlText(CStr(System.Web.HttpContext.Current.Session("HoCode"))) & "') FROM DUAL"
                _DBCommand.CommandText = _sqlstmt
                Dim IPno As Object = _DBCommand.ExecuteScalar()
                ' The update changes contact details, remarks, times, confirmation, procedure,
                ' doctor, reference, sex, birth date and ages; equipment, BOOK_DATE, patient name
                ' and address are left as stored.
                _sqlstmt = "UPDATE AYURBOOKING SET "
                _sqlstmt = _sqlstmt & " REF_DOCODE='" & SqlText(AyurAppDTO.RefDoctorCode) & "',"
                _sqlstmt = _sqlstmt & " PTC_MOBILE='" & SqlText(AyurAppDTO.Mobile) & "',"
                _sqlstmt = _sqlstmt & " PTC_EMAIL = '" & SqlText(AyurAppDTO.Email) & "',"
                _sqlstmt = _sqlstmt & " REMARKS='" & SqlText(AyurAppDTO.Remarks) & "',"
                _sqlstmt = _sqlstmt & " BOOK_FRMTIME=TO_DATE('" & AyurAppDTO.FromTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'),"
                _sqlstmt = _sqlstmt & " BOOK_TOTIME=TO_DATE('" & AyurAppDTO.ToTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'),"
                _sqlstmt = _sqlstmt & " PTC_CONFIRM='" & AyurAppDTO.PTC_CONFIRM & "',"
                _sqlstmt = _sqlstmt & " PD_CODE='" & SqlText(AyurAppDTO.ProcCode) & "',"
                _sqlstmt = _sqlstmt & " DO_CODE='" & SqlText(AyurAppDTO.DoCode) & "',"
                _sqlstmt = _sqlstmt & " REF_APPMT='" & SqlText(AyurAppDTO.Reference) & "',"
                _sqlstmt = _sqlstmt & " PTC_SEX='" & AyurAppDTO.Gender & "',"
                _sqlstmt = _sqlstmt & " PTC_DOB=TO_DATE('" & AyurAppDTO.DOB.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                _sqlstmt = _sqlstmt & "PTN_DAYAGE='" & AyurAppDTO.DayAge & "', "
                _sqlstmt = _sqlstmt & "PTN_MONTHAGE='" & AyurAppDTO.MonthAge & "', "
                _sqlstmt = _sqlstmt & "PTN_YEARAGE='" & AyurAppDTO.YearAge & "', "

                _sqlstmt = _sqlstmt & " CONFIRMREMARKS='" & SqlText(AyurAppDTO.ConfirmationRemarks) & "', "
                _sqlstmt = _sqlstmt & " EDIT_DATE=SYSDATE "
                _sqlstmt = _sqlstmt & " WHERE "
                ' When PatientNo is set the row must also match PT_NO, so a booking number paired
                ' with a different patient updates no row and raises no error; the procedure rows
                ' are still replaced.
                _sqlstmt = _sqlstmt & " BK_SLNO='" & AyurAppDTO.BK_SlNo & "'"
                If (AyurAppDTO.PatientNo) <> "" Then
                    _sqlstmt = _sqlstmt & "AND PT_NO='" & SqlText(AyurAppDTO.PatientNo) & "'"
                End If
                _DBCommand.CommandText = _sqlstmt
                _DBCommand.ExecuteNonQuery()


                ' Same delete-and-reinsert of AyurProcedureList as the insert branch, keyed by the
                ' existing BK_SlNo.
                _sqlstmt = "DELETE FROM AYURPROCEDURES WHERE BK_SLNO='" & AyurAppDTO.BK_SlNo & "'"
                _DBCommand.CommandText = _sqlstmt
                Dim deletedRows As Integer = _DBCommand.ExecuteNonQuery()
                If deletedRows >= 0 Then
                    For Each item As AyurProcedures In AyurAppDTO.AyurProcedureList
                        With item
                            _sqlstmt = "INSERT INTO AYURPROCEDURES(BK_SLNO,PD_CODE, US_CODE) VALUES('" & AyurAppDTO.BK_SlNo & "','" & SqlText(.PdCode) & "','" & SqlText(.UserCode) & "')"
                            _DBCommand.CommandText = _sqlstmt
                            _DBCommand.ExecuteNonQuery()
                        End With
                    Next
                End If


            End If

            ' A single commit covers the booking row and all procedure rows together, and in
            ' insert mode it also releases the table lock taken above.
            _DBTransaction.Commit()
            _DBConnection.Close()
            Return True

        Catch ex As Exception
            ' Rollback undoes every statement of this call, including the insert of the new number
            ' and the procedure rows, and releases the lock.
            _DBTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Checks a proposed time range on one machine against existing bookings, equipment blocks and
    ''' the machine's break window, and returns a number: 1 or 2 for bookings, 3 or 4 for blocks, 5
    ''' or 6 for the break, 0 when none apply. The odd number means both the start and end probes
    ''' hit; the even number means exactly one did. Bookings are checked first, then blocks, then
    ''' the break, and the first match wins.
    ''' </summary>
    Function CheckRadiologyTimeDuplication(ByVal EQ_Code As String, _
                                            ByVal FrmTime As Date,
                                           ByVal ToTime As Date,
                                                Optional ByVal EQType_Code As String = "",
                                            Optional ByVal EditMode As String = ""
                                            ) As Integer

        Dim _AppSettings As New AppSettings
        Dim _DBCommand As New OleDb.OleDbCommand
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _sqlstmt As String = ""
        ' The connection is opened outside the Try block, so a failure to open is thrown straight
        ' to the caller.
        _DBConnection.ConnectionString = _AppSettings.GetConnectionString
        _DBConnection.Open()
        _DBCommand.Connection = _DBConnection
        Try
            Dim nTimeFromAppCount As Integer = 0
            Dim nTimeToAppCount As Object

            Dim nTimeFromBlockCount As Object
            Dim nTimeToBlockCount As Object
            Dim nTimebrekFromCount As Object
            Dim nTimebrekToCount As Object
            ' Only with an empty EditMode is the start-side booking count run; in edit mode
            ' nTimeFromAppCount stays 0, so the booking checks can return only 2.
            If EditMode = "" Then
                _sqlstmt = "SELECT COUNT (*) "
                _sqlstmt &= " FROM AYURBOOKING "

                ' Each probe shifts the proposed start forward one second and the end back one
                ' second so that back-to-back slots do not count as overlapping under the
                ' inclusive BETWEEN: for an existing booking 10:00-10:30, a new slot 10:30-11:00
                ' probes 10:30:01 and 10:59:59, neither inside, and no clash is reported.
                _sqlstmt = _sqlstmt & " WHERE (TO_DATE ('" & (FrmTime.AddSeconds(1).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)) & "', 'dd/MM/yyyy HH12:MI:SS AM') BETWEEN BOOK_FRMTIME "
                _sqlstmt = _sqlstmt & "  AND BOOK_TOTIME "
                ' The second test catches a booking that starts inside the proposed range, so a
                ' shorter booking fully enclosed by the new slot still counts on the start side.
                _sqlstmt = _sqlstmt & "  OR BOOK_FRMTIME BETWEEN TO_DATE ('" & (FrmTime.AddSeconds(1).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)) & "', 'dd/MM/yyyy HH12:MI:SS AM') AND TO_DATE ('" & (ToTime.AddSeconds(-1).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)) & "', 'dd/MM/yyyy HH12:MI:SS AM')) "
                _sqlstmt = _sqlstmt & "AND EQ_CODE = '" & SqlText(EQ_Code.Trim) & "' AND BOOK_CANCEL='N'"
                _DBCommand.CommandText = _sqlstmt
                nTimeFromAppCount = _DBCommand.ExecuteScalar()
            End If

            _sqlstmt = "SELECT COUNT (*) "
            _sqlstmt &= " FROM AYURBOOKING "
            ' The end probe counts non-cancelled bookings on this machine that contain ToTime
            ' minus one second. For a new slot 10:15-10:45 against 10:00-10:30, the start probe
            ' 10:15:01 hits and the end probe 10:44:59 does not, so the result is 2.
            _sqlstmt = _sqlstmt & " WHERE TO_DATE ('" & (ToTime.AddSeconds(-1).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)) & "', 'dd/MM/yyyy HH12:MI:SS AM') BETWEEN BOOK_FRMTIME "
            _sqlstmt = _sqlstmt & "  AND BOOK_TOTIME "
            _sqlstmt = _sqlstmt & "AND EQ_CODE = '" & SqlText(EQ_Code.Trim) & "' AND BOOK_CANCEL='N'"
            _DBCommand.CommandText = _sqlstmt
            nTimeToAppCount = _DBCommand.ExecuteScalar()

            _sqlstmt = "SELECT COUNT (*) "
            _sqlstmt &= " FROM EQUIPMENTBLOCK "
            ' Block checks test the same shifted start and end moments against EQ_BLOCKFROMTIME
            ' and EQ_BLOCKTOTIME of blocks with BLOCK_CANCEL 'N'; blocks with a NULL flag are not
            ' counted.
            _sqlstmt = _sqlstmt & " WHERE TO_DATE ('" & (FrmTime.AddSeconds(1).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)) & "', 'dd/MM/yy HH12:MI:SS AM') BETWEEN EQ_BLOCKFROMTIME "
            _sqlstmt = _sqlstmt & "  AND EQ_BLOCKTOTIME "
            _sqlstmt = _sqlstmt & "AND EQ_CODE = '" & SqlText(EQ_Code.Trim) & "' AND BLOCK_CANCEL='N'"
            _DBCommand.CommandText = _sqlstmt
            nTimeFromBlockCount = _DBCommand.ExecuteScalar()

            _sqlstmt = "SELECT COUNT (*) "
            _sqlstmt &= " FROM EQUIPMENTBLOCK "
            _sqlstmt = _sqlstmt & " WHERE TO_DATE ('" & (ToTime.AddSeconds(-1).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)) & "', 'dd/MM/yyyy HH12:MI:SS AM') BETWEEN EQ_BLOCKFROMTIME "
            _sqlstmt = _sqlstmt & "  AND EQ_BLOCKTOTIME "
            _sqlstmt = _sqlstmt & "AND EQ_CODE = '" & SqlText(EQ_Code.Trim) & "' AND BLOCK_CANCEL='N' "
            _DBCommand.CommandText = _sqlstmt
            nTimeToBlockCount = _DBCommand.ExecuteScalar()


            _sqlstmt = " SELECT COUNT (*)  "
            _sqlstmt &= " FROM EQUIPMENTS  "
            ' The break checks compare the shifted moments with the SCH_BREAK_FROM and
            ' SCH_BREAK_TO values stored on the machine row as full datetimes, so a hit depends on
            ' the date part stored there as well as the clock time.
            _sqlstmt = _sqlstmt & " WHERE TO_DATE ('" & (FrmTime.AddSeconds(1).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)) & "', 'dd/MM/yyyy HH12:MI:SS AM') BETWEEN SCH_BREAK_FROM  "
            _sqlstmt = _sqlstmt & "  AND SCH_BREAK_TO  "
            _sqlstmt = _sqlstmt & "AND EQ_CODE = '" & SqlText(EQ_Code.Trim) & "'"
            _DBCommand.CommandText = _sqlstmt
            nTimebrekFromCount = _DBCommand.ExecuteScalar()


            _sqlstmt = " SELECT COUNT (*)  "
            _sqlstmt &= " FROM EQUIPMENTS  "
            _sqlstmt = _sqlstmt & " WHERE TO_DATE ('" & (ToTime.AddSeconds(-1).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)) & "', 'dd/MM/yyyy HH12:MI:SS AM') BETWEEN SCH_BREAK_FROM  "
            _sqlstmt = _sqlstmt & "  AND SCH_BREAK_TO  "
            _sqlstmt = _sqlstmt & "AND EQ_CODE = '" & SqlText(EQ_Code.Trim) & "'"
            _DBCommand.CommandText = _sqlstmt
            nTimebrekToCount = _DBCommand.ExecuteScalar()

            ' Both booking probes hit: the proposed range overlaps bookings at both its start and
            ' its end.
            If nTimeFromAppCount >= 1 AndAlso nTimeToAppCount >= 1 Then
                Return 1
            End If

            ' Exactly one booking probe hit, so the range overlaps a booking at only one edge.
            If (nTimeFromAppCount = 0 AndAlso nTimeToAppCount >= 1) Or (nTimeFromAppCount >= 1 AndAlso nTimeToAppCount = 0) Then
                Return 2
            End If

            If nTimeFromBlockCount >= 1 AndAlso nTimeToBlockCount >= 1 Then
                Return 3
            End If

            If (nTimeFromBlockCount = 0 AndAlso nTimeToBlockCount >= 1) Or (nTimeFromBlockCount >= 1 AndAlso nTimeToBlockCount = 0) Then
                Return 4
            End If

            If nTimebrekFromCount >= 1 AndAlso nTimebrekToCount >= 1 Then
                Return 5
            End If

            If (nTimebrekFromCount = 0 AndAlso nTimebrekToCount >= 1) Or (nTimebrekFromCount >= 1 AndAlso nTimebrekToCount = 0) Then
                Return 6
            End If

            ' 0 is returned only when all six counts are 0.
            Return 0

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Errors are logged and rethrown, so callers never receive a code for a check that
            ' failed.
            Throw New Exception(ex.Message, ex)

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns EQUIPMENTBLOCK rows with a NULL BLOCK_CANCEL shown as 'N'. sFilterConditions is
    ''' appended after " where ", so it must be a bare condition without the WHERE keyword; an empty
    ''' filter returns every block.
    ''' </summary>
    Function GetBlockDatatable(Optional ByVal sFilterConditions As String = "") As DataTable


        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand


        Dim _ListOfOrderDTO As New List(Of UserGroupDto)
        Dim _DataTableOrder As New DataTable
        Dim _sqlstmt As String = ""

        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            _DBCommand.Connection = _DBConnection
            _sqlstmt = " SELECT EQ_BLOCK_NO,EQ_CODE, "
            _sqlstmt = _sqlstmt & "       EQ_TYPE_CODE, "
            _sqlstmt = _sqlstmt & "       EQ_BLOCKDATE, "
            _sqlstmt = _sqlstmt & "       EQ_BLOCKFROMTIME, "
            _sqlstmt = _sqlstmt & "       EQ_BLOCKTOTIME, "
            _sqlstmt = _sqlstmt & "       REMARKS, "
            _sqlstmt = _sqlstmt & "       NVL (BLOCK_CANCEL, 'N') BLOCK_CANCEL, "
            _sqlstmt = _sqlstmt & "       US_CODE, "
            _sqlstmt = _sqlstmt & "       ENT_DATE "
            _sqlstmt = _sqlstmt & "  FROM EQUIPMENTBLOCK "

            If sFilterConditions.Length > 0 Then
                _sqlstmt = _sqlstmt & " where " & sFilterConditions
            End If

            _DBCommand.CommandText = _sqlstmt
            Using _oleReader As OleDb.OleDbDataReader = _DBCommand.ExecuteReader()
                _DataTableOrder.Load(_oleReader)
            End Using
            _DBConnection.Close()
            Return _DataTableOrder

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the active (REMARK_STATUS 'Y') entries of DAILYREMARKS as key and text, sorted by
    ''' the remark text; sWord does not affect the query.
    ''' </summary>
    Function GetRemarks(ByVal sWord As String) As DataTable

        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand


        Dim _ListOfOrderDTO As New List(Of UserGroupDto)
        Dim _DataTableOrder As New DataTable
        Dim _sqlstmt As String = ""

        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            _DBCommand.Connection = _DBConnection
            _sqlstmt = " SELECT REMARKS_KEY,REMARKS "
            _sqlstmt = _sqlstmt & "  FROM DAILYREMARKS "
            _sqlstmt = _sqlstmt & "  WHERE  REMARK_STATUS='Y' "
            _sqlstmt = _sqlstmt & "  ORDER BY  REMARKS "
            _DBCommand.CommandText = _sqlstmt
            Using _oleReader As OleDb.OleDbDataReader = _DBCommand.ExecuteReader()
                _DataTableOrder.Load(_oleReader)
            End Using
            _DBConnection.Close()
            Return _DataTableOrder

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads one booking into a new AyurvedaDto by column ordinal, with equipment, type and
    ''' procedure names outer-joined. If AppSlNo is empty the query returns all bookings and the
    ''' loop overwrites the DTO for each row, so the last row by date and start time wins; with no
    ''' rows the untouched new DTO is returned.
    ''' </summary>
    Function GetAppoinmentDTO(ByVal AppSlNo As String) As AyurvedaDto

        Dim _AppSettings As New AppSettings
        Dim _DataTableXrayOrder As New DataTable
        Dim _DbConnection As New OleDbConnection
        Dim _DbCommand As New OleDbCommand
        Dim cnt As Integer = 0
        Dim _ResultDTO As New AyurvedaDto
        Dim _sqlstmt As String = ""
        Dim _sorting As String = ""

        Try
            _DbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DbConnection.Open()
            _DbCommand.Connection = _DbConnection
            _sqlstmt = " SELECT BK_SLNO, "
            _sqlstmt = _sqlstmt & "    AYURBOOKING.EQ_CODE, "
            _sqlstmt = _sqlstmt & "      AYURBOOKING.EQ_TYPE_CODE, "
            _sqlstmt = _sqlstmt & "       REF_DOCODE, "
            _sqlstmt = _sqlstmt & "       PTC_NAME, "
            _sqlstmt = _sqlstmt & "       PT_NO, "
            _sqlstmt = _sqlstmt & "       PTC_MOBILE, "
            _sqlstmt = _sqlstmt & "       REMARKS, "
            _sqlstmt = _sqlstmt & "       BOOK_DATE, "
            _sqlstmt = _sqlstmt & "       BOOK_FRMTIME, "
            _sqlstmt = _sqlstmt & "       BOOK_TOTIME, "
            _sqlstmt = _sqlstmt & "       INITCAP (EQUIPMENTS.EQ_NAME) EQ_NAME, "
            _sqlstmt = _sqlstmt & "       INITCAP (EQUIPMENT_TYPES.EQ_TYPE) EQ_TYPE, "
            _sqlstmt = _sqlstmt & "       INITCAP (PRODESCRIPTION.PDC_DESC) PDC_DESC ,"
            _sqlstmt = _sqlstmt & "              INITCAP ( "
            _sqlstmt = _sqlstmt & "          DECODE (NVL (PTC_add1, ''), '', '', PTC_add1 || ' ') "
            _sqlstmt = _sqlstmt & "          || DECODE (NVL (PTC_Add2, ''), '', '', PTC_add2 || ' ')) "
            _sqlstmt = _sqlstmt & "          Address , "
            _sqlstmt = _sqlstmt & "   PTC_EMAIL,PTC_CONFIRM,"
            _sqlstmt = _sqlstmt & "   REF_DOCODE,PTC_SEX,RH_CODE,"
            _sqlstmt = _sqlstmt & "   AYURBOOKING.PD_CODE,DO_CODE,"
            _sqlstmt = _sqlstmt & "   REF_APPMT,CONFIRMREMARKS,SA_CODE,PTC_MARK,AYURBOOKING.ENT_DATE,AYURBOOKING.EDIT_DATE,AYURBOOKING.US_CODE,AYURBOOKING.PTC_DOB,AYURBOOKING.PTN_DAYAGE,AYURBOOKING.PTN_MONTHAGE,AYURBOOKING.PTN_YEARAGE"
            _sqlstmt = _sqlstmt & "  FROM AYURBOOKING, equipments, equipment_types,prodescription "


            _sqlstmt = _sqlstmt & " WHERE AYURBOOKING.EQ_CODE = EQUIPMENTS.EQ_CODE(+) "
            _sqlstmt = _sqlstmt & "       AND AYURBOOKING.EQ_TYPE_CODE = EQUIPMENT_TYPES.EQ_TYPE_CODE(+) "
            _sqlstmt = _sqlstmt & "       and AYURBOOKING.PD_CODE= PRODESCRIPTION.PD_CODE(+) "

            If AppSlNo.Length > 0 Then

                _sqlstmt = _sqlstmt & " and BK_SLNO='" & SqlText(AppSlNo.Trim) & "'"
            End If


            _sqlstmt = _sqlstmt & " order by BOOK_DATE ,BOOK_FRMTIME "
            _DbCommand.CommandText = _sqlstmt
            Using Oledbreader As OleDbDataReader = _DbCommand.ExecuteReader()
                ' The ordinals below must follow the SELECT list exactly: 14 is the computed
                ' Address, 15 PTC_EMAIL, 17 the second REF_DOCODE, and 26 to 32 the entry date
                ' through year age. Adding or moving a column shifts every later ordinal.
                Do While (Oledbreader.Read())
                    With _ResultDTO
                        .BK_SlNo = Oledbreader.GetValue(0)
                        .BookDate = Oledbreader.GetValue(8)


                        ' IIf evaluates both of its arguments before choosing, so GetValue is
                        ' called even for NULL columns; the IsDBNull test only decides which value
                        ' is kept.
                        .EquipmentCode = CStr(IIf(Oledbreader.IsDBNull(1), "", Oledbreader.GetValue(1)))
                        .EquipmentTypeCode = CStr(IIf(Oledbreader.IsDBNull(2), "", Oledbreader.GetValue(2)))
                        .Remarks = CStr(IIf(Oledbreader.IsDBNull(7), "", Oledbreader.GetValue(7)))
                        .PatientName = CStr(IIf(Oledbreader.IsDBNull(4), "", Oledbreader.GetValue(4)))
                        .PatientNo = CStr(IIf(Oledbreader.IsDBNull(5), "", Oledbreader.GetValue(5)))
                        .FromTime = CDate(IIf(Oledbreader.IsDBNull(9), "", Oledbreader.GetValue(9)))
                        .ToTime = CDate(IIf(Oledbreader.IsDBNull(10), "", Oledbreader.GetValue(10)))
                        .EquipmentName = CStr(IIf(Oledbreader.IsDBNull(11), "", Oledbreader.GetValue(11)))
                        .EquipmentTypeName = CStr(IIf(Oledbreader.IsDBNull(12), "", Oledbreader.GetValue(12)))
                        .ProName = CStr(IIf(Oledbreader.IsDBNull(13), "", Oledbreader.GetValue(13)))
                        .Mobile = CStr(IIf(Oledbreader.IsDBNull(6), "", Oledbreader.GetValue(6)))
                        ' Address1 receives the combined, capitalised two-line address from
                        ' ordinal 14, not the raw PTC_ADD1 column.
                        .Address1 = CStr(IIf(Oledbreader.IsDBNull(14), "", Oledbreader.GetValue(14)))
                        .Email = CStr(IIf(Oledbreader.IsDBNull(15), "", Oledbreader.GetValue(15)))
                        .PTC_CONFIRM = CStr(IIf(Oledbreader.IsDBNull(16), "", Oledbreader.GetValue(16)))
                        .RefDoctorCode = CStr(IIf(Oledbreader.IsDBNull(17), "", Oledbreader.GetValue(17)))
                        .Gender = (CStr(IIf(Oledbreader.IsDBNull(18), "", Oledbreader.GetValue(18))))
                        .RefHospCode = CStr(IIf(Oledbreader.IsDBNull(19), "", Oledbreader.GetValue(19)))
                        .ProcCode = CStr(IIf(Oledbreader.IsDBNull(20), "", Oledbreader.GetValue(20)))
                        .DoCode = CStr(IIf(Oledbreader.IsDBNull(21), "", Oledbreader.GetValue(21)))
                        .Reference = CStr(IIf(Oledbreader.IsDBNull(22), "", Oledbreader.GetValue(22)))
                        .ConfirmationRemarks = CStr(IIf(Oledbreader.IsDBNull(23), "", Oledbreader.GetValue(23)))
                        .SalutationCode = CStr(IIf(Oledbreader.IsDBNull(24), "", Oledbreader.GetValue(24)))
                        .PTC_MARK = CStr(IIf(Oledbreader.IsDBNull(25), "", Oledbreader.GetValue(25)))
                        .EntryDate = CDate(IIf(Oledbreader.IsDBNull(26), "", Oledbreader.GetValue(26)))
                        ' For a NULL EDIT_DATE or PTC_DOB the fallback is Nothing, which CDate
                        ' turns into the default Date value rather than raising.
                        .EditDate = CDate(IIf(Oledbreader.IsDBNull(27), Nothing, Oledbreader.GetValue(27)))
                        .UserCode = CStr(IIf(Oledbreader.IsDBNull(28), "", Oledbreader.GetValue(28)))
                        .DOB = CDate(IIf(Oledbreader.IsDBNull(29), Nothing, Oledbreader.GetValue(29)))
                        ' NULL ages become 0 through the IIf fallback before CInt.
                        .DayAge = CInt(IIf(Oledbreader.IsDBNull(30), 0, Oledbreader.GetValue(30)))
                        .MonthAge = CInt(IIf(Oledbreader.IsDBNull(31), 0, Oledbreader.GetValue(31)))
                        .YearAge = CInt(IIf(Oledbreader.IsDBNull(32), 0, Oledbreader.GetValue(32)))

                    End With
                Loop
            End Using
            _DbConnection.Close()
            Return _ResultDTO
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _DbCommand.Dispose()
            _DbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Marks one booking as cancelled with new remarks and user, stamping EDIT_DATE. When Cancelled
    ''' is not True no statement runs and the function ends without a Return, giving False; on an
    ''' error the transaction is rolled back and False is returned.
    ''' </summary>
    Function CancelAppoinment(ByVal AyurAppDTO As AyurvedaDto) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _ClsDbFunctions As New ClassDbFunctions
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand
        Dim _DBTransaction As OleDb.OleDbTransaction
        Dim _sqlstmt As String = ""
        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            _DBCommand.Connection = _DBConnection
            _DBTransaction = _DBConnection.BeginTransaction
            _DBCommand.Transaction = _DBTransaction
            If AyurAppDTO.Cancelled = True Then
                _sqlstmt = " UPDATE AYURBOOKING "
                _sqlstmt = _sqlstmt & "SET   "
                _sqlstmt = _sqlstmt & "       BOOK_CANCEL    = 'Y', "
                ' Remarks and UserCode are trimmed, so both must be set; BK_SlNo is concatenated
                ' unquoted and compared as a number.
                _sqlstmt = _sqlstmt & "       REMARKS   = '" & SqlText(AyurAppDTO.Remarks.Trim) & "', "
                _sqlstmt = _sqlstmt & "       US_CODE        ='" & SqlText(AyurAppDTO.UserCode.Trim) & "', "
                _sqlstmt = _sqlstmt & "       EDIT_DATE     = SYSDATE "
                _sqlstmt = _sqlstmt & " WHERE  BK_SLNO        =" & AyurAppDTO.BK_SlNo & " "
                _DBCommand.CommandText = _sqlstmt
                _DBCommand.ExecuteNonQuery()
                ' Committing here, inside the If, is the only path that makes the cancellation
                ' permanent.
                _DBTransaction.Commit()
                _DBConnection.Close()
                Return True
            End If


        Catch ex As Exception
            If _DBTransaction IsNot Nothing Then _DBTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists bill lines that can still be linked to a booking on a machine: the bill is not
    ''' cancelled, the line is not yet accepted (BDC_RADACCEPTED NULL or 'N'), and its procedure is
    ''' mapped to the machine with PROCMARKED 'Y'. SLNO numbers the rows by BMC_SLNO descending.
    ''' </summary>
    Function GetBillDetailsForMachineBypatient(ByVal Pt_no As String, ByVal MachineCode As String, Optional ByVal BillNo As String = "") As DataTable


        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand


        Dim _ListOfOrderDTO As New List(Of UserGroupDto)
        Dim _DataTableBill As New DataTable
        Dim _sqlstmt As String = ""

        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            _DBCommand.Connection = _DBConnection
            _sqlstmt = " SELECT  ROW_NUMBER () OVER (ORDER BY  BILLMAST.BMC_SLNO DESC) AS SLNO, "
            _sqlstmt = _sqlstmt & "        BILLMAST.PT_NO, "
            _sqlstmt = _sqlstmt & "       BILLMAST.BMC_SLNO, "
            _sqlstmt = _sqlstmt & "       BILLMAST.BM_NO AS BILLNO, "
            _sqlstmt = _sqlstmt & "       TO_CHAR(BILLMAST.BMD_DATE,'dd/MM/yyyy') AS BILLDATE, "
            _sqlstmt = _sqlstmt & "       (SELECT PDC_DESC "
            _sqlstmt = _sqlstmt & "       FROM PRODESCRIPTION "
            _sqlstmt = _sqlstmt & "        WHERE BILLDETL.PD_CODE = PRODESCRIPTION.PD_CODE) "
            _sqlstmt = _sqlstmt & "       AS PROCNAME, "
            _sqlstmt = _sqlstmt & "        BILLDETL.PD_CODE AS PROCCODE,BILLDETL.BMC_CNT "
            _sqlstmt = _sqlstmt & "       FROM BILLMAST, BILLDETL "
            _sqlstmt = _sqlstmt & "  WHERE     BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "

            ' An empty Pt_no leaves the patient unrestricted, returning matching bill lines of all
            ' patients.
            If Pt_no <> "" Then
                _sqlstmt = _sqlstmt & "  AND BILLMAST.PT_NO = '" & SqlText(Pt_no) & "' "
            End If

            ' BillNo is matched as a substring: "12" matches bill numbers such as B1203 and X0012.
            If BillNo <> "" Then
                _sqlstmt = _sqlstmt & "  AND BILLMAST.BM_NO LIKE '%" & SqlText(BillNo) & "%'"
            End If

            ' Only bills whose BMC_CANCEL is NULL are kept; any value in that column, including
            ' 'N', excludes the bill.
            _sqlstmt = _sqlstmt & "  AND BILLMAST.BMC_CANCEL IS NULL "
            _sqlstmt = _sqlstmt & "  AND NVL(BILLDETL.BDC_RADACCEPTED,'N')='N' "
            _sqlstmt = _sqlstmt & "  AND BILLDETL.PD_CODE IN "
            _sqlstmt = _sqlstmt & "   (SELECT PRODESCRIPTION.PD_CODE "
            _sqlstmt = _sqlstmt & "  FROM PRODESCRIPTION, EQUIPMENT_PROCEDUREMAPPING "
            _sqlstmt = _sqlstmt & "  WHERE PRODESCRIPTION.PD_CODE = "
            _sqlstmt = _sqlstmt & "  EQUIPMENT_PROCEDUREMAPPING.PD_CODE "
            _sqlstmt = _sqlstmt & "  AND EQUIPMENT_PROCEDUREMAPPING.EQ_CODE = '" & SqlText(MachineCode) & "' "
            _sqlstmt = _sqlstmt & "  AND EQUIPMENT_PROCEDUREMAPPING.PROCMARKED = 'Y') "
            _DBCommand.CommandText = _sqlstmt

            Using _oleReader As OleDb.OleDbDataReader = _DBCommand.ExecuteReader()
                _DataTableBill.Load(_oleReader)
            End Using

            _DBConnection.Close()
            Return _DataTableBill

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Records a patient's arrival: sets the booking's mark and status to arrived, links the bill
    ''' serial and count, sets doctor and emergency mark, stamps ARRIVED_TIME, and inserts one
    ''' AYUR_ASSISTTECHS row per technician, all in one transaction. Returns True on commit and
    ''' False after rollback.
    ''' </summary>
    Function MarkAsArrived(ByVal AyurAppDTO As AyurvedaDto) As Boolean

        Dim _AppSettings As New AppSettings
        Dim _DBCommand As New OleDb.OleDbCommand
        Dim _DBTransaction As OleDb.OleDbTransaction
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _sqlstmt As String = ""
        Dim _sIpno As String = ""

        ' As in SaveAyurBooking, the connection and transaction are set up before the Try block,
        ' so a failure there is thrown rather than returned as False.
        _DBConnection.ConnectionString = _AppSettings.GetConnectionString
        _DBConnection.Open()

        _DBCommand.Connection = _DBConnection
        _DBTransaction = _DBConnection.BeginTransaction
        _DBCommand.Transaction = _DBTransaction
        Try
            With AyurAppDTO
                _sqlstmt = "UPDATE AYURBOOKING SET "
                _sqlstmt = _sqlstmt & " PTC_MARK='Y', "
                _sqlstmt = _sqlstmt & " BOOK_STATUS='A', "
                _sqlstmt = _sqlstmt & " BMC_SLNO='" & SqlText(.BMCSlNo) & "', "
                _sqlstmt = _sqlstmt & " ARRIVED_TIME=SYSDATE, "
                _sqlstmt = _sqlstmt & " DO_CODE='" & SqlText(.DoCode) & "', "
                _sqlstmt = _sqlstmt & " BMC_CNT='" & SqlText(.BMC_CNT) & "', "
                _sqlstmt = _sqlstmt & " EMERGENCY_MARK='" & .Emergecy & "' "
                ' BK_SlNo is concatenated unquoted and compared as a number.
                _sqlstmt = _sqlstmt & " WHERE BK_SLNO=" & .BK_SlNo & ""
                _DBCommand.CommandText = _sqlstmt
                _DBCommand.ExecuteNonQuery()
                _sqlstmt = ""
                ' Each technician row is keyed by the item's own BookingSlno, not by the DTO's
                ' BK_SlNo, so the caller must fill BookingSlno on every item; Trim is called on
                ' it, so it must not be Nothing. An empty list inserts no technician rows.
                For Each item As AyurTechnicians In .AyurTechnicianList
                    With item
                        _sqlstmt = "INSERT INTO  AYUR_ASSISTTECHS(BK_SLNO,EM_CODE,US_CODE)  "
                        _sqlstmt = _sqlstmt & " VALUES('" & SqlText(.BookingSlno.Trim) & "', "
                        _sqlstmt = _sqlstmt & " '" & SqlText(.EmpCode) & "', "
                        _sqlstmt = _sqlstmt & " '" & SqlText(.UserCode) & "') "
                        _DBCommand.CommandText = _sqlstmt
                        _DBCommand.ExecuteNonQuery()
                    End With
                Next

            End With
            _DBTransaction.Commit()
            _DBConnection.Close()
            Return True

        Catch ex As Exception
            _DBTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns non-cancelled bookings with their procedure description, ordered by date and start
    ''' time. Filter is trimmed and appended after a single space following the BOOK_CANCEL
    ''' condition, so it must begin with a conjunction such as "AND EQ_CODE = ...".
    ''' </summary>
    Function RetrieveAppoinmentAsDt(ByVal Filter As String) As DataTable


        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand


        Dim _ListOfOrderDTO As New List(Of UserGroupDto)
        Dim _DataTableOrder As New DataTable
        Dim _sqlstmt As String = ""

        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            _DBCommand.Connection = _DBConnection
            _sqlstmt = "  SELECT   "
            _sqlstmt = _sqlstmt & "   BK_SLNO, EQ_CODE, EQ_TYPE_CODE,   "
            _sqlstmt = _sqlstmt & "   REF_DOCODE, RD_CODE, INITCAP(PTC_NAME) PTC_NAME,   "
            _sqlstmt = _sqlstmt & "   PT_NO, PTC_ADD1, PTC_ADD2,   "
            _sqlstmt = _sqlstmt & "   PTC_MOBILE, PTC_EMAIL, PTC_SEX,   "
            _sqlstmt = _sqlstmt & "   SA_CODE,  PTC_DOB, PTN_DAYAGE,   "
            _sqlstmt = _sqlstmt & "   PTN_MONTHAGE, PTN_YEARAGE, PTC_CONFIRM,   "
            _sqlstmt = _sqlstmt & "   REMARKS, RD_NOTES, BOOK_DATE,   "
            _sqlstmt = _sqlstmt & "   BOOK_FRMTIME, BOOK_TOTIME, BOOK_STATUS,   "
            _sqlstmt = _sqlstmt & "   TO_NUMBER(TO_CHAR(BOOK_FRMTIME,'HH24MI')) ApBk_AppNFrom, TO_NUMBER(TO_CHAR(BOOK_TOTIME,'HH24MI')) ApBk_AppNTo, "
            _sqlstmt = _sqlstmt & "   BOOK_CANCEL, IS_DNA, COMPLETED_TIME,   "
            _sqlstmt = _sqlstmt & "   ARRIVED_TIME, BMC_SLNO, RH_CODE,   "
            _sqlstmt = _sqlstmt & "  AYURBOOKING. PG_CODE, ENT_DATE, EDIT_DATE,   "
            _sqlstmt = _sqlstmt & "   AYURBOOKING.US_CODE, PTC_MARK, EMERGENCY_MARK,   "
            _sqlstmt = _sqlstmt & "   ADV_EDDATE, DOD_EDDATE, AYURBOOKING.PD_CODE,   "
            _sqlstmt = _sqlstmt & "   DO_CODE, BC_CODE,AYURBOOKING. OU_CODE,   "
            _sqlstmt = _sqlstmt & "   PROC_COMPLETE_REMARKS,PTC_CONFIRM AS CONFIRMAPP,IP_NO,PDC_DESC  "
            _sqlstmt = _sqlstmt & " FROM AYURBOOKING,prodescription "
            ' PRODESCRIPTION is outer-joined, so bookings without a matching procedure are kept
            ' with a NULL PDC_DESC.
            _sqlstmt = _sqlstmt & " where PRODESCRIPTION.PD_CODE(+)=AYURBOOKING.PD_CODE "
            ' A plain <> comparison excludes rows whose BOOK_CANCEL is NULL as well as 'Y',
            ' because a comparison with NULL is not true; new rows from SaveAyurBooking carry 'N'
            ' and are returned.
            _sqlstmt = _sqlstmt & " and BOOK_CANCEL<>'Y' "
            If Filter.Length > 0 Then
                _sqlstmt = _sqlstmt & " " & Filter.Trim
            End If
            _sqlstmt = _sqlstmt & " order by BOOK_DATE ,BOOK_FRMTIME "
            _DBCommand.CommandText = _sqlstmt
            Using _oleReader As OleDb.OleDbDataReader = _DBCommand.ExecuteReader()
                _DataTableOrder.Load(_oleReader)
            End Using
            _DBConnection.Close()
            Return _DataTableOrder

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the code and capitalised name of active doctors (DOC_STATUS 'Y') whose speciality
    ''' belongs to a department of type 'A', sorted by name. Doctors whose speciality or department
    ''' row is missing are left out by the inner joins.
    ''' </summary>
    Function GetDoctorsForAyurveda() As DataTable

        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand


        Dim _DataTableOrder As New DataTable
        Dim _sqlstmt As String = ""

        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()


            _DBCommand.Connection = _DBConnection

            _sqlstmt = " SELECT  "
            _sqlstmt = _sqlstmt & "    D.DO_CODE,    "
            _sqlstmt = _sqlstmt & "   INITCAP(D.DOC_NAME) DOC_NAME "
            _sqlstmt = _sqlstmt & " FROM    DOCTOR D,SPECIALITY S,DEPARTMENT DP "
            _sqlstmt = _sqlstmt & " WHERE  "
            _sqlstmt = _sqlstmt & "     D.SP_CODE = S.SP_CODE AND "
            _sqlstmt = _sqlstmt & "     DP.DP_CODE = S.DP_CODE AND "
            _sqlstmt = _sqlstmt & "     DP.DPC_DPTYPE = 'A' AND "
            _sqlstmt = _sqlstmt & "     D.DOC_STATUS = 'Y' "
            _sqlstmt = _sqlstmt & " ORDER BY D.DOC_NAME  "

            _DBCommand.CommandText = _sqlstmt
            Using _oleReader As OleDb.OleDbDataReader = _DBCommand.ExecuteReader()
                _DataTableOrder.Load(_oleReader)
            End Using
            _DBConnection.Close()
            Return _DataTableOrder

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns code and name of employees in the department whose DPC_MODULECODE is 'AV', sorted by
    ''' name, optionally narrowed by sFilter.
    ''' </summary>
    Function GetAyurvedaTechnicians(Optional ByVal sFilter As String = "") As DataTable

        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand


        Dim _DataTableOrder As New DataTable
        Dim _sqlstmt As String = ""

        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()

            _DBCommand.Connection = _DBConnection

            _sqlstmt = " SELECT EM_CODE, EMC_NAME "
            _sqlstmt = _sqlstmt & "  FROM EMPMASTER "
            ' The department is found with "=" against a subquery, so exactly one department must
            ' carry module code 'AV'; with none no employees match, and with several Oracle raises
            ' an error and the method returns Nothing.
            _sqlstmt = _sqlstmt & " WHERE DP_CODE = (SELECT DP_CODE "
            _sqlstmt = _sqlstmt & "                    FROM DEPARTMENT "
            _sqlstmt = _sqlstmt & "                   WHERE  NVL(DPC_MODULECODE,'') = 'AV') "
            ' sFilter is matched as a substring of either the code or the name; an empty sFilter
            ' gives LIKE '%%', which matches every non-NULL value.
            _sqlstmt = _sqlstmt & "       AND (EM_CODE LIKE '%" & SqlText(sFilter) & "%' OR EMC_NAME LIKE '%" & SqlText(sFilter) & "%') ORDER BY EMC_NAME ASC"


            _DBCommand.CommandText = _sqlstmt
            Using _oleReader As OleDb.OleDbDataReader = _DBCommand.ExecuteReader()
                _DataTableOrder.Load(_oleReader)
            End Using
            _DBConnection.Close()
            Return _DataTableOrder

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the doctor list with speciality, department, user and salutation details. When the
    ''' hospital is set up as central, the list is further restricted through VW_DOCTOR to doctors
    ''' active for the hospital code HoCode; on error the method logs and throws an exception with a
    ''' fixed message.
    ''' </summary>
    Function GetDatatableAyur(Optional ByVal HoCode As String = "", Optional ByVal sFilterConditions As String = "") As DataTable


        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand


        Dim _ListOfOrderDTO As New List(Of UserGroupDto)
        Dim _DataTableSpeciality As New DataTable
        Dim _CentralHospital As Object
        Dim _sqlstmt As String = ""
        Dim _sqlstmt1 As String = ""
        Dim _Sorting As String = ""

        Try


            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()

            _DBCommand.Connection = _DBConnection


            _sqlstmt = "SELECT A.DO_CODE DoCode, A.DOC_NAME DocName, A.DOC_ALIAS DocShortName, B.SPC_ALIAS SP_ShortName, A.SP_CODE SpCode, B.SPC_DESC DocSpeciality,nvl(E.SAC_ALIAS,'Dr') SalutAlias, "
            _sqlstmt = _sqlstmt & " A.DOC_QUAL DocQualification, A.DOC_CADD1 DocAddress1, A.DOC_CADD2 DocAddress2, A.DOC_CADD3 DocAddress3, A.DOC_CADD4 DocAddress4, "
            _sqlstmt = _sqlstmt & " A.DOC_PHONE DocPhone, A.DOC_MOBILE DocMobile, A.DOC_REGNO DocRegNo, A.DOD_REGDT DocRegDate, (CASE A.DOC_STATUS WHEN 'Y' THEN 'Yes' ELSE 'No' END) Active,"
            _sqlstmt = _sqlstmt & " A.DOD_EDDATE EditDate, A.US_CODE UserCode, C.USC_NAME UserName, C.USC_ALIAS UserShortName,B.DP_CODE DepartmentCode,d.DPC_DESC,d.dpc_HeadDisSummprint,NVL(A.DON_WEBTIMEAPPCOUNT,0) DON_WEBTIMEAPPCOUNT,nvl(A.DOC_NOTINAPPOIMENT,'N') DOC_NOTINAPPOIMENT,A.DT_CODE "
            _sqlstmt = _sqlstmt & " FROM DOCTOR A,SPECIALITY B, USERS C,department d,salutation E"

            ' checks whether the central hospital entry is Y
            _sqlstmt1 = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            ' ExecuteScalar returns the first column of the first row, so only one HOSPITAL row
            ' decides the mode; Convert.ToString turns a NULL result into an empty string, which
            ' is not "Y".
            _DBCommand.CommandText = _sqlstmt1
            _CentralHospital = Convert.ToString(_DBCommand.ExecuteScalar)
            ' The view is added to the FROM list and its join conditions to the WHERE clause only
            ' in central mode; both steps must change together or the query joins the view
            ' unrestricted.
            If _CentralHospital = "Y" Then
                _sqlstmt = _sqlstmt & ",VW_DOCTOR DM"
            End If

            _sqlstmt = _sqlstmt & " WHERE A.SP_CODE= B.SP_CODE And A.US_CODE= C.US_CODE AND b.DP_CODE=d.DP_CODE(+)"
            If _CentralHospital = "Y" Then
                ' The trailing AND is completed by the MH_CODE condition on the next statement,
                ' and a doctor missing from the view for that hospital code is dropped.
                _sqlstmt = _sqlstmt & " AND A.DO_CODE = DM.DO_CODE AND"
                _sqlstmt = _sqlstmt & " DM.MH_CODE='" & SqlText(HoCode) & "'"
                _sqlstmt = _sqlstmt & " AND NVL(DM.DOC_STATUS,'Y')='Y'"
            End If

            ' sFilterConditions is joined with " And ", so it must be a bare condition without a
            ' leading conjunction.
            If sFilterConditions.Length > 0 Then
                _sqlstmt = _sqlstmt & " And " & sFilterConditions
            End If
            ' The salutation outer join is appended after any caller filter, so it applies
            ' whatever filter is passed; a doctor with no salutation gets 'Dr' through NVL in
            ' SalutAlias.
            _sqlstmt = _sqlstmt & " and A.SA_CODE=E.SA_CODE(+)"

            _sqlstmt = _sqlstmt & " order by A.DOC_NAME"

            _DBCommand.CommandText = _sqlstmt
            Using _oleReader As OleDb.OleDbDataReader = _DBCommand.ExecuteReader()
                _DataTableSpeciality.Load(_oleReader)
            End Using
            _DBConnection.Close()
            Return _DataTableSpeciality

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception("Failed to get Doctor list.", ex)

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Finds the active block (BLOCK_CANCEL 'N') on one machine for one date that starts at a given
    ''' clock time, returning its end time both as a date and as "HH24:MI" text in the ToTime
    ''' column.
    ''' </summary>
    Function GetAppSlotBlockingEndTimeForMachine(ByVal stEquipment As String, _
                                        ByVal stDate As String, _
                                        ByVal stStartTime As String _
                                    ) As DataTable
        Dim _Filter As String = ""
        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand


        Dim _DataTableBill As New DataTable
        Dim _sqlstmt As String = ""
        Dim _Sorting As String = ""
        Dim _Counter As Integer = 0

        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            _DBCommand.Connection = _DBConnection


            _sqlstmt = _sqlstmt & "SELECT EQ_BLOCK_NO, "
            _sqlstmt = _sqlstmt & "  EQ_TYPE_CODE, "
            _sqlstmt = _sqlstmt & "  EQ_CODE, "
            _sqlstmt = _sqlstmt & "  EQ_BLOCKDATE, "
            _sqlstmt = _sqlstmt & "  EQ_BLOCKFROMTIME, "
            _sqlstmt = _sqlstmt & "  TO_CHAR(EQ_BLOCKTOTIME,'HH24:MI') ""ToTime"", "
            _sqlstmt = _sqlstmt & "  EQ_BLOCKTOTIME, "
            _sqlstmt = _sqlstmt & "  TO_NUMBER(TO_CHAR(EQ_BLOCKFROMTIME,'HH24MI')) ApBk_AppNFrom, "
            _sqlstmt = _sqlstmt & "  TO_NUMBER(TO_CHAR(EQ_BLOCKTOTIME,'HH24MI')) ApBk_AppNTo, "
            _sqlstmt = _sqlstmt & "  REMARKS, "
            _sqlstmt = _sqlstmt & "  BLOCK_CANCEL, "
            _sqlstmt = _sqlstmt & "  ENT_DATE, "
            _sqlstmt = _sqlstmt & "  EDIT_DATE, "
            _sqlstmt = _sqlstmt & "  US_CODE "
            _sqlstmt = _sqlstmt & "FROM EQUIPMENTBLOCK "

            _sqlstmt = _sqlstmt & "WHERE EQ_CODE                          ='" & SqlText(stEquipment) & "' "
            ' stDate is parsed with the 'dd/MM/yyyy' mask, so it must be day, month and four-digit
            ' year in that order.
            _sqlstmt = _sqlstmt & "AND EQ_BLOCKDATE                       =TO_DATE('" & SqlText(stDate) & "','dd/MM/yyyy') "
            ' The start time is compared as text against TO_CHAR(...,'HH24:MI'), so stStartTime
            ' must be 24-hour and zero-padded: "09:30" matches a 9:30 block, "9:30" does not.
            _sqlstmt = _sqlstmt & "AND TO_CHAR(EQ_BLOCKFROMTIME,'HH24:MI')='" & SqlText(stStartTime) & "' "
            _sqlstmt = _sqlstmt & "AND BLOCK_CANCEL                       ='N'"

            _DBCommand.CommandText = _sqlstmt

            Using _oleReader As OleDb.OleDbDataReader = _DBCommand.ExecuteReader()
                _DataTableBill.Load(_oleReader)
            End Using

            _DBConnection.Close()
            Return _DataTableBill

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a single-column table with PTC_LADOCODE for the given patient number; an unknown
    ''' number yields an empty table.
    ''' </summary>
    Public Function GetPatientDetByPtNo(ByVal PtNo As String) As DataTable


        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand


        Dim _DataTablePatDet As New DataTable
        Dim _sqlstmt As String = ""

        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()

            _DBCommand.Connection = _DBConnection

            _sqlstmt = " select PTC_LADOCODE from patient where pt_no = '" & SqlText(PtNo) & "'  "
            _DBCommand.CommandText = _sqlstmt
            Using _oleReader As OleDb.OleDbDataReader = _DBCommand.ExecuteReader()
                _DataTablePatDet.Load(_oleReader)
            End Using
            _DBConnection.Close()
            Return _DataTablePatDet

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the code and description of each procedure linked to a booking. PRODESCRIPTION is
    ''' inner-joined, so a linked procedure code with no description row is not listed.
    ''' </summary>
    Function GetAyurvedaProcedures(ByVal BkSlno As String) As DataTable

        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand


        Dim _DataTableOrder As New DataTable
        Dim _sqlstmt As String = ""

        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()

            _DBCommand.Connection = _DBConnection


            _sqlstmt = " SELECT "
            _sqlstmt = _sqlstmt & "  AYURPROCEDURES.PD_CODE PDCODE, "
            _sqlstmt = _sqlstmt & "  PRODESCRIPTION.PDC_DESC PROCDNAME "
            _sqlstmt = _sqlstmt & "FROM "
            _sqlstmt = _sqlstmt & "  AYURPROCEDURES, "
            _sqlstmt = _sqlstmt & "  PRODESCRIPTION "
            _sqlstmt = _sqlstmt & "WHERE "
            _sqlstmt = _sqlstmt & "  AYURPROCEDURES.PD_CODE  = PRODESCRIPTION.PD_CODE "
            _sqlstmt = _sqlstmt & "AND AYURPROCEDURES.BK_SLNO='" & SqlText(BkSlno.Trim) & "' "

            _DBCommand.CommandText = _sqlstmt
            Using _oleReader As OleDb.OleDbDataReader = _DBCommand.ExecuteReader()
                _DataTableOrder.Load(_oleReader)
            End Using
            _DBConnection.Close()
            Return _DataTableOrder

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns procedure descriptions and rates for the procedures of non-cancelled bookings,
    ''' optionally for one booking number, with an optional raw SQL fragment appended.
    ''' </summary>
    Function GetProceduresAppslip(ByVal BookNo As String, Optional ByVal _sFilter As String = "") As DataTable
        Dim _Filter As String = ""
        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand


        Dim _DataTableBill As New DataTable
        Dim _sqlstmt As String = ""
        Dim _Sorting As String = ""
        Dim _Counter As Integer = 0

        Try


            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            _DBCommand.Connection = _DBConnection

            _sqlstmt = _sqlstmt & "SELECT PRODESCRIPTION.PDC_DESC, "
            _sqlstmt = _sqlstmt & "  PRODESCRIPTION.PDN_RATE, "
            _sqlstmt = _sqlstmt & "  AYURPROCEDURES.BK_SLNO, "
            _sqlstmt = _sqlstmt & "  AYURPROCEDURES.PD_CODE "
            _sqlstmt = _sqlstmt & "FROM AYURPROCEDURES, "
            _sqlstmt = _sqlstmt & "  PRODESCRIPTION, "
            _sqlstmt = _sqlstmt & "  AYURBOOKING "
            _sqlstmt = _sqlstmt & "WHERE PRODESCRIPTION.PD_CODE            =AYURPROCEDURES.PD_CODE "
            _sqlstmt = _sqlstmt & "AND NVL (AYURBOOKING.BOOK_CANCEL, 'N') <> 'Y' "
            ' This line ends without a trailing space, so any text added after it must begin with
            ' a space, as the BookNo condition does; _sFilter must likewise start with " AND ...".
            _sqlstmt = _sqlstmt & "AND AYURBOOKING.BK_SLNO                 =AYURPROCEDURES.BK_SLNO"


            If (BookNo) <> "" Then
                _sqlstmt = _sqlstmt & " AND AYURBOOKING.BK_SLNO='" & SqlText(BookNo) & "' "
            End If
            If _sFilter <> "" Then
                _sqlstmt = _sqlstmt & _sFilter
            End If
            _DBCommand.CommandText = _sqlstmt
            Using _oleReader As OleDb.OleDbDataReader = _DBCommand.ExecuteReader()
                _DataTableBill.Load(_oleReader)
            End Using

            _DBConnection.Close()
            Return _DataTableBill

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Prepares text for use inside a single-quoted SQL literal by doubling each apostrophe, so
    ''' it's becomes it''s and the quote no longer ends the literal. Nothing comes back as an empty
    ''' string, so callers can concatenate the result without a null check.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return value.Replace("'", "''")
    End Function

End Class
