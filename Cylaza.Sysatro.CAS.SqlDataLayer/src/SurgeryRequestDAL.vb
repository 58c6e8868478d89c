' Reads and updates surgery request, theatre booking and release-request records in an Oracle
' database through OleDb, and hands results back as DataTables, a string or a Boolean. Each method
' stands alone: it creates a new AppSettings, opens its own connection from that connection
' string, runs one SQL statement, and disposes the command and connection in Finally. No state is
' shared between calls, so they can be made in any order. SQL text is built by concatenation with
' positional ? markers, and values are added with AddWithValue in the same order as those markers
' appear. On any exception a method logs through AppSettings.SaveTextToFile and returns Nothing
' (False for the delete), so callers must tell a failed call apart from an empty result.
Imports System.Data.OleDb
Imports System.Web


Public Class SurgeryRequestDAL

    ''' <summary>
    ''' Lists a doctor's surgery requests with patient, surgeon, surgery, anaesthesia and any
    ''' theatre booking, optionally limited to a range of surgery days. An omitted FrmDate or ToDate
    ''' keeps the default Date value, and the Nothing checks below treat that value as no bound on
    ''' that side.
    ''' </summary>
    Public Function GetSurgeryRequestList(ByVal DoCode As String, Optional ByVal FrmDate As Date = #12:00:00 AM#, Optional ByVal ToDate As Date = #12:00:00 AM#) As DataTable
        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim Conn As New OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString
            Conn.Open()
            cmd.Connection = Conn
            ' ROW_NUMBER uses the same RQ_SURDATE ordering as the final ORDER BY, so RowSlno runs
            ' 1, 2, 3 down the returned rows; rows with equal RQ_SURDATE may be numbered in either
            ' order.
            strQuery = " SELECT ROW_NUMBER() OVER(ORDER BY  PATSURREQMAST.RQ_SURDATE) as RowSlno,"
            strQuery = strQuery & "  PATSURREQMAST.SR_SLNO as SrSlno, "
            strQuery = strQuery & "       PATSURREQMAST.PT_NO as PtNo, "
            strQuery = strQuery & "       PATSURREQMAST.IP_NO as IpNo, "
            ' Joins the salutation alias and the title-cased name with a dot, then collapses a
            ' doubled dot. Alias 'Mr' with name 'ABC DEF' gives 'Mr.Abc Def'. Alias 'Mr.' first
            ' gives 'Mr..Abc Def', which REPLACE turns into 'Mr.Abc Def'. Oracle treats a null
            ' alias from the outer join as empty, which leaves '.Abc Def'.
            strQuery = strQuery & " REPLACE((PtSal.sac_alias)||'.' || INITCAP(PATIENT.PTC_PTNAME), '..', '.')PtName,"
            strQuery = strQuery & "       PATSURREQMAST.SR_CODE AS SurCode, "
            strQuery = strQuery & "       SURMAST.SRC_DESC as SurgDesc, "
            strQuery = strQuery & "       SURMAST.SRC_ALIAS as SurgAlias , "
            strQuery = strQuery & "       SURMAST.SRC_TYPE as SurgType, "
            strQuery = strQuery & "       to_char(PATSURREQMAST.RQ_DATE,'dd/MM/yyyy hh:mi:ss AM') AS ReqDate, "
            strQuery = strQuery & "       to_char(PATSURREQMAST.RQ_SURDATE,'dd/MM/yyyy hh:mi:ss AM') as SurgDate, "
            strQuery = strQuery & "       TO_CHAR (THEATBOOK.tbd_date, 'dd/MM/yyyy hh:mi:ss AM') AS ThrBookedDate,"
            strQuery = strQuery & "       PATSURREQMAST.RQ_DOCODE as DoCode, "
            strQuery = strQuery & "      DrSal.sac_alias||' '|| DOCTOR.DOC_NAME as DocName, "
            ' Status codes other than R, A, C and S, and a null status, match no decode branch and
            ' come back as null.
            strQuery = strQuery & "       decode(PATSURREQMAST.RQ_STATUS,'R','Requested','A','Acknowledged','C','Cancelled','S','Scheduled') as Status, "
            strQuery = strQuery & "       PATSURREQMAST.AN_CODE as AnesthCode, "
            strQuery = strQuery & "       ANESTYPE.anc_desc as AncDesc, "
            strQuery = strQuery & "       THEATBOOK.TB_SLNO as ThrBookSlno,"
            ' ThrBooked is 'Y' only when the outer join to THEATBOOK found a booking; in that case
            ' ThrBookSlno and ThrBookedDate are filled, otherwise they are null.
            strQuery = strQuery & "       nvl2(THEATBOOK.TB_SLNO,'Y','N') as ThrBooked"
            strQuery = strQuery & "  FROM PATSURREQMAST, "
            strQuery = strQuery & "       PATIENT, "
            strQuery = strQuery & "       DOCTOR, "
            strQuery = strQuery & "       salutation PtSal, "
            strQuery = strQuery & "       salutation DrSal, "
            strQuery = strQuery & "       SURMAST, "
            strQuery = strQuery & "       ANESTYPE, "
            strQuery = strQuery & "       THEATBOOK "
            ' PATIENT, DOCTOR, SURMAST and ANESTYPE are inner joins, so a request missing any of
            ' those rows, including one with no matching anaesthesia code, is left out of the
            ' list. The salutations and THEATBOOK use Oracle (+) outer joins instead.
            strQuery = strQuery & " WHERE PATSURREQMAST.PT_NO = PATIENT.PT_NO "
            strQuery = strQuery & "       AND PATSURREQMAST.RQ_DOCODE = DOCTOR.DO_CODE "
            strQuery = strQuery & "       AND PATSURREQMAST.SR_CODE = SURMAST.SR_CODE "
            strQuery = strQuery & "       AND DOCTOR.SA_CODE = DrSal.sa_code(+) "
            strQuery = strQuery & "       AND Patient.SA_CODE = PtSal.sa_code(+) "
            strQuery = strQuery & "       AND PATSURREQMAST.AN_CODE = ANESTYPE.an_code "
            strQuery = strQuery & "       AND PATSURREQMAST.SR_SLNO=THEATBOOK.SR_SLNO(+)"
            strQuery = strQuery & "       AND PATSURREQMAST.RQ_DOCODE=?"
            ' The parameter is added while the query is still being built. This is the only ?
            ' marker in the statement, so its position is correct; any marker appended later must
            ' have its AddWithValue call after this one.
            cmd.Parameters.AddWithValue("?", If(DoCode, ""))
            ' A booking is attached only if it belongs to the same doctor as the request. If
            ' several such bookings share the request's SR_SLNO, the request appears once per
            ' booking.
            strQuery = strQuery & "       AND PATSURREQMAST.RQ_DOCODE=THEATBOOK.DO_CODE(+)"
            ' Dates are written into the SQL as text rather than bound as parameters. They are
            ' formatted with the invariant culture, so the dd/MM/yyyy text matches the to_date
            ' mask whatever the server culture is. trunc drops the time of day from RQ_SURDATE, so
            ' each bound covers the whole day. A FrmDate carrying 14:30 still admits a surgery at
            ' 09:00 that day, because only the date part of FrmDate is written.
            If FrmDate <> Nothing Then
                strQuery = strQuery & "       AND trunc(PATSURREQMAST.RQ_SURDATE)>=to_date('" & FrmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If
            If ToDate <> Nothing Then
                strQuery = strQuery & "       AND trunc(PATSURREQMAST.RQ_SURDATE)<=to_date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If
            strQuery = strQuery & " ORDER BY PATSURREQMAST.RQ_SURDATE"
            cmd.CommandText = strQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            GetSurgeryRequestList = dt
        Catch ex As Exception
            ' The log text names the class and method through reflection and adds the raw URL of
            ' the current HTTP request, so this handler reads HttpContext.Current.Request.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing instead of an empty table lets callers tell a database failure
            ' apart from a doctor with no requests.
            GetSurgeryRequestList = Nothing
        Finally
            ' Disposing the connection also closes it, so the connection is released after success
            ' and after failure alike.
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads every field of one surgery request by its SR_SLNO, with one row per
    ''' PATSURREQRESOURCEDETL entry. A request with several assigned resources therefore returns
    ''' several rows that repeat the master columns. A request with no resource rows, or whose
    ''' assigned doctor code has no DOCTOR row, returns no rows, because those two joins are inner.
    ''' </summary>
    Public Function GetSurgeryRequestDetails(ByVal SrSlno As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim Conn As New OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString
            Conn.Open()
            cmd.Connection = Conn
            ' ReqDate and SchDate come back as raw date values here, not as formatted text as in
            ' GetSurgeryRequestList.
            strQuery = "SELECT PATSURREQMAST.RQ_DATE as ReqDate, "
            strQuery = strQuery & "       PATSURREQMAST.SR_CODE, "
            strQuery = strQuery & "       PATSURREQMAST.RQ_STATUS, "
            strQuery = strQuery & "       PATSURREQMAST.IP_NO as IpNo, "
            strQuery = strQuery & "       PATSURREQMAST.PT_NO as PtNo, "
            strQuery = strQuery & "       PATIENT.PTC_PTNAME  as PtName,"
            strQuery = strQuery & "       PATSURREQMAST.RQ_SURDATE as SchDate, "
            strQuery = strQuery & "       PATSURREQMAST.RQ_DOCODE, "
            strQuery = strQuery & "       DrReq.DOC_NAME as ReqDoc, "
            strQuery = strQuery & "       PATSURREQMAST.SR_SLNO, "
            strQuery = strQuery & "       DrAssigned.DOC_NAME as AssigDoc, "
            strQuery = strQuery & "       PATSURREQRESOURCEDETL.DO_CODE, "
            strQuery = strQuery & "       PATSURREQRESOURCEDETL.SRC_TYPE, "
            ' SURMAST is outer joined, so a request whose SR_CODE has no master row is still
            ' returned and shows its free-text PRC_SURGERYNAME as SurgDesc.
            strQuery = strQuery & "       nvl(SURMAST.SRC_DESC,PATSURREQMAST.PRC_SURGERYNAME) as SurgDesc, "
            strQuery = strQuery & "       SURMAST.SRC_ALIAS, "
            strQuery = strQuery & "       SURMAST.SRC_TYPE, "
            strQuery = strQuery & "       PATSURREQMAST.SRN_HOURS as SurgDuration,"
            strQuery = strQuery & "       PATSURREQMAST.AN_CODE as AnesthCode, "
            strQuery = strQuery & "       ANESTYPE.anc_desc as AncDesc,NVL(SRC_REMARKS,' ') SRC_REMARKS,SPC_DESC, PATSURREQMAST.SRC_MEDICAL,"
            ' The NVL defaults give callers non-null values: yes/no flags default to 'N', text
            ' fields to a single space, and blood units to 0. These columns can be read without
            ' DBNull checks.
            strQuery = strQuery & "      NVL(PATSURREQMAST.SS_CODE,' ') SS_CODE,"
            strQuery = strQuery & "      NVL(PATSURREQMAST.SRC_SIGMEDICALPROB,' ') SRC_SIGMEDICALPROB,"
            strQuery = strQuery & "      NVL(PATSURREQMAST.SRC_ACCOMODATIONTYPE,'N') SRC_ACCOMODATIONTYPE,"
            strQuery = strQuery & "      NVL(PATSURREQMAST.SRC_MEDICAL,'N') SRC_MEDICAL,"
            strQuery = strQuery & "      NVL(PATSURREQMAST.SRC_SURGICAL,'N') SRC_SURGICAL,"
            strQuery = strQuery & "      NVL(PATSURREQMAST.SRC_OBS,'N') SRC_OBS,"
            strQuery = strQuery & "      NVL(PATSURREQMAST.SRC_OTHER,'N') SRC_OTHER,"
            strQuery = strQuery & "      NVL(PATSURREQMAST.SRC_OTHERDETAILS,' ') SRC_OTHERDETAILS,"
            strQuery = strQuery & "      NVL(PATSURREQMAST.SRC_SITE,' ') SRC_SITE,"
            strQuery = strQuery & "      NVL(PATSURREQMAST.SRC_SIDE,' ') SRC_SIDE,"
            strQuery = strQuery & "      NVL(PATSURREQMAST.SRC_ISOLATIONROOM,'N') SRC_ISOLATIONROOM,"
            strQuery = strQuery & "      NVL(PATSURREQMAST.SRC_ASSTREQUIRED,'N') SRC_ASSTREQUIRED,"
            strQuery = strQuery & "      NVL(PATSURREQMAST.SRC_BLOODREQUIRED,'N') SRC_BLOODREQUIRED,"
            strQuery = strQuery & "      NVL(PATSURREQMAST.SRC_PREANAESTHAPP,' ') SRC_PREANAESTHAPP,"
            strQuery = strQuery & "      NVL(PATSURREQMAST.SRN_BLOODREQUNITS,0) SRN_BLOODREQUNITS,"
            strQuery = strQuery & "      NVL(PATSURREQMAST.SRC_BLOODINVESTIGATION,'N') SRC_BLOODINVESTIGATION, NVL(PATSURREQMAST.SRC_PRIORITY,' ') SRC_PRIORITY,SURGERYPOSITION.SSC_DESC,SRN_BLOODREQUNITS,SRC_BLOODREQTYPE, "
            strQuery = strQuery & "      PATSURREQMAST.PRC_OTHERDIAG OtherDiagnosis,PATSURREQMAST.Prn_Stopmedicinedays,PATSURREQMAST.Prc_Anticoagmedication,PATSURREQMAST.Prc_Medicines,"
            ' A missing PRC_PRIMARY counts as 'Y'. The ORDER BY sorts descending on the same
            ' default, so rows marked primary ('Y') come before 'N' rows.
            strQuery = strQuery & "      nvl(PATSURREQMAST.PRC_PRIMARY,'Y') PrimarySurgery,PATSURREQMAST.PRC_PREOPINSTRUCT PreOperativeInstruct "
            strQuery = strQuery & "  FROM PATSURREQMAST, "
            strQuery = strQuery & "       PATSURREQRESOURCEDETL, "
            strQuery = strQuery & "       DOCTOR DrReq, "
            strQuery = strQuery & "       SURGERYPOSITION, "
            strQuery = strQuery & "       DOCTOR DrAssigned, "
            strQuery = strQuery & "       SURMAST, "
            strQuery = strQuery & "       PATIENT, "
            strQuery = strQuery & "       salutation ptSal, "
            strQuery = strQuery & "       salutation drSal, "
            strQuery = strQuery & "       salutation drAssignSal, "
            strQuery = strQuery & "       ANESTYPE,surgpaytypes "
            ' The requesting doctor, surgery master, anaesthesia type, payment type, surgery
            ' position and salutations are all Oracle (+) outer joins. A missing reference row
            ' leaves its columns null instead of dropping the request.
            strQuery = strQuery & " WHERE     (PATSURREQMAST.RQ_DOCODE = DrReq.DO_CODE(+)) "
            strQuery = strQuery & "       AND (PATSURREQMAST.SR_SLNO = PATSURREQRESOURCEDETL.SR_SLNO) "
            strQuery = strQuery & "       AND (PATSURREQRESOURCEDETL.DO_CODE = DrAssigned.DO_CODE) "
            strQuery = strQuery & "       AND (PATSURREQMAST.SR_CODE = SURMAST.SR_CODE(+)) "
            strQuery = strQuery & "       AND (PATSURREQMAST.PT_NO = PATIENT.PT_NO) "
            strQuery = strQuery & "       AND patient.sa_code = ptSal.sa_code(+) "
            strQuery = strQuery & "       AND DrReq.sa_code = drSal.sa_code(+) "
            strQuery = strQuery & "       AND DrAssigned.sa_code = drAssignSal.sa_code(+) "
            strQuery = strQuery & "       AND PATSURREQMAST.AN_CODE = ANESTYPE.an_code(+) "
            strQuery = strQuery & "        AND PATSURREQMAST.SP_PTcode = surgpaytypes.SP_PTCODE(+)"
            strQuery = strQuery & "        AND PATSURREQMAST.SS_CODE = SURGERYPOSITION.SS_CODE(+)"
            strQuery = strQuery & "       AND PATSURREQMAST.SR_SLNO =? order by nvl(PATSURREQMAST.PRC_PRIMARY,'Y') desc"
            cmd.Parameters.AddWithValue("?", If(SrSlno, ""))
            cmd.CommandText = strQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            GetSurgeryRequestDetails = dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetSurgeryRequestDetails = Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the ICD diagnoses recorded for a surgery request, joined to their descriptions. When
    ''' srCode is empty, its default, diagnoses for every surgery code under the request are
    ''' returned; otherwise only those for that one surgery code.
    ''' </summary>
    Public Function GetSurgeryDiagnosis(ByVal SrSlno As String, Optional ByVal srCode As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim Conn As New OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString
            Conn.Open()
            cmd.Connection = Conn
            strQuery = "SELECT ICC_desc,surgdiagnosis.ic_code,surgdiagnosis.ICC_VERSION,sr_code,sdn_report,sdn_primary "
            strQuery = strQuery & "     from icdscodes,surgdiagnosis where  "
            strQuery = strQuery & "     surgdiagnosis.ic_code=icdscodes.ic_code "
            strQuery = strQuery & "     and surgdiagnosis.ICC_VERSION=icdscodes.ICC_VERSION(+) "
            ' The srCode marker comes before the SR_SLNO marker in the text, and its parameter is
            ' added first. This keeps the positional order correct in both branches: one parameter
            ' without srCode, two with it.
            If srCode <> "" Then
                strQuery = strQuery & "     and surgdiagnosis.sr_code=? "
                cmd.Parameters.AddWithValue("?", srCode)
            End If
            strQuery = strQuery & "       AND surgdiagnosis.SR_SLNO =?"
            cmd.Parameters.AddWithValue("?", If(SrSlno, ""))
            cmd.CommandText = strQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            GetSurgeryDiagnosis = dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetSurgeryDiagnosis = Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists a patient's theatre bookings under one doctor and admission whose surgery has been
    ''' completed, with operating table, surgery and theatre descriptions. Only bookings in status
    ''' SRC or POE that have a completion date are returned, and both dates come back as dd/mm/yyyy
    ''' text without time.
    ''' </summary>
    Public Function GetSurgCompletedDetails(ByVal ipno As String, ByVal ptno As String, ByVal docode As String, ByVal mhcode As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim Conn As New OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString
            Conn.Open()
            cmd.Connection = Conn
            strQuery = " SELECT TheatBook.SR_CODE,TheatBook.TB_SLNO,TheatBook.PT_NO,TheatBook.OT_CODE,"
            strQuery = strQuery & "  OTTABLES.OTC_DESC, TheatBook.DO_CODE, "
            strQuery = strQuery & "  to_char(TheatBook.TBD_DATE,'dd/mm/yyyy') TBD_DATE, "
            strQuery = strQuery & "       VW_SURMAST.SRC_DESC, "
            strQuery = strQuery & "       TheatBook.TH_CODE, "
            strQuery = strQuery & "       Theatre.THC_DESC, "
            strQuery = strQuery & "       to_char(TheatBook.TBD_SURGCOMPLETEDON,'dd/mm/yyyy') TBD_SURGCOMPLETEDON "
            strQuery = strQuery & "  FROM TheatBook, VW_SURMAST, Theatre,ottables "
            ' VW_SURMAST is outer joined, but the src_mhcode test in the WHERE clause has no (+).
            ' A booking whose surgery code has no row in the view is therefore excluded, rather
            ' than returned with a null description.
            strQuery = strQuery & "  WHERE     TheatBook.SR_CODE = VW_SURMAST.SR_CODE(+) "
            strQuery = strQuery & "       AND TheatBook.TH_CODE = Theatre.TH_CODE(+) "
            strQuery = strQuery & "       AND TheatBook.OT_CODE = ottables.OT_CODE(+) "
            ' Each marker is appended together with its AddWithValue call, which keeps the
            ' parameters in text order: patient, admission, doctor, then mhcode.
            strQuery = strQuery & "   AND TheatBook.PT_NO = ?"
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            strQuery = strQuery & "   AND TheatBook.IP_NO = ?"
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            strQuery = strQuery & "   AND TheatBook.do_code = ?"
            cmd.Parameters.AddWithValue("?", If(docode, ""))
            strQuery = strQuery & "       AND (TBC_STATUS = 'SRC' OR TBC_STATUS = 'POE') "
            strQuery = strQuery & "       AND TBD_SurgCompletedon IS NOT NULL and VW_SURMAST.src_mhcode=?"
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            cmd.CommandText = strQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            GetSurgCompletedDetails = dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetSurgCompletedDetails = Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the highest TB_SLNO among the patient's completed bookings for this doctor and
    ''' admission, as a string. It returns an empty string when nothing matches and Nothing on
    ''' error. Unlike GetSurgCompletedDetails, it checks mhcode against TheatBook.tbc_mhcode rather
    ''' than the surgery view. The serial found here can therefore belong to a booking that
    ''' GetLastSurgCompletedDetails, which checks the view's src_mhcode, does not return.
    ''' </summary>
    Public Function GetLastSurgSerialNo(ByVal ipno As String, ByVal ptno As String, ByVal docode As String, ByVal mhcode As String) As String
        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim Conn As New OleDbConnection
        Dim strQuery As String = ""
        Dim value As String = ""
        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString
            Conn.Open()
            cmd.Connection = Conn
            strQuery = " SELECT  max(TheatBook.TB_SLNO)TB_SLNO "
            strQuery = strQuery & "  FROM TheatBook"
            strQuery = strQuery & "  WHERE   "
            strQuery = strQuery & "  TheatBook.PT_NO = ?"
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            strQuery = strQuery & "  AND TheatBook.IP_NO = ?"
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            strQuery = strQuery & "  AND TheatBook.do_code = ?"
            cmd.Parameters.AddWithValue("?", If(docode, ""))
            strQuery = strQuery & "  AND (TBC_STATUS = 'SRC' OR TBC_STATUS = 'POE') "
            strQuery = strQuery & "  AND TBD_SurgCompletedon IS NOT NULL and TheatBook.tbc_mhcode=? "
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            cmd.CommandText = strQuery
            ' MAX over no matching rows still returns one row holding null, so the scalar comes
            ' back as DBNull and value keeps its empty default. The query is executed a second
            ' time to read the value.
            If IsDBNull(cmd.ExecuteScalar()) = False Then
                value = CType(cmd.ExecuteScalar(), String)
            End If

            GetLastSurgSerialNo = value
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetLastSurgSerialNo = Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Fetches completed bookings with a given TB_SLNO, using the same patient, admission, doctor,
    ''' status, completion and view-mhcode filters as GetSurgCompletedDetails. TB_SLNO is the only
    ''' additional condition.
    ''' </summary>
    Public Function GetLastSurgCompletedDetails(ByVal ipno As String, ByVal ptno As String, ByVal docode As String, ByVal mhcode As String, ByVal tbslno As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim Conn As New OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString
            Conn.Open()
            cmd.Connection = Conn
            strQuery = " SELECT TheatBook.SR_CODE,TheatBook.TB_SLNO,TheatBook.PT_NO,TheatBook.OT_CODE,"
            strQuery = strQuery & "       OTTABLES.OTC_DESC, TheatBook.DO_CODE, "
            strQuery = strQuery & "       to_char(TheatBook.TBD_DATE,'dd/mm/yyyy') TBD_DATE, "
            strQuery = strQuery & "       VW_SURMAST.SRC_DESC, "
            strQuery = strQuery & "       TheatBook.TH_CODE, "
            strQuery = strQuery & "       Theatre.THC_DESC, "
            strQuery = strQuery & "       to_char(TheatBook.TBD_SURGCOMPLETEDON,'dd/mm/yyyy') TBD_SURGCOMPLETEDON "
            strQuery = strQuery & "  FROM TheatBook, VW_SURMAST, Theatre,ottables "
            strQuery = strQuery & "  WHERE     TheatBook.SR_CODE = VW_SURMAST.SR_CODE(+) "
            strQuery = strQuery & "   AND TheatBook.TH_CODE = Theatre.TH_CODE(+) "
            strQuery = strQuery & "   AND TheatBook.OT_CODE = ottables.OT_CODE(+) "
            strQuery = strQuery & "   AND TheatBook.PT_NO = ?"
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            strQuery = strQuery & "   AND TheatBook.IP_NO = ?"
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            strQuery = strQuery & "   AND TheatBook.do_code = ?"
            cmd.Parameters.AddWithValue("?", If(docode, ""))
            strQuery = strQuery & "   AND (TBC_STATUS = 'SRC' OR TBC_STATUS = 'POE') "
            strQuery = strQuery & "   AND TBD_SurgCompletedon IS NOT NULL and VW_SURMAST.src_mhcode=? "
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ' The TB_SLNO marker is last in the text, so its parameter is added last, after
            ' mhcode.
            strQuery = strQuery & "   AND TheatBook.TB_SLNO=  ?"
            cmd.Parameters.AddWithValue("?", If(tbslno, ""))
            cmd.CommandText = strQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            GetLastSurgCompletedDetails = dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetLastSurgCompletedDetails = Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the release-document requests (booking serial, status and PDC_SLNO) that a doctor
    ''' filed for one theatre booking in a patient's admission under the given mhcode. PDC_SLNO is
    ''' the key that CancelSurgeryReleaseRequest deletes by.
    ''' </summary>
    Public Function GetSurgeryRequsetStatus(ByVal ipno As String, ByVal ptno As String, ByVal docode As String, ByVal mhcode As String, ByVal tbslno As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim Conn As New OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New DataTable
        dt.Clear()
        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString
            Conn.Open()
            cmd.Connection = Conn
            strQuery = " SELECT TB_SLNO,PDC_STATUS,PDC_SLNO "
            strQuery = strQuery & "  FROM PatReleaseDocReq WHERE "
            ' Parameters are added in marker order: patient, admission, requesting doctor, booking
            ' serial, then mhcode. mhcode is bound last here even though it is the fourth
            ' argument.
            strQuery = strQuery & "    PT_NO = ?"
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            strQuery = strQuery & "   AND IP_NO = ?"
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            strQuery = strQuery & "   AND PDC_REQDOCODE = ?"
            cmd.Parameters.AddWithValue("?", If(docode, ""))
            strQuery = strQuery & "   AND TB_SLNO = ?"
            cmd.Parameters.AddWithValue("?", If(tbslno, ""))
            strQuery = strQuery & "   AND MH_CODE = ?"
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            cmd.CommandText = strQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            GetSurgeryRequsetStatus = dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetSurgeryRequsetStatus = Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a release-document request by its PDC_SLNO and mhcode inside a transaction, but only
    ''' while its status is still REQ. The method returns True whenever the statement runs, even
    ''' when no row matched because the request had moved past REQ or did not exist. It returns
    ''' False only when an exception occurs.
    ''' </summary>
    Public Function CancelSurgeryReleaseRequest(ByVal pcdslno As String, ByVal mhcode As String) As Boolean
        Dim _AppSettings As New AppSettings
        Dim Tran As OleDbTransaction
        Dim Conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim Conn1 As New OleDbConnection
        Dim sqL As String = ""
        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString
            Conn.Open()
            cmd.Connection = Conn
            ' The transaction starts only after Open succeeds. If the connection fails to open,
            ' Tran is still Nothing and the catch block skips the rollback.
            Tran = Conn.BeginTransaction
            cmd.Transaction = Tran


            sqL = "DELETE FROM  PatReleaseDocReq "
            sqL = sqL & " WHERE PDC_SLNO = ? and MH_CODE=? and PDC_STATUS='REQ' "
            ' Leading and trailing spaces are trimmed from the serial before binding. The
            ' parameter order matches the text: PDC_SLNO, then MH_CODE.
            cmd.Parameters.AddWithValue("?", Trim(pcdslno))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            cmd.CommandText = sqL
            cmd.ExecuteNonQuery()

            Tran.Commit()
            Conn.Close()

            CancelSurgeryReleaseRequest = True
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            CancelSurgeryReleaseRequest = False
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists a doctor's non-cancelled theatre bookings on one calendar day, with patient name, age
    ''' parts, sex and surgery description, sorted by patient name. The hospital code comes from the
    ''' ASP.NET session key HoCode, so this method needs a current HttpContext with session state.
    ''' </summary>
    Public Function GetSurgeryDetails(ByVal DoCode As String, ByVal dDate As Date) As DataTable
        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim Conn As New OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString
            Conn.Open()
            cmd.Connection = Conn
            strQuery = "Select THEATBOOK.TB_SLNO,THEATBOOK.PT_NO, BKD_DATE,SURMAST.SRC_DESC,THEATBOOK.DO_CODE ,PAT_TYPE ,IP_NO , REPLACE((sac_alias)||'.' || INITCAP(PATIENT.PTC_PTNAME), '..', '.') PtName,"
            ' Missing age parts default to 0, so YearAge, MonthAge and DayAge always come back as
            ' numbers.
            strQuery = strQuery & " NVL(patient.PTN_YEARAGE,0) YearAge, NVL(patient.PTN_MONTHAGE,0) MonthAge, NVL(patient.PTN_DAYAGE,0) DayAge,patient.PTC_SEX,THEATBOOK.TBD_DATE "
            strQuery = strQuery & " from THEATBOOK,patient,salutation,SURMAST "
            strQuery = strQuery & " where THEATBOOK.PT_NO=patient.PT_NO and patient.sa_code =salutation.sa_code(+) and THEATBOOK.SR_CODE = SURMAST.SR_CODE(+)  "
            ' A null TB_CANCEL counts as not cancelled, so only bookings with TB_CANCEL 'N' or
            ' null are kept.
            strQuery = strQuery & " and  nvl(TB_CANCEL,'N')='N' and THEATBOOK.do_code =? and TBC_MHCODE=?"
            cmd.Parameters.AddWithValue("?", If(DoCode, ""))
            ' This second parameter binds TBC_MHCODE. The two markers are bound in order, doctor
            ' code then hospital code, and the date text appended below adds no markers.
            cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            ' The window runs from 00:00:00 to 23:59:59 of dDate using the hh24 mask, and BETWEEN
            ' includes both ends. Only the date part of dDate is formatted, so a dDate carrying
            ' 18:00 still covers the day from midnight.
            strQuery = strQuery & " and TBD_DATE between to_date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strQuery = strQuery & " and to_date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strQuery = strQuery & " order by PTC_PTNAME "
            cmd.CommandText = strQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            GetSurgeryDetails = dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetSurgeryDetails = Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Gathers the details for one of a patient's theatre bookings: booking fields, doctor name,
    ''' patient name, sex, age in years, marital status and the doctor's department. The booking is
    ''' selected by patient, doctor and TB_SLNO.
    ''' </summary>
    Public Function GetSurgeryDeclarationDetails(ByVal ptno As String, ByVal dDate As Date, ByVal docode As String, ByVal tbslno As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim Conn As New OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New DataTable

        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString
            Conn.Open()
            cmd.Connection = Conn
            strQuery = " SELECT THEATBOOK.PT_NO, THEATBOOK.BKD_DATE, THEATBOOK.IP_NO, THEATBOOK.DIAGNOSIS,THEATBOOK.PAT_TYPE,"
            strQuery = strQuery & " THEATBOOK.MAJOR_COMPLICTN, DOCTOR.DOC_NAME, PATIENT.PTC_PTNAME, PATIENT.PTC_SEX,"
            strQuery = strQuery & " PATIENT.PTN_YEARAGE, MSTATUS.MSC_DESC, DEPARTMENT.DPC_DESC,THEATBOOK.TBD_DATE "
            strQuery = strQuery & " FROM THEATBOOK,DOCTOR,"
            strQuery = strQuery & " PATIENT,SPECIALITY,MSTATUS,DEPARTMENT "
            ' DOCTOR, PATIENT, SPECIALITY and DEPARTMENT are inner joins, so no row comes back
            ' when the doctor has no speciality row or the speciality has no department. Only
            ' marital status is an outer join, so MSC_DESC may be null.
            strQuery = strQuery & " WHERE THEATBOOK.DO_CODE = DOCTOR.DO_CODE AND"
            strQuery = strQuery & " THEATBOOK.PT_NO = PATIENT.PT_NO AND"
            strQuery = strQuery & " DOCTOR.SP_CODE = SPECIALITY.SP_CODE AND"
            strQuery = strQuery & " PATIENT.MS_CODE = MSTATUS.MS_CODE(+) AND"
            strQuery = strQuery & " SPECIALITY.DP_CODE = DEPARTMENT.DP_CODE AND "
            strQuery = strQuery & " THEATBOOK.PT_NO=? AND THEATBOOK.DO_CODE=?  AND THEATBOOK.TB_SLNO=? "
            ' Markers bind in text order: PT_NO, DO_CODE, then TB_SLNO.
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            cmd.Parameters.AddWithValue("?", If(docode, ""))
            cmd.Parameters.AddWithValue("?", If(tbslno, ""))
            strQuery = strQuery & " ORDER BY THEATBOOK.PT_NO"
            cmd.CommandText = strQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            GetSurgeryDeclarationDetails = dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetSurgeryDeclarationDetails = Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary> 
    ''' Used to display the Surgery Description
    ''' </summary>
    Public Function GetSurgeryDescription(ByVal ptno As String, ByVal dDate As Date, ByVal docode As String, ByVal tbSlno As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim Conn As New OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString
            Conn.Open()
            cmd.Connection = Conn
            ' The inner join to SURMAST means a booking whose SR_CODE has no surgery master row
            ' returns an empty table, not a row with a null description.
            strQuery = " SELECT SURMAST.SRC_DESC, THEATBOOK.PT_NO, THEATBOOK.BKD_DATE"
            strQuery = strQuery & " FROM SURMAST, THEATBOOK "
            strQuery = strQuery & " WHERE  SURMAST.SR_CODE = THEATBOOK.SR_CODE "
            strQuery = strQuery & " AND THEATBOOK.TB_SLNO=? and THEATBOOK.PT_NO = ? AND THEATBOOK.DO_CODE = ? "
            ' Parameters follow the marker order TB_SLNO, PT_NO, DO_CODE, which differs from the
            ' order of the arguments in the signature.
            cmd.Parameters.AddWithValue("?", If(tbSlno, ""))
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            cmd.Parameters.AddWithValue("?", If(docode, ""))
            cmd.CommandText = strQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            GetSurgeryDescription = dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetSurgeryDescription = Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

End Class
