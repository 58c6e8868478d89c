Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class NSDoctorsDiagnosisBLL

    Public Function GetDoctorsDiagnosis(ByVal IpNo As String, Optional ByVal DocCode As String = "") As DataTable


    End Function


End Class
