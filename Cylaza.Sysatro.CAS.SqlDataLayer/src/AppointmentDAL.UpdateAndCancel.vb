' Changes or cancels a booking row in ADVBOOKBLCK inside a transaction, and writes an APPLOG row
' in the same transaction so the two commit or fail together. UpdateAppointment rewrites the
' booking's contact details, times and flags, can copy the contact details to the PATIENT row, and
' returns Nothing after rolling back on any failure. CancelAppointment first calls
' CheckArrivedStatus, which uses its own connection, to see whether a live visit has progressed.
' If the visit has progressed it throws; otherwise it marks the booking cancelled and can send an
' SMS after the commit. Every statement is built by swapping @ markers in the SQL text for
' literals with single quotes doubled, so no OleDb parameters are bound.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.IO

Imports Cylaza.Sysatro.CAS.Core


Partial Public Class AppointmentDAL

    ''' <summary>
    ''' Overwrites the booking keyed by BK_SLNO and LH_CODE and logs the edit. It returns the same
    ''' apDto on commit, or Nothing after rollback and logging.
    ''' </summary>
    Public Function UpdateAppointment(ByVal apDto As AppointmentDto, Optional UpdateContact As String = "") As AppointmentDto
        Dim appSettings As New AppSettings()

        Dim oleConnection As New OleDbConnection()
        Dim oleCommand As New OleDbCommand()
        Dim sqlQuery As String = ""
        Dim trnUpdate As OleDbTransaction = Nothing
        Try
            oleConnection.ConnectionString = appSettings.GetConnectionString()
            oleConnection.Open()
            oleCommand.Connection = oleConnection
            ' The transaction starts before the first statement, so the update, the log row, the
            ' patient update and the amenities step commit or roll back as one unit on this
            ' connection.
            trnUpdate = oleConnection.BeginTransaction()
            oleCommand.Transaction = trnUpdate

            ' The @ names are plain text markers that the String.Replace calls below substitute.
            ' Each value is wrapped in quotes with single quotes doubled, so O'Neil becomes
            ' 'O''Neil'.
            sqlQuery = " UPDATE ADVBOOKBLCK SET "
            sqlQuery += " PTC_MOBILE = @PTC_MOBILE,  PTC_EMAIL= @PTC_EMAIL,  PTC_CONTACT = @PTC_CONTACT, "
            sqlQuery += " PTD_DATETIME=@PTD_FROMDATETIME, PTD_TODATETIME = @PTD_TODATETIME , "
            sqlQuery += " PTC_REMARKS = @PTC_REMARKS, PTC_CONFIRM = @PTC_CONFIRM, SA_CODE = @SA_CODE , "
            sqlQuery += " ADV_EDDATE = SYSDATE , DOD_EDDATE = SYSDATE, OPDC_CODE = @OPDC_CODE,  "
            sqlQuery += " ADC_LOPHONE = @PTC_LOPHONE,PTC_NAME=@PTC_NAME,US_CODE=@US_CODE ,ADD_DOCREQDT=@ADD_DOCREQDT , "
            sqlQuery += "  AG_CODE =@AG_CODE  ,IS_CODE =@IS_CODE,PTC_BYSTANDERMOBILE = @PTC_BYSTANDERMOBILE ,ADC_REALTIMETOKENSTATUS=@ADC_REALTIMETOKENSTATUS,"
            sqlQuery += " ADC_TELECONSULT=@ADC_TELECONSULT,ADC_APPTYPE=@ADC_APPTYPE,PT_NO=@PT_NO "
            sqlQuery += " WHERE  BK_SLNO = @BK_SLNO AND LH_CODE= @LH_CODE  "

            sqlQuery = sqlQuery.Replace("@PTC_MOBILE", "'" & Replace(apDto.ApBk_PtMobile, "'", "''") & "'")
            sqlQuery = sqlQuery.Replace("@PTC_CONTACT", "'" & Replace(apDto.ApBk_PtMobile, "'", "''") & "'")

            sqlQuery = sqlQuery.Replace("@PTC_EMAIL", "'" & Replace(apDto.ApBk_PtEmail, "'", "''") & "'")
            sqlQuery = sqlQuery.Replace("@PTC_LOPHONE", "'" & Replace(apDto.ApBk_PtPhone, "'", "''") & "'")
            sqlQuery = sqlQuery.Replace("@PTC_NAME", "'" & Replace(apDto.ApBk_PtName, "'", "''") & "'")
            sqlQuery = sqlQuery.Replace("@SA_CODE", "'" & Replace(apDto.ApBk_PtSalutationCode, "'", "''") & "'")

            ' A Ticks value of zero is the default Date and is written as null. Otherwise the day
            ' comes from ApBk_AppDate and only the hour and minute come from ApBk_AppFrom.
            If apDto.ApBk_AppFrom.Ticks = 0 Then
                sqlQuery = sqlQuery.Replace("@PTD_FROMDATETIME", "null")
            Else
                sqlQuery = sqlQuery.Replace("@PTD_FROMDATETIME", "to_date('" & apDto.ApBk_AppDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " " & apDto.ApBk_AppFrom.ToString("HH:mm", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi')")
            End If
            ' When AppTo differs from AppFrom, one slot length from GetSheduleSlotDuration is
            ' subtracted, so AppTo 10:30 with a 15-minute slot stores 10:15. An AppTo equal to
            ' AppFrom is stored unchanged, on ApBk_AppDate's day.
            If apDto.ApBk_AppTo.Ticks = 0 Then
                sqlQuery = sqlQuery.Replace("@PTD_TODATETIME", "null")
            ElseIf apDto.ApBk_AppTo = apDto.ApBk_AppFrom Then
                sqlQuery = sqlQuery.Replace("@PTD_TODATETIME", "to_date('" & apDto.ApBk_AppDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " " & apDto.ApBk_AppTo.ToString("HH:mm", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi')")
            Else
                sqlQuery = sqlQuery.Replace("@PTD_TODATETIME", "to_date('" & apDto.ApBk_AppDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " " & apDto.ApBk_AppTo.AddMinutes(-1 * GetSheduleSlotDuration(apDto.ApBk_ScheduleSerial)).ToString("HH:mm", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi')")
            End If

            sqlQuery = sqlQuery.Replace("@PTC_REMARKS", "'" & Replace(apDto.ApBk_AppRemarks, "'", "''") & "'")
            ' An empty confirm flag defaults to N. A Nothing value throws on Length and ends in
            ' the catch, which rolls back.
            If apDto.ApBk_AppConfirm.Length > 0 Then
                sqlQuery = sqlQuery.Replace("@PTC_CONFIRM", "'" & Replace(apDto.ApBk_AppConfirm, "'", "''") & "'")
            Else
                sqlQuery = sqlQuery.Replace("@PTC_CONFIRM", "'N'")
            End If
            If apDto.ApBk_AppStandBy.Length > 0 Then
                sqlQuery = sqlQuery.Replace("@PTC_STANDBY", "'" & Replace(apDto.ApBk_AppStandBy, "'", "''") & "'")
            Else
                sqlQuery = sqlQuery.Replace("@PTC_STANDBY", "'N'")
            End If
            ' An empty or Nothing OPD code is written as '', which Oracle stores as null.
            If Not String.IsNullOrEmpty(apDto.ApBk_OPDCode) Then
                sqlQuery = sqlQuery.Replace("@OPDC_CODE", "'" & Replace(apDto.ApBk_OPDCode, "'", "''") & "'")
            Else
                sqlQuery = sqlQuery.Replace("@OPDC_CODE", "''")
            End If

            sqlQuery = sqlQuery.Replace("@US_CODE", "'" & Replace(apDto.UserCode, "'", "''") & "'")
            ' BK_SLNO is inserted without quotes, as a number.
            sqlQuery = sqlQuery.Replace("@BK_SLNO", apDto.ApBk_SLNO)
            sqlQuery = sqlQuery.Replace("@LH_CODE", "'" & Replace(apDto.ApBk_LocalHospitalCode, "'", "''") & "'")
            If Not IsNothing(apDto.AppBk_DocReqDate) Then
                sqlQuery = sqlQuery.Replace("@ADD_DOCREQDT", "TO_DATE('" & (New ClassDbFunctions()).GetDateString(apDto.AppBk_DocReqDate, "dd/MM/yyyy") & "','dd/MM/yyyy')")
            Else
                sqlQuery = sqlQuery.Replace("@ADD_DOCREQDT", "''")
            End If

            ' These Trim calls throw on a Nothing value, which sends control to the catch and
            ' rolls the update back.
            sqlQuery = sqlQuery.Replace("@AG_CODE", "'" & Replace(apDto.AppBk_AG_CODE.Trim(), "'", "''") & "'")
            sqlQuery = sqlQuery.Replace("@IS_CODE", "'" & Replace(apDto.AppBk_IS_CODE.Trim(), "'", "''") & "'")
            sqlQuery = sqlQuery.Replace("@PTC_BYSTANDERMOBILE", "'" & Replace(apDto.ApBk_ByStanderContact.Trim(), "'", "''") & "'")
            sqlQuery = sqlQuery.Replace("@ADC_REALTIMETOKENSTATUS", "'" & Replace(apDto.ApBk_EnableTokenStatus, "'", "''") & "'")
            sqlQuery = sqlQuery.Replace("@ADC_TELECONSULT", "'" & Replace(apDto.ApBk_Appteleconsultation, "'", "''") & "'")
            sqlQuery = sqlQuery.Replace("@ADC_APPTYPE", "'" & Replace(apDto.sBookingType, "'", "''") & "'")
            sqlQuery = sqlQuery.Replace("@PT_NO", "'" & Replace(apDto.ApBk_PtNo, "'", "''") & "'")
            oleCommand.CommandText = sqlQuery
            oleCommand.ExecuteNonQuery()

            ' The log row is part of the same transaction, so a failed insert also undoes the
            ' booking update. APC_BEFORE records the new slot as day/month-name/year, then From
            ' with the start and end in 24-hour time.
            sqlQuery = " INSERT INTO APPLOG ( "
            sqlQuery &= "   APC_MODULE, APD_DATE,  "
            sqlQuery &= "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
            sqlQuery &= "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
            sqlQuery &= "   PT_NO, US_CODE, APC_REASON,  "
            sqlQuery &= "   DA_CODE)  "
            sqlQuery &= "VALUES ("
            sqlQuery &= " 'WP', "
            sqlQuery &= " SYSDATE , "
            sqlQuery &= " '" & Replace(apDto.ApBk_DoctorCode, "'", "''") & "', "
            sqlQuery &= " SYSDATE , "
            sqlQuery &= " 'Appointment Edited', "
            sqlQuery &= " 'Changed To Slot: " & apDto.ApBk_AppDate.ToString("dd/MMM/yyyy", CultureInfo.InvariantCulture) & "- From " & apDto.ApBk_AppFrom.ToString("HH:mm", CultureInfo.InvariantCulture) & "-" & apDto.ApBk_AppTo.ToString("HH:mm", CultureInfo.InvariantCulture) & "', "
            sqlQuery &= " 'C', "
            sqlQuery &= " '" & Replace(apDto.ApBk_PtName.Trim(), "'", "''") & "', "
            ' When the patient number is blank, the PT_NO column gets Token: followed by the
            ' token, for example Token:7.
            sqlQuery &= " '" & IIf(apDto.ApBk_PtNo.Trim() <> "", Replace(apDto.ApBk_PtNo.Trim(), "'", "''"), "Token:" & apDto.ApBk_AppToken.ToString()) & "', "
            sqlQuery &= " '" & Replace(apDto.UserCode.Trim(), "'", "''") & "' , "
            ' Left keeps at most the first 50 characters of the remark before the quotes are
            ' doubled.
            sqlQuery &= " '" & Replace(Left(apDto.ApBk_AppCancelRemark, 50), "'", "''") & "', "
            sqlQuery &= " ' ') "

            oleCommand.CommandText = sqlQuery
            oleCommand.ExecuteNonQuery()

            ' Only the exact string Y copies the mobile, landline and email to the PATIENT row
            ' that matches ApBk_PtNo.
            If UpdateContact = "Y" Then
                sqlQuery = " UPDATE PATIENT "
                sqlQuery &= "   SET PTC_MOBILE = '" & Replace(apDto.ApBk_PtMobile, "'", "''") & "', PTC_LOPHONE = '" & Replace(apDto.ApBk_PtPhone, "'", "''") & "',PTC_EMAIL='" & Replace(apDto.ApBk_PtEmail, "'", "''") & "' "
                sqlQuery &= " WHERE PT_NO = '" & Replace(apDto.ApBk_PtNo, "'", "''") & "' "
                oleCommand.CommandText = sqlQuery
                oleCommand.ExecuteNonQuery()
            End If
            ' A False result from SaveAminities becomes an exception, so the catch rolls back
            ' everything done on this connection.
            If apDto.ListAminitiesDto.Count > 0 Then
                If Not SaveAminities(apDto) Then
                    Throw New Exception("Failed to save aminities")
                End If
            End If

            trnUpdate.Commit()
            oleConnection.Close()
            Return apDto
        Catch exp As Exception
            ' trnUpdate is still Nothing if opening the connection failed, so the rollback is
            ' skipped in that case. Failures here end as a Nothing result, whereas
            ' CancelAppointment rethrows them.
            If trnUpdate IsNot Nothing Then trnUpdate.Rollback()
            appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            oleCommand.Dispose()
            oleConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Cancels a booking unless its visit has moved past a state the check allows, logs the
    ''' cancellation, and can send an SMS after the commit. Any failure is logged and rethrown,
    ''' wrapped with the text Appointment cannot be cancelled.
    ''' </summary>
    Public Function CancelAppointment(ByVal apDto As AppointmentDto, Optional ByVal SendSms As String = "Y") As Boolean
        Dim appSettings As New AppSettings()
        Dim oAppointmentDAL As New AppointmentDAL
        Dim oleConnection As New OleDbConnection()
        Dim oleCommand As New OleDbCommand()
        Dim sqlQuery As String = ""
        Dim trnUpdate As OleDbTransaction = Nothing
        Dim returnValue As Boolean = False
        Try
            oleConnection.ConnectionString = appSettings.GetConnectionString()
            oleConnection.Open()
            oleCommand.Connection = oleConnection
            trnUpdate = oleConnection.BeginTransaction()
            oleCommand.Transaction = trnUpdate

            ' The check runs through a new AppointmentDAL on its own connection, outside this
            ' transaction. An empty result means no matching visit row, and the cancel goes ahead.
            ' NV means the check itself failed, and it blocks the cancel just like the visit
            ' codes.
            Dim sArrivedStatus As String = oAppointmentDAL.CheckArrivedStatus(apDto).ToUpper()

            If sArrivedStatus = "V" Then
                Throw New Exception(apDto.ApBk_PtName.Trim & " is already arrived.")
            ElseIf sArrivedStatus = "A" Then
                Throw New Exception(apDto.ApBk_PtName.Trim & "'s treatments are started.")
            ElseIf sArrivedStatus = "S" Then
                Throw New Exception(apDto.ApBk_PtName.Trim & " is consulting with doctor.")
            ElseIf sArrivedStatus = "C" Then
                Throw New Exception(apDto.ApBk_PtName.Trim & " was consulted with doctor.")
            ElseIf sArrivedStatus = "O" Then
                Throw New Exception(apDto.ApBk_PtName.Trim & "'s bills are generated.")
            ElseIf sArrivedStatus = "NV" Then
                Throw New Exception("Visit status of " & apDto.ApBk_PtName.Trim & " could not be verified.")
            End If

            sqlQuery = " UPDATE ADVBOOKBLCK  "
            sqlQuery &= "SET ADC_CANCEL = @ADC_CANCEL,  "
            sqlQuery &= "ADV_EDDATE     = SYSDATE,  "
            sqlQuery &= "PTD_DATE       = @PTD_DATE, "
            sqlQuery &= "ADV_CANCELREMARK    = @ADV_CANCELREMARK, "
            sqlQuery &= "ADC_CANCELEDUSER = @ADV_CANCELEDUSER, "
            sqlQuery &= " ADC_CANCELEDDATE = SYSDATE "
            ' Because of the NVL guard, a booking that is already cancelled matches no row. The
            ' affected count is not read, so the log insert still runs and True is still returned.
            sqlQuery &= " WHERE  NVL(ADC_CANCEL,'N')='N' and BK_SLNO= @BK_SLNO and LH_CODE= @LH_CODE "

            sqlQuery = sqlQuery.Replace("@BK_SLNO", apDto.ApBk_SLNO)
            sqlQuery = sqlQuery.Replace("@LH_CODE", "'" & Replace(apDto.ApBk_LocalHospitalCode, "'", "''") & "'")

            ' ADC_CANCEL takes whatever apDto.ApBk_AppCancel holds. The search text includes the
            ' space before the marker.
            sqlQuery = sqlQuery.Replace(" @ADC_CANCEL", "'" & Replace(apDto.ApBk_AppCancel, "'", "''") & "'")
            sqlQuery = sqlQuery.Replace("@ADV_CANCELEDUSER", "'" & Replace(apDto.UserCode, "'", "''") & "'")

            ' PTD_DATE keeps the booking's day but takes the time of day from the web server clock
            ' at the moment of cancelling. A booking on day 12 cancelled at 14:05:09 is stored as
            ' day 12, 14:05:09. A default date writes null.
            If apDto.ApBk_AppDate.Ticks = 0 Then
                sqlQuery = sqlQuery.Replace("@PTD_DATE", "null")
            Else
                sqlQuery = sqlQuery.Replace("@PTD_DATE", "to_date('" & apDto.ApBk_AppDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " " & Date.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss')")
            End If

            sqlQuery = sqlQuery.Replace( _
                " @ADV_CANCELREMARK", "'" & Replace(apDto.ApBk_AppCancelRemark, "'", "''") & "'")

            oleCommand.CommandText = sqlQuery
            oleCommand.ExecuteNonQuery()

            sqlQuery = " INSERT INTO APPLOG ( "
            sqlQuery &= "   APC_MODULE, APD_DATE,  "
            sqlQuery &= "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
            sqlQuery &= "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
            sqlQuery &= "   PT_NO, US_CODE, APC_REASON,  "
            sqlQuery &= "   DA_CODE)  "
            sqlQuery &= "VALUES ("
            sqlQuery &= " 'WP', "
            sqlQuery &= " SYSDATE , "
            sqlQuery &= " '" & Replace(apDto.ApBk_DoctorCode, "'", "''") & "', "
            sqlQuery &= " SYSDATE , "
            sqlQuery &= " 'Appointment Cancelled', "
            ' APC_BEFORE records the cancelled slot as dd/MM/yyyy, then > and the start time.
            ' APC_REASON gets User Remarks: followed by at most 35 characters of the remark.
            sqlQuery &= " 'Cancelled Slot Time: " & apDto.ApBk_AppDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " > " & apDto.ApBk_AppFrom.ToString("HH:mm") & "', "
            sqlQuery &= " 'C', "
            sqlQuery &= " '" & Replace(apDto.ApBk_PtName.Trim(), "'", "''") & "', "
            sqlQuery &= " '" & IIf(apDto.ApBk_PtNo.Trim() <> "", Replace(apDto.ApBk_PtNo.Trim(), "'", "''"), "Token:" & apDto.ApBk_AppToken.ToString()) & "', "
            sqlQuery &= " '" & Replace(apDto.UserCode, "'", "''") & "' , "
            sqlQuery &= " 'User Remarks: " & Replace(Left(apDto.ApBk_AppCancelRemark, 35), "'", "''") & "', "
            sqlQuery &= " ' ') "
            oleCommand.CommandText = sqlQuery
            oleCommand.ExecuteNonQuery()

            trnUpdate.Commit()
            oleConnection.Close()

            ' The SMS step runs only after the commit, and only when SendSms is exactly Y.
            If SendSms = "Y" Then
                'Sending SMS
                returnValue = CheckAndSendSMSOnCancel(apDto.ApBk_PtMobile, apDto.ApBk_PtName, apDto.ApBk_AppDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture), apDto.ApBk_AppToken, apDto.ApBk_AppFrom.ToString("HH:mm"), apDto.ApBk_DoctorCode, apDto.ApBk_LocalHospitalCode, apDto.ApBk_ApproxTime)
            End If
            Return True
        Catch exp As Exception
            ' The rollback has its own Try because trnUpdate may be Nothing or already finished.
            ' Any error from it is ignored, so the original exception is the one that is logged
            ' and wrapped.
            Try
                trnUpdate.Rollback()
            Catch exp1 As Exception

            End Try

            appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Throw New Exception("Appointment cannot be cancelled " & exp.Message, exp)
        Finally
            oleCommand.Dispose()
            oleConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns VSC_STATUS of the uncancelled visit that matches the booking's day, doctor, session,
    ''' token, standby flag and hospital. It returns V when that status is null, an empty string
    ''' when no row matches, and NV on any error.
    ''' </summary>
    Public Function CheckArrivedStatus(ByVal apDto As AppointmentDto) As String
        Dim appSettings As New AppSettings()

        Dim oleConnection As New OleDbConnection()
        Dim oleCommand As New OleDbCommand()
        Dim sqlQuery As String = ""

        Try
            oleConnection.ConnectionString = appSettings.GetConnectionString()
            oleConnection.Open()
            oleCommand.Connection = oleConnection

            sqlQuery = " SELECT NVL(VSC_STATUS,'V') VSC_STATUS FROM VISITDETL  "
            sqlQuery &= " Where  VSD_DATE = To_DATE('@VSDDATE', 'dd/MM/yyyy') AND DO_CODE= '@DO_CODE' AND CS_CODE= '@CS_CODE' AND VSN_TOKEN = @VSN_TOKEN AND  VSC_CANCEL IS NULL "

            ' Only an ApBk_AppStandBy of exactly Y looks for standby visits. Any other value,
            ' Nothing included, looks for non-standby visits.
            If apDto.ApBk_AppStandBy = "Y" Then
                sqlQuery &= "   And NVL(PTC_STANDBY,'N')='Y' "
            Else
                sqlQuery &= "  And NVL(PTC_STANDBY,'N')='N' "
            End If

            ' Without a local hospital code, the hospital comes from the ASP.NET session key
            ' HoCode. If there is no session or no such key, the call throws and NV is returned.
            If Not String.IsNullOrEmpty(apDto.ApBk_LocalHospitalCode) Then
                sqlQuery &= "  And  MH_CODE='" & Replace(apDto.ApBk_LocalHospitalCode, "'", "''") & "' "
            Else
                sqlQuery &= "  And  MH_CODE='" & Replace(System.Web.HttpContext.Current.Session("HoCode").ToString(), "'", "''") & "' "
            End If

            ' The markers already sit inside quotes in the SQL, so only quote-doubled values are
            ' inserted here. The token goes in unquoted, as a number.
            sqlQuery = sqlQuery.Replace("@DO_CODE", Replace(apDto.ApBk_DoctorCode, "'", "''"))
            sqlQuery = sqlQuery.Replace("@VSN_TOKEN", CStr(apDto.ApBk_AppToken))
            sqlQuery = sqlQuery.Replace("@CS_CODE", Replace(apDto.ApBk_SessionCode, "'", "''"))
            sqlQuery = sqlQuery.Replace("@VSDDATE", apDto.ApBk_AppDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            oleCommand.CommandText = sqlQuery
            ' ExecuteScalar returns the first column of the first row, or Nothing when no row
            ' matches. Appending "" turns Nothing into an empty string.
            Dim sStatus As String = oleCommand.ExecuteScalar() & ""

            oleConnection.Close()
            Return sStatus
        Catch exp As Exception
            appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return "NV"
        Finally
            oleCommand.Dispose()
            oleConnection.Dispose()
        End Try
    End Function

End Class
