' Lists pending issue marks, reads their details and saves marks. Each call goes through a new
' CAIssueMarkingDAL and returns its result unchanged.
Imports System
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class CAIssueMarkingBLL

    Public Function GetIssuedMarkPending(ByVal _OutletCode As String) As DataTable
        Dim objIssueMark As New CAIssueMarkingDAL
        Return objIssueMark.GetIssuedMarkPending(_OutletCode)
    End Function

    Public Function GetIssuedMarkDetls(ByVal _MasterSlno As String) As DataTable
        Dim objIssueMark As New CAIssueMarkingDAL
        Return objIssueMark.GetIssuedMarkDetls(_MasterSlno)
    End Function

    ''' <summary>
    ''' The whole list of master serial numbers goes to the data layer in one call, together with
    ''' the outlet code.
    ''' </summary>
    Public Function SaveIssueMarking(ByVal _MastSlno As List(Of String), ByVal _OutletCode As String) As Boolean
        Dim objIssueMark As New CAIssueMarkingDAL
        Return objIssueMark.SaveIssueMarking(_MastSlno, _OutletCode)
    End Function

End Class
