' Passes outpatient consultation work through to OpConsultDAL. That work covers loading and saving
' consultation records, listing visits, assigning and releasing consultation rooms, stopping
' consultations, clinical problems, insurance claim forms and visit status flags. Every function
' here builds a fresh OpConsultDAL for its one call and returns that call's result unchanged. This
' declaration keeps no fields, so nothing carries over from one call to the next. Any order
' between calls, such as checking IsEditable before Save or Update, is up to the caller, since
' nothing here enforces it.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Partial Public Class OpConsultBLL

    ''---------------------REP ID CODE 2------------------------

    ''' <summary>
    '''<para>Purpose : To Get OutPatientConsultation Information and Visit History details</para>
    '''<para>input paramters :  VisitSlNo,  PatientNo, DoctorCode</para>
    '''<para>Returns :Complete OpConsultation Info of a DTO and VisitHistory Info</para>    
    '''</summary>

    Public Function GetOpConsultation(ByVal VisitSlNo As String, ByVal PatientNo As String, ByVal DoctorCode As String, Optional ByVal Prevdata As String = "N") As OpConsultDto

        ' Prevdata defaults to "N" and is passed through untouched, so a call with three arguments
        ' reaches the DAL as (VisitSlNo, PatientNo, DoctorCode, "N").
        Dim opConsultDAL As New OpConsultDAL()

        GetOpConsultation = opConsultDAL.GetOpConsultation(VisitSlNo, PatientNo, DoctorCode, Prevdata)

    End Function

    ''' <summary>
    ''' This overload looks up a consultation by one Long key instead of the visit, patient and
    ''' doctor strings. VB picks it when the call passes a single Long argument.
    ''' </summary>
    Public Function GetOpConsultation(ByVal OpnKey As Long) As OpConsultDto

        Dim opConsultDAL As New OpConsultDAL()

        GetOpConsultation = opConsultDAL.GetOpConsultation(OpnKey)

    End Function

    ''' <summary>
    ''' <para>Purpose : Visit Status are fetched as per Pt No and Doctor Code needed to be taken into consideration</para>
    ''' <para>Inputs  : PatientNo, DoctorCode</para>
    ''' <para>Returns : DataTable</para>
    ''' </summary>
    Public Function GetOpVisits(ByVal PatientNo As String, Optional ByVal DoctorCode As String = "", Optional ByVal OpnKey As Long = 0, Optional ByVal _unhideVistAndPres As String = "N") As DataTable

        ' Omitted arguments reach the DAL as their defaults, so GetOpVisits("P1") sends ("P1", "",
        ' 0, "N"). Any special handling of the empty doctor code or zero key happens in the DAL,
        ' not here.
        Dim opConsultDAL As New OpConsultDAL()

        GetOpVisits = opConsultDAL.GetOpVisits(PatientNo, DoctorCode, OpnKey, _unhideVistAndPres)

    End Function
    ''' <summary>
    ''' A Date parameter defaulted to Nothing holds Date.MinValue (1 Jan 0001), not null. So an
    ''' omitted FrmDate or ToDate reaches the DAL as that earliest date.
    ''' </summary>
    Public Function GetOpVisitsInGivenLimits(ByVal PatientNo As String, Optional ByVal DoctorCode As String = "", Optional ByVal FrmDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing) As DataTable
        Dim opConsultDAL As New OpConsultDAL()
        GetOpVisitsInGivenLimits = opConsultDAL.GetOpVisitsInGivenLimits(PatientNo, DoctorCode, FrmDate, ToDate)
    End Function
    ''' <summary>
    ''' This is the same forwarding as the other functions, written as one expression without a
    ''' local variable.
    ''' </summary>
    Public Function GetTotVisitPeriod(ByVal PTNO As String) As DataTable
        Return (New OpConsultDAL).GetTotVisitPeriod(PTNO)
    End Function
    ''' <summary>
    ''' Checks if a given consultation is already existing or not
    ''' </summary>
    ''' <param name="VisitSlNo"></param>
    ''' <param name="PatientNo"></param>
    ''' <param name="DoctorCode"></param>
    ''' <returns>true/false</returns>
    Public Function IsEditable(ByVal VisitSlNo As String, ByVal PatientNo As String, ByVal DoctorCode As String) As Boolean

        ' The DAL's Boolean is returned as is, so whatever existence test it runs decides the
        ' result.
        Dim _opConsultDAL As New OpConsultDAL()

        IsEditable = _opConsultDAL.IsEditable(VisitSlNo, PatientNo, DoctorCode)

    End Function

    ''------------------------------------
    ''-----UPDATE FUNCTION-----

    Public Function Update(ByVal _opConsultDto As OpConsultDto) As OpConsultDto
        ' Update and Save each take the DTO and return the OpConsultDto that the DAL call gives
        ' back.
        Dim _rfcDAL As New OpConsultDAL()
        ' The two trailing DAL arguments get Nothing, so this layer supplies no value for them.
        Return _rfcDAL.update(_OpConsultDto, Nothing, Nothing)
    End Function

    ''------------------------------------

    Public Function Save(ByVal _opConsultDto As OpConsultDto) As OpConsultDto

        Dim _rfcDAL As New OpConsultDAL()
        ' Save passes Nothing for two trailing arguments and an empty string for the last one, so
        ' only the DTO carries data from this layer.
        Return _rfcDAL.Save(_opConsultDto, Nothing, Nothing, "")

    End Function


    Public Function OProoms(ByVal mhcode As String, ByVal opdcode As String) As DataTable

        Dim _OpvsDAL As New OpConsultDAL()
        ' The DAL is filtered by mhcode and opdcode, and its DataTable is returned unchanged.
        OProoms = _OpvsDAL.OProoms(mhcode, opdcode)

    End Function
    Public Function OP_VisitList(ByVal mhcode As String, ByVal opdcode As String, ByVal vscstatus As String, ByVal appdate As Date) As DataTable

        Dim _OpvsDAL As New OpConsultDAL()
        ' This passes the status filter and appointment date through with the two codes, so a
        ' day's list depends on appdate exactly as given.
        OP_VisitList = _OpvsDAL.OP_VisitList(mhcode, opdcode, vscstatus, appdate)

    End Function
    Public Function doc_details(ByVal docode As String) As DataTable

        Dim _doc As New OpConsultDAL()
        ' The table of details for the given doctor code comes back straight from the DAL.
        doc_details = _doc.doc_details(docode)

    End Function
    Public Function Pat_details(ByVal patcode As String) As DataTable

        Dim _doc As New OpConsultDAL()
        ' The table of details for the given patient code comes back straight from the DAL.
        Pat_details = _doc.Pat_details(patcode)

    End Function
    ''' <summary>
    ''' Assignroom and AssignroomConsulted take the same AssignroomDto but call different DAL
    ''' methods. The caller chooses which one fits the visit.
    ''' </summary>
    Public Function Assignroom(ByVal asnrm As AssignroomDto) As Boolean
        Dim _asnrmdal As OpConsultDAL = New OpConsultDAL
        Assignroom = _asnrmdal.Assignroom(asnrm)
    End Function
    Public Function AssignroomConsulted(ByVal asnrm As AssignroomDto) As Boolean
        Dim _asnrmdal As OpConsultDAL = New OpConsultDAL
        AssignroomConsulted = _asnrmdal.AssignroomConsulted(asnrm)
    End Function
    Public Function Releaseroom(ByVal rcode As String, ByVal vscode As String) As String
        Dim _rlsdal As OpConsultDAL = New OpConsultDAL
        ' The DAL's String result for the room and visit codes is returned to the caller without
        ' being checked.
        Releaseroom = _rlsdal.Releaseroom(rcode, vscode)
    End Function


    Public Function GetPatDocDetails(ByVal rcode As String) As DataTable
        Dim _rlsdal As OpConsultDAL = New OpConsultDAL
        ' Looks up details by room code, the same rcode that Releaseroom takes.
        GetPatDocDetails = _rlsdal.GetPatDocDetails(rcode)
    End Function
    Public Function Checkroom(ByVal asnrm As AssignroomDto) As String
        ' Takes the same AssignroomDto as the assign calls and returns the DAL's String result.
        Checkroom = (New OpConsultDAL).Checkroom(asnrm)
    End Function
    Public Function GetOutPatientListconsulting(ByVal DoCode As String, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal UserCode As String = "") As DataTable
        Dim _dal As New OpConsultDAL
        ' UserCode defaults to "", so a call without it sends an empty user code along with the
        ' doctor and date range.
        GetOutPatientListconsulting = _dal.GetOutPatientListconsulting(DoCode, FromDate, ToDate, UserCode)
    End Function
    Public Function SetAsBeingSeen(ByVal PtNo As String, ByVal VisitSlno As String) As Boolean
        ' Passes the patient number and visit serial number, and returns the DAL's Boolean
        ' unchanged.
        SetAsBeingSeen = (New OpConsultDAL).SetAsBeingSeen(PtNo, VisitSlno)
    End Function
    ''' <summary>
    ''' Updates VISIT_SLNO_RESULT_STATUS of OP_VISIT_SERVICE table
    ''' </summary>
    ''' <param name="VisitSlno"></param>
    ''' <param name="DoCode"></param>
    ''' <returns>boolean</returns>
    Public Function UpdateRsltReadyStatus(ByVal VisitSlno As String, ByVal DoCode As String)
        Dim _OpConsult As New OpConsultDAL
        ' Forwards the visit serial number and doctor code, and returns whatever the DAL gives
        ' back.
        Return _OpConsult.UpdateRsltReadyStatus(VisitSlno, DoCode)
    End Function
    Public Function StopConsultation(ByVal Status As String, ByVal do_code As String, ByVal sRemarks As String, ByVal StopFrom As Date, ByVal StopTo As Date) As String
        ' Passes status, doctor, remarks and the FromDate–ToDate range in that order, and returns
        ' the DAL's String.
        Return (New OpConsultDAL).StopConsultation(Status, do_code, sRemarks, StopFrom, StopTo)
    End Function
    ''' <summary>
    ''' Checks whether consultation is stopped or not
    ''' </summary>
    ''' <param name="do_code">doctor code</param>
    ''' <returns>true/false</returns>
    Public Function CheckStoppedConsultation(ByVal do_code As String) As String
        ' The result is the DAL's String, returned as is, even though the summary above describes
        ' true/false.
        Return (New OpConsultDAL).CheckStoppedConsultation(do_code)
    End Function

    Public Function SaveClinicalProblem(ByVal _opConsultDto As OpConsultDto, ByVal mode As String) As Boolean
        Dim _rfcDAL As New OpConsultDAL()
        ' The mode string goes through unchanged, and the two trailing DAL arguments get Nothing.
        Return _rfcDAL.SaveClinicalProblem(_opConsultDto, mode, Nothing, Nothing)

    End Function

    Public Function GetClinicalProblemDetails(ByVal ptno As String) As DataTable
        Dim _rfcDAL As New OpConsultDAL()
        ' Returns the patient's clinical problem rows, looked up by ptno alone.
        GetClinicalProblemDetails = _rfcDAL.GetClinicalProblemDetails(ptno)

    End Function

    Public Function GetInsClaimFormStatus(ByVal ptNo As String, ByVal vscSlno As String, ByVal do_code As String) As Boolean
        ' Checks by patient, visit serial number and doctor, and returns the DAL's Boolean.
        Return (New OpConsultDAL).GetInsClaimFormStatus(ptNo, vscSlno, do_code)
    End Function
    Public Function GetInsClaimFormList(ByVal ptNo As String, ByVal vscSlno As String) As DataTable
        ' Unlike the status check, the list is keyed only by patient and visit, with no doctor
        ' code.
        Return (New OpConsultDAL).GetInsClaimFormList(ptNo, vscSlno)
    End Function

    Public Function DeleteInsClaimForm(ByVal ptNo As String, ByVal vscSlno As String, ByVal fileName As String) As Boolean
        ' fileName picks which claim form to delete for the given patient and visit.
        Return (New OpConsultDAL).DeleteInsClaimForm(ptNo, vscSlno, fileName)
    End Function

    Public Function GetReferenceDetails(ByVal PtNo As String, Optional ByVal VisitNo As String = "") As DataTable
        Dim objOpconsultDAL As New OpConsultDAL
        ' VisitNo defaults to "", so a call with only PtNo sends an empty visit number.
        GetReferenceDetails = objOpconsultDAL.GetReferenceDetails(PtNo, VisitNo)
    End Function
    ''' <summary>
    ''' Get Results based on Appointment
    ''' </summary>
    ''' <param name="PtNo"></param>
    ''' <param name="vsddate"></param>
    ''' <returns>DataTable</returns>
    Public Function GetPatientAppointmentNotes(ByVal PtNo As String, Optional ByVal vsddate As Date = Nothing, Optional ByVal bkslno As Double = 0) As DataTable
        Dim objOpconsultDAL As New OpConsultDAL
        ' An omitted vsddate arrives as Date.MinValue and an omitted bkslno as 0. Both reach the
        ' DAL as those values.
        GetPatientAppointmentNotes = objOpconsultDAL.GetPatientAppointmentNotes(PtNo, vsddate, bkslno)
    End Function
    ''' <summary>
    ''' Getting prev other advices
    ''' </summary>
    ''' <param name="PtNo"></param>
    ''' <param name="VisitNo"></param>
    ''' <returns></returns>
    Public Function GetPrevOPOtherAdvices(ByVal PtNo As String, Optional ByVal VisitNo As String = "", Optional ByVal sDocode As String = "")
        Dim objOpconsultDAL As New OpConsultDAL
        ' VisitNo and sDocode default to "" and are forwarded together with PtNo.
        GetPrevOPOtherAdvices = objOpconsultDAL.GetPrevOPOtherAdvices(PtNo, VisitNo, sDocode)
    End Function
    ''' <summary>
    '''To Change the Reconsult Status
    ''' </summary>
    ''' <param name="VisitSlNo"></param>
    ''' <param name="DoCode"></param>
    ''' <returns></returns>
    Public Function ChangeReconsultStatus(ByVal VisitSlNo As String, ByVal DoCode As String) As Boolean
        ' Forwards the visit serial number and doctor code, and returns the DAL's Boolean.
        Return (New OpConsultDAL).ChangeReconsultStatus(VisitSlNo, DoCode)
    End Function

    ''' <summary>
    ''' Get the Reconsult Status
    ''' </summary>
    ''' <param name="VisitSlNo"></param>
    ''' <param name="DoCode"></param>
    ''' <returns></returns>
    Public Function GetReconsultstatus(ByVal VisitSlNo As String, ByVal DoCode As String) As DataTable
        ' Reads the reconsult status for the same visit and doctor pair that ChangeReconsultStatus
        ' takes, returned as a DataTable.
        Return (New OpConsultDAL).GetReconsultStatus(VisitSlNo, DoCode)
    End Function
    ''' <summary>
    ''' Update Visit status as being seen
    ''' </summary>
    ''' <param name="PTNo"></param>
    ''' <param name="DocCode"></param>
    ''' <param name="Visitno"></param>
    ''' <returns></returns>
    Public Function BeingSeenVisitUpdate(ByVal PTNo As String, ByVal DocCode As String, ByVal Visitno As String) As String

        ' The parameter order changes from SetAsBeingSeen: patient, then doctor, then visit. The
        ' result is the DAL's String.
        Return (New OpConsultDAL).BeingSeenVisitUpdate(PTNo, DocCode, Visitno)
    End Function
    '<summary>   
    ' Add MLC flag    
    '</summary>
    ' <param name="PTNO"></param> 
    ' <param name="VSCSLNO"></param>
    ' <param name="MLCFLAG"></param>

    Public Function EMR_UpdateMLC(ByVal PTNO As String, ByVal VSCSLNO As String, ByVal MLCFLAG As String) As String
        ' The MLCFLAG value is forwarded as given for the patient and visit, and the DAL's String
        ' is returned.
        EMR_UpdateMLC = New OpConsultDAL().EMR_UpdateMLC(PTNO, VSCSLNO, MLCFLAG)
    End Function

End Class
