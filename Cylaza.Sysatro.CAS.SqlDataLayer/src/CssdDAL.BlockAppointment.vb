' Reserves one equipment time block by numbering and inserting a row inside a single transaction,
' and returns the caller's own DTO updated with its new number.
Imports System.Data.OleDb

Partial Public Class CssdDAL
    ''' <summary>
    ''' Blocks a time slot of one machine: inserts an EQUIPMENTBLOCK row (the row
    ''' GetAppSlotBlockingForMachine and CancelBlockApp work on) with the next EQ_BLOCK_NO, sets
    ''' EQBLK_No and returns the DTO. Nothing after rollback and logging on failure.
    ''' </summary>
    Public Function CreateBlockAppnmnt(ByVal _RadiologyAppDTO As Core.RadiologyAppomntDTO) As Core.RadiologyAppomntDTO
        Dim appSett As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim dbTrans As OleDbTransaction = Nothing
        Dim Sqlstr As String = ""
        Try
            dbConnection.ConnectionString = appSett.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            ' The commit comes only after the insert succeeds, so a failed insert leaves no
            ' partial block.
            dbTrans = dbConnection.BeginTransaction()
            dbCommand.Transaction = dbTrans

            ' NVL gives 1 for an empty table, and with a highest block number of 41 the new one is
            ' 42.
            dbCommand.CommandText = "SELECT NVL (MAX (EQ_BLOCK_NO) + 1, 1) FROM EQUIPMENTBLOCK"
            _RadiologyAppDTO.EQBLK_No = dbCommand.ExecuteScalar()

            Sqlstr = "INSERT INTO EQUIPMENTBLOCK (EQ_BLOCK_NO,EQ_TYPE_CODE,EQ_CODE,EQ_BLOCKDATE,EQ_BLOCKFROMTIME,EQ_BLOCKTOTIME,"
            Sqlstr = Sqlstr & " REMARKS,BLOCK_CANCEL,ENT_DATE,EDIT_DATE,US_CODE) VALUES (?,?,?,?,?,?,?,'N',SYSDATE,SYSDATE,?)"
            With _RadiologyAppDTO
                ' OleDb binds by position, so these eight values must keep the order of the eight
                ' '?' in Sqlstr: number, type, code, date, from, to, remarks, user.
                dbCommand.Parameters.AddWithValue("?", .EQBLK_No)
                dbCommand.Parameters.AddWithValue("?", If(.EQ_TypeCode, ""))
                dbCommand.Parameters.AddWithValue("?", If(.EQ_Code, "").Trim)
                ' A block date left at Date.MinValue falls back to the from-time's day, so a
                ' from-time of 10:30 gives that day at midnight.
                dbCommand.Parameters.AddWithValue("?", If(.EQBLK_Date = Date.MinValue, .EQBLK_FrmTime.Date, .EQBLK_Date.Date))
                dbCommand.Parameters.AddWithValue("?", .EQBLK_FrmTime)
                dbCommand.Parameters.AddWithValue("?", .EQBLK_ToTime)
                dbCommand.Parameters.AddWithValue("?", If(.EQBLK_Remarks, "").Trim)
                dbCommand.Parameters.AddWithValue("?", If(.EQBLK_User, "").Trim)
            End With
            dbCommand.CommandText = Sqlstr
            dbCommand.ExecuteNonQuery()

            dbTrans.Commit()
            dbConnection.Close()
            Return _RadiologyAppDTO
        Catch ex As Exception
            ' dbTrans stays Nothing when the connection fails to open, so a rollback is attempted
            ' only once a transaction exists.
            If dbTrans IsNot Nothing Then
                If dbTrans IsNot Nothing Then dbTrans.Rollback()
            End If
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' This runs after either return, releasing the command and connection on success and
            ' failure alike.
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
End Class
