' Data access for physiotherapy requests, result sessions, templates, and the service charges
' raised for admitted patients, run against an Oracle database through OleDb. Each public method
' opens its own connection from AppSettings, reads the schema prefix into sClinicalUser, runs its
' SQL and returns a DataTable, Boolean or String. Methods that write put all their statements in
' one transaction, which commits on success and rolls back on any exception. Exceptions are not
' rethrown: they are logged through AppSettings.SaveTextToFile and turned into False or Nothing,
' so callers must check the return value. The hospital code, the user code and the logged request
' URL all come from HttpContext.Current, so the methods expect to run inside an ASP.NET request.
Imports System.Data.OleDb
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web.HttpContext

''' <summary>
''' Keeps no connection between calls: each method creates its own OleDbConnection and OleDbCommand
''' and disposes them in Finally, so the only state shared across calls is sClinicalUser.
''' </summary>
Public Class PhysiotherapyDAL

    ''' <summary>
    ''' Schema prefix for the clinical tables, overwritten from AppSettings.GetClinicalUser at the
    ''' start of most methods. It is joined directly onto table names with no separator, so the
    ''' configured value must be empty or already end in whatever the SQL needs between owner and
    ''' table. Because it is an instance field, overlapping calls on one instance write the same
    ''' variable.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Appends a positional parameter. OleDb ignores the name "?" and binds values strictly in the
    ''' order they were added, so each call must follow the order of the ? marks in the command
    ''' text. Nothing is replaced by DBNull.Value so that a missing value is sent as SQL NULL; other
    ''' values keep their runtime type.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal command As OleDbCommand, ByVal value As Object)
        command.Parameters.AddWithValue("?", If(value Is Nothing, CObj(DBNull.Value), value))
    End Sub

#Region " Insert and Save Data "

    ''' <summary>
    ''' Rewrites an existing physiotherapy request in a single-statement transaction and returns
    ''' True once it is committed. OPIP chooses the row key: "IP" matches IP_NO and "OP" matches
    ''' VSC_SLNO, and both also match DO_CODE. Text values are embedded as quoted literals with each
    ''' single quote doubled, so a value it's becomes 'it''s'.
    ''' </summary>
    Public Function PhysiotherapyUpdate(ByVal PhysioDto As PhysiotherapyDto, ByVal OPIP As String) As Boolean

        Dim _appSettings As New AppSettings
        Dim _dbFunctions As New ClassDbFunctions
        Dim bOldMethod As Boolean
        Dim _tPhysioData As OleDbTransaction
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim sQuery As String = ""

        Try
            sClinicalUser = _appSettings.GetClinicalUser()
            bOldMethod = _appSettings.GetVitalsOldMethod()

            ' Opening the connection is inside Try, so a bad connection string or an unreachable
            ' server is logged and returned as False like any other failure.
            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection
            ' The transaction starts before any SQL runs and is attached to the command. OleDb
            ' refuses to execute a command on a connection with a pending local transaction unless
            ' the command carries that transaction.
            _tPhysioData = _oleDbConnection.BeginTransaction()
            _oleDbCommand.Transaction = _tPhysioData
            With PhysioDto
                ' A zero code means there is no saved request to update. No statement is built in
                ' that case, the empty command text makes execution throw, and the method logs the
                ' error and returns False without touching the table.
                If .PhysioTherapyCode <> 0 Then
                    sQuery = "UPDATE " & sClinicalUser & "Physiotherapy SET "
                    ' Diagnosis and treatment are trimmed before quoting; the status and doctor
                    ' codes are stored as given.
                    sQuery = sQuery & " DIAGNOSIS ='" & Replace((Trim(.Diagnosis)), "'", "''") & "'"
                    sQuery = sQuery & " ,TREATMENT ='" & Replace((Trim(.Treatment)), "'", "''") & "'"
                    sQuery = sQuery & " ,REQ_STATUS ='" & Replace(.ReqStatus, "'", "''") & "'"
                    sQuery = sQuery & " ,PHYSIO_DOCODE ='" & Replace(.PhysioDoCode, "'", "''") & "'"
                    ' ReqStatus "N" clears both schedule dates, and any other status writes
                    ' PhysiogStartDate and PhysioEndDate. Dates are formatted with the invariant
                    ' culture as dd/MM/yyyy to match the TO_DATE mask, so 5 March 2024 becomes
                    ' '05/03/2024' whatever the web server's regional settings are.
                    If .ReqStatus = "N" Then
                        sQuery = sQuery + ",PHY_STARTDATE=Null"
                        sQuery = sQuery + ",PHY_ENDDATE=Null"
                    Else
                        sQuery = sQuery & ",PHY_STARTDATE=to_date('" & .PhysiogStartDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy')"
                        sQuery = sQuery & ",PHY_ENDDATE=to_date('" & .PhysioEndDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy')"
                    End If
                    ' ENT_DATE takes the database server's SYSDATE rather than a time supplied by
                    ' the caller.
                    sQuery = sQuery & ",ENT_DATE=sysdate "
                    ' IP rows also reset ADM_Date to SYSDATE. OP rows store VisitDate with its
                    ' time, formatted HH:mm:ss and parsed with the hh24 mask, so an afternoon time
                    ' such as 14:05:00 keeps its 24-hour value.
                    If OPIP = "IP" Then
                        sQuery = sQuery & ",ADM_Date=sysdate"
                        sQuery = sQuery & " WHERE IP_NO='" & Replace(.IpNo, "'", "''") & "'  and  do_code='" & Replace(.DocCode, "'", "''") & "'"
                    ElseIf OPIP = "OP" Then
                        sQuery = sQuery & ",VSD_Date=to_date('" & .VisitDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')"
                        sQuery = sQuery & " WHERE  VSC_SLNO='" & Replace(.VisitSlno, "'", "''") & "' and  do_code='" & Replace(.DocCode, "'", "''") & "'"
                    End If


                End If
            End With

            _oleDbCommand.CommandText = sQuery
            _oleDbCommand.ExecuteNonQuery()
            ' The commit runs only after the update succeeds. An exception anywhere above jumps to
            ' Catch, where the still-open transaction is rolled back.
            _tPhysioData.Commit()
            _oleDbConnection.Close()
            Return True
        Catch ex As Exception
            ' The transaction variable is still Nothing if the connection failed to open, which is
            ' why it is checked before Rollback. The log line records the class and method names
            ' from reflection, the exception message and the raw request URL.
            If _tPhysioData IsNot Nothing Then _tPhysioData.Rollback()
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Finally disposes the command and the connection on every path, including the early
            ' Return True, so cleanup does not depend on the Close call above.
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one template row (serial, name, description, status, department, user, doctor) in
    ''' its own transaction. Name and description are trimmed, and every value, including the user
    ''' code read through the DTO type, goes in as a quoted literal with single quotes doubled. A
    ''' duplicate key or any other database error is logged and reported as False.
    ''' </summary>
    Public Function SvaePhysioTherapyTemplate(ByVal PhysioDto As PhysiotherapyDto) As Boolean
        Dim _appSettings As New AppSettings
        Dim _dbFunctions As New ClassDbFunctions
        Dim bOldMethod As Boolean
        Dim _tPhysioData As OleDbTransaction
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim sQuery As String = ""
        Dim str As String = ""

        Try
            sClinicalUser = _appSettings.GetClinicalUser()
            bOldMethod = _appSettings.GetVitalsOldMethod()
            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection
            _tPhysioData = _oleDbConnection.BeginTransaction()
            _oleDbCommand.Transaction = _tPhysioData
            _oleDbCommand.CommandText = str
            With PhysioDto
                ' The column order in the INSERT list must match the value order built on the next
                ' lines: serial, name, description, status, department, user, doctor.
                str = " INSERT INTO " & sClinicalUser & "PHYSIOTHERAPYTEMPLATE(PHYSIO_SLNO,PHYSIO_NAME,PHYSIO_DESC,"
                str = str & "PHYSIO_STATS,DP_CODE,US_CODE,DO_CODE"
                str = str & ")VALUES( '"
                str = str & Replace(.PhysioSlno, "'", "''") & "','" & Replace((Trim(.PhysioName)), "'", "''") & "'"
                str = str & ",'" & Replace((Trim(.PhysioDesc)), "'", "''") & "','" & Replace(.Status, "'", "''") & "','" & Replace(.DeptCode, "'", "''") & "'"
                str = str & ",'" & Replace(DirectCast(PhysioDto, DTO).UserCode, "'", "''") & "'"
                str = str & ",'" & Replace(.DocCode, "'", "''") & "')"

            End With
            ' The finished statement is assigned to the command only here, once it is complete.
            _oleDbCommand.CommandText = str
            _oleDbCommand.ExecuteNonQuery()
            _tPhysioData.Commit()
            _oleDbConnection.Close()
            Return True
        Catch ex As Exception
            If _tPhysioData IsNot Nothing Then _tPhysioData.Rollback()
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function


#End Region


#Region "Save "
    ''' <summary>
    ''' Replaces the saved outcome of one session, identified by PhysioCode, ResultDate and PhyCnt,
    ''' in a single transaction. It updates the session status, removes the old detail and equipment
    ''' rows (and, for admitted patients, the unbilled service rows), then inserts fresh rows from
    ''' lstPhysioresult. Entries flagged Deleted are not reinserted, and when every entry is flagged
    ''' the session goes back to status 'N' instead of 'Y'. For an admitted patient, each unbilled
    ''' entry also gets a priced PATSERVICE charge. Any failure rolls all of this back and returns
    ''' False.
    ''' </summary>
    Public Function SavePhysioTherapyResult(ByVal PhysioDto As PhysioResultDTO) As Boolean
        Dim _appSettings As New AppSettings
        Dim _dbFunctions As New ClassDbFunctions
        Dim bOldMethod As Boolean
        Dim scopeTransaction As OleDbTransaction
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim sQuery As String = ""
        Dim str As String = ""
        Dim slno As String
        Try
            sClinicalUser = _appSettings.GetClinicalUser()
            bOldMethod = _appSettings.GetVitalsOldMethod()

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection

            ' Every statement in this method runs on this one transaction, the rate lookups
            ' included, so they see the deletes and inserts made earlier in the same save.
            scopeTransaction = _oleDbConnection.BeginTransaction()
            _oleDbCommand.Transaction = scopeTransaction

            Dim ResultDto As New List(Of PhysiotherapyDto)
            ' Collects the entries the user marked Deleted. Only their count is used, to decide
            ' whether the whole session has been emptied: 3 entries with 3 deleted gives status
            ' 'N', and 3 entries with 1 deleted gives 'Y'.
            ResultDto = (From _physioTemp In PhysioDto.lstPhysioresult Where _physioTemp.Deleted = True Select _physioTemp).ToList

            ' With an empty list no statement runs, but the transaction is still committed and
            ' True is returned.
            If PhysioDto.lstPhysioresult.Count > 0 Then
                With PhysioDto
                    ' Parameters are cleared before each statement because one command object is
                    ' reused through the whole transaction, and leftover values would shift the
                    ' positional binding.
                    _oleDbCommand.Parameters.Clear()
                    If ResultDto.Count = PhysioDto.lstPhysioresult.Count Then
                        sQuery = "UPDATE " & sClinicalUser & "PHYSIOTHERAPYRESULT SET PHY_RESULTSTATUS='N'"
                        ' PHY_VSCSLNO receives VisitNo when OPIP is "OP" and IPNo for any other
                        ' value, so the same column holds either number.
                        If .OPIP = "OP" Then
                            sQuery = sQuery + " , PHY_VSCSLNO=?"
                            AddParameter(_oleDbCommand, .VisitNo)
                        Else
                            sQuery = sQuery + ", PHY_VSCSLNO=?"
                            AddParameter(_oleDbCommand, .IPNo)
                        End If

                        ' The first ? of this statement was bound in the branch above, so
                        ' PhysioCode and PhyCnt must be added after it, at the shared lines below,
                        ' to line up with these two marks.
                        sQuery = sQuery & " WHERE PHYSIOCODE=? AND PHYCNT=?"
                        sQuery = sQuery & " AND PHY_RESULTDATE=TO_DATE('" & .ResultDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                    Else

                        sQuery = "UPDATE " & sClinicalUser & "PHYSIOTHERAPYRESULT SET PHY_RESULTSTATUS='Y'"
                        If .OPIP = "OP" Then
                            sQuery = sQuery + " , PHY_VSCSLNO=?"
                            AddParameter(_oleDbCommand, .VisitNo)
                        Else
                            sQuery = sQuery + ", PHY_VSCSLNO=?"
                            AddParameter(_oleDbCommand, .IPNo)
                        End If

                        sQuery = sQuery & " WHERE PHYSIOCODE=? AND PHYCNT=?"
                        sQuery = sQuery & " AND PHY_RESULTDATE=TO_DATE('" & .ResultDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"

                    End If
                    ' Shared by both branches: binds the WHERE keys in the order PHYSIOCODE then
                    ' PHYCNT, after the PHY_VSCSLNO value.
                    AddParameter(_oleDbCommand, .PhysioCode)
                    AddParameter(_oleDbCommand, .PhyCnt)
                    _oleDbCommand.CommandText = sQuery
                    _oleDbCommand.ExecuteNonQuery()

                    ' For admitted patients, deletes the charges raised earlier for this session:
                    ' PATSERVICE rows whose SV_SLNO appears in the session's detail rows and whose
                    ' DMC_SLNO is still null. Rows that already carry a DMC_SLNO are kept. This
                    ' must run before the detail rows are deleted, because the subquery finds the
                    ' charges through them.
                    If (.OPIP = "IP") Then
                        sQuery = " delete From PATSERVICE where  SV_SLNO in(select distinct(PRC_SVSLNO) "
                        sQuery = sQuery & "          From " & sClinicalUser & "PHYSIOTHERAPYRESULTDETL where  PRN_PHYSIOCODE=? and "
                        ' The format dd/MM/yyy prints a four-digit year in full (2024 stays 2024),
                        ' so it still matches the dd/MM/yyyy mask.
                        sQuery = sQuery & "         PRD_RESULTDATE=TO_DATE('" & .ResultDate.ToString("dd/MM/yyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                        sQuery = sQuery & "       and  PRN_PHYCNT=?) and DMC_SLNO is null"
                        _oleDbCommand.Parameters.Clear()
                        AddParameter(_oleDbCommand, .PhysioCode)
                        AddParameter(_oleDbCommand, .PhyCnt)

                        _oleDbCommand.CommandText = sQuery
                        _oleDbCommand.ExecuteNonQuery()
                    End If

                    ' Old detail rows for the session are removed outright and the loop below
                    ' writes the full current set, so a save replaces the previous rows rather
                    ' than merging with them.
                    sQuery = "DELETE FROM " & sClinicalUser & "PHYSIOTHERAPYRESULTDETL "
                    sQuery = sQuery & " WHERE PRN_PHYSIOCODE=? AND  PRD_RESULTDATE=TO_DATE('" & .ResultDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                    sQuery = sQuery & " AND  PRN_PHYCNT=? "
                    _oleDbCommand.Parameters.Clear()
                    AddParameter(_oleDbCommand, .PhysioCode)
                    AddParameter(_oleDbCommand, .PhyCnt)

                    _oleDbCommand.CommandText = sQuery
                    _oleDbCommand.ExecuteNonQuery()
                    ' Equipment rows are deleted by the same three keys, with PRD_RESULTDATE taken
                    ' from the session's ResultDate again.
                    sQuery = " Delete From " & sClinicalUser & " PHYSIOTHERAPYEQUIPDETL where  PRN_PHYSIOCODE=? "
                    sQuery = sQuery & " and  PRD_RESULTDATE=TO_DATE('" & .ResultDate.ToString("dd/MM/yyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                    sQuery = sQuery & "  and  PRN_PHYCNT=? "
                    _oleDbCommand.Parameters.Clear()
                    AddParameter(_oleDbCommand, .PhysioCode)
                    AddParameter(_oleDbCommand, .PhyCnt)

                    _oleDbCommand.CommandText = sQuery
                    _oleDbCommand.ExecuteNonQuery()

                    ' One starting service serial is fetched per save. GenerateSlNo uses its own
                    ' connection, so this call is not part of the transaction; the serial is then
                    ' advanced locally after each charge inserted below.
                    slno = GenerateSlNo(.ResultDate)
                    For Each _physioTemp In .lstPhysioresult
                        With _physioTemp
                            ' Deleted entries are skipped here, which completes their removal,
                            ' since all of the session's old rows were deleted above.
                            If Not .Deleted Then
                                If .lstDoctor.Count > 0 Then
                                    ' Writes one detail row per assigned doctor, each repeating
                                    ' the same procedure, result and advice. An entry with no
                                    ' doctors gets no detail row at all.
                                    For i As Integer = 0 To .lstDoctor.Count - 1

                                        sQuery = " INSERT INTO " & sClinicalUser & "PHYSIOTHERAPYRESULTDETL "
                                        sQuery = sQuery & "  (PRN_PHYSIOCODE,PRD_RESULTDATE,PRC_SVSLNO,PRN_PHYCNT,PRC_PDCODE,PRC_DOCODE,PRC_RESULT,PRC_ADVICE,"
                                        sQuery = sQuery & " PRN_RSLTORDR,PRD_EDDATE,PRC_USCODE,PRC_CANCELRMKS,PRC_CANCEL) VALUES ( "
                                        ' PRD_RESULTDATE takes the entry's PhysioResultDate, while
                                        ' the deletes above key on the session's ResultDate. The
                                        ' two must agree for a later save to find and replace
                                        ' these rows.
                                        sQuery = sQuery & " ?,TO_DATE('" & .PhysioResultDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                                        _oleDbCommand.Parameters.Clear()
                                        AddParameter(_oleDbCommand, .PhysioTherapyCode)
                                        ' PRC_SVSLNO links a detail row to its charge. An unbilled
                                        ' IP entry takes the new serial that its PATSERVICE row
                                        ' will receive below. A billed IP entry keeps its existing
                                        ' SvSlno, whose charge, if it has a DMC_SLNO, was not
                                        ' deleted above. Other patient types bind no serial.
                                        If .OPIP = "IP" And .IsBilled = False Then
                                            sQuery = sQuery & " ?,"
                                            AddParameter(_oleDbCommand, slno)
                                        ElseIf .OPIP = "IP" And .IsBilled = True Then
                                            sQuery = sQuery & " ?,"
                                            AddParameter(_oleDbCommand, .SvSlno)
                                        Else
                                            sQuery = sQuery & " '',"

                                        End If
                                        ' These bindings must follow the column list: PHYCNT,
                                        ' PDCODE, DOCODE, RESULT, ADVICE, then RSLTORDR and the
                                        ' session user, with PRD_EDDATE filled by SYSDATE between
                                        ' those last two.
                                        sQuery = sQuery & " ?,?,?,?,?,"
                                        AddParameter(_oleDbCommand, .Phycnt)
                                        AddParameter(_oleDbCommand, .Procedure)
                                        AddParameter(_oleDbCommand, .lstDoctor(i).Docode)
                                        AddParameter(_oleDbCommand, .PhysioResult)
                                        AddParameter(_oleDbCommand, .PhysioAdvice)
                                        sQuery = sQuery & " ?,SYSDATE,?,"
                                        AddParameter(_oleDbCommand, .ResultOrder)
                                        AddParameter(_oleDbCommand, Current.Session.Item("USERCODE"))
                                        ' A cancelled entry stores its reason and the flag 'Y'.
                                        ' Otherwise no reason is bound and no ? is added, so the
                                        ' parameter count stays in step with the text.
                                        If .IsCancelled Then
                                            sQuery = sQuery & "?,'Y'"
                                            AddParameter(_oleDbCommand, .CancelReason)
                                        Else
                                            sQuery = sQuery & "'',''"
                                        End If
                                        sQuery = sQuery & ")"
                                        _oleDbCommand.CommandText = sQuery
                                        _oleDbCommand.ExecuteNonQuery()

                                    Next
                                End If
                                ' Writes one equipment row per machine, keyed like the detail rows
                                ' by physio code, result date, count and procedure.
                                If .lstEquipment.Count > 0 Then
                                    For i As Integer = 0 To .lstEquipment.Count - 1

                                        sQuery = "INSERT INTO " & sClinicalUser & " PHYSIOTHERAPYEQUIPDETL"
                                        sQuery = sQuery & " (PRN_PHYSIOCODE,PRD_RESULTDATE,PRN_PHYCNT,PRC_PDCODE,PRC_EQCODE,PRD_EDDATE,PRC_USCODE)"
                                        sQuery = sQuery & " VALUES(?,TO_DATE('" & .PhysioResultDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                                        sQuery = sQuery & " ?,?,?,"
                                        sQuery = sQuery & " SYSDATE,? "
                                        sQuery = sQuery & ")"
                                        _oleDbCommand.Parameters.Clear()
                                        AddParameter(_oleDbCommand, .PhysioTherapyCode)
                                        AddParameter(_oleDbCommand, .Phycnt)
                                        AddParameter(_oleDbCommand, .Procedure)
                                        AddParameter(_oleDbCommand, .lstEquipment(i).Eqcode)
                                        AddParameter(_oleDbCommand, Current.Session.Item("USERCODE"))

                                        _oleDbCommand.CommandText = sQuery
                                        _oleDbCommand.ExecuteNonQuery()

                                    Next
                                End If
                                ' Only unbilled entries of admitted patients raise a charge. The
                                ' rate comes from the scheme functions when the admission has a
                                ' main scheme, and from the general service rate otherwise. The
                                ' insert reuses the serial already written into this entry's
                                ' detail rows.
                                If .OPIP = "IP" And .IsBilled = False Then
                                    Dim amount, disc As Double
                                    Dim schemecode, mainschmecode, schemecode1 As String
                                    Dim ipcopaymentper, ipcopayment As Double
                                    Dim insslno, bdid As String
                                    amount = 0
                                    disc = 0

                                    Dim resValue As String
                                    Dim dtReader As OleDbDataReader
                                    Dim dt As New DataTable
                                    ' gen_service_no is called with today's year, not the result
                                    ' date's. Its value becomes SVC_NO, while SV_SLNO takes slno.
                                    sQuery = " Select  gen_service_no(" & Date.Today.Year & ") from dual "
                                    _oleDbCommand.Parameters.Clear()


                                    _oleDbCommand.CommandText = sQuery
                                    resValue = _oleDbCommand.ExecuteScalar

                                    ' Reads the admission's scheme, rate code, insurance serial,
                                    ' co-payment percentage and bed. The (+) outer join keeps the
                                    ' admission row even without an insurance record, and nvl
                                    ' turns a missing co-payment into 0.
                                    sQuery = "select Sc_code,Rc_Code,ipadmiss.INS_SLNO,nvl(IP_COPAYMENTPER,0)copay,ipadmiss.bd_code from ipadmiss,patinsurance where ipadmiss.INS_SLNO=patinsurance.INS_SLNO(+) and ip_no=?"
                                    _oleDbCommand.Parameters.Clear()
                                    AddParameter(_oleDbCommand, .IpNo)
                                    _oleDbCommand.CommandText = sQuery
                                    ' Using disposes the reader after DataTable.Load, so the same
                                    ' command can run further statements on the connection.
                                    dtReader = _oleDbCommand.ExecuteReader()
                                    Using dtReader
                                        dt.Load(dtReader)
                                    End Using
                                    If Not dt Is Nothing Then
                                        If dt.Rows.Count > 0 Then

                                            ' Null columns become empty strings. schemecode1 is
                                            ' 'Y' when a main scheme exists and empty otherwise,
                                            ' and it is stored as RPC_SCHEME.
                                            mainschmecode = IIf(IsDBNull(dt.Rows(0).Item("sc_code")), "", dt.Rows(0).Item("sc_code"))
                                            schemecode = IIf(IsDBNull(dt.Rows(0).Item("rc_code")), "", dt.Rows(0).Item("rc_code"))
                                            ipcopaymentper = IIf(IsDBNull(dt.Rows(0).Item("copay")), "", dt.Rows(0).Item("copay"))
                                            bdid = IIf(IsDBNull(dt.Rows(0).Item("bd_code")), "", dt.Rows(0).Item("bd_code"))
                                            insslno = IIf(IsDBNull(dt.Rows(0).Item("INS_SLNO")), "", dt.Rows(0).Item("INS_SLNO"))
                                            If IsDBNull(dt.Rows(0).Item("sc_code")) Then
                                                schemecode1 = ""
                                            Else
                                                schemecode1 = "Y"
                                            End If
                                        End If
                                    End If

                                    ' If no admission row was found, mainschmecode is still
                                    ' Nothing, which VB string comparison treats as equal to an
                                    ' empty string, so the general-rate branch runs.
                                    If mainschmecode <> "" Then
                                        ' Scheme pricing: get_schemerate and get_SchemeDiscount
                                        ' both take the main scheme, 'I', the rate code, the
                                        ' procedure and the session hospital code. A NULL result
                                        ' counts as 0.
                                        sQuery = "select  get_schemerate(?,'I',?,?,?) from dual"
                                        _oleDbCommand.Parameters.Clear()
                                        AddParameter(_oleDbCommand, mainschmecode)
                                        AddParameter(_oleDbCommand, schemecode)
                                        AddParameter(_oleDbCommand, .Procedure)
                                        AddParameter(_oleDbCommand, Current.Session.Item("HOCODE"))
                                        _oleDbCommand.CommandText = sQuery

                                        ' The scalar is executed once to test for NULL and a
                                        ' second time to read the value.
                                        If Not IsDBNull(_oleDbCommand.ExecuteScalar) Then
                                            amount = CDbl(_oleDbCommand.ExecuteScalar)
                                        Else
                                            amount = 0
                                        End If

                                        sQuery = "select  get_SchemeDiscount(?,'I',?,?,?) from dual"
                                        _oleDbCommand.Parameters.Clear()
                                        AddParameter(_oleDbCommand, mainschmecode)
                                        AddParameter(_oleDbCommand, schemecode)
                                        AddParameter(_oleDbCommand, .Procedure)
                                        AddParameter(_oleDbCommand, Current.Session.Item("HOCODE"))

                                        _oleDbCommand.CommandText = sQuery

                                        If Not IsDBNull(_oleDbCommand.ExecuteScalar) Then
                                            disc = CDbl(_oleDbCommand.ExecuteScalar)
                                        Else
                                            disc = 0
                                        End If
                                    Else
                                        ' Without a main scheme, find_service_rate gives the price
                                        ' and prdescdetl gives the discount for the rate code and
                                        ' procedure. A NULL yields 0, and so does a missing row,
                                        ' because CDbl(Nothing) is 0.
                                        sQuery = " select find_service_rate(?,?,?) from dual"
                                        _oleDbCommand.Parameters.Clear()
                                        AddParameter(_oleDbCommand, .Procedure)
                                        AddParameter(_oleDbCommand, schemecode)
                                        AddParameter(_oleDbCommand, Current.Session.Item("HOCODE"))
                                        _oleDbCommand.CommandText = sQuery
                                        If Not IsDBNull(_oleDbCommand.ExecuteScalar) Then
                                            amount = CDbl(_oleDbCommand.ExecuteScalar)

                                        Else
                                            amount = 0
                                        End If

                                        ' The prdescdetl discount is looked up by rate code and
                                        ' procedure only, without the hospital code.
                                        sQuery = "select  nvl(pdn_discamount,0) SCDIS from  prdescdetl where rc_code=? and pd_code=?"
                                        _oleDbCommand.Parameters.Clear()
                                        AddParameter(_oleDbCommand, schemecode)
                                        AddParameter(_oleDbCommand, .Procedure)

                                        _oleDbCommand.CommandText = sQuery
                                        If Not IsDBNull(_oleDbCommand.ExecuteScalar) Then
                                            disc = CDbl(_oleDbCommand.ExecuteScalar)

                                        Else
                                            disc = 0
                                        End If

                                    End If
                                    ' The co-payment is a percentage of the undiscounted rate:
                                    ' amount 500 with ipcopaymentper 10 gives 500 * 10 / 100 = 50.
                                    ipcopayment = (amount * ipcopaymentper) / 100
                                    ' Seventeen ? marks, bound in this order: serial, IP number,
                                    ' procedure, doctor, bed, rate code, rate, discount amount,
                                    ' user, IP number again for the nursing-station subquery,
                                    ' service number, scheme flag, co-payment percentage,
                                    ' co-payment, insurance serial, rate again as the hospital
                                    ' rate, and hospital code. Quantity is fixed at 1 and the
                                    ' discount percentage at 0.
                                    sQuery = "insert into PATSERVICE(SV_SLNO,IP_NO,SVD_DATE,PD_CODE,DO_CODE,BD_CODE,RC_CODE,SVN_QTY,SVN_RATE,SVN_DISPER,SVN_DISAMT,"
                                    sQuery = sQuery & " US_CODE,SVC_CANCEL,ou_code,SVC_NO,SVC_FINYEAR,SVD_EDDATE,RPC_SCHEME,IP_COPAYMENTPER,IP_COPAYMENT,INS_SLNO,SVC_RATEINFO,"
                                    sQuery = sQuery & "SVN_HOSPITALRATE,SVC_PACKAGE,SVC_MHCODE) VALUES( "
                                    sQuery = sQuery & " ?,?,TO_DATE('" & .PhysioResultDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                                    sQuery = sQuery & " ?, ?, ?,?,1,?,0,"
                                    sQuery = sQuery & " ?, ?,'',"
                                    ' ou_code is looked up from the patient's current bed through
                                    ' its nursing station.
                                    sQuery = sQuery & "(SELECT NURSTATION.OU_CODE FROM IPADMISS,BED,NURSTATION WHERE IPADMISS.BD_CODE=BED.BD_CODE AND BED.NS_CODE=NURSTATION.NS_CODE AND IPADMISS.IP_NO=?),"
                                    ' SVC_FINYEAR is the four-digit calendar year of the result
                                    ' date, for example 2024.
                                    sQuery = sQuery & "?,'" & .PhysioResultDate.ToString("yyyy") & "',SYSDATE,?,"
                                    sQuery = sQuery & " ?,?,?,'Physiotherapy Charge',"
                                    sQuery = sQuery & " ?,'N',?)"
                                    sQuery = sQuery & ""
                                    _oleDbCommand.Parameters.Clear()
                                    AddParameter(_oleDbCommand, slno)
                                    AddParameter(_oleDbCommand, .IpNo)
                                    AddParameter(_oleDbCommand, .Procedure)
                                    AddParameter(_oleDbCommand, .DocCode)
                                    AddParameter(_oleDbCommand, bdid)
                                    AddParameter(_oleDbCommand, schemecode)
                                    AddParameter(_oleDbCommand, amount)
                                    AddParameter(_oleDbCommand, disc)
                                    AddParameter(_oleDbCommand, Current.Session.Item("UserCode"))
                                    AddParameter(_oleDbCommand, .IpNo)
                                    ' The generated service number is trimmed before binding.
                                    AddParameter(_oleDbCommand, resValue.Trim)
                                    AddParameter(_oleDbCommand, schemecode1)
                                    AddParameter(_oleDbCommand, ipcopaymentper)
                                    AddParameter(_oleDbCommand, ipcopayment)
                                    AddParameter(_oleDbCommand, insslno)
                                    AddParameter(_oleDbCommand, amount)
                                    AddParameter(_oleDbCommand, Current.Session.Item("HOCODE"))
                                    _oleDbCommand.CommandText = sQuery
                                    _oleDbCommand.ExecuteNonQuery()
                                    ' Advances the serial for the next charge in this save: keep
                                    ' the last eight characters, add one as a number, and put the
                                    ' session hospital code back in front. A serial ending in
                                    ' 24000123 is followed by one ending in 24000124.
                                    slno = slno.Substring(slno.Length - 8)
                                    slno = CDbl(slno) + 1
                                    slno = Current.Session.Item("HOCODE") & slno

                                End If

                            End If
                        End With
                    Next
                End With
            End If
            ' One commit covers the status update, the deletes, the inserts and the charges
            ' together.
            scopeTransaction.Commit()
            _oleDbConnection.Close()
            Return True
        Catch ex As Exception
            ' Rolls back everything this save did, the deletes included, so the rows remain as
            ' they stood before the call.
            If scopeTransaction IsNot Nothing Then scopeTransaction.Rollback()
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function
#End Region

#Region " Fetch Data "
    ''' <summary>
    ''' Lists results for one physio code at the session hospital, ordered by result date and
    ''' session. The outer joins keep result rows that have no details, procedure text or session
    ''' master. GROUP BY collapses the repeats that several doctors per procedure would otherwise
    ''' produce.
    ''' </summary>
    Public Function PhysioTherapyResult(ByVal PhysioCode As String) As DataTable
        Dim _appSettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dtPhysioTherapyResult As New DataTable
        Dim sQuery As String = ""
        Dim dtReader As OleDbDataReader
        Try
            sClinicalUser = _appSettings.GetClinicalUser()

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection

            sQuery = "Select  PRC_RESULT SRESULT,PRC_ADVICE ADVICE ,PHYSIOTHERAPYRESULT.PHY_RESULTDATE,PRC_PDCODE,PDC_DESC,  "
            sQuery = sQuery & " nvL(PHYSIOTHERAPYRESULT.psn_slno,0)  sessioncode,PSC_DESC SESSIONDESC "
            sQuery = sQuery & " from " & sClinicalUser & "PHYSIOTHERAPYRESULT," & sClinicalUser & "PHYSIOTHERAPYRESULTDETL,PRODESCRIPTION,"
            sQuery = sQuery & " " & sClinicalUser & "PHYSIOSHIFTMST"
            sQuery = sQuery & "      where PHYSIOTHERAPYRESULT.PHYSIOCODE=PHYSIOTHERAPYRESULTDETL.PRN_PHYSIOCODE(+)"
            sQuery = sQuery & "      AND PHYSIOTHERAPYRESULT.PHY_RESULTDATE=PHYSIOTHERAPYRESULTDETL.PRD_RESULTDATE(+)"
            sQuery = sQuery & "      AND PHYSIOTHERAPYRESULT.PHYCNT=PHYSIOTHERAPYRESULTDETL.PRN_PHYCNT(+)"
            sQuery = sQuery & "      AND PHYSIOTHERAPYRESULT.psn_slno=PHYSIOSHIFTMST.PSN_SLNO(+)"
            sQuery = sQuery & "      AND PRC_PDCODE=PRODESCRIPTION.PD_CODE(+)"
            sQuery = sQuery & "      AND PHYSIOCODE='" & Replace(PhysioCode, "'", "''") & "' "
            ' The hospital scope comes from the session value HoCode, embedded as a literal.
            sQuery = sQuery & "      AND PHYSIOTHERAPYRESULT.PTR_MHCODE = '" & Current.Session.Item("HoCode") & "' "

            sQuery = sQuery & "      GROUP BY PRC_RESULT,PRC_ADVICE,PHY_RESULTDATE,PRC_PDCODE,PDC_DESC,PHYSIOTHERAPYRESULT.psn_slno,PSC_DESC "
            sQuery = sQuery & "      ORDER BY PHY_RESULTDATE,PHYSIOTHERAPYRESULT.psn_slno"

            _oleDbCommand.CommandText = sQuery
            dtReader = _oleDbCommand.ExecuteReader
            Using dtReader
                _dtPhysioTherapyResult.Load(dtReader)
            End Using
            _oleDbConnection.Close()
            Return _dtPhysioTherapyResult
        Catch ex As Exception
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function
#End Region

#Region "For Physiotherapy Process"
    ''' <summary>
    ''' Returns the doctors of the session hospital who are active in both DOCTOR and DOCTOR_MULTI
    ''' and whose department type is 'P' (a missing type counts as 'G'), sorted by name. sfilter
    ''' adds an upper-cased contains match on the name. sUscode joins USERDRLINK so that only
    ''' doctors linked to that user at this hospital remain. The salutation alias defaults to 'Dr.'.
    ''' </summary>
    Public Function PhysioTherapyDoctors(Optional ByVal sfilter As String = "", Optional ByVal sUscode As String = "") As DataTable
        Dim _appSettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dtDocList As New DataTable
        Dim sQuery As String = ""
        Try
            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection

            sQuery = "    select initcap(DOCTOR.DOC_NAME)DOC_NAME,DOCTOR.DO_CODE,nvl(salutation.SAC_ALIAS,'Dr.') as DOCSALUTALIAS "
            sQuery = sQuery & " from DOCTOR,SPECIALITY,DOCTOR_MULTI,SALUTATION,DEPARTMENT "
            ' USERDRLINK is added to FROM only when sUscode is given, matching the join conditions
            ' appended further down; the two blocks must change together.
            If sUscode <> "" Then
                sQuery = sQuery & ",USERDRLINK "
            End If
            sQuery = sQuery & "  where DOCTOR.DO_CODE=DOCTOR_MULTI.DO_CODE AND DOCTOR.SP_CODE=SPECIALITY.SP_CODE and DEPARTMENT.DP_CODE=SPECIALITY.DP_CODE AND"
            sQuery = sQuery & "   DOCTOR_multi.doc_status='Y' AND DOCTOR.doc_status='Y' AND"
            sQuery = sQuery & " DOCTOR.SA_CODE=SALUTATION.SA_CODE(+) AND"
            sQuery = sQuery & "   DOCTOR_MULTI.MH_CODE='" & Current.Session.Item("HoCode") & "' and nvl(DEPARTMENT.DPC_DPTYPE,'G')='P' "
            If sfilter <> "" Then
                sQuery = sQuery & " and DOCTOR.DOC_NAME like '%" & sfilter.ToUpper.Replace("'", "''") & "%' "
            End If
            If sUscode <> "" Then
                sQuery = sQuery & " AND DOCTOR.DO_CODE=USERDRLINK.DO_CODE AND USERDRLINK.UD_MHCODE='" & Current.Session.Item("HoCode") & "' AND USERDRLINK.US_CODE='" & Replace(sUscode, "'", "''") & "' "
            End If
            sQuery = sQuery & "  order by  DOCTOR.DOC_NAME "

            _oleDbCommand.CommandText = sQuery
            ' Using closes the reader even if Load throws.
            Using dtReader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dtDocList.Load(dtReader)
            End Using
            _oleDbConnection.Close()
            Return _dtDocList
        Catch ex As Exception
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every column of the open requests (phy_close null) that one patient has from one
    ''' doctor, optionally narrowed to one visit serial.
    ''' </summary>
    Public Function Physiotherapy(ByVal PatientNo As String, ByVal DoctorCode As String, Optional ByVal visitslno As String = "") As DataTable
        Dim _appSettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dtPhysiotherapy As New DataTable
        Dim sQuery As String = ""
        Dim _dtReader As OleDbDataReader
        Dim strVisitFilter As String = ""

        Try
            sClinicalUser = _appSettings.GetClinicalUser()

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection

            sQuery = "SELECT * FROM " & sClinicalUser & "physiotherapy "
            sQuery = sQuery & " WHERE pt_no = '" & Replace(PatientNo, "'", "''") & "' AND do_code = '" & Replace(DoctorCode, "'", "''") & "' "
            ' Only requests not yet closed are returned; CancelSchedule sets PHY_CLOSE to 'Y',
            ' which removes a request from this list.
            sQuery = sQuery & " AND phy_close IS NULL  "
            If visitslno <> String.Empty Then
                sQuery = sQuery & " And vsc_slno = '" & Replace(visitslno, "'", "''") & "' "
            End If

            _oleDbCommand.CommandText = sQuery
            _dtReader = _oleDbCommand.ExecuteReader()
            Using _dtReader
                _dtPhysiotherapy.Load(_dtReader)
            End Using
            _oleDbConnection.Close()
            Return _dtPhysiotherapy
        Catch ex As Exception
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads one request with the doctor's name, the patient's name, ages and salutation, limited
    ''' to the session hospital. DECODE spells out the sex code and reads any unlisted value as
    ''' 'Other'. The schedule dates are repeated as STARTDATE and ENDDATE.
    ''' </summary>
    Public Function Physiotherapy(ByVal PhysioCode As String) As DataTable
        Dim _appSettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dtSelected As New DataTable
        Dim sQuery As String = ""

        Try
            sClinicalUser = _appSettings.GetClinicalUser()

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection

            sQuery = " Select  A.*,B.DOC_NAME,C.PTC_PTNAME,DECODE (C.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') SEX ,  "
            sQuery = sQuery & " C.PTN_YEARAGE,C.PTN_MONTHAGE,C.PTN_DAYAGE,InitCap(SAC_ALIAS) SAC_ALIAS,PHY_STARTDATE STARTDATE,PHY_ENDDATE ENDDATE "
            sQuery = sQuery & "  from " & sClinicalUser & "PHYSIOTHERAPY A,DOCTOR B, PATIENT C,SALUTATION D "
            sQuery = sQuery & " where A.PHYSIOCODE='" & Replace(PhysioCode, "'", "''") & "' AND B.DO_CODE = A.DO_CODE "
            sQuery = sQuery & " AND C.PT_NO = A.PT_NO  "
            sQuery = sQuery & "   AND C.SA_CODE=D.SA_CODE "
            sQuery = sQuery & " AND A.PHY_MHCODE = '" & Current.Session.Item("HoCode") & "' "
            _oleDbCommand.CommandText = sQuery
            Using dtReader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dtSelected.Load(dtReader)
            End Using
            _oleDbConnection.Close()
            Return _dtSelected
        Catch ex As Exception
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the templates belonging to one doctor. The function is declared without a return
    ''' type, so callers receive the DataTable typed as Object.
    ''' </summary>
    Public Function PhysioTherapyTreatment(ByVal DocCode As String)
        Dim _appSettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dtTherapyList As New DataTable
        Dim sQuery As String = ""
        Dim dtReader As OleDbDataReader

        Try
            sClinicalUser = _appSettings.GetClinicalUser()

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection
            sQuery = "Select * from  " & sClinicalUser & "physiotherapytemplate where do_code='" & Replace(DocCode, "'", "''") & "'"
            _oleDbCommand.CommandText = sQuery
            dtReader = _oleDbCommand.ExecuteReader
            Using dtReader
                _dtTherapyList.Load(dtReader)
            End Using
            _oleDbConnection.Close()
            Return _dtTherapyList
        Catch ex As Exception
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds a physiotherapist's worklist of scheduled sessions: one row per result entry, joined
    ''' to its request, patient, doctor and session. It then adds a heading copy of the first
    ''' session of each patient-and-doctor group, so that a grid can show a numbered group line
    ''' above the session rows. Only requests with REQ_STATUS 'Y' for the given patient type at the
    ''' session hospital appear. The optional arguments narrow by status, patient, name, requesting
    ''' doctor, session and result date range.
    ''' </summary>
    Public Function PhysiotherapyPendingList(ByVal PhyDoctorCode As String, Optional ByVal CloseStatus As String = "", Optional ByVal PatientType As String = "O", Optional ByVal Ptno As String = "", Optional ByVal PtName As String = "", Optional ByVal ReqDocode As String = "", Optional ByVal FromDate As Date = #12:00:00 AM#, Optional ByVal ToDate As Date = #12:00:00 AM#, Optional ByVal PhySession As String = "") As DataTable

        Dim _appSettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dtPhyDoc As New DataTable
        Dim sQuery As String = ""
        Dim sQuery1 As String = ""
        Dim dtReader As OleDbDataReader
        Dim dt As DataTable
        Dim dv As DataView
        Try
            sClinicalUser = _appSettings.GetClinicalUser()

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection

            ' For each row, the inner query S computes TotReqDays (end date minus start date plus
            ' one), TotResEntry (the number of result rows for the request) and PendDays (days
            ' from today to the end date plus one). The outer SELECT adds PENDING = TotReqDays -
            ' TotResEntry, so 1 to 10 March with 4 result rows gives 10 - 4 = 6. rownum numbers
            ' the rows before the outer ORDER BY is applied.
            sQuery = "   SELECT S.TotReqDays-S.TotResEntry PENDING ,S.*,rownum AS slno  "
            sQuery = sQuery & "    FROM (SELECT A.PHYSIOCODE, "
            sQuery = sQuery & "                 A.PT_NO, "
            sQuery = sQuery & "                 A.DO_CODE, "
            sQuery = sQuery & "                 B.PTC_PTNAME, "
            sQuery = sQuery & "                 B.PTN_YEARAGE,"
            sQuery = sQuery & "                 B.PTC_SEX, "
            sQuery = sQuery & "                 C.DOC_NAME, "
            sQuery = sQuery & "                 A.ADM_DATE, "
            sQuery = sQuery & "                 A.VSD_DATE, "
            sQuery = sQuery & "                 A.PAT_TYPE, "
            sQuery = sQuery & "                 A.vsc_slno AS visitno, "
            sQuery = sQuery & "                 A.IP_NO IPNO,"
            sQuery = sQuery & "                 A.PHY_STARTDATE, "
            sQuery = sQuery & "                 A.PHY_ENDDATE, "
            sQuery = sQuery & "                 A.phy_ReqDate, "
            ' PHYSIO_DOCODE is taken from the result row, not from the request.
            sQuery = sQuery & "                 A.STATUS, PHYSIOTHERAPYRESULT.PHYSIODO_CODE PHYSIO_DOCODE, "
            sQuery = sQuery & "                 ( TRUNC(A.PHY_ENDDATE) "
            sQuery = sQuery & "                  - TRUNC(SYSDATE)) "
            sQuery = sQuery & "                 + 1 "
            sQuery = sQuery & "                    PendDays, "
            sQuery = sQuery & "                 (SELECT COUNT (*) "
            sQuery = sQuery & "                    FROM " & sClinicalUser & "PHYSIOTHERAPYRESULT "
            sQuery = sQuery & "                   WHERE PHYSIOCODE = A.PHYSIOCODE) "
            sQuery = sQuery & "                    TotResEntry, "
            sQuery = sQuery & "                 (TRUNC(PHY_ENDDATE) "
            sQuery = sQuery & "                  - TRUNC(PHY_startDATE)) "
            sQuery = sQuery & "                 + 1 "
            sQuery = sQuery & "                    TotReqDays, "
            sQuery = sQuery & "                 phy_close, "
            sQuery = sQuery & "                  InitCap(SAC_ALIAS) SAC_ALIAS,PHYSIOTHERAPYRESULT.PHY_DATE, "
            sQuery = sQuery & "   PHYSIOTHERAPYRESULT.PHY_RESULTDATE,PHYSIOTHERAPYRESULT.PHYCNT,"
            sQuery = sQuery & "  PHYSIOSHIFTMST.PSC_DESC,PHYSIOTHERAPYRESULT.PSN_SLNO,"
            ' Result status letters map to labels: null or 'N' is Pending, 'Y' Completed, 'C'
            ' Stopped, 'R' Requested, and anything else Stopped. The loop below tests for the
            ' label 'Requested', so the two must stay in step.
            sQuery = sQuery & "                   DECODE(NVL(PHY_RESULTSTATUS,'N'),'N','Pending','Y','Completed','C','Stopped','R','Requested','Stopped') PendStatus "
            sQuery = sQuery & "            FROM " & sClinicalUser & "PHYSIOTHERAPY A, " & sClinicalUser & "PHYSIOTHERAPYRESULT, "
            sQuery = sQuery & "                 PATIENT B, "
            sQuery = sQuery & "                DOCTOR C, "
            sQuery = sQuery & "                SALUTATION D  "
            ' IPADMISS is joined only for inpatients ("I"), which keeps only requests that have an
            ' admission row. Its join condition is added further down under the same test.
            If PatientType = "I" Then
                sQuery = sQuery & "                ,IPADMISS "
            End If
            sQuery = sQuery & "                ," & sClinicalUser & "PHYSIOSHIFTMST  "
            sQuery = sQuery & "           WHERE     B.pt_no = A.pt_no "
            sQuery = sQuery & "                 AND A.DO_COde = C.DO_CODE "
            sQuery = sQuery & "                 AND B.SA_CODE = D.SA_CODE "
            sQuery = sQuery & "                 AND A.REQ_STATUS = 'Y' "
            ' Rows are chosen by the physiotherapist on the result row (PHYSIODO_CODE), not by the
            ' requesting doctor in A.DO_CODE.
            sQuery = sQuery & "                 AND PHYSIOTHERAPYRESULT.PHYSIODO_CODE = '" & Replace(PhyDoctorCode, "'", "''") & "' "
            sQuery = sQuery & "                 AND A.PAT_TYPE = '" & Replace(PatientType, "'", "''") & "' "
            If PatientType = "I" Then
                sQuery = sQuery & " AND IPADMISS.IP_NO=A.IP_NO"
            End If
            ' The session master is outer-joined, so results without a session still appear, with
            ' a null PSC_DESC.
            sQuery = sQuery & " AND PHYSIOSHIFTMST.PSN_SLNO(+)=PHYSIOTHERAPYRESULT.PSN_SLNO"
            If PhySession <> String.Empty Then
                sQuery = sQuery & " AND PHYSIOTHERAPYRESULT.PSN_SLNO = '" & Replace(PhySession, "'", "''") & "' "

            End If
            ' A requesting-doctor filter applies the same condition twice: directly on A and as a
            ' subquery on the request table.
            If ReqDocode <> "" Then
                sQuery = sQuery & " AND  A.DO_CODE='" & Replace(ReqDocode, "'", "''") & "'"
                sQuery = sQuery & " and A.physiocode in ( select distinct physiocode from " & sClinicalUser & "PHYSIOTHERAPY where DO_CODE='" & Replace(ReqDocode, "'", "''") & "' )"
            End If
            sQuery = sQuery & "  AND  A.PHYSIOCODE=PHYSIOTHERAPYRESULT.PHYSIOCODE"
            ' CloseStatus 'N' matches both 'N' and 'R', the other letters match exactly, and an
            ' empty or unknown value applies no status filter.
            If CloseStatus <> "" Then
                If CloseStatus = "N" Then
                    sQuery = sQuery & " AND (nvl(PHY_RESULTSTATUS,'N')='N' or nvl(PHY_RESULTSTATUS,'N')='R') "
                ElseIf CloseStatus = "Y" Then
                    sQuery = sQuery & " AND nvl(PHY_RESULTSTATUS,'N')='Y'"
                ElseIf CloseStatus = "C" Then
                    sQuery = sQuery & " AND nvl(PHY_RESULTSTATUS,'N')='C'"
                ElseIf CloseStatus = "R" Then
                    sQuery = sQuery & " AND nvl(PHY_RESULTSTATUS,'N')='R'"
                End If
            End If
            ' A patient number restricts the rows to that patient's highest PHYSIOCODE only.
            If Ptno <> "" Then
                sQuery = sQuery & "         AND A.PT_NO ='" & Replace(Ptno, "'", "''") & "' "
                sQuery = sQuery & " and  A.physiocode=(select max(physiocode) from " & sClinicalUser & "PHYSIOTHERAPY where PT_NO ='" & Replace(Ptno, "'", "''") & "'  )"
            End If
            ' A name restricts the rows to the single highest PHYSIOCODE among all patients whose
            ' upper-cased name contains the text, so at most one request's rows come back.
            If PtName <> "" Then
                sQuery = sQuery & "         AND B.PTC_PTNAME like '%" & Replace(PtName.ToUpper, "'", "''") & "%' "
                sQuery = sQuery & " and  A.physiocode=(select max(physiocode) from " & sClinicalUser & "PHYSIOTHERAPY, patient where patient.PTC_PTNAME like '%" & Replace(PtName.ToUpper, "'", "''") & "%'  and PHYSIOTHERAPY.pt_no=patient.pt_no )"
            End If
            sQuery = sQuery & " AND A.PHY_MHCODE='" & Current.Session.Item("Hocode") & "'"


            ' Both dates must be given: an omitted Date keeps its default value, which is also
            ' what VB's Nothing means for a Date. The end bound adds 23:59:59 so that PHY_DATE
            ' values anywhere on ToDate are included; 1 to 5 March runs to 05/03 23:59:59.
            If FromDate <> Nothing And ToDate <> Nothing Then
                sQuery = sQuery & " AND PHYSIOTHERAPYRESULT.PHY_DATE BETWEEN "
                sQuery = sQuery & " TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                sQuery = sQuery & "', 'dd/mm/yyyy ') "
                sQuery = sQuery & "  AND TO_DATE ('" & ToDate.ToString("dd/MM/yyyy  ", System.Globalization.CultureInfo.InvariantCulture)
                sQuery = sQuery & " 23:59:59 ', 'dd/MM/yyyy hh24:mi:ss')"
            End If

            ' Closes the inner query S. The outer sort is by patient name, doctor name, session
            ' date and session number.
            sQuery = sQuery & "   )S"
            sQuery = sQuery & " ORDER BY PTC_PTNAME,DOC_NAME,PHY_DATE,psn_slno "
            _oleDbCommand.CommandText = sQuery

            dtReader = _oleDbCommand.ExecuteReader
            Using dtReader
                _dtPhyDoc.Load(dtReader)
            End Using
            ' Only a non-empty result is reshaped; an empty table is returned as loaded.
            If Not _dtPhyDoc Is Nothing AndAlso _dtPhyDoc.Rows.Count > 0 Then
                ' Duplicate marks the generated heading copies with 'Y' and every session row with
                ' 'N'.
                _dtPhyDoc.Columns.Add("Duplicate")
                Dim prevPtno As String = "", doccode As String = "", pendstatus As String
                Dim slno As Integer
                Dim pendSchedule As Integer
                Dim scheduleCount As Integer
                scheduleCount = 0
                pendSchedule = 0
                slno = 1
                ' dt starts as an empty copy of the columns, Duplicate included, and collects the
                ' heading rows.
                dt = _dtPhyDoc.Clone
                Dim row As DataRow = dt.NewRow()
                ' Columns filled by DataTable.Load can be marked read-only from the reader's
                ' schema, so ReadOnly is cleared before slno and Duplicate are overwritten.
                For Each dc As DataColumn In _dtPhyDoc.Columns
                    dc.ReadOnly = False
                Next
                ' Walks the rows in query order. The first non-Requested row, and each later one
                ' whose patient or requesting doctor differs from the previous non-Requested row,
                ' is copied into dt with Duplicate 'Y' and the next group number in slno; the
                ' original keeps 'N' and slno '0'. Example: patient A with sessions on the 1st and
                ' 2nd, then patient B, puts A's heading into dt as 1 and B's as 2.
                For Each dr1 As DataRow In _dtPhyDoc.Rows
                    If dr1("PendStatus") <> "Requested" Then
                        row = dt.NewRow()
                        If pendSchedule = 0 Then
                            dr1("Duplicate") = "Y"
                            dr1("slno") = slno
                            row.ItemArray = dr1.ItemArray
                            dt.Rows.Add(row)
                            dr1("Duplicate") = "N"
                            dr1("slno") = "0"
                            slno = slno + 1
                        ElseIf prevPtno <> dr1("PT_NO").ToString Or (prevPtno = dr1("PT_NO").ToString And doccode <> dr1("DO_CODE").ToString) Then
                            dr1("Duplicate") = "Y"
                            pendstatus = dr1("slno")
                            dr1("slno") = slno
                            row.ItemArray = dr1.ItemArray
                            dt.Rows.Add(row)
                            dr1("Duplicate") = "N"
                            dr1("slno") = "0"
                            slno = slno + 1
                        Else
                            dr1("Duplicate") = "N"
                            dr1("slno") = "0"
                        End If
                        ' prevPtno and doccode track the last non-Requested row, so Requested rows
                        ' in between do not break a group.
                        prevPtno = dr1("PT_NO")
                        doccode = dr1("DO_CODE")
                        pendSchedule = pendSchedule + 1
                    Else
                        ' Requested rows take no part in grouping; their slno is set to the number
                        ' of non-Requested rows seen so far.
                        dr1("slno") = pendSchedule

                    End If

                Next
                ' AcceptChanges fixes the edits before the merge. With no primary key, Merge
                ' appends dt's heading rows instead of matching them to existing rows.
                _dtPhyDoc.AcceptChanges()

                _dtPhyDoc.Merge(dt)

                ' Sorting by name, doctor, PHY_DATE ascending and Duplicate descending puts each
                ' 'Y' heading directly before its own session row, which shares its date.
                dv = New DataView(_dtPhyDoc)
                Dim s As String = "PTC_PTNAME,DOC_NAME,PHY_DATE asc,Duplicate desc "
                dv.Sort = s

                ' The sorted view is copied into a new table, and that table is what the caller
                ' receives.
                dt = dv.ToTable

                _oleDbConnection.Close()
                Return dt
            Else
                Return _dtPhyDoc
            End If
        Catch ex As Exception
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Changes the status of one session (physio code, result date, count) at the session hospital
    ''' in its own transaction. Flag "S" stops it: status 'C' with the stop reason, user and time.
    ''' Any other flag resumes it: status 'N', with the same reason value recorded as the continue
    ''' reason. PhysioSlno supplies the PHYCNT key.
    ''' </summary>
    Public Function PhysioTherapyClose(ByVal physioDTO As PhysiotherapyDto, Optional ByVal flag As String = "S") As Boolean
        Dim _appSettings As New AppSettings
        Dim _dbFunctions As New ClassDbFunctions
        Dim bOldMethod As Boolean
        Dim _tPhysioData As OleDbTransaction
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim sQuery As String = ""

        Try
            sClinicalUser = _appSettings.GetClinicalUser()
            bOldMethod = _appSettings.GetVitalsOldMethod()

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection
            _tPhysioData = _oleDbConnection.BeginTransaction()
            _oleDbCommand.Transaction = _tPhysioData
            With physioDTO
                If flag = "S" Then

                    sQuery = "UPDATE " & sClinicalUser & "PHYSIOTHERAPYRESULT "
                    sQuery = sQuery & " SET PHY_RESULTSTATUS='C', PHY_STOPREASON=?,"
                    sQuery = sQuery & " PHY_STOPUSCODE=?,"
                    sQuery = sQuery & " PHY_STOPDATE=SYSDATE"
                    ' The result date is formatted with the invariant culture so it matches the
                    ' dd/MM/yyyy mask whatever the server's locale.
                    sQuery = sQuery & " WHERE PHYSIOCODE=? AND PHY_RESULTDATE=TO_DATE ('" & .PhysioResultDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                    sQuery = sQuery & " AND PHYCNT= ?"
                    sQuery = sQuery & " AND PTR_MHCODE = ? "

                Else

                    sQuery = "UPDATE " & sClinicalUser & "PHYSIOTHERAPYRESULT "
                    sQuery = sQuery & " SET PHY_RESULTSTATUS='N', PHY_CONTINUEREASON=?,"
                    sQuery = sQuery & " PHY_CONTINUEUSCODE=?,"
                    sQuery = sQuery & " PHY_CONTINUEDATE=SYSDATE"
                    sQuery = sQuery & " WHERE PHYSIOCODE=? AND PHY_RESULTDATE=TO_DATE ('" & .PhysioResultDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                    sQuery = sQuery & " AND PHYCNT= ?"
                    sQuery = sQuery & " AND PTR_MHCODE = ? "

                End If
                ' Both statements share this binding order: reason, session user, physio code,
                ' count, hospital code.
                _oleDbCommand.Parameters.Clear()
                AddParameter(_oleDbCommand, .StopReason)
                AddParameter(_oleDbCommand, Current.Session.Item("USERCODE"))
                AddParameter(_oleDbCommand, .PhysioTherapyCode)
                AddParameter(_oleDbCommand, .PhysioSlno)
                AddParameter(_oleDbCommand, Current.Session.Item("HoCode"))

            End With
            _oleDbCommand.CommandText = sQuery
            _oleDbCommand.ExecuteNonQuery()
            _tPhysioData.Commit()
            _oleDbConnection.Close()
            Return True
        Catch ex As Exception
            If _tPhysioData IsNot Nothing Then _tPhysioData.Rollback()
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the diagnosis descriptions and remarks linked to a request, found by matching each
    ''' diagnosis code to OTHERDIAGNOSIS.
    ''' </summary>
    Public Function GetPhysiotherapyDiagnosis(ByVal Physiocode As String) As DataTable
        Dim _appSettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dtEquips As New DataTable
        Dim sQuery As String = ""
        Dim dbreader As OleDbDataReader
        Try
            sClinicalUser = _appSettings.GetClinicalUser()

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection

            sQuery = "SELECT DIAG_DESC,PDC_REMARKS"
            sQuery = sQuery & "  From " & sClinicalUser & "PHYSIOTHERAPY_DIAGNOSIS, " & sClinicalUser & "OTHERDIAGNOSIS "
            sQuery = sQuery & "  Where PDN_DIAGCODE = DIAG_CODE And PDN_PHYSIOCODE = '" & Replace(Physiocode, "'", "''") & "'"
            _oleDbCommand.CommandText = sQuery
            dbreader = _oleDbCommand.ExecuteReader()
            Using dbreader
                _dtEquips.Load(dbreader)
            End Using
            _oleDbConnection.Close()
            Return _dtEquips
        Catch ex As Exception
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Picks the procedure list for a session through a chain of fallbacks. Booked procedures in
    ''' physiobooking win when any exist. Otherwise, for "OP", the planned procedures for that
    ''' request and date are used if a plan exists, and if not, the treatments ordered on the
    ''' patient's outpatient visit of that date. Any other OPIP goes straight to the planned
    ''' procedures. sFilter narrows every branch with an upper-cased contains match on the
    ''' description.
    ''' </summary>
    Public Function GetPhysiotherapyProcedures(ByVal Physiocode As String, ByVal resultdate As Date, ByVal sessionNo As Integer, Optional ByVal sFilter As String = "", Optional ByVal Pt_No As String = "", Optional ByVal OPIP As String = "") As DataTable
        Dim _appSettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dtPrescriptions As New DataTable
        Dim dthisoty As New DataTable
        Dim sQuery As String = ""
        Dim prono As String = ""
        Dim billslno As String = ""
        Try

            sClinicalUser = _appSettings.GetClinicalUser()
            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection
            sQuery = "SELECT distinct prodescription.PD_CODE,Pdc_desc,'' PHY_REMARKS "
            sQuery = sQuery & " FROM physiobooking,prodescription "
            sQuery = sQuery & " WHERE physiobooking.pd_code = prodescription.pd_code "
            sQuery = sQuery & " AND physiobooking.PHYSIOCODE='" & Replace(Physiocode, "'", "''") & "'"
            If sFilter.Length > 0 Then
                sQuery = sQuery & " AND Pdc_desc like '%" & Replace(sFilter.ToUpper, "'", "''") & "%' "
            End If
            _oleDbCommand.CommandText = sQuery
            Using dtReader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dtPrescriptions.Load(dtReader)
            End Using
            ' Booked procedures are returned without checking the date or the session.
            If _dtPrescriptions.Rows.Count > 0 Then
                _oleDbConnection.Close()
                Return _dtPrescriptions
            Else
                If OPIP = "OP" Then
                    sQuery = " Select PD_CODE from " & sClinicalUser & "PHYSIOTHERAPY_Procedure "
                    sQuery = sQuery & " Where PHYSIOCODE = '" & Replace(Physiocode, "'", "''") & "' "
                    sQuery = sQuery & " and phy_date=to_date('" & resultdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                    If Pt_No <> String.Empty Then
                        sQuery = sQuery & " and PT_NO = '" & Replace(Pt_No, "'", "''") & "' "
                    End If
                    _oleDbCommand.CommandText = sQuery
                    ' ExecuteScalar returns Nothing when no planned row exists; If substitutes
                    ' '.', which the tests below use to mean that no plan exists.
                    prono = If(_oleDbCommand.ExecuteScalar, ".") & ""
                    prono = prono.Trim
                    If prono = "." Then
                        ' No plan: finds the visit serial of the patient's outpatient orders on
                        ' that date, taking the first row returned.
                        sQuery = " Select distinct VSC_SLNO from " & sClinicalUser & "OPPATIENTINVGST "
                        sQuery = sQuery & " Where "
                        sQuery = sQuery & " vsd_date=to_date('" & resultdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                        If Pt_No <> String.Empty Then
                            sQuery = sQuery & " and PT_NO = '" & Replace(Pt_No, "'", "''") & "' "
                        End If
                        _oleDbCommand.CommandText = sQuery
                        Using dtReader As OleDbDataReader = _oleDbCommand.ExecuteReader
                            dthisoty.Load(dtReader)
                        End Using
                        If dthisoty.Rows.Count > 0 Then

                            If Not IsDBNull(dthisoty.Rows(0)("VSC_SLNO")) Then
                                billslno = dthisoty.Rows(0)("VSC_SLNO")
                            End If
                        End If


                    End If
                    ' Planned procedures for the date and session. Those whose result rows are
                    ' stopped ('C') are left out, and the result and plan dates must match by day.
                    If prono <> "." Then

                        sQuery = "Select a.PD_CODE,Pdc_desc,a.PHY_REMARKS "
                        sQuery = sQuery & "  From " & sClinicalUser & "PHYSIOTHERAPY_Procedure a, prodescription," & sClinicalUser & "PHYSIOTHERAPYRESULT b "
                        sQuery = sQuery & "  where a.pd_code=prodescription.pd_code(+)"
                        sQuery = sQuery & " and a.PHYSIOCODE='" & Replace(Physiocode, "'", "''") & "'"
                        sQuery = sQuery & " and a.phy_date=to_date('" & resultdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                        ' sessionNo is an Integer, so it is embedded as a bare number.
                        sQuery = sQuery & " and a.psn_slno=" & sessionNo & ""
                        If sFilter.Length > 0 Then
                            sQuery = sQuery & " AND Pdc_desc like '%" & Replace(sFilter.ToUpper, "'", "''") & "%' "
                        End If
                        sQuery = sQuery & " AND a.PPC_MHCODE='" & Current.Session.Item("hocode") & "'"
                        sQuery = sQuery & " AND a.PHYSIOCODE = b.PHYSIOCODE(+) "
                        sQuery = sQuery & " AND b.PHY_RESULTSTATUS <> 'C' AND trunc(a.phy_date) = trunc(b.phy_date) "
                        _oleDbCommand.CommandText = sQuery

                    Else

                        ' Outpatient orders coded TREATMENT for the visit found above, with the
                        ' visit serial bound positionally to the single ? at the end.
                        sQuery = "          SELECT Distinct Pdc_desc,"
                        sQuery = sQuery & "       a.pd_code "
                        sQuery = sQuery & "                 FROM  Prodescription,"
                        sQuery = sQuery & "                   " & sClinicalUser & "oppatientinvgst a, "
                        sQuery = sQuery & "                   " & sClinicalUser & "PHYSIOTHERAPYRESULT b "
                        sQuery = sQuery & "                 WHERE a.pd_code = Prodescription.pd_code"
                        sQuery = sQuery & "      AND a.pt_no    ='" & Replace(Pt_No, "'", "''") & "'"
                        sQuery = sQuery & "      AND CLINICALPROCCODE         ='TREATMENT'"
                        sQuery = sQuery & "      AND a.OPC_MHCODE               ='" & Current.Session.Item("hoCode") & "'"
                        sQuery = sQuery & "      AND a.VSC_SLNO = b.VSC_SLNO(+) "
                        sQuery = sQuery & "      AND a.PT_NO = b.PT_NO(+) and b.PHY_RESULTSTATUS <> 'C' "
                        If sFilter.Length > 0 Then
                            sQuery = sQuery & " AND Pdc_desc like '%" & Replace(sFilter.ToUpper, "'", "''") & "%' "
                        End If
                        sQuery = sQuery & "      and a.vsc_slno=? "
                        _oleDbCommand.Parameters.Clear()
                        AddParameter(_oleDbCommand, billslno)
                        _oleDbCommand.CommandText = sQuery
                    End If

                Else
                    ' Non-OP path: the same planned-procedure query as the OP branch, with
                    ' DISTINCT and without the visit fallback.
                    sQuery = "Select distinct a.PD_CODE,Pdc_desc,a.PHY_REMARKS "
                    sQuery = sQuery & "  From " & sClinicalUser & "PHYSIOTHERAPY_Procedure a, prodescription," & sClinicalUser & "PHYSIOTHERAPYRESULT b "
                    sQuery = sQuery & "  where a.pd_code=prodescription.pd_code(+)"
                    sQuery = sQuery & " and a.PHYSIOCODE='" & Replace(Physiocode, "'", "''") & "'"
                    sQuery = sQuery & " and a.phy_date=to_date('" & resultdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                    sQuery = sQuery & " and a.psn_slno=" & sessionNo & ""
                    If sFilter.Length > 0 Then
                        sQuery = sQuery & " AND Pdc_desc like '%" & Replace(sFilter.ToUpper, "'", "''") & "%' "
                    End If
                    sQuery = sQuery & " AND a.PPC_MHCODE='" & Current.Session.Item("hocode") & "'"
                    sQuery = sQuery & " AND a.PHYSIOCODE = b.PHYSIOCODE(+) "
                    sQuery = sQuery & " AND b.PHY_RESULTSTATUS <> 'C' AND trunc(a.phy_date) = trunc(b.phy_date) "
                    _oleDbCommand.CommandText = sQuery
                End If

                ' The same table is reused for the fallback. It is empty at this point, because
                ' the first query returned no rows.
                Using dtReader As OleDbDataReader = _oleDbCommand.ExecuteReader
                    _dtPrescriptions.Load(dtReader)
                End Using
                _oleDbConnection.Close()
                Return _dtPrescriptions
            End If

        Catch ex As Exception
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the active machines of category 'P' at the session hospital, sorted by name.
    ''' </summary>
    Public Function GetPhysioTherapyEquipments() As DataTable
        Dim _appSettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dtEquips As New DataTable
        Dim sQuery As String = ""
        Try
            sClinicalUser = _appSettings.GetClinicalUser()

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection

            sQuery = "SELECT EQ_CODE,EQ_NAME,EQUIPMENTS.EQ_TYPE_CODE"
            sQuery = sQuery & " FROM EQUIPMENTS,EQUIPMENT_TYPES "
            sQuery = sQuery & "  WHERE EQUIPMENTS.EQ_TYPE_CODE = EQUIPMENT_TYPES.EQ_TYPE_CODE AND EQUIPMENTS.EQ_STATUS = 'Y'"
            sQuery = sQuery & "  AND CATEGORY = 'P' AND EQC_MHCODE = '" & Current.Session.Item("HoCode") & "' ORDER BY EQ_NAME"

            _oleDbCommand.CommandText = sQuery
            Using dtReader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dtEquips.Load(dtReader)
            End Using
            _oleDbConnection.Close()
            Return _dtEquips
        Catch ex As Exception
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Asks gen_service_slno for the next service serial, given the result date's year and the
    ''' session hospital code. An empty reply falls back to hospital code + two-digit year + 000001;
    ''' for 2024 that is the code followed by 24000001. SavePhysioTherapyResult advances this value
    ''' by one per charge and relies on its last eight characters being numeric.
    ''' </summary>
    Public Function GenerateSlNo(ByVal ResultDate As Date) As String
        Dim _appSettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim slno As String = ""
        Dim suffix As String = ""
        Dim sQuery As String = ""
        Try
            sClinicalUser = _appSettings.GetClinicalUser()
            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection

            ' The year and the hospital code are embedded directly in the function call.
            sQuery = "select gen_service_slno(" & ResultDate.Year & ",'" & Current.Session.Item("HOCode") & "') SlNO from dual"
            _oleDbCommand.CommandText = sQuery
            slno = _oleDbCommand.ExecuteScalar
            suffix = Current.Session.Item("HOCode")

            If slno <> "" Then

            Else
                slno = suffix & ResultDate.ToString("yy") & "000001"

            End If
            _oleDbConnection.Close()
            Return slno
        Catch ex As Exception
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Rebuilds the editable entries of one saved session (physio code, result date, count): one
    ''' row per procedure, with its doctors and machines flattened into comma lists, plus IsBilled
    ''' and IsSaved flags. It reads back what SavePhysioTherapyResult writes, which is one detail
    ''' row per doctor and one equipment row per machine. PhysioCode and Phycnt are Integers and are
    ''' embedded as numbers.
    ''' </summary>
    Public Function LoadPhysioTherapyResult(ByVal PhysioCode As Integer, ByVal ResultDate As Date, ByVal Phycnt As Integer, Optional ByVal callfrom As String = "Page") As DataTable
        Dim _appSettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim dRow As DataRow
        Dim sQuery As String
        Try
            sClinicalUser = _appSettings.GetClinicalUser()

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection

            sQuery = "SELECT prc_pdcode ProcedureCode, pdc_Desc as Procedure,"
            ' Joins the grouped values with commas: xmlelement wraps each code as <a>code</a>, and
            ' xmlagg concatenates them. The replaces drop </a> and turn <a> into a comma, substr
            ' from position 2 removes the leading comma, and rtrim removes any trailing ones. D1
            ' and D2 become <a>D1</a><a>D2</a>, then ,D1,D2, then D1,D2.
            sQuery = sQuery & "       rtrim(substr(replace(replace(xmlagg(xmlelement(""a"",prc_docode)),'</a>'),'<a>',',') ,2),',') as ""Doctor"" ,"
            sQuery = sQuery & "    rtrim(substr(replace(replace(xmlagg(xmlelement(""a"",doc_name)),'</a>'),'<a>',',') ,2),',') as ""DoctorName"" ,"
            ' DocCnt counts the detail rows in the group, which is the number of doctors recorded
            ' for that procedure result.
            sQuery = sQuery & "    count(prc_pdcode) DocCnt,"
            sQuery = sQuery & "    PRC_RESULT as Result,PRC_ADVICE Advice,"
            sQuery = sQuery & "    PRC_SVSLNO,PRC_CANCELRMKS CancelReason,NVL (PRC_CANCEL, 'N') IsCancelled,PRN_RSLTORDR,'N' IsDeleted "
            sQuery = sQuery & "    FROM " & sClinicalUser & "PHYSIOTHERAPYRESULTDETL, prodescription, doctor"

            sQuery = sQuery & "    WHERE PHYSIOTHERAPYRESULTDETL.prc_docode = doctor.do_code"
            sQuery = sQuery & "            AND PHYSIOTHERAPYRESULTDETL.prc_pdcode = prodescription.pd_code AND PRN_PHYSIOCODE = " & PhysioCode & ""
            sQuery = sQuery & "            AND PRD_RESULTDATE = TO_DATE('" & ResultDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') AND PRN_PHYCNT =" & Phycnt & ""
            If callfrom = "rpt" Then ' leave out cancelled records when called for the report
                sQuery = sQuery & "   AND NVL (PRC_CANCEL, 'N')='N'"
            End If
            ' Grouping by result, advice, service serial, cancel data and order keeps one row per
            ' saved entry, because all the doctor rows of an entry share those values.
            sQuery = sQuery & "            GROUP BY prc_pdcode,pdc_Desc,PRC_RESULT,PRC_ADVICE,PRC_SVSLNO,PRC_CANCELRMKS,PRC_CANCEL,PRN_RSLTORDR "
            sQuery = sQuery & "            ORDER BY PRN_RSLTORDR"
            _oleDbCommand.CommandText = sQuery
            Using dtReader As OleDbDataReader = _oleDbCommand.ExecuteReader
                dt1.Load(dtReader)
            End Using

            ' These four columns start empty and are filled by the loop for each row.
            dt1.Columns.Add("MachineCode")
            dt1.Columns.Add("Machine")
            dt1.Columns.Add("IsBilled")
            dt1.Columns.Add("IsSaved")
            If Not IsNothing(dt1) Then
                If dt1.Rows.Count > 0 Then
                    For Each dRow In dt1.Rows
                        ' A fresh table for each procedure, so rows from the previous procedure
                        ' cannot carry over.
                        dt = New DataTable
                        Dim billedSlno As String = ""
                        ' The same comma-joining for machine codes and names, restricted to this
                        ' row's procedure through the single ? parameter.
                        sQuery = "SELECT prc_pdcode,"
                        sQuery = sQuery & "         rtrim(substr(replace(replace(xmlagg(xmlelement(""a"",prc_Eqcode)),'</a>'),'<a>',',') ,2),',') as MACHINE ,"
                        sQuery = sQuery & "         rtrim(substr(replace(replace(xmlagg(xmlelement(""a"",EQ_NAME)),'</a>'),'<a>',',') ,2),',') as MACHINENAME ,"
                        sQuery = sQuery & "        count(prc_pdcode) EquCnt "
                        sQuery = sQuery & "            From " & sClinicalUser & "PHYSIOTHERAPYEQUIPDETL, prodescription, EQUIPMENTS"

                        sQuery = sQuery & "            Where PHYSIOTHERAPYEQUIPDETL.prc_Eqcode = EQUIPMENTS.EQ_CODE"
                        sQuery = sQuery & "           AND PHYSIOTHERAPYEQUIPDETL.prc_pdcode = prodescription.pd_code AND PRN_PHYSIOCODE =  " & PhysioCode & ""
                        sQuery = sQuery & "          AND PRD_RESULTDATE = TO_DATE('" & ResultDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                        sQuery = sQuery & "           AND PRN_PHYCNT = " & Phycnt & " AND prc_pdcode=? GROUP BY prc_pdcode"
                        _oleDbCommand.Parameters.Clear()
                        ' The trimmed procedure code from the outer row is the only positional
                        ' parameter.
                        AddParameter(_oleDbCommand, dRow("ProcedureCode").ToString.Trim)

                        _oleDbCommand.CommandText = sQuery
                        Using dtReader As OleDbDataReader = _oleDbCommand.ExecuteReader
                            dt.Load(dtReader)
                        End Using
                        If Not IsNothing(dt) Then
                            If dt.Rows.Count > 0 Then
                                ' Null machine lists become empty strings, and a procedure with no
                                ' equipment rows also gets empty strings.
                                dRow("MachineCode") = IIf(IsDBNull(dt.Rows(0)("Machine")), "", dt.Rows(0)("Machine"))
                                dRow("Machine") = IIf(IsDBNull(dt.Rows(0)("MACHINENAME")), "", dt.Rows(0)("MACHINENAME"))
                            Else
                                dRow("MachineCode") = ""
                                dRow("Machine") = ""
                            End If
                        End If


                        ' No service serial means no charge, so IsBilled is 'N'. Otherwise the
                        ' charge counts as billed when its PATSERVICE row has a non-null DMC_SLNO,
                        ' the same test the save uses to decide which charges to keep.
                        If IsDBNull(dRow("PRC_SVSLNO")) Then

                            dRow("IsBilled") = "N"

                        Else

                            sQuery = "select DMC_SLNO from PATSERVICE where SV_SLNO=?"
                            _oleDbCommand.Parameters.Clear()
                            AddParameter(_oleDbCommand, dRow("PRC_SVSLNO").ToString.Trim)
                            _oleDbCommand.CommandText = sQuery

                            If Not IsDBNull(_oleDbCommand.ExecuteScalar) Then
                                dRow("IsBilled") = "Y"
                            Else
                                dRow("IsBilled") = "N"
                            End If


                        End If


                        ' IsSaved 'Y' tags each row as having come from the database.
                        dRow("IsSaved") = "Y"


                    Next
                    ' AcceptChanges leaves the filled rows Unchanged, so a grid bound to the table
                    ' starts with no pending edits.
                    dt1.AcceptChanges()
                    Return dt1

                End If
            End If

            ' Reached when the table has no rows; the four added columns are present even then.
            Return dt1

        Catch ex As Exception
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the SV_SLNO of a billed charge (DMC_SLNO set) linked to one procedure of a session.
    ''' ExecuteScalar gives the first such value, or Nothing when there is none. The bindings follow
    ''' the ? order: physio code, procedure, count.
    ''' </summary>
    Public Function GetServiceSlno(ByVal PhysioTherapyDto As PhysiotherapyDto) As String
        Dim _appSettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim slno As String = ""
        Dim sQuery As String = ""
        Try
            sClinicalUser = _appSettings.GetClinicalUser()

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection

            With PhysioTherapyDto
                sQuery = " select sv_slno from  PATSERVICE where  SV_SLNO in(select distinct(PRC_SVSLNO) "
                sQuery = sQuery & "         From " & sClinicalUser & "PHYSIOTHERAPYRESULTDETL where  PRN_PHYSIOCODE=? and"
                sQuery = sQuery & "        PRD_RESULTDATE=TO_DATE('" & .PhysioResultDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') and prc_pdcode=?"
                sQuery = sQuery & "      and  PRN_PHYCNT=?) and DMC_SLNO is not null"
                _oleDbCommand.Parameters.Clear()
                AddParameter(_oleDbCommand, .PhysioTherapyCode)
                AddParameter(_oleDbCommand, .Procedure)
                AddParameter(_oleDbCommand, .Phycnt)
            End With
            _oleDbCommand.CommandText = sQuery
            slno = _oleDbCommand.ExecuteScalar

            _oleDbConnection.Close()
            Return slno
        Catch ex As Exception
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns a patient's completed ('Y') results at the session hospital between two result
    ''' dates, both inclusive. Each row carries the session name, the request's start and request
    ''' dates, the prescribing doctor, and DURATION (end minus start plus one, so 1 to 10 March
    ''' gives 10).
    ''' </summary>
    Public Function GetPreviousResult(ByVal Pt_No As String, ByVal FromDate As Date, ByVal Todate As Date) As DataTable
        Dim _appSettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dtPhysioResult As New DataTable
        Dim sQuery As String = ""
        Dim dtReader As OleDbDataReader
        Try
            sClinicalUser = _appSettings.GetClinicalUser()

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection

            sQuery = "SELECT PHYSIOTHERAPYRESULT.*,PHYSIOSHIFTMST.psc_desc,(physiotherapy.phy_enddate-physiotherapy.phy_startdate)+1 as DURATION,"
            sQuery = sQuery & " physiotherapy.phy_startdate startdate,physiotherapy.PHY_REQDATE REQDATE,DOC_NAME,DOCTOR.DOC_QUAL "
            sQuery = sQuery & " FROM " & sClinicalUser & "PHYSIOTHERAPYRESULT," & sClinicalUser & " PHYSIOSHIFTMST," & sClinicalUser & "physiotherapy,"
            sQuery = sQuery & " DOCTOR"
            sQuery = sQuery & "        WHERE PHYSIOTHERAPYRESULT.PT_NO            ='" & Replace(Pt_No, "'", "''") & "'"
            sQuery = sQuery & " AND PHYSIOTHERAPYRESULT.PSN_SLNO=PHYSIOSHIFTMST.PSN_SLNO(+)"
            sQuery = sQuery & "     AND PHY_RESULTSTATUS='Y'"
            sQuery = sQuery & "     AND PTR_MHCODE      ='" & Current.Session.Item("HOCODE") & "'"
            sQuery = sQuery & "  AND PHYSIOTHERAPY.PHYSIOCODE=PHYSIOTHERAPYRESULT.PHYSIOCODE"
            sQuery = sQuery & "  AND physiotherapy.DO_CODE=DOCTOR.DO_CODE"
            sQuery = sQuery & "     AND PHYSIOTHERAPYRESULT.PHY_RESULTDATE BETWEEN "
            sQuery = sQuery & "      TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            sQuery = sQuery & "  AND  TO_DATE('" & Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sQuery = sQuery & " order by  PHYSIOTHERAPYRESULT.PHY_RESULTDATE,PHYSIOTHERAPYRESULT.psn_slno"

            _oleDbCommand.CommandText = sQuery
            dtReader = _oleDbCommand.ExecuteReader
            Using dtReader
                _dtPhysioResult.Load(dtReader)
            End Using
            _oleDbConnection.Close()
            Return _dtPhysioResult
        Catch ex As Exception
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Finds who referred a request. PHC_REFEREDFROM 'IN' looks up the referring code in DOCTOR
    ''' with its speciality and department, and 'OUT' looks it up in REFDOCTOR with its department.
    ''' A null or other value, or no matching request, returns an empty table.
    ''' </summary>
    Public Function GetDoctorName(ByVal Physiocode As Integer, ByVal PT_No As String) As DataTable
        Dim _appSettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim sQuery As String = ""
        Dim _dtPhysioRef As New DataTable
        Dim _dtDoctor As New DataTable
        Try
            sClinicalUser = _appSettings.GetClinicalUser()

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection
            sQuery = "Select Diagnosis,PHY_REFDOCODE,PHC_REFEREDFROM from " & sClinicalUser & "PHYSIOTHERAPY"
            ' Physiocode is an Integer and is embedded as a number; the patient number and the
            ' hospital code must match as well.
            sQuery = sQuery & " where PHYSIOCODE=" & Physiocode & "  "
            sQuery = sQuery & " and pt_no='" & Replace(PT_No, "'", "''") & "' and PHY_mhcode='" & Current.Session.Item("HOCODE") & "'"
            _oleDbCommand.CommandText = sQuery

            Using dtReader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dtPhysioRef.Load(dtReader)
            End Using
            If Not _dtPhysioRef Is Nothing AndAlso _dtPhysioRef.Rows.Count > 0 Then

                sQuery = ""
                If Not IsDBNull(_dtPhysioRef.Rows(0)("PHC_REFEREDFROM")) Then
                    If _dtPhysioRef.Rows(0)("PHC_REFEREDFROM") = "IN" Then
                        sQuery = "Select DOC_NAME, DOC_QUAL,spc_desc,dpc_desc from DOCTOR,speciality,department where do_code=?"
                        sQuery = sQuery & " and doctor.sp_code=speciality.sp_code"
                        sQuery = sQuery & " and speciality.dp_code=department.dp_code"
                    ElseIf _dtPhysioRef.Rows(0)("PHC_REFEREDFROM") = "OUT" Then
                        sQuery = "SELECT DOC_NAME, DOC_QUAL,DPC_DESC,'' spc_desc FROM REFDOCTOR,DEPARTMENT WHERE DO_CODE=?"
                        sQuery = sQuery & " AND REFDOCTOR.DP_CODE=DEPARTMENT.DP_CODE(+)"
                    Else
                        sQuery = ""
                    End If
                Else
                    sQuery = ""
                End If
                ' CommandText is set even when empty, but the command runs only when a query was
                ' chosen.
                _oleDbCommand.CommandText = sQuery
                If sQuery <> "" Then
                    _oleDbCommand.Parameters.Clear()
                    ' The stored referrer code is bound as text for either lookup.
                    AddParameter(_oleDbCommand, _dtPhysioRef.Rows(0)("PHY_REFDOCODE").ToString)
                    Using dtreader As OleDbDataReader = _oleDbCommand.ExecuteReader
                        _dtDoctor.Load(dtreader)
                    End Using
                End If

            End If
            ' Only the intermediate table is cleared; the doctor table is what gets returned.
            _dtPhysioRef.Clear()
            _oleDbConnection.Close()
            Return _dtDoctor
        Catch ex As Exception
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the outpatient ('O') result rows for one patient, physiotherapist and result date at
    ''' the session hospital.
    ''' </summary>
    Public Function GetPhysioDetailsofPatient(ByVal PtNo As String, ByVal ResultDate As Date, ByVal DoCode As String) As DataTable
        Dim _appSettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dtPhysioResult As New DataTable
        Dim sQuery As String = ""
        Try
            sClinicalUser = _appSettings.GetClinicalUser()

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection

            sQuery = "Select * from " & sClinicalUser & "PHYSIOTHERAPYRESULT"
            sQuery = sQuery & " where  pt_no='" & Replace(PtNo, "'", "''") & "'"
            sQuery = sQuery & " and physiodo_code='" & Replace(DoCode, "'", "''") & "'"
            sQuery = sQuery & " and phy_resultdate=to_date('" & ResultDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            sQuery = sQuery & " and pat_type='O'"
            sQuery = sQuery & " AND PTR_MHCODE = '" & Current.Session.Item("HoCode") & "' "

            _oleDbCommand.CommandText = sQuery
            Using dtReader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dtPhysioResult.Load(dtReader)
            End Using
            _oleDbConnection.Close()
            Return _dtPhysioResult
        Catch ex As Exception
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the patient has a visit detail with that doctor on that date; the
    ''' dd/MM/yyyy format drops any time part of VisitDate. Errors also return False, so a failed
    ''' lookup reads the same as no visit.
    ''' </summary>
    Public Function Getvisit(ByVal PatNo As String, ByVal VisitDate As Date, ByVal DoCode As String) As Boolean
        Dim _appSettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim sQuery As String = ""
        Try
            sClinicalUser = _appSettings.GetClinicalUser()

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection

            sQuery = "   select visitmast.VSC_SLNO from visitmast,visitdetl where visitmast.pt_no='" & Replace(PatNo, "'", "''") & "'"
            sQuery = sQuery & "        and visitdetl.do_code='" & Replace(DoCode, "'", "''") & "'"
            sQuery = sQuery & "       and visitmast.vsc_slno=visitdetl.vsc_slno"
            sQuery = sQuery & "       and visitdetl.vsd_date=TO_DATE ('" & VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
            _oleDbCommand.CommandText = sQuery
            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            If Not _dt Is Nothing AndAlso _dt.Rows.Count > 0 Then
                Return True
            End If

            Return False
        Catch ex As Exception

            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the active templates (status 'Y', with null counted as 'N') of the department that
    ''' the doctor's speciality belongs to, sorted by description. The connection is not closed
    ''' here; Dispose in Finally closes it.
    ''' </summary>
    Public Function GetResultTemplate(ByVal Docode As String) As DataTable
        Dim _appSettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim sQuery As String = ""
        Try
            sClinicalUser = _appSettings.GetClinicalUser()

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection
            sQuery = " select * from " & sClinicalUser & "physiotherapytemplate,doctor,speciality"
            sQuery = sQuery & "       where doctor.sp_code=speciality.SP_CODE"
            sQuery = sQuery & "      and speciality.dp_code=physiotherapytemplate.dp_code"
            sQuery = sQuery & "       and nvl(physiotherapytemplate.physio_status,'N')='Y'"
            sQuery = sQuery & " and doctor.do_code='" & Replace(Docode, "'", "''") & "' order by physio_desc"

            _oleDbCommand.CommandText = sQuery
            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using


            Return _dt
        Catch ex As Exception

            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the department type of an active doctor, or 'G' when the department has none.
    ''' Appending "" turns a missing row (Nothing) into an empty string, so an unknown or inactive
    ''' doctor gives "". PhysioTherapyDoctors lists only doctors whose type is 'P'.
    ''' </summary>
    Public Function GetPhysioDoctorType(ByVal DocCode As String) As String
        Dim _appSettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim sQuery As String = ""
        Dim DeptType As String = ""
        Dim _dr As String = ""
        Try
            sClinicalUser = _appSettings.GetClinicalUser()

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection
            sQuery = " SELECT NVL(DEPARTMENT.DPC_DPTYPE,'G') DEPTTYPE FROM DOCTOR,SPECIALITY,DEPARTMENT "
            sQuery = sQuery & "  WHERE DOCTOR.SP_CODE=SPECIALITY.SP_CODE "
            sQuery = sQuery & "  AND SPECIALITY.DP_CODE=DEPARTMENT.DP_CODE "
            sQuery = sQuery & "       AND NVL(DOCTOR.DOC_STATUS,'N')='Y' "
            ' A single code inside IN (...) works as an equality test.
            sQuery = sQuery & "       AND DOCTOR.DO_CODE in( '" & Replace(DocCode, "'", "''") & "') "
            _oleDbCommand.CommandText = sQuery
            DeptType = _oleDbCommand.ExecuteScalar & ""
            Return DeptType
        Catch ex As Exception
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when the patient has a booking with that doctor on that date whose BOOK_STATUS
    ''' is 'A'. A null status counts as 'N' and does not match. Errors return False.
    ''' </summary>
    Public Function CheckpatientArrived(ByVal PatNo As String, ByVal VisitDate As Date, ByVal DoCode As String) As Boolean
        Dim _appSettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim sQuery As String = ""
        Try
            sClinicalUser = _appSettings.GetClinicalUser()

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection

            sQuery = "   select BK_SLNO from PHYSIOBOOKING where pt_no='" & Replace(PatNo, "'", "''") & "'"
            sQuery = sQuery & " and DO_CODE ='" & Replace(DoCode, "'", "''") & "'"
            sQuery = sQuery & " and BOOK_DATE=TO_DATE ('" & VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
            sQuery = sQuery & " and nvl(BOOK_STATUS,'N')='A' "
            _oleDbCommand.CommandText = sQuery
            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            If Not _dt Is Nothing AndAlso _dt.Rows.Count > 0 Then
                Return True
            End If

            Return False
        Catch ex As Exception

            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns result history with procedure, session and performing doctor, newest first,
    ''' excluding statuses 'R' and 'C'. Each non-empty argument adds a filter; with all arguments
    ''' empty, the results for the whole hospital are listed.
    ''' </summary>
    Public Function PhysiotherapyResultView(ByVal sPtno As String, Optional ByVal VisitNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal sIpNo As String = "", Optional ByVal sHistory As String = "N") As DataTable
        Dim _appSettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dtPhysioResult As New DataTable
        Dim sQuery As String = ""
        Dim dtReader As OleDbDataReader
        Try
            sClinicalUser = _appSettings.GetClinicalUser()

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection

            sQuery = "Select  PRC_RESULT SRESULT,PRC_ADVICE ADVICE ,PHYSIOTHERAPYRESULT.PHY_RESULTDATE,PRC_PDCODE,PDC_DESC,  "
            sQuery = sQuery & " nvL(PHYSIOTHERAPYRESULT.psn_slno,0)  sessioncode,PSC_DESC SESSIONDESC,DOCTOR.DOC_NAME "
            sQuery = sQuery & " from " & sClinicalUser & "PHYSIOTHERAPYRESULT," & sClinicalUser & "PHYSIOTHERAPYRESULTDETL,PRODESCRIPTION,"
            sQuery = sQuery & " " & sClinicalUser & "PHYSIOSHIFTMST,DOCTOR "
            sQuery = sQuery & "      where PHYSIOTHERAPYRESULT.PHYSIOCODE=PHYSIOTHERAPYRESULTDETL.PRN_PHYSIOCODE(+)"
            sQuery = sQuery & "      AND PHYSIOTHERAPYRESULT.PHY_RESULTDATE=PHYSIOTHERAPYRESULTDETL.PRD_RESULTDATE(+)"
            sQuery = sQuery & "      AND PHYSIOTHERAPYRESULT.PHYCNT=PHYSIOTHERAPYRESULTDETL.PRN_PHYCNT(+)"
            sQuery = sQuery & "      AND PHYSIOTHERAPYRESULT.psn_slno=PHYSIOSHIFTMST.PSN_SLNO(+)"
            sQuery = sQuery & "      AND PRC_PDCODE=PRODESCRIPTION.PD_CODE(+) and nvl(PHYSIOTHERAPYRESULT.phy_resultstatus,'N') not in ('R','C') "
            sQuery = sQuery & "      AND   prc_docode=DOCTOR.DO_CODE(+) "

            If sPtno <> "" Then
                sQuery = sQuery & " AND  PHYSIOTHERAPYRESULT.PT_NO='" & Replace(sPtno, "'", "''") & "'"
            End If
            If VisitNo <> "" Then
                sQuery = sQuery & " AND  PHYSIOTHERAPYRESULT.VSC_SLNO='" & Replace(VisitNo, "'", "''") & "'"
            End If
            If sIpNo <> "" Then
                sQuery = sQuery & " AND  PHYSIOTHERAPYRESULT.IP_NO='" & Replace(sIpNo, "'", "''") & "'"
            End If
            ' With sHistory 'Y', DoCode is treated as a department code, and results from any
            ' doctor whose speciality belongs to that department match. Otherwise DoCode must
            ' equal the result's doctor.
            If sHistory = "Y" Then
                If DoCode <> "" Then

                    sQuery = sQuery & "  AND PHYSIOTHERAPYRESULT.DO_CODE in (select do_code from doctor,speciality where doctor.sp_code=speciality.sp_code and speciality.dp_code='" & Replace(DoCode, "'", "''") & "')"

                End If
            Else
                If DoCode <> "" Then
                    sQuery = sQuery & " AND  PHYSIOTHERAPYRESULT.DO_CODE='" & Replace(DoCode, "'", "''") & "'"
                End If
            End If
            sQuery = sQuery & "      AND PHYSIOTHERAPYRESULT.PTR_MHCODE = '" & Current.Session.Item("HoCode") & "' "

            sQuery = sQuery & "      GROUP BY PRC_RESULT,PRC_ADVICE,PHY_RESULTDATE,PRC_PDCODE,PDC_DESC,PHYSIOTHERAPYRESULT.psn_slno,PSC_DESC,DOCTOR.DOC_NAME "
            sQuery = sQuery & "      ORDER BY PHY_RESULTDATE DESC,PHYSIOTHERAPYRESULT.psn_slno"

            _oleDbCommand.CommandText = sQuery
            dtReader = _oleDbCommand.ExecuteReader
            Using dtReader
                _dtPhysioResult.Load(dtReader)
            End Using
            _oleDbConnection.Close()
            Return _dtPhysioResult
        Catch ex As Exception
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Cancels a whole request in one transaction. First every result row of the physio code at the
    ''' session hospital is stopped ('C') with a fixed reason and the session user. Then the request
    ''' itself gets STATUS 'N', REQ_STATUS 'N' and PHY_CLOSE 'Y'. Either both updates commit or both
    ''' roll back.
    ''' </summary>
    Public Function CancelSchedule(ByVal physiocde As String) As Boolean
        Dim _appSettings As New AppSettings
        Dim _dbFunctions As New ClassDbFunctions
        Dim bOldMethod As Boolean
        Dim _tPhysioData As OleDbTransaction
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim sQuery As String = ""
        Try

            sClinicalUser = _appSettings.GetClinicalUser()
            bOldMethod = _appSettings.GetVitalsOldMethod()

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection
            _tPhysioData = _oleDbConnection.BeginTransaction()
            _oleDbCommand.Transaction = _tPhysioData
            sQuery = "UPDATE " & sClinicalUser & "PHYSIOTHERAPYRESULT "
            ' Stops every session of the request, whatever its current status, not only the
            ' pending ones.
            sQuery = sQuery & " SET PHY_RESULTSTATUS='C', PHY_STOPREASON='Cancelled by Doctor',"
            sQuery = sQuery & " PHY_STOPUSCODE='" & Current.Session.Item("USERCODE") & "',"
            sQuery = sQuery & " PHY_STOPDATE=SYSDATE"
            sQuery = sQuery & " WHERE PHYSIOCODE='" & Replace(physiocde, "'", "''") & "'"
            sQuery = sQuery & " AND PTR_MHCODE = '" & Current.Session.Item("HoCode") & "' "
            _oleDbCommand.CommandText = sQuery
            _oleDbCommand.ExecuteNonQuery()
            ' The second update closes the request itself. REQ_STATUS 'N' removes it from
            ' PhysiotherapyPendingList, which requires 'Y'.
            sQuery = "UPDATE " & sClinicalUser & "PHYSIOTHERAPY "
            sQuery = sQuery & " SET STATUS='N',REQ_STATUS='N',"
            sQuery = sQuery & " PHY_CLOSE='Y'"
            sQuery = sQuery & " WHERE PHYSIOCODE='" & Replace(physiocde, "'", "''") & "' "
            sQuery = sQuery & " AND PHY_MHCODE = '" & Current.Session.Item("HoCode") & "' "
            _oleDbCommand.CommandText = sQuery
            _oleDbCommand.ExecuteNonQuery()
            _tPhysioData.Commit()
            _oleDbConnection.Close()
            Return True
        Catch ex As Exception
            If _tPhysioData IsNot Nothing Then _tPhysioData.Rollback()
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try

    End Function

#End Region
End Class
