' Reads and writes insurance-closing data in an Oracle database over OleDb, for a web application.
' Each public function opens its own connection from AppSettings.GetConnectionString, builds SQL
' with positional "?" parameters, and returns a DTO, DataTable or Boolean. On any exception the
' error is logged through SaveTextToFile and the caller gets Nothing or False instead, so callers
' must check for that. Several queries filter by the session value "HoCode", so they only work
' inside a web request that has a session. GetInsuranceClosingList returns INS_SLNO for each
' policy, and SaveInsuranceClosing uses that same key to close policies.
Imports System.Data.OleDb
Imports System.Configuration
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Partial Public Class InsuranceDAL
    ''' <summary>
    ''' Builds the hospital settings from the HOSPITAL table. Every row read overwrites the same
    ''' DTO, so if there are several rows the last one wins. If there are no rows, the DTO still
    ''' comes back with its default values rather than Nothing.
    ''' </summary>
    Public Function GetHospitalSettings() As IndentHospitalSettingsDto
        Dim _objAppSettings As New AppSettings()
        Dim _connection As New OleDbConnection
        Dim _command As New OleDbCommand
        Dim strSQL As String = ""
        Dim _ObjHospitalSettingsDto As New IndentHospitalSettingsDto
        Try
            _connection.ConnectionString = _objAppSettings.GetConnectionString
            _connection.Open()
            _command.Connection = _connection
            strSQL = " SELECT "
            strSQL = strSQL + "       HO_CODE, "
            strSQL = strSQL + "       HOC_NAME as HospName, "
            ' NVL sets a default when a column is null: the year-start month becomes 4, the
            ' central-hospital flag becomes 'N', and the decimal count becomes '2'.
            strSQL = strSQL + "       NVL(HON_FMONTH,4) HON_FMONTH, "
            strSQL = strSQL + "       NVL(HOC_CENTRALHOSPITAL,'N') HOC_CENTRALHOSPITAL, "
            strSQL = strSQL + "       NVL(HON_DECIMAL,'2') HON_DECIMAL  "
            strSQL = strSQL + "  FROM HOSPITAL  "

            _command.CommandText = strSQL
            Using reader As OleDbDataReader = _command.ExecuteReader()
                While reader.Read()
                    If Not reader.IsDBNull(0) Then _ObjHospitalSettingsDto.HospitalCode = reader.GetValue(0)
                    If Not reader.IsDBNull(1) Then _ObjHospitalSettingsDto.HospitalName = reader.GetValue(1)
                    ' A stored month of 0 is also treated as 4, so both null and 0 give April as
                    ' the financial-year start.
                    If Not reader.IsDBNull(2) Then _ObjHospitalSettingsDto.FinYearStartingMonth = IIf(reader.GetValue(2) = 0, 4, reader.GetValue(2))
                    ' Only an exact "Y" means a central hospital; any other value, including
                    ' lower-case "y", gives False.
                    If Not reader.IsDBNull(3) Then _ObjHospitalSettingsDto.CentralHospital = IIf(reader.GetString(3) = "Y", True, False)
                    ' Both branches of this IIf return the value that was read, so the stored
                    ' decimal count is passed through unchanged.
                    If Not reader.IsDBNull(4) Then _ObjHospitalSettingsDto.HospitalDecimal = IIf(reader.GetValue(4) = 2, 2, reader.GetValue(4))
                End While
            End Using
            _connection.Close()
            Return _ObjHospitalSettingsDto
        Catch ex As Exception
            ' The log line is built from the method name, the error message and the request URL.
            ' Because it reads HttpContext.Current.Request, it depends on a live request.
            _objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _command.Dispose()
            _connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active insurers whose description contains Word. An empty or Nothing Word returns
    ''' all active insurers. Which query runs depends on the session flag and the "Multi" app
    ''' setting.
    ''' </summary>
    Public Function GetInsuranceName(ByVal Word As String) As DataTable
        Dim _command As New OleDbCommand
        Dim _connection As New OleDbConnection
        Dim _objAppSettings As New AppSettings()
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Try
            _connection.ConnectionString = _objAppSettings.GetConnectionString
            _connection.Open()
            _command.Connection = _connection
            Dim strCentralHospital As Object = HttpContext.Current.Session("CentralHospital")
            ' If the "Multi" key is missing from config, it counts as "N", so the simpler
            ' single-hospital query is used.
            Dim strMulti As String = ConfigurationManager.AppSettings("Multi")
            If IsNothing(strMulti) Then
                strMulti = "N"
            End If
            ' Both conditions must be "Y" to use the multi-hospital join. This branch returns an
            ' extra Validnreq column, so the shape of the returned table depends on which branch
            ' ran.
            If strCentralHospital = "Y" And strMulti = "Y" Then
                strSQL = "SELECT  ins.IN_CODE IN_CODE,ins.INC_DESC INC_DESC,NVL(ins.INC_ONLINEVALIDATION,'N') Validnreq "
                strSQL = strSQL + " FROM insurancemaster ins,CUSTOMER_MULTI cusm,insurance_multi insm "
                strSQL = strSQL + " WHERE  "
                strSQL = strSQL + " ins.INC_STATUS='Y'  AND insm.INC_STATUS='Y' "
                If IsNothing(Word) Or Word = "" Then

                Else
                    ' INC_DESC and Word are both upper-cased, so the match ignores case.
                    strSQL = strSQL & "  and upper(ins.INC_DESC) like '%' || UPPER(?) || '%'"
                    _command.Parameters.AddWithValue("?", Word)
                End If
                ' OleDb binds "?" by position, so the parameters must be added in the order their
                ' placeholders appear: the Word parameter first when present, then HoCode.
                strSQL = strSQL & "  AND cusm.MH_CODE    = ? "
                ' If the session has no "HoCode", ToString throws here; the Catch then logs the
                ' error and returns Nothing.
                _command.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                strSQL = strSQL + "  AND insm.mh_code=cusm.mh_code"
                strSQL = strSQL & "  AND cusm.CUC_STATUS ='Y' AND ins.CU_CODE=cusm.CU_CODE AND ins.IN_CODE=insm.IN_CODE "
                strSQL = strSQL + " ORDER BY INC_DESC "
            Else
                strSQL = strSQL & "SELECT insurancemaster.IN_CODE, "
                strSQL = strSQL & "  insurancemaster.INC_DESC "
                strSQL = strSQL & "FROM insurancemaster "
                strSQL = strSQL & "WHERE(insurancemaster.INC_STATUS = 'Y') "
                If IsNothing(Word) Or Word = "" Then

                Else
                    ' For example, Word "star" becomes like '%STAR%', which matches a description
                    ' such as "Abc Star Cover".
                    strSQL = strSQL & "  and upper(insurancemaster.INC_DESC) like '%' || UPPER(?) || '%'"
                    _command.Parameters.AddWithValue("?", Word)
                End If
                strSQL = strSQL & "ORDER BY insurancemaster.INC_DESC ASC"
            End If

            _command.CommandText = strSQL
            Using reader As OleDbDataReader = _command.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            _objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _command.Dispose()
            _connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists policies that are still valid today or later, with optional filters. Blank filters are
    ''' skipped. A Nothing argument throws on Trim, and the method then returns Nothing.
    ''' </summary>
    Public Function GetInsuranceClosingList(ByVal InsCode As String, ByVal PatientNo As String, ByVal PatientName As String, ByVal PolicyNo As String) As DataTable
        Dim _command As New OleDbCommand
        Dim _connection As New OleDbConnection
        Dim _objAppSettings As New AppSettings
        Dim strSQL As String = ""
        Dim dt As New DataTable

        Try
            _connection.ConnectionString = _objAppSettings.GetConnectionString
            _connection.Open()
            _command.Connection = _connection
            ' The outer query wraps the ordered inner query so that rownum is applied after the
            ' sort. This keeps the 100 policies with the highest INS_SLNO, not 100 arbitrary rows.
            strSQL = "SELECT * from  ( "
            strSQL = strSQL + "SELECT patinsurance.PT_NO PatientNo, "
            strSQL = strSQL + "  initcap(SALUTATION.SAC_ALIAS ||'  '|| patient.PTC_PTNAME)PatientName, "
            strSQL = strSQL + "  patinsurance.IN_CODE, "
            strSQL = strSQL + "  patinsurance.INS_POLICYNO PolicyNo , "
            strSQL = strSQL + "  to_char(patinsurance.IND_PFDATE,'dd/mm/yyyy') IND_PFDATE  , "
            strSQL = strSQL + "  to_char( patinsurance.ind_pto,'dd/mm/yyyy') ind_pto , "
            ' checkbox and currentfield are constant columns that only add placeholder fields to
            ' the result.
            strSQL = strSQL + "  '' AS checkbox, "
            strSQL = strSQL + "  patinsurance.INS_SLNO, "
            ' PatStatus is 'N' when the outer join finds no admission row. Otherwise it is 'AD'
            ' when ipc_status is null or 'N', and 'DISC' for any other status.
            strSQL = strSQL + "  0 currentfield , initcap (insurancemaster.INC_DESC) InsDesc  ,   DECODE (ipadmiss.pt_no ,'','N', decode (   nvl(ipadmiss.ipc_status,'N'), 'N' , 'AD','DISC')) PatStatus  "
            ' The to_char/to_date round trip removes the time part, so CLStatus is 'CL' only when
            ' the valid-to date falls on today's calendar date, and 'NCL' otherwise.
            strSQL = strSQL + " , decode (  to_date( to_char(patinsurance.ind_pto,'dd/MM/yyyy'),'dd/mm/yyyy') ,to_date( to_char(sysdate,'dd/mm/yyyy'),'dd/mm/yyyy') , 'CL' , 'NCL')  CLStatus   "
            strSQL = strSQL + "FROM patinsurance, "
            strSQL = strSQL + "  patient , Salutation,insurancemaster  , ipadmiss  "
            strSQL = strSQL + "WHERE   patinsurance.pt_no = ipadmiss.PT_NO (+) and patinsurance.INS_SLNO = ipadmiss.INS_SLNO (+)  AND   PATIENT.SA_CODE = SALUTATION.SA_CODE(+)  and      patinsurance.PT_NO  = patient.PT_NO "
            ' Combined with the trunc, this keeps policies whose valid-to time is anywhere from
            ' midnight today onward.
            strSQL = strSQL + "AND  patinsurance.ind_pto >= trunc(sysdate)"
            If InsCode.Trim() = "" Then

            Else
                ' Parameters are added in placeholder order: InsCode, HoCode, PatientNo,
                ' PatientName, PolicyNo. Any that are blank are left out of both the SQL and the
                ' parameter list.
                strSQL = strSQL + "AND patinsurance.IN_CODE    = ? "
                _command.Parameters.AddWithValue("?", InsCode)
            End If
            strSQL = strSQL + "AND patinsurance.ptc_mhcode = ?"
            _command.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
            strSQL = strSQL & " and patinsurance.IN_CODE = insurancemaster.IN_CODE  "
            If PatientNo.Trim = "" Then

            Else
                strSQL = strSQL + " and patient.pt_no = ? "
                _command.Parameters.AddWithValue("?", PatientNo)
            End If
            If PatientName.Trim = "" Then

            Else
                strSQL = strSQL + " and upper(patient.PTC_PTNAME)  like  '%' || UPPER(?) || '%' "
                _command.Parameters.AddWithValue("?", PatientName)
            End If
            If PolicyNo.Trim = "" Then

            Else
                ' The policy number must match exactly, ignoring case. The patient name above uses
                ' a substring match instead.
                strSQL = strSQL + " and upper(patinsurance.INS_POLICYNO) = UPPER(?) "
                _command.Parameters.AddWithValue("?", PolicyNo)
            End If
            strSQL = strSQL + "  order by patinsurance.INS_SLNO desc "
            strSQL = strSQL + " ) where rownum<=100"
            _command.CommandText = strSQL
            Using reader As OleDbDataReader = _command.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            _objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _command.Dispose()
            _connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Closes every policy in the DTO in a single transaction. For each one it sets the valid-to
    ''' date and writes an APPLOG audit row. Any failure rolls back all earlier updates and returns
    ''' False. An empty list commits nothing and returns True.
    ''' </summary>
    Public Function SaveInsuranceClosing(ByVal _objInsuranceClosingDto As InsuranceClosingDto) As Boolean
        Dim _objAppSettings As New AppSettings()
        Dim _connection As New OleDb.OleDbConnection
        Dim _command As New OleDb.OleDbCommand
        Dim _transaction As OleDbTransaction = Nothing
        Dim count As Integer = 0
        Dim strSQL As String = ""
        ' Today's date as dd/MM/yy is written into the SQL text itself, to build the "to" part of
        ' the audit message.
        Dim TodayDate As String = DateTime.Today.ToString("dd/MM/yy")
        Try
            _connection.ConnectionString = _objAppSettings.GetConnectionString()
            _connection.Open()
            _command.Connection = _connection
            _transaction = _connection.BeginTransaction
            _command.Transaction = _transaction

            'update on patinsurance table
            For Each dto As InsDto In _objInsuranceClosingDto.InsClosing
                ' Setting ind_pto to sysdate keeps the policy in today's closing list, because the
                ' list filters on ind_pto >= trunc(sysdate), and shows it as CLStatus 'CL'.
                strSQL = "update patinsurance set patinsurance.ind_pto =sysdate where patinsurance.INS_SLNO = ? "

                _command.CommandText = strSQL
                ' The same command object is reused for both statements in every loop iteration,
                ' so the old parameters must be cleared before binding new ones.
                _command.Parameters.Clear()
                ' A Nothing serial number is bound as an empty string rather than left unset.
                _command.Parameters.AddWithValue("?", If(dto.Ins_Slno, ""))
                _command.ExecuteNonQuery()

                'insert on applog table
                strSQL = " INSERT INTO APPLOG (  APC_MODULE ,  "
                strSQL += "APD_DATE , "
                strSQL += "APC_DOCNO , "
                strSQL += "APD_DOCDATE , "
                strSQL += "APC_TYPE ,"
                strSQL += "APC_BEFORE ,  "
                strSQL += " APC_ACTION ,  "
                strSQL += "APC_AFTER ,  "
                strSQL += " PT_NO ,   "
                strSQL += "US_CODE ,  "
                strSQL += " CREATED_US_CODE , "
                strSQL += " apc_mhcode,  "
                strSQL += " apc_machine, "
                strSQL += "apc_modulefrom ,"
                strSQL += "  Apc_Reason )"
                strSQL += " VALUES ( 'IN', SYSDATE,"
                strSQL += " ? , SYSDATE,  "
                strSQL += "'Insurance Closing',"
                strSQL += " 'Insurance valid upto: ' || ? || ' Change Request ',"
                strSQL += " 'M' , 'Insurance valid upto changed from  ' || ? || ' to  " & TodayDate & "',"
                strSQL += " ? , "
                strSQL += " ? ,"
                strSQL += " ? ,"
                strSQL += " ?,"
                strSQL += " ?, "
                strSQL += "  'Insurance.web' || 'Ver. 15.',"
                strSQL += " 'Insurance Closing'  )  "

                _command.CommandText = strSQL
                _command.Parameters.Clear()
                ' The eight values map in order to APC_DOCNO, the APC_BEFORE text, the APC_AFTER
                ' text, PT_NO, US_CODE, CREATED_US_CODE, apc_mhcode and apc_machine.
                ' Ins_Valid_Upto is bound twice because it appears in two messages. For example, a
                ' value X gives APC_AFTER "Insurance valid upto changed from X to" followed by
                ' today's date.
                _command.Parameters.AddWithValue("?", If(dto.Ins_Slno, ""))
                _command.Parameters.AddWithValue("?", If(dto.Ins_Valid_Upto, ""))
                _command.Parameters.AddWithValue("?", If(dto.Ins_Valid_Upto, ""))
                _command.Parameters.AddWithValue("?", If(dto.PT_NO, ""))
                _command.Parameters.AddWithValue("?", If(dto.US_CODE, ""))
                _command.Parameters.AddWithValue("?", If(dto.US_CODE, ""))
                _command.Parameters.AddWithValue("?", If(dto.MH_CODE, ""))
                _command.Parameters.AddWithValue("?", If(_objAppSettings.GetClientIPAddress, ""))
                _command.ExecuteNonQuery()

            Next

            _transaction.Commit()
            Return (True)
        Catch ex As Exception
            _objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The transaction is Nothing if the failure happened before BeginTransaction, for
            ' example in Open, so there is nothing to roll back in that case.
            If _transaction IsNot Nothing Then _transaction.Rollback()
            Return (False)
        Finally
            _command.Dispose()
            _connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every row of bulk_msms_setting as a DataTable, or Nothing on error.
    ''' </summary>
    Public Function BulkSms() As DataTable
        Dim AppSettings As New AppSettings
        Dim connection As New OleDb.OleDbConnection
        Dim command As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim strDecimal As String = ""
        Try
            connection.ConnectionString = AppSettings.GetConnectionString
            connection.Open()

            command.Connection = connection
            strSQL = "select * from bulk_msms_setting"
            command.CommandText = strSQL
            Using reader As OleDb.OleDbDataReader = command.ExecuteReader
                dt.Load(reader)
            End Using
            connection.Close()
            Return dt


        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Besides the standard error entry, the failing SQL text is logged on its own.
            AppSettings.SaveTextToFile(strSQL, Nothing, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function
End Class
