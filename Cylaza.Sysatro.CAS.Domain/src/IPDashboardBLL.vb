' Supplies inpatient dashboard data by passing each request to a new IPDashboardDAL and returning
' its DataTable.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class IPDashboardBLL

    Public Function GetPatientList(ByVal mhcode As String, ByVal fdate As Date, ByVal tdate As Date) As DataTable
        Dim _ipdashDAL As New IPDashboardDAL
        Return _ipdashDAL.GetPatientList(mhcode, fdate, tdate)
    End Function
    Public Function GetBOR(ByVal mhcode As String, ByVal fdate As Date, ByVal tdate As Date) As DataTable
        Dim _ipdashDAL As New IPDashboardDAL
        Return _ipdashDAL.GetBOR(mhcode, fdate, tdate)
    End Function
    ''' <summary>
    ''' GetALOS and totbed take only mhcode, while GetPatientList and GetBOR also take a from-date
    ''' and a to-date.
    ''' </summary>
    Public Function GetALOS(ByVal mhcode As String) As DataTable
        Dim _ipdashDAL As New IPDashboardDAL
        Return _ipdashDAL.GetALOS(mhcode)
    End Function
    Public Function totbed(ByVal mhcode As String) As DataTable
        Dim _ipdashDAL As New IPDashboardDAL
        Return _ipdashDAL.totbed(mhcode)
    End Function
End Class
