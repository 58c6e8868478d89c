' Forwards outpatient operations to OutPatientDAL: patient lists, empanelled admission, progress,
' discharge and cancellation, patient messages, chart requests, doctor sessions and leave,
' insurance queries, TV display, audit logs and consultation stops. Each method builds its own
' OutPatientDAL and returns its result unchanged, so the class holds no fields and calls need no
' fixed order. Only GetOutPatientList adds logic: the ERList flag decides which DAL overload is
' called. Lists come back as DataTable, saves as Boolean, and single lookups as String.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core


Public Class OutPatientBLL


    ''' <summary>
    ''' ERList controls how many arguments reach the data layer, and TriageCat is forwarded only
    ''' when ERList is "Y".
    ''' </summary>
    Public Function GetOutPatientList(ByVal DoCode As String, ByVal FromDate As DateTime,
                                      ByVal ToDate As DateTime, Optional ByVal UserCode As String = "",
                                      Optional ByVal PageCallFrm As String = "", Optional ByVal ERList As String = "",
                                      Optional ByVal TriageCat As String = "") As DataTable
        Dim OutPatientDAL As New SqlDataLayer.OutPatientDAL

        ' Worked example: ERList "Y" with TriageCat "2" sends all seven arguments. ERList "OB"
        ' with the same TriageCat sends six and drops TriageCat. ERList "" (the default) or "N"
        ' sends five and drops both.
        If ERList = "Y" Then
            Return OutPatientDAL.GetOutPatientList(DoCode, FromDate, ToDate, UserCode, PageCallFrm, ERList, TriageCat)
        ElseIf ERList = "OB" Then
            Return OutPatientDAL.GetOutPatientList(DoCode, FromDate, ToDate, UserCode, PageCallFrm, ERList)
        Else
            ' Every ERList value other than "Y" or "OB", including Nothing, ends up here, so
            ' ERList and TriageCat are not passed at all.
            Return OutPatientDAL.GetOutPatientList(DoCode, FromDate, ToDate, UserCode, PageCallFrm)
        End If


    End Function
    ''' <summary>
    ''' Same parameter shape as GetOutPatientList but with no branching: UserCode and PageCallFrm
    ''' default to "" and are always forwarded.
    ''' </summary>
    Public Function GetEmpanelledRequestList(ByVal DoCode As String, ByVal FromDate As DateTime,
                                      ByVal ToDate As DateTime, Optional ByVal UserCode As String = "",
                                      Optional ByVal PageCallFrm As String = "") As DataTable
        Dim OutPatientDAL As New SqlDataLayer.OutPatientDAL


        Return OutPatientDAL.GetEmpanelledRequestList(DoCode, FromDate, ToDate, UserCode, PageCallFrm)

    End Function


    ''' <summary>
    ''' Uses a temporary OutPatientDAL that is not stored. Both keys pass through unchecked.
    ''' </summary>
    Public Function PatientGetCreditLimit(ByVal PatientNo As String, ByVal CustomerCode As String) As DataTable
        Return New OutPatientDAL().PatientGetCreditLimit(PatientNo, CustomerCode)
    End Function


    ''' <summary>
    ''' Takes the same arguments as GetEmpanelledRequestList and forwards them all, with empty
    ''' strings for omitted optionals.
    ''' </summary>
    Public Function GetEmpanelledAdmitList(ByVal DoCode As String, ByVal FromDate As DateTime,
                                       ByVal ToDate As DateTime, Optional ByVal UserCode As String = "",
                                       Optional ByVal PageCallFrm As String = "") As DataTable
        Dim OutPatientDAL As New SqlDataLayer.OutPatientDAL


        Return OutPatientDAL.GetEmpanelledAdmitList(DoCode, FromDate, ToDate, UserCode, PageCallFrm)

    End Function


    ''' <summary>
    ''' The date range comes first here, unlike the other list methods where DoCode leads. filter
    ''' and DoCode default to "".
    ''' </summary>
    Public Function GetOutPatientFDList(ByVal FromDate As DateTime,
                                      ByVal ToDate As DateTime, Optional ByVal filter As String = "",
                                      Optional ByVal DoCode As String = "") As DataTable
        Dim OutPatientDAL As New SqlDataLayer.OutPatientDAL

        Return OutPatientDAL.GetOutPatientFDList(FromDate, ToDate, filter, DoCode)
    End Function

    ''' <summary>
    ''' sFilterConditions defaults to "" and is passed on as given.
    ''' </summary>
    Public Function GetPatietDetWithBlockMsg(ByVal _Pt_No As String, Optional ByVal sFilterConditions As String = "") As DataTable
        Dim OutPatientDAL As New SqlDataLayer.OutPatientDAL
        Return OutPatientDAL.GetPatietDetWithBlockMsg(_Pt_No, sFilterConditions)
    End Function


    ''' <summary>
    ''' The local is named PatientRegDAL but holds an OutPatientDAL. The ApplogDto and the message
    ''' DTO are forwarded together in a single call.
    ''' </summary>
    Public Function SavePatientMessage(ByVal _AppLogDto As ApplogDto, ByVal PTDTO As PatientMessage) As Boolean
        Dim PatientRegDAL As New SqlDataLayer.OutPatientDAL()

        Return PatientRegDAL.SavePatientMessage(_AppLogDto, PTDTO)
    End Function

    ''' <summary>
    ''' The whole chart-request list goes to the data layer in one call, and a single Boolean comes
    ''' back for it.
    ''' </summary>
    Public Function SaveChartRequest(ByVal _PTList As List(Of ChartRequestDto)) As Boolean
        Dim OutPatientDAL As New OutPatientDAL()
        Return OutPatientDAL.SaveChartRequest(_PTList)

    End Function

    ''' <summary>
    ''' Returns a DataTable for one patient number. Callers read the rows to learn the chart-out
    ''' state.
    ''' </summary>
    Public Function CheckChartOut(ByVal pt_no As String) As DataTable
        Dim OutPatientDAL As New OutPatientDAL()
        Return OutPatientDAL.CheckChartOut(pt_no)
    End Function

    ''' <summary>
    ''' Deletes by patient number alone, through a local named PatientRegDAL that holds an
    ''' OutPatientDAL.
    ''' </summary>
    Public Function DeletePatientMessage(ByVal _ptno As String) As Boolean
        Dim PatientRegDAL As New SqlDataLayer.OutPatientDAL()

        Return PatientRegDAL.DeletePatientMessage(_ptno)

    End Function

    ''' <summary>
    ''' _Filter defaults to "", so an unfiltered request still sends one argument.
    ''' </summary>
    Public Function getDocSession(Optional ByVal _Filter As String = "") As DataTable
        Dim PatientRegDAL As New SqlDataLayer.OutPatientDAL()
        Return PatientRegDAL.getDocSession(_Filter)
    End Function

    ''' <summary>
    ''' All four arguments are required: doctor, date range and hospital code.
    ''' </summary>
    Public Function GetAppointmentAsDt(ByVal sDoctorCode As String, ByVal dFromDate As DateTime, ByVal dToDate As DateTime,
                                       ByVal sHospitalCode As String) As DataTable

        Dim OutPatientDAL As New SqlDataLayer.OutPatientDAL
        Return OutPatientDAL.GetAppointmentAsDt(sDoctorCode, dFromDate, dToDate, sHospitalCode)

    End Function

    ''' <summary>
    ''' The leave list is forwarded whole, and one Boolean covers the entire list.
    ''' </summary>
    Public Function SaveDoctorLeave(ByVal DOCList As List(Of DoctorLeaveDto)) As Boolean
        Dim OutPatientDAL As New OutPatientDAL()
        Return OutPatientDAL.SaveDoctorLeave(DOCList)

    End Function

    ''' <summary>
    ''' Takes the same arguments as GetDocLeaveASDT but returns typed DoctorLeaveDto objects instead
    ''' of a DataTable.
    ''' </summary>
    Public Function GetDocLeave(ByVal _docCode As String, ByVal _FDate As DateTime, ByVal _ToDate As DateTime, ByVal MH_Code As String) As List(Of DoctorLeaveDto)
        Dim OutPatientDAL As New OutPatientDAL()
        Return OutPatientDAL.GetDocLeave(_docCode, _FDate, _ToDate, MH_Code)

    End Function

    ''' <summary>
    ''' The DataTable counterpart of GetDocLeave, with identical parameters.
    ''' </summary>
    Public Function GetDocLeaveASDT(ByVal _docCode As String, ByVal _FDate As DateTime, ByVal _ToDate As DateTime, ByVal MH_Code As String) As DataTable
        Dim OutPatientDAL As New OutPatientDAL()
        Return OutPatientDAL.GetDocLeaveASDT(_docCode, _FDate, _ToDate, MH_Code)

    End Function

    ''' <summary>
    ''' The empanelled save methods below (admit, progress notes, discharge and cancel) each take
    ''' one DTO and return the data layer's Boolean.
    ''' </summary>
    Public Function EmpanelledPatientAdmit(ByVal EmpanelledPatient As EmpanelledAdmitDto) As Boolean
        Dim OutPatientDAL As New OutPatientDAL()
        Return OutPatientDAL.EmpanelledPatientAdmit(EmpanelledPatient)

    End Function

    Public Function EmpanelledPatientProgressNotes(ByVal EmpanelledProgress As EmpanelledProgressDto) As Boolean
        Dim OutPatientDAL As New OutPatientDAL()
        Return OutPatientDAL.EmpanelledPatientProgressNotes(EmpanelledProgress)

    End Function
    ''' <summary>
    ''' EdSlno defaults to 0 as an Int64 and is forwarded even when omitted, so the data layer
    ''' always receives four arguments.
    ''' </summary>
    Public Function GetEmpanelledPatientProgressNotes(ByVal Ptno As String, ByVal EacSlno As String, ByVal DocCode As String, Optional ByVal EdSlno As Int64 = 0) As DataTable
        Dim OutPatientDAL As New OutPatientDAL()
        Return OutPatientDAL.GetEmpanelledPatientProgressNotes(Ptno, EacSlno, DocCode, EdSlno)

    End Function


    Public Function EmpanelledPatientDischarge(ByVal EmpanelledDischarge As EmpanelledDischargeDto) As Boolean
        Dim OutPatientDAL As New OutPatientDAL()
        Return OutPatientDAL.EmpanelledPatientDischarge(EmpanelledDischarge)

    End Function

    Public Function EmpanelledAdmissionCancel(ByVal _ExtAdmisionCancelDto As ExternalAdmissionCancel) As Boolean
        Dim OutPatientDAL As New OutPatientDAL()
        Return OutPatientDAL.EmpanelledAdmissionCancel(_ExtAdmisionCancelDto)

    End Function


    ''' <summary>
    ''' Keyed by patient and visit serial together. A patient number alone is not enough here.
    ''' </summary>
    Public Function GetPtInsuranceScheme(ByVal PtNo As String, ByVal VscSlno As String) As DataTable
        Dim OutPatientDAL As New OutPatientDAL()
        Return OutPatientDAL.GetPtInsuranceScheme(PtNo, VscSlno)

    End Function

    ''' <summary>
    ''' Returns a single String description for one scheme code.
    ''' </summary>
    Public Function GetPtInsuranceSchemeDesc(ByVal scCode As String) As String
        Dim OutPatientDAL As New OutPatientDAL()
        Return OutPatientDAL.GetPtInsuranceSchemeDesc(scCode)

    End Function


    ''' <summary>
    ''' CallFrom is required. DoCode and Type default to "" and are always forwarded.
    ''' </summary>
    Public Function GetInsuranceQuery(ByVal CallFrom As String, Optional ByVal DoCode As String = "", Optional ByVal Type As String = "") As DataTable
        Dim OutPatientDAL As New OutPatientDAL()
        Return OutPatientDAL.GetInsuranceQuery(CallFrom, DoCode, Type)

    End Function


    ''' <summary>
    ''' Looks up by serial and patient number. CallFrom is passed through so the same data-layer
    ''' method can serve different callers.
    ''' </summary>
    Public Function GetQueryList(ByVal SLNO As String, ByVal ptNo As String, ByVal CallFrom As String) As DataTable
        Dim OutPatientDAL As New OutPatientDAL()
        Return OutPatientDAL.GetQueryList(SLNO, ptNo, CallFrom)

    End Function

    ''' <summary>
    ''' FILES defaults to "", so a reply without attachments still passes five arguments.
    ''' </summary>
    Public Function SaveQueryList(ByVal SLNO As String, ByVal SEQ As String, ByVal REPLY As String, ByVal TYPE As String, Optional ByVal FILES As String = "") As Boolean
        Dim OutPatientDAL As New OutPatientDAL()
        Return OutPatientDAL.SaveQueryList(SLNO, SEQ, REPLY, TYPE, FILES)

    End Function

    ''' <summary>
    ''' Returns a String rather than a Boolean, exactly as the data layer produced it.
    ''' </summary>
    Public Function SendTVDisplay(ByVal ptno As String, ByVal ptname As String, ByVal token As String, ByVal GenderAge As String, ByVal DocSession As String) As String
        Dim OutPatientDAL As New OutPatientDAL()
        Return OutPatientDAL.SendTVDisplay(ptno, ptname, token, GenderAge, DocSession)
    End Function


    ''' <summary>
    ''' This method and GetVistDocSession take the same patient and visit-number pair and each
    ''' return a single String.
    ''' </summary>
    Public Function GetVisitSerialNo(ByVal ptno As String, ByVal VisitNo As String) As String
        Dim OutPatientDAL As New OutPatientDAL()
        Return OutPatientDAL.GetVisitSerialNo(ptno, VisitNo)
    End Function
    Public Function GetVistDocSession(ByVal ptno As String, ByVal VisitNo As String) As String
        Dim OutPatientDAL As New OutPatientDAL()
        Return OutPatientDAL.GetVistDocSession(ptno, VisitNo)
    End Function

    Public Function GetModule() As DataTable
        Dim OutPatientDAL As New OutPatientDAL()
        Return OutPatientDAL.GetModule()
    End Function

    ''' <summary>
    ''' The date range and _Filter are all required, and _Filter is passed as a raw string.
    ''' </summary>
    Public Function GetAuditLogReport(ByVal FDate As DateTime, ByVal TDate As DateTime, ByVal _Filter As String) As DataTable
        Dim OutPatientDAL As New SqlDataLayer.OutPatientDAL

        Return OutPatientDAL.GetAuditLogReport(FDate, TDate, _Filter)
    End Function

    ''' <summary>
    ''' consultDate is a String that defaults to "", not a Date, so no date conversion happens here.
    ''' </summary>
    Public Function GetStopConsultationDet(ByVal hospCode As String, Optional ByVal consultDate As String = "") As DataTable
        Dim OutPatientDAL As New SqlDataLayer.OutPatientDAL

        Return OutPatientDAL.GetStopConsultationDet(hospCode, consultDate)
    End Function

    ''' <summary>
    ''' Needs both the consultation serial and the user code. The Boolean reports the data layer's
    ''' outcome.
    ''' </summary>
    Public Function UpdateConsultationStop(ByVal slno As String, ByVal uscode As String) As Boolean
        Dim OutPatientDAL As New SqlDataLayer.OutPatientDAL

        Return OutPatientDAL.UpdateConsultationStop(slno, uscode)
    End Function


End Class
