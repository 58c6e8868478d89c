' Reads and writes the link between procedure categories in PROCATEGORY and accounts in
' ACC_ACCOUNTS through OLE DB. The reader returns each category with its joined account, filtered
' by mapped or unmapped status and an optional description keyword. The writer sets each
' category's account code inside one transaction. Each method opens its own connection from
' AppSettings and disposes it in Finally.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class FAInterfaceDAL

    Public Function GetProcedureCategoryMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing) As DataTable
        Dim appSet As New AppSettings
        Dim data As DataTable
        Dim Command As OleDbCommand
        Dim oleDbConnection1 As New OleDbConnection
        Command = New OleDbCommand
        Dim Sql As String = ""

        data = New DataTable
        Try
            oleDbConnection1.ConnectionString = appSet.GetConnectionString
            oleDbConnection1.Open()
            Command.Connection = oleDbConnection1

            Sql += " SELECT PCT.PC_CODE, "
            Sql += "   PCT.PCC_DESC, "
            Sql += "   PCT.PCC_ALIAS, "
            Sql += "   ACC.NACC_CODE, "
            Sql += "   ACC.CACC_DESC "
            Sql += " FROM PROCATEGORY PCT "
            Sql += " LEFT JOIN ACC_ACCOUNTS ACC "
            Sql += " ON PCT.NACC_CODE = ACC.NACC_CODE "
            ' Only when alltype is empty does bPendingOnly matter: True keeps unmapped categories
            ' (no account code) and False keeps mapped ones. Any non-empty alltype returns both
            ' kinds.
            If alltype = "" Then
                If bPendingOnly Then
                    Sql += " WHERE   PCT.NACC_CODE is null "
                Else
                    Sql += " WHERE   PCT.NACC_CODE is not null "
                End If
            End If

            ' The keyword clause starts with AND when a status WHERE already exists, and with
            ' WHERE otherwise, so the SQL stays valid either way. UPPER on both sides makes the
            ' match case-insensitive.
            If Not IsNothing(strSearchKeywd) And strSearchKeywd <> "" Then
                If alltype = "" Then
                    Sql += "AND UPPER(PCT.PCC_DESC) LIKE UPPER(?) "
                Else
                    Sql += " WHERE UPPER(PCT.PCC_DESC) LIKE UPPER(?) "
                End If
                ' OLE DB binds ? markers by position, so the parameter name is ignored. Wrapping
                ' in % makes it a substring match; for example, "scan" becomes "%scan%".
                Command.Parameters.AddWithValue("@Keyword", "%" & strSearchKeywd & "%")
            End If

            Sql += "ORDER BY PCT.PCC_DESC "
            Command.CommandText = Sql
            Using dbReader = Command.ExecuteReader
                data.Load(dbReader)
            End Using
            oleDbConnection1.Close()
            Return data
        Catch ex As Exception
            ' Logs the message, then rethrows with the original exception kept as the inner
            ' exception.
            appSet.SaveTextToFile("FAInterfaceDAL GetBankMapping:" & ex.Message)
            Throw New Exception("Failed on GetBankMapping", ex)
        Finally
            Command.Dispose()
            oleDbConnection1.Dispose()
        End Try
    End Function

    Public Function SaveProcedureCategoryMapping(_FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim appSet As New AppSettings
        Dim data As DataTable
        Dim Command As OleDbCommand
        Dim oleDbTransaction As OleDbTransaction
        Dim oleDbConnection1 As New OleDbConnection
        Dim dete As Date
        Dim IsUpdate As Boolean = False
        Dim isExist As Boolean = False
        Command = New OleDbCommand
        data = New DataTable
        Dim Sql As String = ""

        Try
            Dim line As Integer = 0
            oleDbConnection1.ConnectionString = appSet.GetConnectionString
            oleDbConnection1.Open()
            Command.Connection = oleDbConnection1
            ' Every update runs in this one transaction, and Commit is reached only after all of
            ' them succeed. An exception skips Commit and returns False instead of throwing.
            oleDbTransaction = oleDbConnection1.BeginTransaction()
            Command.Transaction = oleDbTransaction

            For Each _acc As FAAccountMapDto In _FaAccMapList

                With _acc
                    ' Blank codes are rewritten to the text "null" on the caller's DTOs
                    ' themselves. Only AccountCode1 reaches the query, where "null" becomes
                    ' DBNull, which unmaps the category.
                    If (.AccountCode1 = "") Then .AccountCode1 = "null"
                    If (.AccountCode2 = "") Then .AccountCode2 = "null"
                    If (.AccountCode3 = "") Then .AccountCode3 = "null"
                    If (.AccountCode4 = "") Then .AccountCode4 = "null"
                    Sql = "UPDATE PROCATEGORY SET NACC_CODE = ? WHERE PC_CODE = ?"

                    Command.CommandText = Sql
                    Command.Parameters.Clear()
                    Command.Parameters.AddWithValue("@AccountCode", If(.AccountCode1 = "null", CObj(DBNull.Value), CObj(.AccountCode1)))
                    Command.Parameters.AddWithValue("@MainCode", If(.MainCode Is Nothing, CObj(DBNull.Value), CObj(.MainCode)))
                    ' The affected-row count is not checked, so a MainCode that matches no
                    ' category changes nothing and raises no error.
                    line = Command.ExecuteNonQuery()

                End With

            Next

            oleDbTransaction.Commit()
            oleDbConnection1.Close()
            Return True
        Catch ex As Exception
            appSet.SaveTextToFile("FAInterfaceDAL SaveBankMapping:" & ex.Message)
            Return False
        Finally
            Command.Dispose()
            oleDbConnection1.Dispose()
        End Try
    End Function

End Class
