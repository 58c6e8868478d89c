' Supplies data for an inventory API: a report of purchased asset items over a date range for one
' hospital, and a check of API credentials. Both methods open their own OleDb connection from
' AppSettings, build SQL with every single quote in the inputs doubled, and dispose the command
' and connection in Finally. On failure they log the error with the current request URL and return
' a fallback value instead of throwing.
Option Strict Off
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.IO
Imports System.Reflection

Public Class InventoryAPIDAL

    ''' <summary>
    ''' Lists purchase detail lines for items flagged as assets, joined to the item, category, tax
    ''' and purchase header, and leaves out cancelled purchases (a null PUC_CANCEL counts as not
    ''' cancelled). fromDate and toDate must be text in dd/MM/yyyy form. BETWEEN includes both ends,
    ''' and results are ordered newest first. PUN_AMOUNT comes from the header, so it repeats on
    ''' every line of the same purchase.
    ''' </summary>
    Public Function GetGrnAssetItemList(ByVal fromDate As String, ByVal toDate As String, ByVal hospitalCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim strCommandText As String = ""
        Try
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn


            strCommandText = " select meddesc.IT_CODE,meddesc.ITC_DESC,meddesc.ITC_ALIAS,"
            strCommandText = strCommandText & "  MEDCATEGORY.MC_CODE,MEDCATEGORY.MCC_DESC, "
            strCommandText = strCommandText & "  purdetl.PUC_SLNO,purdetl.PDN_QTY,purdetl.PDN_RATE,purmast.PUN_AMOUNT, "
            strCommandText = strCommandText & "  tax.TX_CODE,tax.TXC_DESC,purdetl.PDN_TAXAMT,purmast.PUD_BILLDATE "
            strCommandText = strCommandText & "  from purdetl,purmast,meddesc,MEDCATEGORY,tax "
            strCommandText = strCommandText & "  where purmast.PUC_SLNO = purdetl.PUC_SLNO  "
            strCommandText = strCommandText & "  and MEDCATEGORY.MC_CODE = meddesc.MC_CODE "
            strCommandText = strCommandText & "  and purdetl.IT_CODE = meddesc.IT_CODE "
            strCommandText = strCommandText & "  and purdetl.TX_CODE = tax.TX_CODE   "
            strCommandText = strCommandText & "  and meddesc.ITC_ASSESTITEM='Y'    "
            strCommandText = strCommandText & "  and NVL (purmast.PUC_CANCEL, 'N')='N'   "
            strCommandText = strCommandText & "  and purmast.PUD_DATE BETWEEN TO_DATE ('" & fromDate.Replace("'", "''") & "','dd/MM/yyyy')    "
            strCommandText = strCommandText & "  and TO_DATE ('" & toDate.Replace("'", "''") & "','dd/MM/yyyy')   "
            strCommandText = strCommandText & "  and PURMAST.PUC_MHCODE = '" & hospitalCode.Replace("'", "''") & "'  "
            strCommandText = strCommandText & "  order by  purmast.PUD_DATE desc  "


            cmd.CommandText = strCommandText

            Using rd As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rd)
            End Using
            cn.Close()

            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failure returns the table object rather than Nothing, so callers cannot tell an
            ' error from an empty result by testing for Nothing.
            Return dt
        Finally
            cn.Dispose()
            cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns Object. The value is the count of active
    ''' APIUSERS rows whose name matches userToken ignoring case and whose AUC_AUTHID equals the
    ''' trimmed appToken exactly. A match gives at least 1, no match gives 0, and a logged failure
    ''' gives Nothing.
    ''' </summary>
    Public Function ValidateUser(ByVal userToken As String, ByVal appToken As String)
        Dim objAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As New OleDbCommand
        cn = New OleDbConnection
        Dim sqlstring As String = ""
        Dim dt As New DataTable
        Try

            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' The stored name and the token are both upper-cased, so "Admin" and "ADMIN" match the
            ' same row.
            sqlstring = " Select count(AUC_USERNAME) from APIUSERS where UPPER(AUC_USERNAME)='" & userToken.Trim.ToUpper.Replace("'", "''") & "' "
            sqlstring = sqlstring & "  and AUC_AUTHID='" & appToken.Trim.Replace("'", "''") & "' and AUC_STATUS='Y' "
            cmd.CommandText = sqlstring
            Dim objval As Object
            objval = cmd.ExecuteScalar()
            Return objval
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

 
End Class
