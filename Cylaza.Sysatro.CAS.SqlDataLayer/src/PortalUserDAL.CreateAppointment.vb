' Checks portal appointment bookings for time clashes and then writes them to an Oracle database.
' CheckAppTimeDuplication asks a database function whether the requested time range clashes and
' returns its integer result. CreateAppointment does not call that check itself, so callers
' wanting clash detection run it first. CreateAppointment works inside one transaction: it takes
' the next booking serial, inserts the booking row and an audit row, commits, and then asks the
' SMS helper to notify the patient. In slot mode it calls GetSessionID to map the start time to a
' session code. Each method opens and disposes its own connection, so no connection or transaction
' is shared between them.
Partial Public Class PortalUserDAL


    ''' <summary>
    ''' The date comes only from ApBk_AppDate, and only the time-of-day parts of ApBk_AppFrom and
    ''' ApBk_AppTo are used. Any failure is logged and rethrown rather than returned as a value.
    ''' </summary>
    Public Function CheckAppTimeDuplication(ByVal apDto As Core.PortalNewPatientDTO, Optional ByVal NewAppFlag As Integer = 1) As Integer
        'Check the app time clash

        Dim retType As Integer
        Dim selectQStr As String
        Dim selectCmd As OleDb.OleDbCommand
        Dim appFromTime, appToTime As String
        Dim objReader As OleDb.OleDbDataReader
        Dim ClsConnection As New AppSettings()
        Dim objConnection As New OleDb.OleDbConnection
        selectCmd = New OleDb.OleDbCommand
        Try
            objConnection.ConnectionString = ClsConnection.GetConnectionString()
            objConnection.Open()

            ' The slot duration is fetched even when it is not needed, so a failure here aborts
            ' the check.
            Dim slotDuration As Integer = GetSheduleSlotDuration(apDto.ApBk_ScheduleSerial)

            appFromTime = apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " " + apDto.ApBk_AppFrom.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
            ' When from and to differ, the range end is the start of the last slot, not the end
            ' time. For example, from 09:00 to 09:30 with a 15-minute slot gives a range of 09:00
            ' to 09:15. Equal times are passed through unchanged.
            If apDto.ApBk_AppFrom = apDto.ApBk_AppTo Then
                appToTime = apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " " + apDto.ApBk_AppTo.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
            Else
                appToTime = apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " " + apDto.ApBk_AppTo.AddMinutes(-1 * slotDuration).ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
            End If


            selectCmd.Connection = objConnection


            ' Only the exact value "N" takes the regular branch. Any other value, including an
            ' empty one, calls the standby function, which receives no session code.
            If apDto.ApBk_AppStandBy = "N" Then

                ' Str puts a leading space before non-negative numbers, which the SQL accepts. The
                ' four nulls fill unused arguments of the function.
                selectQStr = "select F_APPOINT_EXISTS(To_DATE('" + appFromTime + "','dd/MM/yyyy hh24:mi:ss'),  To_DATE('" + appToTime + "','dd/MM/yyyy hh24:mi:ss'), '" & Replace(apDto.ApBk_DoctorCode, "'", "''") & "'," + Str(NewAppFlag) + ", " & Str(apDto.ApBk_AppToken) & ",null,null,null,null,'" & Replace(apDto.ApBk_SessionCode, "'", "''") & "') as ReType from dual"

            Else
                ''if stand by appoint 

                selectQStr = "select F_STANDBYAPPOINT_EXISTS(To_DATE('" + appFromTime + "','dd/MM/yyyy hh24:mi:ss'),  To_DATE('" + appToTime + "','dd/MM/yyyy hh24:mi:ss'), '" & Replace(apDto.ApBk_DoctorCode, "'", "''") & "'," + Str(NewAppFlag) + ", " & Str(apDto.ApBk_AppToken) & ") as ReType from dual"

            End If


            selectCmd.CommandText = selectQStr

            objReader = selectCmd.ExecuteReader()
            Using objReader
                ' The result of Read is not checked. If no row comes back, GetValue throws, and
                ' the catch logs and rethrows the error.
                objReader.Read()

                retType = objReader.GetValue(0)
            End Using

        Catch ex As Exception

            ClsConnection.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
              System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A bare Throw rethrows the original exception with its stack trace, so callers see
            ' the database error itself.
            Throw
        Finally
            selectCmd.Dispose()
            objConnection.Dispose()
        End Try

        Return retType
    End Function

    ''Book a Appointment using the given appointment detail.
    Public Function CreateAppointment(ByVal apDto As Core.PortalNewPatientDTO, Optional ByVal CreateByCopy As Boolean = False, Optional ByVal MoveAppointment As Boolean = False, Optional ByVal _oldAppDto As Core.PortalNewPatientDTO = Nothing, Optional ByVal UpdateContact As String = "") As Core.PortalNewPatientDTO
        ' Values are spliced into the SQL text as literals. Quotes are doubled so each string
        ' value stays inside its literal.
        Dim insertQstr As String = ""
        Dim insertCmd As OleDb.OleDbCommand
        Dim objTrans As OleDb.OleDbTransaction
        Dim ClsConnection As New AppSettings()
        Dim objConnection As New OleDb.OleDbConnection
        Dim objDbFuns As ClassDbFunctions
        insertCmd = New OleDb.OleDbCommand
        objDbFuns = New ClassDbFunctions
        Dim SendingMessageFlag As Boolean = False
        Try
            objConnection.ConnectionString = ClsConnection.GetConnectionString()
            objConnection.Open()
            'Inserts a row into ADVBOOKBLCK table of the database

            insertCmd.Connection = objConnection
            ' Everything from the serial lookup to the audit insert runs in this transaction and
            ' is committed together.
            objTrans = objConnection.BeginTransaction
            insertCmd.Transaction = objTrans


            ' Booking serials are numbered per local hospital code. With no existing rows, nvl
            ' yields 0, so the first booking for a hospital gets serial 1.
            insertQstr = "select nvl(max(BK_SLNO),0)+1 MaxSlNo from advbookblck WHERE LH_CODE='" & Replace(apDto.ApBk_LocalHospitalCode, "'", "''") & "'"

            insertCmd.CommandText = insertQstr

            ' The new serial is stored on the DTO, which is returned to the caller and also used
            ' in the insert below.
            apDto.ApBk_SLNO = insertCmd.ExecuteScalar

            'added new columns
            insertQstr = " INSERT INTO ADVBOOKBLCK ( "
            insertQstr = insertQstr & "             PTD_DATE, DO_CODE, CS_CODE, PT_NO, PTC_ADD1,PTC_MOBILE,PTC_CONTACT, PTC_EMAIL, DON_TOKEN, US_CODE,  "
            insertQstr = insertQstr & "             PTD_DATETIME, PTC_STANDBY, SA_CODE, MH_CODE, PTC_NAME, PTD_TODATETIME, "
            insertQstr = insertQstr & "             PTC_REMARKS, PTC_CONFIRM,BK_SLNO, LH_CODE, ADV_EDDATE,DOD_EDDATE,ADV_FROM,OPDC_CODE,ADC_LOPHONE,ADC_SEX,ADC_LOADD2,"
            insertQstr = insertQstr & " ADC_LOADD3,ADC_LOADD4,ADC_LOPIN,ADC_PRADD1,ADC_PRADD2,ADC_PRADD3,ADC_PRADD4,ADC_PRPIN,ADD_DOB,PUN_SLNO,OC_CODE,RL_CODE,MS_CODE,"
            insertQstr = insertQstr & " RG_CODE,NC_CODE )  "
            ' Each @ token below is swapped by plain text Replace, not bound as a parameter. Every
            ' token therefore needs a name that is not the start of another token's name.
            insertQstr = insertQstr & "VALUES ( @PTD_DATE, @DO_CODE, @CS_CODE, @PT_NO, @PTC_ADD1,@PTC_MOBILE,@PTC_CONTACT, @PTC_EMAIL, @DON_TOKEN, @US_CODE, "
            insertQstr = insertQstr & " @PTD_FROMDATETIME, @PTC_STANDBY, @SA_CODE, @MH_CODE, @PTC_NAME, @PTD_TODATETIME, "
            insertQstr = insertQstr & " @PTC_REMARKS, @PTC_CONFIRM, @BK_SLNO, @LH_CODE, SYSDATE,SYSDATE, 'WP',@OPDC_CODE,@PTC_LOPHONE,@GENDER,@LOADD2,@LOADD3,@LOADD4,"
            insertQstr = insertQstr & " @LOPIN,@PRADD1,@PRADD2,@PRADD3,@PRADD4,@PRPIN,@PDOB,@PUNSLNO,@OCCODE,@RLCODE,@MSCODE,@CITY,@NATIONALITY ) "


            insertQstr = insertQstr.Replace("@PTD_DATE", "to_date('" & apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')")
            insertQstr = insertQstr.Replace("@DO_CODE", "'" & Replace(apDto.ApBk_DoctorCode, "'", "''") & "'")

            If apDto.ApBk_AppMode = Core.HospitalSettingsDto.AppointmentModes.Slot Then
                ' In slot mode the session is looked up from the start time in HH:mm form. If the
                ' lookup fails and returns Nothing, the DTO's own session code is used.
                Dim slotSessionID As String = GetSessionID(apDto.ApBk_AppFrom.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture))
                If slotSessionID Is Nothing Then slotSessionID = Replace(apDto.ApBk_SessionCode, "'", "''")
                insertQstr = insertQstr.Replace("@CS_CODE", "'" & slotSessionID & "'")
            Else
                insertQstr = insertQstr.Replace("@CS_CODE", "'" & Replace(apDto.ApBk_SessionCode, "'", "''") & "'")
            End If

            ' An empty patient number is stored as SQL null instead of an empty string.
            If apDto.ApBk_PtNo.Length > 0 Then
                insertQstr = insertQstr.Replace("@PT_NO", "'" & Replace(apDto.ApBk_PtNo, "'", "''") & "'")
            Else
                insertQstr = insertQstr.Replace("@PT_NO", "null")
            End If

            insertQstr = insertQstr.Replace("@PTC_ADD1", "'" & Replace(apDto.Loadd1, "'", "''") & "'")

            insertQstr = insertQstr.Replace("@PTC_MOBILE", "'" & Replace(apDto.Mobile, "'", "''") & "'")
            ' The mobile number is written to both the mobile and the contact columns.
            insertQstr = insertQstr.Replace("@PTC_CONTACT", "'" & Replace(apDto.Mobile, "'", "''") & "'")

            insertQstr = insertQstr.Replace("@PTC_EMAIL", "'" & Replace(apDto.Email, "'", "''") & "'")
            ' Oracle treats the empty literal '' as null, so the local phone column is always left
            ' null.
            insertQstr = insertQstr.Replace("@PTC_LOPHONE", "''")

            If apDto.ApBk_AppStandBy = "Y" Then
                ' Standby bookings with a token below 749 are shifted up by 749. For example,
                ' token 10 is stored as 759, while token 749 or higher is stored unchanged.
                ' Non-standby tokens are always stored as given.
                If apDto.ApBk_AppToken < 749 Then
                    insertQstr = insertQstr.Replace("@DON_TOKEN", apDto.ApBk_AppToken + 749)
                Else
                    insertQstr = insertQstr.Replace("@DON_TOKEN", apDto.ApBk_AppToken)
                End If
            Else
                insertQstr = insertQstr.Replace("@DON_TOKEN", apDto.ApBk_AppToken)
            End If

            insertQstr = insertQstr.Replace("@US_CODE", "'" & Replace(apDto.UserCode, "'", "''") & "'")


            ' A DateTime with zero ticks is the default, unset value, so a missing start time
            ' becomes SQL null.
            If apDto.ApBk_AppFrom.Ticks = 0 Then
                insertQstr = insertQstr.Replace("@PTD_FROMDATETIME", "null")
            Else
                ' Only hours and minutes are written, so any seconds in the start time are
                ' dropped.
                insertQstr = insertQstr.Replace("@PTD_FROMDATETIME", "to_date('" & apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & apDto.ApBk_AppFrom.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi')")
            End If


            ' An empty standby flag is stored as 'N'.
            If apDto.ApBk_AppStandBy.Length > 0 Then
                insertQstr = insertQstr.Replace("@PTC_STANDBY", "'" & Replace(apDto.ApBk_AppStandBy, "'", "''") & "'")
            Else
                insertQstr = insertQstr.Replace("@PTC_STANDBY", "'N'")
            End If

            insertQstr = insertQstr.Replace("@SA_CODE", "'" & Replace(apDto.Salutation, "'", "''") & "'")

            insertQstr = insertQstr.Replace("@MH_CODE", "'" & Replace(apDto.ApBk_AppHospitalCode, "'", "''") & "'")


            insertQstr = insertQstr.Replace("@PTC_NAME", "'" & Replace(apDto.PtName, "'", "''") & "'")


            ' The end time follows the same rule as the clash check. Equal from and to times are
            ' stored as is; otherwise one slot duration is subtracted. For example, 10:00 with a
            ' 20-minute slot is stored as 09:40.
            If apDto.ApBk_AppTo.Ticks = 0 Then
                insertQstr = insertQstr.Replace("@PTD_TODATETIME", "null")
            Else
                If apDto.ApBk_AppFrom = apDto.ApBk_AppTo Then
                    insertQstr = insertQstr.Replace("@PTD_TODATETIME", "to_date('" & apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & apDto.ApBk_AppTo.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi')")
                Else
                    insertQstr = insertQstr.Replace("@PTD_TODATETIME", "to_date('" & apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & apDto.ApBk_AppTo.AddMinutes(-1 * GetSheduleSlotDuration(apDto.ApBk_ScheduleSerial)).ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi')")
                End If
            End If


            insertQstr = insertQstr.Replace("@PTC_REMARKS", "'" & Replace(apDto.ApBk_AppRemarks, "'", "''") & "'")

            ' An empty confirmation flag defaults to 'N'.
            If apDto.ApBk_AppConfirm.Length > 0 Then
                insertQstr = insertQstr.Replace("@PTC_CONFIRM", "'" & Replace(apDto.ApBk_AppConfirm, "'", "''") & "'")
            Else
                insertQstr = insertQstr.Replace("@PTC_CONFIRM", "'N'")
            End If


            ' The serial is inlined without quotes, so it is written as a numeric literal.
            insertQstr = insertQstr.Replace("@BK_SLNO", apDto.ApBk_SLNO)

            insertQstr = insertQstr.Replace("@LH_CODE", "'" & Replace(apDto.ApBk_LocalHospitalCode, "'", "''") & "'")

            ' The OPD code is trimmed before insertion. An empty code becomes '', which Oracle
            ' stores as null.
            If apDto.ApBk_OPDCode.Length > 0 Then
                insertQstr = insertQstr.Replace("@OPDC_CODE", "'" & Replace(apDto.ApBk_OPDCode.Trim, "'", "''") & "'")
            Else
                insertQstr = insertQstr.Replace("@OPDC_CODE", "''")
            End If

            'added new columns

            insertQstr = insertQstr.Replace("@GENDER", "'" & Replace(apDto.Gender, "'", "''") & "'")
            insertQstr = insertQstr.Replace("@LOADD2", "'" & Replace(apDto.Loadd2, "'", "''") & "'")
            insertQstr = insertQstr.Replace("@LOADD3", "'" & Replace(apDto.Loadd3, "'", "''") & "'")
            insertQstr = insertQstr.Replace("@LOADD4", "'" & Replace(apDto.Loadd4, "'", "''") & "'")
            insertQstr = insertQstr.Replace("@LOPIN", "'" & Replace(apDto.LoPin, "'", "''") & "'")
            insertQstr = insertQstr.Replace("@PRADD1", "'" & Replace(apDto.Pradd1, "'", "''") & "'")
            insertQstr = insertQstr.Replace("@PRADD2", "'" & Replace(apDto.Pradd2, "'", "''") & "'")
            insertQstr = insertQstr.Replace("@PRADD3", "'" & Replace(apDto.Pradd3, "'", "''") & "'")
            insertQstr = insertQstr.Replace("@PRADD4", "'" & Replace(apDto.Pradd4, "'", "''") & "'")
            insertQstr = insertQstr.Replace("@PRPIN", "'" & Replace(apDto.PrPin, "'", "''") & "'")
            insertQstr = insertQstr.Replace("@PDOB", "TO_DATE('" & New ClassDbFunctions().GetDateString(apDto.Dob, "dd/MM/yyyy") & "','dd/MM/yyyy')")
            ' PunSlno is inlined unquoted, so its text must form a valid SQL number literal.
            insertQstr = insertQstr.Replace("@PUNSLNO", "" & apDto.PunSlno & "")
            insertQstr = insertQstr.Replace("@OCCODE", "'" & Replace(apDto.Occupation, "'", "''") & "'")
            insertQstr = insertQstr.Replace("@RLCODE", "'" & Replace(apDto.Religion, "'", "''") & "'")
            insertQstr = insertQstr.Replace("@MSCODE", "'" & Replace(apDto.MaritialStat, "'", "''") & "'")
            insertQstr = insertQstr.Replace("@CITY", "'" & Replace(apDto.City, "'", "''") & "'")
            insertQstr = insertQstr.Replace("@NATIONALITY", "'" & Replace(apDto.Nationality, "'", "''") & "'")


            insertCmd.CommandText = insertQstr

            ' The booking row is inserted first, so a constraint error here stops the method
            ' before any audit row is written.
            insertCmd.ExecuteNonQuery()


            insertQstr = " INSERT INTO APPLOG ( "
            insertQstr = insertQstr & "   APC_MODULE, APD_DATE,  "
            insertQstr = insertQstr & "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
            insertQstr = insertQstr & "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
            insertQstr = insertQstr & "   PT_NO, US_CODE, APC_REASON,  "
            insertQstr = insertQstr & "   DA_CODE)  "
            insertQstr = insertQstr & "VALUES ("
            ' 'WP' matches the ADV_FROM value written into the booking row.
            insertQstr = insertQstr & " 'WP', "
            insertQstr = insertQstr & " SYSDATE , "
            insertQstr = insertQstr & " '" & Replace(apDto.ApBk_DoctorCode, "'", "''") & "', "
            insertQstr = insertQstr & " SYSDATE , "


            ' The action text depends on both flags. MoveAppointment without CreateByCopy falls
            ' through to the plain portal text.
            If CreateByCopy = True And MoveAppointment = True Then
                insertQstr = insertQstr & " 'New Appointment By Moving', "

            ElseIf CreateByCopy = True And MoveAppointment = False Then
                insertQstr = insertQstr & " 'New Appointment By Copying', "

            Else
                insertQstr = insertQstr & " 'New Appointment from PP', "

            End If
            ' This logs the before-value in the form "Slot:dd/MMM/yyyy- From HH:mm-HH:mm". It uses
            ' the raw end time, not the slot-adjusted time stored in the booking row.
            insertQstr = insertQstr & " 'Slot:" & apDto.ApBk_AppDate.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "- From " & apDto.ApBk_AppFrom.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "-" & apDto.ApBk_AppTo.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "', "

            insertQstr = insertQstr & " 'C', "
            insertQstr = insertQstr & " '" & Replace(apDto.PtName.Trim, "'", "''") & "', "
            ' When the patient number is blank after trimming, the token is logged instead, for
            ' example "Token:12".
            insertQstr = insertQstr & " '" & IIf(apDto.ApBk_PtNo.Trim <> "", Replace(apDto.ApBk_PtNo.Trim, "'", "''"), "Token:" & apDto.ApBk_AppToken.ToString()) & "', "
            insertQstr = insertQstr & " '" & Replace(apDto.UserCode, "'", "''") & "' , "

            ' Left takes the first 50 characters of the remarks, and quotes are doubled after
            ' that.
            insertQstr = insertQstr & " '" & Replace(Left(apDto.ApBk_AppRemarks, 50), "'", "''") & "', "
            insertQstr = insertQstr & " ' ') "


            insertCmd.CommandText = insertQstr

            insertCmd.ExecuteNonQuery()

            ' Committing after both inserts means a failed audit insert also undoes the booking
            ' row.
            objTrans.Commit()


            ' The connection is closed before the SMS call, so the booking is already saved
            ' whatever the SMS helper does.
            objConnection.Close()

            SendingMessageFlag = CheckAndSendSMSOnBooking(apDto.Mobile, apDto.PtName, apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture), apDto.ApBk_AppToken, apDto.ApBk_AppFrom.ToString("HH:mm"), apDto.ApBk_DoctorCode, apDto.ApBk_SessionCode, "", "")

            Return apDto


        Catch sqlEx As Exception

            Try
                ' The nested Try keeps a failing rollback from hiding the original error. This
                ' includes the case where objTrans is still Nothing because the failure happened
                ' before BeginTransaction.
                objTrans.Rollback()
            Catch ex As Exception

            End Try

            ClsConnection.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
              System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & sqlEx.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, sqlEx, "", "")

            ' Errors are classified by searching the message for constraint names, and each known
            ' name is turned into a readable message. The original error is kept as the inner
            ' exception.
            If sqlEx.Message.Contains("PR_ADVBOOKBLCK") Then
                Throw New Exception("Primary Key Violation Found.", sqlEx)

            ElseIf sqlEx.Message.Contains("UK_BOOKING") Then
                Throw New Exception("Unique Key Violation Found.", sqlEx)

            ElseIf sqlEx.Message.Contains("UK_BKLH") Then
                Throw New Exception("Booking Number and Local Hospital Code are exists.", sqlEx)

            ElseIf sqlEx.Message.Contains("SAL_PT") Then
                Throw New Exception("Salutation Can't be null.", sqlEx)

            Else

                ' Copy and move callers get the raw database message without an inner exception. A
                ' plain portal booking gets a generic message that wraps the original error.
                If CreateByCopy = True And MoveAppointment = True Then
                    Throw New Exception(sqlEx.Message)

                ElseIf CreateByCopy = True And MoveAppointment = False Then
                    Throw New Exception(sqlEx.Message)

                Else
                    Throw New Exception("Failed to Save Appointment", sqlEx)

                End If
            End If

        Finally
            ' Finally also runs after the Return in the Try block, so the command and connection
            ' are disposed on success too.
            insertCmd.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the session code whose start and end times contain the given "HH:mm" time, or
    ''' Nothing when no session matches or the lookup fails.
    ''' </summary>
    Public Function GetSessionID(ByVal gSlotTime As String) As String
        Dim retType As String
        Dim getSessionIDQStr As String
        Dim selectCmd As OleDb.OleDbCommand
        Dim ClsConnection As New AppSettings()
        Dim objConnection As New OleDb.OleDbConnection
        selectCmd = New OleDb.OleDbCommand
        Dim ConvertedSlotTime As Long
        Try

            ' Removing the colon turns the time into an hhmm number, for example "09:30" becomes
            ' 930. Val returns 0 for text that does not begin with digits.
            ConvertedSlotTime = Val(gSlotTime.Trim.Replace(":", ""))

            objConnection.ConnectionString = ClsConnection.GetConnectionString()
            objConnection.Open()

            'Selects the session code from the database on the basis of the session start and end time.

            selectCmd.Connection = objConnection

            ' BETWEEN is inclusive on both ends, so a time equal to a session's start or end
            ' matches that session. The query covers every row in csession, with no doctor or
            ' hospital filter.
            getSessionIDQStr = "select to_char(CSN_STIME, 'hh24:mi:ss') session_st," & _
                               "   to_char(CSN_ETIME, 'hh24:mi:ss') session_end, csc_desc, " & _
                               " cs_code " & _
                               " from csession " & _
                               " where " & ConvertedSlotTime & " between " & _
                               " TO_NUMBER(to_char(CSN_STIME, 'hh24mi')) and " & _
                               " TO_NUMBER(to_char(CSN_ETIME, 'hh24mi')) order by 1"


            selectCmd.CommandText = getSessionIDQStr
            Using objReader = selectCmd.ExecuteReader

                ' Only the first row is read. When two sessions contain the time, ordering by
                ' start time picks the one that starts earliest.
                objReader.Read()


                ' If Read found no row, or cs_code is null, GetString throws, and the catch turns
                ' that into Nothing.
                retType = objReader.GetString(3)

            End Using

        Catch ex As Exception

            ClsConnection.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
              System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike CheckAppTimeDuplication, this method swallows the error after logging it.
            ' CreateAppointment relies on the Nothing result to fall back to the DTO's session
            ' code.
            retType = Nothing
        Finally
            selectCmd.Dispose()
            objConnection.Dispose()
        End Try

        Return retType
    End Function


End Class
