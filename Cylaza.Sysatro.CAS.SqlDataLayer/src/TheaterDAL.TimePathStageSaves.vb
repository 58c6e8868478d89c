' Records stages of a theatre booking by stamping one row of THEATBOOK, and lists the bookings
' that have reached the late stages. Each save method opens its own OleDb connection and
' transaction. It then runs one UPDATE keyed on TB_SLNO that writes a stage time and the acting
' user, sets TD_CODE to the given status and refreshes TBD_EDDDATE. It commits and returns
' "success", or on an exception rolls back, logs through AppSettings.SaveTextToFile and returns an
' empty string. Every method reads the current web session, so it must run inside an HTTP request.
Imports Cylaza.Sysatro.CAS.DataLayer.DL
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web

Partial Public Class TheaterDAL


    ''' <summary>
    ''' Records the anaesthesia start for booking TbSlno. The save methods declare no return type,
    ''' so callers receive an Object holding "success" or "". Only TbSlno selects the row. Status is
    ''' written as the new TD_CODE, and the list query joins TD_CODE to THDISPLAYSTATUS, so a code
    ''' missing from that table keeps the booking out of that list.
    ''' </summary>
    Public Function SaveAnesthesia_StartTimePathEntry(PtNo As String, Status As String, TbSlno As String)
        Dim Settings As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim command As New OleDb.OleDbCommand
        Dim trans As OleDb.OleDbTransaction
        Dim nAdmId As Integer
        Dim Result As String
        Dim failure As String
        Dim sqlQry As String

        Result = ""
        failure = ""
        sqlQry = ""
        nAdmId = 0


        conn.ConnectionString = Settings.GetConnectionString
        ' The connection is opened and the transaction begun before the Try. A failure here
        ' reaches the caller as an exception instead of being logged and returned as an empty
        ' string.
        conn.Open()
        command.Connection = conn
        trans = conn.BeginTransaction
        command.Transaction = trans

        Try

            ' SYSDATE is read from the database server's clock, not the web server's, and both the
            ' stage column and TBD_EDDDATE get the value from the same statement.
            sqlQry = " UPDATE THEATBOOK SET TBD_ANAESTARTEDON= SYSDATE, TBD_EDDDATE= SYSDATE, "
            sqlQry = sqlQry & " TBC_ANAESTARTEDBY    = ?,"
            sqlQry = sqlQry & " TD_CODE  = ?"
            sqlQry = sqlQry & " WHERE TB_SLNO    = ?"


            command.CommandText = sqlQry
            ' OleDb binds parameters by position and ignores the "?" names, so these three
            ' additions must stay in placeholder order: user, status, booking. CStr of a missing
            ' session value gives Nothing, and & "" turns that into an empty string, so an absent
            ' UserCode does not throw.
            command.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("UserCode")) & "")
            command.Parameters.AddWithValue("?", Status & "")
            command.Parameters.AddWithValue("?", TbSlno & "")
            ' The affected-row count is not checked. A TbSlno that matches no row still commits
            ' and returns "success".
            command.ExecuteNonQuery()
            Result = "success"
            trans.Commit()
            ' Returning inside the Try still runs the Finally, which closes and disposes the
            ' connection after the commit.
            Return Result

        Catch ex As Exception
            ' Rollback undoes the update before the error is logged with the method name and the
            ' request's RawUrl. The caller only sees the empty string held in failure.
            trans.Rollback()
            Settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return failure

        Finally
            conn.Close()
            command.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Records the surgery start in TBD_SURGSTARTEDON and TBC_SURGSTARTEDBY, with the same
    ''' connection, transaction, parameter order and return values as the anaesthesia start.
    ''' </summary>
    Public Function SaveSurgery_StartTimePathEntry(PtNo As String, Status As String, TbSlno As String)
        Dim Settings As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim command As New OleDb.OleDbCommand
        Dim trans As OleDb.OleDbTransaction
        Dim nAdmId As Integer
        Dim Result As String
        Dim failure As String
        Dim sqlQry As String

        Result = ""
        failure = ""
        sqlQry = ""
        nAdmId = 0


        conn.ConnectionString = Settings.GetConnectionString
        conn.Open()
        command.Connection = conn
        trans = conn.BeginTransaction
        command.Transaction = trans

        Try

            sqlQry = " UPDATE THEATBOOK SET TBD_SURGSTARTEDON= SYSDATE,TBD_EDDDATE= SYSDATE, "
            sqlQry = sqlQry & " TBC_SURGSTARTEDBY    = ?,"
            sqlQry = sqlQry & "  TD_CODE  = ?"
            sqlQry = sqlQry & " WHERE TB_SLNO    = ?"


            command.CommandText = sqlQry
            command.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("UserCode")) & "")
            command.Parameters.AddWithValue("?", Status & "")
            command.Parameters.AddWithValue("?", TbSlno & "")
            command.ExecuteNonQuery()
            Result = "success"
            trans.Commit()
            Return Result

        Catch ex As Exception
            trans.Rollback()
            Settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return failure

        Finally
            conn.Close()
            command.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Records the surgery completion in TBD_SURGCOMPLETEDON and TBC_SURGCOMPLETEDBY. The Status
    ''' passed in, not this method, decides whether the booking later appears in
    ''' GetIP_SurgeryEndPatientList.
    ''' </summary>
    Public Function SaveSurgery_EndTimePathEntry(PtNo As String, Status As String, TbSlno As String)
        Dim Settings As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim command As New OleDb.OleDbCommand
        Dim trans As OleDb.OleDbTransaction
        Dim nAdmId As Integer
        Dim Result As String
        Dim failure As String
        Dim sqlQry As String

        Result = ""
        failure = ""
        sqlQry = ""
        nAdmId = 0


        conn.ConnectionString = Settings.GetConnectionString
        conn.Open()
        command.Connection = conn
        trans = conn.BeginTransaction
        command.Transaction = trans

        Try

            sqlQry = " UPDATE THEATBOOK SET TBD_SURGCOMPLETEDON= SYSDATE,TBD_EDDDATE= SYSDATE, "
            sqlQry = sqlQry & " TBC_SURGCOMPLETEDBY    = ?,"
            sqlQry = sqlQry & "  TD_CODE  = ?"
            sqlQry = sqlQry & " WHERE TB_SLNO    = ?"


            command.CommandText = sqlQry
            command.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("UserCode")) & "")
            command.Parameters.AddWithValue("?", Status & "")
            command.Parameters.AddWithValue("?", TbSlno & "")
            command.ExecuteNonQuery()
            Result = "success"
            trans.Commit()
            Return Result

        Catch ex As Exception
            trans.Rollback()
            Settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return failure

        Finally
            conn.Close()
            command.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists bookings in the surgery-end, post-op or anaesthesia-end status for the session's
    ''' HoCode, with the patient name and a short name. It returns Nothing rather than an empty
    ''' table when anything fails, so callers must test for Nothing before using the result.
    ''' </summary>
    Public Function GetIP_SurgeryEndPatientList(Optional ByVal _filter As String = "") As DataTable
        Dim Settings As New AppSettings
        Dim _databaseConnection As New OleDbConnection
        Dim _command As New OleDbCommand
        Dim _dataTable As DataTable
        _dataTable = New DataTable
        Dim _strSQLQueryString As String = ""
        Try
            _databaseConnection.ConnectionString = Settings.GetConnectionString
            _databaseConnection.Open()
            _command.Connection = _databaseConnection

            _strSQLQueryString = "SELECT TB_SLNO, "
            _strSQLQueryString += "  P.PTC_PTNAME PTC_PTNAME, "
            ' SHORTNAME joins the first three characters of the first, middle and last names, and
            ' Oracle treats a null part as empty. Only when all three are null does NVL fall back
            ' to initials: INITCAP turns "abc def" into "Abc Def", and removing lowercase letters
            ' and spaces leaves "AD".
            _strSQLQueryString += "  NVL (SUBSTR (FIRSTNAME, 1, 3) "
            _strSQLQueryString += "  || SUBSTR (MIDDLENAME, 1, 3) "
            _strSQLQueryString += "  || SUBSTR (LASTNAME, 1, 3), "
            _strSQLQueryString += "  REGEXP_REPLACE (INITCAP (PTC_PTNAME), '([[:lower:]]| )')) SHORTNAME, "
            _strSQLQueryString += "  T.PT_NO , "
            _strSQLQueryString += "  T.TH_CODE, "
            _strSQLQueryString += "  T.DO_CODE, "
            _strSQLQueryString += "  T.IP_NO, "
            _strSQLQueryString += "  T.TD_CODE, "
            ' TDC_DESC is returned uppercased with spaces removed, the same form the status test
            ' uses, so a description such as "Surgery End" comes back as "SURGERYEND".
            _strSQLQueryString += "   upper(REPLACE(TDC_DESC, chr(32), ''))TDC_DESC "
            ' The tables are joined with commas and conditions in the WHERE clause.
            ' THDISPLAYSTATUS is joined on TD_CODE to supply TDC_DESC and is also read in the
            ' subquery.
            _strSQLQueryString += "FROM theatbook T, "
            _strSQLQueryString += "  PATIENT P, "
            _strSQLQueryString += "  THDISPLAYSTATUS "
            _strSQLQueryString += "WHERE T.TD_CODE IN "
            _strSQLQueryString += "  (SELECT TD_CODE "
            _strSQLQueryString += "  FROM THDISPLAYSTATUS "
            ' The status is chosen by comparing normalised descriptions rather than fixed codes.
            ' Any spacing or letter case of "Surgery End", "Post Op" or "Anesthesia End" therefore
            ' matches.
            _strSQLQueryString += "  WHERE upper(REPLACE(TDC_DESC, chr(32), ''))  = 'SURGERYEND' "
            _strSQLQueryString += "  OR upper(REPLACE(TDC_DESC, chr(32), ''))     = 'POSTOP' "
            _strSQLQueryString += "  OR upper(REPLACE(TDC_DESC, chr(32), ''))     = 'ANESTHESIAEND' "
            _strSQLQueryString += "  ) "

            _strSQLQueryString += "AND P.PT_NO              =T.Pt_No "
            _strSQLQueryString += "AND T.TD_CODE     =THDISPLAYSTATUS.TD_CODE "

            ' This is the only placeholder, and its parameter is added right away. The filter is
            ' appended after it as raw SQL text, so it has to start with a connector such as AND
            ' and cannot carry a placeholder of its own.
            _strSQLQueryString += " AND T.Tbc_Mhcode        = ?"
            _command.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("HoCode")) & "")


            ' A blank or whitespace-only filter is skipped. A filter passed as Nothing makes Trim
            ' throw, which is caught, so the method returns Nothing.
            If _filter.Trim.Length > 0 Then
                _strSQLQueryString += _filter
            End If

            _command.CommandText = _strSQLQueryString
            ' DataTable.Load reads every row, and Using closes the reader before the connection is
            ' closed.
            Using _dataReader As OleDbDataReader = _command.ExecuteReader()
                _dataTable.Load(_dataReader)
            End Using
            ' The connection is closed here and again in the Finally. The second Close does
            ' nothing once the connection is already closed.
            _databaseConnection.Close()
            Return _dataTable
        Catch ex As Exception
            Settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _databaseConnection.Close()
            _command.Dispose()
            _databaseConnection.Dispose()
            Settings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Records the post-op entry in TBD_POSTOPENTRY and TBC_POSTOPUSBY, with the same flow and
    ''' results as the other save methods.
    ''' </summary>
    Public Function SavePost_OPTimePathEntry(PtNo As String, Status As String, TbSlno As String)
        Dim Settings As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim command As New OleDb.OleDbCommand
        Dim trans As OleDb.OleDbTransaction
        Dim nAdmId As Integer
        Dim Result As String
        Dim failure As String
        Dim sqlQry As String

        Result = ""
        failure = ""
        sqlQry = ""
        nAdmId = 0


        conn.ConnectionString = Settings.GetConnectionString
        conn.Open()
        command.Connection = conn
        trans = conn.BeginTransaction
        command.Transaction = trans

        Try

            sqlQry = " UPDATE THEATBOOK SET TBD_POSTOPENTRY= SYSDATE,TBD_EDDDATE= SYSDATE, "
            sqlQry = sqlQry & " TBC_POSTOPUSBY    = ?,"
            sqlQry = sqlQry & "  TD_CODE  = ?"
            sqlQry = sqlQry & " WHERE TB_SLNO    = ?"


            command.CommandText = sqlQry
            command.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("UserCode")) & "")
            command.Parameters.AddWithValue("?", Status & "")
            command.Parameters.AddWithValue("?", TbSlno & "")
            command.ExecuteNonQuery()
            Result = "success"
            trans.Commit()
            Return Result

        Catch ex As Exception
            trans.Rollback()
            Settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return failure

        Finally
            conn.Close()
            command.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Records the end of anaesthesia in TBD_FULLYANAESON and TBC_FULLYANAESBY. TD_CODE is set from
    ''' Status exactly as in the other stages.
    ''' </summary>
    Public Function SaveAnesthesia_EndTimePathEntry(PtNo As String, Status As String, TbSlno As String)
        Dim Settings As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim command As New OleDb.OleDbCommand
        Dim trans As OleDb.OleDbTransaction
        Dim nAdmId As Integer
        Dim Result As String
        Dim failure As String
        Dim sqlQry As String

        Result = ""
        failure = ""
        sqlQry = ""
        nAdmId = 0


        conn.ConnectionString = Settings.GetConnectionString
        conn.Open()
        command.Connection = conn
        trans = conn.BeginTransaction
        command.Transaction = trans

        Try

            sqlQry = " UPDATE THEATBOOK SET TBD_FULLYANAESON= SYSDATE,TBD_EDDDATE= SYSDATE,  "
            sqlQry = sqlQry & " TBC_FULLYANAESBY    = ?,"
            sqlQry = sqlQry & "  TD_CODE  = ?"
            sqlQry = sqlQry & " WHERE TB_SLNO    = ?"


            command.CommandText = sqlQry
            command.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("UserCode")) & "")
            command.Parameters.AddWithValue("?", Status & "")
            command.Parameters.AddWithValue("?", TbSlno & "")
            command.ExecuteNonQuery()
            Result = "success"
            trans.Commit()
            Return Result

        Catch ex As Exception
            trans.Rollback()
            Settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return failure

        Finally
            conn.Close()
            command.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Records the patient leaving theatre in TBD_EXITEDON and TBC_EXITEDBY. Like each save method,
    ''' it only updates the row: nothing checks that earlier stages were stamped first.
    ''' </summary>
    Public Function SavePatient_OutTimePathEntry(PtNo As String, Status As String, TbSlno As String)
        Dim Settings As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim command As New OleDb.OleDbCommand
        Dim trans As OleDb.OleDbTransaction
        Dim nAdmId As Integer
        Dim Result As String
        Dim failure As String
        Dim sqlQry As String

        Result = ""
        failure = ""
        sqlQry = ""
        nAdmId = 0


        conn.ConnectionString = Settings.GetConnectionString
        conn.Open()
        command.Connection = conn
        trans = conn.BeginTransaction
        command.Transaction = trans

        Try

            sqlQry = " UPDATE THEATBOOK SET TBD_EXITEDON= SYSDATE,TBD_EDDDATE= SYSDATE,  "
            sqlQry = sqlQry & " TBC_EXITEDBY    = ?,"
            sqlQry = sqlQry & " TD_CODE  = ?"
            sqlQry = sqlQry & " WHERE TB_SLNO    = ?"


            command.CommandText = sqlQry
            command.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("UserCode")) & "")
            command.Parameters.AddWithValue("?", Status & "")
            command.Parameters.AddWithValue("?", TbSlno & "")
            command.ExecuteNonQuery()
            Result = "success"
            trans.Commit()
            Return Result

        Catch ex As Exception
            trans.Rollback()
            Settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return failure

        Finally
            conn.Close()
            command.Dispose()
            conn.Dispose()
        End Try
    End Function

End Class
