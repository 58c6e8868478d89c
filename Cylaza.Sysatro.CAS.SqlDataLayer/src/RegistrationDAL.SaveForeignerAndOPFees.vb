' Registration data access reads and writes patient registration data through OleDb, using Oracle
' SQL functions such as NVL, TO_DATE and SYSDATE. Every method opens its own connection from
' AppSettings.GetConnectionString, binds values to positional "?" placeholders, and disposes the
' command and connection in Finally. On error each method logs through SaveTextToFile with the
' current request URL, then rethrows the exception wrapped in one whose message is "Failed ".
' SaveForeigner is the only writer and runs in a transaction; the other methods load one result
' set into a DataTable. GetRegType and OpPrinterHead take the hospital code from the "HoCode"
' session entry, so they need a live web request with session state.
#Region "--- Import References -------------------------------------------------"

Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.SqlClient
Imports System
Imports System.Reflection
Imports System.Web

#End Region
Partial Public Class RegistrationDAL

#Region "PatientRegistration Methods"

    ''' <summary>
    ''' Upserts a patient's passport and document details in CFORM: it looks up PT_NO, then runs
    ''' either an UPDATE or an INSERT in the same transaction. It returns True only after the
    ''' commit; any failure throws rather than returning False.
    ''' </summary>
    Public Function SaveForeigner(ByVal _PatientDto As PatientDto) As Boolean
        Dim cSettings As AppSettings = New AppSettings
        Dim SqlConn As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim SqlComm As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim SqlTxn As OleDb.OleDbTransaction
        Dim sQuery As String = ""
        Dim Val As String = ""
        Try
            SqlConn.ConnectionString = cSettings.GetConnectionString
            SqlConn.Open()
            ' Refreshes the shared sClinicalUser field before any query runs.
            sClinicalUser = cSettings.GetClinicalUser()
            SqlComm.Connection = SqlConn
            ' The transaction must be attached to the command, because OleDb rejects a command
            ' that runs on a connection with a pending transaction unless its Transaction property
            ' is set.
            SqlTxn = SqlConn.BeginTransaction
            SqlComm.Transaction = SqlTxn
            sQuery = "Select PT_NO FROM CFORM WHERE PT_NO=?"
            SqlComm.CommandText = sQuery
            ' A null PtNo is sent as an empty string rather than Nothing.
            SqlComm.Parameters.AddWithValue("?", If(_PatientDto.PtNo, ""))
            ' When no row matches, ExecuteScalar returns Nothing, and Val becomes Nothing. In VB,
            ' Nothing <> "" is False, so a missing patient falls through to the INSERT branch.
            Val = SqlComm.ExecuteScalar
            ' OleDb binds "?" placeholders by position, not by name, so the lookup parameter must
            ' be removed before the next statement's parameters are added.
            SqlComm.Parameters.Clear()
            If Val <> "" Then
                ' The parameter order below must follow the placeholders exactly: nationality,
                ' passport, issue place, four dates, issue details, remarks, document number, and
                ' finally PT_NO for the WHERE clause. CFD_EDDATE is set to the database server's
                ' time.
                sQuery = "UPDATE CFORM "
                sQuery += " SET CFC_NATIONALTY = ?, CFC_PASSPORTNO = ?"
                sQuery += ",CFC_ISSUEPLACE = ?,"
                sQuery += " CFD_ISSUEDDATE = TO_DATE(?,'dd/mm/yyyy') ,"

                sQuery += " CFD_PASSPORTEXPIRY = TO_DATE(?,'dd/mm/yyyy'),"
                sQuery += " CFD_DOCDATE = TO_DATE(?,'dd/mm/yyyy'),"
                sQuery += " CFD_DOCEXPIRY = TO_DATE(?,'dd/mm/yyyy'),"
                sQuery += " CFC_DOCISSUE = ?,CFC_REMARKS = ?, CFC_DOCNO =?, "
                sQuery += " CFD_EDDATE= SYSDATE "
                sQuery += " WHERE PT_NO = ?"
                ' VB's Trim turns Nothing into an empty string, so null text fields are stored as
                ' empty values instead of failing.
                SqlComm.Parameters.AddWithValue("?", Trim(_PatientDto.FNationality))
                SqlComm.Parameters.AddWithValue("?", Trim(_PatientDto.PassportNo))
                SqlComm.Parameters.AddWithValue("?", Trim(_PatientDto.IssuePlace))
                ' The .NET pattern "dd/MM/yyyy" with the invariant culture yields
                ' day/month/four-digit year with slashes, which matches the Oracle mask
                ' 'dd/mm/yyyy'. Capital MM is required here, because lowercase mm in .NET means
                ' minutes.
                SqlComm.Parameters.AddWithValue("?", _PatientDto.PassIssueDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                SqlComm.Parameters.AddWithValue("?", _PatientDto.PassExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                SqlComm.Parameters.AddWithValue("?", _PatientDto.DocIssuedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                SqlComm.Parameters.AddWithValue("?", _PatientDto.DocExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                SqlComm.Parameters.AddWithValue("?", Trim(_PatientDto.IssuesDetails))
                SqlComm.Parameters.AddWithValue("?", Trim(_PatientDto.PassRemarks))
                SqlComm.Parameters.AddWithValue("?", Trim(_PatientDto.DocNo))
                SqlComm.Parameters.AddWithValue("?", If(_PatientDto.PtNo, ""))
            Else
                ' The INSERT column order differs from the UPDATE: the document number and issue
                ' details come before the document dates. The parameter list below therefore has
                ' its own order and cannot be copied from the UPDATE branch.
                sQuery = "INSERT INTO CFORM"
                sQuery += "(PT_NO,CFC_NATIONALTY, CFC_PASSPORTNO, CFC_ISSUEPLACE,CFD_ISSUEDDATE,"
                sQuery += "CFD_PASSPORTEXPIRY,CFC_DOCNO,CFC_DOCISSUE,CFD_DOCDATE,"
                sQuery += " CFD_DOCEXPIRY, CFC_REMARKS, CFD_EDDATE)"
                sQuery += " VALUES (?,?,?"
                sQuery += ",?,TO_DATE(?, 'dd/mm/yyyy'),"
                sQuery += " TO_DATE(?,'dd/mm/yyyy') , "
                sQuery += "?, ?,"
                sQuery += " TO_DATE(?,'dd/mm/yyyy'), "
                sQuery += " TO_DATE(?,'dd/mm/yyyy') ,"
                sQuery += "?,SYSDATE)"
                SqlComm.Parameters.AddWithValue("?", Trim(_PatientDto.PtNo))
                SqlComm.Parameters.AddWithValue("?", Trim(_PatientDto.FNationality))
                SqlComm.Parameters.AddWithValue("?", Trim(_PatientDto.PassportNo))
                SqlComm.Parameters.AddWithValue("?", Trim(_PatientDto.IssuePlace))
                SqlComm.Parameters.AddWithValue("?", _PatientDto.PassIssueDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                SqlComm.Parameters.AddWithValue("?", _PatientDto.PassExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                SqlComm.Parameters.AddWithValue("?", Trim(_PatientDto.DocNo))
                ' IssuesDetails is inserted untrimmed, with null mapped to an empty string, while
                ' the UPDATE branch trims it.
                SqlComm.Parameters.AddWithValue("?", If(_PatientDto.IssuesDetails, ""))
                SqlComm.Parameters.AddWithValue("?", _PatientDto.DocIssuedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                SqlComm.Parameters.AddWithValue("?", _PatientDto.DocExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                SqlComm.Parameters.AddWithValue("?", Trim(_PatientDto.PassRemarks))

            End If
            ' The text is set once here for whichever statement the branch built, while its
            ' parameters are already in place.
            SqlComm.CommandText = sQuery
            SqlComm.ExecuteNonQuery()
            SqlTxn.Commit()
            SqlConn.Close()
            Return True
        Catch Ex As Exception
            ' SqlTxn is still Nothing if the failure happened before BeginTransaction, for example
            ' when the connection fails to open; only a started transaction is rolled back.
            If SqlTxn IsNot Nothing Then SqlTxn.Rollback()
            ' Logging reads HttpContext.Current.Request, so this handler relies on running inside
            ' a web request.
            cSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name + " , Exception: " + Ex.Message() + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " + MethodBase.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            ' The original exception is kept as InnerException; callers see only the generic
            ' message.
            Throw New Exception("Failed ", Ex)
        Finally
            SqlComm.Dispose()
            SqlConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns a one-column table, regtype, for the session's hospital code. NVL turns a null
    ''' opc_newregtype into 'C'. If no VW_OPPARAM row matches the code, the table is empty rather
    ''' than holding a 'C' row.
    ''' </summary>
    Public Function GetRegType() As DataTable
        Dim cSettings As AppSettings = New AppSettings
        Dim SqlConn As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim SqlComm As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim SqlQuery As String = ""
        Dim dt = New DataTable()
        Try
            SqlConn.ConnectionString = cSettings.GetConnectionString
            SqlConn.Open()
            SqlComm.Connection = SqlConn

            SqlQuery = " select nvl ( opc_newregtype , 'C' ) as regtype"
            SqlQuery += " FROM VW_OPPARAM where MH_CODE=?"
            SqlComm.CommandText = SqlQuery
            ' Whether the session entry is missing or converts to Nothing, the If operator sends
            ' an empty string.
            SqlComm.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))

            ' dt.Load reads every row, and Using closes the reader before Finally disposes the
            ' connection.
            Using SqlUserReader As OleDb.OleDbDataReader = SqlComm.ExecuteReader()
                dt.Load(SqlUserReader)
            End Using

            Return dt

        Catch Ex As Exception
            cSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Throw New Exception("Failed ", Ex)
        Finally
            SqlComm.Dispose()
            SqlConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the outpatient fee settings for an explicitly given hospital code; the inner join also
    ''' requires a matching multihospital row. The fee columns default to '0' and the doctor-wise
    ''' registration flag defaults to 'N'. opc_first has no NVL, so callers may get DBNull in that
    ''' column.
    ''' </summary>
    Public Function GetOPFeeDetails(ByVal mhCode As String) As DataTable
        Dim cSettings As AppSettings = New AppSettings
        Dim SqlConn As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim SqlComm As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim SqlQuery As String = ""
        Dim dt = New DataTable()
        Try
            SqlConn.ConnectionString = cSettings.GetConnectionString
            SqlConn.Open()
            SqlComm.Connection = SqlConn

            SqlQuery = " SELECT nvl(opn_regfee,'0')opn_regfee , nvl(opn_splfee,'0')opn_splfee , opc_first , nvl(opn_advfee,'0')opn_advfee,  nvl(OPN_RENFEE,'0')OPN_RENFEE,nvl(mhc_docwiseregren,'N')mhc_docwiseregren "
            SqlQuery += " FROM VW_OPPARAM ,multihospital "
            SqlQuery += " WHERE  MULTIHOSPITAL.MH_CODE =VW_OPPARAM.MH_CODE and  VW_OPPARAM.mh_code = ? "

            SqlComm.CommandText = SqlQuery
            SqlComm.Parameters.AddWithValue("?", If(mhCode, ""))

            Using SqlUserReader As OleDb.OleDbDataReader = SqlComm.ExecuteReader()
                dt.Load(SqlUserReader)
            End Using

            Return dt

        Catch Ex As Exception
            cSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Throw New Exception("Failed ", Ex)
        Finally
            SqlComm.Dispose()
            SqlConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Searches active complimentary types (CMT_STATUS = 'Y') whose description contains searchval
    ''' anywhere. The uscode parameter plays no part in the query.
    ''' </summary>
    Public Function GetComplementType(ByVal uscode As String, ByVal searchval As String) As DataTable
        Dim cSettings As AppSettings = New AppSettings
        Dim SqlConn As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim SqlComm As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim SqlQuery As String = ""
        Dim dt = New DataTable
        Dim UserGroupDto As List(Of UserGroupDto) = New List(Of UserGroupDto)
        Try
            SqlConn.ConnectionString = cSettings.GetConnectionString()
            SqlConn.Open()
            SqlComm.Connection = SqlConn
            SqlQuery = "SELECT complimentarytype.CMT_CODE , complimentarytype.CMT_DESC ,  complimentarytype.CMT_ALIAS "

            SqlQuery += "From complimentarytype "
            SqlQuery += "Where  CMT_STATUS='Y'   "
            SqlQuery += " AND (CMT_DESC LIKE ?)"
            SqlComm.CommandText = SqlQuery
            ' The search text is wrapped in wildcards, so "staff" becomes "%staff%". A null or
            ' empty searchval gives "%%", which matches every non-null description, and any % or _
            ' typed by the user also acts as a wildcard.
            SqlComm.Parameters.AddWithValue("?", "%" & searchval & "%")
            Using SqlUserReader As OleDb.OleDbDataReader = SqlComm.ExecuteReader()
                dt.Load(SqlUserReader)
            End Using
            ' Dispose in Finally still runs after this explicit Close; closing an already closed
            ' connection is harmless.
            SqlConn.Close()
            Return dt
        Catch Ex As Exception
            cSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Throw New Exception("Failed ", Ex)
        Finally
            SqlComm.Dispose()
            SqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the patient's scheme code and scheme description. Because of the inner join, a
    ''' patient with no SC_CODE, or one not found in schememast, yields an empty table.
    ''' </summary>
    Public Function GetPatientScheme(ByVal pt_no As String) As DataTable
        Dim cSettings As AppSettings = New AppSettings
        Dim SqlConn As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim SqlComm As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim SqlQuery As String = ""
        Dim dt = New DataTable
        Try
            SqlConn.ConnectionString = cSettings.GetConnectionString()
            SqlConn.Open()
            SqlComm.Connection = SqlConn
            SqlQuery = " select patient.sc_code,SCC_DESC "
            SqlQuery += " from patient,schememast where pt_no=? and patient.SC_CODE = schememast.SC_CODE "
            SqlComm.CommandText = SqlQuery
            SqlComm.Parameters.AddWithValue("?", If(pt_no, ""))

            Using SqlUserReader As OleDb.OleDbDataReader = SqlComm.ExecuteReader()
                dt.Load(SqlUserReader)
            End Using
            SqlConn.Close()
            Return dt

        Catch Ex As Exception
            cSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Throw New Exception("Failed ", Ex)
        Finally
            SqlComm.Dispose()
            SqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the opn_billforward and opn_billbackward settings for the session's hospital code,
    ''' each defaulting to '0' when null. As with GetRegType, no matching row gives an empty table.
    ''' </summary>
    Public Function OpPrinterHead() As DataTable
        Dim cSettings As AppSettings = New AppSettings
        Dim SqlConn As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim SqlComm As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim SqlQuery As String = ""
        Dim UserGroupDto As List(Of UserGroupDto) = New List(Of UserGroupDto)
        Dim dt As New DataTable
        Try
            SqlConn.ConnectionString = cSettings.GetConnectionString()
            SqlConn.Open()
            SqlComm.Connection = SqlConn
            SqlQuery = " select NVL(opn_billforward,'0')opn_billforward,NVL(opn_billbackward,'0')opn_billbackward from VW_OPPARAM where MH_CODE=?"

            SqlComm.CommandText = SqlQuery
            ' The hospital code comes from the same "HoCode" session entry as in GetRegType, with
            ' an empty string sent when it is absent.
            SqlComm.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))

            Using SqlUserReader As OleDb.OleDbDataReader = SqlComm.ExecuteReader()
                dt.Load(SqlUserReader)
            End Using
            SqlConn.Close()
            Return dt
        Catch Ex As Exception
            cSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Throw New Exception("Failed ", Ex)
        Finally
            SqlComm.Dispose()
            SqlConn.Dispose()
        End Try
    End Function

#End Region

End Class
