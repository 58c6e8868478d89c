' Lists pending reference requests, closes them, converts a request to a cross visit and reads a
' visit parameter. Each method creates its own PendingReferenceRequestDAL and passes the call
' straight through, so the methods share no state and need no call order.
Imports System.Data.SqlClient
Imports System.Data.DataTable
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer


Public Class PendingReferenceRequestBLL


    ''' <summary>
    ''' When the visit type is omitted, an empty string is passed to the DAL rather than Nothing.
    ''' </summary>
    Public Function GetPendingRequest(Optional ByVal _visitType As String = "") As DataTable
        Dim _PendingReferenceRequestDAL As PendingReferenceRequestDAL = New PendingReferenceRequestDAL
        Return _PendingReferenceRequestDAL.GetPendingRequest(_visitType)

    End Function

    ''' <summary>
    ''' The whole list goes to the DAL in one call, which returns a single Boolean for every entry
    ''' together.
    ''' </summary>
    Public Function CloseRequest(ByVal _PendingReferenceRequestDtoList As List(Of PendingReferenceRequestDto)) As Boolean
        Dim _PendingReferenceRequestDAL As PendingReferenceRequestDAL = New PendingReferenceRequestDAL
        Return _PendingReferenceRequestDAL.CloseRequest(_PendingReferenceRequestDtoList)

    End Function
    Public Function ConvertCrossVisit(ByVal _PendingReferenceRequestDto As PendingReferenceRequestDto) As Boolean
        Dim _PendingReferenceRequestDAL As PendingReferenceRequestDAL = New PendingReferenceRequestDAL
        Return _PendingReferenceRequestDAL.ConvertCrossVisit(_PendingReferenceRequestDto)

    End Function

    Public Function GetVisitParameter() As String
        Dim _PendingReferenceRequestDAL As PendingReferenceRequestDAL = New PendingReferenceRequestDAL
        Return _PendingReferenceRequestDAL.GetVisitParameter()

    End Function

End Class
