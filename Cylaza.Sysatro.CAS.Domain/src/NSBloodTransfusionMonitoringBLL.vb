' Forwards blood transfusion monitoring saves, lookups and print loads to
' NSBloodTransfusionMonitoringDAL, creating a new DAL object in every method so calls share no
' state here. Arguments reach the DAL unchanged and results come back as is. Several BLL methods
' call a DAL method with a different name, so search by the DAL name when tracing a call.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class NSBloodTransfusionMonitoringBLL
    ''' <summary>
    ''' The header DTO and the list passed as _NSBldTrnsVitals go to SaveBloodTransfusionMon in one
    ''' call, so both must be ready before saving; mode defaults to an empty string.
    ''' </summary>
    Public Function SaveBloodTransfusion(ByVal NSBloodTranDto As NSBloodTransfusionMonitoringDto, ByVal _NSBldTrnsVitals As List(Of NSBloodTransfusionMonitoringDto), Optional mode As String = "") As Boolean
        Dim _NSBloodTransfusionMonitoringDAL As New NSBloodTransfusionMonitoringDAL
        Return _NSBloodTransfusionMonitoringDAL.SaveBloodTransfusionMon(NSBloodTranDto, _NSBldTrnsVitals, mode)
    End Function
    Public Function LoadBloodComponent() As DataTable
        Dim _NSBloodTransfusionMonitoringDAL As New NSBloodTransfusionMonitoringDAL
        Return _NSBloodTransfusionMonitoringDAL.LoadBloodComponent()
    End Function
    ''' <summary>
    ''' Despite the public name, the call goes to LoadBloodBagdetails with bagno exactly as given.
    ''' </summary>
    Public Function LoadBloodBankDetails(ByVal bagno As String) As DataTable
        Dim _NSBloodTransfusionMonitoringDAL As New NSBloodTransfusionMonitoringDAL
        Return _NSBloodTransfusionMonitoringDAL.LoadBloodBagdetails(bagno)
    End Function
    Public Function SearchBloodTransfusion(ByVal _Filter As String, ByVal _ptno As String, ByVal _ipno As String) As DataTable
        Dim _NSBloodTransfusionMonitoringDAL As New NSBloodTransfusionMonitoringDAL
        Return _NSBloodTransfusionMonitoringDAL.SearchBloodTransfusion(_Filter, _ptno, _ipno)
    End Function
    ''' <summary>
    ''' slno and _bagno both default to empty strings when omitted.
    ''' </summary>
    Public Function LoadBloodTransfusionDetails(ByVal PtNo As String, ByVal IpNo As String, Optional ByVal slno As String = "", Optional ByVal _bagno As String = "") As DataTable
        Dim _NSBloodTransfusionMonitoringDAL As New NSBloodTransfusionMonitoringDAL
        Return _NSBloodTransfusionMonitoringDAL.LoadBloodTransfusionDetails(PtNo, IpNo, slno, _bagno)
    End Function
    Public Function LoadBloodTMDetailsForPrint(ByVal PtNo As String, ByVal IpNo As String, Optional ByVal _bagno As String = "") As DataTable
        Dim _NSBloodTransfusionMonitoringDAL As New NSBloodTransfusionMonitoringDAL
        Return _NSBloodTransfusionMonitoringDAL.LoadBloodTMdetailsForPrint(PtNo, IpNo, _bagno)
    End Function
    Public Function CheckBloodTransfusion(ByVal _Bagno As String, ByVal _ptno As String, ByVal _ipno As String) As DataTable
        Dim _NSBloodTransfusionMonitoringDAL As New NSBloodTransfusionMonitoringDAL
        Return _NSBloodTransfusionMonitoringDAL.CheckBloodTransfusion(_Bagno, _ptno, _ipno)
    End Function
End Class
