' Reads and updates the hemodialysis records behind a web UI: question and group lists, active
' sessions, the patient list for a day, flow-sheet readings, patient details, and visit and
' booking status. Each method opens its own OLE DB connection from the AppSettings connection
' string, runs one or more statements with positional "?" parameters, and disposes the command and
' connection in Finally. The flow-sheet readers assign the class-level _OleDbCommand and _OleConn
' instead of locals, so they share those objects with any other member that uses them. Failures
' are handled differently per method: the result is Nothing or False after logging, or the
' exception is wrapped and rethrown.
Imports FentaVo.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.CoreFx40
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Web
Imports System.Globalization
Imports System.IO
Imports System.Linq.Enumerable
Partial Public Class DialysisDAL

    ''' <summary>
    ''' Returns active questions (HQ_STATUS='Y') sorted by question text, or Nothing if anything
    ''' fails after the error has been logged. An empty _GrpCode returns every group's questions; a
    ''' Nothing value fails on .Length and also ends in Nothing.
    ''' </summary>
    Public Function GetHemoDialysisQuestions(Optional ByVal _GrpCode As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Oconnection As New OleDb.OleDbConnection

        Dim _Sql As String = ""
        Dim _DataTable As New DataTable
        Try
            Oconnection.ConnectionString = _AppSettings.GetConnectionString()

            Oconnection.Open()
            _OleDbCommand.Connection = Oconnection
            _Sql = "select A.HQ_ID,A.HQ_QUESTION,A.HQ_GID from HD_QUESTIONS A where HQ_STATUS='Y' "
            ' The group parameter is added only when its "?" is appended, so the parameter count
            ' always matches the placeholders in the SQL.
            If _GrpCode.Length > 0 Then
                _Sql = _Sql & " AND A.HQ_GID =?"
                _OleDbCommand.Parameters.AddWithValue("?", _GrpCode)
            End If
            _Sql = _Sql & " order by A.HQ_QUESTION ASC"
            _OleDbCommand.CommandText = _Sql

            Using _OleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using
            Return _DataTable
        Catch ex As Exception
            ' The log text includes HttpContext.Current.Request.RawUrl, so this handler, like the
            ' others of the same shape below, expects to run during a web request.
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            Oconnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns every group row with no status filter, sorted by group name in descending order.
    ''' Returns Nothing after logging on failure.
    ''' </summary>
    Public Function GetHemoDialysisGroups() As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Oconnection As New OleDb.OleDbConnection

        Dim _Sql As String = ""
        Dim _DataTable As New DataTable
        Try
            Oconnection.ConnectionString = _AppSettings.GetConnectionString()

            Oconnection.Open()
            _OleDbCommand.Connection = Oconnection
            _Sql = "SELECT HD_GID, HDC_GROUP FROM HDGROUPS order by HDC_GROUP desc"
            _OleDbCommand.CommandText = _Sql

            Using _OleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            Oconnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns active dialysis sessions ordered by description, optionally narrowed by a substring
    ''' search. An empty Searchby returns every active session.
    ''' </summary>
    Public Function GetAllSessions(ByVal Searchby As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Oconnection As New OleDb.OleDbConnection
        Dim _Sql As String = ""
        Dim _DataTable As New DataTable
        Try
            Oconnection.ConnectionString = _AppSettings.GetConnectionString()
            Oconnection.Open()
            _OleDbCommand.Connection = Oconnection
            _Sql = " SELECT * FROM DIALYSISSESSION WHERE DIALYSISSESSION.DSC_STATUS='Y'"
            If Searchby.Length > 0 Then
                _Sql = _Sql & " AND DIALYSISSESSION.DSC_DESC like ?"
                ' The term is uppercased and wrapped in wildcards, so "morn" becomes "%MORN%".
                ' DSC_DESC is compared as stored, so only descriptions stored in uppercase match.
                _OleDbCommand.Parameters.AddWithValue("?", "%" & Searchby.ToUpper() & "%")
            End If
            _Sql = _Sql & " order by DIALYSISSESSION.DSC_DESC"
            _OleDbCommand.CommandText = _Sql

            Using _OleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            Oconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the dialysis visits dated on FromDate, together with patient, doctor, session,
    ''' salutation, confirmation and infection-marker columns. Only the date part of FromDate is
    ''' used, because it is rendered as dd/MM/yyyy.
    ''' </summary>
    Public Function GetAllDialysisPatients(ByVal docCode As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim _AppSettings As New AppSettings
        Dim OConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _DataTable As New DataTable
        Dim _Sql As String = ""
        Try

            OConnection.ConnectionString = _AppSettings.GetConnectionString()
            OConnection.Open()
            _OleDbCommand.Connection = OConnection

            _Sql = "SELECT D.*,P.PTC_PTNAME,P.PTC_SEX,P.PTN_DAYAGE,P.PTN_MONTHAGE,P.PTN_YEARAGE,DP.DO_CODE, "
            _Sql = _Sql & "P.PTC_NATIONALITY,P.PTC_PATIENTIMAGENAME,DOC.DOC_NAME,DS.DSC_DESC,"
            ' NVL turns a missing confirmation into 'N', so callers see 'Y' or 'N' in the
            ' Confirmed column instead of a null.
            _Sql = _Sql & "INITCAP (S.sac_alias) sac_alias, NVL(DVC_CONFIRM,'N') Confirmed,"
            _Sql = _Sql & "DPC_HBV,DPC_HCV,DPC_HIV,DPC_HBSAB,"
            ' When the visit has no IP_NO (null, which NVL maps to 'N'), the Ipno column is filled
            ' by find_admit_ipno for the patient and the "?" value. A visit that already has an
            ' IP_NO keeps it.
            _Sql = _Sql & "NVL(DPC_CONTAGIOUS,'N') ""DPC_CONTAGIOUS"",  decode(nvl(d.ip_no,'N'),'N',(select find_admit_ipno(d.pt_no,?) from dual) ,d.ip_no) Ipno "

            _Sql = _Sql & " FROM DIALYSISVISIT D ,PATIENT P,DOCTOR DOC,"
            _Sql = _Sql & "DIALYSISSESSION DS,salutation S, dialysis_prescription DP"

            ' The invariant culture and the matching to_date mask keep the day/month order fixed
            ' whatever the server culture is. The comparison is an equality test, so DVD_DATE must
            ' hold a date with no time part to match.
            _Sql = _Sql & " WHERE D.PT_NO=P.PT_NO AND D.DVD_DATE=to_date('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"

            _Sql = _Sql & " and DP.DP_SLNO=D.DP_SLNO"
            _Sql = _Sql & " AND DOC.DO_CODE = DP.DO_CODE"

            _Sql = _Sql & " AND DS.DS_CODE=D.DS_CODE"

            _Sql = _Sql & " and P.sa_code = S.sa_code "
            _OleDbCommand.CommandText = _Sql
            ' This is the only parameter, and it fills the "?" inside the select list. Its value
            ' is the session's HoCode, converted with Convert.ToString so a missing session value
            ' becomes an empty string.
            _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            Using _OleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using
            OConnection.Close()
            Return _DataTable
        Catch ex As Exception
            ' Unlike the other readers, this handler does not log. It wraps the error and
            ' rethrows, so the caller must handle the failure.
            Throw New Exception("Failed to load Dialysis PATIENTS.", ex)
        Finally
            _OleDbCommand.Dispose()
            OConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads the flow-sheet readings of one visit into DTOs, one per row, in the order the database
    ''' returns them. Errors are logged and then rethrown wrapped.
    ''' </summary>
    Public Function GetHemoDialysisFlowSheet(ByVal DvSlno As String) As List(Of HDFlowSheetDTO)
        Dim _AppSettings As New AppSettings
        ' These are class-level members, not locals. The Finally block disposes them, so they must
        ' not be relied on by other code after this call.
        _OleDbCommand = New OleDb.OleDbCommand()
        _OleConn = New OleDb.OleDbConnection
        Dim _Sql As String = ""
        Dim flowdt As New HDFlowSheetDTO
        Dim flowlist As New List(Of HDFlowSheetDTO)()

        Try
            _OleConn.ConnectionString = _AppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            _Sql = " SELECT  "
            ' In Oracle an empty string is NULL, so nvl(x,'') can still return NULL. The IsDBNull
            ' checks in the loop map those text columns to "".
            _Sql += "nvl(DS_NO,0) SlNo, nvl(DV_SLNO,'') ViSlNo,DSD_TAKETIME TakeTime,"
            _Sql += "nvl(DSN_SBP,0) SBP, nvl(DSN_DBP,0) DBP, nvl(DSN_PULSE,0) Pulse,  "
            _Sql += "nvl(DSN_BLOODFLOW,0) BlodFlow, nvl(DSN_VP,0) VP, nvl(DSN_AP,0) AP,  "
            _Sql += "nvl(DSN_TMPDP,0) TempDP,   initcap( nvl(DSC_COMPLICATION,'')) Complication,   initcap( nvl(DSC_MEDICATION,'')) Medication,  initcap( nvl(DSC_ROUTE,'')) Route  "
            _Sql += " FROM HDFLOWSHEET "
            _Sql = _Sql & " Where DV_SLNO = ?"
            _OleDbCommand.Parameters.AddWithValue("?", DvSlno.ToString)
            _OleDbCommand.CommandText = _Sql
            Using _OleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                While _OleDbDataReader.Read
                    flowdt = New HDFlowSheetDTO
                    With flowdt
                        ' Ordinals 0 to 12 follow the select-list order above, so adding or moving
                        ' a column means renumbering every read. CLng rounds to the nearest even
                        ' integer, so 72.5 becomes 72 and 73.5 becomes 74.
                        .FlowSlNo = CLng(IIf(_OleDbDataReader.IsDBNull(0), 0, _OleDbDataReader.GetDecimal(0)))
                        .DvSlno = IIf(_OleDbDataReader.IsDBNull(1), "", _OleDbDataReader.GetValue(1).ToString)
                        ' When the take time is NULL, TakeTime is left at whatever value a new
                        ' HDFlowSheetDTO gives it.
                        If Not _OleDbDataReader.IsDBNull(2) Then .TakeTime = _OleDbDataReader.GetDateTime(2)
                        .SBP = CLng(IIf(_OleDbDataReader.IsDBNull(3), 0, _OleDbDataReader.GetDecimal(3)))
                        .DBP = CLng(IIf(_OleDbDataReader.IsDBNull(4), 0, _OleDbDataReader.GetDecimal(4)))
                        .Pulse = CLng(IIf(_OleDbDataReader.IsDBNull(5), 0, _OleDbDataReader.GetDecimal(5)))
                        .BlodFlow = CLng(IIf(_OleDbDataReader.IsDBNull(6), 0, _OleDbDataReader.GetDecimal(6)))
                        .VP = CLng(IIf(_OleDbDataReader.IsDBNull(7), 0, _OleDbDataReader.GetDecimal(7)))
                        .AP = CLng(IIf(_OleDbDataReader.IsDBNull(8), 0, _OleDbDataReader.GetDecimal(8)))
                        .TmpDp = CLng(IIf(_OleDbDataReader.IsDBNull(9), 0, _OleDbDataReader.GetDecimal(9)))
                        .Complication = IIf(_OleDbDataReader.IsDBNull(10), "", _OleDbDataReader.GetValue(10).ToString)
                        .Medication = IIf(_OleDbDataReader.IsDBNull(11), "", _OleDbDataReader.GetValue(11).ToString)
                        .MediRoute = IIf(_OleDbDataReader.IsDBNull(12), "", _OleDbDataReader.GetValue(12).ToString)
                    End With
                    flowlist.Add(flowdt)
                End While
            End Using
            _OleConn.Close()
            Return flowlist
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to GetHemoDialysisFlowSheet.", ex)
        Finally
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the same readings as a DataTable ordered by take time. It adds the UF rate, remarks,
    ''' the visit's start staff code and that staff member's name.
    ''' </summary>
    Public Function GetHemoDialysisFlowSheetDT(ByVal DvSlno As String) As DataTable
        Dim _AppSettings As New AppSettings
        _OleDbCommand = New OleDb.OleDbCommand()
        _OleConn = New OleDb.OleDbConnection
        Dim FlowDt As New DataTable
        Dim _Sql As String = ""
        Try
            _OleConn.ConnectionString = _AppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            _Sql = " SELECT  "
            _Sql += "nvl(DS_NO,0) SlNo, nvl(HDFLOWSHEET.DV_SLNO,'') ViSlNo,DSD_TAKETIME TakeTime,"
            _Sql += "nvl(DSN_SBP,0) SBP, nvl(DSN_DBP,0) DBP, nvl(DSN_PULSE,0) Pulse,  "
            _Sql += "nvl(DSN_BLOODFLOW,0) BlodFlow, nvl(DSN_VP,0) VP, nvl(DSN_AP,0) AP,  "
            ' The scalar subquery looks up the start staff description. It returns NULL when no
            ' staff row matches, and NVL with '' leaves that NULL in Oracle.
            _Sql += "nvl(DSN_TMPDP,0) TempDP,   initcap( nvl(DSC_COMPLICATION,'')) Complication,   initcap( nvl(DSC_MEDICATION,'')) Medication,  initcap( nvl(DSC_ROUTE,'')) Route,DSN_UFRATE,DSC_REMARKS,DVC_STARTSTAFFCODE,NVL((SELECT STC_DESC FROM DIALYSISSTAFF WHERE DIALYSISSTAFF.ST_CODE = DIALYSISVISIT.DVC_STARTSTAFFCODE ),'' ) USERNAME "

            _Sql += " FROM HDFLOWSHEET,DIALYSISVISIT "
            _Sql = _Sql & " Where HDFLOWSHEET.DV_SLNO = DIALYSISVISIT.DV_SLNO AND  HDFLOWSHEET.DV_SLNO = ? order by DSD_TAKETIME ASC"
            ' If(DvSlno, "") binds an empty string instead of Nothing, so a missing visit number
            ' returns no rows rather than failing on the parameter.
            _OleDbCommand.Parameters.AddWithValue("?", If(DvSlno, ""))
            _OleDbCommand.CommandText = _Sql
            Using _OleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                FlowDt.Load(_OleDbDataReader)
            End Using
            _OleConn.Close()
            Return FlowDt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to GetHemoDialysisFlowSheet as datatable .", ex)
        Finally
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads the flow-sheet rows whose DS_NO equals slno. The columns are the list reader's plus
    ''' remarks and UF rate.
    ''' </summary>
    Public Function GetHemoDialysisFlowSheetSingleRow(ByVal slno As Integer) As DataTable
        Dim _AppSettings As New AppSettings
        _OleDbCommand = New OleDb.OleDbCommand()
        _OleConn = New OleDb.OleDbConnection
        Dim _Sql As String = ""
        Dim FlowDt As New DataTable
        Try
            _OleConn.ConnectionString = _AppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            _Sql = " SELECT  "
            _Sql += "nvl(DS_NO,0) SlNo, nvl(DV_SLNO,'') ViSlNo,DSD_TAKETIME TakeTime,"
            _Sql += "nvl(DSN_SBP,0) SBP, nvl(DSN_DBP,0) DBP, nvl(DSN_PULSE,0) Pulse,  "
            _Sql += "nvl(DSN_BLOODFLOW,0) BlodFlow, nvl(DSN_VP,0) VP, nvl(DSN_AP,0) AP,  "
            _Sql += "nvl(DSN_TMPDP,0) TempDP,   initcap( nvl(DSC_COMPLICATION,'')) Complication,   initcap( nvl(DSC_MEDICATION,'')) Medication,  initcap( nvl(DSC_ROUTE,'')) Route,DSC_REMARKS,DSN_UFRATE  "
            _Sql += " FROM HDFLOWSHEET "
            ' slno is an Integer, so the concatenated text can hold only an optional minus sign
            ' and digits.
            _Sql = _Sql & " Where DS_NO = " & slno & ""
            _OleDbCommand.CommandText = _Sql
            Using _OleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                FlowDt.Load(_OleDbDataReader)
            End Using
            _OleConn.Close()
            Return FlowDt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to GetHemoDialysisFlowSheetSingleRow  In DAL .", ex)
        Finally
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' No return type is declared, so the result is Object. Callers receive a DataTable, or Nothing
    ''' after a logged failure.
    ''' </summary>
    Public Function GetPatientDetails(ByVal PatNo As String, ByVal DialVisitNo As String)
        Dim _AppSettings As New AppSettings
        Dim OConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _DataTable As New DataTable
        Dim _Sql As String = ""
        Dim _TableName As String = ""
        Dim _modDate As String = ""
        Try

            OConnection.ConnectionString = _AppSettings.GetConnectionString()
            OConnection.Open()
            _OleDbCommand.Connection = OConnection
            ' The value from GetClinicalUser is written directly in front of OPPATIENTCONSULT, so
            ' it becomes a prefix of that table name. An empty value leaves the name unqualified.
            _modDate = _AppSettings.GetClinicalUser()
            _TableName = "SELECT P.*,B.SAC_ALIAS,T.DOC_NAME,OP.VSC_SLNO VSSLNO,OP.VSD_DATE VSDATE,DP.DO_CODE DoCode,DP.OPN_KEY opnKey,D.DV_SLNO"
            _TableName = _TableName + " FROM patient P,SALUTATION B, DIALYSISVISIT D,DIALYSIS_PRESCRIPTION DP,DOCTOR T," & _modDate & " OPPATIENTCONSULT OP"
            ' The two placeholders take PatNo and then DialVisitNo, in that order. The patient and
            ' the visit are each chosen by their own parameter and are not joined to each other in
            ' this WHERE clause.
            _Sql = _TableName + " WHERE P.PT_NO = ? and D.DV_SLNO=? "
            _OleDbCommand.Parameters.AddWithValue("?", If(PatNo, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(DialVisitNo, ""))
            ' The (+) markers make these outer joins, so the visit is still returned when it has
            ' no prescription, salutation or consult match. The doctor join is also marked, so a
            ' missing prescription doctor does not drop the visit.
            _Sql = _Sql + " AND DP.DP_SLNO(+)=D.DP_SLNO AND T.DO_CODE(+)=DP.DO_CODE AND P.SA_CODE=B.SA_CODE(+) "
            _Sql = _Sql + " AND OP.OPN_KEY(+) =DP.OPN_KEY"
            _OleDbCommand.CommandText = _Sql
            Using _OleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using

            Return _DataTable
        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            OConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Marks a visit as arrived, or, when Nextdate is given, only sets its next scheduled date. In
    ''' both cases it then confirms the matching booking and can flag it as an emergency. The result
    ''' is True when the visit update changed at least one row.
    ''' </summary>
    Public Function ChangeDialStatus(ByVal DialVisitNo As String, Optional ByVal Nextdate As Date = Nothing, Optional ByVal Pt_no As String = "", Optional EmergStatus As String = "N") As Boolean
        Dim _AppSettings As New AppSettings
        Dim OConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _IpNo As String = ""
        Dim _Sql As String = ""
        Dim _TableName As String = ""
        Try
            OConnection.ConnectionString = _AppSettings.GetConnectionString()
            OConnection.Open()
            _OleDbCommand.Connection = OConnection
            ' The admission number is looked up only when a patient number is supplied, and the
            ' lookup uses the session's HoCode. A Pt_no of Nothing fails on Trim and the method
            ' returns False.
            If Pt_no.Trim().Length > 0 Then
                _TableName = "select find_admit_ipno(?,?) as IP_NO from dual"
                _OleDbCommand.CommandText = _TableName
                _OleDbCommand.Parameters.AddWithValue("?", Pt_no)
                _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                If Not IsDBNull(_OleDbCommand.ExecuteScalar) Then
                    _IpNo = _OleDbCommand.ExecuteScalar
                Else
                    _IpNo = ""
                End If
                ' The lookup's parameters are cleared so that they do not shift the positional "?"
                ' values of the update that follows.
                _OleDbCommand.Parameters.Clear()
            End If
            ' An omitted Nextdate is Date's default, whose Ticks is 0, so that case takes the
            ' arrival branch.
            If Nextdate.Ticks > 0 Then
                _Sql = "UPDATE DIALYSISVISIT SET DVD_NEXTSCHDATE=to_date('" & Nextdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " ','dd/MM/yyyy') WHERE DV_SLNO=?"
            Else
                _Sql = "UPDATE DIALYSISVISIT SET DVC_STATUS='A',DVC_CONFIRM='Y' "
                If _IpNo.Trim().Length > 0 Then
                    _Sql = _Sql & " ,IP_NO=?"
                    ' IP_NO's "?" comes before DV_SLNO's in the SQL, so its parameter must be
                    ' added first. It is added only when a number was found.
                    _OleDbCommand.Parameters.AddWithValue("?", _IpNo.Trim)
                End If
                _Sql = _Sql & " WHERE DV_SLNO=?"
            End If
            _OleDbCommand.Parameters.AddWithValue("?", If(DialVisitNo, ""))
            _OleDbCommand.CommandText = _Sql
            ' ExecuteNonQuery returns a row count, and converting it to Boolean gives False for 0
            ' and True for any other count.
            Dim flag As Boolean = _OleDbCommand.ExecuteNonQuery
            _OleDbCommand.Parameters.Clear()
            ' The booking update runs after either branch, with the same visit number as its only
            ' parameter.
            _Sql = "UPDATE DIALYSISBOOKING SET  DBC_MARK='Y',DBC_CONFIRM='Y',DBC_CONFIRMREMARKS='Confrimed At The Time Of Arrival' , DBD_ARRIVEDTIME=sysdate"
            _Sql = _Sql & " WHERE DV_SLNO=?"
            _OleDbCommand.Parameters.AddWithValue("?", If(DialVisitNo, ""))
            _OleDbCommand.CommandText = _Sql
            _OleDbCommand.ExecuteNonQuery()
            ' The parameters are not cleared before this statement, so its single "?" reuses the
            ' visit number added above.
            If EmergStatus.Trim = "Y" Then
                _Sql = "UPDATE DIALYSISBOOKING SET DBC_EMERGENCYMARK='Y'"
                _Sql = _Sql & " WHERE DV_SLNO=?"
                _OleDbCommand.CommandText = _Sql
                _OleDbCommand.ExecuteNonQuery()
            End If

            Return flag
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' No transaction wraps these statements. A failure after the first update leaves the
            ' earlier updates applied, yet the method still returns False.
            Return False
        Finally
            _OleDbCommand.Dispose()
            OConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sets the pending-test flag of one visit and returns True when at least one row was updated.
    ''' It returns False when no row matched or after a logged failure.
    ''' </summary>
    Public Function ChangePendingStatus(ByVal DialvisitNo As String, ByVal pendstatus As String) As Boolean
        Dim _AppSettings As New AppSettings
        Dim OConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _Sql As String = ""
        Try

            OConnection.ConnectionString = _AppSettings.GetConnectionString()
            OConnection.Open()
            _OleDbCommand.Connection = OConnection

            _Sql = "UPDATE DIALYSISVISIT SET DVC_PENDTEST=? WHERE DV_SLNO=?"
            ' The value is bound first because DVC_PENDTEST's "?" comes before DV_SLNO's in the
            ' statement.
            _OleDbCommand.Parameters.AddWithValue("?", If(pendstatus, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(DialvisitNo, ""))
            _OleDbCommand.CommandText = _Sql
            Dim flag As Boolean = _OleDbCommand.ExecuteNonQuery

            Return flag
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            OConnection.Dispose()
        End Try
    End Function

End Class
