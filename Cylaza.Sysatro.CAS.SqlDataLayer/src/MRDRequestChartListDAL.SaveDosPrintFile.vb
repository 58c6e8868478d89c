' Writes one print text into DOSPRINTFILE inside a transaction and returns its serial. The serial
' is the table's highest DPN_SLNO plus one. The user code comes from the ASP.NET session, so this
' needs a live request.
Partial Public Class MRDRequestChartListDAL

    ''' <summary>
    ''' Stores the print text under the next serial of DOSPRINTFILE and returns that serial, the key
    ''' GetDosPrintFile reads it back by. Returns 0 after a logged failure.
    ''' </summary>
    Public Function SaveDosPrintFile(ByVal _PrintString As String) As Int64
        Dim oDB As New AppSettings()
        Dim oCmd As New OleDb.OleDbCommand()
        Dim oConn As New OleDb.OleDbConnection()
        Dim oTrans As OleDb.OleDbTransaction = Nothing
        Dim nSlno As Int64
        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans
            ' NVL turns the MAX of an empty table into 0, so the first serial is 1. If the highest
            ' existing serial is 41, the next one is 42.
            oCmd.CommandText = "SELECT NVL(MAX(DPN_SLNO),0) + 1 FROM DOSPRINTFILE"
            nSlno = CLng(oCmd.ExecuteScalar())
            oCmd.CommandText = "INSERT INTO DOSPRINTFILE (DPN_SLNO, DPC_DESCRIPTION, US_CODE, DPD_DATE) VALUES (?, ?, ?, SYSDATE)"
            oCmd.Parameters.AddWithValue("?", nSlno)
            oCmd.Parameters.AddWithValue("?", If(_PrintString, ""))
            ' Appending "" turns a missing session value into an empty string.
            oCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("UserCode") & "")
            oCmd.ExecuteNonQuery()
            oTrans.Commit()
            oConn.Close()
            Return nSlno
        Catch ex As Exception
            ' The check skips the rollback when the failure happened before BeginTransaction.
            If oTrans IsNot Nothing Then oTrans.Rollback()
            oDB.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

End Class
