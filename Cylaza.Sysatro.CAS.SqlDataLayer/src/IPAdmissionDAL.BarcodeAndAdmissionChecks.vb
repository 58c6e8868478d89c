' Data-access routines for in-patient admission that look up admission details for a barcode,
' required form fields, open admissions, same-day doctor visits, cash limits and discharge bills.
' Each method opens its own OleDb connection from AppSettings, runs Oracle SQL with positional "?"
' placeholders, and returns a DataTable, a scalar or a message. OleDb binds "?" values strictly in
' the order the parameters are added, so each AddWithValue call must follow the placeholder order
' in the SQL text; the parameter names are ignored. Exceptions are logged through SaveTextToFile
' with the request URL, and the failure result differs by method (Nothing, "", False, or a
' rethrow).
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection


Partial Public Class IPAdmissionDAL


    Public Function GetPatientDetlBarcode(ByVal IpNo As String) As DataTable
        Dim appSettings As AppSettings = New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim _UserType As String = ""
        Dim strSQL As String = ""
        Try
            _UserType = appSettings.GetClinicalUser
            cn.ConnectionString = appSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            ' The SQL text is built piece by piece so that each parameter can be added right after
            ' the placeholder it fills, which keeps the positional binding in order.
            strSQL = strSQL & "SELECT ipadmiss.IPD_DATE , "
            strSQL = strSQL & "  ipadmiss.PT_NO , "
            strSQL = strSQL & "  ipadmiss.SA_CODE , "
            ' This subquery's "?" is the first placeholder in the statement, so its parameter
            ' (added next) must come before the WHERE clause's parameter.
            strSQL = strSQL & "  (select B.sac_alias||'.' ||ipadmiss.Ptc_ptname from SALUTATION,ipadmiss where ipadmiss.SA_CODE =SALUTATION.SA_CODE(+) AND ipadmiss.IP_NO = ?)PTC_PTNAME, "
            ' Appending "" turns a Nothing IP number into an empty string, so the parameter is
            ' never null.
            cmd.Parameters.AddWithValue("@IpNoSub", IpNo & "")
            strSQL = strSQL & "  ipadmiss.PTC_PTNAME PTNAME, "
            strSQL = strSQL & "  ipadmiss.PTD_DOB , "
            strSQL = strSQL & "  ipadmiss.PTN_YEARAGE , "
            strSQL = strSQL & "  ipadmiss.PTN_MONTHAGE , "
            strSQL = strSQL & "  ipadmiss.PTN_DAYAGE , "
            ' Codes other than M, F, T and O, and a null code, fall through to the default
            ' 'Other'.
            strSQL = strSQL & "   DECODE (IPADMISS.PTC_SEX,  'M', 'Male',  'F', 'Female','T','Transgender','O','Other','Other') PTC_SEX, "
            strSQL = strSQL & "  ipadmiss.PTC_LOADD1 , "
            strSQL = strSQL & "  ipadmiss.PTC_LOADD2 , "
            strSQL = strSQL & "  ipadmiss.PTC_LOADD3 , "
            strSQL = strSQL & "  ipadmiss.PTC_LOADD4 , "
            strSQL = strSQL & "  ipadmiss.PTC_LOPHONE , "
            strSQL = strSQL & "  IPADMISS.ptc_mobile, "
            strSQL = strSQL & "  ipadmiss.cu_code , "
            strSQL = strSQL & "  ipadmiss.PTC_TYPE , "
            strSQL = strSQL & "  ipadmiss.BD_CODE , "
            strSQL = strSQL & "  bed.BDC_NO , "
            strSQL = strSQL & "  ipadmiss.RS_CODE , "
            strSQL = strSQL & "  ADMNREASON.RSC_DESC , "
            strSQL = strSQL & "  ipadmiss.IP_NO , "
            strSQL = strSQL & "  ipadmiss.IPD_DISC , "
            strSQL = strSQL & "  ipadmiss.IPC_STATUS , "
            strSQL = strSQL & "  ipadmiss.RC_CODE , "
            strSQL = strSQL & "  roomcategory.RCC_DESC, "
            strSQL = strSQL & "  ipadmiss.rc_code, "
            strSQL = strSQL & "  roomcategory.RCC_DESC, "
            strSQL = strSQL & "  ipadmiss.INS_SLNO, "
            ' A null or '0' insurance serial gives 'N', and any other value gives 'Y'; for example
            ' '0' gives 'N' and '17' gives 'Y'.
            strSQL = strSQL & "  DECODE(NVL(ipadmiss.INS_SLNO,'0'),'0','N','Y') insurance, "
            strSQL = strSQL & "  ipadmiss.IPC_MHCODE, "
            strSQL = strSQL & "  Ipadmiss.Ipc_Rtcode rt_code, "
            strSQL = strSQL & "  (SELECT Rtc_Desc FROM Roomtype WHERE Rt_Code = Ipadmiss.Ipc_Rtcode "
            strSQL = strSQL & "  ) RTC_DESC, "
            strSQL = strSQL & "  bed.ns_code, "
            strSQL = strSQL & "  NURSTATION.NSC_DESC, "
            strSQL = strSQL & "  ipadmiss.SC_CODE, "
            strSQL = strSQL & "  SCHEMEMAST.SCC_DESC, "
            strSQL = strSQL & "  A.PTC_NATIONALITY PTC_NATIONALITY, "
            strSQL = strSQL & "  A.NC_CODE NATIONALCODE, "
            strSQL = strSQL & "  CUSTOMER.CUC_NAME "
            strSQL = strSQL & "FROM IPADMISS ipadmiss, "
            strSQL = strSQL & "  PATIENT A, "
            strSQL = strSQL & "  SALUTATION B, "
            strSQL = strSQL & "  doctor J, "
            strSQL = strSQL & "  doctor S, "
            strSQL = strSQL & "  bed, "
            strSQL = strSQL & "  roomcategory, "
            strSQL = strSQL & "  ADMNREASON, "
            strSQL = strSQL & "  SCHEMEMAST, "
            strSQL = strSQL & "  admissiontype, "
            strSQL = strSQL & "  nurstation, "
            strSQL = strSQL & "  roomtype, "
            strSQL = strSQL & "  CUSTOMER "
            ' This is the second placeholder; its value is bound by the parameter added on the
            ' next line.
            strSQL = strSQL & "WHERE ipadmiss.IP_NO         = ? "
            cmd.Parameters.AddWithValue("@IpNo", IpNo & "")
            strSQL = strSQL & "AND ipadmiss.PT_NO           = A.PT_NO "
            strSQL = strSQL & "AND ipadmiss.SA_CODE         =B.SA_CODE(+) "
            ' Patient, doctor J, bed and room category are inner joins, so an admission that lacks
            ' a match in any of them returns no row at all. The tables marked (+) are outer joins
            ' and only leave their columns null.
            strSQL = strSQL & "AND J.DO_CODE                = ipadmiss.DO_CODE "
            strSQL = strSQL & "AND S.DO_CODE(+)             = ipadmiss.IPC_ADMITDOCODE "
            strSQL = strSQL & "AND ipadmiss.bd_code         = bed.bd_code "
            strSQL = strSQL & "AND ipadmiss.rc_code         = roomcategory.rc_code "
            strSQL = strSQL & "AND ipadmiss.rs_code         = ADMNREASON.rs_code(+) "
            strSQL = strSQL & "AND bed.rt_code              =roomtype.rt_code(+) "
            strSQL = strSQL & "AND bed.ns_code              =nurstation.ns_code(+) "
            strSQL = strSQL & "AND ipadmiss.IPC_ADMITTYPCODE=admissiontype.ad_code(+) "
            strSQL = strSQL & "AND SCHEMEMAST.SC_CODE(+)    =ipadmiss.SC_CODE "
            strSQL = strSQL & "AND CUSTOMER.CU_CODE(+)      =IPADMISS.CU_CODE"
            cmd.CommandText = strSQL
            ' If nothing matches, the table is loaded with its columns and no rows, which is
            ' different from the Nothing returned on error.
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing rather than an empty table lets callers tell a failed query apart
            ' from an IP number that was not found.
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the field codes and Initcap descriptions that are flagged as required for the given
    ''' IP screen at the current hospital. A null MDC_REQ counts as 'N'.
    ''' </summary>
    Public Function GetMandatoryFieldList(ByVal screen As String) As DataTable
        Dim appSettings As AppSettings = New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim _strSQL As String = ""
        Try
            cn.ConnectionString = appSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            _strSQL = "Select Mdc_Field,Initcap(Mdc_Fielddesc) Fielddesc" & _
                      " From Mandatoryfields" & _
                      " Where Nvl(Mdc_Req,'N') = 'Y' And Mdc_Module = 'IP' And MDC_SCREEN = ?" & _
                      " AND MDC_MHCODE=?"
            cmd.CommandText = _strSQL
            cmd.Parameters.AddWithValue("@Screen", screen & "")
            ' The hospital code comes from the session's "HoCode" entry. If that entry is missing,
            ' appending "" binds an empty string, which matches no rows.
            cmd.Parameters.AddWithValue("@MhCode", HttpContext.Current.Session("HoCode") & "")
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the other methods here, a failure is rethrown with the original exception as
            ' the inner exception, so callers must handle it.
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when the patient has no open admission. Otherwise it returns "Patient already
    ''' admitted in " followed by the hospital description. An open admission is one whose IPD_DISC
    ''' is null, at any hospital.
    ''' </summary>
    Public Function CheckAdmission(ByVal _Pt_No As String) As String
        Dim appSettings As AppSettings = New AppSettings
        Dim cmd As OleDbCommand = New OleDb.OleDbCommand
        Dim cn As OleDbConnection = New OleDb.OleDbConnection
        Dim _sSQL As String = ""
        Dim strresult As String = ""
        Try
            cn.ConnectionString = appSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            _sSQL = "SELECT MHC_DESC from ipadmiss,multihospital where ipadmiss.ipc_mhcode=multihospital.mh_code and ipadmiss.pt_no=?"
            _sSQL = _sSQL & " and ipd_disc is null"
            cmd.CommandText = _sSQL
            cmd.Parameters.AddWithValue("@PtNo", _Pt_No & "")
            ' ExecuteScalar gives Nothing when no row exists, and appending "" maps that to "". If
            ' several admissions are open, only the first row's hospital is used.
            strresult = cmd.ExecuteScalar & ""
            If strresult.Trim <> "" Then
                strresult = "Patient already admitted in " & strresult
            End If

            Return strresult

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On error the result is Nothing, not "", so a caller that tests for "" to mean "not
            ' admitted" treats a failure differently.
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when at least one VISITDETL row exists for this patient, doctor, day and
    ''' session hospital code. It also returns False when the query fails.
    ''' </summary>
    Public Function CheckVisit(ByVal PatientNo As String, ByVal VisitDate As DateTime, ByVal DoCode As String) As Boolean
        Dim appSettings As AppSettings = New AppSettings
        Dim cmd As OleDbCommand = New OleDb.OleDbCommand
        Dim cn As OleDbConnection = New OleDb.OleDbConnection
        Dim _sSQL As String = ""
        Dim TotalCount As Integer = 0
        Try
            cn.ConnectionString = appSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            _sSQL = " SELECT COUNT(VSC_SLNO) FROM VISITDETL WHERE PT_NO=? AND DO_CODE=? "
            ' TO_DATE gives midnight of the day, so the equality only matches visits stored
            ' without a time part.
            _sSQL = _sSQL & " AND VSD_DATE =TO_DATE(?,'dd/MM/yyyy') AND MH_CODE=?"
            cmd.CommandText = _sSQL
            cmd.Parameters.AddWithValue("@PtNo", PatientNo & "")
            cmd.Parameters.AddWithValue("@DoCode", DoCode & "")
            ' The date is sent as day text in dd/MM/yyyy with the invariant culture, so any time
            ' of day on VisitDate is dropped and the result does not depend on server regional
            ' settings.
            cmd.Parameters.AddWithValue("@VisitDate", VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            cmd.Parameters.AddWithValue("@MhCode", HttpContext.Current.Session("HOCODE") & "")
            ' The COUNT value is converted implicitly to Integer. Zero or fewer means no visit.
            TotalCount = cmd.ExecuteScalar
            If TotalCount > 0 Then
                Return True
            End If

            Return False
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' To Check the Patient Given Cash reached limit
    ''' </summary>
    ''' <param name="dCash">Cash Amt</param>
    ''' <param name="sMode">A-Admission;D-Deposit</param>
    ''' <param name="ipNo">Ip No</param>
    ''' <param name="mhCode">Multihospcode</param>
    ''' <param name="prvCash">Only for Deposit to Pass the Amt deposited previously </param>
    ''' <returns>Err Msg</returns>
    ''' <remarks></remarks>
    Public Function CheckCashLimit(ByVal dCash As Decimal, ByVal sMode As String, ByVal ipNo As String, ByVal mhCode As String, ByVal prvCash As Decimal) As String
        ' Loads the alert and block limits for the hospital, decides whether a check applies for
        ' the mode, and then either calls the database function Fn_Cashlimit or compares against
        ' the block limit locally. A result of "0" means no limit problem, any other text is the
        ' message to show, and "" means the check failed.
        Dim appSettings As AppSettings = New AppSettings
        Dim cmd As OleDbCommand = New OleDb.OleDbCommand
        Dim cn As OleDbConnection = New OleDb.OleDbConnection
        Dim _sSQL As String = ""
        Dim chkStatus As String
        Dim dtIpParam As New DataTable
        Dim dtCashAlert As Decimal
        Dim dtCashBlock As Decimal
        Dim isExist As Boolean = False
        ' "0" is the "no problem" result, returned whenever no check applies.
        Dim errMsg As String = "0"
        Try
            cn.ConnectionString = appSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            _sSQL = "Select Nvl(Ipn_Cashalertlimit,0) Ipn_Cashalertlimit,Nvl(Ipn_Cashblocklimit,0) Ipn_Cashblocklimit "
            _sSQL = _sSQL & "From Ipparam Where Mh_Code = ?"
            cmd.CommandText = _sSQL
            cmd.Parameters.AddWithValue("@MhCode", mhCode & "")
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtIpParam.Load(dr)
            End Using

            ' With no Ipparam row for the hospital, both limits stay at 0, so no check applies and
            ' "0" is returned.
            If dtIpParam.Rows.Count > 0 Then
                dtCashAlert = IIf(IsDBNull(dtIpParam.Rows(0)("Ipn_Cashalertlimit")), 0, dtIpParam.Rows(0)("Ipn_Cashalertlimit"))
                dtCashBlock = IIf(IsDBNull(dtIpParam.Rows(0)("Ipn_Cashblocklimit")), 0, dtIpParam.Rows(0)("Ipn_Cashblocklimit"))
            End If

            '1 Time Case Checking
            '1.Should Have the values configured at Ipparam
            '2.For A Pass Ip No
            If sMode = "A" Then
                ' In mode "A" a check needs both a positive alert limit and an IP number. A
                ' Nothing ipNo compares equal to "" in VB, so it counts as empty. Every mode other
                ' than "A" uses the block limit instead.
                If dtCashAlert > 0 And ipNo <> "" Then
                    isExist = True
                End If
            Else
                '2 Time Deposit
                If dtCashBlock > 0 Then
                    isExist = True
                End If
            End If
            If isExist = True Then
                ' The local comparison below is reached only outside mode "A", because mode "A"
                ' already requires an IP number before isExist is set.
                If ipNo <> "" Then
                    '1 Time Case Checking
                    _sSQL = "Select Nvl(Fn_Cashlimit(?,?,?,?,?),'0') From Dual"
                    cmd.CommandText = _sSQL
                    ' Clearing is required because the Ipparam query's hospital parameter is still
                    ' attached. Without it, six values would be bound to five placeholders and
                    ' shifted out of position.
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@Cash", dCash)
                    cmd.Parameters.AddWithValue("@Mode", sMode & "")
                    cmd.Parameters.AddWithValue("@IpNo", ipNo)
                    cmd.Parameters.AddWithValue("@MhCode", mhCode & "")
                    cmd.Parameters.AddWithValue("@PrvCash", prvCash)
                    errMsg = cmd.ExecuteScalar
                Else
                    '2 Time Case Checking
                    If dCash > dtCashBlock Then
                        ' Example: with a block limit of 20000 and dCash of 25000, the message
                        ' names Rs. 20000. With dCash of 15000, errMsg stays "0".
                        errMsg = "Cash limit will exceed,Please collect Rs. " & dtCashBlock & " only as cash"
                    End If
                End If
            End If
            Return errMsg
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failure returns "", which is neither "0" nor a message, so callers can tell it
            ' apart.
            Return ""
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' To get the Last Discharged Ipno for a patient
    ''' </summary>
    ''' <param name="ptNo">Patient No</param>
    ''' <param name="mhCode">Multihospcode</param>
    ''' <returns>Ip No</returns>
    ''' <remarks></remarks>
    Public Function GetDischargedIpNumber(ByVal ptNo As String, ByVal mhCode As String) As String
        ' Despite the summary above, the query returns the IP number of an admission at this
        ' hospital that has neither a discharge bill serial (DMC_SLNO) nor a DMD_DATE.
        Dim Dt As New DataTable
        Dim appSettings As AppSettings = New AppSettings
        Dim cn As OleDbConnection = New OleDb.OleDbConnection
        Dim cmd As OleDbCommand = New OleDb.OleDbCommand
        Dim _sSQL As String = ""
        Dim objRes As String = ""
        Try
            cn.ConnectionString = appSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            ' NVL gives 'N' only when a matching row has a null IP_NO. When no row matches, the
            ' result is "" (see below), so callers see three outcomes: an IP number, 'N' or "".
            _sSQL = "Select Nvl(Ip_No,'N')" & _
                    " From Ipadmiss Where Pt_No = ?" & _
                    " And Ipc_Mhcode=?" & _
                    " And Dmc_Slno Is Null And Dmd_Date Is Null"
            cmd.CommandText = _sSQL
            cmd.Parameters.AddWithValue("@PtNo", ptNo & "")
            cmd.Parameters.AddWithValue("@MhCode", mhCode & "")
            ' ExecuteScalar returns only the first row's value when several admissions match, and
            ' Nothing when none match, which the appended "" turns into "".
            objRes = cmd.ExecuteScalar & ""

            Return (objRes)
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On error the result is Nothing, which differs from the "" returned when no row
            ' matches.
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists discharge bills that are not cancelled, with patient, doctor and bed details. The list
    ''' is filtered optionally by bill date, bill serial, patient number and a name prefix, and
    ''' ordered by bill date and then IP number.
    ''' </summary>
    Public Function GetDischargebilledPatients(ByVal PatientNo As String, ByVal PatientName As String, ByVal Billdate As Date, Optional ByVal dmcslno As String = "") As DataTable
        Dim dt As New DataTable
        Dim dt3 As New DataTable
        Dim appSettings As AppSettings = New AppSettings
        Dim cmd As OleDbCommand = New OleDb.OleDbCommand
        Dim cn As OleDbConnection = New OleDb.OleDbConnection
        Dim _StrSql As String = ""
        Try
            cn.ConnectionString = appSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            _StrSql = "SELECT Disbillmast.Ip_No, "
            _StrSql = _StrSql & "  IPADMISS.PT_NO, "
            ' Dots are removed from the salutation alias before ". " is added. For example, alias
            ' "Mr." and name "XYZ" give "Mr. Xyz". A missing salutation leaves the name starting
            ' with ". ".
            _StrSql = _StrSql & "  initcap(REPLACE(Salutation.SAC_ALIAS,'.','') "
            _StrSql = _StrSql & "  || '. ' "
            _StrSql = _StrSql & "  || IPADMISS.PTC_PTNAME) PatName , "
            ' Here a null sex code becomes 'O', and every code except F and M, including 'T',
            ' shows as 'Other'.
            _StrSql = _StrSql & "  DECODE(NVL(IPADMISS.PTC_SEX,'O'),'F','Female','M','Male','Other' ) Gender, "
            _StrSql = _StrSql & "  (IPADMISS.PTC_LOADD1 "
            _StrSql = _StrSql & "  || ',' "
            _StrSql = _StrSql & "  || IPADMISS.PTC_LOADD2 "
            _StrSql = _StrSql & "  || ',' "
            _StrSql = _StrSql & "  || IPADMISS.PTC_LOADD3 ) ADDRESS, "
            _StrSql = _StrSql & "  IPADMISS.PTC_MOBILE, "
            _StrSql = _StrSql & "  'Dr' "
            _StrSql = _StrSql & "  || '.' "
            _StrSql = _StrSql & "  ||INITCAP(DOCTOR.DOC_NAME) Doctor ,BED.BDC_NO ,DISBILLMAST.DMC_SLNO,NVL(DMN_BILLREADYSMSCNT,0) SMSCOUNT, "
            _StrSql = _StrSql & "  NVL (DISBILLMAST.dmn_finalptpayable, 0) PTPAYABLE "
            _StrSql = _StrSql & " FROM Disbillmast , "
            _StrSql = _StrSql & "  IPADMISS, "
            _StrSql = _StrSql & "  SALUTATION, "
            _StrSql = _StrSql & "  DOCTOR,BED "
            _StrSql = _StrSql & " WHERE"
            _StrSql = _StrSql & "  NVL(Disbillmast.DMC_CANCEL,'N')='N' "
            ' An unset Date (Nothing, which is Date.MinValue) skips the date filter entirely. When
            ' a date is set, only bills dated within that day are included.
            If Not Billdate = Nothing Then
                _StrSql = _StrSql & " AND Disbillmast.Dmd_Date BETWEEN To_Date('" & Billdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                _StrSql = _StrSql & " AND To_Date('" & Billdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                ' Bills that already have a non-cancelled receipt on the same day, with a receipt
                ' type other than 'A', are excluded. The date is written into the SQL as text
                ' formatted with the invariant culture, not bound as a parameter, so it does not
                ' affect the placeholder count.
                _StrSql = _StrSql & " AND Disbillmast.Dmc_Slno NOT IN "
                _StrSql = _StrSql & "  (SELECT Ipreceipt.Dmc_Slno "
                _StrSql = _StrSql & "  FROM Ipreceipt "
                _StrSql = _StrSql & "  WHERE Ipreceipt.Ird_Date BETWEEN To_Date('" & Billdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                _StrSql = _StrSql & " AND To_Date('" & Billdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                _StrSql = _StrSql & "  AND NVL(Ipreceipt.Irc_Cancel,'N') = 'N' "
                _StrSql = _StrSql & "  AND Ipreceipt.Dmc_Type           <> 'A' "
                _StrSql = _StrSql & "  ) "
            End If
            ' The placeholders are appended in this fixed order (bill serial, patient number,
            ' name), each with its parameter added right after it, so the binding stays aligned
            ' whichever optional filters are used.
            If dmcslno <> "" Then
                _StrSql = _StrSql & " AND DISBILLMAST.DMC_SLNO =?"
                cmd.Parameters.AddWithValue("@DmcSlno", dmcslno.Trim)
            End If

            _StrSql = _StrSql & " AND DISBILLMAST.IP_NO              =IPADMISS.IP_NO "
            _StrSql = _StrSql & " AND IPADMISS.SA_CODE               =SALUTATION.SA_CODE(+) "
            _StrSql = _StrSql & " AND IPADMISS.DO_CODE               =DOCTOR.DO_CODE(+) "
            _StrSql = _StrSql & " AND IPADMISS.BD_CODE=BED.BD_CODE(+) "
            ' An empty patient number or name adds no filter, so calling with all filters empty
            ' lists every uncancelled bill.
            If PatientNo.Length > 0 Then
                _StrSql = _StrSql & " AND IPADMISS.PT_NO               =? "
                cmd.Parameters.AddWithValue("@PtNo", PatientNo.Trim)
            End If
            If PatientName.Length > 0 Then
                _StrSql = _StrSql & " AND  upper(IPADMISS.PTC_PTNAME) like ?"
                ' The name is uppercased, single quotes are removed and "%" is appended, making it
                ' a case-insensitive prefix match. For example, "ab" becomes "AB%".
                cmd.Parameters.AddWithValue("@PtName", PatientName.ToUpper.Replace("'", "") & "%")
            End If
            ' Ordering by bill date and then IP number keeps rows with the same date in a stable
            ' order.
            _StrSql = _StrSql & " ORDER BY DISBILLMAST.DMD_DATE, "
            _StrSql = _StrSql & "  IP_NO"

            cmd.CommandText = _StrSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)

            End Using
            cn.Close()

            Return dt
        Catch ex As Exception
            ' There is no Finally here, so the connection is closed in this block on the error
            ' path before logging. The result is Nothing rather than an empty table.
            cn.Close()
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        End Try
    End Function

End Class
