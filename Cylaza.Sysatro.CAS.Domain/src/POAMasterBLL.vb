' Forwards POA lookups to POAMasterDAL, creating a new data-access object per call and returning
' its DataTable unchanged.
Imports System.Data
Imports System.Data.SqlClient

Imports Cylaza.Sysatro.Cas.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Public Class POAMasterBLL


  Public Function POARetrieveAsDt(Optional ByVal SearchCode As String = "", Optional ByVal SearchDesc As String = "") As DataTable
        Dim objPoa As New POAMasterDAL
        Return objPoa.POARetrieveAsDt(SearchCode, SearchDesc)
    End Function
    ''' <summary>
    ''' Gives the same result as POARetrieveAsDt(PACODE), with an empty description.
    ''' </summary>
    Public Function GetPOAByPACODE(ByVal PACODE As String) As DataTable
        Dim objPoa As New POAMasterDAL
        Return objPoa.POARetrieveAsDt(PACODE, "")
    End Function



End Class
