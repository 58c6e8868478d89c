' Forwards one type string to the matching CAQuickViewDAL loader and returns the DataTable that
' loader produces. Every method creates its own DAL object per call and caches nothing, so each
' call goes back through the data layer and the class holds no state.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class CAQuickViewBLL


    ''' <summary>
    ''' type is not validated here, so any meaning or limits it has are set by the data layer
    ''' methods that receive it.
    ''' </summary>
    Public Function LoadCAStatus(ByVal type As String) As DataTable
        Dim objLayer As New CAQuickViewDAL
        Dim dt As DataTable

        dt = objLayer.LoadCAStatus(type)
        Return dt
    End Function

    Public Function LoadTotvsMLC(ByVal type As String) As DataTable
        Dim objLayer As New CAQuickViewDAL
        Dim dt As DataTable

        dt = objLayer.LoadTotvsMLC(type)
        Return dt
    End Function

    Public Function LoadErVsAdm(ByVal type As String) As DataTable
        Dim objLayer As New CAQuickViewDAL
        Dim dt As DataTable

        dt = objLayer.LoadErVsAdm(type)
        Return dt
    End Function

    Public Function LoadErVsObservation(ByVal type As String) As DataTable
        Dim objLayer As New CAQuickViewDAL
        Dim dt As DataTable

        dt = objLayer.LoadErVsObservation(type)
        Return dt
    End Function

    Public Function LoadPendingProReq(ByVal type As String) As DataTable
        Dim objLayer As New CAQuickViewDAL
        Dim dt As DataTable

        dt = objLayer.LoadPendingProReq(type)
        Return dt
    End Function

    Public Function LoadTriage(ByVal type As String) As DataTable
        Dim objLayer As New CAQuickViewDAL
        Dim dt As DataTable

        dt = objLayer.LoadTriage(type)
        Return dt
    End Function
End Class
