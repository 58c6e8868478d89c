' Lists patients whose paper charts have been sent out but not yet returned, and records their
' return. GetPendingChartinList builds an Oracle query over CHARTOUT and related tables.
' SaveChartIn writes one CHARTIN row per selected chart and stamps the matching CHARTOUT row
' inside a single transaction. Before that, it calls CheckChartIn, which may add a CHARTMOVEMENT
' row of type 'M' on its own connection and transaction, numbered by GetSLNO. Every OleDb
' statement uses positional "?" markers, so parameters must be added in the same order the markers
' appear in the final SQL text.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Public Class MRDChartInListDAL

#Region "Get"

    ''' <summary>
    ''' Returns open chart-outs (CHD_IN still null) whose CHD_OUT falls in the date range. Results
    ''' are numbered oldest first and optionally trimmed to the first count rows. Returns Nothing if
    ''' anything fails, so callers must check for that before using the table.
    ''' </summary>
    Public Function GetPendingChartinList(ChoutdateFrom As DateTime, ChoutdateTo As DateTime, Optional _mhCode As String = "", Optional count As Integer = 0, Optional vsttype As String = "") As DataTable
        Dim _appSettings = New AppSettings
        Dim _con = New OleDbConnection
        Dim _cmd = New OleDbCommand
        Dim _dt = New DataTable
        Dim _qry = ""
        Dim _hospId As String = ""
        Try
            _hospId = _appSettings.GetClinicalUser()
            _con.ConnectionString = _appSettings.GetConnectionString
            _con.Open()
            _cmd.Connection = _con
            ' row_number over "partition by 1" puts every row in one partition, so RNumber runs 1,
            ' 2, 3 and so on across the whole result in CHD_OUT order.
            _qry = " SELECT * from (select row_number () over (partition by 1 Order By (CHD_OUT)) RNumber ,to_char(CHD_OUT,'dd/mm/yyyy hh:mi:ss AM') CHD_OUT, "
            ' Request-type rows ('R') get an empty doctor name; every other type gets "Dr."
            ' followed by the doctor's name in initial capitals.
            _qry += "                decode( chc_type,'R' ,'', 'Dr.' || INITCAP (doc_name) ) doc_name, "
            _qry += "                 chartout.VSC_SLNO, "
            _qry += "                 chartout.PT_NO, "
            _qry += "                 chartout.do_code,chartout.CMC_CHECKINSLNO, "
            _qry += "                 CHD_IN, "
            _qry += "                 chc_type, "
            _qry += "                 DECODE (chc_type, "
            _qry += "                         'V', 'Visit', "
            _qry += "                         'N', 'New Registration', "
            _qry += "                         'A', 'Appointment', "
            _qry += "                         'I', 'IP', "
            _qry += "                         'R', 'Request', "
            _qry += "                         '') "
            _qry += "                    CType, "
            _qry += "                 INITCAP ( "
            ' A salutation alias without a dot gets one appended, so an alias of Mr becomes Mr.
            ' before the patient name; the whole string is then INITCAP-ed.
            _qry += "                    DECODE (INSTR (SAC_ALIAS, '.'), "
            _qry += "                            0, sac_alias || '.', "
            _qry += "                            sac_alias) "
            _qry += "                    || Ptc_ptname) "
            _qry += "                    ptName, "
            _qry += "                 DECODE (PTC_SEX,  'M', 'Male',  'F', 'Female',  'T','Transgender','O','Other') ptSex, "
            ' Each age part is emitted only when non-zero, e.g. 5 years, 0 months, 3 days gives
            ' "5Y 3D ".
            _qry += "                    DECODE (NVL (PTN_YEARAGE, 0), 0, '', PTN_YEARAGE || 'Y ') "
            _qry += "                 || DECODE (NVL (PTN_MONTHAGE, 0), 0, '', PTN_MONTHAGE || 'M ') "
            _qry += "                 || DECODE (NVL (PTN_DAYAGE, 0), 0, '', PTN_DAYAGE || 'D ') "
            _qry += "                    AS ptAge, PATIENT.PTC_MRDSERNO,oprack.rkc_desc "
            _qry += "            FROM chartout, "
            _qry += "                 patient, "
            _qry += "                 salutation, "
            _qry += "                 doctor,OPRACK "
            _qry += "           WHERE     patient.pt_no = chartout.pt_no "
            _qry += "                 AND patient.sa_code = salutation.sa_code "
            ' The (+) outer joins keep chart-outs that have no doctor or no rack; those columns
            ' come back null.
            _qry += "                 AND chartout.do_code = doctor.do_code(+) "
            _qry += "                 AND chartout.chd_in IS NULL "
            _qry += "                 AND patient.rk_code= oprack.rk_code(+) "
            ' Excludes patients with an undischarged admission (ipd_disc null) in the session
            ' hospital, since their charts are not pending return.
            _qry += "                 AND chartout.pt_no NOT IN (SELECT pt_no "
            _qry += "                                              FROM ipadmiss "
            _qry = _qry + "                                             WHERE ipadmiss.pt_no = chartout.pt_no and  ipd_disc IS NULL and ipadmiss.Ipc_mhcode=?) "
            ' This value binds to the subquery's marker, which is the first "?" in the text, so it
            ' must be added before the date parameters.
            _cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            _qry += "         AND chartout.CHD_OUT BETWEEN to_date(?, 'dd/MM/yyyy hh24:mi:ss') AND to_date(?, 'dd/MM/yyyy hh24:mi:ss')"
            ' Only the date part of each argument is used. The range runs from midnight of the
            ' from-date to 23:59:59 of the to-date, so the whole of both days is included.
            _cmd.Parameters.AddWithValue("?", Format(ChoutdateFrom, "dd/MM/yyyy") & " 00:00:00")
            _cmd.Parameters.AddWithValue("?", Format(ChoutdateTo, "dd/MM/yyyy") & " 23:59:59")

            ' Filters by hospital only when a code is supplied. Its parameter is added after the
            ' dates to match the marker order.
            If (Not String.IsNullOrEmpty(_mhCode)) Then
                _qry += "         AND chc_mhcode = ? "
                _cmd.Parameters.AddWithValue("?", _mhCode)
            End If
            ' "I" keeps in-patient charts, "O" keeps visits and new registrations, and any other
            ' value applies no type filter.
            If vsttype = "I" Then
                _qry += "         AND chc_type = '" & vsttype & "' "
            ElseIf (vsttype = "O") Then
                _qry += "         AND  chc_type IN ('V','N') "
            End If
            _qry += ")"
            ' The row limit is applied outside the subquery, after numbering, so it keeps the
            ' count oldest chart-outs; zero or a negative count returns all rows.
            If count > 0 Then
                _qry += "     where  RNumber <= '" & count & "' "
            End If
            _cmd.CommandText = _qry
            ' DataTable.Load reads every row before the reader is disposed, so closing the
            ' connection afterwards is safe for the returned table.
            Using _dr As OleDbDataReader = _cmd.ExecuteReader
                _dt.Load(_dr)
            End Using
            _con.Close()
            Return _dt
        Catch ex As Exception
            ' The failure is logged with the method name and request URL, and the caller gets
            ' Nothing instead of an exception.
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _con.Dispose()
        End Try
    End Function

#End Region

#Region "Save"

    ''' <summary>
    ''' Marks each chart in the list as returned. It returns True after the transaction commits and
    ''' False if CheckChartIn fails for any item. Other errors are rolled back, logged and rethrown
    ''' wrapped in a new exception.
    ''' </summary>
    Public Function SaveChartIn(_ChartinDtoList As List(Of MRDChartInListDto), _userode As String, Optional _mhCode As String = "") As Boolean
        Dim _appSettings As New AppSettings
        Dim _con As New OleDbConnection()
        Dim _cmd As New OleDbCommand()
        Dim _trans As OleDbTransaction
        Dim _curDate As DateTime
        Dim _qry As String = ""
        Dim _qry1 As String = ""
        Dim ipno As String = ""
        Dim vscslno As String = ""
        Dim _result As Boolean
        Dim _sAdd As String
        Dim ChInslno As Integer = 1
        Dim cmvstsno As String = ""
        Dim cmctype As String = ""
        Dim cmtyp As String = ""
        Dim reqoucode As String = ""
        Dim _ptno As String
        Try
            _con.ConnectionString = _appSettings.GetConnectionString
            _con.Open()
            _cmd.Connection = _con
            ' Serial numbers restart each day. If no CHARTIN row exists since midnight, NVL yields
            ' 1 and the first new row gets 2; if today's maximum is 7, the rows get 8, 9 and so
            ' on.
            _qry1 = "select NVL(max(chc_slno),1) chcslno from chartin where chd_date >=trunc( sysdate)"
            _cmd.CommandText = _qry1
            Using _dr As OleDbDataReader = _cmd.ExecuteReader
                While (_dr.Read())
                    ' The aggregate returns one row, so the loop runs once and leaves the next
                    ' free serial.
                    ChInslno = _dr(0) + 1
                End While
            End Using
            ' The serial is read before the transaction begins, on the same connection.
            _trans = _con.BeginTransaction()
            _cmd.Transaction = _trans
            For Each obj As MRDChartInListDto In _ChartinDtoList
                With obj
                    ' Only items carrying a check-in serial go through CheckChartIn. It commits
                    ' its movement row on its own connection, so a later rollback here does not
                    ' undo it.
                    If Not (obj.chkinslno = "") Then
                        If CheckChartIn(obj.chkinslno, obj.PatientNo) Then
                        Else
                            Return False
                        End If
                    End If
                    ' One timestamp per item is shared by the CHARTIN insert and the CHARTOUT
                    ' update, so both record the same return time.
                    _curDate = DateTime.Now
                    _qry = "INSERT INTO CHARTIN (CHD_DATE,CHC_SLNO,PT_NO,US_CODE,CHC_MHCODE) VALUES (to_date(?,'dd/MM/yyyy hh24:mi:ss'), ?, ?,  ?, ? )"
                    _cmd.CommandText = _qry
                    _cmd.Parameters.Clear()
                    _cmd.Parameters.AddWithValue("?", Format(_curDate, "dd/MM/yyyy HH:mm:ss"))
                    ' The same serial is written to CHARTIN and to the CHARTOUT row's CHC_SLNO,
                    ' which links the two records.
                    _cmd.Parameters.AddWithValue("?", ChInslno)
                    _cmd.Parameters.AddWithValue("?", TextOrEmpty(.PatientNo))
                    _cmd.Parameters.AddWithValue("?", TextOrEmpty(_userode))
                    _cmd.Parameters.AddWithValue("?", TextOrEmpty(_mhCode))
                    _cmd.ExecuteNonQuery()
                    ' Matches the chart-out row by its out time to the second plus visit, type,
                    ' patient, doctor and hospital. It changes only rows still open (CHD_IN and
                    ' CHC_SLNO both null), so a row already returned is not overwritten. If
                    ' nothing matches, the statement updates zero rows and the loop goes on.
                    _qry1 = "UPDATE CHARTOUT SET CHD_IN = to_date(?,'dd/MM/yyyy hh24:mi:ss'), CHC_SLNO = ?, US_CODE = ? WHERE CHD_OUT =  to_date(?,'dd/MM/yyyy hh24:mi:ss') AND VSC_SLNO = ? AND CHC_TYPE = ? AND PT_NO = ? AND DO_CODE = ? AND CHC_MHCODE = ? And CHD_IN IS NULL AND CHC_SLNO IS NULL  "
                    _cmd.CommandText = _qry1
                    _cmd.Parameters.Clear()
                    _cmd.Parameters.AddWithValue("?", Format(_curDate, "dd/MM/yyyy HH:mm:ss"))
                    _cmd.Parameters.AddWithValue("?", ChInslno)
                    _cmd.Parameters.AddWithValue("?", TextOrEmpty(_userode))
                    ' ChartOutDate must carry the same seconds as the stored CHD_OUT, or the WHERE
                    ' clause finds no row.
                    _cmd.Parameters.AddWithValue("?", Format(.ChartOutDate, "dd/MM/yyyy HH:mm:ss"))
                    _cmd.Parameters.AddWithValue("?", TextOrEmpty(.Vscslno))
                    _cmd.Parameters.AddWithValue("?", TextOrEmpty(.ChType))
                    _cmd.Parameters.AddWithValue("?", TextOrEmpty(.PatientNo))
                    _cmd.Parameters.AddWithValue("?", TextOrEmpty(.Do_Code))
                    _cmd.Parameters.AddWithValue("?", TextOrEmpty(_mhCode))
                    _cmd.ExecuteNonQuery()
                    ' Advances the serial so each chart in the batch gets a distinct number.
                    ChInslno = ChInslno + 1
                End With
            Next
            _trans.Commit()
            _con.Close()
            _result = True
        Catch ex As Exception
            If _trans IsNot Nothing Then
                If _trans IsNot Nothing Then _trans.Rollback()
            End If
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The message is checked for the PR_CHARTIN constraint name so a duplicate serial
            ' surfaces as a primary-key message; any other error becomes a generic save failure.
            ' The original exception is kept as the inner exception.
            If (ex.Message.Contains("PR_CHARTIN")) Then
                Throw New Exception("Primary Key Violation Found.", ex)
            Else
                Throw New Exception("Failed to Save ChartIn.", ex)
            End If
        Finally
            _cmd.Dispose()
            _con.Dispose()
        End Try
        Return _result
    End Function

    ''' <summary>
    ''' Looks up the latest chart movement for the check-in serial in the session hospital. If its
    ''' type is 'M', it returns True without writing. Otherwise it copies the request code, IP
    ''' number and visit serial from the latest open movement into a new 'M' movement and commits
    ''' it. Any error is logged and yields False.
    ''' </summary>
    Public Function CheckChartIn(chkinslno As String, ptno As String) As Boolean
        Dim _appSettings = New AppSettings
        Dim _con = New OleDbConnection
        Dim _cmd = New OleDbCommand
        Dim _trans As OleDbTransaction
        Dim _qry As String = ""
        Dim _dt As New DataTable
        Dim _checkchartin As Boolean
        Dim cmctype As String = ""
        Dim reqoucode As String = ""
        Dim ipno As String = ""
        Dim vscslno As String = ""
        Dim _qrySlno As String = ""
        Try
            _con.ConnectionString = _appSettings.GetConnectionString
            _con.Open()
            _cmd.Connection = _con
            ' The reader loop keeps the last value read. If no movement matches, cmctype stays
            ' empty and the insert path runs.
            _qry = "select cmc_type from chartmovement where chartmovement.CMC_CHECKINSLNO=? and cmc_slno=(select max(cmc_slno) from chartmovement where pt_no=pt_no and CMC_CHECKINSLNO=? and chartmovement.MH_CODE=? )"
            _cmd.CommandText = _qry
            _cmd.Parameters.Clear()
            _cmd.Parameters.AddWithValue("?", TextOrEmpty(chkinslno))
            _cmd.Parameters.AddWithValue("?", TextOrEmpty(chkinslno))
            _cmd.Parameters.AddWithValue("?", Convert.ToString(Web.HttpContext.Current.Session("hoCode")))
            Using _dr As OleDbDataReader = _cmd.ExecuteReader
                While (_dr.Read())
                    If Not (IsDBNull(_dr(0))) Then
                        cmctype = _dr(0)
                    End If
                End While
            End Using
            ' An existing latest movement of type 'M' means the chart is already recorded as
            ' received, so no new row is written.
            If cmctype = "M" Then
                Return True
            Else
                ' Only movements with no CMD_OUT are considered here. Fields stay empty when no
                ' such row exists or a column is null.
                _qry = "select cmc_reqoucode,ip_no,vsc_slno from chartmovement where chartmovement.CMC_CHECKINSLNO=? and cmc_slno=(select max(cmc_slno) from chartmovement where pt_no=pt_no and CMC_CHECKINSLNO=? and cmd_out is null  and chartmovement.MH_CODE=? )"
                _cmd.CommandText = _qry
                _cmd.Parameters.Clear()
                _cmd.Parameters.AddWithValue("?", TextOrEmpty(chkinslno))
                _cmd.Parameters.AddWithValue("?", TextOrEmpty(chkinslno))
                _cmd.Parameters.AddWithValue("?", Convert.ToString(Web.HttpContext.Current.Session("hoCode")))
                Using _dr As OleDbDataReader = _cmd.ExecuteReader
                    While (_dr.Read())
                        If Not (IsDBNull(_dr(0))) Then
                            reqoucode = _dr(0)
                        End If
                        If Not (IsDBNull(_dr(1))) Then
                            ipno = _dr(1)
                        End If
                        If Not (IsDBNull(_dr(2))) Then
                            vscslno = _dr(2)
                        End If
                    End While
                End Using
                ' GetSLNO opens its own connection, so the serial is fetched before this
                ' connection's transaction begins.
                _qrySlno = GetSLNO()
                _trans = _con.BeginTransaction()
                _cmd.Transaction = _trans
                _qry = "INSERT INTO CHARTMOVEMENT(CMC_SLNO,PT_NO,VSC_SLNO,"
                _qry += "  IP_NO,CMD_DATE,CMD_OUT,CMC_TYPE,"
                _qry += "  US_CODE,CMD_EDTDATE,MH_CODE,CMC_CHECKINSLNO,CMC_REQOUCODE) VALUES ("
                _qry += " ?,?,?,"
                ' CMD_DATE, CMD_OUT and CMD_EDTDATE all take the database time. The new movement
                ' is therefore created already closed, with type 'M'.
                _qry += " ?,sysdate,sysdate,'M',"
                _qry = _qry & " ?,sysdate,?,?,?)"
                _cmd.CommandText = _qry
                _cmd.Parameters.Clear()
                _cmd.Parameters.AddWithValue("?", TextOrEmpty(_qrySlno))
                _cmd.Parameters.AddWithValue("?", TextOrEmpty(ptno))
                _cmd.Parameters.AddWithValue("?", TextOrEmpty(vscslno))
                _cmd.Parameters.AddWithValue("?", TextOrEmpty(ipno))
                _cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
                _cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
                _cmd.Parameters.AddWithValue("?", TextOrEmpty(chkinslno))
                _cmd.Parameters.AddWithValue("?", TextOrEmpty(reqoucode))
                _cmd.ExecuteNonQuery()
                ' The commit happens here, independently of any transaction held by the caller.
                _trans.Commit()
                _con.Close()
                _checkchartin = True
            End If
        Catch ex As Exception
            If _trans IsNot Nothing Then
                If _trans IsNot Nothing Then _trans.Rollback()
            End If
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A False result makes SaveChartIn return False for the batch.
            _checkchartin = False
        Finally
            _cmd.Dispose()
            _con.Dispose()
        End Try
        Return _checkchartin
    End Function

    ''' <summary>
    ''' Gets the next chart-movement serial from the database function fn_ChartMovement_slno,
    ''' passing the current year as text and the session hospital code. Returns Nothing on failure;
    ''' CheckChartIn then passes that through TextOrEmpty, which turns it into an empty string.
    ''' </summary>
    Public Function GetSLNO() As String
        Dim _appSettings = New AppSettings
        Dim _con = New OleDbConnection
        Dim _cmd = New OleDbCommand
        Dim _qry As String = ""
        Dim _qrySlno As String = ""
        Try
            _con.ConnectionString = _appSettings.GetConnectionString
            _con.Open()
            _cmd.Connection = _con
            _qry = "SELECT fn_ChartMovement_slno(?,?) FROM DUAL"
            _cmd.CommandText = _qry
            _cmd.Parameters.AddWithValue("?", DateTime.Now.Year.ToString())
            _cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            _qrySlno = _cmd.ExecuteScalar()
            Return _qrySlno
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _con.Dispose()
        End Try
    End Function

#End Region 'Save

    ''' <summary>
    ''' Turns Nothing into an empty string, so every parameter built from optional text receives a
    ''' string value.
    ''' </summary>
    Private Shared Function TextOrEmpty(value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return value
    End Function

End Class
