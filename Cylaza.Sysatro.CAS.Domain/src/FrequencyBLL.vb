' Passes medicine frequency lookups and favourite saves to the data layer. Each function creates
' its own FrequencyDAL, forwards its arguments unchanged and returns that call's result, so no
' state is shared between calls.
Imports System
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class FrequencyBLL

    ''' <summary>
    ''' The defaults chosen here apply when a caller omits the argument: favourites only, consult
    ''' type "O" and regional flag "N".
    ''' </summary>
    Public Function GetFrequencies(ByVal DoCode As String, Optional ByVal bFavourites As Boolean = True, Optional ByVal sFilter As String = "", Optional ByVal ConsultType As String = "O", Optional ByVal Regionallan As String = "N") As DataTable
        Dim _MedicineFrequencyDAL As New FrequencyDAL
        Return _MedicineFrequencyDAL.GetFrequencies(DoCode, bFavourites, sFilter, ConsultType, Regionallan)
    End Function
    Public Function SaveFrequencyFavourites(ByVal _FreqList As List(Of FrequencyDTO)) As Boolean
        Dim _MedicineFrequencyDAL As New FrequencyDAL
        Return _MedicineFrequencyDAL.SaveFrequencyFavourites(_FreqList)

    End Function
    Public Function GetFrequencyFirstDosetime(ByVal sFmCode As String) As DataTable
        Dim _MedicineFrequencyDAL As New FrequencyDAL
        Return _MedicineFrequencyDAL.GetFrequencyFirstDosetime(sFmCode)

    End Function

End Class
