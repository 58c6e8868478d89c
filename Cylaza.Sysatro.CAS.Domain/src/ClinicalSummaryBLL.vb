' Reads and saves clinical summary data through a ClinicalSummaryDAL created in each method. The
' methods return tables, a Boolean or a string without altering them. Only GetLastPrescOpnKey adds
' logic, choosing one of two serial numbers before the call.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class ClinicalSummaryBLL
    Public Function GetClinicalSummary(ByVal IPNo As String, ByVal DoCode As String, ByVal PAtientNo As String, Optional strCvTRSlno As String = "", Optional OpnKey As Int64 = 0) As DataTable
        Dim _getClinicalSummaryDAL As New ClinicalSummaryDAL
        ' strCvTRSlno defaults to an empty string and OpnKey to 0, and both are forwarded
        ' unchanged.
        Return _getClinicalSummaryDAL.GetClinicalSummary(IPNo, DoCode, PAtientNo, strCvTRSlno, OpnKey)
    End Function
    Public Function ClinicalSummaryTemplate() As DataTable
        Dim _getClinicalSummaryDAL As New ClinicalSummaryDAL
        Dim Sfilter As String = ""

        ' The template lookup always receives an empty filter from this method.
        Return _getClinicalSummaryDAL.GetClinicalSummaryTemplate(Sfilter)
    End Function
    Public Function SaveEditIpClinicSummary(ByVal ClinicSummarydto As ClinicalSummaryDto, ByVal _clinicalsummaryDto As List(Of ClinicalsummaryTransDto), Optional ByVal Mode As String = "") As Boolean
        Dim _saveClinicalSummary As New ClinicalSummaryDAL
        Return _saveClinicalSummary.SaveUpdateClinicalSummary(ClinicSummarydto, _clinicalsummaryDto, Mode)
    End Function
    ''' <summary>
    ''' Forwards to GetSurgeyDetails. optdate defaults to Nothing, which is DateTime.MinValue.
    ''' </summary>
    Public Function GetSurgeryDetails(ByVal IpNo As String, ByVal PatientNo As String, ByVal DoCode As String, Optional ByVal OPIP As String = "", Optional ByVal optdate As DateTime = Nothing) As DataTable
        Dim ClinicalSummarydal As New ClinicalSummaryDAL
        Return ClinicalSummarydal.GetSurgeyDetails(IpNo, PatientNo, DoCode, OPIP, optdate)
    End Function
    Public Function GetLastPrescOpnKey(ByVal IPNo As String, ByVal Pt_No As String, ByVal CVSlno As String, ByVal TrSlno As String) As String
        Dim ClinicalSummarydal As New ClinicalSummaryDAL
        ' CVSlno is used unless it equals an empty string, in which case TrSlno is sent instead.
        ' For example, CVSlno "" with TrSlno "T5" sends "T5". In VB a Nothing string also compares
        ' equal to "", so Nothing falls through to TrSlno too.
        Return ClinicalSummarydal.getLastOpnKey(IPNo, Pt_No, If(CVSlno <> "", CVSlno, TrSlno))
    End Function
End Class
