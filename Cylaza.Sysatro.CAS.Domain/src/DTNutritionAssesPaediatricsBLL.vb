' Forwards paediatric nutrition assessment saves, updates and reads to
' DTNutritionAssesPaediatricsDAL, making a new DAL object for each call. The Boolean results come
' back from the DAL unchanged.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class DTNutritionAssesPaediatricsBLL

    Public Function SaveNutritionAssessmentPaediatrics(ByVal DTnutridto As DTNutritionAssesPaediatricsDto) As Boolean
        Dim _nutriDal As New DTNutritionAssesPaediatricsDAL
        Return _nutriDal.SaveNutritionAssessmentPaediatrics(DTnutridto)
    End Function
    Public Function UpdateNutritionAssessmentPaediatrics(ByVal DTnutridto As DTNutritionAssesPaediatricsDto) As Boolean
        Dim _nutriDal As New DTNutritionAssesPaediatricsDAL
        Return _nutriDal.UpdateNutritionAssessmentPaediatrics(DTnutridto)
    End Function

    ''' <summary>
    ''' Every filter is optional and defaults to an empty string, which is passed on as it is; the
    ''' DAL decides what an empty filter matches.
    ''' </summary>
    Public Function GetNutritionaAssessments(Optional ByVal Ip_No As String = "", Optional ByVal Pt_No As String = "", Optional ByVal VSC_SLNO As String = "") As DataTable
        Dim _nutriDAL As New DTNutritionAssesPaediatricsDAL
        Return _nutriDAL.GetNutritionaAssessments(Ip_No, Pt_No, VSC_SLNO)
    End Function
End Class
