' Forwards every CRM request from the screens above it to the data layer: user login, groups and
' sub-groups, agents, SLA policies, departments, holidays, business hours, request types, tickets
' and their notes and attachments, patient reports, dashboard counts, menus and rights. Each
' method makes one call to a CrmDAL method, mostly of the same name, and returns that result
' unchanged as a DataTable, Boolean, String or Integer. There is no validation, caching or
' combining of calls here. All methods except GetUserMenuData go through the one CrmDAL held in a
' field. Any ordering, such as checking for a duplicate before saving, is left to the caller.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class CrmBLL
    ''' <summary>
    ''' Created together with each CrmBLL and reused by the forwarding methods below, so one
    ''' business object reaches the data layer through a single CrmDAL instance for its whole
    ''' lifetime.
    ''' </summary>
    Private _crmdal As New CrmDAL
    ''' <summary>
    ''' User name and password are passed through untouched, and the UserProfileDto the DAL builds
    ''' goes back as is, including whatever it returns when the credentials do not match.
    ''' </summary>
    Public Function ValidateUser(ByVal UserName As String, ByVal Password As String) As UserProfileDto
        Return _crmdal.ValidateUser(UserName, Password)
    End Function
    Public Function GetSubGroups() As DataTable
        Return _crmdal.GetSubGroups()
    End Function
    Public Function GetGroups() As DataTable
        Return _crmdal.GetGroups()
    End Function
    ''' <summary>
    ''' SGCODE defaults to 0, and that 0 is forwarded unchanged; this layer gives it no meaning, so
    ''' what a 0 selects is decided by the DAL. The same holds for the other optional SGCODE and
    ''' slno lookups below.
    ''' </summary>
    Public Function GetMappedAgents(Optional ByVal SGCODE As Integer = 0) As DataTable
        Return _crmdal.GetMappedAgents(SGCODE)
    End Function
    Public Function Getissue() As DataTable
        Return _crmdal.Getissue()
    End Function
    ''' <summary>
    ''' GetAgents and LoadAgents both call CrmDAL.GetAgents with the search text, so for the same
    ''' input they return the same table; the empty-string default is forwarded as is.
    ''' </summary>
    Public Function GetAgents(Optional ByVal SearchVal As String = "") As DataTable
        Return _crmdal.GetAgents(SearchVal)
    End Function
    ''' <summary>
    ''' The Boolean is the DAL's save result, passed back unchanged. No duplicate check runs here:
    ''' CheckingGroupDuplication is a separate call that the caller makes before saving.
    ''' </summary>
    Public Function SaveCRMSubGroups(ByVal _crmGroups As CrmSubGroups) As Boolean
        Return _crmdal.SaveCRMSubGroups(_crmGroups)
    End Function
    Public Function GetMappedissues(Optional ByVal SGCODE As Integer = 0) As DataTable
        Return _crmdal.GetMappedissues(SGCODE)
    End Function
    Public Function GetEscaltionAgents(Optional ByVal SGCODE As Integer = 0) As DataTable
        Return _crmdal.GetEscaltionAgents(SGCODE)
    End Function
    Public Function GetGroupDetails(Optional ByVal SGCODE As Integer = 0) As DataTable
        Return _crmdal.GetGroupDetails(SGCODE)
    End Function
    Public Function GetSLAPolicies(Optional ByVal SGCODE As Integer = 0) As DataTable
        Return _crmdal.GetSLAPolicies(SGCODE)
    End Function

    ''' <summary>
    ''' Returns the matching rows rather than a yes or no, so the caller decides from the row count
    ''' whether the group already exists.
    ''' </summary>
    Public Function CheckingGroupDuplication(group As String, dept As String) As DataTable
        Return _crmdal.CheckingGroupDuplication(group, dept)
    End Function
    Public Function GetSLAPolicyMast(Optional ByVal slno As Integer = 0) As DataTable
        Return _crmdal.GetSLAPolicyMast(slno)
    End Function
    ''' <summary>
    ''' The policy object is taken ByRef, unlike the other save methods here, and the caller's
    ''' variable is what is handed on to the DAL.
    ''' </summary>
    Public Function SaveSLAPolicy(ByRef _crmSLAPolicy As crmSLAPolicy) As Boolean
        Return _crmdal.SaveSLAPolicy(_crmSLAPolicy)
    End Function
    Public Function GetPriority() As DataTable
        Return _crmdal.GetPriority()
    End Function
    Public Function GetSLAPOlicyDtl(Optional ByVal slno As Integer = 0) As DataTable
        Return _crmdal.GetSLAPOlicyDtl(slno)
    End Function
    Public Function GetBusinessHrs() As DataTable
        Return _crmdal.GetBusinessHrs()
    End Function

    ''' <summary>
    ''' As with groups, the caller reads the returned rows to decide whether the policy name is
    ''' already in use.
    ''' </summary>
    Public Function CheckingPolicyDuplication(policy As String) As DataTable
        Return _crmdal.CheckingPolicyDuplication(policy)
    End Function
    Public Function LoadIssueDetails(Optional ByVal slno As Integer = 0) As DataTable
        Return _crmdal.LoadIssueDetails(slno)
    End Function
    Public Function SaveCRMIssue(ByVal _CrmIssue As CrmIssue) As Boolean
        Return _crmdal.SaveCRMIssue(_CrmIssue)
    End Function
    ''' <summary>
    ''' The whole CrmDepatmentsDto goes to the DAL, which picks the fields it filters on. The same
    ''' DTO type drives GetDepartmentsDetails and SaveDepartments.
    ''' </summary>
    Public Function GetDepartments(ByVal _department As CrmDepatmentsDto) As DataTable
        Return _crmdal.GetDepartments(_department)
    End Function
    Public Function SaveDepartments(ByVal _department As CrmDepatmentsDto) As Boolean
        ' Forwards to CrmDAL.SaveDepartment, in the singular, not to a method with this name.
        Return _crmdal.SaveDepartment(_department)
    End Function
    Public Function GetDepartmentsDetails(ByVal _department As CrmDepatmentsDto) As DataTable
        Return _crmdal.GetDepartmentsDetails(_department)
    End Function
    ''' <summary>
    ''' GetHoliday, GetHolidayDetails and SaveHoliday map onto the plural DAL methods GetHolidays,
    ''' GetHolidaysDetails and SaveHolidays.
    ''' </summary>
    Public Function GetHoliday(ByVal _holiday As CrmHolidayDto) As DataTable
        Return _crmdal.GetHolidays(_holiday)
    End Function
    Public Function GetHolidayDetails(ByVal _holiday As CrmHolidayDto) As DataTable
        Return _crmdal.GetHolidaysDetails(_holiday)
    End Function
    Public Function SaveHoliday(ByVal _holiday As CrmHolidayDto) As Boolean
        Return _crmdal.SaveHolidays(_holiday)
    End Function
    Public Function GetPatientinformation(ByVal pt_no As String) As DataTable
        Return _crmdal.GetPatientinformation(pt_no)
    End Function
    ''' <summary>
    ''' Only the serial number is exposed. The DAL's second argument is always an empty string, so
    ''' callers of this class cannot set it.
    ''' </summary>
    Public Function LoadAgentsDetails(Optional ByVal slno As Integer = 0) As DataTable
        Return _crmdal.LoadAgentsDetails(slno, "")
    End Function
    ''' <summary>
    ''' Same DAL call as GetAgents above, kept under a second name.
    ''' </summary>
    Public Function LoadAgents(Optional ByVal SearchVal As String = "") As DataTable
        Return _crmdal.GetAgents(SearchVal)
    End Function
    Public Function LoadGroups(Optional ByVal SearchVal As String = "") As DataTable
        Return _crmdal.LoadGroups(SearchVal)
    End Function
    ''' <summary>
    ''' Saving and deleting an agent mapping take the same DTO type; which of its fields identify
    ''' the row to remove is decided in the DAL.
    ''' </summary>
    Public Function SaveCRMAgentMapping(ByVal _crmAgentMapping As CRMAgentsMappingDto) As Boolean
        Return _crmdal.SaveCRMAgentMapping(_crmAgentMapping)
    End Function
    Public Function DelCRMAgentMapping(ByVal _crmAgentMapping As CRMAgentsMappingDto) As Boolean
        Return _crmdal.DelCRMAgentMapping(_crmAgentMapping)
    End Function
    ''' <summary>
    ''' PTNO and MHCode both default to empty strings, which are forwarded unchanged. The other
    ''' PT_NO and MHCode patient lookups below follow the same pattern.
    ''' </summary>
    Public Function LoadPatientVisitDetails(Optional ByVal PTNO As String = "", Optional ByVal MHCode As String = "") As DataTable
        Return _crmdal.LoadPatientVisitDetails(PTNO, MHCode)
    End Function

    ''' <summary>
    ''' Unlike the neighbouring patient lookups, the patient number is required here and only MHCode
    ''' is optional.
    ''' </summary>
    Public Function LabortortTatReportData(ByVal PTNO As String, Optional ByVal MHCode As String = "") As DataTable
        Return _crmdal.LabortortTatReportData(PTNO, MHCode)
    End Function

    Public Function LoadPendingBills(Optional ByVal PT_NO As String = "", Optional ByVal MHCode As String = "") As DataTable
        Return _crmdal.LoadPendingBills(PT_NO, MHCode)
    End Function
    Public Function SaveBusinesHours(ByVal _CrmBusHrs As CrmBusinessHoursDto) As Boolean
        Return _crmdal.SaveBusinesHours(_CrmBusHrs)
    End Function
    Public Function GetBillDetails(ByVal pat_no As String, ByVal ReportType As String) As DataTable
        Return _crmdal.GetBillDetails(pat_no, ReportType)
    End Function
    Public Function FillTestDetails(ByVal BillNo As String) As DataTable
        Return _crmdal.FillTestDetails(BillNo)
    End Function
    ''' <summary>
    ''' BillNo has no As clause, so it is typed Object and the caller's value reaches the DAL
    ''' without any conversion in this method.
    ''' </summary>
    Public Function FillRadiologyDetails(ByVal BillNo) As DataTable
        Return _crmdal.FillRadiologyDetails(BillNo)
    End Function
    Public Function GetBusinessHoursList() As DataTable
        Return _crmdal.GetBusinessHoursList()
    End Function
    Public Function GetBusinessHoursBySlNo(ByVal SlNo As Integer) As DataTable
        Return _crmdal.GetBusinessHoursBySlNo(SlNo)
    End Function
    Public Function LoadInsuranceApproval(Optional ByVal PT_NO As String = "", Optional ByVal MHCode As String = "") As DataTable
        Return _crmdal.LoadInsuranceApproval(PT_NO, MHCode)
    End Function

    Public Function GetPatientInsuranceInormation(ByVal ptno As String) As DataTable
        Return _crmdal.GetPatientInsuranceInormation(ptno)
    End Function

    Public Function GetInsuranceHistory(Optional ByVal PT_NO As String = "", Optional ByVal MHCode As String = "") As DataTable
        Return _crmdal.GetInsuranceHistory(PT_NO, MHCode)
    End Function

    ''' <summary>
    ''' The date range comes first and is forwarded in the same order, followed by the optional
    ''' patient and MHCode filters.
    ''' </summary>
    Public Function GetPatientWiseItemAnalysis(ByVal Fdate As Date, ByVal tdate As Date, Optional ByVal PT_NO As String = "", Optional ByVal MHCode As String = "") As DataTable
        Return _crmdal.GetPatientWiseItemAnalysis(Fdate, tdate, PT_NO, MHCode)
    End Function
    Public Function gethispath() As DataTable
        Return _crmdal.gethispath()
    End Function

    Public Function SaveTask(ByVal _dashboard As CrmDashBoard) As Boolean
        Return _crmdal.SaveTask(_dashboard)
    End Function

    Public Function GetTaskDetails(ByVal _dashboard As CrmDashBoard) As DataTable
        Return _crmdal.GetTaskDetails(_dashboard)
    End Function

    ''' <summary>
    ''' The dates here are ordered todate, then fromdate, and forwarded in that order. For example,
    ''' a call with (pt, 31 Jan, 1 Jan) gives 31 Jan as todate. VisitWiseBillingReport below takes
    ''' them the other way round.
    ''' </summary>
    Public Function getAllDoctordrsOrdering(ByVal ptno As String, ByVal todate As Date, ByVal fromdate As Date, Optional ByVal MHCode As String = "") As DataTable
        Return _crmdal.getAllDoctordrsOrdering(ptno, todate, fromdate, MHCode)
    End Function

    Public Function GetPatientDetails(ByVal Ptno As String) As DataTable
        Return _crmdal.GetPatientDetails(Ptno)
    End Function

    ''' <summary>
    ''' Dates are ordered fromdate, then todate, the reverse of getAllDoctordrsOrdering.
    ''' </summary>
    Public Function VisitWiseBillingReport(ByVal ptno As String, ByVal fromdate As Date, ByVal todate As Date, Optional ByVal MHCode As String = "") As DataTable
        Return _crmdal.VisitWiseBillingReport(ptno, fromdate, todate, MHCode)
    End Function

    Public Function GetCountDetails() As DataTable
        Return _crmdal.GetCountDetails()
    End Function

    ''' <summary>
    ''' The serial number is a String here, where most other slno lookups take an Integer with a
    ''' default of 0.
    ''' </summary>
    Public Function LoadRqstTypeDetails(Optional ByVal slno As String = "") As DataTable
        Return _crmdal.LoadRqstTypeDetails(slno)
    End Function

    Public Function SaveCRMRqstType(ByVal _CrmRqst As CrnRqstType) As Boolean
        Return _crmdal.SaveCRMRqstType(_CrmRqst)
    End Function

    Public Function CheckingRqstTypeDuplication(Request As String) As DataTable
        Return _crmdal.CheckingRqstTypeDuplication(Request)
    End Function
    Public Function GetSourceOfInfo() As DataTable
        Return _crmdal.GetSourceOfInfo()
    End Function
    Public Function GetRequestTypes() As DataTable
        Return _crmdal.GetRequestTypes()
    End Function

    Public Function GetCrmAgents(Optional ByVal GroupCode As Integer = 0) As DataTable
        Return _crmdal.GetCrmAgents(GroupCode)
    End Function
    Public Function GetCrmStatus() As DataTable
        Return _crmdal.GetCrmStatus()
    End Function
    Public Function GetLastVisitByPtID(ByVal PatId As String) As DataTable
        Return _crmdal.GetLastVisitByPtID(PatId)
    End Function


    ''' <summary>
    ''' slno defaults to an empty string and is passed to the DAL together with the ticket. What an
    ''' empty versus a filled slno means for the save is decided there.
    ''' </summary>
    Public Function SaveTickets(_ticket As CrmTickets, Optional ByVal slno As String = "") As Boolean
        Return _crmdal.SaveTickets(_ticket, slno)
    End Function

    ''' <summary>
    ''' All three filters are optional empty strings, forwarded unchanged, so a call with no
    ''' arguments sends three empty strings.
    ''' </summary>
    Public Function GetTicketDetails(Optional ByVal UserCode As String = "", Optional ByVal TicketSlNo As String = "", Optional ByVal filter As String = "") As DataTable
        Return _crmdal.GetTicketDetails(UserCode, TicketSlNo, filter)
    End Function

    Public Function GetCrmNatureOfIssueByGroupCode(ByVal GroupCode As Integer) As DataTable
        Return _crmdal.GetCrmNatureOfIssueByGroupCode(GroupCode)
    End Function

    ''' <summary>
    ''' Returns a String from the DAL rather than a table.
    ''' </summary>
    Public Function GetIPPatient(ByVal PtNo As String) As String
        Return _crmdal.GetIPPatient(PtNo)
    End Function

    ''' <summary>
    ''' Omitting VisitDate gives Date's Nothing, which is DateTime.MinValue (1 Jan 0001 00:00), and
    ''' that value is forwarded. The DAL therefore cannot tell an omitted date from an explicit
    ''' MinValue.
    ''' </summary>
    Public Function GetVisitKey(ByVal _PatNo As String, Optional ByVal VisitDate As Date = Nothing) As String
        Return _crmdal.GetVisitKey(_PatNo, VisitDate)
    End Function

    Public Function SaveTicketNotes(_ticketNotes As CrmTicketNotes) As Boolean
        Return _crmdal.SaveTicketNotes(_ticketNotes)
    End Function

    ''' <summary>
    ''' _NoteSlno defaults to 0 and is forwarded with the ticket serial number.
    ''' </summary>
    Public Function GetTicketNotes(ByVal _TicketSlNo As String, Optional _NoteSlno As Integer = 0) As DataTable
        Return _crmdal.GetTicketNotes(_TicketSlNo, _NoteSlno)
    End Function

    ''' <summary>
    ''' Status update, cancel and pickup each take a CrmTickets object and make one DAL call. This
    ''' layer does not read the ticket's current state before the change.
    ''' </summary>
    Public Function UpdateTicketStaus(_ticket As CrmTickets) As Boolean
        Return _crmdal.UpdateTicketStaus(_ticket)
    End Function

    Public Function GetDepartmentsByGroupId(ByVal GroupCode As String) As DataTable
        Return _crmdal.GetDepartmentsByGroupId(GroupCode)
    End Function

    Public Function CancelTicket(_ticket As CrmTickets) As Boolean
        Return _crmdal.CancelTicket(_ticket)
    End Function

    Public Function CancelTicketNotes(_ticketNotes As CrmTicketNotes) As Boolean
        Return _crmdal.CancelTicketNotes(_ticketNotes)
    End Function

    Public Function PickupTicket(_ticket As CrmTickets) As Boolean
        Return _crmdal.PickupTicket(_ticket)
    End Function
    ''' <summary>
    ''' Returns a String. The DAL methods here are called without parentheses, which VB allows for
    ''' calls that take no arguments.
    ''' </summary>
    Public Function GetTotalCount() As String
        Return _crmdal.GetTotalCount
    End Function
    Public Function getTicketCountToday() As DataTable
        Return _crmdal.getTicketCountToday
    End Function
    Public Function GetOPVisitDetails() As DataTable
        Return _crmdal.GetOPVisitDetails
    End Function
    ''' <summary>
    ''' Returns a String, while the OP counterpart above returns a DataTable.
    ''' </summary>
    Public Function GetIPVisitDetails() As String
        Return _crmdal.GetIPVisitDetails
    End Function

    ''' <summary>
    ''' Passes back the String that the DAL's insert produces.
    ''' </summary>
    Public Function InsertAttachment(ByVal CRMAttachDto As crmTicketAttachments) As String
        Return _crmdal.InsertAttachment(CRMAttachDto)
    End Function
    Public Function GetUploadedData(ByVal slno As String) As DataTable
        Return _crmdal.GetUploadedData(slno)
    End Function
    ''' <summary>
    ''' Passes back the DAL's Integer result unchanged.
    ''' </summary>
    Public Function DeleteImage(ByVal CA_SLNO As String, ByVal imageName As String) As Integer
        Return _crmdal.DeleteImage(CA_SLNO, imageName)
    End Function
    Public Function GetCRMTasks(ByVal FromDt As DateTime, ByVal ToDt As DateTime, ByVal UserCode As String) As DataTable
        Return _crmdal.GetCRMTasks(FromDt, ToDt, UserCode)
    End Function
    ''' <summary>
    ''' Both dates default to Nothing, which is DateTime.MinValue. An omitted range therefore
    ''' reaches the DAL as 1 Jan 0001 for both ends, together with empty user, filter and type
    ''' strings.
    ''' </summary>
    Public Function GetTicketDetailsReports(Optional ByVal FromDate As DateTime = Nothing, Optional ByVal ToDate As DateTime = Nothing, Optional ByVal UserCode As String = "", Optional ByVal _filter As String = "", Optional ByVal _type As String = "") As DataTable
        Return _crmdal.GetTicketDetailsReports(FromDate, ToDate, UserCode, _filter, _type)
    End Function
    Public Function GetTicketTaskDetails(ByVal FromDt As DateTime, ByVal ToDt As DateTime, Optional ByVal UserCode As String = "", Optional ByVal Type As String = "") As DataTable
        Return _crmdal.GetTicketTaskDetails(FromDt, ToDt, UserCode, Type)
    End Function

    Public Function Getddl(ByVal type As String) As DataTable
        Return _crmdal.Getddl(type)
    End Function
    Public Function getUserGroups() As DataTable
        Return _crmdal.getUserGroups
    End Function
    Public Function getTopMenu(ByVal moduleCode As String) As DataTable
        Return _crmdal.getTopMenu(moduleCode)
    End Function
    ''' <summary>
    ''' The Single and AllAgents variants differ only in the Agent argument; both forward the date
    ''' range unchanged.
    ''' </summary>
    Public Function GetStatusCountSingle(ByVal DFromDate As DateTime, ByVal DToDate As DateTime, ByVal Agent As String) As DataTable
        Return _crmdal.GetStatusCountSingle(DFromDate, DToDate, Agent)
    End Function
    Public Function GetStatusCountAllAgents(ByVal DFromDate As DateTime, ByVal DToDate As DateTime) As DataTable
        Return _crmdal.GetStatusCountAllAgents(DFromDate, DToDate)
    End Function
    Public Function GetAgentIssueGraphDtl(ByVal DFromDate As DateTime, ByVal DToDate As DateTime, ByVal Agent As String) As DataTable
        Return _crmdal.GetAgentIssueGraphDtl(DFromDate, DToDate, Agent)
    End Function

    Public Function GetAgentDeptWise(ByVal DFromDate As DateTime, ByVal DToDate As DateTime, ByVal Agent As String) As DataTable
        Return _crmdal.GetAgentDeptWise(DFromDate, DToDate, Agent)
    End Function
    Public Function GetAgentGroupdetl(ByVal DFromDate As DateTime, ByVal DToDate As DateTime, ByVal Agent As String) As DataTable
        Return _crmdal.GetAgentGroupdetl(DFromDate, DToDate, Agent)
    End Function
    Public Function GetDeptGraphAll(ByVal DFromDt As DateTime, ByVal DToDt As DateTime) As DataTable
        Return _crmdal.GetDeptGraphAll(DFromDt, DToDt)
    End Function

    ''' <summary>
    ''' Every argument, including viewRight, is a String passed straight through, and the DAL's
    ''' Boolean result comes back as is.
    ''' </summary>
    Public Function InsertRights(ByVal Cmodule As String, ByVal MenuID As String, ByVal GRP_Key As String, ByVal USCODE As String, ByVal viewRight As String) As Boolean
        Return _crmdal.InsertRights(Cmodule, MenuID, GRP_Key, USCODE, viewRight)
    End Function

    Public Function GetUserMenuData(ByVal HoCode As String, ByVal UserId As String, ByVal UserName As String, _
                                  ByVal sModule As String, Optional ByVal ReportType As String = "E", _
                                  Optional ByVal MenuType As String = "") As DataTable
        ' Builds its own local CrmDAL instead of using the _crmdal field. ReportType defaults to
        ' "E" and MenuType to an empty string, and both are forwarded.
        Dim menuDal As New CrmDAL
        Dim dtrights As DataTable
        dtrights = menuDal.GetUserMenuData(HoCode, UserId, UserName, sModule, ReportType, MenuType)
        Return dtrights
    End Function

    Public Function GetUploadedFiles(ByVal slno As String) As DataTable
        Return _crmdal.GetUploadedFiles(slno)
    End Function

    Public Function GetDeptStatusReport(ByVal FDate As DateTime, ByVal TDate As DateTime, ByVal Dept As String) As DataTable
        Return _crmdal.GetDeptStatusReport(FDate, TDate, Dept)
    End Function
    ''' <summary>
    ''' The three department reports take their dates in different forms: DateTime pairs, a Date
    ''' with a String, and two Strings. Callers must pass the matching type for each method.
    ''' </summary>
    Public Function GetDeptIssueDetl(ByVal FDate As Date, ByVal ToDt As String, ByVal Dept As String) As DataTable
        Return _crmdal.GetDeptIssueDetl(FDate, ToDt, Dept)
    End Function
    Public Function GetDeptGroupDetl(ByVal FromDt As String, ByVal ToDt As String, ByVal Dept As String) As DataTable
        Return _crmdal.GetDeptGroupDetl(FromDt, ToDt, Dept)
    End Function
End Class
