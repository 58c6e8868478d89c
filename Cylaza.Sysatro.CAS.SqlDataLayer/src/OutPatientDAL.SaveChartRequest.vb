' Saves a batch of chart requests in one OleDb transaction. A request with no serial first gets
' one from gen_reqslno (or a local fallback) and is then inserted; a request with a serial updates
' its row. Both statements take the same first seven values in the same order, so one loop fills
' them.
Partial Public Class OutPatientDAL

    ''' <summary>
    ''' Saves chart (record) requisitions: each request becomes a RECORDREQUISITION row numbered by
    ''' gen_reqslno, open (not cancelled, not yet out) as CheckChartOut and the chart desk read
    ''' it; a request that already has a serial is updated. One transaction; False after a logged
    ''' failure.
    ''' </summary>
    Public Function SaveChartRequest(ByVal _PTList As List(Of Cylaza.Sysatro.CAS.Core.ChartRequestDto)) As Boolean
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDb.OleDbConnection
        Dim myOleDbCommand As New OleDb.OleDbCommand
        ' Starts as Nothing so that the Catch block rolls back only when BeginTransaction has
        ' already succeeded.
        Dim myTrans As OleDb.OleDbTransaction = Nothing
        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            myOleDbCommand.Connection = MyConn
            myTrans = MyConn.BeginTransaction
            myOleDbCommand.Transaction = myTrans
            For Each oRequest As Cylaza.Sysatro.CAS.Core.ChartRequestDto In _PTList
                With oRequest
                    ' IIf evaluates both branches, so the session is read even when RRC_MHCODE is
                    ' set; an HttpContext with a session must be present for every request.
                    Dim sMhCode As String = IIf(.RRC_MHCODE & "" = "", System.Web.HttpContext.Current.Session("HoCode") & "", .RRC_MHCODE)
                    ' A serial that is Nothing or empty marks the request as new; any other value
                    ' makes it an update keyed on that serial.
                    Dim bNew As Boolean = .RR_SLNO & "" = ""
                    myOleDbCommand.Parameters.Clear()
                    If bNew Then
                        myOleDbCommand.CommandText = "select gen_reqslno(?,?) from dual"
                        myOleDbCommand.Parameters.AddWithValue("?", DateTime.Now.Year)
                        myOleDbCommand.Parameters.AddWithValue("?", sMhCode)
                        ' The generated serial is written back onto the caller's object, and it
                        ' stays there even if the transaction later rolls back.
                        .RR_SLNO = myOleDbCommand.ExecuteScalar() & ""
                        ' This fallback is used when the function returns nothing. For example,
                        ' code "AB" gives "AB", then the two-digit year, then "000001".
                        If .RR_SLNO = "" Then .RR_SLNO = sMhCode & DateTime.Now.ToString("yy") & "000001"
                        myOleDbCommand.Parameters.Clear()
                        myOleDbCommand.CommandText = "INSERT INTO RECORDREQUISITION (RRC_DESC, OU_CODE, RRC_TAKEN, RRC_REQBY, RRC_CHATOUTSTATUS, RRC_CHARTPRINT, RR_SLNO, PT_NO, RRD_DATE, US_CODE, RRC_MHCODE, RRC_CANCEL) " &
                                                     "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, NULL)"
                    Else
                        myOleDbCommand.CommandText = "UPDATE RECORDREQUISITION SET RRC_DESC = ?, OU_CODE = ?, RRC_TAKEN = ?, RRC_REQBY = ?, RRC_CHATOUTSTATUS = ?, RRC_CHARTPRINT = ? WHERE RR_SLNO = ?"
                    End If
                    ' Order matters: these seven values fill the first seven '?' of both
                    ' statements. For the UPDATE, the seventh is the WHERE key RR_SLNO. Nothing
                    ' becomes "", and a missing chart-out status becomes "N".
                    For Each oValue As Object In New Object() {.RRC_DESC, .OU_CODE, .RRC_TAKEN, .RRC_REQBY, IIf(.RRC_CHATOUTSTATUS = Nothing, "N", CStr(.RRC_CHATOUTSTATUS)), .RRC_CHARTPRINT, .RR_SLNO}
                        myOleDbCommand.Parameters.AddWithValue("?", If(oValue, ""))
                    Next
                    ' Only the INSERT has four more placeholders (PT_NO, RRD_DATE, US_CODE,
                    ' RRC_MHCODE); RRC_CANCEL is written as a literal NULL.
                    If bNew Then
                        myOleDbCommand.Parameters.AddWithValue("?", .PT_NO & "")
                        ' A missing request date defaults to the current time; US_CODE below falls
                        ' back to the session user in the same way.
                        myOleDbCommand.Parameters.AddWithValue("?", IIf(.RRD_DATE = Nothing, DateTime.Now, .RRD_DATE))
                        myOleDbCommand.Parameters.AddWithValue("?", IIf(.US_CODE & "" = "", System.Web.HttpContext.Current.Session("UserCode") & "", .US_CODE))
                        myOleDbCommand.Parameters.AddWithValue("?", sMhCode)
                    End If
                    myOleDbCommand.ExecuteNonQuery()
                End With
            Next
            ' Commits only after every request has saved. A failure on any one rolls back all rows
            ' in the batch, including earlier ones.
            myTrans.Commit()
            MyConn.Close()
            Return True
        Catch ex As Exception
            If myTrans IsNot Nothing Then myTrans.Rollback()
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
    End Function

End Class
