' Runs two read-only queries over an OleDb connection built from the AppSettings connection
' string. One finds open refund request serial numbers for a list of module serial numbers under
' one MH_CODE; the other reads the threshold alert hour from Opparam. Each method opens its own
' connection and loads a DataTable from a reader. On any exception it logs through SaveTextToFile
' with the current request URL and returns Nothing, and the command and connection are disposed in
' Finally.
Imports System.Data
Imports System.Data.OleDb
Imports FentaVo.Sysatro.CAS.BusinessObjects
Imports Cylaza.Sysatro.CAS.SqlDataLayer.SqlHelper
Imports System.Web
Partial Public Class OPBillDAL

    Public Function GetRequestSlnos(ByVal bmcslno As String, ByVal MhCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDbCon As OleDbConnection
        Dim command As New OleDbCommand
        Dim strSQL As String = ""
        Dim dtResults As DataTable
        objDbCon = New OleDbConnection
        Try
            objDbCon.ConnectionString = objAppSettings.GetConnectionString
            objDbCon.Open()
            command.Connection = objDbCon
            Dim dtRegID As New DataTable
            ' The input is split on the literal "','", so A','B','C gives three values; a Nothing
            ' input becomes one empty value, which keeps the IN list from being empty.
            Dim slnos As String() = If(bmcslno, String.Empty).Split(New String() {"','"}, StringSplitOptions.None)
            ' Builds one positional "?" per value, so "A','B" becomes IN (?,?).
            Dim slnoMarkers(slnos.Length - 1) As String
            For i As Integer = 0 To slnos.Length - 1
                slnoMarkers(i) = "?"
            Next
            strSQL = " select distinct refundreqmast.RRC_SLNO   "
            strSQL += "from refundreqmast,refundreqdetl  "
            strSQL += "where refundreqdetl.RFC_MODULESLNO IN (" & String.Join(",", slnoMarkers) & ")  "
            strSQL += "and refundreqdetl.RFC_CANCEL='N' and  refundreqmast.RRC_SLNO(+)=refundreqdetl.RRC_SLNO "
            strSQL += "and refundreqmast.RFC_CLOSE='N' "
            strSQL += "and refundreqdetl.MH_CODE=?   "

            command.CommandText = strSQL
            ' OleDb binds parameters by position, not by the "@Slno" names, so these must be added
            ' in the same order as the markers.
            For i As Integer = 0 To slnos.Length - 1
                command.Parameters.AddWithValue("@Slno" & i.ToString(), slnos(i))
            Next
            ' Added last because its "?" is the final marker in the statement.
            command.Parameters.AddWithValue("@MhCode", If(MhCode, String.Empty))
            Using objDR As OleDbDataReader = command.ExecuteReader()
                dtRegID.Load(objDR)
            End Using
            dtResults = dtRegID


        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl.ToString() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dtResults = Nothing
        Finally
            command.Dispose()
            objDbCon.Dispose()
        End Try
        Return dtResults
    End Function
    Public Function GetthresholdAlertHr() As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDbCon As New OleDbConnection
        Dim objBM As DataTable
        Dim command As OleDbCommand
        Dim dtResults As DataTable
        objBM = New DataTable
        command = New OleDbCommand
        Dim strSQL As String = ""
        Try
            objDbCon.ConnectionString = objAppSettings.GetConnectionString
            objDbCon.Open()
            command.Connection = objDbCon
            ' Nvl turns a null setting into 0; if Opparam has no rows the table comes back empty
            ' rather than Nothing.
            strSQL = "Select Nvl(opn_threshold_alert_hr,0) opn_threshold_alert_hr From Opparam"
            command.CommandText = strSQL
            Using objDR As OleDbDataReader = command.ExecuteReader()
                objBM.Load(objDR)
            End Using
            ' Closing here is only on success; the Dispose in Finally also releases the connection
            ' when the query throws.
            objDbCon.Close()
            dtResults = objBM
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl.ToString() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dtResults = Nothing
        Finally
            command.Dispose()
            objDbCon.Dispose()
        End Try
        Return dtResults
    End Function
End Class
