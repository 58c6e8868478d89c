' Forwards item searches and per-item stock, base-date, reorder-level and manufacturing lookups to
' ItemWiseSearchDAL. Every method makes a new DAL object for its single call, so no state carries
' over.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Public Class ItemWiseSearchBLL

    Public Function ItemWiseSearch(Optional _filter As String = "", Optional counter As String = "", Optional sFrom As String = "") As DataTable
        Dim _ItemwiseSearchDAL As New ItemWiseSearchDAL
        Return _ItemwiseSearchDAL.ItemWiseSearch(_filter, counter, sFrom)
    End Function

    ''' <summary>
    ''' Takes no sFrom argument, unlike ItemWiseSearch, and both filters default to empty strings.
    ''' </summary>
    Public Function PharmacyItemWiseSearch(Optional _filter As String = "", Optional counter As String = "") As DataTable
        Dim _ItemwiseSearchDAL As New ItemWiseSearchDAL
        Return _ItemwiseSearchDAL.PharmacyItemWiseSearch(_filter, counter)
    End Function

    Public Function GetManfacturingDetailsWithItemCode(itemcode As String) As DataTable
        Dim _ItemwiseSearchDAL As New ItemWiseSearchDAL
        Return _ItemwiseSearchDAL.GetManfacturingDetailsWithItemCode(itemcode)
    End Function


    Public Function GetBaseDateDetails(itemcode As String, mhcode As String) As DataTable
        Return (New ItemWiseSearchDAL).GetBaseDateDetails(itemcode, mhcode)
    End Function

    ''' <summary>
    ''' Here mhcode is optional and defaults to an empty string, while GetBaseDateDetails and
    ''' GetStockDetails require it.
    ''' </summary>
    Public Function GetMaxMinReorderStocks(itemcode As String, stcode As String, Optional mhcode As String = "") As DataTable
        Return (New ItemWiseSearchDAL).GetMaxMinReorderStocks(itemcode, stcode, mhcode)

    End Function

    Public Function GetStockDetails(itemcode As String, mhcode As String) As DataTable
        Return (New ItemWiseSearchDAL).GetStockDetails(itemcode, mhcode)
    End Function

End Class
