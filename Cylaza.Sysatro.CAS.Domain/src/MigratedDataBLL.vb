' Reads migrated nurse-assessment, treatment-summary and diagnosis data through MigratedDataDAL.
' Each method creates its own data-layer object and returns its DataTable unchanged.
#Region "Imports"

Imports Cylaza.Sysatro.CAS.SqlDataLayer

#End Region

Public Class MigratedDataBLL

    ''' <summary>
    ''' The outpatient reads are keyed by patient, visit serial and doctor, while the IP reads below
    ''' use only patient and IP number.
    ''' </summary>
    Public Function GetNurseAssessment(ByVal PtNo As String, ByVal VscSlno As String, ByVal docode As String) As DataTable
        Dim _datadal As New MigratedDataDAL()
        Return _datadal.GetNurseAssessment(PtNo, VscSlno, docode)
    End Function

    Function GetTreatmentSummary(ByVal PtNo As String, ByVal VscSlno As String, ByVal docode As String) As DataTable
        Dim _datadal As New MigratedDataDAL()
        Return _datadal.GetTreatmentSummary(PtNo, VscSlno, docode)
    End Function

    Function GetIPTreatmentSummary(ByVal PtNo As String, ByVal IpNo As String) As DataTable
        Dim _datadal As New MigratedDataDAL()
        Return _datadal.GetIPTreatmentSummary(PtNo, IpNo)
    End Function

    Function GetIpDiagnosis(ByVal PtNo As String, ByVal IpNo As String) As DataTable
        Dim _datadal As New MigratedDataDAL()
        Return _datadal.GetIpDiagnosis(PtNo, IpNo)
    End Function
End Class
