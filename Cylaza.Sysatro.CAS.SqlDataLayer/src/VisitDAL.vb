' Reads and writes outpatient visit data in an Oracle database over OleDb for a web application.
' It loads a visit; registers a visit with its patient, insurance, token and appointment rows;
' saves patient and foreign-document details; generates patient numbers and tokens; marks
' observation beds and donors; and lists lookup rows. Most public methods open their own
' connection from AppSettings, build SQL text by concatenation with SqlText doubling quotes in
' most quoted values, and dispose the command and connection in Finally. Each write method runs in
' one OleDbTransaction and rolls back on failure. SaveVisit passes its transactional command into
' SavePatient and GeneratePatientNo, so a newly generated patient commits or rolls back together
' with the visit. Most methods log failures through AppSettings.SaveTextToFile with the current
' request URL, then return Nothing, return a status or rethrow wrapped, depending on the method.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Apart from sClinicalUser the class keeps no state between calls; each method creates its own
''' AppSettings, connection and command.
''' </summary>
Public Class VisitDAL

    ''' <summary>
    ''' Text read from AppSettings.GetClinicalUser at the start of most methods. Only
    ''' GeneratePatientNo uses it, joining it directly onto the table name clinicalParam in its FROM
    ''' clause, so whatever text it holds becomes part of that table reference.
    ''' </summary>
    Dim sClinicalUser As String = ""


    ''' <summary>
    ''' Loads one visit by visit serial and patient number, joining visitmast, visitdetl and an
    ''' outer-joined VISITREQMAST. DoctorCode "All" drops the doctor filter, and ObservationVal "Y"
    ''' keeps only observation rows. Returns a new, empty VisitDto when nothing matches, and Nothing
    ''' when any step throws.
    ''' </summary>
    Public Function GetVisit(ByVal VisitSlNo As String, ByVal PatientNo As String, ByVal DoctorCode As String, Optional ByVal ObservationVal As String = "") As VisitDto
        ' Each call owns its connection and command; the Finally block disposes both whether the
        ' method succeeds or fails.
        Dim cnLocal As New OleDbConnection
        Dim cmdLocal As New OleDbCommand
        Dim _appSettings As New AppSettings
        Dim _visitDto As New VisitDto
        Dim sQuery As String = ""

        Try
            sClinicalUser = _appSettings.GetClinicalUser
            cnLocal.ConnectionString = _appSettings.GetConnectionString
            cnLocal.Open()

            cmdLocal.Connection = cnLocal

            ' The ordinal reads below depend on this column order: 0 visit number, 1 visit date, 2
            ' serial, 3 patient, 4 cancel flag, 5 user, 6 scheme, 7 insurance serial, 8 doctor, 9
            ' unique serial, 10 edit date, 11 to 13 request columns, 14 donor flag. Adding a
            ' column anywhere but the end shifts every index.
            sQuery = " Select A.VS_NO, A.VSD_DATE,A.VSC_SLNO,A.PT_NO,nvl(A.VSC_CANCEL,'N') VSC_CANCEL,A.US_CODE,A.SC_CODE,A.INS_SLNO, B.DO_CODE, A.VSC_SLNOUNIQ, A.VSD_EDDATE ,"
            sQuery = sQuery & " C.VRC_REQBY,C.VRC_REMARKS, nvl(C.VSC_PRESCAPPRREQ,'N'),NVL(B.VSC_DONOR,'N') DONOR  from"
            sQuery = sQuery & " visitmast A, visitdetl B,VISITREQMAST C where  "
            sQuery = sQuery & "A.VSC_SLNO=B.VSC_SLNO and "
            ' (+) is Oracle's outer-join marker. Visits with no VISITREQMAST row still come back
            ' with columns 11 and 12 null, and column 13 becomes 'N' through nvl.
            sQuery = sQuery & "A.VSC_SLNO=c.VSC_SLNO(+) and "
            sQuery = sQuery & "A.VSC_SLNO='" & SqlText(VisitSlNo) & "' and "
            sQuery = sQuery & "A.PT_NO='" & SqlText(PatientNo) & "'  "
            ' Only the exact text "All" skips the doctor filter; any other value, including an
            ' empty string, filters on DO_CODE.
            If DoctorCode <> "All" Then
                sQuery = sQuery & " AND B.DO_CODE='" & SqlText(DoctorCode) & "'"
            End If
            ' Only "Y" adds the observation filter. The default empty value, and any other text,
            ' return observation and non-observation rows alike.
            If ObservationVal = "Y" Then
                sQuery = sQuery & "and B.VSC_OBSERVATION='" & SqlText(ObservationVal) & "'"
            End If
            cmdLocal.CommandText = sQuery

            Using drLocal = cmdLocal.ExecuteReader()
                ' Each matching row overwrites the same DTO. With DoctorCode "All" and several
                ' doctors on one visit, the values of the last row read remain.
                While drLocal.Read
                    _visitDto.VisitNo = drLocal.GetString(0)
                    _visitDto.VisitDate = drLocal.GetDateTime(1)
                    _visitDto.VisitSlNo = drLocal.GetString(2)
                    _visitDto.PatientNo = drLocal.GetString(3)
                    ' Cancelled is True only for 'C'. A null cancel flag arrives as 'N' through
                    ' nvl and reads False, as does any other letter.
                    _visitDto.Cancelled = IIf(drLocal.GetString(4) = "C", True, False)


                    ' Nullable text columns become empty strings, so callers can test Length
                    ' without a null check.
                    If drLocal.IsDBNull(5) Then
                        _visitDto.UserCode = ""
                    Else
                        _visitDto.UserCode = drLocal.GetString(5)
                    End If


                    If drLocal.IsDBNull(6) Then
                        _visitDto.SchemeCode = ""
                    Else
                        _visitDto.SchemeCode = drLocal.GetString(6)
                    End If

                    If drLocal.IsDBNull(7) Then
                        _visitDto.InsuranceNo = ""
                    Else
                        _visitDto.InsuranceNo = drLocal.GetString(7)
                    End If


                    ' DoctorCode is read without a null check. A null value would throw here, and
                    ' the method would then return Nothing.
                    _visitDto.DoctorCode = drLocal.GetString(8)


                    If drLocal.IsDBNull(9) Then
                        _visitDto.VisitSlNoUnique = ""
                    Else
                        ' GetValue with CStr accepts the column whether the provider returns it as
                        ' text or as a number.
                        _visitDto.VisitSlNoUnique = CStr(drLocal.GetValue(9))
                    End If

                    ' VisitedTime keeps the DTO's default when the edit date is null.
                    If Not drLocal.IsDBNull(10) Then
                        _visitDto.VisitedTime = drLocal.GetDateTime(10)
                    End If
                    ' A non-null requesting doctor marks the visit as a reference request. With no
                    ' VISITREQMAST row, the outer join leaves it null and the flag is False.
                    If Not drLocal.IsDBNull(11) Then
                        _visitDto.IsReferenceRequest = True
                        _visitDto.RefRequestDoctor = CStr(drLocal.GetValue(11))
                    Else
                        _visitDto.IsReferenceRequest = False
                    End If
                    If Not drLocal.IsDBNull(12) Then
                        _visitDto.RefRequestRemarks = CStr(drLocal.GetValue(12))
                    End If
                    If Not drLocal.IsDBNull(13) Then
                        ' Column 13 is wrapped in nvl, so it is never null and this flag is always
                        ' set: 'Y' gives True, anything else gives False.
                        _visitDto.RefApprovalRequired = IIf(drLocal.GetValue(13) = "Y", True, False)
                    End If
                    If Not drLocal.IsDBNull(14) Then
                        ' IsDonor mirrors VSC_DONOR as written by SetDonor; nvl makes a missing
                        ' value read as 'N', so it is False.
                        _visitDto.IsDonor = IIf(drLocal.GetValue(14) = "Y", True, False)
                    End If

                End While
            End Using
            cnLocal.Close()
            ' An empty DTO comes back when no row matched; only the Catch returns Nothing.
            Return _visitDto

        Catch ex As Exception
            ' Logs the declaring type, method name, exception message and the current request's
            ' RawUrl. This reads HttpContext.Current, so the method expects to run inside a web
            ' request.
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                                        & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                                        & " Exception Path : " & _
                                        HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing signals failure to callers, as distinct from the empty DTO returned when
            ' there is no match.
            Return Nothing
        Finally
            ' Disposal runs on success and failure alike; Dispose repeats the explicit Close
            ' above.
            cmdLocal.Dispose()
            cnLocal.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Asks the database function gen_visitkey for a key built from VisitDate and the hospital code
    ''' held in session "HoCode". Only these two values enter the query. Returns the scalar as text,
    ''' or Nothing on failure.
    ''' </summary>
    Public Function GenVisitKey(ByVal sPTNO As String, ByVal VisitDate As Date, ByVal SDoCode As String, Optional ByVal gLS_INCSLNO As String = "") As String
        Dim cnLocal As New OleDbConnection
        Dim cmdLocal As New OleDbCommand
        Dim _appSettings As New AppSettings
        Dim drLocal As OleDbDataReader
        Dim _visitDto As New VisitDto
        Dim sQuery As String = ""
        Dim sVKEY As String

        Try
            sClinicalUser = _appSettings.GetClinicalUser
            cnLocal.ConnectionString = _appSettings.GetConnectionString
            cnLocal.Open()
            cmdLocal.Connection = cnLocal


            ' The date is formatted with the invariant culture as dd/MM/yyyy so it matches the
            ' to_date mask whatever the server culture; day 5 of month 3 is sent as "05/03/"
            ' followed by the four-digit year.
            sQuery = " Select gen_visitkey(to_date('" & VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),?)vsc_slnouniq from dual"
            cmdLocal.CommandText = sQuery
            ' OleDb binds parameters by position, so the name "?" is only a label. Appending ""
            ' turns a missing session value into an empty string instead of Nothing.
            cmdLocal.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("HoCode") & "")
            ' ExecuteScalar returns an Object that is converted to String on assignment. A DBNull
            ' result cannot convert, so it would throw and land in the Catch.
            sVKEY = cmdLocal.ExecuteScalar
            cnLocal.Close()
            Return sVKEY

        Catch ex As Exception
            ' On failure the key is Nothing, so callers must check it before use.
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                                        & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                                        & " Exception Path : " & _
                                        HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdLocal.Dispose()
            cnLocal.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Registers one outpatient visit in a single transaction. It resolves the doctor's
    ''' consultation type and clinic session, generates serials, and registers the patient first
    ''' when NewRegistration is True. It then writes VISITKEY, VISIT_DOCTORS, optional insurance
    ''' rows, VISITMAST and VISITDETL, and marks a linked appointment. Any exception rolls
    ''' everything back and is logged, then rethrown wrapped as "Failed to Save Visit". _from "API"
    ''' changes how VSC_FIRST and RPC_CACR are set.
    ''' </summary>
    Public Function SaveVisit(ByVal _visitDto As VisitDto, ByVal NewRegistration As Boolean, ByVal _patientDto As PatientDto, Optional ByVal _insuranceDto As InsuranceDto = Nothing, Optional ByVal _from As String = "") As Boolean
        Dim _appSettings As New AppSettings
        Dim cnLocal As New OleDbConnection
        Dim cmdLocal As New OleDbCommand
        Dim TransLocal As OleDbTransaction
        Dim _classDbFunctions As New ClassDbFunctions
        Dim sQuery As String = ""
        Dim sOPYEAR, asVisitDetlSlNo, asVisitUniqueSlNo, DoctorCompany, cSession, VisitType As String
        Dim toApptIME, fromAPPTIME, CsApptype, TOKEN, VisitStatus, renewed, dtVisitDate, cMedCode, MedAnswer As String
        Dim VisitDetlNo, insNo, appTokenNo As Integer
        Dim VisitSlNo As String
        Dim RefundOption As String
        Dim sInsSlNo As String

        Dim dVisitPrescReq As String

        ' Working strings start empty so that the fallback checks below can compare scalar
        ' results, each concatenated with "", against an empty string.
        asVisitUniqueSlNo = ""
        asVisitDetlSlNo = ""
        sOPYEAR = ""
        DoctorCompany = ""
        cSession = ""
        VisitStatus = ""
        VisitType = ""
        renewed = ""
        VisitSlNo = ""
        toApptIME = ""
        fromAPPTIME = ""
        CsApptype = ""
        cMedCode = ""
        MedAnswer = ""
        TOKEN = ""
        VisitDetlNo = 0
        insNo = 0
        RefundOption = ""
        appTokenNo = 0
        dtVisitDate = ""
        Dim _hosSettDto As New HospitalSettingsDto
        Dim _settingDAL As New SettingsDAL
        Dim _advDto As New AppointmentDto

        Dim hoCode As String = _visitDto.HospitalCode
        Dim iDoTodate As String = ""

        Dim termSlno As String = ""


        Try

            cnLocal.ConnectionString = _appSettings.GetConnectionString()
            cnLocal.Open()
            sClinicalUser = _appSettings.GetClinicalUser()
            cmdLocal.Connection = cnLocal
            ' The transaction is attached to cmdLocal, and SavePatient receives that same command.
            ' Every statement of the visit, including patient creation, therefore commits or rolls
            ' back together.
            TransLocal = cnLocal.BeginTransaction
            cmdLocal.Transaction = TransLocal

            ' Hospital settings drive the counter code, the central-hospital doctor lookup and the
            ' token mode below. A blank OpVisitCounter aborts before any insert, because that
            ' value is written as CN_CODE in both VISITMAST and VISITDETL.
            _hosSettDto = _settingDAL.GetHospitalSettings(_visitDto.HospitalCode)
            If _hosSettDto.OpVisitCounter.Length = 0 Then
                Throw New System.Exception("Op Visit Counter Is Not Set In Parameter.")
            End If
            ' For a central hospital the consultation type is read from Doctor_multi for this
            ' doctor and hospital; otherwise it comes from the Doctor row alone.
            If _hosSettDto.CentralHospital = True Then
                sQuery = " Select doc_contype from Doctor_multi where do_Code='" & SqlText(_visitDto.DoctorCode) & "' and MH_CODE='" & SqlText(_visitDto.HospitalCode) & "'"
            Else
                sQuery = " Select doc_contype from Doctor where do_Code='" & SqlText(_visitDto.DoctorCode) & "'"
            End If
            cmdLocal.CommandText = sQuery
            ' & "" turns a DBNull or Nothing scalar into an empty string, so a missing doctor row
            ' writes an empty DOC_CONTYPE rather than failing.
            DoctorCompany = cmdLocal.ExecuteScalar & ""

            Dim sOPCOUNTER_TOKEN As String = ""
            ' OPC_TOKEN_CHK selects how the clinic session is found; nvl makes a null flag 'N'. If
            ' there is no VW_OPPARAM row at all, the result is Nothing, which also falls through
            ' to the doctor-specific branch.
            sQuery = " select nvl(OPC_TOKEN_CHK,'N')OPC_TOKEN_CHK  from VW_OPPARAM where MH_CODE='" & SqlText(_visitDto.HospitalCode) & "'"
            cmdLocal.CommandText = sQuery
            sOPCOUNTER_TOKEN = cmdLocal.ExecuteScalar()


            If sOPCOUNTER_TOKEN = "T" Then
                ' The visit time becomes an hhmm number and is matched against each session's
                ' start and end. For example, a 09:30 visit becomes 930 and falls in a session
                ' running from 900 to 1300. order by 1 with ExecuteScalar takes the lowest
                ' matching code, and no match leaves cSession empty.
                sQuery = "select cs_code  from csession  where " & _visitDto.VisitDate.ToString("HHmm") & " between  TO_NUMBER(to_char(CSN_STIME, 'hh24mi')) and  TO_NUMBER(to_char(CSN_ETIME, 'hh24mi')) order by 1"
                cmdLocal.CommandText = sQuery
                cSession = cmdLocal.ExecuteScalar & ""
            Else
                ' Same time test, limited to sessions configured in DOCSESSION for this doctor and
                ' hospital.
                sQuery = "select csession.cs_code  from csession,docsession "
                sQuery = sQuery & " where CSESSION.CS_CODE =DOCSESSION.CS_CODE and DOCSESSION.DO_CODE ='" & SqlText(_visitDto.DoctorCode) & "' and DOCSESSION.SSC_MHCODE ='" & SqlText(_visitDto.HospitalCode) & "' "
                sQuery = sQuery & " and " & _visitDto.VisitDate.ToString("HHmm") & " between  TO_NUMBER(to_char(CSN_STIME, 'hh24mi')) and  TO_NUMBER(to_char(CSN_ETIME, 'hh24mi')) order by 1"
                cmdLocal.CommandText = sQuery
                cSession = cmdLocal.ExecuteScalar & ""
            End If


            ' GEN_VSCSLNO gives the serial stored as VSC_SLNO in VISITMAST, VISITDETL and
            ' INSURANCEDETL. It is keyed on the current calendar year, not on the year of the
            ' visit date.
            sQuery = " Select  GEN_VSCSLNO(" & System.DateTime.Today.Year & ",'" & SqlText(_visitDto.HospitalCode) & "') from dual "
            cmdLocal.CommandText = sQuery
            asVisitUniqueSlNo = cmdLocal.ExecuteScalar & ""

            ' Fallback when the function returns nothing: the four-digit current year followed by
            ' 000001.
            If asVisitUniqueSlNo = "" Then
                asVisitUniqueSlNo = System.DateTime.Today.Year & "000001"
            End If


            ' For an existing patient, chk_patvisitstatus decides the VSC_FIRST value. The mapping
            ' is reversed between callers: for API callers 'Y' gives F and anything else gives R;
            ' for other callers 'Y' gives R and anything else gives F.
            If NewRegistration = False Then
                sQuery = " select chk_patvisitstatus('" & SqlText(_visitDto.DoctorCode) & "','" & SqlText(_visitDto.PatientNo) & "','',1,'" & SqlText(_visitDto.HospitalCode) & "') VisitStatus from dual "
                cmdLocal.CommandText = sQuery
                ' renewed first holds the function's raw answer and is then replaced by R or F
                ' below.
                renewed = cmdLocal.ExecuteScalar & ""
                If _from = "API" Then
                    If renewed <> "Y" Then
                        renewed = "R"
                    Else
                        renewed = "F"
                    End If
                Else

                    If renewed = "Y" Then
                        renewed = "R"
                    Else
                        renewed = "F"
                    End If
                End If

            Else

                ' The new patient row records this visit serial in its vsc_slno column, so
                ' VisitSlno must be set before SavePatient builds its insert.
                _patientDto.VisitSlno = asVisitUniqueSlNo

                ' SavePatient generates the patient number on the same transactional command and
                ' returns the DTO with PtNo filled. The visit takes that number, and every later
                ' insert uses it.
                _patientDto = SavePatient(_patientDto, _hosSettDto, cmdLocal)
                _visitDto.PatientNo = _patientDto.PtNo

                ' A newly registered patient always gets 'F' for VSC_FIRST.
                renewed = "F"

            End If


            ' gen_visitkey gives the second key, stored as VSC_SLNO in VISITKEY and as
            ' VSC_SLNOUNIQ in VISITMAST and VISIT_DOCTORS. It is called with today's date,
            ' although the rows store the visit date.
            sQuery = " Select  gen_visitkey(to_date('" & _classDbFunctions.GetDateString(System.DateTime.Today, "dd/MM/yyyy") & "','dd/MM/yyyy'),'" & SqlText(_visitDto.HospitalCode) & "') from dual "
            cmdLocal.CommandText = sQuery
            asVisitDetlSlNo = cmdLocal.ExecuteScalar & ""

            If asVisitDetlSlNo = "" Then
                asVisitDetlSlNo = System.DateTime.Today.Year & "000001"
            End If

            ' VISITKEY stores the key with the visit's full date and time, with BILLGENERATED 'N'
            ' and VSC_FROM 'E'. It takes the insurance serial and scheme as they stand before any
            ' new insurance is created below.
            sQuery = " INSERT INTO VISITKEY ( VSC_SLNO, VSD_DATE, PT_NO, VSD_BILLGENERATED,INS_SLNO, SC_CODE,EMERGENCY_REG,VSC_FROM,VSC_MHCODE)  "
            sQuery = sQuery & " VALUES ( '" & asVisitDetlSlNo & "',"
            sQuery = sQuery & " to_date('" & _classDbFunctions.GetDateString(_visitDto.VisitDate, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
            sQuery = sQuery & " '" & SqlText(_visitDto.PatientNo) & "', 'N', "
            sQuery = sQuery & " '" & SqlText(_visitDto.InsuranceNo) & "', "
            sQuery = sQuery & " '" & SqlText(_visitDto.SchemeCode) & "', "
            sQuery = sQuery & " '" & IIf(_visitDto.EmergencyVisit = True, "Y", "N") & "', "
            sQuery = sQuery & " 'E' "
            sQuery = sQuery & ",'" & SqlText(_visitDto.HospitalCode) & "') "
            cmdLocal.CommandText = sQuery
            cmdLocal.ExecuteNonQuery()

            ' Links the gen_visitkey value to the doctor and hospital of this visit.
            sQuery = " INSERT INTO VISIT_DOCTORS ( VSC_SLNOUNIQ, DO_CODE,DOC_MHCODE)  "
            sQuery = sQuery & "VALUES (  "
            sQuery = sQuery & "'" & asVisitDetlSlNo & "',  "
            sQuery = sQuery & "'" & SqlText(_visitDto.DoctorCode) & "',  "
            sQuery = sQuery & "'" & SqlText(_visitDto.HospitalCode) & "' ) "
            cmdLocal.CommandText = sQuery
            cmdLocal.ExecuteNonQuery()


            ' GEN_VSNO gives the visit number stored as VS_NO in both VISITMAST and VISITDETL;
            ' '000001' is the fallback when it returns nothing.
            sQuery = " Select  GEN_VSNO('N','" & SqlText(_visitDto.HospitalCode) & "') from dual "
            cmdLocal.CommandText = sQuery
            VisitSlNo = cmdLocal.ExecuteScalar & ""

            If VisitSlNo = "" Then
                VisitSlNo = "000001"
            End If

            ' If NewInsurance is True but no InsuranceDto is passed, no insurance rows are written
            ' and the visit keeps its incoming InsuranceNo and SchemeCode.
            If _visitDto.NewInsurance = True Then

                If Not IsNothing(_insuranceDto) Then

                    ' The insurance serial counter is keyed on the year of the visit date.
                    sQuery = " select gen_parequest_slno(" & _visitDto.VisitDate.Year & ",'" & SqlText(_visitDto.HospitalCode) & "') insSlNO from dual"
                    cmdLocal.CommandText = sQuery
                    sInsSlNo = cmdLocal.ExecuteScalar & ""
                    If sInsSlNo = "" Then
                        sInsSlNo = System.DateTime.Today().Year & "000001"
                    End If

                    ' Drops the first two characters of the generated number and prefixes the
                    ' hospital code. For example, hospital "H1" with generated "AB1234" gives
                    ' "H11234". The year-based fallback is long enough for Substring(2).
                    _insuranceDto.InsuranceSerialNo = _visitDto.HospitalCode & sInsSlNo.Substring(2)

                    ' The new serial and scheme replace the visit's values, so VISITMAST and
                    ' INSURANCEDETL use them, while VISITKEY above already holds the earlier ones.
                    _visitDto.InsuranceNo = _insuranceDto.InsuranceSerialNo
                    _visitDto.SchemeCode = _insuranceDto.SchemeCode

                    ' Numeric limits and percentages are concatenated unquoted, using the current
                    ' culture's number formatting. Date ranges go through GetDateString with a
                    ' day-first mask. PT_NO comes from the insurance DTO, whereas INSURANCEDETL
                    ' below takes the visit's patient number.
                    sQuery = " INSERT INTO PATINSURANCE ( INS_SLNO,PT_NO,TP_CODE, TPA_ID, IN_CODE, INS_POLICYNO, PO_CODE, INC_MEMBERID, OR_CODE, IND_PFDATE, IND_PTO, VISIT_REASON, IND_MAXLIMIT, OP_MAXCEILING, "
                    sQuery = sQuery & "OP_COPERBASEDON, OP_CONCOPAYMENTPER, OP_COPAYMENTPER, PH_COPAYMENTPER, OPN_DEDUCTPER, OPN_PRODEDUCTPER, OPN_PHDEDUCTPER, OP_DEDUCTAMT, OPN_PRODEDUCTAMT,  "
                    sQuery = sQuery & "OPN_PHDEDUCTAMT, IND_IPMAXLIMIT, IP_COPAYMENTPER, PHIP_COPAYMENTPER, IP_COPERBASEDON, POC_TYPE, OP_COPAYFORALL, IP_MAXCEILING, OP_COPAYMENT, US_CODE,  EDDATE,  "
                    sQuery = sQuery & " INC_SCHEMEBASEDON,PTC_MHCODE )  "
                    sQuery = sQuery & "VALUES ('" & SqlText(_insuranceDto.InsuranceSerialNo) & "', "
                    sQuery = sQuery & "             '" & SqlText(_insuranceDto.PatientNo) & "', "
                    sQuery = sQuery & "             '" & SqlText(_insuranceDto.TPACode) & "', "
                    sQuery = sQuery & "             '" & SqlText(_insuranceDto.TPAId) & "', "
                    sQuery = sQuery & "             '" & SqlText(_insuranceDto.InsuranceCode) & "', "
                    sQuery = sQuery & "             '" & SqlText(_insuranceDto.PolicyNumber) & "', "
                    sQuery = sQuery & "             '" & SqlText(_insuranceDto.PolicyCode) & "', "
                    sQuery = sQuery & "             '" & SqlText(_insuranceDto.InsuranceMemberID) & "', "
                    sQuery = sQuery & "             '" & SqlText(_insuranceDto.OrganisationCode) & "', "
                    sQuery = sQuery & "             to_date('" & _classDbFunctions.GetDateString(_insuranceDto.FromDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                    sQuery = sQuery & "             to_date('" & _classDbFunctions.GetDateString(_insuranceDto.ToDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                    sQuery = sQuery & "             NULL, "

                    sQuery = sQuery & "             " & _insuranceDto.MaxLimit_OP & ", "
                    sQuery = sQuery & "             " & _insuranceDto.CopayCeiling_OP & ", "
                    sQuery = sQuery & "             '" & SqlText(_insuranceDto.OPCoPerBasedOn) & "', "
                    sQuery = sQuery & "             " & _insuranceDto.OPConsultCoPaymentPer & ", "
                    sQuery = sQuery & "             " & _insuranceDto.OPCoPaymentPer & ", "
                    sQuery = sQuery & "             " & _insuranceDto.PHCoPaymentPer & ", "
                    sQuery = sQuery & "             " & _insuranceDto.OpDeductPer & ", "
                    sQuery = sQuery & "             " & _insuranceDto.OpDeductProcPer & ", "
                    sQuery = sQuery & "             " & _insuranceDto.OpDeductPhPer & ", "
                    sQuery = sQuery & "             " & _insuranceDto.OPDeductAmt & ", "
                    sQuery = sQuery & "             " & _insuranceDto.OpDeductProcAmount & ", "
                    sQuery = sQuery & "             " & _insuranceDto.OpDeductPhAmount & ", "
                    sQuery = sQuery & "             " & _insuranceDto.IpMaxLimit & ", "
                    sQuery = sQuery & "             " & _insuranceDto.IPCoPayProcPer & ", "
                    sQuery = sQuery & "             " & _insuranceDto.IPCoPayPHPer & ", "
                    sQuery = sQuery & "             '" & SqlText(_insuranceDto.IPCoPerBasedOn) & "', "
                    sQuery = sQuery & "             '" & SqlText(_insuranceDto.PolicyType) & "', "
                    sQuery = sQuery & "             '" & SqlText(_insuranceDto.OPCopayForAll) & "', "
                    sQuery = sQuery & "             NULL, "
                    sQuery = sQuery & "             NULL, "
                    sQuery = sQuery & "             '" & SqlText(_insuranceDto.UserCode) & "', "
                    sQuery = sQuery & "             sysdate, "
                    ' INC_SCHEMEBASEDON is 'T' when SchemeBasedOnTPA is True and 'P' otherwise.
                    sQuery = sQuery & "             '" & IIf(_insuranceDto.SchemeBasedOnTPA = True, "T", "P") & "','" & SqlText(_visitDto.HospitalCode) & "') "
                    cmdLocal.CommandText = sQuery
                    cmdLocal.ExecuteNonQuery()

                    ' The first detail row of a new insurance serial is always numbered 1 and ties
                    ' the policy to this visit's GEN_VSCSLNO serial.
                    sQuery = " INSERT INTO INSURANCEDETL ( INS_SLNO, INS_NO, PT_NO, VSC_SLNO, EDDATE, US_CODE )  "
                    sQuery = sQuery & "VALUES (  "
                    sQuery = sQuery & "'" & SqlText(_visitDto.InsuranceNo) & "',  "
                    sQuery = sQuery & "1, "
                    sQuery = sQuery & "'" & SqlText(_visitDto.PatientNo) & "',  "
                    sQuery = sQuery & "'" & asVisitUniqueSlNo & "',  "
                    sQuery = sQuery & "sysdate,  "
                    sQuery = sQuery & "'" & SqlText(_visitDto.UserCode) & "' ) "
                    cmdLocal.CommandText = sQuery
                    cmdLocal.ExecuteNonQuery()

                End If
            Else

                ' An existing insurance serial gets the next detail number: nvl(max,0)+1 gives 1
                ' when there are no rows yet and 4 when the highest is 3. A blank InsuranceNo
                ' writes no detail row.
                If _visitDto.InsuranceNo.Length > 0 Then

                    sQuery = " select nvl(max(INS_NO ),0) +1 from INSURANCEDETL where INS_SLNO ='" & SqlText(_visitDto.InsuranceNo) & "' "
                    cmdLocal.CommandText = sQuery

                    ' The scalar is converted to Integer on assignment.
                    insNo = cmdLocal.ExecuteScalar
                    sQuery = " INSERT INTO INSURANCEDETL ( INS_SLNO, INS_NO, PT_NO, VSC_SLNO, EDDATE, US_CODE )  "
                    sQuery = sQuery & "VALUES (  "
                    sQuery = sQuery & "'" & SqlText(_visitDto.InsuranceNo) & "',  "
                    sQuery = sQuery & "" & insNo & ",  "
                    sQuery = sQuery & "'" & SqlText(_visitDto.PatientNo) & "',  "
                    sQuery = sQuery & "'" & asVisitUniqueSlNo & "',  "
                    sQuery = sQuery & "sysdate,  "
                    sQuery = sQuery & "'" & SqlText(_visitDto.UserCode) & "' ) "
                    cmdLocal.CommandText = sQuery
                    cmdLocal.ExecuteNonQuery()

                End If

            End If

            ' A booked appointment supplies the token and replaces the session found by time. The
            ' first appointment returned is used, so an empty result throws and rolls the visit
            ' back.
            If _visitDto.App_BkSlno > 0 Then

                Dim _criteria As New Criteria
                Dim _appoinmentDal As New AppointmentDAL

                _criteria.Add("ApBk_SLNO", "=", _visitDto.App_BkSlno, "AND")
                _criteria.Add("ApBk_LocalHospitalCode", "=", _visitDto.HospitalCode, "")
                _advDto = _appoinmentDal.GetAppointment(_criteria, _visitDto.HospitalCode)(0)
                appTokenNo = _advDto.ApBk_AppToken
                cSession = _advDto.ApBk_SessionCode

            Else

                ' A walk-in visit draws a new token from gen_time_token or gen_token, depending on
                ' the hospital's appointment mode. Both functions receive today's date, the
                ' doctor, the session found above and the hospital.
                If _hosSettDto.AppointmentMode = HospitalSettingsDto.AppointmentModes.Time Then
                    sQuery = " Select gen_time_token(to_date('" & _classDbFunctions.GetDateString(System.DateTime.Today, "dd/MM/yyyy") & "','dd/MM/yyyy'),'" & SqlText(_visitDto.DoctorCode) & "','" & cSession & "','" & SqlText(_visitDto.HospitalCode) & "') Token from dual "
                ElseIf _hosSettDto.AppointmentMode = HospitalSettingsDto.AppointmentModes.General Then
                    sQuery = " Select gen_token(to_date('" & _classDbFunctions.GetDateString(System.DateTime.Today, "dd/MM/yyyy") & "','dd/MM/yyyy'),'" & SqlText(_visitDto.DoctorCode) & "','" & cSession & "','" & SqlText(_visitDto.HospitalCode) & "') Token from dual "
                End If

                cmdLocal.CommandText = sQuery
                ' The scalar token is converted to Integer and later written unquoted as
                ' VSN_TOKEN.
                appTokenNo = cmdLocal.ExecuteScalar


            End If

            ' VISITMAST receives VisitSlNo as VS_NO, the GEN_VSCSLNO serial as VSC_SLNO and the
            ' gen_visitkey value as VSC_SLNOUNIQ. It also gets the full visit timestamp, the
            ' hospital counter and the financial year of the visit date.
            sQuery = " INSERT INTO VISITMAST ( PT_NO, VSC_TYPE, VS_NO, VSD_DATE, VSC_SLNO,  VSC_CANCEL, VSC_ENT, US_CODE, "
            sQuery = sQuery & " VSC_PATIENT, CN_CODE, VSC_FINYEAR, VSC_OLDPT, INS_SLNO, SC_CODE, VSC_SLNOUNIQ, VSC_MLC,"
            sQuery = sQuery & " EMERGENCY_VISIT,VISIT_FROM_CLINICAL,VSD_EDDATE,MH_CODE ) "
            sQuery = sQuery & "  VALUES ( "
            sQuery = sQuery & "        '" & SqlText(_visitDto.PatientNo) & "',  "
            sQuery = sQuery & "        'D', "
            sQuery = sQuery & "        '" & VisitSlNo & "', "
            sQuery = sQuery & "        to_date('" & _classDbFunctions.GetDateString(_visitDto.VisitDate, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
            sQuery = sQuery & "        '" & asVisitUniqueSlNo & "', "
            sQuery = sQuery & "        NULL, "
            sQuery = sQuery & "        'V',  "
            sQuery = sQuery & "        '" & SqlText(_visitDto.UserCode) & "' ,"
            sQuery = sQuery & "        'N' , "
            sQuery = sQuery & "        '" & _hosSettDto.OpVisitCounter & "',  "
            ' GetFinancialYear receives the visit date, not today's date.
            sQuery = sQuery & "        '" & _settingDAL.GetFinancialYear(_visitDto.VisitDate) & "',  "
            sQuery = sQuery & "        NULL,  "
            sQuery = sQuery & "        '" & SqlText(_visitDto.InsuranceNo) & "', "
            sQuery = sQuery & "        '" & SqlText(_visitDto.SchemeCode) & "',  "
            sQuery = sQuery & "        '" & asVisitDetlSlNo & "',  "

            ' The MLC and emergency flags are stored as 'Y' or 'N'.
            sQuery = sQuery & "        '" & IIf(_visitDto.MLC = True, "Y", "N") & "',  "
            sQuery = sQuery & "        '" & IIf(_visitDto.EmergencyVisit = True, "Y", "N") & "',  "
            sQuery = sQuery & "        'WE',  "
            sQuery = sQuery & "        sysdate,  "
            sQuery = sQuery & "        '" & SqlText(_visitDto.HospitalCode) & "'  "
            sQuery = sQuery & "    ) "

            cmdLocal.CommandText = sQuery
            cmdLocal.ExecuteNonQuery()

            ' VISITDETL stores only the date part of the visit. Its column list and VALUES are
            ' matched by position, so a new column must be added at the same place in both.
            ' renewed lands in VSC_FIRST.
            sQuery = " INSERT INTO VISITDETL (MH_CODE, DO_CODE, CS_CODE, VSN_TOKEN, VS_NO, VSD_DATE, VSC_SLNO, PT_NO, VSC_MARK, VSC_FEES,  "
            sQuery = sQuery & "   VSC_ENT, RPC_CNT, VSC_PATIENT, DOC_CONTYPE, CN_CODE, US_CODE,  VSC_IND, VSN_ORDER,  "
            sQuery = sQuery & "   VSC_ADVBKFEE, VSC_ENTRY, VSC_FIRST, PRIORITY, RPC_CACR, VSD_APPTIME, PTC_STANDBY, VSD_TOAPPTIME, VSC_INSCLAME, VSC_REFDOCTOR,  "
            sQuery = sQuery & "   VSC_REFHOSNAME, VSC_CONFEE_RENEWED, VSD_CONFEE_RENEWDT, VSC_STATUS, VSD_VISTFOLLOWUPDT, VSC_DRCOMMENTS,VSD_EDDATE,BK_SLNO,vsn_serialno,VSC_TAXREQ ) "
            sQuery = sQuery & "    VALUES (  "
            sQuery = sQuery & "    '" & SqlText(_visitDto.HospitalCode) & "',  "
            sQuery = sQuery & "    '" & SqlText(_visitDto.DoctorCode) & "',  "
            sQuery = sQuery & "    '" & cSession & "',  "
            sQuery = sQuery & "    " & appTokenNo & ",  "
            sQuery = sQuery & "    '" & VisitSlNo & "',  "

            sQuery = sQuery & "        to_date('" & _classDbFunctions.GetDateString(_visitDto.VisitDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "

            sQuery = sQuery & "    '" & asVisitUniqueSlNo & "',  "
            sQuery = sQuery & "    '" & SqlText(_visitDto.PatientNo) & "',  "
            sQuery = sQuery & "    'N',  "
            sQuery = sQuery & "    'N',  "
            sQuery = sQuery & "    'V',  "
            sQuery = sQuery & "    '',  "
            sQuery = sQuery & "    'N',  "
            sQuery = sQuery & "    '" & DoctorCompany & "',  "
            sQuery = sQuery & "    '" & _hosSettDto.OpVisitCounter & "',  "
            sQuery = sQuery & "    '" & SqlText(_visitDto.UserCode) & "',  "
            sQuery = sQuery & "    'N',  "
            sQuery = sQuery & "    '1',  "
            sQuery = sQuery & "    'N',  "
            sQuery = sQuery & "    'V',  "
            sQuery = sQuery & "    '" & renewed & "',  "
            sQuery = sQuery & "    'N',  "
            ' API callers pass their own RPC_CACR value; every other caller writes 'O'.
            If _from = "API" Then
                sQuery = sQuery & "'" & SqlText(_visitDto.rpc_Cacr) & "',"
            Else
                sQuery = sQuery & "    'O',"
            End If
            ' Appointment times and standby are copied only for a booked visit in Time mode;
            ' otherwise the three columns are NULL. Standby is 'Y' only when the booking says 'Y'.
            If _visitDto.App_BkSlno > 0 Then
                If _hosSettDto.AppointmentMode = HospitalSettingsDto.AppointmentModes.Time Then
                    sQuery = sQuery & "    to_date('" & _classDbFunctions.GetDateString(_advDto.ApBk_AppFrom, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'),  "
                    sQuery = sQuery & "   " & IIf(_advDto.ApBk_AppStandBy = "Y", "'Y'", "NULL") & ",  "
                    sQuery = sQuery & "    to_date('" & _classDbFunctions.GetDateString(_advDto.ApBk_AppTo, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'),  "
                Else
                    sQuery = sQuery & "    NULL,  "
                    sQuery = sQuery & "    NULL,  "
                    sQuery = sQuery & "    NULL,  "
                End If
            Else
                sQuery = sQuery & "    NULL,  "
                sQuery = sQuery & "    NULL,  "
                sQuery = sQuery & "    NULL,  "
            End If
            sQuery = sQuery & "    '', "
            sQuery = sQuery & "    NULL,"
            sQuery = sQuery & "    NULL, "
            sQuery = sQuery & "    'N',  "
            sQuery = sQuery & "    '',  "
            sQuery = sQuery & "    NULL,  "
            sQuery = sQuery & "    NULL,  "
            sQuery = sQuery & "    NULL,  "
            sQuery = sQuery & "    sysdate , "
            ' BK_SLNO gets the booking number or the word null. vsn_SerialNo is written unquoted,
            ' so it must render as a number.
            sQuery = sQuery & "    " & IIf(_visitDto.App_BkSlno > 0, _visitDto.App_BkSlno, "null") & "," & _visitDto.vsn_SerialNo & ",'" & SqlText(_visitDto.VSC_TAXREQ) & "'  "
            sQuery = sQuery & "    ) "
            cmdLocal.CommandText = sQuery
            cmdLocal.ExecuteNonQuery()

            ' Sets PTC_MARK 'Y' and stores the visit serial on the booking. The update matches
            ' doctor, booking number and hospital together, so a booking held under another doctor
            ' is left unchanged.
            If _visitDto.App_BkSlno > 0 Then

                sQuery = "UPDATE ADVBOOKBLCK SET PTC_MARK='Y',VSC_SLNO='" & asVisitUniqueSlNo & "' WHERE DO_CODE='" & SqlText(_visitDto.DoctorCode) & "' "
                sQuery = sQuery & " and BK_SLNO=" & _visitDto.App_BkSlno & " and LH_CODE='" & SqlText(_visitDto.HospitalCode) & "'  "
                cmdLocal.CommandText = sQuery
                cmdLocal.ExecuteNonQuery()

            End If


            ' The commit runs only after every statement has succeeded, and True is returned only
            ' after it.
            TransLocal.Commit()
            cnLocal.Close()
            Return True
        Catch ex As Exception
            ' TransLocal is Nothing when the failure comes before BeginTransaction, such as in
            ' Open, so the rollback is skipped in that case.
            If TransLocal IsNot Nothing Then TransLocal.Rollback()
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                                        & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                                        & " Exception Path : " & _
                                        HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the reading methods, this one rethrows, keeping the cause as the inner
            ' exception.
            Throw New Exception("Failed to Save Visit", ex)
        Finally
            cmdLocal.Dispose()
            cnLocal.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Updates the PATIENT row named by PtNo, or inserts a new row when PtNo is empty, in its own
    ''' transaction. No patient number is generated here, so an insert uses PtNo exactly as given.
    ''' Returns True after commit and rethrows wrapped on failure.
    ''' </summary>
    Public Function SavePatientRegistration(ByVal _PatientDto As PatientDto) As Boolean
        Dim cnLocal As New OleDbConnection
        Dim cmdLocal As New OleDbCommand
        Dim _appSettings As New AppSettings
        Dim TransLocal As OleDbTransaction
        Dim sQuery As String = ""

        Try
            cnLocal.ConnectionString = _appSettings.GetConnectionString
            cnLocal.Open()
            sClinicalUser = _appSettings.GetClinicalUser()
            cmdLocal.Connection = cnLocal
            TransLocal = cnLocal.BeginTransaction
            cmdLocal.Transaction = TransLocal

            ' Only an empty string chooses the insert. The update rewrites every listed column
            ' from the DTO, so blank DTO fields replace stored values.
            If _PatientDto.PtNo <> "" Then
                sQuery = "UPDATE PATIENT"
                sQuery += " SET PTC_SERVNO= '" & SqlText(Trim(_PatientDto.PtServiceNo)) & "', PTC_PTNAME = '"
                sQuery += SqlText(Trim(_PatientDto.PtFullName)) & "', FIRSTNAME = '" & SqlText(Trim(_PatientDto.PtFirstName))
                sQuery += "', MIDDLENAME = '" & SqlText(Trim(_PatientDto.PtMiddleName)) & "' , PTC_MOBILE = '"
                sQuery += SqlText(Trim(_PatientDto.PtMobile)) & "', "
                sQuery += " ptc_sex = '" & SqlText(Trim(_PatientDto.PtGender))
                ' Dates use the invariant culture with dd/MM/yyyy to match the to_date mask.
                sQuery += "', PTD_DOB = TO_DATE('" & _PatientDto.PtDOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),"
                ' Ages are written as unquoted numbers.
                sQuery += " PTN_YEARAGE = " & CStr(_PatientDto.YearAge) & ", PTN_MONTHAGE = " & CStr(_PatientDto.MonthAge)
                sQuery += ", PTN_DAYAGE = " & CStr(_PatientDto.DayAge) & ", "
                sQuery += "SA_CODE='" & SqlText(_PatientDto.SalutationCode) & "', ptc_loadd2 = '" & SqlText(_PatientDto.PtCity) & "',"
                sQuery += "ptc_email='" & SqlText(Trim(_PatientDto.PtEmail)) & "', ptc_fax = '" & SqlText(Trim(_PatientDto.PtFax)) & "', ptc_language = '" & SqlText(Trim(_PatientDto.PtLanguage)) & "',"
                sQuery += "ptc_pradd2='" & SqlText(Trim(_PatientDto.PrAdd2)) & "', ptc_pradd1 = '" & SqlText(Trim(_PatientDto.PrAdd1)) & "', ptc_pradd3 = '" & SqlText(Trim(_PatientDto.PrAdd3)) & "',"
                sQuery += "ptc_prphone='" & SqlText(Trim(_PatientDto.PtWorkPhone)) & "', PTC_FOREIGNER = '" & SqlText(Trim(_PatientDto.Foreigner)) & "', ptc_relation = '" & SqlText(Trim(_PatientDto.NextOfKin)) & "',"
                sQuery += "ptc_lophone='" & SqlText(Trim(_PatientDto.PtPhone)) & "', rg_code = '" & SqlText(_PatientDto.PtRegionCode) & "', rl_code = '" & SqlText(_PatientDto.PtReligionCode) & "',"
                sQuery += "oc_code='" & SqlText(_PatientDto.OccupationCode) & "', or_code = '" & SqlText(_PatientDto.Organisation) & "', ms_code = '" & SqlText(_PatientDto.MartalStatus) & "',"
                sQuery += "re_code='" & SqlText(_PatientDto.KinRelation) & "',"
                sQuery += "IS_CODE='" & SqlText(_PatientDto.SourceInfoCode) & "',"
                ' The update writes PTC_BLOODGROUP from BloodGorupCode, whereas the insert writes
                ' bg_code from BloodGorup.
                sQuery += "PTC_BLOODGROUP = '" & SqlText(_PatientDto.BloodGorupCode) & "',"
                sQuery += " pt_code = '" & SqlText(Trim(_PatientDto.PatientType)) & "', ptc_loadd1 = '" & SqlText(Trim(_PatientDto.PtAddress1)) & "', ptc_loadd3 = '" & SqlText(Trim(_PatientDto.PtAddress3)) & "', ptc_loadd4 = '" & SqlText(Trim(_PatientDto.PtAddress4)) & "', PTD_EDDATE = SYSDATE "
                sQuery += ", NC_CODE = '" & SqlText(_PatientDto.PtNationalityCode) & "', PTC_NATIONALITY = '" & SqlText(Trim(_PatientDto.PtNationality)) & "' "

                sQuery += " WHERE pt_no = '" & SqlText(Trim(_PatientDto.PtNo)) & "'"
            Else

                ' The insert stamps PTC_TYPE 'O' and PTC_ENT 'N' and takes PTD_DATE from the DTO,
                ' whereas SavePatient uses today's date. Column and value lists are matched by
                ' position.
                sQuery = "INSERT INTO PATIENT "
                sQuery += " (PT_NO,PTC_SERVNO,PTD_DATE, PTC_PTNAME,FIRSTNAME, MIDDLENAME, PTC_TYPE, ptc_sex,PTD_DOB,"
                sQuery += " PTN_YEARAGE,PTN_MONTHAGE,PTN_DAYAGE,SA_CODE, ptc_loadd1,ptc_loadd3, PTC_LOADD4 ,"
                sQuery += " PTC_LOADD2,ptc_lophone,PTC_PRPHONE ,ptc_nationality,NC_CODE,"
                sQuery += " ptc_email,ptc_mobile,ptc_fax,rg_code,rl_code,ptc_language,"

                sQuery += " oc_code,ptc_pradd2,or_code,pt_code,ms_code,"
                sQuery += " ptc_relation,re_code,ptc_pradd1,ptc_pradd3,"
                sQuery += " us_code,PTC_FOREIGNER,ct_code,vsc_slno,"
                sQuery += " bg_code,PTC_ENT, PTC_CIVILCARDNO)"

                sQuery += " VALUES ('" & SqlText(Trim(_PatientDto.PtNo)) & "','" & SqlText(Trim(_PatientDto.PtServiceNo))
                sQuery += "',TO_DATE('" & _PatientDto.PtDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                sQuery += "', 'dd/MM/yyyy') , '" & SqlText(Trim(_PatientDto.PtFullName)) & "',  '" _
                & SqlText(Trim(_PatientDto.PtFirstName)) & "', '" & SqlText(Trim(_PatientDto.PtMiddleName)) & "', 'O', '" _
                & SqlText(_PatientDto.PtGender) & "',"

                sQuery += " TO_DATE('" & _PatientDto.PtDOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) _
                & "', 'dd/mm/yyyy'),"
                sQuery += _PatientDto.YearAge & "," & _PatientDto.MonthAge & "," & _PatientDto.DayAge & ",'" _
                & SqlText(_PatientDto.SalutationCode) & "'"
                sQuery += ",'" & SqlText(Trim(_PatientDto.PtAddress1)) & "', '" & SqlText(Trim(_PatientDto.PtAddress3)) & "'"
                sQuery += ", '" & SqlText(Trim(_PatientDto.PtAddress4)) & "'"
                sQuery += ",'" & SqlText(Trim(_PatientDto.PtAddress2)) & "', '" _
                      & SqlText(Trim(_PatientDto.PtPhone)) & "', '" & SqlText(_PatientDto.PrPhone) & "', '" & SqlText(_PatientDto.PtNationality) & "', '" & SqlText(_PatientDto.PtNationalityCode) & "', '" _
                          & SqlText(Trim(_PatientDto.PtEmail)) & "', '" & SqlText(Trim(_PatientDto.PtMobile)) & "'"
                sQuery += ",'" & SqlText(Trim(_PatientDto.PtFax)) & "', '" & SqlText(Trim(_PatientDto.PtRegionCode)) & "', '" & SqlText(Trim(_PatientDto.PtReligionCode)) _
                          & "', '" & SqlText(Trim(_PatientDto.PtLanguage)) & "'"
                sQuery += ",'" & SqlText(_PatientDto.OccupationCode) & "', '" & SqlText(_PatientDto.PrAdd2) & "', '" & SqlText(_PatientDto.Organisation) _
                         & "', '" & SqlText(_PatientDto.PatientType) & "', '" & SqlText(_PatientDto.MartalStatus) & "'"
                sQuery += ",'" & SqlText(_PatientDto.NextOfKin) & "', '" & SqlText(_PatientDto.KinRelation) & "', '" & SqlText(_PatientDto.PrAdd1) _
                        & "', '" & SqlText(_PatientDto.PrAdd3) & "'  "
                sQuery += ",'" & SqlText(_PatientDto.UserCode) & "','" & SqlText(_PatientDto.Foreigner) & "',"
                sQuery += "'" & SqlText(_PatientDto.CountryCode) & "','" & SqlText(_PatientDto.VisitSlno) & "'"
                sQuery += ",'" & SqlText(_PatientDto.BloodGorup) & "','N','" & SqlText(Trim(_PatientDto.CivilCardNo)) & "' )"

            End If
            cmdLocal.CommandText = sQuery
            cmdLocal.ExecuteNonQuery()

            TransLocal.Commit()
            cnLocal.Close()
            Return True
        Catch ex As Exception
            If TransLocal IsNot Nothing Then TransLocal.Rollback()
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                                        & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                                        & " Exception Path : " & _
                                        HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save Patient SavePatientRegistration", ex)
        Finally
            cmdLocal.Dispose()
            cnLocal.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts or updates the foreign-document row in CFORM for PtNo in its own transaction; a
    ''' SELECT decides which of the two runs.
    ''' </summary>
    Public Function SaveForeigner(ByVal _PatientDto As PatientDto) As Boolean
        Dim cnLocal As New OleDbConnection
        Dim cmdLocal As New OleDbCommand
        Dim _appSettings As New AppSettings
        Dim TransLocal As OleDbTransaction
        Dim sQuery As String = ""
        Dim sPtNo As String = ""


        Try
            cnLocal.ConnectionString = _appSettings.GetConnectionString
            cnLocal.Open()
            sClinicalUser = _appSettings.GetClinicalUser()
            cmdLocal.Connection = cnLocal
            TransLocal = cnLocal.BeginTransaction
            cmdLocal.Transaction = TransLocal
            sQuery = "Select PT_NO FROM CFORM WHERE PT_NO='" & SqlText(_PatientDto.PtNo) & "'"
            cmdLocal.CommandText = sQuery
            ' When no row exists, ExecuteScalar returns Nothing. VB compares a Nothing string as
            ' equal to "", so the insert branch runs.
            sPtNo = cmdLocal.ExecuteScalar()

            If sPtNo <> "" Then
                sQuery = "UPDATE CFORM "
                sQuery += " SET CFC_NATIONALTY = '" & SqlText(Trim(_PatientDto.FNationality)) & "', CFC_PASSPORTNO = '" _
                          & SqlText(Trim(_PatientDto.PassportNo)) & "'"
                sQuery += ",CFC_ISSUEPLACE = '" & SqlText(Trim(_PatientDto.IssuePlace)) & "',"
                ' Each of the four dates is sent as invariant dd/MM/yyyy text into to_date.
                sQuery += " CFD_ISSUEDDATE = TO_DATE('" & _PatientDto.PassIssueDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') ,"
                sQuery += " CFD_PASSPORTEXPIRY = TO_DATE('" & _PatientDto.PassExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),"
                sQuery += " CFD_DOCDATE = TO_DATE('" & _PatientDto.DocIssuedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),"
                sQuery += " CFD_DOCEXPIRY = TO_DATE('" & _PatientDto.DocExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),"
                sQuery += " CFC_DOCISSUE = '" & SqlText(Trim(_PatientDto.IssuesDetails)) & "',CFC_REMARKS = '" & SqlText(Trim(_PatientDto.PassRemarks)) & "', CFC_DOCNO ='" & SqlText(Trim(_PatientDto.DocNo)) _
                          & "', "
                sQuery += " CFD_EDDATE= SYSDATE "
                sQuery += " WHERE PT_NO = '" & SqlText(_PatientDto.PtNo) & "'"
            Else
                ' The insert lists the document number and issue details before the document
                ' dates, so the values must follow that same order.
                sQuery = "INSERT INTO CFORM"
                sQuery += "(PT_NO,CFC_NATIONALTY, CFC_PASSPORTNO, CFC_ISSUEPLACE,CFD_ISSUEDDATE,"
                sQuery += "CFD_PASSPORTEXPIRY,CFC_DOCNO,CFC_DOCISSUE,CFD_DOCDATE,"
                sQuery += " CFD_DOCEXPIRY, CFC_REMARKS, CFD_EDDATE)"
                sQuery += " VALUES ('" & SqlText(Trim(_PatientDto.PtNo)) & "','" & SqlText(Trim(_PatientDto.FNationality)) _
                & "','" & SqlText(Trim(_PatientDto.PassportNo))

                sQuery += "','" & SqlText(Trim(_PatientDto.IssuePlace))
                sQuery += "',TO_DATE('" & _PatientDto.PassIssueDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),"
                sQuery += " TO_DATE('" & _PatientDto.PassExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') , '" _
                & SqlText(Trim(_PatientDto.DocNo)) & "', '" & SqlText(_PatientDto.IssuesDetails) & "',"
                sQuery += " TO_DATE('" & _PatientDto.DocIssuedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'), "
                sQuery += " TO_DATE('" & _PatientDto.DocExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') ,"
                sQuery += "'" & SqlText(Trim(_PatientDto.PassRemarks)) & "',SYSDATE)"
            End If
            cmdLocal.CommandText = sQuery
            cmdLocal.ExecuteNonQuery()

            TransLocal.Commit()
            cnLocal.Close()
            Return True
        Catch ex As Exception
            If TransLocal IsNot Nothing Then TransLocal.Rollback()
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                                        & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                                        & " Exception Path : " & _
                                        HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save Patient SavePatientRegistration", ex)
        Finally
            cmdLocal.Dispose()
            cnLocal.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds the next free patient number on the caller's command, so it runs inside the caller's
    ''' transaction and needs an open connection. It reads the numbering parameters, steps the last
    ''' number by one, moves into an allocated chart range when needed, and formats the result. It
    ''' then loops until the number is neither in PATIENT nor inside a BLOCKPATIENTNO range.
    ''' </summary>
    Public Function GeneratePatientNo(ByVal _oleDbCommand As OleDbCommand) As String
        Dim sQuery As String = ""
        Dim bOPNoYearPre, bOPChartSplitted, bOPPTNoStrPre As Boolean
        Dim sCounterCode As String
        Dim asPREFIX As String = ""
        Dim nOpCounter As Long = 0
        Dim sPatNo, sCurCharCode, sCTCODE As String
        sPatNo = ""
        sCurCharCode = ""

        sCTCODE = ""

        Dim _appSettings As New AppSettings
        sClinicalUser = _appSettings.GetClinicalUser()

        sQuery = " SELECT      E.OPCOUNTER_CNCODE, "

        ' Column roles by ordinal: 0 counter code, 1 year-prefix flag, 2 chart-wise flag, 3
        ' prefix, 4 string-prefix flag defaulting to 'Y', 5 chart code, 6 last number, 7 current
        ' character code.
        sQuery = sQuery & "      A.HOSPITALGROUP, B.opc_chartroomwise, B.opc_ptnostartchar,nvl(B.opc_char,'Y') opc_char, D.CT_CODE,"
        ' decode takes the chartroom's CTN_LASTNO when numbering is chart-wise and the parameter
        ' opn_laopno otherwise. nvl makes a missing value 0, so the first number issued becomes 1.
        sQuery = sQuery & "      decode( B.opc_chartroomwise,'Y',nvl(D.CTN_LASTNO,0),nvl(B.opn_laopno, 0)) LastPatNo,B.OPC_FIRST"

        ' The hospital for both VW_OPPARAM and clinicalParam comes from session "HoCode", with &
        ' "" turning a missing value into an empty string.
        sQuery = sQuery & "  FROM HOSPITAL A, vw_OPPARAM B ,opcounter C,chartroom D," & sClinicalUser & "clinicalParam E where C.CT_CODE=D.CT_CODE and E.OPCOUNTER_CNCODE=C.CN_CODE"
        sQuery = sQuery & " AND B.MH_CODE='" & SqlText(HttpContext.Current.Session.Item("HoCode") & "") & "' AND E.MH_CODE='" & SqlText(HttpContext.Current.Session.Item("HoCode") & "") & "'"

        _oleDbCommand.CommandText = sQuery
        Using drPATIENTS As OleDbDataReader = _oleDbCommand.ExecuteReader
            ' If there is no parameter row, generation stops with an exception; if there are
            ' several rows, the loop keeps the last row's values.
            If drPATIENTS.HasRows Then
                While drPATIENTS.Read
                    If Not drPATIENTS.IsDBNull(0) Then
                        sCounterCode = drPATIENTS.GetString(0)
                    End If
                    If Not drPATIENTS.IsDBNull(1) Then
                        bOPNoYearPre = IIf(drPATIENTS.GetString(1) = "Y", True, False)
                    End If
                    If Not drPATIENTS.IsDBNull(2) Then
                        bOPChartSplitted = IIf(drPATIENTS.GetString(2) = "Y", True, False)
                    End If
                    If Not drPATIENTS.IsDBNull(3) Then
                        asPREFIX = drPATIENTS.GetString(3)
                    End If
                    If Not drPATIENTS.IsDBNull(4) Then
                        bOPPTNoStrPre = IIf(drPATIENTS.GetString(4) = "Y", True, False)
                    End If
                    If Not drPATIENTS.IsDBNull(5) Then
                        sCTCODE = drPATIENTS.GetString(5)
                    End If

                    If Not drPATIENTS.IsDBNull(6) Then
                        nOpCounter = drPATIENTS.GetValue(6)
                    End If
                    If Not drPATIENTS.IsDBNull(7) Then
                        sCurCharCode = drPATIENTS.GetString(7)
                    End If
                End While
            Else
                Throw New Exception("Patient No Generation Failed. Unable to Find Parameter Settings.")
            End If
        End Using
        ' The stored value is the last number issued, so the candidate is one higher; for example,
        ' 41 gives 42.
        nOpCounter = nOpCounter + 1

        ' Chart-wise numbering must stay inside a CHARTNOALLOCATION range for the chart code. If
        ' 42 lies in no range, the counter jumps to whichever range start at or above 42 the query
        ' returns first (the query has no ORDER BY). If there is no such range, it throws.
        If bOPChartSplitted = True Then
            sQuery = " select     count(*)  from chartnoallocation  where " & nOpCounter & " between ctc_from and ctc_to  and ct_Code = '" & sCTCODE & "' "
            _oleDbCommand.CommandText = sQuery
            Dim count As Integer = _oleDbCommand.ExecuteScalar
            If count = 0 Then
                sQuery = " select ctc_from from chartnoallocation       where  ctc_from >=" & nOpCounter & "  and ct_Code ='" & sCTCODE & "'  "
                _oleDbCommand.CommandText = sQuery
                Dim sFrom As String = _oleDbCommand.ExecuteScalar & ""
                If sFrom = "" Then
                    Throw New Exception("Patient No Generation Failed.Patient Allocation Not Found")
                Else
                    nOpCounter = Val(sFrom)
                End If
            End If
        End If

        ' Format rules for counter 42. With no string prefix: "0000000042". With an empty
        ' character code and no year flag, or a year flag but no prefix: the two-digit year, a
        ' hyphen and "0000042". With the year flag and prefix "P": "P00000042". Two-letter code
        ' "AB": "AB00000042". Any other code, such as "A": "A000000042".
        If bOPPTNoStrPre = True Then
            If sCurCharCode = "" Then
                If (bOPNoYearPre = True) Then
                    If asPREFIX = "" Then
                        sPatNo = System.DateTime.Today.ToString("yy", System.Globalization.CultureInfo.InvariantCulture()) & "-" & nOpCounter.ToString.PadLeft(7, "0")
                    Else
                        sPatNo = asPREFIX & nOpCounter.ToString.PadLeft(8, "0")
                    End If
                Else
                    sPatNo = System.DateTime.Today.ToString("yy", System.Globalization.CultureInfo.InvariantCulture()) & "-" & nOpCounter.ToString.PadLeft(7, "0")


                End If
            ElseIf Len(sCurCharCode) = 2 Then
                sPatNo = sCurCharCode & nOpCounter.ToString.PadLeft(8, "0")

            Else
                sPatNo = sCurCharCode & nOpCounter.ToString.PadLeft(9, "0")


            End If
        Else
            sPatNo = nOpCounter.ToString.PadLeft(10, "0")

        End If

' Each pass checks the candidate against PATIENT and BLOCKPATIENTNO, then either returns it or
' moves the counter and formats again.
re:
        ' Checking in Patient Master
        Dim asFrom As String = ""
        sQuery = " select pt_no  from patient where pt_no = '" & sPatNo & "' "
        _oleDbCommand.CommandText = sQuery
        asFrom = _oleDbCommand.ExecuteScalar & ""

        ' The number is not taken, so the next check is whether it falls inside a blocked range,
        ' compared as text between bpc_from and bpc_to.
        If asFrom = "" Then

            ' Check in Blocked Patient No
            sQuery = " SELECT bpc_to " _
                    & " FROM BLOCKPATIENTNO " _
                    & "         WHERE  '" & sPatNo & "' between bpc_from and bpc_to "
            _oleDbCommand.CommandText = sQuery
            asFrom = _oleDbCommand.ExecuteScalar & ""
            ' Inside a blocked range, the counter restarts after the range's upper end, read from
            ' its trailing digits. It takes 7 digits with an empty character code, 8 with a
            ' two-letter code, 9 with other codes, and the whole value without a string prefix.
            ' For example, an upper end ending in "0000150" gives 151.
            If Trim(asFrom) <> "" Then
                If bOPPTNoStrPre = True Then
                    If sCurCharCode = "" Then
                        nOpCounter = Val(Right(asFrom, 7)) + 1
                    ElseIf Len(sCurCharCode) = 2 Then
                        nOpCounter = Val(Right(asFrom, 8)) + 1
                    Else
                        nOpCounter = Val(Right(asFrom, 9)) + 1
                    End If
                Else
                    nOpCounter = Val(asFrom) + 1

                End If

                ' The jumped counter is checked against the chart ranges again, in the same way as
                ' before the loop.
                If bOPChartSplitted = True Then
                    sQuery = " select     count(*)  from chartnoallocation  where " & nOpCounter & " between ctc_from and ctc_to  and ct_Code = '" & sCTCODE & "' "
                    _oleDbCommand.CommandText = sQuery
                    Dim count As Integer = _oleDbCommand.ExecuteScalar
                    If count = 0 Then
                        sQuery = " select ctc_from from chartnoallocation       where  ctc_from >=" & nOpCounter & "  and ct_Code ='" & sCTCODE & "'  "
                        _oleDbCommand.CommandText = sQuery
                        Dim sFrom As String = _oleDbCommand.ExecuteScalar & ""
                        If sFrom = "" Then
                            Throw New Exception("Patient No Generation Failed.Patient Allocation Not Found")
                        Else
                            nOpCounter = Val(sFrom)
                        End If
                    End If
                End If

                If bOPPTNoStrPre = True Then
                    If sCurCharCode = "" Then
                        If (bOPNoYearPre = True) Then
                            If asPREFIX = "" Then
                                sPatNo = System.DateTime.Today.ToString("yy", System.Globalization.CultureInfo.InvariantCulture()) & "-" & nOpCounter.ToString.PadLeft(7, "0")
                            Else
                                sPatNo = asPREFIX & nOpCounter.ToString.PadLeft(8, "0")
                            End If
                        Else
                            sPatNo = System.DateTime.Today.ToString("yy", System.Globalization.CultureInfo.InvariantCulture()) & "-" & nOpCounter.ToString.PadLeft(7, "0")
                        End If
                    ElseIf Len(sCurCharCode) = 2 Then
                        sPatNo = sCurCharCode & nOpCounter.ToString.PadLeft(8, "0")
                    Else
                        sPatNo = sCurCharCode & nOpCounter.ToString.PadLeft(9, "0")
                    End If
                Else
                    sPatNo = nOpCounter.ToString.PadLeft(10, "0")
                End If

                ' Retries with the new candidate; the loop ends only when a number is neither
                ' taken nor blocked.
                GoTo re

            End If
        Else
            ' The number already belongs to a patient, so the counter steps by one and the
            ' candidate is reformatted with the same rules before retrying.
            nOpCounter = nOpCounter + 1

            If bOPPTNoStrPre = True Then
                If sCurCharCode = "" Then
                    If (bOPNoYearPre = True) Then
                        If asPREFIX = "" Then
                            sPatNo = System.DateTime.Today.ToString("yy", System.Globalization.CultureInfo.InvariantCulture()) & "-" & nOpCounter.ToString.PadLeft(7, "0")
                        Else
                            sPatNo = asPREFIX & nOpCounter.ToString.PadLeft(8, "0")
                        End If
                    Else
                        sPatNo = System.DateTime.Today.ToString("yy", System.Globalization.CultureInfo.InvariantCulture()) & "-" & nOpCounter.ToString.PadLeft(7, "0")

                    End If
                ElseIf Len(sCurCharCode) = 2 Then
                    sPatNo = sCurCharCode & nOpCounter.ToString.PadLeft(8, "0")

                Else
                    sPatNo = sCurCharCode & nOpCounter.ToString.PadLeft(9, "0")

                End If
            Else
                sPatNo = nOpCounter.ToString.PadLeft(10, "0")
            End If
            GoTo re
        End If
        ' Reached only when the candidate exists in neither PATIENT nor any blocked range.
        Return sPatNo
    End Function

    ''' <summary>
    ''' Creates the PATIENT and CFORM rows for a new registration on SaveVisit's transactional
    ''' command, after drawing a number from GeneratePatientNo. Returns the same DTO with PtNo set.
    ''' Errors are rethrown with the message text, and SaveVisit then catches them and rolls back.
    ''' </summary>
    Private Function SavePatient(ByVal _patientDto As PatientDto, ByVal _hosSettDto As HospitalSettingsDto, _
                     ByVal _oleDbCommand As OleDbCommand) As PatientDto

        Dim sQuery As String = ""
        Dim drSelect As DataSet = New DataSet
        Try
            _patientDto.PtNo = GeneratePatientNo(_oleDbCommand)

            ' An empty generated number stops here, before any insert.
            If Len(_patientDto.PtNo.Trim) = 0 Then
                Throw New Exception("Generated Patient Number is Invalid.")
            End If
            sQuery = "INSERT INTO PATIENT "
            sQuery += " (PT_NO,PTC_SERVNO,PTD_DATE, PTC_PTNAME,FIRSTNAME, MIDDLENAME, PTC_TYPE, ptc_sex,PTD_DOB,"
            sQuery += " PTN_YEARAGE,PTN_MONTHAGE,PTN_DAYAGE,SA_CODE, ptc_loadd1,ptc_loadd3, PTC_LOADD4 ,"
            sQuery += " PTC_LOADD2,ptc_lophone,PTC_PRPHONE ,ptc_nationality,NC_CODE,"
            sQuery += " ptc_email,ptc_mobile,ptc_fax,rg_code,rl_code,ptc_language,"

            sQuery += " oc_code,ptc_pradd2,or_code,pt_code,ms_code,"
            sQuery += " ptc_relation,re_code,ptc_pradd1,ptc_pradd3,"
            sQuery += " us_code,PTC_FOREIGNER,ct_code,vsc_slno,"
            sQuery += " bg_code,PTC_ENT, PTC_CIVILCARDNO)"
            sQuery += " VALUES ('" & SqlText(Trim(_patientDto.PtNo)) & "',"

            sQuery += "'" & SqlText(Trim(_patientDto.PtServiceNo)) & "',"
            ' PTD_DATE is today's date here, not a value from the DTO.
            sQuery += "TO_DATE('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'),"
            sQuery += "'" & SqlText(Trim(_patientDto.PtFullName)) & "',"

            sQuery += "'" & SqlText(Trim(_patientDto.PtFirstName)) & "', '" _
                    & SqlText(Trim(_patientDto.PtMiddleName)) & "', 'O', '" _
                        & SqlText(_patientDto.PtGender) & "',"

            sQuery += " TO_DATE('" & _patientDto.PtDOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) _
                        & "', 'dd/mm/yyyy'),"

            sQuery += _patientDto.YearAge & "," & _patientDto.MonthAge & "," & _patientDto.DayAge & ",'" _
                        & SqlText(_patientDto.SalutationCode) & "',"

            sQuery += "'" & SqlText(Trim(_patientDto.PtAddress1)) & "', '" & SqlText(Trim(_patientDto.PtAddress3)) & "',"

            sQuery += "'" & SqlText(Trim(_patientDto.PtAddress4)) & "',"

            sQuery += "'" & SqlText(Trim(_patientDto.PtAddress2)) & "', '" _
                    & SqlText(Trim(_patientDto.PtPhone)) & "', '" & SqlText(_patientDto.PrPhone) & "',"


            sQuery += "'" & SqlText(_patientDto.PtNationality) & "', '" & SqlText(_patientDto.PtNationalityCode) & "',"


            sQuery += "'" & SqlText(Trim(_patientDto.PtEmail)) & "', '" _
                        & SqlText(Trim(_patientDto.PtMobile)) & "',"

            sQuery += "'" & SqlText(Trim(_patientDto.PtFax)) & "', '" & SqlText(Trim(_patientDto.PtRegionCode)) & "',"

            sQuery += "'" & SqlText(Trim(_patientDto.PtReligionCode)) & "', '" _
                        & SqlText(Trim(_patientDto.PtLanguage)) & "',"

            sQuery += "'" & SqlText(_patientDto.OccupationCode) & "', '" & SqlText(_patientDto.PrAdd2) & "', "
            sQuery += "'" & SqlText(_patientDto.Organisation) & "', '" & SqlText(_patientDto.PatientType) & "', '" _
                        & SqlText(_patientDto.MartalStatus) & "',"

            sQuery += "'" & SqlText(_patientDto.NextOfKin) & "', '" & SqlText(_patientDto.KinRelation) & "', '" _
                       & SqlText(_patientDto.PrAdd1) & "', '" & SqlText(_patientDto.PrAdd3) & "',  "

            sQuery += "'" & SqlText(_patientDto.UserCode) & "','" & SqlText(_patientDto.Foreigner) & "',"
            ' SaveVisit sets VisitSlno to the new GEN_VSCSLNO serial before this call.
            sQuery += "'" & SqlText(_patientDto.CountryCode) & "','" & SqlText(_patientDto.VisitSlno) & "',"
            sQuery += "'" & SqlText(_patientDto.BloodGorup) & "','N','" & SqlText(Trim(_patientDto.CivilCardNo)) & "' )"

            _oleDbCommand.CommandText = sQuery
            ' ExecuteScalar runs the insert, and its result is ignored.
            _oleDbCommand.ExecuteScalar()

            ' Every new patient gets a CFORM row, even when the document fields are empty, so a
            ' later SaveForeigner call finds the row and updates it rather than inserting.
            sQuery = "INSERT INTO CFORM"
            sQuery += "(PT_NO,CFC_NATIONALTY, CFC_PASSPORTNO, CFC_ISSUEPLACE,CFD_ISSUEDDATE,"
            sQuery += "CFD_PASSPORTEXPIRY,CFC_DOCNO,CFC_DOCISSUE,CFD_DOCDATE,"
            sQuery += " CFD_DOCEXPIRY, CFC_REMARKS, CFD_EDDATE)"
            sQuery += " VALUES ('" & SqlText(Trim(_patientDto.PtNo)) & "','" & SqlText(Trim(_patientDto.FNationality)) _
            & "','" & SqlText(Trim(_patientDto.PassportNo))

            sQuery += "','" & SqlText(Trim(_patientDto.IssuePlace))
            sQuery += "',TO_DATE('" & _patientDto.PassIssueDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),"
            sQuery += " TO_DATE('" & _patientDto.PassExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') , '" _
            & SqlText(Trim(_patientDto.DocNo)) & "', '" & SqlText(_patientDto.IssuesDetails) & "',"
            sQuery += " TO_DATE('" & _patientDto.DocIssuedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'), "
            sQuery += " TO_DATE('" & _patientDto.DocExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') ,"
            sQuery += "'" & SqlText(Trim(_patientDto.PassRemarks)) & "',SYSDATE)"

            _oleDbCommand.CommandText = sQuery
            _oleDbCommand.ExecuteScalar()
            Return _patientDto
        Catch ex As Exception
            ' Only ex.Message is carried into the new exception; the original exception object is
            ' not attached.
            Throw New Exception("SavePatient Failed : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists visit types as VSC_TYPE and VSC_DESC, sorted by description. With right "Y" all types
    ''' are searchable; otherwise only types whose VSC_NILCONSULTFEE is 'N'. searchVal is uppercased
    ''' and matched as a substring of VSC_DESC as stored. Returns Nothing on failure.
    ''' </summary>
    Public Function GetVisitTypeForRegistration(Optional ByVal searchVal As String = "", Optional ByVal right As String = "") As DataTable

        Dim cnLocal As New OleDbConnection
        Dim cmdLocal As New OleDbCommand
        Dim _appSettings As New AppSettings
        Dim dtLocal As New DataTable
        Dim sQuery As String = ""
        Try
            cnLocal.ConnectionString = _appSettings.GetConnectionString
            cnLocal.Open()
            cmdLocal.Connection = cnLocal

            sQuery = "SELECT VSC_TYPE, VSC_DESC"
            sQuery += " FROM VISITTYPE"
            If right = "Y" Then
                ' An empty search adds no WHERE clause, so every type is returned.
                If searchVal.Length > 0 Then

                    sQuery = sQuery & " WHERE VSC_DESC like '%" & SqlText(searchVal.ToUpper) & "%' "
                End If
            Else
                If searchVal.Length > 0 Then
                    sQuery = sQuery & " WHERE VSC_NILCONSULTFEE='N' AND VSC_DESC like '%" & SqlText(searchVal.ToUpper) & "%' "
                Else
                    sQuery = sQuery & " WHERE VSC_NILCONSULTFEE='N'"
                End If
            End If

            sQuery = sQuery & " ORDER BY VSC_DESC ASC  "

            cmdLocal.CommandText = sQuery
            ' Load copies all rows into the DataTable before the reader is disposed.
            Using drLocal = cmdLocal.ExecuteReader()
                dtLocal.Load(drLocal)
            End Using
            Return dtLocal

        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                                        & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                                        & " Exception Path : " & _
                                        HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdLocal.Dispose()
            cnLocal.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns a one-row table whose TokenNo column holds gen_token's result for the given date,
    ''' doctor, session and hospital. Failures are logged and rethrown wrapped.
    ''' </summary>
    Public Function GenerateToken(ByVal visitDate As Date, ByVal doCode As String, ByVal sessionCode As String, ByVal mhCode As String) As DataTable

        Dim cnLocal As New OleDbConnection
        Dim cmdLocal As New OleDbCommand
        Dim _appSettings As New AppSettings
        Dim _classDbFunctions As New ClassDbFunctions
        Dim dtLocal As New DataTable
        Dim sQuery As String = ""

        Try

            cnLocal.ConnectionString = _appSettings.GetConnectionString()
            cnLocal.Open()
            sClinicalUser = _appSettings.GetClinicalUser()
            cmdLocal.Connection = cnLocal


            ' The date is sent as invariant dd/MM/yyyy text, and the three codes pass through
            ' SqlText.
            sQuery = " Select  gen_token(to_date('" & visitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),'" & SqlText(doCode) & "','" & SqlText(sessionCode) & "','" & SqlText(mhCode) & "') AS TokenNo from dual "
            cmdLocal.CommandText = sQuery
            Using drLocal = cmdLocal.ExecuteReader()
                dtLocal.Load(drLocal)
            End Using
            cnLocal.Close()

            Return dtLocal
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                                        & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                                        & " Exception Path : " & _
                                        HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get GenerateToken.", ex)
        Finally
            cmdLocal.Dispose()
            cnLocal.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns a one-row table with TokenStatus from chk_token_block. When bPriorityCheck is set
    ''' and that status is "N", the token is tested against the doctor's day-wise ratios.
    ''' TokenStatus then becomes 'Y' if the token falls on the priority slot of its cycle, and 'N'
    ''' otherwise.
    ''' </summary>
    Public Function CheckTokenBlock(ByVal visitDate As Date, ByVal doCode As String, ByVal sessionCode As String, _
ByVal tokenNo As String, ByVal ptNo As String, ByVal mhCode As String, Optional ByVal bPriorityCheck As Boolean = False) As DataTable

        Dim cnLocal As New OleDbConnection
        Dim cmdLocal As New OleDbCommand
        Dim _appSettings As New AppSettings
        Dim _classDbFunctions As New ClassDbFunctions
        Dim dtLocal As New DataTable
        Dim sQuery As String = ""

        Dim dtPriority As New DataTable


        Try

            cnLocal.ConnectionString = _appSettings.GetConnectionString()
            cnLocal.Open()
            sClinicalUser = _appSettings.GetClinicalUser()
            cmdLocal.Connection = cnLocal


            ' All six arguments go into the function call; the date is formatted with the
            ' invariant culture to match the mask.
            sQuery = " Select  chk_token_block(to_date('" & visitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),'" & SqlText(doCode) & "','" & SqlText(sessionCode) & "','" & SqlText(tokenNo) & "','" & SqlText(ptNo) & "','" & SqlText(mhCode) & "') AS TokenStatus from dual "
            cmdLocal.CommandText = sQuery

            Using drLocal = cmdLocal.ExecuteReader()
                dtLocal.Load(drLocal)
            End Using


            ' AndAlso stops before Rows(0) is read when the check is off or the table is empty.
            If bPriorityCheck AndAlso dtLocal.Rows.Count > 0 AndAlso dtLocal.Rows(0).Item("TokenStatus").ToString = "N" Then
                Dim totToken As Integer
                Dim advStart As Integer
                Dim curToken As Integer

                ' Ratios come from the DOCSESSIONDAYWISE row whose day matches the first three
                ' letters of the visit date's day name, compared in upper case. nvl turns missing
                ' ratios into 0.
                sQuery = " select nvl(ssn_advstart ,0) ssn_advstart,nvl(DDN_APPOINTRATIO ,0) DDN_APPOINTRATIO,nvl(DDN_WALKINRATIO ,0) DDN_WALKINRATIO,nvl(DDN_PRIORITYRATIO ,0) DDN_PRIORITYRATIO "
                sQuery = sQuery & " from DOCSESSIONDAYWISE where cs_code = '" & SqlText(sessionCode) & "' and do_code = '" & SqlText(doCode) & "' "
                sQuery = sQuery & " and upper(DDC_DAY)=upper(substr(to_char(to_date('" & visitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),'Day'),1,3)) and SSC_MHCODE='" & SqlText(mhCode) & "'"
                cmdLocal.CommandText = sQuery

                Using drPriority = cmdLocal.ExecuteReader()
                    dtPriority.Load(drPriority)
                End Using

                totToken = 0
                advStart = 0
                curToken = 0

                ' If there is no day-wise row, the first chk_token_block result stays in dtLocal
                ' unchanged.
                If dtPriority.Rows.Count > 0 Then
                    ' A cycle holds the appointment and walk-in tokens plus one; ratios 3 and 1
                    ' give 5. advStart holds the priority ratio, used as the slot within each
                    ' cycle, and curToken holds the session start minus one.
                    totToken = Val(dtPriority.Rows(0).Item("DDN_APPOINTRATIO").ToString) + Val(dtPriority.Rows(0).Item("DDN_WALKINRATIO").ToString) + 1
                    advStart = Val(dtPriority.Rows(0).Item("DDN_PRIORITYRATIO").ToString)
                    curToken = Val(dtPriority.Rows(0).Item("ssn_advstart").ToString) - 1

                    ' Worked trace with cycle 5, priority slot 2 and start 11 (curToken 10). Token
                    ' 17 gives 17 - 10 = 7, and trunc(7/5)*5 + 2 = 7, so the status is 'Y'. Token
                    ' 18 gives 8 against 7, so 'N'. The quoted numbers rely on Oracle converting
                    ' text to numbers.
                    sQuery = "Select decode((trunc(curToken/totToken,0)*totToken)+ priorityToken,curToken,'Y','N') TokenStatus from ("
                    sQuery = sQuery & "Select '" & SqlText(tokenNo) & "'-'" & curToken & "' curToken,"
                    sQuery = sQuery & "'" & totToken & "' totToken,'" & advStart & "' priorityToken,'" & curToken & "' StartToken from dual   )  "

                    sQuery = sQuery & " "

                    ' Clear removes the first row but keeps the TokenStatus column. The new query
                    ' returns that same column name, so Load fills it.
                    dtLocal.Clear()
                    cmdLocal.CommandText = sQuery

                    Using drPriorityTokenCheck = cmdLocal.ExecuteReader()
                        dtLocal.Load(drPriorityTokenCheck)
                    End Using

                End If

            End If
            cnLocal.Close()

            Return dtLocal
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                                        & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                                        & " Exception Path : " & _
                                        HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get token block.", ex)
        Finally
            cmdLocal.Dispose()
            cnLocal.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Marks a visit's doctor detail as under observation on a bed and flags the outpatient bed
    ''' occupied. When an inpatient bed code is given, it also blocks that bed in ROOMBLOCKING and
    ''' BED, all in one transaction. Returns "Exist" when another doctor's observation already
    ''' matches, "Success" after commit and "Failed" after rollback.
    ''' </summary>
    Public Function CAObservationMarkingSave(ByVal VisitNo As String, ByVal DocCode As String, ByVal PtNo As String, ByVal VisitDate As Date, _
                                             ByVal BedCode As String, ByVal BedCodeIP As String, ByVal RoomCode As String, ByVal HospCode As String, _
                                             ByVal UserCode As String) As String

        Dim cnLocal As New OleDbConnection
        Dim cmdLocal As New OleDbCommand
        Dim _appSettings As New AppSettings
        Dim dtLocal As New DataTable
        Dim TransLocal As OleDbTransaction
        Dim sQuery As String = ""
        Dim sReturn As String
        Dim sRBCSlno As String = ""


        Try

            cnLocal.ConnectionString = _appSettings.GetConnectionString()
            cnLocal.Open()

            cmdLocal.Connection = cnLocal
            TransLocal = cnLocal.BeginTransaction
            cmdLocal.Transaction = TransLocal

            ' The conflict test matches patient, visit date, both bed codes and room, and excludes
            ' the given doctor, so marking the same doctor again is not a conflict.
            sQuery = "SELECT * FROM VISITDETL WHERE PT_NO='" & SqlText(PtNo) & "' AND VSD_DATE=TO_DATE('" & VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') AND VISITDETL.VSC_OBSERVATION='Y' AND VISITDETL.VSC_BDCODE='" & SqlText(BedCode) & "' AND VISITDETL.BD_CODE= '" & SqlText(BedCodeIP) & "' AND VISITDETL.VSC_ROOMCODE='" & SqlText(RoomCode) & "' AND visitdetl.DO_CODE <>'" & SqlText(DocCode) & "'"
            cmdLocal.CommandText = sQuery

            Using drLocal = cmdLocal.ExecuteReader()

                If drLocal.HasRows Then
                    sReturn = "Exist"
                    ' GoTo leaves both the Using and the Try: the reader is disposed, Finally
                    ' disposes the command and connection, and nothing has been written yet.
                    GoTo ConnClose
                End If
            End Using

            sQuery = ""
            ' Only the detail row for this visit and doctor is changed.
            sQuery = "  UPDATE VISITDETL SET VISITDETL.VSC_OBSERVATION='Y', "
            sQuery = sQuery & " VISITDETL.VSC_BDCODE='" & SqlText(BedCode) & "', VISITDETL.VSC_ROOMCODE='" & SqlText(RoomCode) & "',VISITDETL.BD_CODE='" & SqlText(BedCodeIP) & "' WHERE "
            sQuery = sQuery & " VSC_SLNO='" & SqlText(VisitNo) & "' AND visitdetl.DO_CODE='" & SqlText(DocCode) & "'"
            cmdLocal.CommandText = sQuery
            cmdLocal.ExecuteNonQuery()

            sQuery = ""
            ' BEDOP is keyed on the outpatient bed code BedCode.
            sQuery = "UPDATE BEDOP SET BEDOP.BDC_OCCUPIED='Y'"
            sQuery = sQuery & " WHERE BEDOP.BD_CODE='" & SqlText(BedCode) & "'"
            cmdLocal.CommandText = sQuery
            cmdLocal.ExecuteNonQuery()

            ' An empty inpatient bed code skips the blocking steps.
            If BedCodeIP <> "" Then

                ' The blocking serial is generated from the four-digit current year and the
                ' hospital code.
                sQuery = "SELECT GEN_ROOMBLOCKINGSLNO('" & System.DateTime.Today.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & SqlText(HospCode) & "') from dual "
                cmdLocal.CommandText = sQuery
                ' The scalar result becomes the text of RBC_SLNO.
                sRBCSlno = cmdLocal.ExecuteScalar

                ' The block is written with 24 in RBN_BLOCKEDHR, module 'CA', RBC_RELEASED 'N' and
                ' RBC_DISABLERELEASE 'Y', and is stamped with sysdate.
                sQuery = "INSERT INTO ROOMBLOCKING(RBC_SLNO,RBD_DATE,PT_NO,BD_CODE,RBN_BLOCKEDHR,US_CODE,RBC_RELEASED,RBC_MHCODE,RBC_MODULE,RBC_DISABLERELEASE)"
                sQuery = sQuery & "VALUES('" & sRBCSlno & "',sysdate,'" & SqlText(PtNo) & "',"
                sQuery = sQuery & "'" & SqlText(BedCodeIP) & "','24','" & SqlText(UserCode) & "','N','" & SqlText(HospCode) & "','CA','Y')"
                cmdLocal.CommandText = sQuery
                cmdLocal.ExecuteNonQuery()

                ' The bed update also requires the room code. A bed that does not belong to
                ' RoomCode leaves BED unchanged, while ROOMBLOCKING is still written.
                sQuery = "UPDATE BED SET BDC_OCCUP='B',BDC_OPOCCUPIED='Y' WHERE BED.BD_CODE='" & SqlText(BedCodeIP) & "' AND BED.RT_CODE='" & SqlText(RoomCode) & "'"
                cmdLocal.CommandText = sQuery
                cmdLocal.ExecuteNonQuery()

            End If

            TransLocal.Commit()

            cnLocal.Close()

            sReturn = "Success"
            ' The jump leaves the Try through Finally, which still disposes the command and
            ' connection on the way out.
            GoTo ConnClose

        Catch ex As Exception
            If TransLocal IsNot Nothing Then TransLocal.Rollback()
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                                        & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                                        & " Exception Path : " & _
                                        HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            sReturn = "Failed"
            GoTo ConnClose

        Finally
            cmdLocal.Dispose()
            cnLocal.Dispose()
        End Try

' Single exit point for all three outcomes.
ConnClose:

        Return sReturn

    End Function

    ''' <summary>
    ''' Writes sDonor into VSC_DONOR on a visit's detail rows, for one doctor or, with DoCode "All",
    ''' for every doctor on the visit. GetVisit reads the flag back as IsDonor when it is 'Y'.
    ''' Returns True after commit and False after rollback.
    ''' </summary>
    Public Function SetDonor(ByVal VisitNo As String, ByVal DoCode As String, Optional ByVal sDonor As String = "") As Boolean
        Dim cnLocal As New OleDbConnection
        Dim cmdLocal As New OleDbCommand
        Dim _appSettings As New AppSettings
        Dim dtLocal As New DataTable
        Dim drLocal As OleDbDataReader
        Dim TransLocal As OleDbTransaction
        Dim sQuery As String = ""

        Dim bReturn As Boolean
        Dim sRBCSlno As String = ""

        Try
            cnLocal.ConnectionString = _appSettings.GetConnectionString()
            cnLocal.Open()
            cmdLocal.Connection = cnLocal
            TransLocal = cnLocal.BeginTransaction
            cmdLocal.Transaction = TransLocal

            ' The default empty sDonor is stored by Oracle as NULL, which GetVisit's nvl turns
            ' into 'N', so the visit reads as not a donor.
            sQuery = "UPDATE VISITDETL SET VSC_DONOR='" & SqlText(sDonor) & "' WHERE "
            sQuery = sQuery & "VSC_SLNO='" & SqlText(VisitNo) & "'"
            If DoCode <> "All" Then
                sQuery = sQuery & "   AND DO_CODE='" & SqlText(DoCode) & "'"
            End If
            cmdLocal.CommandText = sQuery
            ' Zero matched rows is not an error; the method still commits and returns True.
            cmdLocal.ExecuteNonQuery()

            TransLocal.Commit()
            cnLocal.Close()

            Return True

        Catch ex As Exception
            If TransLocal IsNot Nothing Then TransLocal.Rollback()
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                                        & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                                        & " Exception Path : " & _
                                        HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            bReturn = False
            ' The failure path leaves through ConnClose with bReturn set to False.
            GoTo ConnClose

        Finally
            cmdLocal.Dispose()
            cnLocal.Dispose()
        End Try
ConnClose:

        Return bReturn

    End Function

    ''' <summary>
    ''' Lists active cancellation reasons of type 'V' as RS_CODE and RSC_DESC, sorted by
    ''' description. Returns Nothing on failure.
    ''' </summary>
    Public Function GetClosingReason(Optional ByVal sFilter As String = "") As DataTable
        Dim cnLocal As New OleDbConnection
        Dim cmdLocal As New OleDbCommand
        Dim _appSettings As New AppSettings
        Dim dtLocal As New DataTable
        Dim sQuery As String = ""

        Try
            cnLocal.ConnectionString = _appSettings.GetConnectionString()
            cnLocal.Open()
            cmdLocal.Connection = cnLocal

            sQuery = "select RS_CODE,RSC_DESC from CANCELREASON where RSC_TYPE='V' and RSC_STATUS='Y' ORDER BY RSC_DESC ASC"

            cmdLocal.CommandText = sQuery

            Using drLocal = cmdLocal.ExecuteReader()
                dtLocal.Load(drLocal)
            End Using

            cnLocal.Close()

            Return dtLocal

        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                                        & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                                        & " Exception Path : " & _
                                        HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmdLocal.Dispose()
            cnLocal.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Looks up users linked to a hospital through USERCLINICS, ordered by name. Without sFilter it
    ''' searches active users and active links whose name or alias contains Sword, capped at 50
    ''' rows; a caller's filter replaces that whole block. Returns Nothing on failure.
    ''' </summary>
    Public Function GetUser(ByVal Sword As String, ByVal MhCode As String, Optional ByVal sFilter As String = "") As DataTable
        Dim cnLocal As New OleDbConnection
        Dim cmdLocal As New OleDbCommand
        Dim _appSettings As New AppSettings
        Dim dtLocal As New DataTable
        Dim sQuery As String = ""
        Dim sUserName As String = ""

        Try
            cnLocal.ConnectionString = _appSettings.GetConnectionString()
            cnLocal.Open()
            sClinicalUser = _appSettings.GetClinicalUser()
            cmdLocal.Connection = cnLocal

            sQuery = " SELECT USERS.US_CODE,USERS.USC_NAME,USERS.USC_ALIAS,USERS.* "
            sQuery = sQuery & "  FROM USERS,USERCLINICS WHERE USERS.US_CODE=USERCLINICS.US_CODE "

            If sFilter.Length = 0 Then
                sQuery = sQuery & " AND STATUS='Y' "
                sQuery = sQuery & " AND USC_STATUS='Y' "
                ' Oracle applies ROWNUM before ORDER BY, so 50 matching rows are taken first and
                ' then sorted; they are not the first 50 names.
                sQuery = sQuery & " AND ROWNUM <= 50 "
                ' Both sides are uppercased, so the search ignores case.
                sQuery = sQuery & " AND ( UPPER(USERS.USC_NAME) LIKE '%" & SqlText(Sword.ToUpper) & "%' OR UPPER(USERS.USC_ALIAS) LIKE '%" & SqlText(Sword.ToUpper) & "%' ) "
            Else
                ' sFilter is appended as raw SQL directly after the join condition, so it must
                ' begin with a connective such as AND.
                sQuery = sQuery & sFilter
            End If

            ' The join condition is repeated here, so it holds whichever branch ran.
            sQuery = sQuery & " AND USERS.US_CODE=Userclinics.US_CODE "

            ' MhCode restricts results to that hospital in both branches.
            sQuery = sQuery & " AND USERCLINICS.MH_CODE='" & SqlText(MhCode) & "'"

            sQuery = sQuery & " ORDER BY USERS.USC_NAME "

            cmdLocal.CommandText = sQuery
            Using drLocal = cmdLocal.ExecuteReader()
                dtLocal.Load(drLocal)
            End Using

            cnLocal.Close()

            Return dtLocal
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                                        & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                                        & " Exception Path : " & _
                                        HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdLocal.Dispose()
            cnLocal.Dispose()
        End Try

    End Function

    ' Doubles single quotes so that a value stays inside its SQL string literal.
    Private Shared Function SqlText(ByVal value As String) As String
        ' A Nothing value becomes an empty literal, so callers can pass DTO fields without a null
        ' check.
        If value Is Nothing Then
            Return ""
        End If
        ' Oracle reads a doubled quote inside a string literal as one quote; for example, it's
        ' becomes it''s.
        Return value.Replace("'", "''")
    End Function

End Class
