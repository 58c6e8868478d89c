' Reads and maintains rows of the IPSHIFTLOCATION table over OLE DB. Each public function opens
' its own connection from the AppSettings connection string and disposes the command and
' connection in Finally, so calls share no connection state. The three writes run in a transaction
' that commits on success. On an exception, each function logs the error through SaveTextToFile
' with the current request URL, rolls back any transaction it started and returns False;
' GetAllLocation returns Nothing instead. LocSlNo ties the functions together: it filters reads,
' SaveLocation assigns it, and update and delete use it to find the row.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Public Class IpLocationShiftDAL
    ''' <summary>
    ''' Returns every row when LocSlNo is zero or negative, otherwise at most the one matching row,
    ''' with columns renamed to SlNo, LocDesc, LocAlias, LocStatus, LocEntDate and UsrCode. Callers
    ''' must tell Nothing (failure) apart from an empty table (no match).
    ''' </summary>
    Public Function GetAllLocation(ByVal _ipShiftDto As IpLocationShiftDto) As DataTable

        Dim objAppSetting As New AppSettings
        Dim objDt As New DataTable
        Dim objOleDbCmd As New OleDbCommand
        Dim objOleDbConn As New OleDbConnection
        Dim SqlQuery As String = ""
        Try
            objOleDbConn.ConnectionString = objAppSetting.GetConnectionString
            objOleDbConn.Open()
            objOleDbCmd.Connection = objOleDbConn
            SqlQuery = " SELECT IPSHIFTLOCATION.SLN_SLNO as SlNo, "
            SqlQuery += "       IPSHIFTLOCATION.SLC_DESC as LocDesc, "
            SqlQuery += "       IPSHIFTLOCATION.SLC_ALIAS as LocAlias, "
            SqlQuery += "       IPSHIFTLOCATION.SLC_STATUS as LocStatus, "
            SqlQuery += "       IPSHIFTLOCATION.SLC_ENTDATE as LocEntDate, "
            SqlQuery += "       IPSHIFTLOCATION.SLC_USCODE as UsrCode"
            SqlQuery += "  FROM IPSHIFTLOCATION"

            ' For example, LocSlNo 3 appends "WHERE SLN_SLNO=3", while 0 leaves the query
            ' unfiltered.
            If _ipShiftDto.LocSlNo > 0 Then
                SqlQuery = SqlQuery + "  WHERE SLN_SLNO=" & _ipShiftDto.LocSlNo
            End If
            objOleDbCmd.CommandText = SqlQuery
            ' Load reads the whole result into the table. Using closes the reader before Finally
            ' disposes the connection.
            Using objDr = objOleDbCmd.ExecuteReader
                objDt.Load(objDr)
            End Using
            Return objDt

        Catch ex As Exception
            ' The log text holds the class name, method name, exception message and raw request
            ' URL, and the exception object is passed along too.
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCmd.Dispose()
            objOleDbConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Assigns the next serial number under a table lock, writes it back into the DTO so the caller
    ''' can see it, then inserts the row. The number is stored in the DTO before the insert runs, so
    ''' it stays there even if the insert later fails and is rolled back.
    ''' </summary>
    Public Function SaveLocation(ByVal _ipShiftDto As IpLocationShiftDto) As Boolean
        Dim objOleDbCmd As New OleDbCommand
        Dim objOleDbConn As New OleDbConnection
        Dim objOleDbTrans As OleDbTransaction = Nothing
        Dim objAppSetting As New AppSettings
        Dim SqlQuery As String = ""

        Try
            objOleDbConn.ConnectionString = objAppSetting.GetConnectionString
            objOleDbConn.Open()
            objOleDbCmd.Connection = objOleDbConn
            ' The transaction must exist before the lock statement, because the lock lasts only as
            ' long as this transaction.
            objOleDbTrans = objOleDbConn.BeginTransaction()
            objOleDbCmd.Transaction = objOleDbTrans

            ' The next number is the highest plus one, e.g. 7 becomes 8. On an empty table max is
            ' null, so nvl starts at 1.
            ' The table lock is held until commit or rollback, so concurrent saves take numbers in turn.
            objOleDbCmd.CommandText = "LOCK TABLE IPSHIFTLOCATION IN EXCLUSIVE MODE"
            objOleDbCmd.ExecuteNonQuery()
            SqlQuery = "SELECT nvl(max(SLN_SLNO)+1,'1') FROM IPSHIFTLOCATION"
            objOleDbCmd.CommandText = SqlQuery
            ' The scalar result is converted implicitly to the type of LocSlNo.
            _ipShiftDto.LocSlNo = objOleDbCmd.ExecuteScalar
            SqlQuery = " INSERT INTO IPSHIFTLOCATION (SLN_SLNO, "
            SqlQuery += "                             SLC_DESC, "
            SqlQuery += "                             SLC_ALIAS, "
            SqlQuery += "                             SLC_STATUS, "
            SqlQuery += "                             SLC_ENTDATE, "
            SqlQuery += "                             SLC_USCODE) "
            ' The serial number and entry date are written into the SQL text. The other four
            ' values are positional "?" placeholders.
            SqlQuery = SqlQuery + "     VALUES (" & _ipShiftDto.LocSlNo & ", "
            SqlQuery = SqlQuery + "             ?, "
            SqlQuery = SqlQuery + "             ?, "
            SqlQuery = SqlQuery + "             ?, "
            ' The .NET pattern and the Oracle mask must stay in step: dd/MM/yyyy matches
            ' dd/MM/yyyy, hh (12-hour) matches hh12, and tt matches am. InvariantCulture keeps the
            ' AM/PM marker in English whatever the server culture.
            SqlQuery = SqlQuery + "             to_date('" + _ipShiftDto.LocEntrDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'), "
            SqlQuery = SqlQuery + "             ?) "

            objOleDbCmd.CommandText = SqlQuery
            ' OLE DB binds "?" by position, not by name, so these four calls must follow the order
            ' of the placeholders. A Nothing value becomes DBNull, which stores NULL.
            objOleDbCmd.Parameters.AddWithValue("?", If(CObj(_ipShiftDto.LocDesc), DBNull.Value))
            objOleDbCmd.Parameters.AddWithValue("?", If(CObj(_ipShiftDto.LocAlias), DBNull.Value))
            ' The status is sent in its string form.
            objOleDbCmd.Parameters.AddWithValue("?", If(CObj(CStr(_ipShiftDto.LocStatus)), DBNull.Value))
            ' UserCode is read through the DTO base type.
            objOleDbCmd.Parameters.AddWithValue("?", If(CObj(DirectCast(_ipShiftDto, DTO).UserCode), DBNull.Value))
            objOleDbCmd.ExecuteNonQuery()

            ' Committing also releases the exclusive lock taken above.
            objOleDbTrans.Commit()
            Return True

        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Rollback undoes the lock, the number read and the insert together.
            If objOleDbTrans IsNot Nothing Then
                If objOleDbTrans IsNot Nothing Then objOleDbTrans.Rollback()
            End If
            Return False
        Finally
            objOleDbCmd.Dispose()
            objOleDbConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the description, alias, status and user code of the row matching LocSlNo, and
    ''' leaves the serial number and entry date unchanged. If no row matches, zero rows change and
    ''' the function still returns True.
    ''' </summary>
    Public Function UpdateLocation(ByVal _ipShiftDto As IpLocationShiftDto) As Boolean
        Dim objOleDbCmd As New OleDbCommand
        Dim objOleDbConn As New OleDbConnection
        Dim objOleDbTrans As OleDbTransaction = Nothing
        Dim objAppSetting As New AppSettings
        Dim SqlQuery As String = ""

        Try
            objOleDbConn.ConnectionString = objAppSetting.GetConnectionString
            objOleDbConn.Open()
            objOleDbCmd.Connection = objOleDbConn
            objOleDbTrans = objOleDbConn.BeginTransaction()
            objOleDbCmd.Transaction = objOleDbTrans
            SqlQuery = "     UPDATE IPSHIFTLOCATION "
            SqlQuery = SqlQuery + "   SET SLC_DESC = ?, "
            SqlQuery = SqlQuery + "       SLC_ALIAS = ?, "
            SqlQuery = SqlQuery + "       SLC_STATUS = ?, "
            SqlQuery = SqlQuery + "       SLC_USCODE =  ?"
            ' The number is compared as a quoted literal, e.g. LocSlNo 8 gives WHERE SLN_SLNO =
            ' '8'.
            SqlQuery = SqlQuery + "      WHERE SLN_SLNO =  '" & _ipShiftDto.LocSlNo & "'"
            objOleDbCmd.CommandText = SqlQuery
            ' These calls follow the order of the four SET placeholders: description, alias,
            ' status, user code.
            objOleDbCmd.Parameters.AddWithValue("?", If(CObj(_ipShiftDto.LocDesc), DBNull.Value))
            objOleDbCmd.Parameters.AddWithValue("?", If(CObj(_ipShiftDto.LocAlias), DBNull.Value))
            objOleDbCmd.Parameters.AddWithValue("?", If(CObj(CStr(_ipShiftDto.LocStatus)), DBNull.Value))
            objOleDbCmd.Parameters.AddWithValue("?", If(CObj(DirectCast(_ipShiftDto, DTO).UserCode), DBNull.Value))
            objOleDbCmd.ExecuteNonQuery()
            objOleDbTrans.Commit()
            Return True
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            If objOleDbTrans IsNot Nothing Then
                If objOleDbTrans IsNot Nothing Then objOleDbTrans.Rollback()
            End If
            Return False
        Finally
            objOleDbCmd.Dispose()
            objOleDbConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the row matching LocSlNo inside a transaction. A number that matches nothing still
    ''' commits and returns True.
    ''' </summary>
    Public Function DeleteLocation(ByVal _ipShiftDto As IpLocationShiftDto) As Boolean

        Dim objOleDbCmd As New OleDbCommand
        Dim objOleDbConn As New OleDbConnection
        Dim objOleDbTrans As OleDbTransaction = Nothing
        Dim objAppSetting As New AppSettings
        Dim SqlQuery As String = ""
        Try
            objOleDbConn.ConnectionString = objAppSetting.GetConnectionString
            objOleDbConn.Open()
            objOleDbCmd.Connection = objOleDbConn
            objOleDbTrans = objOleDbConn.BeginTransaction()
            objOleDbCmd.Transaction = objOleDbTrans
            ' The number is quoted the same way as in UpdateLocation.
            SqlQuery = "DELETE FROM IPSHIFTLOCATION WHERE SLN_SLNO =  '" & _ipShiftDto.LocSlNo & "'"
            objOleDbCmd.CommandText = SqlQuery
            objOleDbCmd.ExecuteNonQuery()
            objOleDbTrans.Commit()
            Return True
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' On failure the delete is rolled back and the function returns False after logging.
            If objOleDbTrans IsNot Nothing Then
                If objOleDbTrans IsNot Nothing Then objOleDbTrans.Rollback()
            End If
            Return False
        Finally
            objOleDbCmd.Dispose()
            objOleDbConn.Dispose()
        End Try
    End Function
End Class
