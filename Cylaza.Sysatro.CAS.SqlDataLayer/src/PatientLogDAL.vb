' Reads a patient's activity log, the list of log types, and a patient's pending and billed
' procedure lines for a date range. Each method opens its own OleDb connection from the
' AppSettings connection string, builds SQL with positional ? parameters, loads the reader into a
' DataTable and returns it. On any exception the method writes a log entry through
' AppSettings.SaveTextToFile and returns Nothing, so callers must test for Nothing rather than
' catch. Command and connection are disposed in Finally whether or not the query worked.
Imports Cylaza.Sysatro.CAS.Core
Public Class PatientLogDAL

#Region "Functions"

    ''' <summary>
    ''' Holds the clinical user read during LoadPatientLogDetails; it is an instance field, so it
    ''' keeps the value from the last call on the same object and stays empty until that method
    ''' runs.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Returns one patient's log rows, newest first, optionally limited to one log type; the column
    ''' aliases (PatientNo, ENTRYDATE, LogType, ActionHead and so on) are the column names callers
    ''' read from the table.
    ''' </summary>
    Public Function LoadPatientLogDetails(ByVal PatientNo As String, Optional ByVal LogType As String = "") As DataTable
        Dim _AppSetting As New AppSettings
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCmd As New System.Data.OleDb.OleDbCommand
        Dim objDt As New DataTable
        Dim SqlCmdText As String = ""
        Dim errmsg As String = ""
        Try
            objConnection.ConnectionString = _AppSetting.GetConnectionString
            objConnection.Open()
            ' Set only after the connection opens, so if opening fails the field keeps its
            ' previous value.
            sClinicalUser = _AppSetting.GetClinicalUser()

            objCmd.Connection = objConnection
            SqlCmdText = " SELECT PT_NO PatientNo, PLD_ENTRYDATE  ENTRYDATE, PLC_TYPE LogType, PLC_HEADING ActionHead, initcap( PLC_WITH) ActionWith,  "
            SqlCmdText += "PLC_REMARKS ActionRemarks, LH_CODE ClinicCode, PLC_TRANSKEY LogTransKey, PLC_TRANSTYPE ActionMode,US_CODE UserCode from PatientLog  "
            SqlCmdText += " where PT_NO =? "
            ' OleDb binds parameters by position, not by name, so each AddWithValue must come in
            ' the same order as its ? in the text. A Nothing patient number is sent as an empty
            ' string instead of failing.
            objCmd.Parameters.AddWithValue("@PT_NO", If(PatientNo, ""))
            ' A blank or whitespace LogType adds no type filter; passing Nothing explicitly makes
            ' Trim throw, which the Catch turns into a Nothing result.
            If LogType.Trim().Length > 0 Then
                SqlCmdText += " and PLC_TYPE =? "
                objCmd.Parameters.AddWithValue("@PLC_TYPE", LogType.Trim)
            End If
            ' Appended after the optional filter so ORDER BY always ends the statement.
            SqlCmdText += " ORDER BY PLD_ENTRYDATE DESC "

            objCmd.CommandText = SqlCmdText
            ' Load reads every row, and the Using closes the reader before the connection is
            ' closed.
            Using rdr As OleDb.OleDbDataReader = objCmd.ExecuteReader()
                objDt.Load(rdr)
            End Using

            objConnection.Close()
            Return objDt
        Catch ex As Exception
            ' The entry records the class name, method name, exception message and the raw URL of
            ' the current HTTP request.
            _AppSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " +
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing marks failure; a query that simply finds no rows returns an empty table
            ' instead.
            Return Nothing
        Finally
            objCmd.Dispose()
            objConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns every LOGTYPE value from PatientLogType in ascending order, with no filtering and no
    ''' parameters.
    ''' </summary>
    Public Function GetLogType() As DataTable
        Dim _AppSetting As New AppSettings
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCmd As New System.Data.OleDb.OleDbCommand
        Dim objDt As New DataTable
        Dim SqlCmd As String = ""
        Dim errmsg As String = ""
        Try
            objConnection.ConnectionString = _AppSetting.GetConnectionString()
            objConnection.Open()

            objCmd.Connection = objConnection
            SqlCmd = "select LOGTYPE LogType from PatientLogType order by LogType Asc "
            objCmd.CommandText = SqlCmd

            Using rdr As OleDb.OleDbDataReader = objCmd.ExecuteReader()
                objDt.Load(rdr)
            End Using

            objConnection.Close()
            Return objDt
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " +
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Combines, for one patient, procedure request lines not yet billed with lines already on
    ''' bills, both limited to the frmdate to todate range, and sorts them newest first. UNION ALL
    ''' keeps duplicates.
    ''' </summary>
    Function gettestbills(patno As String, frmdate As Date, todate As Date) As DataTable
        Dim _AppSetting As New AppSettings
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCmd As New System.Data.OleDb.OleDbCommand
        Dim objDt As New DataTable
        Dim SqlCmd As String = ""
        Try
            objConnection.ConnectionString = _AppSetting.GetConnectionString()
            objConnection.Open()

            objCmd.Connection = objConnection

            SqlCmd &= "SELECT PTNO , "
            SqlCmd &= "  MARK, "
            SqlCmd &= "  PRNQTY, "
            SqlCmd &= "  DOCNAME, "
            SqlCmd &= "  PRDDATE, "
            SqlCmd &= "  PDCDESC , "
            SqlCmd &= "  PTCPTNAME "
            SqlCmd &= "FROM "
            ' The outer SELECT wraps both branches so the final ORDER BY can use the shared alias
            ' PRDDATE.
            SqlCmd &= "  (SELECT PATIENT.PT_NO PTNO, "
            ' Because the WHERE below keeps only PAC_MARK 'N', this DECODE always yields 'Pending'
            ' in this branch.
            SqlCmd &= "    DECODE(PATPROCDREQDET.PAC_MARK,'Y','Billed','N','Pending') MARK , "
            SqlCmd &= "    PATPROCDREQDET.PRN_QTY PRNQTY , "
            SqlCmd &= "    DOCTOR.DOC_NAME DOCNAME, "
            ' The date is turned into 12-hour text with AM/PM; the final ORDER BY parses it back
            ' with the same mask so rows sort by time, not by text that starts with the day.
            SqlCmd &= "    TO_CHAR(PATPROCDREQMST.PRD_DATE ,'dd/mm/YYYY hh:mi:ss AM')PRDDATE, "
            SqlCmd &= "    PRODESCRIPTION.PDC_DESC PDCDESC, "
            SqlCmd &= "    PATIENT.PTC_PTNAME PTCPTNAME "
            SqlCmd &= "  FROM PATIENT, "
            SqlCmd &= "    PATPROCDREQDET, "
            SqlCmd &= "    PATPROCDREQMST, "
            SqlCmd &= "    PRODESCRIPTION, "
            SqlCmd &= "    DOCTOR "
            SqlCmd &= "  WHERE PATIENT.PT_NO=       ? "
            ' Each branch has its own patient placeholder, so the same value is added twice: first
            ' for the pending branch, then for the billed branch.
            objCmd.Parameters.AddWithValue("@PT_NO1", If(patno, ""))
            SqlCmd &= "  AND PATPROCDREQMST.PT_NO   = PATIENT.PT_NO "
            SqlCmd &= "  AND PATPROCDREQDET.PR_SLNO = PATPROCDREQMST.PR_SLNO "
            SqlCmd &= "  AND PATPROCDREQDET.PD_CODE = PRODESCRIPTION.PD_CODE "
            SqlCmd &= "  AND PATPROCDREQMST.DO_CODE = DOCTOR.DO_CODE "
            SqlCmd &= "AND PATPROCDREQDET.PAC_MARK ='N' "
            ' trunc drops the time from the request date. The lower bound uses only the date of
            ' frmdate, and the upper bound keeps todate's time; since the truncated date is
            ' midnight, any row dated on todate's day qualifies, whatever time todate carries.
            SqlCmd &= "           AND trunc (PATPROCDREQMST.PRD_DATE)  between TO_DATE ('" + frmdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy') "
            SqlCmd &= "          and to_date('" + todate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh24:mi:ss') "

            SqlCmd &= "UNION ALL "
            SqlCmd &= "SELECT PATIENT.PT_NO PTNO , "
            ' Every bill line is labelled 'Billed' as a constant, since the bill tables hold only
            ' billed items.
            SqlCmd &= "  'Billed' MARK, "
            SqlCmd &= "  billdetl.PDN_QTY PRNQTY, "
            SqlCmd &= "  DOCTOR.DOC_NAME DOCNAME, "
            SqlCmd &= "  TO_CHAR(BILLMAST.BMD_DATE ,'dd/mm/YYYY hh:mi:ss AM')PRDDATE, "
            SqlCmd &= "  PRODESCRIPTION.PDC_DESC PDCDESC , "
            SqlCmd &= "  PATIENT.PTC_PTNAME PTCPTNAME "
            SqlCmd &= "FROM PATIENT, "
            SqlCmd &= "  BILLDETL, "
            SqlCmd &= "  BILLMAST, "
            SqlCmd &= "  PRODESCRIPTION, "
            SqlCmd &= "  DOCTOR "
            SqlCmd &= "WHERE PATIENT.PT_NO=    ? "
            objCmd.Parameters.AddWithValue("@PT_NO2", If(patno, ""))
            SqlCmd &= "AND BILLMAST.PT_NO     = PATIENT.PT_NO "
            SqlCmd &= "AND BILLDETL.BMC_SLNO  = BILLMAST.BMC_SLNO "
            SqlCmd &= "AND BILLDETL.PD_CODE   = PRODESCRIPTION.PD_CODE "
            SqlCmd &= "AND BILLMAST.DO_CODE   = DOCTOR.DO_CODE "

            SqlCmd &= "AND TRUNC (BILLMAST.BMD_DATE) between TO_DATE ('" + frmdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy') "
            ' The last parenthesis closes the derived table opened after the first FROM.
            SqlCmd &= "          and to_date('" + todate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh24:mi:ss')) "

            ' Sorts the combined rows by the parsed PRDDATE text, newest first.
            SqlCmd &= "ORDER BY TO_DATE(PRDDATE,'dd/mm/YYYY hh:mi:ss AM') DESC"

            objCmd.CommandText = SqlCmd

            Using rdr As OleDb.OleDbDataReader = objCmd.ExecuteReader()
                objDt.Load(rdr)
            End Using

            objConnection.Close()
            Return objDt
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " +
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objConnection.Dispose()
        End Try

    End Function

#End Region
End Class
