' Provides outpatient and inpatient reference request summaries and saves remarks for a
' referred-to doctor. Each call goes to a new ReferenceRequestSummaryDAL instance, and no state is
' kept between calls.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class ReferenceRequestSummaryBLL

    Public Function GetOPReferenceRequestSummary(ByVal ptno As String, ByVal VisitSlno As String) As DataTable

        Dim _doctorDAL As New ReferenceRequestSummaryDAL()
        Return _doctorDAL.GetOPReferenceRequestSummary(ptno, VisitSlno)

    End Function

    Public Function GetIPReferenceRequestSummary(ByVal ptno As String, ByVal VisitSlno As String) As DataTable

        ' Takes the same patient number and visit serial as the OP version but calls the IP query.
        Dim _doctorDAL As New ReferenceRequestSummaryDAL()
        Return _doctorDAL.GetIPReferenceRequestSummary(ptno, VisitSlno)

    End Function

    Public Function SaveReferredToDoctorRemarks(ByVal _Visitslno As String, ByVal _StrRemark As String) As Boolean
        Dim CovidMonitoringDAl As New ReferenceRequestSummaryDAL()
        ' The Boolean from the data layer is returned unchanged. The remark text is neither
        ' trimmed nor checked here.
        Dim result As Boolean = CovidMonitoringDAl.SaveReferredToDoctorRemarks(_Visitslno, _StrRemark)
        Return result
    End Function

End Class
