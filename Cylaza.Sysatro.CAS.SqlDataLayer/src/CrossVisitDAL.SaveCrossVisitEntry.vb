' Saves a cross-visit row inside one OleDb transaction: the DTO flags choose one statement, its
' positional parameters are bound, then it executes and commits. The flags are tested in order, so
' removal wins over editing, and an edit without a serial number falls through to an insert.
' Missing user and HoCode values come from the web session.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Data.OleDb

Partial Public Class CrossVisitDAL
    ''' <summary>
    ''' Writes one cross-visit request to PATCROSSVISIT, the rows GetAllVisitByIpNo and
    ''' CheckCrossVisitAvailable read. IsRemoved cancels the request (CV_STATUS 'C'), IsEdited
    ''' rewrites doctor, date, code and reason of Cross_Visit_SlNo, otherwise a new pending request
    ''' is added under the next CV_SLNO, which is set back on the DTO. False after rollback and
    ''' logging on failure.
    ''' </summary>
    Public Function SaveCrossVisitEntry(ByVal CrossVistDto As CrossVisitDto) As Boolean
        Dim cAppSetting As New AppSettings
        Dim cmdVisit As New OleDbCommand
        Dim cBridge As New OleDbConnection
        Dim trVisit As OleDbTransaction = Nothing
        Dim strSqlQry As String = ""
        Try
            cBridge.ConnectionString = cAppSetting.GetConnectionString
            cBridge.Open()
            cmdVisit.Connection = cBridge
            ' Begun before any statement so that the serial lookup and the write share one
            ' transaction; OleDb requires the command to carry it.
            trVisit = cBridge.BeginTransaction
            cmdVisit.Transaction = trVisit

            With CrossVistDto
                If .IsRemoved Then
                    strSqlQry = "UPDATE PATCROSSVISIT SET CV_STATUS = 'C', US_CODE = ? WHERE CV_SLNO = ?"
                    ' The session is read only when UserCode is Nothing; an empty fallback is
                    ' stored as NULL by Oracle.
                    cmdVisit.Parameters.AddWithValue("?", If(.UserCode, If(HttpContext.Current.Session("UserCode"), "")))
                    cmdVisit.Parameters.AddWithValue("?", If(.Cross_Visit_SlNo, ""))
                ' Len(Nothing) is 0, so a missing serial number makes this an insert.
                ElseIf .IsEdited AndAlso Len(.Cross_Visit_SlNo) > 0 Then
                    strSqlQry = "UPDATE PATCROSSVISIT SET DO_CODE = ?, CV_DATE = ?, CV_CODE = ?, CV_REASON = ?, US_CODE = ? WHERE CV_SLNO = ?"
                    cmdVisit.Parameters.AddWithValue("?", If(.DoCode, ""))
                    ' Date.MinValue counts as unset and becomes the server's current time.
                    cmdVisit.Parameters.AddWithValue("?", If(.Cross_Visit_Date = Date.MinValue, DateTime.Now, .Cross_Visit_Date))
                    cmdVisit.Parameters.AddWithValue("?", If(.Cross_Visit_Code, ""))
                    cmdVisit.Parameters.AddWithValue("?", If(.Cross_Visit_Reason, ""))
                    cmdVisit.Parameters.AddWithValue("?", If(.UserCode, If(HttpContext.Current.Session("UserCode"), "")))
                    cmdVisit.Parameters.AddWithValue("?", .Cross_Visit_SlNo)
                Else
                    ' NVL makes an empty table give 1; if the highest CV_SLNO is 41, the new row
                    ' gets 42.
                    cmdVisit.CommandText = "SELECT NVL(MAX(CV_SLNO),0) + 1 FROM PATCROSSVISIT"
                    ' Assigned before the insert runs, so after a rollback the DTO still holds
                    ' this number.
                    .Cross_Visit_SlNo = CStr(cmdVisit.ExecuteScalar)
                    strSqlQry = "INSERT INTO PATCROSSVISIT (CV_SLNO, IP_NO, PT_NO, DO_CODE, CV_DATE, CV_CODE, CV_REASON, CV_STATUS, CVC_IPOP, US_CODE, CVC_MHCODE) "
                    ' CV_STATUS and CVC_IPOP are literals, leaving nine placeholders bound in
                    ' column order.
                    strSqlQry = strSqlQry & "VALUES (?, ?, ?, ?, ?, ?, ?, 'P', 'I', ?, ?)"
                    cmdVisit.Parameters.AddWithValue("?", .Cross_Visit_SlNo)
                    cmdVisit.Parameters.AddWithValue("?", If(.IpNo, ""))
                    cmdVisit.Parameters.AddWithValue("?", If(.Patient_No, ""))
                    cmdVisit.Parameters.AddWithValue("?", If(.DoCode, ""))
                    cmdVisit.Parameters.AddWithValue("?", If(.Cross_Visit_Date = Date.MinValue, DateTime.Now, .Cross_Visit_Date))
                    cmdVisit.Parameters.AddWithValue("?", If(.Cross_Visit_Code, ""))
                    cmdVisit.Parameters.AddWithValue("?", If(.Cross_Visit_Reason, ""))
                    cmdVisit.Parameters.AddWithValue("?", If(.UserCode, If(HttpContext.Current.Session("UserCode"), "")))
                    cmdVisit.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
                End If
            End With
            cmdVisit.CommandText = strSqlQry
            cmdVisit.ExecuteNonQuery()
            trVisit.Commit()
            ' Set only after the commit succeeds.
            CrossVistDto.IsSaved = True
            Return True
        Catch ex As Exception
            ' trVisit is still Nothing if Open or BeginTransaction failed, so there is nothing to
            ' roll back.
            If trVisit IsNot Nothing Then trVisit.Rollback()
            Call cAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Disposing in Finally closes the connection on every path.
            cmdVisit.Dispose()
            cBridge.Dispose()
        End Try
    End Function
End Class
