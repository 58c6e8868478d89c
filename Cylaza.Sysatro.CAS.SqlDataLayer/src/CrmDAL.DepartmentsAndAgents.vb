' Reads and writes the CRM lookup data behind ticket details, payment-form options, departments
' and agent mappings. Each public function opens a database connection, runs one SQL statement
' (or, for saves, a key lookup followed by an insert or update in one transaction), and returns a
' DataTable or a Boolean. Some functions build their own AppSettings, connection and command on
' each call. Others reuse the class-level _sqlCon, _OleDbCommand and _appSetting: they set the
' connection string, open, and dispose both in Finally. Every failure path logs through
' SaveTextToFile, which reads the current HTTP request's RawUrl, so these functions expect to run
' inside a web request.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Reflection


Partial Public Class CrmDAL


#Region "TICKET DETAIL"

    ''' <summary>
    ''' Returns the code and display name of each priority whose CPC_STATUS is 'Y'. INITCAP turns a
    ''' stored name like HIGH into High, and the alias keeps the column name CPC_PRIORITY for
    ''' callers that read it by name. It uses its own AppSettings, connection and command, so it
    ''' never touches the shared fields.
    ''' </summary>
    Public Function GetPriority() As DataTable
        Dim mySettings As New AppSettings
        Dim SqlCommand As OleDbCommand
        Dim SqlCon As New OleDbConnection
        SqlCommand = New OleDbCommand
        Dim obj_Dt As New DataTable
        Dim strSQL As String = ""
        Try
            SqlCon.ConnectionString = mySettings.GetConnectionString()
            SqlCon.Open()
            SqlCommand.Connection = SqlCon
            strSQL = "SELECT CRMPRIORITY.CP_CODE ,initcap(CRMPRIORITY.CPC_PRIORITY ) CPC_PRIORITY"
            strSQL &= "   FROM CRMPRIORITY WHERE CRMPRIORITY.CPC_STATUS ='Y'"
            SqlCommand.CommandText = strSQL
            ' Load reads every row into the table and takes its column names from the SELECT list,
            ' including the INITCAP aliases.
            Using obj_SqlData As OleDbDataReader = SqlCommand.ExecuteReader()
                obj_Dt.Load(obj_SqlData)
            End Using
            Return obj_Dt
        Catch ex As Exception
            ' Logs the method name, message and request URL, then throws a new exception that
            ' carries only the original message, so a caller sees failure as an exception rather
            ' than as an empty table.
            mySettings.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message) + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception(ex.Message)
        Finally
            ' Runs on success and on failure alike. The reader is already closed by its Using
            ' block, so only the command and the connection remain to release.
            SqlCommand.Dispose()
            SqlCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns SLA policy detail rows, each pairing an SLA code with a priority code and its
    ''' response and resolve limits, business-hours serial and escalation email. With the default
    ''' slno of 0, every row comes back; a positive value such as 5 appends Where SLA_CODE=5 and
    ''' returns only that policy's rows.
    ''' </summary>
    Public Function GetSLAPOlicyDtl(Optional ByVal slno As Integer = 0) As DataTable
        Dim Str_Query As String = ""
        Dim Data_table_Customer As New DataTable()
        Try
            ' Uses the class-level connection and command rather than local ones, and sets the
            ' connection string again before each Open.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon



            Str_Query = "SELECT CRMSLAPOLICYDETL.SLA_CODE,CRMSLAPOLICYDETL.CP_CODE, "
            Str_Query &= " CRMSLAPOLICYDETL.SPN_RESPWITH ,CRMSLAPOLICYDETL.SPC_RESPTYPE ,CRMSLAPOLICYDETL.SPN_RESOLVEWITH, "
            Str_Query &= "  CRMSLAPOLICYDETL.SPC_RESOLVETYPE  ,CRMSLAPOLICYDETL.SPC_ESCALATIONEMAIL,  CRMSLAPOLICYDETL.BH_SLNO  , "
            Str_Query &= "  CRMSLAPOLICYDETL.SPN_RESPWITHINMINS    ,CRMSLAPOLICYDETL.SPN_RESOLVEWITHINMINS    FROM CRMSLAPOLICYDETL "
            ' Zero and negative values leave the query without a filter.
            If slno > 0 Then
                Str_Query &= "   Where SLA_CODE=" & slno & ""
            End If

            _OleDbCommand.CommandText = Str_Query
            Using Obj_DataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Data_table_Customer.Load(Obj_DataReader)
            End Using
            Return Data_table_Customer
        Catch ex As Exception
            _appSetting.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message) + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists the business-hours entries flagged active ('Y') as BH_SLNO plus an INITCAP name;
    ''' BH_SLNO is the same key that SLA policy detail rows carry.
    ''' </summary>
    Public Function GetBusinessHrs() As DataTable
        Dim Str_Query As String = ""
        Dim Data_table_Customer As New DataTable()
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon


            Str_Query = "SELECT CRMBUSINESSHOURS.BH_SLNO   ,initcap(CRMBUSINESSHOURS.BHC_NAME  ) BHC_NAME "
            Str_Query &= "   FROM CRMBUSINESSHOURS WHERE CRMBUSINESSHOURS.BHC_ACTIVE  ='Y'"


            _OleDbCommand.CommandText = Str_Query
            Using Obj_DataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Data_table_Customer.Load(Obj_DataReader)
            End Using
            Return Data_table_Customer
        Catch ex As Exception
            _appSetting.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message) + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up SLA policy master rows by name and returns their SLA_CODE values; policy must not
    ''' be Nothing, because Trim is called on it.
    ''' </summary>
    Public Function CheckingPolicyDuplication(ByVal policy As String) As DataTable
        Dim Str_Query As String = ""
        Dim Data_table_Customer As New DataTable()
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' Clears leftover parameters on the shared command before adding this query's single
            ' positional value; Finally clears them again.
            _OleDbCommand.Parameters.Clear()

            ' The column and the trimmed parameter are both upper-cased, so the name matches in
            ' any case. An empty table means no policy of that name exists.
            Str_Query = "SELECT SLA_CODE FROM CRMSLAPOLICYMAST WHERE UPPER(SLC_POLICYNAME)=?"
            _OleDbCommand.Parameters.AddWithValue("SLC_POLICYNAME", policy.Trim.ToUpper)

            _OleDbCommand.CommandText = Str_Query
            Using Obj_DataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Data_table_Customer.Load(Obj_DataReader)
            End Using
            Return Data_table_Customer
        Catch ex As Exception
            _appSetting.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message) + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception(ex.Message)
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region

#Region "Payment Forms"
    ''' <summary>
    ''' Returns payment-form option rows (serial, status, option text, short name): all of them for
    ''' slno 0, or the row whose PFOP_SLNO equals a positive slno. On failure it logs and returns
    ''' Nothing instead of throwing, so callers must test for Nothing before using the table.
    ''' </summary>
    Public Function LoadIssueDetails(Optional ByVal slno As Integer = 0) As DataTable
        Dim mySettings As New AppSettings
        Dim SqlCommand As OleDbCommand
        Dim SqlCon As New OleDbConnection
        SqlCommand = New OleDbCommand
        Dim obj_Dt As New DataTable
        Dim strSQL As String = ""
        Try
            SqlCon.ConnectionString = mySettings.GetConnectionString()
            SqlCon.Open()
            SqlCommand.Connection = SqlCon
            strSQL &= "SELECT PFOP_SLNO, "
            strSQL &= "  PFC_STATUS, "
            strSQL &= "  PFC_OPTION,PFC_OPSHNAME "
            strSQL &= "  FROM PFOPTIONS "
            If slno > 0 Then
                strSQL &= "   Where PFOP_SLNO=" & slno & ""
            End If
            SqlCommand.CommandText = strSQL
            Using obj_SqlData As OleDbDataReader = SqlCommand.ExecuteReader()
                obj_Dt.Load(obj_SqlData)
            End Using
            ' Closes the connection before returning; Finally still disposes both objects.
            SqlCon.Close()
            Return obj_Dt
        Catch ex As Exception
            mySettings.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message) + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            obj_Dt = Nothing
        Finally
            SqlCommand.Dispose()
            SqlCon.Dispose()
        End Try
        ' Reached only after the Catch has run, because the Try returns directly on success.
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds patients whose number ends with the given text, ignoring case. The parameter is
    ''' prefixed with a % wildcard and compared against UPPER(pt_no), so 123 matches A00123 and 0123
    ''' but not 1234. An empty pt_no leaves a lone % that matches every non-null number, and a pt_no
    ''' of Nothing fails at ToString.
    ''' </summary>
    Public Function GetPatientinformation(ByVal pt_no As String) As DataTable
        Dim Str_Query As String = ""
        Dim Data_table_Customer As New DataTable()
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            Str_Query = "select * from patient where upper(pt_no) like '%' || ?"
            _OleDbCommand.Parameters.AddWithValue("pt_no", pt_no.ToString.Trim.ToUpper)
            _OleDbCommand.CommandText = Str_Query
            Using Obj_DataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Data_table_Customer.Load(Obj_DataReader)
            End Using
            Return Data_table_Customer
        Catch ex As Exception
            _appSetting.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message) + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception(ex.Message)
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new payment-form option when PFOP_SLNO is 0, and otherwise updates the row with
    ''' that serial. Both paths run in one transaction; the function returns True after commit and
    ''' False after rollback.
    ''' </summary>
    Public Function SaveCRMIssue(_CrmIssue As CrmIssue) As Boolean
        Dim mySettings As New AppSettings
        Dim SqlCommand As OleDbCommand
        Dim SqlCon As New OleDbConnection
        SqlCommand = New OleDbCommand
        Dim Transaction As OleDbTransaction
        Dim strSQL As String = ""
        Dim ln_slno As Integer = 0


        ' The connection is opened and the transaction started before the Try, so a failure here
        ' reaches the caller as an exception rather than as a False return.
        SqlCon.ConnectionString = mySettings.GetConnectionString()
        SqlCon.Open()
        SqlCommand.Connection = SqlCon
        Transaction = SqlCon.BeginTransaction()
        SqlCommand.Transaction = Transaction
        Try

            ' Any nonzero serial is taken as the key of an existing row; an update that matches no
            ' row still commits and returns True.
            If _CrmIssue.PFOP_SLNO = 0 Then
                ' The new serial is one more than the current maximum, with NVL turning an empty
                ' table's NULL into 0. With serials 1 to 7 present, the new row gets 8; the first
                ' row ever gets 1.
                strSQL = "select NVL(MAX(PFOP_SLNO),0) from PFOPTIONS"
                SqlCommand.CommandText = strSQL
                ln_slno = SqlCommand.ExecuteScalar + 1

                strSQL = "INSERT INTO PFOPTIONS(PFOP_SLNO , "
                strSQL &= "    PFC_OPSHNAME  , "
                strSQL &= "    PFC_OPTION  , "
                strSQL &= "    PFC_STATUS ) "
                strSQL &= "  VALUES ( "
                strSQL &= " " & ln_slno & ", "
                strSQL &= " ?, "
                strSQL &= " ?, "
                strSQL &= " ? )"
                ' OleDb binds the ? placeholders by position, not by name, so these three calls
                ' must stay in the order of the VALUES list. If(x, "") sends an empty string in
                ' place of Nothing.
                SqlCommand.Parameters.AddWithValue("PFC_OPSHNAME", If(_CrmIssue.PFC_OPSHNAME, ""))
                SqlCommand.Parameters.AddWithValue("PFC_OPTION", If(_CrmIssue.PFC_OPTION, ""))
                SqlCommand.Parameters.AddWithValue("PFC_STATUS", If(CStr(_CrmIssue.PFC_STATUS), ""))

                SqlCommand.CommandText = strSQL
                SqlCommand.ExecuteNonQuery()
            Else
                strSQL = " UPDATE PFOPTIONS "
                strSQL &= "   SET PFC_OPSHNAME = ?, "
                strSQL &= "       PFC_OPTION = ?, "
                strSQL &= "       PFC_STATUS = ? "
                strSQL &= " WHERE PFOP_SLNO = " & _CrmIssue.PFOP_SLNO & " "
                ' Same positional order as the SET list: short name, option, status.
                SqlCommand.Parameters.AddWithValue("PFC_OPSHNAME", If(_CrmIssue.PFC_OPSHNAME, ""))
                SqlCommand.Parameters.AddWithValue("PFC_OPTION", If(_CrmIssue.PFC_OPTION, ""))
                SqlCommand.Parameters.AddWithValue("PFC_STATUS", If(CStr(_CrmIssue.PFC_STATUS), ""))

                SqlCommand.CommandText = strSQL
                SqlCommand.ExecuteNonQuery()
            End If
            Transaction.Commit()
            SqlCon.Close()
            Return True
        Catch ex As Exception
            ' Undoes the insert or update and then logs; the False return is the only failure
            ' signal the caller receives.
            Transaction.Rollback()
            mySettings.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message) + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            SqlCommand.Dispose()
            SqlCon.Dispose()
        End Try
    End Function

#End Region


#Region "Departments"
    ''' <summary>
    ''' Returns every department (FBGROUP row) with a count of its sub-groups in the outlets column.
    ''' The (+) outer join keeps groups that have no FBSUBGROUP match. The first half of the UNION
    ''' ALL counts matches with a non-null SGC_DESC, and the second half emits unmatched groups with
    ''' a literal 0. For example, a group with sub-groups A and B gives outlets 2, and a group with
    ''' none gives one row with 0.
    ''' </summary>
    Public Function GetDepartments(_department As CrmDepatmentsDto) As DataTable
        Dim Str_Query As String = ""
        Dim Data_table_Customer As New DataTable()
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            Str_Query &= "SELECT FBGROUP.GR_CODE, INITCAP( FBGROUP.GRC_DESCINFO) AS GRC_DESCINFO ,INITCAP(FBGROUP.GRC_DESC) AS GRC_DESC, FBGROUP.GRC_STATUS, COUNT(*) AS outlets   "
            Str_Query &= " FROM FBGROUP,FBSUBGROUP   "
            Str_Query &= " WHERE FBGROUP.GR_CODE=FBSUBGROUP.GR_CODE(+)  "
            Str_Query &= "   AND  FBSUBGROUP.SGC_DESC IS NOT NULL "
            Str_Query &= "   GROUP BY FBGROUP.GR_CODE,  FBGROUP.GRC_DESC,  FBGROUP.GRC_STATUS, FBGROUP.GRC_DESCINFO "
            Str_Query &= "       UNION ALL "
            Str_Query &= "   SELECT FBGROUP.GR_CODE,INITCAP( FBGROUP.GRC_DESCINFO) AS GRC_DESCINFO ,INITCAP(FBGROUP.GRC_DESC) AS GRC_DESC, FBGROUP.GRC_STATUS,0  "
            Str_Query &= "    FROM  FBGROUP, FBSUBGROUP "
            Str_Query &= "    WHERE  FBGROUP.GR_CODE=FBSUBGROUP.GR_CODE(+)  "
            Str_Query &= "     AND  FBSUBGROUP.SGC_DESC IS   NULL "
            Str_Query &= "   GROUP BY FBGROUP.GR_CODE, FBGROUP.GRC_DESC, "
            Str_Query &= "   FBGROUP.GRC_STATUS, FBGROUP.GRC_DESCINFO "


            _OleDbCommand.CommandText = Str_Query
            Using Obj_DataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Data_table_Customer.Load(Obj_DataReader)
            End Using
            Return Data_table_Customer
        Catch ex As Exception
            _appSetting.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message) + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Inserts a department when the passed GR_CODE is 0, and otherwise updates the FBGROUP row
    ''' with that code. Both paths run in one transaction and return True after commit or False
    ''' after rollback.
    ''' </summary>
    Public Function SaveDepartment(_department As CrmDepatmentsDto) As Boolean
        Dim mySettings As New AppSettings
        Dim SqlCommand As OleDbCommand
        Dim SqlCon As New OleDbConnection
        SqlCommand = New OleDbCommand
        Dim Transaction As OleDbTransaction
        Dim strSQL As String = ""
        Dim ln_slno As Integer = 0

        Dim CNT As Integer = 0
        SqlCon.ConnectionString = mySettings.GetConnectionString()
        SqlCon.Open()
        SqlCommand.Connection = SqlCon
        Transaction = SqlCon.BeginTransaction()
        SqlCommand.Transaction = Transaction
        CNT = 0
        Try

            ' As with payment options, an update that matches no row still commits and reports
            ' True.
            If _department.GR_CODE = 0 Then
                ' Same max-plus-one numbering as PFOPTIONS: if the highest GR_CODE is 12, the new
                ' department gets 13.
                strSQL = "select NVL(MAX(GR_CODE),0) from FBGROUP"
                SqlCommand.CommandText = strSQL
                ln_slno = SqlCommand.ExecuteScalar + 1

                strSQL = "INSERT INTO FBGROUP(GR_CODE, "
                strSQL &= " GRC_DESC,"
                strSQL &= " GRC_ALIAS, "
                strSQL &= " GRC_STATUS, "
                strSQL &= " US_CODE, "
                strSQL &= " GRD_EDDATE, "
                strSQL &= " GRC_DESCINFO) "
                strSQL &= " VALUES( "
                strSQL &= " " & ln_slno & ", "
                strSQL &= " ?,"
                strSQL &= " ?,"
                strSQL &= " ?,"
                strSQL &= " ?,"
                ' The edit date comes from the database clock through SYSDATE, so it takes no
                ' parameter and the remaining five values fill the five placeholders.
                strSQL &= " SYSDATE ,"
                strSQL &= " ?) "
                ' The values follow the column order: description, alias, status, user code, then
                ' description info, which is read from the DTO's GRD_DESCINFO property.
                SqlCommand.Parameters.AddWithValue("GRC_DESC", If(_department.GRC_DESC, ""))
                SqlCommand.Parameters.AddWithValue("GRC_ALIAS", If(_department.GRC_ALIAS, ""))
                SqlCommand.Parameters.AddWithValue("GRC_STATUS", If(_department.GRC_STATUS, ""))
                SqlCommand.Parameters.AddWithValue("US_CODE", If(_department.US_CODE, ""))
                SqlCommand.Parameters.AddWithValue("GRC_DESCINFO", If(_department.GRD_DESCINFO, ""))

                SqlCommand.CommandText = strSQL
                SqlCommand.ExecuteNonQuery()
                strSQL = ""
            Else
                strSQL = "UPDATE FBGROUP SET GRC_DESC=?,"
                strSQL &= "GRC_ALIAS=?,"
                strSQL &= "GRC_STATUS=?,"
                strSQL &= " GRC_DESCINFO=?,"
                strSQL &= "US_CODE =? "
                strSQL &= "  WHERE GR_CODE ='" & _department.GR_CODE & "'"
                ' The update's SET list puts GRC_DESCINFO before US_CODE, the reverse of the
                ' insert, so these calls follow the update's order.
                SqlCommand.Parameters.AddWithValue("GRC_DESC", If(_department.GRC_DESC, ""))
                SqlCommand.Parameters.AddWithValue("GRC_ALIAS", If(_department.GRC_ALIAS, ""))
                SqlCommand.Parameters.AddWithValue("GRC_STATUS", If(_department.GRC_STATUS, ""))
                SqlCommand.Parameters.AddWithValue("GRC_DESCINFO", If(_department.GRD_DESCINFO, ""))
                SqlCommand.Parameters.AddWithValue("US_CODE", If(_department.US_CODE, ""))
                SqlCommand.CommandText = strSQL
                SqlCommand.ExecuteNonQuery()
                strSQL = ""
                ' Resets GR_CODE on the passed object after an update. The insert branch never
                ' writes the new code back either, so the object does not carry the key of the row
                ' just saved.
                _department.GR_CODE = 0
            End If
            Transaction.Commit()
            SqlCon.Close()
            Return True
        Catch ex As Exception
            Transaction.Rollback()
            mySettings.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message) + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            SqlCommand.Dispose()
            SqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Fetches full FBGROUP rows by code or by name. A positive GR_CODE such as 4 filters on that
    ''' code. A GR_CODE of 0 matches GRC_DESC ignoring case, and GRC_DESC must then not be Nothing.
    ''' A negative code adds no filter and returns every group.
    ''' </summary>
    Public Function GetDepartmentsDetails(_department As CrmDepatmentsDto) As DataTable
        Dim Str_Query As String = ""
        Dim Data_table_Customer As New DataTable()
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            Str_Query &= "SELECT GR_CODE,GRC_DESC,GRC_DESCINFO,GRC_STATUS,GRC_ALIAS,US_CODE,GRD_EDDATE FROM FBGROUP "
            If _department.GR_CODE > 0 Then
                Str_Query &= "  where GR_CODE='" & _department.GR_CODE & "'"
            ElseIf _department.GR_CODE = 0 Then
                Str_Query &= "  where UPPER(GRC_DESC)=?"
                ' Only the description is upper-cased, not trimmed, so leading or trailing spaces
                ' must match the stored text.
                _OleDbCommand.Parameters.AddWithValue("GRC_DESC", _department.GRC_DESC.ToUpper)
            End If

            _OleDbCommand.CommandText = Str_Query
            Using Obj_DataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Data_table_Customer.Load(Obj_DataReader)
            End Using
            Return Data_table_Customer
        Catch ex As Exception
            _appSetting.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message) + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception(ex.Message)
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#Region "AGENTS UNDER GROUP"
    ''' <summary>
    ''' Lists agent-to-sub-group mappings with the sub-group description and user name. The inner
    ''' joins on SG_CODE and US_CODE leave out any mapping with no matching user or sub-group. On
    ''' failure it logs and returns Nothing.
    ''' </summary>
    Public Function LoadAgentsDetails(Optional ByVal SGCODE As Integer = 0, Optional ByVal USCODE As String = "") As DataTable
        Dim mySettings As New AppSettings
        Dim SqlCommand As OleDbCommand
        Dim SqlCon As New OleDbConnection
        SqlCommand = New OleDbCommand
        Dim obj_Dt As New DataTable
        Dim strSQL As String = ""
        Try
            SqlCon.ConnectionString = mySettings.GetConnectionString()
            SqlCon.Open()
            SqlCommand.Connection = SqlCon
            strSQL &= "SELECT CRMAGENTMAPPING.SG_CODE, "
            strSQL &= "  FBSUBGROUP.SGC_DESC, "
            strSQL &= "  CRMAGENTMAPPING.US_CODE, "
            strSQL &= "  USERS.USC_NAME "
            strSQL &= "FROM CRMAGENTMAPPING, "
            strSQL &= "  USERS, "
            strSQL &= "  FBSUBGROUP "
            strSQL &= "WHERE CRMAGENTMAPPING.SG_CODE=FBSUBGROUP.SG_CODE "
            strSQL &= "AND CRMAGENTMAPPING.US_CODE  =USERS.US_CODE"
            ' Narrows to one mapping only when both arguments are given. SGCODE 3 with an empty
            ' USCODE, or a USCODE with SGCODE 0, still returns every mapping.
            If SGCODE > 0 And USCODE <> "" Then
                strSQL &= "   AND CRMAGENTMAPPING.SG_CODE=" & SGCODE & ""
                strSQL &= "   AND  CRMAGENTMAPPING.US_CODE=?"
                SqlCommand.Parameters.AddWithValue("US_CODE", USCODE)
            End If
            SqlCommand.CommandText = strSQL
            Using obj_SqlData As OleDbDataReader = SqlCommand.ExecuteReader()
                obj_Dt.Load(obj_SqlData)
            End Using
            SqlCon.Close()
            Return obj_Dt
        Catch ex As Exception
            mySettings.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message) + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            obj_Dt = Nothing
        Finally
            SqlCommand.Dispose()
            SqlCon.Dispose()
        End Try
        ' Only the failure path reaches this line.
        Return Nothing
    End Function


    ''' <summary>
    ''' Lists active users (USC_STATUS 'Y') by code and INITCAP name, sorted by name, as candidate
    ''' agents.
    ''' </summary>
    Public Function LoadAgents(Optional ByVal SearchVal As String = "") As DataTable
        Dim Str_Query As String = ""
        Dim Data_table_Customer As New DataTable()
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            Str_Query = "SELECT USERS.US_CODE,initcap(USC_NAME) USC_NAME FROM USERS WHERE USC_STATUS='Y' "
            ' A non-empty SearchVal becomes a contains match on the stored USC_NAME. No UPPER is
            ' applied here, unlike LoadGroups, so the letters' case must match the stored text.
            If SearchVal <> "" Then
                Str_Query &= " AND (USC_NAME LIKE '%' || ? || '%') "
                _OleDbCommand.Parameters.AddWithValue("USC_NAME", SearchVal)
            End If
            Str_Query &= " ORDER By USC_NAME"

            _OleDbCommand.CommandText = Str_Query
            Using Obj_DataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Data_table_Customer.Load(Obj_DataReader)
            End Using
            Return Data_table_Customer
        Catch ex As Exception
            _appSetting.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message) + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception(ex.Message)
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active sub-groups (SGC_STATUS 'Y') by code and INITCAP description, sorted by
    ''' description.
    ''' </summary>
    Public Function LoadGroups(Optional ByVal SearchVal As String = "") As DataTable
        Dim Str_Query As String = ""
        Dim Data_table_Customer As New DataTable()
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            Str_Query = "SELECT FBSUBGROUP.SG_CODE,initcap(FBSUBGROUP.SGC_DESC) SGC_DESC FROM FBSUBGROUP WHERE SGC_STATUS='Y' "
            ' Both the column and the search value are upper-cased, so ab matches stored
            ' descriptions such as LAB or Tab Sales.
            If SearchVal <> "" Then
                Str_Query &= " AND (UPPER(SGC_DESC) LIKE '%' || ? || '%') "
                _OleDbCommand.Parameters.AddWithValue("SGC_DESC", SearchVal.ToUpper)
            End If
            Str_Query &= " ORDER By SGC_DESC"

            _OleDbCommand.CommandText = Str_Query
            Using Obj_DataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Data_table_Customer.Load(Obj_DataReader)
            End Using
            Return Data_table_Customer
        Catch ex As Exception
            _appSetting.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message) + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception(ex.Message)
        Finally
            ' Clearing here keeps this search value from carrying over into the next query run on
            ' the shared command.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region


#End Region

End Class
