' Reads patient details, linked patients, search results and patient messages, and saves a
' patient's links. Each call goes through a fresh MRDPatientLinkingDAL instance, and its result is
' returned unchanged.
#Region "Import"

Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data

#End Region

Public Class MRDPatientLinkingBLL

#Region "Get Patient Linking"

    ''' <summary>
    ''' The public name differs from the DAL call: this forwards to GetPatient.
    ''' </summary>
    Public Function GetPatientDetails(ByVal PatientNo As String) As DataTable

        Dim PatientLinkingDAL As MRDPatientLinkingDAL = New MRDPatientLinkingDAL()

        Return PatientLinkingDAL.GetPatient(PatientNo)

    End Function

#End Region


#Region "Save"

    ''' <summary>
    ''' The patient number and its full list of link records are handed to the DAL together in one
    ''' call.
    ''' </summary>
    Public Function Save(ByVal Patientno As String, ByVal lstPatLinking As List(Of MRDPatientLInkingDTO)) As Boolean

        Dim PatientLinkingDAL As MRDPatientLinkingDAL = New MRDPatientLinkingDAL()

        Return PatientLinkingDAL.Save(Patientno, lstPatLinking)

    End Function


#End Region

#Region "Load And Search Data"

    ''' <summary>
    ''' Forwards to the DAL's LoadPatientLinking under a different public name.
    ''' </summary>
    Public Function LoadRelationPatients(ByVal PatientNo As String) As DataTable

        Dim PatientLinkingDAL As MRDPatientLinkingDAL = New MRDPatientLinkingDAL()

        Return PatientLinkingDAL.LoadPatientLinking(PatientNo)

    End Function

    ''' <summary>
    ''' Both the patient number and the address text are passed to LoadSearchPatients as given.
    ''' </summary>
    Public Function LoadSearch(ByVal PatientNo As String, ByVal Address1 As String) As DataTable

        Dim PatientLinkingDAL As MRDPatientLinkingDAL = New MRDPatientLinkingDAL()

        Return PatientLinkingDAL.LoadSearchPatients(PatientNo, Address1)

    End Function

#End Region

#Region " Get Patient Message"

    Public Function CheckPatientMessage(ByVal ptno As String) As DataTable

        Dim PatientLinkingDAL As MRDPatientLinkingDAL = New MRDPatientLinkingDAL()

        Return PatientLinkingDAL.CheckPatientMessage(ptno)

    End Function

#End Region

End Class
