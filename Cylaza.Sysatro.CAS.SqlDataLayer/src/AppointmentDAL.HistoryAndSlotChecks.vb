' Reads appointment bookings from an Oracle database over OLE DB: a patient's booking history, the
' session that covers a clock time, a schedule's slot length, an overlap check run before a
' booking is saved or moved, and one booking's full detail. Every method opens its own connection
' from AppSettings.GetConnectionString, builds SQL text, and disposes the command and connection
' in Finally, so no connection state is shared between calls. Values are bound through positional
' '?' markers, whose AddWithValue order must match their order in the text, while dates, times and
' some numbers are written into the text itself. CheckAppTimeDuplication calls
' GetSheduleSlotDuration, which opens a second connection while the first is still open. Failures
' are logged through SaveTextToFile with the current request URL and answered with Nothing or 0,
' except in the overlap check, which rethrows.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class AppointmentDAL

    ''' <summary>
    ''' Returns one row per booking of the patient, newest first, numbered from 1 in slno. With
    ''' FutureApp False the window starts nBackDays before ToDate, so nBackDays 30 starts the search
    ''' 30 days before ToDate, and no upper bound is applied. With FutureApp True the window starts
    ''' today on the database clock, and ToDate and nBackDays are not used. A non-empty DoCode
    ''' narrows the rows to that doctor.
    ''' </summary>
    Public Function GetAppointmentHistory(ByVal PTNO As String, ByVal ToDate As DateTime, ByVal nBackDays As Integer, Optional ByVal FutureApp As Boolean = False, Optional ByVal DoCode As String = "") As DataTable
        Dim objSettings As New AppSettings
        Dim cmd As OleDbCommand
        Dim objConn As New OleDbConnection
        cmd = New OleDbCommand
        Dim userGroups As New List(Of UserGroupDto)
        Dim AppHistoryDataTable As New DataTable
        Dim Cqty As String = ""
        Dim FromDate As DateTime
        Try
            objConn.ConnectionString = objSettings.GetConnectionString
            objConn.Open()
            ' FromDate keeps its default when FutureApp is True, because the future branch below
            ' never reads it.
            If Not FutureApp Then
                FromDate = ToDate.AddDays(-1 * nBackDays)
            End If

            cmd.Connection = objConn
            ' The outer query numbers the rows and sets CurrentDayAppointment to 'Y' when the
            ' booking falls on the same calendar day as the database's sysdate; sorting again
            ' after numbering keeps slno 1 on the latest booking.
            Cqty = " select row_number() over (order by ptd_datetime desc) slno, ptd_datetime Ptd_datetime , initcap(DOC_NAME) DOC_NAME , Status ,ptc_remarks, val, APPSTATUS, "
            Cqty += "  PT_NO, PatientName,TOKEN,SESSIONNAME,SESSIONCODE,DO_CODE,MH_CODE,BK_SLNO,LH_CODE,decode(trunc(ptd_datetime),trunc(sysdate),'Y','N') CurrentDayAppointment,"
            Cqty += "  SERIALNO,MHC_ALIAS,MHC_DESC,RPC_SLNO "
            Cqty += " from ( "
            ' The inner query rebuilds ptd_datetime from the booking's PTD_DATE plus the hour and
            ' minute of the stored ptd_datetime, with seconds zeroed. Status is chosen in order:
            ' arrival mark 'Y' gives Visited, else cancel 'Y' gives Cancelled, else a date before
            ' today gives Not Visited, otherwise Pending.
            Cqty += " select ADVBOOKBLCK.PTD_DATE, To_date(to_char(ADVBOOKBLCK.PTD_DATE,'dd/MM/yyyy') || ' ' || to_char(ptd_datetime,'hh24:mi') || ':00','dd/MM/yyyy hh24:mi:ss') ptd_datetime ,DOC_NAME ,decode(PTC_MARK,'Y','Visited',decode( adc_cancel,'Y','Cancelled',decode(sign(trunc(ADVBOOKBLCK.PTD_DATE)-trunc(sysdate)),-1,'Not Visited','Pending'))) Status ,ptc_remarks, "
            ' val is 1 for a visited or cancelled booking and 0 otherwise; APPSTATUS is 'R' while
            ' the booking's end time is still after sysdate and 'O' once it has passed.
            Cqty += " decode(PTC_MARK,'Y',1,decode( adc_cancel,'Y',1,0)) val , CASE WHEN PTD_TODATETIME>sysdate THEN 'R' ELSE 'O' END AS  APPSTATUS, "
            Cqty += " ADVBOOKBLCK.PT_NO, Initcap(Patient.PTC_PTNAME) PatientName, "
            Cqty += " DON_TOKEN TOKEN,(SELECT CSESSION.CSC_DESC FROM CSESSION WHERE CSESSION.CS_CODE = ADVBOOKBLCK.CS_CODE ) SESSIONNAME,CS_CODE SESSIONCODE,ADVBOOKBLCK.DO_CODE,ADVBOOKBLCK.MH_CODE,BK_SLNO,ADVBOOKBLCK.LH_CODE,APN_SERIALNO SERIALNO,MULTIHOSPITAL.MHC_ALIAS,MULTIHOSPITAL.MHC_DESC,  "
            Cqty += " ADVBOOKBLCK.RPC_SLNO "
            ' Inner joins to doctor, Patient and multihospital drop any booking whose codes have
            ' no matching master row.
            Cqty += " from ADVBOOKBLCK,doctor,Patient,multihospital where doctor.do_code=ADVBOOKBLCK.do_code and  ADVBOOKBLCK.PT_NO=Patient.PT_NO and ADVBOOKBLCK.MH_CODE= multihospital.MH_CODE and "
            If FutureApp Then
                Cqty += " ADVBOOKBLCK.PTD_DATE >= trunc(SYSDATE) and "
            Else

                ' The date is written as a literal in invariant dd/MM/yyyy and parsed back with
                ' the same mask, so the server's culture cannot swap day and month.
                Cqty += " ADVBOOKBLCK.PTD_DATE >= To_Date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') and "

            End If
            ' The patient number is bound first and the doctor code second, matching the order of
            ' the '?' markers in the text.
            Cqty += "   ADVBOOKBLCK.pt_no= ?"
            cmd.Parameters.AddWithValue("?", PTNO.Trim)
            If DoCode.ToString.Trim.Length > 0 Then
                Cqty += " AND ADVBOOKBLCK.DO_CODE= ?"
                cmd.Parameters.AddWithValue("?", DoCode.Trim)
            End If
            Cqty += ") order by  ptd_datetime desc "
            cmd.CommandText = Cqty
            Using rd As OleDbDataReader = cmd.ExecuteReader()
                AppHistoryDataTable.Load(rd)
            End Using

            objConn.Close()
            Return AppHistoryDataTable
        Catch ex As Exception
            ' On any error the failure is logged and Nothing is returned, so callers must check
            ' for Nothing as well as for an empty table.
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                            " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds the CSESSION whose start and end times, read as hhmi numbers, bracket the given time
    ''' inclusively, and returns its cs_code. If several sessions match, the one with the earliest
    ''' start time wins because of order by 1 and the single Read.
    ''' </summary>
    Public Function GetSessionID(ByVal gSlotTime As String) As String

        Dim objSettings As New AppSettings
        Dim cmd As OleDbCommand
        Dim objConn As New OleDbConnection
        cmd = New OleDbCommand
        Try
            Dim tm As Long
            ' Removing colons turns "09:30" into "0930", which Val reads as 930, comparable with
            ' TO_NUMBER(to_char(..., 'hh24mi')); a session from 09:00 to 13:00 becomes 900 to 1300
            ' and matches. The input must hold hours and minutes only, since seconds would add two
            ' more digits. The number is written straight into the SQL text.
            tm = CLng(Val(gSlotTime.Trim.Replace(":", "")))
            objConn.ConnectionString = objSettings.GetConnectionString
            objConn.Open()
            cmd.Connection = objConn
            Dim CQty As String = "select to_char(CSN_STIME, 'hh24:mi:ss') session_st,   to_char(CSN_ETIME, 'hh24:mi:ss') session_end, csc_desc,  cs_code " & _
             " from csession " & _
             " where " & tm & " between  " & _
              "TO_NUMBER(to_char(CSN_STIME, 'hh24mi')) and  " & _
             "TO_NUMBER(to_char(CSN_ETIME, 'hh24mi')) order by 1"
            cmd.CommandText = CQty
            Using rdrUserGroup As OleDbDataReader = cmd.ExecuteReader
                ' When no session covers the time, Read returns False and GetString throws, which
                ' the Catch turns into a return of Nothing.
                rdrUserGroup.Read()
                Return rdrUserGroup.GetString(3)

            End Using


        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the DON_DURATION of the DOCAPPSCHEDULEMAST row whose DOC_SLNO equals ScheduleId. A
    ''' null duration becomes 0 in SQL, a missing row makes ExecuteScalar return Nothing, which CInt
    ''' turns into 0, and errors also return 0, so a result of 0 cannot tell these cases apart.
    ''' </summary>
    Public Function GetSheduleSlotDuration(ByVal ScheduleId As String) As Integer

        Dim objSettings As New AppSettings
        Dim cmd As OleDbCommand
        Dim objConn As New OleDbConnection
        cmd = New OleDbCommand
        Try

            objConn.ConnectionString = objSettings.GetConnectionString
            objConn.Open()
            cmd.Connection = objConn
            Dim CQty As String = "Select nvl(DON_DURATION,0) DON_DURATION from DOCAPPSCHEDULEMAST where DOC_SLNO=?"
            ' A Nothing ScheduleId is bound as an empty string.
            cmd.Parameters.AddWithValue("?", If(ScheduleId, ""))
            cmd.CommandText = CQty
            Return CInt(cmd.ExecuteScalar)

        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Asks the database function F_APPOINT_EXISTS or F_STANDBYAPPOINT_EXISTS whether the requested
    ''' time range on the booking's date clashes with existing bookings, and returns the function's
    ''' result as an Integer; the meaning of each value is set by those functions. Unlike the other
    ''' methods here, errors are logged and then rethrown.
    ''' </summary>
    Public Function CheckAppTimeDuplication(ByVal apDto As AppointmentDto, Optional ByVal NewAppFlag As Integer = 1, Optional ByVal MoveAppointment As Boolean = False, Optional ByVal MHCODE As String = "") As Integer

        Dim objSettings As New AppSettings
        Dim cmd As OleDbCommand
        Dim objConn As New OleDbConnection
        cmd = New OleDbCommand
        Try

            objConn.ConnectionString = objSettings.GetConnectionString
            objConn.Open()
            ' The slot length is looked up on a separate connection; a failed lookup yields 0,
            ' which leaves ToTime at the full end time.
            Dim SlotDuration As Integer = GetSheduleSlotDuration(apDto.ApBk_ScheduleSerial)
            Dim FromTime As String
            Dim ToTime As String
            ' The date comes from ApBk_AppDate and only the clock part from ApBk_AppFrom and
            ' ApBk_AppTo, so any date held in those two values is ignored.
            FromTime = apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & apDto.ApBk_AppFrom.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
            ' When from and to differ, the end is pulled back by one slot so the range runs from
            ' the first slot's start to the last slot's start: from 10:00 to 10:30 with 15 minute
            ' slots checks 10:00:00 to 10:15:00. Equal from and to check just that one time.
            If apDto.ApBk_AppFrom = apDto.ApBk_AppTo Then
                ToTime = apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & apDto.ApBk_AppTo.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
            Else
                ToTime = apDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & apDto.ApBk_AppTo.AddMinutes(-1 * SlotDuration).ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
            End If

            cmd.Connection = objConn
            Dim CQty As String
            ' Any standby value other than "N" takes the standby function, which besides the
            ' times, flag and token receives only the doctor and hospital codes.
            If apDto.ApBk_AppStandBy = "N" Then
                If MoveAppointment Then
                    ' A move to the same doctor on the same date passes null for the patient
                    ' argument, while a move to another doctor or date passes the patient number;
                    ' the member and portal user arguments stay null in both moves.
                    If apDto.FromDoCode = apDto.ApBk_DoctorCode And apDto.AppFrmDate = apDto.ApBk_AppDate Then
                        ' NewAppFlag and the token are written into the text with Str, which
                        ' prefixes a space to non-negative numbers; only the codes go through '?'
                        ' markers, added below in the same order as the markers.
                        CQty = "select F_APPOINT_EXISTS(To_DATE('" & FromTime & "','dd/MM/yyyy hh24:mi:ss'), " & _
                            " To_DATE('" & ToTime & "','dd/MM/yyyy hh24:mi:ss'), ?," & Str(NewAppFlag) & ", " & Str(apDto.ApBk_AppToken) & _
                            ",null,?,null,null,?) as ReType from dual"
                        cmd.Parameters.AddWithValue("?", If(apDto.ApBk_DoctorCode, ""))
                        cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
                        cmd.Parameters.AddWithValue("?", If(apDto.ApBk_SessionCode, ""))
                    Else
                        CQty = "select F_APPOINT_EXISTS(To_DATE('" & FromTime & "','dd/MM/yyyy hh24:mi:ss'), " & _
                                                    " To_DATE('" & ToTime & "','dd/MM/yyyy hh24:mi:ss'), ?," & Str(NewAppFlag) & ", " & Str(apDto.ApBk_AppToken) & _
                                                    ",?,?,null,null,?) as ReType from dual"
                        cmd.Parameters.AddWithValue("?", If(apDto.ApBk_DoctorCode, ""))
                        cmd.Parameters.AddWithValue("?", If(apDto.ApBk_PtNo, ""))
                        cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
                        cmd.Parameters.AddWithValue("?", If(apDto.ApBk_SessionCode, ""))

                    End If

                Else

                    ' A new booking fills every argument: doctor, patient, hospital, member
                    ' serial, portal user and session, bound in that order.
                    CQty = "select F_APPOINT_EXISTS(To_DATE('" & FromTime & "','dd/MM/yyyy hh24:mi:ss'), " & _
                                                       " To_DATE('" & ToTime & "','dd/MM/yyyy hh24:mi:ss'), ?," & Str(NewAppFlag) & ", " & Str(apDto.ApBk_AppToken) & _
                                                   ",?,?,?,?,?) as ReType from dual"
                    cmd.Parameters.AddWithValue("?", If(apDto.ApBk_DoctorCode, ""))
                    cmd.Parameters.AddWithValue("?", If(apDto.ApBk_PtNo, ""))
                    cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
                    cmd.Parameters.AddWithValue("?", If(apDto.MemberSlno, ""))
                    cmd.Parameters.AddWithValue("?", If(apDto.PortalUserCode, ""))
                    cmd.Parameters.AddWithValue("?", If(apDto.ApBk_SessionCode, ""))
                End If

            Else
                CQty = "select F_STANDBYAPPOINT_EXISTS(To_DATE('" & FromTime & "','dd/MM/yyyy hh24:mi:ss'), " & _
                             " To_DATE('" & ToTime & "','dd/MM/yyyy hh24:mi:ss'), ?," & Str(NewAppFlag) & ", " & Str(apDto.ApBk_AppToken) & _
                            ",null,?) as ReType from dual"
                cmd.Parameters.AddWithValue("?", If(apDto.ApBk_DoctorCode, ""))
                cmd.Parameters.AddWithValue("?", If(MHCODE, ""))

            End If


            cmd.CommandText = CQty
            Using rdrUserGroup As OleDbDataReader = cmd.ExecuteReader
                ' A function call selected from dual yields one row, so a single Read positions on
                ' it.
                rdrUserGroup.Read()
                Return CInt(rdrUserGroup.GetValue(0))

            End Using


        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                            " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Rethrowing passes the failure to the caller with its original stack trace instead of
            ' returning a value.
            Throw

        Finally
            cmd.Dispose()
            objConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Loads one booking by BK_SLNO and local hospital code into a DataTable. Type "S" reads the
    ''' booking with its doctor, speciality, session, hospitals, patient and salutation; Type "T"
    ''' also joins DOCSESSION to work out the token's time slot. Any other Type leaves the command
    ''' text empty, so execution fails and the method logs and returns Nothing.
    ''' </summary>
    Public Function GetAppointmentInfo(ByVal Bkslno As Long, ByVal LhCode As String, ByVal SlotSerial As String, Optional ByVal Type As String = "S") As DataTable
        Dim objSettings As New AppSettings
        Dim cmd As OleDbCommand
        Dim objConn As New OleDbConnection
        cmd = New OleDbCommand

        Dim AppointmentInfo As New DataTable
        Dim Cqty As String = ""
        Try

            objConn.ConnectionString = objSettings.GetConnectionString
            objConn.Open()
            cmd.Connection = objConn

            Select Case Type
                Case "S"
                    Cqty = " SELECT  "
                    Cqty += "A.BK_SLNO ApBk_SLNO,A.LH_CODE ApBk_LocalHospitalCode,A.DO_CODE ApBk_DoctorCode,A.PTD_DATE ApBk_AppDate,to_char(A.PTD_DATE,'dd/MM/yyyy') ApBk_CAppDate, "
                    Cqty += "A.DON_TOKEN ApBk_AppToken, A.CS_CODE ApBk_SessionCode, A.PT_NO ApBk_PtNo, A.PTD_DATETIME ApBk_AppFrom, A.PTD_TODATETIME ApBk_AppTo,  "
                    Cqty += " TO_NUMBER(TO_CHAR(A.PTD_DATETIME,'HH24MI')) ApBk_AppNFrom, TO_NUMBER(TO_CHAR(A.PTD_TODATETIME,'HH24MI')) ApBk_AppNTo, "
                    Cqty += "A.MH_CODE ApBk_AppHospitalCode,A.SA_CODE ApBk_PtSalutationCode, I.SAC_ALIAS || '  ' || A.PTC_NAME ApBk_PtName,nvl(A.PTC_ADD1,' ') ApBk_PtAddress,nvl(A.PTC_EMAIL,' ') ApBk_PtEmail,  "
                    Cqty += "nvl(A.PTC_MOBILE,'') ApBk_PtMobile,nvl(A.ADC_LOPHONE,'') ApBk_PtPhone, nvl(A.PTC_REMARKS,'') ApBk_AppRemarks, "
                    Cqty += " nvl(A.ADD_DATE,A.DOD_EDDATE) ApBk_AppCreatedOn,A.US_CODE ApBk_AppUserCode,nvl(A.PTC_STANDBY,'N') ApBk_AppStandBy,nvl(A.PTC_CONFIRM,'N') ApBk_AppConfirm, nvl(A.ADC_CANCEL,'N') ApBk_AppCancel,  "
                    Cqty += "A.ADV_CANCELREMARK ApBk_AppCancelRemark,nvl(A.PTC_MARK,'N') ApBk_AppArrivalMark, A.ADV_FROM ApBk_AppFromModule, A.ADV_EDDATE EditDate , A.adc_createduser CreatedUserCode , "
                    ' Sex maps M, F, T and O to words, and any other code, null included, to
                    ' Other.
                    Cqty += "B.DOC_NAME DOC_NAME,C.SPC_DESC ,D.CSC_DESC,E.MHC_DESC AppHospital,F.MHC_DESC LocalHosiptal,decode(H.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Sex, H.PTD_DOB Dob, "
                    Cqty += "A.OPDC_CODE OPDTypeCode, A.PTD_DATETIME TIMESLOT,A.APN_SERIALNO,A.RPC_SLNO,NVL(A.ADC_CONSULTFEE,'N') ADC_CONSULTFEE,TO_CHAR(A.PTD_DATETIME,'dd/MM/yyyy hh:mi:ss AM') AppnTime,A.PUN_SLNO, A.PPN_MEMBERSLNO, "
                    Cqty += " (select nvl(USC_NAME,'') from Users where Users.US_CODE=A.US_CODE) EditedBy, "
                    ' EditedBy and CreatedBy are scalar subqueries on Users, giving null when the
                    ' user code has no match.
                    Cqty += " (select nvl(USC_NAME,'') from Users where Users.US_CODE=A.adc_createduser) CreatedBy,NVL(ADC_TELECONSULT,'N') ADC_TELECONSULT,A.ADC_TELECONSULTID,ADD_TELECONSULTTIME "

                    ' MultiHospital appears twice: E is the booking's hospital through MH_CODE and
                    ' F the local hospital through LH_CODE.
                    Cqty += "from advbookblck A, Doctor B, Speciality C, CSession D,MultiHospital E,MultiHospital F,Patient H,salutation I where  "
                    Cqty += "A.DO_CODE=B.DO_CODE and B.SP_CODE=C.SP_CODE and A.CS_CODE=D.CS_CODE AND "
                    Cqty += "A.MH_CODE=E.MH_CODE and A.CS_CODE=D.CS_CODE AND "
                    ' Patient and salutation are outer joined with (+), so a booking without a
                    ' patient master row or salutation still returns, with a null birth date and
                    ' Sex shown as Other.
                    Cqty += "A.PT_NO=H.PT_NO(+) and A.SA_CODE=I.SA_CODE(+) and "
                    Cqty += "A.LH_CODE=F.MH_CODE and A.LH_CODE=? "
                    cmd.Parameters.AddWithValue("?", If(LhCode, ""))
                    ' The serial is a Long and is written into the text as a number, while the
                    ' hospital code is bound as a parameter.
                    Cqty += "and A.BK_SLNO=" & Bkslno
                Case "T"
                    Cqty = " SELECT A.BK_SLNO APBK_SLNO, "
                    Cqty += "       A.LH_CODE APBK_LOCALHOSPITALCODE, "
                    Cqty += "       A.DO_CODE APBK_DOCTORCODE, "
                    Cqty += "       A.PTD_DATE APBK_APPDATE, "
                    Cqty += "       TO_CHAR (A.PTD_DATE, 'dd/MM/yyyy') APBK_CAPPDATE, "
                    Cqty += "       A.DON_TOKEN APBK_APPTOKEN, "
                    Cqty += "       A.CS_CODE APBK_SESSIONCODE, "
                    Cqty += "       A.PT_NO APBK_PTNO, "
                    Cqty += "       A.PTD_DATETIME APBK_APPFROM, "
                    Cqty += "       A.PTD_TODATETIME APBK_APPTO, "
                    Cqty += "       TO_NUMBER (TO_CHAR (A.PTD_DATETIME, 'HH24MI')) APBK_APPNFROM, "
                    Cqty += "       TO_NUMBER (TO_CHAR (A.PTD_TODATETIME, 'HH24MI')) APBK_APPNTO, "
                    Cqty += "       A.MH_CODE APBK_APPHOSPITALCODE, "
                    Cqty += "       A.SA_CODE APBK_PTSALUTATIONCODE, "
                    Cqty += "       I.SAC_ALIAS || '  ' || A.PTC_NAME APBK_PTNAME, "
                    Cqty += "       NVL (A.PTC_ADD1, ' ') APBK_PTADDRESS, "
                    Cqty += "       NVL (A.PTC_EMAIL, ' ') APBK_PTEMAIL, "
                    Cqty += "       NVL (A.PTC_MOBILE, '') APBK_PTMOBILE, "
                    Cqty += "       NVL (A.ADC_LOPHONE, '') APBK_PTPHONE, "
                    Cqty += "       NVL (A.PTC_REMARKS, '') APBK_APPREMARKS, "
                    Cqty += "       NVL (A.ADD_DATE, A.DOD_EDDATE) APBK_APPCREATEDON, "
                    Cqty += "       A.US_CODE APBK_APPUSERCODE, "
                    Cqty += "       NVL (A.PTC_STANDBY, 'N') APBK_APPSTANDBY, "
                    Cqty += "       NVL (A.PTC_CONFIRM, 'N') APBK_APPCONFIRM, "
                    Cqty += "       NVL (A.ADC_CANCEL, 'N') APBK_APPCANCEL, "
                    Cqty += "       A.ADV_CANCELREMARK APBK_APPCANCELREMARK, "
                    Cqty += "       NVL (A.PTC_MARK, 'N') APBK_APPARRIVALMARK, "
                    Cqty += "       A.ADV_FROM APBK_APPFROMMODULE, "
                    Cqty += "       A.ADV_EDDATE EDITDATE, "
                    Cqty += "      A.adc_createduser CreatedUserCode, "
                    Cqty += "       B.DOC_NAME DOC_NAME, "
                    Cqty += "       C.SPC_DESC, "
                    Cqty += "       D.CSC_DESC, "
                    Cqty += "       E.MHC_DESC APPHOSPITAL, "
                    Cqty += "       F.MHC_DESC LOCALHOSIPTAL, "
                    Cqty += " (select nvl(USC_NAME,'') from Users where Users.US_CODE=A.US_CODE) EditedBy, "
                    Cqty += " (select nvl(USC_NAME,'') from Users where Users.US_CODE=A.adc_createduser) CreatedBy, "
                    ' Unlike the "S" query, Sex maps only M and F and returns an empty string,
                    ' which Oracle treats as null, for any other code.
                    Cqty += "       DECODE (H.PTC_SEX,  'M', 'Male',  'F', 'Female',  '') SEX, "
                    Cqty += "       H.PTD_DOB DOB, "
                    Cqty += "       A.OPDC_CODE OPDTYPECODE, "
                    Cqty += "       NVL (DOCSESSION.SSN_DURATION, 0) SSN_DURATION, "
                    Cqty += "       D.CSN_STIME, "
                    Cqty += "       D.CSN_ETIME, "
                    Cqty += "       (CASE "
                    Cqty += "           WHEN SSN_DURATION IS NOT NULL "
                    Cqty += "           THEN "
                    ' TIMESLOT is the session start, taken from DOD_CON_STARTDT or else the
                    ' session's CSN_STIME, plus (token - 1) slots; dividing minutes by 1440 turns
                    ' them into a fraction of a day for Oracle date arithmetic. With a 10 minute
                    ' duration, token 4 lands 30 minutes after the start; a null SSN_DURATION
                    ' gives a null TIMESLOT.
                    Cqty += "              (NVL(DOCSESSION.DOD_CON_STARTDT,D.CSN_STIME) + (SSN_DURATION * (A.DON_TOKEN-1) / 1440)) "
                    Cqty += "           ELSE "
                    Cqty += "               NULL "
                    Cqty += "        END) "
                    Cqty += "          TIMESLOT,A.APN_SERIALNO,A.RPC_SLNO,NVL(A.ADC_CONSULTFEE,'N') ADC_CONSULTFEE,TO_CHAR(A.PTD_DATETIME,'dd/MM/yyyy hh:mi:ss AM') AppnTime,"
                    Cqty += "  A.PUN_SLNO, A.PPN_MEMBERSLNO,NVL(ADC_TELECONSULT,'N') ADC_TELECONSULT,A.ADC_TELECONSULTID,ADD_TELECONSULTTIME   "

                    Cqty += "  FROM ADVBOOKBLCK A, "
                    Cqty += "       DOCTOR B, "
                    Cqty += "       SPECIALITY C, "
                    Cqty += "       CSESSION D, "
                    Cqty += "       MULTIHOSPITAL E, "
                    Cqty += "       MULTIHOSPITAL F, "
                    Cqty += "       PATIENT H, "
                    Cqty += "       SALUTATION I, "
                    Cqty += "       DOCSESSION "
                    Cqty += " WHERE     A.DO_CODE = B.DO_CODE "
                    Cqty += "       AND B.SP_CODE = C.SP_CODE "
                    Cqty += "       AND A.CS_CODE = D.CS_CODE "
                    Cqty += "       AND A.MH_CODE = E.MH_CODE "
                    Cqty += "       AND A.CS_CODE = D.CS_CODE "
                    Cqty += "       AND A.PT_NO = H.PT_NO(+) "
                    Cqty += "       AND A.SA_CODE = I.SA_CODE(+) "
                    Cqty += "       AND A.LH_CODE = F.MH_CODE "
                    ' DOCSESSION is inner joined on session, doctor and SSC_MHCODE, so a booking
                    ' whose doctor has no session row for this local hospital returns no row at
                    ' all.
                    Cqty += "       AND D.CS_CODE = DOCSESSION.CS_CODE "
                    Cqty += "       AND A.DO_CODE = DOCSESSION.DO_CODE "
                    Cqty += "       AND DOCSESSION.SSC_MHCODE = ? "
                    ' Both '?' markers take LhCode and are added in the order they appear in the
                    ' text.
                    cmd.Parameters.AddWithValue("?", If(LhCode, ""))
                    Cqty += "       AND A.LH_CODE = ? "
                    cmd.Parameters.AddWithValue("?", If(LhCode, ""))
                    Cqty += "       AND A.BK_SLNO = " & Bkslno & " "

            End Select


            cmd.CommandText = Cqty
            Using rdrUserGroup As OleDbDataReader = cmd.ExecuteReader()
                AppointmentInfo.Load(rdrUserGroup)

            End Using

            objConn.Close()

            Return AppointmentInfo

        Catch ex As Exception
            ' As in the history query, a failure yields Nothing, which callers must handle apart
            ' from an empty table.
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                            " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            objConn.Dispose()
        End Try

    End Function

End Class
