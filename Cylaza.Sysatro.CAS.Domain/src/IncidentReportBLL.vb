' Provides incident reporting operations, including lookups, entry, HOD approval, root cause
' analysis, hold and cancel. These run over one IncidentReportDAL that is created with each BLL
' instance and reused by its methods. GetEmployeDetails alone goes elsewhere, to a fresh
' DischargeSummaryDAL. Results come back exactly as the DAL produces them, with no checks,
' ordering or caching here.
Imports System
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class IncidentReportBLL

    ''' <summary>
    ''' A class-level Dim makes this field private. One DAL object per BLL instance is created at
    ''' construction and shared by every method that uses it.
    ''' </summary>
    Dim QAIncDal As New IncidentReportDAL()

    Public Function LoadIncidentTypes(Optional _Desc As String = "") As DataTable

        Return QAIncDal.LoadIncidentTypes(_Desc)

    End Function

    Public Function LoadIncidents(Optional _typeCode As String = "", Optional _Desc As String = "", Optional IndSlno As String = "") As DataTable

        Return QAIncDal.LoadIncidents(_typeCode, _Desc, IndSlno)

    End Function

    Public Function IncidentPersonDetl(Optional _ptno As String = "", Optional _emcode As String = "") As DataTable

        Return QAIncDal.IncidentPersonDetl(_ptno, _emcode)

    End Function
    Public Function LoadIncidLocations(Optional _Desc As String = "") As DataTable

        Return QAIncDal.LoadIncidLocations(_Desc)

    End Function
    Public Function GetInicdNo() As String

        Return QAIncDal.GetInicdNo()

    End Function

    ''' <summary>
    ''' PageMode defaults to an empty string and is forwarded unchanged alongside the DTO.
    ''' </summary>
    Public Function IncidentEntry(ByVal _QaIncdDto As IncidentReportDto, Optional ByVal PageMode As String = "") As Boolean
        Return QAIncDal.IncidentEntry(_QaIncdDto, PageMode)
    End Function
    ''' <summary>
    ''' This calls LoadInidEntry on the DAL. Omitted dates are Nothing, meaning DateTime.MinValue,
    ''' and an omitted IsHolded is False, so the DAL always receives concrete values.
    ''' </summary>
    Public Function GetIncidentReport(ByVal SerialNo As String, Optional _fromdate As DateTime = Nothing, Optional _todate As DateTime = Nothing, _
                                      Optional Status As String = "", Optional IncidentNo As String = "", Optional UserCode As String = "", Optional CallFrom As String = "", Optional IsHolded As Boolean = Nothing) As DataTable
        Return QAIncDal.LoadInidEntry(SerialNo, _fromdate, _todate, Status, IncidentNo, UserCode, CallFrom, IsHolded)
    End Function

    Public Function HodIncidentApproval(ByVal _QaIncdDto As IncidentReportDto) As Boolean
        Return QAIncDal.HodIncidentApproval(_QaIncdDto)
    End Function

    Public Function SaveRouteCauseAnalysis(ByVal _QaIncdDto As IncidentReportDto) As Boolean
        Return QAIncDal.SaveRouteCauseAnalysis(_QaIncdDto)
    End Function

    Public Function GetPrevActions(ByVal IRCSlno As String) As DataTable
        Return QAIncDal.GetPreventiveActions(IRCSlno)
    End Function

    Public Function GetRCATeamMembers(ByVal IRCSlno As String) As DataTable
        Return QAIncDal.GetRCAteamMembers(IRCSlno)
    End Function

    Public Function GraphIncidentSummary(ByVal Type As String) As DataTable

        Return QAIncDal.GraphIncidentSummary(Type)
    End Function


    ''' <summary>
    ''' Reads employee data through DischargeSummaryDAL.GetEmployeMaster rather than the incident
    ''' DAL, using a new instance per call.
    ''' </summary>
    Public Function GetEmployeDetails(ByVal Search As String, ByVal EmpCode As String) As DataTable
        Dim dt As DataTable
        Dim objDAL As New DischargeSummaryDAL()
        dt = objDAL.GetEmployeMaster(Search, EmpCode)

        Return dt
    End Function
    Public Function GetUserDetails(ByVal Search As String, ByVal EmpCode As String) As DataTable

        Return QAIncDal.GetUserDetails(Search, EmpCode)

    End Function

    ''' <summary>
    ''' The whole HOD mapping list is forwarded to the DAL's HOPMapping in a single call.
    ''' </summary>
    Public Function MapHOD(ByVal _lstIncidentHOD As List(Of IncidentReportDto)) As Boolean

        Return QAIncDal.HOPMapping(_lstIncidentHOD)

    End Function

    Public Function GetHODList() As DataTable
        Return QAIncDal.GetHODlist()
    End Function

    ''' <summary>
    ''' Reason defaults to an empty string when omitted and is passed with IrcSlno to
    ''' CancelIncident.
    ''' </summary>
    Public Function cancelIncident(ByVal IrcSlno As String, Optional ByVal Reason As String = "") As Boolean
        Return QAIncDal.CancelIncident(IrcSlno, Reason)
    End Function
    ''' <summary>
    ''' Status is passed through unchanged, so its allowed values are decided by the DAL.
    ''' </summary>
    Public Function HoldIncident(ByVal IrcSlno As String, ByVal Status As String) As Boolean
        Return QAIncDal.HoldIncident(IrcSlno, Status)
    End Function
End Class
