' Read-only lookups for an Oracle database, used for batch counts, attached insurance files, query
' attachments and registration-expiry alerts; every method runs independently and none shares
' state with another. Each one opens its own OleDb connection from the AppSettings connection
' string, builds the SQL text, binds positional "?" values and loads the reader into a new
' DataTable that it returns. On any exception it logs the method name, the message and the current
' request's RawUrl through SaveTextToFile, then returns Nothing. The finally block disposes the
' command and the connection in both cases. Most methods scope rows to the hospital code held in
' the session under "HoCode", so they expect a live HTTP request with session state. Date
' arguments are written into the SQL as invariant dd/MM/yyyy text, and the day is widened to
' 00:00:00 or 23:59:59.
Imports System.Data.OleDb
Imports System.Web

Partial Public Class InsuranceDAL
    ''' <summary>
    ''' Returns a one-row table whose BatchCount column counts the collection rows for BatchNo that
    ''' are neither cancelled nor finished. A Nothing BatchNo is bound as an empty string.
    ''' </summary>
    Public Function GetBatchCount(Optional ByVal BatchNo As String = "") As DataTable
        Dim ObjOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim objAppSettings As New AppSettings
        Dim SQL As String = ""
        Dim dt As New DataTable
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            ObjOleDbCommand.Connection = objOleDbConnection

            ' Nvl turns a NULL flag into 'N', so a row whose cancel or finish flag was never set
            ' still counts as open.
            SQL = "Select Count(*) BatchCount From Recpcollectionmast Where Nvl(Rcc_Cancel,'N') = 'N' And Nvl(Rcc_Finish,'N') = 'N' And Rc_No =  ?"
            ' OleDb ignores parameter names and binds by position, so the order of AddWithValue
            ' calls must match the order of the "?" marks in the SQL text.
            ObjOleDbCommand.Parameters.AddWithValue("?", If(BatchNo, ""))

            ObjOleDbCommand.CommandText = SQL
            Using ObjDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader
                dt.Load(ObjDataReader)
            End Using
            ' The finally block still runs after this Return, so the table is handed back only
            ' after the command and connection are disposed.
            Return dt
        Catch ex As Exception
            ' The log call reads HttpContext.Current.Request, so this handler also depends on a
            ' current HTTP request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing rather than an empty table on failure, and must test for it
            ' before reading rows.
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active doctors who are linked to the session's hospital and whose registration expires
    ''' on or before the end of Dt, including registrations that have already expired.
    ''' </summary>
    Public Function GetDoctorExpiry(ByVal Dt As Date) As DataTable
        Dim ObjOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim objAppSettings As New AppSettings
        Dim SQL As String = ""
        Dim dt1 As New DataTable
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            ObjOleDbCommand.Connection = objOleDbConnection

            SQL = ""
            SQL += "SELECT initcap(DOC_NAME) DOC_NAME, "
            SQL += "  speciality.SP_CODE, "
            SQL += "  initcap(SPC_DESC) SPC_DESC, "
            SQL += "  DOC_REGNO, "
            SQL += "  DOC_MOBILE, "
            SQL += "  DOD_REGEXPDATE ExpDate "
            SQL += " FROM doctor, "
            SQL += "  doctor_multi, "
            SQL += "  multihospital, "
            SQL += "  speciality "
            ' The (+) outer join keeps doctors who have no speciality row; for them SP_CODE and
            ' SPC_DESC come back NULL.
            SQL += "WHERE doctor.sp_code                 =speciality.sp_code(+) "
            ' A doctor must be active in three places: the doctor row, the hospital row and the
            ' doctor-to-hospital link. NVL treats a missing status as inactive.
            SQL += "AND NVL(doctor.DOC_STATUS,'N')       ='Y' "
            SQL += "AND NVL(multihospital.MHC_STATUS,'N')='Y' "
            SQL += "AND NVL(doctor_multi.DOC_STATUS,'N') ='Y' "
            SQL += "AND multihospital.mh_code = ? "
            ' This is the only positional parameter in the query, so appending the later clauses
            ' after it does not change binding. If the session has no HoCode, ToString throws and
            ' the method logs the error and returns Nothing.
            ObjOleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString)
            SQL += "AND doctor.do_code                   =doctor_multi.do_code "
            SQL += "AND multihospital.mh_code            =doctor_multi.mh_code "
            ' Any time of day in Dt is reduced to its date and paired with 23:59:59, so expiries
            ' at any moment on that day are included. InvariantCulture keeps the separators as "/"
            ' whatever the server culture is.
            SQL += "AND DOD_REGEXPDATE <=  To_date('" & Dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss') "

            ObjOleDbCommand.CommandText = SQL
            Using ObjDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader
                dt1.Load(ObjDataReader)
            End Using
            Return dt1
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns file paths for one request serial number whose request date falls between fromDate
    ''' and todate, filtered to the session hospital. callfrom chooses the table. An empty callfrom
    ''' reads procedure requests. "Preapproval" reads pre-approval requests. Any other value leaves
    ''' SQL empty, so execution fails and the method returns Nothing after logging.
    ''' </summary>
    Public Function GetApproveFile_detl(ByVal inc_slno As String, ByVal fromDate As Date, ByVal todate As Date, Optional ByVal callfrom As String = "") As DataTable
        Dim ObjOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim objAppSettings As New AppSettings
        Dim SQL As String = ""
        Dim dt As New DataTable
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            ObjOleDbCommand.Connection = objOleDbConnection
            ' This centrlHO value is read from the session but is not used by either query.
            Dim centrlHO = HttpContext.Current.Session("CentralHospital")
            SQL = ""
            If callfrom = "" Then
                SQL += " SELECT DISTINCT INSPROCREQMST.INC_SLNO, "
                SQL += "  INC_APPRFILEPATH apprfilepath, "
                SQL += "  IDC_FILEPATH "
                SQL += "FROM INSPROCREQMST, "
                SQL += "  ins_filedetl "
                ' The status test on ins_filedetl below has no (+), so this branch returns only
                ' requests that have at least one file row with status 'A'.
                SQL += "WHERE ins_filedetl.iqc_slno(+)=INSPROCREQMST.inc_slno "
                SQL += "AND INS_FILEDETL.IDC_STATUS   ='A' "
                SQL += "AND INSPROCREQMST.inc_slno    =? "
                ObjOleDbCommand.Parameters.AddWithValue("?", If(inc_slno, ""))
                ' Example of the date range: a fromDate and todate on the same calendar day give
                ' the range from 00:00:00 to 23:59:59 of that day, covering every request made on
                ' it.
                SQL += " and INSPROCREQMST.INS_DATE between to_date('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                SQL += " and  to_date('" & todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss') "
                SQL += "AND INSPROCREQmst.INC_MHCODE =? "
                ' This is the second positional value; it binds to the INC_MHCODE "?" that follows
                ' the serial number "?".
                ObjOleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                SQL += "ORDER BY INSPROCREQMST.INC_SLNO DESC"
            ElseIf callfrom = "Preapproval" Then
                ' This branch has no file-status filter, so the outer join also returns a
                ' pre-approval request that has no files, with IDC_FILEPATH as NULL.
                SQL += " SELECT DISTINCT INSPREREQMST.INSPRE_SLNO, "
                SQL += "  IDC_FILEPATH "
                SQL += "FROM INSPREREQMST, "
                SQL += "  ins_filedetl "
                SQL += "WHERE ins_filedetl.iqc_slno(+)=INSPREREQMST.INSPRE_SLNO "
                SQL += "AND INSPREREQMST.INSPRE_SLNO    =? "
                ObjOleDbCommand.Parameters.AddWithValue("?", If(inc_slno, ""))
                SQL += " and INSPREREQMST.INSPRE_DATE between to_date('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                SQL += " and  to_date('" & todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss') "
                SQL += "AND INSPREREQMST.MH_CODE =? "
                ObjOleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                SQL += "ORDER BY INSPREREQMST.INSPRE_SLNO DESC"
            End If
            ObjOleDbCommand.CommandText = SQL
            Using ObjDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader
                dt.Load(ObjDataReader)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the file paths and their sequence numbers for one procedure request in the session
    ''' hospital, limited to file rows with status 'I' or 'Q'. No date range is applied.
    ''' </summary>
    Public Function GetattachFile_detl(ByVal inc_slno As String) As DataTable
        Dim ObjOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim objAppSettings As New AppSettings
        Dim SQL As String = ""
        Dim dt As New DataTable
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()

            ObjOleDbCommand.Connection = objOleDbConnection
            SQL = ""
            SQL += " SELECT DISTINCT INSPROCREQMST.INC_SLNO, "
            SQL += "  IDC_FILEPATH ,IDN_SEQUENCE "
            SQL += "FROM INSPROCREQMST, "
            SQL += "  ins_filedetl "
            SQL += "WHERE ins_filedetl.iqc_slno(+)=INSPROCREQMST.inc_slno "
            ' As with the approved-file query, this filter on the outer-joined table means a
            ' request with no 'I' or 'Q' file returns no rows.
            SQL += "AND INS_FILEDETL.IDC_STATUS IN ('I','Q') "
            SQL += "AND INSPROCREQMST.inc_slno    =? "
            ObjOleDbCommand.Parameters.AddWithValue("?", If(inc_slno, ""))
            SQL += "AND INSPROCREQmst.INC_MHCODE =? "
            ObjOleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
            SQL += "ORDER BY INSPROCREQMST.INC_SLNO DESC"

            ObjOleDbCommand.CommandText = SQL
            Using ObjDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader
                dt.Load(ObjDataReader)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per query raised on a request in the session hospital, ordered by query
    ''' sequence. Each row carries the file paths attached to that query with status 'I' or 'Q'.
    ''' </summary>
    Public Function GetattachFile_detlByQueryask(ByVal inc_slno As String) As DataTable
        Dim ObjOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim objAppSettings As New AppSettings
        Dim SQL As String = ""
        Dim dt As New DataTable
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()

            ObjOleDbCommand.Connection = objOleDbConnection
            SQL = ""
            SQL += "SELECT DISTINCT INS_QUERY.IQC_SLNO , "
            SQL += "  IQN_SEQUENCE, "
            SQL += "  IQC_QUERYASK, "
            SQL += "  IQD_ASKEDDATE, "
            SQL += "  ins_query.IQC_SLNO, "
            SQL += "  ins_query.IQN_SEQUENCE, "
            SQL += "  IQC_QUERYTYPE, "
            SQL += "  IQC_QUERYREPLID, "
            ' The scalar subquery joins all matching file paths into one string. Each path becomes
            ' an XML element with a trailing comma, EXTRACT('//text()') concatenates their text,
            ' and RTRIM removes the last comma. Two files a.pdf and b.pdf give "a.pdf,b.pdf". A
            ' query with no files gives NULL.
            SQL += "  (SELECT RTRIM(XMLAGG(XMLELEMENT(e,IDC_FILEPATH "
            SQL += "    || ',')).EXTRACT('//text()'),',') IDC_FILEPATH "
            SQL += "  FROM INS_FILEDETL "
            SQL += "  WHERE INS_FILEDETL.IQC_SLNO  =INS_QUERY.IQC_SLNO "
            SQL += "  AND INS_FILEDETL.IDC_STATUS IN ('I','Q') "
            ' Files are matched on both the serial number and the query sequence, so each query
            ' row shows only its own attachments and not those of other queries on the same
            ' request.
            SQL += "  AND ins_query.iqn_sequence   =INS_FILEDETL.IDN_QUERYSEQUENCE "
            SQL += "  ) IDC_FILEPATH "
            SQL += "FROM ins_query "
            SQL += "WHERE INS_QUERY.IQC_SLNO =? "
            ObjOleDbCommand.Parameters.AddWithValue("?", If(inc_slno, ""))
            SQL += "AND INS_QUERY.MH_CODE    =? "
            ObjOleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
            SQL += "ORDER BY INS_QUERY.IQN_SEQUENCE"

            ObjOleDbCommand.CommandText = SQL
            Using ObjDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader
                dt.Load(ObjDataReader)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same shape as GetattachFile_detlByQueryask, but the aggregated paths are the files with
    ''' status 'E' or 'D' for each query sequence.
    ''' </summary>
    Public Function GetattachFile_detlByQueryreply(ByVal inc_slno As String) As DataTable
        Dim ObjOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim objAppSettings As New AppSettings
        Dim SQL As String = ""
        Dim dt As New DataTable
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()

            ObjOleDbCommand.Connection = objOleDbConnection
            SQL = ""
            SQL += "SELECT DISTINCT INS_QUERY.IQC_SLNO , "
            SQL += "  IQN_SEQUENCE, "
            SQL += "  IQC_QUERYASK, "
            SQL += "  IQD_ASKEDDATE, "
            SQL += "  ins_query.IQC_SLNO, "
            SQL += "  ins_query.IQN_SEQUENCE, "
            SQL += "  IQC_QUERYTYPE, "
            SQL += "  IQC_QUERYREPLID, "
            SQL += "  (SELECT RTRIM(XMLAGG(XMLELEMENT(e,IDC_FILEPATH "
            SQL += "    || ',')).EXTRACT('//text()'),',') IDC_FILEPATH "
            SQL += "  FROM INS_FILEDETL "
            SQL += "  WHERE INS_FILEDETL.IQC_SLNO  =INS_QUERY.IQC_SLNO "
            ' Only this status list differs from the asked-query version; everything else in the
            ' query must stay in step with that method.
            SQL += "  AND INS_FILEDETL.IDC_STATUS IN ('E','D') "
            SQL += "  AND ins_query.iqn_sequence   =INS_FILEDETL.IDN_QUERYSEQUENCE "
            SQL += "  ) IDC_FILEPATH "
            SQL += "FROM ins_query "
            SQL += "WHERE INS_QUERY.IQC_SLNO =? "
            ObjOleDbCommand.Parameters.AddWithValue("?", If(inc_slno, ""))
            SQL += "AND INS_QUERY.MH_CODE    =? "
            ObjOleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
            SQL += "ORDER BY INS_QUERY.IQN_SEQUENCE"

            ObjOleDbCommand.CommandText = SQL
            Using ObjDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader
                dt.Load(ObjDataReader)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists registrations that expire on or before the end of Dt, across all hospitals, with no
    ''' session filter and no parameters. A hoc_status of exactly "Y" reads the Multihospital table.
    ''' Any other value, including Nothing or lowercase "y", reads the Hospital table.
    ''' </summary>
    Public Function GetHospitalExpiry(ByVal Dt As Date, ByVal hoc_status As String) As DataTable
        Dim ObjOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim objAppSettings As New AppSettings
        Dim SQL As String = ""
        Dim dt1 As New DataTable
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            ObjOleDbCommand.Connection = objOleDbConnection
            If hoc_status = "Y" Then
                SQL = ""
                ' Both branches alias their columns to HOC_NAME, senderID and ExpDate, so callers
                ' can read the result the same way whichever table it came from.
                SQL += "SELECT initcap(MHC_DESC) HOC_NAME,HOC_SENDERID senderID, "
                SQL += "  MHD_REGEXPDATE ExpDate "
                SQL += "FROM Multihospital "
                SQL += "where MHD_REGEXPDATE <=  To_date('" & Dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            Else
                SQL = ""
                SQL += "SELECT initcap(HOC_NAME) HOC_NAME,HOC_SENDERID senderID, "
                SQL += "  HOD_REGEXPDATE ExpDate "
                SQL += "FROM Hospital "
                SQL += "where HOD_REGEXPDATE <=  To_date('" & Dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            End If
            ObjOleDbCommand.CommandText = SQL
            Using ObjDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader
                dt1.Load(ObjDataReader)
            End Using
            Return dt1
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Like GetHospitalExpiry, but the Multihospital branch is limited to the session's hospital,
    ''' while the Hospital branch still returns every matching hospital.
    ''' </summary>
    Public Function GetHospitalExpiryalert(ByVal Dt As Date, ByVal hoc_status As String) As DataTable
        Dim ObjOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim objAppSettings As New AppSettings
        Dim SQL As String = ""
        Dim dt1 As New DataTable
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            ObjOleDbCommand.Connection = objOleDbConnection
            If hoc_status = "Y" Then
                SQL = ""
                SQL += "SELECT initcap(MHC_DESC) HOC_NAME,HOC_SENDERID senderID, "
                SQL += "  MHD_REGEXPDATE ExpDate "
                SQL += "FROM Multihospital "
                SQL += "where mh_code=? and MHD_REGEXPDATE <=  To_date('" & Dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
                ' Concatenating with "" turns a missing session value into an empty string instead
                ' of throwing, so the query runs and simply matches on that empty code.
                ObjOleDbCommand.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("HoCode") & ""))
            Else
                SQL = ""
                SQL += "SELECT initcap(HOC_NAME) HOC_NAME,HOC_SENDERID senderID, "
                SQL += "  HOD_REGEXPDATE ExpDate "
                SQL += "FROM Hospital "
                SQL += "where HOD_REGEXPDATE <=  To_date('" & Dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            End If
            ObjOleDbCommand.CommandText = SQL
            Using ObjDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader
                dt1.Load(ObjDataReader)
            End Using
            Return dt1
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
End Class
