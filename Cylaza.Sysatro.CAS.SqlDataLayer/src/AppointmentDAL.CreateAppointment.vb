' Books an appointment in ADVBOOKBLCK inside one OleDb transaction, and can cancel a source
' appointment first when a booking is being moved. When both copy and move flags are set, the
' source's visit status is checked before any transaction opens. Then, in order, the source row is
' cancelled and logged, a new serial is chosen, the new row is inserted, amenities are copied or
' saved, the booking is logged, patient contact details are updated, and a fee receipt with its
' detail lines is written. SMS notices are sent only after the commit. Any exception rolls back
' the transaction, is logged to a text file and is rethrown with a message chosen from the
' database error text.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web

Partial Public Class AppointmentDAL

    ''' <summary>
    ''' Returns the same apDto it was given, with ApBk_SLNO set to the new serial number.
    ''' CreateByCopy and MoveAppointment together mean "move": the open source booking in _oldAppDto
    ''' is cancelled and its amenities are copied to the new booking. UpdateContact = "Y" writes the
    ''' booking's mobile, phone and email back to PATIENT. SendSms = "Y" sends a booking SMS after
    ''' the commit.
    ''' </summary>
    Public Function CreateAppointment(ByVal apDto As AppointmentDto, Optional ByVal CreateByCopy As Boolean = False, Optional ByVal MoveAppointment As Boolean = False, Optional ByVal _oldAppDto As AppointmentDto = Nothing, Optional ByVal UpdateContact As String = "", Optional ByVal SendSms As String = "Y") As AppointmentDto

        ' aCon supplies the connection string and the SaveTextToFile logger used in the catch
        ' block.
        Dim aCon As New AppSettings
        ' The same OleDbCommand runs every statement below, so each new CommandText replaces the
        ' previous one while the connection and transaction stay attached.
        Dim oCmd As New OleDbCommand, sSql As String = "", oTrans As OleDbTransaction
        Dim oDbFxs As New ClassDbFunctions, oCon As New OleDbConnection
        ' Receives the result of whichever SMS helper runs last after the commit.
        Dim SMSSent As Boolean = False

        Try
            oCon.ConnectionString = aCon.GetConnectionString
            oCon.Open()

            ' The visit status is checked before BeginTransaction, so a blocked move fails without
            ' touching the database. Only a move, not a plain copy, is checked.
            If CreateByCopy And MoveAppointment Then

                ' A move needs a source appointment, because its serial, hospital code and patient
                ' details build the cancel statement and the log row.
                If IsNothing(_oldAppDto) Then
                    Throw New Exception("Source Appointment details not found !")
                End If

                ' Status codes V, A, S, C, O and NV each stop the move with a message naming the
                ' patient. Any other code, including an empty one, lets the move go ahead.
                Dim _ArrivedStatus As String = Me.CheckArrivedStatus(_oldAppDto).ToUpper
                If _ArrivedStatus = "V" Then
                    Throw New Exception(_oldAppDto.ApBk_PtName.Trim & " is already arrived. ")
                ElseIf _ArrivedStatus = "A" Then
                    Throw New Exception(_oldAppDto.ApBk_PtName.Trim & "'s treatments are started.")
                ElseIf _ArrivedStatus = "S" Then
                    Throw New Exception(_oldAppDto.ApBk_PtName.Trim & " is consulting with doctor.")
                ElseIf _ArrivedStatus = "C" Then
                    Throw New Exception(_oldAppDto.ApBk_PtName.Trim & " was consulted with doctor.")
                ElseIf _ArrivedStatus = "O" Then
                    Throw New Exception(_oldAppDto.ApBk_PtName.Trim & "'s bills are generated.")
                ElseIf _ArrivedStatus = "NV" Then
                    Throw New Exception("Visit status of " & _oldAppDto.ApBk_PtName.Trim & " could not be verified.")
                End If

            End If

            oCmd.Connection = oCon
            ' Every write from here to Commit belongs to this one transaction, so a failure at any
            ' later step also undoes the source cancellation.
            oTrans = oCon.BeginTransaction
            oCmd.Transaction = oTrans

            If CreateByCopy And MoveAppointment Then

                If Not IsNothing(_oldAppDto) Then

                    ' Cancels the source booking. The filter NVL(ADC_CANCEL,'N')='N' matches only
                    ' a row that is not already cancelled, so running it twice leaves an
                    ' already-cancelled row alone. Each placeholder is filled by String.Replace,
                    ' which swaps every occurrence of the text, so a new placeholder must not be
                    ' the start of an existing one.
                    sSql = " UPDATE ADVBOOKBLCK  "
                    sSql = sSql & "SET ADC_CANCEL = @ADC_CANCEL,  "
                    sSql = sSql & "ADV_EDDATE     = SYSDATE,  "
                    sSql = sSql & "PTD_DATE       = @PTD_DATE, "
                    sSql = sSql & "ADC_CANCELEDUSER       = @CANCELEDUSER, "
                    sSql = sSql & "ADC_CANCELEDDATE       =SYSDATE, "
                    sSql = sSql & "ADV_CANCELREMARK    = @ADV_CANCELREMARK, "
                    sSql = sSql & "ADD_DOCREQDT    = @ADD_DOCREQDT,ADC_TELECONSULT=@ADC_TELECONSULT "
                    ' BK_SLNO is put in without quotes as a number, while LH_CODE is quoted as
                    ' text.
                    sSql = sSql & " WHERE  NVL(ADC_CANCEL,'N')='N' and BK_SLNO= @BK_SLNO and LH_CODE= @LH_CODE "

                    sSql = sSql.Replace("@BK_SLNO", _oldAppDto.ApBk_SLNO)

                    sSql = sSql.Replace("@LH_CODE", "'" & _oldAppDto.ApBk_LocalHospitalCode & "'")

                    ' The leading space in " @ADC_CANCEL" matches the text after "=", and the
                    ' cancel flag written is whatever the source DTO carries in ApBk_AppCancel.
                    sSql = sSql.Replace(" @ADC_CANCEL", "'" & _oldAppDto.ApBk_AppCancel & "'")

                    ' A DateTime with zero Ticks is the unset default, and it is written as SQL
                    ' null. Otherwise PTD_DATE becomes the source appointment's date joined with
                    ' the current time of day, parsed with hh24:mi:ss.
                    If _oldAppDto.ApBk_AppDate.Ticks = 0 Then
                        sSql = sSql.Replace("@PTD_DATE", "null")
                    Else
                        sSql = sSql.Replace("@PTD_DATE", "to_date('" & _oldAppDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & Date.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss')")
                    End If

                    ' The cancelling user is taken from the new appointment's DTO base, not from
                    ' the source DTO.
                    sSql = sSql.Replace(" @CANCELEDUSER", "'" & CType(apDto, DTO).UserCode & "'")

                    sSql = sSql.Replace(" @ADV_CANCELREMARK", "'" & Replace(_oldAppDto.ApBk_AppCancelRemark, "'", "''") & "'")
                    ' The doctor-request date comes from the new apDto. When it is Nothing, the
                    ' empty SQL literal '' is written, which Oracle stores as NULL.
                    If Not IsNothing(apDto.AppBk_DocReqDate) Then
                        sSql = sSql.Replace("@ADD_DOCREQDT", "TO_DATE('" & New ClassDbFunctions().GetDateString(apDto.AppBk_DocReqDate, "dd/MM/yyyy") & "','dd/MM/yyyy')")
                    Else
                        sSql = sSql.Replace("@ADD_DOCREQDT", "''")
                    End If
                    sSql = sSql.Replace("@ADC_TELECONSULT", "'" & _oldAppDto.ApBk_Appteleconsultation & "'")
                    oCmd.CommandText = sSql
                    oCmd.ExecuteNonQuery()


                    ' Audit row for the cancelled slot. APC_DOCNO holds the doctor code,
                    ' APC_BEFORE holds the old date and start time, and APC_AFTER holds the
                    ' patient name with quotes doubled.
                    sSql = " INSERT INTO APPLOG ( "
                    sSql = sSql & "   APC_MODULE, APD_DATE,  "
                    sSql = sSql & "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
                    sSql = sSql & "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
                    sSql = sSql & "   PT_NO, US_CODE, APC_REASON,  "
                    sSql = sSql & "   DA_CODE)  "
                    sSql = sSql & "VALUES ("
                    sSql = sSql & " 'WP', "
                    sSql = sSql & " SYSDATE , "
                    sSql = sSql & " '" & _oldAppDto.ApBk_DoctorCode & "', "
                    sSql = sSql & " SYSDATE , "
                    sSql = sSql & " 'Appointment Moved', "
                    sSql = sSql & " 'Cancelled Slot Time: " & _oldAppDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " > " & _oldAppDto.ApBk_AppFrom.ToString("HH:mm") & "', "
                    sSql = sSql & " 'C', "
                    sSql = sSql & " '" & Replace(_oldAppDto.ApBk_PtName.Trim, "'", "''") & "', "
                    ' The PT_NO column falls back to "Token:" plus the token number when the
                    ' source has no patient number, for example "Token:12".
                    sSql = sSql & " '" & IIf(_oldAppDto.ApBk_PtNo.Trim <> "", _oldAppDto.ApBk_PtNo.Trim, "Token:" & _oldAppDto.ApBk_AppToken.ToString) & "', "
                    sSql = sSql & " '" & CType(apDto, DTO).UserCode & "' , "
                    ' The reason field keeps at most the first 35 characters of the cancel remark,
                    ' after the "User Remarks: " prefix.
                    sSql = sSql & " 'User Remarks: " & Replace(Left(_oldAppDto.ApBk_AppCancelRemark, 35), "'", "''") & "', "
                    sSql = sSql & " ' ') "

                    oCmd.CommandText = sSql
                    oCmd.ExecuteNonQuery()

                End If

            End If

            ' The next serial is the highest BK_SLNO for this local hospital code plus one, or 1
            ' when there are none, because NVL turns the empty MAX into 0. If two bookings read
            ' the same value, the insert fails on a key, and the catch block turns that into a
            ' "try again" message.
            sSql = "select nvl(max(BK_SLNO),0)+1 MaxSlNo from advbookblck WHERE LH_CODE='" & apDto.ApBk_LocalHospitalCode & "'"
            oCmd.CommandText = sSql
            ' ExecuteScalar's Object result is converted when it is stored on apDto. The amenity
            ' copy, the receipt update and the returned DTO all depend on this value.
            apDto.ApBk_SLNO = oCmd.ExecuteScalar

            ' New booking row. SYSDATE fills ADV_EDDATE and DOD_EDDATE, and every @ placeholder is
            ' replaced one by one below before the statement runs.
            sSql = " INSERT INTO ADVBOOKBLCK ( "
            sSql = sSql & "             PTD_DATE, DO_CODE, CS_CODE, PT_NO, PTC_ADD1,PTC_MOBILE,PTC_CONTACT, PTC_EMAIL, DON_TOKEN, US_CODE,  "
            sSql = sSql & "             PTD_DATETIME, PTC_STANDBY, SA_CODE, MH_CODE, PTC_NAME, PTD_TODATETIME, "
            sSql = sSql & "             PTC_REMARKS, PTC_CONFIRM,BK_SLNO, LH_CODE, ADV_EDDATE,DOD_EDDATE,ADV_FROM,OPDC_CODE,ADC_LOPHONE,PPN_MEMBERSLNO,PUN_SLNO,ADC_SEX,ADD_DOB,ADD_DOCREQDT,AG_CODE,IS_CODE,APN_SERIALNO,ADC_CONSULTFEE,ADC_ACTFEESLNO,ADC_CONSULTYPE,ADC_CREATEDUSER,ADC_REALTIMETOKENSTATUS,PTC_BYSTANDERMOBILE,RPC_SLNO,ADC_PGTRANSID,ADC_TELECONSULT,OPC_KEY,ADC_APPTYPE)  "
            sSql = sSql & "VALUES ( @PTD_DATE, @DO_CODE, @CS_CODE, @PT_NO, @PTC_ADD1,@PTC_MOBILE,@PTC_CONTACT, @PTC_EMAIL, @DON_TOKEN, @US_CODE, "
            sSql = sSql & " @PTD_FROMDATETIME, @PTC_STANDBY, @SA_CODE, @MH_CODE, @PTC_NAME, @PTD_TODATETIME, "
            sSql = sSql & " @PTC_REMARKS, @PTC_CONFIRM, @BK_SLNO, @LH_CODE, SYSDATE,SYSDATE, @ADV_FROM, @OPDC_CODE,@PTC_LOPHONE,@PPN_MEMBERSLNO,@PUN_SLNO,@ADC_SEX,@ADD_DOB,@ADD_DOCREQDT,@AG_CODE,@IS_CODE,@APN_SERIALNO,@ADC_CONSULTFEE,@ADC_ACTFEESLNO,@ADC_CONSULTYPE,@ADC_CREATEDUSER,@REALTIMESTATUS,@PTC_BYSTANDERMOBILE,@RPC_SLNO,@ADC_PGTRANSID,@ADC_TELECONSULT,@OPC_KEY,@ADC_APPTYPE ) "

            ' Only the date part is stored here, in dd/MM/yyyy under the invariant culture, so the
            ' text does not depend on the server's regional settings.
            sSql = sSql.Replace("@PTD_DATE", "to_date('" & apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')")

            sSql = sSql.Replace("@DO_CODE", "'" & apDto.ApBk_DoctorCode & "'")

            ' In session mode the session code comes from GetSessionID, using the start time as
            ' HH:mm. In other modes the DTO's own ApBk_SessionCode is used.
            If apDto.ApBk_AppMode = HospitalSettingsDto.AppointmentModes.Session Then
                sSql = sSql.Replace("@CS_CODE", "'" & GetSessionID(apDto.ApBk_AppFrom.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture)) & "'")
            Else
                sSql = sSql.Replace("@CS_CODE", "'" & apDto.ApBk_SessionCode & "'")
            End If

            ' An empty patient number is stored as null instead of as a quoted empty string.
            If apDto.ApBk_PtNo.Length > 0 Then
                sSql = sSql.Replace("@PT_NO", "'" & apDto.ApBk_PtNo & "'")
            Else
                sSql = sSql.Replace("@PT_NO", "null")
            End If

            sSql = sSql.Replace("@PTC_ADD1", "'" & Replace(apDto.ApBk_PtAddress, "'", "''") & "'")

            sSql = sSql.Replace("@PTC_MOBILE", "'" & Replace(apDto.ApBk_PtMobile, "'", "''") & "'")
            ' PTC_CONTACT gets the mobile number as well, so both columns always hold the same
            ' value here.
            sSql = sSql.Replace("@PTC_CONTACT", "'" & Replace(apDto.ApBk_PtMobile, "'", "''") & "'")
            sSql = sSql.Replace("@PTC_EMAIL", "'" & Replace(apDto.ApBk_PtEmail, "'", "''") & "'")
            sSql = sSql.Replace("@PTC_LOPHONE", "'" & Replace(apDto.ApBk_PtPhone, "'", "''") & "'")

            ' A standby booking with a token below 749 has 749 added to it: token 5 is stored as
            ' 754. A standby token of 749 or more, and every non-standby token, is stored
            ' unchanged.
            If apDto.ApBk_AppStandBy = "Y" Then
                If apDto.ApBk_AppToken < 749 Then
                    sSql = sSql.Replace("@DON_TOKEN", apDto.ApBk_AppToken + 749)
                Else
                    sSql = sSql.Replace("@DON_TOKEN", apDto.ApBk_AppToken)
                End If

            Else
                sSql = sSql.Replace("@DON_TOKEN", apDto.ApBk_AppToken)
            End If
            sSql = sSql.Replace("@US_CODE", "'" & CType(apDto, DTO).UserCode & "'")

            ' The start datetime joins the appointment date with AppFrom's hour and minute. An
            ' unset AppFrom is stored as null.
            If apDto.ApBk_AppFrom.Ticks = 0 Then
                sSql = sSql.Replace("@PTD_FROMDATETIME", "null")
            Else
                sSql = sSql.Replace("@PTD_FROMDATETIME", "to_date('" & apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & apDto.ApBk_AppFrom.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi')")
            End If

            ' An empty standby flag defaults to 'N'.
            If apDto.ApBk_AppStandBy.Length > 0 Then
                sSql = sSql.Replace("@PTC_STANDBY", "'" & apDto.ApBk_AppStandBy & "'")
            Else
                sSql = sSql.Replace("@PTC_STANDBY", "'N'")
            End If

            sSql = sSql.Replace("@SA_CODE", "'" & apDto.ApBk_PtSalutationCode & "'")
            sSql = sSql.Replace("@MH_CODE", "'" & apDto.ApBk_AppHospitalCode & "'")
            sSql = sSql.Replace("@PTC_NAME", "'" & Replace(apDto.ApBk_PtName, "'", "''") & "'")

            ' The end time is stored as is when it equals the start time. Otherwise one slot
            ' length, in minutes, is subtracted so the stored value is the start of the last slot:
            ' with AppTo 10:30 and a 15-minute slot it becomes 10:15.
            If apDto.ApBk_AppTo.Ticks = 0 Then
                sSql = sSql.Replace("@PTD_TODATETIME", "null")
            Else
                If apDto.ApBk_AppTo = apDto.ApBk_AppFrom Then
                    sSql = sSql.Replace("@PTD_TODATETIME", "to_date('" & apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & apDto.ApBk_AppTo.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi')")
                Else
                    sSql = sSql.Replace("@PTD_TODATETIME", "to_date('" & apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & apDto.ApBk_AppTo.AddMinutes(-1 * GetSheduleSlotDuration(apDto.ApBk_ScheduleSerial)).ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi')")
                End If
            End If

            sSql = sSql.Replace("@PTC_REMARKS", "'" & Replace(apDto.ApBk_AppRemarks, "'", "''") & "'")

            ' An empty confirmation flag defaults to 'N'.
            If apDto.ApBk_AppConfirm.Length > 0 Then
                sSql = sSql.Replace("@PTC_CONFIRM", "'" & apDto.ApBk_AppConfirm & "'")
            Else
                sSql = sSql.Replace("@PTC_CONFIRM", "'N'")
            End If

            sSql = sSql.Replace("@BK_SLNO", apDto.ApBk_SLNO)
            sSql = sSql.Replace("@LH_CODE", "'" & apDto.ApBk_LocalHospitalCode & "'")

            ' A blank source module defaults to 'WP', the same module code the log rows use.
            If apDto.ApBk_AppFromModule.Trim.Length > 0 Then
                sSql = sSql.Replace("@ADV_FROM", "'" & apDto.ApBk_AppFromModule.Trim & "'")
            Else
                sSql = sSql.Replace("@ADV_FROM", "'WP'")
            End If
            If apDto.ApBk_OPDCode.Length > 0 Then
                sSql = sSql.Replace("@OPDC_CODE", "'" & apDto.ApBk_OPDCode.Trim & "'")
            Else
                sSql = sSql.Replace("@OPDC_CODE", "''")
            End If

            ' The member serial is put in without quotes as a number. An empty value becomes ''
            ' (NULL).
            If apDto.MemberSlno.ToString.Trim.Length > 0 Then
                sSql = sSql.Replace("@PPN_MEMBERSLNO", "" & apDto.MemberSlno.ToString.Trim & "")
            Else
                sSql = sSql.Replace("@PPN_MEMBERSLNO", "''")
            End If

            If apDto.ApBk_PtNo.Trim.Length <> 10 Then ' checking patient number length due to data base column size 10
                If apDto.PortalUserCode.ToString.Trim.Length > 0 Then
                    sSql = sSql.Replace("@PUN_SLNO", "" & apDto.PortalUserCode.ToString.Trim & "")
                Else
                    sSql = sSql.Replace("@PUN_SLNO", "''")
                End If
            Else
                sSql = sSql.Replace("@PUN_SLNO", "''")
            End If

            If apDto.AppBk_Gender.Trim.Length > 0 Then
                sSql = sSql.Replace("@ADC_SEX", "'" & apDto.AppBk_Gender.ToString.Trim & "'")
            Else
                sSql = sSql.Replace("@ADC_SEX", "''")
            End If

            If apDto.AppBk_Dob.Ticks > 0 Then
                sSql = sSql.Replace("@ADD_DOB", "TO_DATE('" & New ClassDbFunctions().GetDateString(apDto.AppBk_Dob, "dd/MM/yyyy") & "','dd/MM/yyyy')")
            Else
                sSql = sSql.Replace("@ADD_DOB", "''")
            End If

            If Not IsNothing(apDto.AppBk_DocReqDate) Then
                sSql = sSql.Replace("@ADD_DOCREQDT", "TO_DATE('" & New ClassDbFunctions().GetDateString(apDto.AppBk_DocReqDate, "dd/MM/yyyy") & "','dd/MM/yyyy')")
            Else
                sSql = sSql.Replace("@ADD_DOCREQDT", "''")
            End If
            ' APN_SERIALNO is put in without quotes below, so it must render as a number or the
            ' insert fails.
            sSql = sSql.Replace("@AG_CODE", "'" & apDto.AppBk_AG_CODE.Trim & "'")
            sSql = sSql.Replace("@IS_CODE", "'" & apDto.AppBk_IS_CODE.Trim & "'")
            sSql = sSql.Replace("@APN_SERIALNO", apDto.ApnSerialNo)
            sSql = sSql.Replace("@ADC_CONSULTFEE", "'" & apDto.ApcCollectFee & "'")
            sSql = sSql.Replace("@ADC_ACTFEESLNO", "'" & apDto.ApcActFeeSlno & "'")
            sSql = sSql.Replace("@ADC_CONSULTYPE", "'" & apDto.ApcDocConsType & "'")
            sSql = sSql.Replace("@ADC_CREATEDUSER", "'" & CType(apDto, DTO).UserCode & "'")
            sSql = sSql.Replace("@REALTIMESTATUS", "'" & apDto.ApBk_EnableTokenStatus & "'")
            sSql = sSql.Replace("@PTC_BYSTANDERMOBILE", "'" & Replace(apDto.ApBk_ByStanderContact, "'", "''") & "'")

            ' When a receipt serial is given, it fills both RPC_SLNO and ADC_PGTRANSID. Otherwise
            ' both are NULL.
            If apDto.ApcReceiptSlno.Length > 0 Then
                sSql = sSql.Replace("@RPC_SLNO", "'" & Replace(apDto.ApcReceiptSlno, "'", "''") & "'")
                sSql = sSql.Replace("@ADC_PGTRANSID", "'" & Replace(apDto.ApcReceiptSlno, "'", "''") & "'")
            Else
                sSql = sSql.Replace("@RPC_SLNO", "''")
                sSql = sSql.Replace("@ADC_PGTRANSID", "''")
            End If
            sSql = sSql.Replace("@ADC_TELECONSULT", "'" & Replace(apDto.ApBk_Appteleconsultation, "'", "''") & "'")

            ' The OP key is trimmed and its quotes are doubled. When blank it becomes NULL.
            If apDto.OPC_KEY.Trim.Length > 0 Then
                sSql = sSql.Replace("@OPC_KEY", "'" & Replace(apDto.OPC_KEY.ToString.Trim, "'", "''") & "'")
            Else
                sSql = sSql.Replace("@OPC_KEY", "''")
            End If
            sSql = sSql.Replace("@ADC_APPTYPE", "'" & apDto.sBookingType & "'")
            oCmd.CommandText = sSql
            ' Primary or unique key clashes raised here, such as PR_ADVBOOKBLCK, UK_BOOKING or
            ' UK_BKLH, are recognised by name in the catch block.
            oCmd.ExecuteNonQuery()
            'shifts old appointment aminities to new appointments in shifting process of doctor shift

            If MoveAppointment Then

                ' This block reads _oldAppDto, so it expects a source appointment whenever
                ' MoveAppointment is set. The count only guards the copy, and the INSERT ...
                ' SELECT would copy nothing anyway when there are no rows.
                sSql = "SELECT COUNT(*) FROM APPOINTMENTAMINITIES WHERE BK_SLNO=" & _oldAppDto.ApBk_SLNO & " AND MH_CODE='" & _oldAppDto.ApBk_AppHospitalCode & "'"
                oCmd.CommandText = sSql
                Dim aVal As Object = oCmd.ExecuteScalar
                If aVal > 0 Then
                    ' Each amenity code of the source booking is copied to the new serial under
                    ' the new hospital code, stamped with SYSDATE and the current user.
                    sSql = "INSERT INTO APPOINTMENTAMINITIES(AM_CODE,BK_SLNO,MH_CODE,AMD_EDDATE,US_CODE) " &
                        "SELECT AM_CODE," & apDto.ApBk_SLNO & ",'" & apDto.ApBk_AppHospitalCode & "',SYSDATE,'" & CType(apDto, DTO).UserCode & "' FROM APPOINTMENTAMINITIES " &
                        "WHERE BK_SLNO=" & _oldAppDto.ApBk_SLNO & " AND MH_CODE ='" & _oldAppDto.ApBk_AppHospitalCode & "' "
                    oCmd.CommandText = sSql
                    Dim _aVal As Int32 = oCmd.ExecuteNonQuery

                End If
            End If

            ' Audit row for the new booking. APC_ACTION tells a move, a copy and a fresh booking
            ' apart by the two flags.
            sSql = " INSERT INTO APPLOG ( "
            sSql = sSql & "   APC_MODULE, APD_DATE,  "
            sSql = sSql & "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
            sSql = sSql & "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
            sSql = sSql & "   PT_NO, US_CODE, APC_REASON,  "
            sSql = sSql & "   DA_CODE)  "
            sSql = sSql & "VALUES ("
            sSql = sSql & " 'WP', "
            sSql = sSql & " SYSDATE , "
            sSql = sSql & " '" & apDto.ApBk_DoctorCode & "', "
            sSql = sSql & " SYSDATE , "
            If CreateByCopy And MoveAppointment Then
                sSql = sSql & " 'New Appointment By Moving', "
            ElseIf CreateByCopy And Not MoveAppointment Then
                sSql = sSql & " 'New Appointment By Copying', "
            Else
                sSql = sSql & " 'New Appointment', "
            End If
            ' This log formats the date as dd/MMM/yyyy, with a month abbreviation, unlike the
            ' dd/MM/yyyy used in the cancellation log.
            sSql = sSql & " 'Slot:" & apDto.ApBk_AppDate.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            sSql = sSql & "- From " & apDto.ApBk_AppFrom.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture)
            sSql = sSql & "-" & apDto.ApBk_AppTo.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "', "
            sSql = sSql & " 'C', "
            sSql = sSql & " '" & Replace(apDto.ApBk_PtName.Trim, "'", "''") & "', "
            sSql = sSql & " '" & IIf(apDto.ApBk_PtNo.Trim <> "", apDto.ApBk_PtNo.Trim, "Token:" & apDto.ApBk_AppToken.ToString) & "', "
            sSql = sSql & " '" & CType(apDto, DTO).UserCode & "' , "
            ' The reason field keeps at most the first 50 characters of the booking remarks.
            sSql = sSql & " '" & Replace(Left(apDto.ApBk_AppRemarks, 50), "'", "''") & "', "
            sSql = sSql & " ' ') "

            oCmd.CommandText = sSql
            oCmd.ExecuteNonQuery()

            'Updating  PateientAppDto personal details  as per contact details.
            If UpdateContact = "Y" Then
                ' Runs in the same transaction, so a later failure also undoes the contact change.
                ' Rows are matched on the patient number, so an empty number updates no patient
                ' row.
                sSql = " UPDATE PATIENT "
                sSql = sSql & "   SET PTC_MOBILE = '" & Replace(apDto.ApBk_PtMobile, "'", "''") & "', PTC_LOPHONE = '" & Replace(apDto.ApBk_PtPhone, "'", "''") & "',PTC_EMAIL='" & Replace(apDto.ApBk_PtEmail, "'", "''") & "' "
                sSql = sSql & " WHERE PT_NO = '" & Replace(apDto.ApBk_PtNo, "'", "''") & "' "
                oCmd.CommandText = sSql
                oCmd.ExecuteNonQuery()
            End If
            ' SaveAminities is called only when the DTO carries amenities. A False result is
            ' turned into an exception, which sends control to the rollback in the catch block.
            If apDto.ListAminitiesDto.Count > 0 Then
                If Not SaveAminities(apDto) Then
                    Throw New Exception("Failed to save aminities")
                End If
            End If

            ' The receipt and renewal steps run only when the consultation fee is collected, that
            ' is when ApcCollectFee is "Y".
            If apDto.ApcCollectFee = "Y" Then

                If Not IsNothing(apDto.ReceiptMastDto) Then

                    Dim sNewReceiptNo As String = ""
                    Dim sNewReceiptSerial As String = ""

                    With apDto.ReceiptMastDto

                        ' The database function GEN_RPCSLNO gives the receipt serial for the
                        ' current year and the receipt's hospital code. It is stored back on
                        ' ReceiptMastDto, so callers see it afterwards.
                        sSql = " SELECT GEN_RPCSLNO('" & DateTime.Now.Year & "','" & CType(apDto.ReceiptMastDto, DTO).MultiHospitalCode & "') FROM DUAL "
                        oCmd.CommandText = sSql
                        sNewReceiptSerial = oCmd.ExecuteScalar()
                        .RpcSlno = sNewReceiptSerial

                        ' GEN_RPNO gives the receipt number from the bill code, the cash/credit
                        ' flag, the patient flag and the hospital code. It is used for the master
                        ' and for every detail row.
                        sSql = "SELECT GEN_RPNO('" & .Blcode & "','" & .RpcCACR & "','" & .RPCPATIENT & "','" & CType(apDto.ReceiptMastDto, DTO).MultiHospitalCode & "') FROM DUAL "
                        oCmd.CommandText = sSql
                        sNewReceiptNo = oCmd.ExecuteScalar

                        ' The financial year is worked out by the database from SYSDATE, not from
                        ' the client clock.
                        sSql = "SELECT FN_GETFINYEAR(SYSDATE) FROM DUAL "
                        oCmd.CommandText = sSql
                        .RPCFINYEAR = oCmd.ExecuteScalar

                        ' Receipt master row. The amounts pass through Val, so a non-numeric text
                        ' becomes 0 and "12.5x" becomes 12.5. Text fields that may contain quotes
                        ' have them doubled.
                        sSql = " INSERT INTO RECEIPTMAST (RP_NO, "
                        sSql = sSql & "                         BL_CODE, "
                        sSql = sSql & "                         RPD_DATE, "
                        sSql = sSql & "                         RPC_TYPE, "
                        sSql = sSql & "                         RPC_SLNO, "
                        sSql = sSql & "                         RPC_CACR, "
                        sSql = sSql & "                         RPC_ENT, "
                        sSql = sSql & "                         CN_CODE, "
                        sSql = sSql & "                         SA_CODE, "
                        sSql = sSql & "                         PT_NO, "
                        sSql = sSql & "                         PTC_NAME, "
                        sSql = sSql & "                         DO_CODE, "
                        sSql = sSql & "                         RPN_GROAMT, "
                        sSql = sSql & "                         RPN_NETAMT, "
                        sSql = sSql & "                         RPC_PATIENT, "
                        sSql = sSql & "                         RPC_FINYEAR, "
                        sSql = sSql & "                         US_CODE, "
                        sSql = sSql & "                         RPN_CARD, "
                        sSql = sSql & "                         MH_CODE,"
                        sSql = sSql & "                         RPC_NAME, "
                        sSql = sSql & "                         RPC_ACCNO, "
                        sSql = sSql & "                         RPD_CHQDATE, "
                        sSql = sSql & "                         RPC_NO, "
                        sSql = sSql & "                         RPN_PTPAYABLE, "
                        sSql = sSql & "                         RPD_EXPDATE, "
                        sSql = sSql & "                         RPC_CARDNO, "
                        sSql = sSql & "                         RPN_CHEQUE, "
                        sSql = sSql & "                         RPN_CASH, "
                        sSql = sSql & "                         RPN_COLLEDCASH, "
                        sSql = sSql & "                         RPN_BALANCECASHRETURN, "
                        sSql = sSql & "                         RPC_OPDCODE, "
                        sSql = sSql & "                         RPC_CARDAPPCODE, "
                        sSql = sSql & "                         RPC_CCAUTHCODE, "
                        sSql = sSql & "                         RPC_CARDBANKNAME, "
                        sSql = sSql & "                         RPC_COLLUSCODE, "
                        sSql = sSql & "                         RPC_MACHINE, "
                        sSql = sSql & "                         RPC_OSUSER, "
                        sSql = sSql & "                         RPC_MODULE, "
                        sSql = sSql & "                         RPD_COLLDATE, "
                        sSql = sSql & "                         RPC_CARDNAME, "
                        sSql = sSql & "                         BKC_CODE, "
                        sSql = sSql & "                         BP_CODE, "
                        sSql = sSql & "                         SW_CODE, "
                        sSql = sSql & "                         RPC_BANKTRANSTYPE,RPN_DISAMT "
                        sSql = sSql & " ) "
                        sSql = sSql & "     VALUES ('" & sNewReceiptNo & "', "
                        sSql = sSql & "             '" & .Blcode & "', "
                        sSql = sSql & "             SYSDATE, "
                        sSql = sSql & "             '" & .RpcType & "', "
                        sSql = sSql & "             '" & .RpcSlno & "', "
                        sSql = sSql & "             '" & .RpcCACR & "', "
                        sSql = sSql & "             '" & .RpcEnt & "', "
                        sSql = sSql & "             '" & .CnCode & "', "
                        sSql = sSql & "             '" & .Sacode & "', "
                        sSql = sSql & "             '" & .PtNo & "', "
                        sSql = sSql & "             '" & Replace(.Ptname, "'", "''") & "', "
                        sSql = sSql & "             '" & .DO_CODE & "', "
                        sSql = sSql & "             " & Val(.RPNGROAMT) & ", "
                        sSql = sSql & "             " & Val(.RPNNETAMT) & ", "
                        sSql = sSql & "             '" & .RPCPATIENT & "', "
                        sSql = sSql & "             '" & .RPCFINYEAR & "', "
                        sSql = sSql & "             '" & CType(apDto.ReceiptMastDto, DTO).UserCode & "', "
                        sSql = sSql & "             " & Val(.RPNCARD) & ", "
                        sSql = sSql & "             '" & CType(apDto.ReceiptMastDto, DTO).MultiHospitalCode & "', "
                        sSql = sSql & "             '" & Replace(.RPCNAME, "'", "''") & "', "
                        sSql = sSql & "             '" & Replace(.RPCACCNO, "'", "''") & "', "
                        ' Cheque and expiry dates with zero Ticks are unset and are written as
                        ' NULL.
                        If .RPDCHQDATE.Ticks > 0 Then
                            sSql = sSql & "        TO_DATE('" & New ClassDbFunctions().GetDateString(.RPDCHQDATE, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                        Else
                            sSql = sSql & "        NULL, "
                        End If
                        sSql = sSql & "             '" & .RPCNO & "', "
                        sSql = sSql & "             '" & .RPNPTPAYABLE & "', "
                        If .RPDEXPDATE.Ticks > 0 Then
                            sSql = sSql & "        TO_DATE('" & New ClassDbFunctions().GetDateString(.RPDEXPDATE, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                        Else
                            sSql = sSql & "        NULL, "
                        End If
                        sSql = sSql & "             '" & .RPCCARDNO & "', "
                        sSql = sSql & "             " & Val(.RPNCHEQUE) & ", "
                        sSql = sSql & "             " & Val(.RPNCASH) & ", "
                        sSql = sSql & "             " & Val(.RPNCOLLECTED) & ", "
                        sSql = sSql & "             " & Val(.RPNBALANCECASHRETURN) & ", "
                        sSql = sSql & "             '" & .RPCOPDCODE & "', "
                        sSql = sSql & "             '" & .RPCCARDAPPCODE & "', "
                        sSql = sSql & "             '" & .RPCCCAUTHCODE & "', "
                        sSql = sSql & "             '" & .RPCCARDBANKNAME & "', "
                        sSql = sSql & "             '" & CType(apDto.ReceiptMastDto, DTO).UserCode & "', "
                        sSql = sSql & "             '" & .RPCMACHINE & "', "
                        sSql = sSql & "             '" & .RPCOSUSER & "', "
                        sSql = sSql & "             '" & .RPCMODULE & "', "
                        sSql = sSql & "             SYSDATE, "
                        sSql = sSql & "             '" & Replace(.RPCCARDNAME, "'", "''") & "', "
                        sSql = sSql & "             '" & .BKCCODE & "', "
                        sSql = sSql & "             '" & .BPCODE & "', "
                        sSql = sSql & "             '" & .SWCODE & "', "
                        ' RPNDISAMT is put in without quotes and without Val, so an empty value
                        ' leaves a gap in the VALUES list and the insert fails.
                        sSql = sSql & "             '" & .BANKTRANSFERTYPE & "'," & .RPNDISAMT & " "
                        sSql = sSql & " ) "

                        oCmd.CommandText = sSql
                        Dim iRcount As Integer = oCmd.ExecuteNonQuery

                        ' Detail lines and the booking's receipt link are written only if the
                        ' master insert reported at least one row.
                        If iRcount > 0 Then

                            ' Each detail line repeats the master's receipt number, bill code,
                            ' serial, patient number, doctor and patient flag, and adds its own
                            ' counter, code, amounts and discount.
                            For Each oRd As AppReceiptDetlDTO In .LstDetlDto

                                sSql = " INSERT INTO RECEIPTDETL (RP_NO, "
                                sSql = sSql & "                         BL_CODE, "
                                sSql = sSql & "                         RPD_DATE, "
                                sSql = sSql & "                         PT_NO, "
                                sSql = sSql & "                         RPC_SLNO, "
                                sSql = sSql & "                         RPC_CNT, "
                                sSql = sSql & "                         RPC_CACR, "
                                sSql = sSql & "                         RPC_CODE, "
                                sSql = sSql & "                         DO_CODE, "
                                sSql = sSql & "                         PD_CODE, "
                                sSql = sSql & "                         RPC_PATIENT, "
                                sSql = sSql & "                         RPN_GROAMT, "
                                sSql = sSql & "                         RPN_NETAMT, "
                                sSql = sSql & "                         US_CODE, "
                                sSql = sSql & "                         MH_CODE,RPN_DISPER,RPN_DISAMT) "
                                sSql = sSql & "     VALUES ('" & sNewReceiptNo & "', "
                                sSql = sSql & "             '" & .Blcode & "', "
                                sSql = sSql & "             SYSDATE, "
                                sSql = sSql & "             '" & .PtNo & "', "
                                sSql = sSql & "             '" & .RpcSlno & "', "
                                sSql = sSql & "             '" & oRd.RPC_CNT & "', "
                                sSql = sSql & "             '" & oRd.RPC_CACR & "', "
                                sSql = sSql & "             '" & oRd.RPC_CODE & "', "
                                sSql = sSql & "             '" & .DO_CODE & "', "
                                sSql = sSql & "             '" & oRd.PD_CODE & "', "
                                sSql = sSql & "             '" & .RPCPATIENT & "', "
                                sSql = sSql & "             " & Val(oRd.RPN_GROAMT) & ", "
                                sSql = sSql & "             " & Val(oRd.RPN_NETAMT) & ", "
                                sSql = sSql & "             '" & CType(apDto.ReceiptMastDto, DTO).UserCode & "', "
                                ' The discount percent and amount are put in without quotes or
                                ' Val, so they must render as numbers.
                                sSql = sSql & "             '" & CType(apDto.ReceiptMastDto, DTO).MultiHospitalCode & "'," & oRd.Rpn_DisPerc & "," & oRd.Rpn_DisAmt & " "
                                sSql = sSql & "             ) "

                                oCmd.CommandText = sSql
                                Dim imDetl As Integer = oCmd.ExecuteNonQuery

                            Next

                            sSql = ""
                            ' Links the new booking to its receipt by writing the receipt serial
                            ' into both RPC_SLNO and ADC_PGTRANSID. The row is matched on the new
                            ' serial and on the receipt's hospital code used as LH_CODE.
                            sSql = "UPDATE ADVBOOKBLCK SET RPC_SLNO='" & sNewReceiptSerial & "', ADC_PGTRANSID='" & sNewReceiptSerial & "' WHERE BK_SLNO=" & Val(apDto.ApBk_SLNO) & ""
                            sSql = sSql & " and ADVBOOKBLCK.LH_CODE='" & CType(apDto.ReceiptMastDto, DTO).MultiHospitalCode & "'"
                            oCmd.CommandText = sSql
                            ' Updating PaymentId,Receipt Number in ADVANCE TABLE
                            oCmd.ExecuteNonQuery()

                        End If
                    End With

                End If


                If apDto.ApcIsRenewal Then
                    sSql = ""
                    ' A renewal keeps the previous renewal date in PTD_OLDRNW and sets PTD_RENW to
                    ' today's date with the time removed.
                    sSql = "UPDATE PATIENT SET PTD_OLDRNW = PTD_RENW,PTD_RENW = TRUNC(SYSDATE) WHERE PT_NO = '" & Replace(apDto.ApBk_PtNo, "'", "''") & "'"
                    oCmd.CommandText = sSql
                    Dim _OLdRenwal As Integer = oCmd.ExecuteNonQuery

                End If

            End If
            ' All database writes become permanent together here. The SMS calls below run outside
            ' the transaction, so a failed message cannot undo the booking.
            oTrans.Commit()
            oCon.Close()
            '' For Cancelling the patient appointment and sending SMS
            If CreateByCopy And MoveAppointment Then
                If Not IsNothing(_oldAppDto) Then
                    ' The cancellation notice goes to the source appointment's mobile, date, token
                    ' and time, but carries the new booking's hospital code.
                    SMSSent = CheckAndSendSMSOnCancel(_oldAppDto.ApBk_PtMobile, _oldAppDto.ApBk_PtName, _oldAppDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture), _oldAppDto.ApBk_AppToken, _oldAppDto.ApBk_AppFrom.ToString("HH:mm"), _oldAppDto.ApBk_DoctorCode, apDto.ApBk_AppHospitalCode, _oldAppDto.ApBk_ApproxTime)
                End If
            End If



            '' For Booking the patient appointment and sending SMS
            If SendSms = "Y" Then
                ' Only bookings whose source module is "PP" pass the session code to the SMS
                ' helper. All others pass an empty session code.
                If Not IsNothing(apDto.ApBk_AppFromModule) AndAlso apDto.ApBk_AppFromModule = "PP" Then
                    SMSSent = CheckAndSendSMSOnBooking(apDto.ApBk_PtMobile, apDto.ApBk_PtName, apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture), apDto.ApBk_AppToken, apDto.ApBk_AppFrom.ToString("HH:mm"), apDto.ApBk_DoctorCode, apDto.ApBk_AppHospitalCode, apDto.ApBk_SessionCode, apDto.ApBk_ApproxTime)
                Else
                    SMSSent = CheckAndSendSMSOnBooking(apDto.ApBk_PtMobile, apDto.ApBk_PtName, apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture), apDto.ApBk_AppToken, apDto.ApBk_AppFrom.ToString("HH:mm"), apDto.ApBk_DoctorCode, apDto.ApBk_AppHospitalCode, "", apDto.ApBk_ApproxTime)
                End If
            End If
            Return apDto

        Catch appexp As Exception
            ' The rollback and the logging sit in their own Try, so a failure in either one still
            ' lets the error mapping below run. The logged text holds the class and method name,
            ' the message and the request's raw URL when an HttpContext exists.
            Try
                If oTrans IsNot Nothing Then oTrans.Rollback()
                aCon.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & appexp.Message & " Exception Path : " & If(System.Web.HttpContext.Current IsNot Nothing, System.Web.HttpContext.Current.Request.RawUrl, "") & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, appexp, "", "")
            Catch _ex As Exception

            End Try

            ' Key violations are recognised by constraint name inside the database message and
            ' shown to the user as a generic retry message. The original exception is kept as the
            ' inner exception.
            If appexp.Message.Contains("PR_ADVBOOKBLCK") Then
                aCon.SaveTextToFile("Primary key PR_ADVBOOKBLCK violated ", Nothing, "", "")
                Throw New Exception("Something went wrong, try again.", appexp)
            ElseIf appexp.Message.Contains("UK_BOOKING") Then
                aCon.SaveTextToFile("Unique key UK_BOOKING violated  ", Nothing, "", "")
                Throw New Exception("Something went wrong, try again.", appexp)
            ElseIf appexp.Message.Contains("UK_BKLH") Then
                aCon.SaveTextToFile("Booking Number and Local Hospital Code are exists, Unique key UK_BKLH violated", Nothing, "", "")
                Throw New Exception("Something went wrong, try again.", appexp)
            ElseIf appexp.Message.Contains("SAL_PT") Then
                Throw New Exception("Salutation cannot be null.", appexp)
            ElseIf CreateByCopy And MoveAppointment Then
                Throw New Exception(appexp.Message)
            ElseIf CreateByCopy And Not MoveAppointment Then
                Throw New Exception(appexp.Message)
            Else
                ' Any other failure of a plain booking is wrapped with a generic message and the
                ' original as its inner exception.
                Throw New Exception("Appointment cannot be saved ", appexp)
            End If
        Finally
            ' Disposing runs on success and on failure alike. On success the connection has
            ' already been closed after the commit.
            oCmd.Dispose()
            oCon.Dispose()
        End Try

    End Function
End Class
