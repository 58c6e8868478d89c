' Loads and saves diet marking rows for a date, nursing station and supply time through a new
' DietMarkDAL on each call. Results are returned unchanged.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Public Class DietMarkBLL

    Public Function GetDietMarkList(_DietDate As DateTime, _Nscode As String, _SupplyTimeCode As String, Optional _ptno As String = "") As DataTable
        Dim objData = New DietMarkDAL()
        Return objData.GetDietMarkList(_DietDate, _Nscode, _SupplyTimeCode, _ptno)
    End Function

    Public Function SaveDietMarkList(dietMarkList As List(Of DietMarkDto)) As Boolean
        Dim objData = New DietMarkDAL()
        Return objData.SaveDietMarkList(dietMarkList)
    End Function
    ''' <summary>
    ''' Takes the same list type as SaveDietMarkList but calls the data layer's separate bill-side
    ''' save.
    ''' </summary>
    Public Function SaveDietMarkListFromBill(dietMarkList As List(Of DietMarkDto)) As Boolean
        Dim objData = New DietMarkDAL()
        Return objData.SaveDietMarkListFromBill(dietMarkList)
    End Function


End Class
