' Reads and writes inpatient rounds (progress) notes in an Oracle-style database over OleDb, along
' with their remarks templates, edit audit rows and logged history. Each public method opens its
' own connection from AppSettings and reloads the table-owner prefix before building SQL by string
' concatenation. Reads load a DataTable from a data reader. Save runs every statement on one
' transaction: it resolves or creates the parent consultation, writes the rounds row, updates the
' cross-visit closure flag, and stamps the consultation's progress-edit date. It then commits, or
' rolls back and rethrows.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
''' <summary>
''' Every method here reads sClinicalUser, so an instance's methods share that prefix, and each
''' method sets it again before use.
''' </summary>
Public Class IpPatientRoundsDAL
    ''' <summary>
    ''' Schema or owner prefix put directly before table names in the SQL, for example prefix &amp;
    ''' "IPPATIENTROUNDS". Each method fills it from AppSettings.GetClinicalUser.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a quoted SQL literal, for example
    ''' O'Brien becomes O''Brien. Every quoted string value in this class passes through here.
    ''' Numbers and dates are appended without it.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Replace(CStr(value), "'", "''")
    End Function

    ''' <summary>
    ''' Returns rounds notes for a patient, newest visit first. When the caller gives neither a
    ''' serial nor a type, the result narrows to the single latest note of that consultation. Text
    ''' filters apply only when non-empty. A cross-visit serial takes precedence over a treatment
    ''' serial, and sPrev = "Y" applies only when both are empty.
    ''' </summary>
    Public Function GetRoundsNotes(ByVal opnKey As String, ByVal patientNo As String, Optional ByVal IrnSlno As Int64 = 0, Optional ByVal type As String = "", Optional ByVal sIpno As String = "", Optional ByVal CvSlno As String = "", Optional ByVal TrSlno As String = "", Optional ByVal sPrev As String = "N") As DataTable
        Dim DbAppSettings As New AppSettings
        Dim oCommand As New OleDbCommand
        Dim oIpConsultDAL As New IPConsultDAL
        Dim oIPProgressNote As New IPProgressNotesDto
        Dim oConnection As New OleDbConnection
        Dim str As String = ""

        Dim IppRoundsAdDt As New DataTable

        Dim dr As OleDbDataReader

        Try
            ' The prefix must be loaded before any SQL text is built, because every table name
            ' below depends on it.
            sClinicalUser = DbAppSettings.GetClinicalUser
            oConnection.ConnectionString = DbAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            ' Looks up the highest serial for this consultation and patient. For serials 1, 2 and
            ' 5 this gives 5, so only note 5 is returned. With no rows nvl yields 0, IrnSlno stays
            ' 0, and the serial filter further down is skipped, so every matching note comes back.
            If IrnSlno = 0 And type = "" Then
                str = "select nvl(max(IRN_SLNO),0) MaxSlNo from " & sClinicalUser & "IPPATIENTROUNDS WHERE OPN_KEY='" & SqlText(opnKey) & "' AND PT_NO='" & SqlText(patientNo) & "'"
                oCommand.CommandText = str
                oIPProgressNote.IRN_SLNO = oCommand.ExecuteScalar()
                IrnSlno = oIPProgressNote.IRN_SLNO
            End If
            ' nvl gives notes with no type 'P' and turns a missing drainage volume or pain score
            ' into 0, so callers can compare the type and read the numbers without null checks.
            str = "SELECT A.OPN_KEY, A.IRN_SLNO, A.IP_NO, A.PT_NO, A.DO_CODE, A.VSD_DATE, A.US_CODE, A.ENT_DATE, A.IRC_ROUNDSDO_CODE, A.IRC_PRINT_DRNAME, "
            str &= " A.IRC_PAIN, A.IRC_SLEEP, A.IRC_MOTION, A.IRC_URINE, A.IRC_DRAINAGE, A.IRC_DRESSING, A.IRC_REMARKS, nvl(A.IRN_DRAINAGEVOL,0) IRN_DRAINAGEVOL , A.CV_SLNO, "
            str &= " A.IRC_TREATFINISH, A.IRD_ROUNDSDATE, A.TR_SLNO, A.IRC_DIET, nvl(A.IRN_PAINSCORE,0) IRN_PAINSCORE , A.IRC_NUTRITION, A.IRC_POSTED, A.IRC_DESIRED,B.DOC_NAME,"
            str &= " A.IRC_CAREPLAN ,nvl(A.IRC_NOTETYPE,'P') IRC_NOTETYPE,nvl(users.usc_realname,users.usc_name) Username,SALUTATION.SAC_ALIAS "
            str &= " FROM  " & sClinicalUser & " IPPATIENTROUNDS A,DOCTOR B,USERS,SALUTATION "
            ' The (+) markers are Oracle outer joins. Notes whose user, doctor or salutation is
            ' missing still appear, with nulls in those columns.
            str &= " WHERE A.PT_NO='" & SqlText(patientNo) & "' and A.US_CODE=USERS.US_CODE(+) and B.SA_CODE=SALUTATION.SA_CODE(+) "
            If opnKey <> "" Then
                str &= " AND A.OPN_KEY='" & SqlText(opnKey) & "' "
            End If
            If sIpno <> "" Then
                str &= " AND A.IP_NO='" & SqlText(sIpno) & "' "
            End If
            ' Only "A" narrows by type. Any other non-empty type just stops the latest-serial
            ' lookup above and returns notes of every type.
            If type = "A" Then
                str &= "  and nvl(A.IRC_NOTETYPE,'P') ='A' "
            End If
            str &= " AND A.IRC_ROUNDSDO_CODE=B.DO_CODE(+)"
            If IrnSlno > 0 Then
                str &= " AND A.IRN_SLNO=" & IrnSlno & " "
            End If
            ' The three branches exclude one another. With both serials empty and sPrev = "Y",
            ' only notes tied to neither a cross visit nor a treatment are returned.
            If CvSlno <> "" Then
                str &= " and A.cv_slno='" & SqlText(CvSlno) & "' "
            ElseIf TrSlno <> "" Then
                str &= " and A.tr_slno='" & SqlText(TrSlno) & "' "
            ElseIf sPrev = "Y" Then
                str &= " and A.cv_slno is null and tr_slno is null "
            End If
            str &= "order by A.VSD_DATE DESC, A.IRD_ROUNDSDATE DESC"
            oCommand.CommandText = str
            dr = oCommand.ExecuteReader
            ' The Using block closes the reader once Load has copied the rows, and before the
            ' connection is closed.
            Using dr
                IppRoundsAdDt.Load(dr)
            End Using
            oConnection.Close()
            Return IppRoundsAdDt
        Catch ex As Exception
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns all active remarks templates (ROUNDS_STATUS = 'Y') with every column, sorted by
    ''' description for display.
    ''' </summary>
    Public Function RemarksTemplate() As DataTable
        Dim DbAppSettings As New AppSettings
        Dim oCommand As New OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim str As String = ""
        Dim RmTmDt As New DataTable
        Try

            sClinicalUser = DbAppSettings.GetClinicalUser
            oConnection.ConnectionString = DbAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection

            str = "select * from " & sClinicalUser & "ROUNDSNOTESMAST where ROUNDS_STATUS='Y' order by ROUNDS_DESC"
            oCommand.CommandText = str


            Using dr As OleDbDataReader = oCommand.ExecuteReader
                RmTmDt.Load(dr)
            End Using
            oConnection.Close()
            Return RmTmDt
        Catch ex As Exception
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Inserts or replaces one rounds note and returns True after commit. IrnSlno = 0 creates a new
    ''' serial. A non-zero IrnSlno deletes that row and inserts it again with the new values.
    ''' nOpnkey &gt; 0 ties the note to an existing consultation. Any failure rolls back the whole
    ''' transaction, logs the error, and throws a wrapped exception.
    ''' </summary>
    Public Function Save(ByVal _ProgressDto As IPProgressNotesDto, ByVal _IPConsultDto As IPConsultDto, ByVal IrnSlno As Long, Optional ByVal nOpnkey As Double = 0, Optional ByVal HdnEdit As String = "N") As Boolean
        Dim DbAppSettings As New AppSettings
        Dim oIPCommDAL As New ClassDbFunctions
        Dim oIpConsultDAL As New IPConsultDAL
        Dim oIPSQL As New IPConsultDto
        Dim ocommand As New OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim oTransaction As OleDbTransaction
        Dim varSqlString, sVisitSlNo, sPtNo, sDoCode As String
        varSqlString = ""
        sVisitSlNo = ""
        sPtNo = ""
        sDoCode = ""
        Try
            sClinicalUser = DbAppSettings.GetClinicalUser
            ' The consultation is looked up by key only when editing with a key. Otherwise it is
            ' matched on the visit fields of _IPConsultDto. This lookup runs before this method
            ' opens its own connection.
            If HdnEdit = "Y" And nOpnkey > 0 Then
                oIPSQL = oIpConsultDAL.GetIPConsultation(CLng(nOpnkey))
            Else
                oIPSQL = oIpConsultDAL.GetIPConsultation(_IPConsultDto.VisitSlNo, _IPConsultDto.PatientNo, _IPConsultDto.DoctorCode, _IPConsultDto.VisitDate, _IPConsultDto.CVSlno, _IPConsultDto.TRSlno, _IPConsultDto.PrevEntDate)
            End If

            oConnection.ConnectionString = DbAppSettings.GetConnectionString
            oConnection.Open()
            ocommand.Connection = oConnection
            ' Every statement from here until Commit runs on this transaction, so a failed insert
            ' also undoes the delete, the consultation insert and the updates.
            oTransaction = oConnection.BeginTransaction
            ocommand.Transaction = oTransaction

            ' The caller's visit, doctor and patient values are kept here because _IPConsultDto
            ' may be replaced below. They are restored later if the replacement lacks them.
            sVisitSlNo = _IPConsultDto.VisitSlNo
            sDoCode = _IPConsultDto.DoctorCode
            sPtNo = _IPConsultDto.PatientNo

            ' A caller-supplied key overrides whatever key the lookup returned.
            If nOpnkey > 0 Then
                oIPSQL.OpnKey = CLng(nOpnkey)
            End If

            ' A zero key means no consultation exists yet. A new one is saved with this connection
            ' and transaction, and otherwise the looked-up consultation is used.
            If oIPSQL.OpnKey = 0 Then
                _IPConsultDto = oIpConsultDAL.Save(_IPConsultDto, oConnection, oTransaction)
            Else
                _IPConsultDto = oIPSQL
            End If

            ' The insert below needs a real consultation key, so the method stops here and the
            ' rollback in the Catch undoes any partial work.
            If _IPConsultDto.OpnKey = 0 Then
                Throw New Exception("Failed to Save IPConsultation.")
            End If

            ' A new note takes one more than the highest serial of the consultation. For existing
            ' serials 1 to 3 it gets 4, and for a consultation with no notes nvl gives 0 + 1 = 1.
            If IrnSlno = 0 Then
                varSqlString = "Select nvl(max(IRN_SLNO),0)+1 MaxSlNo from " & sClinicalUser & "IPPATIENTROUNDS WHERE OPN_KEY=" & _IPConsultDto.OpnKey
                ocommand.CommandText = varSqlString
                _ProgressDto.IRN_SLNO = ocommand.ExecuteScalar()
            Else
                _ProgressDto.IRN_SLNO = IrnSlno
                ' An edit is done as delete then insert under the same key and serial, so the row
                ' is fully rewritten. The transaction keeps the old row if the insert fails.
                varSqlString = "Delete from " & sClinicalUser & "IPPATIENTROUNDS where opn_key=" & _IPConsultDto.OpnKey() & " and IRN_SLNO=" & _ProgressDto.IRN_SLNO & ""
                ocommand.CommandText = varSqlString
                ocommand.ExecuteNonQuery()
            End If
            If _IPConsultDto.VisitSlNo.Trim = Nothing Then
                _IPConsultDto.VisitSlNo = ""
            End If
            ' Empty visit, patient or doctor values on the resolved consultation fall back to the
            ' values the caller passed in.
            If _IPConsultDto.VisitSlNo.Trim = "" Then
                _IPConsultDto.VisitSlNo = sVisitSlNo
            End If
            If _IPConsultDto.PatientNo.Trim = "" Then
                _IPConsultDto.PatientNo = sPtNo
            End If
            If _IPConsultDto.DoctorCode.Trim = "" Then
                _IPConsultDto.DoctorCode = sDoCode
            End If


            varSqlString = "INSERT INTO " & sClinicalUser & "IPPATIENTROUNDS (IRN_slno, opn_key, IP_NO, PT_NO, DO_CODE, VSD_DATE, US_CODE, IRC_pain, IRC_sleep, "
            varSqlString &= "IRC_motion,IRC_urine, IRC_drainage,IRN_drainageVOL,IRC_dressing,IRC_remarks,ENT_DATE, "
            varSqlString &= "IRC_ROUNDSDO_CODE, IRC_PRINT_DRNAME, CV_SLNO, IRC_TREATFINISH, IRD_ROUNDSDATE, "
            varSqlString &= "TR_SLNO, IRC_DIET, IRN_PAINSCORE, IRC_NUTRITION,IRC_POSTED, IRC_DESIRED,IRC_MHCODE,IRC_CAREPLAN,IRC_NOTETYPE) "
            varSqlString &= "VALUES (" & _ProgressDto.IRN_SLNO & ", "
            varSqlString &= "" & _IPConsultDto.OpnKey & ", "
            varSqlString &= "'" & SqlText(_IPConsultDto.VisitSlNo) & "', "
            varSqlString &= "'" & SqlText(_IPConsultDto.PatientNo) & "', "
            varSqlString &= "'" & SqlText(_IPConsultDto.DoctorCode) & "', "
            ' VSD_DATE is chosen in order: the previous visit date if it is set, then the chosen
            ' rounds date when IRD_ROUNDSDATESelect = "Y", and otherwise the current time. Dates
            ' are formatted with the invariant culture so the text always matches the dd/MM/yyyy
            ' hh24:mi:ss mask, whatever the server culture.
            If _ProgressDto.PrevVsdDate <> Nothing Then
                varSqlString &= "to_date('" & _ProgressDto.PrevVsdDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
            ElseIf _ProgressDto.IRD_ROUNDSDATESelect = "Y" Then
                varSqlString &= "to_date('" & _ProgressDto.IRD_ROUNDSDATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
            Else

                varSqlString &= "to_date('" & Date.Now.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
            End If
            ' The author's user code comes from the web session, so this method needs a live
            ' HttpContext.
            varSqlString &= "'" & SqlText(HttpContext.Current.Session("UserCode")) & "', "
            varSqlString &= "'" & SqlText(_ProgressDto.IRC_PAIN) & "', "
            varSqlString &= "'" & SqlText(_ProgressDto.IRC_SLEEP) & "', "
            varSqlString &= "'" & SqlText(_ProgressDto.IRC_MOTION) & "', "
            varSqlString &= "'" & SqlText(_ProgressDto.IRC_URINE) & "', "
            varSqlString &= "'" & SqlText(_ProgressDto.IRC_DRAINAGE) & "', "
            varSqlString &= "" & _ProgressDto.IRN_DRAINAGEVOL & ", "
            varSqlString &= "'" & SqlText(_ProgressDto.IRC_DRESSING) & "', "
            varSqlString &= "'" & SqlText(_ProgressDto.IRC_REMARKS) & "', "
            ' ENT_DATE is always the time of this save, including on edits, because the old row
            ' has just been deleted.
            varSqlString &= "to_date('" & Date.Now.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
            varSqlString &= "'" & SqlText(_ProgressDto.IRC_ROUNDSDO_CODE) & "', "
            ' IRC_PRINT_DRNAME is always written as 'N'.
            varSqlString &= "'N', "
            varSqlString &= "'" & SqlText(_ProgressDto.CV_SLNO) & "', "
            varSqlString &= "'" & SqlText(_ProgressDto.IRC_TREATFINISH) & "', "
            ' IRD_ROUNDSDATE is stored only when a rounds date was explicitly chosen, and
            ' otherwise it is NULL.
            If _ProgressDto.IRD_ROUNDSDATESelect = "Y" Then
                varSqlString &= "to_date('" & _ProgressDto.IRD_ROUNDSDATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
            Else
                varSqlString &= "NULL, "
            End If
            varSqlString &= "'" & SqlText(_ProgressDto.TR_SLNO) & "', "
            varSqlString &= "'" & SqlText(_ProgressDto.IRC_DIET) & "', "
            varSqlString &= "" & _ProgressDto.IRN_PAINSCORE & ", "
            varSqlString &= "'" & SqlText(_ProgressDto.IRC_NUTRITION) & "', "
            varSqlString &= "'" & SqlText(_ProgressDto.IRC_POSTED) & "', "
            ' The last three values are the session's hoCode, the care plan and the note type, in
            ' the same order as the IRC_MHCODE, IRC_CAREPLAN and IRC_NOTETYPE columns.
            varSqlString &= "'" & SqlText(_ProgressDto.IRC_DESIRED) & "','" & SqlText(HttpContext.Current.Session("hoCode")) & "','" & SqlText(_ProgressDto.CarePlan) & "','" & SqlText(_ProgressDto.NotesType) & "') "
            ocommand.CommandText = varSqlString
            ocommand.ExecuteNonQuery()

            ' Marking treatment finished closes the linked inpatient cross visit. The nvl
            ' condition changes only rows still open, so saving again leaves the first closing
            ' date in place.
            If _ProgressDto.IRC_TREATFINISH = "Y" And _ProgressDto.CV_SLNO <> "" Then
                varSqlString = "Update PatCrossVisit set cvc_close='Y', Cvd_Closeddate=to_date('" & Date.Now.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), Cvc_Closeduscode='" & SqlText(_IPConsultDto.UserCode) & "' where cv_slno='" & SqlText(_ProgressDto.CV_SLNO) & "' and cvc_ipop='I' and nvl(cvc_close,'N')='N'"
                ocommand.CommandText = varSqlString
                ocommand.ExecuteNonQuery()
            ElseIf _ProgressDto.IRC_TREATFINISH = "N" And _ProgressDto.CV_SLNO <> "" Then
                ' Setting the finished flag back to "N" reopens the cross visit and clears its
                ' closing date. Only rows currently closed are affected. Any other flag value
                ' leaves the cross visit untouched.
                varSqlString = "Update PatCrossVisit set cvc_close='N', Cvd_Closeddate=NULL, Cvc_Closeduscode='" & SqlText(_IPConsultDto.UserCode) & "' where cv_slno='" & SqlText(_ProgressDto.CV_SLNO) & "' and cvc_ipop='I' and nvl(cvc_close,'N')='Y'"
                ocommand.CommandText = varSqlString
                ocommand.ExecuteNonQuery()
            End If

            ' Stamps the consultation with the database time of the latest progress-note change,
            ' inside the same transaction.
            varSqlString = "Update " & sClinicalUser & "IPPATIENTCONSULT set IPD_PROGRESSEDITDATE=sysdate where opn_key= " & _IPConsultDto.OpnKey & ""
            ocommand.CommandText = varSqlString
            ocommand.ExecuteNonQuery()

            oTransaction.Commit()
            oConnection.Close()

            Return True
        Catch ex As Exception
            ' The transaction is Nothing if the failure happened before BeginTransaction, for
            ' example during the consultation lookup, so Rollback is skipped.
            If oTransaction IsNot Nothing Then oTransaction.Rollback()
            DbAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The error text is checked for the constraint name PR_IPPATIENTROUNDS, so that a
            ' duplicate serial gives the caller a distinct message.
            If ex.Message.Contains("PR_IPPATIENTROUNDS") Then
                Throw New Exception("Primary Key Violation Found.", ex)
            Else
                Throw New Exception("Failed to Save Progress Notes.", ex)
            End If
        Finally
            ' Runs on both the success and failure paths, after Commit or Rollback.
            ocommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists edit-audit rows not yet viewed (IEC_VIEWUSCODE is null) within a date range. Each row
    ''' is joined to admission, patient, doctor, bed and room details for display. Optional patient,
    ''' admission and doctor filters apply only when non-empty.
    ''' </summary>
    Public Function GetRounsEditDetails(ByVal dFromDate As Date, ByVal dTodate As Date, Optional ByVal ptno As String = "", Optional ByVal ipno As String = "", Optional ByVal docode As String = "") As DataTable

        Dim DbAppSettings As New AppSettings
        Dim oCommand As New OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim str As String = ""
        Dim RmTmDt As New DataTable
        Try

            sClinicalUser = DbAppSettings.GetClinicalUser
            oConnection.ConnectionString = DbAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection


            ' The patient name is built as the salutation alias with its dots removed, then ". "
            ' and the name, and initcap then capitalises each word.
            str = "select OPN_KEY, IPROUNDSEDIT.DO_CODE, IPROUNDSEDIT.US_CODE, IED_EDTDATE, IEC_TYPE, IEC_VIEWUSCODE, IED_VIEWDATE,initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || IPADMISS.PTC_PTNAME) PTC_PTNAME,DOC_NAME ,"
            str &= " IPROUNDSEDIT.PT_NO,IPROUNDSEDIT.IP_NO,IPADMISS.IPD_DATE,IPADMISS.BD_CODE, "
            ' Builds an age such as "3Y 5D " from the admission's year, month and day parts. Each
            ' decode drops a part that is zero or null, so years 3, months 0 and days 5 give "3Y
            ' 5D ".
            str &= " decode(nvl(IPADMISS.PTN_YEARAGE,0),0,'',IPADMISS.PTN_YEARAGE ||'Y ') || decode(nvl(IPADMISS.PTN_MONTHAGE,0),0,'',IPADMISS.PTN_MONTHAGE || 'M ') || decode(nvl(IPADMISS.PTN_DAYAGE,0),0,'',IPADMISS.PTN_DAYAGE ||'D ') as PtAge,"
            ' Sex codes M, F, T and O are spelled out, and any other code, including null, also
            ' becomes Other.
            str &= " DECODE (Patient.PTC_SEX, 'M', 'Male','F', 'Female','T','Transgender','O','Other','Other') PTC_SEX ,NVL(roommaster.RMC_DESC,'') as RMC_DESC, bed.bdc_no "
            str &= " from " & sClinicalUser & "IPROUNDSEDIT,PATIENT,DOCTOR,IPADMISS,SALUTATION,roommaster,BED where "
            str &= " IPROUNDSEDIT.ip_no=IPADMISS.ip_no and ipadmiss.sa_code=salutation.sa_code(+) and"
            str &= " IPROUNDSEDIT.PT_NO=PATIENT.PT_NO and IPROUNDSEDIT.DO_CODE=DOCTOR.DO_CODE and "
            ' The bed join is an inner join, so admissions without a matching bed are left out,
            ' while a missing room only leaves RMC_DESC empty.
            str &= " ipadmiss.bd_code=BED.bd_code and roommaster.RM_CODE(+)=BED.RM_CODE and "
            ' The range covers whole days at both ends: a from date of the 5th and a to date of
            ' the 7th run from 00:00:00 on the 5th to 23:59:59 on the 7th. Only the date part of
            ' each argument is used.
            str &= " IED_EDTDATE between TO_DATE('" & dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') and   "
            str &= " TO_DATE('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            str &= " AND IEC_VIEWUSCODE is null "
            If ptno <> "" Then
                str &= " and IPROUNDSEDIT.PT_NO='" & SqlText(ptno) & "'  "
            End If
            If ipno <> "" Then
                str &= " and IPROUNDSEDIT.ip_no='" & SqlText(ipno) & "'  "
            End If
            If docode <> "" Then
                str &= " and IPROUNDSEDIT.DO_CODE='" & SqlText(docode) & "'  "
            End If

            oCommand.CommandText = str


            Using dr As OleDbDataReader = oCommand.ExecuteReader
                RmTmDt.Load(dr)
            End Using
            oConnection.Close()
            Return RmTmDt
        Catch ex As Exception
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same filters as GetRoundsNotes, but read from the logged copies in IPPATIENTROUNDS_LOG, so
    ''' one note can return several versions, each with IRD_LOGDATE. The latest-serial default is
    ''' worked out from the log table too.
    ''' </summary>
    Public Function GetRoundsNotesHistory(ByVal opnKey As String, ByVal patientNo As String, Optional ByVal IrnSlno As Int64 = 0, Optional ByVal type As String = "", Optional ByVal sIpno As String = "", Optional ByVal CvSlno As String = "", Optional ByVal TrSlno As String = "", Optional ByVal sPrev As String = "N") As DataTable
        Dim DbAppSettings As New AppSettings
        Dim oCommand As New OleDbCommand
        Dim oIpConsultDAL As New IPConsultDAL
        Dim oIPProgressNote As New IPProgressNotesDto
        Dim oConnection As New OleDbConnection
        Dim str As String = ""

        Dim IppRoundsAdDt As New DataTable

        Dim dr As OleDbDataReader

        Try
            sClinicalUser = DbAppSettings.GetClinicalUser
            oConnection.ConnectionString = DbAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            ' With neither serial nor type, only the highest logged serial for this consultation
            ' and patient is returned, with all its logged versions. An empty log leaves the
            ' serial at 0 and applies no serial filter.
            If IrnSlno = 0 And type = "" Then
                str = "select nvl(max(IRN_SLNO),0) MaxSlNo from " & sClinicalUser & "IPPATIENTROUNDS_LOG WHERE OPN_KEY='" & SqlText(opnKey) & "' AND PT_NO='" & SqlText(patientNo) & "'"
                oCommand.CommandText = str
                oIPProgressNote.IRN_SLNO = oCommand.ExecuteScalar()
                IrnSlno = oIPProgressNote.IRN_SLNO
            End If
            str = "SELECT A.OPN_KEY, A.IRN_SLNO, A.IP_NO, A.PT_NO, A.DO_CODE, A.VSD_DATE, A.US_CODE, A.ENT_DATE, A.IRC_ROUNDSDO_CODE, A.IRC_PRINT_DRNAME, "
            str &= " A.IRC_PAIN, A.IRC_SLEEP, A.IRC_MOTION, A.IRC_URINE, A.IRC_DRAINAGE, A.IRC_DRESSING, A.IRC_REMARKS, nvl(A.IRN_DRAINAGEVOL,0) IRN_DRAINAGEVOL , A.CV_SLNO, "
            str &= " A.IRC_TREATFINISH, A.IRD_ROUNDSDATE, A.TR_SLNO, A.IRC_DIET, nvl(A.IRN_PAINSCORE,0) IRN_PAINSCORE , A.IRC_NUTRITION, A.IRC_POSTED, A.IRC_DESIRED,B.DOC_NAME,"
            ' The salutation join of the live query is absent here, so there is no SAC_ALIAS
            ' column. Callers that share code with GetRoundsNotes must not expect that column.
            str &= " A.IRC_CAREPLAN ,nvl(A.IRC_NOTETYPE,'P') IRC_NOTETYPE,A.IRD_LOGDATE,nvl(USERS.usc_REALNAME,usc_name) username "
            str &= " FROM  " & sClinicalUser & " IPPATIENTROUNDS_LOG A,DOCTOR B,USERS "
            str &= " WHERE A.PT_NO='" & SqlText(patientNo) & "'"
            If opnKey <> "" Then
                str &= " AND A.OPN_KEY='" & SqlText(opnKey) & "' "
            End If
            If sIpno <> "" Then
                str &= " AND A.IP_NO='" & SqlText(sIpno) & "' "
            End If
            If type = "A" Then
                str &= "  and nvl(A.IRC_NOTETYPE,'P') ='A' "
            End If
            str &= " AND A.IRC_ROUNDSDO_CODE=B.DO_CODE(+)"

            str &= " AND A.US_CODE=USERS.US_CODE(+)"
            If IrnSlno > 0 Then
                str &= " AND A.IRN_SLNO=" & IrnSlno & " "
            End If
            If CvSlno <> "" Then
                str &= " and A.cv_slno='" & SqlText(CvSlno) & "' "
            ElseIf TrSlno <> "" Then
                str &= " and A.tr_slno='" & SqlText(TrSlno) & "' "
            ElseIf sPrev = "Y" Then
                str &= " and A.cv_slno is null and tr_slno is null "
            End If
            ' Rows are grouped by rounds date, newest first, then by serial ascending. Within one
            ' serial the newest logged version comes first, so two versions of serial 2 on the
            ' same rounds date show the later log entry first.
            str &= "order by A.IRD_ROUNDSDATE DESC,A.IRN_SLNO, A.IRD_LOGDATE DESC"
            oCommand.CommandText = str
            dr = oCommand.ExecuteReader
            Using dr
                IppRoundsAdDt.Load(dr)
            End Using
            oConnection.Close()
            Return IppRoundsAdDt
        Catch ex As Exception
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function
End Class
