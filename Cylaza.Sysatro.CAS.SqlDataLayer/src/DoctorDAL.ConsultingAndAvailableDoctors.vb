' Looks up doctors, consultation fees, doctor leave, sessions and departments from an Oracle
' database through OleDb, and returns each result as a DataTable. Every public method follows the
' same pattern. It opens a new connection from the AppSettings connection string, builds the SQL
' text with positional "?" placeholders, binds values with AddWithValue in the same order as the
' placeholders appear, and loads the reader into a DataTable. On failure it logs the method name,
' message and current request URL through SaveTextToFile, then rethrows wrapped in a new
' Exception. GetMultiDoctors turns a Criteria into condition text with GetFilterConditions and
' hands it to the private GetMultiDoctorTable. Several methods also assign the class field
' sClinicalUser from AppSettings before running their query.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Reflection
Imports System.Globalization

Partial Public Class DoctorDAL

    ''' <summary>
    ''' Returns doctors who are active in both DOCTOR and DOCTOR_MULTI for the given mhCode, along
    ''' with their specialty and department codes, consultation settings and fees. The fee columns
    ''' are NVL'd to 0 so callers never see NULL fees. searchVal is upper-cased and its commas
    ''' become spaces before it is matched as a substring of the doctor name or the doctor code. For
    ''' example, "ab,c" is bound as "AB C", giving LIKE '%AB C%'. With the default empty searchVal
    ''' the pattern reduces to '%%', which keeps every row whose name or code is non-null.
    ''' </summary>
    Public Function GetDoctorsForConsulting(ByVal mhCode As String, Optional ByVal searchVal As String = "") As DataTable
        Dim objAppSettings = New AppSettings()
        Dim ConSql As New OleDbConnection
        Dim SqlComd As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim Sql As String = ""
        Try
            ConSql.ConnectionString = objAppSettings.GetConnectionString()
            ConSql.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            SqlComd.Connection = ConSql
            Sql = "    SELECT  DOCTOR.DO_CODE , "
            Sql = Sql + "          DOCTOR.DOC_NAME ,      "
            Sql = Sql + "           DOCTOR.DOC_ALIAS ,       "
            Sql = Sql + "           DOCTOR_MULTI.DOC_RENTYPE ,      "
            Sql = Sql + "           DOCTOR_MULTI.DON_CONFIRST ,    "
            Sql = Sql + "          DOCTOR_MULTI.DON_CONSECOND ,      "
            Sql = Sql + "          DOCTOR_MULTI.DOC_NONCON ,          "
            Sql = Sql + "          SPECIALITY.SP_CODE ,        "
            Sql = Sql + "              DEPARTMENT.DP_CODE ,     "
            Sql = Sql + "          DEPARTMENT.BL_CODE ,  "
            Sql = Sql + "          DOCTOR_MULTI.DOC_PRDTYPE ,    "
            Sql = Sql + "          DOCTOR_MULTI.DON_PERIOD ,        "
            Sql = Sql + "          DOCTOR_MULTI.DON_NOVST ,         "
            Sql = Sql + "          DOCTOR_MULTI.DOC_CONTYPE ,   doc_qual,     "
            Sql = Sql + "          SPECIALITY.SPC_ALIAS     , DOCTOR_MULTI.don_conthird, speciality.spc_type, "
            Sql = Sql + "             nvl(DOCTOR_MULTI.don_regfee,0) docregfee , department.dpc_desc,nvl(DOCTOR_MULTI.don_renfee,0) don_renfee, "
            Sql = Sql + "            DOCTOR_MULTI.DON_CONSECONDPER "
            Sql = Sql + "     FROM DOCTOR ,          "
            Sql = Sql + "          DEPARTMENT ,           "
            Sql = Sql + "          SPECIALITY , doctor_multi     "
            Sql = Sql + "    WHERE ( SPECIALITY.DP_CODE = DEPARTMENT.DP_CODE ) and           "
            Sql = Sql + "             ( SPECIALITY.SP_CODE = DOCTOR.SP_CODE ) and           "
            Sql = Sql + "             ( DOCTOR.DO_CODE = DOCTOR_MULTI.DO_CODE ) and           "
            ' Two status checks apply. DOCTOR_MULTI must be 'Y' for this mhCode, and the master
            ' DOCTOR row must also be 'Y'. NVL maps a NULL master status to 'N', so such doctors
            ' are excluded.
            Sql = Sql + "             ( DOCTOR_MULTI.DOC_STATUS = 'Y'  )     AND "
            Sql = Sql + "             ( DOCTOR_MULTI.MH_CODE = ? ) and "
            Sql = Sql + "             NVL(DOCTOR.DOC_STATUS,'N') ='Y'  "
            ' The name and code searches are OR'd inside one parenthesised group, so a doctor
            ' matching either field is returned. The group stays ANDed with the mhCode and status
            ' conditions.
            Sql = Sql + " AND (DOCTOR.DOC_NAME LIKE '%' || ? || '%'"
            Sql = Sql + " OR DOCTOR.DO_CODE LIKE '%' || ? || '%')"
            Sql = Sql + "    ORDER BY DOCTOR.DOC_ORDER ,DOCTOR.DOC_NAME     ASC  "
            SqlComd.CommandText = Sql
            ' OleDb binds placeholders by position, not by name. These three AddWithValue calls
            ' must therefore follow the text order: mhCode, then the name pattern, then the code
            ' pattern. The same search value is bound twice because each "?" needs its own
            ' parameter.
            SqlComd.Parameters.AddWithValue("?", If(mhCode, String.Empty))
            SqlComd.Parameters.AddWithValue("?", searchVal.ToUpper().Replace(",", " "))
            SqlComd.Parameters.AddWithValue("?", searchVal.ToUpper().Replace(",", " "))
            ' DataTable.Load reads every row before the Using block disposes the reader, so the
            ' returned table stays usable after the connection is closed.
            Using Dr As OleDbDataReader = SqlComd.ExecuteReader
                objDataTable.Load(Dr)
            End Using
            ' Close runs only on success. The Finally block disposes the command and connection on
            ' the exception path as well, so the connection is released either way.
            ConSql.Close()
            Return objDataTable
        Catch ex As Exception
            ' The log line includes HttpContext.Current.Request.RawUrl, so the message records
            ' which page request triggered the failure.
            objAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
                    MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException, so callers can still reach the
            ' provider error behind this generic message.
            Throw New Exception("Failed to get Doctors consulting.", ex)
        Finally
            SqlComd.Dispose()
            ConSql.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Asks the database function consultationfeecal for the fee and returns a one-row table with a
    ''' single ConsultFee column, selected from dual. Nine arguments are passed in a fixed order:
    ''' patient number, doctor code, serial number, visit date, scheme code, patient code, patient
    ''' MH code, visit type and the cross flag. The cross flag defaults to "N".
    ''' </summary>
    Public Function GetDoctorFee(ByVal ptnO As String, ByVal doCode As String, ByVal slNo As String, ByVal visitDate As Date, ByVal schemeCode As String, ByVal ptCode As String, ByVal ptmhCode As String, ByVal ptvisittype As String, Optional cross As String = "N") As DataTable
        Dim objAppSettings = New AppSettings()
        Dim ConSql As New OleDbConnection
        Dim SqlComd As New OleDbCommand
        Dim ClsDb As New ClassDbFunctions
        Dim objDataTable As New DataTable
        Dim Sql As String = ""
        Try
            ConSql.ConnectionString = objAppSettings.GetConnectionString()
            ConSql.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            SqlComd.Connection = ConSql
            ' The visit date travels as text and is converted inside the query by TO_DATE with the
            ' 'dd/MM/yyyy' mask. The .NET format string at the binding step must produce exactly
            ' that layout.
            Sql = " Select  consultationfeecal(?,?,?,TO_DATE (?,'dd/MM/yyyy') ,?,?,?,?,?) AS ConsultFee from dual "
            SqlComd.CommandText = Sql
            ' Each string argument falls back to an empty string when it is Nothing, so
            ' AddWithValue never receives a null value.
            SqlComd.Parameters.AddWithValue("?", If(ptnO, String.Empty))
            SqlComd.Parameters.AddWithValue("?", If(doCode, String.Empty))
            SqlComd.Parameters.AddWithValue("?", If(slNo, String.Empty))
            ' Formatting with "dd/MM/yyyy" under InvariantCulture always gives two-digit day,
            ' two-digit month and four-digit year separated by "/". Under another server culture
            ' the "/" date separator could differ and TO_DATE would reject the text.
            SqlComd.Parameters.AddWithValue("?", visitDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            SqlComd.Parameters.AddWithValue("?", If(schemeCode, String.Empty))
            SqlComd.Parameters.AddWithValue("?", If(ptCode, String.Empty))
            SqlComd.Parameters.AddWithValue("?", If(ptmhCode, String.Empty))
            SqlComd.Parameters.AddWithValue("?", If(ptvisittype, String.Empty))
            SqlComd.Parameters.AddWithValue("?", If(cross, String.Empty))
            Using Dr As OleDbDataReader = SqlComd.ExecuteReader
                objDataTable.Load(Dr)
            End Using
            ConSql.Close()
            Return objDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
                    MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get doctors fee.", ex)
        Finally
            SqlComd.Dispose()
            ConSql.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-row table whose LeaveStatus column comes from the database function
    ''' chk_doc_leave. The function receives the visit date, doctor code, session code and patient
    ''' MH code; how it interprets them is decided in the database.
    ''' </summary>
    Public Function CheckDoctorLeave(ByVal visitDate As Date, ByVal doCode As String, ByVal sessionCode As String, ByVal ptmhCode As String) As DataTable
        Dim objAppSettings = New AppSettings()
        Dim ConSql As New OleDbConnection
        Dim SqlComd As New OleDbCommand
        Dim ClsDb As New ClassDbFunctions
        Dim objDataTable As New DataTable
        Dim Sql As String = ""
        Try
            ConSql.ConnectionString = objAppSettings.GetConnectionString()
            ConSql.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            SqlComd.Connection = ConSql
            Sql = " Select  chk_doc_leave(to_date(?,'dd/MM/yyyy'),?,?,?) as LeaveStatus from dual "
            SqlComd.CommandText = Sql
            ' Parameters are bound in placeholder order: the date text first, then doctor, session
            ' and MH code. The date uses the same invariant dd/MM/yyyy layout as the TO_DATE mask.
            SqlComd.Parameters.AddWithValue("?", visitDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            SqlComd.Parameters.AddWithValue("?", If(doCode, String.Empty))
            SqlComd.Parameters.AddWithValue("?", If(sessionCode, String.Empty))
            SqlComd.Parameters.AddWithValue("?", If(ptmhCode, String.Empty))
            Using Dr As OleDbDataReader = SqlComd.ExecuteReader
                objDataTable.Load(Dr)
            End Using
            ConSql.Close()
            Return objDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
                    MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get CheckDoctorLeave.", ex)
        Finally
            SqlComd.Dispose()
            ConSql.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists active consultation sessions (CSC_STATUS 'Y') whose description contains searchVal,
    ''' ordered by description. Unlike the doctor and department searches, the value is not
    ''' upper-cased. A match therefore depends on the case stored in CSC_DESC.
    ''' </summary>
    Public Function GetSession(Optional ByVal searchVal As String = "") As DataTable
        Dim objAppSettings = New AppSettings()
        Dim ConSql As New OleDbConnection
        Dim SqlComd As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim Sql As String = ""
        Try
            ConSql.ConnectionString = objAppSettings.GetConnectionString()
            ConSql.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            SqlComd.Connection = ConSql
            Sql = "  SELECT  CS_CODE , "
            Sql = Sql + " CSC_DESC, "
            Sql = Sql + " CSC_ALIAS "
            Sql = Sql + " FROM CSESSION "
            Sql = Sql + " WHERE ( CSESSION.CSC_STATUS = 'Y' )   "
            Sql = Sql + " AND (CSC_DESC LIKE '%' || ? || '%')"
            Sql = Sql + " ORDER BY CSC_DESC  ASC "
            SqlComd.CommandText = Sql
            ' A Nothing or empty searchVal yields the pattern '%%', which returns every active
            ' session with a non-null description.
            SqlComd.Parameters.AddWithValue("?", If(searchVal, String.Empty))
            Using Dr As OleDbDataReader = SqlComd.ExecuteReader
                objDataTable.Load(Dr)
            End Using
            ConSql.Close()
            Return objDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
                    MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get session.", ex)
        Finally
            SqlComd.Dispose()
            ConSql.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active departments ordered by description, optionally narrowed to those whose
    ''' description contains _filter. The filter is trimmed and upper-cased first, so "  card " is
    ''' matched as '%CARD%'.
    ''' </summary>
    Public Function GetAllDepartment(Optional ByVal _filter As String = "") As DataTable
        Dim objAppSettings = New AppSettings()
        Dim ConSql As New OleDbConnection
        Dim SqlComd As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim Sql As String = ""
        Try
            ConSql.ConnectionString = objAppSettings.GetConnectionString()
            ConSql.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            SqlComd.Connection = ConSql
            Sql = " SELECT DEPARTMENT.DP_CODE, "
            Sql = Sql + "       DEPARTMENT.DPC_DESC, "
            Sql = Sql + "       DEPARTMENT.DPC_ALIAS, "
            Sql = Sql + "       DEPARTMENT.BL_CODE, "
            Sql = Sql + "       DEPARTMENT.DPC_STATUS, "
            Sql = Sql + "       DEPARTMENT.US_CODE, "
            Sql = Sql + "       DEPARTMENT.DPD_EDDATE, "
            Sql = Sql + "       DEPARTMENT.MAPID, "
            Sql = Sql + "       DEPARTMENT.DPC_HEADDISSUMMPRINT, "
            Sql = Sql + "       DEPARTMENT.DPC_MODULECODE, "
            Sql = Sql + "       DEPARTMENT.DPC_DPTYPE "
            Sql = Sql + " FROM DEPARTMENT "
            Sql = Sql + " WHERE DPC_STATUS='Y' "
            ' The LIKE clause and its parameter are added together and only when a filter is
            ' given. This keeps the number of "?" placeholders equal to the number of bound
            ' parameters. When no filter is given, the command has no parameters at all.
            If Not String.IsNullOrEmpty(_filter) Then
                Sql = Sql + "AND DPC_DESC like '%' || ? || '%' "
                SqlComd.Parameters.AddWithValue("?", _filter.Trim().ToUpper)
            End If
            ' The base WHERE text ends with a space, so both the optional AND clause and this
            ' ORDER BY join onto it without running words together.
            Sql = Sql + "ORDER BY DPC_DESC "
            SqlComd.CommandText = Sql
            Using Dr As OleDbDataReader = SqlComd.ExecuteReader
                objDataTable.Load(Dr)
            End Using
            ConSql.Close()
            Return objDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
                    MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get department list.", ex)
        Finally
            SqlComd.Dispose()
            ConSql.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the active departments that have at least one active doctor at MhCode. The join runs
    ''' DEPARTMENT to SPECIALITY to DOCTOR to VW_DOCTOR. The joins produce one row per matching
    ''' doctor, so DISTINCT collapses them to one row per department.
    ''' </summary>
    Public Function GetAllDepartmentListRefReq(Optional ByVal _filter As String = "", Optional ByVal MhCode As String = "") As DataTable
        Dim objAppSettings = New AppSettings()
        Dim ConSql As New OleDbConnection
        Dim SqlComd As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim Sql As String = ""
        Try
            ConSql.ConnectionString = objAppSettings.GetConnectionString()
            ConSql.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            SqlComd.Connection = ConSql
            Sql = " SELECT DISTINCT DEPARTMENT.DP_CODE, "
            Sql = Sql + "       DEPARTMENT.DPC_DESC, "
            Sql = Sql + "       DEPARTMENT.DPC_ALIAS, "
            Sql = Sql + "       DEPARTMENT.BL_CODE, "
            Sql = Sql + "       DEPARTMENT.DPC_STATUS, "
            Sql = Sql + "       DEPARTMENT.US_CODE, "
            Sql = Sql + "       DEPARTMENT.DPD_EDDATE, "
            Sql = Sql + "       DEPARTMENT.MAPID, "
            Sql = Sql + "       DEPARTMENT.DPC_HEADDISSUMMPRINT, "
            Sql = Sql + "       DEPARTMENT.DPC_MODULECODE, "
            Sql = Sql + "       DEPARTMENT.DPC_DPTYPE "
            Sql = Sql + " FROM DEPARTMENT "
            Sql = Sql + " INNER JOIN SPECIALITY ON SPECIALITY.DP_CODE = DEPARTMENT.DP_CODE "
            Sql = Sql + " INNER JOIN DOCTOR on DOCTOR.SP_CODE = SPECIALITY.SP_CODE "
            Sql = Sql + " INNER JOIN VW_DOCTOR on VW_DOCTOR.DO_CODE = DOCTOR.DO_CODE"
            Sql = Sql + " WHERE DPC_STATUS='Y'"
            Sql = Sql + " AND VW_DOCTOR.DOC_STATUS='Y'"
            ' The MhCode placeholder sits in the text before the optional description filter. Its
            ' parameter is therefore added first, matching OleDb's positional binding.
            Sql = Sql + " AND VW_DOCTOR.MH_CODE = ? "
            SqlComd.Parameters.AddWithValue("?", If(MhCode, String.Empty))
            ' The optional filter follows the same rule as GetAllDepartment: the clause and its
            ' trimmed, upper-cased parameter are added only together.
            If Not String.IsNullOrEmpty(_filter) Then
                Sql = Sql + "AND DPC_DESC like '%' || ? || '%' "
                SqlComd.Parameters.AddWithValue("?", _filter.Trim().ToUpper)
            End If
            Sql = Sql + "ORDER BY DPC_DESC "
            SqlComd.CommandText = Sql
            Using Dr As OleDbDataReader = SqlComd.ExecuteReader
                objDataTable.Load(Dr)
            End Using
            ConSql.Close()
            Return objDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
                    MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get referral department list.", ex)
        Finally
            SqlComd.Dispose()
            ConSql.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Converts the Criteria into SQL condition text through GetFilterConditions. That text is then
    ''' appended to the doctor query for the given MH code.
    ''' </summary>
    Public Function GetMultiDoctors(Criteria As Criteria, ByVal MhCode As String) As DataTable
        Dim returnedConditions = GetFilterConditions(Criteria)
        Return GetMultiDoctorTable(MhCode, returnedConditions)
    End Function

    ''' <summary>
    ''' Returns the full doctor profile rows for MhCode: names and qualification in initcap,
    ''' specialty, address lines, contact details, registration details, user and department.
    ''' sFilterConditions is pasted into the SQL text as-is after " And ". It therefore must not
    ''' begin with its own AND, and it must not contain "?" placeholders, because only MhCode is
    ''' bound. For example, "A.SP_CODE = 'X'" ends the WHERE clause as "... = 'Y'  And A.SP_CODE =
    ''' 'X' order by DOC_NAME".
    ''' </summary>
    Private Function GetMultiDoctorTable(ByVal MhCode As String, Optional ByVal sFilterConditions As String = "") As DataTable
        Dim ObJAppSettings = New AppSettings()
        Dim ConSql As New OleDbConnection
        Dim SqlComd As New OleDbCommand
        Dim listuserGroup As New List(Of UserGroupDto)
        Dim objDataTable As New DataTable
        Dim Sql As String = ""
        Try
            ConSql.ConnectionString = ObJAppSettings.GetConnectionString()
            ConSql.Open()
            SqlComd.Connection = ConSql
            Sql = " SELECT A.DO_CODE DoCode, "
            Sql = Sql & "       initcap(DOC_NAME) DocName, "
            Sql = Sql & "       DOC_ALIAS DocShortName, "
            Sql = Sql & "       B.SPC_ALIAS SP_ShortName, "
            Sql = Sql & "       A.SP_CODE SpCode, "
            Sql = Sql & "       initcap(B.SPC_DESC) DocSpeciality, "
            Sql = Sql & "       initcap(DOC_QUAL) DocQualification, "
            Sql = Sql & "       initcap(DOC_CADD1) DocAddress1, "
            Sql = Sql & "       initcap(DOC_CADD2) DocAddress2, "
            Sql = Sql & "       initcap(DOC_CADD3) DocAddress3, "
            Sql = Sql & "       initcap(DOC_CADD4) DocAddress4, "
            Sql = Sql & "       DOC_PHONE DocPhone, "
            Sql = Sql & "       DOC_MOBILE DocMobile, "
            Sql = Sql & "       DOC_REGNO DocRegNo, "
            Sql = Sql & "       DOD_REGDT DocRegDate, "
            ' The WHERE clause already requires NVL(E.DOC_STATUS,'N') = 'Y', so this CASE yields
            ' 'Yes' for every row returned.
            Sql = Sql & "       (CASE E.DOC_STATUS WHEN 'Y' THEN 'Yes' ELSE 'No' END) Active, "
            Sql = Sql & "       DOD_EDDATE EditDate, "
            Sql = Sql & "       A.US_CODE UserCode, "
            Sql = Sql & "       C.USC_NAME UserName, "
            Sql = Sql & "       C.USC_ALIAS UserShortName, "
            Sql = Sql & "       B.DP_CODE DepartmentCode, "
            Sql = Sql & "       d.DPC_DESC, "
            ' The web-appointment count defaults to 0, and the appointment, web-app and
            ' teleconsult flags default to 'N'. Callers can therefore compare them without NULL
            ' checks.
            Sql = Sql & "       d.dpc_HeadDisSummprint,E.MH_CODE,NVL(E.DON_WEBTIMEAPPCOUNT,0) DON_WEBTIMEAPPCOUNT,NVL(A.DOC_NOTINAPPOIMENT,'N') DOC_NOTINAPPOIMENT,NVL(E.DOC_ENABLEWEBAPP,'N') DOC_ENABLEWEBAPP, "
            Sql = Sql & "       NVL(E.DOC_TELECONSULT,'N') DOC_TELECONSULT "
            Sql = Sql & "  FROM DOCTOR A, "
            Sql = Sql & "       DOCTOR_MULTI E, "
            Sql = Sql & "       SPECIALITY B, "
            Sql = Sql & "       USERS C, "
            Sql = Sql & "       department d "
            Sql = Sql & " WHERE     A.SP_CODE = B.SP_CODE "
            Sql = Sql & "       AND A.US_CODE = C.US_CODE "
            ' The Oracle (+) makes department an outer join. A specialty with no matching
            ' department still returns its doctors, with DPC_DESC and dpc_HeadDisSummprint as
            ' NULL.
            Sql = Sql & "       AND b.DP_CODE = d.DP_CODE(+) "
            Sql = Sql & "       AND A.DO_CODE = E.DO_CODE "
            Sql = Sql & "       AND E.MH_CODE = ? "
            Sql = Sql & "       AND NVL (E.DOC_STATUS, 'N') = 'Y' "
            If sFilterConditions.Length > 0 Then
                Sql += " And " & sFilterConditions
            End If
            Sql += " order by DOC_NAME"
            SqlComd.CommandText = Sql
            ' The single parameter is added after the text is complete. This works only because
            ' any appended filter text carries no placeholders of its own.
            SqlComd.Parameters.AddWithValue("?", If(MhCode, String.Empty))
            Using Dr As OleDbDataReader = SqlComd.ExecuteReader
                objDataTable.Load(Dr)
            End Using
            ConSql.Close()
            Return objDataTable
        Catch ex As Exception
            ObJAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
                        MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get Doctor list.", ex)
        Finally
            SqlComd.Dispose()
            ConSql.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the code and name of active doctors at the MH code stored in the web session under
    ''' "HoCode", not at a code passed in by the caller. Convert.ToString turns a missing session
    ''' value into an empty string.
    ''' </summary>
    Public Function GetDeptWiseAvailableDoctors(Optional ByVal filter As String = "") As DataTable
        Dim ObJAppSettings = New AppSettings()
        Dim ConSql As New OleDbConnection
        Dim SqlComd As New OleDbCommand
        Dim listuserGroup As New List(Of UserGroupDto)
        Dim objDataTable As New DataTable
        Dim sql As String = ""
        Try
            ConSql.ConnectionString = ObJAppSettings.GetConnectionString()
            ConSql.Open()
            SqlComd.Connection = ConSql
            sql = "  SELECT DOCTOR.DO_CODE DoCode,"
            sql = sql & "  DOCTOR.DOC_NAME DocName "
            sql = sql & " FROM DOCTOR,"
            sql = sql & "     SPECIALITY,"
            sql = sql & "  DEPARTMENT, "
            sql = sql & "  VW_DOCTOR "
            sql = sql & " WHERE DOCTOR.SP_CODE = SPECIALITY.SP_CODE "
            ' DEPARTMENT is outer-joined, so a doctor whose specialty has no department row is
            ' still listed.
            sql = sql & "   AND SPECIALITY.DP_CODE =DEPARTMENT.DP_CODE(+)"
            sql = sql & "   AND VW_DOCTOR.DOC_STATUS='Y'"
            sql = sql & "  and VW_DOCTOR.do_code=doctor.do_code"
            sql = sql & " and vw_doctor.mh_code = ? "
            SqlComd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            ' filter is appended raw after two spaces and has no AND added for it. A caller must
            ' therefore supply text such as "AND DEPARTMENT.DP_CODE = 'X'", with no placeholders.
            If filter.Length > 0 Then
                sql += "  " & filter
            End If
            sql += "    ORDER BY DOCTOR.DOC_NAME"
            SqlComd.CommandText = sql
            Using Dr As OleDbDataReader = SqlComd.ExecuteReader
                objDataTable.Load(Dr)
            End Using
            ConSql.Close()
            Return objDataTable
        Catch ex As Exception
            ObJAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
                        MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to GetDeptWiseAvailableDoctors.", ex)
        Finally
            SqlComd.Dispose()
            ConSql.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists active doctors at MhCode with their department name and two Y/N flags for sDate.
    ''' LeaveDay is 'Y' when DOCLEAVE holds a row for that doctor, MH code and date. nonConsultDay
    ''' is 'Y' when the doctor's upper-cased Doc_NonCon text contains the date's abbreviated weekday
    ''' name, as produced by Oracle's 'DY' format.
    ''' </summary>
    Public Function GetDeptWiseAvailDoctorsRefReq(Optional Filter As String = "", Optional MhCode As String = "", Optional sDate As DateTime = Nothing) As DataTable
        Dim ObJAppSettings = New AppSettings()
        Dim ConSql As New OleDbConnection
        Dim SqlComd As New OleDbCommand
        Dim listuserGroup As New List(Of UserGroupDto)
        Dim objDataTable As New DataTable
        Dim sql As String = ""
        Try
            ConSql.ConnectionString = ObJAppSettings.GetConnectionString()
            ConSql.Open()
            SqlComd.Connection = ConSql
            sql = "  SELECT DOCTOR.DO_CODE DoCode,"
            sql = sql & "  DOCTOR.DOC_NAME DocName,DEPARTMENT.DPC_DESC DepartmentName, "
            ' decode(x, null, 'N', 'Y') maps an empty subquery result to 'N', because decode
            ' treats NULL as equal to NULL. min() keeps the subquery to one value even when
            ' several leave rows exist for the day.
            sql = sql & " decode((SELECT min(DO_CODE) FROM DOCLEAVE WHERE DOCLEAVE.do_code=doctor.do_code And Doc_Mhcode = ? and DOCLEAVE.DO_DATE=TO_DATE(?,'dd/MM/yyyy')),null,'N','Y') LeaveDay,"
            ' This subquery has no aggregate, so it must find at most one VW_DOCTOR row per doctor
            ' and MH code. Two matching rows would make Oracle raise a single-row subquery error.
            sql = sql & " decode((select Do_Code from VW_DOCTOR where VW_DOCTOR.do_code=doctor.do_code and  mh_code = ? and upper(Doc_NonCon) like '%'|| to_char(to_date(?,'dd/MM/yyyy'), 'DY')||'%'),null,'N','Y') nonConsultDay "
            sql = sql & " FROM DOCTOR,"
            sql = sql & "     SPECIALITY,"
            sql = sql & "  DEPARTMENT, "
            sql = sql & "  VW_DOCTOR "
            sql = sql & " WHERE DOCTOR.SP_CODE = SPECIALITY.SP_CODE "
            sql = sql & "   AND SPECIALITY.DP_CODE =DEPARTMENT.DP_CODE(+)"
            sql = sql & "   AND VW_DOCTOR.DOC_STATUS='Y'"
            sql = sql & "  and VW_DOCTOR.do_code=doctor.do_code"
            sql = sql & " and vw_doctor.mh_code = ? "
            ' Five placeholders are bound in text order: MH code and date for LeaveDay, MH code
            ' and date for nonConsultDay, then the MH code in the outer WHERE. Reordering these
            ' calls would swap values between the clauses.
            SqlComd.Parameters.AddWithValue("?", If(MhCode, String.Empty))
            ' When sDate is omitted, it is DateTime.MinValue. It is still formatted through the
            ' same dd/MM/yyyy mask, so the leave and non-consulting checks run against that
            ' minimum date.
            SqlComd.Parameters.AddWithValue("?", sDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            SqlComd.Parameters.AddWithValue("?", If(MhCode, String.Empty))
            SqlComd.Parameters.AddWithValue("?", sDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            SqlComd.Parameters.AddWithValue("?", If(MhCode, String.Empty))
            ' Filter is appended raw in the same way as in GetDeptWiseAvailableDoctors. It must
            ' start with its own AND and contain no "?", since all five parameters are already
            ' bound.
            If Filter.Length > 0 Then
                sql += "  " & Filter
            End If
            sql += "    ORDER BY DOCTOR.DOC_NAME"
            SqlComd.CommandText = sql
            Using Dr As OleDbDataReader = SqlComd.ExecuteReader
                objDataTable.Load(Dr)
            End Using
            ConSql.Close()
            Return objDataTable
        Catch ex As Exception
            ObJAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
                        MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to GetDeptWiseAvailableDoctors.", ex)
        Finally
            SqlComd.Dispose()
            ConSql.Dispose()
        End Try
    End Function

End Class
