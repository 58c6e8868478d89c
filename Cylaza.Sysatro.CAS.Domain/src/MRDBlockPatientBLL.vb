' Passes patient blocking, release and patient-number validation requests straight to
' MRDBlockPatientDAL and returns its results unchanged. Each method creates its own DAL instance.
' The class therefore holds no state, and calls may come in any order. Any checking or storage is
' done in the DAL.
#Region "Imports"


Imports System
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.data
Imports Cylaza.Sysatro.CAS.Core

#End Region

Public Class MRDBlockPatientBLL

#Region "SaveBlock"

    Public Function SaveBlockPatient(ByVal _MRDPatientBlockDto As MRDBlockPatientDto) As Boolean
        Dim BlockPatientDAL As New MRDBlockPatientDAL
        Return BlockPatientDAL.SaveBlockPatient(_MRDPatientBlockDto)
    End Function

#End Region

#Region "GetBlockedPatientforRelease"

    Public Function GetBlockPatientforRelease() As DataTable
        Dim ReleasePatientDAL As New MRDBlockPatientDAL
        Return ReleasePatientDAL.GetBlockPatientforRelease()
    End Function

#End Region

#Region "Release Patient"

    ''' <summary>
    ''' The whole list of release records goes to the DAL in one call. The Boolean is the DAL's
    ''' result for the batch.
    ''' </summary>
    Public Function SaveReleasePatient(ByVal _MrdRelease As List(Of MRDReleasePatientDto)) As Boolean
        Dim ReleasePatientDAL As New MRDBlockPatientDAL
        Return ReleasePatientDAL.SaveReleasePatient(_MrdRelease)
    End Function

#End Region
#Region "Checkstart Id"

    ''' <summary>
    ''' Both bounds default to empty strings, so a caller that omits them sends "" rather than
    ''' Nothing to the DAL check.
    ''' </summary>
    Public Function CheckstartID(Optional ByVal startptno As String = "", Optional ByVal endptno As String = "") As Boolean
        Dim BlockPatientDAL As New MRDBlockPatientDAL
        Return BlockPatientDAL.CheckstartID(startptno, endptno)
    End Function

#End Region

#Region "Check Patient Registeration"
    Function CheckPatRegn(ByVal Strtptno As String, ByVal Endptno As String) As Boolean
        Dim BlockPatientDAL As New MRDBlockPatientDAL
        Return BlockPatientDAL.CheckPatRegn(Strtptno, Endptno)
    End Function
#End Region

#Region "Check patientID Validity"
    Function CheckPatientIDValidity(ByVal PatientNo As String) As Boolean
        Dim BlockPatientDAL As New MRDBlockPatientDAL
        Return BlockPatientDAL.CheckPatientIDValidity(PatientNo)

    End Function
#End Region

End Class
