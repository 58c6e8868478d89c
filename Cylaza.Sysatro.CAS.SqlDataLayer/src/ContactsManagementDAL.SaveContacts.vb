' Saves contact groups and contacts to the CONTACTGROUP and CONTACTS tables over OLE DB, each save
' in its own connection and transaction. Both methods follow the same path: open, begin a
' transaction, pick an INSERT or UPDATE statement, bind the DTO's fields, execute, then commit.
' Failures are rolled back, logged through AppSettings and reported as False instead of being
' thrown.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Partial Public Class ContactsManagementDAL
    ''' <summary>
    ''' FLG True adds a CONTACTGROUP row under the next CGN_CODE (set back on the DTO); FLG False
    ''' updates the name and status of the group ContactGroupId names. False after rollback and
    ''' logging on failure.
    ''' </summary>
    Public Function ContactsGroupSave(ByVal contactsGroupDto As ContactsGroupDto, Optional ByVal FLG As Boolean = True) As Boolean
        Dim transact As OleDbTransaction = Nothing : Dim dbAccess As New AppSettings : Dim insertUpdateCmd As New OleDbCommand() : Dim dbCon As New OleDbConnection
        Dim _SQL As String = "" : Dim k As Integer = 0

        Try
            dbCon.ConnectionString = dbAccess.GetConnectionString
            dbCon.Open()
            insertUpdateCmd.Connection = dbCon

            ' The transaction begins before the key is read, so the MAX lookup and the insert run
            ' on the same connection and commit together.
            transact = dbCon.BeginTransaction()
            insertUpdateCmd.Transaction = transact
            With contactsGroupDto
                If FLG Then
                    ' The new code is the highest existing one plus one. An empty table gives NVL
                    ' 0, so the first group gets 1; if the highest is 41, the new one gets 42.
                    insertUpdateCmd.CommandText = "SELECT NVL(MAX(CGN_CODE),0)+1 FROM CONTACTGROUP"
                    ' The scalar runs before any parameter is added, so it executes with an empty
                    ' parameter list.
                    .ContactGroupId = insertUpdateCmd.ExecuteScalar()
                    _SQL = " INSERT INTO CONTACTGROUP (CGC_DESC,CGC_STATUS,CGN_CODE) VALUES (?,?,?)"
                Else
                    _SQL = " UPDATE CONTACTGROUP SET CGC_DESC=?,CGC_STATUS=? WHERE CGN_CODE=?"
                End If
                ' OLE DB binds "?" by position, not by name. Both statements list the description,
                ' then the status, then the code last, so one parameter list serves both branches.
                insertUpdateCmd.Parameters.AddWithValue("CGC_DESC", If(.ContactGroupName, String.Empty))
                insertUpdateCmd.Parameters.AddWithValue("CGC_STATUS", If(.ContactGroupStatus, String.Empty))
                insertUpdateCmd.Parameters.AddWithValue("CGN_CODE", .ContactGroupId)
            End With
            ' CommandText is swapped only after the scalar read, so the same command object runs
            ' both statements.
            insertUpdateCmd.CommandText = _SQL

            ' An update whose code matches no row affects 0 rows. The method then returns False,
            ' yet the commit below still runs.
            k = insertUpdateCmd.ExecuteNonQuery

            transact.Commit()
            dbCon.Close()

            Return k > 0

        Catch ex As Exception
            ' transact stays Nothing when the connection fails to open, so there is nothing to
            ' roll back in that case.
            If transact IsNot Nothing Then transact.Rollback()
            dbAccess.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Disposal runs on both success and failure, after the explicit Close on success.
            insertUpdateCmd.Dispose()
            dbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' FLG True adds a CONTACTS row under the next CON_CODE (set back on the DTO); FLG False
    ''' updates every field of the contact ContactCode names, its status included. False after
    ''' rollback and logging on failure.
    ''' </summary>
    Public Function ContactsSave(ByVal contactsDto As ContactsDto, Optional ByVal FLG As Boolean = True) As Boolean
        Dim transact As OleDbTransaction = Nothing : Dim dbAccess As New AppSettings : Dim insertUpdateCmd As New OleDbCommand() : Dim dbCon As New OleDbConnection
        Dim _SQL As String = "" : Dim k As Integer = 0

        Try
            dbCon.ConnectionString = dbAccess.GetConnectionString
            dbCon.Open()
            insertUpdateCmd.Connection = dbCon

            transact = dbCon.BeginTransaction()
            insertUpdateCmd.Transaction = transact
            With contactsDto
                If FLG Then
                    insertUpdateCmd.CommandText = "SELECT NVL(MAX(CON_CODE),0)+1 FROM CONTACTS"
                    .ContactCode = insertUpdateCmd.ExecuteScalar()
                    ' Both the insert and the update put CGN_CODE first and CON_CODE last in their
                    ' eleven placeholders, matching the parameter order below.
                    _SQL = " INSERT INTO CONTACTS (CGN_CODE,COC_NAME,COC_CONTACTPERSON,COC_PHONE,COC_MOBILE,COC_EMAIL,COC_LOCATION,COC_ADDRESS,COC_ALTCONTACT,COC_STATUS,CON_CODE) "
                    _SQL = _SQL & "VALUES (?,?,?,?,?,?,?,?,?,?,?)"
                Else
                    _SQL = " UPDATE CONTACTS SET CGN_CODE=?,COC_NAME=?,COC_CONTACTPERSON=?,COC_PHONE=?,COC_MOBILE=?,COC_EMAIL=?,"
                    _SQL = _SQL & "COC_LOCATION=?,COC_ADDRESS=?,COC_ALTCONTACT=?,COC_STATUS=? WHERE CON_CODE=?"
                End If
                ' The group code is bound as it is, with no empty-string fallback like the text
                ' fields have.
                insertUpdateCmd.Parameters.AddWithValue("CGN_CODE", .ContactGroupCode)
                insertUpdateCmd.Parameters.AddWithValue("COC_NAME", If(.ContactName, String.Empty))
                insertUpdateCmd.Parameters.AddWithValue("COC_CONTACTPERSON", If(.ContacatPerson, String.Empty))
                insertUpdateCmd.Parameters.AddWithValue("COC_PHONE", If(.ContactPhone, String.Empty))
                insertUpdateCmd.Parameters.AddWithValue("COC_MOBILE", If(.ContactMobile, String.Empty))
                insertUpdateCmd.Parameters.AddWithValue("COC_EMAIL", If(.ContactEmail, String.Empty))
                insertUpdateCmd.Parameters.AddWithValue("COC_LOCATION", If(.ContactLocation, String.Empty))
                insertUpdateCmd.Parameters.AddWithValue("COC_ADDRESS", If(.ConatctAddress, String.Empty))
                insertUpdateCmd.Parameters.AddWithValue("COC_ALTCONTACT", If(.ContactAltPerson, String.Empty))
                insertUpdateCmd.Parameters.AddWithValue("COC_STATUS", If(.ContactStatus, String.Empty))
                insertUpdateCmd.Parameters.AddWithValue("CON_CODE", .ContactCode)
            End With
            insertUpdateCmd.CommandText = _SQL

            k = insertUpdateCmd.ExecuteNonQuery

            transact.Commit()
            dbCon.Close()

            Return k > 0

        Catch ex As Exception
            If transact IsNot Nothing Then transact.Rollback()
            dbAccess.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            insertUpdateCmd.Dispose()
            dbCon.Dispose()
        End Try
    End Function
End Class
