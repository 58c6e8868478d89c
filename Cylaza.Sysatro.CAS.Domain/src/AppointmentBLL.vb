' Business rules for appointment booking, sitting between callers and SqlDataLayer.AppointmentDAL.
' Create, CreateAppointment and Update run the same pipeline: IsValid checks the fields,
' UserProfileDAL.GetUserRights loads the caller's rights for this hospital,
' CheckAppTimeDuplication looks for clashes, and only then does the DAL write. Cancel skips
' validation and the clash check but still checks rights. Every other method forwards its
' arguments unchanged to the DAL method of the same or a similar name. The class has no fields,
' and each method builds its own DAL objects, so calls share no state and can be made in any
' order.
Option Strict Off
Imports System
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.Security.CentralUserManagement


''' <summary>
''' Holds no instance state, so any instance behaves the same. A caller can make one per request or
''' reuse one without affecting results.
''' </summary>
Public Class AppointmentBLL

#Region "Methods"


    ''' <summary>
    ''' Returns True or throws an Exception whose message names the first rule that failed; it never
    ''' returns False. Checks run top to bottom, so when a DTO breaks several rules, only the first
    ''' one's message is reported. When editmode is True, the final block is skipped. For Provision
    ''' mode that block rejects slots whose start time has already passed today.
    ''' </summary>
    Public Function IsValid(ByVal appDto As AppointmentDto, Optional ByVal editmode As Boolean = False) As Boolean
        ' Receives the start moment rebuilt from the appointment date and its from-time. It is
        ' only assigned by the TryParseExact call further down, and it is only read when that
        ' parse succeeds.
        Dim _CurrentTime As DateTime
        ''''  Simple validations
        If appDto.ApBk_AppMode = HospitalSettingsDto.AppointmentModes.Provision Then
            ' Provision-mode bookings must carry a schedule serial. Token-mode bookings need a
            ' session code instead (checked below), so each mode has its own required key.
            If appDto.ApBk_ScheduleSerial.Trim.Length = 0 Then Throw New Exception("Schedule Information is not available.")
        End If
        ' Length rules apply to the trimmed value. "A  " counts as 1 character and passes, while "
        ' " trims to 0 and is rejected as blank.
        If appDto.ApBk_LocalHospitalCode.Trim.Length = 0 Then Throw New Exception("Local Hospital Code cannot be blank.")
        ' Together with the blank check above, this allows a hospital code of 1 or 2 characters
        ' after trimming. For example, "12" passes and "123" throws with [3] in the message.
        If appDto.ApBk_LocalHospitalCode.Trim.Length > 2 Then Throw New Exception("Appointment Name length exceeds [" & appDto.ApBk_LocalHospitalCode.Trim.Length & "] the limit of 2 characters.")
        ' The doctor code must be 1 to 4 characters after trimming. The blank check runs before
        ' the length check.
        If appDto.ApBk_DoctorCode.Trim.Length = 0 Then Throw New Exception("Doctor Code cannot be blank.")
        If appDto.ApBk_DoctorCode.Trim.Length > 4 Then Throw New Exception("Doctor Code length exceeds [" & appDto.ApBk_DoctorCode.Trim.Length & "] the limit of 4 characters.")
        ' Session code limits apply only in Token mode. Other modes may leave it empty or longer
        ' than 4 characters.
        If appDto.ApBk_AppMode = HospitalSettingsDto.AppointmentModes.Token Then
            If appDto.ApBk_SessionCode.Trim.Length = 0 Then Throw New Exception("Session Code cannot be blank.")
            If appDto.ApBk_SessionCode.Trim.Length > 4 Then Throw New Exception("Session Code length exceeds [" & appDto.ApBk_SessionCode.Trim.Length & "] the limit of 4 characters.")
        End If
        ' Compares only the date part, so any time today passes here. The time of day is checked
        ' later, for new Provision bookings only.
        If appDto.ApBk_AppDate.Date < DateTime.Today Then Throw New Exception("Appointment Date cannot be less than current date.")
        ' The optional patient fields (address, patient number, phone, mobile, remarks, e-mail,
        ' cancel remark) have only upper limits. Empty values pass.
        If appDto.ApBk_PtAddress.Trim.Length > 80 Then Throw New Exception("Address length exceeds [" & appDto.ApBk_PtAddress.Trim.Length & "] the limit of 80 characters.")
        If appDto.ApBk_PtNo.Trim.Length > 10 Then Throw New Exception("Patient No length exceeds [" & appDto.ApBk_PtNo.Trim.Length & "] the limit of 10 characters.")
        If appDto.ApBk_PtPhone.Trim.Length > 25 Then Throw New Exception("Phone length exceeds [" & appDto.ApBk_PtPhone.Trim.Length & "] the limit of 25 characters.")
        If appDto.ApBk_PtSalutationCode.Trim.Length > 4 Then Throw New Exception("Salutation Code length exceeds [" & appDto.ApBk_PtSalutationCode.Trim.Length & "] the limit of 4 characters.")
        ' The length check runs before the blank check. A salutation code must still be 1 to 4
        ' characters after trimming.
        If appDto.ApBk_PtSalutationCode.Trim.Length = 0 Then Throw New Exception("Salutation Code cannot be blank.")
        ' The user code must be 1 to 4 characters. The same code is later used to look up rights,
        ' so a code that fails here never reaches the rights lookup.
        If appDto.UserCode.Trim.Length > 4 Then Throw New Exception("User Code length exceeds [" & appDto.UserCode.Trim.Length & "] the limit of 4 characters.")
        If appDto.UserCode.Trim.Length = 0 Then Throw New Exception("User Code cannot be blank.")
        If appDto.ApBk_PtMobile.Trim.Length > 25 Then Throw New Exception("Mobile length exceeds [" & appDto.ApBk_PtMobile.Trim.Length & "] the limit of 25 characters.")
        If appDto.ApBk_AppRemarks.Trim.Length > 250 Then Throw New Exception("Appointment Remarks length exceeds [" & appDto.ApBk_AppRemarks.Trim.Length & "] the limit of 250 characters.")
        If appDto.ApBk_PtEmail.Trim.Length > 70 Then Throw New Exception("E-mail length exceeds [" & appDto.ApBk_PtEmail.Trim.Length & "] the limit of 70 characters.")
        If appDto.ApBk_LocalHospitalCode.Trim.Length > 2 Then Throw New Exception("Local Hospital Code exceeds [" & appDto.ApBk_LocalHospitalCode.Trim.Length & "] the limit of 2 characters.")
        If appDto.ApBk_AppCancelRemark.Trim.Length > 70 Then Throw New Exception("Cancel Remark length exceeds [" & appDto.ApBk_AppCancelRemark.Trim.Length & "] the limit of 70 characters.")
        ' An arrival mark of exactly "Y" blocks the operation. Create, CreateAppointment and
        ' Update all call this method, so an arrived patient's appointment can be neither created
        ' nor edited through this class.
        If appDto.ApBk_AppArrivalMark = "Y" Then Throw New Exception("Cannot modify Appointment. Patient is already arrived.")
        ' Only new bookings get the past-time checks. Update passes editmode, so an existing
        ' appointment can be changed even when its slot has already started.
        If Not editmode Then
            If appDto.ApBk_AppMode = HospitalSettingsDto.AppointmentModes.Provision Then
                ' Rebuilds a single date-time from two values: the date part of ApBk_AppDate and
                ' the time part of ApBk_AppFrom. Each is formatted with the invariant culture in
                ' the same pattern the parse expects. For example, day D with a from-time of
                ' 09:30:00 gives D at 09:30:00. The string has no offset, so AdjustToUniversal
                ' applies no shift, and the wall-clock value is compared with local Now. If the
                ' parse failed, the time check would be skipped rather than thrown.
                If DateTime.TryParseExact(appDto.ApBk_AppDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & appDto.ApBk_AppFrom.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), "dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal, _CurrentTime) Then
                    ' Rejects a Provision slot earlier today. For example, a 09:30 slot booked at
                    ' 10:00 on the same day throws, even though the date check above passed.
                    If _CurrentTime < DateAndTime.Now Then Throw New Exception("Appointment Time cannot be less than current time.")
                End If
            Else
                ' Non-Provision modes, such as Token, check only the date. Any booking for today
                ' passes, whatever its time.
                If appDto.ApBk_AppDate < DateTime.Today Then Throw New Exception("Appointment Date cannot be less than current date.")
            End If
        End If
        ' Reached only when no rule threw. The callers ignore this value and rely on the
        ' exceptions instead.
        Return True
    End Function

    ''' <summary>
    ''' Main path for booking a new appointment: validate, check Add rights, check for clashes, then
    ''' write. CreateByCopy, MoveAppointment, _oldAppDto, Updatecontact and SendSms are not used
    ''' here except to pass on to the DAL. MoveAppointment is also given to the clash check, so a
    ''' moved booking can be told apart from a fresh one. The returned DTO is whatever
    ''' CreateAppointment in the DAL produces.
    ''' </summary>
    Public Function Create(ByVal appDto As AppointmentDto, Optional ByVal CreateByCopy As Boolean = False, Optional ByVal MoveAppointment As Boolean = False, Optional ByVal _oldAppDto As AppointmentDto = Nothing, Optional ByVal Updatecontact As String = "", Optional ByVal SendSms As String = "Y") As AppointmentDto
        Dim DALappDTO As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        ' Called without editmode, so a new Provision booking whose start time has passed is
        ' refused. Any validation exception propagates before rights are read or the database is
        ' touched.
        Dim Retval = IsValid(appDto)
        Dim TmpRights As UserRightsDto = New UserRightsDto()
        Dim UserprofileDAL As SqlDataLayer.UserProfileDAL = New SqlDataLayer.UserProfileDAL()
        ' A standby booking is authorised by the substitute-entry right rather than the normal
        ' appointment-entry right. The lookup is scoped to the user code, the "WP" value and the
        ' booking's local hospital code.
        If appDto.ApBk_AppStandBy = "Y" Then
            TmpRights = UserprofileDAL.GetUserRights(appDto.UserCode, "WP", "SUBSTITUE ENTRY FOR APPOINTMENT ENTRY", appDto.ApBk_LocalHospitalCode)
            ' The substitute-entry right grants only Process. Copying it into Add and Edit makes
            ' one flag control every standby action.
            TmpRights.Add = TmpRights.Process
            TmpRights.Edit = TmpRights.Process
            ' In VB the first = assigns and the second = compares. Delete therefore receives the
            ' result of Process = True, which for a Boolean Process is the same value as Process.
            TmpRights.Delete = TmpRights.Process = True
        Else
            TmpRights = UserprofileDAL.GetUserRights(appDto.UserCode, "WP", "APPOINTMENT ENTRY", appDto.ApBk_LocalHospitalCode)
        End If
        ' Adding needs the Add right. The message tells the caller whether the standby right or
        ' the normal right was missing.
        If Not TmpRights.Add Then
            If appDto.ApBk_AppStandBy = "Y" Then
                Throw New Exception("You have no rights to add a Standby Appointment.")
            Else
                Throw New Exception("You have no rights to add new Appointment.")
            End If
        End If
        'Ideally it should be Procedure which take care of the locking case.
        Dim Overlap1 As Integer = DALappDTO.CheckAppTimeDuplication(appDto, 1, MoveAppointment, appDto.ApBk_LocalHospitalCode)
        ' CheckAppTimeDuplication is called in mode 1, with the move flag and the hospital code,
        ' and returns a code. 1 means a slot clash, 2 a block, 3 the same patient at the same time
        ' with another doctor, and 4 the same patient on the same day with the same doctor. Any
        ' other value, for example 0, lets the booking go ahead. The check and the write below are
        ' two separate DAL calls.
        If Overlap1 = 1 Then Throw New Exception("Appointment is already Existing/Overlapping with another slot.  Please try Again")
        If Overlap1 = 2 Then Throw New Exception("Appointment is Overlapping with a Block.  Please try Again.")
        If Overlap1 = 3 Then Throw New Exception("Patient already have an appointment for the same time with different doctor.")
        If Overlap1 = 4 Then Throw New Exception("Patient already have an appointment for the same day with same doctor.")
        ' Only reached after validation, rights and the clash check have all passed.
        Return DALappDTO.CreateAppointment(appDto, CreateByCopy, MoveAppointment, _oldAppDto, Updatecontact, SendSms)
    End Function

    ''' <summary>
    ''' Turns a pending entry identified by slno into a booking. It runs the same validation, rights
    ''' and clash rules as Create, with no move and no copy options.
    ''' </summary>
    Public Function CreateAppointment(ByVal appDto As AppointmentDto, ByVal slno As String) As AppointmentDto
        Dim DALappDTO As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Dim Retval = IsValid(appDto)
        Dim TmpRights As UserRightsDto = New UserRightsDto()
        Dim UserprofileDAL As SqlDataLayer.UserProfileDAL = New SqlDataLayer.UserProfileDAL()
        ' Rights are resolved exactly as in Create: standby bookings use the substitute-entry
        ' right, with its Process flag copied into Add, Edit and Delete.
        If appDto.ApBk_AppStandBy = "Y" Then
            TmpRights = UserprofileDAL.GetUserRights(appDto.UserCode, "WP", "SUBSTITUE ENTRY FOR APPOINTMENT ENTRY", appDto.ApBk_LocalHospitalCode)
            TmpRights.Add = TmpRights.Process
            TmpRights.Edit = TmpRights.Process
            TmpRights.Delete = TmpRights.Process = True
        Else
            TmpRights = UserprofileDAL.GetUserRights(appDto.UserCode, "WP", "APPOINTMENT ENTRY", appDto.ApBk_LocalHospitalCode)
        End If
        ' Converting a pending entry counts as adding, so the Add right is required, not Edit.
        If Not TmpRights.Add Then
            If appDto.ApBk_AppStandBy = "Y" Then
                Throw New Exception("You have no rights to add a Standby Appointment.")
            Else
                Throw New Exception("You have no rights to add new Appointment.")
            End If
        End If
        'Ideally it should be Procedure which take care of the locking case.
        Dim Overlap1 As Integer = DALappDTO.CheckAppTimeDuplication(appDto, 1, False, "")
        ' Here the clash check used mode 1 with MoveAppointment False and an empty hospital code,
        ' unlike Create, which passes the booking's hospital code. The same four result codes are
        ' rejected.
        If Overlap1 = 1 Then Throw New Exception("Appointment is already Existing/Overlapping with another slot.  Please try Again")
        If Overlap1 = 2 Then Throw New Exception("Appointment is Overlapping with a Block.  Please try Again.")
        If Overlap1 = 3 Then Throw New Exception("Patient already have an appointment for the same time with different doctor.")
        If Overlap1 = 4 Then Throw New Exception("Patient already have an appointment for the same day with same doctor.")
        ' The DAL receives the validated DTO and the pending serial; its returned DTO is passed
        ' back unchanged.
        Return DALappDTO.CreateAppointmentFromPending(appDto, slno)
    End Function

    ''' <summary>
    ''' Saves changes to an existing booking. It needs the Edit right, and clash checking uses mode
    ''' 2. When editmode is True, IsValid skips the past-time checks, so already-started Provision
    ''' slots can still be edited. Updatecontact is passed through to the DAL untouched.
    ''' </summary>
    Public Function Update(ByVal appDto As AppointmentDto, Optional ByVal Updatecontact As String = "", Optional ByVal editmode As Boolean = False) As AppointmentDto
        Dim DALappDTO As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Dim Retval = IsValid(appDto, editmode)
        Dim TmpRights As UserRightsDto = New UserRightsDto()
        Dim UserprofileDAL As SqlDataLayer.UserProfileDAL = New SqlDataLayer.UserProfileDAL()
        ' Standby bookings are again judged by the substitute-entry right, whose Process flag
        ' stands in for Edit.
        If appDto.ApBk_AppStandBy = "Y" Then
            TmpRights = UserprofileDAL.GetUserRights(appDto.UserCode, "WP", "SUBSTITUE ENTRY FOR APPOINTMENT ENTRY", appDto.ApBk_LocalHospitalCode)
            TmpRights.Add = TmpRights.Process
            TmpRights.Edit = TmpRights.Process
            TmpRights.Delete = TmpRights.Process = True
        Else
            TmpRights = UserprofileDAL.GetUserRights(appDto.UserCode, "WP", "APPOINTMENT ENTRY", appDto.ApBk_LocalHospitalCode)
        End If
        ' Editing needs the Edit right. An Add-only user cannot change a booking they created.
        If Not TmpRights.Edit Then
            If appDto.ApBk_AppStandBy = "Y" Then
                Throw New Exception("You have no rights to edit a Standby Appointment.")
            Else
                Throw New Exception("You have no rights to edit Appointment.")
            End If
        End If
        'Ideally it should be Procedure which take care of the locking case.
        Dim Overlap1 As Integer
        ' The hospital code is passed to the clash check only when the patient number is being
        ' changed ("Y" after trimming); otherwise an empty code is sent. So
        ' CheckAppTimeDuplication receives different scoping depending on this flag.
        If appDto.EditModeWithChngPtNo.Trim = "Y" Then
            Overlap1 = DALappDTO.CheckAppTimeDuplication(appDto, 2, False, appDto.ApBk_LocalHospitalCode)
        Else
            Overlap1 = DALappDTO.CheckAppTimeDuplication(appDto, 2, False, "")
        End If

        ' Only result codes 1 (slot clash) and 2 (block) stop an update. Codes 3 and 4, the
        ' patient-level conflicts that Create rejects, are let through here.
        If Overlap1 = 1 Then Throw New Exception("Appointment is already Existing/Overlapping with another slot.  Please try Again")
        If Overlap1 = 2 Then Throw New Exception("Appointment is Overlapping with a Block.  Please try Again.")
        ' The DAL's returned DTO is handed back as-is.
        Return DALappDTO.UpdateAppointment(appDto, Updatecontact)
    End Function

    ''' <summary>
    ''' Cancels a booking after checking the Delete right only. IsValid is not called, so a cancel
    ''' is not refused here for an arrived patient or a past date. SendSms defaults to "Y" and is
    ''' passed to the DAL unchanged, together with the DTO. The Boolean result comes straight from
    ''' CancelAppointment.
    ''' </summary>
    Public Function Cancel(ByVal appDto As AppointmentDto, Optional ByVal SendSms As String = "Y") As Boolean
        Dim DALappDTO As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Dim TmpRights As UserRightsDto = New UserRightsDto()
        Dim UserprofileDAL As SqlDataLayer.UserProfileDAL = New SqlDataLayer.UserProfileDAL()
        ' For standby bookings, Delete comes from the substitute-entry Process flag, using the
        ' assignment-and-comparison line as in Create.
        If appDto.ApBk_AppStandBy = "Y" Then
            TmpRights = UserprofileDAL.GetUserRights(appDto.UserCode, "WP", "SUBSTITUE ENTRY FOR APPOINTMENT ENTRY", appDto.ApBk_LocalHospitalCode)
            TmpRights.Add = TmpRights.Process
            TmpRights.Edit = TmpRights.Process
            TmpRights.Delete = TmpRights.Process = True
        Else
            TmpRights = UserprofileDAL.GetUserRights(appDto.UserCode, "WP", "APPOINTMENT ENTRY", appDto.ApBk_LocalHospitalCode)
        End If
        ' Without the Delete right, the cancel throws before any database write.
        If Not TmpRights.Delete Then
            If appDto.ApBk_AppStandBy = "Y" Then
                Throw New Exception("You have no rights to Delete Standby Appointment.")
            Else
                Throw New Exception("You have no rights to Delete Appointment.")
            End If
        End If
        Return DALappDTO.CancelAppointment(appDto, SendSms)
    End Function

    ''' <summary>
    ''' Returns the DAL's arrival status string unchanged. No rights check is made.
    ''' </summary>
    Public Function CheckArrivedStatus(ByVal appDto As AppointmentDto) As String
        Dim DALappDTO As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DALappDTO.CheckArrivedStatus(appDto)
    End Function
    ''' <summary>
    ''' Obtains an object based on the given Database Identity and
    ''' returns its Dto equivalent
    ''' </summary>
    ''' <param name="_Criteria"></param>
    ''' <returns>Dto object</returns>
    ''' <remarks></remarks>
    Public Function Retrieve(ByVal _Criteria As Criteria) As IEnumerable(Of AppointmentDto)
        ' The empty string given as the second argument to GetAppointment is the only value this
        ' method adds to the call.
        Dim DALAppdto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DALAppdto.GetAppointment(_Criteria, "")
    End Function

    ''' <summary>
    ''' Type defaults to "S" when the caller omits it. All four values go to the DAL unchanged.
    ''' </summary>
    Public Function GetAppointmentInfo(ByVal Bkslno As Long, ByVal LhCode As String, ByVal SlotSerial As String, Optional ByVal Type As String = "S") As DataTable
        Dim DALAppdto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DALAppdto.GetAppointmentInfo(Bkslno, LhCode, SlotSerial, Type)
    End Function

    ''' <summary>
    ''' This overload takes no criteria. The overload below filters by a Criteria object through a
    ''' different DAL overload.
    ''' </summary>
    Public Function RetrieveAsDt() As DataTable
        Dim DALAppdto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DALAppdto.GetAppointmentAsDt()
    End Function

    ''' <summary>
    ''' When the caller passes nothing, the filter text is an empty string, and it goes to the DAL
    ''' as given.
    ''' </summary>
    Public Function GetAppDtls(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim DALAppdto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DALAppdto.GetAppDtls(sFilterConditions)
    End Function
    Public Function RetrieveAsDt(ByVal _Criteria As Criteria) As DataTable
        Dim DALAppdto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DALAppdto.GetAppointmentAsDt(_Criteria)
    End Function
    Public Function GetAppointmentForDoctor(ByVal Hospital As String, ByVal DoctorId As String, ByVal FromDate As DateTime, ByVal toDate As DateTime) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetAppointmentForDoctor(Hospital, DoctorId, FromDate, toDate)
    End Function
    ''' <summary>
    ''' FutureApp defaults to False here, while GetUnRegisteredAppointments defaults it to True.
    ''' Callers that omit it get different behaviour from the two history lookups.
    ''' </summary>
    Public Function GetAppointmentHistory(ByVal PTNO As String, ByVal FromDate As Date, ByVal nBackDays As Integer, Optional ByVal FutureApp As Boolean = False, Optional ByVal DoCode As String = "") As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetAppointmentHistory(PTNO, FromDate, nBackDays, FutureApp, DoCode)
    End Function
    ''' <summary>
    ''' Returns the DAL's Long result for the schedule id without any conversion.
    ''' </summary>
    Public Function GetSheduleSlotDuration(ByVal scheduleId As String) As Long
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetSheduleSlotDuration(scheduleId)
    End Function
    Public Function GetAppointmentAsDt(ByVal sDoctorCode As String, ByVal dFromDate As Date, ByVal dToDate As Date, ByVal sHospitalCode As String) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetAppointmentAsDt(sDoctorCode, dFromDate, dToDate, sHospitalCode)
    End Function

    Public Function GetAppointmentDetails(ByVal Hospital As String, ByVal sDoctors As String, ByVal dFromDate As Date, ByVal dTodate As Date) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetAppointmentDetails(Hospital, sDoctors, dFromDate, dTodate)
    End Function
    ''' <summary>
    ''' When omitted, the session code is an empty string.
    ''' </summary>
    Public Function GetDocTokenSettings(ByVal sDoctorCode As String, ByVal sHospitalCode As String, Optional ByVal cSessionCode As String = "") As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetDocTokenSettings(sDoctorCode, sHospitalCode, cSessionCode)
    End Function
    Public Function GetLastVistNumberAndDate(ByVal Ptno As String, ByVal MhCode As String) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetLastVistNumberAndDate(Ptno, MhCode)
    End Function
    Public Function GetServicesForLastVisit(ByVal VsdDate As DateTime, ByVal Ptno As String) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetServicesForLastVisit(VsdDate, Ptno)
    End Function
    Public Function GetDoctorsLeaveFortheDay(ByVal DoctorCode As String, ByVal dDate As Date, ByVal MhCode As String) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetDoctorsLeaveFortheDay(DoctorCode, dDate, MhCode)
    End Function
    Public Function GetPendingProcedures(ByVal dDate As DateTime, Optional ByVal MhCode As String = "") As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetPendingProcedures(dDate, MhCode)
    End Function
    ''' <summary>
    ''' Forwards the user name and authorization id and returns the DAL's DataTable. No other check
    ''' happens in this layer.
    ''' </summary>
    Public Function AuthenticateCentralUser(ByVal UserName As String, ByVal gAuthorizationID As String) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.AuthenticateCentralUser(UserName, gAuthorizationID)
    End Function
    Public Function GetDefaultCounter(ByVal MhCode As String) As String
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetDefaultCounter(MhCode)
    End Function
    Public Function GetNonConsultingDays(ByVal sDoCode As String, ByVal sHospital As String) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetNonConsultingDays(sDoCode, sHospital)
    End Function
    ''' <summary>
    ''' All three filters default to empty strings, so a call with no arguments passes three empty
    ''' values.
    ''' </summary>
    Public Function GetcancellationReason(Optional ByVal sDoCode As String = "", Optional ByVal sHospital As String = "", Optional ByVal RSC_TYPE As String = "") As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetcancellationReason(sDoCode, sHospital, RSC_TYPE)
    End Function
    ''' <summary>
    ''' No return type is declared and Option Strict is Off, so the DAL result is returned as
    ''' Object. Callers must cast it themselves.
    ''' </summary>
    Public Function GetMultihospital(Optional ByVal mhcode As String = "")
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetMultihospital(mhcode)
    End Function
    Public Function GetSourceOfInformation(ByVal sWord As String) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetSourceOfInformation(sWord)
    End Function
    Public Function GetAgentName(ByVal sWord As String) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetAgentName(sWord)
    End Function
    Public Function getMultihospitalParam(ByVal UserCode As String, Optional ByVal MhCode As String = "") As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.getMultihospitalParam(UserCode, MhCode)
    End Function
    ''' <summary>
    ''' Returns the DAL's string array unchanged.
    ''' </summary>
    Public Function getHospitalTimeFormatType() As String()
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.getHospitalTimeFormatType()
    End Function
    ''' <summary>
    ''' Despite its name, this returns the DAL's counter lookup for the hospital code, typed as
    ''' Object.
    ''' </summary>
    Public Function getMultihospitalFromMHCode(ByVal mhcode As String)
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.getMultihospitalCounterFromMHCode(mhcode)
    End Function
    ''' <summary>
    ''' updateAppTypAndHrsOnly defaults to False and goes to the DAL with the list unchanged. The
    ''' result comes back as Object because no return type is declared.
    ''' </summary>
    Public Function saveCasPArameters(ByVal dat As List(Of CasParameters), Optional ByVal updateAppTypAndHrsOnly As Boolean = False)
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.saveCasPArameters(dat, updateAppTypAndHrsOnly)
    End Function
    Public Function GetAminities() As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetAminities()
    End Function
    ''' <summary>
    ''' MhCode is typed Object and goes to the DAL as received, and the result is returned as
    ''' Object.
    ''' </summary>
    Public Function GetSavedAminities(ByVal BkSlno As String, ByVal MhCode As Object)
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetSavedAminities(BkSlno, MhCode)
    End Function
    ''' <summary>
    ''' Returns the DAL's parameter list for the given user code.
    ''' </summary>
    Public Function getCAsParameters(ByVal usercode As String) As List(Of CasParameters)
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.getCAsParameters(usercode)
    End Function
    Public Function GetHospitalHolidays(ByVal Hospital As String) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetHospitalHolidays(Hospital)
    End Function
    Public Function GetAppointmentsForCancelling(ByVal sMhcode As String, ByVal sDoCode As String, ByVal dFromDate As DateTime, ByVal dToDate As DateTime) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetAppointmentsForCancelling(sMhcode, sDoCode, dFromDate, dToDate)
    End Function
    ''' <summary>
    ''' Retrieve Appointment based on _Criteria  provided to Patient portal
    ''' </summary>
    ''' <param name="_Criteria">Given Criteria provived for BokkingId, MhCode and DoCode</param>
    ''' <returns> Returns DataTable from DAL.GetPatientAppointment</returns>
    ''' <remarks></remarks>
    Public Function retrivePatientAppointment(ByVal _Criteria As Criteria, Optional ByVal DoctorCode As String = "")
        ' DoctorCode defaults to an empty string. The DAL result comes back as Object, because the
        ' declaration has no As clause.
        Dim DALAppdto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DALAppdto.retrivePatientAppointment(_Criteria, DoctorCode)
    End Function
    Public Function GetDoctorListForAPI(ByVal HospitalCode As String, ByVal DoctorCode As String, ByVal SpecialtyCode As String) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetDoctorListForAPI(HospitalCode, DoctorCode, SpecialtyCode)
    End Function
    ''' <summary>
    ''' FutureApp defaults to True, unlike GetAppointmentHistory, and is passed to the DAL along
    ''' with the phone, name, date range values and doctor code.
    ''' </summary>
    Public Function GetUnRegisteredAppointments(ByVal ptPhone As String, ByVal ptName As String, ByVal FromDate As Date, ByVal nBackDays As Integer, Optional ByVal FutureApp As Boolean = True, Optional ByVal DoCode As String = "") As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetUnRegisteredAppointments(ptPhone, ptName, FromDate, nBackDays, FutureApp, DoCode)
    End Function
    Public Function GetLastFourVisits(ByVal ptno As String, Optional ByVal mhCode As String = "") As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetLastFourVisits(ptno, mhCode)
    End Function
    Public Function GetLastFourAdmissionDetl(ByVal ptno As String, Optional ByVal mhCode As String = "") As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetLastFourAdmissionDetl(ptno, mhCode)
    End Function
    Public Function GetVisitDetails(ByVal Hospital As String, ByVal dFromDate As Date, ByVal dTodate As Date, ByVal username As String) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetVisitDetails(Hospital, dFromDate, dTodate, username)
    End Function

    Public Function GetCancelledAppointment(ByVal ApBkSlNo As String) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetCancelledAppointment(ApBkSlNo)
    End Function

    Public Function GetCancelledAppointments(ByVal HoCode As String, ByVal sDoctors As String, ByVal Fromdate As Date, ByVal todate As Date) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetCancelledAppointments(HoCode, sDoctors, Fromdate, todate)
    End Function
    ''' <summary>
    ''' When omitted, the source defaults to "PATIENTPORTAL" and the consultation type to "D". Both
    ''' are forwarded with the patient and fee DTOs.
    ''' </summary>
    Public Function GetFeesForPatient(ByVal dto As PatientDto, ByVal AppFee As AppFeeCalcDTO, Optional ByVal AppTakenFrom As String = "PATIENTPORTAL", Optional ByVal ConsultType As String = "D") As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetFeesForPatient(dto, AppFee, AppTakenFrom, ConsultType)
    End Function
    ''' <summary>
    ''' Forwards both DTOs and returns the DAL result as Object.
    ''' </summary>
    Public Function GetConsultationParams(ByVal dto As PatientDto, ByVal AppFee As AppFeeCalcDTO)
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetConsultationParams(dto, AppFee)
    End Function
    Public Function GetCreditCardExp() As String
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetCreditCardExp()
    End Function
    Public Function GetBlCodeofCounter(ByVal cCounterCode As String) As String
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetBlCodeofCounter(cCounterCode)
    End Function
    Public Function GetRefundStatus(ByVal RpcSlno As String) As String
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetRefundStatus(RpcSlno)
    End Function
    Public Function GetReceiptData(ByVal RpcSlno As String) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetReceiptData(RpcSlno)
    End Function
    ''' <summary>
    ''' The result is typed as Object because there is no As clause.
    ''' </summary>
    Public Function GetDoctorConType(ByVal DoCode As String)
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetDoctorConType(DoCode)
    End Function
    ''' <summary>
    ''' Forwards the patient and fee DTOs and returns the DAL result as Object.
    ''' </summary>
    Public Function CheckRenewal(ByVal dto As PatientDto, ByVal AppFee As AppFeeCalcDTO)
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.CheckRenewal(dto, AppFee)
    End Function
    Public Function GetPatientInfoFromVisit(ByVal BkSlno As String, ByVal MhCode As String) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetPatientInfoFromVisit(BkSlno, MhCode)
    End Function
    Public Function GetFutureAppointment(ByVal PTNO As String) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetFutureAppointment(PTNO)
    End Function
    Public Function GetPatientDetls(Optional ByVal ptno As String = "") As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetPatientDetls(ptno)
    End Function

    Public Function GetDrStandByappParam(ByVal DoctorCode As String, ByVal MhCode As String) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetDrStandByappParam(DoctorCode, MhCode)
    End Function
    ''' <summary>
    ''' This overload takes a booking serial and hospital code. The parameterless GetAminities above
    ''' calls the DAL overload with no arguments.
    ''' </summary>
    Public Function GetAminities(ByVal sBkcSlno As String, ByVal sMhCode As String) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetAminities(sBkcSlno, sMhCode)
    End Function
    Public Function GetDoctorsLeaveFortheDayForApi(ByVal DoctorCode As String, ByVal dDate As Date, ByVal MhCode As String) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetDoctorsLeaveFortheDayForApi(DoctorCode, dDate, MhCode)
    End Function
    Public Function GetAppointmentAsDtForApi(ByVal sDoctorCode As String, ByVal dFromDate As Date, ByVal dToDate As Date, ByVal sHospitalCode As String) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetAppointmentAsDtForApi(sDoctorCode, dFromDate, dToDate, sHospitalCode)
    End Function
    ''' <summary>
    ''' mhCode defaults to an empty string and goes to the DAL with the booking id.
    ''' </summary>
    Public Function GetSysDate(ByVal sBokkingId As String, Optional ByVal mhCode As String = "") As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetSysDate(sBokkingId, mhCode)
    End Function
    ''' <summary>
    ''' Forwards the hospital, doctor and scheme codes and returns the DAL result as Object.
    ''' </summary>
    Public Function GetTeleconsultFeesForPatient(ByVal HospitalCode As String, ByVal DoCode As String, ByVal SchemeCode As String)
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetTeleconsultFeesForPatient(HospitalCode, DoCode, SchemeCode)
    End Function
    Public Function GetAppointmentVisitInfo(ByVal vscSlno As String, ByVal mhCode As String) As DataTable
        Dim DAlAppDto As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DAlAppDto.GetAppointmentVisitInfo(vscSlno, mhCode)
    End Function
    ''' <summary>
    ''' Passes all nine token-change values straight to the DAL and returns its Boolean. No rights
    ''' or validation check is made in this layer.
    ''' </summary>
    Public Function SaveChangeToken(ByVal visitDate As Date, ByVal doCode As String, ByVal sessionCode As String, ByVal tokenNo As String, ByVal ptNo As String, ByVal mhCode As String, ByVal vscslno As String, ByVal bkslno As Int64, ByVal nCurToken As Integer) As Boolean

        Dim DALap As SqlDataLayer.AppointmentDAL = New SqlDataLayer.AppointmentDAL()
        Return DALap.SaveChangeToken(visitDate, doCode, sessionCode, tokenNo, ptNo, mhCode, vscslno, bkslno, nCurToken)
    End Function

#End Region
End Class
