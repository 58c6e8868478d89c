' Passes requests from its callers to data-access objects and hands their results back. Almost
' every method makes a new DialysisDAL, forwards its arguments unchanged and returns what the data
' layer gives: DataTables for lookups and lists, Booleans for saves and updates. The booking pair
' is the only place with its own logic. SaveDialBooking first calls CheckDialTimeExists, which
' asks the data layer whether the machine time slot clashes and turns the numeric code it gets
' back into a message. No state is kept between calls apart from the flag behind CancelAppoinment,
' so the other methods can be called in any order.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer


Public Class DialysisBLL
    ''' <summary>
    ''' Holds the value behind the CancelAppoinment property. It lives on the instance, so it lasts
    ''' only as long as this DialysisBLL object.
    ''' </summary>
    Private _cancelAppoinment As Boolean
    ''' <summary>
    ''' Reads and writes the single instance flag. The DialDTO argument does not select a separate
    ''' value, so every argument gets and sets the same flag.
    ''' </summary>
    Public Property CancelAppoinment(DialDTO As DialAppoinment) As Boolean
        Get
            Return _cancelAppoinment
        End Get
        Set(value As Boolean)
            _cancelAppoinment = value
        End Set
    End Property
    ''' <summary>
    ''' Cancelling itself is done by the data layer. The Boolean it returns is passed back
    ''' unchanged, and the CancelAppoinment flag above is not touched.
    ''' </summary>
    Public Function CancelAppoinmentShedule(DialDTO As DialAppoinment) As Boolean
        ' A new data-access object is created on each call, here and in the methods below, so no
        ' connection or cached data carries over from one call to the next.
        Dim DalDal As New DialysisDAL()
        Return DalDal.CancelAppoinmentShedule(DialDTO)
    End Function
    ''' <summary>
    ''' Passes the code and the date range to the data layer as given. Any check on whether
    ''' dFromDate comes after dToDate is left to the data layer.
    ''' </summary>
    Public Function GetDialysisPatients(DoCode As String, dFromDate As DateTime, dToDate As DateTime) As DataTable
        Dim DalDAl As New DialysisDAL
        Dim Dt As DataTable
        Dt = DalDAl.GetAllDialysisPatients(DoCode, dFromDate, dToDate)
        Return Dt
    End Function
    ''' <summary>
    ''' An omitted _Filter reaches the data layer as an empty string. What an empty filter selects
    ''' is decided there.
    ''' </summary>
    Public Function GetAllDialysisPatientsWithAppoinment(dFromDate As DateTime, Optional _Filter As String = "") As DataTable
        Dim DalDAl As New DialysisDAL
        Dim Dt As DataTable
        Dt = DalDAl.GetAllDialysisPatientsWithAppoinment(dFromDate, _Filter)
        Return Dt
    End Function
    ''' <summary>
    ''' The optional arguments default to an empty patient id and 0 for DPSLNo. These defaults are
    ''' passed on as real values rather than being left out.
    ''' </summary>
    Public Function GetPrescriptions(ByVal opnKey As Long, Optional PatId As String = "", Optional DPSLNo As Integer = 0) As DataTable
        Dim dal As New DialysisDAL
        ' This empty table is replaced by the one the data layer returns on the next line, so the
        ' caller never receives this instance.
        Dim dt As New DataTable
        dt = dal.GetDialPrescriptions(opnKey, PatId, DPSLNo)
        Return dt
    End Function
    ''' <summary>
    ''' Saves the consultation and dialysis prescription together in one data-layer call. PageMode
    ''' and an optional DialSlNo (empty when omitted) are forwarded for the data layer to interpret.
    ''' </summary>
    Public Function SaveDialysisPresc(ByVal OpconsultDTO As OpConsultDto, dialysisDTO As Dialysis, ByVal PageMode As String, Optional DialSlNo As String = "") As Boolean
        Dim dal As New DialysisDAL
        Return dal.SaveDialPrescriptions(OpconsultDTO, dialysisDTO, PageMode, DialSlNo)
    End Function
    ''' <summary>
    ''' This lookup and the ones below it share one pattern: an optional search text, empty by
    ''' default, is passed straight to the matching data-layer query and its table is returned.
    ''' </summary>
    Public Function GetAnticoagulants(Optional ByVal SearchString As String = "") As DataTable
        Dim Dialdal As New DialysisDAL
        Dim Dt As DataTable
        Dt = Dialdal.GetAllAnticoagulants(SearchString)
        Return Dt
    End Function
    ''' <summary>
    ''' The anticoagulant value comes first and is required; the optional search text narrows the
    ''' anticoagulant types returned.
    ''' </summary>
    Public Function GetAntiCoagTypes(ByVal AntiCoag As String, Optional ByVal SearchString As String = "") As DataTable
        Dim Dialdal As New DialysisDAL
        Dim Dt As DataTable
        Dt = Dialdal.GetAllAnticoagType(AntiCoag, SearchString)
        Return Dt
    End Function
    Public Function GetDialyser(Optional ByVal SearchString As String = "") As DataTable
        Dim Dialdal As New DialysisDAL
        Dim Dt As DataTable
        Dt = Dialdal.GetAllDialyser(SearchString)
        Return Dt
    End Function
    Public Function GetDialysisTypes(Optional ByVal SearchString As String = "") As DataTable
        Dim Dialdal As New DialysisDAL
        Dim Dt As DataTable
        Dt = Dialdal.GetDialysisTypes(SearchString)
        Return Dt
    End Function
    Public Function GetDialysateType(Optional ByVal SearchString As String = "") As DataTable
        Dim Dialdal As New DialysisDAL
        Dim Dt As DataTable
        Dt = Dialdal.GetDialysateType(SearchString)
        Return Dt
    End Function

    ''' <summary>
    ''' Forwards to the data layer's frequency lookup, which has a longer method name than this one.
    ''' </summary>
    Public Function GetDialFrequency(Optional ByVal SearchString As String = "") As DataTable
        Dim Dialdal As New DialysisDAL
        Dim Dt As DataTable
        Dt = Dialdal.GetAllDialysisFrequency(SearchString)
        Return Dt
    End Function
    Public Function GetSodiumModelCode(Optional ByVal SearchString As String = "") As DataTable
        Dim Dialdal As New DialysisDAL
        Dim Dt As DataTable
        Dt = Dialdal.GetSodiumModelCode(SearchString)
        Return Dt
    End Function
    Public Function GetMachineCode(Optional ByVal SearchString As String = "") As DataTable
        Dim Dialdal As New DialysisDAL
        Dim Dt As DataTable
        Dt = Dialdal.GetMachineCodes(SearchString)
        Return Dt
    End Function
    ''' <summary>
    ''' Both filters are optional and default to empty. ST_CODE is passed separately from the free
    ''' search text.
    ''' </summary>
    Public Function GetDialysisStaff(Optional ByVal SearchString As String = "", Optional ByVal ST_CODE As String = "") As DataTable
        Dim Dialdal As New DialysisDAL
        Dim Dt As DataTable
        Dt = Dialdal.GetDialysisStaff(SearchString, ST_CODE)
        Return Dt
    End Function
    ''' <summary>
    ''' No return type is declared, so the result comes back typed as Object. Omitted dates arrive
    ''' as Date.MinValue, the value Nothing gives a Date, and are passed to the data layer as they
    ''' are.
    ''' </summary>
    Public Function LoadPendingrequests(status As String, Optional patientid As String = "", Optional fromdate As Date = Nothing, Optional todate As Date = Nothing)
        Dim Dialdal As New DialysisDAL
        Return Dialdal.LoadDialysisRequestsByStatus(status, patientid, fromdate, todate)
    End Function
    ''' <summary>
    ''' The visit DTO and the list of schedule dates are saved in one data-layer call. sFrom
    ''' defaults to empty and is forwarded unchanged.
    ''' </summary>
    Public Function SaveSchedule(ByVal DialVisitDTO As DialysisVisit, lstschDate As List(Of DialysisVisit), Optional sFrom As String = "") As Boolean
        Dim Dialdal As New DialysisDAL
        Return Dialdal.SaveDialSchedule(DialVisitDTO, lstschDate, sFrom)
    End Function
    Public Function GetHemoDialysisGroups() As DataTable
        Dim Dialdal As New DialysisDAL
        Dim Dt As DataTable
        Dt = Dialdal.GetHemoDialysisGroups
        Return Dt
    End Function
    ''' <summary>
    ''' The searchby text is the only criterion and is passed straight through.
    ''' </summary>
    Public Function LoadAllSessions(ByVal searchby As String) As DataTable
        Dim Dialdal As New DialysisDAL
        Dim Dt As DataTable
        Dt = Dialdal.GetAllSessions(searchby)
        Return Dt
    End Function
    ''' <summary>
    ''' With _GrpCode omitted the data layer receives an empty group code.
    ''' </summary>
    Public Function GetHemoDialysisQuestions(Optional ByVal _GrpCode As String = "") As DataTable
        Dim Dialdal As New DialysisDAL
        Dim Dt As DataTable
        Dt = Dialdal.GetHemoDialysisQuestions(_GrpCode)
        Return Dt
    End Function
    ''' <summary>
    ''' When Mode is omitted it holds Nothing, which for a Char is the character with code 0. That
    ''' value is forwarded, not a mode letter.
    ''' </summary>
    Public Function SaveHemoDialysisFlowSheet(ByVal _HDFlowWShetDTO As HDFlowSheetDTO, Optional ByVal Mode As Char = Nothing) As Boolean
        Dim Dialdal As New DialysisDAL
        Return Dialdal.SaveHemoDialysisFlowSheet(_HDFlowWShetDTO, Mode)
    End Function
    ''' <summary>
    ''' Returns the flow sheet rows as typed DTOs. GetHemoDialysisFlowSheetDT below returns the same
    ''' key's data as a DataTable.
    ''' </summary>
    Public Function GetHemoDialysisFlowSheet(ByVal _DVslno As String) As List(Of HDFlowSheetDTO)
        Dim Dialdal As New DialysisDAL
        Return Dialdal.GetHemoDialysisFlowSheet(_DVslno)
    End Function

    Public Function GetHemoDialysisFlowSheetDT(ByVal _DVslno As String) As DataTable
        Dim Dialdal As New DialysisDAL
        Return Dialdal.GetHemoDialysisFlowSheetDT(_DVslno)
    End Function

    ''' <summary>
    ''' Looks up one flow sheet row by its own serial number rather than by the visit serial used
    ''' above.
    ''' </summary>
    Public Function GetHemoDialysisFlowSheetSingleRow(ByVal _slno As String) As DataTable
        Dim Dialdal As New DialysisDAL
        Return Dialdal.GetHemoDialysisFlowSheetSingleRow(_slno)
    End Function
    ''' <summary>
    ''' No return type is declared, so callers get Object and must cast the result to whatever the
    ''' data layer returns.
    ''' </summary>
    Public Function GetPatientDetails(ByVal PatNo As String, ByVal VisitNo As String)
        Dim Dialdal As New DialysisDAL
        Return Dialdal.GetPatientDetails(PatNo, VisitNo)
    End Function
    ''' <summary>
    ''' Omitted arguments reach the data layer as Date.MinValue for Nextdate, an empty patient
    ''' number and "N" for EmergStatus.
    ''' </summary>
    Public Function ChangeDialVisitStatus(ByVal dialVisitNo As String, Optional ByVal Nextdate As Date = Nothing, Optional ByVal Pt_no As String = "", Optional ByVal EmergStatus As String = "N") As Boolean
        Dim DialDal As New DialysisDAL
        Return DialDal.ChangeDialStatus(dialVisitNo, Nextdate, Pt_no, EmergStatus)
    End Function
    ''' <summary>
    ''' This is the only method here that uses InvestigationDAL instead of the dialysis data layer.
    ''' The opnKey string is handed to its LoadInvestigations.
    ''' </summary>
    Public Function GetCountofTests(ByVal opnKey As String) As DataTable
        Dim dal As New InvestigationDAL
        Dim dt As DataTable
        dt = dal.LoadInvestigations(opnKey)
        Return dt
    End Function

    Public Function ChangePendInvgstStatus(ByVal DialVisitNo As String, ByVal status As String) As Boolean
        Dim DialDal As New DialysisDAL
        Return DialDal.ChangePendingStatus(DialVisitNo, status)

    End Function
    ''' <summary>
    ''' _Mode is a Char whose default is the single character E. The plan DTO and the dialysis DTO
    ''' are saved in the same data-layer call.
    ''' </summary>
    Public Function SaveUpdateHDPlan(ByVal _HDPlanDTO As HDialysisPlanDTO, ByVal _DialysisDTO As Dialysis, Optional ByVal _Mode As Char = "E") As Boolean
        Dim DialDal As New DialysisDAL
        Return DialDal.SaveUpdateHDPlan(_HDPlanDTO, _DialysisDTO, _Mode)
    End Function

    Public Function GetDialysisVisitsDetails(ByVal pt_no As String) As DataTable
        Dim DialDal As New DialysisDAL
        Return DialDal.GetDialysisVisitsDetails(pt_no)
    End Function

    Public Function GetDialysisVisits(ByVal _DVSLNO As String, Optional ByVal _filter As String = "") As DataTable
        Dim DialDal As New DialysisDAL
        Return DialDal.GetDialysisVisits(_DVSLNO, _filter)
    End Function
    Public Function GetDialysisPlan(ByVal _DVSLNO As String) As DataTable
        Dim DialDal As New DialysisDAL
        Return DialDal.GetHDialysisPlanDT(_DVSLNO)
    End Function
    ''' <summary>
    ''' Uses the same E default mode as SaveUpdateHDPlan, but only the plan-list DTO is passed.
    ''' </summary>
    Public Function SaveUpdateHDPlanList(ByVal _HDPlanListDTO As HDialysisPlanListDTO, Optional ByVal _Mode As Char = "E") As Boolean
        Dim Dialdal As New DialysisDAL
        Return Dialdal.SaveUpdateHDPlanList(_HDPlanListDTO, _Mode)
    End Function

    Public Function GetHDialysisPlanListDT(ByVal _DVSLNO As String, ByVal GroupId As String) As DataTable
        Dim DialDal As New DialysisDAL
        Return DialDal.GetHDialysisPlanListDT(_DVSLNO, GroupId)
    End Function
    ''' <summary>
    ''' The start time and the user are recorded against the visit serial. getDialStartTime reads
    ''' the value back.
    ''' </summary>
    Public Function UpdateDialStartTime(ByVal DV_slno As String, ByVal startDate As DateTime, ByVal User As String) As Boolean
        Dim DialDal As New DialysisDAL
        Return DialDal.UpdateDialStartTime(DV_slno, startDate, User)
    End Function

    Public Function getDialStartTime(ByVal Dv_Slno As String) As DataTable
        Dim DialDal As New DialysisDAL
        Return DialDal.getDialStartTime(Dv_Slno)
    End Function

    ''' <summary>
    ''' The post-assessment and the list of dialyser usage records are saved in one data-layer call
    ''' under the given mode.
    ''' </summary>
    Public Function SaveUpdateHDPostAssessment(ByVal _HDpostAssDTO As HDPostAssessment, ByVal _Mode As Char, ByVal ListDialiserUsageDTO As List(Of DialyserUsageDTO)) As Boolean
        Dim DialDal As New DialysisDAL
        Return DialDal.SaveUpdateHDPostAssessment(_HDpostAssDTO, _Mode, ListDialiserUsageDTO)
    End Function

    Public Function GetHDPostAssessmentDT(ByVal _DVSLNO As String) As DataTable
        Dim DialDal As New DialysisDAL
        Return DialDal.GetHDPostAssessmentDT(_DVSLNO)
    End Function

    ''' <summary>
    ''' Mirrors UpdateDialStartTime for the session end. getDialEndTime reads the stored value back.
    ''' </summary>
    Public Function UpdateDialEndTime(ByVal DV_slno As String, ByVal EndDate As DateTime, ByVal User As String) As Boolean
        Dim DialDal As New DialysisDAL
        Return DialDal.UpdateDialEndTime(DV_slno, EndDate, User)
    End Function

    Public Function getDialEndTime(ByVal Dv_Slno As String) As DataTable
        Dim DialDal As New DialysisDAL
        Return DialDal.getDialEndTime(Dv_Slno)
    End Function

    Public Function getDialMedication(ByVal Dv_Slno As String) As DataTable
        Dim DialDal As New DialysisDAL
        Return DialDal.getDialMedication(Dv_Slno)
    End Function

    ''' <summary>
    ''' The whole list of medication rows goes to the data layer in one call, together with the user
    ''' recorded against the change.
    ''' </summary>
    Public Function updateMedicineGiven(ByVal listMedGiv As List(Of DialysisMedication), ByVal user As String) As Boolean
        Dim DialDal As New DialysisDAL
        Return DialDal.updateMedicineGiven(listMedGiv, user)
    End Function

    ''' <summary>
    ''' p1 is forwarded untouched, and the string the data layer returns is passed back as is.
    ''' </summary>
    Public Function GetUser(ByVal p1 As String) As String
        Dim DialDal As New DialysisDAL
        Return DialDal.GetUser(p1)
    End Function

    Public Function GetAllBloodGroups() As DataTable
        Dim DialDal As New DialysisDAL
        Return DialDal.GetBloodGroups()
    End Function

    ''' <summary>
    ''' Forwards to the data layer's access-type loader. An omitted ACCTYPE becomes an empty string.
    ''' </summary>
    Public Function GelAllAccessTypes(Optional ByVal ACCTYPE As String = "") As DataTable
        Dim DialDal As New DialysisDAL
        Return DialDal.LoadAllDialAcceess(ACCTYPE)
    End Function

    ''' <summary>
    ''' Returns the next date as a string. GetNextDialysisDateDatbl gives the same lookup as a
    ''' DataTable.
    ''' </summary>
    Public Function GetNextDialysisDate(ByVal DVslno As String) As String
        Dim DialDal As New DialysisDAL
        Return DialDal.GetNextDialysisDate(DVslno)
    End Function

    Public Function GetNextDialysisDateDatbl(ByVal DVslno As String) As DataTable
        Dim DialDal As New DialysisDAL
        Return DialDal.GetNextDialysisDateDt(DVslno)
    End Function

    Public Function SavePostAssessmentMedication(ByVal _DialMedDTO As DialysisMedication) As Boolean
        Dim DialDal As New DialysisDAL
        Return DialDal.SavePostAssessmentMedication(_DialMedDTO)
    End Function
    ''' <summary>
    ''' Deletes by the medicine row's integer serial. SavePostAssessmentMedication above is the
    ''' matching call that adds a row.
    ''' </summary>
    Public Function DeleteMedicine(ByVal MedSlno As Integer) As Boolean
        Dim DialDal As New DialysisDAL
        Return DialDal.DeleteMedicine(MedSlno)
    End Function
    ''' <summary>
    ''' DialysisDal and DialysisDAL name the same type because Visual Basic identifiers are not
    ''' case-sensitive. No return type is declared, so the result is Object. Omitted dates reach the
    ''' data layer as DateTime.MinValue.
    ''' </summary>
    Public Function GetDialysisTests(ByVal PatientNo As String, Optional ByVal FromDate As DateTime = Nothing, Optional ByVal ToDate As DateTime = Nothing, Optional BillSerial As String = "")
        Dim DialDal As New DialysisDal
        Return DialDal.GetDialysisTests(PatientNo, FromDate, ToDate, BillSerial)
    End Function

    Public Function GetdialysisRecords(ByVal PatientNo As String, ByVal FromDate As DateTime, ByVal Todate As DateTime) As DataTable
        Dim dal As New DialysisDal
        Return dal.GetdialysisRecords(PatientNo, FromDate, Todate)
    End Function
    ''' <summary>
    ''' dialvisitno is taken ByRef, so the caller's variable itself is what gets handed to the data
    ''' layer's Checkstatus.
    ''' </summary>
    Public Function checkdialobjstatus(ByRef dialvisitno As String, ByVal code As String) As String
        Dim dal As New DialysisDal
        Return dal.Checkstatus(dialvisitno, code)
    End Function
    Public Function GetPreviousDialDetails(ByVal Pt_No As String, ByVal _dv_no As String) As DataTable
        Dim dal As New DialysisDAL
        Return dal.GetPreviousDialDetails(Pt_No, _dv_no)
    End Function
    ''' <summary>
    ''' Forwards the visit serial and the single-character status; the data layer's Boolean is
    ''' returned unchanged.
    ''' </summary>
    Public Function ConfirmVisit(ByVal Dvslno As String, ByVal status As Char) As Boolean
        Dim dal As New DialysisDAL
        Return dal.ConfirmVisit(Dvslno, status)
    End Function

#Region "Machine Scheduling "

    ''' <summary>
    ''' Builds the appointment DTO for a request serial entirely in the data layer. That DTO type is
    ''' the one SaveDialBooking and UpdateContactInfo take.
    ''' </summary>
    Public Function GetAppoinmentDTO(ByVal ReqSlno As String) As DialAppoinment
        Dim dal As New DialysisDal
        Return dal.GetAppoinmentDTO(ReqSlno)
    End Function
    ''' <summary>
    ''' The history window is set by ToDate and nBackDays. FutureApp is False by default and is
    ''' forwarded as given.
    ''' </summary>
    Public Function GetMachineAppointmentHistory(ByVal PTNO As String, ByVal ToDate As DateTime, ByVal nBackDays As Integer, Optional FutureApp As Boolean = False) As DataTable
        Dim dal As New DialysisDal
        Return dal.GetMachineAppointmentHistory(PTNO, ToDate, nBackDays, FutureApp)
    End Function
    Public Function GetScheduleForMachine(ByVal EquipmentId As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim dal As New DialysisDal
        Return dal.GetScheduleForMachine(EquipmentId, FromDate, ToDate)
    End Function
    Public Function GetAppointmentForMachine(ByVal MachineCode As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim dal As New DialysisDal
        Return dal.GetAppointmentForMachine(MachineCode, FromDate, ToDate)
    End Function
    ''' <summary>
    ''' Several machines are passed as one string, sMachines. How that string is split into machines
    ''' is decided by the data layer.
    ''' </summary>
    Public Function GetAppSlotBlockingForMachine(ByVal sMachines As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim dal As New DialysisDal()
        Return dal.GetAppSlotBlockingForMachine(sMachines, FromDate, ToDate)
    End Function
    ''' <summary>
    ''' No return type is declared. The result is always a string: "Success", "Error in Save", or
    ''' the clash message from CheckDialTimeExists. The booking is saved only after the time check
    ''' passes.
    ''' </summary>
    Public Function SaveDialBooking(ByVal _DialAppDTO As DialAppoinment)
        Dim result As Object
        Dim dal As New DialysisDal
        ' Only edit mode "E" passes the previous end time. Any other mode leaves OldToTime at its
        ' default, so the clash check always runs for a new booking.
        If _DialAppDTO.EditMode = "E" Then
            result = CheckDialTimeExists(_DialAppDTO.EQ_CODE.Trim, _DialAppDTO.DBD_BOOKFRMTIME, _DialAppDTO.DBD_BOOKTOTIME, _DialAppDTO.OldToTime, _DialAppDTO.EditMode)
        Else
            result = CheckDialTimeExists(_DialAppDTO.EQ_CODE.Trim, _DialAppDTO.DBD_BOOKFRMTIME, _DialAppDTO.DBD_BOOKTOTIME)
        End If
        ' CheckDialTimeExists returns Boolean True only when no clash code matched. Any string it
        ' returns is a clash message, which is handed back without saving.
        If TypeOf result Is Boolean Then
            If dal.SaveDialBooking(_DialAppDTO) = True Then
                Return "Success"
            Else
                Return "Error in Save"
            End If
        Else
            Return result
        End If
    End Function
    ''' <summary>
    ''' Returns Object: either True or one of the six clash messages below. Callers must test the
    ''' returned type, as SaveDialBooking does, rather than compare it with False.
    ''' </summary>
    Public Function CheckDialTimeExists(ByVal EQ_Code As String, ByVal FrmTime As DateTime, ByVal ToTime As DateTime, Optional ByVal OldToTime As DateTime = Nothing, Optional ByVal EditMode As String = "")
        Dim dal As New DialysisDAL
        Dim Result As Object = Nothing
        Dim Message As String = ""
        ' A DateTime compared with Nothing is compared with DateTime.MinValue. An omitted
        ' OldToTime therefore leaves Result as Nothing. For example, an old end of 10:00 and a new
        ' end of 10:30 set Result to 30.
        If OldToTime <> Nothing Then
            Result = DateDiff(DateInterval.Minute, OldToTime, ToTime)
        End If

        ' The data-layer duplication check runs for a new booking (no old end time given) and
        ' when the new end time is a whole minute or more later than the old one. An edit that
        ' does not move the end later is not checked, as the data layer would find the booking
        ' itself at its end time.
        If Result Is Nothing OrElse Result > 0 Then

            ' The empty argument slot leaves the data layer's fourth parameter at its own default.
            ' Only EQ_Code, the two times and EditMode are supplied.
            Message = dal.CheckDialTimeDuplication(EQ_Code.Trim, FrmTime, ToTime, , EditMode)
        End If
        ' Val reads the leading number of the returned text. For example, "2" selects the
        ' overlapped-appointment message. An empty Message, left so when the check was skipped,
        ' gives 0, which matches no case.
        Select Case Val(Message)
            Case 1
                Return "Appoinment Already Exists For The Time Slot"
            Case 2
                Return "Overlapped Appoinment Exists For The Time Slot "
            Case 3
                Return "Block Exists For The Time Slot"
            Case 4
                Return "Overlapped Block Exists For The Time Slot"
            Case 5
                Return "Break Time For The Time Slot"
            Case 6
                Return "Overlapped Break Time For The Time Slot"
        End Select
        ' Reached for any code other than 1 to 6, including the 0 from an empty message, so an
        ' unknown code counts as no clash.
        Return True

    End Function

    Public Function GetAppointmentDetailsByBookNo(ByVal Bk_Slno As String, Optional ByVal _sFilter As String = "") As DataTable
        Dim dal As New DialysisDal
        Return dal.GetAppointmentDetailsByBookNo(Bk_Slno, _sFilter)
    End Function
#End Region
    ''' <summary>
    ''' IpNo defaults to empty. The advance amounts come back in a table built by the data layer.
    ''' </summary>
    Public Function GetAdvanceAmountforPatient(ByVal PatientNo As String, Optional ByVal IpNo As String = "") As DataTable
        Dim Dialdal As New DialysisDAL
        Dim Dt As DataTable
        Dt = Dialdal.GetAdvanceAmountforPatient(PatientNo, IpNo)
        Return Dt
    End Function
    ''' <summary>
    ''' The count is returned as the Integer produced by the data layer, with no adjustment here.
    ''' </summary>
    Public Function GetDialysisCountInhouse(ByVal PatientNo As String) As Integer
        Dim dialdal As New DialysisDAL
        Dim count As Integer
        count = dialdal.GetDialysisCountInhouse(PatientNo)
        Return count
    End Function


    Public Function GetHeparinTypes() As DataTable
        Dim Dialdal As New DialysisDAL
        Dim Dt As DataTable
        Dt = Dialdal.GetHeparinTypes
        Return Dt
    End Function
    Public Function GetAppinmentDt(Optional _Filter As String = "") As DataTable
        Dim Dialdal As New DialysisDAL
        Dim Dt As DataTable
        Dt = Dialdal.GetAppinmentDt(_Filter)
        Return Dt
    End Function
    ''' <summary>
    ''' All the visit serials in the list are sent in one call, and a single Boolean comes back for
    ''' the whole batch.
    ''' </summary>
    Public Function CancelDialysisSchedule(DV_SlnoArry As List(Of String)) As Boolean
        Dim Dialdal As New DialysisDAL
        Return Dialdal.CancelDialysisSchedule(DV_SlnoArry)
    End Function
    Public Function GetAppinmentSheduleForReportDt(Optional _Filter As String = "") As DataTable
        Dim Dialdal As New DialysisDAL
        Dim Dt As DataTable
        Dt = Dialdal.GetAppinmentSheduleForReportDt(_Filter)
        Return Dt
    End Function
    Public Function GetCommorbidities() As DataTable
        Dim Dialdal As New DialysisDAL
        Return Dialdal.GetCommorbidities()
    End Function

    Public Function GetPatientCommorbidities(ByVal PatientNo As String) As DataTable
        Dim Dialdal As New DialysisDAL
        Return Dialdal.GetPatientCommorbidities(PatientNo)
    End Function

    ''' <summary>
    ''' Unlike SaveDialysisPresc, this save takes no DialSlNo argument.
    ''' </summary>
    Public Function SaveIndependentDialysisPresc(ByVal OpconsultDTO As OpConsultDto, dialysisDTO As Dialysis, ByVal PageMode As String) As Boolean
        Dim dal As New DialysisDAL
        Return dal.SaveIndependentDialysisPresc(OpconsultDTO, dialysisDTO, PageMode)
    End Function

    ''' <summary>
    ''' Uses IPMedicineRequestDAL, which returns a string. Any result other than the exact text
    ''' "False" is reported as success.
    ''' </summary>
    Public Function SaveMedicineRequestForCommonPackage(ByVal IpMedReqMast As IPMedicineRequestDto, ByVal IpMedReqDetList As List(Of IPMedicineRequestDto)) As Boolean
        Dim DialysisDal As New IPMedicineRequestDAL
        Return DialysisDal.SaveMedicineRequestForCommonPackage(IpMedReqMast, IpMedReqDetList) <> "False"
    End Function

    ''' <summary>
    ''' Calls the same common-package save as the method above, so the two methods behave the same.
    ''' </summary>
    Public Function SaveMedicineRequest(ByVal _IpMedReqMast As IPMedicineRequestDto, ByVal _IpMedReqDetList As List(Of IPMedicineRequestDto)) As Boolean
        Dim ConsDal As New IPMedicineRequestDAL
        Return ConsDal.SaveMedicineRequestForCommonPackage(_IpMedReqMast, _IpMedReqDetList) <> "False"
    End Function

    Public Function GetMedReqMasterDetailsFromDialysis(ByVal Pt_NO As String, ByVal MH_CODE As String) As DataTable
        Dim Dialsydal As New DialysisDAL
        Return Dialsydal.GetMedReqMasterDetailsFromDialysis(Pt_NO, MH_CODE)
    End Function

    ''' <summary>
    ''' The reminder SMS text and the day count are forwarded alongside the parameter DTO in one
    ''' save call.
    ''' </summary>
    Public Function SaveDialysisParameter(ByVal DialysisparamDTo As DialysiParameterSettings, ByVal ReminderSms As String, ByVal SmsDays As Integer) As Boolean
        Dim DialsyDal As New DialysisDAL
        Return DialsyDal.SaveDialysisParameter(DialysisparamDTo, ReminderSms, SmsDays)

    End Function

    Public Function GetVitalsRange() As DataTable
        Dim Dialsydal As New DialysisDAL
        Dim dt As DataTable
        dt = Dialsydal.GetVitalsRange
        Return dt
    End Function

    ''' <summary>
    ''' Both SearchVal and Type default to empty. The new DataTable made here is replaced by the
    ''' data layer's result.
    ''' </summary>
    Public Function GetOutlets(Optional ByVal SearchVal As String = "", Optional Type As String = "") As DataTable
        Dim dt As New DataTable
        Dim Dal As New DialysisDAL
        dt = Dal.GetOutlets(SearchVal, Type)
        Return dt
    End Function

    Public Function GetSavedDialysateData(DvSlno As String, PtNo As String) As DataTable
        Dim dt As New DataTable
        Dim DialDal As New DialysisDAL
        dt = DialDal.GetSavedDialysateData(DvSlno, PtNo)
        Return dt
    End Function
    Public Function GetDialysisParams(ByVal HoCode As String) As DataTable

        Dim DialDal As New DialysisDAL
        Return DialDal.GetDialysisParams(HoCode)
    End Function

    ''' <summary>
    ''' The only Shared member, so it can be called without a DialysisBLL instance. It still creates
    ''' its own data-access object.
    ''' </summary>
    Public Shared Function GetDiagnosis(ByVal PtNo As String, ByVal IpNo As String) As DataTable

        Dim DialDal As New DialysisDAL
        Return DialDal.GetDiagnosis(PtNo, IpNo)
    End Function

    ''' <summary>
    ''' Only the DTO is forwarded. Which of its contact fields get written is decided by the data
    ''' layer.
    ''' </summary>
    Public Function UpdateContactInfo(ByVal _DialDTO As DialAppoinment) As Boolean
        Dim DialDal As DialysisDAL
        DialDal = New DialysisDAL()
        Return DialDal.UpdateContactInfo(_DialDTO)
    End Function

    ''' <summary>
    ''' Returns the data layer's rows for the patient and date as a table. The clash logic of
    ''' CheckDialTimeExists is not applied here.
    ''' </summary>
    Public Function CheckAppointmentDuplication(ByVal PtNo As String, ByVal AppDate As Date) As DataTable
        Dim DialDal As DialysisDAL
        DialDal = New DialysisDal
        Return DialDal.CheckAppointmentDuplication(PtNo, AppDate)
    End Function
    ''' <summary>
    ''' Returns the Integer produced by the data layer for the patient, unchanged.
    ''' </summary>
    Public Function GetDialysisSchedule(ByVal ptNo As String) As Integer

        Dim DialDAL As DialysisDAL
        DialDAL = New DialysisDAL
        Return DialDAL.GetDialysisSchedule(ptNo)

    End Function
    ''' <summary>
    ''' dpSlno is optional and defaults to empty. The three values go to the data layer's status
    ''' query, whose Integer is returned.
    ''' </summary>
    Public Function GetDialysisScheduleStatus(ByVal ptNo As String, ByVal opnKey As Long, Optional ByVal dpSlno As String = "") As Integer
        Dim DialDal As DialysisDAL
        DialDal = New DialysisDAL
        Return DialDal.GetDialysisScheduleStatus(ptNo, opnKey, dpSlno)
    End Function

    Public Function GetDialyzerBrand(Optional ByVal SearchString As String = "") As DataTable
        Dim Dialdal As New DialysisDAL
        Dim Dt As DataTable
        Dt = Dialdal.GetDialyzerBrand(SearchString)
        Return Dt
    End Function
    Public Function GetPreviousDialysisDetails(ByVal ptNo As String) As DataTable
        Dim DialDal As New DialysisDAL()
        Dim dt As DataTable
        dt = DialDal.GetPreviousDialysisDetails(ptNo)
        Return dt
    End Function
    ''' <summary>
    ''' Returns the Integer status that the data layer computes for the patient and the selected
    ''' date.
    ''' </summary>
    Public Function GetStatusForDialysisDetails(ByVal ptNo As String, ByVal selDate As Date) As Integer
        Dim DialDal As New DialysisDAL()
        Return DialDal.GetStatusForDialysisDetails(ptNo, selDate)
    End Function
    ''' <summary>
    ''' Unlike GetOutlets above, this lookup needs an mhcode, with an optional search text on top.
    ''' </summary>
    Public Function GetOutlet(ByVal mhcode As String, Optional ByVal searchVal As String = "") As DataTable
        Dim SDal As New DialysisDAL()
        Dim dt As DataTable
        dt = SDal.GetOutlet(mhcode, searchVal)
        Return dt
    End Function


End Class
