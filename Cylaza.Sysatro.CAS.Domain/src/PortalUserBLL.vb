' Sits between portal and mobile-app callers and the SQL data layer. Nearly every public method
' creates a PortalUserDAL and returns what the matching data-layer method returns, with arguments
' in the same order and any optional defaults filled in here. GenerateToken reads one doctor's
' session row through this class's GetDoctorSessions. It then asks the data layer about one token
' number at a time until one is reported free. Create and GenerateCancelledAppointment follow one
' fixed order: load rights through UserProfileDAL, fold Process into Add for standby bookings,
' throw when Add is missing, run CheckAppTimeDuplication, throw on clash codes, and only then
' write.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer


''' <summary>
''' Business layer for the patient portal and mobile app. Each method builds its own
''' PortalUserDAL (or AppointmentDAL), so no state is shared between calls. Only GenerateToken,
''' Create and GenerateCancelledAppointment do any work here beyond passing the request on.
''' </summary>
Public Class PortalUserBLL


    ''' <summary>
    ''' An omitted DateofBirth arrives as Date's default (minimum) value, not a null, because a
    ''' VB Date cannot hold Nothing. The data layer sees that value whenever only PatientNo and
    ''' MobileNo are given.
    ''' </summary>
    Public Function ValidatePatient(ByVal PatientNo As String, Optional ByVal MobileNo As String = "", Optional ByVal DateofBirth As Date = Nothing) As System.Data.DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        ' Date's default is 1 January 0001 at midnight (Date.MinValue), so that exact value, not
        ' DBNull, is what reaches the data layer when DateofBirth is left out.
        Return _PortalUserDAL.ValidatePatient(PatientNo, MobileNo, DateofBirth)
    End Function

    ''' <summary>
    ''' No return type is declared, so this returns Object and callers get whatever the data
    ''' layer returns, unconverted.
    ''' </summary>
    Public Function CheckAPIStatus(ByVal UserName As String, ByVal APIName As String)
        ' UserName and APIName are handed down exactly as given; no trimming, case change or
        ' empty-value check happens in this layer.
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.CheckAPIStatus(UserName, APIName)
    End Function

    ''' <summary>
    ''' As in ValidatePatient, an omitted DateofBirth is Date's minimum value and an omitted
    ''' MobileNo is an empty string.
    ''' </summary>
    Public Function ValidatePatientForApi(ByVal PatientNo As String, Optional ByVal MobileNo As String = "", Optional ByVal DateofBirth As Date = Nothing) As System.Data.DataTable
        ' Takes the same three parameters, with the same defaults, as ValidatePatient and also
        ' returns a DataTable; the two differ here only in which data-layer method receives them.
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.ValidatePatientForApi(PatientNo, MobileNo, DateofBirth)
    End Function
    ''' <summary>
    ''' The PortalUserDto built by the data layer is returned as is, and the password reaches the
    ''' data layer exactly as the caller supplied it, with nothing done to it here.
    ''' </summary>
    Public Function ValidateUser(ByVal UserName As String, ByVal Password As String) As PortalUserDto
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.ValidateUser(UserName, Password)
    End Function

    ''' <summary>
    ''' No return type is declared, so the data layer's result comes back as Object.
    ''' </summary>
    Public Function RegisterUser(ByVal _portalUserDto As PortalUserDto)
        Dim _PortalUserDAL As New PortalUserDAL
        ' No field of _portalUserDto is read or checked before it is handed down, so an incomplete
        ' DTO reaches the data layer unchanged.
        Return _PortalUserDAL.RegisterUser(_portalUserDto)
    End Function
    ''' <summary>
    ''' PunCode is a Long here, as in GetLinkedPatients, UpdateMobileVerfication and
    ''' UpdateActivationID, while UserDetails and GetDefaultSettingsForUser take their PunCode as a
    ''' String.
    ''' </summary>
    Public Function MarkAsSendActivation(ByVal PunCode As Long) As Boolean
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.MarkAsSendActivation(PunCode)

    End Function
    ''' <summary>
    ''' ActivationId is a String passed as given; an empty or Nothing value is not rejected here and
    ''' goes to the data layer unchanged.
    ''' </summary>
    Public Function ActivateUser(ByVal ActivationId As String) As Boolean
        Dim _PortalUserDAL As New PortalUserDAL

        Return _PortalUserDAL.ActivateUser(ActivationId)

    End Function
    ''' <summary>
    ''' Returns the data layer's Boolean directly; CheckUserNameAvailability further down also takes
    ''' a user name but returns a DataTable instead.
    ''' </summary>
    Public Function CheckAvailability(ByVal UserName As String) As Boolean
        Dim _PortalUserDAL As New PortalUserDAL

        Return _PortalUserDAL.CheckAvailability(UserName)

    End Function

    ''' <summary>
    ''' Keyed by the Long PunCode, so a caller holding the code as text must convert it before
    ''' calling.
    ''' </summary>
    Public Function GetLinkedPatients(ByVal PunCode As Long) As System.Data.DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.GetLinkedPatients(PunCode)

    End Function
    Private Function ValidateEmail(ByVal EmailString As String) As Boolean
        Dim isMatched As Boolean = False
        Dim Email As New Text.RegularExpressions.Regex("([\w-+]+(?:\.[\w-+]+)*@(?:[\w-]+\.)+[a-zA-Z]{2,7})")
        ' IsMatch throws ArgumentNullException when EmailString is Nothing; an empty string cannot
        ' match the pattern and so returns False.
        If Email.IsMatch(EmailString) = True Then
            isMatched = True
        End If
        Return isMatched
    End Function


    ''' <summary>
    ''' The Boolean comes straight from the data layer. AddPatientToAccountFromAPI takes the same
    ''' DTO type but, having no As clause, returns Object.
    ''' </summary>
    Public Function AddPatientToAccount(ByVal _portalUserDto As PortalUserDto) As Boolean
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.AddPatientToAccount(_portalUserDto)

    End Function
    ''' <summary>
    ''' All three filters are Strings handed down unchanged; this layer does not turn an empty value
    ''' into Nothing or the reverse.
    ''' </summary>
    Public Function GetLabBillList(ByVal PatientNo As String, ByVal PatientName As String, ByVal HospitalCode As String) As System.Data.DataTable
        Return New PortalUserDAL().GetLabBillList(PatientNo, PatientName, HospitalCode)
    End Function
    ''' <summary>
    ''' Age is a String, not a number, so any text the caller sends, including an empty value,
    ''' reaches the data layer as given.
    ''' </summary>
    Public Function GetUserList(ByVal HospitalCode As String, ByVal Gender As String, ByVal Age As String, ByVal Location As String) As System.Data.DataTable
        Return New PortalUserDAL().GetUserList(HospitalCode, Gender, Age, Location)
    End Function
    ''' <summary>
    ''' Both arguments are required here. GetAppointmentBookingHistory, by contrast, makes its
    ''' hospital code optional.
    ''' </summary>
    Public Function GetScheduleList(ByVal PatientNo As String, ByVal HospitalCode As String) As System.Data.DataTable
        Return New PortalUserDAL().GetScheduleList(PatientNo, HospitalCode)
    End Function

    ''' <summary>
    ''' dDate is a String here, not a Date, so its format is whatever the caller sends; no parsing
    ''' or range check happens in this layer.
    ''' </summary>
    Public Function GetAppointmentDetailsForDoctor(ByVal Docode As String, ByVal HoCode As String, ByVal dDate As String) As System.Data.DataTable
        Return New PortalUserDAL().GetAppointmentDetailsForDoctor(Docode, HoCode, dDate)
    End Function

    ''' <summary>
    ''' Ptno defaults to the text "All", not an empty string, and FutureApp defaults to False.
    ''' Callers that leave them out get exactly those values passed down.
    ''' </summary>
    Public Function GetAppointmentBookingHistory(ByVal FromDate As Date, ByVal nBackDays As Integer, ByVal PunSlno As Long, Optional ByVal Ptno As String = "All", Optional ByVal FutureApp As Boolean = False, Optional ByVal HoCode As String = "") As System.Data.DataTable
        ' Worked call: GetAppointmentBookingHistory(d, 7, 42) passes d, 7, 42, "All", False and ""
        ' down in that order. VB compiles optional defaults into each call site, so changing a
        ' default here takes effect only where callers are rebuilt.
        Return New PortalUserDAL().GetAppointmentBookingHistory(FromDate, nBackDays, PunSlno, Ptno, FutureApp, HoCode)
    End Function

    ''' <summary>
    ''' DOB is a String here, unlike SearchPatient, which takes the birth date as a Date.
    ''' </summary>
    Public Function GetNonRegisteredAppointmentBooking(ByVal Mobilenumber As String, ByVal DOB As String, Optional ByVal HoCode As String = "") As System.Data.DataTable
        Return New PortalUserDAL().GetNonRegisteredAppointmentBooking(Mobilenumber, DOB, HoCode)
    End Function

    ''' <summary>
    ''' FromDate and ToDate carry no ByVal keyword; VB's default is ByVal, so they behave like the
    ''' explicit ones. Both are Strings, so no date check happens here.
    ''' </summary>
    Public Function GetBillcountDetails(FromDate As String, ToDate As String, Optional ByVal HospitalCode As String = "", Optional ByVal FormType As String = "") As System.Data.DataTable
        Return New PortalUserDAL().GetBillcountDetails(FromDate, ToDate, HospitalCode, FormType)
    End Function

    Public Function GetPatientADTList(ByVal PatientId As String, ByVal HospitalCode As String) As System.Data.DataTable
        Return New PortalUserDAL().GetPatientADTList(PatientId, HospitalCode)
    End Function

    ''' <summary>
    ''' Mobilenumber is passed exactly as typed; spaces or prefixes are not stripped in this layer.
    ''' </summary>
    Public Function GetMobilePatientList(ByVal Mobilenumber As String, ByVal HospitalCode As String) As System.Data.DataTable
        Return New PortalUserDAL().GetMobilePatientList(Mobilenumber, HospitalCode)
    End Function

    ''' <summary>
    ''' Takes the same DTO type as AddPatientToAccount; the data layer's Boolean comes back
    ''' unchanged.
    ''' </summary>
    Public Function InactiveActivePatientFromAccount(ByVal _portalUserDto As PortalUserDto) As Boolean
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.InactiveActivePatientFromAccount(_portalUserDto)

    End Function

    ''' <summary>
    ''' ALL is a single Char that defaults to "A"c, and us_code defaults to an empty string.
    ''' </summary>
    Public Function GetUsers(Optional ByVal us_code As String = "", Optional ByVal ALL As Char = "A"c) As System.Data.DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        ' ALL is a Char, so exactly one character reaches the data layer; us_code is passed as
        ' given, empty when left out.
        Return _PortalUserDAL.GetUsers(us_code, ALL)
    End Function

    ''' <summary>
    ''' Search defaults to an empty string, and that empty value is forwarded as is, not replaced
    ''' with any wildcard here.
    ''' </summary>
    Public Function GetProcedures(ByVal MH_CODE As String, Optional ByVal Search As String = "") As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.GetProcedures(MH_CODE, Search)
    End Function

    ''' <summary>
    ''' The settings DTO is forwarded whole, with none of its fields read here; its Boolean result
    ''' is returned without a check.
    ''' </summary>
    Public Function SaveGeneralSettings(ByVal SetingDTO As PortalGenSettingsDTO) As Boolean
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.SaveGeneralSettings(SetingDTO)
    End Function

    Public Function GetPortalGeneralSettings(ByVal MH_CODE As String) As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.GetPortalGeneralSettings(MH_CODE)
    End Function

    Public Function UserDetails(ByVal PunCode As String) As DataTable
        ' PunCode is a String here, unlike the Long-typed PunCode parameters of
        ' MarkAsSendActivation and GetLinkedPatients.
        Return New PortalUserDAL().UserDetails(PunCode)
    End Function
    ''' <summary>
    ''' Updatecontact and UpdatePassword declare no return type, so their results come back as
    ''' Object.
    ''' </summary>
    Public Function Updatecontact(ByVal PortalUserDto As PortalUserDto)
        ' The parameter shares its name with its type, which VB allows. Inside this method the
        ' name refers to the parameter.
        Return New PortalUserDAL().Updatecontact(PortalUserDto)
    End Function

    Public Function UpdatePassword(ByVal PortalUserDto As PortalUserDto)
        ' No field of the DTO is read here; the whole object is handed down.
        Return New PortalUserDAL().UpdatePassword(PortalUserDto)
    End Function

    Public Function GetDefaultSettingsForUser(ByVal PunCode As String, ByVal PatNo As String) As DataTable
        ' Both keys are Strings and both are required.
        Return New PortalUserDAL().GetDefaultSettingsForUser(PunCode, PatNo)
    End Function

    Public Function GetHospitalTableSettings() As DataTable
        ' There are no parameters, so the caller cannot narrow the result from this layer.
        Return New PortalUserDAL().GetHospitalTableSettings()
    End Function


    ''' <summary>
    ''' GenerateToken calls this and filters the rows itself on CS_CODE and SSC_MHCODE, then reads
    ''' TOTAL, SSN_INETSTART and SSN_ADVSTEP. Renaming or dropping any of those columns in the
    ''' returned table breaks token generation.
    ''' </summary>
    Public Function GetDoctorSessions(ByVal DoCode As String, Optional ByVal HoCode As String = "") As DataTable
        Return New PortalUserDAL().GetDoctorSessions(DoCode, HoCode)
    End Function

    ''' <summary>
    ''' The whole list goes down in one call; an empty list or Nothing is not caught here. With no
    ''' As clause, the result is Object.
    ''' </summary>
    Public Function SaveDoctorSettings(ByVal PortalUserDtolist As List(Of PortalUserDoctorSettingDTO))
        Return New PortalUserDAL().SaveDoctorSettings(PortalUserDtolist)
    End Function


    Public Function UpdateMultiHospitalDoctor(ByVal PortalUserDto As PortalUserDoctorSettingDTO)
        ' Takes the same DTO type as UpdateDoctor below; the two differ here only in the
        ' data-layer method called. Both return Object.
        Return New PortalUserDAL().UpdateMultiHospitalDoctor(PortalUserDto)
    End Function

    Public Function UpdateDoctor(ByVal PortalUserDto As PortalUserDoctorSettingDTO)
        Return New PortalUserDAL().UpdateDoctor(PortalUserDto)
    End Function

    Public Function GetAppointmentCount(ByVal CentralHospital As String, ByVal DoCode As String, ByVal MhCode As String) As Integer
        ' Returns the data layer's Integer as is; the argument order is CentralHospital, DoCode,
        ' MhCode.
        Return New PortalUserDAL().GetAppointmentCount(CentralHospital, DoCode, MhCode)
    End Function
    Public Function GetAppointmentCountForUser(ByVal UserCode As String, ByVal AppointmentDate As Date, ByVal DoCode As String) As Integer
        ' AppointmentDate is a Date, so any time part the caller sets is forwarded too.
        Return New PortalUserDAL().GetAppointmentCountForUser(UserCode, AppointmentDate, DoCode)
    End Function
    Public Function GetAppointmentCountForToken(ByVal SessionCode As String, ByVal AppointmentDate As Date, ByVal DoCode As String) As Integer
        ' SessionCode takes the place of UserCode; DoCode stays last, as in
        ' GetAppointmentCountForUser.
        Return New PortalUserDAL().GetAppointmentCountForToken(SessionCode, AppointmentDate, DoCode)
    End Function

    Public Function GetAppointmentCountForUserInToken(ByVal UserCode As String, ByVal AppointmentDate As Date, ByVal SessionCode As String, ByVal DoCode As String) As Integer
        ' Combines the user and session keys of the two methods above, in the order user, date,
        ' session, doctor.
        Return New PortalUserDAL().GetAppointmentCountForUserInToken(UserCode, AppointmentDate, SessionCode, DoCode)
    End Function
    ''' <summary>
    ''' AdvFrom defaults to "PP" when the caller does not say where the booking comes from.
    ''' </summary>
    Public Function GetPortalAppointmentCount_Token(ByVal AppointmentDate As Date, ByVal SessionCode As String, ByVal HospitalCode As String, ByVal DoCode As String, Optional ByVal AdvFrom As String = "PP") As Integer
        ' Worked call: leaving AdvFrom out sends "PP" as the fifth argument; any other code the
        ' caller passes goes down instead.
        Return New PortalUserDAL().GetPortalAppointmentCount_Token(AppointmentDate, SessionCode, HospitalCode, DoCode, AdvFrom)

    End Function

    ''' <summary>
    ''' Finds the first token number in the session that CheckTokenAvailability reports as free,
    ''' and returns it. Nothing is reserved here; it only reads. A second caller running at the
    ''' same time can be handed the same number before either one is saved. A return of 0 means
    ''' no free token was found in the range, or no session data came back.
    ''' </summary>
    Public Function GenerateToken(ByVal dAppDate As Date, ByVal DoCode As String, ByVal SessionCode As String, ByVal MhCode As String, ByVal UserCode As String) As Integer
        ' The answer; it is set only inside the loop, at the first token reported free.
        Dim intToken As Integer = 0
        ' First token to try; it stays 0 unless a matching session row is found.
        Dim nToken As Integer = 0
        ' Upper bound of the search, inclusive.
        Dim ChkAppCount As Integer = 0
        Dim AdvStep As Integer = 0
        Dim dt As DataTable
        ' The rows come from GetDoctorSessions for this doctor and hospital; the filter below
        ' narrows them to one session.
        dt = GetDoctorSessions(DoCode, MhCode)
        ' When GetDoctorSessions returns Nothing, the whole block is skipped, the step guard and
        ' loop included, and no availability call is made.
        If Not IsNothing(dt) Then
            If dt.Rows.Count > 0 Then

                ' Single quotes are doubled so that a code containing an apostrophe cannot end
                ' the string literal early in the DataTable filter expression. Only the first
                ' matching row is used, even if several match.
                Dim dr() = dt.Select("[CS_CODE]='" & Replace(SessionCode, "'", "''") & "' AND [SSC_MHCODE]='" & Replace(MhCode, "'", "''") & "'")

                ' DataTable.Select returns an empty array, not Nothing, when no row matches, so in
                ' practice the Count test below decides.
                If Not IsNothing(dr) Then
                    If dr.Count > 0 Then
                        ' Val reads the leading number in the value and gives 0 when there is
                        ' none. Its Double result is rounded on assignment to Integer. TOTAL
                        ' is the last token tried, SSN_INETSTART is the first and SSN_ADVSTEP
                        ' is the gap between them.
                        ChkAppCount = Val(dr(0)("TOTAL"))
                        ' Example: a start of 5, a total of 20 and a step of 2 make the loop try
                        ' 5, 7, 9 and so on up to 19. Token 20 is never tried, because the next
                        ' value, 21, is past the bound.
                        nToken = Val(dr(0)("SSN_INETSTART"))
                        ' The guard below changes only a step of 0. A negative step makes the loop
                        ' run downwards, and then only when the start is at or above the total.
                        ' For example, 5 down to 1 by -1 tries 5, 4, 3, 2, 1.
                        AdvStep = Val(dr(0)("SSN_ADVSTEP"))
                    End If
                End If
            End If

            ' A Step of 0 in a VB For loop never advances, so the loop would run forever once
            ' the start is at or below the total. Forcing it to 1 avoids that. This line also
            ' runs when no session row matched; the loop then checks token 0 once.
            If AdvStep = 0 Then AdvStep = 1

            ' Both bounds are inclusive. For example, start 1, total 10 and step 3 try tokens
            ' 1, 4, 7 and 10. With a positive step and a start above the total, the loop body
            ' never runs and 0 is returned. Every token tried costs one data-layer call, so a
            ' nearly full session makes up to (total - start) / step + 1 calls.
            For nTok = nToken To ChkAppCount Step AdvStep
                'call available token
                If New PortalUserDAL().CheckTokenAvailability(dAppDate, DoCode, SessionCode, MhCode, UserCode, nTok) = 0 Then
                    ' The lowest free number in step order wins; later free tokens are not
                    ' looked at.
                    intToken = nTok
                    Exit For
                End If
            Next
        End If
        ' Still 0 when every token in the range was taken, when the table was Nothing, or when
        ' token 0 itself was reported free.
        Return intToken
    End Function

    ''' <summary>
    ''' HospitalCode defaults to an empty string, which is forwarded as is.
    ''' </summary>
    Public Function GetPortalSettings(Optional ByVal HospitalCode As String = "") As DataTable
        Return New PortalUserDAL().GetPortalSettings(HospitalCode)
    End Function

    Public Function UpdatePortalFund(ByVal PortalFund As PortalFund)
        ' No As clause, so the Object result is whatever the data layer returns. The parameter
        ' name matches its type name, PortalFund.
        Return New PortalUserDAL().UpdatePortalFund(PortalFund)
    End Function

    Public Function GetPortalUserCount(ByVal Ptno As String) As System.Data.DataTable
        ' Returns a DataTable rather than an Integer, unlike the GetAppointmentCount methods
        ' above.
        Return New PortalUserDAL().GetPortalUserCount(Ptno)
    End Function

    Public Function GetAllPortalUsers() As DataTable
        ' There are no parameters, so the caller cannot limit the rows returned from this layer.
        Return New PortalUserDAL().GetAllPortalUsers()
    End Function

    Public Function GetAppointmentDt(PunCode As String) As DataTable
        ' PunCode has no ByVal keyword; VB's default is ByVal, so this behaves like the other
        ' String parameters here.
        Return New PortalUserDAL().GetAppointmentDt(PunCode)
    End Function

    Public Function GetAppointmentHistory(ByVal FromDate As Date, ByVal nBackDays As Integer, ByVal PunSlno As Long, Optional ByVal Ptno As String = "All", Optional ByVal FutureApp As Boolean = False) As DataTable
        ' Same first five parameters and defaults as GetAppointmentBookingHistory, without HoCode,
        ' and forwarded to a different data-layer method.
        Return New PortalUserDAL().GetAppointmentHistory(FromDate, nBackDays, PunSlno, Ptno, FutureApp)
    End Function

    ''' <summary>
    ''' Creates a portal appointment after two checks, in this order: the user's rights, then
    ''' time clashes. A failure at either step throws before anything is written. CreateByCopy,
    ''' MoveAppointment, _oldAppDto and Updatecontact are passed to the data layer unchanged.
    ''' </summary>
    Public Function Create(ByVal appDto As PortalNewPatientDTO, Optional ByVal CreateByCopy As Boolean = False, Optional ByVal MoveAppointment As Boolean = False, Optional ByVal _oldAppDto As PortalNewPatientDTO = Nothing, Optional ByVal Updatecontact As String = "") As PortalNewPatientDTO
        ' One PortalUserDAL instance serves both the clash check and the write below.
        Dim apDAL As New PortalUserDAL
        ' Replaced by the GetUserRights result on both branches, so its initial values never
        ' decide anything.
        Dim rights As New UserRightsDto
        ' Rights are looked up by user code, module, screen name and the booking's local hospital
        ' code.
        Dim urDAL As New UserProfileDAL()

        ' A standby booking is checked against the substitute-entry screen instead of the
        ' normal appointment-entry screen, both under module "OP".
        If appDto.ApBk_AppStandBy = "Y" Then
            ' Only the value "Y" takes this branch; any other value, empty included, uses the
            ' normal appointment-entry screen.
            rights = urDAL.GetUserRights(appDto.UserCode, "OP", "SUBSTITUE ENTRY FOR APPOINTMENT ENTRY", appDto.ApBk_LocalHospitalCode)
            ' For standby bookings the single Process right decides Add, Edit and Delete
            ' alike. Whatever GetUserRights returned for those three is overwritten.
            rights.Add = rights.Process
            rights.Edit = rights.Process
            rights.Delete = rights.Process
        Else
            ' The screen names are passed as literal text, so changing their spelling changes
            ' which rights record is looked up.
            rights = urDAL.GetUserRights(appDto.UserCode, "OP", "APPOINTMENT ENTRY", appDto.ApBk_LocalHospitalCode)
        End If
        ' The rights check comes before the clash check, so a user without rights gets the
        ' rights message and the clash query is never run. The message depends on whether the
        ' booking is standby.
        If rights.Add = False Then
            ' The standby flag is tested again only to pick the message. Both branches throw, so
            ' nothing after this block runs without the Add right.
            If appDto.ApBk_AppStandBy = "Y" Then
                Throw New Exception("You have no rights to add a Standby Appointment.")
            Else
                Throw New Exception("You have no rights to add new Appointment.")
            End If
        End If

        ' The second argument 1 is passed on every call from this method.
        Dim nChkStatus As Integer = apDAL.CheckAppTimeDuplication(appDto, 1)

        ' Only codes 1 and 2 stop the save here. Any other code from CheckAppTimeDuplication
        ' lets the appointment go ahead. GenerateCancelledAppointment, by contrast, also stops
        ' on 3 and 4.
        If nChkStatus = 1 Then Throw New Exception("Appointment is already Existing/Overlapping with another slot.  Please try Again")
        If nChkStatus = 2 Then Throw New Exception("Appointment is Overlapping with a Block.  Please try Again.")

        Dim oDto As PortalNewPatientDTO
        ' Whatever CreateAppointment returns is handed back as is; this method adds nothing to
        ' it.
        oDto = apDAL.CreateAppointment(appDto, CreateByCopy, MoveAppointment, _oldAppDto, Updatecontact)
        ' There is no Try block, so exceptions from CheckAppTimeDuplication or CreateAppointment
        ' reach the caller exactly as thrown.
        Return oDto
    End Function

    ''' <summary>
    ''' Returns a single String for the hospital code, not a DataTable.
    ''' </summary>
    Public Function GetNewUserAuthParameter(ByVal MhCode As String) As String
        Return New PortalUserDAL().GetNewUserAuthParameter(MhCode)
    End Function

    Public Function GetAvailableDoctors(ByVal MhCode As String, ByVal dDate As Date) As DataTable
        ' dDate is a Date here, unlike GetAppointmentDetailsForDoctor, which takes its date as a
        ' String.
        Return New PortalUserDAL().GetAvailableDoctors(MhCode, dDate)
    End Function

    Public Function GetLabResultBillsData(ByVal sPparamter As String, ByVal sTparamater As String, ByVal PortalUserCode As String, ByVal MhCode As String) As DataTable
        ' sPparamter and sTparamater are passed as given, in that order, before the user and
        ' hospital codes. GetTreatmentData takes the same four parameters.
        Return New PortalUserDAL().GetLabResultBillsData(sPparamter, sTparamater, PortalUserCode, MhCode)
    End Function

    Public Function GetTestDataForPrint(ByVal BillNo As String, Optional ByVal DrViewEnabled As String = "N", Optional ByVal multidbclinic As String = "N", Optional ByVal mhcode As String = "") As DataTable
        ' DrViewEnabled and multidbclinic default to the text "N", so callers that leave them out
        ' send "N", not an empty string.
        Return New PortalUserDAL().GetTestDataForPrint(BillNo, DrViewEnabled, multidbclinic, mhcode)
    End Function

    Public Function GetAdvanceBookingParameter(ByVal MhCode As String) As DataTable
        Return New PortalUserDAL().GetAdvanceBookingParameter(MhCode)
    End Function

    Public Function UpdateTestResultView(ByVal DtData As DataTable, Optional ByVal multidbclinic As String = "N", Optional ByVal mhcode As String = "")
        ' DtData is a DataTable object handed down as is; no rows are added, removed or checked
        ' here. With no As clause, the result is Object.
        Return New PortalUserDAL().UpdateTestResultView(DtData, multidbclinic, mhcode)
    End Function

    Public Function GetBloodBankParameters() As DataTable
        Return New PortalUserDAL().GetBloodBankParameters()
    End Function

    Public Function RegisterBloodDonor(ByVal BloodBankDonorDto As BloodBankDonorDto, ByVal PunSlno As String)
        ' PunSlno is a String here, while GetAppointmentHistory takes a Long PunSlno.
        Return New PortalUserDAL().RegisterBloodDonor(BloodBankDonorDto, PunSlno)

    End Function

    Public Function GetAppointmentDoctorList(ByVal MhCode As String) As DataTable
        Return New PortalUserDAL().GetAppointmentDoctorList(MhCode)
    End Function

    Public Function GetTreatmentData(ByVal sPparamter As String, ByVal sTparamater As String, ByVal PortalUserCode As String, ByVal MhCode As String) As DataTable
        ' Same parameter list as GetLabResultBillsData, including the String PortalUserCode that
        ' GetRadiologyResultBillsData takes as an Integer.
        Return New PortalUserDAL().GetTreatmentData(sPparamter, sTparamater, PortalUserCode, MhCode)
    End Function

    Public Function GetOutlets(ByVal MhCode As String) As DataTable
        Return New PortalUserDAL().GetOutlets(MhCode)
    End Function

    Public Function GetBillCounters(ByVal MhCode As String) As DataTable
        Return New PortalUserDAL().GetBillCounters(MhCode)
    End Function

    Public Function AddNewPatientToAccount(ByVal PatDto As PortalNewPatientDTO)
        ' No As clause, so the result is Object. AddNewPatientToAccountFromAPI takes the same DTO
        ' type and also returns Object.
        Return New PortalUserDAL().AddNewPatientToAccount(PatDto)
    End Function

    Public Function GetPortalPatientsData(ByVal PunSlno As String, ByVal MemberID As String) As DataTable
        ' PunSlno and MemberID are both Strings, and both are required.
        Return New PortalUserDAL().GetPortalPatientsData(PunSlno, MemberID)
    End Function

    Public Function GetPackeges() As DataTable
        Return New PortalUserDAL().GetPackeges()
    End Function

    Public Function SavePackages(ByVal PackageSettingsDto As List(Of PackageSettingsDTO), Optional ByVal RemoveStat As Boolean = False)
        ' The list and the flag go down in one call; an empty list is not rejected here, and a
        ' plain call sends RemoveStat as False.
        Return New PortalUserDAL().SavePackages(PackageSettingsDto, RemoveStat)
    End Function

    Public Function GetSavedPackages(ByVal MhCode As String) As DataTable
        Return New PortalUserDAL().GetSavedPackages(MhCode)
    End Function


    Public Function UpdateDoctorDetails(ByVal doctorMappingSetDto As List(Of DrMappingSettingsDTO), ByVal mhcode As String)
        ' Same parameter types as UpdateDrDetails further down, but a different data-layer method
        ' is called.
        Return New PortalUserDAL().UpdateDoctorDetails(doctorMappingSetDto, mhcode)
    End Function

    Public Function UpdatePackageDetails(ByVal packageSetDto As PackageSettingsDTO)
        ' Takes a single PackageSettingsDTO, while SavePackages takes a list of them.
        Return New PortalUserDAL().UpdatePackageDetails(packageSetDto)
    End Function

    Public Function CheckAvailabiltyofPackage(ByVal PkCode As String, ByVal MhCode As String, ByVal dBookDate As Date) As Integer
        ' Returns an Integer rather than a Boolean. dBookDate is a Date, so its time part is
        ' forwarded too.
        Return New PortalUserDAL().CheckAvailabiltyofPackage(PkCode, MhCode, dBookDate)
    End Function

    Public Function SavePackageBooking(ByVal PackageBookDto As PackageBookingDTO)
        ' Takes the same PackageBookingDTO type as CancelPackage; both have no As clause and
        ' return Object.
        Return New PortalUserDAL().SavePackageBooking(PackageBookDto)
    End Function

    Public Function GetPackageBookingHistory(ByVal punslno As String, ByVal MhCode As String) As DataTable
        Return New PortalUserDAL().GetPackageBookingHistory(punslno, MhCode)
    End Function

    Public Function CancelPackage(ByVal packDto As PackageBookingDTO)
        Return New PortalUserDAL().CancelPackage(packDto)
    End Function

    ''' <summary>
    ''' PortalUserCode is an Integer here, unlike the String taken by GetLabResultBillsData and
    ''' GetTreatmentData. Callers must pass a value that converts to a whole number.
    ''' </summary>
    Public Function GetRadiologyResultBillsData(ByVal sPparamter As String, ByVal sTparamater As String, ByVal PortalUserCode As Integer, ByVal MhCode As String) As DataTable
        Return New PortalUserDAL().GetRadiologyResultBillsData(sPparamter, sTparamater, PortalUserCode, MhCode)
    End Function

    Public Function GetFileNames(ByVal sFilter As String, ByVal SelIds As String) As DataTable
        ' Both values are passed as given, with no quoting or escaping. GenerateToken's own
        ' filter, by contrast, doubles single quotes.
        Return New PortalUserDAL().GetFileNames(sFilter, SelIds)
    End Function

    Public Function GetAttachmentFoders(Optional ByVal MhCode As String = "") As DataTable
        Return New PortalUserDAL().GetAttachmentFoders(MhCode)
    End Function

    Public Function SaveEditPaymentGateWay(ByVal PgSettingsDto As PortalPGSettingsDTO)
        ' No As clause, so the result is Object; the DTO is forwarded whole.
        Return New PortalUserDAL().SaveEditPaymentGateWay(PgSettingsDto)
    End Function

    ''' <summary>
    ''' SerialNo defaults to an empty string and GatewayType to "P".
    ''' </summary>
    Public Function GetSavedGateways(ByVal MhCode As String, Optional ByVal SerialNo As String = "", Optional ByVal GatewayType As String = "P") As DataTable
        Return New PortalUserDAL().GetSavedGateways(MhCode, SerialNo, GatewayType)
    End Function

    Public Function GetProceduresForConsultation(ByVal MhCode As String) As DataTable
        Return New PortalUserDAL().GetProceduresForConsultation(MhCode)
    End Function


    ''' <summary>
    ''' Books an appointment through PortalUserDAL.GenerateCancelledAppointment. First it runs
    ''' the same rights and clash checks as Create, but under module "WP" and with the clash
    ''' check done by AppointmentDAL. FromAPI is passed straight through.
    ''' </summary>
    Public Function GenerateCancelledAppointment(ByVal AppDto As AppointmentDto, Optional ByVal FromAPI As Boolean = False) As AppointmentDto
        Dim apDAL As New AppointmentDAL
        ' AppointmentBLL is used only for the IsValid call on the next line.
        Dim apBLL As New AppointmentBLL
        Dim isValidDto As Boolean = apBLL.IsValid(AppDto)
        Dim rights As New UserRightsDto
        Dim urDAL As New UserProfileDAL()

        ' Standby bookings use the substitute-entry screen, and its Process right replaces
        ' Add, Edit and Delete, as in Create. Here the module is "WP", not "OP".
        If AppDto.ApBk_AppStandBy = "Y" Then
            ' Same screen names as Create. Changing a screen name means changing it in both
            ' methods, or the two paths will check different rights.
            rights = urDAL.GetUserRights(AppDto.UserCode, "WP", "SUBSTITUE ENTRY FOR APPOINTMENT ENTRY", AppDto.ApBk_LocalHospitalCode)
            rights.Add = rights.Process
            rights.Edit = rights.Process
            rights.Delete = rights.Process
        Else
            rights = urDAL.GetUserRights(AppDto.UserCode, "WP", "APPOINTMENT ENTRY", AppDto.ApBk_LocalHospitalCode)
        End If
        ' Each failed check throws a plain Exception whose text is meant for the user.
        If rights.Add = False Then
            If AppDto.ApBk_AppStandBy = "Y" Then
                Throw New Exception("You have no rights to add a Standby Appointment.")
            Else
                Throw New Exception("You have no rights to add new Appointment.")
            End If
        End If

        ' Unlike Create, this passes MoveAppointment as False and the booking's local hospital
        ' code. The clash check is therefore limited by that hospital, and it can also return
        ' codes 3 and 4.
        Dim nChkStatus As Integer = apDAL.CheckAppTimeDuplication(AppDto, 1, False, AppDto.ApBk_LocalHospitalCode)

        ' The texts for codes 1 and 2 match Create's, so the message alone does not show which of
        ' the two methods threw.
        If nChkStatus = 1 Then Throw New Exception("Appointment is already Existing/Overlapping with another slot.  Please try Again")
        If nChkStatus = 2 Then Throw New Exception("Appointment is Overlapping with a Block.  Please try Again.")
        ' Codes 3 and 4 concern the patient, not the slot: a booking at the same time with
        ' another doctor, or the same day with the same doctor. Codes 1 and 2 concern the slot
        ' or a block.
        If nChkStatus = 3 Then Throw New Exception("Patient already have an appointment for the same time with different doctor.")
        If nChkStatus = 4 Then Throw New Exception("Patient already have an appointment for the same day with same doctor.")
        ' Reached only when the clash code is not 1 to 4. The clash check used AppointmentDAL,
        ' but the booking itself is written through PortalUserDAL.
        Return New PortalUserDAL().GenerateCancelledAppointment(AppDto, FromAPI)
    End Function

    Public Function GetOPCounters(ByVal MhCode As String) As DataTable
        Return New PortalUserDAL().GetOPCounters(MhCode)
    End Function

    ''' <summary>
    ''' PortalReceiptMastDto defaults to Nothing and sFrom to "S". No return type is declared,
    ''' so the result is Object.
    ''' </summary>
    Public Function UpdateAppointmentStatus(ByVal AppDto As PortalAppointmnetDTO, Optional ByVal PortalReceiptMastDto As PortalReceiptMastDTO = Nothing, Optional ByVal sFrom As String = "S")
        Return New PortalUserDAL().UpdateAppointmentStatus(AppDto, PortalReceiptMastDto, sFrom)
    End Function

    Public Function ValidateAndInsertUser(ByVal UserName As String, ByVal Password As String) As PortalUserDto
        ' Same two arguments and return type as ValidateUser; only the data-layer method called
        ' differs.
        Return New PortalUserDAL().ValidateAndInsertUser(UserName, Password)
    End Function

    Public Function GetAppParameterforAPI(ByVal MH_CODE As String) As DataTable
        Return New PortalUserDAL().GetAppParameterforAPI(MH_CODE)
    End Function

    Public Function GetMobPortalParameterforAPI() As DataTable
        Return New PortalUserDAL().GetMobPortalParameterforAPI()
    End Function

    Public Function GetSalutationForAPI() As DataTable
        ' The public name drops "List", but the call goes to GetSalutationListForAPI.
        Return New PortalUserDAL().GetSalutationListForAPI()
    End Function

    Public Function EditAppSettings(ByVal sloginType As String, ByVal sAppointmentType As String, ByVal sOtpMandatory As String, ByVal markArrivalAvailable As String, ByVal appointmentCancelAvailable As String, ByVal onlinePaymentRequired As String, ByVal memberOTPMandatory As String, ByVal appointmentDateLimit As String, ByVal signupmrdmandatory As String) As Boolean
        ' All nine settings are Strings passed in declaration order. Swapping two of them still
        ' compiles, so callers must keep the order exactly.
        Return New PortalUserDAL().EditAppSettings(sloginType, sAppointmentType, sOtpMandatory, markArrivalAvailable, appointmentCancelAvailable, onlinePaymentRequired, memberOTPMandatory, appointmentDateLimit, signupmrdmandatory)
    End Function
    Public Function GetHospitalListForAPI(ByVal sDoCode As String, ByVal sDepCode As String, ByVal sSort As String) As DataTable
        Return New PortalUserDAL().GetHospitalListForAPI(sDoCode, sDepCode, sSort)
    End Function

    Public Function GetHospitalListSearchForAPI(ByVal sDoCode As String, ByVal sDepCode As String, ByVal sSort As String, ByVal query As String) As DataTable
        ' Same first three parameters as GetHospitalListForAPI, with query added last.
        Return New PortalUserDAL().GetHospitalListSearchForAPI(sDoCode, sDepCode, sSort, query)
    End Function

    Public Function VerifyAppToken(ByVal sAppToken As String, ByVal sVerificationMode As String) As Boolean
        ' Returns the data layer's Boolean for the token and mode as given; neither is checked for
        ' empty here.
        Return New PortalUserDAL().VerifyAppToken(sAppToken, sVerificationMode)
    End Function

    Public Function VerifySaCode(ByVal sSaCode As String) As Boolean
        Return New PortalUserDAL().VerifySaCode(sSaCode)
    End Function

    Public Function GetDefaultSaCode(ByVal HoCode As String) As String
        Return New PortalUserDAL().GetDefaultSaCode(HoCode)
    End Function
    Public Function GetDepartmentListForAPI(ByVal hospitalCode As String, ByVal doctorCode As String, ByVal sort As String, Optional ByVal Deptgroup As String = "N") As DataTable
        ' Deptgroup defaults to "N", while GetDoctorListForAPI's deptgroup defaults to an empty
        ' string.
        Return New PortalUserDAL().GetDepartmentListForAPI(hospitalCode, doctorCode, sort, Deptgroup)
    End Function

    Public Function GetDepartmentListSearchForAPI(ByVal hospitalCode As String, ByVal doctorCode As String, ByVal sort As String, ByVal query As String) As DataTable
        Return New PortalUserDAL().GetDepartmentListSearchForAPI(hospitalCode, doctorCode, sort, query)
    End Function

    Public Function GetDoctorProfileForAPI(ByVal hospitalCode As String, ByVal doctorCode As String) As DataTable
        Return New PortalUserDAL().GetDoctorProfileForAPI(hospitalCode, doctorCode)

    End Function

    Public Function GetDoctorListForAPI(ByVal hospitalCode As String, ByVal departmentCode As String, ByVal sort As String, Optional ByVal doctorName As String = "", Optional ByVal deptgroup As String = "") As DataTable
        Return New PortalUserDAL().GetDoctorListForAPI(hospitalCode, departmentCode, sort, doctorName, deptgroup)
    End Function

    Public Function GetDoctorListSearchForAPI(ByVal hospitalCode As String, ByVal departmentCode As String, ByVal sort As String, ByVal query As String) As DataTable
        Return New PortalUserDAL().GetDoctorListSearchForAPI(hospitalCode, departmentCode, sort, query)
    End Function

    Public Function DeleteUserForAPI(ByVal sPatientId As String) As Boolean
        ' sPatientId is not checked for empty or Nothing before the call; the Boolean comes back
        ' unchanged.
        Return New PortalUserDAL().DeleteUserForAPI(sPatientId)

    End Function

    Public Function SetDefaultHospitalForAPI(ByVal hospitalCode As String, ByVal userid As String) As Boolean
        Return New PortalUserDAL().SetDefaultHospitalForAPI(hospitalCode, userid)

    End Function

    ''' <summary>
    ''' sType defaults to "PatientApp". The call goes to GetMobileAppSettings in the data layer.
    ''' </summary>
    Public Function GetMobAppSettings(Optional ByVal sType As String = "PatientApp") As DataTable
        Return New PortalUserDAL().GetMobileAppSettings(sType)

    End Function

    Public Function GetEmergencyContact() As DataTable
        Return New PortalUserDAL().GetEmergencyContact()

    End Function
    Public Function GetBookingType() As DataTable
        Return New PortalUserDAL().GetBookingType()
    End Function

    Public Function GetAppTypeForAPI() As DataTable
        Return New PortalUserDAL().GetAppTypeForAPI()
    End Function
    Public Function CheckPatientExists(ByVal MrdNumber As String) As Boolean
        ' MrdNumber is passed as given, with no trimming or padding.
        Return New PortalUserDAL().CheckPatientExists(MrdNumber)

    End Function

    Public Function RegisterUserFromAPI(ByVal portalUsrDto As PortalUserDto)
        ' No As clause, so the result is Object. AddNewPatientToAccountFromAPI below is the same.
        Return New PortalUserDAL().RegisterUserFromAPI(portalUsrDto)
    End Function

    Public Function AddNewPatientToAccountFromAPI(ByVal PatDto As PortalNewPatientDTO)
        Return New PortalUserDAL().AddNewPatientToAccountFromAPI(PatDto)
    End Function

    ''' <summary>
    ''' PunCode has no declared type, so it is an Object and any value is passed through
    ''' unchecked.
    ''' </summary>
    Public Function RemovePortalUser(ByVal PunCode) As Object
        Return New PortalUserDAL().RemovePortalUser(PunCode)
    End Function

    Public Function AddPatientToAccountFromAPI(ByVal _portalUserDto As PortalUserDto)
        ' Returns Object. AddPatientToAccount, with the same DTO type, returns Boolean, and
        ' AddPatientToAccountForApi further down also returns Object.
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.AddPatientToAccountFromAPI(_portalUserDto)
    End Function

    Public Function GetWebAppointmentEnabled(ByVal DoCode As String, ByVal Hospital As String) As String
        ' Returns a String, not a Boolean, for the doctor and hospital pair.
        Return New PortalUserDAL().GetWebAppointmentEnabled(DoCode, Hospital)
    End Function

    ''' <summary>
    ''' No return type is declared, so the result is Object, not the DataTable returned by
    ''' ValidatePatient.
    ''' </summary>
    Public Function ValidatePatientFromAPI(ByVal PatientNo As String, Optional ByVal MobileNo As String = "", Optional ByVal DateofBirth As Date = Nothing)
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.ValidatePatientFromAPI(PatientNo, MobileNo, DateofBirth)
    End Function

    Public Function ValidatePatientMRDWithNameFromAPI(ByVal PatientNo As String, Optional ByVal PatientName As String = "")
        Dim _PortalUserDAL As New PortalUserDAL
        ' PatientName defaults to an empty string, and with no As clause the result is Object.
        Return _PortalUserDAL.ValidatePatientMRDWithNameFromAPI(PatientNo, PatientName)
    End Function

    Public Function UpdateHospitalSettings(ByVal PortalHospList As List(Of PortalHospitalSettingsDTO))
        ' No As clause; the list goes down whole, with no check for an empty list.
        Return New PortalUserDAL().UpdateHospitalSettings(PortalHospList)
    End Function

    Public Function RetrieveAsDt(ByVal _Criteria As Criteria) As System.Data.DataTable

        Dim _PortalUserDAL As New PortalUserDAL
        ' The public name differs from the data-layer method it calls, GetMultiHospitalAsDt; the
        ' Criteria object is passed unchanged.
        Return _PortalUserDAL.GetMultiHospitalAsDt(_Criteria)


    End Function

    Public Function UpdateMobileVerfication(ByVal PunCode As Long) As Boolean
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.UpdateMobileVerfication(PunCode)
    End Function

    Public Function GetSMSGRL(ByVal hocode As String, Optional ByVal sFilterConditions As String = "") As System.Data.DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        ' sFilterConditions defaults to an empty string and is forwarded as one String, with no
        ' escaping done here.
        Return _PortalUserDAL.GetSMSGRL(hocode, sFilterConditions)
    End Function


    Public Function UpdateProfile(ByVal docode As String, Optional ByVal profile As String = "", Optional ByVal imgurl As String = "") As Boolean
        Dim _PortalUserDAL As New PortalUserDAL
        ' profile and imgurl both default to empty strings, so a call with only docode sends two
        ' empty values.
        Return _PortalUserDAL.UpdateProfile(docode, profile, imgurl)
    End Function

    Public Function GetUploadedData(ByVal docode As String) As DataTable
        Return New PortalUserDAL().GetUploadedData(docode)

    End Function


    Public Function GetInsurance() As DataTable
        Return New PortalUserDAL().GetInsurance()
    End Function
    Public Function GetPolicy(Optional ByVal picode As String = "") As DataTable
        Return New PortalUserDAL().GetPolicy(picode)
    End Function
    Public Function UpdateInsurance(ByVal PortalInsDto As PortalInsuranceDto) As Boolean
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.UpdateInsurance(PortalInsDto)
    End Function
    Public Function GetInsuranceDetails(Optional ByVal punslno As String = "") As DataTable
        Return New PortalUserDAL().GetInsuranceDetails(punslno)
    End Function
    Public Function UpdatePortalInsurance(ByVal pucslno As String, ByVal picslno As String) As Boolean
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.UpdatePortalInsurance(pucslno, picslno)
    End Function
    Public Function Getpicslno(ByVal punslno As String) As String
        Return New PortalUserDAL().Getpicslno(punslno)
    End Function
    Public Function GetInsurancemessage(ByVal msg As String) As String
        Return New PortalUserDAL().GetInsurancemessage(msg)
    End Function
    Public Function GetPolicyType(ByVal ppcode As String) As DataTable
        Return New PortalUserDAL().GetPolicyType(ppcode)
    End Function

    Public Function SearchPatient(ByVal MobileNo As String, ByVal DateofBirth As Date) As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        ' DateofBirth is required here, with no default, unlike the ValidatePatient methods, where
        ' it may be left out.
        Return _PortalUserDAL.SearchPatient(MobileNo, DateofBirth)
    End Function

    ''' <summary>
    ''' Passes NewAppFlag as the second argument to CheckAppTimeDuplication. The
    ''' codes it returns are the same ones GenerateCancelledAppointment reacts to.
    ''' </summary>
    Public Function chkappduplication(ByVal apDto As AppointmentDto, Optional ByVal NewAppFlag As Integer = 1, Optional ByVal MoveAppointment As Boolean = False, Optional ByVal MHCODE As String = "") As Integer
        ' Worked call: chkappduplication(dto) sends 1, False and "". GenerateCancelledAppointment
        ' instead sends 1, False and the booking's local hospital code.
        Return New AppointmentDAL().CheckAppTimeDuplication(apDto, NewAppFlag, MoveAppointment, MHCODE)
    End Function

    Public Function GetLastConsultedToken(ByVal DoCode As String, ByVal CSCode As String, ByVal MHCode As String) As String
        ' Returns a String, not a number.
        Return New PortalUserDAL().GetLastConsultedToken(DoCode, CSCode, MHCode)
    End Function

    Public Function Getpatientname(ByVal ptno As String) As String
        Return New PortalUserDAL().Getpatientname(ptno)
    End Function

    Public Function getspeciality(Optional ByVal filter As String = "") As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        ' filter defaults to an empty string; GetDrDetails below forwards its filter the same way.
        Return _PortalUserDAL.getspeciality(filter)
    End Function
    Public Function GetDrDetails(Optional ByVal filter As String = "") As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.GetDrDetails(filter)
    End Function

    Public Function CheckUserNameAvailability(ByVal username As String) As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.CheckUserNameAvailability(username)
    End Function

    Public Function CheckpatientAvailable(ByVal dateOfBirth As String, ByVal mobNo As String) As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        ' Both values are Strings, so the birth date's format is whatever the caller sends.
        Return _PortalUserDAL.CheckpatientAvailable(dateOfBirth, mobNo)
    End Function

    Public Function userlogin(ByVal userName As String, ByVal password As String) As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        ' Returns a DataTable for a user name and password, where ValidateUser returns a
        ' PortalUserDto.
        Return _PortalUserDAL.userlogin(userName, password)
    End Function

    Public Function patientdetails(ByVal userName As String, ByVal password As String, ByVal patientid As String) As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        ' The password is required again alongside patientid and is forwarded as given.
        Return _PortalUserDAL.patientdetails(userName, password, patientid)
    End Function

    Public Function GetUser(ByVal sMobNo As String, ByVal sEmail As String) As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.GetUser(sMobNo, sEmail)
    End Function


    Public Function GetUserEmail(ByVal sEmail As String) As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.GetUserEmail(sEmail)
    End Function


    Public Function GetUserWithMobAndUserId(ByVal sMobNo As String, ByVal sUserId As String) As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.GetUserWithMobAndUserId(sMobNo, sUserId)
    End Function

    Public Function GetUserAndOtp(ByVal sMobNo As String, ByVal sUserId As String, ByVal sEmailId As String) As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        ' The three lookup values go down in this order: mobile, user id, email.
        Return _PortalUserDAL.GetUserAndOtp(sMobNo, sUserId, sEmailId)
    End Function
    Public Function GetOtpTimeOut() As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.GetOtpTimeOut()

    End Function

    Public Function CheckAnotherUserExistwithActiveAccount(ByVal sEmailId As String, ByVal sUsername As String) As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.CheckAnotherUserExistwithActiveAccount(sEmailId, sUsername)

    End Function

    Public Function getuserotp(ByVal sUserId As String, ByVal sMemberId As String)
        Dim _PortalUserDAL As New PortalUserDAL
        ' No As clause, so the result is Object; the two ids go down in the order user, member.
        Return _PortalUserDAL.getuserotp(sUserId, sMemberId)
    End Function
    Public Function AccountActivate(ByVal sMobno As String) As Boolean
        Dim _PortalUserDAL As New PortalUserDAL
        ' Takes only a mobile number; the Boolean comes back unchanged.
        Return _PortalUserDAL.AccountActivate(sMobno)
    End Function

    Public Function GetOtpSendUrl()
        Dim _PortalUserDAL As New PortalUserDAL
        ' No parameters and no As clause; the Object result is whatever the data layer returns.
        Return _PortalUserDAL.GetOtpSendUrl()
    End Function

    ''' <summary>
    ''' When mrdno is left out, the four-letter text "null" is passed, not Nothing and not an
    ''' empty string.
    ''' </summary>
    Public Function UserSignUpVerification(ByVal mobNo As String, ByVal email As String, ByVal name As String, _
                                            ByVal dateOfBirth As String, ByVal gender As String, ByVal userName As String, ByVal password As String, ByVal address1 As String, ByVal address2 As String, _
                                           ByVal address3 As String, ByVal address4 As String, ByVal pinCode As String, ByVal saCode As String, Optional ByVal mrdno As String = "null") As String

        Dim _PortalUserDAL As New PortalUserDAL
        ' The fourteen arguments go down by position in declaration order. Most are Strings, so
        ' swapping two still compiles. UserSignUpSave below uses the same order.
        Return _PortalUserDAL.UserSignUpVerification(mobNo, email, name, dateOfBirth, gender, userName, password, address1, address2, address3, address4, pinCode, saCode, mrdno)

    End Function
    ''' <summary>
    ''' Same parameters and the same "null" text default for mrdno as UserSignUpVerification,
    ''' but this one returns a DataTable instead of a String.
    ''' </summary>
    Public Function UserSignUpSave(ByVal mobNo As String, ByVal email As String, ByVal name As String, _
                                            ByVal dateOfBirth As String, ByVal gender As String, ByVal userName As String, ByVal password As String, ByVal address1 As String, ByVal address2 As String, _
                                           ByVal address3 As String, ByVal address4 As String, ByVal pinCode As String, ByVal saCode As String, Optional ByVal mrdno As String = "null") As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.UserSignUpSave(mobNo, email, name, dateOfBirth, gender, userName, password, address1, address2, address3, address4, pinCode, saCode, mrdno)
    End Function

    Public Function GetUserProfile(ByVal UserId As String) As DataTable
        Return New PortalUserDAL().GetUserProfile(UserId)
    End Function
    Public Function GetMRDdetailsforAPI(ByVal dateOfBirth As String, ByVal mobNo As String, Optional ByVal MRDNo As String = "") As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        ' MRDNo defaults to an empty string here, not the "null" text used by the sign-up methods
        ' and Checksignup.
        Return _PortalUserDAL.GetMRDdetailsforAPI(dateOfBirth, mobNo, MRDNo)
    End Function

    Public Function InsertAppToken(ByVal apptoken As String, ByVal appslno As String)
        Dim _PortalUserDAL As New PortalUserDAL
        ' No As clause; apptoken and appslno are Strings forwarded as given.
        Return _PortalUserDAL.InsertAppToken(apptoken, appslno)
    End Function

    Public Function UpdatePasswordAgainstMobile(ByVal sMobNo As String, ByVal sNewPassWord As String, ByVal sEmailId As String) As Boolean
        Dim _PortalUserDAL As New PortalUserDAL
        ' Three Strings in the order mobile, new password, email; swapping any two still compiles.
        Return _PortalUserDAL.UpdatePasswordAgainstMobile(sMobNo, sNewPassWord, sEmailId)
    End Function

    Public Function GeneratingToken() As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        ' Takes no arguments and returns a DataTable; GeneratingOtp below returns Object.
        Return _PortalUserDAL.GeneratingToken()
    End Function

    Public Function GeneratingOtp()
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.GeneratingOtp()
    End Function

    Public Function SetOtpValue(ByVal sOtp As String, ByVal sSlno As String, ByVal sMemeberId As String)
        Dim _PortalUserDAL As New PortalUserDAL
        ' No As clause; sOtp, sSlno and sMemeberId go down in that order.
        Return _PortalUserDAL.SetOtpValue(sOtp, sSlno, sMemeberId)
    End Function

    Public Function RecentDoctorListAPI(ByVal nUserId As String, ByVal sPatientId As String) As DataTable
        Return New PortalUserDAL().RecentDoctorListAPI(nUserId, sPatientId)
    End Function


    Public Function SelectDefaultHospital(ByVal nUserId As String) As DataTable
        Return New PortalUserDAL().SelectDefaultHospital(nUserId)
    End Function

    Public Function GetOtpMandatory(ByVal hoscode As String) As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.GetOtpMandatory(hoscode)
    End Function

    Public Function SelectToken(ByVal username As String) As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.SelectToken(username)
    End Function


    Public Function LogOut(ByVal UserId As String, ByVal uUserToken As String) As Boolean
        ' Both the user id and the token are required; the Boolean comes back unchanged.
        Return New PortalUserDAL().LogOut(UserId, uUserToken)
    End Function


    Public Function VerifyUserId(ByVal nUserId As String, ByVal sUserToken As String) As DataTable
        Return New PortalUserDAL().VerifyUserId(nUserId, sUserToken)
    End Function

    Public Function GettPatientIdByRequest(ByVal sMemberId As String, ByVal nUserId As String) As DataTable
        Return New PortalUserDAL().GettPatientIdByRequest(sMemberId, nUserId)
    End Function


    Public Function GettPatientNameByRequest(ByVal sPatientID As String) As DataTable
        Return New PortalUserDAL().GettPatientNameByRequest(sPatientID)
    End Function

    ''' <summary>
    ''' nUserId has no declared type, so it is an Object and reaches the data layer without
    ''' conversion.
    ''' </summary>
    Public Function DefaultHospitalData(ByVal nUserId) As DataTable
        Return New PortalUserDAL().DefaultHospitalData(nUserId)
    End Function
    Public Function GetpatientID(ByVal nUserId As String, ByVal memberSlNo As String) As DataTable
        Return New PortalUserDAL().GetpatientID(nUserId, memberSlNo)
    End Function

    Public Function GetappointmenthistorytokenForAPI(ByVal patid As String, ByVal nUserId As String, ByVal memberId As String, ByVal type As String, ByVal startDate As String, ByVal Enddate As String, ByVal hospitalCode As String, ByVal doctorCode As String, ByVal Showcancelled As String) As DataTable
        ' Nine String arguments in a fixed order. GetappointmenthistorytimeForAPI below takes the
        ' same list, with edate in place of Enddate.
        Return New PortalUserDAL().GetappointmenthistorytokenForAPI(patid, nUserId, memberId, type, startDate, Enddate, hospitalCode, doctorCode, Showcancelled)
    End Function
    Public Function GetappointmenthistorytimeForAPI(ByVal patid As String, ByVal nUserId As String, ByVal memberId As String, ByVal type As String, ByVal startDate As String, ByVal edate As String, ByVal hospitalCode As String, ByVal doctorCode As String, ByVal Showcancelled As String) As DataTable
        Return New PortalUserDAL().GetappointmenthistorytimeForAPI(patid, nUserId, memberId, type, startDate, edate, hospitalCode, doctorCode, Showcancelled)
    End Function

    Public Function Getlabresults(ByVal PATID As String, ByVal startDate As String, ByVal edate As String, ByVal hospitalCode As String, ByVal doctorCode As String, ByVal consultationId As String) As DataTable
        Return New PortalUserDAL().Getlabresults(PATID, startDate, edate, hospitalCode, doctorCode, consultationId)
    End Function

    Public Function GetOffersForMobapi() As DataTable
        Return New PortalUserDAL().GetOffersForMobapi()
    End Function

    Public Function UpdateUsersForMobapi(ByVal userId As String, ByVal memberId As String, ByVal sName As String, ByVal sGender As String, ByVal sAddress1 As String, ByVal sAddress2 As String, ByVal sAddress3 As String, ByVal sAddress4 As String, ByVal sPinCode As String, ByVal sSaCode As String) As Boolean
        ' Ten Strings in declaration order, userId first; none is checked for empty here.
        Return New PortalUserDAL().UpdateUsersForMobapi(userId, memberId, sName, sGender, sAddress1, sAddress2, sAddress3, sAddress4, sPinCode, sSaCode)
    End Function
    Public Function AddPatientToAccountForApi(ByVal userId As String, ByVal sName As String, ByVal MobileNumber As String, ByVal MRDNumber As String, ByVal sGender As String, ByVal sEmail As String, ByVal dob As String, ByVal sAddress1 As String, ByVal sAddress2 As String, ByVal sAddress3 As String, ByVal sAddress4 As String, ByVal sPinCode As String, ByVal sSaCode As String)
        ' Thirteen Strings by position; with no As clause, the result is Object.
        Return New PortalUserDAL().AddPatientToAccountForApi(userId, sName, MobileNumber, MRDNumber, sGender, sEmail, dob, sAddress1, sAddress2, sAddress3, sAddress4, sPinCode, sSaCode)
    End Function
    ''' <summary>
    ''' nUserId is a Long here, while most other API methods take the user id as a String.
    ''' </summary>
    Public Function DeleteMemeberForAPI(ByVal sMemberId As String, ByVal nUserId As Long) As Boolean
        Return New PortalUserDAL().DeleteMemeberForAPI(sMemberId, nUserId)
    End Function

    Public Function GetLabBillDetails(ByVal billno As String, ByVal dDate As String, ByVal PATID As String, ByVal patientname As String, ByVal hospitalCode As String, Optional ByVal startDate As String = "", Optional ByVal edate As String = "", Optional ByVal doctorCode As String = "", Optional ByVal consultationId As String = "") As DataTable
        ' The last four filters are optional and default to empty strings.
        ' GetOutsideLabBillDetails has the identical parameter list.
        Return New PortalUserDAL().GetLabBillDetails(billno, dDate, PATID, patientname, hospitalCode, startDate, edate, doctorCode, consultationId)
    End Function

    Public Function GetOutsideLabBillDetails(ByVal billno As String, ByVal dDate As String, ByVal PATID As String, ByVal patientname As String, ByVal hospitalCode As String, Optional ByVal startDate As String = "", Optional ByVal edate As String = "", Optional ByVal doctorCode As String = "", Optional ByVal consultationId As String = "") As DataTable
        Return New PortalUserDAL().GetOutsideLabBillDetails(billno, dDate, PATID, patientname, hospitalCode, startDate, edate, doctorCode, consultationId)
    End Function
    ''' <summary>
    ''' pcode is an Integer, while the other parameters are Strings.
    ''' </summary>
    Public Function GetRadBillDetails(ByVal sPparamter As String, ByVal patientID As String, ByVal pcode As Integer, ByVal hospitalCode As String, ByVal bmcSlno As String) As DataTable
        Return New PortalUserDAL().GetRadBillDetails(sPparamter, patientID, pcode, hospitalCode, bmcSlno)
    End Function

    ''' <summary>
    ''' ListCount defaults to 100 and PageNumber to 1, which differs from the -1 defaults used
    ''' by prescription and GetDoctorDetail.
    ''' </summary>
    Public Function consultationHistory(ByVal PATID As String, ByVal startDate As String, ByVal edate As String, ByVal hospitalCode As String, ByVal doctorCode As String, Optional ByVal ListCount As Integer = 100, Optional ByVal PageNumber As Integer = 1) As DataTable
        Return New PortalUserDAL().consultationHistory(PATID, startDate, edate, hospitalCode, doctorCode, ListCount, PageNumber)
    End Function

    Public Function GetNotificationListForAPI(ByVal sPageId As String, ByVal context As String, ByVal PATID As String, ByVal userid As String) As DataTable
        Return New PortalUserDAL().GetNotificationListForAPI(sPageId, context, PATID, userid)
    End Function

    Public Function Selecthospital() As DataTable
        Return New PortalUserDAL().Selecthospital()
    End Function

    Public Function consultDetails(ByVal PATID As String, ByVal consultationId As String) As DataTable
        Return New PortalUserDAL().consultDetails(PATID, consultationId)
    End Function


    ''' <summary>
    ''' ListCount and PageNumber default to -1, unlike consultationHistory, which defaults to
    ''' 100 and 1.
    ''' </summary>
    Public Function prescription(ByVal PATID As String, ByVal startDate As String, ByVal edate As String, ByVal hospitalCode As String, ByVal doctorCode As String, Optional ByVal ListCount As Integer = -1, Optional ByVal PageNumber As Integer = -1) As DataTable
        Return New PortalUserDAL().prescription(PATID, startDate, edate, hospitalCode, doctorCode, ListCount, PageNumber)
    End Function


    Public Function UpdateNotificationListForAPI(ByVal sAction As String, ByVal sNotificationId As String, ByVal sPatientId As String, ByVal sEntityId As String) As Boolean
        ' sAction is passed as given; its value is not checked here.
        Return New PortalUserDAL().UpdateNotificationListForAPI(sAction, sNotificationId, sPatientId, sEntityId)
    End Function


    Public Function GetNotificationForUnread(ByVal PATID As String) As DataTable
        Return New PortalUserDAL().GetNotificationForUnread(PATID)
    End Function

    Public Function GetNotificationForUnreadInvstRslt(ByVal PATID As String) As DataTable
        Return New PortalUserDAL().GetNotificationForUnreadInvstRslt(PATID)
    End Function

    Public Function AddEditDoctor(ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sConsultationId As String, ByVal sRating As String, ByVal nuserid As String, Optional ByVal scomment As String = "", Optional ByVal sReviewId As String = "") As Boolean
        ' scomment and sReviewId default to empty strings, and sRating is a String, not a number.
        Return New PortalUserDAL().AddEditDoctor(sHospitalCode, sDoctorCode, sConsultationId, sRating, nuserid, scomment, sReviewId)
    End Function


    Public Function AddDoctorReviewReport(ByVal sUserId As String, ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sReviewId As String, ByVal sRating As String, ByVal scomment As String) As Boolean
        ' Here the user id comes first and scomment is required, unlike AddEditDoctor.
        Return New PortalUserDAL().AddDoctorReviewReport(sUserId, sHospitalCode, sDoctorCode, sReviewId, sRating, scomment)
    End Function


    Public Function Getmaxdate(ByVal pdcoderesult As String, ByVal patid As String) As DataTable
        Return New PortalUserDAL().Getmaxdate(pdcoderesult, patid)
    End Function

    Public Function GetLabResultChartnew(ByVal PATID As String, ByVal startDate As String, ByVal endDate As String) As DataTable
        ' startDate and endDate are Strings, so no range check happens here.
        Return New PortalUserDAL().GetLabResultChartnew(PATID, startDate, endDate)
    End Function

    Public Function GetRadiologyImageDetails(ByVal patid As String, ByVal billno As String) As DataTable
        Return New PortalUserDAL().GetRadiologyImageDetails(patid, billno)
    End Function

    Public Function GetImmunizationChartDetails(ByVal PATID As String, ByVal showOptional As String) As DataTable
        Return New PortalUserDAL().GetImmunizationChartDetails(PATID, showOptional)
    End Function

    Public Function GetVaccine(ByVal PATID As String, ByVal showOptional As String) As DataTable
        Return New PortalUserDAL().GetVaccine(PATID, showOptional)
    End Function

    Public Function GetLabResultChartList(ByVal PATID As String, ByVal startDate As String, ByVal endDate As String, Optional ByVal chartId As String = "") As DataTable
        ' chartId defaults to an empty string; the date range is text, as in GetLabResultChartnew.
        Return New PortalUserDAL().GetLabResultChartList(PATID, startDate, endDate, chartId)
    End Function

    Public Function Updatedpprofile(ByVal userId As String, ByVal memberId As String, ByVal sImagePath As String) As Boolean
        Return New PortalUserDAL().Updatedpprofile(userId, memberId, sImagePath)
    End Function


    Public Function GetDoctorReviewListForApi(ByVal sUserId As String, ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal spageId As String, ByVal sSort As String) As DataTable
        ' spageId and sSort are Strings, so paging and sorting values go through as text.
        Return New PortalUserDAL().GetDoctorReviewListForApi(sUserId, sHospitalCode, sDoctorCode, spageId, sSort)
    End Function

    Public Function GetFeedBackListForApi() As DataTable
        Return New PortalUserDAL().GetFeedBackListForApi()
    End Function

    Public Function GetDoctorDetails(ByVal PATID As String, ByVal consultationId As String) As DataTable
        Return New PortalUserDAL().GetDoctorDetails(PATID, consultationId)
    End Function

    Public Function CheckUSerExists(ByVal nUSerId As String) As DataTable
        Return New PortalUserDAL().CheckUSerExists(nUSerId)
    End Function
    Public Function getmyreview(ByVal nUserId As String, ByVal doctorcode As String, ByVal hospitalcode As String) As DataTable
        Return New PortalUserDAL().getmyreview(nUserId, doctorcode, hospitalcode)
    End Function


    Public Function GetOtpMember(ByVal sMobNo As String, ByVal sEmailId As String, ByVal smemberId As String, ByVal nUserId As String) As Boolean
        ' Returns a Boolean, while GetOtpForMember below returns a DataTable.
        Return New PortalUserDAL().GetOtpMember(sMobNo, sEmailId, smemberId, nUserId)
    End Function

    Public Function GetOtpForMember(ByVal sUserid As String, ByVal sMemberId As String) As DataTable
        Return New PortalUserDAL().GetOtpForMember(sUserid, sMemberId)
    End Function

    Public Function UpdateMemeber(ByVal sUserid As String, ByVal sMemberId As String, ByVal sMobNo As String, ByVal sEmail As String) As Boolean
        Return New PortalUserDAL().UpdateMemeber(sUserid, sMemberId, sMobNo, sEmail)
    End Function

    Public Function CheckMemeberExists(ByVal sUserid As String, ByVal sMobNo As String, ByVal sEmail As String, ByVal dateOfBirth As String, Optional ByVal mrdNumber As String = "")
        ' mrdNumber defaults to an empty string, and with no As clause the result is Object.
        Return New PortalUserDAL().CheckMemeberExists(sUserid, sMobNo, sEmail, dateOfBirth, mrdNumber)
    End Function

    Public Function GetAppToken() As DataTable
        Return New PortalUserDAL().GetAppToken()
    End Function

    Public Function Getarrival(ByVal sAppToken As String) As DataTable
        Return New PortalUserDAL().Getarrival(sAppToken)
    End Function

    Public Function DeleteUserToken(ByVal sUserid As String) As Boolean
        Return New PortalUserDAL().DeleteUserToken(sUserid)
    End Function

    Public Function CheckMrdAgainstMobile(ByVal sMrdNumber As String, ByVal sMobNo As String) As Boolean
        Return New PortalUserDAL().CheckMrdAgainstMobile(sMrdNumber, sMobNo)
    End Function

    Public Function Getresults(ByVal PATID As String, Optional ByVal hospitalcode As String = "", Optional ByVal startDate As String = "", Optional ByVal edate As String = "", Optional ByVal doctorCode As String = "", Optional ByVal consultationId As String = "", Optional ByVal docview As String = "", Optional ByVal sEnableIPResults As String = "") As DataTable
        ' Seven optional filters default to empty strings, including sEnableIPResults.
        ' Getconsolidatedresults below has the same list without it.
        Return New PortalUserDAL().Getresults(PATID, hospitalcode, startDate, edate, doctorCode, consultationId, docview, sEnableIPResults)
    End Function
    Public Function Getconsolidatedresults(ByVal PATID As String, Optional ByVal hospitalcode As String = "", Optional ByVal startDate As String = "", Optional ByVal edate As String = "", Optional ByVal doctorCode As String = "", Optional ByVal consultationId As String = "", Optional ByVal docview As String = "") As DataTable
        Return New PortalUserDAL().Getconsolidatedresults(PATID, hospitalcode, startDate, edate, doctorCode, consultationId, docview)
    End Function

    Public Function GetpushDetails(ByVal nUserId As String, ByVal deviceId As String, ByVal sclientType As String) As DataTable
        Return New PortalUserDAL().GetpushDetails(nUserId, deviceId, sclientType)
    End Function
    Public Function InsertpushDetails(ByVal nUserId As String, ByVal deviceId As String, ByVal fcmid As String, ByVal sclientType As String, ByVal sClientVersionCode As String) As DataTable
        ' InsertpushDetails and UpdatepushDetails take the same five Strings in the same order,
        ' and both return a DataTable.
        Return New PortalUserDAL().InsertpushDetails(nUserId, deviceId, fcmid, sclientType, sClientVersionCode)
    End Function

    Public Function UpdatepushDetails(ByVal nUserId As String, ByVal deviceId As String, ByVal fcmid As String, ByVal sclientType As String, ByVal sClientVersionCode As String) As DataTable
        Return New PortalUserDAL().UpdatepushDetails(nUserId, deviceId, fcmid, sclientType, sClientVersionCode)
    End Function
    Public Function GetPushDelete(ByVal nUserId As String, ByVal deviceId As String, ByVal sclientType As String) As DataTable
        Return New PortalUserDAL().GetPushDelete(nUserId, deviceId, sclientType)

    End Function

    Public Function Getinvesttype(ByVal sAppToken As String) As DataTable
        Return New PortalUserDAL().Getinvesttype(sAppToken)

    End Function
    Public Function GetconsolidatedLabBillDetails(ByVal PATID As String, ByVal consulid As String, ByVal hospitalCode As String) As DataTable
        Return New PortalUserDAL().GetconsolidatedLabBillDetails(PATID, consulid, hospitalCode)
    End Function


    Public Function Getpatientyear(ByVal ptno As String) As DataTable
        Return New PortalUserDAL().Getpatientyear(ptno)
    End Function

    Public Function GetconsolidatedRadBillDetails(ByVal PATID As String, ByVal consuid As String, ByVal hospitalcode As String) As DataTable
        Return New PortalUserDAL().GetconsolidatedRadBillDetails(PATID, consuid, hospitalcode)
    End Function

    Public Function Getimage(ByVal sappToken As String) As DataTable
        Return New PortalUserDAL().Getimage(sappToken)
    End Function

    Public Function GetImagePath(ByVal sAppId As String) As String
        ' VB names are not case-sensitive, so GetimagePath is the data-layer member called; the
        ' result is a String.
        Return New PortalUserDAL().GetimagePath(sAppId)
    End Function
    Public Function updateusersettingDetails(ByVal nUserId As String, ByVal usernoti As String, ByVal membernoti As String) As DataTable
        ' usernoti and membernoti are Strings passed as given, with no check of their values.
        Return New PortalUserDAL().updateusersettingDetails(nUserId, usernoti, membernoti)
    End Function

    Public Function getusersettingDetails(ByVal nUserId As String) As DataTable
        Return New PortalUserDAL().getusersettingDetails(nUserId)
    End Function

    Public Function Getconsultationid(ByVal consid As String, ByVal PATID As String) As DataTable
        Return New PortalUserDAL().Getconsultationid(consid, PATID)
    End Function

    Public Function Getdoclist(ByVal doctorcode As String, ByVal hospitalcode As String) As DataTable
        Return New PortalUserDAL().Getdoclist(doctorcode, hospitalcode)
    End Function

    Public Function GetpatientSID(ByVal nUserId As String) As DataTable
        Return New PortalUserDAL().GetpatientSID(nUserId)
    End Function

    Public Function RD_GetAttachedFiles(ByVal Ptno As String, ByVal BmcSlno As String, ByVal Pdcode As String, Optional ByVal multidbclinic As String = "N", Optional ByVal mhcode As String = "") As DataTable
        ' multidbclinic defaults to "N" and mhcode to an empty string, as in GetTestDataForPrint.
        Return New PortalUserDAL().RD_GetAttachedFiles(Ptno, BmcSlno, Pdcode, multidbclinic, mhcode)
    End Function
    Public Function Gethocode() As DataTable
        Return New PortalUserDAL().Gethocode()
    End Function

    Public Function Getdoctorview(ByVal hocode As String) As DataTable
        Return New PortalUserDAL().Getdoctorview(hocode)
    End Function

    Public Function GetUserId(ByVal mobilenumber As String) As DataTable
        Return New PortalUserDAL().GetUserId(mobilenumber)
    End Function

    Public Function PatientNoConvert(ByVal patientno As String) As String
        ' Returns the String the data layer produces for patientno.
        Return New PortalUserDAL().PatientNoConvert(patientno)
    End Function

    Public Function Getfeedbackcount(ByVal PatId As String, ByVal consultationId As String) As Boolean
        Return New PortalUserDAL().Getfeedbackcount(PatId, consultationId)
    End Function


    Public Function UpdateAppointmentMarkArrival(ByVal BookingId As String, ByVal hospitalcode As String) As Boolean
        ' BookingId and hospitalcode are both forwarded as given.
        Return New PortalUserDAL().UpdateAppointmentMarkArrival(BookingId, hospitalcode)
    End Function

    ''' <summary>
    ''' As in the sign-up methods, an omitted mrdno is the text "null".
    ''' </summary>
    Public Function Checksignup(ByVal mobNo As String, ByVal email As String, Optional ByVal mrdno As String = "null") As String
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.Checksignup(mobNo, email, mrdno)
    End Function

    Public Function GetDefaultHospital() As DataTable
        Return New PortalUserDAL().GetDefaultHospital()
    End Function

    Public Function GetRadiologyResultBills(ByVal BillNo As String, Optional ByVal DrViewEnabled As String = "N", Optional ByVal multidbclinic As String = "N", Optional ByVal mhcode As String = "") As DataTable
        ' Same defaults as GetTestDataForPrint: "N", "N" and an empty mhcode.
        Return New PortalUserDAL().GetRadiologyResultBills(BillNo, DrViewEnabled, multidbclinic, mhcode)
    End Function

    Public Function GetRadiologyResultDetilsForprint(ByVal BmcSlno As String, ByVal BmcCnt As String, ByVal pd_code As String, ByVal mh_code As String, Optional ByVal multidbclinic As String = "N") As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        ' multidbclinic is the only optional parameter here and defaults to "N"; the four codes
        ' before it are required Strings.
        Return _PortalUserDAL.GetRadiologyResultDetilsForprint(BmcSlno, BmcCnt, pd_code, mh_code, multidbclinic)
    End Function

    ''' <summary>
    ''' The result comes back as a String; v_reqcnt is passed down unchanged.
    ''' </summary>
    Public Function getfreeslotavailability(ByVal v_docslno As String, ByVal v_appdate As Date, ByVal v_prefertime As Date, ByVal v_docode As String, ByVal v_reqcnt As Integer, ByVal v_mhcode As String) As String
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.getfreeslotavailability(v_docslno, v_appdate, v_prefertime, v_docode, v_reqcnt, v_mhcode)
    End Function

    Public Function UpdateDrDetails(ByVal doctorMappingSetDto As List(Of DrMappingSettingsDTO), ByVal mhcode As String)
        ' Same parameter types as UpdateDoctorDetails. With no As clause, the result is Object.
        Return New PortalUserDAL().UpdateDrDetails(doctorMappingSetDto, mhcode)
    End Function


    ''' <summary>
    ''' Status defaults to "Pending". An omitted Fromdate or Todate is Date's minimum value, not
    ''' a null.
    ''' </summary>
    Public Function GetPaymentRequests(ByVal PortalUser As String, Optional ByVal Ptno As String = "", Optional ByVal HoCode As String = "", Optional ByVal Status As String = "Pending", Optional ByVal Fromdate As Date = Nothing, Optional ByVal Todate As Date = Nothing, Optional ByVal RequestId As String = "") As DataTable
        ' Worked call: GetPaymentRequests("U1") sends "U1", "", "", "Pending", two Date.MinValue
        ' values and "".
        Return New PortalUserDAL().GetPaymentRequests(PortalUser, Ptno, HoCode, Status, Fromdate, Todate, RequestId)
    End Function

    ''' <summary>
    ''' RequestId and RequestType default to empty strings, as do Ptno and HoCode.
    ''' </summary>
    Public Function GetPendingPayments(ByVal PortalUser As String, Optional ByVal Ptno As String = "", Optional ByVal HoCode As String = "", Optional ByVal RequestId As String = "", Optional ByVal RequestType As String = "") As DataTable
        Return New PortalUserDAL().GetPendingPayments(PortalUser, Ptno, HoCode, RequestId, RequestType)
    End Function

    Public Function UpdateActivationID(ByVal PunCode As Long, ByVal sActivationId As String) As Boolean
        ' PunCode is a Long and sActivationId a String; ActivateUser above takes a String
        ' activation id as its only argument.
        Return New PortalUserDAL().UpdateActivationID(PunCode, sActivationId)
    End Function

    Public Function GetNextCallingToken(ByVal HoCode As String, ByVal doctorcode As String, ByVal sessioncode As String) As DataTable
        Return New PortalUserDAL().GetNextCallingToken(HoCode, doctorcode, sessioncode)
    End Function

    Public Function GetTeleconsultEnabled(ByVal DoCode As String, ByVal HoCode As String, ByVal sessioncode As String) As DataTable
        ' sessioncode is the extra key here; GetTimeTeleconsultEnabled below takes only the doctor
        ' and hospital.
        Return New PortalUserDAL().GetTeleconsultEnabled(DoCode, HoCode, sessioncode)
    End Function

    Public Function GetTimeTeleconsultEnabled(ByVal DoCode As String, ByVal HoCode As String) As DataTable
        Return New PortalUserDAL().GetTimeTeleconsultEnabled(DoCode, HoCode)
    End Function

    Public Function GetLabBillDetailsChatbot(ByVal billno As String, ByVal PATID As String, ByVal patientname As String, ByVal hospitalCode As String, Optional ByVal startDate As String = "", Optional ByVal edate As String = "", Optional ByVal doctorCode As String = "", Optional ByVal consultationId As String = "") As DataTable
        ' There is no dDate parameter here, unlike GetLabBillDetails; the other filters keep the
        ' same order and empty defaults.
        Return New PortalUserDAL().GetLabBillDetailsChatbot(billno, PATID, patientname, hospitalCode, startDate, edate, doctorCode, consultationId)
    End Function

    Public Function GetServiceParamMessage(ByVal ModuleDesc As String, ByVal sModule As String) As DataTable
        Return New PortalUserDAL().GetServiceParamMessage(ModuleDesc, sModule)
    End Function

    Public Function GetLabDetailsForEmail(ByVal billno As String, ByVal pt_no As String) As DataTable
        Return New PortalUserDAL().GetLabDetailsForEmail(billno, pt_no)
    End Function

    Public Function GetHospitalMail() As String
        ' No arguments; returns a String.
        Return New PortalUserDAL().GetHospitalMail()
    End Function

    Public Function GetPaymentDetails(ByVal OrderID As String) As DataTable
        Return New PortalUserDAL().GetPaymentDetails(OrderID)
    End Function

    Public Function GetBlockedTokens(ByVal DoCode As String, ByVal MHCode As String, ByVal cs_code As String, Optional ByVal APDDate As String = "") As DataTable
        ' APDDate is an optional String, empty when left out.
        Return New PortalUserDAL().GetBlockedTokens(DoCode, MHCode, cs_code, APDDate)
    End Function

    Public Function ISPaidORNot(ByVal BookingId As String, ByVal hospitalcode As String, ByVal PatientID As String) As String
        ' Returns a String, not a Boolean.
        Return New PortalUserDAL().ISPaidORNot(BookingId, hospitalcode, PatientID)
    End Function

    Public Function CheckAppointment(ByVal Bdate As String, ByVal patientid As String, ByVal DoCode As String, ByVal MHCode As String) As DataTable
        ' Bdate is a String, so the date format is the caller's.
        Return New PortalUserDAL().CheckAppointment(Bdate, patientid, DoCode, MHCode)
    End Function

    Public Function AddDoctorLogin(ByVal UserCode As String, ByVal HoCode As String) As Boolean
        Return New PortalUserDAL().AddDoctorLogin(UserCode, HoCode)
    End Function

    Public Function GetDoctorLeaveLsit(ByVal leavedate As String, HoCode As String, Do_code As String, _cs_code As String) As DataTable
        ' The parameters after leavedate have no ByVal keyword; VB's default is ByVal, so they
        ' behave like explicit ByVal Strings.
        Return New PortalUserDAL().GetDoctorLeaveLsit(leavedate, HoCode, Do_code, _cs_code)
    End Function
    ''' <summary>
    ''' ListCount and PageNumber default to -1, the same as prescription.
    ''' </summary>
    Public Function GetDoctorDetail(ByVal HoCode As String, Optional ByVal ListCount As Integer = -1, Optional ByVal PageNumber As Integer = -1) As DataTable
        Return New PortalUserDAL().GetDoctorDetail(HoCode, ListCount, PageNumber)
    End Function

    Public Function GetDoctorCession(ByVal HoCode As String, ByVal Do_code As String) As DataTable
        Return New PortalUserDAL().GetDoctorCession(HoCode, Do_code)
    End Function

    Public Function GetFeedBackDlt(ByVal Pt_No As String, ByVal HoCode As String) As DataTable
        Return New PortalUserDAL().GetFeedBackDlt(Pt_No, HoCode)
    End Function
    Public Function UpdateFeedBackStatus(ByVal consultationId As String) As Boolean
        Return New PortalUserDAL().UpdateFeedBackStatus(consultationId)
    End Function

    Public Function GetGeneralFeedBack(ByVal feedBackName As String) As DataTable
        Return New PortalUserDAL().GetGeneralFeedBack(feedBackName)
    End Function

    Public Function InsertGeneralFeedBack(ByVal _pfDto As PFeedBackDto) As PFeedBackDto
        ' Returns the PFeedBackDto the data layer gives back, of the same type it takes.
        Return New PortalUserDAL().InsertGeneralFeedBack(_pfDto)
    End Function

    Public Function InsertTransactionLog(ByVal _mobtrans As MobappTransactionLog) As MobappTransactionLog
        ' Returns a MobappTransactionLog from the data layer, the same type as the argument.
        Return New PortalUserDAL().InsertTransactionLog(_mobtrans)
    End Function

    Public Function GetReceiptDtl(ByVal patientId As String, ByVal appointmentDate As String, ByVal doCode As String) As DataTable
        Return New PortalUserDAL().GetReceiptDtl(patientId, appointmentDate, doCode)
    End Function
    Public Function GetPayment(ByVal OrderID As String) As DataTable
        Dim _PortalUserDAL As New PortalUserDAL
        Return _PortalUserDAL.GetPayment(OrderID)
    End Function
    Public Function InsertDigitalBillApplog(ByVal _ApplogDTO As ApplogDto) As ApplogDto
        ' Takes and returns an ApplogDto; whatever object the data layer returns is handed back.
        Return New PortalUserDAL().InsertDigitalBillApplog(_ApplogDTO)
    End Function
    Public Function GetInsuranceList(ByVal filter As String, Optional ByVal mhcode As String = "", Optional ByVal ListCount As String = "", Optional ByVal PageNumber As String = "") As DataTable
        ' ListCount and PageNumber are Strings defaulting to empty here, while
        ' consultationHistory, prescription and GetDoctorDetail take them as Integers.
        Return New PortalUserDAL().GetInsuranceList(filter, mhcode, ListCount, PageNumber)
    End Function

End Class
