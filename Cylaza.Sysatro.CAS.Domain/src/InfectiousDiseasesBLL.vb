' Reads the infectious-disease list and a patient's recorded diseases, and saves a patient's
' disease entries. Each call is forwarded to a fresh InfectiousDiseasesDAL and its result is
' returned as is, with no validation or exception handling here.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Public Class InfectiousDiseasesBLL

    ''' <summary>
    ''' Both filters are optional and forwarded as empty strings when omitted.
    ''' </summary>
    Public Function GetDiseaseList(Optional ByVal _DisesType As String = "", Optional ByVal _DisCode As String = "") As DataTable
        Dim _InfectiousDiseasesDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.InfectiousDiseasesDAL()
        Return _InfectiousDiseasesDAL.GetDiseaseList(_DisesType, _DisCode)
    End Function
    ''' <summary>
    ''' The patient number is passed separately from the list, and the list is forwarded whole, even
    ''' when empty. The Boolean comes from the DAL.
    ''' </summary>
    Public Function InsertInfectiousDisease(ByVal ptno As String, ByVal _infecDisesListDto As List(Of InfectiousDiseasesDto)) As Boolean
        Dim _InfectiousDiseasesDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.InfectiousDiseasesDAL()
        Return _InfectiousDiseasesDAL.InsertInfectiousDisease(ptno, _infecDisesListDto)
    End Function
    ''' <summary>
    ''' DsType and Patwise default to empty strings; only the patient number is required.
    ''' </summary>
    Public Function GetPatInfectiousDiseaseList(ByVal ptNo As String, Optional ByVal DsType As String = "", Optional ByVal Patwise As String = "") As DataTable
        Dim _InfectiousDiseasesDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.InfectiousDiseasesDAL()
        Return _InfectiousDiseasesDAL.GetPatInfectiousDiseaseList(ptNo, DsType, Patwise)
    End Function
    Public Function GetPatientInfectedDiseaseTypes(ByVal ptNo As String) As DataTable
        Dim _InfectiousDiseasesDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.InfectiousDiseasesDAL()
        Return _InfectiousDiseasesDAL.GetPatientInfectedDiseaseTypes(ptNo)
    End Function
End Class
