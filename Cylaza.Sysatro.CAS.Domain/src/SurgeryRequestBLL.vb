' Forwards surgery request, release, declaration and completion queries to SurgeryRequestDAL. Some
' methods keep the DAL in a local variable and others create it inline, but every call gets a
' fresh instance and nothing is shared between calls. Arguments and results pass through
' unchanged, so filtering and defaults are decided in the DAL.
Imports System.Data
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class SurgeryRequestBLL

    ''' <summary>
    ''' The default #12:00:00 AM# has no date part, so it equals Date.MinValue (01/01/0001
    ''' midnight). When a caller omits FrmDate or ToDate, that value is what the DAL receives.
    ''' </summary>
    Public Function GetSurgeryRequestList(ByVal DoCode As String, Optional ByVal FrmDate As Date = #12:00:00 AM#, Optional ByVal ToDate As Date = #12:00:00 AM#) As DataTable
        Dim oSurgeryRequestDal As New SurgeryRequestDAL
        Return oSurgeryRequestDal.GetSurgeryRequestList(DoCode, FrmDate, ToDate)
    End Function

    Public Function GetSurgeryRequestDetails(ByVal SrSlno As String) As DataTable
        Dim oSurgeryRequestDal As New SurgeryRequestDAL
        Return oSurgeryRequestDal.GetSurgeryRequestDetails(SrSlno)
    End Function

    Public Function GetSurgeryDiagnosis(ByVal SrSlno As String, Optional ByVal srCode As String = "") As DataTable
        Dim oSurgeryRequestDal As New SurgeryRequestDAL
        Return oSurgeryRequestDal.GetSurgeryDiagnosis(SrSlno, srCode)
    End Function
    Public Function GetSurgCompletedDetails(ByVal ipno As String, ByVal ptno As String, ByVal docode As String, ByVal mhcode As String) As DataTable
        Dim oSurgeryRequestDal As New SurgeryRequestDAL
        Return oSurgeryRequestDal.GetSurgCompletedDetails(ipno, ptno, docode, mhcode)
    End Function
    ''' <summary>
    ''' This takes the same four keys as GetSurgCompletedDetails plus tbslno.
    ''' GetSurgeryRequsetStatus takes the same five keys.
    ''' </summary>
    Public Function GetLastSurgCompletedDetails(ByVal ipno As String, ByVal ptno As String, ByVal docode As String, ByVal mhcode As String, ByVal tbslno As String) As DataTable
        Dim oSurgeryRequestDal As New SurgeryRequestDAL
        Return oSurgeryRequestDal.GetLastSurgCompletedDetails(ipno, ptno, docode, mhcode, tbslno)
    End Function

    Public Function GetLastSurgSerialNo(ByVal ipno As String, ByVal ptno As String, ByVal docode As String, ByVal mhcode As String) As String
        Dim oSurgeryRequestDal As New SurgeryRequestDAL
        Return oSurgeryRequestDal.GetLastSurgSerialNo(ipno, ptno, docode, mhcode)
    End Function
    ''' <summary>
    ''' A single header DTO and a list of the same DTO type are both handed to the DAL in one call.
    ''' The returned Boolean is the DAL's own result.
    ''' </summary>
    Public Function SaveSurgeryReleaseRequest(ByVal _surgerydto As SurgeryReleaseRequestDTO, ByVal _ListSurgery As List(Of Cylaza.Sysatro.CAS.Core.SurgeryReleaseRequestDTO)) As Boolean

        Return New SurgeryRequestDAL().SaveSurgeryReleaseRequest(_surgerydto, _ListSurgery)

    End Function
    Public Function GetSurgeryRequsetStatus(ByVal ipno As String, ByVal ptno As String, ByVal docode As String, ByVal mhcode As String, ByVal tbslno As String) As DataTable

        Return New SurgeryRequestDAL().GetSurgeryRequsetStatus(ipno, ptno, docode, mhcode, tbslno)

    End Function
    ''' <summary>
    ''' Only pcdslno and mhcode identify the release request to cancel. The patient and doctor keys
    ''' used by the status query are not passed.
    ''' </summary>
    Public Function CancelSurgeryReleaseRequest(ByVal pcdslno As String, ByVal mhcode As String) As Boolean

        Return New SurgeryRequestDAL().CancelSurgeryReleaseRequest(pcdslno, mhcode)

    End Function
    Public Function GetSurgeryDetails(ByVal DoCode As String, ByVal dDate As Date) As DataTable

        Return New SurgeryRequestDAL().GetSurgeryDetails(DoCode, dDate)

    End Function
    Public Function GetSurgeryDeclarationDetails(ByVal ptno As String, ByVal dDate As Date, ByVal docode As String, ByVal tbslno As String) As DataTable

        Return New SurgeryRequestDAL().GetSurgeryDeclarationDetails(ptno, dDate, docode, tbslno)

    End Function
    Public Function GetSurgeryDescription(ByVal ptno As String, ByVal dDate As Date, ByVal docode As String, ByVal tbslno As String) As DataTable

        Return New SurgeryRequestDAL().GetSurgeryDescription(ptno, dDate, docode, tbslno)

    End Function
End Class
