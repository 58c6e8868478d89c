' Reserves the next block number and inserts one equipment block row inside one transaction,
' returning the same DTO with the number filled in. The number is read from the table's current
' maximum on the same connection and transaction as the insert that uses it.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class PhysioDAL
    ''' <summary>
    ''' Blocks a time slot of one machine: inserts an EQUIPMENTBLOCK row (the row
    ''' GetAppSlotBlockingForMachine, GetBlockDatatable and CancelBlockApp work on) with the next
    ''' EQ_BLOCK_NO, sets EQBLK_No and returns the DTO. Nothing after rollback and logging on failure.
    ''' </summary>
    Public Function CreateBlockAppnmnt(ByVal _PhyDTO As PhysiAppoinmentDTO) As PhysiAppoinmentDTO
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        Dim _OleDbTransaction As OleDbTransaction = Nothing
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _OleDbTransaction = _OleDbConnection.BeginTransaction
            _OleDbCommand.Transaction = _OleDbTransaction

            ' NVL covers an empty table: MAX is NULL and NULL + 1 is NULL, so the first block gets
            ' 1; with 41 as the highest number the next one is 42.
            _OleDbCommand.CommandText = "SELECT NVL (MAX (EQ_BLOCK_NO) + 1, 1) FROM EQUIPMENTBLOCK"
            ' The number is put on the DTO before the insert, so after a later failure it stays
            ' set even though the row was rolled back and Nothing is returned.
            _PhyDTO.EQBLK_No = _OleDbCommand.ExecuteScalar()

            sSql = "INSERT INTO EQUIPMENTBLOCK (EQ_BLOCK_NO,EQ_TYPE_CODE,EQ_CODE,EQ_BLOCKDATE,EQ_BLOCKFROMTIME,EQ_BLOCKTOTIME,"
            ' BLOCK_CANCEL and both audit dates are literals in the SQL, so only eight parameters
            ' are bound, in column order.
            sSql += " REMARKS,BLOCK_CANCEL,ENT_DATE,EDIT_DATE,US_CODE) VALUES (?,?,?,?,?,?,?,'N',SYSDATE,SYSDATE,?)"
            _OleDbCommand.CommandText = sSql
            With _PhyDTO
                _OleDbCommand.Parameters.AddWithValue("?", .EQBLK_No)
                _OleDbCommand.Parameters.AddWithValue("?", If(.EQ_TypeCode, ""))
                ' Coalescing happens before Trim so that a missing code becomes empty text instead
                ' of a call on a null string.
                _OleDbCommand.Parameters.AddWithValue("?", If(.EQ_Code, "").Trim)
                ' When no block date is set, the date part of the from-time is used; a from-time
                ' of 10:30 on some day gives that day at midnight.
                _OleDbCommand.Parameters.AddWithValue("?", If(.EQBLK_Date = Date.MinValue, .EQBLK_FrmTime.Date, .EQBLK_Date.Date))
                _OleDbCommand.Parameters.AddWithValue("?", .EQBLK_FrmTime)
                _OleDbCommand.Parameters.AddWithValue("?", .EQBLK_ToTime)
                _OleDbCommand.Parameters.AddWithValue("?", If(.EQBLK_Remarks, "").Trim)
                _OleDbCommand.Parameters.AddWithValue("?", If(.EQBLK_User, "").Trim)
            End With
            _OleDbCommand.ExecuteNonQuery()
            _OleDbTransaction.Commit()
            _OleDbConnection.Close()
            Return _PhyDTO
        Catch ex As Exception
            If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
End Class
