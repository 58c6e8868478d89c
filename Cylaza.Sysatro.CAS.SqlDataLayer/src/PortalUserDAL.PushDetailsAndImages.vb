' Reads and writes mobile-app data through OLE DB: app settings looked up by app token or app id,
' patient lookups, radiology bill rows, device push registrations and per-user notification flags.
' Every method builds a connection from AppSettings.GetConnectionString, binds values to
' positional ? placeholders, runs one statement, and disposes the command and connection in
' Finally. No state is shared between calls, because each method opens and releases its own
' connection. Writes run inside a local transaction that is committed after the single statement.
' Exceptions are logged through AppSettings.SaveTextToFile and swallowed, so callers get Nothing,
' False or an empty string instead of an exception.
Imports System.Web
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CoreComponent

Partial Public Class PortalUserDAL

    ''' <summary>
    ''' Returns the msc_markarrival column of the mobappsettings rows whose msc_apptoken equals the
    ''' trimmed token. An unknown token yields an empty table, and any failure yields Nothing after
    ''' logging.
    ''' </summary>
    Public Function Getarrival(ByVal sAppToken As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim conndb As New OleDbConnection
        Dim cmddb As New OleDbCommand
        Dim sQueryString As String = ""
        Dim dtPackages As New DataTable
        Try
            conndb.ConnectionString = objAppSettings.GetConnectionString()
            conndb.Open()
            cmddb.Connection = conndb
            sQueryString = sQueryString & "select msc_markarrival FROM mobappsettings WHERE msc_apptoken =?"
            ' OLE DB binds ? placeholders by position, not by name, so the "@apptoken" label is
            ' only descriptive and the order of AddWithValue calls must match the order of the
            ' placeholders. A Nothing token makes .Trim throw, which lands in the Catch and
            ' returns Nothing.
            cmddb.Parameters.AddWithValue("@apptoken", sAppToken.Trim)
            cmddb.CommandText = sQueryString

            Using objdrPortalUserDetail As OleDbDataReader = cmddb.ExecuteReader()
                ' DataTable.Load consumes the whole reader and infers the columns from its schema,
                ' so the table is complete before the Using block closes the reader.
                dtPackages.Load(objdrPortalUserDetail)
            End Using
            ' Close here is followed by Dispose in Finally. On the error path, Dispose alone
            ' releases the connection.
            conndb.Close()
            Return dtPackages
        Catch ex As Exception
            ' The log line takes the class and method names from reflection and the request URL
            ' from HttpContext.Current, so this handler expects to run inside an ASP.NET request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & _
                                                      "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally also runs after the Return above, so the loaded table is still handed back
            ' while the command and connection are released.
            cmddb.Dispose()
            conndb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Removes every apptoken row whose pac_portaluscode matches the trimmed user id, inside a
    ''' transaction. It returns True after commit even when no row matched, and returns False after
    ''' rollback and logging on any error.
    ''' </summary>
    Public Function DeleteUserToken(ByVal sUserId As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim conndb As New OleDbConnection
        Dim cmddb As New OleDbCommand
        Dim ttn As OleDbTransaction
        Dim sQueryString As String = ""
        Dim dtPackages As New DataTable
        Try
            conndb.ConnectionString = objAppSettings.GetConnectionString()
            conndb.Open()
            cmddb.Connection = conndb
            ' The transaction must exist before it is attached to the command. OLE DB refuses to
            ' execute a command whose Transaction is unset while the connection has a pending
            ' local transaction.
            ttn = conndb.BeginTransaction
            cmddb.Transaction = ttn
            sQueryString = "delete apptoken where pac_portaluscode=?"
            cmddb.Parameters.AddWithValue("@portaluscode", sUserId.Trim)
            cmddb.CommandText = sQueryString
            Using objdrPortalUserDetail As OleDbDataReader = cmddb.ExecuteReader()
                dtPackages.Load(objdrPortalUserDetail)
            End Using
            ttn.Commit()
            conndb.Close()
            Return True
        Catch ex As Exception
            ' ttn stays Nothing when Open or BeginTransaction fails, and this check keeps Rollback
            ' from being called on it in that case.
            If ttn IsNot Nothing Then ttn.Rollback()
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , " + _
                                                      "Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmddb.Dispose()
            conndb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reports whether a patient row exists with the given PT_NO and PTC_MOBILE, both trimmed. It
    ''' returns True for one or more matches, and False for no match, for a blank argument or on
    ''' error.
    ''' </summary>
    Public Function CheckMrdAgainstMobile(ByVal sMrdNumber As String, ByVal sMobNo As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim conndb As New OleDbConnection
        Dim cmddb As New OleDbCommand
        Dim ttn As OleDbTransaction
        Dim sQueryString As String = ""
        Dim dtPackages As New DataTable
        Dim impDbFunctions As New ClassDbFunctions
        Try
            conndb.ConnectionString = objAppSettings.GetConnectionString()
            conndb.Open()
            cmddb.Connection = conndb
            ' The VB runtime Trim turns Nothing into an empty string, so a Nothing argument falls
            ' to the Else branch instead of throwing. Both values must be non-blank to get here,
            ' so the two inner checks below always pass.
            If Trim(sMrdNumber) <> "" And Trim(sMobNo) <> "" Then
                sQueryString = "SELECT P.PT_NO from patient P"

                If sMrdNumber.Trim.Length <> 0 Then
                    sQueryString = sQueryString & " where P.PT_NO = ?"
                    cmddb.Parameters.AddWithValue("@ptno", sMrdNumber.Trim)
                End If

                If sMobNo.Trim.Length <> 0 Then
                    ' The clause starts with "and" because it relies on the WHERE added just
                    ' above. For "M100" and "98765" the final text is "SELECT P.PT_NO from patient
                    ' P where P.PT_NO = ? and P.PTC_MOBILE = ?", with the parameters bound in that
                    ' order.
                    sQueryString = sQueryString & " and P.PTC_MOBILE = ?"
                    cmddb.Parameters.AddWithValue("@mobile", sMobNo.Trim)
                End If

                cmddb.CommandText = sQueryString
                Using objdrPortalUserDetail As OleDbDataReader = cmddb.ExecuteReader()
                    dtPackages.Load(objdrPortalUserDetail)
                End Using

                ' Only the row count matters here; the loaded PT_NO values are not returned.
                If dtPackages.Rows.Count > 0 Then
                    Return True
                ElseIf dtPackages.Rows.Count = 0 Then
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            If ttn IsNot Nothing Then ttn.Rollback()
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , " + _
                                                      "Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmddb.Dispose()
            conndb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Fetches all columns of the device registrations that match the trimmed user serial, device
    ''' id and OS type. UpdatepushDetails and GetPushDelete use the same three-column key, so a row
    ''' found here is the one they change or remove for the same arguments.
    ''' </summary>
    Public Function GetpushDetails(ByVal nUserId As String, ByVal deviceId As String, ByVal sclientType As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim conndb As New OleDbConnection
        Dim cmddb As New OleDbCommand
        Dim sQueryString As String = ""
        Dim dtPackages As New DataTable
        Try
            conndb.ConnectionString = objAppSettings.GetConnectionString()
            conndb.Open()
            cmddb.Connection = conndb
            sQueryString = sQueryString & "select * FROM mobiledeviceregister WHERE pun_slno =? and mrc_deviceid =? and mrc_ostype=?"
            ' The parameter order userid, deviceid, ostype mirrors pun_slno, mrc_deviceid,
            ' mrc_ostype in the WHERE clause.
            cmddb.Parameters.AddWithValue("@userid", nUserId.Trim)
            cmddb.Parameters.AddWithValue("@deviceid", deviceId.Trim)
            cmddb.Parameters.AddWithValue("@ostype", sclientType.Trim)
            cmddb.CommandText = sQueryString
            Using objdrPortalUserDetail As OleDbDataReader = cmddb.ExecuteReader()
                dtPackages.Load(objdrPortalUserDetail)
            End Using
            conndb.Close()
            Return dtPackages
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & _
                                                      "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmddb.Dispose()
            conndb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Refreshes a device registration found by user serial, device id and OS type. It sets the OS
    ''' version, stamps the last access date from the database clock, and replaces the push token
    ''' only when one is supplied. Success and failure both yield Nothing, since the success path
    ''' reaches End Function without a Return.
    ''' </summary>
    Public Function UpdatepushDetails(ByVal nUserId As String, ByVal deviceId As String, ByVal fcmid As String, ByVal sclientType As String, ByVal sClientVersionCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim conndb As New OleDbConnection
        Dim cmddb As New OleDbCommand
        Dim ttn As OleDbTransaction
        Dim sqlstr As String = ""
        Dim impDbFunctions As New ClassDbFunctions
        Try
            conndb.ConnectionString = objAppSettings.GetConnectionString()
            conndb.Open()
            cmddb.Connection = conndb
            ttn = conndb.BeginTransaction
            cmddb.Transaction = ttn
            sqlstr = "UPDATE mobiledeviceregister SET "
            ' An empty fcmid leaves the stored token untouched, and a Nothing token compares equal
            ' to "" in VB, so it is skipped too. With a token the text reads "SET
            ' mrc_pushnotitoken =?,mrc_osversion =?,MRD_LASTACCESSDATE = sysdate WHERE ..." and
            ' five parameters are bound. Without one, the first placeholder and its parameter are
            ' both left out, so the positions stay aligned at four.
            If fcmid <> "" Then
                sqlstr = sqlstr & "mrc_pushnotitoken =?,"
                cmddb.Parameters.AddWithValue("@pushtoken", fcmid)
            End If
            sqlstr = sqlstr & "mrc_osversion =?"
            ' Appending "" turns a Nothing version code into an empty string before binding.
            cmddb.Parameters.AddWithValue("@osversion", sClientVersionCode & "")
            ' sysdate is evaluated by the database, so the access date comes from the server's
            ' clock rather than the web host's.
            sqlstr = sqlstr & ",MRD_LASTACCESSDATE = sysdate"
            sqlstr = sqlstr & " WHERE PUN_SLNO=? and mrc_deviceid =? and mrc_ostype =?"
            ' The key parameters are added after the SET values because their placeholders come
            ' last in the text.
            cmddb.Parameters.AddWithValue("@userid", nUserId.Trim)
            cmddb.Parameters.AddWithValue("@deviceid", deviceId.Trim)
            cmddb.Parameters.AddWithValue("@ostype", sclientType.Trim)
            cmddb.CommandText = sqlstr
            ' The affected-row count from ExecuteNonQuery is not checked, so a key with no
            ' matching row still commits, with nothing changed.
            cmddb.ExecuteNonQuery()
            ttn.Commit()
            conndb.Close()
        Catch ex As Exception
            If ttn IsNot Nothing Then ttn.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & _
                                                      "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmddb.Dispose()
            conndb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Adds a new device registration with push token, OS type, version and a database-side access
    ''' date, and commits on success. Like UpdatepushDetails, it yields Nothing on both paths.
    ''' </summary>
    Public Function InsertpushDetails(ByVal nUserId As String, ByVal deviceId As String, ByVal fcmid As String, ByVal sclientType As String, ByVal sClientVersionCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim conndb As New OleDbConnection
        Dim cmddb As New OleDbCommand
        Dim ttn As OleDbTransaction
        Dim sqlstr As String = ""
        Dim impDbFunctions As New ClassDbFunctions
        Try
            conndb.ConnectionString = objAppSettings.GetConnectionString()
            conndb.Open()
            cmddb.Connection = conndb
            ttn = conndb.BeginTransaction
            cmddb.Transaction = ttn
            ' The statement assembles to "INSERT INTO mobiledeviceregister (six columns) VALUES (
            ' ?, ?, ?, ?, ? ,sysdate) ". The five bound values fill the first five columns in the
            ' listed order, and MRD_LASTACCESSDATE comes from sysdate.
            sqlstr += "  INSERT INTO mobiledeviceregister ( PUN_SLNO, mrc_deviceid, mrc_pushnotitoken, mrc_ostype, mrc_osversion, MRD_LASTACCESSDATE ) VALUES "
            sqlstr += "( "
            sqlstr += "  ?, ?, ?, ?, ? "
            ' Each value is concatenated with "" so that Nothing becomes an empty string. Values
            ' are stored as given, without the Trim that the lookup, update and delete methods
            ' apply to their key arguments.
            cmddb.Parameters.AddWithValue("@userid", nUserId & "")
            cmddb.Parameters.AddWithValue("@deviceid", deviceId & "")
            cmddb.Parameters.AddWithValue("@pushtoken", fcmid & "")
            cmddb.Parameters.AddWithValue("@ostype", sclientType & "")
            cmddb.Parameters.AddWithValue("@osversion", sClientVersionCode & "")
            sqlstr += ",sysdate"
            sqlstr += ") "
            cmddb.CommandText = sqlstr
            cmddb.ExecuteNonQuery()
            ttn.Commit()
            conndb.Close()
        Catch ex As Exception
            If ttn IsNot Nothing Then ttn.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & _
                                                      "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmddb.Dispose()
            conndb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the device registrations matching the trimmed user serial, device id and OS type,
    ''' inside a transaction. Every matching row is removed, and finding none is not an error. The
    ''' method yields Nothing whether it succeeds or fails.
    ''' </summary>
    Public Function GetPushDelete(ByVal nUserId As String, ByVal deviceId As String, ByVal sclientType As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim conndb As New OleDbConnection
        Dim cmddb As New OleDbCommand
        Dim ttn As OleDbTransaction
        Dim sQueryString As String = ""
        Dim dtPackages As New DataTable
        Try
            conndb.ConnectionString = objAppSettings.GetConnectionString()
            conndb.Open()
            cmddb.Connection = conndb
            ttn = conndb.BeginTransaction
            cmddb.Transaction = ttn
            sQueryString = "delete  from mobiledeviceregister  where  pun_slno =? and mrc_deviceid =? and mrc_ostype=?"
            cmddb.Parameters.AddWithValue("@userid", nUserId.Trim)
            cmddb.Parameters.AddWithValue("@deviceid", deviceId.Trim)
            cmddb.Parameters.AddWithValue("@ostype", sclientType.Trim)
            cmddb.CommandText = sQueryString
            cmddb.ExecuteNonQuery()
            ttn.Commit()
            conndb.Close()
        Catch ex As Exception
            If ttn IsNot Nothing Then ttn.Rollback()
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , " + _
                                                      "Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmddb.Dispose()
            conndb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every column of the mobappsettings rows for an app token. Unlike Getarrival and
    ''' Getimage, the token is bound without Trim; "" is appended only to turn Nothing into an empty
    ''' string.
    ''' </summary>
    Public Function Getinvesttype(ByVal sAppToken As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim conndb As New OleDbConnection
        Dim cmddb As New OleDbCommand
        Dim sQueryString As String = ""
        Dim dtPackages As New DataTable
        Try
            conndb.ConnectionString = objAppSettings.GetConnectionString()
            conndb.Open()
            cmddb.Connection = conndb
            sQueryString = " SELECT * FROM mobappsettings "
            sQueryString = sQueryString & "       WHERE  "
            sQueryString = sQueryString & "       msc_apptoken = ?"
            cmddb.Parameters.AddWithValue("@apptoken", sAppToken & "")
            cmddb.CommandText = sQueryString
            Using objdrPortalUserDetail As OleDbDataReader = cmddb.ExecuteReader()
                dtPackages.Load(objdrPortalUserDetail)
            End Using
            conndb.Close()
            Return dtPackages
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & _
                                                      "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmddb.Dispose()
            conndb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads the PTD_DOB column for the patient whose PT_NO equals the given value. The number is
    ''' bound untrimmed, and a missing patient gives an empty table rather than Nothing.
    ''' </summary>
    Public Function Getpatientyear(ByVal ptno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim conndb As New OleDbConnection
        Dim cmddb As New OleDbCommand
        Dim sQueryString As String = ""
        Dim dtPackages As New DataTable
        Try
            conndb.ConnectionString = objAppSettings.GetConnectionString()
            conndb.Open()
            cmddb.Connection = conndb
            sQueryString = sQueryString & "select PTD_DOB FROM PATIENT WHERE PT_NO =?"
            cmddb.Parameters.AddWithValue("@ptno", ptno & "")
            cmddb.CommandText = sQueryString
            Using objdrPortalUserDetail As OleDbDataReader = cmddb.ExecuteReader()
                dtPackages.Load(objdrPortalUserDetail)
            End Using
            conndb.Close()
            Return dtPackages
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & _
                                                      "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmddb.Dispose()
            conndb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists scan result entries for one patient and one consultation at one hospital code. Each
    ''' row carries its product group from PRODESCRIPTION and its hospital code from BILLDETL.
    ''' </summary>
    Public Function GetconsolidatedRadBillDetails(ByVal PATID As String, ByVal consuid As String, ByVal hospitalcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim conndb As New OleDbConnection
        Dim cmddb As New OleDbCommand
        Dim sQueryString As String = ""
        Dim dtPackages As New DataTable
        Try
            conndb.ConnectionString = objAppSettings.GetConnectionString()
            conndb.Open()
            cmddb.Connection = conndb
            sQueryString += "SELECT SCANRESULT.bmc_slno, "
            sQueryString += "  SCANRESULT.bmc_cnt, "
            sQueryString += "  SCANRESULT.pd_code, "
            sQueryString += "  prodescription.PG_CODE, "
            sQueryString += "  billdetl.mh_code "
            sQueryString += "FROM SCANRESULT, "
            sQueryString += "  PRODESCRIPTION, "
            sQueryString += "  BILLDETL "
            ' The comma-separated FROM list is joined through PD_CODE, linking SCANRESULT to both
            ' PRODESCRIPTION and BILLDETL on the same code. A scan row therefore appears once for
            ' each BILLDETL row that shares its code and passes the filters below.
            sQueryString += "WHERE SCANRESULT.PD_CODE = PRODESCRIPTION.PD_CODE "
            sQueryString += "AND SCANRESULT.PD_CODE   = billdetl.pd_code "
            ' The three filters are appended in the order pt_no, OPC_SLNO, MH_CODE, with each
            ' AddWithValue placed right after its placeholder so positional binding stays in step.
            ' Each clause ends with a space so the next one starts cleanly.
            sQueryString = sQueryString & "AND SCANRESULT.pt_no              = ? "
            cmddb.Parameters.AddWithValue("@ptno", PATID.Trim)
            sQueryString = sQueryString & "AND BILLDETL.OPC_SLNO             = ? "
            cmddb.Parameters.AddWithValue("@opcslno", consuid.Trim)
            sQueryString = sQueryString & "AND BILLDETL.MH_CODE              = ? "
            cmddb.Parameters.AddWithValue("@mhcode", hospitalcode.Trim)
            cmddb.CommandText = sQueryString
            Using objdrPortalUserDetail As OleDbDataReader = cmddb.ExecuteReader()
                dtPackages.Load(objdrPortalUserDetail)
            End Using
            conndb.Close()
            Return dtPackages
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & _
                                                      "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmddb.Dispose()
            conndb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the MSC_FTPFILESPUBLICURL column for the mobappsettings rows whose token equals the
    ''' trimmed argument, as a table for the caller to read.
    ''' </summary>
    Public Function Getimage(ByVal sappToken As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim conndb As New OleDbConnection
        Dim cmddb As New OleDbCommand
        Dim sQueryString As String = ""
        Dim dtPackages As New DataTable
        Try
            conndb.ConnectionString = objAppSettings.GetConnectionString()
            conndb.Open()
            cmddb.Connection = conndb
            sQueryString = sQueryString & " select MSC_FTPFILESPUBLICURL from mobappsettings where msc_apptoken= " & " ?"
            cmddb.Parameters.AddWithValue("@apptoken", sappToken.Trim)
            cmddb.CommandText = sQueryString
            Using objdrPortalUserDetail As OleDbDataReader = cmddb.ExecuteReader()
                dtPackages.Load(objdrPortalUserDetail)
            End Using
            conndb.Close()
            Return dtPackages
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & _
                                                      "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmddb.Dispose()
            conndb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the same public URL column as a single string, matched by app id instead of token.
    ''' Both sides of the comparison are uppercased, so " myApp" and "MYAPP" find the same row.
    ''' </summary>
    Public Function GetimagePath(ByVal sAppId As String) As String
        Dim objAppSettings As New AppSettings
        Dim conndb As New OleDbConnection
        Dim cmddb As New OleDbCommand
        Dim dtPackages As New DataTable
        Dim sQueryString As String = ""
        Dim sReturnpath As String

        Try
            conndb.ConnectionString = objAppSettings.GetConnectionString()
            conndb.Open()
            cmddb.Connection = conndb
            sQueryString = sQueryString & " select MSC_FTPFILESPUBLICURL from mobappsettings where upper(MSC_APPID)=" & "?"
            cmddb.Parameters.AddWithValue("@appid", sAppId.Trim.ToUpper)
            cmddb.CommandText = sQueryString

            ' ExecuteScalar yields the first column of the first row, or Nothing when no row
            ' matches. Appending "" turns Nothing into an empty string, so callers get "" both for
            ' no match and, from the Catch, for an error.
            sReturnpath = cmddb.ExecuteScalar & ""
            Return sReturnpath

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & _
                                                      "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            ' No explicit Close is needed before the Return above, because disposing the
            ' connection here also closes it.
            cmddb.Dispose()
            conndb.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Sets the user-level and member-level notification flags on the portaluser row with the
    ''' trimmed serial, inside a transaction. It yields Nothing on both success and failure.
    ''' </summary>
    Public Function updateusersettingDetails(ByVal nUserId As String, ByVal usernoti As String, ByVal membernoti As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim conndb As New OleDbConnection
        Dim cmddb As New OleDbCommand
        Dim ttn As OleDbTransaction
        Dim sqlstr As String = ""
        Dim impDbFunctions As New ClassDbFunctions
        Try
            conndb.ConnectionString = objAppSettings.GetConnectionString()
            conndb.Open()
            cmddb.Connection = conndb
            ttn = conndb.BeginTransaction
            cmddb.Transaction = ttn
            sqlstr = " UPDATE portaluser SET puc_usernotify =?, puc_membernotify =?"
            ' Parameters are bound in placeholder order: puc_usernotify, puc_membernotify, then
            ' PUN_SLNO. A Nothing flag becomes an empty string through the appended "".
            cmddb.Parameters.AddWithValue("@usernotify", usernoti & "")
            cmddb.Parameters.AddWithValue("@membernotify", membernoti & "")
            sqlstr = sqlstr & " WHERE PUN_SLNO=?"
            cmddb.Parameters.AddWithValue("@userid", nUserId.Trim)
            cmddb.CommandText = sqlstr
            cmddb.ExecuteNonQuery()
            ttn.Commit()
            conndb.Close()
        Catch ex As Exception
            If ttn IsNot Nothing Then ttn.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & _
                                                      "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmddb.Dispose()
            conndb.Dispose()
        End Try
    End Function

End Class
