' Business layer for patient feedback. Every method creates a fresh PFeedBackDAL and makes one
' call to it, so the class keeps no state between calls and sets no call order of its own. The
' calls cover form setup and lookup lists, entering feedback and moving it through its later
' steps, assigning staff to beds, OPD types and groups, and department-wise and page-count
' reports. Lookups come back as DataTable. Writes return either the DTO the DAL hands back or a
' Boolean. Counts and settings return in whatever type the DAL gives.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class PatientFeedBackBLL
    ''' <summary>
    ''' The settings for sMHCode come back as one String and are not parsed at this layer, so any
    ''' structure inside it is for the caller to read.
    ''' </summary>
    Public Function GetPFOPDRoomSettings(ByVal sMHCode As String) As String
        Dim objDal As New PFeedBackDAL
        Dim strSettings As String
        strSettings = objDal.GetPFOPDRoomSettings(sMHCode)
        Return strSettings
    End Function
    ''' <summary>
    ''' Leaving out sFilter sends an empty string to the DAL. The same applies to every other
    ''' Optional String filter in this class, and how it is read is left to the DAL.
    ''' </summary>
    Public Function GetOptions(Optional ByVal sFilter As String = "") As DataTable
        Dim objDal As New PFeedBackDAL
        Dim dt As DataTable
        dt = objDal.GetOptions(sFilter)
        Return dt
    End Function
    ''' <summary>
    ''' sEmpCodes is a single String, so several employee codes must already be packed into the form
    ''' the DAL splits. VerifyRights and ActionRights are plain strings and are not checked here.
    ''' The Boolean is the DAL's own result.
    ''' </summary>
    Public Function SaveUsersEmployeeMarking(ByVal sUserCode As String, ByVal sEmpCodes As String, VerifyRights As String, ActionRights As String) As Boolean
        Dim objDal As New PFeedBackDAL
        Return objDal.SaveUsersEmployeeMarking(sUserCode, sEmpCodes, VerifyRights, ActionRights)
    End Function
    ''' <summary>
    ''' sEmpCode is optional, so a caller can pass only sUserCode and the DAL receives an empty
    ''' employee code.
    ''' </summary>
    Public Function GetMarkedEmployees(ByVal sUserCode As String, Optional ByVal sEmpCode As String = "") As DataTable
        Dim objDal As New PFeedBackDAL
        Dim dt As DataTable
        dt = objDal.GetMarkedEmployees(sUserCode, sEmpCode)
        Return dt
    End Function
    Public Function GetRanks(Optional ByVal sFilter As String = "") As DataTable
        Dim objDal As New PFeedBackDAL
        Dim dt As DataTable
        dt = objDal.GetRanks(sFilter)
        Return dt
    End Function
    ''' <summary>
    ''' This count comes back as an Integer, while GetFBFormCount and GetFeedBackCount return theirs
    ''' as String, so callers must convert those two before doing arithmetic.
    ''' </summary>
    Public Function GetRanksCnt() As Integer
        Dim objDal As New PFeedBackDAL
        Return objDal.GetRanksCnt
    End Function
    Public Function GetGroup(Optional ByVal sFilter As String = "") As DataTable
        Dim objDal As New PFeedBackDAL
        Dim dt As DataTable
        dt = objDal.GetGroup(sFilter)
        Return dt
    End Function
    Public Function GetSubGroup(Optional ByVal sFilter As String = "") As DataTable
        Dim objDal As New PFeedBackDAL
        Dim dt As DataTable
        dt = objDal.GetSubGroup(sFilter)
        Return dt
    End Function
    ''' <summary>
    ''' Forwards to the DAL's InsertFeedBackForm (singular name) and returns the FeedBackFormDto
    ''' that call gives back.
    ''' </summary>
    Public Function InsertFeedBackForms(ByVal pfFprmDto As FeedBackFormDto) As FeedBackFormDto
        Dim objDal As New PFeedBackDAL
        Return objDal.InsertFeedBackForm(pfFprmDto)
    End Function
    Public Function InsertFeedBackFormDetails(ByVal pfFormDto As FeedBackFormDto) As FeedBackFormDto
        Dim objDal As New PFeedBackDAL
        Return objDal.InsertFeedBackFormDetails(pfFormDto)
    End Function
    ''' <summary>
    ''' Unlike the detail insert, which takes the whole FeedBackFormDto, the update works on one
    ''' FeedBackFormDetlDto and returns that same type.
    ''' </summary>
    Public Function UpdateFeedBackFormDetails(ByVal pfFormDetDto As FeedBackFormDetlDto) As FeedBackFormDetlDto
        Dim objDal As New PFeedBackDAL
        Return objDal.UpdateFeedBackFormDetails(pfFormDetDto)
    End Function
    ''' <summary>
    ''' The four optional strings are forwarded in the order sFilter, Type, UserCode, Number.
    ''' Because all four are strings, a positional swap would compile and send values to the wrong
    ''' slot, so named arguments are the safer way to call this.
    ''' </summary>
    Public Function GetFeedBackFormMaster(Optional ByVal sFilter As String = "", Optional ByVal Type As String = "", Optional ByVal UserCode As String = "", Optional ByVal Number As String = "") As DataTable
        Dim objDal As New PFeedBackDAL
        Dim dt As DataTable
        dt = objDal.GetFeedBackFormMaster(sFilter, Type, UserCode, Number)
        Return dt
    End Function
    Public Function GetFBFormNames(Optional ByVal sFilter As String = "") As DataTable
        Dim objDal As New PFeedBackDAL
        Dim dt As DataTable
        dt = objDal.GetFBFormNames(sFilter)
        Return dt
    End Function
    ''' <summary>
    ''' The count is returned as a String exactly as the DAL produces it.
    ''' </summary>
    Public Function GetFBFormCount(Optional ByVal sFilter As String = "") As String
        Dim objDal As New PFeedBackDAL
        Dim sCount As String
        sCount = objDal.GetFBFormCount(sFilter)
        Return sCount
    End Function

    ''' <summary>
    ''' One PFeedBackDto type carries every feedback write in this class: insert, file attachment,
    ''' detail insert, detail update, cancel and close. Each of these returns the DTO the DAL hands
    ''' back.
    ''' </summary>
    Public Function InsertFeedBack(ByVal _pfDto As PFeedBackDto) As PFeedBackDto
        Dim objDal As New PFeedBackDAL
        Return objDal.InsertFeedBack(_pfDto)
    End Function
    Public Function AttachFeedBackFile(ByVal _pfDto As PFeedBackDto) As PFeedBackDto
        Dim objDal As New PFeedBackDAL
        Return objDal.AttachFeedBackFile(_pfDto)
    End Function
    Public Function InsertFeedBackDetails(ByVal _pfDto As PFeedBackDto) As PFeedBackDto
        Dim objDal As New PFeedBackDAL
        Return objDal.InsertFeedBackDetails(_pfDto)
    End Function
    Public Function UpdateFeedBackDetails(ByVal _pfDto As PFeedBackDto) As PFeedBackDto
        Dim objDal As New PFeedBackDAL
        Return objDal.UpdateFeedBackDetails(_pfDto)
    End Function
    ''' <summary>
    ''' UserCode and the two dates are required. The five optional strings follow in the order Type,
    ''' Status, PatientId, Flag, sFilter, and since they are all strings, argument order must be
    ''' kept exactly.
    ''' </summary>
    Public Function GetFeedBackList(ByVal UserCode As String, ByVal dFromDate As Date, ByVal dTodate As Date, Optional ByVal Type As String = "", Optional ByVal Status As String = "", Optional ByVal PatientId As String = "", Optional ByVal Flag As String = "", Optional ByVal sFilter As String = "") As DataTable
        Dim objDal As New PFeedBackDAL
        Dim dt As DataTable
        dt = objDal.GetFeedBackList(UserCode, dFromDate, dTodate, Type, Status, PatientId, Flag, sFilter)
        Return dt
    End Function
    Public Function GetFeedBack(Optional ByVal sFilter As String = "", Optional ByVal Usercode As String = "", Optional ByVal Type As String = "") As DataTable
        Dim objDal As New PFeedBackDAL
        Dim dt As DataTable
        dt = objDal.GetFeedBack(sFilter, Usercode, Type)
        Return dt
    End Function
    Public Function GetFeedBackCount(ByVal patientId As String) As String
        Dim objDal As New PFeedBackDAL
        Dim strCount As String
        strCount = objDal.GetFeedBackCount(patientId)
        Return strCount
    End Function

    ''' <summary>
    ''' The DAL method takes a third argument that this wrapper always fills with an empty string,
    ''' so callers can only set dFromDate and Type.
    ''' </summary>
    Public Function GetPatientsForFGeneration(ByVal dFromDate As Date, Optional ByVal Type As String = "") As DataTable
        Dim objDal As New PFeedBackDAL
        Dim dt As DataTable
        dt = objDal.GetPatientsForFGeneration(dFromDate, Type, "")
        Return dt
    End Function

    ''' <summary>
    ''' Takes a single date plus an optional filter, the same shape as GetOutPatientList below.
    ''' </summary>
    Public Function GetInPatientListFrontDesk(ByVal FDate As Date, Optional ByVal sFilter As String = "") As DataTable
        Dim objDal As New PFeedBackDAL
        Dim dt As DataTable
        dt = objDal.GetInPatientListFrontDesk(FDate, sFilter)
        Return dt
    End Function

    Public Function GetAppointmentDetails(ByVal dFromDate As Date) As DataTable
        Dim objDal As New PFeedBackDAL
        Dim dt As DataTable
        dt = objDal.GetAppointmentDetails(dFromDate)
        Return dt
    End Function
    Public Function GetOutPatientList(ByVal FDate As Date, Optional ByVal sFilter As String = "") As DataTable
        Dim objDal As New PFeedBackDAL
        Dim dt As DataTable
        dt = objDal.GetOutPatientList(FDate, sFilter)
        Return dt
    End Function
    Public Function CancelFeedBack(ByVal _pfDto As PFeedBackDto) As PFeedBackDto
        Dim objDal As New PFeedBackDAL
        Return objDal.CancelFeedBack(_pfDto)
    End Function

    Public Function CloseFeedBack(ByVal _pfDto As PFeedBackDto) As PFeedBackDto
        Dim objDal As New PFeedBackDAL
        Return objDal.CloseFeedBack(_pfDto)
    End Function

    ''' <summary>
    ''' Takes a date range, while GetYearlyDeptWisePSIReport takes the year as a String. Both
    ''' forward Type, Group, flag, Form and FormFlag in that same order.
    ''' </summary>
    Public Function GetDeptWisePSIReport(ByVal dFromDate As Date, ByVal dTodate As Date, Optional ByVal Type As String = "", Optional ByVal Group As String = "", Optional ByVal flag As String = "", Optional ByVal Form As String = "", Optional ByVal FormFlag As String = "") As DataTable
        Dim objDal As New PFeedBackDAL
        Dim dt As DataTable
        dt = objDal.GetDeptWisePSIReport(dFromDate, dTodate, Type, Group, flag, Form, FormFlag)
        Return dt
    End Function
    Public Function GetYearlyDeptWisePSIReport(ByVal year As String, Optional ByVal Type As String = "", Optional ByVal Group As String = "", Optional ByVal flag As String = "", Optional ByVal Form As String = "", Optional ByVal FormFlag As String = "") As DataTable
        Dim objDal As New PFeedBackDAL
        Dim dt As DataTable
        dt = objDal.GetYearlyDeptWisePSIReport(year, Type, Group, flag, Form, FormFlag)
        Return dt
    End Function

    ''' <summary>
    ''' Beds is an untyped ArrayList handed to the DAL unchanged. Its elements are not checked here,
    ''' so callers must supply what the DAL reads.
    ''' </summary>
    Public Function AssignBedToEmployee(ByVal EmPCode As String, ByVal Beds As ArrayList) As Boolean
        Dim objDal As New PFeedBackDAL
        Return objDal.AssignBedToEmployee(EmPCode, Beds)
    End Function
    ''' <summary>
    ''' Forwards to AssignOpdToEmployee, and AssignGroupToEmployee below forwards to
    ''' AssignGroupsToEmployee. Both follow the same EmpCode-plus-ArrayList shape as
    ''' AssignBedToEmployee.
    ''' </summary>
    Public Function AssignOPDToEmployee(ByVal EmPCode As String, ByVal OpdList As ArrayList) As Boolean
        Dim objDal As New PFeedBackDAL
        Return objDal.AssignOpdToEmployee(EmPCode, OpdList)
    End Function
    Public Function AssignGroupToEmployee(ByVal EmPCode As String, ByVal Groups As ArrayList) As Boolean
        Dim objDal As New PFeedBackDAL
        Return objDal.AssignGroupsToEmployee(EmPCode, Groups)
    End Function
    Public Function GetAssignedBeds(ByVal empNo As String, Optional ByVal beds As String = "") As DataTable
        Dim objDal As New PFeedBackDAL
        Dim dt As DataTable
        dt = objDal.GetAssignedBeds(empNo, beds)
        Return dt
    End Function
    Public Function GetOPDTypes(Optional ByVal sEmpCode As String = "", Optional ByVal sFilter As String = "") As DataTable
        Dim objDal As New PFeedBackDAL
        Dim dt As DataTable
        dt = objDal.GetOPDTypes(sEmpCode, sFilter)
        Return dt
    End Function
    ''' <summary>
    ''' Both parameters are optional here, unlike GetAssignedBeds, where empNo must be given.
    ''' </summary>
    Public Function GetAssignedGroups(Optional ByVal empNo As String = "", Optional ByVal sfilter As String = "") As DataTable
        Dim objDal As New PFeedBackDAL
        Dim dt As DataTable
        dt = objDal.GetAssignedGroups(empNo, sfilter)
        Return dt
    End Function
    Public Function GetSpeciality() As DataTable
        Dim objDal As New PFeedBackDAL
        Dim dt As DataTable
        dt = objDal.GetSpeciality
        Return dt
    End Function

    ''' <summary>
    ''' InsertGroupRemarks reports a Boolean, while GetRemarks takes the same PFGroupRemarksDto type
    ''' and returns the remark text as a String.
    ''' </summary>
    Public Function InsertGroupRemarks(ByVal _pfRemarksDto As PFGroupRemarksDto) As Boolean
        Dim objDal As New PFeedBackDAL
        Return objDal.InsertGroupRemarks(_pfRemarksDto)
    End Function
    Public Function GetRemarks(ByVal _pfRemarksDto As PFGroupRemarksDto) As String
        Dim objDal As New PFeedBackDAL
        Return objDal.GetRemarks(_pfRemarksDto)
    End Function
    ''' <summary>
    ''' The third parameter, _filetr, is passed to the DAL as its filter argument after the bed
    ''' number and sNsCode.
    ''' </summary>
    Public Function GetBedDet(Optional ByVal BdNo As String = "", Optional ByVal sNsCode As String = "", Optional ByVal _filetr As String = "") As DataTable
        Dim objDal As New PFeedBackDAL
        Return objDal.GetBedDet(BdNo, sNsCode, _filetr)
    End Function

    ''' <summary>
    ''' Shares FrmTypeID, GrpCode and IpOp with GetPageCountYear but is bounded by a from/to date
    ''' pair instead of a year string.
    ''' </summary>
    Public Function GetPageCount(ByVal FrmTypeID As String, ByVal Fdate As Date, ByVal Tdate As Date, ByVal GrpCode As String, ByVal IpOp As String) As DataTable
        Dim objDal As New PFeedBackDAL
        Return objDal.GetPageCount(FrmTypeID, Fdate, Tdate, GrpCode, IpOp)
    End Function
    Public Function GetPageCountYear(ByVal FrmTypeID As String, ByVal Year As String, ByVal GrpCode As String, ByVal IpOp As String) As DataTable
        Dim objDal As New PFeedBackDAL
        Return objDal.GetPageCountYear(FrmTypeID, Year, GrpCode, IpOp)
    End Function
End Class
