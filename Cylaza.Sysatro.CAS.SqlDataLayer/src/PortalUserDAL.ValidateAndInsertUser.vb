' Authenticates a portal user against the local database and, on the way, synchronises that user's
' portal patient rows from a second database named by the "ConnString" app setting. If an active
' user with the entered name already exists locally, the password is checked first and then
' patient rows missing locally are copied in one transaction. Otherwise the user row and patient
' rows are read from the second database, local patients for the user code are deleted, both sets
' are inserted in one transaction, and the credential check then runs against the newly inserted
' local data. Both paths take the user code from the session key PortalUserCode, so a live
' HttpContext with that session value is required. A second function returns per-hospital portal
' fee and booking settings, with defaults for missing values.
Imports System.Configuration
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Partial Public Class PortalUserDAL


    ''' <summary>
    ''' Returns a PortalUserDto filled from the local PORTALUSER row. Every failure (blank input,
    ''' unknown user, wrong password, database error) is caught below and turned into a Nothing
    ''' return, so the exception messages only reach the log.
    ''' </summary>
    Public Function ValidateAndInsertUser(ByVal UserName As String, ByVal Password As String) As PortalUserDto
        Dim objAppSettings As New AppSettings
        Dim DbConnection As New OleDbConnection
        Dim DbCommand As New OleDbCommand
        Dim User As New PortalUserDto
        Dim objClassDbFunctions As New ClassDbFunctions
        Dim sSql As String = ""
        ' Declared outside the Try so the Catch block can see it and roll back a pending
        ' transaction.
        Dim DbTransaction As OleDbTransaction = Nothing

        Try
            ' Trim makes a whitespace-only name count as empty. A Nothing argument throws a
            ' NullReferenceException here, which the Catch also turns into Nothing.
            If UserName.Trim.Length() = 0 Then
                Throw New Exception("Enter User Name")
            End If

            If Password.Trim.Length() = 0 Then
                Throw New Exception("Enter Password")
            End If

            ' The first connection goes to the local database. The same connection and command
            ' objects are reused later for the second database.
            DbConnection.ConnectionString = objAppSettings.GetConnectionString
            DbConnection.Open()
            DbCommand.Connection = DbConnection

            'Try getting portal user in C86 first
            'If found, copy the user's portal patients from portal into C86
            'else, get portal user in portal, and copy the user and the user's portal patients from portal database



            sSql = "SELECT COUNT(*) FROM PORTALUSER " & _
                  "WHERE TRIM(UPPER(PUC_NAME))=? and PUN_ACTIVE=1 "

            DbCommand.CommandText = sSql
            DbCommand.Parameters.Clear()
            ' Both sides are trimmed and upper-cased, so " alice " matches a stored "ALICE". Only
            ' rows with PUN_ACTIVE=1 are counted.
            DbCommand.Parameters.AddWithValue("@PUC_NAME", UserName.Trim.ToUpper())
            Dim result As Object = DbCommand.ExecuteScalar()
            ' ExecuteScalar returns an Object that is compared late-bound with 0. A positive count
            ' selects the local-user path, and zero selects the import path.
            If result > 0 Then
                sSql = "SELECT PUN_SLNO, PUC_NAME, PUC_PASSWORD, PUC_DISPLAYNAME, PUC_MOBILE, PUC_EMAIL, PUN_ACTIVE, " & _
                    "PUD_REGDATE, PUC_REGMODE, PUC_CREATEDBY, PUN_BALANCE,PUC_PTNO from PORTALUSER where TRIM(upper(PUC_NAME))=? and PUN_ACTIVE=1"

                DbCommand.CommandText = sSql
                DbCommand.Parameters.Clear()
                DbCommand.Parameters.AddWithValue("@PUC_NAME", UserName.Trim.ToUpper())
                Using objDbReader As OleDbDataReader = DbCommand.ExecuteReader()
                    If objDbReader.HasRows Then
                        ' If several active rows share the name, each one is read and its password
                        ' checked, and User ends up holding the last row's values.
                        While objDbReader.Read()
                            User.PunCode = objDbReader.GetValue(0)
                            User.UserName = objDbReader.GetString(1).Trim
                            ' The stored value is already in encrypted form and is compared with
                            ' the encrypted input below.
                            User.Password = objDbReader.GetString(2) 'Encript Password 
                            If Not IsDBNull(objDbReader.GetValue(3)) Then User.DisplayName = objDbReader.GetValue(3).ToString.Trim Else User.DisplayName = ""
                            If Not IsDBNull(objDbReader.GetValue(4)) Then User.Mobile = objDbReader.GetValue(4).ToString.Trim Else User.Mobile = ""
                            If Not IsDBNull(objDbReader.GetValue(5)) Then User.EMail = objDbReader.GetValue(5).ToString.Trim Else User.EMail = ""
                            ' The string is converted implicitly to the Balance type, and a null
                            ' balance becomes 0.
                            If Not IsDBNull(objDbReader.GetValue(10)) Then User.Balance = objDbReader.GetValue(10).ToString.Trim Else User.Balance = 0
                            ' A null PUN_ACTIVE is treated as 1. Any value equal to 1 gives 1 and
                            ' anything else gives 0, although the query already filters on
                            ' PUN_ACTIVE=1.
                            User.Active = If(If(objDbReader.IsDBNull(6), 1, objDbReader.GetValue(6)) = 1, 1, 0)
                            If Not IsDBNull(objDbReader.GetValue(11)) Then User.PatientNo = objDbReader.GetValue(11) Else User.PatientNo = ""


                            ' The input password is upper-cased before encryption, so "secret" and
                            ' "SECRET" give the same result. Throwing inside the Using still
                            ' disposes the reader before the Catch runs.
                            If User.Password.Trim <> objClassDbFunctions.GetEncriptData(Password.ToUpper(), "Sysatro") Then
                                Throw New Exception("Invalid Password")
                            End If
                        End While
                    Else
                        ' The row can vanish between the count and this select, for example if it
                        ' was deactivated in between. The failure is logged before the exception
                        ' is raised.
                        objAppSettings.SaveTextToFile("Failed ValidateUser on PortalUser:Invalid User", Nothing, "", "")
                        Throw New Exception("Invalid User")
                    End If
                End Using
                ' The connection must be closed before its ConnectionString is changed, because
                ' OleDbConnection rejects a new string while it is open.
                DbConnection.Close()


                'Copy the User's Patients from connstring2

                Dim ConnString2 As String = ConfigurationManager.AppSettings("ConnString").ToString()
                ' The connection string is read from the "ConnString" app setting. If the key is
                ' absent, ToString fails on Nothing and the Catch returns Nothing.
                DbConnection.ConnectionString = ConnString2
                DbConnection.Open()
                DbCommand.Connection = DbConnection


                'Get the Portal Patients
                sSql = "SELECT * FROM PORTALPATIENTS " & _
                                      "WHERE PUN_SLNO=?"

                DbCommand.CommandText = sSql
                DbCommand.Parameters.Clear()
                ' The patients are selected by the session's PortalUserCode, not by User.PunCode
                ' from the row just read.
                DbCommand.Parameters.AddWithValue("@PUN_SLNO", HttpContext.Current.Session("PortalUserCode"))
                ' Loading into a DataTable buffers every row, so the second connection can be
                ' closed before anything is written locally.
                Dim dtAllPortalPatients As New DataTable
                Using objDbReader As OleDbDataReader = DbCommand.ExecuteReader()
                    dtAllPortalPatients.Load(objDbReader)
                End Using
                DbConnection.Close()


                DbConnection.ConnectionString = objAppSettings.GetConnectionString()
                DbConnection.Open()
                DbCommand.Connection = DbConnection
                ' All patient inserts share one transaction, so a failure part-way makes the Catch
                ' roll back every insert done in this loop.
                DbTransaction = DbConnection.BeginTransaction()
                ' OleDb requires the command's Transaction to be set while its connection has a
                ' pending transaction, otherwise ExecuteScalar and ExecuteNonQuery throw.
                DbCommand.Transaction = DbTransaction


                ' A row is inserted only when its member and user code pair is absent locally.
                ' Existing local rows are left as they are and are not updated.
                For Each dw As DataRow In dtAllPortalPatients.Rows
                    'Check if exists condition, then insert if not exist, ignore if exists

                    sSql = "SELECT COUNT(*) FROM PORTALPATIENTS " & _
                       "WHERE PPN_MEMBERSLNO=? AND PUN_SLNO=?"

                    DbCommand.CommandText = sSql
                    DbCommand.Parameters.Clear()
                    ' Convert.ToString turns DBNull into an empty string, so null columns are
                    ' bound as "" rather than NULL.
                    DbCommand.Parameters.AddWithValue("@PPN_MEMBERSLNO", Convert.ToString(dw.Item("PPN_MEMBERSLNO")))
                    DbCommand.Parameters.AddWithValue("@PUN_SLNO", Convert.ToString(dw.Item("PUN_SLNO")))
                    Dim patientCount As Object = DbCommand.ExecuteScalar()
                    If patientCount = 0 Then
                        ' PPN_ADDDATE and PPC_REGMODE are written inline as SYSDATE and 'W', so
                        ' they take no parameter. OleDb binds ? placeholders by position, so the
                        ' AddWithValue order must follow the column order, and the "@" names are
                        ' ignored.
                        sSql = " INSERT INTO PORTALPATIENTS (PUN_SLNO, PT_NO, PPN_ACTIVE, PPN_ADDDATE, PPC_REGMODE, PPC_CREATEDBY,PPN_MEMBERSLNO,PTC_NAME,PTC_SEX,SA_CODE,PTD_DOB,PTC_CONTACT,PTC_LOPHONE,PTC_MOBILE,PTC_LOADD4,PTC_LOADD3,PTC_LOADD2,PTC_EMAIL,PTC_ADD1) "
                        sSql = sSql & "VALUES (?,?,?,SYSDATE,'W',?,?,?,?,?, "
                        DbCommand.Parameters.Clear()
                        DbCommand.Parameters.AddWithValue("@PUN_SLNO", Convert.ToString(dw.Item("PUN_SLNO")))
                        DbCommand.Parameters.AddWithValue("@PT_NO", Convert.ToString(dw.Item("PT_NO")))
                        DbCommand.Parameters.AddWithValue("@PPN_ACTIVE", Convert.ToString(dw.Item("PPN_ACTIVE")))
                        ' The creator is the session's PortalUser value, not a value from the
                        ' source row.
                        DbCommand.Parameters.AddWithValue("@PPC_CREATEDBY", Convert.ToString(HttpContext.Current.Session("PortalUser")))
                        DbCommand.Parameters.AddWithValue("@PPN_MEMBERSLNO", Convert.ToString(dw.Item("PPN_MEMBERSLNO")))
                        DbCommand.Parameters.AddWithValue("@PTC_NAME", Convert.ToString(dw.Item("PTC_NAME")))
                        DbCommand.Parameters.AddWithValue("@PTC_SEX", Convert.ToString(dw.Item("PTC_SEX")))
                        DbCommand.Parameters.AddWithValue("@SA_CODE", Convert.ToString(dw.Item("SA_CODE")))
                        ' With a date of birth the statement has 8 + 1 + 8 = 17 placeholders and
                        ' 17 parameters. Without one, a literal NULL replaces the placeholder and
                        ' both counts drop to 16, so the positions stay aligned.
                        If Not IsDBNull(dw.Item("PTD_DOB")) Then
                            sSql = sSql & "TO_DATE(?,'dd/MM/yyyy')" & ","
                            ' The format passed here is the same dd/MM/yyyy mask that TO_DATE
                            ' parses.
                            DbCommand.Parameters.AddWithValue("@PTD_DOB", (New ClassDbFunctions).GetDateString(dw.Item("PTD_DOB"), "dd/MM/yyyy"))
                        Else
                            sSql = sSql & "NULL" & ","
                        End If


                        sSql = sSql & "?,?,?,?,?,?,?,?) "
                        DbCommand.Parameters.AddWithValue("@PTC_CONTACT", Convert.ToString(dw.Item("PTC_CONTACT")))
                        DbCommand.Parameters.AddWithValue("@PTC_LOPHONE", Convert.ToString(dw.Item("PTC_LOPHONE")))
                        DbCommand.Parameters.AddWithValue("@PTC_MOBILE", Convert.ToString(dw.Item("PTC_MOBILE")))
                        DbCommand.Parameters.AddWithValue("@PTC_LOADD4", Convert.ToString(dw.Item("PTC_LOADD4")))
                        DbCommand.Parameters.AddWithValue("@PTC_LOADD3", Convert.ToString(dw.Item("PTC_LOADD3")))
                        DbCommand.Parameters.AddWithValue("@PTC_LOADD2", Convert.ToString(dw.Item("PTC_LOADD2")))
                        DbCommand.Parameters.AddWithValue("@PTC_EMAIL", Convert.ToString(dw.Item("PTC_EMAIL")))
                        DbCommand.Parameters.AddWithValue("@PTC_ADD1", Convert.ToString(dw.Item("PTC_ADD1")))


                        ' CommandText is assigned only now, because the text depends on the
                        ' date-of-birth branch above.
                        DbCommand.CommandText = sSql
                        DbCommand.ExecuteNonQuery()

                    End If
                Next


                ' The patients are committed here and the connection is closed. User, filled
                ' before the copy, is what gets returned.
                DbTransaction.Commit()
                DbConnection.Close()

            Else
                ' The local connection, opened only for the count, is closed so it can be
                ' repointed at the second database.
                DbConnection.Close()

                'Copy Portal User & Portal Patients from portal to C86

                Dim ConnString2 As String = ConfigurationManager.AppSettings("ConnString").ToString()
                DbConnection.ConnectionString = ConnString2
                DbConnection.Open()
                DbCommand.Connection = DbConnection


                'Get the Portal user
                sSql = "SELECT PUN_SLNO, PUC_NAME, PUC_PASSWORD, PUC_DISPLAYNAME, PUC_MOBILE, PUC_EMAIL, PUN_ACTIVE, " & _
                    "PUD_REGDATE, PUC_REGMODE, PUC_CREATEDBY, PUN_BALANCE,PUC_ACTIVATIONID,PUC_PTNO FROM PORTALUSER " & _
                                      "WHERE PUN_SLNO=? AND PUN_ACTIVE=1"

                DbCommand.CommandText = sSql
                DbCommand.Parameters.Clear()
                ' The user is read by the session's user code, not by the entered name, and only
                ' if that user is active there.
                DbCommand.Parameters.AddWithValue("@PUN_SLNO", HttpContext.Current.Session("PortalUserCode"))
                Dim dtPortalUser As New DataTable
                Using objDbReader As OleDbDataReader = DbCommand.ExecuteReader()
                    dtPortalUser.Load(objDbReader)
                End Using

                'Get the Portal Patients
                sSql = "SELECT * FROM PORTALPATIENTS " & _
                                      "WHERE PUN_SLNO=?"

                DbCommand.CommandText = sSql
                DbCommand.Parameters.Clear()
                DbCommand.Parameters.AddWithValue("@PUN_SLNO", HttpContext.Current.Session("PortalUserCode"))
                Dim dtAllPortalPatients As New DataTable
                Using objDbReader As OleDbDataReader = DbCommand.ExecuteReader()
                    dtAllPortalPatients.Load(objDbReader)
                End Using

                ' Both tables are fully buffered before the second connection is closed.
                DbConnection.Close()


                DbConnection.ConnectionString = objAppSettings.GetConnectionString()
                DbConnection.Open()
                ' The command is not reassigned here because it still references the same
                ' connection object, which is now reopened on the local database.
                DbTransaction = DbConnection.BeginTransaction()
                DbCommand.Transaction = DbTransaction

                'Delete from Portal Patients

                sSql = "DELETE FROM PORTALPATIENTS WHERE PUN_SLNO=?"
                DbCommand.CommandText = sSql
                DbCommand.Parameters.Clear()
                DbCommand.Parameters.AddWithValue("@PUN_SLNO", HttpContext.Current.Session("PortalUserCode"))
                ' Every local patient for this user code is removed first, so the inserted set
                ' mirrors the second database. Because the delete runs inside the transaction, a
                ' rollback restores these rows.
                DbCommand.ExecuteNonQuery()

                'Insert Portal user to C86
                For Each dw As DataRow In dtPortalUser.Rows


                    sSql = " INSERT INTO PORTALUSER (PUN_SLNO, PUC_NAME, PUC_PASSWORD, PUC_DISPLAYNAME, PUC_MOBILE, PUC_EMAIL, "
                    sSql = sSql & " PUN_ACTIVE, PUD_REGDATE, PUC_REGMODE, PUC_CREATEDBY, PUN_BALANCE,PUC_ACTIVATIONID,PUC_PTNO) "
                    sSql = sSql & " VALUES(?,?,?,"
                    sSql = sSql & "?,?,?, "
                    ' The registration date, mode, creator and balance are written as SYSDATE,
                    ' 'W', NULL and 0, not copied from the source row. The nine placeholders match
                    ' the nine parameters added below, in order.
                    sSql = sSql & " ?,SYSDATE,'W',NULL,0,?,?) "
                    DbCommand.Parameters.Clear()
                    DbCommand.Parameters.AddWithValue("@PUN_SLNO", Convert.ToString(dw.Item("PUN_SLNO")))
                    DbCommand.Parameters.AddWithValue("@PUC_NAME", Convert.ToString(dw.Item("PUC_NAME")))
                    ' The password is copied in its stored encrypted form, which is the form the
                    ' check below compares against.
                    DbCommand.Parameters.AddWithValue("@PUC_PASSWORD", Convert.ToString(dw.Item("PUC_PASSWORD")))
                    DbCommand.Parameters.AddWithValue("@PUC_DISPLAYNAME", Convert.ToString(dw.Item("PUC_DISPLAYNAME")))
                    DbCommand.Parameters.AddWithValue("@PUC_MOBILE", Convert.ToString(dw.Item("PUC_MOBILE")))
                    DbCommand.Parameters.AddWithValue("@PUC_EMAIL", Convert.ToString(dw.Item("PUC_EMAIL")))
                    DbCommand.Parameters.AddWithValue("@PUN_ACTIVE", Convert.ToString(dw.Item("PUN_ACTIVE")))
                    DbCommand.Parameters.AddWithValue("@PUC_ACTIVATIONID", Convert.ToString(dw.Item("PUC_ACTIVATIONID")))
                    DbCommand.Parameters.AddWithValue("@PUC_PTNO", Convert.ToString(dw.Item("PUC_PTNO")))



                Next

                DbCommand.CommandText = sSql
                DbCommand.ExecuteNonQuery()

                'Insert Portal Patients to C86
                For Each dw As DataRow In dtAllPortalPatients.Rows


                    sSql = " INSERT INTO PORTALPATIENTS (PUN_SLNO, PT_NO, PPN_ACTIVE, PPN_ADDDATE, PPC_REGMODE, PPC_CREATEDBY,PPN_MEMBERSLNO,PTC_NAME,PTC_SEX,SA_CODE,PTD_DOB,PTC_CONTACT,PTC_LOPHONE,PTC_MOBILE,PTC_LOADD4,PTC_LOADD3,PTC_LOADD2,PTC_EMAIL,PTC_ADD1) "

                    sSql = sSql & "VALUES (?,?,?,SYSDATE,'W',?,?,?,?,?,"
                    DbCommand.Parameters.Clear()
                    DbCommand.Parameters.AddWithValue("@PUN_SLNO", Convert.ToString(dw.Item("PUN_SLNO")))
                    DbCommand.Parameters.AddWithValue("@PT_NO", Convert.ToString(dw.Item("PT_NO")))
                    DbCommand.Parameters.AddWithValue("@PPN_ACTIVE", Convert.ToString(dw.Item("PPN_ACTIVE")))
                    DbCommand.Parameters.AddWithValue("@PPC_CREATEDBY", Convert.ToString(HttpContext.Current.Session("PortalUser")))
                    DbCommand.Parameters.AddWithValue("@PPN_MEMBERSLNO", Convert.ToString(dw.Item("PPN_MEMBERSLNO")))
                    DbCommand.Parameters.AddWithValue("@PTC_NAME", Convert.ToString(dw.Item("PTC_NAME")))
                    DbCommand.Parameters.AddWithValue("@PTC_SEX", Convert.ToString(dw.Item("PTC_SEX")))
                    DbCommand.Parameters.AddWithValue("@SA_CODE", Convert.ToString(dw.Item("SA_CODE")))


                    ' This uses the same date-of-birth handling as the local-user path, so
                    ' placeholder and parameter positions stay aligned.
                    If Not IsDBNull(dw.Item("PTD_DOB")) Then
                        sSql = sSql & "TO_DATE(?,'dd/MM/yyyy')" & ","
                        DbCommand.Parameters.AddWithValue("@PTD_DOB", (New ClassDbFunctions).GetDateString(dw.Item("PTD_DOB"), "dd/MM/yyyy"))
                    Else
                        sSql = sSql & "NULL" & ","
                    End If

                    sSql = sSql & "?,?,?,?,?,?,?,?) "
                    DbCommand.Parameters.AddWithValue("@PTC_CONTACT", Convert.ToString(dw.Item("PTC_CONTACT")))
                    DbCommand.Parameters.AddWithValue("@PTC_LOPHONE", Convert.ToString(dw.Item("PTC_LOPHONE")))
                    DbCommand.Parameters.AddWithValue("@PTC_MOBILE", Convert.ToString(dw.Item("PTC_MOBILE")))
                    DbCommand.Parameters.AddWithValue("@PTC_LOADD4", Convert.ToString(dw.Item("PTC_LOADD4")))
                    DbCommand.Parameters.AddWithValue("@PTC_LOADD3", Convert.ToString(dw.Item("PTC_LOADD3")))
                    DbCommand.Parameters.AddWithValue("@PTC_LOADD2", Convert.ToString(dw.Item("PTC_LOADD2")))
                    DbCommand.Parameters.AddWithValue("@PTC_EMAIL", Convert.ToString(dw.Item("PTC_EMAIL")))
                    DbCommand.Parameters.AddWithValue("@PTC_ADD1", Convert.ToString(dw.Item("PTC_ADD1")))


                    DbCommand.CommandText = sSql
                    DbCommand.ExecuteNonQuery()

                Next
                ' The commit happens before the credentials are checked, so the imported user and
                ' patients stay in the local database even if the password then proves wrong.
                DbTransaction.Commit()

                'Continue validations
                sSql = "SELECT PUN_SLNO, PUC_NAME, PUC_PASSWORD, PUC_DISPLAYNAME, PUC_MOBILE, PUC_EMAIL, PUN_ACTIVE, " & _
                    "PUD_REGDATE, PUC_REGMODE, PUC_CREATEDBY, PUN_BALANCE,PUC_PTNO from PORTALUSER where TRIM(upper(PUC_NAME))=? and PUN_ACTIVE=1"

                DbCommand.CommandText = sSql
                DbCommand.Parameters.Clear()
                ' The local row is matched by the entered name. If the imported row's name differs
                ' from what was typed, no row is found and "Invalid User" is raised.
                DbCommand.Parameters.AddWithValue("@PUC_NAME", UserName.Trim.ToUpper())
                Using objDbReader As OleDbDataReader = DbCommand.ExecuteReader()
                    If objDbReader.HasRows Then
                        While objDbReader.Read()
                            User.PunCode = objDbReader.GetValue(0)
                            User.UserName = objDbReader.GetString(1).Trim
                            User.Password = objDbReader.GetString(2) 'Encript Password 
                            If Not IsDBNull(objDbReader.GetValue(3)) Then User.DisplayName = objDbReader.GetValue(3).ToString.Trim Else User.DisplayName = ""
                            If Not IsDBNull(objDbReader.GetValue(4)) Then User.Mobile = objDbReader.GetValue(4).ToString.Trim Else User.Mobile = ""
                            If Not IsDBNull(objDbReader.GetValue(5)) Then User.EMail = objDbReader.GetValue(5).ToString.Trim Else User.EMail = ""
                            If Not IsDBNull(objDbReader.GetValue(10)) Then User.Balance = objDbReader.GetValue(10).ToString.Trim Else User.Balance = 0
                            User.Active = If(If(objDbReader.IsDBNull(6), 1, objDbReader.GetValue(6)) = 1, 1, 0)
                            If Not IsDBNull(objDbReader.GetValue(11)) Then User.PatientNo = objDbReader.GetValue(11) Else User.PatientNo = ""


                            ' After the commit, an exception raised here reaches the Catch with a
                            ' completed transaction, whose Connection is Nothing, so no rollback
                            ' is attempted.
                            If User.Password.Trim <> objClassDbFunctions.GetEncriptData(Password.ToUpper(), "Sysatro") Then
                                Throw New Exception("Invalid Password")
                            End If
                        End While
                    Else
                        objAppSettings.SaveTextToFile("Failed ValidateUser on PortalUser:Invalid User", Nothing, "", "")
                        Throw New Exception("Invalid User")
                    End If
                End Using


            End If

            Return User

        Catch ex As Exception
            ' Rollback runs only while the transaction is still pending. A committed or
            ' rolled-back OleDbTransaction reports a Nothing Connection, which skips the call.
            If DbTransaction IsNot Nothing AndAlso DbTransaction.Connection IsNot Nothing Then DbTransaction.Rollback()
            ' The log entry records the class and method names, the exception message and the
            ' request's RawUrl, so it depends on HttpContext.Current being present.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                          " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                          " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers receive Nothing for every failure and cannot tell a bad password from a
            ' database error.
            Return Nothing

        Finally
            ' Finally runs on every path. Disposing the connection also closes it, including after
            ' the import path, which never closes it explicitly.
            DbCommand.Dispose()
            DbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the portal settings for one hospital code, joined with that hospital's row. A
    ''' missing match gives an empty table, and any error gives Nothing after logging.
    ''' </summary>
    Public Function GetAppParameterforAPI(ByVal MH_CODE As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim DbConnection As New OleDbConnection
        Dim DbCommand As New OleDbCommand
        Dim dt As New DataTable
        Try
            DbConnection.ConnectionString = objAppSettings.GetConnectionString
            DbConnection.Open()
            DbCommand.Connection = DbConnection
            Dim sSql As String = ""
            ' NVL supplies defaults when a value is null: fees 0, flags and codes 'N', grace days
            ' 1 and maximum future appointment days 7. Each alias repeats the source column name,
            ' so callers read the columns by their plain names.
            sSql += "SELECT NVL(PORTALSETTINGS.PSN_ADVFEE,0)PSN_ADVFEE, "
            sSql += "  NVL(PORTALSETTINGS.PSN_CONFEE,0)PSN_CONFEE, "
            sSql += "  NVL(PORTALSETTINGS.PSN_REGFEE,0)PSN_REGFEE, "
            sSql += "  NVL(PORTALSETTINGS.PSC_ADVCODE,'N')PSC_ADVCODE, "
            sSql += "  NVL(PORTALSETTINGS.PSC_CONCODE,'N')PSC_CONCODE, "
            sSql += "  NVL(PORTALSETTINGS.PSC_REGCODE,'N')PSC_REGCODE, "
            sSql += "  NVL(PORTALSETTINGS.PSC_ALLOWREGISTRATION,'N')PSC_ALLOWREGISTRATION, "
            sSql += "  NVL(PORTALSETTINGS.PSN_APPGRACEDAY,1)PSN_APPGRACEDAY, "
            sSql += "  NVL(MULTIHOSPITAL.MHN_MAXFUTUREAPPOINTDAYS,7)MHN_MAXFUTUREAPPOINTDAYS "
            sSql += "FROM PORTALSETTINGS, "
            sSql += "  MULTIHOSPITAL "
            ' The join in the WHERE clause is an inner join, so a settings row with no matching
            ' MULTIHOSPITAL row returns nothing.
            sSql += "WHERE MULTIHOSPITAL.MH_CODE = PORTALSETTINGS.MH_CODE "
            sSql += "AND PORTALSETTINGS.MH_CODE  =? "
            DbCommand.CommandText = sSql
            ' The code is trimmed before binding. A Nothing argument throws here and is logged by
            ' the Catch.
            DbCommand.Parameters.AddWithValue("@MH_CODE", MH_CODE.Trim)
            Using objDbReader As OleDbDataReader = DbCommand.ExecuteReader()
                dt.Load(objDbReader)
            End Using
            DbConnection.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                          " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                          " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing marks an error, while an empty table means no settings exist for the code.
            Return Nothing
        Finally
            DbCommand.Dispose()
            DbConnection.Dispose()
        End Try
    End Function
End Class
