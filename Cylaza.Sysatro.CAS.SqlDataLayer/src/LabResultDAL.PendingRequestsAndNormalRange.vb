' Runs read-only lookups for lab results over OleDb, using Oracle SQL functions such as NVL,
' TRUNC, TO_DATE and the dual table. Each method works the same way: it opens its own connection
' from the AppSettings connection string, builds SQL with positional ? placeholders, loads the
' result into a DataTable or a scalar, and closes the connection. The age code returned by
' GetAgeCategory can be passed as AgeCatCode to the two normal-range lookups, which match it
' against AG_CODE. On any exception a method logs it through SaveTextToFile and returns Nothing,
' and its Finally block disposes the command and the connection.
Imports System.Globalization
Imports System.Data.OleDb
Imports System.Web
Imports FentaVo.Sysatro.CAS.Core


Partial Public Class LabResultDAL


    ''' <summary>
    ''' Returns uncancelled request rows whose BMC_SLNO is null, split by UNION ALL into two
    ''' branches. Rows with no IP_NO are tagged 'OP' and take the name from PATIENT. Rows joined to
    ''' IPADMISS through IP_NO are tagged 'IP', take the name from IPADMISS, and have PTC_INHOUSE
    ''' fixed to 'N'. Both branches filter on the same hospital code, date range and optional lab.
    ''' </summary>
    Public Function GetPendingRequests(ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal MhCode As String = "", Optional ByVal LbCode As String = "") As DataTable
        Dim cnSSConnection As New System.Data.OleDb.OleDbConnection
        Dim cmmSSCommand As New System.Data.OleDb.OleDbCommand
        Dim dttData As New DataTable
        Dim objReader As OleDbDataReader
        Dim objAppSettings As New AppSettings

        Dim strSql As String = ""
        Dim strRef As String = ""
        '-----------------------------------UNION ALL RECORDS   ( speciments )
        Try
            cnSSConnection.ConnectionString = objAppSettings.GetConnectionString
            cnSSConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmmSSCommand.Connection = cnSSConnection

            strSql = " SELECT PATPROCDREQMST.OU_CODE, "
            strSql = strSql & "       PATPROCDREQMST.PT_NO, "
            strSql = strSql & "       PATPROCDREQMST.PRD_DATE PRD_DATE, "
            strSql = strSql & "       PATPROCDREQMST.PR_SLNO, "
            strSql = strSql & "       INITCAP (PATIENT.PTC_PTNAME) PTC_PTNAME, "
            strSql = strSql & "       '' CH, "
            strSql = strSql & "       'N' TYP, "
            strSql = strSql & "       '' PRINT, "
            strSql = strSql & "       NVL (PRC_PRIORITY, 'L') PRC_PRIORITY, "
            strSql = strSql & "       'OP' PTC_TYPE, "
            strSql = strSql & "       NVL(PATIENT.PTC_PTTYPE,'NO') PTTYPE, "
            strSql = strSql & "       PATPROCDREQMST.INS_SLNO, "
            strSql = strSql & "       LB_CODE, "
            strSql = strSql & "       INITCAP (DOC_NAME) DOC_NAME, "
            strSql = strSql & "       NVL (PRD_ORDERED_DATE, PATPROCDREQMST.PRD_DATE) PRD_ORDERED_DATE, "
            strSql = strSql & "       PATPROCDREQMST.PK_CODE, "
            strSql = strSql & "       NVL (PTC_INHOUSE, 'N') PTC_INHOUSE, "
            strSql = strSql & "       (SELECT OUTLET.OUC_DESC "
            strSql = strSql & "          FROM OUTLET "
            strSql = strSql & "         WHERE PATPROCDREQMST.OU_CODE = OUTLET.OU_CODE) "
            strSql = strSql & "          OUC_DESC, "
            strSql = strSql & "       (SELECT OUTLET.OUC_DESC "
            strSql = strSql & "          FROM OUTLET "
            strSql = strSql & "         WHERE PATPROCDREQMST.LB_CODE = OUTLET.OU_CODE) "
            strSql = strSql & "          LAB_DESC "
            strSql = strSql & "  FROM PATPROCDREQMST, PATIENT, DOCTOR "
            strSql = strSql & " WHERE     (PATPROCDREQMST.PT_NO = PATIENT.PT_NO) "
            strSql = strSql & "       AND DOCTOR.DO_CODE = PATPROCDREQMST.DO_CODE "
            strSql = strSql & "       AND PATPROCDREQMST.BMC_SLNO IS NULL "
            strSql = strSql & "       AND NVL (PATPROCDREQMST.IP_NO, 'N') = 'N' "
            strSql = strSql & "       AND NVL (PRC_CANCEL, 'N') = 'N' "
            strSql = strSql & "       AND 'O' = 'O' "
            strSql = strSql & "       AND PATPROCDREQMST.PRC_MHCODE = ? "
            ' OleDb binds ? placeholders by position, not by name, so each AddWithValue is made
            ' right after its clause is appended. This keeps the parameter list in the same order
            ' as the placeholders in the text. A Nothing MhCode is bound as an empty string.
            ' Unlike LbCode, an empty MhCode is never skipped: it is always compared.
            cmmSSCommand.Parameters.AddWithValue("?", If(MhCode, ""))
            ' The dates go into the SQL as literal text formatted dd/MM/yyyy with the invariant
            ' culture, and TO_DATE parses them back with the same mask. Only the day part is
            ' written and PRD_DATE is truncated to its day, so both ends are whole inclusive days.
            ' A FromDate of 10:30 still includes requests made earlier that same day.
            strSql = strSql & "       AND TRUNC (PRD_DATE) >= TO_DATE('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy' ) "
            strSql = strSql & "       AND TRUNC (PRD_DATE) <= TO_DATE('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy' ) "
            ' The lab filter is added only for a non-empty LbCode, so the command carries between
            ' two and four parameters depending on this and the matching check in the second
            ' branch.
            If Not LbCode = "" Then
                strSql = strSql & "       AND  PATPROCDREQMST.LB_CODE=?"
                cmmSSCommand.Parameters.AddWithValue("?", LbCode)
            End If
            ' The second SELECT must list the same number of columns, in the same order, as the
            ' first. The result takes its column names from the first branch, so the unaliased '',
            ' 'N' and '' columns below come out as CH, TYP and PRINT.
            strSql = strSql & "UNION ALL "
            strSql = strSql & "SELECT PATPROCDREQMST.OU_CODE, "
            strSql = strSql & "       IPADMISS.PT_NO, "
            strSql = strSql & "       PATPROCDREQMST.PRD_DATE PRD_DATE, "
            strSql = strSql & "       PATPROCDREQMST.PR_SLNO, "
            strSql = strSql & "       INITCAP (IPADMISS.PTC_PTNAME) PTC_PTNAME, "
            strSql = strSql & "       '', "
            strSql = strSql & "       'N', "
            strSql = strSql & "       '', "
            strSql = strSql & "       NVL (PRC_PRIORITY, 'L') PRC_PRIORITY, "
            strSql = strSql & "       'IP' PTC_TYPE, "
            strSql = strSql & "       nvl(PATIENT.PTC_PTTYPE,'NO') PTTYPE, "
            strSql = strSql & "       PATPROCDREQMST.INS_SLNO, "
            strSql = strSql & "       LB_CODE, "
            strSql = strSql & "       INITCAP (DOC_NAME) DOC_NAME, "
            strSql = strSql & "       NVL (PRD_ORDERED_DATE, PATPROCDREQMST.PRD_DATE) PRD_ORDERED_DATE, "
            strSql = strSql & "       PATPROCDREQMST.PK_CODE, "
            strSql = strSql & "       'N' PTC_INHOUSE, "
            strSql = strSql & "       (SELECT OUTLET.OUC_DESC "
            strSql = strSql & "          FROM OUTLET "
            strSql = strSql & "         WHERE PATPROCDREQMST.OU_CODE = OUTLET.OU_CODE) "
            strSql = strSql & "          OUC_DESC, "
            strSql = strSql & "       (SELECT OUTLET.OUC_DESC "
            strSql = strSql & "          FROM OUTLET "
            strSql = strSql & "         WHERE PATPROCDREQMST.LB_CODE = OUTLET.OU_CODE) "
            strSql = strSql & "          LAB_DESC "
            strSql = strSql & "  FROM PATPROCDREQMST, "
            strSql = strSql & "       IPADMISS, "
            strSql = strSql & "       DOCTOR, "
            strSql = strSql & "       PATIENT "
            strSql = strSql & " WHERE     PATIENT.PT_NO = IPADMISS.PT_NO "
            ' The IP_NO join limits this branch to admitted patients. The first branch takes only
            ' rows whose IP_NO is null or 'N', so a given request normally falls into one branch
            ' only.
            strSql = strSql & "       AND (PATPROCDREQMST.IP_NO = IPADMISS.IP_NO) "
            strSql = strSql & "       AND DOCTOR.DO_CODE = PATPROCDREQMST.DO_CODE "
            strSql = strSql & "       AND (PATPROCDREQMST.BMC_SLNO IS NULL) "
            strSql = strSql & "       AND NVL (PATPROCDREQMST.PRC_CANCEL, 'N') = 'N' "
            strSql = strSql & "       AND 'I' = 'I' "
            strSql = strSql & "       AND PATPROCDREQMST.PRC_MHCODE = ? "
            ' The MhCode placeholder appears a second time in this branch, so the value must be
            ' bound again at this point to keep the parameters in order.
            cmmSSCommand.Parameters.AddWithValue("?", If(MhCode, ""))
            strSql = strSql & "       AND NVL (PRC_CANCEL, 'N') = 'N' "
            strSql = strSql & "       AND TRUNC (PRD_DATE) >= TO_DATE('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy' ) "
            strSql = strSql & "       AND TRUNC (PRD_DATE) <= TO_DATE('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            If Not LbCode = "" Then
                strSql = strSql & "       AND  PATPROCDREQMST.LB_CODE=?"
                cmmSSCommand.Parameters.AddWithValue("?", LbCode)
            End If
            ' ORDER BY positions apply to the whole union: newest PRD_DATE first, then
            ' PRC_PRIORITY, with a null priority counted as 'L', then PT_NO.
            strSql = strSql & "ORDER BY 3 DESC, 9,  2 "
            cmmSSCommand.CommandText = strSql

            ' The reader is consumed inside Using, so it is closed before the connection is
            ' closed.
            objReader = cmmSSCommand.ExecuteReader()
            Using objReader
                dttData.Load(objReader)
            End Using

            cnSSConnection.Close()

            Return dttData

        Catch ex As Exception
            ' Callers receive Nothing on failure and an empty DataTable when no rows match, so the
            ' two cases must be checked separately.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmmSSCommand.Dispose()
            cnSSConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Asks the database function FN_GETAGECODE for an age-category code, selecting it from dual so
    ''' that exactly one value comes back. The test code and sex are bound as parameters, while the
    ''' three integers are written straight into the SQL text. A Nothing PD_Code fails at Trim, and
    ''' the caught exception returns Nothing.
    ''' </summary>
    Public Function GetAgeCategory(ByVal PD_Code As String, ByVal Sex As Char, ByVal Year As Integer, ByVal Month As Integer, ByVal Day As Integer) As String
        Dim cnSSConnection As New System.Data.OleDb.OleDbConnection
        Dim cmmSSCommand As New System.Data.OleDb.OleDbCommand
        Dim dttData As New DataTable
        Dim objReader As OleDbDataReader
        Dim objAppSettings As New AppSettings

        Dim strSql As String = ""
        Dim strRef As String = ""
        Dim sCode As String = ""

        Try
            cnSSConnection.ConnectionString = objAppSettings.GetConnectionString
            cnSSConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmmSSCommand.Connection = cnSSConnection

            ' For Year 2, Month 3, Day 0 the text becomes "Select FN_GETAGECODE ( ? , ? , 2 , 3, 0
            ' ) From dual", with PD_Code and Sex bound to the two placeholders in that order.
            strSql = " Select FN_GETAGECODE ( ? , ? , " & Year & " , " & Month & ", " & Day & " ) From dual  "
            cmmSSCommand.Parameters.AddWithValue("?", PD_Code.Trim)
            cmmSSCommand.Parameters.AddWithValue("?", CStr(Sex))
            cmmSSCommand.CommandText = strSql
            ' ExecuteScalar returns an Object that is converted implicitly to String. If the
            ' function returns NULL, the DBNull value cannot convert to String, so the call goes
            ' through the Catch block and returns Nothing.
            sCode = cmmSSCommand.ExecuteScalar()

            cnSSConnection.Close()

            Return sCode

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmmSSCommand.Dispose()
            cnSSConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every normvalue column for one test code and age code. Both keys are trimmed before
    ''' they are bound. A key pair with no match gives an empty table, not Nothing.
    ''' </summary>
    Public Function GetNormalRange(ByVal AgeCatCode As String, ByVal pd_code As String) As DataTable
        Dim cnSSConnection As New System.Data.OleDb.OleDbConnection
        Dim cmmSSCommand As New System.Data.OleDb.OleDbCommand
        Dim dttData As New DataTable
        Dim objReader As OleDbDataReader
        Dim objAppSettings As New AppSettings

        Dim strSql As String = ""
        Dim strRef As String = ""
        Dim sCode As String = ""

        Try
            cnSSConnection.ConnectionString = objAppSettings.GetConnectionString
            cnSSConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmmSSCommand.Connection = cnSSConnection
            ' The order of the placeholders is pd_code first, then AG_CODE, which is why the
            ' parameters below are added in the reverse order of this method's arguments.
            strSql = "select * from normvalue where  pd_code=? and AG_CODE=?  "
            cmmSSCommand.Parameters.AddWithValue("?", pd_code.Trim)
            cmmSSCommand.Parameters.AddWithValue("?", AgeCatCode.Trim)

            cmmSSCommand.CommandText = strSql
            objReader = cmmSSCommand.ExecuteReader()
            Using objReader
                dttData.Load(objReader)
            End Using
            cnSSConnection.Close()

            Return dttData

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmmSSCommand.Dispose()
            cnSSConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as GetNormalRange, but keyed also by method code (tm_code). It returns a fixed
    ''' set of columns: the male and female normal bounds, the male and female panic bounds, and
    ''' NRC_MALE and NRC_FEMALE.
    ''' </summary>
    Public Function GetMethodWiseNormalRange(ByVal AgeCatCode As String, ByVal PD_code As String, ByVal Method_Code As String) As DataTable
        Dim cnSSConnection As New System.Data.OleDb.OleDbConnection
        Dim cmmSSCommand As New System.Data.OleDb.OleDbCommand
        Dim dttData As New DataTable
        Dim objReader As OleDbDataReader
        Dim objAppSettings As New AppSettings

        Dim strSql As String = ""
        Dim strRef As String = ""
        Dim sCode As String = ""

        Try
            cnSSConnection.ConnectionString = objAppSettings.GetConnectionString
            cnSSConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmmSSCommand.Connection = cnSSConnection
            strSql = "select NRN_MALE_FROM,NRN_MALE_TO,NRN_FEMA_FROM,NRN_FEMA_TO,PANIC_FEMALE_FROM,PANIC_FEMALE_TO,PANIC_MALE_FROM,PANIC_MALE_TO,NRC_MALE,NRC_FEMALE " &
                     "from methodwisenormvalue where pd_code=? and ag_code=? and tm_code=?"
            ' The parameters follow the placeholder order pd_code, ag_code, tm_code. The arguments
            ' arrive in a different order, so this order must be kept by hand.
            cmmSSCommand.Parameters.AddWithValue("?", PD_code.Trim)
            cmmSSCommand.Parameters.AddWithValue("?", AgeCatCode.Trim)
            cmmSSCommand.Parameters.AddWithValue("?", Method_Code.Trim)

            cmmSSCommand.CommandText = strSql
            objReader = cmmSSCommand.ExecuteReader()
            Using objReader
                dttData.Load(objReader)
            End Using
            cnSSConnection.Close()

            Return dttData

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmmSSCommand.Dispose()
            cnSSConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a single-row summary of worklisted test results for one day. It gives the number of
    ''' distinct work groups and counts of results by status. The entered and checked flags are
    ''' compared case-insensitively, and a null flag counts as 'N'. Flags of 'n' and null count as
    ''' ResultPending, 'Y' and 'n' as VerificationPending, and 'Y' and 'y' as Verified. An entered
    ''' 'N' with checked 'Y' falls into none of the three, so the three counts need not add up to
    ''' the row total.
    ''' </summary>
    Public Function GetRightDivValues(ByVal MHcode As String, ByVal OutletCode As String, ByVal ProcessDate As Date) As DataTable
        Dim cnSSConnection As New System.Data.OleDb.OleDbConnection
        Dim cmmSSCommand As New System.Data.OleDb.OleDbCommand
        Dim dttData As New DataTable
        Dim objReader As OleDbDataReader
        Dim objAppSettings As New AppSettings

        Dim strSql As String = ""
        Dim strRef As String = ""

        Try
            cnSSConnection.ConnectionString = objAppSettings.GetConnectionString
            cnSSConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmmSSCommand.Connection = cnSSConnection

            strSql = "SELECT count(distinct a.wg_code) WorkGroups,  "
            strSql += "sum(case when upper(nvl(a.TSC_ENTERED,'N'))='N' and upper(nvl(a.TSC_CHECKED,'N'))='N' then 1 else 0 end) ResultPending,  "
            strSql += "sum(case when upper(nvl(a.TSC_ENTERED,'N'))='Y' and upper(nvl(a.TSC_CHECKED,'N'))<>'Y' then 1 else 0 end) VerificationPending,  "
            strSql += "sum(case when upper(nvl(a.TSC_ENTERED,'N'))='Y' and upper(nvl(a.TSC_CHECKED,'N'))='Y' then 1 else 0 end) Verified, "
            ' IPs counts rows whose bill has BMC_IPOP equal to 'i' in either case, whatever their
            ' result status.
            strSql += "SUM (CASE WHEN lower(B.BMC_IPOP)='i' THEN 1 ELSE 0 END) IPs "
            strSql += "FROM testresult a, "
            strSql += "billmast b, "
            strSql += "prodescription c, "
            strSql += "multihospital d, "
            strSql += "worklistgeneration e "
            strSql += "WHERE     tsc_worklistno IS NOT NULL "

            ' Len returns 0 for Nothing as well as for an empty string, so either one skips the
            ' outlet filter. The outlet clause comes before the hospital clause in the text, and
            ' the parameters are added in that same order.
            If Len(OutletCode) > 0 Then
                strSql = strSql & "AND a.LABOUTLET = ? "
                cmmSSCommand.Parameters.AddWithValue("?", OutletCode)
            End If

            strSql += "AND a.TSC_MHCODE = e.WLC_MHCODE "
            strSql += "AND a.TSC_WLCSLNO = e.WLC_SLNO "

            ' For a Date, Nothing is Date.MinValue, so a default date leaves out the day filter
            ' altogether. Any other date limits wld_date to that day, from 00:00:00 through
            ' 23:59:59, using the same dd/MM/yyyy text formatting as the other date filters.
            If ProcessDate <> Nothing Then
                strSql += "AND (e.wld_date >= "
                strSql = strSql & "TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00 ',  'dd/MM/yyyy hh24:mi:ss')"
                strSql += "AND e.wld_date <= "
                strSql = strSql & "TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59 ',  'dd/MM/yyyy hh24:mi:ss')) "
            End If

            ' There is no GROUP BY, so the query always returns one row. When nothing matches, the
            ' work-group count is 0 and the SUM columns are NULL rather than 0.
            strSql += "AND a.bmc_slno = b.bmc_slno "
            strSql += "AND a.tsc_pdcodesub = c.pd_code "
            strSql += "AND b.mh_code = d.mh_code "

            ' The hospital filter is optional, like the outlet filter. When both are empty the
            ' command runs with no parameters and counts across every hospital.
            If Len(MHcode) > 0 Then
                strSql = strSql & "AND b.mh_code = ? "
                cmmSSCommand.Parameters.AddWithValue("?", MHcode)
            End If

            cmmSSCommand.CommandText = strSql

            objReader = cmmSSCommand.ExecuteReader()
            Using objReader
                dttData.Load(objReader)
            End Using

            cnSSConnection.Close()

            Return dttData

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmmSSCommand.Dispose()
            cnSSConnection.Dispose()
        End Try


    End Function

End Class
