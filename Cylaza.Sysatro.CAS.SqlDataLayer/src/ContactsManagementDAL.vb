' Reads contact groups and contacts from an OLE DB database into DataTables, and updates one
' contact row inside a transaction. Each method opens its own connection with the connection
' string from AppSettings, runs one command, and disposes the command and connection in Finally,
' so calls share no state and need no set order. The two queries take a caller-supplied SQL
' fragment that is spliced in before ORDER BY. Failures are logged through
' AppSettings.SaveTextToFile with the request URL and come back as Nothing or False instead of
' being thrown.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Web

Public Class ContactsManagementDAL
    ''' <summary>
    ''' Returns every contact group sorted by description, or Nothing if any step fails.
    ''' </summary>
    Public Function GetContactGroups(Optional ByVal _filtercondition As String = "") As DataTable
        Dim dt_contactGroups As New DataTable()
        Dim strDbConn As New AppSettings
        Dim cmdSel As New OleDbCommand()
        Dim dbCon As New OleDbConnection()
        Dim sLogFormat As String = ""

        Try
            dbCon.ConnectionString = strDbConn.GetConnectionString()
            dbCon.Open()
            cmdSel.Connection = dbCon

            sLogFormat = "  SELECT CGN_CODE,CGC_DESC,CGC_STATUS FROM CONTACTGROUP "
            ' The base query has no WHERE clause, so the fragment must supply its own. For
            ' example, " WHERE CGC_STATUS='Y'" yields "... FROM CONTACTGROUP  WHERE CGC_STATUS='Y'
            ' Order by CGC_DESC".
            If (_filtercondition.Trim().Length > 0) Then : sLogFormat = sLogFormat & _filtercondition : End If
            sLogFormat += " Order by CGC_DESC"
            cmdSel.CommandText = sLogFormat
            ' Load reads every row before the Using block closes the reader, so the returned table
            ' stays usable after the connection is disposed.
            Using drSel As OleDbDataReader = cmdSel.ExecuteReader()
                dt_contactGroups.Load(drSel)
            End Using
            Return dt_contactGroups
        Catch ex As Exception
            strDbConn.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdSel.Dispose()
            dbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns contacts joined to their group, with text columns passed through Initcap and rows
    ''' sorted by name, or Nothing on failure.
    ''' </summary>
    Public Function GetContacts(ByVal filterConditions As String) As DataTable
        Dim dt_contacts As New DataTable()
        Dim dbAccess As New AppSettings
        Dim selCmd As New OleDbCommand()
        Dim dbCon As New OleDbConnection
        Dim _SQL As String = ""

        Try
            dbCon.ConnectionString = dbAccess.GetConnectionString()
            dbCon.Open()
            selCmd.Connection = dbCon

            _SQL = " SELECT CONTACTS.CON_CODE, "
            _SQL += "       CONTACTS.CGN_CODE, "
            _SQL += "       Initcap(CONTACTS.COC_NAME) COC_NAME, "
            _SQL += "       Initcap(CONTACTS.COC_CONTACTPERSON)COC_CONTACTPERSON, "
            _SQL += "       CONTACTS.COC_PHONE, "
            _SQL += "       CONTACTS.COC_MOBILE, "
            _SQL += "       Initcap(CONTACTS.COC_EMAIL)COC_EMAIL, "
            _SQL += "       Initcap(CONTACTS.COC_LOCATION)COC_LOCATION, "
            _SQL += "       Initcap(CONTACTS.COC_ADDRESS)COC_ADDRESS, "
            _SQL += "       Initcap(CONTACTS.COC_ALTCONTACT)COC_ALTCONTACT, "
            _SQL += "       CONTACTS.COC_STATUS, "
            _SQL += "       CONTACTGROUP.CGN_CODE "
            ' NVL counts a group with a null status as 'N', so contacts appear only when their
            ' group's status is exactly 'Y'.
            _SQL += "  FROM CONTACTGROUP, CONTACTS WHERE    CONTACTS.CGN_CODE=CONTACTGROUP.CGN_CODE AND NVL(CONTACTGROUP.CGC_STATUS,'N') = 'Y' "

            ' A WHERE clause is already open here, so the fragment should start with AND. For
            ' example, " AND CONTACTS.COC_STATUS='Y'" narrows the rows further.
            If (filterConditions.Trim().Length > 0) Then : _SQL += filterConditions : End If

            _SQL += "  order by COC_NAME asc "

            selCmd.CommandText = _SQL
            Using dr As OleDbDataReader = selCmd.ExecuteReader()
                dt_contacts.Load(dr)
            End Using
            Return dt_contacts
        Catch ex As Exception
            dbAccess.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            selCmd.Dispose()
            dbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the group and all text fields of the contact whose CON_CODE matches
    ''' contactsDto.ContactCode.
    ''' </summary>
    Public Function ContactsUpdate(ByVal contactsDto As ContactsDto) As Boolean
        Dim transact As OleDbTransaction : Dim dbAccess As New AppSettings : Dim insertUpdateCmd As New OleDbCommand() : Dim dbCon As New OleDbConnection
        Dim _SQL As String = "" : Dim i As Integer = 0 : Dim k As Integer = 0

        Try
            dbCon.ConnectionString = dbAccess.GetConnectionString
            dbCon.Open()
            insertUpdateCmd.Connection = dbCon

            ' The single UPDATE runs inside this transaction, so Rollback in the Catch block can
            ' undo it if anything fails before Commit.
            transact = dbCon.BeginTransaction()
            insertUpdateCmd.Transaction = transact
            With contactsDto

                _SQL = " UPDATE CONTACTS SET "
                _SQL = _SQL & "CGN_CODE=?,"
                _SQL = _SQL & "COC_NAME=?,"
                _SQL = _SQL & "COC_CONTACTPERSON=?,"
                _SQL = _SQL & "COC_PHONE=?,"
                _SQL = _SQL & "COC_MOBILE=?,"
                _SQL = _SQL & "COC_EMAIL=?,"
                _SQL = _SQL & "COC_LOCATION=?,"
                _SQL = _SQL & "COC_ADDRESS=?,"
                _SQL = _SQL & "COC_ALTCONTACT=? "


                _SQL = _SQL & "WHERE CON_CODE=?"

                ' OLE DB binds "?" placeholders by position, not by name, so these calls must
                ' follow the column order of the SET list and end with CON_CODE.
                insertUpdateCmd.Parameters.AddWithValue("CGN_CODE", .ContactGroupCode)
                ' A null string property is sent as an empty string, so the matching column is set
                ' to empty text.
                insertUpdateCmd.Parameters.AddWithValue("COC_NAME", If(.ContactName, String.Empty))
                insertUpdateCmd.Parameters.AddWithValue("COC_CONTACTPERSON", If(.ContacatPerson, String.Empty))
                insertUpdateCmd.Parameters.AddWithValue("COC_PHONE", If(.ContactPhone, String.Empty))
                insertUpdateCmd.Parameters.AddWithValue("COC_MOBILE", If(.ContactMobile, String.Empty))
                insertUpdateCmd.Parameters.AddWithValue("COC_EMAIL", If(.ContactEmail, String.Empty))
                insertUpdateCmd.Parameters.AddWithValue("COC_LOCATION", If(.ContactLocation, String.Empty))
                insertUpdateCmd.Parameters.AddWithValue("COC_ADDRESS", If(.ConatctAddress, String.Empty))
                insertUpdateCmd.Parameters.AddWithValue("COC_ALTCONTACT", If(.ContactAltPerson, String.Empty))
                insertUpdateCmd.Parameters.AddWithValue("CON_CODE", .ContactCode)

            End With
            insertUpdateCmd.CommandText = _SQL

            ' k holds the number of rows the UPDATE changed.
            k = insertUpdateCmd.ExecuteNonQuery

            transact.Commit()
            dbCon.Close()

            ' The row count converts to Boolean: 0 when no contact has that code gives False, and
            ' any positive count gives True.
            Return k

        Catch ex As Exception
            ' The transaction is Nothing when the failure happens before BeginTransaction, for
            ' example when the connection cannot open, so there is nothing to roll back.
            If transact IsNot Nothing Then transact.Rollback()
            dbAccess.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            insertUpdateCmd.Dispose()
            dbCon.Dispose()
        End Try
    End Function
End Class
