' Turns a pending visit request into a booking. In one OLE DB transaction it takes the next
' booking serial for the local hospital, inserts the ADVBOOKBLCK row, writes an APPLOG audit row
' and closes the VISITREQMAST request with the new serial. It then commits and asks for a booking
' SMS. SQL values are built as literals by replacing named markers rather than by binding
' parameters, and text values pass through EscapeSqlText first. SaveAminities rewrites a booking's
' amenity rows in its own transaction. Both methods log failures with the current request URL, so
' they expect to run inside an ASP.NET request.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb

Partial Public Class AppointmentDAL


    ''' <summary>
    ''' Sets ApBk_SLNO on apDto and returns that same object on success. slno is the visit request
    ''' serial: it is stored in VRQ_SLNO and closed in VISITREQMAST. Fields read with Length or
    ''' Trim, such as ApBk_PtNo, ApBk_AppStandBy and ApBk_OPDCode, must not be Nothing.
    ''' </summary>
    Public Function CreateAppointmentFromPending(ByVal apDto As AppointmentDto, ByVal slno As String) As AppointmentDto
        Dim _AppSettings As New AppSettings()
        Dim cmd As New OleDbCommand
        Dim trans As OleDbTransaction
        Dim _ClsFunctions As New ClassDbFunctions
        Dim retValue As AppointmentDto

        Dim CN As New OleDbConnection
        Dim command As String = ""
        Dim IsSMSSent As Boolean = False
        Try
            CN.ConnectionString = _AppSettings.GetConnectionString()
            cmd.Connection = CN

            CN.Open()
            ' The booking insert, the audit row and the request update share this transaction, so
            ' they commit or roll back together.
            trans = CN.BeginTransaction
            cmd.Transaction = trans

            'To Insert Booking Details
            command = "select nvl(max(BK_SLNO),0)+1 MaxSlNo from advbookblck WHERE LH_CODE='" & EscapeSqlText(apDto.ApBk_LocalHospitalCode) & "'"
            ' The serial is the highest BK_SLNO for this LH_CODE plus one, and nvl makes it 1 for
            ' a hospital with no bookings. For example, a hospital whose highest serial is 41 gets
            ' 42.
            cmd.CommandText = command
            apDto.ApBk_SLNO = CLng(cmd.ExecuteScalar())


            ' Markers are swapped with String.Replace, which replaces every occurrence. A new
            ' marker must therefore not begin with another marker's full name. Column PTD_DATETIME
            ' takes @PTD_FROMDATETIME, so it does not collide with @PTD_DATE.
            command = " INSERT INTO ADVBOOKBLCK ( "
            command += "             PTD_DATE, DO_CODE, CS_CODE, PT_NO, PTC_ADD1,PTC_MOBILE,PTC_CONTACT, PTC_EMAIL, DON_TOKEN, US_CODE,  "
            command += "             PTD_DATETIME, PTC_STANDBY, SA_CODE, MH_CODE, PTC_NAME, PTD_TODATETIME, "
            command += "             PTC_REMARKS, PTC_CONFIRM,BK_SLNO, LH_CODE, ADV_EDDATE,DOD_EDDATE,ADV_FROM,OPDC_CODE,ADC_LOPHONE,PPN_MEMBERSLNO,PUN_SLNO,ADC_SEX,ADD_DOB,APN_SERIALNO, VRQ_SLNO)  "
            command += "VALUES ( @PTD_DATE, @DO_CODE, @CS_CODE, @PT_NO, @PTC_ADD1,@PTC_MOBILE,@PTC_CONTACT, @PTC_EMAIL, @DON_TOKEN, @US_CODE, "
            command += " @PTD_FROMDATETIME, @PTC_STANDBY, @SA_CODE, @MH_CODE, @PTC_NAME, @PTD_TODATETIME, "
            command += " @PTC_REMARKS, @PTC_CONFIRM, @BK_SLNO, @LH_CODE, SYSDATE,SYSDATE, @ADV_FROM, @OPDC_CODE,@PTC_LOPHONE,@PPN_MEMBERSLNO,@PUN_SLNO,@ADC_SEX,@ADD_DOB,@APN_SERIALNO, @VRQ_SLNO ) "
            ' The invariant culture keeps the day, month and year digits and the slashes in line
            ' with the 'dd/MM/yyyy' mask on any server culture.
            command = command.Replace("@PTD_DATE", "to_date('" & apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')")
            command = command.Replace("@DO_CODE", "'" & EscapeSqlText(apDto.ApBk_DoctorCode) & "'")
            ' In time-based mode, the session code comes from GetSessionID given the start time as
            ' "HH:mm". In other modes, ApBk_SessionCode is used.
            If apDto.ApBk_AppMode = HospitalSettingsDto.AppointmentModes.TimeBased Then
                command = command.Replace("@CS_CODE", "'" & GetSessionID(apDto.ApBk_AppFrom.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture)) & "'")
            Else
                command = command.Replace("@CS_CODE", "'" & EscapeSqlText(apDto.ApBk_SessionCode) & "'")
            End If
            ' An empty patient number is stored as SQL null, not as an empty string.
            If apDto.ApBk_PtNo.Length > 0 Then
                command = command.Replace("@PT_NO", "'" & EscapeSqlText(apDto.ApBk_PtNo) & "'")
            Else
                command = command.Replace("@PT_NO", "null")
            End If
            command = command.Replace("@PTC_ADD1", "'" & EscapeSqlText(apDto.ApBk_PtAddress) & "'")
            command = command.Replace("@PTC_MOBILE", "'" & EscapeSqlText(apDto.ApBk_PtMobile) & "'")
            ' PTC_CONTACT receives the mobile number as well, while the landline goes to
            ' ADC_LOPHONE through @PTC_LOPHONE.
            command = command.Replace("@PTC_CONTACT", "'" & EscapeSqlText(apDto.ApBk_PtMobile) & "'")
            command = command.Replace("@PTC_EMAIL", "'" & EscapeSqlText(apDto.ApBk_PtEmail) & "'")
            command = command.Replace("@PTC_LOPHONE", "'" & EscapeSqlText(apDto.ApBk_PtPhone) & "'")

            ' Standby tokens below 749 are shifted up by 749, so token 5 is stored as 754. Tokens
            ' of 749 or more, and all non-standby tokens, are stored unchanged as an unquoted
            ' number.
            If apDto.ApBk_AppStandBy = "Y" Then
                If apDto.ApBk_AppToken < 749 Then
                    command = command.Replace("@DON_TOKEN", (apDto.ApBk_AppToken + 749))
                Else
                    command = command.Replace("@DON_TOKEN", apDto.ApBk_AppToken)
                End If
            Else
                command = command.Replace("@DON_TOKEN", apDto.ApBk_AppToken)
            End If
            command = command.Replace("@US_CODE", "'" & EscapeSqlText(apDto.UserCode) & "'")
            ' Zero ticks is the default Date value, meaning no start time was set, and gives NULL.
            ' Only the HH:mm of ApBk_AppFrom is used, joined to the appointment date.
            If apDto.ApBk_AppFrom.Ticks = 0 Then
                command = command.Replace("@PTD_FROMDATETIME", "null")
            Else
                command = command.Replace("@PTD_FROMDATETIME", "to_date('" & apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & apDto.ApBk_AppFrom.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi')")
            End If
            ' A blank standby flag defaults to 'N'. The confirm flag below follows the same rule.
            If apDto.ApBk_AppStandBy.Length > 0 Then
                command = command.Replace("@PTC_STANDBY", "'" & EscapeSqlText(apDto.ApBk_AppStandBy) & "'")
            Else
                command = command.Replace("@PTC_STANDBY", "'" & "N" & "'")
            End If
            command = command.Replace("@SA_CODE", "'" & EscapeSqlText(apDto.ApBk_PtSalutationCode) & "'")
            command = command.Replace("@MH_CODE", "'" & EscapeSqlText(apDto.ApBk_AppHospitalCode) & "'")
            command = command.Replace("@PTC_NAME", "'" & EscapeSqlText(apDto.ApBk_PtName) & "'")
            ' The end time is NULL when unset and stored as is when it equals the start. Otherwise
            ' it is moved back by the minutes that GetSheduleSlotDuration returns. For example,
            ' 09:00 to 09:30 with 15 stores 09:15.
            If apDto.ApBk_AppTo.Ticks = 0 Then
                command = command.Replace("@PTD_TODATETIME", "null")
            ElseIf apDto.ApBk_AppTo = (apDto.ApBk_AppFrom) Then
                command = command.Replace("@PTD_TODATETIME", "to_date('" & apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & apDto.ApBk_AppTo.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi')")
            Else
                command = command.Replace("@PTD_TODATETIME", "to_date('" & apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & apDto.ApBk_AppTo.AddMinutes(-1 * GetSheduleSlotDuration(apDto.ApBk_ScheduleSerial)).ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi')")
            End If
            command = command.Replace("@PTC_REMARKS", "'" & EscapeSqlText(apDto.ApBk_AppRemarks) & "'")
            If apDto.ApBk_AppConfirm.Length > 0 Then
                command = command.Replace("@PTC_CONFIRM", "'" & EscapeSqlText(apDto.ApBk_AppConfirm) & "'")
            Else
                command = command.Replace("@PTC_CONFIRM", "'" & "N" & "'")
            End If
            ' This is the serial read at the start. It is written unquoted here and reused in the
            ' VISITREQMAST update.
            command = command.Replace("@BK_SLNO", CStr(apDto.ApBk_SLNO))
            command = command.Replace("@LH_CODE", "'" & EscapeSqlText(apDto.ApBk_LocalHospitalCode) & "'")
            ' A blank source module, after trimming, is stored as 'WP'.
            If apDto.ApBk_AppFromModule.Trim.Length > 0 Then
                command = command.Replace("@ADV_FROM", "'" & EscapeSqlText(apDto.ApBk_AppFromModule.Trim) & "'")
            Else
                command = command.Replace("@ADV_FROM", "'" & "WP" & "'")
            End If
            If apDto.ApBk_OPDCode.Length > 0 Then
                command = command.Replace("@OPDC_CODE", "'" & EscapeSqlText(apDto.ApBk_OPDCode.Trim) & "'")
            Else
                ' Oracle treats '' as NULL, so this fallback and the other '' fallbacks below
                ' store NULL.
                command = command.Replace("@OPDC_CODE", "''")
            End If

            ' The member serial is inserted as an unquoted literal, so it must be a number or
            ' blank.
            If apDto.MemberSlno.ToString.Trim.Length > 0 Then
                command = command.Replace("@PPN_MEMBERSLNO", "" & apDto.MemberSlno.ToString.Trim & "")
            Else
                command = command.Replace("@PPN_MEMBERSLNO", "''")
            End If

            ' PUN_SLNO takes PortalUserCode only when the trimmed patient number is not exactly 10
            ' characters long. With a 10-character patient number, it is always ''.
            If apDto.ApBk_PtNo.Trim.Length <> 10 Then
                If apDto.PortalUserCode.ToString.Trim.Length > 0 Then
                    command = command.Replace("@PUN_SLNO", "" & apDto.PortalUserCode.ToString.Trim & "")
                Else
                    command = command.Replace("@PUN_SLNO", "''")
                End If
            Else
                command = command.Replace("@PUN_SLNO", "''")
            End If

            If apDto.AppBk_Gender.Trim.Length > 0 Then
                command = command.Replace("@ADC_SEX", "'" & EscapeSqlText(apDto.AppBk_Gender.ToString.Trim) & "'")
            Else
                command = command.Replace("@ADC_SEX", "''")
            End If

            ' A date of birth is written only when one was set, using the same dd/MM/yyyy mask on
            ' both sides of TO_DATE.
            If apDto.AppBk_Dob.Ticks > 0 Then
                Dim _clsfuns As New ClassDbFunctions
                command = command.Replace("@ADD_DOB", "TO_DATE('" & _clsfuns.GetDateString(apDto.AppBk_Dob, "dd/MM/yyyy") & "','dd/MM/yyyy')")
            Else
                command = command.Replace("@ADD_DOB", "''")
            End If

            ' ApnSerialNo is inserted unquoted, so it must form a valid number literal.
            command = command.Replace("@APN_SERIALNO", apDto.ApnSerialNo)

            ' The request serial is quoted as text, here and in the WHERE clause of the later
            ' update.
            command = command.Replace("@VRQ_SLNO", "'" & EscapeSqlText(slno) & "'")

            cmd.CommandText = command
            cmd.ExecuteNonQuery()

            'To Store a Track log of the below operation

            command = " INSERT INTO APPLOG ( "
            ' The audit row stores the doctor code as the document number and a slot text such as
            ' "Slot:<date>- From 09:00-09:30" as the before value. That slot text uses the raw
            ' ApBk_AppTo, not the end time adjusted for the booking row.
            command += "   APC_MODULE, APD_DATE,  "
            command += "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
            command += "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
            command += "   PT_NO, US_CODE, APC_REASON,  "
            command += "   DA_CODE)  "
            command += "VALUES ("
            command += " 'WP', "
            command += " SYSDATE , "
            command += " '" & EscapeSqlText(apDto.ApBk_DoctorCode) & "', "
            command += " SYSDATE , "
            command += " 'New Appointment', "
            command += " 'Slot:" & apDto.ApBk_AppDate.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "- From " & apDto.ApBk_AppFrom.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "-" & apDto.ApBk_AppTo.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "', "
            command += " 'C', "
            command += " '" & EscapeSqlText(apDto.ApBk_PtName.Trim) & "', "
            ' With no patient number, the log gets "Token:" plus the token, for example
            ' "Token:12". IIf evaluates both branches either way.
            command = command & " '" & IIf(Not apDto.ApBk_PtNo.Trim = "", EscapeSqlText(apDto.ApBk_PtNo.Trim), "Token:" + apDto.ApBk_AppToken.ToString) & "', "
            command = command & " '" & EscapeSqlText(apDto.UserCode) & "' , "
            ' Left keeps at most the first 50 characters of the remarks, and shorter remarks pass
            ' whole.
            command = command & " '" & EscapeSqlText(Left(apDto.ApBk_AppRemarks, 50)) & "', "
            command += " ' ') "

            cmd.CommandText = command
            cmd.ExecuteNonQuery()

            'Update visitreqmast 
            command = " UPDATE VISITREQMAST SET"
            ' Closes the request and stores the booking serial in VSN_BKSLNO. A serial with no
            ' matching request updates no row and the booking still commits.
            command += "   VRC_CLOSE='Y',  "
            command = command & "   US_CODE='" & EscapeSqlText(apDto.UserCode) & "',  "
            command += "   VRD_CLOSEDDATE=SYSDATE,  "
            command = command & "   VSN_BKSLNO=" & CStr(apDto.ApBk_SLNO) & "  "
            command = command & "  WHERE VRQ_SLNO='" & EscapeSqlText(slno) & "'"
            cmd.CommandText = command
            cmd.ExecuteNonQuery()


            ' The commit comes only after all three statements succeed, and the connection is
            ' closed before the SMS step.
            trans.Commit()
            CN.Close()
            ' The SMS call runs after the commit, so its result cannot undo the booking. An
            ' exception from it still reaches the Catch below.
            IsSMSSent = CheckAndSendSMSOnBooking(apDto.ApBk_PtMobile, apDto.ApBk_PtName, apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture), apDto.ApBk_AppToken, apDto.ApBk_AppFrom.ToString("HH:mm"), apDto.ApBk_DoctorCode, apDto.ApBk_AppHospitalCode, "", apDto.ApBk_ApproxTime)
            retValue = apDto
        Catch ex As Exception

            ' The rollback has its own Try, so a failed rollback does not skip the logging and the
            ' constraint checks that follow.
            Try
                trans.Rollback()
                _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Catch oExcp As Exception
            End Try
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' The message is matched against constraint names in order, and the first match is
            ' rethrown wrapping the original. Any other error is only logged, and the method
            ' returns Nothing.
            If ex.Message.Contains("PR_ADVBOOKBLCK") Then
                Throw New Exception("Primary Key Violation Found.", ex)
            End If
            If ex.Message.Contains("UK_BOOKING") Then
                Throw New Exception("Unique Key Violation Found.", ex)
            End If
            If ex.Message.Contains("UK_BKLH") Then
                Throw New Exception("Booking Number and Local Hospital Code are exists.", ex)
            End If
            If ex.Message.Contains("SAL_PT") Then
                Throw New Exception("Salutation Can't be null.", ex)
            End If
        Finally
            cmd.Dispose()
            CN.Dispose()
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Replaces a booking's amenity set in one transaction. It returns True after the commit, or
    ''' False after a logged failure.
    ''' </summary>
    Public Function SaveAminities(ByVal apDto As AppointmentDto) As Boolean
        Dim CN As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim _AppSettings As New AppSettings()
        Dim trans As OleDbTransaction
        Dim strSQL As String = ""
        Dim blnRet As Boolean
        Try

            CN.ConnectionString = _AppSettings.GetConnectionString()
            CN.Open()
            cmd.Connection = CN
            trans = CN.BeginTransaction
            cmd.Transaction = trans
            With apDto
                ' The delete runs first, so the inserts form the complete new set. An empty
                ' ListAminitiesDto leaves the booking with no amenities.
                strSQL = " delete from APPOINTMENTAMINITIES  where APPOINTMENTAMINITIES.BK_SLNO='" & .ApBk_SLNO & "' and APPOINTMENTAMINITIES.MH_CODE='" & EscapeSqlText(.ApBk_AppHospitalCode.Trim) & "' "
                cmd.CommandText = strSQL
                cmd.ExecuteNonQuery()
                Dim AminitiesDto As Core.AminitiesDto
                For Each AminitiesDto In .ListAminitiesDto
                    strSQL = " INSERT INTO APPOINTMENTAMINITIES (BK_SLNO, "
                    strSQL += "                                  MH_CODE, "
                    strSQL += "                                  AM_CODE, "
                    strSQL += "                                  US_CODE, "
                    strSQL += "                                  AMD_EDDATE) "
                    strSQL += "     VALUES ( "
                    strSQL += "     '" & .ApBk_SLNO & "',"
                    strSQL += "     '" & EscapeSqlText(.ApBk_AppHospitalCode.Trim) & "',"
                    strSQL += "     '" & EscapeSqlText(AminitiesDto.AmCode.Trim) & "', "
                    strSQL += "     '" & EscapeSqlText(.UserCode.Trim) & "', "
                    strSQL += "     sysdate ) "
                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()
                Next
            End With

            trans.Commit()
            CN.Close()
            blnRet = True
        Catch ex As Exception
            ' trans is Nothing when the failure happens before BeginTransaction, for example when
            ' the connection cannot open.
            If trans IsNot Nothing Then trans.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            blnRet = False
        Finally
            cmd.Dispose()
            CN.Dispose()
        End Try
        Return blnRet
    End Function

    ''' <summary>
    ''' Doubles each single quote so a value fits inside a quoted SQL literal, for example it's
    ''' becomes it''s. Nothing stays Nothing, which VB concatenation treats as empty text.
    ''' </summary>
    Private Shared Function EscapeSqlText(ByVal value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace("'", "''")
    End Function

End Class
