' Looks up indents for search, either by indent number within a store or by a single serial key.
' Each call is forwarded to a new IndentSearchDAL, and its table is returned unchanged.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class IndentSearchBLL

    Public Function INTwiseSearch(ByVal IN_NO As String, ByVal ST_CODE As String) As DataTable
        Dim _IndentSearchDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentSearchDAL()
        Return _IndentSearchDAL.INTwiseSearch(IN_NO, ST_CODE)
    End Function
    Public Function INTwiseSearch2(ByVal INC_SLNO As String) As DataTable
        Dim _IndentSearchDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentSearchDAL()
        Return _IndentSearchDAL.INTwiseSearch2(INC_SLNO)
    End Function

End Class
