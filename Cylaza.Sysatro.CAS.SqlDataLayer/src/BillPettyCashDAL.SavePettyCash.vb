' Writes one billing petty cash entry through a single OleDb command and transaction that every
' statement reuses. In insert mode it asks the database for the entry number and the serial
' number, then inserts. The update modes match on the serial number alone, and the audit row goes
' through the same command. The parameter list must therefore be cleared before each new
' statement.
Imports System.Web
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class BillPettyCashDAL
    ''' <summary>
    ''' Saves one billing petty cash entry in BILLPETTYCASH (the row BillPettyCashDetails,
    ''' SearchBillPettyCash and BillPettyCashPrint read). mode "S" inserts a new entry, taking PC_NO
    ''' from Gen_Billpcno(outlet) and PCC_SLNO from Gen_Billpettyslno(year, hospital) and setting
    ''' both on the DTO; "E" updates type, amount, description and counter; "D" writes PCC_CANCEL.
    ''' "E" and "D" log to APPLOG when one row changed. One transaction; False after rollback and
    ''' logging on failure.
    ''' </summary>
    Public Function BillSavePettyCash(ByVal BillPettyCashDto As BillPettyCashDto, ByVal ApplogDTO As ApplogDto, Optional ByVal mode As String = "") As Boolean
        Dim app As New AppSettings
        Dim command As New OleDbCommand
        Dim connection As New OleDbConnection
        ' Starts as Nothing so the catch block rolls back only when a transaction was actually
        ' begun before the failure.
        Dim transaction As OleDbTransaction = Nothing
        ' Only the update branches set this. An update that matches no serial, or more than one
        ' row, leaves it other than 1, so no log row is written.
        Dim count As Integer = 0
        Try
            connection.ConnectionString = app.GetConnectionString()
            connection.Open()
            command.Connection = connection
            ' Every statement below, the generator calls included, joins this transaction, so a
            ' failed insert or log write leaves no petty cash row behind.
            transaction = connection.BeginTransaction()
            command.Transaction = transaction
            With BillPettyCashDto
                If mode = "S" Then
                    command.CommandText = "Select Gen_Billpcno(?) from dual"
                    ' OLE DB binds ? placeholders by position, so the AddParameter calls must
                    ' follow the order of the ? marks in each statement.
                    AddParameter(command, .Ou_Code)
                    .Pc_No = command.ExecuteScalar()
                    ' The command is reused, so the previous parameter must be removed. Left in
                    ' place, it would bind to the first ? of the next statement and shift the
                    ' rest.
                    command.Parameters.Clear()
                    command.CommandText = "Select Gen_Billpettyslno(?,?) From Dual"
                    ' The year comes from the web server's clock, not from Pcd_Date, so an entry
                    ' dated in another year still draws its serial for the current year.
                    AddParameter(command, DateTime.Now.Year.ToString())
                    ' Reads the hospital code from the ASP.NET session, so this path needs a live
                    ' request with session state.
                    AddParameter(command, HttpContext.Current.Session("HoCode"))
                    .Pcc_Slno = command.ExecuteScalar()
                    command.Parameters.Clear()
                    command.CommandText = "Insert Into Billpettycash (Pc_No,Pcd_Date,Pcc_Slno,Pcc_Type,Pcc_Desc,Pcn_Amount,Pcc_Cancel,Ou_Code,Cn_Code,Us_Code,Pcc_Mhcode) Values (?,?,?,?,?,?,NULL,?,?,?,?)"
                    AddParameter(command, .Pc_No)
                    ' .Date drops the time part, so an entry made at 14:30 is stored at midnight
                    ' of that day.
                    AddParameter(command, .Pcd_Date.Date)
                    AddParameter(command, .Pcc_Slno)
                    AddParameter(command, .Pcc_Type)
                    AddParameter(command, .Pcc_Desc)
                    AddParameter(command, .Pcn_Amount)
                    AddParameter(command, .Ou_Code)
                    AddParameter(command, .Cn_Code)
                    AddParameter(command, .Us_Code)
                    AddParameter(command, .Pcc_Mhcode)
                    command.ExecuteNonQuery()
                ElseIf mode = "E" Then
                    ' Pc_No, the date, the outlet and the user are left as they were inserted.
                    command.CommandText = "Update Billpettycash Set Pcc_Type = ?, Pcn_Amount = ?, Pcc_Desc = ?, Cn_Code = ? Where Pcc_Slno = ?"
                    AddParameter(command, .Pcc_Type)
                    AddParameter(command, .Pcn_Amount)
                    AddParameter(command, .Pcc_Desc)
                    AddParameter(command, .Cn_Code)
                    AddParameter(command, .Pcc_Slno)
                    count = command.ExecuteNonQuery()
                ElseIf mode = "D" Then
                    command.CommandText = "Update Billpettycash Set Pcc_Cancel = ? Where Pcc_Slno = ?"
                    AddParameter(command, .Pcc_Cancel)
                    AddParameter(command, .Pcc_Slno)
                    count = command.ExecuteNonQuery()
                End If
            End With
            If count = 1 Then
                With ApplogDTO
                    ' Clears the update's parameters before the log insert reuses the command.
                    command.Parameters.Clear()
                    command.CommandText = "Insert Into Applog (Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type,Apc_Before,Apc_Action,Apc_After,Pt_No,Us_Code,Created_Us_Code,Apc_Mhcode,Apc_Reason) Values (?,Sysdate,?,?,?,?,?,?,?,?,?,?,?)"
                    AddParameter(command, .APC_MODULE)
                    AddParameter(command, .APC_DOCNO)
                    AddParameter(command, .APD_DOCDATE)
                    AddParameter(command, .APC_TYPE)
                    AddParameter(command, .APC_BEFORE)
                    AddParameter(command, .APC_ACTION)
                    AddParameter(command, .APC_AFTER)
                    AddParameter(command, .PT_NO)
                    AddParameter(command, .US_CODE)
                    AddParameter(command, .CREATED_US_CODE)
                    AddParameter(command, .apc_mhcode)
                    AddParameter(command, .APC_REASON)
                    command.ExecuteNonQuery()
                End With
            End If
            ' This is also reached when mode is none of "S", "E" or "D". Nothing is written, the
            ' empty transaction commits and True is returned.
            transaction.Commit()
            connection.Close()
            Return True
        Catch ex As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            app.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function
End Class
