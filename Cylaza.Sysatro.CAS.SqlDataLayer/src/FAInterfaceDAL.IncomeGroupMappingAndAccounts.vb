' Reads and updates the mapping between income groups in MISINCEXPMAST and accounts in
' ACC_ACCOUNTS, and keeps the account list itself. Every method opens its own OLE DB connection
' from the AppSettings connection string, builds SQL with positional ? parameters, and disposes
' the command and connection in Finally. Writes run inside a transaction that is committed only
' after every statement succeeds. Errors are logged through SaveTextToFile. The account methods
' read the HoCode value from the current web session, so they need a live HttpContext with a
' session.
#Region "Imports"

Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Configuration.ConfigurationManager
Imports System.Data
Imports System.Web

#End Region

Partial Public Class FAInterfaceDAL

#Region "Hospital Income Group Mapping"

    ''' <summary>
    ''' Returns group code, description and mapped account in description order, using a LEFT JOIN
    ''' so unmapped groups still appear. An empty alltype limits rows to pending (no account) or
    ''' mapped groups, chosen by bPendingOnly; any other alltype returns all groups. On failure it
    ''' logs and rethrows, wrapped in a new exception.
    ''' </summary>
    Public Function GetHospitalIncomeGroupMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing) As DataTable
        Dim objAppsettings As New AppSettings
        Dim objDBCommand As OleDbCommand
        Dim objConnection As New OleDbConnection
        objDBCommand = New OleDbCommand
        Dim strQuery As String = ""
        Dim objDataTable As New DataTable
        Try
            ' Open the connection
            objConnection.ConnectionString = objAppsettings.GetConnectionString
            objConnection.Open()
            objDBCommand.Connection = objConnection
            strQuery = "SELECT MIS.DM_GRCODE, "
            strQuery = strQuery + "  MIS.DM_GRDESC, "
            strQuery = strQuery + "  ACC.NACC_CODE, "
            strQuery = strQuery + "  ACC.CACC_DESC "
            strQuery = strQuery + " FROM MISINCEXPMAST MIS "
            strQuery = strQuery + " LEFT JOIN ACC_ACCOUNTS ACC "
            strQuery = strQuery + " ON MIS.NACC_CODE = ACC.NACC_CODE"

            ' alltype, not bPendingOnly, decides whether a WHERE clause exists; bPendingOnly is
            ' ignored when alltype is non-empty.
            If alltype = "" Then
                If bPendingOnly Then
                    strQuery = strQuery + " WHERE   MIS.NACC_CODE is null "
                Else
                    strQuery = strQuery + " WHERE   MIS.NACC_CODE is not null "
                End If
            End If

            If Not IsNothing(strSearchKeywd) And strSearchKeywd <> "" Then
                ' The keyword joins with AND when the pending/mapped WHERE was added, else it
                ' starts the WHERE. Example: alltype "", bPendingOnly True, keyword "lab" gives
                ' "... WHERE MIS.NACC_CODE is null AND UPPER(MIS.DM_GRDESC) LIKE UPPER('%' || ? ||
                ' '%') ORDER BY MIS.DM_GRDESC".
                strQuery = strQuery + If(alltype = "", " AND", " WHERE") + " UPPER(MIS.DM_GRDESC) LIKE UPPER('%' || ? || '%') "
                objDBCommand.Parameters.AddWithValue("?", strSearchKeywd)
            End If
            strQuery = strQuery + " ORDER BY MIS.DM_GRDESC "
            objDBCommand.CommandText = strQuery
            Using objDBReader As OleDbDataReader = objDBCommand.ExecuteReader
                objDataTable.Load(objDBReader)
            End Using
            objConnection.Close()
            Return objDataTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile("FAInterfaceDAL GetBankMapping:" & ex.Message, Nothing, "", "")
            Throw New Exception("Failed on GetBankMapping", ex)
        Finally
            objDBCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes each DTO's AccountCode1 into the NACC_CODE of the group named by MainCode, all in one
    ''' transaction. Returns False after logging on any failure, so callers get no exception.
    ''' </summary>
    Public Function SaveHospitalIncomeGroupMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim objAppsettings As New AppSettings
        Dim objDBCommand As OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim objDBTrans As OleDbTransaction
        objDBCommand = New OleDbCommand
        Dim objDataTable As New DataTable
        Dim iRowsAffected As Integer
        Dim strQuery As String = ""
        Try
            ' Open the connection
            objConnection.ConnectionString = objAppsettings.GetConnectionString
            objConnection.Open()
            objDBCommand.Connection = objConnection
            objDBTrans = objConnection.BeginTransaction()
            objDBCommand.Transaction = objDBTrans
            For Each oDto As FAAccountMapDto In _FaAccMapList
                With oDto
                    ' Empty codes are rewritten in place to the marker "null" on the caller's
                    ' DTOs, which stay changed after the call.
                    If .AccountCode1 = "" Then
                        .AccountCode1 = "null"
                    End If
                    If .AccountCode2 = "" Then
                        .AccountCode2 = "null"
                    End If
                    If .AccountCode3 = "" Then
                        .AccountCode3 = "null"
                    End If
                    If .AccountCode4 = "" Then
                        .AccountCode4 = "null"
                    End If
                    strQuery = "UPDATE MISINCEXPMAST SET NACC_CODE = ? WHERE DM_GRCODE = ?"
                    objDBCommand.CommandText = strQuery
                    ' The command is reused on each pass, so old parameters must be cleared or the
                    ' two ? placeholders would bind to the previous row's values.
                    objDBCommand.Parameters.Clear()
                    ' The "null" marker becomes DBNull, which clears the group's mapping so
                    ' GetHospitalIncomeGroupMapping then lists it as pending.
                    objDBCommand.Parameters.AddWithValue("?", If(.AccountCode1 = "null", CObj(DBNull.Value), CObj(.AccountCode1)))
                    objDBCommand.Parameters.AddWithValue("?", If(.MainCode, ""))
                    iRowsAffected = objDBCommand.ExecuteNonQuery()
                End With
            Next
            ' A failure in any row skips this commit and the method returns False.
            objDBTrans.Commit()
            objConnection.Close()
            Return True
        Catch ex As Exception
            objAppsettings.SaveTextToFile("FAInterfaceDAL SaveBankMapping:" & ex.Message, Nothing, "", "")
            Return False
        Finally
            objDBCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

#End Region

#Region "Account Setup"

    ''' <summary>
    ''' Renames the account in AccountCode1 when it is set, otherwise inserts a new active account
    ''' for the session's HoCode with the next free code.
    ''' </summary>
    Public Function SaveAccountInfo(_FAAccountMappingDto As FAAccountMapDto) As Boolean
        Dim objAppsettings As New AppSettings
        Dim objDBCommand As OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim objDBTrans As OleDbTransaction
        objDBCommand = New OleDbCommand
        Dim objDataTable As New DataTable
        Dim iAccountCode As Integer
        Dim strQuery As String = ""
        Try
            ' Open the connection
            objConnection.ConnectionString = objAppsettings.GetConnectionString
            objConnection.Open()
            objDBCommand.Connection = objConnection
            objDBTrans = objConnection.BeginTransaction()
            objDBCommand.Transaction = objDBTrans
            ' The exclusive lock lasts until the commit, so two saves cannot both read the same
            ' MAX and insert the same code.
            objDBCommand.CommandText = "LOCK TABLE ACC_ACCOUNTS IN EXCLUSIVE MODE"
            objDBCommand.ExecuteNonQuery()
            ' NVL turns an empty table's null MAX into 0, so the first account gets 1; with a
            ' highest code of 41 the next is 42. The value is computed on both branches but only
            ' the insert uses it.
            strQuery = "SELECT NVL(MAX(NACC_CODE), 0) + 1 FROM ACC_ACCOUNTS "
            objDBCommand.CommandText = strQuery
            iAccountCode = CInt(objDBCommand.ExecuteScalar())
            If _FAAccountMappingDto.AccountCode1 <> "" Then
                strQuery = "UPDATE ACC_ACCOUNTS SET CACC_DESC = ? WHERE NACC_CODE = ?"
                objDBCommand.CommandText = strQuery
                objDBCommand.Parameters.AddWithValue("?", If(_FAAccountMappingDto.AccountName, ""))
                objDBCommand.Parameters.AddWithValue("?", _FAAccountMappingDto.AccountCode1)
                objDBCommand.ExecuteNonQuery()
            Else
                ' The new code is an Integer read from the database, so it is joined into the SQL
                ' text; the other values stay parameters.
                strQuery = "INSERT INTO ACC_ACCOUNTS(NACC_CODE, CACC_DESC, NACC_ACTIVE, MH_CODE) VALUES(" & iAccountCode & ", ?, ?, ?)"
                objDBCommand.CommandText = strQuery
                objDBCommand.Parameters.AddWithValue("?", If(_FAAccountMappingDto.AccountName, ""))
                ' New accounts start active (1), the value GetAccountsDetials shows as ACTIVE.
                objDBCommand.Parameters.AddWithValue("?", 1)
                objDBCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                objDBCommand.ExecuteNonQuery()
            End If
            objDBTrans.Commit()
            objConnection.Close()
            Return True
        Catch ex As Exception
            objAppsettings.SaveTextToFile("FAInterfaceDAL SaveBankMapping:" & ex.Message, Nothing, "", "")
            Return False
        Finally
            objDBCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the accounts of the session's HoCode, optionally filtered by a description substring,
    ''' sorted by description. Unlike GetHospitalIncomeGroupMapping it returns Nothing on error, so
    ''' callers must check for it.
    ''' </summary>
    Public Function GetAccountsDetials(Optional ByVal strSearchKeywd As String = "") As DataTable
        Dim objAppsettings As New AppSettings
        Dim objDBCommand As OleDbCommand
        Dim objConnection As New OleDbConnection
        objDBCommand = New OleDbCommand
        Dim strQuery As String = ""
        Dim objDataTable As New DataTable
        Try
            ' Open the connection
            objConnection.ConnectionString = objAppsettings.GetConnectionString
            objConnection.Open()
            objDBCommand.Connection = objConnection
            strQuery = "SELECT nacc_code, "
            strQuery = strQuery + "  cacc_desc cacc_desc, "
            ' Null or 0 shows as INACTIVE and 1 as ACTIVE; any other stored value yields a null
            ' status.
            strQuery = strQuery + "  DECODE(NVL(nacc_active, 0), 1, 'ACTIVE', 0, 'INACTIVE') status "
            ' "1 = 1" lets every later filter start with AND whether or not the keyword filter is
            ' present.
            strQuery = strQuery + " FROM acc_accounts WHERE 1 = 1 "

            If Not IsNothing(strSearchKeywd) And strSearchKeywd <> "" Then
                ' Both the keyword and the stored description are upper-cased, so the match
                ' ignores case.
                strQuery = strQuery + "  AND UPPER(cacc_desc) LIKE '%' || ? || '%'   "
                objDBCommand.Parameters.AddWithValue("?", strSearchKeywd.ToUpper)
            End If

            ' This placeholder comes after the optional keyword one, and the parameter is added in
            ' the same order, which positional ? binding requires.
            strQuery = strQuery + " and mh_code = ?"
            objDBCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            strQuery = strQuery + " ORDER BY cacc_desc ASC"
            objDBCommand.CommandText = strQuery
            Using objDBReader As OleDbDataReader = objDBCommand.ExecuteReader
                objDataTable.Load(objDBReader)
            End Using
            objConnection.Close()
            Return objDataTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile("FAInterfaceDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod.Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            objDBCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Despite the name, no row is removed: it flips nacc_active for the account in AccountCode1,
    ''' so 1 becomes 0 and 0 or null becomes 1. Calling it twice restores the first state.
    ''' </summary>
    Public Function DeleteAccount(_FAAccountMappingDto As FAAccountMapDto) As Boolean
        Dim objAppsettings As New AppSettings
        Dim objDBCommand As OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim objDBTrans As OleDbTransaction
        objDBCommand = New OleDbCommand
        Dim objDataTable As New DataTable
        Dim strQuery As String = ""
        Try
            ' Open the connection
            objConnection.ConnectionString = objAppsettings.GetConnectionString
            objConnection.Open()
            objDBCommand.Connection = objConnection
            objDBTrans = objConnection.BeginTransaction()
            objDBCommand.Transaction = objDBTrans
            strQuery = "UPDATE acc_accounts "
            strQuery += "SET nacc_active = DECODE(NVL(nacc_active, 0), 0, 1, 0) "
            strQuery = strQuery + "WHERE nacc_code = ?"
            objDBCommand.CommandText = strQuery
            objDBCommand.Parameters.AddWithValue("?", If(_FAAccountMappingDto.AccountCode1, ""))
            objDBCommand.ExecuteNonQuery()
            objDBTrans.Commit()
            objConnection.Close()
            Return True
        Catch ex As Exception
            objAppsettings.SaveTextToFile("FAInterfaceDAL SaveBankMapping:" & ex.Message, Nothing, "", "")
            Return False
        Finally
            objDBCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reports whether an account description equals the upper-cased AccountName. A stored
    ''' description matches only if it is held in upper case, and an error also returns False, so
    ''' False can't tell "not found" from a failure.
    ''' </summary>
    Public Function CheckAccountExistance(_FAAccountMappingDto As FAAccountMapDto) As Boolean
        Dim objAppsettings As New AppSettings
        Dim objDBCommand As OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim objDBTrans As OleDbTransaction
        objDBCommand = New OleDbCommand
        Dim objDataTable As New DataTable
        Dim strQuery As String = ""
        Try
            ' Open the connection
            objConnection.ConnectionString = objAppsettings.GetConnectionString
            objConnection.Open()
            objDBCommand.Connection = objConnection
            objDBTrans = objConnection.BeginTransaction()
            objDBCommand.Transaction = objDBTrans
            strQuery = "SELECT CACC_DESC FROM ACC_ACCOUNTS WHERE CACC_DESC = UPPER(?) "
            objDBCommand.CommandText = strQuery
            objDBCommand.Parameters.AddWithValue("?", If(_FAAccountMappingDto.AccountName, ""))
            ' With no matching row ExecuteScalar returns Nothing, CStr keeps it Nothing, and
            ' Nothing compares equal to "" in VB, so the result is False.
            Dim strCheck As String = CStr(objDBCommand.ExecuteScalar())

            If strCheck <> "" Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            objAppsettings.SaveTextToFile("FAInterfaceDAL SaveBankMapping:" & ex.Message, Nothing, "", "")
            Return False
        Finally
            objDBCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

#End Region

End Class
