' Stores and reads hospital FTP settings, file attachments for records in other modules, and chat
' data, all through an OleDb connection to an Oracle database. Each method opens its own
' connection, runs its SQL and disposes the command and connection in Finally, logging any
' exception through AppSettings.SaveTextToFile instead of throwing it. The save and delete
' attachment methods share one transaction across the COMMONFILES change, the module's attachment
' flag and an APPLOG audit row, so all three commit or roll back together. New serial numbers for
' COMMONFILES and USERCHATDETL come from MAX+1 under an exclusive table lock held until commit.
' Chat messages saved by SaveChatHistory are later marked viewed by it, and LoadOfflineChat
' returns only messages not yet marked.
Imports Cylaza.Sysatro.CAS.Core
Imports System
Imports System.Text
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Web

Partial Public Class SettingsDAL

    ''' <summary>
    ''' Returns a HospitalSettingsDto filled from the FTP image path, FTP user name, FTP password
    ''' and web image path columns of HOSPITAL, or Nothing if the query fails.
    ''' </summary>
    Public Function GetFtpSettings() As Core.HospitalSettingsDto

        Dim appset As New AppSettings
        Dim objHospitalSettingDto As New Core.HospitalSettingsDto
        Dim sbSQL As String = ""

        Dim con As New System.Data.OleDb.OleDbConnection
        Dim com As New System.Data.OleDb.OleDbCommand


        Try
            con.ConnectionString = appset.GetConnectionString()
            con.Open()

            ' Also stores the clinical user on sClinicalUser as a side effect; nothing else in
            ' this method reads it.
            sClinicalUser = appset.GetClinicalUser()
            com.Connection = con
            sbSQL = " SELECT A.HOC_FTP_IMAGEPATH, "
            sbSQL = sbSQL & "       A.HOC_FTP_USERNAME, "
            sbSQL = sbSQL & "       A.HOC_FTP_PASSWORD, "
            sbSQL = sbSQL & "       A.HOC_WEB_IMAGEPATH "
            sbSQL = sbSQL & "  FROM HOSPITAL A"

            com.CommandText = sbSQL
            Using odrSettings = com.ExecuteReader
                ' The query has no WHERE or ORDER BY, so every HOSPITAL row is read and each one
                ' overwrites the DTO fields; with several rows the last row read wins for each
                ' non-null column.
                While odrSettings.Read

                    ' A NULL column skips the assignment, leaving that DTO property at its default
                    ' value rather than an empty string.
                    If Not (odrSettings.IsDBNull(0)) Then
                        objHospitalSettingDto.FtpImagePath = odrSettings.GetString(0)
                    End If
                    If Not (odrSettings.IsDBNull(1)) Then
                        objHospitalSettingDto.FtpUserName = odrSettings.GetString(1)
                    End If
                    If Not (odrSettings.IsDBNull(2)) Then
                        objHospitalSettingDto.FtpPassword = odrSettings.GetString(2)
                    End If
                    If Not (odrSettings.IsDBNull(3)) Then
                        objHospitalSettingDto.WebImagePath = odrSettings.GetString(3)
                    End If


                End While
            End Using
            con.Close()
            Return objHospitalSettingDto

        Catch ex As Exception
            ' The log text joins the declaring type name, method name, exception message and the
            ' current request's raw URL, and the exception itself is passed along.
            appset.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")

            ' Callers get Nothing, not a partly filled DTO, when the read fails.
            Return Nothing
        Finally
            com.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Records one attachment row in COMMONFILES, sets the owning GRN or CRCOLL record's attachment
    ''' flag and writes an APPLOG entry, all in one transaction; returns True after commit and False
    ''' after a logged rollback.
    ''' </summary>
    Public Function SaveCommonAttachment(ModuleSlno As String, Filename As String, Ftpfilename As String, ModuleType As String, Uscode As String, Hocode As String) As Boolean
        Dim appset As New AppSettings
        Dim dt As New DataTable
        Dim CflSlno As Integer

        Dim odrDupCheck As OleDbDataReader
        Dim con As New System.Data.OleDb.OleDbConnection
        Dim com As New System.Data.OleDb.OleDbCommand
        Dim trans As OleDbTransaction

        Dim sbSQL As String = ""

        ' Opening the connection and starting the transaction sit outside the Try, so a failure
        ' here reaches the caller as an exception instead of a False result.
        con.ConnectionString = appset.GetConnectionString()
        con.Open()
        '-----------Begin transaction------------
        com.Connection = con
        trans = con.BeginTransaction()
        com.Transaction = trans

        Try


            ' The exclusive lock lasts until Commit or Rollback, so two concurrent saves cannot
            ' read the same MAX and insert duplicate serials.
            sbSQL = "LOCK TABLE COMMONFILES IN EXCLUSIVE MODE"
            com.CommandText = sbSQL
            com.ExecuteNonQuery()
            ' NVL covers an empty table: no rows gives NVL(NULL,0)+1 = 1, while rows numbered up
            ' to 41 give 42.
            sbSQL = "select NVL(MAX(CFN_SLNO),0)+1 from COMMONFILES"
            com.CommandText = sbSQL
            CflSlno = com.ExecuteScalar

            sbSQL = "INSERT INTO COMMONFILES "
            sbSQL &= "  ( "
            sbSQL &= "    CFN_SLNO, "
            sbSQL &= "    CFC_FILENAME, "
            sbSQL &= "    CFD_DOCDATE, "
            sbSQL &= "    CFC_MODULESLNO, "
            sbSQL &= "    CFC_MODULECODE, "
            sbSQL &= "    CFC_FTPFILENAME, "
            sbSQL &= "    MH_CODE, "
            sbSQL &= "    US_CODE,"
            sbSQL &= "    CFD_EDDATE "
            sbSQL &= "  ) "
            sbSQL &= "  VALUES "
            sbSQL &= "  ( "
            ' The serial is written as a quoted literal; because CflSlno is an Integer the text
            ' holds only digits and Oracle converts it back to a number.
            sbSQL &= " '" & CflSlno & "' , "
            sbSQL &= " ? , "
            sbSQL &= "sysdate , "
            sbSQL &= " ? , "
            sbSQL &= " ? , "
            sbSQL &= " ? , "

            sbSQL &= "             ?, "
            sbSQL &= "             ?, "
            sbSQL &= " sysdate "
            sbSQL &= "  )"

            com.CommandText = sbSQL
            ' OleDb binds ? placeholders by position and ignores the parameter names, so the order
            ' of AddWithValue calls must match the column order of the VALUES list.
            com.Parameters.Clear()
            com.Parameters.AddWithValue("@Filename", SqlParamValue(Filename))
            com.Parameters.AddWithValue("@ModuleSlno", SqlParamValue(ModuleSlno))
            com.Parameters.AddWithValue("@ModuleType", SqlParamValue(ModuleType))
            com.Parameters.AddWithValue("@Ftpfilename", SqlParamValue(Ftpfilename))
            com.Parameters.AddWithValue("@Hocode", SqlParamValue(Hocode))
            com.Parameters.AddWithValue("@Uscode", SqlParamValue(Uscode))
            com.ExecuteNonQuery()

            ' A blank module serial skips the flag update, leaving only the COMMONFILES row and
            ' the log; module types other than GRN and CRCOLL never touch a flag.
            If ModuleSlno.Trim.Length > 0 Then
                Select Case ModuleType
                    Case "GRN"
                        ' NVL treats a NULL flag as 'N', so the update only touches a record whose
                        ' flag is not already 'Y' and leaves one already flagged alone.
                        sbSQL = "UPDATE PURMAST SET PUC_DOCATTACH='Y' WHERE PUC_SLNO=? AND NVL(PUC_DOCATTACH,'N')='N' "
                        com.CommandText = sbSQL
                        com.Parameters.Clear()
                        com.Parameters.AddWithValue("@ModuleSlno", SqlParamValue(ModuleSlno))
                        com.ExecuteNonQuery()
                    Case "CRCOLL"
                        sbSQL = "UPDATE RECPCOLLECTIONMAST SET RCC_DOCATTACH='Y' WHERE RCC_SLNO=? AND NVL(RCC_DOCATTACH,'N')='N' "
                        com.CommandText = sbSQL
                        com.Parameters.Clear()
                        com.Parameters.AddWithValue("@ModuleSlno", SqlParamValue(ModuleSlno))
                        com.ExecuteNonQuery()
                End Select
            End If


            ' The audit row uses APC_ACTION 'M', puts the same filename and module text in both
            ' before and after, and stores Hocode as APC_MHCODE and Uscode as both US_CODE and
            ' CREATED_US_CODE.
            sbSQL = " INSERT INTO APPLOG (APC_MODULE, "
            sbSQL &= "                    APD_DATE, "
            sbSQL &= "                    APC_DOCNO, "
            sbSQL &= "                    APD_DOCDATE, "
            sbSQL &= "                    APC_TYPE, "
            sbSQL &= "                    APC_BEFORE, "
            sbSQL &= "                    APC_ACTION, "
            sbSQL &= "                    APC_AFTER, "
            sbSQL &= "                    US_CODE, "
            sbSQL &= "                    APC_REASON, "
            sbSQL &= "                    APC_MHCODE, "
            sbSQL &= "                    CREATED_US_CODE) "
            sbSQL &= "     VALUES ( "
            sbSQL &= "               'PS', "
            sbSQL &= "               SYSDATE, "
            sbSQL &= "               ? ,"
            sbSQL &= "              sysdate,"
            sbSQL &= "               'SAVE ATTACHMENT', "
            sbSQL &= "               ?, "
            sbSQL &= "               'M', "
            sbSQL &= "               ?, "
            sbSQL &= "               ?,"
            sbSQL &= "               'Attachment Added', "

            sbSQL &= "               ?, "
            sbSQL &= "               ?) "
            com.CommandText = sbSQL
            com.Parameters.Clear()
            ' The document number is trimmed here, although the COMMONFILES row above received
            ' ModuleSlno untrimmed.
            com.Parameters.AddWithValue("@DocNo", ModuleSlno.Trim)
            com.Parameters.AddWithValue("@Before", "Filename: " & Filename & " ModuleCode:" & ModuleType)
            com.Parameters.AddWithValue("@After", "Filename: " & Filename & " ModuleCode:" & ModuleType)
            com.Parameters.AddWithValue("@Uscode", SqlParamValue(Uscode))
            com.Parameters.AddWithValue("@Hocode", SqlParamValue(Hocode))
            com.Parameters.AddWithValue("@CreatedUscode", SqlParamValue(Uscode))
            com.ExecuteNonQuery()

            trans.Commit()
            con.Close()
            Return True

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            ' Rolling back removes the inserted row, any flag change and the log row together and
            ' releases the table lock.
            trans.Rollback()
            Return False
        Finally
            com.Dispose()
            con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes the attachment rows matching module serial, FTP file name and module code, clears
    ''' the module's attachment flag when none remain, and logs the deletion in one transaction;
    ''' returns True on commit and False after rollback.
    ''' </summary>
    Public Function DeleteCommonAttachment(ModuleSlno As String, Filename As String, ModuleType As String, Optional Seqslno As String = "", Optional Uscode As String = "", Optional Mhcode As String = "") As Boolean
        Dim appset As New AppSettings
        Dim dt As New DataTable
        Dim CflSlno As Integer

        Dim odrDupCheck As OleDbDataReader
        Dim con As New System.Data.OleDb.OleDbConnection
        Dim com As New System.Data.OleDb.OleDbCommand
        Dim trans As OleDbTransaction

        Dim sbSQL As String = ""

        con.ConnectionString = appset.GetConnectionString()
        con.Open()
        '-----------Begin transaction------------
        com.Connection = con
        trans = con.BeginTransaction()
        com.Transaction = trans

        Try
            ' The Filename argument is compared with CFC_FTPFILENAME, so callers must pass the
            ' stored FTP name, not the display name kept in CFC_FILENAME.
            sbSQL = "DELETE FROM COMMONFILES WHERE CFC_MODULESLNO=?  "
            sbSQL = sbSQL & "AND CFC_FTPFILENAME=?"
            sbSQL = sbSQL & " AND CFC_MODULECODE=? "
            com.Parameters.Clear()
            com.Parameters.AddWithValue("@ModuleSlno", SqlParamValue(ModuleSlno))
            com.Parameters.AddWithValue("@Filename", SqlParamValue(Filename))
            com.Parameters.AddWithValue("@ModuleType", SqlParamValue(ModuleType))
            ' A blank Seqslno deletes every row sharing the serial, FTP name and module code; a
            ' value narrows the delete to that single CFN_SLNO.
            If Not Seqslno.Trim = "" Then
                sbSQL = sbSQL & " AND CFN_SLNO=? "
                com.Parameters.AddWithValue("@Seqslno", Seqslno.Trim)
            End If
            com.CommandText = sbSQL
            com.ExecuteNonQuery()

            ' Counting after the delete, inside the same transaction, sees this transaction's own
            ' removal, so the count is the number of attachments left for the record.
            sbSQL = "select count(CFN_SLNO) from COMMONFILES WHERE CFC_MODULESLNO=?  "
            sbSQL = sbSQL & " AND CFC_MODULECODE=? "
            com.CommandText = sbSQL
            com.Parameters.Clear()
            com.Parameters.AddWithValue("@ModuleSlno", SqlParamValue(ModuleSlno))
            com.Parameters.AddWithValue("@ModuleType", SqlParamValue(ModuleType))
            Dim Count As Object
            Count = com.ExecuteScalar


            Select Case ModuleType
                Case "GRN"
                    ' The flag is reset only when no attachments remain, e.g. deleting one of
                    ' three files keeps 'Y', deleting the last one sets 'N'.
                    If Count = 0 Then
                        sbSQL = "UPDATE PURMAST SET PUC_DOCATTACH='N' WHERE PUC_SLNO=? "
                        com.CommandText = sbSQL
                        com.Parameters.Clear()
                        com.Parameters.AddWithValue("@ModuleSlno", SqlParamValue(ModuleSlno))
                        com.ExecuteNonQuery()
                    End If
                Case "CRCOLL"
                    If Count = 0 Then
                        sbSQL = "UPDATE RECPCOLLECTIONMAST SET RCC_DOCATTACH='N' WHERE RCC_SLNO=?  "
                        com.CommandText = sbSQL
                        com.Parameters.Clear()
                        com.Parameters.AddWithValue("@ModuleSlno", SqlParamValue(ModuleSlno))
                        com.ExecuteNonQuery()
                    End If

            End Select


            ' The delete log uses APC_ACTION 'C' with the fixed after text 'Deleted', and binds
            ' five parameters in the order of its five placeholders.
            sbSQL = " INSERT INTO APPLOG (APC_MODULE, "
            sbSQL &= "                    APD_DATE, "
            sbSQL &= "                    APC_DOCNO, "
            sbSQL &= "                    APD_DOCDATE, "
            sbSQL &= "                    APC_TYPE, "
            sbSQL &= "                    APC_BEFORE, "
            sbSQL &= "                    APC_ACTION, "
            sbSQL &= "                    APC_AFTER, "
            sbSQL &= "                    US_CODE, "
            sbSQL &= "                    APC_REASON, "
            sbSQL &= "                    APC_MHCODE, "
            sbSQL &= "                    CREATED_US_CODE) "
            sbSQL &= "     VALUES ( "
            sbSQL &= "               'PS', "
            sbSQL &= "               SYSDATE, "
            sbSQL &= "               ? ,"
            sbSQL &= "              sysdate,"
            sbSQL &= "               'DELETE ATTACHMENT', "
            sbSQL &= "               ?, "
            sbSQL &= "               'C', "
            sbSQL &= "                'Deleted', "
            sbSQL &= "               ?,"
            sbSQL &= "               'Attachment Deleted', "

            sbSQL &= "               ?, "
            sbSQL &= "               ?) "
            com.CommandText = sbSQL
            com.Parameters.Clear()
            com.Parameters.AddWithValue("@DocNo", ModuleSlno.Trim)
            com.Parameters.AddWithValue("@Before", "Filename: " & Filename & " ModuleCode:" & ModuleType)
            com.Parameters.AddWithValue("@Uscode", SqlParamValue(Uscode))
            com.Parameters.AddWithValue("@Mhcode", SqlParamValue(Mhcode))
            com.Parameters.AddWithValue("@CreatedUscode", SqlParamValue(Uscode))
            com.ExecuteNonQuery()

            trans.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            trans.Rollback()
            Return False
        Finally
            com.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns all COMMONFILES rows for one module serial and module code as a DataTable, empty
    ''' when none match and Nothing on a query failure.
    ''' </summary>
    Public Function GetCommonAttachments(ModuleSlno As String, ModuleType As String) As DataTable

        Dim sbSQL As String = ""
        Dim con As New System.Data.OleDb.OleDbConnection
        Dim appset As New AppSettings
        Dim com As New System.Data.OleDb.OleDbCommand
        Dim dt As New DataTable

        Try
            con.ConnectionString = appset.GetConnectionString
            con.Open()
            com.Connection = con

            sbSQL = "SELECT CFC_MODULESLNO, MH_CODE, US_CODE, CFD_DOCDATE, CFD_EDDATE, CFN_SLNO, CFC_FILENAME, CFC_FTPFILENAME, CFC_MODULECODE "
            sbSQL &= "FROM COMMONFILES "
            sbSQL &= "WHERE CFC_MODULESLNO=? "
            ' CFD_DOCDATE is set to sysdate on insert, so this order lists attachments in the
            ' order they were saved.
            sbSQL &= "AND CFC_MODULECODE  =? order by CFD_DOCDATE"

            com.CommandText = sbSQL
            com.Parameters.AddWithValue("@ModuleSlno", SqlParamValue(ModuleSlno))
            com.Parameters.AddWithValue("@ModuleType", SqlParamValue(ModuleType))
            Using odr = com.ExecuteReader
                dt.Load(odr)
            End Using

            Return dt
        Catch ex As Exception

            appset.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")

            ' The Finally block still disposes the command and connection after this return.
            Return Nothing
        Finally
            com.Dispose()
            con.Dispose()
        End Try

    End Function

    ''''''''''''''Chat Function''''''''''''

    Public Function GetActiveLoginUsers(UsCode As String) As DataTable
        ' Returns chat-enabled users, other than the caller, who logged in within the last 15 days
        ' and pinged recently enough to count as online, sorted by group and name.
        Dim appset As New AppSettings
        Dim dt As New DataTable
        Dim RecordCount As Integer
        Dim MyDbFunctions As New ClassDbFunctions
        Dim odrDupCheck As OleDbDataReader
        Dim con As New System.Data.OleDb.OleDbConnection
        Dim com As New System.Data.OleDb.OleDbCommand
        Dim trans As OleDbTransaction
        Dim sbSQL As String = ""

        Try
            con.ConnectionString = appset.GetConnectionString()
            con.Open()
            com.Connection = con

            ' The displayed name is the trimmed real name, falling back to the login name, in
            ' initcap; users without a group show 'Others'.
            sbSQL = " select distinct users.us_code,initcap(nvl(trim(usc_realname),usc_name)) usname,initcap(nvl(USER_GROUP,'Others')) Usergroup,user_group.Grp_key, "
            sbSQL &= " USERLOGINDETL.MH_CODE,MULTIHOSPITAL.MHC_DESC, "
            ' Minutes since the last ping are truncated, e.g. 4.7 minutes gives 4, which passes
            ' the default limit of 5 when HON_USERLOGINVALIDITYINTERVAL is NULL, while 6.2 gives 6
            ' and fails.
            sbSQL &= " case when trunc((sysdate-USERLOGINDETL.ULD_LASTPINGTIME)*24*60)<=nvl(HON_USERLOGINVALIDITYINTERVAL,5) "
            sbSQL &= " then 'Y' "
            sbSQL &= " else 'N' "
            sbSQL &= " end OnlineStatus,ulc_terminal  "
            sbSQL &= " from USERLOGINDETL,users,userclinics,user_group,multihospital, "
            sbSQL &= " hospital where  "
            sbSQL &= " users.us_code=USERLOGINDETL.us_code and "
            sbSQL &= " USERLOGINDETL.mh_code=userclinics.mh_code "
            sbSQL &= " and USERLOGINDETL.us_code=userclinics.us_code and "
            ' A login row with no MH_CODE is matched to the hospital's HO_CODE to find its
            ' MULTIHOSPITAL description.
            sbSQL &= " nvl(USERLOGINDETL.mh_code,hospital.ho_code)=multihospital.mh_code and "
            ' The (+) outer join keeps users whose clinic group has no USER_GROUP row; NVL on
            ' USC_CHAT treats NULL as not enabled.
            sbSQL &= " userclinics.GRP_KEY=user_group.GRP_KEY(+) and nvl(users.USC_CHAT,'N')='Y'  "
            ' The single placeholder inside NOT IN excludes only the one user code passed in.
            sbSQL &= " and USERLOGINDETL.us_code not in (?) and USERLOGINDETL.ULD_LOGTIME>=sysdate-15  "
            sbSQL &= " and nvl(users.USC_CHAT,'N')='Y' and  "
            ' This repeats the online test in the WHERE clause, so every returned row has
            ' OnlineStatus 'Y'; DISTINCT still returns a user once per different clinic or
            ' terminal.
            sbSQL &= " trunc((sysdate-USERLOGINDETL.ULD_LASTPINGTIME)*24*60)<=nvl(HON_USERLOGINVALIDITYINTERVAL,5) "

            sbSQL &= "   order by Usergroup,usname "

            com.CommandText = sbSQL
            com.Parameters.AddWithValue("@UsCode", SqlParamValue(UsCode))
            Using odr = com.ExecuteReader
                dt.Load(odr)
            End Using
            Return dt
        Catch ex As Exception
            ' This branch has no Return, so after logging the function yields Nothing.
            appset.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
        Finally
            com.Dispose()
            con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' With type "S" it saves the user's chat hot key and default display and returns an empty
    ''' DataTable; with any other type it returns those two columns for the user instead.
    ''' </summary>
    Public Function SaveChatSettings(UserCode As String, _sHotKeys As String, _sDefaultDisplay As String, type As String) As DataTable
        Dim appset As New AppSettings
        Dim dt As New DataTable
        Dim RecordCount As Integer
        Dim con As New System.Data.OleDb.OleDbConnection
        Dim com As New System.Data.OleDb.OleDbCommand
        Dim trans As OleDbTransaction
        Dim objdto As New UserProfileDto
        Dim sbSQL As String = ""
        Dim Msg As String

        Try
            con.ConnectionString = appset.GetConnectionString()
            con.Open()
            com.Connection = con
            ' The update runs without a transaction, so it is committed as soon as it executes.
            If type = "S" Then
                sbSQL = " UPDATE USERS SET usc_ChatHotKey=?,usc_chatDispDefault=? WHERE US_CODE=? "
                com.CommandText = sbSQL
                com.Parameters.AddWithValue("@HotKeys", SqlParamValue(_sHotKeys))
                com.Parameters.AddWithValue("@DefaultDisplay", SqlParamValue(_sDefaultDisplay))
                com.Parameters.AddWithValue("@UserCode", SqlParamValue(UserCode))
                com.ExecuteNonQuery()
            Else
                ' An unknown user code yields an empty DataTable rather than Nothing.
                sbSQL = " Select usc_ChatHotKey,usc_chatDispDefault from USERS WHERE US_CODE=? "

                com.CommandText = sbSQL
                com.Parameters.AddWithValue("@UserCode", SqlParamValue(UserCode))
                Using odr = com.ExecuteReader()
                    dt.Load(odr)
                End Using


            End If

            con.Close()
            Return dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
        Finally
            com.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes a batch of chat entries: entries flagged viewed update an existing message, the rest
    ''' insert new messages; returns the serial of the last inserted message as text, "0" if none
    ''' were inserted, or Nothing on failure.
    ''' </summary>
    Public Function SaveChatHistory(_ChatListreturn As List(Of Cylaza.Sysatro.CAS.Core.ElliderChat)) As String
        Dim appset As New AppSettings
        Dim dt As New DataTable
        Dim RecordCount As Integer
        Dim odr As OleDbDataReader
        Dim con As New System.Data.OleDb.OleDbConnection
        Dim com As New System.Data.OleDb.OleDbCommand
        Dim trans As OleDbTransaction
        Dim sbSQL As String = ""
        Dim Msg As String
        Dim MaxIdl As Double = 0
        Dim chatHistory As Cylaza.Sysatro.CAS.Core.ElliderChat

        Try
            con.ConnectionString = appset.GetConnectionString()
            ' Each new message commits on its own, so statements that ran before a failure stay written.
            con.Open()
            com.Connection = con

            For Each chatHistory In _ChatListreturn
                ' A viewed entry only sets UCC_VIEWED on the row whose UCC_ID equals its
                ' ChatTimeID; no new row is written for it.
                If chatHistory.Viewed = "Y" Then
                    sbSQL = " update USERCHATDETL set UCC_VIEWED='Y' where  UCC_ID=?"
                    com.CommandText = sbSQL
                    com.Parameters.Clear()
                    com.Parameters.AddWithValue("@ChatTimeID", SqlParamValue(chatHistory.ChatTimeID))
                    com.ExecuteNonQuery()
                Else
                    ' Each new message gets its own transaction so the table lock is taken and
                    ' released per message rather than held across the whole batch.
                    trans = con.BeginTransaction()
                    com.Transaction = trans
                    sbSQL = "LOCK TABLE USERCHATDETL IN EXCLUSIVE MODE"
                    com.CommandText = sbSQL
                    com.Parameters.Clear()
                    com.ExecuteNonQuery()
                    ' The same MAX+1 scheme as attachments: with serials up to 99 the next message
                    ' gets 100.
                    sbSQL = "select nvl(max(UC_SLNO),0)+1 slno from USERCHATDETL"
                    com.CommandText = sbSQL
                    com.Parameters.Clear()
                    MaxIdl = com.ExecuteScalar

                    sbSQL = " insert into USERCHATDETL(UC_SLNO,UCC_ID,US_CODE,UCC_TOUSCODE,UCC_MESSAGE,UCD_DATE,UCC_Groupchat,MH_CODE) values( "
                    ' MaxIdl is a Double written into the SQL text; whole values such as 100
                    ' format without a decimal part.
                    sbSQL = sbSQL & "  " & MaxIdl & ",?,?,?, "
                    sbSQL = sbSQL & " ?,sysdate,?,?)"
                    com.CommandText = sbSQL
                    com.Parameters.AddWithValue("@ChatTimeID", SqlParamValue(chatHistory.ChatTimeID))
                    ' Sender and recipient codes are cut to their first four characters before
                    ' binding.
                    com.Parameters.AddWithValue("@Uscode", Left(chatHistory.Uscode, 4))
                    com.Parameters.AddWithValue("@ToUsCode", Left(chatHistory.ToUsCode, 4))
                    com.Parameters.AddWithValue("@Message", SqlParamValue(chatHistory.msg))
                    com.Parameters.AddWithValue("@GroupChat", SqlParamValue(chatHistory.GroupChat))
                    ' MH_CODE comes from the session's "HoCode" item, not from the chat entry.
                    com.Parameters.AddWithValue("@HoCode", SqlParamValue(System.Web.HttpContext.Current.Session.Item("HoCode")))
                    com.ExecuteNonQuery()
                    trans.Commit()
                    ' Clearing the committed transaction lets later viewed updates and the next
                    ' message run on the command without it.
                    com.Transaction = Nothing
                End If
            Next
            ' For a batch of one new message and one viewed entry with previous max 99, this
            ' returns "100".
            Return MaxIdl.ToString

        Catch ex As Exception
            ' No Return here, so the function yields Nothing after logging the failure.
            appset.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
        Finally
            com.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the unread messages addressed to a user within one MH_CODE, oldest first, with the
    ''' sender's real name or login name; once SaveChatHistory marks a message viewed it is no
    ''' longer returned.
    ''' </summary>
    Public Function LoadOfflineChat(sUserCode As String, MhCode As String) As DataTable
        Dim appset As New AppSettings
        Dim dt As New DataTable
        Dim RecordCount As Integer
        Dim con As New System.Data.OleDb.OleDbConnection
        Dim com As New System.Data.OleDb.OleDbCommand
        Dim trans As OleDbTransaction
        Dim sbSQL As String = ""
        Dim Msg As String


        Try
            con.ConnectionString = appset.GetConnectionString()
            con.Open()

            com.Connection = con
            ' The date comes back as 12-hour text with an AM or PM marker, so callers get a
            ' string, not a date value.
            sbSQL = " Select UCC_ID, userchatdetl.US_CODE, UCC_TOUSCODE, UCC_MESSAGE, UCC_GROUPCHAT, to_char(UCD_DATE,'dd/mm/yyyy hh:mi:ss AM') UCD_DATE ,"
            sbSQL = sbSQL & " userchatdetl.MH_CODE, nvl(UCC_VIEWED,'N') UCC_VIEWED,nvl(users.USC_REALNAME,users.USC_NAME) USC_NAME from userchatdetl,users WHERE userchatdetl.US_CODE=users.us_code and "
            ' NVL treats a message with NULL UCC_VIEWED as unread.
            sbSQL = sbSQL & " UCC_TOUSCODE=? and MH_CODE=? and nvl(UCC_VIEWED,'N')='N' order by userchatdetl.UCD_DATE"
            com.CommandText = sbSQL
            com.Parameters.AddWithValue("@UserCode", SqlParamValue(sUserCode))
            com.Parameters.AddWithValue("@MhCode", SqlParamValue(MhCode))
            Using odr = com.ExecuteReader()
                dt.Load(odr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
        Finally
            com.Dispose()
            con.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Turns Nothing into an empty string so AddWithValue always receives a value; Oracle stores an
    ''' empty string as NULL, and any other value passes through unchanged.
    ''' </summary>
    Private Shared Function SqlParamValue(value As Object) As Object
        If value Is Nothing Then
            Return String.Empty
        End If
        Return value
    End Function

End Class
