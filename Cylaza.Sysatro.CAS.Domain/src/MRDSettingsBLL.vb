' Saves and reads the MRD global settings record and manages which doctors are marked for an
' outlet. Each call goes through a new MRDSettingsDAL instance, and its result is returned
' unchanged.
#Region "Imports"

Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data

#End Region

Public Class MRDSettingsBLL

#Region "Save MRD Global Settings"

    Function MrdSettingsSave(ByVal _MrdSettings As MRDSettingsDto) As Boolean
        Dim MRDSettingDAL As New MRDSettingsDAL
        Return MRDSettingDAL.MrdSettingsSave(_MrdSettings)
    End Function

#End Region

#Region "Get Mrd Settings"

    ''' <summary>
    ''' Returns a typed MRDSettingsDto rather than a DataTable. The DAL method is invoked without
    ''' parentheses, which Visual Basic allows for a parameterless call.
    ''' </summary>
    Public Function GetMRDSettngs() As MRDSettingsDto
        Dim MrdSettingsDAL As New MRDSettingsDAL
        Return MrdSettingsDAL.GetMRDSettngs
    End Function

#End Region

#Region "Get Outlet Marked Doctors"

    Public Function GetOutletMarkedDoctors(ByVal OutletCode As String, Optional ByVal sFilter As String = "") As DataTable
        Dim MrdSettingsDAL As New MRDSettingsDAL
        Return MrdSettingsDAL.GetOutletMarkedDoctors(OutletCode, sFilter)
    End Function

#End Region

#Region "Save Outlet Marked Doctors"

    ''' <summary>
    ''' The doctor list is optional and defaults to Nothing. A call with only an outlet code
    ''' therefore passes a null list to the DAL.
    ''' </summary>
    Public Function SaveOutletDoctorMarking(ByVal OutLetCode As String, Optional ByVal DoctorMarkDto As List(Of DoctorMarkingDto) = Nothing) As Boolean
        Dim MrdSettingsDAL As New MRDSettingsDAL
        Return MrdSettingsDAL.SaveOutletDoctorMarking(OutLetCode, DoctorMarkDto)
    End Function

#End Region

#Region "Check Doctor Mapping"

    ''' <summary>
    ''' Returns the DAL's Boolean for the given DoCode.
    ''' </summary>
    Function CheckDoctorMapping(ByVal DoCode As String) As Boolean
        Dim MrdSettingDAL As New MRDSettingsDAL
        Return MrdSettingDAL.CheckDoctorMapping(DoCode)
    End Function


#End Region

End Class
