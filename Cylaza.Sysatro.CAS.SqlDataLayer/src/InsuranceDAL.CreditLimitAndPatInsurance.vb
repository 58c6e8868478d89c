' Records insurance limits for a patient and moves an insurance pre-authorization request
' (INSPREREQMST) through its workflow, each call running as one OLE DB transaction. The three
' public functions share one pattern. Each opens a connection from AppSettings, begins a
' transaction and runs one or two fixed statements on a single reused command. It then builds an
' UPDATE of the request whose SET list depends on Flag and on whether the request is an extension.
' RemarkColumn chooses the column that receives the remark for flags other than Approve.
' Placeholders are positional "?" marks, so parameters must be added in exactly the order their
' marks appear, and any exception rolls back the whole call, is logged and makes the function
' return False.
#Region " Imports "

Imports System
Imports System.Web
Imports System.Data.SqlClient
Imports System.Data.Sql
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

#End Region


Partial Public Class InsuranceDAL

    ''' <summary>
    ''' Inserts an IPCREDITLIMIT row, copies the same amount into PATINSURANCE.IND_IPMAXLIMIT for
    ''' the policy row ins_slno, then updates the request keyed by
    ''' _insuranceDto.InsurancePreReqSlNo, all in one commit. ho_code reaches only the new
    ''' IPCREDITLIMIT row; the request's MH_CODE is taken from the session instead. After a failure
    ''' the Catch block ends without a Return, so the function yields the Boolean default, False.
    ''' </summary>
    Public Function SaveIPCreditLimit(ByVal ipno As String, ByVal cu_code As String, ByVal Amnt As String, ByVal in_code As String, _
                                       ByVal ho_code As String, ByVal _insuranceDto As InsurancePreRequestMasterDto, ByVal Flag As String, Optional ByVal ins_slno As String = "") As Boolean

        Dim conn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim cmd As New OleDbCommand
        ' Stays Nothing until BeginTransaction succeeds, which is what the rollback check in Catch
        ' relies on when Open or BeginTransaction itself fails.
        Dim asapp_Transaction As OleDbTransaction
        Dim obj_AppSettings As New AppSettings
        Dim iReturnValue As Integer

        Try
            conn.ConnectionString = obj_AppSettings.GetConnectionString

            conn.Open()

            cmd.Connection = conn

            ' A command run on a connection with a pending local transaction must carry that
            ' transaction, so it is attached once here and every statement below shares it.
            asapp_Transaction = conn.BeginTransaction()

            cmd.Transaction = asapp_Transaction

            sqlQuery = " INSERT INTO IPCREDITLIMIT ( "
            sqlQuery = sqlQuery + " IP_NO, CU_CODE, CREDIT_LIMIT, IN_CODE, MH_CODE) "
            sqlQuery = sqlQuery + " VALUES (?, "
            sqlQuery = sqlQuery + " ?, "
            sqlQuery = sqlQuery + " ?, "
            sqlQuery = sqlQuery + " ?, "
            sqlQuery = sqlQuery + " ?) "
            ' If(x, "") turns a Nothing argument into an empty string before binding. The five
            ' values must follow the column order IP_NO, CU_CODE, CREDIT_LIMIT, IN_CODE, MH_CODE,
            ' because OLE DB binds "?" marks by position, not by name.
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            cmd.Parameters.AddWithValue("?", If(cu_code, ""))
            cmd.Parameters.AddWithValue("?", If(Amnt, ""))
            cmd.Parameters.AddWithValue("?", If(in_code, ""))
            cmd.Parameters.AddWithValue("?", If(ho_code, ""))


            cmd.CommandText = sqlQuery

            iReturnValue = cmd.ExecuteNonQuery()

            ' The command is reused, so leftover parameters would otherwise sit ahead of the new
            ' ones and be bound to the next statement's two marks.
            cmd.Parameters.Clear()

            sqlQuery = " UPDATE PATINSURANCE SET  "
            sqlQuery = sqlQuery + " IND_IPMAXLIMIT = ?"
            sqlQuery = sqlQuery + " WHERE INS_SLNO=? "
            cmd.Parameters.AddWithValue("?", If(Amnt, ""))
            cmd.Parameters.AddWithValue("?", If(ins_slno, ""))
            cmd.CommandText = sqlQuery
            iReturnValue = cmd.ExecuteNonQuery()

            cmd.Parameters.Clear()

            Dim param As OleDbParameter

            ' Created before the SET list is built so that it can be slotted in at the remark's
            ' position in every branch, while its value is decided only once Flag has been
            ' examined below.
            param = New OleDbParameter("?", OleDbType.VarChar)

            sqlQuery = " UPDATE INSPREREQMST SET  "

            ' Only Approve changes the status to 'A' and writes approval amount, user, code and
            ' EDIT_USER; every other flag writes just its remark column plus MH_CODE.
            If Flag = "Approve" Then

                sqlQuery = sqlQuery + " INSPRE_STATUS='A' , "

                ' ExtendesStatus "E" sends the approval to the extension columns, which have no
                ' file path; otherwise the first-approval columns are written, including
                ' INC_APPROVFILEPATH.
                If _insuranceDto.ExtendesStatus = "E" Then

                    sqlQuery = sqlQuery + " INS_EXTAPPROVDATE = "
                    ' The date is written into the SQL text rather than bound, formatted with the
                    ' invariant culture in the same dd/MM/yyyy mask that to_date reads back, so
                    ' the web server's regional settings cannot change the day/month order.
                    sqlQuery = sqlQuery + "  to_date('" + _insuranceDto.ApprovedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy'), "
                    sqlQuery = sqlQuery + " INS_EXTAPPROVAMT=  "
                    sqlQuery = sqlQuery + " ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.ApprovedAmnt, ""))
                    sqlQuery = sqlQuery + " INS_EXTAPPOVENTED_USER= "
                    sqlQuery = sqlQuery + " ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.ApprovedUser, ""))
                    sqlQuery = sqlQuery + " EXTAPPROVCODE= "
                    sqlQuery = sqlQuery + " ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.ApproveCode, ""))
                    sqlQuery = sqlQuery + " INS_EXTAPPROV_REMARK=?,"
                    ' The shared remark parameter is fourth here, after amount, user and code,
                    ' matching the position of INS_EXTAPPROV_REMARK in the text.
                    cmd.Parameters.Add(param)

                Else

                    sqlQuery = sqlQuery + " INS_APPROVDATE = "
                    sqlQuery = sqlQuery + "  to_date('" + _insuranceDto.ApprovedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy'), "
                    sqlQuery = sqlQuery + " INS_APPROVAMT=  "
                    sqlQuery = sqlQuery + " ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.ApprovedAmnt, ""))
                    sqlQuery = sqlQuery + " INS_APPOVENTED_USER= "
                    sqlQuery = sqlQuery + " ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.ApprovedUser, ""))
                    sqlQuery = sqlQuery + " INSAPPROVCODE= "
                    sqlQuery = sqlQuery + " ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.ApproveCode, ""))
                    sqlQuery = sqlQuery + " INS_APPROV_REMARK=?, "
                    cmd.Parameters.Add(param)
                    sqlQuery = sqlQuery + " INC_APPROVFILEPATH= ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.Ins_ApprFilePath, ""))
                End If
                ' SYSDATE is evaluated by the database, so EDIT_DATE has no placeholder and takes
                ' no parameter.
                sqlQuery = sqlQuery + " EDIT_DATE= SYSDATE ,"
                sqlQuery = sqlQuery + " EDIT_USER= "
                sqlQuery = sqlQuery + " ? ,"
                cmd.Parameters.AddWithValue("?", If(_insuranceDto.EditUser, ""))

            Else
                ' The other flags write the remark chosen for them below to the request's column for it.
                sqlQuery = sqlQuery + " " + RemarkColumn(Flag) + "=?, "
                cmd.Parameters.Add(param)
            End If

            ' Every earlier SET fragment ends with a comma and MH_CODE is always the last item, so
            ' the list is well formed whichever branch ran.
            sqlQuery = sqlQuery + " MH_CODE=? "
            ' Calling ToString on a missing HoCode session value throws, which lands in Catch and
            ' rolls back the insert and PATINSURANCE update already made.
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)

            sqlQuery = sqlQuery + " WHERE INSPRE_SLNO=?"
            ' Mark counts per case: Approve without extension binds 8 (amount, user, code, remark,
            ' file path, edit user, MH_CODE, serial); Approve with extension binds 7 (no file
            ' path); any other flag binds 3 (remark, MH_CODE, serial).
            cmd.Parameters.AddWithValue("?", CStr(_insuranceDto.InsurancePreReqSlNo))

            ' The parameter was added to the collection earlier as an object, so setting Value now
            ' still reaches the command when it executes. Approve and Reject share ApproveRemarks,
            ' and the "i" query flags share the same fields as their plain forms; a Nothing remark
            ' makes Trim throw and the whole call rolls back.
            If Flag = "Approve" Then
                param.Value = _insuranceDto.ApproveRemarks.Trim
            ElseIf Flag = "Asked" Then
                param.Value = _insuranceDto.Ins_queryAsked.Trim
            ElseIf Flag = "Reply" Then
                param.Value = _insuranceDto.Ins_queryReplied.Trim
            ElseIf Flag = "iAsked" Then
                param.Value = _insuranceDto.Ins_queryAsked.Trim
            ElseIf Flag = "iReply" Then
                param.Value = _insuranceDto.Ins_queryReplied.Trim
            ElseIf Flag = "Send" Then
                param.Value = _insuranceDto.Ins_Send_Remarks.Trim
            ElseIf Flag = "Reject" Then
                param.Value = _insuranceDto.ApproveRemarks.Trim
            ElseIf Flag = "Cancel" Then
                param.Value = _insuranceDto.CancelRemarks.Trim
            ElseIf Flag = "Extend" Then
                param.Value = _insuranceDto.ExtRemarks.Trim
            End If

            cmd.CommandText = sqlQuery

            iReturnValue = cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' Commit happens only after all three statements succeeded, so the credit-limit row,
            ' the patient limit and the request change are saved together or not at all.
            asapp_Transaction.Commit()
            conn.Close()
            Return True

        Catch ex As Exception

            ' Rollback discards every statement run so far in this call; the Nothing check skips
            ' it when the failure came before the transaction existed.
            If asapp_Transaction IsNot Nothing Then asapp_Transaction.Rollback()
            ' The log entry carries the declaring type, method name, message and the request's
            ' RawUrl. The exception is not rethrown, so callers learn of failure only through the
            ' False result.
            obj_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            ' Runs on success and failure alike; disposing a connection already closed above does
            ' no harm.
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same sequence as SaveIPCreditLimit, minus the IPCREDITLIMIT insert. It sets the
    ''' inpatient maximum limit on PATINSURANCE, then updates the pre-authorization request in
    ''' the same transaction. Here EDIT_USER is written only when Flag is "Approve".
    ''' Returns True on commit and False after a rollback.
    ''' </summary>
    Public Function UpdateIPPatInsurance(ByVal amnt As String, ByVal _insuranceDto As InsurancePreRequestMasterDto, ByVal Flag As String, Optional ByVal ins_slno As String = "") As Boolean

        Dim conn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim cmd As New OleDbCommand
        Dim asapp_Transaction As OleDbTransaction
        Dim obj_AppSettings As New AppSettings
        Dim iReturnValue As Integer

        Try
            conn.ConnectionString = obj_AppSettings.GetConnectionString

            conn.Open()

            cmd.Connection = conn

            asapp_Transaction = conn.BeginTransaction()

            cmd.Transaction = asapp_Transaction

            ' Clearing a new command changes nothing; what matters below is only the order in
            ' which parameters are added.
            cmd.Parameters.Clear()

            sqlQuery = " UPDATE PATINSURANCE SET  "
            sqlQuery = sqlQuery + " IND_IPMAXLIMIT = ?"
            sqlQuery = sqlQuery + " WHERE INS_SLNO=? "
            ' Binds the amount and the policy serial in the order of the two marks, IND_IPMAXLIMIT
            ' first and INS_SLNO second.
            cmd.Parameters.AddWithValue("?", If(amnt, ""))
            cmd.Parameters.AddWithValue("?", If(ins_slno, ""))
            cmd.CommandText = sqlQuery
            iReturnValue = cmd.ExecuteNonQuery()

            cmd.Parameters.Clear()

            Dim param As OleDbParameter

            ' The remark parameter is created once and placed inside the SET list, at the
            ' column of the flag's remark. Its value is filled in further down.
            param = New OleDbParameter("?", OleDbType.VarChar)

            sqlQuery = " UPDATE INSPREREQMST SET  "

            If Flag = "Approve" Then

                sqlQuery = sqlQuery + " INSPRE_STATUS='A' , "

                ' As in SaveIPCreditLimit, "E" selects the extension columns and drops the file
                ' path, so this branch binds one parameter fewer than the first-approval branch.
                If _insuranceDto.ExtendesStatus = "E" Then

                    sqlQuery = sqlQuery + " INS_EXTAPPROVDATE = "
                    sqlQuery = sqlQuery + "  to_date('" + _insuranceDto.ApprovedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy'), "
                    sqlQuery = sqlQuery + " INS_EXTAPPROVAMT=  "
                    sqlQuery = sqlQuery + " ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.ApprovedAmnt, ""))
                    sqlQuery = sqlQuery + " INS_EXTAPPOVENTED_USER= "
                    sqlQuery = sqlQuery + " ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.ApprovedUser, ""))
                    sqlQuery = sqlQuery + " EXTAPPROVCODE= "
                    sqlQuery = sqlQuery + " ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.ApproveCode, ""))
                    sqlQuery = sqlQuery + " INS_EXTAPPROV_REMARK=?,"
                    cmd.Parameters.Add(param)

                Else

                    sqlQuery = sqlQuery + " INS_APPROVDATE = "
                    sqlQuery = sqlQuery + "  to_date('" + _insuranceDto.ApprovedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy'), "
                    sqlQuery = sqlQuery + " INS_APPROVAMT=  "
                    sqlQuery = sqlQuery + " ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.ApprovedAmnt, ""))
                    sqlQuery = sqlQuery + " INS_APPOVENTED_USER= "
                    sqlQuery = sqlQuery + " ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.ApprovedUser, ""))
                    sqlQuery = sqlQuery + " INSAPPROVCODE= "
                    sqlQuery = sqlQuery + " ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.ApproveCode, ""))
                    sqlQuery = sqlQuery + " INS_APPROV_REMARK=?, "
                    cmd.Parameters.Add(param)
                    sqlQuery = sqlQuery + " INC_APPROVFILEPATH= ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.Ins_ApprFilePath, ""))
                End If
                sqlQuery = sqlQuery + " EDIT_DATE= SYSDATE ,"
                sqlQuery = sqlQuery + " EDIT_USER= "
                ' EDIT_USER sits inside the Approve branch, so a query, send, reject, cancel or
                ' extend update leaves the previous editor and edit date untouched.
                sqlQuery = sqlQuery + " ?, "
                cmd.Parameters.AddWithValue("?", If(_insuranceDto.EditUser, ""))
            Else
                ' The other flags write the remark chosen for them below to the request's column for it.
                sqlQuery = sqlQuery + " " + RemarkColumn(Flag) + "=?, "
                cmd.Parameters.Add(param)
            End If
            ' MH_CODE and the WHERE serial are appended for every flag, so they are always the
            ' last two parameters bound.
            sqlQuery = sqlQuery + " MH_CODE=? "
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            sqlQuery = sqlQuery + " WHERE INSPRE_SLNO=?"
            cmd.Parameters.AddWithValue("?", CStr(_insuranceDto.InsurancePreReqSlNo))

            ' Same flag-to-remark mapping as in SaveIPCreditLimit. RemarkColumn picks the column
            ' for the same flag, so the two choices must be edited together to keep a remark in
            ' its matching column.
            If Flag = "Approve" Then
                param.Value = _insuranceDto.ApproveRemarks.Trim
            ElseIf Flag = "Asked" Then
                param.Value = _insuranceDto.Ins_queryAsked.Trim
            ElseIf Flag = "Reply" Then
                param.Value = _insuranceDto.Ins_queryReplied.Trim
            ElseIf Flag = "iAsked" Then
                param.Value = _insuranceDto.Ins_queryAsked.Trim
            ElseIf Flag = "iReply" Then
                param.Value = _insuranceDto.Ins_queryReplied.Trim
            ElseIf Flag = "Send" Then
                param.Value = _insuranceDto.Ins_Send_Remarks.Trim
            ElseIf Flag = "Reject" Then
                param.Value = _insuranceDto.ApproveRemarks.Trim
            ElseIf Flag = "Cancel" Then
                param.Value = _insuranceDto.CancelRemarks.Trim
            ElseIf Flag = "Extend" Then
                param.Value = _insuranceDto.ExtRemarks.Trim
            End If

            cmd.CommandText = sqlQuery

            ' The PATINSURANCE update and this request update share one transaction, so a failure
            ' here also undoes the limit change.
            iReturnValue = cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            asapp_Transaction.Commit()
            conn.Close()
            Return True

        Catch ex As Exception

            ' An exception from Open, the session read, a Trim or either statement all end here
            ' and make the function return False.
            If asapp_Transaction IsNot Nothing Then asapp_Transaction.Rollback()
            obj_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Outpatient counterpart of UpdateIPPatInsurance. It writes the amount to
    ''' PATINSURANCE.IND_MAXLIMIT instead of IND_IPMAXLIMIT and then applies the same Flag-driven
    ''' request update in the same transaction, returning True on commit and False after a rollback.
    ''' </summary>
    Public Function UpdateOPPatInsurance(ByVal amnt As String, ByVal _insuranceDto As InsurancePreRequestMasterDto, ByVal Flag As String, Optional ByVal ins_slno As String = "") As Boolean

        Dim conn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim cmd As New OleDbCommand
        Dim asapp_Transaction As OleDbTransaction
        Dim obj_AppSettings As New AppSettings
        Dim iReturnValue As Integer

        Try
            conn.ConnectionString = obj_AppSettings.GetConnectionString

            conn.Open()

            cmd.Connection = conn

            asapp_Transaction = conn.BeginTransaction()

            cmd.Transaction = asapp_Transaction

            cmd.Parameters.Clear()

            sqlQuery = " UPDATE PATINSURANCE SET  "
            ' IND_MAXLIMIT is the outpatient limit column; the amount string is passed unchanged
            ' and any conversion to the column type happens on the database side.
            sqlQuery = sqlQuery + " IND_MAXLIMIT = ?"
            sqlQuery = sqlQuery + " WHERE INS_SLNO=? "
            cmd.Parameters.AddWithValue("?", If(amnt, ""))
            cmd.Parameters.AddWithValue("?", If(ins_slno, ""))
            cmd.CommandText = sqlQuery
            iReturnValue = cmd.ExecuteNonQuery()

            cmd.Parameters.Clear()

            Dim param As OleDbParameter

            param = New OleDbParameter("?", OleDbType.VarChar)

            sqlQuery = " UPDATE INSPREREQMST SET  "

            ' Flag is compared with exact string literals, so a flag that differs in spelling
            ' falls through to the remark-only branch.
            If Flag = "Approve" Then

                sqlQuery = sqlQuery + " INSPRE_STATUS='A' , "

                If _insuranceDto.ExtendesStatus = "E" Then

                    sqlQuery = sqlQuery + " INS_EXTAPPROVDATE = "
                    sqlQuery = sqlQuery + "  to_date('" + _insuranceDto.ApprovedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy'), "
                    sqlQuery = sqlQuery + " INS_EXTAPPROVAMT=  "
                    sqlQuery = sqlQuery + " ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.ApprovedAmnt, ""))
                    sqlQuery = sqlQuery + " INS_EXTAPPOVENTED_USER= "
                    sqlQuery = sqlQuery + " ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.ApprovedUser, ""))
                    sqlQuery = sqlQuery + " EXTAPPROVCODE= "
                    sqlQuery = sqlQuery + " ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.ApproveCode, ""))
                    sqlQuery = sqlQuery + " INS_EXTAPPROV_REMARK=?,"
                    cmd.Parameters.Add(param)

                Else

                    sqlQuery = sqlQuery + " INS_APPROVDATE = "
                    sqlQuery = sqlQuery + "  to_date('" + _insuranceDto.ApprovedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy'), "
                    sqlQuery = sqlQuery + " INS_APPROVAMT=  "
                    sqlQuery = sqlQuery + " ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.ApprovedAmnt, ""))
                    sqlQuery = sqlQuery + " INS_APPOVENTED_USER= "
                    sqlQuery = sqlQuery + " ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.ApprovedUser, ""))
                    sqlQuery = sqlQuery + " INSAPPROVCODE= "
                    sqlQuery = sqlQuery + " ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.ApproveCode, ""))
                    sqlQuery = sqlQuery + " INS_APPROV_REMARK=?, "
                    cmd.Parameters.Add(param)
                    sqlQuery = sqlQuery + " INC_APPROVFILEPATH= ?, "
                    cmd.Parameters.AddWithValue("?", If(_insuranceDto.Ins_ApprFilePath, ""))
                End If
                sqlQuery = sqlQuery + " EDIT_DATE= SYSDATE ,"
                sqlQuery = sqlQuery + " EDIT_USER= "
                ' Edit user is the sixth parameter without extension and the fifth with it, always
                ' just before MH_CODE and the serial.
                sqlQuery = sqlQuery + " ? ,"
                cmd.Parameters.AddWithValue("?", If(_insuranceDto.EditUser, ""))
            Else
                ' The other flags write the remark chosen for them below to the request's column for it.
                sqlQuery = sqlQuery + " " + RemarkColumn(Flag) + "=?, "
                cmd.Parameters.Add(param)
            End If
            sqlQuery = sqlQuery + " MH_CODE=? "
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            sqlQuery = sqlQuery + " WHERE INSPRE_SLNO=?"
            cmd.Parameters.AddWithValue("?", CStr(_insuranceDto.InsurancePreReqSlNo))

            ' Runs after the SET list is complete; the order of these assignments does not matter,
            ' only that the value is set before ExecuteNonQuery.
            If Flag = "Approve" Then
                param.Value = _insuranceDto.ApproveRemarks.Trim
            ElseIf Flag = "Asked" Then
                param.Value = _insuranceDto.Ins_queryAsked.Trim
            ElseIf Flag = "Reply" Then
                param.Value = _insuranceDto.Ins_queryReplied.Trim
            ElseIf Flag = "iAsked" Then
                param.Value = _insuranceDto.Ins_queryAsked.Trim
            ElseIf Flag = "iReply" Then
                param.Value = _insuranceDto.Ins_queryReplied.Trim
            ElseIf Flag = "Send" Then
                param.Value = _insuranceDto.Ins_Send_Remarks.Trim
            ElseIf Flag = "Reject" Then
                param.Value = _insuranceDto.ApproveRemarks.Trim
            ElseIf Flag = "Cancel" Then
                param.Value = _insuranceDto.CancelRemarks.Trim
            ElseIf Flag = "Extend" Then
                param.Value = _insuranceDto.ExtRemarks.Trim
            End If

            cmd.CommandText = sqlQuery

            iReturnValue = cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' Committing before Close keeps both statements in a single unit; returning True here
            ' is the only path that yields True.
            asapp_Transaction.Commit()
            conn.Close()
            Return True

        Catch ex As Exception

            ' Any statement already executed in this call is undone before the error is written to
            ' the log.
            If asapp_Transaction IsNot Nothing Then asapp_Transaction.Rollback()
            obj_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function



    ''' <summary>
    ''' The INSPREREQMST column that keeps the remark of a flag other than Approve, as
    ''' UpdateInsurencePreRequest writes them; Reject and any other flag keep it in INS_APPROV_REMARK.
    ''' </summary>
    Private Shared Function RemarkColumn(ByVal Flag As String) As String
        ' Maps a flag to its remark column. For example, "iReply" and "Reply" both return
        ' INC_QUERYREPLID, so either flag produces the fragment " INC_QUERYREPLID=?, " in the
        ' request update.
        Select Case Flag
            Case "Asked", "iAsked" : Return "INC_QUERYADD"
            Case "Reply", "iReply" : Return "INC_QUERYREPLID"
            Case "Send" : Return "INC_SENDREMARK"
            Case "Cancel" : Return "CANCEL_REMARK"
            Case "Extend" : Return "INS_EXTREASON"
            Case Else : Return "INS_APPROV_REMARK"
        End Select
    End Function

End Class
