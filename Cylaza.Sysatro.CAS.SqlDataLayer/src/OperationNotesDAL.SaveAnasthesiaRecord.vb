' Saves one anaesthesia record and its child lists to an Oracle database through OLE DB, inside a
' single transaction. SaveAnasthesiaRecord either updates the main ANASTHASIARECORD row for a
' given code or, when the code is 0, locks the table, allocates the next code and inserts a new
' row. It then rewrites each child table's rows for that code from the matching list in the
' OperationNotesDto. Every statement is built as text, with SqlText quoting string values. The
' user and ho codes come from the current web session.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Globalization

Partial Public Class OperationNotesDAL

#Region "SaveAnasthesiaRecord"
    ''' <summary>
    ''' Pass nAnasthCode as 0 to create a record, or an existing AN_CODE to update it.
    ''' AnasthesiaRecordDto supplies the main row, and its patient, IP and doctor codes are copied
    ''' into every child row. DtoOpNotesList supplies only the child lists. HttpContext.Current must
    ''' have a session, since user and ho codes are read from it. Returns the record's code after
    ''' commit, or 0 if any step fails, so callers must treat 0 as failure.
    ''' </summary>
    Public Function SaveAnasthesiaRecord(ByVal AnasthesiaRecordDto As AnasthesiaRecordDto, ByVal DtoOpNotesList As OperationNotesDto, Optional ByVal nAnasthCode As Long = 0) As Long
        Dim AppSettings As New AppSettings
        Dim iCommandtype As Integer
        Dim cn As OleDbConnection
        Dim cnCommand As OleDbCommand
        Dim sSQl As String
        Dim tran As OleDbTransaction
        cnCommand = New OleDbCommand
        cn = New OleDbConnection
        Dim DtoObj As New OperationNotesDto
        Dim AnasthCode As Long
        sSQl = ""
        iCommandtype = 0
        Dim count As Integer = 0
        Try
            ' The connection is opened before the transaction starts. Every statement below runs
            ' on cnCommand, which is bound to this transaction, so the whole save commits or rolls
            ' back as one unit.
            cn.ConnectionString = AppSettings.GetConnectionString
            cn.Open()
            cnCommand.Connection = cn
            tran = cn.BeginTransaction
            cnCommand.Transaction = tran

            ' This text is placed directly before each table name in every statement of this call.
            ' It is read again on each save.
            sClinicalUser = AppSettings.GetClinicalUser

            With AnasthesiaRecordDto
                ' A nonzero code means update. The update leaves PT_NO, IP_NO, ARC_OPIP, VSC_SLNO,
                ' DO_CODE, DP_CODE and ARC_MHCODE as they were, because those columns are written
                ' only on insert.
                If nAnasthCode <> 0 Then
                    sSQl = "Update " & sClinicalUser & "ANASTHASIARECORD set "
                    ' Dates are formatted with the invariant culture as two-digit day and month,
                    ' four-digit year and 24-hour time. This matches the Oracle mask 'dd/mm/yyyy
                    ' hh24:mi:ss' whatever the server's culture. US_CODE becomes the current
                    ' session user on each edit, and EDT_DATE takes the database clock.
                    sSQl = sSQl & "US_CODE='" & SqlText(System.Web.HttpContext.Current.Session("UserCode")) & "',AN_DATE=to_date('" & .AN_DATE.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh24:mi:ss'),"
                    sSQl = sSQl & "EDT_DATE=sysdate,ORNO='" & SqlText(.ORNO) & "',"
                    sSQl = sSQl & "NPOSTATUS='" & SqlText(.NPOSTATUS) & "',PHSTATUS='" & SqlText(.PHSTATUS) & "',AN_TIMEFROM=to_date('" & .AN_TIMEFROM.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh24:mi:ss'),AN_TIMETO=to_date('" & .AN_TIMETO.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh24:mi:ss'),"
                    sSQl = sSQl & "INCISION='" & SqlText(.INCISION) & "',ECG='" & SqlText(.ECG) & "',NIBP='" & SqlText(.NIBP) & "',"
                    sSQl = sSQl & "ARTBP='" & SqlText(.ARTBP) & "',PULSE='" & SqlText(.PULSE) & "',PNS='" & SqlText(.PNS) & "',"
                    ' PO_CODE is written unquoted, so its value must render as a number in the SQL
                    ' text.
                    sSQl = sSQl & "VENTILATOR='" & SqlText(.VENTILATOR) & "',TIDALVOLUME='" & SqlText(.TIDALVOLUME) & "',FREQUENCY='" & SqlText(.FREQUENCY) & "',PO_CODE=" & .PO_CODE & ","
                    sSQl = sSQl & "FLUIDS='" & SqlText(.FLUIDS) & "',TORNIQUET='" & SqlText(.TORNIQUET) & "',LARYNGOSCOPY='" & SqlText(.LARYNGOSCOPY) & "',AIRWAY_PACK='" & SqlText(.AIRWAY_PACK) & "',REGIONAL_DETAILS='" & SqlText(.REGIONAL_DETAILS) & "',"
                    sSQl = sSQl & "BLOODLOSS='" & SqlText(.BLOODLOSS) & "',DURSURGERY='" & SqlText(.DURSURGERY) & "',DURANAESTHASIA='" & SqlText(.DURANAESTHASIA) & "',SPECIALINSTRUCT='" & SqlText(.SPECIALINSTRUCT) & "',INTRAOP_INVEST='" & SqlText(.INTRAOP_INVEST) & "',"
                    sSQl = sSQl & "INTRAOP_COURSE='" & SqlText(.INTRAOP_COURSE) & "',dursurgery_unit='" & SqlText(.DURSURGERY_UNIT) & "',DURANAESTHASIA_unit='" & SqlText(.DURANAESTHASIA_UNIT) & "',Blood_unit='" & SqlText(.BLOOD_UNIT) & "',An_Medicine='" & SqlText(.AN_MEDICINE) & "' "
                    sSQl = sSQl & "where an_code=" & nAnasthCode & ""
                    cnCommand.CommandText = sSQl
                    count = cnCommand.ExecuteNonQuery()
                Else
                    ' The new code is the current highest plus one. NVL makes an empty table start
                    ' at 1; for example, a highest code of 41 gives 42. The query runs inside the
                    ' transaction, before the insert that uses the code.
                    ' The table lock is held until commit or rollback, so two saves cannot read the
                    ' same highest code.
                    cnCommand.CommandText = "LOCK TABLE " & sClinicalUser & "ANASTHASIARECORD IN EXCLUSIVE MODE"
                    cnCommand.ExecuteNonQuery()
                    sSQl = "SELECT NVL(MAX(AN_CODE),0)+1  MaxSlNo  FROM " & sClinicalUser & "ANASTHASIARECORD"
                    cnCommand.CommandText = sSQl
                    ' ExecuteScalar returns an Object, which is converted to Long here. From this
                    ' point nAnasthCode is the new record's code, and every child row below uses
                    ' it.
                    nAnasthCode = cnCommand.ExecuteScalar()
                    ' The main row is inserted before any child row, so the code exists when
                    ' children are written under it. ARC_MHCODE comes from the session's HoCode.
                    sSQl = "Insert into " & sClinicalUser & "ANASTHASIARECORD(AN_CODE, PT_NO, IP_NO,ARC_OPIP,VSC_SLNO, DO_CODE, DP_CODE, US_CODE, AN_DATE, EDT_DATE,"
                    sSQl = sSQl & "ORNO, NPOSTATUS, PHSTATUS, AN_TIMEFROM, AN_TIMETO, INCISION, ECG, NIBP, ARTBP, PULSE, PNS, VENTILATOR,"
                    sSQl = sSQl & "TIDALVOLUME, FREQUENCY, PO_CODE, FLUIDS, TORNIQUET, LARYNGOSCOPY, AIRWAY_PACK, REGIONAL_DETAILS,"
                    sSQl = sSQl & "BLOODLOSS, DURSURGERY, DURANAESTHASIA, SPECIALINSTRUCT,INTRAOP_INVEST,INTRAOP_COURSE,dursurgery_unit,DURANAESTHASIA_unit,Blood_unit,An_Medicine,ARC_MHCODE) values("
                    sSQl = sSQl & "" & nAnasthCode & ",'" & SqlText(.PT_NO) & "','" & SqlText(.IP_NO) & "','" & SqlText(.OPIP) & "','" & SqlText(.VSC_SLNO) & "',"
                    sSQl = sSQl & "'" & SqlText(.DO_CODE) & "','" & SqlText(.DP_CODE) & "','" & SqlText(System.Web.HttpContext.Current.Session("UserCode")) & "',to_date('" & .AN_DATE.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh24:mi:ss'),"
                    sSQl = sSQl + "sysdate,'" & SqlText(.ORNO) & "',"
                    sSQl = sSQl & "'" & SqlText(.NPOSTATUS) & "','" & SqlText(.PHSTATUS) & "',to_date('" & .AN_TIMEFROM.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh24:mi:ss'),to_date('" & .AN_TIMETO.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh24:mi:ss'),"
                    sSQl = sSQl & "'" & SqlText(.INCISION) & "','" & SqlText(.ECG) & "','" & SqlText(.NIBP) & "',"
                    sSQl = sSQl & "'" & SqlText(.ARTBP) & "','" & SqlText(.PULSE) & "','" & SqlText(.PNS) & "',"
                    sSQl = sSQl & "'" & SqlText(.VENTILATOR) & "','" & SqlText(.TIDALVOLUME) & "','" & SqlText(.FREQUENCY) & "'," & .PO_CODE & ","
                    sSQl = sSQl & "'" & SqlText(.FLUIDS) & "','" & SqlText(.TORNIQUET) & "','" & SqlText(.LARYNGOSCOPY) & "','" & SqlText(.AIRWAY_PACK) & "','" & SqlText(.REGIONAL_DETAILS) & "',"
                    sSQl = sSQl & "'" & SqlText(.BLOODLOSS) & "','" & SqlText(.DURSURGERY) & "','" & SqlText(.DURANAESTHASIA) & "','" & SqlText(.SPECIALINSTRUCT) & "','" & SqlText(.INTRAOP_INVEST) & "','" & SqlText(.INTRAOP_COURSE) & "',"
                    sSQl = sSQl & "'" & SqlText(.DURSURGERY_UNIT) & "','" & SqlText(.DURANAESTHASIA_UNIT) & "','" & SqlText(.BLOOD_UNIT) & "','" & SqlText(.AN_MEDICINE) & "','" & SqlText(HttpContext.Current.Session("HoCode")) & "')"
                    cnCommand.CommandText = sSQl
                    count = cnCommand.ExecuteNonQuery()
                End If

                Dim _iCount As Integer = 0
                ' Each child table is rewritten the same way: delete every row for the code, then
                ' insert one row per list item. An empty list therefore leaves that table with no
                ' rows for this record. On a new record the delete removes nothing. A list that is
                ' Nothing raises an exception in For Each, which rolls back the whole save and
                ' returns 0.
                sSQl = "delete from " & sClinicalUser & "ANASTHESIA_surgeon where AN_CODE =" & nAnasthCode & ""
                cnCommand.CommandText = sSQl
                cnCommand.ExecuteNonQuery()
                ' Each surgeon entry brings its own slno, asst_code, asst_name and SURGASST. The
                ' patient, IP and doctor codes come from the main record, so every child row
                ' matches its parent. slno and SURGASST are placed unquoted.
                For Each m_OpNotesSurgeon As OPNotesSurgeonDto In DtoOpNotesList.OPNotesSurgeonList
                    sSQl = " INSERT INTO " & sClinicalUser & "ANASTHESIA_surgeon (AN_CODE, slno,  pt_no, ip_no, asst_code,  asst_name, DO_CODE, SURGASST, edt_date, us_code,ASC_MHCODE) "
                    sSQl = sSQl & " VALUES (" & nAnasthCode & "," & m_OpNotesSurgeon.slno & ", '" & SqlText(AnasthesiaRecordDto.PT_NO) & "', '" & SqlText(AnasthesiaRecordDto.IP_NO) & "', '" & SqlText(m_OpNotesSurgeon.asst_code) & "','" & SqlText(m_OpNotesSurgeon.asst_name) & "', '" & SqlText(AnasthesiaRecordDto.DO_CODE) & "', " & m_OpNotesSurgeon.SURGASST & ", "
                    sSQl = sSQl + " sysdate, '" & SqlText(HttpContext.Current.Session("UserCode")) & "','" & SqlText(HttpContext.Current.Session("hoCode")) & "') "
                    cnCommand.CommandText = sSQl
                    cnCommand.ExecuteNonQuery()
                    _iCount = _iCount + 1
                Next

                sSQl = "delete from " & sClinicalUser & "ANESTHESIA_Anesthesiologist where AN_CODE =" & nAnasthCode & ""
                cnCommand.CommandText = sSQl
                cnCommand.ExecuteNonQuery()
                ' Anesthesiologist rows reuse the assist entry's fields: asst_code fills
                ' ANEASTH_CODE, asst_name fills ANEASTH_NAME and SURGASST fills ANASTH_ASST.
                For Each m_OPNotesAssist As OPNotesAssistDto In DtoOpNotesList.OPNotesAssistList
                    sSQl = " INSERT INTO " & sClinicalUser & "ANESTHESIA_Anesthesiologist (AN_CODE, slno,  pt_no, ip_no, ANEASTH_CODE,  ANEASTH_NAME, DO_CODE, ANASTH_ASST, edt_date, us_code,AAC_MHCODE) "
                    sSQl = sSQl & " VALUES (" & nAnasthCode & "," & m_OPNotesAssist.slno & ", '" & SqlText(AnasthesiaRecordDto.PT_NO) & "', '" & SqlText(AnasthesiaRecordDto.IP_NO) & "', '" & SqlText(m_OPNotesAssist.asst_code) & "','" & SqlText(m_OPNotesAssist.asst_name) & "', '" & SqlText(AnasthesiaRecordDto.DO_CODE) & "', " & m_OPNotesAssist.SURGASST & ", "
                    sSQl = sSQl + " sysdate, '" & SqlText(HttpContext.Current.Session("UserCode")) & "','" & SqlText(HttpContext.Current.Session("hoCode")) & "') "
                    cnCommand.CommandText = sSQl
                    cnCommand.ExecuteNonQuery()
                    _iCount = _iCount + 1
                Next

                sSQl = "delete from " & sClinicalUser & "ANESTHESIA_ANESTHESIA where AN_CODE =" & nAnasthCode & ""
                cnCommand.CommandText = sSQl
                cnCommand.ExecuteNonQuery()
                ' One row is written per entry, and its aneasth_code goes into AS_CODE. No name or
                ' assistant flag is stored in this table.
                For Each m_OPNotesAnasth As OPNotesAnasthDto In DtoOpNotesList.OPNotesanasthList
                    sSQl = " INSERT INTO " & sClinicalUser & "ANESTHESIA_ANESTHESIA (AN_CODE, slno,  pt_no, ip_no, AS_CODE,   DO_CODE,  edt_date, us_code,ATC_MHCODE) "
                    sSQl = sSQl & " VALUES (" & nAnasthCode & "," & m_OPNotesAnasth.slno & ", '" & SqlText(AnasthesiaRecordDto.PT_NO) & "', '" & SqlText(AnasthesiaRecordDto.IP_NO) & "', '" & SqlText(m_OPNotesAnasth.aneasth_code) & "','" & SqlText(AnasthesiaRecordDto.DO_CODE) & "',"
                    sSQl = sSQl + " sysdate, '" & SqlText(HttpContext.Current.Session("UserCode")) & "','" & SqlText(HttpContext.Current.Session("hoCode")) & "') "
                    cnCommand.CommandText = sSQl
                    cnCommand.ExecuteNonQuery()
                Next

                sSQl = "delete from " & sClinicalUser & "ANASTHESIA_Airway where AN_CODE =" & nAnasthCode & ""
                cnCommand.CommandText = sSQl
                cnCommand.ExecuteNonQuery()
                ' Airway rows carry an AI_CODE and an AI_SIZE per item, and no serial number.
                For Each m_AnasthesiaAirway As AnasthesiaAirwayDto In DtoOpNotesList.AnasthesiaAirwaylist
                    sSQl = " INSERT INTO " & sClinicalUser & "ANASTHESIA_Airway (AN_CODE,   pt_no, ip_no, AI_CODE,AI_SIZE,   DO_CODE,  edt_date, us_code,ATC_MHCODE) "
                    sSQl = sSQl & " VALUES (" & nAnasthCode & ", '" & SqlText(AnasthesiaRecordDto.PT_NO) & "', '" & SqlText(AnasthesiaRecordDto.IP_NO) & "', '" & SqlText(m_AnasthesiaAirway.AI_CODE) & "', '" & SqlText(m_AnasthesiaAirway.AI_SIZE) & "','" & SqlText(AnasthesiaRecordDto.DO_CODE) & "',"
                    sSQl = sSQl + " sysdate, '" & SqlText(HttpContext.Current.Session("UserCode")) & "','" & SqlText(HttpContext.Current.Session("hoCode")) & "') "
                    cnCommand.CommandText = sSQl
                    cnCommand.ExecuteNonQuery()
                Next

                sSQl = "delete from " & sClinicalUser & "ANASTHESIA_IVAccess where AN_CODE =" & nAnasthCode & ""
                cnCommand.CommandText = sSQl
                cnCommand.ExecuteNonQuery()
                ' One row is written per IV access entry, keyed by its IV_ACODE.
                For Each m_AnasthesiaIVAccsess As AnasthesiaIVAccsessDto In DtoOpNotesList.AnasthesiaIVAccsessList
                    sSQl = " INSERT INTO " & sClinicalUser & "ANASTHESIA_IVAccess (AN_CODE,   pt_no, ip_no, IV_ACODE, DO_CODE,  edt_date, us_code,AIC_MHCODE) "
                    sSQl = sSQl & " VALUES (" & nAnasthCode & ",'" & SqlText(AnasthesiaRecordDto.PT_NO) & "', '" & SqlText(AnasthesiaRecordDto.IP_NO) & "', '" & SqlText(m_AnasthesiaIVAccsess.IV_ACODE) & "','" & SqlText(AnasthesiaRecordDto.DO_CODE) & "',"
                    sSQl = sSQl + " sysdate, '" & SqlText(HttpContext.Current.Session("UserCode")) & "','" & SqlText(HttpContext.Current.Session("hoCode")) & "') "
                    cnCommand.CommandText = sSQl
                    cnCommand.ExecuteNonQuery()
                Next

                sSQl = "delete from " & sClinicalUser & "ANASTHESIA_Regional where AN_CODE =" & nAnasthCode & ""
                cnCommand.CommandText = sSQl
                cnCommand.ExecuteNonQuery()
                ' Each regional entry supplies both RE_CODETECH and RE_CODEMED in a single row.
                For Each m_AnasthesiaRegional As AnasthesiaRegionalDto In DtoOpNotesList.AnasthesiaRegionalList
                    sSQl = " INSERT INTO " & sClinicalUser & "ANASTHESIA_Regional (AN_CODE, pt_no, ip_no, RE_CODETECH,RE_CODEMED, DO_CODE,  edt_date, us_code,ARC_MHCODE) "
                    sSQl = sSQl & " VALUES (" & nAnasthCode & ",'" & SqlText(AnasthesiaRecordDto.PT_NO) & "', '" & SqlText(AnasthesiaRecordDto.IP_NO) & "', '" & SqlText(m_AnasthesiaRegional.RE_CODETECH) & "', '" & SqlText(m_AnasthesiaRegional.RE_CODEMED) & "','" & SqlText(AnasthesiaRecordDto.DO_CODE) & "',"
                    sSQl = sSQl + " sysdate, '" & SqlText(HttpContext.Current.Session("UserCode")) & "','" & SqlText(HttpContext.Current.Session("hoCode")) & "') "
                    cnCommand.CommandText = sSQl
                    cnCommand.ExecuteNonQuery()
                Next

                sSQl = "delete from " & sClinicalUser & "ANASTHESIA_PROCEDURE where AN_CODE =" & nAnasthCode & ""
                cnCommand.CommandText = sSQl
                cnCommand.ExecuteNonQuery()
                ' One row is written per procedure, keyed by its SR_CODE.
                For Each m_OPProcedure As OPProceduresDto In DtoOpNotesList.OPProcedureList
                    sSQl = " INSERT INTO " & sClinicalUser & "ANASTHESIA_PROCEDURE (AN_CODE , PT_NO ,  IP_NO,  SR_CODE,  DO_CODE ,  EDT_DATE ,  US_CODE ,  APC_MHCODE) "
                    sSQl = sSQl & " VALUES (" & nAnasthCode & ", '" & SqlText(AnasthesiaRecordDto.PT_NO) & "', '" & SqlText(AnasthesiaRecordDto.IP_NO) & "', '" & SqlText(m_OPProcedure.SR_CODE) & "','" & SqlText(AnasthesiaRecordDto.DO_CODE) & "',"
                    sSQl = sSQl & " sysdate, "
                    sSQl = sSQl & " '" & SqlText(HttpContext.Current.Session("UserCode")) & "','" & SqlText(HttpContext.Current.Session("hoCode")) & "') "
                    cnCommand.CommandText = sSQl
                    cnCommand.ExecuteNonQuery()
                Next
            End With

            ' The commit comes only after every child table has been rewritten. Committing also
            ' releases the exclusive table lock taken on the insert path.
            tran.Commit()
            ' On the update path this is the same code the caller passed in.
            SaveAnasthesiaRecord = nAnasthCode
        Catch ex As Exception
            ' tran is still Nothing if the failure came before BeginTransaction, such as while
            ' opening the connection, so the rollback is skipped in that case. Rolling back also
            ' releases the table lock and undoes any child deletes already run.
            If tran IsNot Nothing Then tran.Rollback()
            ' The log line names this class and method and the requested URL, so logging also
            ' depends on HttpContext.Current.
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' 0 is also the value that selects the insert path, so callers read it as no record
            ' saved.
            SaveAnasthesiaRecord = 0
        Finally
            ' This runs on both success and failure. Disposing the connection closes it.
            cnCommand.Dispose()
            cn.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Turns a value into text for use inside a single-quoted SQL literal. Nothing becomes an empty
    ''' string, and each single quote is doubled, so it's becomes it''s and stays one literal.
    ''' Non-string values go through CStr first.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        If value Is Nothing Then Return ""
        Return CStr(value).Replace("'", "''")
    End Function
End Class
