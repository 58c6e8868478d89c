Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Data

''' <summary>
''' Every method builds a new PFeedBackDAL and returns its result unchanged; nothing is validated or
''' cached in this class.
''' </summary>
Public Class PFeedBackBLL
    ''' <summary>
    ''' This function is used to Get the Options
    ''' </summary>
    Public Function GetOptions(Optional ByVal sFilter As String = "") As DataTable
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        Dim dtOptions As DataTable = _objDAL.GetOptions(sFilter)
        Return (dtOptions)
    End Function
    ''' <summary>
    ''' This function is used to Get the Ranks
    ''' </summary>
    Public Function GetRanks(Optional ByVal sFilter As String = "") As DataTable
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        Dim dtRanks As DataTable = _objDAL.GetRanks(sFilter)
        Return (dtRanks)
    End Function
    ''' <summary>
    ''' This function is used to Get the Form Groups
    ''' </summary>
    Public Function GetGroup(Optional ByVal sFilter As String = "") As DataTable
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        Dim dtGroup As DataTable = _objDAL.GetGroup(sFilter)
        Return (dtGroup)
    End Function
    ''' <summary>
    ''' This function is used to Get the subform groups
    ''' </summary>
    Public Function GetSubGroup(Optional ByVal sFilter As String = "") As DataTable
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        Dim dtSubGroup As DataTable = _objDAL.GetSubGroup(sFilter)
        Return (dtSubGroup)
    End Function
    ''' <summary>
    ''' Inserting the Feed Back Forms Data
    ''' </summary>
    Public Function InsertFeedBackForms(ByVal pfFprmDto As FeedBackFormDto) As FeedBackFormDto
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        ' The DTO returned by the data layer replaces the argument only inside this method; the
        ' caller's own variable is not reassigned, so callers must use the return value.
        pfFprmDto = _objDAL.InsertFeedBackForm(pfFprmDto)
        Return (pfFprmDto)
    End Function
    ''' <summary>
    ''' inserting the Feed Back Form Data
    ''' </summary>
    Public Function InsertFeedBackFormDetails(ByVal pfFormDto As FeedBackFormDto) As FeedBackFormDto
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        ' As with InsertFeedBackForms, callers must use the returned DTO rather than the one they
        ' passed in.
        pfFormDto = _objDAL.InsertFeedBackFormDetails(pfFormDto)
        Return (pfFormDto)
    End Function
    ''' <summary>
    ''' Updating the Feed Back Form Data
    ''' </summary>
    Public Function UpdateFeedBackFormDetails(ByVal pfFormDetDto As FeedBackFormDetlDto) As FeedBackFormDetlDto
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        pfFormDetDto = _objDAL.UpdateFeedBackFormDetails(pfFormDetDto)
        Return (pfFormDetDto)
    End Function
    ''' <summary>
    ''' Get the Feed Back Forms
    ''' </summary>
    Public Function GetFeedBackFormMaster(Optional ByVal sFilter As String = "") As DataTable
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        ' The three trailing data-layer arguments are always empty strings, so only sFilter is
        ' under the caller's control.
        Dim dtForms As DataTable = _objDAL.GetFeedBackFormMaster(sFilter, "", "", "")
        Return (dtForms)
    End Function
    ''' <summary>
    ''' Get the Feed Back Form Names
    ''' </summary>
    Public Function GetFBFormNames(Optional ByVal sFilter As String = "") As DataTable
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        Dim dtForms As DataTable = _objDAL.GetFBFormNames(sFilter)
        Return (dtForms)
    End Function
    ''' <summary>
    ''' Get the Feed Back form counts
    ''' </summary>
    Public Function GetFBFormCount(Optional ByVal sFilter As String = "") As String
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        ' The count arrives and is returned as a String, so callers must convert it before
        ' comparing or adding.
        Dim iCount As String = _objDAL.GetFBFormCount(sFilter)
        Return (iCount)
    End Function
    ''' <summary>
    ''' Insert the Feed Back Request Data
    ''' </summary>
    Public Function InsertFeedBack(ByVal _pfDto As PFeedBackDto) As PFeedBackDto
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        ' The returned DTO, not the argument, holds whatever the data layer set during the insert.
        _pfDto = _objDAL.InsertFeedBack(_pfDto)
        Return (_pfDto)
    End Function
    ''' <summary>
    ''' Insert the FeedBack Data
    ''' </summary>
    Public Function InsertFeedBackDetails(ByVal _pfDto As PFeedBackDto) As PFeedBackDto
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        _pfDto = _objDAL.InsertFeedBackDetails(_pfDto)
        Return (_pfDto)
    End Function
    ''' <summary>
    ''' Updating the Feed Back Data
    ''' </summary>
    Public Function UpdateFeedBackDetails(ByVal _pfDto As PFeedBackDto) As PFeedBackDto
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        _pfDto = _objDAL.UpdateFeedBackDetails(_pfDto)
        Return (_pfDto)
    End Function
    ''' <summary>
    ''' Get the Feed Back Request data
    ''' </summary>
    Public Function GetFeedBackList(ByVal dFromDate As Date, ByVal dTodate As Date, Optional ByVal Type As String = "", Optional ByVal Status As String = "", Optional ByVal PatientId As String = "", Optional ByVal Flag As String = "") As DataTable
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        ' The user code and the filter passed on are empty strings; Type, Status, PatientId and
        ' Flag default to empty strings when omitted.
        Dim dtRoles As DataTable = _objDAL.GetFeedBackList("", dFromDate, dTodate, Type, Status, PatientId, Flag, "")
        Return (dtRoles)
    End Function
    ''' <summary>
    ''' Get the Feed Back Data
    ''' </summary>
    Public Function GetFeedBack(Optional ByVal sFilter As String = "") As DataTable
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        ' The two trailing data-layer arguments are always empty strings.
        Dim dtRoles As DataTable = _objDAL.GetFeedBack(sFilter, "", "")
        Return (dtRoles)
    End Function
    ''' <summary>
    ''' Get the Feed Back Count
    ''' </summary>
    Public Function GetFeedBackCount(ByVal patientId As String) As String
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        ' The count comes back as a String, not a number.
        Dim sCnt As String = _objDAL.GetFeedBackCount(patientId)
        Return (sCnt)
    End Function
    ''' <summary>
    ''' Get the Patients for Feed Back Generation
    ''' </summary>
    Public Function GetPatientsForFGeneration(ByVal dFromDate As Date, Optional ByVal Type As String = "") As DataTable
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        ' The third data-layer argument is always an empty string.
        Dim dtRoles As DataTable = _objDAL.GetPatientsForFGeneration(dFromDate, Type, "")
        Return (dtRoles)
    End Function
    ''' <summary>
    ''' Get th List
    ''' </summary>
    Public Function GetInPatientListFrontDesk(Optional ByVal sFilter As String = "") As DataTable
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        Dim dtRoles As DataTable = _objDAL.GetInPatientListFrontDesk(Today, sFilter)
        Return (dtRoles)
    End Function
    ''' <summary>
    ''' Get th List
    ''' </summary>
    Public Function GetAppointmentDetails(ByVal dFromDate As Date) As DataTable
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        Dim dtRoles As DataTable = _objDAL.GetAppointmentDetails(dFromDate)
        Return (dtRoles)
    End Function
    ''' <summary>
    ''' Get th List
    ''' </summary>
    Public Function GetOutPatientList(Optional ByVal sFilter As String = "") As DataTable
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        Dim dtRoles As DataTable = _objDAL.GetOutPatientList(Today, sFilter)
        Return (dtRoles)
    End Function
    ''' <summary>
    ''' Update the Feed Back Data
    ''' </summary>
    Public Function CancelFeedBack(ByVal _pfDto As PFeedBackDto) As PFeedBackDto
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        ' Callers must use the returned DTO; reassigning the parameter does not change the
        ' caller's reference.
        _pfDto = _objDAL.CancelFeedBack(_pfDto)
        Return (_pfDto)
    End Function
    ''' <summary>
    ''' Update the Feed Back Data
    ''' </summary>
    Public Function CloseFeedBack(ByVal _pfDto As PFeedBackDto) As PFeedBackDto
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        ' Same rule as CancelFeedBack: read the result from the returned DTO.
        _pfDto = _objDAL.CloseFeedBack(_pfDto)
        Return (_pfDto)
    End Function
    ''' <summary>
    ''' Get the Feed Back Report
    ''' </summary>
    Public Function GetDeptWisePSIReport(ByVal dFromDate As Date, ByVal dTodate As Date, Optional ByVal Type As String = "", Optional ByVal Group As String = "", Optional ByVal flag As String = "") As DataTable
        Dim _objDAL As PFeedBackDAL = New PFeedBackDAL
        ' The two trailing data-layer arguments are always empty strings; the date range goes
        ' through unchecked.
        Dim dtRoles As DataTable = _objDAL.GetDeptWisePSIReport(dFromDate, dTodate, Type, Group, flag, "", "")
        Return (dtRoles)
    End Function

End Class
