' Passes diet assessment follow-up saves and reads straight to DTAssesmentFollowUpDAL. Each call
' makes a fresh DAL object, so nothing is kept between calls.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer


Public Class DTAssesmentFollowupBLL

    Function SaveDietFollowUp(ByVal DtFollowUPdto As DTAssessmentFollowupDto) As Boolean
        Dim _DTAssessmentFollowupDal As New DTAssesmentFollowUpDAL
        Return _DTAssessmentFollowupDal.SaveDietFollowUp(DtFollowUPdto)
    End Function

    Function GetDietAssessmentFollowUp(ByVal ptno As String, ByVal visitorIpno As String, ByVal doccode As String, ByVal type As String) As DataTable
        Dim _DTAssessmentFollowupDal As New DTAssesmentFollowUpDAL
        Return _DTAssessmentFollowupDal.GetDietAssessmentFollowUp(ptno, visitorIpno, doccode, type)
    End Function

    ''' <summary>
    ''' Takes the same four arguments as GetDietAssessmentFollowUp, in the same order, but calls the
    ''' DAL's print query instead.
    ''' </summary>
    Function GetDietAssesmentFollowupPrint(ByVal ptno As String, ByVal visitorIpno As String, ByVal doccode As String, ByVal type As String) As DataTable
        Dim _DTAssessmentFollowupDal As New DTAssesmentFollowUpDAL
        Return _DTAssessmentFollowupDal.GetDietAssesmentFollowupPrint(ptno, visitorIpno, doccode, type)
    End Function

End Class
