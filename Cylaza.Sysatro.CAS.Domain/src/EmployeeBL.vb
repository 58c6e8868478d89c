' Forwards employee lookups to the data layer. Each function creates a new EmployeeDAL, passes its
' argument unchanged and returns the resulting DataTable. No state is kept between calls, and
' exceptions are not caught.
Imports System.Data
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class EmployeeBL

    ''' <summary>
    ''' sFilterConditions defaults to the empty string, so GetEmpDatatable() forwards "" and leaves
    ''' any filtering to the data layer.
    ''' </summary>
    Public Function GetEmpDatatable(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EmployeeDAL
        Return Obj.GetEmpDatatable(sFilterConditions)
    End Function
    Public Function GetEmpDepartment() As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EmployeeDAL
        Return Obj.GetEmpDepartment()
    End Function
    Public Function GetEmpType() As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EmployeeDAL
        Return Obj.GetEmpType()
    End Function
    Public Function GetEmpDesignation() As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EmployeeDAL
        Return Obj.GetEmpDesignation()
    End Function
    Public Function GetEmpQualification() As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EmployeeDAL
        Return Obj.GetEmpQualification()
    End Function
    Public Function GetEmpProSkills() As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EmployeeDAL
        Return Obj.GetEmpProSkills()
    End Function
    Public Function GetEmpLanguage() As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EmployeeDAL
        Return Obj.GetEmpLanguage()
    End Function
    ''' <summary>
    ''' empCoed is passed on exactly as received; no trimming or empty check happens here.
    ''' </summary>
    Public Function GetEmpDependents(ByVal empCoed As String) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EmployeeDAL
        Return Obj.GetEmpDependents(empCoed)
    End Function

End Class
