' Fetches doctors through a fresh CADoctorDAL, passing an optional filter string that defaults to
' empty.
Imports System
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class CADoctorBLL
    Public Function GetDoctors(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim oCADoctorDAL As New CADoctorDAL
        Return oCADoctorDAL.GetDoctors(sFilterConditions)
    End Function
End Class
