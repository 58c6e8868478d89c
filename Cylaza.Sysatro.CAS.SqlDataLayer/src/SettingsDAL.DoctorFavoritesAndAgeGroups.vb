' Reads and saves per-doctor and per-hospital settings through OleDb, using SQL with nvl and
' sysdate. Each method opens its own connection from AppSettings.GetConnectionString and binds
' positional "?" parameters, which OleDb matches by the order they are added. Each method returns
' a DataTable, a Boolean or a scalar result. On any exception, a method logs through
' SaveTextToFile and returns Nothing or False instead of throwing. The hospital scope comes from
' the session's hospital code. SaveDoctorFavorites writes the DRVITALSIGNS rows that
' LoadDoctorFavoriteVitals later reads back in DVN_ORDER order.
Imports Cylaza.Sysatro.CAS.Core

Imports System.Data.OleDb
Imports System.Web
Partial Public Class SettingsDAL


#Region "Variables"
#End Region


#Region "Save Settings"


    ''' <summary>
    ''' Lists active outlets of the session hospital for a chart. The type "M" keeps every outlet
    ''' type, while any other value, including the default "", adds OUC_TYPE='O'. For example,
    ''' GetOutletForChart("M") returns all active outlets, and GetOutletForChart() returns only type
    ''' 'O'.
    ''' </summary>
    Public Function GetOutletForChart(Optional type As String = "") As DataTable
        Dim cls As New AppSettings
        Dim _Conn As New OleDbConnection
        Dim _OleDBcmd As New OleDbCommand
        Dim DT As New DataTable
        Dim sqlQry As String = ""
        Try
            _Conn.ConnectionString = cls.GetConnectionString
            _Conn.Open()
            _OleDBcmd.Connection = _Conn
            sqlQry = "select OUC_DESC,OU_CODE from OUTLET where OUC_STATUS='Y' and OUC_MHCODE=?"
            ' The hospital parameter can be added before the optional clause is appended because
            ' that clause has no placeholder, so the parameter count still matches. A missing
            ' session value binds "" instead of Nothing.
            _OleDBcmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            If type <> "M" Then
                sqlQry = sqlQry & " and OUC_TYPE='O' "
            End If
            sqlQry = sqlQry & " ORDER BY OUC_DESC "
            _OleDBcmd.CommandText = sqlQry
            Using rdr As OleDbDataReader = _OleDBcmd.ExecuteReader()
                DT.Load(rdr)
            End Using
            _Conn.Close()
            Return DT
        Catch ex As Exception
            cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must test for Nothing, because an error gives no table at all rather than an
            ' empty table.
            Return Nothing
        Finally
            ' Finally disposes the command and connection on every path, including the early
            ' returns inside Try.
            _OleDBcmd.Dispose()
            _Conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Replaces a doctor's favourite vital signs. Each dictionary key is a vital name and each
    ''' value is its display order, so {"Pulse":1,"BP":2} becomes two DRVITALSIGNS rows with
    ''' DVN_ORDER 1 and 2. Returns True only after the commit.
    ''' </summary>
    Public Function SaveDoctorFavorites(ByVal _docSettFavorites As Dictionary(Of String, Integer), Optional DoCode As String = "") As Boolean
        Dim _Conn As New OleDbConnection
        Dim _OleDBcmd As New OleDbCommand
        Dim cls As New AppSettings
        Dim sqlQry As String = ""
        Dim doctorCode As String = ""
        Dim _Transation As OleDbTransaction = Nothing

        Try

            sClinicalUser = cls.GetClinicalUser
            _Conn.ConnectionString = cls.GetConnectionString

            _Conn.Open()
            _OleDBcmd.Connection = _Conn
            ' The delete and all inserts share one transaction, so a failed insert leaves the
            ' doctor's previous favorites in place.
            _Transation = _Conn.BeginTransaction
            _OleDBcmd.Transaction = _Transation
            ' sClinicalUser is prefixed to the table name, so it must be set before this query
            ' text is built.
            sqlQry = "Select DO_CODE from " & sClinicalUser & "PHARMACYSETTINGS Where DO_CODE=? AND PHC_MHCODE = ? "
            _OleDBcmd.Parameters.AddWithValue("?", DoCode.Trim())
            _OleDBcmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("hoCode")), ""))
            _OleDBcmd.CommandText = sqlQry
            ' Confirms the doctor has a settings row in this hospital; with no row, ExecuteScalar
            ' yields Nothing.
            doctorCode = _OleDBcmd.ExecuteScalar
            sqlQry = "Delete from DRVITALSIGNS where DO_CODE=?"
            ' The command is reused, so the old parameters must be cleared or the delete would
            ' bind the wrong positions.
            _OleDBcmd.Parameters.Clear()
            ' The delete runs before the doctorCode check, with "" standing in when no settings
            ' row was found.
            _OleDBcmd.Parameters.AddWithValue("?", If(doctorCode, ""))
            _OleDBcmd.CommandText = sqlQry
            _OleDBcmd.ExecuteNonQuery()
            ' In VB a Nothing string compares equal to "", so no inserts happen when the lookup
            ' found no row.
            If doctorCode <> "" Then
                For Each test As KeyValuePair(Of String, Integer) In _docSettFavorites
                    sqlQry = "INSERT INTO DRVITALSIGNS(DO_CODE,DVC_VITALNAME,MH_CODE,US_CODE,DVN_ORDER,DVD_EDDATE) Values("
                    sqlQry = sqlQry & " ?, ?, ?, ?, "
                    ' sysdate is evaluated by the database rather than bound, so six columns take
                    ' only five placeholders.
                    sqlQry = sqlQry & " ?" & ",sysdate"
                    sqlQry = sqlQry & " )"
                    _OleDBcmd.Parameters.Clear()
                    _OleDBcmd.Parameters.AddWithValue("?", doctorCode)
                    _OleDBcmd.Parameters.AddWithValue("?", test.Key.ToString.Trim)
                    _OleDBcmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("hoCode")), ""))
                    _OleDBcmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("Usercode")), ""))
                    _OleDBcmd.Parameters.AddWithValue("?", test.Value)
                    _OleDBcmd.CommandText = sqlQry
                    _OleDBcmd.ExecuteNonQuery()
                Next
            End If
            _Transation.Commit()
            _Conn.Close()
            Return True
        Catch ex As Exception
            ' _Transation is still Nothing if the failure happened before BeginTransaction, hence
            ' the check before rolling back.
            If _Transation IsNot Nothing Then _Transation.Rollback()
            cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDBcmd.Dispose()
            _Conn.Dispose()
        End Try
    End Function
    ' this function is used to return the doctor's favourite vital signs
    Public Function LoadDoctorFavoriteVitals() As DataTable
        Dim _Conn As New OleDbConnection
        Dim _OleDBcmd As New OleDbCommand
        Dim DT As New DataTable
        Dim sqlQry As String = ""
        Dim cls As New AppSettings


        Try
            _Conn.ConnectionString = cls.GetConnectionString
            _Conn.Open()
            _OleDBcmd.Connection = _Conn
            sqlQry = "select * from  DRVITALSIGNS where DO_CODE=? ORDER BY DVN_ORDER "
            ' A missing DoCode binds "", so the returned table is empty rather than an error.
            _OleDBcmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("DoCode")), ""))
            _OleDBcmd.CommandText = sqlQry
            Using rdr As OleDbDataReader = _OleDBcmd.ExecuteReader()
                DT.Load(rdr)
            End Using
            _Conn.Close()
            Return DT
        Catch ex As Exception
            cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDBcmd.Dispose()
            _Conn.Dispose()
        End Try

    End Function
    ' this function is used to return the Master OP Counters
    Public Function LoadOPCounter() As DataTable
        Dim _Conn As New OleDbConnection
        Dim _OleDBcmd As New OleDbCommand
        Dim DT As New DataTable
        Dim sqlQry As String = ""
        Dim cls As New AppSettings


        Try
            _Conn.ConnectionString = cls.GetConnectionString
            _Conn.Open()
            _OleDBcmd.Connection = _Conn
            sqlQry = "select cn_code,cnc_desc from opcounter where cnc_status='Y' and opc_mhcode=? ORDER BY cnc_desc "
            _OleDBcmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            _OleDBcmd.CommandText = sqlQry
            Using rdr As OleDbDataReader = _OleDBcmd.ExecuteReader()
                DT.Load(rdr)
            End Using
            _Conn.Close()
            Return DT
        Catch ex As Exception
            cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDBcmd.Dispose()
            _Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reports whether the doctor's pharmacy settings show NKA. False covers three cases the caller
    ''' cannot tell apart: the flag is 'N' or null (nvl turns null into 'N'), no settings row
    ''' exists, or the query failed.
    ''' </summary>
    Public Function GetDoctorNKASettings(ByVal DoCode As String) As Boolean
        Dim cls As New AppSettings
        Dim _Conn As New OleDbConnection
        Dim _OleDBcmd As New OleDbCommand
        Dim sqlQry As String = ""
        Dim showSign As String = ""
        Try
            _Conn.ConnectionString = cls.GetConnectionString
            _Conn.Open()
            sClinicalUser = cls.GetClinicalUser
            _OleDBcmd.Connection = _Conn
            ' The query text starts from the empty sqlQry, so the appended pieces form the whole
            ' statement.
            sqlQry = sqlQry & " Select nvl(PSC_SIGNIFICANTSHOWNKA,'N') showNKA"
            sqlQry = sqlQry & " from " & sClinicalUser & "pharmacysettings where do_code=? AND PHC_MHCODE = ? "
            _OleDBcmd.Parameters.AddWithValue("?", If(DoCode, ""))
            _OleDBcmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("hoCode")), ""))
            _OleDBcmd.CommandText = sqlQry
            ' With no matching row, ExecuteScalar gives Nothing. Nothing compares unequal to "Y",
            ' so the result is False.
            showSign = _OleDBcmd.ExecuteScalar
            If showSign = "Y" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDBcmd.Dispose()
            _Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as GetDoctorNKASettings, but for the PSC_SHOWINVESTREQUEST flag. It returns True
    ''' only when the stored value is exactly "Y".
    ''' </summary>
    Public Function GetDoctorInvPendingRequestSettings(ByVal DoCode As String) As Boolean
        Dim cls As New AppSettings
        Dim _Conn As New OleDbConnection
        Dim _OleDBcmd As New OleDbCommand
        Dim sqlQry As String = ""
        Dim showSign As String = ""
        Try
            _Conn.ConnectionString = cls.GetConnectionString
            _Conn.Open()
            sClinicalUser = cls.GetClinicalUser
            _OleDBcmd.Connection = _Conn
            ' Built on the same pattern as the NKA query, so only the selected column and its
            ' alias differ.
            sqlQry = sqlQry & " Select nvl(PSC_SHOWINVESTREQUEST,'N') showInvPendingRequest"
            sqlQry = sqlQry & " from " & sClinicalUser & "pharmacysettings where do_code=? AND PHC_MHCODE = ? "
            _OleDBcmd.Parameters.AddWithValue("?", If(DoCode, ""))
            _OleDBcmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("hoCode")), ""))
            _OleDBcmd.CommandText = sqlQry
            showSign = _OleDBcmd.ExecuteScalar
            If showSign = "Y" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDBcmd.Dispose()
            _Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active age groups in AG_ORDER sequence. An empty AgCode returns them all, and a code
    ''' narrows the result to that one group, or to none if it is inactive or unknown.
    ''' </summary>
    Public Function getAgeGroupsList(Optional ByVal AgCode As String = "") As DataTable
        Dim cls As New AppSettings
        Dim _Conn As New OleDbConnection
        Dim _OleDBcmd As New OleDbCommand
        Dim DT As New DataTable
        Dim sqlQry As String = ""
        Dim TimeIntervalDefaults As String = ""
        Try
            _Conn.ConnectionString = cls.GetConnectionString
            _Conn.Open()
            sClinicalUser = cls.GetClinicalUser
            _OleDBcmd.Connection = _Conn
            sqlQry = " SELECT AGC_DESC, AG_CODE"
            sqlQry = sqlQry & "  FROM PAT_AGEGROUP "
            sqlQry = sqlQry & " WHERE AGC_STATUS='Y' "
            ' The filter text and its parameter are added together, so the query has exactly one
            ' placeholder when filtered and none otherwise.
            If AgCode <> "" Then
                sqlQry = sqlQry & " AND AG_CODE=? "
                _OleDBcmd.Parameters.AddWithValue("?", AgCode)
            End If
            sqlQry = sqlQry & " ORDER BY AG_ORDER ASC"
            _OleDBcmd.CommandText = sqlQry
            Using rdr As OleDbDataReader = _OleDBcmd.ExecuteReader()
                DT.Load(rdr)
            End Using
            _Conn.Close()
            Return DT
        Catch ex As Exception
            cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' As in the other readers, an error returns Nothing and leaves only the log entry
            ' behind.
            Return Nothing
        Finally
            _OleDBcmd.Dispose()
            _Conn.Dispose()
        End Try
    End Function

#End Region


End Class
