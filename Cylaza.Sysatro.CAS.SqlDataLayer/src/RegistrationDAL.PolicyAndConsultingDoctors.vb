' Reads registration lookup data from an Oracle database over OleDb: policies, insurers,
' departments, doctors for consulting, possible duplicate patients and a count of current fee
' details. Every method opens its own connection from AppSettings.GetConnectionString and builds
' SQL text with positional ? placeholders. It adds the parameters in the same order the
' placeholders appear, loads the rows into a DataTable or reads a scalar, and disposes the command
' and connection in Finally. GetPolicy and GetInsurance first read HOC_CENTRALHOSPITAL from
' HOSPITAL and the Multi app setting to choose their filters, and several queries take the
' hospital code from the HoCode session value. Failures are logged with the request URL and
' rethrown wrapped in an exception with the message "Failed ".
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class RegistrationDAL

    ''' <summary>
    ''' Returns policies joined to their scheme, filtered by insurer or TPA, hospital, name text and
    ''' policy code, depending on two site flags. Optional parameters default to "", so an omitted
    ''' filter adds no condition. TPA defaults to "N", so the insurer code is used unless the caller
    ''' passes "Y".
    ''' </summary>
    Public Function GetPolicy(ByVal InsCode As String, Optional TpaCode As String = "", Optional _FltrCondition As String = "", Optional PoCode As String = "", Optional TPA As String = "N") As DataTable
        Dim appSettings As New AppSettings()
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim sFonts As New List(Of Core.UserGroupDto)
        Dim _DataTable As New DataTable
        Dim sSql As String = ""
        Try
            con.ConnectionString = appSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            Dim sMulti As String
            Dim sCHFlag As Object
            Dim sqlCH As String = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            cmd.CommandText = sqlCH
            ' The central-hospital flag comes from the first column of the first HOSPITAL row.
            ' Convert.ToString turns a missing row or a DB null into "", which then counts as not
            ' "Y". This query runs before any parameter is added, so the command carries none yet.
            sCHFlag = Convert.ToString(cmd.ExecuteScalar)
            ' A missing Multi setting is treated as "N".
            sMulti = ConfigurationManager.AppSettings("Multi")
            If IsNothing(sMulti) Then
                sMulti = "N"
            End If

            sSql = " SELECT "
            sSql += "   PO_CODE,"
            sSql += "   IN_CODE,"
            sSql += "   POC_NAME,POC_TYPE,"
            sSql += "   POC_STATUS,"
            sSql += "  POLICYMASTER.sc_code,SCHEMEMAST.SCC_DESC, "
            sSql += "       NVL (PO_OPDEDUCTAMT, 0) PO_OPDEDUCTAMT, "
            sSql += "       NVL (PO_OPCOPAYMENTPER, 0) PO_OPCOPAYMENTPER, "
            sSql += "       NVL (PO_PHCOPAYMENTPER, 0) PO_PHCOPAYMENTPER, "
            sSql += "       NVL (PO_IPCOPAYMENTPER, 0) PO_IPCOPAYMENTPER, "
            sSql += "       NVL (PO_OPDEDUCTPER, 0) PO_OPDEDUCTPER, "
            sSql += "       NVL (PO_PRODEDUCTPER, 0) PO_PRODEDUCTPER, "
            sSql += "       NVL (PO_PRODEDUCTAMT, 0) PO_PRODEDUCTAMT, "
            sSql += "       NVL (PO_PHIPCOPAYMENTPER, 0) PO_PHIPCOPAYMENTPER, "
            sSql += "       PO_MAXLIMIT, "
            sSql += "       PO_IPMAXLIMIT, "
            sSql += "       PO_COPAYFORALL, "
            sSql += "       PO_CONCOPAYMENTPER, "
            sSql += "       NVL (POC_COPERBASEDON, 'N') POC_COPERBASEDON, "
            sSql += "       NVL (PON_MAXCEILING, 0) PON_MAXCEILING,PON_MIN_LEN_POLICYNO PolicyNoMin,PON_MAX_LEN_POLICYNO  PolicyNoMax,nvl(POC_MAXLIMITONGROSS,'N') POC_MAXLIMITONGROSS,nvl(PO_PHMAXLIMITBASED,'N')PO_PHMAXLIMITBASED,"
            ' DECODE replaces a null or zero validity with 365 days: a scheme with
            ' SCN_VALIDITYDAYS null or 0 yields 365, and one with 180 yields 180.
            sSql += "       nvl(SCHEMEMAST.SCC_VALIDATEDEPTMAXLIMIT,'N') SCC_VALIDATEDEPTMAXLIMIT, decode(nvl(SCN_VALIDITYDAYS,0),0,365,nvl(SCN_VALIDITYDAYS,0)) SCN_VALIDITYDAYS "
            sSql += " FROM "
            sSql += "      POLICYMASTER ,SCHEMEMAST "
            ' The (+) outer join keeps policies with no matching scheme row. Their SCHEMEMAST
            ' columns come back null, and SCC_VALIDATEDEPTMAXLIMIT then falls to 'N' through NVL.
            sSql += " WHERE  POLICYMASTER.SC_CODE=SCHEMEMAST.SC_CODE(+)   "
            ' OleDb binds ? placeholders by position, not by name, so each AddWithValue must
            ' follow the same order as the placeholder it appends, and moving a block reorders the
            ' values. The name text is trimmed and uppercased and compared with the uppercased
            ' policy name, so the match ignores case.
            If _FltrCondition.Trim.Length > 0 Then
                sSql += "    AND   Upper(POC_NAME)  LIKE '%' || ? || '%'"
                cmd.Parameters.AddWithValue("?", _FltrCondition.Trim.ToUpper)
            End If
            ' When both flags are "Y", TPA picks the column: "Y" filters on TP_CODE and anything
            ' else on IN_CODE, with a Nothing code bound as "". Otherwise IN_CODE is filtered only
            ' when InsCode is non-empty. That test reads InsCode.Length, so InsCode must not be
            ' Nothing on that path.
            If sCHFlag = "Y" And sMulti = "Y" Then
                If TPA = "Y" Then
                    sSql += "  AND TP_CODE=?"
                    cmd.Parameters.AddWithValue("?", If(TpaCode, ""))
                Else
                    sSql += "  AND IN_CODE=?"
                    cmd.Parameters.AddWithValue("?", If(InsCode, ""))
                End If

            ElseIf InsCode.Length > 0 Then
                sSql += "  AND IN_CODE=?"
                cmd.Parameters.AddWithValue("?", InsCode)
            End If

            ' Either flag alone is enough to restrict to the session's HoCode. Example: flag "Y",
            ' Multi "N", InsCode "I01" and PoCode "" give AND IN_CODE=? AND MH_CODE=? AND
            ' POC_STATUS='Y', bound with I01 and then the trimmed HoCode.
            If sCHFlag = "Y" Or sMulti = "Y" Then
                sSql += " AND POLICYMASTER.MH_CODE=? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            ' A specific PoCode returns that policy whatever its status; without one, only active
            ' policies (POC_STATUS 'Y') are listed.
            If PoCode.Trim.Length > 0 Then
                sSql += " AND PO_CODE=?"
                cmd.Parameters.AddWithValue("?", PoCode)
            Else
                sSql += " AND  POC_STATUS='Y' "
            End If
            sSql += " ORDER BY POLICYMASTER.POC_NAME ASC"
            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                _DataTable.Load(dr)
            End Using
            con.Close()
            Return _DataTable
        Catch ex As Exception
            ' The log line records the class, method, message and the request's raw URL. The
            ' original exception is kept as the inner exception of the one rethrown.
            Call appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ' Finally runs on both success and failure, so the connection is released even when
            ' the explicit Close is never reached.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts actrenfeedetails rows for one patient, doctor and hospital whose valid-upto date is
    ''' on or after currentdate, so callers can test the result against zero.
    ''' </summary>
    Public Function Getactfeedetailscount(ByVal ptno As String, ByVal docode As String, ByVal mhcode As String, ByVal currentdate As DateTime) As Integer
        Dim AppSettings As New AppSettings()
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Dim countval As Integer = 0
        Try
            cn.ConnectionString = AppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' The date is written as dd/MM/yyyy with the invariant culture and read back with
            ' to_date. This drops the time of day, so the comparison starts at midnight of that
            ' day whatever the server culture. The three codes stay bound parameters in the order
            ' pt_no, do_code, vsc_mhcode, with Nothing bound as "".
            sSql = " Select count ( *) From actrenfeedetails Where pt_no =? And do_code =? And vsc_mhcode =? And atd_validupto >= to_date('" + currentdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/mm/yyyy')  "
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            cmd.Parameters.AddWithValue("?", If(docode, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            cmd.CommandText = sSql

            ' COUNT(*) yields a number even when no rows match, giving 0. The command is executed
            ' once to test for DB null and again to read the value.
            If Not IsDBNull(cmd.ExecuteScalar()) Then
                countval = cmd.ExecuteScalar()
            End If
            cn.Close()
            Return countval
        Catch ex As Exception
            Call AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active insurers with their active customer, optionally narrowed by description text.
    ''' In multi-site central mode the insurer and customer must also be active for the given mhcode
    ''' through INSURANCE_MULTI and CUSTOMER_MULTI; otherwise only the master status flags apply.
    ''' </summary>
    Public Function GetInsurance(ByVal filter As String, Optional mhcode As String = "") As DataTable
        Dim appSettings As New AppSettings()
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim classCommon As New ClassDbFunctions()
        Dim _DataTable As New DataTable
        Dim sSql As String = ""

        Try
            con.ConnectionString = appSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            Dim sMulti As String
            Dim sCHFlag As Object
            Dim sqlCH As String = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            cmd.CommandText = sqlCH
            sCHFlag = Convert.ToString(cmd.ExecuteScalar)
            sMulti = ConfigurationManager.AppSettings("Multi")
            If IsNothing(sMulti) Then
                sMulti = "N"
            End If

            ' Unlike GetPolicy, this branch binds the mhcode argument rather than the session
            ' HoCode, and a Nothing mhcode is bound as "".
            If sCHFlag = "Y" And sMulti = "Y" Then
                ' DISTINCT collapses repeated insurer rows that the joins can produce.
                sSql = " SELECT distinct INSURANCEMASTER.in_CODE, INSURANCEMASTER.inC_DESC , NVL (INSURANCEMASTER.INC_ONLINEVALIDATION, 'N') onlvalidtn,INSURANCEMASTER.INC_COPAYDED_SPLIT,INSURANCEMASTER.INC_MEMIDFORMAT,CUSTOMER.CUC_NAME,  CUSTOMER.CU_CODE  "
                sSql += "    FROM INSURANCEMASTER ,   CUSTOMER,CUSTOMER_MULTI,INSURANCE_MULTI "
                sSql += "   WHERE  INSURANCEMASTER.inC_status = 'Y' AND INSURANCE_MULTI.INC_STATUS = 'Y' "
                sSql += "      AND  INSURANCEMASTER.cu_code=CUSTOMER_MULTI.cu_code "
                sSql += "      AND  CUSTOMER_MULTI.MH_CODE=? AND INSURANCE_MULTI.MH_CODE = CUSTOMER_MULTI.MH_CODE "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                sSql += "      AND INSURANCEMASTER.IN_CODE = INSURANCE_MULTI.IN_CODE "
                sSql += "         AND CUSTOMER_MULTI.CUC_STATUS='Y' "
                sSql += "         AND CUSTOMER.CU_CODE=INSURANCEMASTER.cu_code "
                sSql += "         AND CUSTOMER.CUC_STATUS='Y' "
                ' The filter is tested after trimming but bound untrimmed and uppercased, while
                ' INC_DESC is compared as stored.
                If filter.Trim.Length > 0 Then
                    sSql += " And INSURANCEMASTER.inC_DESC like '%' || ? || '%'"
                    cmd.Parameters.AddWithValue("?", filter.ToUpper)
                End If
                sSql += "ORDER BY INSURANCEMASTER.inC_DESC "
            Else
                sSql = " SELECT distinct INSURANCEMASTER.in_CODE, INSURANCEMASTER.inC_DESC , NVL (INSURANCEMASTER.INC_ONLINEVALIDATION, 'N') onlvalidtn,INSURANCEMASTER.INC_COPAYDED_SPLIT,INSURANCEMASTER.INC_MEMIDFORMAT,CUSTOMER.CUC_NAME,  CUSTOMER.CU_CODE  "
                sSql += "    FROM INSURANCEMASTER ,CUSTOMER "
                sSql += "   WHERE  INSURANCEMASTER.inC_status = 'Y' "
                sSql += "         AND CUSTOMER.CU_CODE=INSURANCEMASTER.cu_code "
                sSql += "         AND CUSTOMER.CUC_STATUS='Y' "
                If filter.Trim.Length > 0 Then
                    sSql += " And INSURANCEMASTER.inC_DESC like '%' || ? || '%'"
                    cmd.Parameters.AddWithValue("?", filter.ToUpper)
                End If
                sSql += "ORDER BY INSURANCEMASTER.inC_DESC "
            End If
            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                _DataTable.Load(dr)
            End Using
            con.Close()
            Return _DataTable
        Catch ex As Exception
            Call appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds patients at the session's hospital who may be the same person as a new registration. A
    ''' row matches when the name starts with patientname and either an address line starts with
    ''' address or the date of birth equals DOB. A row also matches when MobileNo equals PTC_MOBILE
    ''' or PTC_LOPHONE. Each row also carries the salutation alias.
    ''' </summary>
    Public Function GetPatientDuplication(ByVal patientname As String, ByVal address As String, ByVal MobileNo As String, ByVal DOB As String) As DataTable
        Dim appSettings As New AppSettings()
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim classCommon As New ClassDbFunctions()
        Dim _DataTable As New DataTable
        Dim sSql As String = ""
        Try
            con.ConnectionString = appSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            Dim DOBDate As Date
            ' Text values are embedded in the SQL as literals, with each single quote doubled so
            ' it stays inside the string literal. The hospital code is the only bound parameter.
            sSql = " SELECT  ""PATIENT"".""PT_NO"" ,       "
            ' PTD_DATE is returned as text with a 12-hour clock and an AM/PM marker, while the
            ' final ordering still uses the underlying date column.
            sSql += "     TO_CHAR (""PATIENT"".""PTD_DATE"", 'dd/mm/yyyy hh:mi:ss AM') PTD_DATE,      "
            sSql += "      ""PATIENT"".""PTC_PTNAME"" ,       "
            sSql += "     ""PATIENT"".""PTC_SEX"" ,           "
            sSql += " ""PATIENT"".""PTC_LOADD1"" ,      "
            sSql += "      ""PATIENT"".""PTC_LOADD2"" ,       "
            sSql += "     ""PATIENT"".""PTC_LOADD3"" ,         "
            sSql += "   ""PATIENT"".""PTC_LOADD4"" ,         "
            sSql += "   ""PATIENT"".""PTC_LOPIN"" ,          "
            sSql += "  ""PATIENT"".""PTC_LOPHONE"" ,    "
            sSql += "        ""SALUTATION"".""SAC_ALIAS"" ,    "
            sSql += "        ""PATIENT"".""SA_CODE""      "
            sSql += "        FROM ""PATIENT"" ,      "
            sSql += "      ""SALUTATION""      "
            sSql += "        WHERE ( ""SALUTATION"".""SA_CODE"" = ""PATIENT"".""SA_CODE"" ) and   "
            sSql += "       ( ( ( PATIENT.PTC_PTNAME like '" + patientname.Replace("'", "''") + "%' ) and          "
            ' NVL maps a null address line to '%' before the prefix test, so a null line is
            ' compared as the text '%'.
            sSql += " (nvl(PATIENT.PTC_LOADD1,'%') like '" + address.Replace("'", "''") + "%' or    "
            sSql += "       ( nvl(PATIENT.PTC_LOADD2,'%') like '" + address.Replace("'", "''") + "%' ) or       "
            sSql += "    ( nvl(PATIENT.PTC_LOADD3,'%') like '" + address.Replace("'", "''") + "%' ) or         "
            sSql += "  ( nvl(PATIENT.PTC_LOADD4,'%') like '" + address.Replace("'", "''") + "%')     "
            ' DOB is parsed as dd/MM/yyyy. If DOBDate is still the default Date afterwards, the
            ' date clause is left out and only the address lines can pair with the name.
            If DOB.Length > 0 Then
                classCommon.ConvertToDate(DOB, DOBDate, "dd/MM/yyyy")
                If DOBDate <> Nothing Then
                    sSql += "  OR ( PATIENT.ptd_dob=to_date('" + DOBDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy') )"
                End If
            End If
            ' These two parentheses close the address/DOB group and the name group, so the phone
            ' tests stand alone: a phone match is returned even when the name and address differ.
            sSql += " )) "
            sSql += " OR ( PATIENT.PTC_MOBILE = '" + MobileNo.Replace("'", "''") + "' ) "
            sSql += " OR ( PATIENT.PTC_LOPHONE = '" + MobileNo.Replace("'", "''") + "' )) "
            ' Applied after the outer closing parenthesis, the hospital filter restricts every
            ' match branch. "" & Session turns a missing HoCode into an empty string.
            sSql += "  AND PTC_MHCODE = ? "
            cmd.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HoCode"))
            sSql += "        ORDER BY ""PATIENT"".""PTD_DATE"" ASC ,PATIENT.PTC_PTNAME ASC  "
            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                _DataTable.Load(dr)
            End Using
            con.Close()
            Return _DataTable
        Catch ex As Exception
            Call appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active departments that have at least one active doctor at the hospital, plus one
    ''' all-null row. The hospital value bound is the HoCode session value.
    ''' </summary>
    Public Function GetDoctorDepartments(ByVal mhCode As String, Optional ByVal filter As String = "") As DataTable

        Dim appSettings As New AppSettings()
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim classCommon As New ClassDbFunctions()
        Dim _DataTable As New DataTable
        Dim sSql As String = ""

        Try
            con.ConnectionString = appSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            sSql = " SELECT ""DEPARTMENT"".""DP_CODE"", "
            sSql += "       ""DEPARTMENT"".""DPC_DESC"", "
            sSql += "       ""DEPARTMENT"".""DPC_ALIAS"", "
            sSql += "       ""DEPARTMENT"".""DPC_PTNOSTARTCHAR"", "
            sSql += "       1 SEQ_NO "
            sSql += "  FROM ""DEPARTMENT"" "
            sSql += " WHERE ""DEPARTMENT"".""DPC_STATUS"" = 'Y' "
            sSql += " AND dp_code in (select dp_code from vw_doctor,speciality where vw_doctor.sp_code=speciality.sp_code and vw_doctor.doc_status='Y' "
            sSql += " and vw_doctor.mh_code=?)"
            cmd.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HoCode"))
            ' This condition is appended after the subquery closes, so it filters only the
            ' department branch, not the all-null row.
            If filter.Trim.Length > 0 Then
                sSql += " And DEPARTMENT.DPC_DESC like '%' || ? || '%'"
                cmd.Parameters.AddWithValue("?", filter.ToUpper)
            End If
            ' The UNION ALL row has SEQ_NO 0 while real departments have 1. Ordering by SEQ_NO and
            ' then description puts the all-null row first, followed by the departments in
            ' description order.
            sSql += "UNION ALL "
            sSql += "SELECT NULL, "
            sSql += "       NULL, "
            sSql += "       NULL, "
            sSql += "       NULL, "
            sSql += "       0 "
            sSql += "  FROM DUAL "
            sSql += "ORDER BY SEQ_NO, DPC_DESC ASC    "

            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                _DataTable.Load(dr)
            End Using
            con.Close()
            Return _DataTable
        Catch ex As Exception

            Call appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active departments flagged for consultation (DPC_CONSULT 'Y'), optionally narrowed
    ''' by description text. Unlike GetDoctorDepartments, it adds no all-null row and no doctor
    ''' check, and its constant SEQ_NO of 1 leaves the order to DPC_DESC.
    ''' </summary>
    Public Function GetConsultDepartments(ByVal mhCode As String, Optional ByVal filter As String = "") As DataTable

        Dim appSettings As New AppSettings()
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim classCommon As New ClassDbFunctions()
        Dim _DataTable As New DataTable
        Dim sSql As String = ""

        Try
            con.ConnectionString = appSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            sSql = " SELECT ""DEPARTMENT"".""DP_CODE"", "
            sSql += "       ""DEPARTMENT"".""DPC_DESC"", "
            sSql += "       ""DEPARTMENT"".""DPC_ALIAS"", "
            sSql += "       ""DEPARTMENT"".""DPC_PTNOSTARTCHAR"", "
            sSql += "       1 SEQ_NO "
            sSql += "  FROM ""DEPARTMENT"" "
            sSql += " WHERE ""DEPARTMENT"".""DPC_STATUS"" = 'Y' AND ""DEPARTMENT"".""DPC_CONSULT"" = 'Y' "
            If filter.Trim.Length > 0 Then
                sSql += " And DEPARTMENT.DPC_DESC like '%' || ? || '%'"
                cmd.Parameters.AddWithValue("?", filter.ToUpper)
            End If
            sSql += "ORDER BY SEQ_NO, DPC_DESC ASC    "

            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                _DataTable.Load(dr)
            End Using
            con.Close()
            Return _DataTable
        Catch ex As Exception

            Call appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active doctors at hospital mhCode with their hospital-specific fee and consultation
    ''' settings from DOCTOR_MULTI, plus speciality and department details. searchVal and dpcode
    ''' narrow the list, and sFrom selects caller-specific rules. "KR" and "KR2" limit the list to
    ''' doctors shown at the kiosk, "KR" also drops speciality type 'O', and "RG" caps the result at
    ''' 50.
    ''' </summary>
    Public Function GetDoctorsForConsulting(ByVal mhCode As String, Optional ByVal searchVal As String = "", Optional ByVal dpcode As String = "", Optional ByVal sFrom As String = "") As DataTable

        Dim appSettings As New AppSettings()
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim _DataTable As New DataTable
        Dim sSql As String = ""

        Try
            con.ConnectionString = appSettings.GetConnectionString()
            con.Open()
            sClinicalUser = appSettings.GetClinicalUser()

            cmd.Connection = con

            sSql = "    SELECT  DOCTOR.DO_CODE , "
            sSql += "          DOCTOR.DOC_NAME ,      "
            sSql += "           DOCTOR.DOC_ALIAS ,       "
            sSql += "           DOCTOR_MULTI.DOC_RENTYPE ,      "
            sSql += "           DOCTOR_MULTI.DON_CONFIRST ,    "
            sSql += "          DOCTOR_MULTI.DON_CONSECOND ,      "
            sSql += "          DOCTOR_MULTI.DOC_NONCON ,          "
            sSql += "          SPECIALITY.SP_CODE ,        "
            sSql += "              DEPARTMENT.DP_CODE ,     "
            sSql += "          DEPARTMENT.BL_CODE ,  "
            sSql += "          DOCTOR_MULTI.DOC_PRDTYPE ,    "
            sSql += "          DOCTOR_MULTI.DON_PERIOD ,        "
            sSql += "          DOCTOR_MULTI.DON_NOVST ,         "
            sSql += "          DOCTOR_MULTI.DOC_CONTYPE ,   doc_qual,     "
            sSql += "          SPECIALITY.SPC_ALIAS     , DOCTOR_MULTI.don_conthird, speciality.spc_type, "
            ' NVL turns a missing registration or renewal fee into 0, returned as docregfee and
            ' don_renfee.
            sSql += "             nvl(DOCTOR_MULTI.don_regfee,0) docregfee , department.dpc_desc,nvl(DOCTOR_MULTI.don_renfee,0) don_renfee, "
            sSql += "             DOCTOR_MULTI.DON_CONSECONDPER,DEPARTMENT.DPC_PTNOSTARTCHAR "
            sSql += "     FROM DOCTOR ,          "
            sSql += "          DEPARTMENT ,           "
            sSql += "          SPECIALITY , doctor_multi     "
            sSql += "    WHERE ( SPECIALITY.DP_CODE = DEPARTMENT.DP_CODE ) and           "
            sSql += "             ( SPECIALITY.SP_CODE = DOCTOR.SP_CODE ) and           "
            sSql += "             ( DOCTOR.DO_CODE = DOCTOR_MULTI.DO_CODE ) and           "
            ' Both the hospital-specific status in DOCTOR_MULTI and the master DOCTOR status must
            ' be 'Y', and a null master status counts as 'N'.
            sSql += "             ( DOCTOR_MULTI.DOC_STATUS = 'Y'  )     AND "
            sSql += "             ( DOCTOR_MULTI.MH_CODE = ?) and "
            cmd.Parameters.AddWithValue("?", If(mhCode, ""))
            sSql += "             NVL(DOCTOR.DOC_STATUS,'N') ='Y'  "
            ' The search text is uppercased with commas turned into spaces, so "abc,d" becomes
            ' "ABC D". It is bound twice, once for the name and once for the code, because each ?
            ' takes its own positional value.
            If searchVal.Trim.Length > 0 Then
                sSql += " AND (DOCTOR.DOC_NAME LIKE '%' || ? || '%'"
                cmd.Parameters.AddWithValue("?", searchVal.ToUpper.Replace(",", " "))
                sSql += " OR DOCTOR.DO_CODE LIKE '%' || ? || '%')"
                cmd.Parameters.AddWithValue("?", searchVal.ToUpper.Replace(",", " "))
            End If
            If dpcode.Trim.Length > 0 Then
                sSql += " and   DEPARTMENT.DP_CODE=? "
                cmd.Parameters.AddWithValue("?", dpcode)
            End If
            If sFrom = "KR" Then
                sSql += " AND SPECIALITY.SPC_TYPE NOT IN ('O') "
            End If
            If (sFrom = "KR" Or sFrom = "KR2") Then
                sSql += " AND NVL(DOCTOR_MULTI.DOC_SHOWKIOSKREG,'N')='Y' "
            End If
            ' Oracle assigns ROWNUM before ORDER BY, so the "RG" limit wraps the ordered query and
            ' filters the outer result, keeping the first 50 in sorted order.
            sSql += "    ORDER BY DOCTOR.DOC_ORDER ,DOCTOR.DOC_NAME     ASC  "
            ' "RG" caps the list at the first 50 in doctor order.
            If sFrom = "RG" Then sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM <= 50"
            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                _DataTable.Load(dr)
            End Using
            con.Close()
            Return _DataTable
        Catch ex As Exception
            Call appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()

        End Try
    End Function


End Class
