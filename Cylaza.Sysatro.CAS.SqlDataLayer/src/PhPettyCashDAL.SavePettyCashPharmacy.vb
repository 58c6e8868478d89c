' Writes pharmacy petty cash entries over OleDb, with one connection and one transaction per call.
' For a new entry, the serial numbers come from two database functions queried on the same command
' before the insert, so the numbers and the row share the transaction. A single OleDbCommand is
' reused for every statement, which is why its positional parameters are cleared between steps.
' The audit row is written by OPBillDAL.InsertOpBillApplog on that same command, so it commits or
' rolls back together with the change.
Imports System.Web
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PhPettyCashDAL
    ''' <summary>
    ''' Saves one pharmacy petty cash entry in PHPETTYCASH, as OPPettyCashDAL.SavePettyCashPharmacy
    ''' does for its DTO. mode "S" inserts a new entry, taking PC_NO from Gen_Phpcno(outlet) and
    ''' PCC_SLNO from Gen_Phpettyslno(year, hospital) and setting both on the DTO; "E" updates
    ''' type, amount, description and counter; "D" writes PCC_CANCEL. "E" and "D" log to APPLOG
    ''' when one row changed. One transaction; False after rollback and logging on failure.
    ''' </summary>
    Public Function SavePettyCashPharmacy(ByVal PhPettyCashDto As PhPettyCashDto, ByVal ApplogDTO As ApplogDto, Optional ByVal mode As String = "") As Boolean
        Dim objAppSettings As New AppSettings()
        Dim conAppDB As New OleDbConnection()
        Dim cmdAppDB As New OleDbCommand()
        Dim trnAppDB As OleDbTransaction = Nothing
        ' count stays 0 on insert, so InsertOpBillApplog runs only for "E" or "D". With any other
        ' mode no statement runs, yet the empty transaction still commits and the method returns
        ' True.
        Dim count As Integer = 0
        Try
            conAppDB.ConnectionString = objAppSettings.GetConnectionString()
            conAppDB.Open()
            cmdAppDB.Connection = conAppDB
            trnAppDB = conAppDB.BeginTransaction()
            cmdAppDB.Transaction = trnAppDB
            With PhPettyCashDto
                If mode = "S" Then
                    cmdAppDB.CommandText = "Select Gen_Phpcno(?) from dual"
                    ' If(x, "") binds an empty string whenever the DTO field is Nothing; every
                    ' text parameter below uses the same fallback.
                    cmdAppDB.Parameters.AddWithValue("?", If(.Ou_Code, ""))
                    .Pc_No = cmdAppDB.ExecuteScalar()
                    ' OleDb binds "?" markers by position, so parameters left over from the
                    ' previous statement would shift onto the next one; each step clears them
                    ' first.
                    cmdAppDB.Parameters.Clear()
                    cmdAppDB.CommandText = "Select Gen_Phpettyslno(?,?) From Dual"
                    cmdAppDB.Parameters.AddWithValue("?", DateTime.Now.Year.ToString())
                    cmdAppDB.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
                    ' Both generated numbers are set on the DTO before the insert, so the caller
                    ' can read them after True; after a rollback they stay set even though no row
                    ' exists.
                    .Pcc_Slno = cmdAppDB.ExecuteScalar()
                    cmdAppDB.Parameters.Clear()
                    cmdAppDB.CommandText = "Insert Into Phpettycash (Pc_No,Pcd_Date,Pcc_Slno,Pcc_Type,Pcc_Desc,Pcn_Amount,Pcc_Cancel,Ou_Code,Cn_Code,Us_Code,Pcc_Mhcode) Values (?,?,?,?,?,?,NULL,?,?,?,?)"
                    cmdAppDB.Parameters.AddWithValue("?", If(.Pc_No, ""))
                    ' .Date drops the time part, so an entry made at 14:35 is stored at midnight
                    ' of its day.
                    cmdAppDB.Parameters.AddWithValue("?", .Pcd_Date.Date)
                    cmdAppDB.Parameters.AddWithValue("?", If(.Pcc_Slno, ""))
                    cmdAppDB.Parameters.AddWithValue("?", If(.Pcc_Type, ""))
                    cmdAppDB.Parameters.AddWithValue("?", If(.Pcc_Desc, ""))
                    ' Val keeps only the leading number of the amount's text: "12.50" gives 12.5,
                    ' "12abc" gives 12, and text with no leading number gives 0.
                    cmdAppDB.Parameters.AddWithValue("?", Val(.Pcn_Amount))
                    cmdAppDB.Parameters.AddWithValue("?", If(.Ou_Code, ""))
                    cmdAppDB.Parameters.AddWithValue("?", If(.Cn_Code, ""))
                    cmdAppDB.Parameters.AddWithValue("?", If(.Us_Code, ""))
                    cmdAppDB.Parameters.AddWithValue("?", If(.Pcc_Mhcode, ""))
                    cmdAppDB.ExecuteNonQuery()
                ElseIf mode = "E" Then
                    ' Rows are matched on Pcc_Slno alone, so the serial set on the DTO at insert
                    ' time is the key for later edits and cancellations.
                    cmdAppDB.CommandText = "Update Phpettycash Set Pcc_Type = ?, Pcn_Amount = ?, Pcc_Desc = ?, Cn_Code = ? Where Pcc_Slno = ?"
                    cmdAppDB.Parameters.AddWithValue("?", If(.Pcc_Type, ""))
                    cmdAppDB.Parameters.AddWithValue("?", Val(.Pcn_Amount))
                    cmdAppDB.Parameters.AddWithValue("?", If(.Pcc_Desc, ""))
                    cmdAppDB.Parameters.AddWithValue("?", If(.Cn_Code, ""))
                    cmdAppDB.Parameters.AddWithValue("?", If(.Pcc_Slno, ""))
                    count = cmdAppDB.ExecuteNonQuery()
                ElseIf mode = "D" Then
                    cmdAppDB.CommandText = "Update Phpettycash Set Pcc_Cancel = ? Where Pcc_Slno = ?"
                    cmdAppDB.Parameters.AddWithValue("?", If(.Pcc_Cancel, ""))
                    cmdAppDB.Parameters.AddWithValue("?", If(.Pcc_Slno, ""))
                    count = cmdAppDB.ExecuteNonQuery()
                End If
            End With
            ' Requiring exactly one changed row means an edit or cancel that matches nothing
            ' commits with no log entry and still returns True.
            If count = 1 Then OPBillDAL.InsertOpBillApplog(cmdAppDB, ApplogDTO)
            trnAppDB.Commit()
            conAppDB.Close()
            Return True
        Catch oExce As Exception
            ' trnAppDB is still Nothing when the failure came before BeginTransaction, for example
            ' from GetConnectionString or Open, so no rollback is attempted then.
            If trnAppDB IsNot Nothing Then trnAppDB.Rollback()
            With objAppSettings
                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & oExce.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oExce, "", "")
            End With
            Return False
        Finally
            cmdAppDB.Dispose()
            conAppDB.Dispose()
        End Try
    End Function
End Class
