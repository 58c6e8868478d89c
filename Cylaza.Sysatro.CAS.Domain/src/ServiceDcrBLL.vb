' Forwards service DCR list and detail queries to a fresh ServiceDcrDAL on each call.
Imports System.Web

Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class ServiceDcrBLL


        ''' <summary>
        ''' Both dates arrive as Strings and are passed unchanged, so their format is left to the
        ''' DAL.
        ''' </summary>
        Public Function GetServiceDcrList(oItfromDt As String, oItTodt As String) As DataTable
            Dim objDcrDal As New ServiceDcrDAL
            Return objDcrDal.GetServiceDcrList(oItfromDt, oItTodt)
        End Function

        Public Function GetServiceDcrDet(olDcrNo As String) As DataTable
            Dim objDcrDal As New ServiceDcrDAL
            Return objDcrDal.GetServiceDcrDet(olDcrNo)
        End Function

End Class
