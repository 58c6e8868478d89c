' Data-access methods for the outpatient consulting screen, run against an Oracle database through
' OLE DB. They list a doctor's waiting visits, mark a visit as being seen or its results as
' checked, create, cancel and check a doctor's stop-consultation request for today, save and read
' a patient's clinical problem, and read a visit's insurance claim form flag. Each method opens
' its own connection from AppSettings and binds values to positional ? markers in the order those
' markers appear in the SQL. The hospital code and user code come from the ASP.NET session, and
' errors are logged with the current request's URL, so these methods need a live HTTP request with
' session state. Failures are logged rather than thrown, so callers see Nothing, False or an empty
' string instead.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Partial Public Class OpConsultDAL

    ''' <summary>
    ''' Returns the visits for the given doctors between FromDate and ToDate in the session's
    ''' hospital that are not cancelled and have no room code, ordered by appointment time and then
    ''' visit date. On any error it returns Nothing after logging, so callers must check for Nothing
    ''' before using the table.
    ''' </summary>
    Public Function GetOutPatientListconsulting(ByVal DoCode As String, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal UserCode As String = "") As DataTable

        Dim _appSettings As New AppSettings()
        Dim sqlCon As New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim dtOpPatient As New DataTable
        Dim sSql As String = ""
        Dim sTable As String
        Try
            sqlCon.ConnectionString = _appSettings.GetConnectionString()
            sqlCon.Open()
            ' The clinical user value is placed directly before oppatientconsult in the FROM
            ' clause, so it acts as an owner or schema prefix for that one table only.
            sTable = _appSettings.GetClinicalUser()
            sqlCmd.Connection = sqlCon
            sSql = "   SELECT visitdetl.vsc_slno, "
            ' A null visit status is reported as 'P', a null emergency flag as 'N', and null age
            ' parts as 0. RefRequest is 'Y' only when an outer-joined VisitReqmast row exists. For
            ' InfectStatus, a 'Y' in the patient's CN row of pat_dis_status gives 'CN'. Otherwise
            ' a 'Y' in the VL row gives 'VL', and a missing VL row gives 'N'. Example: with no CN
            ' row and VL status 'Y', the outer NVL yields 'N', so the inner DECODE runs and
            ' returns 'VL'. Each scalar subquery must find at most one row per patient.
            sSql +=
                    "         visitdetl.pt_no, " &
                    "         visitdetl.do_Code, " &
                    "         INITCAP (patient.ptc_ptname) PatientName, " &
                    "         INITCAP (patient.PTC_NATIONALITY) Nationality, " &
                    "         PATIENT.PTN_YEARAGE, " &
                    "         PATIENT.ptc_sex, " &
                    "         PATIENT.PTD_DOB, " &
                    "         PATIENT.PTC_PATIENTIMAGENAME AS PtPhoto, " &
                    "         visitdetl.vsn_token, " &
                    "         visitdetl.vsc_ent, " &
                    "         INITCAP (csession.csc_alias) csc_alias, " &
                    "         NVL (visitdetl.vsc_status, 'P') vsc_status, " &
                    "         INITCAP (salutation.sac_alias) sac_alias, " &
                    "         TO_CHAR (visitmast.VSD_DATE, 'HH:MI:SS PM') AS visit, " &
                    "         visitmast.VSC_SLNOUNIQ, " &
                    "         INITCAP (PTC_LANGUAGE) PTC_LANGUAGE, " &
                    "         PTC_CARETYPE, " &
                    "         ptc_alert, " &
                    "         visitdetl.vsc_first, " &
                    "         visitmast.VSD_DATE, " &
                    "         Patient.PTC_MOBILE, " &
                    "         vsd_apptime, " &
                    "         ptc_standby, " &
                    "         visitmast.INS_SLNO, " &
                    "         patient.PTC_PATIENTIMAGENAME PatientPhoto, " &
                    "         NVL (patient.PTN_YEARAGE, 0) YearAge, " &
                    "         NVL (patient.PTN_MONTHAGE, 0) MonthAge, " &
                    "         NVL (patient.PTN_DAYAGE, 0) DayAge, " &
                    "         NVL (visitkey.EMERGENCY_REG, 'N') EMERGENCY, " &
                    "         visitkey.SC_CODE SchemeCode, " &
                    "         OPC.CONSULT_START_DATE ConsultStartTime, " &
                    "         DECODE (VRQ_SLNO, NULL, 'N', 'Y') RefRequest, " &
                    "         DECODE ( " &
                    "            NVL ( " &
                    "               (SELECT pdc_status " &
                    "                  FROM pat_dis_status " &
                    "                 WHERE pdc_distype = 'CN' " &
                    "                       AND pat_dis_status.pt_no = patient.PT_NO), " &
                    "               'N'), " &
                    "            'Y', 'CN', " &
                    "            DECODE ( " &
                    "               NVL ( " &
                    "                  (SELECT pdc_status " &
                    "                     FROM pat_dis_status " &
                    "                    WHERE pdc_distype = 'VL' " &
                    "                          AND pat_dis_status.pt_no = patient.PT_NO), " &
                    "                  'N'), " &
                    "               'Y', 'VL', " &
                    "               'N', 'N')) " &
                    "            InfectStatus,DOCTOR.DOC_NAME  "

            ' Tables are listed with commas, so every join condition lives in the WHERE clause
            ' below.
            sSql +=
              "    FROM visitdetl, " &
"         patient, " &
"         csession, " &
"         salutation, " &
"         visitmast, " &
"         visitkey, " &
"          " & sTable & "oppatientconsult OPC, " &
"         VisitReqmast,Doctor "

            ' The (+) marks make oppatientconsult, visitkey and VisitReqmast optional Oracle outer
            ' joins, so a visit still appears with a null ConsultStartTime, SchemeCode or VRQ_SLNO
            ' when those rows are missing. Doctor, patient, csession and salutation are inner
            ' joins, so a visit lacking any of them drops out. A vsc_cancel of 'C' excludes the
            ' visit, while a null vsc_cancel counts as not cancelled.
            sSql += "   WHERE     visitdetl.VSC_SLNO = visitmast.VSC_SLNO " &
                    "         AND OPC.VSC_SLNO(+) = VISITDETL.VSC_SLNO " &
                    "         AND visitmast.VSC_SLNOUNIQ = visitkey.VSC_SLNO(+) " &
                    "         AND visitmast.VSC_SLNO = VisitReqmast.VSC_SLNO(+) " &
                    "  and DOCTOR.DO_CODE =VISITDETL.DO_CODE  " &
                    "         AND visitdetl.pt_no = patient.pt_no " &
                    "         AND visitdetl.cs_code = csession.cs_code " &
                    "        AND NVL (visitdetl.vsc_cancel, 'N') <> 'C' " &
                    "         AND patient.sa_code = salutation.sa_code "

            ' "0" means all doctors and adds no filter. Otherwise the codes are split on commas
            ' and one ? is emitted per code. Their parameters are added here, before @MhCode, to
            ' match the marker order. Example: "D1,D2" gives "in (?,?)" with @DoCode1 = "D1" and
            ' @DoCode2 = "D2". Codes are not trimmed, so "D1, D2" binds " D2". An empty string
            ' yields one empty code.
            If Not DoCode = "0" Then
                Dim placeholders As New List(Of String)
                For Each code As String In DoCode.Split(","c)
                    placeholders.Add("?")
                    sqlCmd.Parameters.AddWithValue("@DoCode" & placeholders.Count, code)
                Next
                sSql += "         AND visitdetl.do_Code in (" & String.Join(",", placeholders) & ")  "
            End If

            ' Both dates are written as invariant-culture dd/MM/yyyy literals and read back by
            ' TO_DATE with the same mask. Any time part of FromDate and ToDate is dropped, so each
            ' bound is midnight of its day.
            sSql += "         AND visitdetl.vsd_date BETWEEN TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') "
            sSql += "                                    AND TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy') "
            ' This ? comes after all doctor-code markers, so its parameter must be the last one
            ' added.
            sSql = sSql & " And visitdetl.MH_CODE=? and visitdetl.VSC_ROOMCODE is null "
            sSql += " ORDER BY vsd_apptime, visitmast.VSD_DATE "

            sqlCmd.CommandText = sSql
            ' Appending "" makes a missing session value bind as an empty string rather than
            ' Nothing.
            sqlCmd.Parameters.AddWithValue("@MhCode", HttpContext.Current.Session("hoCode") & "")

            ' Column names in the loaded table are the aliases from the SELECT, such as
            ' PatientName, InfectStatus and ConsultStartTime.
            Using _sqlDataReader As OleDbDataReader = sqlCmd.ExecuteReader()
                dtOpPatient.Load(_sqlDataReader)
            End Using

            sqlCon.Close()

            Return dtOpPatient

        Catch ex As Exception
            ' The log entry includes the method name and the request's RawUrl. The Finally block
            ' still disposes the command and connection after this Return.
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets the visit's VSC_STATUS to 'S'; the outpatient list reports a null status as 'P'.
    ''' Returns True whenever the update runs without error, even if no row matched the patient and
    ''' visit numbers. Returns False only after a logged exception.
    ''' </summary>
    Public Function SetAsBeingSeen(ByVal PtNo As String, VisitSlno As String) As Boolean

        Dim _appSettings As New AppSettings()
        Dim sqlCon As New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim _clsDbfunctions As New ClassDbFunctions
        Dim dt As New DataTable

        Dim dtAppTime As New DataTable
        Dim sSql As String = ""
        Try
            ' Stores the clinical user in the class-level sClinicalUser, which other members of
            ' OpConsultDAL share; this method itself does not read it.
            sClinicalUser = _appSettings.GetClinicalUser()
            sqlCon.ConnectionString = _appSettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            sSql = " UPDATE VISITDETL SET"
            sSql += " VSC_STATUS='S'"
            sSql += " WHERE PT_NO=?"
            sSql += " AND VSC_SLNO=?"
            sqlCmd.CommandText = sSql
            ' Null arguments bind as empty strings, which Oracle treats as NULL, so they match no
            ' row instead of raising an error.
            sqlCmd.Parameters.AddWithValue("@PtNo", If(PtNo, ""))
            sqlCmd.Parameters.AddWithValue("@VisitSlno", If(VisitSlno, ""))

            sqlCmd.ExecuteNonQuery()
            sqlCon.Close()
            Return True
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Changes VSC_RESULTREADY from 'Y' to 'C' for one visit, one doctor and the session hospital.
    ''' Because of the 'Y' condition, a repeated call updates nothing. No value is returned, so the
    ''' caller gets Nothing both on success and after a logged error.
    ''' </summary>
    Public Function UpdateRsltReadyStatus(ByVal VisitSlno As String, ByVal DoCode As String)

        Dim _appSettings As New AppSettings()
        Dim sqlCon As New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim sSql As String = ""
        Try
            sqlCon.ConnectionString = _appSettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            sSql = "update visitdetl set VSC_RESULTREADY='C' where vsc_slno=?" & " and Do_Code=?" & " And VSC_RESULTREADY='Y' and MH_CODE = ? "
            sqlCmd.CommandText = sSql
            sqlCmd.Parameters.AddWithValue("@VisitSlno", If(VisitSlno, ""))
            sqlCmd.Parameters.AddWithValue("@DoCode", If(DoCode, ""))
            ' Parameters bind in the order vsc_slno, Do_Code, MH_CODE, matching the three markers.
            sqlCmd.Parameters.AddWithValue("@HoCode", HttpContext.Current.Session("HoCode") & "")

            sqlCmd.ExecuteNonQuery()
            sqlCon.Close()

        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' When Status is "N", finds or creates today's active stop request for the doctor in the
    ''' session hospital and returns its ASC_SLNO. Any other Status is taken as an ASC_SLNO to
    ''' cancel, and "" is returned. StopFrom and StopTo are stored as ASD_FROM and ASD_TO, and
    ''' sRemarks as ASC_MESSAGE.
    ''' </summary>
    Public Function StopConsultation(ByVal Status As String, ByVal do_code As String, ByVal sRemarks As String, ByVal StopFrom As DateTime, ByVal StopTo As DateTime) As String

        Dim _appSettings As New AppSettings()
        Dim sqlCon As New OleDbConnection
        Dim sqlCmd As New OleDbCommand

        Dim sSql As String = ""
        Dim nSlno As String = ""
        Dim nToken As Integer = 0

        Try
            sqlCon.ConnectionString = _appSettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon

            If Status = "N" Then
                ' A request counts as active when it was made today, is not cancelled, and its
                ' ASD_TO has not yet passed. CheckStoppedConsultation uses the same test. If such
                ' a request exists, its serial is returned and no new row is added.
                sSql = "Select ASC_SLNO from appointmentstoprequest where "
                sSql = sSql & " DO_CODE=? and ASD_DATE between to_date('" & Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSql = sSql & " and to_date('" & Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                sSql = sSql & " and MH_CODE=? and nvl(ASC_CANCEL,'N')='N' and ASD_TO >=to_date('" & Date.Now.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') "
                sqlCmd.CommandText = sSql
                sqlCmd.Parameters.AddWithValue("@DoCode", If(do_code, ""))
                sqlCmd.Parameters.AddWithValue("@HoCode", HttpContext.Current.Session("HoCode") & "")
                ' ExecuteScalar gives Nothing when no row matches, and appending "" turns that
                ' into "" for the test below.
                nSlno = sqlCmd.ExecuteScalar & ""

                If nSlno = "" Then
                    ' The next serial comes from F_APPOINTMENTSTOPREQUEST, given today's date and
                    ' the hospital code. Parameters.Clear is required because the command still
                    ' holds the two lookup parameters, and markers bind by position.
                    sSql = " Select  F_APPOINTMENTSTOPREQUEST(to_date('" & Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),?) from dual "
                    sqlCmd.CommandText = sSql
                    sqlCmd.Parameters.Clear()
                    sqlCmd.Parameters.AddWithValue("@HoCode", HttpContext.Current.Session("HoCode") & "")
                    nSlno = sqlCmd.ExecuteScalar & ""

                    ' If the function returns nothing, the serial becomes the four-digit current
                    ' year followed by 000001.
                    If nSlno = "" Then
                        nSlno = Date.Today.Year & "000001"
                    End If

                    ' The parameters below bind in marker order: ASC_SLNO, DO_CODE, US_CODE,
                    ' ASC_MESSAGE, MH_CODE. ASD_DATE is the database sysdate, the from and to
                    ' times are literals, and ASC_CANCEL starts as 'N'.
                    sSql = "insert into appointmentstoprequest (ASC_SLNO, ASD_DATE, DO_CODE, ASD_FROM, ASD_TO, US_CODE, ASC_MESSAGE, ASC_CANCEL, MH_CODE) values ("
                    sSql = sSql & "?,sysdate,"
                    sSql = sSql & "?,to_date('" & StopFrom.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                    sSql = sSql & "to_date('" & StopTo.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                    sSql = sSql & "?,?,'N',?)"

                    sqlCmd.CommandText = sSql
                    sqlCmd.Parameters.Clear()
                    sqlCmd.Parameters.AddWithValue("@Slno", nSlno)
                    sqlCmd.Parameters.AddWithValue("@DoCode", If(do_code, ""))
                    sqlCmd.Parameters.AddWithValue("@UserCode", HttpContext.Current.Session("UserCode") & "")
                    sqlCmd.Parameters.AddWithValue("@Remarks", If(sRemarks, ""))
                    sqlCmd.Parameters.AddWithValue("@HoCode", HttpContext.Current.Session("HoCode") & "")
                    sqlCmd.ExecuteNonQuery()

                End If
            Else
                ' Setting ASC_CANCEL to 'Y' removes the request from the active test used here and
                ' in CheckStoppedConsultation. The command has no parameters yet on this path, so
                ' no Clear is needed. The method returns "" whether or not a row matched.
                nSlno = Status
                sSql = "update appointmentstoprequest set ASC_CANCEL='Y' where ASC_SLNO=?"
                sqlCmd.CommandText = sSql
                sqlCmd.Parameters.AddWithValue("@Slno", If(Status, ""))
                sqlCmd.ExecuteNonQuery()

                nSlno = ""

            End If

            sqlCon.Close()
            Return nSlno

        Catch ex As Exception
            ' After logging, execution reaches End Function without a Return, so the caller gets
            ' Nothing rather than a serial.
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Reports today's active stop request for the doctor, using the same test as StopConsultation.
    ''' Returns "CON" when the request is confirmed, otherwise its ASC_SLNO, or "" when there is
    ''' none. The serial can be passed back to StopConsultation as Status to cancel the request.
    ''' Only the first row is read, and there is no ORDER BY, so with several active requests the
    ''' database decides which one is reported. Errors are logged and yield Nothing.
    ''' </summary>
    Public Function CheckStoppedConsultation(ByVal do_code As String) As String

        Dim _appSettings As New AppSettings()
        Dim sqlCon As New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim _sqlDataReader As OleDbDataReader
        Dim sSql As String = ""
        Dim sSts As String = ""
        Dim dt As New DataTable

        Try
            sqlCon.ConnectionString = _appSettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon

            sSql = "Select ASC_SLNO,Nvl(ASC_CONFIRM,'N') ASC_CONFIRM from appointmentstoprequest where "
            sSql = sSql & " DO_CODE=? and ASD_DATE between to_date('" & Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sSql = sSql & " and to_date('" & Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and MH_CODE=? and nvl(ASC_CANCEL,'N')='N' and ASD_TO >=to_date('" & Date.Now.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') "
            sqlCmd.CommandText = sSql
            sqlCmd.Parameters.AddWithValue("@DoCode", If(do_code, ""))
            sqlCmd.Parameters.AddWithValue("@HoCode", HttpContext.Current.Session("HoCode") & "")

            _sqlDataReader = sqlCmd.ExecuteReader()
            Using _sqlDataReader
                dt.Load(_sqlDataReader)
            End Using

            sqlCon.Close()

            If dt.Rows.Count > 0 Then
                ' NVL in the query turns a null ASC_CONFIRM into 'N', so this comparison never
                ' receives DBNull.
                If dt.Rows(0)("ASC_CONFIRM") = "Y" Then
                    sSts = "CON"
                Else
                    sSts = dt.Rows(0)("ASC_SLNO")
                End If
            Else
                sSts = ""
            End If

            Return sSts

        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Writes the patient's clinical problem text to ClProblems: mode "E" updates the existing row
    ''' by PT_NO, and any other mode inserts a new row. It can use a connection and transaction
    ''' supplied by the caller or open its own. In either case it commits and closes the connection
    ''' on success, and rolls back on failure. Returns True on success and False after a logged
    ''' error.
    ''' </summary>
    Public Function SaveClinicalProblem(ByVal _opConsultDto As OpConsultDto, ByVal mode As String, Optional ByVal _sqlCon As OleDbConnection = Nothing, Optional ByVal _oleDbTrans As OleDbTransaction = Nothing) As Boolean

        Dim _appSettings As New AppSettings()
        Dim _oleDbCmd As New OleDbCommand()
        Dim _opConsultDAL As New OpConsultDAL
        Dim bResult As Boolean = False
        Dim bOwnCon As Boolean = False
        Dim sSql As String = ""

        Try

            sClinicalUser = _appSettings.GetClinicalUser()

            ' bOwnCon records whether this method opened the connection, so the Finally block
            ' disposes only a connection created here.
            If IsNothing(_sqlCon) Then
                _sqlCon = New OleDbConnection
                bOwnCon = True
                _sqlCon.ConnectionString = _appSettings.GetConnectionString()
                _sqlCon.Open()
            End If
            _oleDbCmd.Connection = _sqlCon

            ' A new transaction is started only when the caller supplies none. A supplied
            ' transaction must belong to _sqlCon.
            If IsNothing(_oleDbTrans) Then
                _oleDbTrans = _sqlCon.BeginTransaction
            End If
            _oleDbCmd.Transaction = _oleDbTrans

            ' Each branch adds its parameters in its own statement's marker order: problem then
            ' patient for the update, patient then problem for the insert. The update changes
            ' every ClProblems row for that patient and changes nothing if the patient has no row
            ' yet.
            If mode = "E" Then
                With _opConsultDto
                    sSql = " Update ClProblems set "
                    sSql += " CPC_CLPROBLEM=?"
                    sSql += " where PT_NO=?"
                    _oleDbCmd.Parameters.AddWithValue("@ClProblem", .Clinicalproblem)
                    _oleDbCmd.Parameters.AddWithValue("@PtNo", If(.PatientNo, ""))
                End With
            Else
                With _opConsultDto
                    sSql = " Insert into ClProblems(PT_NO,CPC_CLPROBLEM) "
                    sSql += "values ("
                    sSql += "?,"
                    sSql += "?)"
                    _oleDbCmd.Parameters.AddWithValue("@PtNo", If(.PatientNo, ""))
                    _oleDbCmd.Parameters.AddWithValue("@ClProblem", .Clinicalproblem)
                End With
            End If

            _oleDbCmd.CommandText = sSql
            _oleDbCmd.ExecuteNonQuery()
            _oleDbTrans.Commit()
            _sqlCon.Close()
            Return True

        Catch ex As Exception
            ' If the failure happened before a transaction existed, for example while opening the
            ' connection, _oleDbTrans is still Nothing and the rollback is skipped.
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _oleDbCmd.Dispose()
            If bOwnCon Then
                _sqlCon.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the PT_NO and CPC_CLPROBLEM rows for one patient, an empty table when there are
    ''' none, or Nothing after a logged error. A returned row means SaveClinicalProblem's "E" mode
    ''' has a row to update.
    ''' </summary>
    Public Function GetClinicalProblemDetails(ByVal _ptno As String) As DataTable

        Dim _appSettings As New AppSettings()
        Dim sqlCon As New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim dtClinicalProblemDetails As New DataTable
        Dim sSql As String = ""

        Try
            sClinicalUser = _appSettings.GetClinicalUser()

            sqlCon.ConnectionString = _appSettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            sSql = " Select PT_NO,CPC_CLPROBLEM from ClProblems where PT_NO=? "
            sqlCmd.CommandText = sSql
            sqlCmd.Parameters.AddWithValue("@PtNo", If(_ptno, ""))
            Using _sqlDataReader As OleDbDataReader = sqlCmd.ExecuteReader()
                dtClinicalProblemDetails.Load(_sqlDataReader)
            End Using
            sqlCon.Close()
            Return dtClinicalProblemDetails
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' GetInsClaimFormStatus Get the Insurance claim form status for the given visit number
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Function GetInsClaimFormStatus(ptNo As String, vscSlno As String, do_code As String) As Boolean

        ' Only the first row's vsc_insclaimform decides the result, and only an exact "Y" gives
        ' True. A null value, any other value, no matching visit, or an exception all give False,
        ' so False does not tell a missing form apart from a failed query.
        Dim _appSettings As New AppSettings()
        Dim sqlCon As New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim sSts As String = ""

        Try
            sqlCon.ConnectionString = _appSettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon

            ' The visit is matched on serial, patient and doctor together, without the session
            ' hospital code used by the other visitdetl statements here.
            sSql = "select vsc_insclaimform from visitdetl where "
            sSql += " vsc_slno = ?"
            sSql += " AND pt_no = ?"
            sSql += " AND do_code = ?"

            sqlCmd.CommandText = sSql
            sqlCmd.Parameters.AddWithValue("@VscSlno", If(vscSlno, ""))
            sqlCmd.Parameters.AddWithValue("@PtNo", If(ptNo, ""))
            sqlCmd.Parameters.AddWithValue("@DoCode", If(do_code, ""))

            Using sqlDataReader As OleDbDataReader = sqlCmd.ExecuteReader()
                dt.Load(sqlDataReader)
            End Using

            sqlCon.Close()

            If dt.Rows.Count > 0 Then
                If Not IsDBNull(dt.Rows(0).Item("vsc_insclaimform")) Then
                    If dt.Rows(0).Item("vsc_insclaimform") = "Y" Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try

    End Function

End Class
