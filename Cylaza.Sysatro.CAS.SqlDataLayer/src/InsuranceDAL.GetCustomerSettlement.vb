' Looks up the customer code for a receipt collection serial number by reading one value through
' an OLE DB connection built from application settings; any failure is logged and Nothing is
' returned.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Web

Imports Cylaza.Sysatro.CAS.Core


Partial Public Class InsuranceDAL

#Region "Schemes"


#Region "20191216"
    Public Function GetCustomerSettlement(ByVal recno As String, Optional ByVal flag As String = "") As String
        Dim objAppSettings As New AppSettings
        Dim oCon As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim strCode As String = ""
        Dim strSQL As String = ""
        Dim objCodes As New DataTable
        Dim strCust As String = ""
        Try

            oCon.ConnectionString = objAppSettings.GetConnectionString
            oCon.Open()
            oCmd.Connection = oCon

            ' Only non-cancelled rows match, and a null cancel flag counts as 'N'.
            strSQL = "Select Cu_Code From Recpcollectionmast Where Nvl(Rcc_Cancel,'N') = 'N' And Rcc_Slno = ?"

            ' Flag "F" also drops finished rows; any other value, including the empty default,
            ' leaves that filter off.
            If flag = "F" Then
                strSQL = strSQL & " And Nvl(Rcc_Finish,'N') = 'N'"
            End If

            oCmd.CommandText = strSQL
            ' OLE DB binds parameters by position, so the "?" name is ignored; a Nothing recno is
            ' sent as an empty string.
            oCmd.Parameters.AddWithValue("?", If(recno, ""))
            Dim result As Object = oCmd.ExecuteScalar()

            ' When no row matches, the scalar is Nothing and CStr returns Nothing; a DBNull code
            ' throws and is handled by the Catch.
            strCust = CStr(result)
            Return strCust
        Catch ex As Exception

            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()

        End Try

    End Function
#End Region


#End Region

End Class
