' Reads the tax rows tied to one SR_CODE and SRC_MHCODE pair by joining TAX with SURMAST_MULTI,
' and returns them as a DataTable with a zero default for missing split percentages.
Imports System.Data.OleDb
Imports FentaVo.Sysatro.CAS.Core
Imports System.IO
Imports System.Web
Imports System.Data
Imports System.Data.SqlDbType
Imports System.Reflection
Partial Public Class TheaterDAL

#Region "Proforma Tax and VAT Creation"

    Public Function GetTaxDetails(ByVal SurgCode As String, ByVal Mh_code As String) As DataTable

        Dim App As New AppSettings
        Dim ds As DataTable
        Dim cn As New OleDbConnection
        Dim cm As New OleDbCommand
        ds = New DataTable

        Dim mstrSQLSelect As String = ""

        Try
            cn.ConnectionString = App.GetConnectionString()
            cn.Open()
            cm.Connection = cn
            ' Only SURMAST_MULTI rows whose SRC_TAXCODE matches a TAX code are returned.
            mstrSQLSelect = "  SELECT TAX.TX_CODE  TX_CODE , " & _
                " TAX.TXC_DESC  TXC_DESC," & _
                 " TAX.TXN_SALPER TXN_SALPER , " & _
                 "NVL(SURMAST_MULTI.SRN_TAXSPLITPER , 0) SRN_TAXSPLITPER " & _
                 "FROM " & _
                 "TAX, SURMAST_MULTI " & _
                 "WHERE " & _
                 "SURMAST_MULTI.SR_CODE = ?" & _
                 " AND SURMAST_MULTI.SRC_MHCODE = ?" & _
                 " AND SURMAST_MULTI.SRC_TAXCODE = TAX.TX_CODE "
            cm.CommandText = mstrSQLSelect
            ' OleDb binds "?" markers by position, so these adds must keep the placeholders'
            ' order; Nothing is sent as an empty string.
            cm.Parameters.AddWithValue("?", If(SurgCode, String.Empty))
            cm.Parameters.AddWithValue("?", If(Mh_code, String.Empty))
            Using dr As OleDbDataReader = cm.ExecuteReader()
                ' No matching rows leaves a table with columns but no rows.
                ds.Load(dr)
            End Using
            cn.Close()
            Return ds
        Catch ex As Exception
            App.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & _
                                   MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message _
                                  & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                   MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Failures are logged and reported as Nothing, so callers must check for it.
            Return Nothing
        Finally
            ' This runs after either Return, and closing an already closed connection does
            ' nothing.
            cn.Close()
            cm.Dispose()
            cn.Dispose()
            App = Nothing
        End Try

    End Function


#End Region
End Class
