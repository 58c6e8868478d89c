' Reads outpatient visits, inpatient admissions, hospital details and API users from an Oracle
' database over OleDb, and keeps API tokens in the APPTOKEN table. Each method opens its own
' connection from AppSettings.GetConnectionString, runs one query or one short transaction, and
' disposes the command and connection in Finally, so calls share no state. Failures are logged
' through AppSettings.SaveTextToFile with the current request's raw URL, which needs
' HttpContext.Current, so the methods expect to run inside a web request. The read methods then
' return an empty table or Nothing, while generateToken rolls back and rethrows. The token methods
' work together: generateToken writes a row, getApIToken reads an app's newest row, and
' getTokenValidity gives a token's age in seconds.
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Public Class NmcApiDAL
    ''' <summary>
    ''' Returns outpatient visits for one hospital code between two dates, with NMC department code
    ''' and name, sorted by visit date. On failure it logs and returns the empty table instead of
    ''' throwing.
    ''' </summary>
    Public Function GetVisitDataList(ByVal Fromdate As Date, ByVal Todate As Date, ByVal _mhcode As String) As DataTable
        Dim AppSettings As New AppSettings()
        Dim Con As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim strsql As String = ""
        Try
            Con.ConnectionString = AppSettings.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            ' The outer select only fixes the column order; all joins and filters are in the inner
            ' query.
            strsql = " select vsd_date, pt_no, ptc_name,visit_id,ptc_sex,PTN_YEARAGE,Address,year_of_birth, "
            strsql += " patient_mobile_number,transaction_type,  "
            strsql += " department_visited_name,department_visited_code from "
            strsql += " ( select visitmast.VSD_DATE VSD_DATE, visitmast.PT_NO,  "
            strsql += " initcap(PTC_PTNAME) PTC_NAME,VISITMAST.VSC_SLNO visit_id,  "
            strsql += " PATIENT.PTC_SEX,PATIENT.PTN_YEARAGE,to_char(PTD_DOB,'yyyy')year_of_birth, "
            ' DECODE adds a separator only when the next part is not null, and Oracle treats a
            ' null in || as empty. For example LOADD1 'A', LOADD2 null and LOADD3 'C' yield 'A,C'.
            ' The pin code is joined with '-'.
            strsql += " (  PATIENT.PTC_LOADD1 || DECODE(PATIENT.PTC_LOADD2,  NULL, '', ',' )  "
            strsql += " || PATIENT.PTC_LOADD2 || DECODE(PATIENT.PTC_LOADD3,  NULL, '', ',' )  "
            strsql += " || PATIENT.PTC_LOADD3 || DECODE(PATIENT.PTC_LOADD4,  NULL, '', ',' )  "
            strsql += " || PATIENT.PTC_LOADD4 || DECODE(PATIENT.PTC_LOPIN,   NULL, '', '-' )  "
            strsql += " || PATIENT.PTC_LOPIN ) as Address,    "
            strsql += " PATIENT.PTC_MOBILE  patient_mobile_number,  "
            ' An emergency flag of 'Y' gives '3' whatever VSC_ENT holds. Otherwise VSC_ENT 'N'
            ' gives '1' and any other value, including null, gives '2'.
            strsql += " DECODE(visitmast.EMERGENCY_VISIT, 'Y', '3' ,    "
            strsql += " DECODE(VISITDETL.VSC_ENT, 'N', '1' , '2')  ) transaction_type  "
            strsql += " ,NMCDEPARTMENTS.NM_DPCODE department_visited_code,NMCDEPARTMENTS.NMC_DEPTNAME department_visited_name "
            strsql += " from visitmast, patient ,VISITDETL,doctor,speciality, department, NMCDEPARTMENTS,APIMastermap  "
            strsql += " where visitmast.PT_NO=patient.PT_NO  and  "
            ' The (+) outer joins keep visits whose department has no NMC mapping; their
            ' department_visited_code and name come back null. APC_MASTERID(+) is part of that
            ' outer join, so it does not drop unmapped rows.
            strsql += " APIMASTERMAP.APC_MAPCODE=NMCDEPARTMENTS.NM_DPCODE(+)  and "
            strsql += " DEPARTMENT.DP_CODE = APIMASTERMAP.APC_MEDIWAREMASTERCODE(+)  and "
            strsql += " APC_MASTERID(+)='DEPARTMENT' and  "
            strsql += " VISITDETL.DO_CODE = DOCTOR.DO_CODE and  "
            strsql += " doctor.sp_code = speciality.sp_code and speciality.dp_code = department.dp_code and  "
            ' Invariant culture fixes the dd/MM/yyyy text to match the To_Date mask whatever the
            ' server culture. The 00:00:00 and 23:59:59 bounds make both end days count in full.
            strsql += " visitmast.VSD_DATE >= To_Date('" & Fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "  00:00:00','dd/MM/yyyy hh24:mi:ss') and "
            strsql += " visitmast.VSD_DATE <= To_Date('" & Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
            ' The single ? is bound positionally to the trimmed code, so IN(?) matches rows equal
            ' to that one value.
            strsql += " and visitmast.MH_CODE in(?)  "
            strsql += " and VISITDETL.VSC_SLNO =  visitmast.VSC_SLNO) order by VSD_DATE ASC "
            Cmd.CommandText = strsql
            Cmd.Parameters.AddWithValue("?", _mhcode.Trim())
            Using reader = Cmd.ExecuteReader
                dt.Load(reader)
            End Using
            Con.Close()
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return dt
        Finally
            Con.Dispose()
            Cmd.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same contract as GetVisitDataList but for inpatient admissions from IPADMISS. Here the NMC
    ''' mapping is reached from SPECIALITY.DP_CODE, not through the DEPARTMENT table, and rows are
    ''' ordered by admission date.
    ''' </summary>
    Public Function GetVisitDataListforIP(ByVal Fromdate As Date, ByVal Todate As Date, ByVal _mhcode As String) As DataTable
        Dim AppSettings As New AppSettings()
        Dim Con As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim strsql As String = ""
        Try
            Con.ConnectionString = AppSettings.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            strsql = "  SELECT  IPADMISS.PT_NO,initcap(IPADMISS.PTC_PTNAME) PTC_PTNAME, to_char(IPADMISS.PTD_DOB,'yyyy')year_of_birth, "
            strsql += "  IPADMISS.PTN_YEARAGE,  "
            strsql += " (  IPADMISS.PTC_LOADD1 || DECODE(IPADMISS.PTC_LOADD2, NULL, '', ',' )  "
            strsql += " || IPADMISS.PTC_LOADD2 || DECODE(IPADMISS.PTC_LOADD3, NULL, '', ',' )  "
            strsql += " || IPADMISS.PTC_LOADD3 || DECODE(IPADMISS.PTC_LOADD4, NULL, '', ',' )  "
            strsql += " || IPADMISS.PTC_LOADD4 || DECODE(IPADMISS.PTC_LOPIN,  NULL, '', '-' )  "
            strsql += " || IPADMISS.PTC_LOPIN  ) as Address, "
            strsql += " IPADMISS.PTC_MOBILE,IPADMISS.IP_NO,IPADMISS.IPD_DATE,  "
            strsql += "  NMCDEPARTMENTS.NMC_DEPTNAME department_visited_name,NMCDEPARTMENTS.NM_DPCODE  department_visited_code  "
            strsql += " FROM  IPADMISS, DOCTOR,  SPECIALITY ,NMCDEPARTMENTS,APIMastermap "
            strsql += " WHERE(IPADMISS.DO_CODE = DOCTOR.DO_CODE)   "
            strsql += "  and APIMASTERMAP.APC_MAPCODE = NMCDEPARTMENTS.NM_DPCODE (+) and  "
            strsql += "  SPECIALITY.DP_CODE = APIMASTERMAP.APC_MEDIWAREMASTERCODE (+)  "
            strsql += "  and APC_MASTERID(+)='DEPARTMENT' "
            strsql += " AND DOCTOR.SP_CODE=SPECIALITY.SP_CODE  "
            strsql += " AND IPADMISS.IPC_MHCODE in  (?)   "
            ' BETWEEN is inclusive at both ends, so with these bounds admissions on the first and
            ' last day are returned whole.
            strsql += " AND IPADMISS.IPD_DATE BETWEEN TO_DATE ('" & Fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "  00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strsql += " AND TO_DATE ('" & Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')   "
            strsql += " ORDER BY IPADMISS.IPD_DATE ASC  "
            Cmd.CommandText = strsql
            Cmd.Parameters.AddWithValue("?", _mhcode.Trim())
            Using reader = Cmd.ExecuteReader
                dt.Load(reader)
            End Using
            Con.Close()
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return dt
        Finally
            Con.Dispose()
            Cmd.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Looks up hospital rows by sender id. The parameter has no declared type, so it is an Object,
    ''' and Trim and Replace are late-bound calls. Unlike the visit methods it returns Nothing on
    ''' failure, so callers must test for that as well as for an empty table.
    ''' </summary>
    Public Function getMultihospitalDetails(ByVal HocSenderId) As DataTable
        Dim AppSettings As New AppSettings()
        Dim Con As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim strsql As String = ""
        Try
            Con.ConnectionString = AppSettings.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            strsql += "SELECT  MHC_DESC,MH_CODE,MHD_NMCDATASTARTDATE,HOC_OSSENDERID"
            strsql += "   FROM MULTIHOSPITAL "
            ' Doubling each single quote keeps the value inside the SQL string literal.
            strsql = strsql & " WHERE HOC_SENDERID='" & HocSenderId.Trim().Replace("'", "''") & "'"
            Cmd.CommandText = strsql
            Using Reader = Cmd.ExecuteReader
                dt.Load(Reader)
            End Using
            Con.Close()
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts active users (AUC_STATUS 'Y') whose name matches case-insensitively and whose
    ''' authorization id matches exactly after trimming. There is no declared return type, so the
    ''' scalar comes back as Object: a numeric count, 0 when nothing matches, or Nothing after a
    ''' failure.
    ''' </summary>
    Public Function ValidateUser(ByVal UserName As String, ByVal AuthorizationID As String)
        Dim AppSettings As New AppSettings()
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim Strsql As String = ""
        Dim dt As New DataTable
        Try
            Con.ConnectionString = AppSettings.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            ' Applying UPPER to both the column and the input makes the name comparison
            ' case-insensitive.
            Strsql = " Select count(AUC_USERNAME) from APIUSERS where UPPER(AUC_USERNAME)='" + UserName.Trim().ToUpper.Replace("'", "''") + "' "
            Strsql += "  and AUC_AUTHID='" + AuthorizationID.Trim().Replace("'", "''") + "' and AUC_STATUS='Y' "
            Cmd.CommandText = Strsql
            ' The connection is not closed here; Con.Dispose in Finally closes it after the Return
            ' value is taken.
            Dim UserCount = Cmd.ExecuteScalar()
            Return UserCount
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' In one transaction, removes this app's tokens started at least an hour ago, then inserts the
    ''' new token stamped with the database's sysdate. Rows under an hour old stay, so one app can
    ''' hold several tokens at once. Any failure rolls back both steps and throws a wrapped
    ''' exception.
    ''' </summary>
    Public Sub generateToken(ByVal Apc_AppId As String, ByVal RandomToken As String)
        Dim AppSettings As New AppSettings()
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim ClsDbFun As New ClassDbFunctions()
        Dim Strsql As String = ""
        Dim Trns As OleDbTransaction = Nothing
        Try
            Con.ConnectionString = AppSettings.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            Trns = Con.BeginTransaction()
            Cmd.Transaction = Trns
            Strsql = " Delete from APPTOKEN"
            Strsql += " WHERE  APC_APPID = '" + (Apc_AppId & "").Replace("'", "''") + "'    "
            ' Interval 3600 seconds is one hour; a token started 59 minutes ago survives this
            ' delete.
            Strsql += " and APD_STARTTIME <= CURRENT_TIMESTAMP - INTERVAL '3600' SECOND "
            Cmd.CommandText = Strsql
            Cmd.ExecuteNonQuery()
            Strsql = "  insert into APPTOKEN "
            Strsql += "  (APC_APPID,APC_TOKEN,APD_STARTTIME)  "
            Strsql += " values "
            ' Concatenating with "" turns Nothing into an empty string before Replace, so a
            ' missing argument becomes '' instead of a null reference.
            Strsql += "  ( '" + (Apc_AppId & "").Replace("'", "''") + "' ,'" + (RandomToken & "").Replace("'", "''") + "',sysdate   ) "
            Cmd.CommandText = Strsql
            Cmd.ExecuteNonQuery()
            Trns.Commit()
            Con.Close()
        Catch ex As Exception
            ' Rolling back restores the deleted rows when the insert fails, so the app keeps its
            ' older tokens.
            If Trns IsNot Nothing Then Trns.Rollback()
            AppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Generate Token.", ex)
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Returns the token from this app's row with the latest start time, or Nothing after a
    ''' failure.
    ''' </summary>
    Public Function getApIToken(ByVal AppID As String) As String
        Dim AppSettings As New AppSettings()
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim Strsql As String = ""
        Dim dt As New DataTable
        Dim Token As String = Nothing
        Try
            Con.ConnectionString = AppSettings.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            Strsql += "SELECT  APC_TOKEN"
            Strsql += "   from APPTOKEN "
            ' The max is taken over this app's rows only, so its newest token is returned even
            ' when another app issued a later row. With no row for this app the result is Nothing.
            Strsql += " where APD_STARTTIME  in (select max(APD_STARTTIME) from  "
            ' The subquery gets the app id through the ? parameter and the outer filter gets it as
            ' a literal; both use the same trimmed value.
            Strsql += "  APPTOKEN where APC_APPID = ?) and APC_APPID ='" + AppID.Trim().Replace("'", "''") + "' "
            Cmd.CommandText = Strsql
            Cmd.Parameters.AddWithValue("?", AppID.Trim())
            Using Reader = Cmd.ExecuteReader
                ' Each row overwrites Token, so if two rows share the latest start time the one
                ' read last wins.
                While Reader.Read
                    Token = Reader.GetValue(0).ToString
                End While
            End Using
            Con.Close()
            Return Token
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns how many seconds ago the given token was issued, as a string. If no row matches, the
    ''' result is an empty string; on failure it is Nothing.
    ''' </summary>
    Public Function getTokenValidity(ByVal AppToken As String) As String
        Dim AppSettings As New AppSettings()
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim Strsql As String = ""
        Dim dt As New DataTable
        Dim Validity As String = ""
        Try
            Con.ConnectionString = AppSettings.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            ' Oracle date subtraction gives days, and multiplying by 24*60*60 gives seconds. For
            ' example, half an hour is 1/48 of a day, which gives 1800.
            Strsql += "SELECT  (sysdate-APD_STARTTIME)*24*60*60 Validity "
            Strsql += "   from APPTOKEN "
            Strsql += " WHERE APC_TOKEN ='" + AppToken.Trim().Replace("'", "''") + "' "
            Cmd.CommandText = Strsql
            ' ExecuteScalar takes the first row only, and & "" turns Nothing (no matching row)
            ' into an empty string.
            Validity = Cmd.ExecuteScalar & ""
            Con.Close()
            Return Validity
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
End Class
