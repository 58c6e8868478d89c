' Passes GRN asset item queries and token validation straight to InventoryAPIDAL, creating a new
' DAL object per call. Dates stay as strings, and ValidateUser's Object result is returned
' untouched.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class InventoryAPIBLL

    Public Function GetGRNAssetItemsList(fromDate As String, toDate As String, hospitalCode As String) As DataTable
        Dim objInventoryAPI As New InventoryAPIDAL
        Return objInventoryAPI.GetGrnAssetItemList(fromDate, toDate, hospitalCode)

    End Function

    Public Function ValidateUser(userToken As String, appToken As String) As Object
        Dim objInventoryAPI As New InventoryAPIDAL
        Return objInventoryAPI.ValidateUser(userToken, appToken)
    End Function
End Class
