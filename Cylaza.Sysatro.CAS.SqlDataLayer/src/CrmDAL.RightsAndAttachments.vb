' Reads and writes CRM ticket data over OleDb using Oracle-style SQL: a filtered ticket report,
' two-column lists for dropdowns, user groups, submenu entries, per-group view rights, and ticket
' attachment records. The first four methods use the class-level _sqlCon, _OleDbCommand and
' _appSetting fields. They dispose those fields in Finally and rethrow a plain Exception that
' carries only the message. InsertRights and the attachment methods build their own connection and
' command, and the attachment methods declare locals that hide the field names. The writers report
' failure through their return value (False, Nothing or -1). Every error path logs through
' _appSetting.SaveTextToFile.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class CrmDAL


    ''' <summary>
    ''' Returns one row per ticket created between FromDt and ToDt. Each row joins the ticket to its
    ''' lookup tables and to the assigned agent's name and email. An optional agent user code
    ''' narrows the rows, and Type chooses the sort order.
    ''' </summary>
    Public Function GetTicketTaskDetails(ByVal FromDt As Date, ByVal ToDt As Date, Optional ByVal UserCode As String = "", Optional ByVal Type As String = "") As DataTable
        ' Builds the query as text in pieces. The only bound value is the optional agent code; the
        ' date bounds are written into the text.
        Dim sqlQuery As String = ""
        Dim _Datatable As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' Clears any parameters left on the shared command, so the single optional ? below
            ' binds to position one.
            _OleDbCommand.Parameters.Clear()
            sqlQuery = "SELECT CRMTICKETS.CT_SLNO, MULTIHOSPITAL.MHC_DESC, "
            sqlQuery &= "  CRMTICKETS.CTC_NAME, "
            sqlQuery &= "  CRMTICKETS.CTC_GENDER, "
            sqlQuery &= "  CRMTICKETS.CTC_MOBILE, "
            sqlQuery &= "  INTRODUCTIONSOURCE.IS_DESC, "
            sqlQuery &= "  INTRODUCTIONSOURCE.IS_CODE , "
            sqlQuery &= "  CRMTICKETS.MH_CODE, "
            sqlQuery &= "  CRMTICKETS.SA_CODE, "
            sqlQuery &= "  CRMTICKETS.PT_NO, "
            sqlQuery &= "  CRMTICKETS.DO_CODE, "
            sqlQuery &= "  CRMTICKETS.CR_CODE, "
            sqlQuery &= "  CRMTICKETS.SG_CODE, "
            sqlQuery &= "  CRMTICKETS.GR_CODE, "
            sqlQuery &= "  CRMTICKETS.PFOP_SLNO, "
            sqlQuery &= "  CRMTICKETS.CP_CODE, "
            sqlQuery &= "  CRMTICKETS.TSC_ID, "
            sqlQuery &= "  DOCTOR.DOC_NAME, "
            sqlQuery &= "  SALUTATION.SAC_DESC , "
            sqlQuery &= "  PATIENT.PTC_PTNAME, "
            sqlQuery &= "  CTD_LASTVISITDATE, "
            sqlQuery &= "  CRMREQUESTTYPES.CRC_DESC, "
            sqlQuery &= "  FBSUBGROUP.SGC_DESC, "
            sqlQuery &= "  FBGROUP.GRC_DESC, "
            sqlQuery &= "  PFOPTIONS.PFC_OPTION, "
            sqlQuery &= "  CRMPRIORITY.CPC_PRIORITY, "
            sqlQuery &= "  CRMTICKETS.US_CODE, "
            sqlQuery &= "  CRMTICKETSTATUS.TSC_STATUS, "
            sqlQuery &= "  CRMTICKETS.TSC_SUBJECT, "
            sqlQuery &= "  CRMTICKETS.TSC_DETAIL, "
            sqlQuery &= "  CRMTICKETS.TSC_CANCEL, "
            sqlQuery &= "  CRMTICKETS.TSC_CANCELUSCODE, "
            sqlQuery &= "  TSD_CANCELDATE, "
            sqlQuery &= "  CRMTICKETS.TSD_DATE, "
            sqlQuery &= "  CRMTICKETS.CTN_DAYAGE , "
            sqlQuery &= "  CRMTICKETS.CTN_MONTHAGE, "
            sqlQuery &= "  CRMTICKETS.CTN_YEARAGE, "
            sqlQuery &= "  USERS.USC_NAME AGENTNAME,USERS.USC_EMAIL AGENTEMAIL,CRMTICKETS.CTC_AGENTUSCODE "
            sqlQuery &= "FROM MULTIHOSPITAL, "
            sqlQuery &= "  CRMTICKETS, "
            sqlQuery &= "  INTRODUCTIONSOURCE, "
            sqlQuery &= "  DOCTOR, "
            sqlQuery &= "  SALUTATION, "
            sqlQuery &= "  PATIENT, "
            sqlQuery &= "  CRMREQUESTTYPES, "
            sqlQuery &= "  FBSUBGROUP, "
            sqlQuery &= "  FBGROUP, "
            sqlQuery &= "  PFOPTIONS, "
            sqlQuery &= "  CRMPRIORITY, "
            sqlQuery &= "  CRMTICKETSTATUS, "
            sqlQuery &= "  CRMAGENTMAPPING, "
            sqlQuery &= "  USERS "
            ' Conditions marked (+) are outer joins: doctor, salutation, patient, request type and
            ' priority may be missing, and their columns come back null. The unmarked joins must
            ' match, or the ticket is not returned.
            sqlQuery &= "WHERE CRMTICKETS.MH_CODE      =MULTIHOSPITAL.MH_CODE "
            sqlQuery &= "AND CRMTICKETS.IS_CODE        =INTRODUCTIONSOURCE.IS_CODE "
            sqlQuery &= "AND CRMTICKETS.DO_CODE        =DOCTOR.DO_CODE(+) "
            sqlQuery &= "AND CRMTICKETS.SA_CODE        =SALUTATION.SA_CODE(+) "
            sqlQuery &= "AND CRMTICKETS.PT_NO          =PATIENT.PT_NO (+) "
            sqlQuery &= "AND CRMTICKETS.CR_CODE        =CRMREQUESTTYPES.CR_CODE(+) "
            sqlQuery &= "AND CRMTICKETS.SG_CODE        =FBSUBGROUP.SG_CODE "
            sqlQuery &= "AND CRMTICKETS.GR_CODE        =FBGROUP.GR_CODE "
            sqlQuery &= "AND CRMTICKETS.PFOP_SLNO      =PFOPTIONS.PFOP_SLNO "
            sqlQuery &= "AND CRMTICKETS.CP_CODE        =CRMPRIORITY.CP_CODE(+) "
            sqlQuery &= "AND CRMTICKETS.TSC_ID         =CRMTICKETSTATUS.TSC_ID "
            ' The agent comes from CRMAGENTMAPPING, matched on both the ticket's agent user code
            ' and its subgroup, then from USERS. CRMTICKETS also has plain joins, so in effect
            ' only tickets with a matching mapping row and user appear.
            sqlQuery &= " AND CRMTICKETS.CTC_AGENTUSCODE(+) =CRMAGENTMAPPING.US_CODE  "
            sqlQuery &= "AND CRMTICKETS.SG_CODE(+) =CRMAGENTMAPPING.SG_CODE  "
            sqlQuery &= "AND CRMAGENTMAPPING.US_CODE    =USERS.US_CODE  "

            ' A code that is empty or only spaces adds no filter. Otherwise the code is bound as a
            ' parameter rather than written into the text.
            If UserCode <> "" And UserCode.Trim.Length > 0 Then
                sqlQuery &= " AND CRMTICKETS.CTC_AGENTUSCODE=?" 'user code filter
                _OleDbCommand.Parameters.AddWithValue("?", UserCode)
            End If
            ' trunc drops the time of day, so both bounds are whole, inclusive days. For example,
            ' FromDt = ToDt returns every ticket from that one day. The date is put into the text
            ' as day/month/year text, and TO_DATE reads it as day/month/year.
            sqlQuery &= " AND trunc(TSD_DATE)>=TO_DATE('" & FromDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "

            sqlQuery &= " AND trunc(TSD_DATE)<=TO_DATE('" & ToDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            ' "S" sorts by status text in descending order. Any other value, including the default
            ' empty string, lists the newest tickets first.
            If Type = "S" Then
                sqlQuery &= "ORDER BY TSC_STATUS DESC"
            Else
                sqlQuery &= "ORDER BY TSD_DATE DESC"
            End If
            ' The command runs without a transaction, even if the shared _oleDbTrans field holds
            ' one.
            _OleDbCommand.CommandText = sqlQuery
            ' Load reads every row into the table. Using then closes the reader before Finally
            ' disposes the connection.
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _Datatable.Load(_OleDbDataReader)
            End Using
            Return _Datatable

        Catch ex As Exception
            ' This method starts no transaction, so the rollback only affects one already stored
            ' in the shared field.
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            ' The log line includes the class name, the method name, the message and the raw URL
            ' of the current request. It therefore expects to run inside an ASP.NET request.
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") ' **Exception log
            ' The new exception keeps only the message text. The original exception type and stack
            ' reach the caller only through the log.
            Throw New Exception(ex.Message)
        Finally
            ' Runs on success and on failure, so the shared command and connection are disposed
            ' after every call.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns a list for a dropdown with columns ddlcode and ddlvalue, so one binding works for
    ''' every list. The type match is exact and case-sensitive. Any unrecognised value, including
    ''' Nothing, returns the active status list, the same as "Status".
    ''' </summary>
    Public Function Getddl(ByVal type As String) As DataTable
        Dim sqlQuery As String = ""
        Dim _Datatable As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The status list is sorted by its ID. The other lists are sorted by their display
            ' text.
            If type = "Status" Then
                sqlQuery &= " SELECT TSC_ID ddlcode, "
                sqlQuery &= "  TSC_STATUS ddlvalue"
                sqlQuery &= " FROM CRMTICKETSTATUS "
                sqlQuery &= " WHERE TSC_ACTIVE='Y' "
                sqlQuery &= " ORDER BY TSC_ID "
            ElseIf type = "Group" Then
                sqlQuery &= "SELECT SG_CODE ddlcode, "
                sqlQuery &= "  SGC_DESC ddlvalue"
                sqlQuery &= " FROM FBSUBGROUP "
                sqlQuery &= " WHERE SGC_STATUS='Y' "
                sqlQuery &= "ORDER BY SGC_DESC"
            ElseIf type = "Dept" Then
                sqlQuery &= "SELECT GR_CODE ddlcode, GRC_DESC ddlvalue FROM FBGROUP"
                sqlQuery &= " WHERE GRC_STATUS='Y' "
                sqlQuery &= "ORDER BY GRC_DESC"
            ElseIf type = "Type" Then
                sqlQuery &= "SELECT PFOP_SLNO ddlcode, "
                sqlQuery &= "  PFC_OPTION ddlvalue"
                sqlQuery &= " FROM PFOPTIONS "
                ' Each list keeps only rows whose flag is 'Y'. A null flag fails the test whether
                ' or not NVL wraps it.
                sqlQuery &= " WHERE NVL(PFC_STATUS,'N')='Y' "
                sqlQuery &= "ORDER BY PFC_OPTION"
            ElseIf type = "Agent" Then
                ' An agent can have several mapping rows, for example one per subgroup as in the
                ' ticket join above. DISTINCT removes the repeats. The outer join keeps mapped
                ' codes with no user row, and those show a null ddlvalue.
                sqlQuery &= "SELECT DISTINCT CRMAGENTMAPPING.US_CODE ddlcode, "
                sqlQuery &= "  Users.Usc_Name ddlvalue"
                sqlQuery &= " FROM CRMAGENTMAPPING, "
                sqlQuery &= "  users "
                sqlQuery &= "WHERE CRMAGENTMAPPING.US_CODE=users.US_CODE(+) "
                sqlQuery &= "ORDER BY Users.Usc_name"
            ElseIf type = "Priority" Then
                sqlQuery &= "SELECT CP_CODE ddlcode, "
                sqlQuery &= "  CPC_PRIORITY ddlvalue"
                sqlQuery &= " FROM CRMPRIORITY "
                sqlQuery &= " WHERE NVL(CPC_STATUS,'N')='Y' "
                sqlQuery &= "ORDER BY CPC_PRIORITY"
            ElseIf type = "Request" Then
                sqlQuery &= "SELECT CR_CODE ddlcode, "
                sqlQuery &= "  CRC_DESC ddlvalue"
                sqlQuery &= " FROM CRMREQUESTTYPES "
                sqlQuery &= " WHERE NVL(CRC_STATUS,'N')='Y' "
                sqlQuery &= "ORDER BY CRC_DESC"
            Else
                sqlQuery &= " SELECT TSC_ID ddlcode, "
                sqlQuery &= "  TSC_STATUS ddlvalue"
                sqlQuery &= " FROM CRMTICKETSTATUS "
                sqlQuery &= " WHERE TSC_ACTIVE='Y' "
                sqlQuery &= " ORDER BY TSC_ID "
            End If

            ' None of these queries contains a ? placeholder, so no values are bound here.
            _OleDbCommand.CommandText = sqlQuery
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _Datatable.Load(_OleDbDataReader)
            End Using
            Return _Datatable

        Catch ex As Exception
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") ' **Exception log
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the key and display name of every active user group. Initcap capitalises the first
    ''' letter of each word for display.
    ''' </summary>
    Public Function getUserGroups() As DataTable
        Dim sqlQuery As String = ""
        Dim _Datatable As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            sqlQuery = "Select GRP_KEY, Initcap(USER_GROUP)USER_GROUP from user_group where active='Y' Order by USER_GROUP"
            _OleDbCommand.CommandText = sqlQuery
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _Datatable.Load(_OleDbDataReader)
            End Using
            Return _Datatable

        Catch ex As Exception
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") ' **Exception log
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the submenu entries of one module, sorted by submenu name. Id is taken from
    ''' Nmain_menu, and CMENU_TYPE is passed through unchanged.
    ''' </summary>
    Public Function getTopMenu(ByVal moduleCode As String) As DataTable
        Dim sqlQuery As String = ""
        Dim _Datatable As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The names are shown with Initcap, but the sort uses the stored Submenu_name.
            sqlQuery = " Select Nmain_menu Id, Initcap(Submenu_name) Mdesc ,CMENU_TYPE From Submenu Where Cmodule = ? Order by Submenu_name "
            _OleDbCommand.CommandText = sqlQuery
            _OleDbCommand.Parameters.Clear()
            ' A Nothing module code is bound as an empty string, not as a null reference.
            _OleDbCommand.Parameters.AddWithValue("?", If(moduleCode, ""))
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _Datatable.Load(_OleDbDataReader)
            End Using
            Return _Datatable

        Catch ex As Exception
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") ' **Exception log
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Records one view right for a module, submenu, user group and user. The method inserts a
    ''' WEBRIGHTS row if none matches those four keys, and otherwise updates NVIEW on every matching
    ''' row. The check and the write share one transaction on a private connection. The method
    ''' returns True after commit, or False after rollback and logging; it never throws.
    ''' </summary>
    Public Function InsertRights(ByVal Cmodule As String, ByVal MenuID As String, ByVal GRP_Key As String, ByVal USCODE As String, ByVal viewRight As String) As Boolean
        Dim sqlStatement As String = ""
        Dim oledbTransaction As OleDbTransaction
        Dim oledbconnection As New OleDbConnection
        Dim oledbcommand As New OleDbCommand
        Dim NCLAIM_CENTRALHOSPITAL As String = "N"
        Try
            oledbconnection.ConnectionString = _appSetting.GetConnectionString()
            oledbconnection.Open()
            oledbcommand.Connection = oledbconnection
            oledbTransaction = oledbconnection.BeginTransaction
            oledbcommand.Transaction = oledbTransaction
            sqlStatement = "Select NVL(HOC_CENTRALHOSPITAL,'N') HOC_CENTRALHOSPITAL FROM HOSPITAL "
            oledbcommand.CommandText = sqlStatement
            NCLAIM_CENTRALHOSPITAL = CStr(oledbcommand.ExecuteScalar())

            sqlStatement = ""
            ' Counts the rows that match all four keys. The count chooses between insert and
            ' update.
            sqlStatement = " select count(*) from WEBRIGHTS where CMODULE=?  and NSUBMENU_ID=? and  GRP_KEY=? and US_CODE=? "
            oledbcommand.CommandText = sqlStatement
            oledbcommand.Parameters.Clear()
            ' OleDb binds ? placeholders by position, so these four values follow the order of the
            ' WHERE clause: module, menu, group, user.
            oledbcommand.Parameters.AddWithValue("?", If(Cmodule, ""))
            oledbcommand.Parameters.AddWithValue("?", If(MenuID, ""))
            oledbcommand.Parameters.AddWithValue("?", If(GRP_Key, ""))
            oledbcommand.Parameters.AddWithValue("?", If(USCODE, ""))
            ' RightCount is an Object and is compared late-bound. A count of 0 leads to the
            ' insert; any positive count leads to the update.
            Dim RightCount = oledbcommand.ExecuteScalar()
            If RightCount <= 0 Then
                sqlStatement = ""
                oledbcommand.Transaction = oledbTransaction
                sqlStatement = sqlStatement & " INSERT "
                sqlStatement = sqlStatement & " INTO WEBRIGHTS "
                sqlStatement = sqlStatement & "  ( "
                sqlStatement = sqlStatement & "    CMODULE, "
                sqlStatement = sqlStatement & "    NSUBMENU_ID, "
                sqlStatement = sqlStatement & "    NVIEW, "
                sqlStatement = sqlStatement & "    GRP_KEY, "
                sqlStatement = sqlStatement & "    US_CODE "
                sqlStatement = sqlStatement & "  ) "
                sqlStatement = sqlStatement & "  VALUES "
                sqlStatement = sqlStatement & "  ( "
                sqlStatement = sqlStatement & "    ?, "
                sqlStatement = sqlStatement & "    ?, "
                sqlStatement = sqlStatement & "    ?, "
                sqlStatement = sqlStatement & "    ?, "
                sqlStatement = sqlStatement & "    ? "
                sqlStatement = sqlStatement & "  ) "
                oledbcommand.CommandText = sqlStatement
                oledbcommand.Parameters.Clear()
                ' The order follows the insert's column list: module, submenu, view, group, user.
                oledbcommand.Parameters.AddWithValue("?", If(Cmodule, ""))
                oledbcommand.Parameters.AddWithValue("?", If(MenuID, ""))
                oledbcommand.Parameters.AddWithValue("?", If(viewRight, ""))
                oledbcommand.Parameters.AddWithValue("?", If(GRP_Key, ""))
                oledbcommand.Parameters.AddWithValue("?", If(USCODE, ""))
                oledbcommand.ExecuteNonQuery()
            Else
                sqlStatement = ""
                sqlStatement = sqlStatement & " update "
                sqlStatement = sqlStatement & "   WEBRIGHTS "
                sqlStatement = sqlStatement & "  set "
                sqlStatement = sqlStatement & "    NVIEW=?  "
                sqlStatement = sqlStatement & "   where  CMODULE=?  and NSUBMENU_ID=?  and US_CODE=? and  GRP_KEY=? "
                oledbcommand.CommandText = sqlStatement
                oledbcommand.Parameters.Clear()
                ' The update binds NVIEW first, then user before group. This follows its own WHERE
                ' clause, unlike the count query above. A change to either statement's text must
                ' keep its own parameter list in step.
                oledbcommand.Parameters.AddWithValue("?", If(viewRight, ""))
                oledbcommand.Parameters.AddWithValue("?", If(Cmodule, ""))
                oledbcommand.Parameters.AddWithValue("?", If(MenuID, ""))
                oledbcommand.Parameters.AddWithValue("?", If(USCODE, ""))
                oledbcommand.Parameters.AddWithValue("?", If(GRP_Key, ""))
                oledbcommand.ExecuteNonQuery()
            End If
            oledbTransaction.Commit()
            Return True
        Catch ex As Exception
            ' If opening the connection failed, no transaction was started and the variable is
            ' still Nothing. This check skips the rollback in that case.
            If oledbTransaction IsNot Nothing Then oledbTransaction.Rollback()
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") ' **Exception log
            Return False
        Finally
            oledbcommand.Dispose()
            oledbconnection.Dispose()
        End Try
    End Function

#Region "Attachments"
    ''' <summary>
    ''' Insert CRM Ticket Attachments
    ''' </summary>
    ''' <param name="CRMAttachDto">Id, Ticket Number</param>
    ''' <returns>Insert CRM Ticket Attachments</returns>
    Public Function InsertAttachment(ByVal CRMAttachDto As crmTicketAttachments) As String
        ' Saves one attachment record and returns its new serial as a string, or Nothing after a
        ' logged failure. The connection is opened and the transaction started before Try, so a
        ' failure there reaches the caller unlogged. The local connection, command and settings
        ' hide the class fields, so calls to this method leave the shared state alone.
        Dim _appSetting As New AppSettings
        Dim sqlStatement As String = ""
        Dim _OleDbCommand As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim oleDbTrans As OleDbTransaction
        Dim slno As Integer = 0
        Dim dt As New DataTable
        _sqlCon.ConnectionString = _appSetting.GetConnectionString()
        _sqlCon.Open()
        _OleDbCommand.Connection = _sqlCon
        oleDbTrans = _sqlCon.BeginTransaction
        _OleDbCommand.Transaction = oleDbTrans
        Try
            With CRMAttachDto
                sqlStatement = ""
                ' The next serial is the highest existing one plus one. An empty table gives 1.
                ' The table lock is held until commit or rollback, so uploads take serials one at a time.
                _OleDbCommand.CommandText = "LOCK TABLE CRMTICKATTACHMENTS IN EXCLUSIVE MODE"
                ' Taking the exclusive lock first means no other session can insert between the
                ' MAX read and the insert below.
                _OleDbCommand.ExecuteNonQuery()
                sqlStatement = " SELECT NVL(MAX(CA_SLNO),0) + 1  FROM CRMTICKATTACHMENTS"
                _OleDbCommand.CommandText = sqlStatement
                ' The serial is written back into the DTO, so the caller's object also carries the
                ' new number.
                slno = CInt(_OleDbCommand.ExecuteScalar())
                .CA_SLNO = slno
                sqlStatement = "INSERT INTO CRMTICKATTACHMENTS "
                sqlStatement = sqlStatement + "(CA_SLNO,CAC_FILENAME,CAC_FILETYPE,US_CODE"
                ' The ticket number is optional. When CT_SLNO is empty or Nothing (VB string
                ' equality treats Nothing as ""), both the column and its placeholder are left
                ' out. With a ticket number the statement has five columns and VALUES (n,?,?,?,?).
                ' Without one it has four columns and (n,?,?,?).
                If Not .CT_SLNO = "" Then
                    sqlStatement = sqlStatement + ", CT_SLNO "
                End If
                sqlStatement = sqlStatement + ")"
                ' The serial is written directly into the text as a number. The file name, file
                ' type and user code follow as positional placeholders.
                sqlStatement = sqlStatement + " VALUES ( " & .CA_SLNO & "" + ",?,?, "
                sqlStatement = sqlStatement + "?"
                If Not .CT_SLNO = "" Then
                    sqlStatement = sqlStatement + ",  ?  "
                End If
                sqlStatement = sqlStatement + " ) "
                _OleDbCommand.CommandText = sqlStatement
                _OleDbCommand.Parameters.Clear()
                ' The file name is bound as an explicit VarChar. The empty parameter name does not
                ' matter, because OleDb matches by position.
                Dim param As New OleDbParameter("", OleDbType.VarChar)
                param.Value = .CAC_FILENAME
                _OleDbCommand.Parameters.Add(param)
                _OleDbCommand.Parameters.AddWithValue("?", If(.CAC_FILETYPE, ""))
                ' The user code comes from the session's "UserCode" entry. If the entry is
                ' missing, ToString throws, and the insert is rolled back and logged.
                _OleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode").ToString)
                If Not .CT_SLNO = "" Then
                    _OleDbCommand.Parameters.AddWithValue("?", .CT_SLNO)
                End If
                Dim intResult As Integer = _OleDbCommand.ExecuteNonQuery()

            End With
            ' Commit makes the row visible and releases the table lock taken above.
            oleDbTrans.Commit()
            _sqlCon.Close()
            Return slno.ToString
        Catch ex As Exception
            ' Rollback also releases the table lock, so a failed upload does not block later ones.
            oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") ' **Exception log
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the attachment rows that match both the serial and the file name, inside a private
    ''' transaction. It returns the number of rows deleted: 0 when nothing matches, -1 after a
    ''' logged failure. As in InsertAttachment, opening the connection happens before Try.
    ''' </summary>
    Public Function DeleteImage(ByVal CA_SLNO As String, ByVal imageName As String) As Integer
        Dim _appSetting As New AppSettings
        Dim sqlStatement As String = ""
        Dim _OleDbCommand As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim oleDbTrans As OleDbTransaction
        Dim dt As New DataTable
        _sqlCon.ConnectionString = _appSetting.GetConnectionString()
        _sqlCon.Open()
        _OleDbCommand.Connection = _sqlCon
        oleDbTrans = _sqlCon.BeginTransaction
        _OleDbCommand.Transaction = oleDbTrans
        Try
            sqlStatement = " DELETE FROM CRMTICKATTACHMENTS WHERE "
            sqlStatement = sqlStatement & " CA_SLNO=? AND CAC_FILENAME=? "
            _OleDbCommand.CommandText = sqlStatement
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(CA_SLNO, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(imageName, ""))
            ' ExecuteNonQuery returns the count of deleted rows, and that count is returned after
            ' commit.
            Dim intResult As Integer = _OleDbCommand.ExecuteNonQuery()
            oleDbTrans.Commit()
            _sqlCon.Close()
            Return intResult
        Catch ex As Exception
            oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") ' **Exception log
            Return -1
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns attachment rows by serial. slno is a comma-separated list of serials. An empty
    ''' string adds no filter and returns every attachment. Nothing or an error also yields Nothing,
    ''' after logging.
    ''' </summary>
    Public Function GetUploadedData(ByVal slno As String) As DataTable
        Dim _appSetting As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim oleDbTrans As OleDbTransaction
        Dim DT As New DataTable
        Dim sqlQuery As String = ""
        _sqlCon.ConnectionString = _appSetting.GetConnectionString()
        _sqlCon.Open()
        _OleDbCommand.Connection = _sqlCon
        Try
            Dim i As Integer = 0
            sqlQuery = " SELECT CA_SLNO, CAC_FILENAME,CAC_FILETYPE,US_CODE,CAD_EDDATE "
            sqlQuery = sqlQuery & "  FROM CRMTICKATTACHMENTS "
            _OleDbCommand.Parameters.Clear()
            If slno <> "" Then
                ' One placeholder is generated per list item, and each item is bound in order. For
                ' example, "3,7,12" gives IN(?,?,?) with "3", "7" and "12" bound. Items are not
                ' trimmed before binding.
                Dim slnoList As String() = slno.Split(","c)
                sqlQuery = sqlQuery & "  WHERE CA_SLNO IN(" & String.Join(",", Enumerable.Repeat("?", slnoList.Length)) & ")"
                For Each slnoItem As String In slnoList
                    _OleDbCommand.Parameters.AddWithValue("?", slnoItem)
                Next
            End If
            _OleDbCommand.CommandText = sqlQuery
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                DT.Load(_OleDbDataReader)
            End Using
            ' The connection is closed before returning, and Finally then disposes it as well.
            _sqlCon.Close()
            Return DT
        Catch ex As Exception
            If oleDbTrans IsNot Nothing Then oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") ' **Exception log
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the attachment rows of a ticket by its ticket number, or every attachment when slno
    ''' is empty. Errors are logged and Nothing is returned.
    ''' </summary>
    Public Function GetUploadedFiles(ByVal slno As String) As DataTable
        Dim _appSetting As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim oleDbTrans As OleDbTransaction
        Dim DT As New DataTable
        Dim sqlQuery As String = ""
        _sqlCon.ConnectionString = _appSetting.GetConnectionString()
        _sqlCon.Open()
        _OleDbCommand.Connection = _sqlCon
        Try
            Dim i As Integer = 0
            sqlQuery = " SELECT CA_SLNO, CAC_FILENAME,CAC_FILETYPE,US_CODE,CAD_EDDATE "
            sqlQuery = sqlQuery & "  FROM CRMTICKATTACHMENTS "
            _OleDbCommand.Parameters.Clear()
            If slno <> "" Then
                ' The whole string is bound as one value. IN(?) therefore acts as an equality
                ' test, and a value such as "3,7" is matched as a single ticket number, not as
                ' two.
                sqlQuery = sqlQuery & "  WHERE CT_SLNO IN(?)"
                _OleDbCommand.Parameters.AddWithValue("?", slno)
            End If
            _OleDbCommand.CommandText = sqlQuery
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                DT.Load(_OleDbDataReader)
            End Using
            ' The reader has already loaded all rows, so closing here does not affect the returned
            ' table.
            _sqlCon.Close()
            Return DT
        Catch ex As Exception
            If oleDbTrans IsNot Nothing Then oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") ' **Exception log
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region

End Class
