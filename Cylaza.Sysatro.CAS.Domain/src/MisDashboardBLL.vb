' Passes the hospital code and filter date to MisDashboardDAL and returns its live dashboard
' table.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class MisDashboardBLL
    Public Function GetLiveDashboard(ByVal sHospitalCode As String, FilterDate As Date) As DataTable
        Return New MisDashboardDAL().GetLiveDashboard(sHospitalCode, FilterDate)
    End Function

End Class
