' Passes bed-status queries to a new IPBedStatusDAL on each call and returns its result unchanged.
' No state is kept between calls, so the methods can be called in any order.
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class IPBedStatusBLL

    ''' <summary>
    ''' ShowHold defaults to "N" and the other three filters default to empty strings; all four
    ''' reach the data layer exactly as given.
    ''' </summary>
    Public Function GetBedStatus(Optional NSCode As String = "", Optional Filter As String = "",
            Optional ShowHold As String = "N", Optional sType As String = "") As DataTable

        Dim _IPBedStatusDAL As New IPBedStatusDAL
        Return _IPBedStatusDAL.GetBedStatus(NSCode, Filter, ShowHold, sType)
    End Function
    Public Function GetBeddetails(ByVal bno As String) As DataTable
        Dim _ipbedstatusdal As New IPBedStatusDAL
        Return _ipbedstatusdal.GetBeddetails(bno)
    End Function

    Public Function GetFullNurseStations(ByVal mhcode As String) As DataTable
        Dim _ipbedstatusdal As New IPBedStatusDAL
        Return _ipbedstatusdal.GetFullNurseStations(mhcode)
    End Function

    Public Function Getbedgender(ByVal bdcode As String) As String
        Dim _ipbedstatusdal As New IPBedStatusDAL
        Return _ipbedstatusdal.Getbedgender(bdcode)
    End Function

End Class
