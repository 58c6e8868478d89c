' Gives callers one entry point for the clinical application's list and lookup queries by handing
' each request to EMRAppDAL from the imported data layer namespace. Every method builds a fresh
' EMRAppDAL, passes its arguments through unchanged and in declaration order, and returns the
' DAL's DataTable or String result as it comes back, so no filtering, paging or validation happens
' here. The class has no fields, so calls share no state and need no particular order. Optional
' parameters supply the common defaults, chiefly a page size of 100 and page 1, and the DAL
' receives these whenever the caller omits them.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class EMRAppBLL


#Region "Doctor"
    ''' <summary>
    ''' Unlike the paged list methods below, this takes neither a user type nor a PageNumber, so the
    ''' DAL gets only user, hospital, ListCount and search term; omitted optional strings arrive as
    ''' empty strings, not Nothing.
    ''' </summary>
    Public Function GetHospitalList(ByVal sUserCode As String, Optional ByVal sHospitalCode As String = "", Optional ByVal ListCount As Integer = 100, Optional ByVal sSearchTerm As String = "") As DataTable
        Dim dtData As DataTable
        ' The DAL object is local to the call and dropped on return, so no method here depends on
        ' another having run first.
        Dim dalTemplate As New EMRAppDAL

        dtData = dalTemplate.GetHospitalList(sUserCode, sHospitalCode, ListCount, sSearchTerm)
        Return dtData
    End Function
    ''' <summary>
    ''' Besides the common paging arguments this forwards deparmentCode and doCode, both empty by
    ''' default, as the last two DAL arguments; a call such as GetDoctorList(u, t, h) reaches the
    ''' DAL as (u, t, h, 100, 1, "", "", "").
    ''' </summary>
    Public Function GetDoctorList(ByVal sUserCode As String, ByVal sUserType As String, ByVal sHospitalCode As String, Optional ByVal ListCount As Integer = 100, Optional ByVal PageNumber As Integer = 1, Optional ByVal sSearchTerm As String = "", Optional ByVal deparmentCode As String = "", Optional ByVal doCode As String = "") As DataTable
        Dim dtData As DataTable
        Dim dalTemplate As New EMRAppDAL

        dtData = dalTemplate.GetDoctorList(sUserCode, sUserType, sHospitalCode, ListCount, PageNumber, sSearchTerm, deparmentCode, doCode)
        Return dtData
    End Function
    ''' <summary>
    ''' GetNSList, GetDepartmentList and GetPatientTypeList share one signature and forward the same
    ''' six arguments, so a change to their paging defaults has to be made in all three to keep them
    ''' alike.
    ''' </summary>
    Public Function GetNSList(ByVal sUserCode As String, ByVal sUserType As String, ByVal sHospitalCode As String, Optional ByVal ListCount As Integer = 100, Optional ByVal PageNumber As Integer = 1, Optional ByVal sSearchTerm As String = "") As DataTable
        Dim dtData As DataTable
        Dim dalTemplate As New EMRAppDAL

        dtData = dalTemplate.GetNSList(sUserCode, sUserType, sHospitalCode, ListCount, PageNumber, sSearchTerm)
        Return dtData
    End Function
    Public Function GetDepartmentList(ByVal sUserCode As String, ByVal sUserType As String, ByVal sHospitalCode As String, Optional ByVal ListCount As Integer = 100, Optional ByVal PageNumber As Integer = 1, Optional ByVal sSearchTerm As String = "") As DataTable
        Dim dtData As DataTable
        Dim dalTemplate As New EMRAppDAL

        dtData = dalTemplate.GetDepartmentList(sUserCode, sUserType, sHospitalCode, ListCount, PageNumber, sSearchTerm)
        Return dtData
    End Function
    Public Function GetPatientTypeList(ByVal sUserCode As String, ByVal sUserType As String, ByVal sHospitalCode As String, Optional ByVal ListCount As Integer = 100, Optional ByVal PageNumber As Integer = 1, Optional ByVal sSearchTerm As String = "") As DataTable
        Dim dtData As DataTable
        Dim dalTemplate As New EMRAppDAL

        dtData = dalTemplate.GetPatientTypeList(sUserCode, sUserType, sHospitalCode, ListCount, PageNumber, sSearchTerm)
        Return dtData
    End Function
    ''' <summary>
    ''' MenuType defaults to an empty string and goes to the DAL ahead of the paging and search
    ''' arguments; GetMenuDetails further down reaches a different DAL method with the same first
    ''' five arguments but no paging or search.
    ''' </summary>
    Public Function GetAppMenu(ByVal ModuleCode As String, ByVal UserCode As String, ByVal HospitalCode As String, ByVal LoginType As String, Optional ByVal MenuType As String = "", Optional ByVal ListCount As Integer = 100, Optional ByVal PageNumber As Integer = 1, Optional ByVal sSearchTerm As String = "") As DataTable
        Dim dtData As DataTable
        Dim dalTemplate As New EMRAppDAL

        dtData = dalTemplate.GetAppMenu(ModuleCode, UserCode, HospitalCode, LoginType, MenuType, ListCount, PageNumber, sSearchTerm)
        Return dtData
    End Function


#End Region

#Region "Patient List     "
    ''' <summary>
    ''' Get All Inpatient List
    ''' </summary>
    ''' <param name="sUserCode"></param>
    ''' <param name="sHospitalCode"></param>
    ''' <param name="sDoCodes"></param>
    ''' <param name="sNsCodes"></param>
    ''' <param name="sDpCodes"></param>
    ''' <param name="sPtCodes"></param>
    ''' <param name="sPatientID">Patient ID / IP No </param>
    ''' <param name="sPatientName"></param>
    ''' <param name="ListCount"></param>
    ''' <param name="PageNumber"></param>
    ''' <param name="sSearchTerm"></param>
    ''' <param name="sOrderBy"></param>
    '''  <param name="sGroupBy">Group by field name</param> 
    ''' <returns></returns>
    Public Function GetInpatientList(ByVal sUserCode As String, ByVal sHospitalCode As String, Optional ByVal sDoCodes As String = "", Optional ByVal sNsCodes As String = "", Optional ByVal sDpCodes As String = "", Optional ByVal sPtCodes As String = "", Optional ByVal sPatientID As String = "", Optional ByVal sPatientName As String = "", Optional ByVal ListCount As Integer = 100, Optional ByVal PageNumber As Integer = 1, Optional ByVal sSearchTerm As String = "", Optional ByVal sGroupBy As String = "", Optional ByVal sOrderBy As String = "", Optional ByVal Dishours As Integer = 0, Optional ByVal refPatient As Boolean = False, Optional ByVal admitPatient As Boolean = False, Optional ByVal dischargedPatient As Boolean = False, Optional ByVal InsCode As String = "") As DataTable
        Dim dtData As DataTable

        Dim dalPatientList As New EMRAppDAL

        ' All eighteen arguments are forwarded positionally; with defaults, Dishours is 0, the
        ' three patient-state flags are False and InsCode is empty, so an unfiltered call sends
        ' the DAL zero hours and no state flag set.
        dtData = dalPatientList.GetInpatientList(sUserCode, sHospitalCode, sDoCodes, sNsCodes, sDpCodes, sPtCodes, sPatientID, sPatientName, ListCount, PageNumber, sSearchTerm, sGroupBy, sOrderBy, Dishours, refPatient, admitPatient, dischargedPatient, InsCode)

        Return dtData

    End Function

#End Region

#Region "Progress Notes"
    ''' <summary>
    ''' Unlike GetProgressNotes, this takes no NoteType, so the DAL is asked only by hospital, IpNo
    ''' and the paging and search arguments.
    ''' </summary>
    Public Function GetNurseNotes(ByVal HospitalCode As String, ByVal IpNo As String, Optional ByVal ListCount As Integer = 100, Optional ByVal PageNumber As Integer = 1, Optional ByVal sSearchTerm As String = "") As DataTable
        Dim dtData As DataTable
        Dim dalNote As New EMRAppDAL

        dtData = dalNote.GetNurseNotes(HospitalCode, IpNo, ListCount, PageNumber, sSearchTerm)
        Return dtData
    End Function
    ''' <summary>
    ''' NoteType is required and sits between IpNo and ListCount in both this signature and the DAL
    ''' call.
    ''' </summary>
    Public Function GetProgressNotes(ByVal HospitalCode As String, ByVal IpNo As String, ByVal NoteType As String, Optional ByVal ListCount As Integer = 100, Optional ByVal PageNumber As Integer = 1, Optional ByVal sSearchTerm As String = "") As DataTable
        Dim dtData As DataTable
        Dim dalNote As New EMRAppDAL

        dtData = dalNote.GetProgressNotes(HospitalCode, IpNo, NoteType, ListCount, PageNumber, sSearchTerm)
        Return dtData
    End Function
#End Region

    Public Function GetIcdDescriptionList(ByVal DoCode As String, ByVal IpNo As String, ByVal PtNo As String, Optional ByVal Favourites As Boolean = True, Optional ByVal ListCount As Integer = 100, Optional ByVal PageNumber As Integer = 1, Optional ByVal sIcdNameFilter As String = "", Optional ByVal sIcdCodeFilter As String = "", Optional ByVal ICD_Version As String = "", Optional ByVal OPIP As String = "", Optional ByVal EntryMode As String = "") As DataTable
        ' CType casts the DAL result to DataTable, so a Nothing result stays Nothing and a result
        ' of another type raises InvalidCastException; Favourites defaults to True, so callers
        ' wanting more than favourites must pass False explicitly.
        Return CType(New EMRAppDAL().GetIcdDescriptionList(DoCode, IpNo, PtNo, Favourites, ListCount, PageNumber, sIcdNameFilter, sIcdCodeFilter, ICD_Version, OPIP, EntryMode), DataTable)
    End Function

    Public Function GetInvestigationItems(ByVal InvestigationType As String, Optional ByVal DoCode As String = "", Optional ByVal SchemeCode As String = "", Optional ByVal RoomCode As String = "", Optional ByVal Insured As Boolean = False, Optional ByVal hospitalCode As String = "", Optional ByVal outletCode As String = "", Optional ByVal anyWhereSearch As String = "", Optional ByVal deptWiseProcedure As Boolean = False, Optional ByVal ConsultType As String = "I", Optional ByVal Favourite As Boolean = True, Optional ByVal SearchTerm As String = "", Optional ByVal ListCount As Integer = 100, Optional ByVal PageNumber As Integer = 1) As DataTable
        Return New EMRAppDAL().GetInvestigationItems(InvestigationType, DoCode, SchemeCode, RoomCode, Insured, hospitalCode, outletCode, anyWhereSearch, deptWiseProcedure, ConsultType, Favourite, SearchTerm, ListCount, PageNumber)
    End Function

    ''' <summary>
    ''' GetFrequencyCode and GetFrequencyQuantity both key on fmCode and return a single String,
    ''' while GetFrequencyDetails looks up by description text and returns rows.
    ''' </summary>
    Public Function GetFrequencyCode(ByVal fmCode As String) As String
        Return New EMRAppDAL().GetFrequencyCode(fmCode)
    End Function

    Public Function GetFrequencyDetails(ByVal freqDesc As String) As DataTable
        Return New EMRAppDAL().GetFrequencyDetails(freqDesc)
    End Function
    Public Function GetFrequencyQuantity(ByVal fmCode As String) As String
        Return New EMRAppDAL().GetFrequencyQuantity(fmCode)
    End Function

    Public Function GetSpecialCareItemList(Optional ByVal SearchTerm As String = "", Optional ByVal templatecode As String = "") As DataTable
        ' Both filters default to empty strings; the DAL result is cast with CType, as in
        ' GetIcdDescriptionList.
        Return CType(New EMRAppDAL().GetSpecialCareItemList(SearchTerm, templatecode), DataTable)
    End Function

    Public Function GetPatientLastVisitList(ByVal PatientId As String, Optional ByVal ListCount As Integer = 100, Optional ByVal PageNumber As Integer = 1) As DataTable
        ' PatientId is required; only the page size and page number are optional.
        Return New EMRAppDAL().GetPatientLastVisitList(PatientId, ListCount, PageNumber)
    End Function

    Public Function GetPatientBedInfoById(ByVal Ip_No As String) As DataTable
        Return New EMRAppDAL().GetPatientBedInfoById(Ip_No)
    End Function

    Public Function GetServiceTypeOfPatient(ByVal ipNo As String, ByVal serviceSlno As String) As String
        ' The same ipNo and serviceSlno pair is the key for both this String lookup and the
        ' DataTable from GetTaxDetailsForDoctor.
        Return New EMRAppDAL().GetServiceTypeOfPatient(ipNo, serviceSlno)
    End Function

    Public Function GetTaxDetailsForDoctor(ByVal ipNo As String, ByVal serviceSlno As String) As DataTable
        Return New EMRAppDAL().GetTaxDetailsForDoctor(ipNo, serviceSlno)
    End Function

    Public Function GetMenuDetails(ByVal ModuleCode As String, ByVal UserCode As String, ByVal HospitalCode As String, ByVal LoginType As String, Optional ByVal MenuType As String = "") As DataTable
        ' No paging arguments exist here, unlike GetAppMenu, so the DAL gets only the module,
        ' user, hospital, login type and MenuType.
        Return New EMRAppDAL().GetMenuDetails(ModuleCode, UserCode, HospitalCode, LoginType, MenuType)
    End Function
    Public Function GetProcedureQuantity(ByVal procedureCode As String, ByVal templateCode As String) As String
        Return New EMRAppDAL().GetProcedureQuantity(procedureCode, templateCode)
    End Function
    ''' <summary>
    ''' This and GetMultipleProcedureListByProDesc take the same seven arguments in the same order,
    ''' differ only in parameter names and the DAL method reached, and default every filter to empty
    ''' with 100 rows on page 1.
    ''' </summary>
    Public Function GetEquipmentProcedureListByProDesc(Optional ByVal ProcedureName As String = "", Optional ByVal ScCode As String = "", Optional ByVal RcCode As String = "", Optional Hoc_Code As String = "", Optional Ou_Code As String = "", Optional ByVal ListCount As Integer = 100, Optional ByVal PageNumber As Integer = 1) As DataTable
        Return CType(New EMRAppDAL().GetEquipmentProcedureListByProDesc(ProcedureName, ScCode, RcCode, Hoc_Code, Ou_Code, ListCount, PageNumber), DataTable)
    End Function

    Public Function GetMultipleProcedureListByProDesc(Optional ByVal ProcedureName As String = "", Optional ByVal ScCode As String = "", Optional ByVal RcCode As String = "", Optional Ho_Code As String = "", Optional Ou_code As String = "", Optional ByVal ListCount As Integer = 100, Optional ByVal PageNumber As Integer = 1) As DataTable
        Return CType(New EMRAppDAL().GetMultipleProcedureListByProDesc(ProcedureName, ScCode, RcCode, Ho_Code, Ou_code, ListCount, PageNumber), DataTable)
    End Function

    Public Function GetDoctorDetails(ByVal hospitalCode As String, ByVal doctorCode As String, ByVal userCode As String) As DataTable
        ' All three codes are required and forwarded in the order hospital, doctor, user.
        Return CType(New EMRAppDAL().GetDoctorDetails(hospitalCode, doctorCode, userCode), DataTable)
    End Function

    Public Function GetDischargeRequestList(ByVal hospitalCode As String, ByVal doctorCode As String, ByVal userCode As String, ByVal fromDate As String, ByVal toDate As String) As DataTable
        ' fromDate and toDate are Strings and are forwarded without parsing or range checks.
        Return CType(New EMRAppDAL().GetDischargeRequestList(hospitalCode, doctorCode, userCode, fromDate, toDate), DataTable)
    End Function

    ''' <summary>
    ''' An omitted VisitDate is DateTime.MinValue, because Nothing for a DateTime is its default
    ''' value, and that value is forwarded to the DAL like any other date.
    ''' </summary>
    Public Function GetReferenceItems(ByVal PtNo As String, ByVal hoCode As String, Optional ByVal DoCode As String = "", Optional VisitDate As DateTime = Nothing, Optional DeptCode As String = "", Optional ByVal Callfrom As String = "", Optional ByVal sVrqSlno As String = "", Optional ByVal IpNo As String = "") As DataTable
        Return CType(New EMRAppDAL().GetReferenceItems(PtNo, hoCode, DoCode, VisitDate, DeptCode, Callfrom, sVrqSlno, IpNo), DataTable)
    End Function
End Class
