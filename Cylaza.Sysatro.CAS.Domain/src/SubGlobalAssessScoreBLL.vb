' Forwards saves, updates and lookups of subjective global assessment scores to
' SubGlobalAssessScoreDAL, using a new DAL object for each call. No checks or changes are made
' here.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class SubGlobalAssessScoreBLL

    Public Function Save(ByVal subGlobal As SubGlobalAssessScoreDto) As Boolean
        Dim oSubGlobalDAL As New SubGlobalAssessScoreDAL()
        Return oSubGlobalDAL.Save(subGlobal)
    End Function
    ''' <summary>
    ''' When no filter is given, the default empty string is passed through unchanged, and the DAL
    ''' decides what that returns.
    ''' </summary>
    Public Function GetSubglobalAssessment(Optional ByVal sFilter As String = "") As DataTable
        Dim oSubGlobalDAL As New SubGlobalAssessScoreDAL()
        Return oSubGlobalDAL.GetSubglobalAssessment(sFilter)
    End Function
    Public Function Update(ByVal subGlobal As SubGlobalAssessScoreDto) As Boolean
        Dim oSubGlobalDAL As New SubGlobalAssessScoreDAL()
        Return oSubGlobalDAL.Update(subGlobal)
    End Function
    Public Function GetSubglobalAssessmentPrint(ByVal ptno As String, ByVal visitorIpno As String, ByVal doccode As String, ByVal type As String) As DataTable
        Dim oSubGlobalDAL As New SubGlobalAssessScoreDAL()
        Return oSubGlobalDAL.GetSubglobalAssessmentPrint(ptno, visitorIpno, doccode, type)
    End Function
End Class
