Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

''' <summary>
''' Keeps no state. Each call creates its own PatientAppDAL and returns that result as it is.
''' </summary>
Public Class PatientAppBLL
#Region "Patient App Settings"
    ''' <summary>
    ''' Get all Default values for patient App
    ''' </summary>
    ''' <returns>returns DataTable</returns>
    Public Function GetPatientAppSettings() As DataTable

        Dim _patientAppDal As New PatientAppDAL
        Return _patientAppDal.GetPatientAppSettings
    End Function
    ''' <summary>
    ''' For Saving the default values for Patient Module
    ''' </summary>
    ''' <returns>returns saved or not</returns>
    Public Function SavePatientAppSettings(ByVal patientAppDto As PatientAppSettingsDto) As Boolean

        Dim _patientAppDal As New PatientAppDAL
        ' The Boolean comes straight from the data layer; this class adds no check of its own.
        Return _patientAppDal.SavePatientAppSettings(patientAppDto)
    End Function
#End Region
#Region "Patient Feedback forms"
    Public Function GetFeedbackForms() As DataTable
        Return New PatientAppDAL().GetFeedbackForms()
    End Function
#End Region
End Class
