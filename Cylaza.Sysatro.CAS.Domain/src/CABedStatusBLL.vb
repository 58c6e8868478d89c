' Forwards bed and nurse-station queries to CABedStatusDAL and returns its DataTable or String
' unchanged. Each method builds its own CABedStatusDAL, so the class holds no state and its calls
' need no set order.
Imports System
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class CABedStatusBLL
    ''' <summary>
    ''' All three filters are optional and default to empty strings, which are handed on as they
    ''' are. A caller that gives none queries the data layer with three empty strings.
    ''' </summary>
    Public Function GetBedStatus(Optional ByVal NSCode As String = "", Optional ByVal Filter As String = "", Optional ByVal OPFilter As String = "") As DataTable
        '----code for getting Bed status details---------------
        Dim oCaBedStatusDAL As New CABedStatusDAL

        Return oCaBedStatusDAL.GetBedStatus(NSCode, Filter, OPFilter)

    End Function
    Public Function GetBeddetails(ByVal bno As String) As DataTable
        '----code for getting Bed details---------------
        Dim oCaBedStatusDAL As New CABedStatusDAL

        Return oCaBedStatusDAL.GetBeddetails(bno)

    End Function
    Public Function GetFullNurseStations(ByVal mhcode As String) As DataTable
        Dim oCaBedStatusDAL As New CABedStatusDAL

        Return oCaBedStatusDAL.GetFullNurseStations(mhcode)

    End Function
    ''' <summary>
    ''' Unlike its neighbours, this returns a String rather than a DataTable, taken as it is from
    ''' the data layer.
    ''' </summary>
    Public Function Getbedgender(ByVal bdcode As String) As String
        '----code for getting Bed details---------------
        Dim oCaBedStatusDAL As New CABedStatusDAL

        Return oCaBedStatusDAL.Getbedgender(bdcode)

    End Function
    Public Function GetBeddetailsHome(ByVal bno As String) As DataTable
        '----code for getting Bed details---------------
        Dim oCaBedStatusDAL As New CABedStatusDAL

        Return oCaBedStatusDAL.GetBeddetailsHome(bno)

    End Function

End Class
