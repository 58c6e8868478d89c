' Data-access routines for dialysis settings and related lookups, each opening its own OleDb
' connection from AppSettings.GetConnectionString, running Oracle SQL with positional ?
' parameters, and disposing the command and connection in Finally. SaveDialysisParameter and
' UpdateContactInfo write inside a transaction and return True or False. The reader methods load
' results into a DataTable and return Nothing on failure. Exceptions raised inside each Try are
' logged through AppSettings.SaveTextToFile together with the current request URL. The save and
' GetDialysisParams work on the dialysisparam row keyed by MH_CODE: the save takes that key from
' the session entry "HoCode", and GetDialysisParams takes it from its argument.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Partial Public Class DialysisDAL

    ''' <summary>
    ''' Inserts or updates the dialysisparam row for the session's MH_CODE, then copies SmsDays into
    ''' SERVICEPARAM, all in one transaction so either every statement lands or none does. Only
    ''' Oucode is read from the DTO, and it is stored as Dpc_Billoutlet. On failure it rolls back,
    ''' logs and returns False instead of throwing.
    ''' </summary>
    Public Function SaveDialysisParameter(ByVal DialysisparamDTo As DialysiParameterSettings, ByVal ReminderSms As String, ByVal SmsDays As Integer) As Boolean
        Dim cmd As OleDbCommand
        Dim objAppsettings As AppSettings
        Dim sSql As String
        Dim sDPCode As String
        Dim Tx As OleDbTransaction = Nothing
        Dim Cn As OleDbConnection
        Cn = New OleDbConnection
        objAppsettings = New AppSettings
        cmd = New OleDbCommand
        sSql = ""
        Try
            Cn.ConnectionString = objAppsettings.GetConnectionString
            Cn.Open()
            cmd.Connection = Cn
            ' The command must carry the transaction before any statement runs, because OleDb
            ' refuses to execute a command on a connection with a pending transaction unless
            ' Transaction is set.
            Tx = Cn.BeginTransaction()
            cmd.Transaction = Tx

            sSql = "Select Count(*) From Dialysisparam WHERE MH_CODE=?"
            cmd.CommandText = sSql
            cmd.Parameters.Clear()
            ' Appending "" turns a missing session HoCode (Nothing) into an empty string, so the
            ' parameter is never Nothing.
            cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode") & "")
            Dim strItemCode As Object = cmd.ExecuteScalar()

            ' Count(*) comes back boxed and is compared late-bound. Any existing row for this
            ' MH_CODE takes the update path, and none takes the insert path.
            If strItemCode > 0 Then
                sSql = "UPDATE dialysisparam SET DPC_REMINDERSMS =?,  DPN_REMINDERSMSDAYS=?,Dpc_Billoutlet = ? WHERE MH_CODE=?"
                cmd.CommandText = sSql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", ReminderSms & "")
                cmd.Parameters.AddWithValue("?", SmsDays)
                cmd.Parameters.AddWithValue("?", DialysisparamDTo.Oucode & "")
                cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode") & "")
                cmd.ExecuteNonQuery()
            Else
                ' The next Dp_Code is the highest code within this MH_CODE plus one, zero-padded
                ' to four digits. TO_CHAR reserves a leading sign position, which Trim strips. For
                ' example, a max of '0007' would give 8, then ' 0008', then '0008'. This branch
                ' runs only when the count found no row for the same filter, so MAX is null, NVL
                ' gives 0, and the code is '0001'.
                sSql = "Select Trim(To_Char(To_Number(Nvl(Max(Dp_Code),0))+1,'0000')) Dp_Code From Dialysisparam WHERE MH_CODE=?"
                cmd.CommandText = sSql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode") & "")
                sDPCode = cmd.ExecuteScalar & ""

                sSql = "Insert Into Dialysisparam ( Dp_Code,DPC_REMINDERSMS,DPN_REMINDERSMSDAYS,Dpc_Billoutlet,Mh_Code) Values (?,?,?,?,?)"
                cmd.CommandText = sSql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", sDPCode)
                cmd.Parameters.AddWithValue("?", ReminderSms & "")
                cmd.Parameters.AddWithValue("?", SmsDays)
                cmd.Parameters.AddWithValue("?", DialysisparamDTo.Oucode & "")
                cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode") & "")
                cmd.ExecuteNonQuery()
            End If
            ' Looks up the module code of the dialysis appointment reminder SMS, so that its
            ' service parameter can carry the same day count as dialysisparam.
            sSql = " SELECT  MO_CODE FROM MODULES WHERE MOC_OPTION='MSS' and MOC_DESC='SMS FOR DIALYSIS APPOINTMENT REMINDER' "
            cmd.CommandText = sSql
            cmd.Parameters.Clear()
            Dim strMoCode As Object = cmd.ExecuteScalar()
            ' The SERVICEPARAM update runs only when the lookup returns a non-null MO_CODE. The
            ' number of rows it changes is not checked.
            If Not IsDBNull(strMoCode) Then
                sSql = " UPDATE SERVICEPARAM SET sp_nodaysbefore=? WHERE MOC_CODE=? "
                cmd.CommandText = sSql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", SmsDays)
                cmd.Parameters.AddWithValue("?", strMoCode & "")
                cmd.ExecuteNonQuery()
            End If
            ' Committing here makes the dialysisparam change and the SERVICEPARAM change visible
            ' together.
            Tx.Commit()
            Cn.Close()
            Return True
        Catch ex As Exception
            ' Tx is still Nothing when the failure happened before BeginTransaction, for example
            ' while opening the connection, so the rollback is skipped then.
            If Tx IsNot Nothing Then Tx.Rollback()
            ' Logs the declaring type, method name, exception message and the request's raw URL.
            ' HttpContext.Current must be available, or this line itself throws out of the Catch.
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Finally disposes both objects on every path, including the Return inside Try and
            ' Catch.
            cmd.Dispose()
            Cn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns the normal and panic limits for vital signs and the other range columns as a
    ''' DataTable, or Nothing on any error. Only the four temperature columns change shape with the
    ''' AppSettings old-method flag; every other column comes straight from VITAL_NORMVALUE.
    ''' </summary>
    Public Function GetVitalsRange() As DataTable
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand
        Dim objAppsettings As AppSettings
        Dim sSql As String
        Dim dtTable As DataTable

        cn = New OleDbConnection
        cmd = New OleDbCommand
        objAppsettings = New AppSettings
        dtTable = New DataTable
        ' This value is overwritten at the start of the Try. If GetVitalsOldMethod returns
        ' something CBool cannot convert, the method logs and returns Nothing.
        Dim blnOldSettings As Boolean = True
        sSql = ""
        Try
            ' Assigns the class-level sClinicalUser, not a local variable. It is the prefix placed
            ' before CLINICALPARAM in the FROM clause.
            sClinicalUser = objAppsettings.GetClinicalUser()
            blnOldSettings = CBool(objAppsettings.GetVitalsOldMethod())
            cn.ConnectionString = objAppsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            sSql = " Select "
            ' With the newer setting, DECODE keeps the stored limit when UNIT_TEMP is 'F'.
            ' Otherwise it applies (x-32)/1.8 rounded to two places, so a stored 98.6 becomes 37
            ' and 104 becomes 40. The aliases give both branches the same column names.
            If Not blnOldSettings Then
                sSql += " DECODE(UNIT_TEMP,'F',B.TEMP_PANIC_MIN,ROUND((B.TEMP_PANIC_MIN-32)/1.8,2)) TEMP_PANIC_MIN ,  "
                sSql += " DECODE(UNIT_TEMP,'F',B.TEMP_PANIC_MAX,ROUND((B.TEMP_PANIC_MAX-32)/1.8,2)) TEMP_PANIC_MAX, "
                sSql += "  DECODE(UNIT_TEMP,'F', B.TEMP_NORM_MIN,ROUND((B.TEMP_NORM_MIN-32)/1.8,2)) TEMP_NORM_MIN, "
                sSql += "  DECODE(UNIT_TEMP,'F', B.TEMP_NORM_MAX, ROUND((B.TEMP_NORM_MAX-32)/1.8,2)) TEMP_NORM_MAX, "
            Else
                ' The old setting returns the stored temperature limits without any unit
                ' conversion.
                sSql += " B.TEMP_PANIC_MIN TEMP_PANIC_MIN ,  "
                sSql += " B.TEMP_PANIC_MAX TEMP_PANIC_MAX, "
                sSql += " B.TEMP_NORM_MIN TEMP_NORM_MIN, "
                sSql += " B.TEMP_NORM_MAX TEMP_NORM_MAX, "
            End If

            sSql += "  B.PULSE_PANIC_MIN , B.PULSE_PANIC_MAX , B.PULSE_NORM_MIN , B.PULSE_NORM_MAX , "
            sSql += "  B.RESP_PANIC_MIN , B.RESP_PANIC_MAX , B.RESP_NORM_MIN , B.RESP_NORM_MAX , "
            sSql += "  B.DBP_PANIC_MIN , B.DBP_PANIC_MAX ,B.DBP_NORM_MIN , B.DBP_NORM_MAX , "
            sSql += "  B.SBP_PANIC_MIN , B.SBP_PANIC_MAX , B.SBP_NORM_MIN , B.SBP_NORM_MAX , "
            sSql += "  B.WEIGHT_MIN, B.WEIGHT_MAX, "
            sSql += "  B.HEIGHT_MIN, B.HEIGHT_MAX, "
            sSql += "  B.HR_MIN, B.HR_MAX, "
            sSql += "  B.HEADC_MIN, B.HEADC_MAX, "
            sSql += "  B.BIRTHWEIGHT_MIN, B.BIRTHWEIGHT_MAX, "
            sSql += "  B.WAISTC_MIN, B.WAISTC_MAX, "
            sSql += "  B.HIPC_MIN, B.HIPC_MAX, "
            sSql += "  B.MIDARM_MIN, B.MIDARM_MAX, "
            sSql += "  B.HEADNECKC_MIN, B.HEADNECKC_MAX, "
            sSql += "  B.SPO2_PANIC_MIN, B.SPO2_PANIC_MAX, B.SPO2_NORM_MIN, B.SPO2_NORM_MAX, "
            sSql += "  B.CRT_MIN, B.CRT_MAX, "
            sSql += "  B.BLOODGLUCOSE_MIN, B.BLOODGLUCOSE_MAX, "
            sSql += "  B.PAINSCORE_MIN, B.PAINSCORE_MAX, "
            sSql += "  B.WEIGHT_PANIC_MIN, B.WEIGHT_PANIC_MAX, "
            sSql += "  B.HEIGHT_PANIC_MIN, B.HEIGHT_PANIC_MAX, "
            sSql += "  B.HR_PANIC_MIN, B.HR_PANIC_MAX, "
            sSql += "  B.HEADC_PANIC_MIN, B.HEADC_PANIC_MAX, "
            sSql += "  B.BIRTHWEIGHT_PANIC_MIN, B.BIRTHWEIGHT_PANIC_MAX, "
            sSql += "  B.WAISTC_PANIC_MIN, B.WAISTC_PANIC_MAX, "
            sSql += "  B.HIPC_PANIC_MIN, B.HIPC_PANIC_MAX, "
            sSql += "  B.MIDARM_PANIC_MIN, B.MIDARM_PANIC_MAX, "
            sSql += "  B.HEADNECKC_PANIC_MIN, B.HEADNECKC_PANIC_MAX, "
            sSql += "  B.CRT_PANIC_MIN, B.CRT_PANIC_MAX, "
            sSql += "  B.BLOODGLUCOSE_PANIC_MIN, B.BLOODGLUCOSE_PANIC_MAX, "
            sSql += "  B.PAINSCORE_PANIC_MIN, B.PAINSCORE_PANIC_MAX,B.VNN_BLDMINFLRATE,B.VNN_BLDMaxFLRATE, "
            sSql += "  B.VNN_VPMINPRESSURE,B.VNN_VPMAXPRESSURE,B.VNN_ALKMINPHOS,B.VNN_ALKMAXPHOS"

            ' The comma join has no WHERE clause, so the result holds one row for every pairing of
            ' a VITAL_NORMVALUE row with a CLINICALPARAM row.
            sSql += "  from  VITAL_NORMVALUE B," + sClinicalUser + " CLINICALPARAM  "

            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                ' Load drains the reader inside Using, so the reader is closed before the
                ' connection is closed.
                dtTable.Load(dr)
            End Using
            cn.Close()
            Return dtTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active outlets, where OUC_STATUS and OUC_OUTLET are both 'Y', ordered by description.
    ''' Results can be filtered by a substring search and by a comma-separated list of OUC_TYPE
    ''' values. OleDb binds ? by position, so parameters are added in the same order their
    ''' placeholders are appended.
    ''' </summary>
    Public Function GetOutlets(Optional ByVal SearchVal As String = "", Optional ByVal Type As String = "") As DataTable
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand
        Dim objAppsettings As AppSettings
        Dim sSql As String
        Dim dtTable As DataTable

        cn = New OleDbConnection
        cmd = New OleDbCommand
        objAppsettings = New AppSettings
        sSql = ""
        dtTable = New DataTable
        Try

            cn.ConnectionString = objAppsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            sSql = " SELECT OUTLET.OU_CODE, "
            sSql += "         OUTLET.OUC_DESC, "
            sSql += "         OUTLET.OUC_ALIAS, "
            sSql += "         OUTLET.OUC_STATUS, "
            sSql += "         OUTLET.OUC_STOCK, "
            sSql += "         OUTLET.OUN_AMOUNT,OUC_TYPE "
            sSql += "    FROM OUTLET  "
            sSql += "   WHERE     OUC_STATUS = 'Y' "
            sSql += "         AND OUC_OUTLET = 'Y' "
            ' A blank or whitespace-only SearchVal adds no filter. The value is bound three times
            ' because each ? is its own positional slot. It matches as a substring of code,
            ' description or alias, so '%' or '_' in the input act as LIKE wildcards.
            If Len(Trim(SearchVal.ToString)) > 0 Then
                sSql += "         AND (OU_CODE LIKE '%' || ? || '%' OR OUC_DESC LIKE '%' || ? || '%' OR OUC_ALIAS LIKE '%' || ? || '%') "
                cmd.Parameters.AddWithValue("?", SearchVal)
                cmd.Parameters.AddWithValue("?", SearchVal)
                cmd.Parameters.AddWithValue("?", SearchVal)
            End If
            If Len(Trim(Type)) > 0 Then
                ' Builds one placeholder per list item. For example, Type 'P,S' gives "OUC_TYPE in
                ' (?,?)" with 'P' and then 'S' bound. Items are bound exactly as split, without
                ' trimming, so 'P, S' binds ' S'.
                Dim sTypes() As String = Trim(Type).Split(","c)
                Dim sMarks As String = ""
                For Each sTypeVal As String In sTypes
                    If sMarks.Length > 0 Then sMarks &= ","
                    sMarks &= "?"
                    cmd.Parameters.AddWithValue("?", sTypeVal)
                Next
                sSql &= "         AND OUC_TYPE in (" & sMarks & ") "
            End If
            sSql += " ORDER BY OUC_DESC "

            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtTable.Load(dr)
            End Using
            ' The connection is not closed explicitly on this path; the Dispose in Finally
            ' releases it.
            Return dtTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the reminder SMS flag, the day count and the billing outlet saved for the given
    ''' MH_CODE, with the outlet description added. An empty table means nothing has been saved for
    ''' that code yet.
    ''' </summary>
    Public Function GetDialysisParams(ByVal HoCode As String) As DataTable
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand
        Dim objAppsettings As AppSettings
        Dim sSql As String
        Dim dtTable As DataTable

        cn = New OleDbConnection
        cmd = New OleDbCommand
        objAppsettings = New AppSettings
        sSql = ""
        dtTable = New DataTable
        Try
            cn.ConnectionString = objAppsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            ' NVL reports the reminder flag as 'N' when it was never set. The scalar subquery
            ' yields a description only while the outlet is active. An inactive or unknown outlet
            ' leaves BCC_DESC null, while Dpc_Billoutlet still holds the code.
            sSql = "SELECT NVL(DPC_REMINDERSMS,'N') DPC_REMINDERSMS,DPN_REMINDERSMSDAYS,Dpc_Billoutlet,"
            sSql += "  (SELECT OUTLET.OUC_DESC "
            sSql += "  FROM OUTLET "
            sSql += "  WHERE OUTLET.OUC_STATUS = 'Y' "
            sSql += "  AND OUTLET.OU_CODE      =dialysisparam.Dpc_Billoutlet "
            sSql += "  )BCC_DESC "
            sSql += " FROM dialysisparam WHERE MH_CODE=?"
            cmd.CommandText = sSql
            cmd.Parameters.AddWithValue("?", HoCode & "")
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtTable.Load(dr)
            End Using
            Return dtTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns dialyser usage rows with their dialysate type, brand description and user name. A
    ''' non-blank DvSlno selects rows by DV_SLNO and PtNo is ignored; otherwise rows are selected by
    ''' PtNo. DvSlno is always trimmed, so it must not be Nothing, and PtNo must not be Nothing when
    ''' DvSlno is blank.
    ''' </summary>
    Public Function GetSavedDialysateData(ByVal DvSlno As String, ByVal PtNo As String) As DataTable
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand
        Dim objAppsettings As AppSettings
        Dim sSql As String
        Dim dtTable As DataTable

        cn = New OleDbConnection
        cmd = New OleDbCommand
        objAppsettings = New AppSettings
        sSql = ""
        dtTable = New DataTable
        Try
            cn.ConnectionString = objAppsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            ' Oracle assigns ROWNUM before ORDER BY is applied, so Slno numbers rows in retrieval
            ' order, not necessarily by descending DUD_DATE.
            sSql = " SELECT rownum Slno, DU_SLNO, "
            sSql += "       DUD_DATE, "
            sSql += "       PT_NO, "
            sSql += "       DV_SLNO, "
            sSql += "       HD_DIALYSERUSAGE.DT_CODE, "
            sSql += "       HD_DIALYSERUSAGE.DB_CODE, "
            sSql += "       DUC_DIALYSERID, "
            sSql += "       DUN_FBV, "
            sSql += "       DUN_BLOODTUBINGS, "
            sSql += "       DUN_VOLPERCENTAGE, "
            sSql += "       HD_DIALYSERUSAGE.US_CODE, "
            sSql += "       INITCAP (USERS.USC_NAME) USC_NAME, "
            ' The constants Saved=1 and Removed=0 appear on every returned row, giving the table
            ' those two columns with fixed values for rows read from the database.
            sSql += "       DIALYSATETYPE.DTC_DESC ,Dialyzerbrand.Dbc_Desc,1 Saved,0 Removed"
            ' These are inner joins, so a usage row whose dialysate type, brand or user has no
            ' match is left out of the result.
            sSql += "  FROM HD_DIALYSERUSAGE, users, DIALYSATETYPE,Dialyzerbrand "
            sSql += " WHERE HD_DIALYSERUSAGE.DT_CODE = DIALYSATETYPE.DT_CODE "
            sSql += " AND HD_DIALYSERUSAGE.DB_CODE = Dialyzerbrand.DB_CODE "
            sSql += "       AND HD_DIALYSERUSAGE.US_CODE = USERS.US_CODE "
            If DvSlno.Trim.Length > 0 Then
                sSql += "       AND HD_DIALYSERUSAGE.DV_SLNO = ? "
                cmd.Parameters.AddWithValue("?", DvSlno.Trim)
            Else
                sSql += "       AND HD_DIALYSERUSAGE.PT_NO = ? "
                cmd.Parameters.AddWithValue("?", PtNo.Trim)
            End If
            sSql += "     order by DUD_DATE desc"
            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtTable.Load(dr)
            End Using
            Return dtTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Stacks three sources of diagnoses for one patient into a single table, tagged by Type. 'OP'
    ''' rows come from outpatient consultations, 'IP' rows only from the admission whose VSC_SLNO
    ''' equals IpNo, and 'DIS' rows from discharge summaries. Each branch outputs the same six
    ''' columns in the same order so UNION ALL can combine them, and the result is sorted newest
    ''' first.
    ''' </summary>
    Public Function GetDiagnosis(ByVal PtNo As String, ByVal IpNo As String) As DataTable


        Dim dtTable As New DataTable
        Dim objAppsettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sSql As String = ""
        ' This local variable shadows the class-level sClinicalUser used by GetVitalsRange. It is
        ' concatenated directly before table names, so a non-empty value must already end with the
        ' schema separator.
        Dim sClinicalUser As String = ""

        Try
            cn.ConnectionString = objAppsettings.GetConnectionString()
            sClinicalUser = objAppsettings.GetClinicalUser()
            cn.Open()
            cmd.Connection = cn

            sSql = "SELECT "
            ' The scalar subquery leaves DOCNAME null when no doctor matches, rather than dropping
            ' the diagnosis row.
            sSql += "  (SELECT 'Dr.' ||doc_name FROM doctor WHERE doctor.do_code=T1.do_code "
            sSql += "  ) DOCNAME , "
            sSql += "  T2.VSD_DATE DiagDate, "
            sSql += "  (SELECT icc_desc FROM icdscodes WHERE icdscodes.ic_code = T1.icd_code "
            sSql += "  ) DIAGNOSIS, "
            sSql += "  T1.icd_code, "
            sSql += "  T1.ODN_REPORT STATUS , "
            sSql += "  'OP' Type "
            sSql += "FROM " + sClinicalUser + "opdiagnosis T1, "
            sSql += "  " + sClinicalUser + "oppatientconsult T2 "
            sSql += "WHERE T1.opn_key =T2.opn_key "
            sSql += "AND T1.pt_no     =? "
            ' Each parameter is added right after its placeholder is appended, so the bound order
            ' is PtNo, IpNo, PtNo, PtNo, matching the four ? from top to bottom.
            cmd.Parameters.AddWithValue("?", PtNo.Trim)
            sSql += "UNION ALL "
            sSql += "SELECT "
            sSql += "  (SELECT 'Dr.'||T3.DOC_NAME FROM DOCTOR T3 WHERE T1.DO_CODE = T3.DO_CODE "
            sSql += "  ) AS DOCNAME, "
            sSql += "  T1.VSD_DATE DiagDate, "
            sSql += "  (SELECT icc_desc FROM icdscodes WHERE icdscodes.ic_code = T2.icd_code "
            sSql += "  )           AS DIAGNOSIS, "
            sSql += "  T2.ICD_CODE AS ICD_CODE, "
            sSql += "  T2.PRIMARY  AS STATUS , "
            sSql += "  'IP' Type "
            sSql += "FROM " + sClinicalUser + "IPPATIENTCONSULT T1, "
            sSql += "  " + sClinicalUser + "IPDIAGNOSIS T2 "
            sSql += "WHERE T1.OPN_KEY = T2.OPN_KEY "
            sSql += "AND T1.VSC_SLNO  =T2.VSC_SLNO "
            ' A blank IpNo matches no VSC_SLNO, so the IP branch contributes nothing while the OP
            ' and discharge branches still return rows.
            sSql += "AND T1.VSC_SLNO  =? "
            cmd.Parameters.AddWithValue("?", IpNo.Trim)
            sSql += "AND T1.PT_NO     = ? "
            cmd.Parameters.AddWithValue("?", PtNo.Trim)

            sSql += "UNION ALL "
            sSql += "SELECT "
            sSql += "  (SELECT 'Dr.' ||doc_name FROM doctor WHERE doctor.do_code=T1.do_code "
            sSql += "  ) DOCNAME , "
            ' Discharge rows take the discharge date IPD_DISC as DiagDate, which places them among
            ' the consultation dates in the final sort.
            sSql += "  T2.IPD_DISC DiagDate, "
            sSql += "  (SELECT icc_desc FROM icdscodes WHERE icdscodes.ic_code = T1.icd_code "
            sSql += "  ) DIAGNOSIS, "
            sSql += "  T1.icd_code, "
            sSql += "  T1.ODN_REPORT STATUS , "
            sSql += "  'DIS' Type "
            sSql += "FROM " + sClinicalUser + "discharge_diagnosis T1, "
            sSql += "  " + sClinicalUser + "dischargesummary T2 "
            sSql += "WHERE T1.pt_no=? "
            cmd.Parameters.AddWithValue("?", PtNo.Trim)
            sSql += "AND T1.ds_slno=T2.ds_slno "
            ' In a UNION, ORDER BY applies to the combined result and resolves DiagDate through
            ' the first branch's alias.
            sSql += "ORDER BY DiagDate DESC"

            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtTable.Load(dr)
            End Using
            Return dtTable
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the mobile number and email of the patient with the DTO's PT_NO, inside a
    ''' transaction. A PT_NO that matches no patient updates nothing and still returns True. Null
    ''' DTO fields are passed as empty strings because of the appended "".
    ''' </summary>
    Public Function UpdateContactInfo(ByVal _DialDTO As DialAppoinment) As Boolean
        Dim Tx As OleDbTransaction = Nothing
        Dim objAppsettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sSql As String = ""

        Try
            cn.ConnectionString = objAppsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            Tx = cn.BeginTransaction()
            cmd.Transaction = Tx


            sSql = " UPDATE PATIENT "
            sSql += "   SET PTC_MOBILE = ?,PTC_EMAIL=? "
            cmd.Parameters.AddWithValue("?", _DialDTO.DBC_PTMOBILE & "")
            cmd.Parameters.AddWithValue("?", _DialDTO.DBC_PTEMAIL & "")
            sSql += " WHERE PT_NO = ? "
            cmd.Parameters.AddWithValue("?", _DialDTO.PT_NO & "")

            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()
            Tx.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            If Tx IsNot Nothing Then Tx.Rollback()
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


End Class
