' Saves an appointment booking into ADVBOOKBLCK along with a matching audit row in APPLOG. It also
' lists the OP counters of a hospital and checks whether an uncancelled booking exists for a
' serial. GenerateCancelledAppointment runs inside one transaction: it locks the booking table,
' derives the next serial per local hospital, fills a SQL template with quoted literals, writes
' the audit row, and commits both inserts together. Each method opens and disposes its own
' connection and shares no state with the others. Failures are logged through
' AppSettings.SaveTextToFile and come back as Nothing or False rather than as exceptions.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.PortalUser
Imports Cylaza.Sysatro.CAS.Core.Sponsor
Imports System.Web

Imports System.IO

Partial Public Class PortalUserDAL

    ''' <summary>
    ''' Returns the same DTO with ApBk_SLNO set on success, or Nothing after a rollback on any
    ''' failure. FromAPI only changes whether PUN_SLNO is written when the patient number is 10
    ''' characters long.
    ''' </summary>
    Public Function GenerateCancelledAppointment(ByVal apDto As AppointmentDto, Optional ByVal FromAPI As Boolean = False) As AppointmentDto

        Dim cSetting As New AppSettings
        Dim supctlTran As OleDbTransaction
        Dim oleConn As New OleDbConnection
        Dim oleCmd As New OleDbCommand

        Dim classDAC As ClassDbFunctions

        Dim sqlstr As String = ""

        classDAC = New ClassDbFunctions

        Try
            oleConn.ConnectionString = cSetting.GetConnectionString

            oleConn.Open()
            oleCmd.Connection = oleConn
            ' This one transaction covers the table lock, the serial read and both inserts, so
            ' they succeed or fail together.
            supctlTran = oleConn.BeginTransaction
            oleCmd.Transaction = supctlTran

            'get max slno 
            oleCmd.CommandText = "LOCK TABLE advbookblck IN EXCLUSIVE MODE"
            ' The exclusive lock is held until commit or rollback. Two concurrent bookings
            ' therefore cannot both read the same MAX and produce the same serial.
            oleCmd.ExecuteNonQuery()
            ' The serial counts separately for each LH_CODE. nvl turns an empty table into 0, so
            ' the first booking gets 1, and a current maximum of 41 gives 42.
            sqlstr = "select nvl(max(BK_SLNO),0)+1 MaxSlNo from advbookblck WHERE LH_CODE='" & Replace(apDto.ApBk_LocalHospitalCode, "'", "''") & "'"
            oleCmd.CommandText = sqlstr

            ' The serial stored here is later written to @BK_SLNO and is also handed back to the
            ' caller inside the returned DTO.
            apDto.ApBk_SLNO = oleCmd.ExecuteScalar

            'Insert command
            sqlstr = " INSERT INTO ADVBOOKBLCK ( "
            sqlstr += "             PTD_DATE, DO_CODE, CS_CODE, PT_NO, PTC_ADD1,PTC_MOBILE,PTC_CONTACT, PTC_EMAIL, DON_TOKEN, US_CODE,  "
            sqlstr += "             PTD_DATETIME, PTC_STANDBY, SA_CODE, MH_CODE, PTC_NAME, PTD_TODATETIME, "
            sqlstr += "             PTC_REMARKS, PTC_CONFIRM,BK_SLNO, LH_CODE, ADV_EDDATE,DOD_EDDATE,ADV_FROM,OPDC_CODE,ADC_LOPHONE,PPN_MEMBERSLNO,PUN_SLNO,ADC_SEX,"
            sqlstr += "             ADD_DOB,ADC_CANCEL,ADC_CONSULTYPE,ADC_CREATEDUSER,APN_SERIALNO,ADC_TELECONSULT,adc_sccode)  "
            ' These @ names are plain text markers replaced with String.Replace, not OleDb
            ' parameters. A new marker must not be a prefix of another, or the shorter one's
            ' Replace would overwrite part of the longer one.
            sqlstr += "VALUES ( @PTD_DATE, @DO_CODE, @CS_CODE, @PT_NO, @PTC_ADD1,@PTC_MOBILE,@PTC_CONTACT, @PTC_EMAIL, @DON_TOKEN, @US_CODE, "
            sqlstr += " @PTD_FROMDATETIME, @PTC_STANDBY, @SA_CODE, @MH_CODE, @PTC_NAME, @PTD_TODATETIME, "
            sqlstr += " @PTC_REMARKS, @PTC_CONFIRM, @BK_SLNO, @LH_CODE, SYSDATE,SYSDATE, @ADV_FROM, @OPDC_CODE,@PTC_LOPHONE,@PPN_MEMBERSLNO,@PUN_SLNO,@ADC_SEX,"
            sqlstr += "@ADD_DOB,@ADC_CANCEL,@ADC_CONSULTYPE,@ADC_CREATEDUSER,@APN_SERIALNO,@ADC_TELECONSULT,@adc_sccode) "
            ' The invariant culture makes the AM/PM text match Oracle's 'AM' mask, so the 12-hour
            ' time parses the same on any server culture.
            sqlstr = sqlstr.Replace("@PTD_DATE", "to_date('" & apDto.ApBk_AppDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM')")
            sqlstr = sqlstr.Replace("@DO_CODE", "'" & Replace(apDto.ApBk_DoctorCode, "'", "''") & "'")
            ' In sliding-scale mode the session code is not read from the DTO. It is derived by
            ' GetSessionID from the start time formatted as HH:mm.
            If apDto.ApBk_AppMode = HospitalSettingsDto.AppointmentModes.SlidingScale Then
                sqlstr = sqlstr.Replace("@CS_CODE", "'" & Me.GetSessionID(apDto.ApBk_AppFrom.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture)) & "'")
            Else
                sqlstr = sqlstr.Replace("@CS_CODE", "'" & Replace(apDto.ApBk_SessionCode, "'", "''") & "'")
            End If
            ' An empty patient number is stored as SQL null, not as an empty literal.
            If apDto.ApBk_PtNo.Length > 0 Then
                sqlstr = sqlstr.Replace("@PT_NO", "'" & Replace(apDto.ApBk_PtNo, "'", "''") & "'")
            Else
                sqlstr = sqlstr.Replace("@PT_NO", "null")
            End If
            sqlstr = sqlstr.Replace("@PTC_ADD1", "'" & Replace(apDto.ApBk_PtAddress, "'", "''") & "'")
            sqlstr = sqlstr.Replace("@PTC_MOBILE", "'" & Replace(apDto.ApBk_PtMobile, "'", "''") & "'")
            ' The mobile number is written to both PTC_MOBILE and PTC_CONTACT.
            sqlstr = sqlstr.Replace("@PTC_CONTACT", "'" & Replace(apDto.ApBk_PtMobile, "'", "''") & "'")
            sqlstr = sqlstr.Replace("@PTC_EMAIL", "'" & Replace(apDto.ApBk_PtEmail, "'", "''") & "'")
            sqlstr = sqlstr.Replace("@PTC_LOPHONE", "'" & Replace(apDto.ApBk_PtPhone, "'", "''") & "'")

            If apDto.ApBk_AppStandBy = "Y" Then
                ' A standby token below 749 is shifted up by 749, so 3 is stored as 752. A token
                ' of 749 or more, and every non-standby token, is stored unchanged.
                If apDto.ApBk_AppToken < 749 Then
                    sqlstr = sqlstr.Replace("@DON_TOKEN", apDto.ApBk_AppToken + 749)
                Else
                    sqlstr = sqlstr.Replace("@DON_TOKEN", apDto.ApBk_AppToken)
                End If
            Else
                sqlstr = sqlstr.Replace("@DON_TOKEN", apDto.ApBk_AppToken)
            End If

            sqlstr = sqlstr.Replace("@US_CODE", "'" & Replace(apDto.UserCode, "'", "''") & "'")
            ' Ticks = 0 is the default DateTime, meaning no start time was set, and it is stored
            ' as null. Otherwise the date comes from ApBk_AppDate and the time from ApBk_AppFrom.
            If apDto.ApBk_AppFrom.Ticks = 0 Then
                sqlstr = sqlstr.Replace("@PTD_FROMDATETIME", "null")
            Else
                sqlstr = sqlstr.Replace("@PTD_FROMDATETIME", "to_date('" & apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & apDto.ApBk_AppFrom.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi')")
            End If
            If apDto.ApBk_AppStandBy.Length > 0 Then
                sqlstr = sqlstr.Replace("@PTC_STANDBY", "'" & Replace(apDto.ApBk_AppStandBy, "'", "''") & "'")
            Else
                sqlstr = sqlstr.Replace("@PTC_STANDBY", "'N'")
            End If
            sqlstr = sqlstr.Replace("@SA_CODE", "'" & Replace(apDto.ApBk_PtSalutationCode, "'", "''") & "'")
            sqlstr = sqlstr.Replace("@MH_CODE", "'" & Replace(apDto.ApBk_AppHospitalCode, "'", "''") & "'")
            sqlstr = sqlstr.Replace("@PTC_NAME", "'" & Replace(apDto.ApBk_PtName, "'", "''") & "'")

            ' The end time is stored as null when unset and unchanged when it equals the start.
            ' Otherwise one slot length is subtracted, so a 10:00 to 10:30 booking with 15-minute
            ' slots stores 10:15.
            If apDto.ApBk_AppTo.Ticks = 0 Then
                sqlstr = sqlstr.Replace("@PTD_TODATETIME", "null")
            ElseIf apDto.ApBk_AppTo = apDto.ApBk_AppFrom Then
                sqlstr = sqlstr.Replace("@PTD_TODATETIME", "to_date('" & apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & apDto.ApBk_AppTo.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi')")
            Else
                sqlstr = sqlstr.Replace("@PTD_TODATETIME", "to_date('" & apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & apDto.ApBk_AppTo.AddMinutes(-1 * GetSheduleSlotDuration(apDto.ApBk_ScheduleSerial)).ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi')")
            End If
            sqlstr = sqlstr.Replace("@PTC_REMARKS", "'" & Replace(apDto.ApBk_AppRemarks, "'", "''") & "'")

            If apDto.ApBk_AppConfirm.Length > 0 Then
                sqlstr = sqlstr.Replace("@PTC_CONFIRM", "'" & Replace(apDto.ApBk_AppConfirm, "'", "''") & "'")
            Else
                sqlstr = sqlstr.Replace("@PTC_CONFIRM", "'N'")
            End If
            sqlstr = sqlstr.Replace("@BK_SLNO", apDto.ApBk_SLNO)
            sqlstr = sqlstr.Replace("@LH_CODE", "'" & Replace(apDto.ApBk_LocalHospitalCode, "'", "''") & "'")

            ' An empty or blank source module defaults to 'PP'.
            If apDto.ApBk_AppFromModule.Trim.Length > 0 Then
                sqlstr = sqlstr.Replace("@ADV_FROM", "'" & Replace(apDto.ApBk_AppFromModule.Trim, "'", "''") & "'")
            Else
                sqlstr = sqlstr.Replace("@ADV_FROM", "'PP'")
            End If

            ' Oracle treats the empty literal '' as null, so empty values in this and the
            ' following branches end up null.
            If apDto.ApBk_OPDCode.Length > 0 Then
                sqlstr = sqlstr.Replace("@OPDC_CODE", "'" & Replace(apDto.ApBk_OPDCode.Trim, "'", "''") & "'")
            Else
                sqlstr = sqlstr.Replace("@OPDC_CODE", "''")
            End If

            ' The member serial and the portal user code are inserted unquoted, as numbers.
            If apDto.MemberSlno.ToString.Trim.Length > 0 Then
                sqlstr = sqlstr.Replace("@PPN_MEMBERSLNO", "" & apDto.MemberSlno.ToString.Trim & "")
            Else
                sqlstr = sqlstr.Replace("@PPN_MEMBERSLNO", "''")
            End If

            ' PUN_SLNO is written only when the trimmed patient number is not exactly 10
            ' characters or FromAPI is True. A 10-character number from a non-API call stores
            ' null.
            If (Not apDto.ApBk_PtNo.Trim.Length = 10) Or FromAPI Then
                If apDto.PortalUserCode.ToString.Trim.Length > 0 Then
                    sqlstr = sqlstr.Replace("@PUN_SLNO", "" & apDto.PortalUserCode.ToString.Trim & "")
                Else
                    sqlstr = sqlstr.Replace("@PUN_SLNO", "''")
                End If
            Else
                sqlstr = sqlstr.Replace("@PUN_SLNO", "''")
            End If

            If apDto.AppBk_Gender.Trim.Length > 0 Then
                sqlstr = sqlstr.Replace("@ADC_SEX", "'" & Replace(apDto.AppBk_Gender.ToString.Trim, "'", "''") & "'")
            Else
                sqlstr = sqlstr.Replace("@ADC_SEX", "''")
            End If
            ' The date of birth is written only when it has been set (Ticks > 0). Otherwise it is
            ' null.
            If apDto.AppBk_Dob.Ticks > 0 Then
                sqlstr = sqlstr.Replace("@ADD_DOB", "TO_DATE('" & New ClassDbFunctions().GetDateString(apDto.AppBk_Dob, "dd/MM/yyyy") & "','dd/MM/yyyy')")
            Else
                sqlstr = sqlstr.Replace("@ADD_DOB", "''")
            End If
            sqlstr = sqlstr.Replace("@ADC_CANCEL", "'" & Replace(apDto.ApBk_AppCancel, "'", "''") & "'")  'Cancelled
            sqlstr = sqlstr.Replace("@ADC_CONSULTYPE", "'" & Replace(apDto.ApcDocConsType, "'", "''") & "'")  'Consult Type
            sqlstr = sqlstr.Replace("@ADC_CREATEDUSER", "'" & Replace(apDto.UserCode, "'", "''") & "'")   'User Code
            ' ApnSerialNo is inserted unquoted, as a number.
            sqlstr = sqlstr.Replace("@APN_SERIALNO", apDto.ApnSerialNo)
            sqlstr = sqlstr.Replace("@ADC_TELECONSULT", "'" & Replace(apDto.ApBk_Appteleconsultation, "'", "''") & "'")
            sqlstr = sqlstr.Replace("@adc_sccode", "'" & Replace(apDto.adc_sccode, "'", "''") & "'")

            oleCmd.CommandText = sqlstr
            oleCmd.ExecuteNonQuery()

            '/*------------- Audit trail copy start ------------*/

            sqlstr = " INSERT INTO APPLOG ( "
            ' The audit insert uses the same command and transaction, so if it fails the booking
            ' insert is rolled back too.
            sqlstr += "   APC_MODULE, APD_DATE,  "
            sqlstr += "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
            sqlstr += "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
            sqlstr += "   PT_NO, US_CODE, APC_REASON,  "
            sqlstr += "   DA_CODE)  "
            sqlstr += "VALUES ("
            sqlstr += " 'PP', "
            sqlstr += " SYSDATE , "
            sqlstr += " '" & Replace(apDto.ApBk_DoctorCode, "'", "''") & "', "
            sqlstr += " SYSDATE , "
            sqlstr += " 'New Appointment From PP PG.', "
            ' APC_BEFORE holds readable slot text: the day in dd/MMM/yyyy, then the from and to
            ' times in HH:mm.
            sqlstr += " 'Slot:" & apDto.ApBk_AppDate.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "- From " & apDto.ApBk_AppFrom.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "-" & apDto.ApBk_AppTo.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "', "
            sqlstr += " 'C', "
            sqlstr += " '" & Replace(apDto.ApBk_PtName.Trim, "'", "''") & "', "

            'For Portal Approval Page
            sqlstr += " '" & IIf(apDto.ApBk_PtNo.Trim <> "", Replace(apDto.ApBk_PtNo.Trim, "'", "''"), "Token:" & apDto.ApBk_AppToken.ToString) & "', "
            sqlstr += " '" & Replace(apDto.UserCode, "'", "''") & "' , "
            ' Only the first 50 characters of the remarks are kept. Left also accepts shorter
            ' strings.
            sqlstr += " '" & Replace(Left(apDto.ApBk_AppRemarks, 50), "'", "''") & "', "
            sqlstr += " ' ') "
            oleCmd.CommandText = sqlstr
            oleCmd.ExecuteNonQuery()

            '/*------------- Audit trail copy end ------------*/

            supctlTran.Commit()

            oleConn.Close()
            Return apDto


        Catch ex As Exception
            ' Rolling back undoes both inserts and releases the exclusive table lock.
            If supctlTran IsNot Nothing Then
                If supctlTran IsNot Nothing Then supctlTran.Rollback()
            End If
            ' The log line reads HttpContext.Current.Request, so this handler expects to run
            ' inside a web request.
            cSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            oleConn.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Returns the hospital's counters ordered by description, or an empty table when there are
    ''' none. Returns Nothing on failure.
    ''' </summary>
    Public Function GetOPCounters(ByVal MhCode As String) As DataTable


        Dim oDT As New DataTable
        Dim cSetting As New AppSettings

        Dim oleCmd As New OleDbCommand
        Dim oleConn As New OleDbConnection
        Dim sqlstr As String = ""

        Try
            oleConn.ConnectionString = cSetting.GetConnectionString
            oleConn.Open()
            oleCmd.Connection = oleConn
            sqlstr = " SELECT CN_CODE, CNC_DESC,BL_CODE "
            sqlstr += "  FROM OPCOUNTER "
            sqlstr += " WHERE OPC_MHCODE = '" & Replace(MhCode, "'", "''") & "' "
            sqlstr += " ORDER BY CNC_DESC "
            oleCmd.CommandText = sqlstr
            Using oDR As OleDbDataReader = oleCmd.ExecuteReader
                oDT.Load(oDR)
            End Using

            Return oDT

        Catch ex As Exception
            cSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True when a booking with this serial and local hospital has not been cancelled. A
    ''' null ADC_CANCEL counts as 'N'. Failures also return False, so the caller sees an error the
    ''' same way as no match.
    ''' </summary>
    Private Function checkforDuplicateAppointmentEntry(ByVal BkSlno As String, ByVal MultiHospitalCode As String) As Boolean

        Dim cSetting As New AppSettings
        Dim supctlTran As OleDbTransaction
        Dim oleConn As New OleDbConnection
        Dim oleCmd As New OleDbCommand

        Dim classDAC As ClassDbFunctions

        Dim sqlstr As String = ""
        Dim sqlstr2 As String = "", sqlstr3 As String = ""
        Dim supstr As String = "", tempstr As String = ""

        classDAC = New ClassDbFunctions

        Try

            oleConn.ConnectionString = cSetting.GetConnectionString
            oleConn.Open()
            oleCmd.Connection = oleConn
            Dim dtvalue As System.Data.DataTable

            dtvalue = New System.Data.DataTable

            sqlstr = "Select BK_SLNO from  ADVBOOKBLCK "
            ' Val reads the leading number of BkSlno, so "12a" becomes 12 and non-numeric text
            ' becomes 0.
            sqlstr = sqlstr & " WHERE BK_SLNO=" & Val(BkSlno) & " AND LH_CODE='" & Replace(MultiHospitalCode, "'", "''") & "' AND NVL(ADC_CANCEL,'N')='N'"


            oleCmd.CommandText = sqlstr
            Using oDr As OleDbDataReader = oleCmd.ExecuteReader()
                dtvalue.Load(oDr)
            End Using

            If Not IsNothing(dtvalue) And dtvalue.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            If supctlTran IsNot Nothing Then
                supctlTran.Rollback()
            End If
            cSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oleCmd.Dispose()
            oleConn.Dispose()
        End Try


    End Function

End Class
