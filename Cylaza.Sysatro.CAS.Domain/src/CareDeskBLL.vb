' Passes care-desk requests straight to the data layer. Each method creates a new CareDeskDAL and
' returns that object's result unchanged. The one exception is GetNurseProc, which creates an
' InvestigationDAL instead. These methods read and write no fields, so calls share no state and
' need no particular order. Optional parameters mostly default to empty strings and are forwarded
' as they are, so callers can leave out filters. No method checks its input or its result.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Partial Public Class CareDeskBLL


    ''' <summary>
    ''' An empty or unknown DocCode is not checked here; the returned table is whatever
    ''' GetDoctorName in the data layer produces.
    ''' </summary>
    Public Function GetDoctorName(ByVal DocCode As String) As DataTable
        Dim _careDeskDAL As New CareDeskDAL
        Return _careDeskDAL.GetDoctorName(DocCode)
    End Function

    ''' <summary>
    ''' Forwards to SaveCareDeskNurseNote, note the singular name; the Boolean returned is the data
    ''' layer's own result and is not re-checked.
    ''' </summary>
    Public Function SaveCareDeskNurseNotes(ByVal CDNurseNotedto As CareDeskdto) As Boolean
        Dim _CaredeskDal As New CareDeskDAL
        Return _CaredeskDal.SaveCareDeskNurseNote(CDNurseNotedto)
    End Function

    ''' <summary>
    ''' Forwards to GetPatientInformations, a different name from this method, passing VisitDate as
    ''' a full Date value with any time part the caller supplied.
    ''' </summary>
    Public Function GetPatientDetails(ByVal PatNo As String, ByVal VisitDate As Date) As DataTable

        Dim _careDeskDAL As New CareDeskDAL
        Return _careDeskDAL.GetPatientInformations(PatNo, VisitDate)
    End Function

    ''' <summary>
    ''' When only patno is given, the call sends patno and two empty strings; any narrowing by visit
    ''' or caller happens in the data layer.
    ''' </summary>
    Public Function GetNurseNotes(ByVal patno As String, Optional ByVal visitSlNo As String = "", Optional ByVal CallFrom As String = "") As DataTable
        Dim _careDeskDAL As New CareDeskDAL
        Return _careDeskDAL.GetNurseNotes(patno, visitSlNo, CallFrom)

    End Function
    ''' <summary>
    ''' Unlike GetNurseNotes this returns a single String, not a table; NASLNO becomes an empty
    ''' string when omitted.
    ''' </summary>
    Public Function GetNurseNotesOnDate(ByVal patno As String, Optional ByVal visitSlNo As String = "", Optional ByVal NASLNO As String = "") As String
        Dim _careDeskDAL As New CareDeskDAL
        Return _careDeskDAL.GetNurseNotesOnDate(patno, visitSlNo, NASLNO)

    End Function
    ''' <summary>
    ''' Same argument pattern as GetNurseNotes without CallFrom, so GetLastNurseNotes("P1") forwards
    ''' "P1" and "".
    ''' </summary>
    Public Function GetLastNurseNotes(ByVal patno As String, Optional ByVal visitSlNo As String = "") As DataTable
        Dim _careDeskDAL As New CareDeskDAL
        Return _careDeskDAL.GetLastNurseNotes(patno, visitSlNo)

    End Function

    ''' <summary>
    ''' Takes integer keys, unlike the string keys of the nurse-note lookups, and passes both to
    ''' GetPainAssessment unchanged.
    ''' </summary>
    Public Function GetPainAssessmentDetails(ByVal NaCode As Integer, ByVal NASlno As Integer) As DataTable

        Dim _careDeskDAL As New CareDeskDAL
        Return _careDeskDAL.GetPainAssessment(NaCode, NASlno)
    End Function
    ''' <summary>
    ''' Takes no parameters; each call builds a new data-layer object and reads again, because
    ''' nothing is cached here.
    ''' </summary>
    Public Function GetPainAssesscharacters() As DataTable

        Dim _careDeskDAL As New CareDeskDAL
        Return _careDeskDAL.GetPainAssesscharacters
    End Function


    Public Function GetPedAssessCatgory() As DataTable

        Dim _careDeskDAL As New CareDeskDAL
        Return _careDeskDAL.GetPedAssessCatgory()
    End Function

    ''' <summary>
    ''' The department code is passed as given, so an empty code reaches the query unchanged.
    ''' </summary>
    Public Function GetAllBGMeter(ByVal DeptCode As String) As DataTable
        Dim _CaredeskDal As New CareDeskDAL
        Return _CaredeskDal.GetAllBGMeter(DeptCode)
    End Function
    Public Function GetAllInjDevices(ByVal DeptCode As String) As DataTable
        Dim _CaredeskDal As New CareDeskDAL
        Return _CaredeskDal.GetAllInjDevices(DeptCode)
    End Function
    ''' <summary>
    ''' The parameter is named DPTCode here but is forwarded to GetAllNeedles exactly like the
    ''' DeptCode of the sibling lookups.
    ''' </summary>
    Public Function GetAllNeedleDetails(ByVal DPTCode As String) As DataTable
        Dim _CaredeskDal As New CareDeskDAL
        Return _CaredeskDal.GetAllNeedles(DPTCode)
    End Function
    ''' <summary>
    ''' Forwards to GetAllInfilterate, whose name is spelled differently from this method's.
    ''' </summary>
    Public Function GetInfiltrate(ByVal DeptCode As String) As DataTable
        Dim _CaredeskDal As New CareDeskDAL
        Return _CaredeskDal.GetAllInfilterate(DeptCode)
    End Function

    ''' <summary>
    ''' Arguments keep their order: LoadPrevNextAsssessments(d, 12) sends d, 12 and four empty
    ''' strings for PrevData, PtNo, DoCode and CallFrom.
    ''' </summary>
    Public Function LoadPrevNextAsssessments(ByVal ENT_date As Date, ByVal NaSlno As Integer, Optional ByVal PrevData As String = "", Optional ByVal PtNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal CallFrom As String = "") As DataTable
        Dim _CaredeskDal As New CareDeskDAL
        Return _CaredeskDal.LoadPrevNextAsssessments(ENT_date, NaSlno, PrevData, PtNo, DoCode, CallFrom)

    End Function

    ''' <summary>
    ''' Uses the same optional trio as LoadPrevNextAsssessments but takes no entry date and no
    ''' CallFrom.
    ''' </summary>
    Public Function GetERNursesNotes(ByVal NaSlno As Integer, Optional ByVal PrevData As String = "", Optional ByVal PtNo As String = "", Optional ByVal DoCode As String = "") As DataTable
        Dim _CareDeskDAL As New CareDeskDAL
        Return _CareDeskDAL.GetERNursesNotes(NaSlno, PrevData, PtNo, DoCode)
    End Function

    Public Function GetPainAssessments(ByVal NaSlNo As Integer) As DataTable
        Dim _CareDeskDAL As New CareDeskDAL
        Return _CareDeskDAL.GetPainAssessments(NaSlNo)
    End Function
    ''' <summary>
    ''' Forwards to GetPeadiacAssessments, plural, with the same defaults as GetERNursesNotes.
    ''' </summary>
    Public Function GetPeadiacAssess(ByVal Naslno As Integer, Optional ByVal PrevData As String = "", Optional ByVal PtNo As String = "", Optional ByVal DoCode As String = "") As DataTable
        Dim _CareDeskDAL As New CareDeskDAL
        Return _CareDeskDAL.GetPeadiacAssessments(Naslno, PrevData, PtNo, DoCode)
    End Function

    ''' <summary>
    ''' Uses InvestigationDAL rather than CareDeskDAL and reads nurse investigations by the given
    ''' serial number.
    ''' </summary>
    Public Function GetNurseProc(ByVal naslno As Integer) As DataTable
        Dim dal As New InvestigationDAL
        Return dal.GetAllNurseInvgstBySlno(naslno)

    End Function

    ''' <summary>
    ''' With defaults, RetrieveAsDt(c, u) calls GetPatientAsDt(c, u, "", True), so AllDocVisitSearch
    ''' is True unless the caller passes False.
    ''' </summary>
    Public Function RetrieveAsDt(ByVal _Criteria As Criteria, ByVal UserCode As String, Optional ByVal Pattype As String = "", Optional ByVal AllDocVisitSearch As Boolean = True) As DataTable
        Dim _CareDAL As New CareDeskDAL
        Return _CareDAL.GetPatientAsDt(_Criteria, UserCode, Pattype, AllDocVisitSearch)
    End Function
    ''' <summary>
    ''' Always sends an empty string as the third argument to GetCertPatientAsDt; callers cannot set
    ''' that argument through this method.
    ''' </summary>
    Public Function CertificateRetrieveAsDt(ByVal _Criteria As Criteria, ByVal UserCode As String) As DataTable
        Dim _CareDAL As New CareDeskDAL
        Return _CareDAL.GetCertPatientAsDt(_Criteria, UserCode, "")
    End Function


    'Method To Get Pending Details
    Public Function GetPendingProcedure(ByVal Type As String, ByVal usCode As String, Optional ByVal Fdate As Date = #12:00:00 AM#, Optional ByVal Tdate As Date = #12:00:00 AM#, Optional ByVal pt_no As String = "", Optional ByVal ptname As String = "", Optional ByVal do_code As String = "", Optional ByVal PdCode As String = "", Optional ByVal sModule As String = "") As DataTable

        ' Fdate and Tdate default to Date.MinValue at midnight and are forwarded unchanged; any
        ' meaning of that value is up to GetPendingProcedure.
        Dim _CareDAL As New CareDeskDAL
        Return _CareDAL.GetPendingProcedure(Type, usCode, Fdate, Tdate, pt_no, ptname, do_code, PdCode, sModule)
    End Function

    'Method To Get Pending Details
    Public Function GetPendingProcedureList(ByVal Type As String, ByVal Fdate As Date, ByVal BmcSlno As String) As DataTable

        ' All three arguments are required, unlike GetPendingProcedure, and the BmcSlno string is
        ' passed as given.
        Dim _CareDAL As New CareDeskDAL
        Return _CareDAL.GetPendingProcedureList(Type, Fdate, BmcSlno)
    End Function

    ''' <summary>
    ''' The whole list goes to the data layer in one call with reqtype; this method does not check
    ''' it for Nothing or for being empty.
    ''' </summary>
    Public Function SaveNurseProcedureStatus(ByVal NurseprocDtoList As List(Of NurseProcRequestDto), ByVal reqtype As String) As Boolean
        Dim _CareDAL As New CareDeskDAL
        Return _CareDAL.SaveNurseProcedureStatus(NurseprocDtoList, reqtype)
    End Function

    ''' <summary>
    ''' nRows defaults to 200, so LoadNurseProcedure("x") forwards "x", "" and 200.
    ''' </summary>
    Public Function LoadNurseProcedure(ByVal sWord As String, Optional ByVal Type As String = "", Optional ByVal nRows As Integer = 200) As DataTable
        Dim _DAL As New CareDeskDAL
        Return _DAL.LoadNurseProcedure(sWord, Type, nRows)
    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns whatever UpdateStatus yields, typed as Object.
    ''' </summary>
    Public Function UpdateVisitStatus(ByVal VisitNo As String, ByVal DoCode As String)
        Dim _CareDAL As New CareDeskDAL
        Return _CareDAL.UpdateStatus(VisitNo, DoCode)
    End Function

    Public Function GetPatientKinDetails(ByVal patNo As String, ByVal VisitSlno As String) As DataTable
        Dim careDeskDal As New CareDeskDAL
        Return careDeskDal.GetPatientKinDetails(patNo, VisitSlno)

    End Function
    ''' <summary>
    ''' Returns a DataTable, whereas LoadVisitStatus below takes the same keys and returns a String.
    ''' </summary>
    Public Function GetVisitStatus(ByVal VisitSlno As String, ByVal DoCode As String) As DataTable
        Dim _careDeskDAL As New CareDeskDAL
        Return _careDeskDAL.GetVisitStatus(VisitSlno, DoCode)

    End Function
#Region "Assessment"

    ''' <summary>
    ''' Forwards hospital code, user id, module and menu id; the caller reads the resulting table to
    ''' decide what is allowed.
    ''' </summary>
    Public Function CheckAssessmentRights(ByVal HoCode As String, ByVal UserId As String, ByVal sModule As String, ByVal MenuID As String) As DataTable
        Dim _careDeskDAL As New CareDeskDAL

        Return _careDeskDAL.CheckAssessmentRights(HoCode, UserId, sModule, MenuID)

    End Function




    ''' <summary>
    ''' MenuUniqID defaults to an empty string when only module and menu id are given.
    ''' </summary>
    Public Function getAssessmentMenuDetails(ByVal sModule As String, ByVal MenuID As String, Optional ByVal MenuUniqID As String = "") As DataTable
        Dim _careDeskDAL As New CareDeskDAL

        Return _careDeskDAL.getAssessmentMenuDetails(sModule, MenuID, MenuUniqID)

    End Function
#End Region


    ''' <summary>
    ''' FreeVisit defaults to "N", so UpdateRsltReadyStatus(v, d, r) forwards v, d, r and "N".
    ''' </summary>
    Public Function UpdateRsltReadyStatus(ByVal VisitSlno As String, ByVal DoCode As String, ByVal RsltReady As String, Optional ByVal FreeVisit As String = "N") As Boolean
        Dim _CareDAL As New CareDeskDAL
        Return _CareDAL.UpdateRsltReadyStatus(VisitSlno, DoCode, RsltReady, FreeVisit)
    End Function


    ''' <summary>
    ''' Reads the value written by UpdateRsltReadyStatus for the same visit and doctor, returned as
    ''' a String.
    ''' </summary>
    Public Function LoadRsltReadyStatus(ByVal VisitSlno As String, ByVal DoCode As String) As String
        Dim _CareDAL As New CareDeskDAL
        Return _CareDAL.LoadRsltReadyStatus(VisitSlno, DoCode)
    End Function

    ''' <summary>
    ''' Uses the same visit and doctor keys as LoadRsltReadyStatus but reads the free-visit value
    ''' instead.
    ''' </summary>
    Public Function LoadFreeVisitStatus(ByVal VisitSlno As String, ByVal DoCode As String) As String
        Dim _CareDAL As New CareDeskDAL
        Return _CareDAL.LoadFreeVisitStatus(VisitSlno, DoCode)
    End Function


    Public Function LoadVisitStatus(ByVal VisitSlno As String, ByVal DoCode As String) As String
        Dim _CareDAL As New CareDeskDAL
        Return _CareDAL.LoadVisitStatus(VisitSlno, DoCode)
    End Function

    ''' <summary>
    ''' Mhcode defaults to an empty string; VisitDate is forwarded as a full Date value.
    ''' </summary>
    Public Function LoadNurseAssessments(ByVal Pt_No As String, ByVal DoCode As String, ByVal VisitDate As Date, Optional ByVal Mhcode As String = "") As DataTable
        Dim _CareDAL As New CareDeskDAL
        Return _CareDAL.LoadNurseAssessments(Pt_No, DoCode, VisitDate, Mhcode)
    End Function

    ''' <summary>
    ''' When only the note DTO is passed, Nothing is forwarded for the physician assessment and ""
    ''' for callFrom; SaveERCareDeskNote decides how to handle Nothing.
    ''' </summary>
    Public Function SaveERCareDeskNote(ByVal ERCDNurseNotesdto As CareDeskdto, Optional _PhyAssDto As PhysicianAssesmentDto = Nothing, Optional ByVal callFrom As String = "") As Boolean
        Dim _CaredeskDal As New CareDeskDAL
        Return _CaredeskDal.SaveERCareDeskNote(ERCDNurseNotesdto, _PhyAssDto, callFrom)
    End Function

    ''' <summary>
    ''' Both DTOs are required and go to a single data-layer call; the Boolean comes from that call.
    ''' </summary>
    Public Function SaveERDischargeSummary(ByVal _ERDisSummarydto As ERDischargeSummary, ByVal _opConsultDto As OpConsultDto) As Boolean
        Dim _careDeskDAL As New CareDeskDAL
        Return _careDeskDAL.SaveERDischargeSummary(_ERDisSummarydto, _opConsultDto)

    End Function

    ''' <summary>
    ''' Every parameter is optional, so a call with no arguments sends four empty strings to
    ''' loadERDischargeSummary.
    ''' </summary>
    Public Function loadERDischargeSummary(Optional ByVal docode As String = "", Optional ByVal ptno As String = "", _
                                           Optional ByVal visitno As String = "", Optional ByVal hocode As String = "") As DataTable
        Dim _caredeskDAL As New CareDeskDAL
        Return _caredeskDAL.loadERDischargeSummary(docode, ptno, visitno, hocode)
    End Function

    ''' <summary>
    ''' Same as loadERDischargeSummary without a visit number; three empty strings are sent when no
    ''' arguments are given.
    ''' </summary>
    Public Function loadPrevERDischargeSummary(Optional ByVal docode As String = "", Optional ByVal ptno As String = "", _
                                           Optional ByVal hocode As String = "") As DataTable
        Dim _caredeskDAL As New CareDeskDAL
        Return _caredeskDAL.loadPrevERDischargeSummary(docode, ptno, hocode)
    End Function

    ''' <summary>
    ''' Only ENT_DATE and NaSlno are required; the other five default to empty strings and keep
    ''' their order when forwarded.
    ''' </summary>
    Public Function LoadArrivalDate(ByVal ENT_DATE As Date, ByVal NaSlno As Integer, Optional ByVal PrevData As String = "", Optional ByVal PtNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal PrevVisit As String = "", Optional ByVal CallFrom As String = "") As DataTable
        Dim _CareDAL As New CareDeskDAL
        Return _CareDAL.LoadArrivalDate(ENT_DATE, NaSlno, PrevData, PtNo, DoCode, PrevVisit, CallFrom)
    End Function

    ''' <summary>
    ''' The password is passed as given to ValidateUpdatePassword, and the Boolean comes from that
    ''' call unchanged.
    ''' </summary>
    Public Function ValidateUpdateDocPassword(ByVal DoCode As String, ByVal Password As String) As Boolean
        Dim _CareDAL As New CareDeskDAL
        Return _CareDAL.ValidateUpdatePassword(DoCode, Password)
    End Function

    ''' <summary>
    ''' hocode defaults to an empty string when omitted.
    ''' </summary>
    Public Function GetEmergencyPhno(Optional ByVal hocode As String = "") As DataTable
        Dim _careDeskDAL As New CareDeskDAL
        Return _careDeskDAL.GetEmergencyPhno(hocode)
    End Function

    ''' <summary>
    ''' Returns a String rather than the Boolean used by SaveERDischargeSummary, taking only the
    ''' summary DTO.
    ''' </summary>
    Public Function CancelERDischargeSummary(ByVal _ERDisSummarydto As ERDischargeSummary) As String
        Dim _CareDeskDAL As New CareDeskDAL
        Return _CareDeskDAL.CancelERDischargeSummary(_ERDisSummarydto)

    End Function

End Class
