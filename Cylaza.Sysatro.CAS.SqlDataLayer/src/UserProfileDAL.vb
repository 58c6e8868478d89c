' Provides the data access for user accounts, sign-ins, live web sessions and access rights, using
' Oracle-dialect SQL (SYSDATE, NVL, DECODE, (+) outer joins) over OLE DB. Most methods create an
' AppSettings, open their own connection from GetConnectionString, run one or a few statements,
' and dispose the command and connection in Finally. On failure they log through SaveTextToFile
' and then rethrow, return False or return Nothing. Sign-in goes through ValidateUser, which
' undoes Encript's character shift on the stored password, compares it with the typed one, and
' calls UpdateLoginInfo to record the session. The USERLOGINDETL row keyed by the ASP.NET session
' id is refreshed by UpdateLastPingTime, flagged by the ForceLogout methods, listed by
' GetActiveLoginList and deleted on logout. These methods therefore share state through the
' database and the current HttpContext session.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Holds no fields, so instances carry no state between calls. All shared state lives in the
''' database tables and in HttpContext.Current.Session values such as "HoCode", "UserName",
''' "UserCode" and "ResetPwd".
''' </summary>
Public Class UserProfileDAL

#Region "User Profile"

    ''' <summary>
    ''' Inserts one USERS row and returns the same DTO with UserCode filled in. The new code is
    ''' generated before the insert, so the caller receives the key the row was stored under.
    ''' Database constraint failures are turned into readable messages in the Catch block.
    ''' </summary>
    Public Function CreateUserProfile(ByVal hUserDto As UserProfileDto) As UserProfileDto

        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dal As New ClassDbFunctions
        Dim strSQL As String = ""
        Dim sMaxNo As String = ""

        Try

            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            ' The new code is drawn from GetMasterMaxNo, passing the upper-cased first letter of
            ' UserName (for example "admin" gives "A"), the table, its key column, 4 and sMaxNo.
            ' If UserName is Nothing, ToUpper throws here, and the Catch reports the general save
            ' failure.
            hUserDto.UserCode = dal.GetMasterMaxNo(Left(hUserDto.UserName.ToUpper, 1), "USERS", "US_CODE", 4, sMaxNo)

            strSQL = "INSERT INTO USERS"
            strSQL &= " ( US_CODE, USC_NAME, USC_ALIAS, DS_CODE, USC_EMAIL, USC_MOBILENO, USC_PASS, USC_STATUS, GRP_KEY, LAST_EDDATE) "
            strSQL &= " VALUES  ("
            ' OLE DB binds "?" placeholders by position, not by name, so the AddWithValue calls
            ' below must stay in the same order as the column list. LAST_EDDATE takes the database
            ' server's SYSDATE rather than a client time.
            strSQL &= "?, ?, ?, ?, ?, ?, ?, ?, ?, SYSDATE)"
            ' Appending "" turns a Nothing property into an empty string, so every bound value is
            ' a string and never Nothing.
            cmd.Parameters.AddWithValue("?", hUserDto.UserCode & "")
            cmd.Parameters.AddWithValue("?", hUserDto.UserName & "")
            cmd.Parameters.AddWithValue("?", hUserDto.UserShortName & "")
            cmd.Parameters.AddWithValue("?", hUserDto.UserDesigCode & "")
            cmd.Parameters.AddWithValue("?", hUserDto.UserEmail & "")
            cmd.Parameters.AddWithValue("?", hUserDto.UserMobileNo & "")
            ' The password is written exactly as the DTO holds it. ValidateUser decodes stored
            ' passwords with Encript mode "D", so for a later login to match, the value stored
            ' here must already be in the "E"-shifted form.
            cmd.Parameters.AddWithValue("?", hUserDto.UserPassword & "")
            ' Only "Y" is read back as active elsewhere in this class, so False and anything else
            ' stored as "N" both mean inactive.
            cmd.Parameters.AddWithValue("?", IIf(hUserDto.Active = True, "Y", "N"))
            cmd.Parameters.AddWithValue("?", hUserDto.GroupCode & "")

            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()
            cn.Close()

            Return hUserDto
        Catch ex As Exception
            ' The logged text includes the current request's RawUrl, so this logging relies on
            ' running inside an ASP.NET request.
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Maps database constraint names found in the error text to user-facing messages. The
            ' original exception is kept as InnerException in every branch.
            If ex.Message.Contains("CON_USCNAME") Then
                Throw New Exception("User Name already exists.", ex)
            ElseIf ex.Message.Contains("CON_USCSNAME") Then
                Throw New Exception("Short Name already exists.", ex)
            ElseIf ex.Message.Contains("CON_DSCODE_DESIGNATION") Then
                Throw New Exception("Designation Code Not Found in Master.", ex)
            Else
                Throw New Exception("Failed to Save User Group.", ex)
            End If
        Finally
            ' Runs on both success and failure. Disposing a connection already closed above is
            ' allowed.
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes the USERS row whose code equals the number's text. The Long is formatted with
    ''' invariant culture into a quoted literal, so 1234 becomes US_CODE='1234'. The row count is
    ''' not checked, so True is returned even when no row matched.
    ''' </summary>
    Public Function DeleteUserProfile(ByVal nId As Long) As Boolean

        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim STRSQL As String = ""

        Try

            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strSQL = "delete from USERS where US_CODE='{0}'"
            strSQL = String.Format(System.Globalization.CultureInfo.InvariantCulture, strSQL, nId)
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()
            cn.Close()
            Return True

        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Delete User.", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Updates an existing USERS row by UserCode and returns the DTO unchanged. The SQL text and
    ''' the positional parameters are built side by side, so the placeholders and values stay in the
    ''' same order whichever optional clause is included.
    ''' </summary>
    Public Function UpdateUserProfile(ByVal hUserDto As UserProfileDto) As UserProfileDto

        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim strSql As String = ""

        Try

            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            strSql = "UPDATE USERS "
            strSql &= " SET USC_NAME = ? , USC_ALIAS = ?, DS_CODE = ?, "
            strSql &= "USC_EMAIL = ?, USC_MOBILENO = ?, "
            cmd.Parameters.AddWithValue("?", hUserDto.UserName & "")
            cmd.Parameters.AddWithValue("?", hUserDto.UserShortName & "")
            cmd.Parameters.AddWithValue("?", hUserDto.UserDesigCode & "")
            cmd.Parameters.AddWithValue("?", hUserDto.UserEmail & "")
            cmd.Parameters.AddWithValue("?", hUserDto.UserMobileNo & "")
            ' The password column is set only when ResetPassword is True. With it the statement
            ' has nine placeholders; without it, eight, and the stored password stays as it was.
            If (hUserDto.ResetPassword = True) Then
                strSql &= " USC_PASS = ?, "
                cmd.Parameters.AddWithValue("?", hUserDto.UserPassword & "")
            End If
            ' USC_STATUS, GRP_KEY and then the WHERE key are bound last, matching the order of
            ' these final placeholders.
            strSql &= "USC_STATUS = ?, GRP_KEY = ?, LAST_EDDATE = SYSDATE "
            strSql &= "WHERE US_CODE = ?"
            cmd.Parameters.AddWithValue("?", IIf(hUserDto.Active = True, "Y", "N"))
            cmd.Parameters.AddWithValue("?", hUserDto.GroupCode & "")
            cmd.Parameters.AddWithValue("?", hUserDto.UserCode & "")

            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()
            cn.Close()

            Return hUserDto

        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save User Profile.", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Loads one active user by code. The code is matched case-insensitively after trimming, and
    ''' any stored password is returned decoded. An empty or whitespace code, an unknown code or an
    ''' inactive user all raise "Invalid User".
    ''' </summary>
    Public Function GetUserProfile(ByVal UserCode As String) As UserProfileDto
        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim thisUserProfile As New UserProfileDto
        Dim strSql As String = ""

        Try

            If UserCode.Trim.Length = 0 Then Throw New Exception("Invalid User")

            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            strSql = "SELECT A.US_CODE, A.USC_NAME, A.USC_ALIAS,A.DS_CODE, A.USC_EMAIL, A.USC_MOBILENO, USC_PASS,  A.USC_STATUS, A.GRP_KEY,  A.LAST_EDDATE,B.DSG_NAME,A.DO_CODE,A.USC_REALNAME,A.USC_DEFAULT_MODULE,A.USC_DEFAULT_MHCODE "
            ' The designation join is an outer join, so a user with no or unmatched DS_CODE is
            ' still returned, with a null designation name. Quotes in the code are doubled so they
            ' stay inside the string literal.
            strSql &= "  FROM USERS A,designation B where A.DS_CODE=B.DS_CODE(+) AND upper(A.US_CODE)='" & UserCode.Trim.ToUpper.Replace("'", "''") & "' and USC_STATUS='Y'"

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                ' HasRows separates "no such active user" from a normal read. If several rows
                ' matched, each pass overwrites the DTO, so the last row wins.
                If dr.HasRows Then
                    While dr.Read()
                        thisUserProfile.UserCode = dr.GetString(0)
                        thisUserProfile.UserName = dr.GetString(1).Trim
                        thisUserProfile.UserShortName = dr.GetString(2)
                        ' Each nullable column falls back to "" (or 0 or a default Date below), so
                        ' the DTO never receives DBNull.
                        thisUserProfile.UserDesigCode = IIf(dr.IsDBNull(3), "", dr.GetValue(3))
                        thisUserProfile.UserEmail = IIf(dr.IsDBNull(4), "", dr.GetValue(4).ToString.Trim)
                        thisUserProfile.UserMobileNo = IIf(dr.IsDBNull(5), "", dr.GetValue(5).ToString.Trim)
                        ' Stored passwords are kept shifted; mode "D" subtracts 10 from each
                        ' character code, so stored "klm" is returned as "abc".
                        thisUserProfile.UserPassword = IIf(dr.IsDBNull(6), "", Encript(dr.GetValue(6).ToString.Trim & "", "D"))
                        ' A null status would count as active, although the WHERE clause already
                        ' limits rows to USC_STATUS='Y'.
                        thisUserProfile.Active = IIf(IIf(dr.IsDBNull(7), "Y", dr.GetValue(7)) = "Y", True, False)
                        thisUserProfile.GroupCode = IIf(dr.IsDBNull(8), 0, dr.GetValue(8))
                        ' A null LAST_EDDATE becomes New Date, which is DateTime.MinValue.
                        thisUserProfile.EditDate = IIf(dr.IsDBNull(9), New Date, dr.GetValue(9))
                        thisUserProfile.UserDesignation = IIf(dr.IsDBNull(10), "", dr.GetValue(10))
                        thisUserProfile.DoctorCode = IIf(dr.IsDBNull(11), "", dr.GetValue(11))
                        thisUserProfile.UserRealName = IIf(dr.IsDBNull(12), "", dr.GetValue(12))
                        thisUserProfile.DefaultModule = IIf(dr.IsDBNull(13), "", dr.GetValue(13))
                        thisUserProfile.DefaultHospital = IIf(dr.IsDBNull(14), "", dr.GetValue(14))
                    End While
                Else
                    Throw New Exception("Invalid User")
                End If
            End Using

            cn.Close()
            Return thisUserProfile
        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rethrows with only the message text, so callers see "Invalid User" or the database
            ' message without the original stack or inner exception.
            Throw New Exception(ex.Message)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists users matching the criteria as DTOs. The filter is built before the Try, so an
    ''' exception from GetFilterConditions reaches the caller without being logged. Database errors
    ''' return Nothing, while no match returns an empty list.
    ''' </summary>
    Public Function GetUserProfile(ByVal _Criteria As Criteria) As IEnumerable(Of UserProfileDto)
        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim lst As New List(Of UserProfileDto)
        Dim strFilter As String = GetFilterConditions(_Criteria)
        Dim strSql As String = ""

        Try

            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            strSql = " SELECT  A.US_CODE, A.USC_NAME, A.USC_ALIAS,A.DS_CODE, A.USC_EMAIL, A.USC_MOBILENO, A.USC_PASS,  A.USC_STATUS, A.GRP_KEY,  A.LAST_EDDATE,B.DSG_NAME FROM USERS A,designation B "
            strSql &= "where A.DS_CODE=B.DS_CODE(+) "

            ' The filter is raw SQL text from GetFilterConditions, appended after the fixed join
            ' condition with "and".
            If strFilter.Length > 0 Then
                strSql &= " and " & strFilter
            End If
            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                While dr.Read()
                    Dim login As New UserProfileDto
                    login.UserCode = dr.GetString(0)
                    login.UserName = dr.GetString(1)
                    login.UserShortName = dr.GetString(2)
                    login.UserDesigCode = IIf(dr.IsDBNull(3), "", dr.GetValue(3))
                    login.UserEmail = IIf(dr.IsDBNull(4), "", dr.GetValue(4))
                    login.UserMobileNo = IIf(dr.IsDBNull(5), "", dr.GetValue(5))
                    ' Unlike the single-user overload, the password is returned exactly as stored,
                    ' without Encript decoding.
                    login.UserPassword = IIf(dr.IsDBNull(6), "", dr.GetValue(6))
                    login.Active = IIf(IIf(dr.IsDBNull(7), "Y", dr.GetValue(7)) = "Y", True, False)
                    ' GetDecimal and GetDateTime throw on a null group key or edit date. The whole
                    ' call then logs and returns Nothing instead of a partial list.
                    login.GroupCode = dr.GetDecimal(8)
                    login.EditDate = dr.GetDateTime(9)
                    login.UserDesignation = IIf(dr.IsDBNull(10), "", dr.GetValue(10))
                    lst.Add(login)
                End While
            End Using
            cn.Close()
            Return lst
        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns every user, because an empty filter makes GetDatatable skip the extra condition.
    ''' </summary>
    Public Function GetUserProfileAsDt() As DataTable
        Return GetDatatable("")
    End Function

    ''' <summary>
    ''' Same table shape as GetDatatable, restricted by the SQL condition built from the criteria.
    ''' </summary>
    Public Function GetUserProfileAsDt(ByVal _Criteria As Criteria) As DataTable
        Dim strFilter As String = GetFilterConditions(_Criteria)
        Return GetDatatable(strFilter)
    End Function
#End Region

#Region "Account"

    ''' <summary>
    ''' Turns a Criteria collection into one SQL condition string. Each item becomes "COLUMN
    ''' operator value" followed by that item's LinkOperators, and the pieces are concatenated in
    ''' order. DTO property names are mapped to USERS columns, and any other field name is used as
    ''' the column name as given.
    ''' </summary>
    Private Function GetFilterConditions(ByVal _Criteria As Criteria) As String

        Dim sFilterConditions As String = "" : Dim sTableField As String = ""
        ' The link operator is appended after every item, including the last. The final item's
        ' LinkOperators must therefore be empty for the result to end cleanly, e.g. "USC_NAME =
        ' 'ann' and" followed by "USC_STATUS = 'Y' ".
        For Each item As CriteriaItem In _Criteria.GetCriteria
            Select Case item.Field
                Case "UserCode"
                    sTableField = "US_CODE"
                Case "UserName"
                    sTableField = "USC_NAME"
                Case "UserShortName"
                    sTableField = "USC_ALIAS"
                Case "UserDesigCode"
                    sTableField = "DS_CODE"
                Case "UserEmail"
                    sTableField = "USC_EMAIL"
                Case "UserMobileNo"
                    sTableField = "CMOBILENO"
                Case "UserPassword"
                    sTableField = "USC_PASS"
                Case "Active"
                    sTableField = "USC_STATUS"
                Case "GroupCode"
                    sTableField = "GRP_KEY"
                Case "EditDate"
                    sTableField = "LAST_EDDATE"
                Case Else
                    sTableField = item.Field
            End Select

            ' LIKE is matched case-insensitively and always wraps the value in % on both sides.
            ' Field "UserName", operator "like" and value "ann" give "USC_NAME like '%ann%'".
            Select Case item.Operators.ToUpper
                Case "LIKE"
                    sTableField = sTableField & " " & item.Operators & " '%" & Convert.ToString(item.FieldValue).Replace("'", "''") & "%'"
                Case Else
                    ' The runtime type of FieldValue chooses the literal format, so FieldValue
                    ' must not be Nothing here or GetType throws.
                    Select Case (item.FieldValue.GetType.ToString)
                        Case "System.String"
                            ' Strings are quoted with embedded single quotes doubled, so "O'Neil"
                            ' becomes 'O''Neil'.
                            sTableField = sTableField & " " & item.Operators & " '" & Convert.ToString(item.FieldValue).Replace("'", "''") & "'"
                        Case "System.Decimal", "System.Int64", "System.Int32"
                            ' Numbers are written bare. GroupCode 5 with "=" gives "GRP_KEY = 5".
                            sTableField = sTableField & " " & item.Operators & " " & item.FieldValue & ""
                        Case "System.Boolean"
                            ' Booleans are stored as Y/N flags, so Active True with "=" gives
                            ' "USC_STATUS = 'Y'".
                            sTableField = sTableField & " " & item.Operators & " '" & IIf(CBool(item.FieldValue), "Y", "N") & "'"
                        Case "System.Datetime"
                            sTableField = sTableField & " " & item.Operators & " " & item.FieldValue & ""
                    End Select

            End Select

            If sTableField.Length > 0 Then
                sFilterConditions = sFilterConditions & sTableField & " " & item.LinkOperators
                sTableField = ""
            End If
        Next
        Return sFilterConditions

    End Function

#End Region

#Region "Login Manager"

    ''' <summary>
    ''' Returns users as a DataTable whose column aliases match UserProfileDto property names, with
    ''' the group name, designation name and password expiry days added. sFilterConditions is raw
    ''' SQL appended with "And". Any error returns Nothing.
    ''' </summary>
    Public Function GetDatatable(Optional ByVal sFilterConditions As String = "") As DataTable

        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim lst As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim strSql As String = ""

        Try
            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            strSql = "SELECT A.US_CODE UserCode, A.USC_NAME UserName, A.USC_ALIAS UserShortName, A.DS_CODE UserDesigCode, C.DSG_NAME UserDesignation, "
            strSql &= " A.USC_EMAIL UserEmail, A.USC_MOBILENO UserMobileNo, A.USC_PASS UserPassword, "
            ' Active is rendered as display text ('Yes', or 'NO' for any other status including
            ' null) rather than a flag.
            strSql &= " (CASE A.USC_STATUS WHEN 'Y' THEN 'Yes' ELSE 'NO' END) Active,"
            ' UGN_PWDEXPIRYDAYS defaults to 90 when the user has no group or the group has no
            ' value, thanks to the outer join plus NVL.
            strSql &= " A.GRP_KEY GroupCode,  B.USER_GROUP GroupName, A.LAST_EDDATE EditDate, nvl(B.UGN_PWDEXPIRYDAYS,90) UGN_PWDEXPIRYDAYS "
            strSql &= " FROM USERS A, USER_GROUP B, Designation C WHERE " & _
                      " A.GRP_KEY = B.GRP_KEY(+) And A.DS_CODE = C.DS_CODE(+) "
            If sFilterConditions.Length > 0 Then
                strSql &= " And " & sFilterConditions
            End If

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            cn.Close()
            Return dt
        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Changes a password only after the old one passes the four-argument ValidateUser. That call
    ''' throws on a wrong user or password, which lands in the Catch and returns False. The user is
    ''' identified by code when InputUserAsCode is True, otherwise by name.
    ''' </summary>
    Public Function ChangePassword(ByVal UserName As String, ByVal OldPassword As String, ByVal NewPassword As String, Optional ByVal InputUserAsCode As Boolean = False) As Boolean

        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim cLoginDto As New UserProfileDto
        Dim dt As New DataTable
        Dim strSql As String = ""

        Try

            If ValidateUser(UserName, OldPassword, True, InputUserAsCode) <> "" Then

                cn.ConnectionString = dbConfig.GetConnectionString()
                cn.Open()
                cmd.Connection = cn

                ' The new password is stored shifted with Encript mode "E" so that the "D" decode
                ' during login gives back the typed text. LAST_PASS_EDDATE records the change
                ' time.
                strSql = "Update  Users Set LAST_PASS_EDDATE=sysdate, USC_PASS='" & Encript(NewPassword & "", "E").Replace("'", "''") & "'"
                ' When the session marks a forced reset ("R"), the first-login reset flag is
                ' cleared in the same statement. This line needs a live session.
                If (HttpContext.Current.Session("ResetPwd") = "R") Then
                    strSql &= ",USC_PWDRESETFIRSTLOGIN='N' "
                End If
                ' The code branch compares US_CODE directly with the upper-cased input, so it
                ' matches only codes stored in upper case. The name branch upper-cases the column
                ' too.
                If InputUserAsCode Then
                    strSql &= " Where US_CODE='" & UserName.Trim.ToUpper.Replace("'", "''") & "'"
                Else
                    strSql &= " Where upper(USC_NAME)='" & UserName.Trim.ToUpper.Replace("'", "''") & "'"
                End If

                cmd.CommandText = strSql
                cmd.ExecuteNonQuery()
                cn.Close()
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Signs a user in by name and returns the full profile. It throws "Enter User Name", "Invalid
    ''' User", "Invalid Password" or the public-network refusal. On success it records the login
    ''' through UpdateLoginInfo before returning.
    ''' </summary>
    Public Function ValidateUser(ByVal UserName As String, ByVal Password As String) As UserProfileDto
        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim thisUserProfile As New UserProfileDto
        Dim strSql As String = ""
        Dim ResVal As String = "N"

        Try

            If UserName.Trim.Length = 0 Then Throw New Exception("Enter User Name")

            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            strSql = "Select  NVL(HOC_STRONGPWD,'N') HOC_STRONGPWD FROM HOSPITAL "
            cmd.CommandText = strSql
            ' ExecuteScalar takes the first column of the first HOSPITAL row. "Y" turns on
            ' case-sensitive password checking. Anything else, including no row, leaves the
            ' case-insensitive check.
            ResVal = cmd.ExecuteScalar

            strSql = "SELECT A.US_CODE, A.USC_NAME, A.USC_ALIAS,A.DS_CODE, A.USC_EMAIL, A.USC_MOBILENO, USC_PASS,  A.USC_STATUS, A.GRP_KEY,  A.LAST_EDDATE,"
            strSql &= " B.DSG_NAME,A.DO_CODE,nvl(A.USC_REALNAME,A.USC_NAME) USC_REALNAME,A.USC_DEFAULT_MODULE,A.USC_DEFAULT_MHCODE,nvl(A.USC_CHAT,'N') EnableChat, "
            strSql &= " nvl(A.USN_IdleTimeout,0) IdleTimoutMinutes,A.LAST_PASS_EDDATE,nvl(A.USC_PWDRESETFIRSTLOGIN,'N') USC_PWDRESETFIRSTLOGIN,A.USD_PWDRESETDATE,nvl(A.USC_ALLOWPUBLIC,'N') USC_ALLOWPUBLIC "
            ' Only active users are found, and names are matched case-insensitively after
            ' trimming. An inactive user is therefore reported as "Invalid User", not as a wrong
            ' password.
            strSql &= " FROM USERS A,designation B where A.DS_CODE=B.DS_CODE(+) AND upper(USC_NAME)='" & UserName.Trim.ToUpper.Replace("'", "''") & "' and USC_STATUS='Y'"

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                If dr.HasRows Then
                    While dr.Read()
                        thisUserProfile.UserCode = dr.GetString(0)
                        thisUserProfile.UserName = dr.GetString(1).Trim
                        thisUserProfile.UserShortName = dr.GetString(2)
                        thisUserProfile.UserDesigCode = IIf(dr.IsDBNull(3), "", dr.GetValue(3))
                        thisUserProfile.UserEmail = IIf(dr.IsDBNull(4), "", dr.GetValue(4).ToString.Trim)
                        thisUserProfile.UserMobileNo = IIf(dr.IsDBNull(5), "", dr.GetValue(5).ToString.Trim)
                        thisUserProfile.UserPassword = IIf(dr.IsDBNull(6), "", Encript(dr.GetValue(6).ToString.Trim & "", "D"))
                        thisUserProfile.Active = IIf(IIf(dr.IsDBNull(7), "Y", dr.GetValue(7)) = "Y", True, False)
                        thisUserProfile.GroupCode = IIf(dr.IsDBNull(8), 0, dr.GetValue(8))
                        thisUserProfile.EditDate = IIf(dr.IsDBNull(9), New Date, dr.GetValue(9))
                        thisUserProfile.UserDesignation = IIf(dr.IsDBNull(10), "", dr.GetValue(10))
                        thisUserProfile.DoctorCode = IIf(dr.IsDBNull(11), "", dr.GetValue(11))
                        thisUserProfile.UserRealName = IIf(dr.IsDBNull(12), "", dr.GetValue(12))
                        thisUserProfile.DefaultModule = IIf(dr.IsDBNull(13), "", dr.GetValue(13))
                        thisUserProfile.DefaultHospital = IIf(dr.IsDBNull(14), "", dr.GetValue(14))
                        ' These columns are wrapped in NVL in the query, so the direct GetString
                        ' and GetValue calls never see DBNull.
                        thisUserProfile.EnableChat = dr.GetString(15)
                        thisUserProfile.IdleTimoutMinutes = dr.GetValue(16)
                        ' The password-change and reminder dates are set only when present,
                        ' leaving the DTO's own defaults otherwise.
                        If Not IsDBNull(dr.GetValue(17)) Then thisUserProfile.LastPwdResetDate = CType(dr.GetValue(17), Date)
                        thisUserProfile.ResetPwdFirstLogin = dr.GetString(18)
                        If Not IsDBNull(dr.GetValue(19)) Then thisUserProfile.RemindPwdResetDate = CType(dr.GetValue(19), Date)
                        ' A null public-access flag counts as "N", so access from a public network
                        ' is denied unless it is explicitly allowed.
                        thisUserProfile.AllowPublicAccess = IIf(IIf(dr.IsDBNull(20), "N", dr.GetValue(20)) = "Y", True, False)
                        ' Strong mode compares trimmed values exactly. Otherwise both sides are
                        ' upper-cased, so stored "Secret1" accepts "SECRET1" only when the flag is
                        ' not "Y".
                        If ResVal = "Y" Then
                            If thisUserProfile.UserPassword.Trim <> Password.Trim Then
                                Throw New Exception("Invalid Password")
                            End If
                        Else
                            If thisUserProfile.UserPassword.Trim.ToUpper <> Password.ToUpper Then
                                Throw New Exception("Invalid Password")
                            End If
                        End If
                        ' Runs after the password check, so a correct password from a public
                        ' network is still refused for users without AllowPublicAccess.
                        If thisUserProfile.AllowPublicAccess = False AndAlso dbConfig.IsPublicNetwork = True Then Throw New Exception("You are not authorised to login")
                        ' Records the session and a Userlog entry on its own connection and
                        ' transaction. Its Boolean result is ignored, so a logging failure does
                        ' not block the login.
                        UpdateLoginInfo(thisUserProfile.UserCode, thisUserProfile.UserName, thisUserProfile.DefaultModule, thisUserProfile.DefaultHospital, "Login")
                    End While
                Else

                    Throw New Exception("Invalid User")
                End If
            End Using

            cn.Close()
            Return thisUserProfile
        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rethrows with only the message, which keeps the specific texts such as "Invalid
            ' Password" for the caller.
            Throw New Exception(ex.Message)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Checks a user name or code and password and returns the user's code, without building a
    ''' profile or recording a login. Every failure uses the same "Invalid User or Password" text,
    ''' so the caller cannot tell which part was wrong. ChangePassword relies on this check.
    ''' </summary>
    Public Function ValidateUser(ByVal UserName As String, ByVal Password As String, ByVal ValidateOnly As Boolean, Optional ByVal InputUserAsCode As Boolean = False) As String

        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim UserCode As String

        Dim thisUserProfile As New UserProfileDto
        Dim strSql As String = ""
        Dim ResVal As String = "N"

        Try

            If UserName.Trim.Length = 0 Then Throw New Exception("Enter User Name")

            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            strSql = "Select  NVL(HOC_STRONGPWD,'N') HOC_STRONGPWD FROM HOSPITAL "
            cmd.CommandText = strSql
            ' Same strong-password switch as the two-argument overload: "Y" means exact comparison
            ' of trimmed values, otherwise case-insensitive.
            ResVal = cmd.ExecuteScalar

            strSql = "SELECT A.US_CODE, A.USC_NAME, A.USC_ALIAS,A.DS_CODE, A.USC_EMAIL, A.USC_MOBILENO, USC_PASS,  A.USC_STATUS, A.GRP_KEY,  A.LAST_EDDATE,B.DSG_NAME,A.DO_CODE,A.USC_REALNAME,A.USC_DEFAULT_MODULE,A.USC_DEFAULT_MHCODE "
            strSql &= "  FROM USERS A,designation B where A.DS_CODE=B.DS_CODE(+) AND "

            ' The code branch compares A.US_CODE without upper(), so it matches only codes stored
            ' in upper case. The name branch upper-cases the column.
            If InputUserAsCode Then
                strSql &= "A.US_CODE='" & UserName.Trim.ToUpper.Replace("'", "''")
            Else
                strSql &= "upper(USC_NAME)='" & UserName.Trim.ToUpper.Replace("'", "''")
            End If

            ' Closes the string literal opened in whichever branch ran above and keeps only active
            ' users.
            strSql &= "' and USC_STATUS='Y'"

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                If dr.HasRows Then
                    While dr.Read()
                        UserCode = dr.GetString(0)

                        If ResVal = "Y" Then
                            ' The stored value is decoded with Encript "D" before comparing, the
                            ' same way the profile-returning overload does it.
                            If Encript(dr.GetValue(6).ToString.Trim & "", "D") <> Password.Trim Then
                                Throw New Exception("Invalid User or Password")
                            End If
                        Else
                            If Encript(dr.GetValue(6).ToString.Trim & "", "D").ToUpper <> Password.ToUpper Then
                                Throw New Exception("Invalid User or Password")
                            End If
                        End If

                    End While
                Else
                    Throw New Exception("Invalid User or Password")
                End If
            End Using

            cn.Close()
            Return UserCode
        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A bare Throw keeps the original exception and stack, unlike the other lookups that
            ' wrap only the message.
            Throw
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    Private Function CreateInitialSettings() As Boolean
        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim tn As OleDbTransaction
        Dim strSql As String = ""
        Dim sUserIp As String

        sUserIp = dbConfig.GetClientIPAddress

        Try
            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            tn = cn.BeginTransaction
            cmd.Transaction = tn

            strSql = ""

            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()

            tn.Commit()
            cn.Close()

            Return True

        Catch ex As Exception
            If tn IsNot Nothing Then tn.Rollback()
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            tn.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Records a sign-in or sign-out inside one transaction. It inserts or refreshes the
    ''' USERLOGINDETL row for this terminal IP, user and web session, then writes a Userlog entry.
    ''' It returns False on any error after rolling back, so either both writes happen or neither
    ''' does.
    ''' </summary>
    Private Function UpdateLoginInfo(ByVal UserCode As String, ByVal UserName As String, ByVal ModuleCode As String, Optional ByVal HoCode As String = "", Optional ByVal sType As String = "Login") As Boolean
        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim tn As OleDbTransaction
        Dim strSql As String = ""
        Dim rtnValue As Integer
        Dim sUserIp As String
        Dim nSession As Long

        sUserIp = dbConfig.GetClientIPAddress

        Try
            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            tn = cn.BeginTransaction
            cmd.Transaction = tn

            ' Without an HttpContext the session-tracking row is skipped and only the Userlog
            ' entry is written.
            If Not IsNothing(HttpContext.Current) Then
                ' A non-empty "HoCode" in the session overrides the HoCode argument.
                If (Not String.IsNullOrEmpty(HttpContext.Current.Session("HoCode"))) Then
                    HoCode = HttpContext.Current.Session("HoCode")
                End If

                ' The key is terminal IP, user code and ASP.NET session id. count(*) always
                ' returns one row, so rtnValue is 0 or the number of matching rows.
                strSql = "Select nvl(count(*),0) from USERLOGINDETL where ULC_TERMINAL=? and US_CODE=? and ULC_WEBSESSIONID='" & HttpContext.Current.Session.SessionID & "'"
                cmd.CommandText = strSql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", sUserIp & "")
                cmd.Parameters.AddWithValue("?", UserCode & "")
                rtnValue = cmd.ExecuteScalar

                ' No existing row means a new session: a fresh serial number is drawn and a row
                ' inserted. Otherwise the existing row is refreshed.
                If rtnValue = 0 Then
                    'Log User Login History
                    strSql = "Select SEQ_USERLOGIN.nextval from dual"
                    ' Parameters are cleared because this query has no placeholders and the
                    ' previous ones would otherwise still be attached.
                    cmd.CommandText = strSql
                    cmd.Parameters.Clear()
                    nSession = cmd.ExecuteScalar


                    strSql = " Insert into USERLOGINDETL (ULN_SLNO, ULD_LOGTIME, ULC_TERMINAL, US_CODE, ULD_LASTPINGTIME, MH_CODE, ULC_WEBSESSIONID, ULC_MODULE) "
                    ' The serial number and session id are written into the SQL text. The four "?"
                    ' values then bind in order to terminal, user code, hospital code and module.
                    strSql &= "values (" & nSession & ",sysdate,?,?,sysdate,?,'" & HttpContext.Current.Session.SessionID & "',?) "

                    cmd.CommandText = strSql
                    cmd.Parameters.AddWithValue("?", sUserIp & "")
                    cmd.Parameters.AddWithValue("?", UserCode & "")
                    cmd.Parameters.AddWithValue("?", HoCode & "")
                    cmd.Parameters.AddWithValue("?", ModuleCode & "")
                    cmd.ExecuteNonQuery()
                Else
                    ' Re-signing in on the same session sets ULC_FORCELOGOUT back to 'N', so a
                    ' session previously force-logged-out becomes live again.
                    strSql = "Update USERLOGINDETL set ULC_FORCELOGOUT='N',ULD_LOGTIME=sysdate, ULD_LASTPINGTIME=sysdate,ULC_MODULE=? where ULC_TERMINAL=? and US_CODE=? and ULC_WEBSESSIONID='" & HttpContext.Current.Session.SessionID & "'"
                    cmd.CommandText = strSql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", ModuleCode & "")
                    cmd.Parameters.AddWithValue("?", sUserIp & "")
                    cmd.Parameters.AddWithValue("?", UserCode & "")
                    cmd.ExecuteNonQuery()
                End If
            End If

            ' The Userlog text names the user and the activity. The terminal IP goes into
            ' SSERIALNO as the third positional value.
            If sType = "Login" Then
                strSql = " Insert into Userlog(MODULE, DDATE, NARRATION, ACTIVITY, US_CODE, CLOGNAME, SSERIALNO) "
                strSql &= "values('',sysdate,?, 'Login',?,'Login',?) "
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", "Login to HIS. User [" & UserName & "]")
                cmd.Parameters.AddWithValue("?", UserCode & "")
                cmd.Parameters.AddWithValue("?", sUserIp & "")
            ElseIf sType = "Logout" Then
                strSql = " Insert into Userlog(MODULE, DDATE, NARRATION, ACTIVITY, US_CODE, CLOGNAME, SSERIALNO) "
                strSql &= "values('',sysdate,?, 'Logout',?,'Logout',?) "
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", "Logout from HIS. User [" & UserName & "]")
                cmd.Parameters.AddWithValue("?", UserCode & "")
                cmd.Parameters.AddWithValue("?", sUserIp & "")
            End If

            ' Executes whichever Userlog insert was prepared above, inside the same transaction as
            ' the session-row change.
            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()

            tn.Commit()
            cn.Close()

            Return True

        Catch ex As Exception
            If tn IsNot Nothing Then tn.Rollback()
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            tn.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Heartbeat for the current web session. If the session's USERLOGINDETL row is still valid, it
    ''' updates the last ping time, hospital and module and returns True. If the row is flagged for
    ''' force logout or missing, it deletes the row, logs a logout and returns False. Errors also
    ''' return False.
    ''' </summary>
    Public Function UpdateLastPingTime(ByVal ModuleCode As String, ByVal UserCode As String) As Boolean
        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim tn As OleDbTransaction
        Dim cLoginDto As New UserProfileDto
        Dim dt As New DataTable
        Dim strSql As String = ""
        Dim ForceLogout As String = ""

        Try
            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            'Check if Session has been forced logout
            strSql = " Select nvl(ULC_FORCELOGOUT,'Y') ULC_FORCELOGOUT from USERLOGINDETL where ULC_WEBSESSIONID='" & HttpContext.Current.Session.SessionID & "' "
            ' The flag is read before the transaction starts. NVL turns a null flag into 'Y'.
            cmd.CommandText = strSql
            ForceLogout = cmd.ExecuteScalar()
            ' No row for this session makes ExecuteScalar return Nothing. It is then treated as
            ' forced out, so an unknown session also gets False.
            If String.IsNullOrEmpty(ForceLogout) Then
                ForceLogout = "Y"
            End If
            tn = cn.BeginTransaction
            cmd.Transaction = tn

            If ForceLogout <> "Y" Then
                'Not Forced logged out
                strSql = " Update USERLOGINDETL set ULD_LASTPINGTIME=sysdate,MH_CODE=?,ULC_MODULE='" & ModuleCode.Replace("'", "''") & "'  "
                ' MH_CODE comes from the session's "HoCode" through the single positional
                ' parameter, while the module is written into the text with quotes doubled.
                strSql &= "where ULC_WEBSESSIONID='" & HttpContext.Current.Session.SessionID & "' "
                cmd.CommandText = strSql
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
                cmd.ExecuteNonQuery()
            Else
                'Force logged out, so remove session from USERLOGINDETL and insert in USERLOG
                strSql = " delete from USERLOGINDETL "
                ' Deleting the row ends the session in the tracking table. The next ping finds no
                ' row and also returns False.
                strSql &= "where ULC_WEBSESSIONID='" & HttpContext.Current.Session.SessionID & "' "
                cmd.CommandText = strSql
                cmd.ExecuteNonQuery()

                strSql = " Insert into Userlog(MODULE, DDATE, NARRATION, ACTIVITY, US_CODE, CLOGNAME, SSERIALNO) "
                strSql &= "values('',sysdate,?, 'Logout',?,'Logout',?)"
                cmd.CommandText = strSql
                ' The user name and code come from the current session, and the terminal is the
                ' client IP from a new AppSettings.
                cmd.Parameters.AddWithValue("?", "Logout from HIS. User [" & HttpContext.Current.Session("UserName") & "]")
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode") & "")
                cmd.Parameters.AddWithValue("?", New AppSettings().GetClientIPAddress & "")
                cmd.ExecuteNonQuery()
            End If

            tn.Commit()
            cn.Close()

            ' The return value tells the caller whether the session is still allowed. False means
            ' it was force-logged-out, or an error occurred.
            If ForceLogout = "Y" Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            If tn IsNot Nothing Then tn.Rollback()
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            tn.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Ends the given web session by deleting its USERLOGINDETL row and writing a Logout entry,
    ''' both in one transaction. The Userlog row takes its user name, user code and IP from the
    ''' calling request's session, not from the deleted row.
    ''' </summary>
    Public Function LogoutCurrentSession(ByVal SessionId As String) As Boolean
        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim tn As OleDbTransaction
        Dim cLoginDto As New UserProfileDto
        Dim dt As New DataTable
        Dim strSql As String = ""

        Try
            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            tn = cn.BeginTransaction
            cmd.Transaction = tn

            'Delete and insert into USERLOG
            strSql = " Delete from USERLOGINDETL "
            ' The parameter added here stays attached until the Clear below, which is why the
            ' Userlog insert starts from an empty parameter list.
            strSql &= "where ULC_WEBSESSIONID=? "
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", SessionId & "")
            cmd.ExecuteNonQuery()

            strSql = " Insert into Userlog(MODULE, DDATE, NARRATION, ACTIVITY, US_CODE, CLOGNAME, SSERIALNO) "
            strSql &= "values('',sysdate,?, 'Logout',?,'Logout',?)"
            cmd.CommandText = strSql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", "Logout from HIS. User [" & HttpContext.Current.Session("UserName") & "]")
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode") & "")
            cmd.Parameters.AddWithValue("?", New AppSettings().GetClientIPAddress & "")
            cmd.ExecuteNonQuery()


            tn.Commit()
            cn.Close()
            Return True

        Catch ex As Exception
            If tn IsNot Nothing Then tn.Rollback()
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            tn.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Only sets ULC_FORCELOGOUT to 'Y' for the session. The row is removed and the logout logged
    ''' later, when that session's next UpdateLastPingTime sees the flag.
    ''' </summary>
    Public Function ForceLogoutSession(ByVal SessionId As String) As Boolean
        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim tn As OleDbTransaction
        Dim cLoginDto As New UserProfileDto
        Dim dt As New DataTable
        Dim strSql As String = ""

        Try
            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            tn = cn.BeginTransaction
            cmd.Transaction = tn

            strSql = " Update USERLOGINDETL set ULC_FORCELOGOUT='Y' "
            strSql &= "where ULC_WEBSESSIONID=? "
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", SessionId & "")
            cmd.ExecuteNonQuery()

            tn.Commit()
            cn.Close()
            Return True

        Catch ex As Exception
            If tn IsNot Nothing Then tn.Rollback()
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            tn.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Flags every tracked session of the user except the caller's own session id. Each flagged
    ''' session ends at its next UpdateLastPingTime.
    ''' </summary>
    Public Function ForceLogoutAllOtherSessions(ByVal UserCode As String) As Boolean
        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim tn As OleDbTransaction
        Dim cLoginDto As New UserProfileDto
        Dim dt As New DataTable
        Dim strSql As String = ""

        Try
            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            tn = cn.BeginTransaction
            cmd.Transaction = tn

            strSql = " Update USERLOGINDETL set ULC_FORCELOGOUT='Y' "
            strSql &= "where ULC_WEBSESSIONID<>'" & HttpContext.Current.Session.SessionID & "' and Us_code=?"

            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", UserCode & "")
            cmd.ExecuteNonQuery()

            tn.Commit()
            cn.Close()
            Return True

        Catch ex As Exception
            If tn IsNot Nothing Then tn.Rollback()
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            tn.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists sessions still considered live, optionally for one user and optionally without the
    ''' caller's session. Each row has a CurrentSession column set to 'Y' only for the caller's
    ''' session id.
    ''' </summary>
    Public Function GetActiveLoginList(Optional ByVal UserCode As String = "", Optional ByVal ExludeCurrentSession As Boolean = True) As DataTable

        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim lst As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim strSql As String = ""

        Try
            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            strSql = " Select A.ULN_SLNO, A.ULD_LOGTIME, A.ULC_TERMINAL, A.US_CODE, A.ULD_LASTPINGTIME, A.MH_CODE, A.ULC_WEBSESSIONID, A.ULC_FORCELOGOUT, A.ULC_MODULE, "
            strSql &= "B.USC_NAME,C.MODL_NAME,D.MHC_DESC,Decode(A.ULC_WEBSESSIONID,'" & HttpContext.Current.Session.SessionID & "','Y','N') CurrentSession "
            strSql &= " from USERLOGINDETL A, Users B,mmdynmodule C,Multihospital D,Hospital E where A.US_CODE=B.Us_code and  "
            strSql &= "A.ULC_MODULE=C.SHT_NAME(+) "
            ' (sysdate - last ping) * 1440 gives minutes. With the default interval of 5, a ping
            ' 4.5 minutes ago gives trunc 4 < 5 and is listed, while 5.2 minutes gives 5 and is
            ' not. The inner join on MH_CODE drops sessions whose hospital code has no
            ' MULTIHOSPITAL row.
            strSql &= "and A.MH_CODE=D.MH_CODE and trunc((sysdate- A.ULD_LASTPINGTIME)*1440)<nvl(E.HON_USERLOGINVALIDITYINTERVAL,5) and A.ULC_FORCELOGOUT<>'Y'"

            If Not String.IsNullOrEmpty(UserCode) Then
                strSql &= "and A.US_CODE=? "
                ' This is the only positional parameter, and the session id exclusion below is
                ' written into the text, so the binding order cannot shift.
                cmd.Parameters.AddWithValue("?", UserCode)
            End If
            If ExludeCurrentSession Then
                strSql &= "and A.ULC_WEBSESSIONID<>'" & HttpContext.Current.Session.SessionID & "' "
            End If
            strSql &= " order by B.USC_NAME,A.ULD_LOGTIME "

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            cn.Close()
            Return dt
        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Shifts every character code by +10 when sMode is "E" and by -10 for any other mode, so "abc"
    ''' encodes to "klm" and "klm" decodes back to "abc". An empty string returns "". Stored
    ''' passwords go through "E" in ChangePassword and are compared after "D" at login.
    ''' </summary>
    Private Function Encript(ByVal sPassword As String, Optional ByVal sMode As String = "E") As String
        Dim i As Integer
        Dim sCipher As String
        sCipher = ""
        For i = 1 To Len(sPassword)
            If sMode = "E" Then
                sCipher = sCipher & Chr(Asc(Mid(sPassword, i, 1)) + 10)
            Else
                sCipher = sCipher & Chr(Asc(Mid(sPassword, i, 1)) - 10)
            End If
        Next i
        Encript = sCipher
    End Function

    ''' <summary>
    ''' Applies the same +10 shift as Encript in mode "E", over the first Len(Trim(StrPass))
    ''' characters of StrPass.
    ''' </summary>
    Public Function EncriptPass(ByVal StrPass As String) As String
        Dim i As Integer
        Dim strLen As Integer
        Dim result As String = ""
        strLen = Len(Trim(StrPass))
        For i = 1 To strLen
            result = result & Chr(Asc(Mid(StrPass, i, 1)) + 10)
        Next i
        Return result
    End Function

    ''' <summary>
    ''' Returns Add/Edit/Print/Delete/Process rights for one access option. For the "WP" module it
    ''' uses WEBRIGHTS when the user's WP menu contains the option. In every other case it falls
    ''' back to the "OP" rows in RIGHTS. If no row comes back, all five rights are False.
    ''' </summary>
    Public Function GetUserRights(ByVal UserCode As String, ByVal ModuleCode As String, ByVal AccessOption As String, ByVal MhCode As String) As UserRightsDto
        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim thisUserRights As New UserRightsDto
        Dim dr As OleDbDataReader
        Dim strSql As String = ""

        Try

            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn


            If ModuleCode = "WP" Then
                'Getting whether the user has access to this option
                strSql = "SELECT USC_NAME FROM USERS WHERE US_CODE=?"
                cmd.CommandText = strSql
                cmd.Parameters.AddWithValue("?", UserCode & "")
                Dim UserName As Object = cmd.ExecuteScalar()
                ' Cleared so that the name lookup's parameter does not stay bound ahead of the
                ' rights query's placeholders.
                cmd.Parameters.Clear()
                Dim DtWPAccess As DataTable
                Dim dal As New MenuDAL
                Dim CntWPAccess As Integer
                DtWPAccess = dal.GetUserMenuData(MhCode, UserCode, UserName, "WP", "E", "PM")
                If DtWPAccess.Rows.Count > 0 Then
                    ' The access option is written into a DataTable.Select filter on
                    ' CMENU_UNIQUEID. A count above zero means the WP menu offers this option.
                    CntWPAccess = DtWPAccess.Select("[CMENU_UNIQUEID]='" & AccessOption & "'").Count
                    If CntWPAccess > 0 Then
                        ' WEBRIGHTS stores rights as 1/0 and DECODE turns them into 'Y'/'N'. NVL
                        ' makes a missing value count as 0, so that right is 'N'.
                        strSql = " SELECT DECODE (NVL (WEBRIGHTS.NADD, 0),  1, 'Y',  0, 'N') RTC_ADD, "
                        strSql &= "       DECODE (NVL (WEBRIGHTS.NDELETE, 0),  1, 'Y',  0, 'N') RTC_DELETE, "
                        strSql &= "       DECODE (NVL (WEBRIGHTS.NEDIT, 0),  1, 'Y',  0, 'N') RTC_EDIT, "
                        strSql &= "       DECODE (NVL (WEBRIGHTS.NVIEW, 0),  1, 'Y',  0, 'N') RTC_PRINT, "
                        strSql &= "       DECODE (NVL (WEBRIGHTS.NPDF, 0),  1, 'Y',  0, 'N') RTC_PROCESS "
                        strSql &= "  FROM WEBRIGHTS, WEBMENU "
                        strSql &= " WHERE     WEBMENU.CMODULE = WEBRIGHTS.CMODULE(+) "
                        strSql &= "       AND WEBMENU.NSUBMENU_ID=WEBRIGHTS.NSUBMENU_ID "
                        strSql &= "       AND WEBMENU.CMODULE = ? "
                        cmd.Parameters.AddWithValue("?", ModuleCode.ToString)
                        strSql &= "       AND WEBMENU.CMENU_UNIQUEID = ? "
                        cmd.Parameters.AddWithValue("?", AccessOption.ToString)
                        ' Rights apply if they belong to the user's own group or to any group
                        ' assigned to the user for this hospital in USERCLINICS. Five positional
                        ' values are bound, in the order module, option, user, user, hospital.
                        strSql &= "       AND WEBRIGHTS.GRP_KEY IN (SELECT NVL (GRP_KEY, 99999) "
                        strSql &= "                                   FROM USERS "
                        strSql &= "                                  WHERE US_CODE = ? "
                        cmd.Parameters.AddWithValue("?", UserCode & "")
                        strSql &= "                                 UNION ALL "
                        strSql &= "                                 SELECT GRP_KEY "
                        strSql &= "                                   FROM USERCLINICS "
                        strSql &= "                                  WHERE US_CODE = ? AND MH_CODE = ?) "
                        cmd.Parameters.AddWithValue("?", UserCode & "")
                        cmd.Parameters.AddWithValue("?", MhCode & "")
                    Else
                        'WP Module does not the access option. Use 'OP' rights instead
                        ModuleCode = "OP"
                        'Getting whether the user has access to this option
                        strSql = " SELECT       RTC_ADD, "
                        ' The fallback reads the RIGHTS row for the user under module option "OP"
                        ' and this option description. The two UNION ALL blocks add an all-'Y' row
                        ' only for the two user names named in their WHERE clauses.
                        strSql &= "       RTC_EDIT, "
                        strSql &= "       NVL (RTC_PRINT, 'N') RTC_PRINT, "
                        strSql &= "       RTC_DELETE, "
                        strSql &= "       RTC_PROCESS "
                        strSql &= "  FROM RIGHTS, modules "
                        strSql &= " WHERE     modules.MO_CODE = RIGHTS.MO_CODE "
                        strSql &= "       AND US_CODE = ? "
                        cmd.Parameters.AddWithValue("?", UserCode & "")
                        strSql &= "       AND modules.MOC_OPTION = ? "
                        cmd.Parameters.AddWithValue("?", ModuleCode)
                        strSql &= "       AND modules.MOC_DESC = ? "
                        cmd.Parameters.AddWithValue("?", AccessOption & "")

                        strSql &= "UNION ALL "
                        strSql &= "SELECT 'Y' RTC_ADD, "
                        strSql &= "       'Y' RTC_EDIT, "
                        strSql &= "       'Y' RTC_PRINT, "
                        strSql &= "       'Y' RTC_DELETE, "
                        strSql &= "       'Y' RTC_PROCESS "
                        strSql &= "  FROM users "
                        strSql &= " WHERE US_CODE = ? AND USC_NAME = 'DSOFT' "
                        cmd.Parameters.AddWithValue("?", UserCode & "")

                        strSql &= "UNION ALL "
                        strSql &= "SELECT 'Y' RTC_ADD, "
                        strSql &= "       'Y' RTC_EDIT, "
                        strSql &= "       'Y' RTC_PRINT, "
                        strSql &= "       'Y' RTC_DELETE, "
                        strSql &= "       'Y' RTC_PROCESS "
                        strSql &= "  FROM users "
                        strSql &= " WHERE US_CODE = ? AND USC_NAME = 'SUPERVISOR' "
                        cmd.Parameters.AddWithValue("?", UserCode & "")
                    End If
                Else
                    'WP Module does not the access option. Use 'OP' rights instead
                    ModuleCode = "OP"
                    'Getting whether the user has access to this option
                    strSql = " SELECT       RTC_ADD, "
                    ' Same "OP" fallback as above, used when the user's WP menu data came back
                    ' empty.
                    strSql &= "       RTC_EDIT, "
                    strSql &= "       NVL (RTC_PRINT, 'N') RTC_PRINT, "
                    strSql &= "       RTC_DELETE, "
                    strSql &= "       RTC_PROCESS "
                    strSql &= "  FROM RIGHTS, modules "
                    strSql &= " WHERE     modules.MO_CODE = RIGHTS.MO_CODE "
                    strSql &= "       AND US_CODE = ? "
                    cmd.Parameters.AddWithValue("?", UserCode & "")
                    strSql &= "       AND modules.MOC_OPTION = ? "
                    cmd.Parameters.AddWithValue("?", ModuleCode)
                    strSql &= "       AND modules.MOC_DESC = ? "
                    cmd.Parameters.AddWithValue("?", AccessOption & "")

                    strSql &= "UNION ALL "
                    strSql &= "SELECT 'Y' RTC_ADD, "
                    strSql &= "       'Y' RTC_EDIT, "
                    strSql &= "       'Y' RTC_PRINT, "
                    strSql &= "       'Y' RTC_DELETE, "
                    strSql &= "       'Y' RTC_PROCESS "
                    strSql &= "  FROM users "
                    strSql &= " WHERE US_CODE = ? AND USC_NAME = 'DSOFT' "
                    cmd.Parameters.AddWithValue("?", UserCode & "")

                    strSql &= "UNION ALL "
                    strSql &= "SELECT 'Y' RTC_ADD, "
                    strSql &= "       'Y' RTC_EDIT, "
                    strSql &= "       'Y' RTC_PRINT, "
                    strSql &= "       'Y' RTC_DELETE, "
                    strSql &= "       'Y' RTC_PROCESS "
                    strSql &= "  FROM users "
                    strSql &= " WHERE US_CODE = ? AND USC_NAME = 'SUPERVISOR' "
                    cmd.Parameters.AddWithValue("?", UserCode & "")
                End If

            Else
                'Getting whether the user has access to this option
                ModuleCode = "OP"

                ' Non-WP modules are always checked against the "OP" option in RIGHTS, whatever
                ' module code was passed in.
                strSql = " SELECT       RTC_ADD, "
                strSql &= "       RTC_EDIT, "
                strSql &= "       NVL (RTC_PRINT, 'N') RTC_PRINT, "
                strSql &= "       RTC_DELETE, "
                strSql &= "       RTC_PROCESS "
                strSql &= "  FROM RIGHTS, modules "
                strSql &= " WHERE     modules.MO_CODE = RIGHTS.MO_CODE "
                strSql &= "       AND US_CODE = ? "
                cmd.Parameters.AddWithValue("?", UserCode & "")
                strSql &= "       AND modules.MOC_OPTION = ? "
                cmd.Parameters.AddWithValue("?", ModuleCode)
                strSql &= "       AND modules.MOC_DESC = ? "
                cmd.Parameters.AddWithValue("?", AccessOption & "")

                strSql &= "UNION ALL "
                strSql &= "SELECT 'Y' RTC_ADD, "
                strSql &= "       'Y' RTC_EDIT, "
                strSql &= "       'Y' RTC_PRINT, "
                strSql &= "       'Y' RTC_DELETE, "
                strSql &= "       'Y' RTC_PROCESS "
                strSql &= "  FROM users "
                strSql &= " WHERE US_CODE = ? AND USC_NAME = 'DSOFT' "
                cmd.Parameters.AddWithValue("?", UserCode & "")

                strSql &= "UNION ALL "
                strSql &= "SELECT 'Y' RTC_ADD, "
                strSql &= "       'Y' RTC_EDIT, "
                strSql &= "       'Y' RTC_PRINT, "
                strSql &= "       'Y' RTC_DELETE, "
                strSql &= "       'Y' RTC_PROCESS "
                strSql &= "  FROM users "
                strSql &= " WHERE US_CODE = ? AND USC_NAME = 'SUPERVISOR' "
                cmd.Parameters.AddWithValue("?", UserCode & "")
            End If


            cmd.CommandText = strSql
            ' When the union returns several rows, each pass overwrites the flags, so the last row
            ' read decides. A rights row of Y followed by an all-'Y' row gives all True, while an
            ' all-'Y' row followed by N for Add leaves Add False.
            dr = cmd.ExecuteReader()
            Using dr
                If dr.HasRows Then
                    While dr.Read()
                        thisUserRights.Add = IIf(dr("RTC_ADD") = "Y", True, False)
                        thisUserRights.Edit = IIf(dr("RTC_EDIT") = "Y", True, False)
                        thisUserRights.Print = IIf(dr("RTC_PRINT") = "Y", True, False)
                        thisUserRights.Delete = IIf(dr("RTC_DELETE") = "Y", True, False)
                        thisUserRights.Process = IIf(dr("RTC_PROCESS") = "Y", True, False)
                    End While
                Else
                    ' No matching row means no rights at all.
                    thisUserRights.Add = False
                    thisUserRights.Edit = False
                    thisUserRights.Print = False
                    thisUserRights.Delete = False
                    thisUserRights.Process = False
                End If
            End Using
            cn.Close()
            Return thisUserRights
        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The database message is kept in the text, but the original exception object is not
            ' attached.
            Throw New Exception("Error getting UserRights:" & ex.Message)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Stores the user's default module, and also the default hospital when one is given. An empty
    ''' HospitalCode leaves USC_DEFAULT_MHCODE untouched. These are the values ValidateUser and
    ''' GetUserProfile return as DefaultModule and DefaultHospital.
    ''' </summary>
    Public Function SetDefaultModule(ByVal UserCode As String, ByVal ModuleCode As String, Optional ByVal HospitalCode As String = "") As Boolean
        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim cLoginDto As New UserProfileDto
        Dim dt As New DataTable
        Dim strSql As String = ""

        Try
            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            If String.IsNullOrEmpty(HospitalCode) Then
                strSql = " UPDATE USERS SET USC_DEFAULT_MODULE=?" & " WHERE US_CODE=? "
                cmd.Parameters.AddWithValue("?", ModuleCode & "")
                cmd.Parameters.AddWithValue("?", UserCode & "")
            Else
                strSql = " UPDATE USERS SET USC_DEFAULT_MODULE=?,USC_DEFAULT_MHCODE=?" & " WHERE US_CODE=? "
                cmd.Parameters.AddWithValue("?", ModuleCode & "")
                cmd.Parameters.AddWithValue("?", HospitalCode)
                cmd.Parameters.AddWithValue("?", UserCode & "")
            End If

            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()

            cn.Close()
            Return True

        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Stores only the default hospital code. The row count is not checked, so an unknown user
    ''' still returns True.
    ''' </summary>
    Public Function SetDefaultHospital(ByVal UserCode As String, ByVal HospitalCode As String) As Boolean
        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim cLoginDto As New UserProfileDto
        Dim dt As New DataTable
        Dim strSql As String = ""

        Try
            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            strSql = " UPDATE USERS SET USC_DEFAULT_MHCODE=? WHERE US_CODE=? "
            cmd.Parameters.AddWithValue("?", HospitalCode & "")
            cmd.Parameters.AddWithValue("?", UserCode & "")

            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()

            cn.Close()
            Return True
        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    'Added for hospital Users - 20220512
    Public Function GetUsersByMenu(ByVal UserName As String, ByVal PassWord As String) As UserProfileDto
        ' Checks a user name and password against users whose group has WEBRIGHTS on the menu item
        ' 'INFUTRANS'. It returns a profile with only the code, name and stored password text. Any
        ' mismatch or missing right ends in "Invalid username and password combination".
        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim thisUserProfile As UserProfileDto
        Dim dt As DataTable = New DataTable()
        Dim isExists As Boolean = False

        thisUserProfile = New UserProfileDto
        Dim strSql As String = ""
        Try
            If UserName.Trim.Length = 0 Then Throw New Exception("Enter User Name")

            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strSql = "select *"

            strSql &= " from users ,webrights ,webmenu  "
            strSql &= " where users.grp_key = webrights.grp_key"
            strSql &= " and webrights.cmodule=webmenu.cmodule"
            strSql &= " and webrights.nsubmenu_id=webmenu.nsubmenu_id"
            strSql &= " and  webmenu.CMENU_UNIQUEID='INFUTRANS'"

            ' The join to the rights and menu tables can return several rows for one user, one per
            ' matching rights row. The loop below accepts the user if any active row matches.
            strSql &= " and upper(USERS.USC_NAME)='" & UserName.Trim.ToUpper.Replace("'", "''") & "' "

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)

            End Using
            Dim _password As String
            For Each row As DataRow In dt.Rows

                ' Inactive rows are skipped, so a user with status other than 'Y' can never pass
                ' this check.
                If row("USC_STATUS") = "Y" Then

                    If Not IsDBNull(row("USC_PASS")) Then
                        ' A null stored password decodes to "", so only an empty typed password
                        ' can match it.
                        _password = Encript(row("USC_PASS").ToString.Trim & "", "D")
                    Else
                        _password = ""
                    End If


                    ' The password comparison ignores case, and only the typed value is trimmed.
                    ' UserPassword below keeps the stored, still-shifted text rather than the
                    ' decoded one.
                    If row("USC_NAME").ToString.Trim.ToUpper = UserName.Trim.ToUpper And _password.ToUpper = PassWord.Trim.ToUpper Then

                        thisUserProfile.UserCode = row("US_CODE").ToString
                        thisUserProfile.UserName = row("USC_NAME").ToString
                        thisUserProfile.UserPassword = row("USC_PASS").ToString
                        isExists = True
                    End If

                End If
            Next

            If isExists = True Then
            Else
                Throw New Exception("Invalid username and password combination")

            End If
            cn.Close()
            Return thisUserProfile
        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the hospital-specific groups assigned to the user in USERCLINICS, with hospital
    ''' description and password expiry days (default 90). Rows are ordered by hospital description.
    ''' Errors return Nothing.
    ''' </summary>
    Public Function GetUserGroups(ByVal UserCode As String) As DataTable
        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim strSql As String = ""

        Try
            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()

            cmd.Connection = cn

            strSql += "SELECT "
            strSql += "  USERCLINICS.GRP_KEY, "
            strSql += "  USERCLINICS.MH_CODE, "
            strSql += "  MULTIHOSPITAL.MHC_DESC, "
            strSql += "  nvl(USER_GROUP.UGN_PWDEXPIRYDAYS,90) UGN_PWDEXPIRYDAYS "
            strSql += "FROM "
            strSql += "  USERCLINICS, "
            strSql += "  MULTIHOSPITAL,USER_GROUP "
            strSql += "WHERE "
            strSql += "  MULTIHOSPITAL.MH_CODE(+) = USERCLINICS.MH_CODE "
            strSql += "  AND USERCLINICS.GRP_KEY = USER_GROUP.GRP_KEY "
            strSql += "  AND US_CODE   = ? "
            cmd.Parameters.AddWithValue("?", UserCode & "")
            ' A null STATUS or hospital status counts as 'Y'. With the (+) join, an assignment
            ' whose hospital code has no MULTIHOSPITAL row is still kept.
            strSql += "  AND NVL(STATUS,'Y')    = 'Y' AND nvl(MULTIHOSPITAL.MHC_STATUS,'Y')='Y' order by MULTIHOSPITAL.MHC_DESC"

            cmd.CommandText = strSql
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            cn.Close()

            Return dt
        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the default doctor code for the user and hospital from DEFAULTUSER_CLINIC. When no
    ''' row exists, ExecuteScalar gives Nothing, which is returned as is. Errors also return
    ''' Nothing.
    ''' </summary>
    Public Function GetDefaultDoctor(ByVal _usCode As String, ByVal _MhCode As String) As String
        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim strSql As String = ""

        Try
            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            strSql = "Select do_code from DEFAULTUSER_CLINIC where us_code=? and MH_CODE=?"
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", _usCode & "")
            cmd.Parameters.AddWithValue("?", _MhCode & "")
            Dim nRet As String = cmd.ExecuteScalar
            cn.Close()
            Return nRet

        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the user's row joined to NURSE through usc_nursecode. It is an inner join, so a user
    ''' without a linked nurse gives an empty table rather than Nothing.
    ''' </summary>
    Public Function GetNurseUserbyUsCode(ByVal UsCode As String) As DataTable

        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim strSql As String = ""

        Try
            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            strSql = "SELECT A.US_CODE UserCode, A.USC_NAME UserName, A.USC_ALIAS UserShortName, A.DS_CODE UserDesigCode,  "
            strSql &= " (CASE A.USC_STATUS WHEN 'Y' THEN 'Yes' ELSE 'NO' END) Active,"
            strSql &= " N.NR_NAME NurseName,N.NR_SLNO NurseCode "
            strSql &= " FROM USERS A, NURSE N WHERE " & " A.usc_nursecode = N.NR_SLNO "
            strSql &= " And A.US_CODE =? "
            cmd.Parameters.AddWithValue("?", UsCode & "")

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            cn.Close()
            Return dt
        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Looks up a doctor's name by code. Appending "" makes a missing row come back as "" instead
    ''' of Nothing, while an error returns Nothing.
    ''' </summary>
    Public Function GetLoginDoctorName(ByVal DoCode As String) As String
        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim strSql As String = ""

        Try
            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            strSql = "Select doc_name from Doctor where do_code=?"
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", DoCode & "")
            Dim nRet As String = cmd.ExecuteScalar & ""
            cn.Close()
            Return nRet

        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Like the WEBRIGHTS branch of GetUserRights, but without the menu check or the "OP" fallback.
    ''' Sessions whose "UserName" is one of the two listed names get every right without a database
    ''' call.
    ''' </summary>
    Public Function GetUserRightsByUniqueid(ByVal UserCode As String, ByVal ModuleCode As String, ByVal AccessOption As String, ByVal MhCode As String) As UserRightsDto
        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim thisUserRights As New UserRightsDto
        Dim dr As OleDbDataReader
        Dim strSql As String = ""

        Try
            cmd.Connection = cn

            If HttpContext.Current.Session("UserName") = "DSOFT" Or HttpContext.Current.Session("UserName") = "SUPERVISOR" Then
                thisUserRights.Add = True
                thisUserRights.Edit = True
                thisUserRights.Print = True
                thisUserRights.Delete = True
                thisUserRights.Process = True
            Else
                ' The connection is opened only in this branch. Disposing it in Finally when it
                ' was never opened is allowed.
                cn.ConnectionString = dbConfig.GetConnectionString()
                cn.Open()

                'Getting whether the user has access to this option
                strSql = " SELECT DECODE (NVL (WEBRIGHTS.NADD, 0),  1, 'Y',  0, 'N') RTC_ADD, "
                strSql &= "       DECODE (NVL (WEBRIGHTS.NDELETE, 0),  1, 'Y',  0, 'N') RTC_DELETE, "
                strSql &= "       DECODE (NVL (WEBRIGHTS.NEDIT, 0),  1, 'Y',  0, 'N') RTC_EDIT, "
                strSql &= "       DECODE (NVL (WEBRIGHTS.NVIEW, 0),  1, 'Y',  0, 'N') RTC_PRINT, "
                strSql &= "       DECODE (NVL (WEBRIGHTS.NPDF, 0),  1, 'Y',  0, 'N') RTC_PROCESS "
                strSql &= "  FROM WEBRIGHTS, WEBMENU "
                strSql &= " WHERE     WEBMENU.CMODULE = WEBRIGHTS.CMODULE(+) "
                strSql &= "       AND WEBMENU.NSUBMENU_ID=WEBRIGHTS.NSUBMENU_ID "
                strSql &= "       AND WEBMENU.CMODULE = ? "
                cmd.Parameters.AddWithValue("?", ModuleCode.ToString)
                strSql &= "       AND WEBMENU.CMENU_UNIQUEID = ? "
                cmd.Parameters.AddWithValue("?", AccessOption.ToString)
                strSql &= "       AND WEBRIGHTS.GRP_KEY IN (SELECT NVL (GRP_KEY, 99999) "
                strSql &= "                                   FROM USERS "
                strSql &= "                                  WHERE US_CODE = ? "
                cmd.Parameters.AddWithValue("?", UserCode & "")
                strSql &= "                                 UNION ALL "
                strSql &= "                                 SELECT GRP_KEY "
                strSql &= "                                   FROM USERCLINICS "
                strSql &= "                                  WHERE US_CODE = ? AND MH_CODE = ?) "
                cmd.Parameters.AddWithValue("?", UserCode & "")
                cmd.Parameters.AddWithValue("?", MhCode & "")

                cmd.CommandText = strSql
                dr = cmd.ExecuteReader()
                Using dr
                    If dr.HasRows Then
                        While dr.Read()
                            ' Reads by position, and the SELECT order is ADD, DELETE, EDIT, PRINT,
                            ' PROCESS. Index 1 is therefore Delete and index 2 Edit. Reordering
                            ' the query columns requires changing these indexes.
                            thisUserRights.Add = IIf(dr.GetValue(0) = "Y", True, False)
                            thisUserRights.Edit = IIf(dr.GetValue(2) = "Y", True, False)
                            thisUserRights.Print = IIf(dr.GetValue(3) = "Y", True, False)
                            thisUserRights.Delete = IIf(dr.GetValue(1) = "Y", True, False)
                            thisUserRights.Process = IIf(dr.GetValue(4) = "Y", True, False)
                        End While
                    Else
                        thisUserRights.Add = False
                        thisUserRights.Edit = False
                        thisUserRights.Print = False
                        thisUserRights.Delete = False
                        thisUserRights.Process = False
                    End If
                End Using
                cn.Close()
            End If
            Return thisUserRights
        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Error getting UserRights:" & ex.Message)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the user's Bill_User flag. NVL makes a null value "N", a missing user gives ""
    ''' because of the appended "", and an error returns Nothing.
    ''' </summary>
    Public Function GetUserDetails(ByVal usCode As String) As String
        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim strSql As String = ""

        Try
            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            strSql = "Select Nvl(Bill_User,'N') Bill_User From Users Where Us_Code = ?"

            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", usCode & "")
            Dim nRet As String = cmd.ExecuteScalar & ""

            cn.Close()
            Return nRet

        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the psc_defportaluscode column of every PORTALSETTINGS row as a DataTable, or
    ''' Nothing on error.
    ''' </summary>
    Public Function Getusercode() As DataTable

        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim strSql As String = ""

        Try
            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            strSql += "select psc_defportaluscode FROM PORTALSETTINGS"

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            cn.Close()
            Return dt
        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Sets the password-reset reminder date to midnight today plus nRemindays, so 7 on any day
    ''' gives midnight seven days later. ValidateUser returns this value as RemindPwdResetDate. The
    ''' day count is written into the SQL text, and the user code is bound as the only parameter.
    ''' </summary>
    Public Function SaveResetPwdReminder(ByVal nRemindays As Integer, ByVal usCode As String) As Boolean
        Dim dbConfig As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim strSql As String = ""

        Try
            cn.ConnectionString = dbConfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            strSql = "Update Users Set USD_PWDRESETDATE=trunc(sysdate)+" & nRemindays & ""
            strSql = strSql & " Where US_CODE=?"
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", usCode & "")
            cmd.ExecuteNonQuery()
            cn.Close()

            Return True

        Catch ex As Exception
            dbConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

End Class
