' Saves and loads the MRD settings kept in OPPARAM, opparam_multi and the clinicalparam table, and
' keeps the list of doctors marked against an outlet in DROUTLET. Each public method opens its own
' OleDb connection from the connection string that AppSettings supplies and disposes the command
' and connection in Finally, so calls share no state beyond the web session. Rows are scoped by
' the session's hoCode value, so every method needs a live HttpContext with that key set. Write
' methods run in one transaction and roll back, log and rethrow a wrapped exception on failure;
' read methods log and return Nothing or False instead.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web.HttpContext
Imports System.Data.SqlClient
Imports System.Data.OleDb
Public Class MRDSettingsDAL

    ''' <summary>
    ''' Writes the settings in three steps inside one transaction: the single OPPARAM row keyed
    ''' 'OP', the opparam_multi row for the session hoCode, and the clinicalparam row for that
    ''' hoCode. Returns True only after all three succeed, otherwise throws.
    ''' </summary>
    Public Function MrdSettingsSave(_MrdSettings As MRDSettingsDto) As Boolean

        Dim M_Appsetting As AppSettings = New AppSettings

        Dim DbConnPMS As OleDbConnection = New OleDbConnection
        Dim _dbcommand As OleDbCommand = New OleDbCommand
        Dim _Tran As OleDbTransaction
        Dim Sqlstmt As String = ""
        Dim _Ret As Integer
        Dim Clinicaluser As String = ""
        Dim RowCount As Integer = 0
        Try

            Clinicaluser = M_Appsetting.GetClinicalUser
            DbConnPMS.ConnectionString = M_Appsetting.GetConnectionString()
            DbConnPMS.Open()
            _dbcommand.Connection = DbConnPMS
            _Tran = DbConnPMS.BeginTransaction()
            _dbcommand.Transaction = _Tran
            ' OPPARAM is only updated, never inserted, so if no 'OP' row exists the flags below
            ' are not stored at all and the method still goes on to the later steps.
            Sqlstmt = " SELECT COUNT(OPC_PRKEY) FROM OPPARAM WHERE OPC_PRKEY = 'OP' "
            _dbcommand.CommandText = Sqlstmt
            RowCount = _dbcommand.ExecuteScalar()
            If RowCount <> 0 Then
                Sqlstmt = " UPDATE OPPARAM SET   "
                ' Booleans are stored as 'Y' or 'N'; GetMRDSettngs maps them back by comparing
                ' with "Y", reading a null column as 'N'.
                Sqlstmt += " OPC_AUTOCHAROUT = '" & IIf(_MrdSettings.AutoChartout = True, "Y", "N") & "' ,  "
                Sqlstmt += " OPC_DIRECTCHARTOUTAPPR='" & IIf(_MrdSettings.chartApprovalRights = True, "Y", "N") & "' ,"
                Sqlstmt += " OPC_DispServnoChartout='" & IIf(_MrdSettings.ServiceNumberRights = True, "Y", "N") & "' ,"
                Sqlstmt += " OPC_DISPMRDSERNO='" & IIf(_MrdSettings.MrdNoRights = True, "Y", "N") & "',"
                ' ChartListCount goes in as a quoted literal, while AutoRefreshValue two lines
                ' below goes in unquoted, so it must render as a number.
                Sqlstmt += " OPN_CHARTLISTCOUNT='" & _MrdSettings.ChartListCount & "',"
                Sqlstmt += " OPC_CHARTOUTAUTOREFRESH='" & IIf(_MrdSettings.AutoRefreshCheck = True, "Y", "N") & "' ,"
                Sqlstmt += " OPC_CHARTOUTAUTOREFRESHDUR=" & _MrdSettings.AutoRefreshValue & ", "
                Sqlstmt += " OPC_LASTVSTDATEINCHARTOUT='" & IIf(_MrdSettings.LastVisitWiseRights = True, "Y", "N") & "' ,"
                Sqlstmt += " OPC_DIRECTCHARTOUTMRD='" & IIf(_MrdSettings.DirectChartIssueOnly = True, "Y", "N") & "' "
                Sqlstmt += " WHERE OPC_PRKEY = 'OP'  "
                _dbcommand.CommandText = Sqlstmt
                _dbcommand.ExecuteNonQuery()

            End If

            '******************code added for opvisithoverwise Appointreq.noappoitmentvist*****************

            Sqlstmt = " SELECT COUNT(MH_CODE)  FROM opparam_multi WHERE MH_CODE=? "

            _dbcommand.CommandText = Sqlstmt
            ' OleDb binds '?' markers by position, not by name, so the parameter list is cleared
            ' before each statement and values are added in the order the markers appear in the
            ' text.
            _dbcommand.Parameters.Clear()
            _dbcommand.Parameters.AddWithValue("?", Convert.ToString(Current.Session("hoCode")))
            RowCount = _dbcommand.ExecuteScalar()
            If RowCount <> 0 Then

                Sqlstmt = "   UPDATE  opparam_multi SET"
                Sqlstmt += " opc_Mrdopcncode =?,"

                Sqlstmt += " opc_lastconsultEmr = '" & IIf(_MrdSettings.LastEMRConsultation = True, "Y", "N") & "' "

                Sqlstmt += "  WHERE MH_CODE = ?  "
                _dbcommand.CommandText = Sqlstmt
                _dbcommand.Parameters.Clear()
                ' A null OpVisitCounter is stored as an empty string; the first value binds to
                ' opc_Mrdopcncode and the second to the WHERE clause.
                _dbcommand.Parameters.AddWithValue("?", If(_MrdSettings.OpVisitCounter, ""))
                _dbcommand.Parameters.AddWithValue("?", Convert.ToString(Current.Session("hoCode")))
                _dbcommand.ExecuteNonQuery()

            End If

            ' The clinicalparam row is upserted: updated if a row for this hoCode exists, inserted
            ' otherwise. The prefix from GetClinicalUser is placed in front of the table name.
            Sqlstmt = " SELECT COUNT(*) " + _
                              " FROM " & Clinicaluser & " CLINICALPARAM" + _
                              " WHERE MH_CODE=? "
            _dbcommand.CommandText = Sqlstmt
            _dbcommand.Parameters.Clear()
            _dbcommand.Parameters.AddWithValue("?", Convert.ToString(Current.Session("hoCode")))
            RowCount = _dbcommand.ExecuteScalar()
            If RowCount <> 0 Then
                Sqlstmt = "   UPDATE  " & Clinicaluser & " clinicalparam "
                Sqlstmt += "   SET DISEASEANALYSISPATH = ?, "
                Sqlstmt += "   MRD_BLOCKDATA = " & _MrdSettings.MRDBlock & ", "
                Sqlstmt += "  MRD_VIEWDATA = " & _MrdSettings.MRDView & " "
                Sqlstmt += "  WHERE MH_CODE = ?  "
                _dbcommand.CommandText = Sqlstmt
                _dbcommand.Parameters.Clear()
                ' A null AnalysisPath makes Trim throw, which lands in the Catch and rolls back
                ' every earlier step of this save.
                _dbcommand.Parameters.AddWithValue("?", _MrdSettings.AnalysisPath.Trim())
                _dbcommand.Parameters.AddWithValue("?", Convert.ToString(Current.Session("hoCode")))
                _dbcommand.ExecuteNonQuery()
            Else
                Sqlstmt = "INSERT INTO " & Clinicaluser & " clinicalparam "
                Sqlstmt = Sqlstmt & "   (MRD_BLOCKDATA,MRD_VIEWDATA,DISEASEANALYSISPATH,MH_CODE) "
                ' MRDBlock and MRDView are written into the text as literals, while the path and
                ' hoCode stay bound parameters, in the same order as the column list.
                Sqlstmt = Sqlstmt & "   VALUES( " & _MrdSettings.MRDBlock & ","
                Sqlstmt = Sqlstmt & "   " & _MrdSettings.MRDView & ","
                Sqlstmt = Sqlstmt & "    ?,"
                Sqlstmt = Sqlstmt & "     ?) "
                _dbcommand.CommandText = Sqlstmt
                _dbcommand.Parameters.Clear()
                _dbcommand.Parameters.AddWithValue("?", _MrdSettings.AnalysisPath.Trim())
                _dbcommand.Parameters.AddWithValue("?", Convert.ToString(Current.Session("hoCode")))
                _dbcommand.ExecuteNonQuery()
            End If

            ' Committing only here means a failure in any step undoes the OPPARAM and
            ' opparam_multi updates made before it.
            _Tran.Commit()
            DbConnPMS.Close()
            Return True

        Catch ex As Exception
            If _Tran IsNot Nothing Then
                If _Tran IsNot Nothing Then _Tran.Rollback()
            End If
            ' The log line is built from the current method and type names plus the request's
            ' RawUrl, so it also needs an active request.
            M_Appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException for callers.
            Throw New Exception("Failed to Save MrdSettings", ex)
        Finally
            _dbcommand.Dispose()
            DbConnPMS.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Builds one MRDSettingsDto from two reads: the VW_OPPARAM row for the session hoCode, then
    ''' the clinicalparam row for the same hoCode. Fields whose rows are missing keep the DTO's
    ''' default values.
    ''' </summary>
    Public Function GetMRDSettngs() As MRDSettingsDto

        Dim M_Appsetting As AppSettings = New AppSettings

        Dim DbConnPMS As OleDbConnection = New OleDbConnection
        Dim _dbcommand As OleDbCommand = New OleDbCommand

        Dim Sqlstmt As String = ""
        Dim MrdSettings As MRDSettingsDto = New MRDSettingsDto
        Dim _Clinicaluser As String = ""
        Dim _Clinicalquery As String = ""
        Dim dt As DataTable = New DataTable
        Try

            _Clinicaluser = M_Appsetting.GetClinicalUser
            DbConnPMS.ConnectionString = M_Appsetting.GetConnectionString()
            DbConnPMS.Open()
            _dbcommand.Connection = DbConnPMS


            ' Each NVL supplies a default ('N' or 0) so the reader never returns DBNull for these
            ' columns and the "Y" comparisons below stay valid.
            Sqlstmt = " SELECT  NVL(OPC_AUTOCHAROUT,'N') OPC_AUTOCHAROUT, NVL(opc_DirectChartOutAppr,'N') CHARTOUTRIGHTS,NVL(OPC_DispServnoChartout,'N') SERVICENORIGHTS, "
            Sqlstmt &= "NVL(OPC_DISPMRDSERNO,'N') MRDNORIGHTS,NVL(OPN_CHARTLISTCOUNT,0) OPN_CHARTLISTCOUNT ,NVL(OPC_CHARTOUTAUTOREFRESH,'N') CHARTOUTAUTOREFRESH,"
            Sqlstmt &= " NVL(OPC_CHARTOUTAUTOREFRESHDUR,0) CHARTOUTAUTOREFRESHDUR,NVL(OPC_LASTVSTDATEINCHARTOUT,'N') OPC_LASTVSTDATEINCHARTOUT,"
            Sqlstmt &= " NVL(OPC_DIRECTCHARTOUTMRD,'N') OPC_DIRECTCHARTOUTMRD,nvl(opc_Mrdopcncode,0) opc_Mrdopcncode, nvl(opc_lastconsultEmr,'N') opc_lastconsultEmr  "
            Sqlstmt &= " FROM VW_OPPARAM where MH_CODE=?"

            _dbcommand.CommandText = Sqlstmt
            _dbcommand.Parameters.Clear()
            _dbcommand.Parameters.AddWithValue("?", Convert.ToString(Current.Session("HoCode")))
            Using DrReadeR As OleDbDataReader = _dbcommand.ExecuteReader()
                ' If the view returns more than one row for this hoCode, the last row read wins;
                ' with no rows the DTO keeps its defaults.
                While DrReadeR.Read()


                    MrdSettings.AutoChartout = IIf(DrReadeR.Item("OPC_AUTOCHAROUT") = "Y", True, False)
                    MrdSettings.chartApprovalRights = IIf(DrReadeR.Item("CHARTOUTRIGHTS") = "Y", True, False)
                    MrdSettings.ServiceNumberRights = IIf(DrReadeR.Item("SERVICENORIGHTS") = "Y", True, False)
                    MrdSettings.MrdNoRights = IIf(DrReadeR.Item("MRDNORIGHTS") = "Y", True, False)
                    MrdSettings.ChartListCount = DrReadeR.Item("OPN_CHARTLISTCOUNT")
                    MrdSettings.AutoRefreshCheck = IIf(DrReadeR.Item("CHARTOUTAUTOREFRESH") = "Y", True, False)
                    MrdSettings.AutoRefreshValue = DrReadeR.Item("CHARTOUTAUTOREFRESHDUR")
                    MrdSettings.LastVisitWiseRights = IIf(DrReadeR.Item("OPC_LASTVSTDATEINCHARTOUT") = "Y", True, False)
                    MrdSettings.DirectChartIssueOnly = IIf(DrReadeR.Item("OPC_DIRECTCHARTOUTMRD") = "Y", True, False)
                    ' The NVL in the query already turns a null opc_Mrdopcncode into 0, so the
                    ' counter arrives as "0" rather than empty; the IsDBNull check only guards a
                    ' null that gets past it.
                    MrdSettings.OpVisitCounter = IIf((IsDBNull(DrReadeR.Item("opc_Mrdopcncode"))), "", DrReadeR.Item("opc_Mrdopcncode")).ToString()
                    MrdSettings.LastEMRConsultation = IIf(DrReadeR.Item("opc_lastconsultEmr") = "Y", True, False)
                End While
            End Using

            Sqlstmt = " SELECT nvl(MRD_BLOCKDATA,0) MRD_BLOCKDATA,nvl(MRD_VIEWDATA,0) MRD_VIEWDATA, "
            Sqlstmt &= " DISEASEANALYSISPATH "
            Sqlstmt &= " FROM " & _Clinicaluser & " clinicalparam WHERE mh_code=? "
            _dbcommand.CommandText = Sqlstmt
            _dbcommand.Parameters.Clear()
            _dbcommand.Parameters.AddWithValue("?", Convert.ToString(Current.Session("hoCode")))
            Using oReader As OleDbDataReader = _dbcommand.ExecuteReader()
                ' Loading into a DataTable closes the reader before the rows are used, leaving the
                ' connection free.
                dt.Load(oReader)
            End Using


            ' As with the first query, the last row wins; DISEASEANALYSISPATH has no NVL in SQL,
            ' so its null is turned into an empty string here.
            For Each dr As DataRow In dt.Rows
                MrdSettings.MRDBlock = dr("MRD_BLOCKDATA")
                MrdSettings.MRDView = dr("MRD_VIEWDATA")
                MrdSettings.AnalysisPath = IIf((IsDBNull(dr("DISEASEANALYSISPATH"))), "", dr("DISEASEANALYSISPATH")).ToString()
            Next

            DbConnPMS.Close()
            Return MrdSettings


        Catch ex As Exception
            M_Appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Callers get Nothing on any failure and must check for it before reading settings.
            Return Nothing
        Finally
            _dbcommand.Dispose()
            DbConnPMS.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns DO_CODE, DOC_NAME and a constant Saved column of 'Y' for every doctor linked to the
    ''' outlet under the session hoCode, sorted by name. Returns Nothing on error.
    ''' </summary>
    Public Function GetOutletMarkedDoctors(ByVal OutletCode As String, Optional Filter As String = "") As DataTable
        Dim M_Appsetting As AppSettings = New AppSettings
        Dim DbConnPMS As OleDbConnection = New OleDbConnection
        Dim _dbcommand As OleDbCommand = New OleDbCommand
        Dim DrReadeR As OleDbDataReader
        Dim Sqlstmt As String = ""
        Dim _Clinicaluser As String = ""
        Dim _Filter As String = ""
        Dim dt As DataTable = New DataTable
        Try
            _Clinicaluser = M_Appsetting.GetClinicalUser
            DbConnPMS.ConnectionString = M_Appsetting.GetConnectionString()
            DbConnPMS.Open()
            _dbcommand.Connection = DbConnPMS

            Sqlstmt = "SELECT DROUTLET.DO_CODE,DOCTOR.DOC_NAME,'Y' Saved FROM DROUTLET,DOCTOR "
            Sqlstmt = Sqlstmt & "   WHERE DROUTLET.OU_CODE=? AND DOC_MHCODE=?"
            _dbcommand.Parameters.Clear()
            ' Parameters are added before the text is finished; this works because the join
            ' condition added next has no marker, so the values still line up with the '?' order:
            ' outlet, hoCode, then the optional filter.
            _dbcommand.Parameters.AddWithValue("?", If(OutletCode, ""))
            _dbcommand.Parameters.AddWithValue("?", Convert.ToString(Current.Session("HOCODE")))
            Sqlstmt = Sqlstmt & "   AND DROUTLET.DO_CODE=DOCTOR.DO_CODE  "
            If Not Filter = "" Then
                Sqlstmt = Sqlstmt & "   AND DOCTOR.DOC_NAME like ?  "
                ' The filter is upper-cased and wrapped in wildcards, e.g. "smi" becomes "%SMI%".
                ' It matches against DOC_NAME exactly as stored, so names kept in mixed case may
                ' not match.
                _dbcommand.Parameters.AddWithValue("?", "%" & (Filter.ToUpper) & "%")
            End If
            Sqlstmt = Sqlstmt & "   ORDER BY DOC_NAME "

            _dbcommand.CommandText = Sqlstmt
            Using oReader As OleDbDataReader = _dbcommand.ExecuteReader()
                dt.Load(oReader)
            End Using

            Return dt

        Catch ex As Exception
            M_Appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            _dbcommand.Dispose()
            DbConnPMS.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the outlet's doctor list for the session hoCode: it deletes all existing DROUTLET
    ''' rows for the outlet, then inserts one numbered row for each entry not flagged IsRemoved, all
    ''' in one transaction.
    ''' </summary>
    Public Function SaveOutletDoctorMarking(ByVal OutLetCode As String, Optional ByVal DoctorMarkDto As List(Of DoctorMarkingDto) = Nothing) As Boolean
        Dim M_Appsetting As AppSettings = New AppSettings
        Dim DbConnPMS As OleDbConnection = New OleDbConnection
        Dim _dbcommand As OleDbCommand = New OleDbCommand
        Dim _Tran As OleDbTransaction
        Dim Sqlstmt As String = ""
        Dim _Ret As Integer
        Dim Clinicaluser As String = ""
        Dim _MaxCurrncy As Integer
        Try
            Clinicaluser = M_Appsetting.GetClinicalUser
            DbConnPMS.ConnectionString = M_Appsetting.GetConnectionString()
            DbConnPMS.Open()
            _dbcommand.Connection = DbConnPMS
            _Tran = DbConnPMS.BeginTransaction()
            _dbcommand.Transaction = _Tran

            ' An empty outlet code skips all work and just commits; a null one throws on Length
            ' and is rolled back and rethrown.
            If ((OutLetCode.Length > 0)) Then
                ' The exclusive lock is held until commit or rollback, so no other session can
                ' change DROUTLET between reading the highest serial and inserting the new ones.
                Sqlstmt = "LOCK TABLE DROUTLET IN EXCLUSIVE MODE"
                _dbcommand.CommandText = Sqlstmt
                _dbcommand.ExecuteNonQuery()
                ' New serials continue from the current table-wide maximum, e.g. with a maximum of
                ' 41 the first kept doctor gets 42 and the next 43; an empty table starts at 1.
                Sqlstmt = "select nvl(max(don_slno),0) slno from droutlet"
                _dbcommand.CommandText = Sqlstmt
                _MaxCurrncy = _dbcommand.ExecuteScalar()


                ' Rows are deleted first and rebuilt from the list, so entries left out of
                ' DoctorMarkDto are dropped from the outlet.
                Sqlstmt = "DELETE FROM DROUTLET WHERE OU_CODE=?"
                Sqlstmt = Sqlstmt & " AND DOC_MHCODE=?"
                _dbcommand.CommandText = Sqlstmt
                _dbcommand.Parameters.Clear()
                _dbcommand.Parameters.AddWithValue("?", OutLetCode)
                _dbcommand.Parameters.AddWithValue("?", Convert.ToString(Current.Session("HOCODE")))
                _dbcommand.ExecuteNonQuery()

                ' If DoctorMarkDto is left as its default Nothing, the loop throws and the
                ' rollback restores the rows just deleted.
                For Each DoctorMarking In DoctorMarkDto
                    Dim _DoctorMarking As DoctorMarkingDto = DoctorMarking
                    If _DoctorMarking.IsRemoved = False Then
                        _MaxCurrncy = _MaxCurrncy + 1
                        Sqlstmt = "  INSERT INTO DROUTLET (DON_SLNO, OU_CODE, DO_CODE,US_CODE, DOD_EDTDATE,DOC_MHCODE)"
                        ' The edit date comes from the database's sysdate, not the web server's
                        ' clock.
                        Sqlstmt = Sqlstmt & " VALUES ( ?,?,?,?,sysdate,?"
                        Sqlstmt = Sqlstmt & " )"

                        _dbcommand.CommandText = Sqlstmt
                        _dbcommand.Parameters.Clear()
                        ' Values follow the column list order: serial, outlet, doctor code (empty
                        ' if null), session user code and hoCode; the edit date has no marker.
                        _dbcommand.Parameters.AddWithValue("?", _MaxCurrncy)
                        _dbcommand.Parameters.AddWithValue("?", OutLetCode)
                        _dbcommand.Parameters.AddWithValue("?", If(_DoctorMarking.DoCode, ""))
                        _dbcommand.Parameters.AddWithValue("?", Convert.ToString(Current.Session("USERCODE")))
                        _dbcommand.Parameters.AddWithValue("?", Convert.ToString(Current.Session("HOCODE")))
                        _dbcommand.ExecuteNonQuery()
                    End If

                    _DoctorMarking = Nothing
                Next
            End If

            _Tran.Commit()
            DbConnPMS.Close()
            Return True

        Catch ex As Exception
            If _Tran IsNot Nothing Then
                If _Tran IsNot Nothing Then _Tran.Rollback()
            End If
            M_Appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save OutletDoctorMarking", ex)
        Finally
            _dbcommand.Dispose()
            DbConnPMS.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the doctor appears in DROUTLET for any outlet under the session hoCode.
    ''' Errors are logged and reported as False, the same as "not mapped".
    ''' </summary>
    Public Function CheckDoctorMapping(Docode As String) As Boolean
        Dim M_Appsetting As AppSettings = New AppSettings
        Dim DbConnPMS As OleDbConnection = New OleDbConnection
        Dim _dbcommand As OleDbCommand = New OleDbCommand
        Dim _Tran As OleDbTransaction
        Dim Sqlstmt As String = ""
        Dim _Ret As Integer
        Dim Clinicaluser As String = ""
        Dim _Count As Integer = 0
        Try
            Clinicaluser = M_Appsetting.GetClinicalUser
            DbConnPMS.ConnectionString = M_Appsetting.GetConnectionString()
            DbConnPMS.Open()
            _dbcommand.Connection = DbConnPMS

            Sqlstmt = "SELECT COUNT(*) FROM DROUTLET WHERE DO_CODE=? and DOC_MHCODE=?"

            _dbcommand.CommandText = Sqlstmt
            _dbcommand.Parameters.Clear()
            _dbcommand.Parameters.AddWithValue("?", If(Docode, ""))
            _dbcommand.Parameters.AddWithValue("?", Convert.ToString(Current.Session("HoCode")))
            ' COUNT(*) always returns one row, so the scalar is a number even when nothing
            ' matches.
            _Count = _dbcommand.ExecuteScalar()

            If _Count > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            M_Appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            _dbcommand.Dispose()
            DbConnPMS.Dispose()
        End Try
    End Function
End Class
