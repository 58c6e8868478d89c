''' <summary>
''' Saves, updates and reads incident reports by creating a new UnusualIncidentDAL inside each call
''' and returning its result unchanged, so no state is held between calls.
''' </summary>
Public Class UnusualIncidentBLL

    ''' <summary>
    ''' Returns the DAL's String, unlike the Boolean from Updateincdent.
    ''' </summary>
    Public Function SaveIncident(ByVal subGlobal As Cylaza.Sysatro.CAS.Core.UnusualIncidentDto) As String
        Dim DAL As New Cylaza.Sysatro.CAS.SqlDataLayer.UnusualIncidentDAL
        Return DAL.SaveIncident(subGlobal)
    End Function

    Public Function Updateincdent(ByVal subGlobal As Cylaza.Sysatro.CAS.Core.UnusualIncidentDto) As Boolean
        Dim DAL As New Cylaza.Sysatro.CAS.SqlDataLayer.UnusualIncidentDAL
        Return DAL.Updateincdent(subGlobal)
    End Function

    ''' <summary>
    ''' Both dates are required and forwarded unchanged.
    ''' </summary>
    Public Function GetIncdentReports(ByVal incedentdate As Date, ByVal reportdate As Date) As DataTable
        Dim DAL As New Cylaza.Sysatro.CAS.SqlDataLayer.UnusualIncidentDAL
        Return DAL.GetIncdentReports(incedentdate, reportdate)
    End Function
    Public Function LoadReports(ByVal slno As String) As DataTable
        Dim DAL As New Cylaza.Sysatro.CAS.SqlDataLayer.UnusualIncidentDAL
        Return DAL.LoadReports(slno)
    End Function


End Class
