' Records one time block for a piece of equipment inside a single OleDb transaction. The next
' block number is read and the row is inserted on the same connection and transaction, so both are
' committed together or rolled back together.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class AyurvedaDAL
    ''' <summary>
    ''' Blocks a time slot of one machine: inserts an EQUIPMENTBLOCK row (the row
    ''' GetAppSlotBlockingForMachine and CancelBlockApp work on) with the next EQ_BLOCK_NO, sets
    ''' EQBLK_No and returns the DTO. Nothing after rollback and logging on failure.
    ''' </summary>
    Function CreateBlockAppnmnt(ByVal AyurDto As AyurvedaDto) As AyurvedaDto
        ' AppSettings supplies the connection string and also writes the error log in the Catch
        ' block.
        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDb.OleDbConnection
        Dim _DBCommand As New OleDb.OleDbCommand
        Dim _DBTransaction As OleDb.OleDbTransaction = Nothing
        Dim _sqlstmt As String = ""
        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            _DBCommand.Connection = _DBConnection
            ' The number lookup joins the transaction too, so it runs on the same session as the
            ' INSERT that uses its result.
            _DBTransaction = _DBConnection.BeginTransaction
            _DBCommand.Transaction = _DBTransaction

            ' NVL turns the empty-table case into 1. For example, no rows gives 1 and a highest
            ' number of 41 gives 42.
            _DBCommand.CommandText = "SELECT NVL (MAX (EQ_BLOCK_NO) + 1, 1) FROM EQUIPMENTBLOCK"
            ' ExecuteScalar returns an Object. It is stored in the DTO before the INSERT so that
            ' the same value is both bound below and handed back to the caller.
            AyurDto.EQBLK_No = _DBCommand.ExecuteScalar()

            _sqlstmt = "INSERT INTO EQUIPMENTBLOCK (EQ_BLOCK_NO,EQ_TYPE_CODE,EQ_CODE,EQ_BLOCKDATE,EQ_BLOCKFROMTIME,EQ_BLOCKTOTIME,"
            ' BLOCK_CANCEL always starts as 'N', and both the entry and edit dates take the
            ' database clock (SYSDATE) rather than the web server's clock.
            _sqlstmt &= " REMARKS,BLOCK_CANCEL,ENT_DATE,EDIT_DATE,US_CODE) VALUES (?,?,?,?,?,?,?,'N',SYSDATE,SYSDATE,?)"
            _DBCommand.CommandText = _sqlstmt
            With AyurDto
                ' OleDb binds "?" markers by position, so these eight values must stay in the
                ' order of the placeholders in the column list.
                _DBCommand.Parameters.AddWithValue("?", .EQBLK_No)
                _DBCommand.Parameters.AddWithValue("?", If(.EQ_TypeCode, ""))
                ' If(x, "") replaces Nothing with an empty string before Trim, so a missing code
                ' or remark cannot make Trim throw.
                _DBCommand.Parameters.AddWithValue("?", If(.EQ_Code, "").Trim)
                ' An unset block date (Date.MinValue) falls back to the date part of the
                ' from-time. For example, a from-time of 10:30 on a given day stores that day at
                ' midnight.
                _DBCommand.Parameters.AddWithValue("?", If(.EQBLK_Date = Date.MinValue, .EQBLK_FrmTime.Date, .EQBLK_Date.Date))
                _DBCommand.Parameters.AddWithValue("?", .EQBLK_FrmTime)
                _DBCommand.Parameters.AddWithValue("?", .EQBLK_ToTime)
                _DBCommand.Parameters.AddWithValue("?", If(.EQBLK_Remarks, "").Trim)
                _DBCommand.Parameters.AddWithValue("?", If(.UserCode, "").Trim)
            End With
            _DBCommand.ExecuteNonQuery()
            _DBTransaction.Commit()
            _DBConnection.Close()
            Return AyurDto
        Catch ex As Exception
            ' The transaction exists only once BeginTransaction has run, so a failure while
            ' opening the connection skips the rollback.
            If _DBTransaction IsNot Nothing Then _DBTransaction.Rollback()
            ' The log text reads HttpContext.Current.Request, so this method expects to run inside
            ' a web request.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The Finally block disposes the command and connection on every path, including after
            ' the explicit Close on success.
            _DBCommand.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function
End Class
