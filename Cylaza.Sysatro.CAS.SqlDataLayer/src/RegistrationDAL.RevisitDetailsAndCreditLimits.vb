' Data-access methods for the registration revisit flow: they load an earlier visit's details, a
' doctor's renewal fees and periods, new visit and record serial numbers, an organisation's
' customer, and patient or customer credit limits, and they list consultation sessions. Each
' method opens its own OleDb connection from AppSettings, builds Oracle SQL with positional "?"
' parameters, and fills a DataTable or reads one scalar. On any failure the method logs the method
' name and request URL through AppSettings.SaveTextToFile and rethrows wrapped as "Failed ".
' Several methods read the hospital code from HttpContext.Current.Session("HoCode"), so they must
' run inside a web request that has a session.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Reflection
Partial Public Class RegistrationDAL

    ''' <summary>
    ''' Returns one row per visitdetl line of the visit whose VSC_SLNO equals vscslno, joined to its
    ''' doctor, session, counter, user, room, scheme, speciality, department, receipt and
    ''' complimentary type. When the hospital flag is "Y", it also returns the doctor's tax code and
    ''' rate for the hospital in the session. An unknown serial number, or a visit whose doctor is
    ''' no longer active, gives an empty table.
    ''' </summary>
    Public Function GetVisitDetailsForRevisit(ByVal vscslno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim UserGrpDto As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim GetSql As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            '---------------------- DoctorMulti 26/03/2019 -----------------------

            Dim CheckMulti As Object
            ' The query runs before any parameter is added, so it takes no parameters.
            ' ExecuteScalar reads the first column of the first HOSPITAL row only.
            Dim checkMultiSql As String = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            objOleDbCommand.CommandText = checkMultiSql
            ' Convert.ToString turns a missing row or a null into an empty string, which takes the
            ' non-"Y" path below.
            CheckMulti = Convert.ToString(objOleDbCommand.ExecuteScalar())


            '---------------------- DoctorMulti 26/03/2019 Ends-----------------------
            GetSql = " SELECT visitmast.pt_no, "
            GetSql = GetSql + "       visitmast.VSD_DATE, "
            GetSql = GetSql + "       visitdetl.Do_CODE, "
            GetSql = GetSql + "       visitmast.VSC_ENT, "
            GetSql = GetSql + "       visitmast.CN_CODE, "
            GetSql = GetSql + "       visitmast.PT_NO patientno, "
            GetSql = GetSql + "       visitmast.US_CODE uscode, "
            GetSql = GetSql + "       visitmast.VSC_CANCEL, "
            GetSql = GetSql + "       visitmast.VSC_FINYEAR, "
            GetSql = GetSql + "       visitmast.VSC_SLNO, "
            GetSql = GetSql + "       visitmast.INS_SLNO, "
            GetSql = GetSql + "       NVL (visitmast.SC_CODE, '') AS SC_CODE, "
            GetSql = GetSql + "       visitmast.MH_CODE, "
            GetSql = GetSql + "       DOCTOR.DOC_NAME, "
            GetSql = GetSql + "       visitmast.MH_CODE, "
            GetSql = GetSql + "       CSESSION.CSC_DESC, "
            GetSql = GetSql + "       CSESSION.CS_CODE, "
            GetSql = GetSql + "       visitdetl.VSC_ROOMCODE, "
            GetSql = GetSql + "       CONSULTINGROOMMASTER.CRC_DESC, "
            GetSql = GetSql + "       visitdetl.VSN_TOKEN, "
            GetSql = GetSql + "       visitmast.EMERGENCY_VISIT, "
            GetSql = GetSql + "       visitmast.VS_NO, "
            GetSql = GetSql + "       TO_CHAR (visitmast.VSD_DATE, 'dd/mm/yyyy') AS VSD_DATE, "
            GetSql = GetSql + "       visitmast.VSC_SLNO VisitmastSlNo, "
            GetSql = GetSql + "       visitmast.VSC_SLNOUNIQ, "
            GetSql = GetSql + "       visitmast.VSC_TYPE, "
            GetSql = GetSql + "       visitmast.VSC_MLC, "
            GetSql = GetSql + "       visitdetl.DOC_CONTYPE, "
            GetSql = GetSql + "       visitdetl.VSC_IND, "
            GetSql = GetSql + "       visitdetl.VSN_ORDER, "
            GetSql = GetSql + "       visitdetl.VSC_ADVBKFEE, "
            GetSql = GetSql + "       visitdetl.VSC_ENTRY, "
            GetSql = GetSql + "       visitdetl.VSC_FIRST, "
            GetSql = GetSql + "       visitdetl.PRIORITY, "
            GetSql = GetSql + "       visitdetl.VSD_APPTIME, "
            GetSql = GetSql + "       visitdetl.PTC_STANDBY, "
            GetSql = GetSql + "       visitdetl.VSD_TOAPPTIME, "
            GetSql = GetSql + "       visitdetl.VSC_CONFEE_RENEWED, "
            GetSql = GetSql + "       visitdetl.BK_SLNO, "
            GetSql = GetSql + "       visitdetl.VSC_ROOMCODE, "
            GetSql = GetSql + "       visitmast.VSC_PATIENT, "
            GetSql = GetSql + "       SCHEMEMAST.SCC_DESC SCHEMENAME, "
            GetSql = GetSql + "       VISITMAST.PTC_MRDSERNO, "
            GetSql = GetSql + "       VISITMAST.PTC_OLDMRDSERNO, "
            GetSql = GetSql + "       DEPARTMENT.DP_CODE, "
            GetSql = GetSql + "       DEPARTMENT.DPC_DESC, "
            GetSql = GetSql + "       DOCTOR.SP_CODE, "
            GetSql = GetSql + "       VISITMAST.VSC_USERREMARKS, "
            GetSql = GetSql + "       NVL (COMPLIMENTARYTYPE.CMT_CODE, '') CMT_CODE, "
            GetSql = GetSql + "       NVL (visitdetl.VSC_ECCODE, '') VSC_ECCODE, "
            GetSql = GetSql + "       NVL (visitdetl.VSC_ECCODE_START, '') VSC_ECCODE_START, "
            GetSql = GetSql + "       NVL (visitdetl.VSC_REFDOCTOR, '') VSC_REFDOCTOR, "
            GetSql = GetSql + "       NVL (visitdetl.VSC_REFDOCODE, '') VSC_REFDOCODE, "
            GetSql = GetSql + "       nvl(COMPLIMENTARYTYPE.CMT_DESC,'')CMT_DESC,RECEIPTMAST.RPC_CACR,   " ''11/07/2018
            ' This fragment ends in a comma on purpose: the If/Else below always supplies the last
            ' three select items, DOC_TAXCODE, TXC_DESC and TXN_SALPER, and neither branch may
            ' leave a trailing comma before FROM.
            GetSql = GetSql + "  VSC_MLCODE,(SELECT MLC_DESC FROM MLCTYPE WHERE ML_CODE = VISITMAST.VSC_MLCODE) MLC_DESC, "

            ' The tax description and rate come from scalar subqueries on TAX keyed by the
            ' doctor's tax code. NVL makes a missing rate come back as 0.
            If CheckMulti = "Y" Then
                GetSql = GetSql + "  DOCTOR_MULTI.DOC_TAXCODE, "
                GetSql = GetSql + "  (SELECT TAX.TXC_DESC FROM TAX WHERE TAX.TX_CODE=DOCTOR_MULTI.DOC_TAXCODE "
                GetSql = GetSql + "  ) TXC_DESC, "
                GetSql = GetSql + "  nvl((SELECT TAX.TXN_SALPER FROM TAX WHERE TAX.TX_CODE=DOCTOR_MULTI.DOC_TAXCODE "
                GetSql = GetSql + "  ),0) TXN_SALPER "
            Else
                ' Literal placeholders give the result the same three columns as the "Y" branch,
                ' so callers can read DOC_TAXCODE, TXC_DESC and TXN_SALPER either way.
                GetSql = GetSql + " '' DOC_TAXCODE,'' TXC_DESC,0 TXN_SALPER  "
            End If

            GetSql = GetSql + "  FROM DOCTOR, "
            GetSql = GetSql + "       opcounter, "
            GetSql = GetSql + "       users, "
            GetSql = GetSql + "       CSESSION, "
            GetSql = GetSql + "       visitmast, "
            GetSql = GetSql + "       visitdetl, "
            GetSql = GetSql + "       CONSULTINGROOMMASTER, "
            GetSql = GetSql + "       SCHEMEMAST, "
            GetSql = GetSql + "       speciality, "
            GetSql = GetSql + "       department, "
            GetSql = GetSql + "       receiptmast, "

            ' DOCTOR_MULTI goes before complimentarytype, so the table list still ends without a
            ' comma whichever branch runs.
            If CheckMulti = "Y" Then

                GetSql = GetSql + "       DOCTOR_MULTI, "
            End If
            GetSql = GetSql + "       complimentarytype "

            ' These plain equalities are inner joins. A visit missing a doctor, session, user,
            ' counter or detail row drops out of the result.
            GetSql = GetSql + " WHERE     DOCTOR.DO_CODE = visitdetl.DO_CODE "
            GetSql = GetSql + "       AND CSESSION.CS_CODE = visitdetl.CS_CODE "
            GetSql = GetSql + "       AND users.us_code = visitmast.us_code "
            GetSql = GetSql + "       AND opcounter.cn_code = visitmast.cn_code "
            GetSql = GetSql + "       AND visitdetl.vsc_slno = visitmast.vsc_slno "
            ' The Oracle (+) marks outer joins. Room, scheme, speciality, department, receipt and
            ' complimentary type may be absent, and their columns then come back null instead of
            ' removing the row.
            GetSql = GetSql + "       AND CONSULTINGROOMMASTER.CRC_CODE(+) = VISITDETL.VSC_ROOMCODE "
            GetSql = GetSql + "       AND SCHEMEMAST.SC_CODE(+) = visitmast.SC_CODE "
            GetSql = GetSql + "       AND SPECIALITY.SP_CODE(+) = DOCTOR.SP_CODE "
            GetSql = GetSql + "       AND DEPARTMENT.DP_CODE(+) = SPECIALITY.DP_CODE "
            GetSql = GetSql + "       and RECEIPTMAST.RPC_SLNO (+)=VISITMAST.RPC_SLNO  "  ''11/07/2018
            GetSql = GetSql + "      and  COMPLIMENTARYTYPE.CMT_CODE (+)=RECEIPTMAST.CMT_CODE  "  ''11/07/2018


            ' Only DOCTOR_MULTI rows that are active and belong to the hospital in the session are
            ' joined. A doctor with no such row removes the visit from the result on this path.
            If CheckMulti = "Y" Then
                GetSql = GetSql + " AND DOCTOR_MULTI.DO_CODE=DOCTOR.DO_CODE"
                GetSql = GetSql + " AND DOCTOR_MULTI.DOC_STATUS='Y'"
                GetSql = GetSql + " AND DOCTOR_MULTI.MH_CODE=?"
                ' OleDb binds "?" by position and not by name. This value is added before the
                ' VSC_SLNO value because its placeholder comes first in the SQL text. Reordering
                ' the clauses means reordering the AddWithValue calls too.
                objOleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            End If
            ' The doctor must still be active. Revisiting a visit of a deactivated doctor returns
            ' no rows.
            GetSql = GetSql + " AND DOCTOR.DOC_STATUS='Y'"
            GetSql = GetSql + "       AND visitmast.VSC_SLNO = ? "
            objOleDbCommand.Parameters.AddWithValue("?", If(vscslno, ""))

            objOleDbCommand.CommandText = GetSql
            ' DataTable.Load reads every row and takes its column names from the aliases above.
            ' The Using block closes the reader before the connection is closed.
            Using rdr As OleDbDataReader = objOleDbCommand.ExecuteReader()
                dt.Load(rdr)
            End Using
            ' Close runs only on success. The Finally block disposes the command and connection on
            ' both paths, so a failed query does not leave the connection open.
            objOleDbConnection.Close()
            Return dt
        Catch ex As Exception

            ' The log line reads HttpContext.Current.Request.RawUrl. The wrapper exception keeps
            ' the original as InnerException, so callers needing the database error must look
            ' there.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the renewal and registration settings of one doctor for one hospital, with the
    ''' current working day name taken from vw_opparam.
    ''' </summary>
    Public Function GetDoctorFeeForRenewal(ByVal docode As String, ByVal mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim UserGrpDto As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim getdoctorrenewalsql As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            getdoctorrenewalsql = " SELECT DO_CODE, "
            ' NVL gives a zero default for fees and periods with no value, so callers can convert
            ' these columns to numbers without a DBNull check.
            getdoctorrenewalsql = getdoctorrenewalsql + "       NVL (DON_RENFEE, '0') AS DON_RENFEE, "
            getdoctorrenewalsql = getdoctorrenewalsql + "       NVL (DON_REGFEE, '0') AS doctor_regfee, "
            getdoctorrenewalsql = getdoctorrenewalsql + "       DOC_REGRENPRDTYPE, "
            getdoctorrenewalsql = getdoctorrenewalsql + "       NVL (DON_REGRENPERIOD, '0') DON_REGRENPERIOD, "
            getdoctorrenewalsql = getdoctorrenewalsql + "       DOC_NONCON, "
            getdoctorrenewalsql = getdoctorrenewalsql + "       DOC_RENTYPE, "
            getdoctorrenewalsql = getdoctorrenewalsql + "       DOC_PRDTYPE, "
            getdoctorrenewalsql = getdoctorrenewalsql + "       NVL (DON_PERIOD, '0') DON_PERIOD, "
            ' Oracle's 'DAY' format gives the full day name in upper case, padded with spaces to
            ' the longest day name, so a comparison with a day name needs trimming first.
            getdoctorrenewalsql = getdoctorrenewalsql + "       to_char(vw_opparam.OPD_WDATE  , 'DAY') currentday "
            getdoctorrenewalsql = getdoctorrenewalsql + "  FROM vw_doctor,vw_opparam "
            ' The two views share no join column here. Each is filtered on the same hospital code,
            ' so every matching doctor row pairs with every matching vw_opparam row.
            getdoctorrenewalsql = getdoctorrenewalsql + " WHERE  do_code = ? AND vw_doctor.MH_CODE = ? and vw_opparam.MH_CODE = ?"
            ' mhcode is added twice because each of the two MH_CODE placeholders needs its own
            ' positional value. The order is doctor code, then hospital for vw_doctor, then
            ' hospital for vw_opparam.
            objOleDbCommand.Parameters.AddWithValue("?", If(docode, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            objOleDbCommand.CommandText = getdoctorrenewalsql
            Using rdr As OleDbDataReader = objOleDbCommand.ExecuteReader()
                dt.Load(rdr)
            End Using

            objOleDbConnection.Close()
            Return dt
        Catch ex As Exception

            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Gets a visit number for a renewal by calling the database function GEN_VSNO with the fixed
    ''' argument 'N' and the hospital code.
    ''' </summary>
    Public Function GetVisitNoForRenewal(ByVal mhcode As String) As String
        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim UserGrpDto As New List(Of UserGroupDto)
        Dim GetSql As String = ""
        Dim visitNo As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            ' Selecting from Oracle's one-row DUAL table makes the function run exactly once per
            ' call.
            GetSql = " Select  GEN_VSNO('N',?) from dual "
            objOleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            objOleDbCommand.CommandText = GetSql
            ' Appending an empty string turns a Nothing scalar result into an empty string, so
            ' callers get a string even when no value comes back.
            visitNo = objOleDbCommand.ExecuteScalar() & ""

            objOleDbConnection.Close()
            Return (visitNo)
        Catch ex As Exception

            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Gets the next record serial number from the database function GEN_MRDSERIALNO for the
    ''' current year and the session's hospital.
    ''' </summary>
    Public Function GetMRDSerialno() As String
        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim UserGrpDto As New List(Of UserGroupDto)
        Dim GetSql As String = ""
        Dim msgValue As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            ' The year comes from the database server's sysdate as four digits, for example '2024'
            ' (illustrative value), and not from the web server's clock.
            GetSql = " select GEN_MRDSERIALNO(To_Char(sysdate,'YYYY'),?) MRDSERIALNO from dual "
            ' A missing session entry becomes an empty string rather than Nothing, so the
            ' parameter is always a string.
            objOleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            objOleDbCommand.CommandText = GetSql
            msgValue = objOleDbCommand.ExecuteScalar() & ""

            objOleDbConnection.Close()
            Return (msgValue)
        Catch ex As Exception

            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the customer linked to an organisation, returning its code and name, but only when
    ''' that customer is active for the given hospital in customer_multi.
    ''' </summary>
    Public Function GetOrganisationCustomer(ByVal orgcode As String, ByVal mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim UserGrpDto As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim GetSql As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            GetSql = " select organisation.cu_code,CUSTOMER.CUC_NAME  from organisation , customer_multi ,CUSTOMER "
            GetSql = GetSql + "where CUSTOMER.CU_CODE =ORGANISATION.CU_CODE  and organisation.cu_code =customer_multi.cu_code  "
            ' All three tables are inner-joined on CU_CODE. The "?" values bind in order:
            ' organisation code first, then hospital code. An inactive or unlinked customer yields
            ' an empty table.
            GetSql = GetSql + "and or_code =? and customer_multi.mh_code =? and customer_multi.CUC_STATUS ='Y'  "
            objOleDbCommand.Parameters.AddWithValue("?", If(orgcode, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            objOleDbCommand.CommandText = GetSql
            Using rdr As OleDbDataReader = objOleDbCommand.ExecuteReader()
                dt.Load(rdr)
            End Using
            objOleDbConnection.Close()
            Return dt
        Catch ex As Exception

            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the open credit-limit rows for a patient under one customer at one hospital. An
    ''' empty table means there is no open limit above zero.
    ''' </summary>
    Public Function GetPatientCreditLimit(ByVal ptno As String, ByVal cucode As String, ByVal mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim UserGrpDto As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim GetSql As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            GetSql = " SELECT PT_NO, CU_CODE, FROM_DATE, TO_DATE, nvl(CREDIT_LIMIT,0)CREDIT_LIMIT, nvl(CREDIT_GIVEN,0)CREDIT_GIVEN, CREDIT_STATUS, US_CODE, EDDATE, "
            GetSql = GetSql + "opc_mhcode "
            ' Only rows with CREDIT_STATUS 'N' and a limit above zero are returned. NVL makes a
            ' null limit count as 0, so a null limit is excluded, and CREDIT_LIMIT and
            ' CREDIT_GIVEN are never null in the result.
            GetSql = GetSql + "FROM OPCREDITLIMIT WHERE PT_NO=? and cu_code=? and opc_mhcode=? and CREDIT_STATUS='N' And nvl(CREDIT_LIMIT,0) > 0"
            objOleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(cucode, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            objOleDbCommand.CommandText = GetSql
            Using rdr As OleDbDataReader = objOleDbCommand.ExecuteReader()
                dt.Load(rdr)
            End Using
            objOleDbConnection.Close()
            Return dt
        Catch ex As Exception

            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the customer-level credit limit, the amount already given and the blacklist flag for
    ''' one customer at one hospital.
    ''' </summary>
    Public Function GetCreditLimit(ByVal cucode As String, ByVal mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim UserGrpDto As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim GetSql As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            ' NVL defaults the blacklist flag to 'N' and both amounts to 0. A customer whose limit
            ' is null or 0 is filtered out, so an empty table means no positive limit. For
            ' example, a limit of 5000 with 1200 given returns one row with those numbers, and
            ' callers can compare them.
            GetSql = " select nvl ( cuc_blacklisted , 'N' ) cuc_blacklisted, nvl(cun_limit,0)cun_limit , nvl ( cun_amtgiven , 0 )cun_amtgiven from customer_multi where CU_CODE =? and mh_code =? and nvl(cun_limit,0) > 0 "
            objOleDbCommand.Parameters.AddWithValue("?", If(cucode, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            objOleDbCommand.CommandText = GetSql
            Using rdr As OleDbDataReader = objOleDbCommand.ExecuteReader()
                dt.Load(rdr)
            End Using

            objOleDbConnection.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active consultation sessions whose description contains searchVal.
    ''' CheckTokenorTime("") picks the source: "T" lists every active session, and any other value
    ''' lists only the sessions set up for the doctor at the hospital. With autoSession "Y", it
    ''' keeps only sessions running at the current time.
    ''' </summary>
    Public Function GetDoctorsession(ByVal searchVal As String, ByVal mhcode As String, ByVal docode As String, Optional autoSession As String = "N") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim UserGrpDto As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim sqlcommand As String = ""
        Try
            Dim chk As String
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            ' The token-or-time check decides which query below is built. Only the exact value "T"
            ' selects the list that is not tied to a doctor.
            chk = CheckTokenorTime("")
            If chk = "T" Then

                sqlcommand = "SELECT CSESSION.CS_CODE, "
                sqlcommand += " CSESSION.CSC_ALIAS , "
                sqlcommand += " CSESSION.CSC_DESC "
                sqlcommand += " FROM CSESSION "
                sqlcommand += " WHERE ( CSESSION.CSC_STATUS = 'Y' ) "
                ' The search text is uppercased before binding and wrapped in % on the database
                ' side, so this is a contains match. Matching against CSC_DESC is case-sensitive
                ' in Oracle, so this relies on the stored descriptions being upper case. An empty
                ' search string matches every non-null description.
                sqlcommand += " AND CSESSION.CSC_DESC LIKE  '%' || ? || '%'"
                objOleDbCommand.Parameters.AddWithValue("?", searchVal.ToUpper())
                If autoSession = "Y" Then
                    ' The current web-server time becomes a four-digit number, and each session's
                    ' start and end times become numbers the same way. At 14:05 the value is 1405,
                    ' so a session from 0900 to 1300 is dropped and one from 1400 to 1800 is kept,
                    ' with both ends inclusive. The text is built from the server clock and is not
                    ' a parameter.
                    sqlcommand += "And " & DateTime.Now.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture) + " Between To_Number(To_Char(Csn_Stime, 'hh24mi')) And  To_Number(To_Char(Csn_Etime, 'hh24mi')) "
                End If
                ' Converting CSN_STIME to text and back keeps only the time of day, so sessions
                ' sort by start time whatever date part is stored with them.
                sqlcommand += " ORDER BY to_date(to_char(CSN_STIME,'hh24:mi:ss'),'hh24:mi:ss')"
            Else


                ' This branch joins docsession to csession, so a doctor with no docsession rows at
                ' this hospital gets an empty list.
                sqlcommand = " select docsession.CS_CODE,csession.CSC_DESC,csession.CSC_ALIAS "
                sqlcommand += " from csession,docsession "
                sqlcommand += " where  CSESSION.CS_CODE =DOCSESSION.CS_CODE  and "
                sqlcommand += " DOCSESSION.DO_CODE =? and DOCSESSION.SSC_MHCODE =?  "
                ' The order of parameters has to follow the placeholders: doctor code, hospital
                ' code, then the search text added below. The optional time filter adds no
                ' parameter, so it does not shift the binding.
                objOleDbCommand.Parameters.AddWithValue("?", If(docode, ""))
                objOleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
                sqlcommand += " and CSESSION.CSC_STATUS ='Y' "
                sqlcommand += " AND (CSC_DESC LIKE '%' || ? || '%')"
                objOleDbCommand.Parameters.AddWithValue("?", searchVal.ToUpper())
                If autoSession = "Y" Then
                    sqlcommand += "And " & DateTime.Now.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture) + " Between To_Number(To_Char(Csn_Stime, 'hh24mi')) And  To_Number(To_Char(Csn_Etime, 'hh24mi')) "
                End If
                sqlcommand += " ORDER BY to_date(to_char(CSN_STIME,'hh24:mi:ss'),'hh24:mi:ss')"


            End If
            ' Both branches share this execution path. Only the SQL text and the parameter list
            ' differ between them.
            objOleDbCommand.CommandText = sqlcommand
            Using rdr As OleDbDataReader = objOleDbCommand.ExecuteReader()
                dt.Load(rdr)
            End Using

            objOleDbConnection.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

End Class
