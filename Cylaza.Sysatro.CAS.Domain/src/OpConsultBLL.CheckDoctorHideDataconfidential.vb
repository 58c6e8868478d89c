' Forwards a doctor code to OpConsultDAL's CheckDoctorHideDataconfidential and returns its
' DataTable unchanged.
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class OpConsultBLL
    Public Function CheckDoctorHideDataconfidential(ByVal Do_code As String) As DataTable
        Dim objOPDAL As New SqlDataLayer.OpConsultDAL()
        Return objOPDAL.CheckDoctorHideDataconfidential(Do_code)
    End Function

End Class
