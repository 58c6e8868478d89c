' Reads and checks the CRM agent login and loads the lookup lists for the CRM screens, using
' Oracle SQL (NVL, the (+) outer join, INITCAP) over OLE DB. ValidateUser reads a strong-password
' flag, loads the active, agent-mapped user row into a UserProfileDto, decodes its stored password
' with Encript and compares it with the typed one. Each list method runs one SELECT and loads the
' rows into a DataTable through the shared connection and command fields. Because each of these
' methods disposes both fields in its Finally, each one sets the connection string and opens the
' connection again at its start. Every failure is logged through AppSettings and rethrown as a
' plain Exception that keeps only the message.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.Security.AccessControl
Imports System.IO

Partial Public Class CrmDAL

    ''' <summary>
    ''' Supplies the connection string that every method opens with, and the SaveTextToFile logger
    ''' used in every Catch.
    ''' </summary>
    Private _appSetting As New AppSettings
    ''' <summary>
    ''' Shared by all list methods here and in the other part of this class: each sets its
    ''' connection string, opens it, and disposes it in Finally.
    ''' </summary>
    Private _sqlCon As New OleDbConnection
    Private _oleDbTrans As OleDbTransaction
    ''' <summary>
    ''' Shared command bound to _sqlCon. Its CommandText and parameters are overwritten by each call
    ''' that uses it.
    ''' </summary>
    Private _OleDbCommand As New OleDbCommand
    Private _genFun As New ClassDbFunctions

    Public Function ValidateUser(ByVal UserName As String, ByVal Password As String) As UserProfileDto

        ' These locals shadow the fields, so login uses its own connection and command and never
        ' touches the shared ones.
        Dim _appSetting As New AppSettings
        Dim connection As New OleDbConnection
        Dim command As New OleDbCommand
        Dim UserProfileDto As New UserProfileDto
        Dim sqlQuery As String = ""

        Try

            ' An empty or all-space name is rejected before any database work. A Nothing name
            ' fails at Trim and ends in the same Catch.
            If UserName.Trim().Length = 0 Then Throw New Exception("Enter User Name")

            connection.ConnectionString = _appSetting.GetConnectionString()
            connection.Open()
            command.Connection = connection
            ' NVL maps a null flag to 'N'. If the table holds several rows, ExecuteScalar returns
            ' only the first row's value.
            command.CommandText = "Select  NVL(HOC_STRONGPWD,'N') HOC_STRONGPWD FROM HOSPITAL "
            ' Concatenating with "" turns a Nothing result (no row) into "", and an empty flag is
            ' treated like 'N' at the password check.
            Dim StrongPwd As String = command.ExecuteScalar & ""

            sqlQuery = "SELECT DISTINCT(A.US_CODE), A.USC_NAME, A.USC_ALIAS,A.DS_CODE, A.USC_EMAIL, A.USC_MOBILENO, USC_PASS,  A.USC_STATUS, A.GRP_KEY,  A.LAST_EDDATE,B.DSG_NAME,A.DO_CODE,A.USC_REALNAME,A.USC_DEFAULT_MODULE,A.USC_DEFAULT_MHCODE "
            ' The name match ignores case and surrounding spaces, and single quotes are doubled as
            ' SQL literal syntax requires. The inner join to CRMAGENTMAPPING means a user with no
            ' agent mapping is not found. The (+) keeps users with no designation.
            sqlQuery += "  FROM USERS A,designation B,CRMAGENTMAPPING C where A.US_CODE=C.US_CODE AND A.DS_CODE=B.DS_CODE(+) AND upper(USC_NAME)='" & UserName.Trim().ToUpper().Replace("'", "''") & "' and USC_STATUS='Y'"

            command.CommandText = sqlQuery
            Using reader As OleDbDataReader = command.ExecuteReader()
                If (reader.HasRows) Then
                    ' If several rows come back, each one overwrites the DTO and is checked in
                    ' turn, so the last row's values are returned.
                    While reader.Read
                        UserProfileDto.UserCode = reader.GetString(0)
                        UserProfileDto.UserName = reader.GetString(1).Trim()
                        UserProfileDto.UserShortName = reader.GetString(2)
                        ' IIf evaluates both branches before choosing, so GetValue is called even
                        ' on null columns. It returns DBNull there, which is never used.
                        UserProfileDto.UserDesigCode = IIf(reader.IsDBNull(3), "", reader.GetValue(3))
                        UserProfileDto.UserEmail = IIf(reader.IsDBNull(4), "", reader.GetValue(4).ToString().Trim())
                        UserProfileDto.UserMobileNo = IIf(reader.IsDBNull(5), "", reader.GetValue(5).ToString().Trim())
                        ' A null password becomes "". Otherwise the stored text is decoded by
                        ' shifting each character code down by 10.
                        UserProfileDto.UserPassword = IIf(reader.IsDBNull(6), "", Encript(reader.GetValue(6).ToString().Trim() & "", "D"))
                        ' A null status counts as "Y". The WHERE keeps only USC_STATUS='Y', so
                        ' every returned user gets Active = True.
                        UserProfileDto.Active = IIf(IIf(reader.IsDBNull(7), "Y", reader.GetValue(7)) = "Y", True, False)
                        UserProfileDto.GroupCode = IIf(reader.IsDBNull(8), 0, reader.GetValue(8))
                        ' A null edit date becomes DateTime.MinValue, i.e. tick 0.
                        UserProfileDto.EditDate = IIf(reader.IsDBNull(9), New DateTime(0), reader.GetValue(9))
                        UserProfileDto.UserDesignation = IIf(reader.IsDBNull(10), "", reader.GetValue(10))
                        UserProfileDto.DoctorCode = IIf(reader.IsDBNull(11), "", reader.GetValue(11))
                        UserProfileDto.UserRealName = IIf(reader.IsDBNull(12), "", reader.GetValue(12))
                        UserProfileDto.DefaultModule = IIf(reader.IsDBNull(13), "", reader.GetValue(13))
                        UserProfileDto.DefaultHospital = IIf(reader.IsDBNull(14), "", reader.GetValue(14))
                        UserProfileDto.DefaultHospital = IIf(reader.IsDBNull(14), "", reader.GetValue(14))

                        ' The third argument is ignoreCase, so the comparison is case-sensitive
                        ' only when the flag is 'Y'. Example: stored "Abc" and typed "abc" pass
                        ' with flag 'N' and fail with 'Y'. Only the stored side is trimmed.
                        If String.Compare(UserProfileDto.UserPassword.Trim(), Password, StrongPwd <> "Y") <> 0 Then Throw New Exception("Invalid Password")

                    End While
                Else
                    ' Reached for an unknown name, an inactive user, or a user with no agent
                    ' mapping, and the message is the same for all three.
                    Throw New Exception("Invalid User")
                End If
            End Using

            connection.Close()
            Return UserProfileDto

        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so this must run inside an ASP.NET
            ' request. The rethrow keeps only the message, and the original type and stack trace
            ' reach only the log.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            command.Dispose()                                       ' FINALLY THIS BLOCK EXECUTES ANY WAY        
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Shifts every character code by +10 in mode "E" and by -10 in any other mode, one character
    ''' at a time. Example: "A" (65) becomes "K" (75) when encoded and returns to "A" when decoded.
    ''' An empty input gives "".
    ''' </summary>
    Private Function Encript(ByVal sPassword As String, Optional ByVal sMode As String = "E") As String
        Dim counter As Integer
        Dim sNewPass As String = ""

        For counter = 1 To Len(sPassword)
            If sMode = "E" Then
                sNewPass = sNewPass + Chr(Asc(Mid(sPassword, counter, 1)) + 10)
            Else
                sNewPass = sNewPass + Chr(Asc(Mid(sPassword, counter, 1)) - 10)
            End If
        Next

        Encript = sNewPass

    End Function

    Public Function GetSubGroups() As DataTable
        Dim sqlQuery As String = ""
        Dim dt As New DataTable

        Try
            ' The connection string is reassigned before Open on every call, because the previous
            ' call disposed the connection in its Finally.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            sqlQuery = "SELECT SG_CODE,initcap(SGC_DESC) SGC_DESC,initcap(SGC_DESCINFO) SGC_DESCINFO,SGC_STATUS, "
            ' The correlated subquery counts mapping rows per sub-group, so a sub-group with no
            ' agents gets 0 rather than dropping out. There is no status filter, so inactive
            ' sub-groups are listed too.
            sqlQuery &= "(select count(US_CODE) fROM CRMAGENTMAPPING WHERE CRMAGENTMAPPING.SG_CODE=FBSUBGROUP.SG_CODE) AGENTSCOUNT "
            sqlQuery &= "FROM FBSUBGROUP "


            _OleDbCommand.CommandText = sqlQuery
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                ' DataTable column names come from the SQL aliases, e.g. AGENTSCOUNT.
                dt.Load(reader)
            End Using


            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()                                       ' FINALLY THIS BLOCK EXECUTES ANY WAY        
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetGroups() As DataTable
        Dim sqlQuery As String = ""
        Dim dt As New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' Only active groups are returned, and with no ORDER BY their order is not fixed.
            sqlQuery = "SELECT GR_CODE,initcap(GRC_DESC) GRC_DESC FROM FBGROUP WHERE GRC_STATUS='Y' "

            _OleDbCommand.CommandText = sqlQuery
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(reader)
            End Using


            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()                                       ' FINALLY THIS BLOCK EXECUTES ANY WAY        
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetMappedAgents(Optional ByVal SGCODE As Integer = 0) As DataTable
        Dim sqlQuery As String = ""
        Dim dt As New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            sqlQuery = "SELECT USERS.US_CODE AgentCode,initcap(USC_NAME) AgentName,CRMAGENTMAPPING.SG_CODE FROM USERS,CRMAGENTMAPPING "
            sqlQuery &= "WHERE USC_STATUS='Y' AND CRMAGENTMAPPING.US_CODE=USERS.US_CODE "
            ' An SGCODE of 0 means no filter, so mappings from every sub-group are listed. An
            ' agent mapped to two sub-groups then appears twice. The Integer is written into the
            ' SQL as digits.
            If (SGCODE <> 0) Then
                sqlQuery &= " AND  CRMAGENTMAPPING.SG_CODE=" & SGCODE & ""
            End If
            ' The sort uses the INITCAP alias, so names sort by their capitalised form.
            sqlQuery &= " ORDER By AgentName"

            _OleDbCommand.CommandText = sqlQuery
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(reader)
            End Using

            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()                                       ' FINALLY THIS BLOCK EXECUTES ANY WAY        
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetMappedissues(Optional ByVal SGCODE As Integer = 0) As DataTable
        Dim sqlQuery As String = ""
        Dim dt As New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            sqlQuery = "SELECT CRMISSUEMAPPING.PFOP_SLNO FROM CRMISSUEMAPPING "
            ' Without a non-zero SGCODE no WHERE is added, and issues mapped to all sub-groups
            ' come back in one column.
            If (SGCODE <> 0) Then
                sqlQuery &= "WHERE  "
                sqlQuery &= "  CRMISSUEMAPPING.SG_CODE=" & SGCODE & ""
            End If

            _OleDbCommand.CommandText = sqlQuery
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(reader)
            End Using


            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()                                       ' FINALLY THIS BLOCK EXECUTES ANY WAY        
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetEscaltionAgents(Optional ByVal SGCODE As Integer = 0) As DataTable
        Dim sqlQuery As String = ""
        Dim dt As New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            sqlQuery = "SELECT CRMSLAESCALATION.US_CODE AgentCode,initcap(USERS.USC_NAME) AgentName,CRMSLAESCALATION.SG_CODE,CRMSLAESCALATION.CSC_TYPE  FROM USERS,CRMSLAESCALATION"
            ' Only escalation rows whose user is active are kept. CSC_TYPE is returned as stored,
            ' and the rows have no fixed order.
            sqlQuery &= " WHERE  USC_STATUS='Y' AND CRMSLAESCALATION.US_CODE=USERS.US_CODE  "
            If (SGCODE <> 0) Then
                sqlQuery &= " AND  CRMSLAESCALATION.SG_CODE=" & SGCODE & ""
            End If


            _OleDbCommand.CommandText = sqlQuery
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(reader)
            End Using


            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()                                       ' FINALLY THIS BLOCK EXECUTES ANY WAY        
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetAgents(Optional ByVal SearchVal As String = "") As DataTable
        Dim sqlQuery As String = ""
        Dim dt As New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            sqlQuery = "SELECT USERS.US_CODE,initcap(USC_NAME) USC_NAME FROM USERS WHERE USC_STATUS='Y' "

            ' In Visual Basic a Nothing string equals "", so Nothing also lists every active user.
            If (SearchVal <> "") Then
                ' Matching is a case-insensitive substring test. Example: "ra" matches any name
                ' containing "RA" in any case.
                sqlQuery &= " AND (UPPER(USC_NAME) LIKE '%" & SearchVal.ToUpper().Replace("'", "''") & "%') "

            End If
            sqlQuery &= " ORDER By USC_NAME"
            _OleDbCommand.CommandText = sqlQuery
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(reader)
            End Using


            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()                                       ' FINALLY THIS BLOCK EXECUTES ANY WAY        
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function Getissue() As DataTable
        Dim sqlQuery As String = ""
        Dim dt As New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' Only active options are returned, sorted by option text.
            sqlQuery = "SELECT PFOP_SLNO,initcap(PFC_OPTION) PFC_OPTION FROM PFOPTIONS WHERE PFC_STATUS='Y' ORDER By PFC_OPTION"

            _OleDbCommand.CommandText = sqlQuery
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(reader)
            End Using


            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()                                       ' FINALLY THIS BLOCK EXECUTES ANY WAY        
            _sqlCon.Dispose()
        End Try
    End Function

End Class
