' Forwards surgical site infection records to SurgicalSiteInfectionDAL, using a new DAL for each
' call. Saves, lookups of earlier entries, procedure lookups and the highest serial number all
' pass through without change.
Imports System.Data
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class SurgicalSiteInfectionBLL
    Public Function SaveSurgicalSiteInfections(ByVal surgicalSiteInfectDto As SurgicalSiteDto) As Boolean
        Dim oSurgicalSiteInfectDal As New SurgicalSiteInfectionDAL
        Return oSurgicalSiteInfectDal.SaveSurgicalSiteInfections(surgicalSiteInfectDto)
    End Function

    ''' <summary>
    ''' NewPageMode defaults to an empty string and is passed on as given.
    ''' </summary>
    Public Function LoadPrevSurgicalSiteInfections(ByVal PtNo As String, ByVal IpNo As String, ByVal DoCode As String, Optional NewPageMode As String = "") As DataTable
        Dim oSurgicalSiteInfectDal As New SurgicalSiteInfectionDAL
        Return oSurgicalSiteInfectDal.LoadPrevSurgicalSiteInfections(PtNo, IpNo, DoCode, NewPageMode)
    End Function

    Public Function GetSurgeryProcedure(ByVal SurPdCode As String) As String
        Dim oSurgicalSiteInfectDal As New SurgicalSiteInfectionDAL
        Return oSurgicalSiteInfectDal.GetSurgeryProcedure(SurPdCode)
    End Function

    ''' <summary>
    ''' The result is returned as a String, exactly as the DAL produces it.
    ''' </summary>
    Public Function LoadMaxSlno(ByVal PtNo As String, ByVal IpNo As String, ByVal DoCode As String) As String
        Dim oSurgicalSiteInfectDal As New SurgicalSiteInfectionDAL
        Return oSurgicalSiteInfectDal.LoadMaxSlno(PtNo, IpNo, DoCode)
    End Function
End Class
