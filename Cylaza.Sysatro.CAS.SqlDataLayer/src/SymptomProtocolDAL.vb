' Reads symptom protocols from SymptomProtoMst and, for one protocol, its detail lines from
' SymptomProtodet together with the user name from Users. Each method opens and disposes its own
' connection from AppSettings, so the two queries share no state. The first query lists protocol
' codes, and the second is keyed by one of those SPN_code values. Failures are logged through
' AppSettings.SaveTextToFile and reported as Nothing rather than thrown.
Imports System.Web

#Region "SymptomProtocolDAL Class "

Public Class SymptomProtocolDAL

#Region "Symptom Protocol Master In Disease Related"

    ''' <summary>
    ''' Returns every master row ordered by SPN_code, with INITCAP title-casing the description, so
    ''' "CHEST PAIN" becomes "Chest Pain".
    ''' </summary>
    Public Function GetSymptomDetails(ByVal sFilter As String) As DataTable
        Dim ac As New AppSettings
        Dim _dataTable As DataTable
        Dim _oleDbCommand As New OleDb.OleDbCommand
        Dim _SqlConnection As New OleDb.OleDbConnection
        Dim strSql As String = ""
        _dataTable = New DataTable
        Try
            _SqlConnection.ConnectionString = ac.GetConnectionString
            _SqlConnection.Open()
            _oleDbCommand.Connection = _SqlConnection

            strSql = " SELECT M.SPN_code, "
            strSql += "         INITCAP (M.spc_desc) As spc_desc, "
            ' The double-quoted alias keeps the space, so the DataTable column is named "Created
            ' Date" and callers must use that exact name.
            strSql += "         M.spd_edtdate ""Created Date"" "
            strSql += "    FROM SymptomProtoMst M "
            strSql += "ORDER BY M.SPN_code    "

            _oleDbCommand.CommandText = strSql
            Using reader As OleDb.OleDbDataReader = _oleDbCommand.ExecuteReader
                _dataTable.Load(reader)
            End Using
            Return _dataTable
        Catch ex As Exception
            ac.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex)
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _SqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per detail line of the given protocol, with the protocol and user columns
    ''' repeated on each row.
    ''' </summary>
    Public Function GetSymptomDetailsBySymptomCode(ByVal SymptomCode As String) As DataTable
        Dim ac As New AppSettings
        Dim _dataTable As DataTable
        Dim _oleDbCommand As New OleDb.OleDbCommand
        Dim _SqlConnection As New OleDb.OleDbConnection
        Dim strSql As String = ""
        _dataTable = New DataTable
        Try
            _SqlConnection.ConnectionString = ac.GetConnectionString
            _SqlConnection.Open()
            _oleDbCommand.Connection = _SqlConnection

            ' ROW_NUMBER numbers the detail lines from 1 in SDN_SLNO order, ignoring gaps, so
            ' details with SDN_SLNO 5 and 9 get Sl_No 1 and 2.
            strSql = " SELECT ROW_NUMBER () OVER (ORDER BY D.sdn_slno)As Sl_No, M.SPN_code, "
            strSql += "         INITCAP (M.spc_desc) As spc_desc, "
            strSql += "         D.SDN_SLNO, "
            strSql += "         INITCAP (D.SDC_DESC) As SDC_DESC, "
            strSql += "         INITCAP (U.USC_NAME ) AS USC_NAME, "
            strSql += "         M.spd_edtdate ""Created Date"" "
            ' The comma joins are inner joins, so a protocol with no detail lines, or whose
            ' US_CODE has no Users row, returns no rows at all.
            strSql += "    FROM SymptomProtoMst M, SymptomProtodet D, Users U "
            strSql += "   WHERE     U.US_CODE = M.US_CODE "
            strSql += "         AND M.SPN_code = D.SPN_code "
            strSql += "         AND M.SPN_code=? "
            ' The single "?" is bound by position, and a Nothing code is sent as an empty string.
            _oleDbCommand.Parameters.AddWithValue("@SymptomCode", If(SymptomCode, ""))
            ' Grouping on every selected source column merges detail rows that are identical in
            ' all of those columns into one row.
            strSql += "GROUP BY M.SPN_code, "
            strSql += "         M.spc_desc, "
            strSql += "         D.SDN_SLNO, "
            strSql += "         M.spd_edtdate, "
            strSql += "         D.SDC_DESC, "
            strSql += "         U.USC_NAME "
            strSql += "ORDER BY M.SPN_code    "

            _oleDbCommand.CommandText = strSql
            Using reader As OleDb.OleDbDataReader = _oleDbCommand.ExecuteReader
                _dataTable.Load(reader)
            End Using
            Return _dataTable
        Catch ex As Exception
            ac.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex)
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _SqlConnection.Dispose()
        End Try
    End Function
#End Region

End Class

#End Region
