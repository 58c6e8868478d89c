' Reads registration data through OleDb: a patient's active visit fees, the required-field
' settings for the new registration screen, and a user's discount right. Each method opens its own
' connection from the AppSettings connection string and runs one query with positional ? markers.
' It loads the rows into a DataTable, then closes and disposes the command and connection in
' Finally. The methods share no state. Two of them read the "HoCode" value from the ASP.NET
' session rather than from arguments, so they need a live HttpContext with session state. Failures
' are logged through SaveTextToFile; only the first method hides them.
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb

Partial Public Class RegistrationDAL

    ''' <summary>
    ''' Returns one row per distinct visit-fee record of the patient, joined to the visit, doctor
    ''' view, speciality and department. Two derived columns, balance and ExpDate, give the
    ''' remaining visits or the expiry date.
    ''' </summary>
    Public Function GetActivefee(ByVal patino As String, ByVal mhcode As String) As DataTable
        Dim oAppset As New AppSettings
        Dim pcSql As OleDbCommand
        Dim pCon As New OleDb.OleDbConnection
        pcSql = New System.Data.OleDb.OleDbCommand
        Dim pDT As New DataTable
        Dim pSq As String = ""
        Try
            pCon.ConnectionString = oAppset.GetConnectionString()
            pCon.Open()
            pcSql.Connection = pCon
            pSq = " SELECT DISTINCT  ACTFEEDETAILS.PT_NO, "
            pSq += "  VISITDETL.DO_CODE, "
            pSq += "  ACTFEEDETAILS.VSC_SLNO, "
            pSq += "  ACTFEEDETAILS.VSD_DATE, "
            pSq += "  ACTFEEDETAILS.ATN_VISITS, "
            pSq += "  ACTFEEDETAILS.ATC_ENT, "
            pSq += "   Vw_doctor.DOC_NAME DocName  , "
            pSq += "  VISITDETL.UT_CODE, "
            pSq += "  DEPARTMENT.DPC_DESC, "
            pSq += "  Vw_doctor.DOC_RENTYPE, "
            pSq += "  Vw_doctor.DOC_PRDTYPE, "
            pSq += "  Vw_doctor.DON_PERIOD, "
            pSq += "  Vw_doctor.DON_NOVST, "
            ' balance stays empty for renewal type 'P'; otherwise it is allowed visits minus
            ' visits used, so DON_NOVST 5 with ATN_VISITS 2 gives 3.
            pSq += "  DECODE(Vw_doctor.DOC_RENTYPE,'P','',Vw_doctor.DON_NOVST                                                                                                         -ACTFEEDETAILS.ATN_VISITS) balance, "
            ' ExpDate stays empty for renewal type 'V'. Otherwise period type 'M' adds DON_PERIOD
            ' calendar months to the visit date and 'D' adds DON_PERIOD days, formatted as
            ' dd/MM/yyyy. Any other period type gives NULL because the inner DECODE has no
            ' default.
            pSq += "  DECODE(Vw_doctor.DOC_RENTYPE,'V','',TO_CHAR(DECODE(Vw_doctor.DOC_PRDTYPE,'M', add_months(ACTFEEDETAILS.VSD_DATE,Vw_doctor.DON_PERIOD),'D',ACTFEEDETAILS.VSD_DATE+Vw_doctor.DON_PERIOD),'dd/MM/yyyy')) ExpDate "
            pSq += "FROM ACTFEEDETAILS, "
            pSq += "  Vw_doctor, "
            pSq += "  VISITDETL, "
            pSq += "  DEPARTMENT , "
            pSq += "  SPECIALITY , "
            pSq += "  salutation "
            pSq += "WHERE ( VISITDETL.DO_CODE    = Vw_doctor.DO_CODE ) "
            pSq += "AND ACTFEEDETAILS.VSC_SLNO   = VISITDETL.VSC_SLNO "
            pSq += "AND SPECIALITY.DP_CODE       = DEPARTMENT.DP_CODE "
            pSq += "AND SPECIALITY.SP_CODE       = Vw_doctor.SP_CODE "
            ' OleDb binds ? markers by position, not by name, so the three AddWithValue calls
            ' below must stay in the same order as these three conditions.
            pSq += " AND VW_DOCTOR.MH_CODE=? "
            pSq += "AND ACTFEEDETAILS.PT_NO      = ? "
            pSq += "AND ACTFEEDETAILS.VSC_MHCODE = ? "
            pSq += "ORDER BY Vw_doctor.DOC_NAME"

            pcSql.CommandText = pSq
            ' The first and third markers both take the session "HoCode", and a missing value
            ' falls back to an empty string. The doctor view and the fee record must therefore
            ' belong to the same code held in the session.
            pcSql.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            pcSql.Parameters.AddWithValue("?", If(patino, ""))
            pcSql.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))

            ' Load reads every row before the Using block closes the reader, so the connection can
            ' be closed right after.
            Using sdr As OleDbDataReader = pcSql.ExecuteReader
                pDT.Load(sdr)
            End Using
            pCon.Close()

            Return pDT
        Catch ex As Exception
            With oAppset
                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
        Finally
            ' Disposing here also releases the connection when Open or the query throws, because
            ' the Close inside Try is then skipped.
            pcSql.Dispose()
            pCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a single row whose 14 columns hold the MDC_REQ setting of each field on the OP
    ''' new-registration screen, for the code held in the session.
    ''' </summary>
    Public Function Getmandatoryfields() As DataTable
        Dim oAppset As New AppSettings
        Dim pDT As DataTable
        Dim pcSql As OleDbCommand
        Dim pSq As String = ""
        Dim pCon As New OleDb.OleDbConnection
        pcSql = New System.Data.OleDb.OleDbCommand
        pDT = New DataTable
        Try
            pCon.ConnectionString = oAppset.GetConnectionString()
            pCon.Open()
            pcSql.Connection = pCon
            ' Each column is a scalar subquery against dual, so the result is always one row. A
            ' field with no configuration row comes back as NULL, and more than one matching row
            ' makes Oracle raise an error.
            pSq = " select (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'OP' and MDC_SCREEN='OP NEW REGISTRATION'  and MDC_FIELD='ms_code' and  MDC_MHCODE=?)  ms_code, "
            pSq += " (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'OP' and MDC_SCREEN='OP NEW REGISTRATION' and MDC_FIELD='ptc_email' and  MDC_MHCODE=?)  ptc_email, "
            pSq += " (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'OP' and MDC_SCREEN='OP NEW REGISTRATION' and MDC_FIELD='ptc_guard_recode' and  MDC_MHCODE=?)  ptc_guard_recode, "
            pSq += " (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'OP' and MDC_SCREEN='OP NEW REGISTRATION' and MDC_FIELD='ptc_guardian' and  MDC_MHCODE=?)  ptc_guardian, "
            pSq += " (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'OP' and MDC_SCREEN='OP NEW REGISTRATION' and MDC_FIELD='ptc_language' and  MDC_MHCODE=?)  ptc_language, "
            pSq += " (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'OP' and MDC_SCREEN='OP NEW REGISTRATION' and MDC_FIELD='ptc_lophone' and  MDC_MHCODE=?)  ptc_lophone, "
            pSq += " (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'OP' and MDC_SCREEN='OP NEW REGISTRATION' and MDC_FIELD='ptc_lopin' and  MDC_MHCODE=?)  ptc_lopin, "
            pSq += " (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'OP' and MDC_SCREEN='OP NEW REGISTRATION' and MDC_FIELD='ptc_mobile' and  MDC_MHCODE=?)  ptc_mobile, "
            pSq += " (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'OP' and MDC_SCREEN='OP NEW REGISTRATION' and MDC_FIELD='ptc_pradd2' and  MDC_MHCODE=?)  ptc_pradd2, "
            pSq += " (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'OP' and MDC_SCREEN='OP NEW REGISTRATION' and MDC_FIELD='ptc_relation' and  MDC_MHCODE=?)  ptc_relation, "
            pSq += " (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'OP' and MDC_SCREEN='OP NEW REGISTRATION' and MDC_FIELD='re_code' and  MDC_MHCODE=?)  re_code, "
            pSq += " (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'OP' and MDC_SCREEN='OP NEW REGISTRATION' and MDC_FIELD='rg_code' and  MDC_MHCODE=?)  rg_code, "
            pSq += " (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'OP' and MDC_SCREEN='OP NEW REGISTRATION' and MDC_FIELD='rl_code' and  MDC_MHCODE=?)  rl_code, "
            pSq += " (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'OP' and MDC_SCREEN='OP NEW REGISTRATION' and MDC_FIELD='st_code' and  MDC_MHCODE=?)  st_code "
            pSq += "from dual "
            pcSql.CommandText = pSq
            ' The loop count must equal the number of ? markers in the query. Adding a field means
            ' adding a subquery and raising this bound, or the command fails for a missing or
            ' extra parameter.
            For i As Integer = 1 To 14
                pcSql.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            Next
            Using sdr As OleDbDataReader = pcSql.ExecuteReader
                pDT.Load(sdr)
            End Using
            pCon.Close()

            Return pDT
        Catch ex As Exception
            With oAppset
                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            ' Unlike GetActivefee, the error is rethrown wrapped, so callers see the failure and
            ' the original exception as InnerException.
            Throw New Exception("Failed ", ex)
        Finally
            pcSql.Dispose()
            pCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads whether the given user may enter discounts on OP visit entry, from the rights row
    ''' joined to the module with that description.
    ''' </summary>
    Public Function Getdiscountright(ByVal uscode As String) As DataTable
        Dim oAppset As New AppSettings
        Dim pDT As DataTable
        Dim pcSql As OleDbCommand
        Dim pSq As String = ""
        Dim pCon As New OleDb.OleDbConnection
        pcSql = New System.Data.OleDb.OleDbCommand
        pDT = New DataTable
        Try
            pCon.ConnectionString = oAppset.GetConnectionString()
            pCon.Open()
            pcSql.Connection = pCon
            ' NVL turns a NULL RTC_PROCESS into 'N'. When the user has no matching rights row,
            ' though, the table is empty rather than holding 'N'.
            pSq = " SELECT NVL (RTC_PROCESS, 'N') disright "
            pSq += "  FROM RIGHTS, MODULES "
            pSq += " WHERE     MODULES.MO_CODE = RIGHTS.MO_CODE "
            pSq += "       AND MODULES.MOC_DESC = 'DISCOUNT ENTRY FOR OP VISIT ENTRY' "
            pSq += "       AND RTC_OPTION = 'OP' "
            pSq += "       AND us_code = ? "
            pcSql.CommandText = pSq
            ' A Nothing user code is sent as an empty string, so the query still runs.
            pcSql.Parameters.AddWithValue("?", If(uscode, ""))
            Using sdr As OleDbDataReader = pcSql.ExecuteReader
                pDT.Load(sdr)
            End Using
            pCon.Close()

            Return pDT
        Catch ex As Exception
            With oAppset
                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            ' The logged exception is rethrown wrapped, as in Getmandatoryfields.
            Throw New Exception("Failed ", ex)
        Finally
            pcSql.Dispose()
            pCon.Dispose()
        End Try
    End Function

End Class
