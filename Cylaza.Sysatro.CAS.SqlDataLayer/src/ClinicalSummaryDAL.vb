' Data access for inpatient clinical summaries over an OleDb connection to an Oracle-style
' database. It reads summary rows, reads the active template rows that map fields to summary
' columns, and reads operation notes and the last prescription key. It also writes a summary one
' column at a time inside a single transaction. Each public method opens its own connection and
' reloads the table prefix into the shared field before building SQL. Failures are logged and
' reported to the caller as Nothing, False or 0 rather than thrown.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Public Class ClinicalSummaryDAL
    ''' <summary>
    ''' Prefix joined directly in front of every table name in the SQL text; each public method
    ''' reassigns it from AppSettings, so GetSummaryColumns only sees a current value when a public
    ''' method has set it first.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' OleDb binds "?" placeholders by position, not by name, so the order of calls must match the
    ''' placeholder order in the SQL text. A Nothing value is sent as DBNull.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        cmd.Parameters.AddWithValue("?", If(value, DBNull.Value))
    End Sub

    ''' <summary>
    ''' Returns the real column names of the summary table, compared case-insensitively, so
    ''' caller-supplied column names can be checked before they are spliced into an UPDATE.
    ''' </summary>
    Private Function GetSummaryColumns(ByVal cmd As OleDbCommand) As HashSet(Of String)
        Dim columns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        cmd.Parameters.Clear()
        ' The condition 1=0 returns no rows but the reader still exposes the full column list.
        cmd.CommandText = "select * from " & sClinicalUser & "ipclinicalsummary where 1=0"
        Using dr As OleDbDataReader = cmd.ExecuteReader()
            For i As Integer = 0 To dr.FieldCount - 1
                columns.Add(dr.GetName(i))
            Next
        End Using
        Return columns
    End Function

    ''' <summary>
    ''' Filters are added only for the arguments that are set. If nothing matches, the method
    ''' retries against the newest opn_key for the same inpatient, patient, doctor and CV/TR serial.
    ''' It returns Nothing on any error.
    ''' </summary>
    Public Function GetClinicalSummary(ByVal IPNo As String, ByVal DoCode As String, ByVal PatientNo As String, Optional ByVal strCVTrslno As String = "", Optional ByVal OpnKey As Int64 = 0) As DataTable
        Dim appsettings As New AppSettings
        Dim conn As New OleDbConnection
        Dim sSqlQuery As String = ""
        Dim cmd As New OleDbCommand
        Dim ds As New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            sClinicalUser = appsettings.getclinicaluser
            sSqlQuery = "  SELECT * "
            sSqlQuery = sSqlQuery & "    FROM  " + sClinicalUser + "ipclinicalsummary "
            sSqlQuery = sSqlQuery & "   WHERE 1=1 "
            ' An empty IPNo drops all three of the IP, doctor and patient filters together, not
            ' just the IP filter.
            If IPNo.Length > 0 Then
                sSqlQuery = sSqlQuery & " and IP_NO= ? and do_code=? and pt_no=?"
                AddParameter(cmd, IPNo)
                AddParameter(cmd, DoCode)
                AddParameter(cmd, PatientNo)
            End If
            ' An OpnKey of 0 or less means no specific key was asked for.
            If OpnKey > 0 Then
                sSqlQuery = sSqlQuery & " and opn_key= ?"
                AddParameter(cmd, OpnKey)
            End If
            ' The same serial is bound twice because it may match either the CV or the TR column.
            If strCVTrslno <> "" Then
                sSqlQuery = sSqlQuery & " and (CV_SLNO=? or TR_SLNO=?)"
                AddParameter(cmd, strCVTrslno)
                AddParameter(cmd, strCVTrslno)
            End If
            cmd.CommandText = sSqlQuery

            Using dr As OleDbDataReader = cmd.ExecuteReader
                ds.Load(dr)
                dr.Close()
            End Using
            ' Fallback path: parameters are cleared and rebuilt from scratch, and the OpnKey
            ' filter is replaced by the maximum opn_key found by a subquery.
            If ds.Rows.Count = 0 Then
                cmd.Parameters.Clear()
                sSqlQuery = "  SELECT * "
                sSqlQuery = sSqlQuery & "    FROM  " + sClinicalUser + "ipclinicalsummary "
                sSqlQuery = sSqlQuery & "   WHERE 1=1 "
                If IPNo.Length > 0 Then
                    sSqlQuery = sSqlQuery & " and IP_NO= ? and do_code=? and pt_no=?"
                    AddParameter(cmd, IPNo)
                    AddParameter(cmd, DoCode)
                    AddParameter(cmd, PatientNo)
                End If
                If strCVTrslno <> "" Then
                    sSqlQuery = sSqlQuery & " and (CV_SLNO=? or TR_SLNO=?)"
                    AddParameter(cmd, strCVTrslno)
                    AddParameter(cmd, strCVTrslno)
                End If
                ' The subquery's parameters are always bound in the order IPNo, PatientNo, serial,
                ' serial, DoCode, whatever the outer conditions were. With IPNo set and no serial,
                ' the outer query binds 3 values and the subquery binds 5, giving 8 placeholders
                ' and 8 values.
                sSqlQuery = sSqlQuery & " and opn_key= (select  max(opn_key) from  " + sClinicalUser + "ipclinicalsummary   WHERE     "
                sSqlQuery = sSqlQuery & " IP_NO= ? and PT_No=?  and (CV_SLNO=? or TR_SLNO=?)"
                AddParameter(cmd, IPNo)
                AddParameter(cmd, PatientNo)
                AddParameter(cmd, strCVTrslno)
                AddParameter(cmd, strCVTrslno)
                sSqlQuery = sSqlQuery & " and do_code=? )"
                AddParameter(cmd, DoCode)
                cmd.CommandText = sSqlQuery
                Using dr As OleDbDataReader = cmd.ExecuteReader
                    ' Load adds to the same DataTable, which is empty at this point, so the result
                    ' holds only the fallback rows.
                    ds.Load(dr)
                    dr.Close()
                End Using
            End If
            conn.Close()
            Return ds
        Catch ex As Exception
            ' The log text reads the current web request's URL, so this method expects to run
            ' inside an HTTP request.
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active ('Y') template rows that name a target column, ordered by DTN_SORTORDER, with
    ''' DTN_SLNO exposed as SlNo.
    ''' </summary>
    Public Function GetClinicalSummaryTemplate(Optional ByVal _sFilter As String = "") As DataTable
        Dim appsettings As New AppSettings
        Dim conn As New OleDbConnection
        Dim sSqlQuery As String = ""
        Dim cmd As New OleDbCommand
        Dim ds As New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            sClinicalUser = appsettings.getclinicaluser
            sSqlQuery = " SELECT DisSummTemplate.DTN_SLNO AS SlNo, "
            sSqlQuery = sSqlQuery & "       DisSummTemplate.DTC_DESC,"
            sSqlQuery = sSqlQuery & "       DisSummTemplate.DTC_PREDISDBCOULMNNAME,"
            sSqlQuery = sSqlQuery & "       DisSummTemplate.DTC_STATUS,"
            sSqlQuery = sSqlQuery & "       DisSummTemplate.DTC_TEXTTYPE,"
            sSqlQuery = sSqlQuery & "       DisSummTemplate.DTC_CTRLTYPE,"
            sSqlQuery = sSqlQuery & "       DisSummTemplate.DTC_DISPLAYDESC, "
            sSqlQuery = sSqlQuery & "       DisSummTemplate.DTC_USCODE, "
            sSqlQuery = sSqlQuery & "       DisSummTemplate.DTN_SORTORDER ,"
            sSqlQuery = sSqlQuery & "       DisSummTemplate.DTC_CUSTOM "
            sSqlQuery = sSqlQuery & "  FROM " + sClinicalUser + " DisSummTemplate "
            sSqlQuery = sSqlQuery & " WHERE DisSummTemplate.DTC_STATUS = 'Y' "
            ' The filter is inserted verbatim after AND, so the caller must pass a complete SQL
            ' condition with its own literals.
            If _sFilter.Length > 0 Then
                sSqlQuery = sSqlQuery & " AND  " & _sFilter & ""
            End If
            sSqlQuery = sSqlQuery & "  and DTC_PREDISDBCOULMNNAME is not null"
            sSqlQuery = sSqlQuery & " order by DisSummTemplate.DTN_SORTORDER"
            cmd.CommandText = sSqlQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                ds.Load(dr)
            End Using
            conn.Close()
            Return ds
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' With an empty Mode, the method finds or creates today's IP consultation, inserts a new
    ''' summary row under its opn_key, and then fills each column. With any other Mode, it only
    ''' updates columns of the row identified by the DTO's existing IPNO and OPNKEY, and stamps
    ''' EDT_DATE. It returns False after a rollback.
    ''' </summary>
    Public Function SaveUpdateClinicalSummary(ByVal IpClinicalsummdto As ClinicalSummaryDto, ByVal _clinicSummarytransdto As List(Of ClinicalsummaryTransDto), Optional ByVal Mode As String = "") As Boolean
        Dim appsettings As New AppSettings, tr As OleDbTransaction = Nothing
        Dim classDbFunction As New ClassDbFunctions, dtconsultItems As New DataTable, cDtnow As DateTime
        Dim _IPConsultDAL As New IPConsultDAL, _IPConsultDto As New IPConsultDto, _InsIPConsultDto As New IPConsultDto
        Dim conn As New OleDbConnection, cmd As New OleDbCommand, sSqlQuery As String = "", dnow As DateTime
        Try
            conn.ConnectionString = appsettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            sClinicalUser = appsettings.getclinicaluser
            ' Every statement below, including the consultation save that receives conn and tr,
            ' runs in this one transaction.
            tr = conn.BeginTransaction()
            cmd.Transaction = tr
            ' The column list is read before any parameters are added, because GetSummaryColumns
            ' clears them.
            Dim summaryColumns As HashSet(Of String) = GetSummaryColumns(cmd)
            cmd.Parameters.Clear()
            Dim sDt As String = ""
            dnow = DateTime.Now
            ' cDtnow is whatever ConvertToDate produces from this invariant-culture text; it is
            ' the value written into the ENT_DATE and EDT_DATE literals.
            sDt = dnow.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
            classDbFunction.ConvertToDate(sDt, cDtnow, "dd/MM/yyyy hh:mm:ss tt")
            If Mode.Length = 0 Then
                ' Looks up a consultation for today matching the inpatient, patient, doctor and
                ' CV/TR serials; an OpnKey of 0 means none was found.
                _InsIPConsultDto = _IPConsultDAL.GetIPConsultation(IpClinicalsummdto.IPNO, IpClinicalsummdto.PatientNo, IpClinicalsummdto.DOCODE, Date.Today(), IpClinicalsummdto.CVSLNO, IpClinicalsummdto.TRSLNO, Date.MinValue)
                If _InsIPConsultDto.OpnKey = 0 Then
                    _IPConsultDto.DoctorCode = IpClinicalsummdto.DOCODE
                    _IPConsultDto.VisitDate = Date.Today()
                    _IPConsultDto.PatientNo = IpClinicalsummdto.PatientNo
                    _IPConsultDto.VisitSlNo = IpClinicalsummdto.IPNO
                    _IPConsultDto = _IPConsultDAL.Save(_IPConsultDto, conn, tr)
                Else
                    _IPConsultDto = _InsIPConsultDto
                End If
                ' Whether found or newly saved, a key of 0 aborts the transaction, so a summary
                ' row is never inserted without a consultation key.
                If _IPConsultDto.OpnKey = 0 Then Throw New Exception("Failed to Save IPConsultation.")

                IpClinicalsummdto.OPNKEY = _IPConsultDto.OpnKey
                ' The dates go in as formatted literals rather than parameters. HH in the .NET
                ' format matches hh24 in the mask, so 14:05:09 is kept as 14:05:09.
                sSqlQuery = " insert into " + sClinicalUser + "ipclinicalsummary(IP_NO,OPN_KEY,DO_CODE,ENT_DATE,EDT_DATE,PT_NO,US_CODE,CV_SLNO,TR_SLNO,ICC_MHCODE) "
                sSqlQuery = sSqlQuery & " values( ?,?,?,"
                AddParameter(cmd, IpClinicalsummdto.IPNO)
                AddParameter(cmd, IpClinicalsummdto.OPNKEY)
                AddParameter(cmd, IpClinicalsummdto.DOCODE)
                ' An unset EnterDate is DateTime.MinValue, which equals Nothing, and then the
                ' current time is used for ENT_DATE.
                If IpClinicalsummdto.EnterDate <> Nothing Then
                    sSqlQuery = sSqlQuery & " to_date('" & IpClinicalsummdto.EnterDate.ToString("dd/MM/yyyy HH:mm:ss ", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh24:mi:ss'),"
                Else
                    sSqlQuery = sSqlQuery & " to_date('" & cDtnow.ToString("dd/MM/yyyy HH:mm:ss ", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh24:mi:ss'),"
                End If

                sSqlQuery = sSqlQuery & " to_date('" & cDtnow.ToString("dd/MM/yyyy HH:mm:ss ", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh24:mi:ss'),"
                sSqlQuery = sSqlQuery & " ?, "
                AddParameter(cmd, IpClinicalsummdto.PatientNo)
                sSqlQuery = sSqlQuery & " ?, "
                AddParameter(cmd, IpClinicalsummdto.UserCode)
                sSqlQuery = sSqlQuery & " ?,"
                AddParameter(cmd, IpClinicalsummdto.CVSLNO)
                sSqlQuery = sSqlQuery & " ?,?"
                AddParameter(cmd, IpClinicalsummdto.TRSLNO)
                ' ICC_MHCODE comes from the session value "HoCode", which needs an active web
                ' session; a missing key is bound as DBNull.
                AddParameter(cmd, System.Web.HttpContext.Current.Session("HoCode"))
                sSqlQuery = sSqlQuery & ") "
                cmd.CommandText = sSqlQuery
                cmd.ExecuteNonQuery()
                ' Each item updates one column of the row just inserted, so a list with N items
                ' issues N UPDATE statements after the INSERT.
                For Each item In _clinicSummarytransdto
                    cmd.Parameters.Clear()
                    ' The name is checked after trimming against the real table columns, and any
                    ' unknown name aborts and rolls back the whole save.
                    If Not summaryColumns.Contains(item.ColumnName.Trim()) Then Throw New Exception("Unknown column: " & item.ColumnName)
                    Select Case item.textmode
                        ' Items with mode "D" are parsed as dates using the current culture. They
                        ' are written as a literal such as 02:05:09 PM, which the Oracle mask
                        ' hh12:mi:ss AM also accepts for afternoon times.
                        Case "D"
                            Dim date_time_data As DateTime = Convert.ToDateTime(item.ClinicSummaryText.ToString())
                            sSqlQuery = " update " & sClinicalUser & "ipclinicalsummary set " & item.ColumnName & "= to_date('" & date_time_data.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss AM') where ip_no=? and opn_key=? "
                        Case Else
                            ' All other modes bind the text as the first parameter, ahead of the
                            ' ip_no and opn_key placeholders.
                            sSqlQuery = " update " & sClinicalUser & "ipclinicalsummary set " & item.ColumnName & "=? where ip_no=? and opn_key=? "
                            AddParameter(cmd, item.ClinicSummaryText)
                    End Select
                    ' Bound last in both branches, because ip_no and opn_key are the final two
                    ' placeholders.
                    AddParameter(cmd, IpClinicalsummdto.IPNO)
                    AddParameter(cmd, IpClinicalsummdto.OPNKEY)

                    cmd.CommandText = sSqlQuery
                    cmd.ExecuteNonQuery()
                Next

            Else
                ' Update mode relies on the caller's OPNKEY; if no row has that key, the updates
                ' match nothing and the method still returns True.
                For Each item In _clinicSummarytransdto
                    cmd.Parameters.Clear()
                    If Not summaryColumns.Contains(item.ColumnName.Trim()) Then Throw New Exception("Unknown column: " & item.ColumnName)
                    Select Case item.textmode
                        Case "D"
                            Dim date_time_data As DateTime = Convert.ToDateTime(item.ClinicSummaryText.ToString())
                            sSqlQuery = " update " & sClinicalUser & "ipclinicalsummary set " & item.ColumnName & "= to_date('" & date_time_data.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss AM'), "
                            ' EDT_DATE is refreshed with cDtnow in the same statement as each
                            ' column change.
                            sSqlQuery = sSqlQuery & "EDT_DATE= to_date('" & cDtnow.ToString("dd/MM/yyyy HH:mm:ss ", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh24:mi:ss')"
                            sSqlQuery = sSqlQuery & " where ip_no=? and opn_key=? "
                        Case Else
                            sSqlQuery = " update " & sClinicalUser & "ipclinicalsummary set " & item.ColumnName & "=?,"
                            AddParameter(cmd, item.ClinicSummaryText)
                            sSqlQuery = sSqlQuery & "EDT_DATE= to_date('" & cDtnow.ToString("dd/MM/yyyy HH:mm:ss ", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh24:mi:ss')"
                            sSqlQuery = sSqlQuery & " where ip_no=? and opn_key=? "
                    End Select
                    AddParameter(cmd, IpClinicalsummdto.IPNO)
                    AddParameter(cmd, IpClinicalsummdto.OPNKEY)

                    cmd.CommandText = sSqlQuery
                    cmd.ExecuteNonQuery()
                Next

            End If
            ' Nothing is visible to other connections until this commit, including the newly saved
            ' consultation.
            tr.Commit()
            conn.Close()
            Return True
        Catch ex As Exception
            ' tr is Nothing only when the failure happened before the transaction began, such as a
            ' failed connection open.
            If tr IsNot Nothing Then tr.Rollback()
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns operation notes for a patient, optionally narrowed by inpatient number, OP/IP flag,
    ''' doctor and latest operation date, ordered by OTNOTE_CODE.
    ''' </summary>
    Public Function GetSurgeyDetails(ByVal IpNo As String, ByVal PatientNo As String, ByVal DoCode As String, Optional ByVal OPIP As String = "", Optional ByVal optdate As DateTime = #12:00:00 AM#) As DataTable
        Dim appsettings As New AppSettings
        Dim conn As New OleDbConnection
        Dim sSqlQuery As String = ""
        Dim cmd As New OleDbCommand
        Dim ds As New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            sClinicalUser = appsettings.getclinicaluser
            sSqlQuery = " SELECT   OPERATIONNOTES.PT_NO, OPERATIONNOTES.IP_NO, OPERATIONNOTES.OT_DATE, "
            sSqlQuery = sSqlQuery & "   OPERATIONNOTES.DESC_PROC,OPERATIONNOTES.OPER_FINDINGS, "
            sSqlQuery = sSqlQuery & "   OPERATIONNOTES.DO_CODE, OPERATIONNOTES.POSTOPER,OPERATIONNOTES.OPIP, "
            sSqlQuery = sSqlQuery & "   OPERATIONNOTES.OPRPROCEDURE,OPERA_SPECIALITY.SP_NAME,OPERATIONNOTES.OTNOTE_CODE,OPERATIONNOTES.ONC_POSTOPINSTRUCTIONS, "
            sSqlQuery = sSqlQuery & "   OPERATIONNOTES.OTSTARTTIME, OPERATIONNOTES.OTENDTIME "
            sSqlQuery = sSqlQuery & "   FROM " & sClinicalUser & "OPERATIONNOTES OPERATIONNOTES,"
            sSqlQuery = sSqlQuery & "   " & sClinicalUser & "OPERA_SPECIALITY OPERA_SPECIALITY"
            ' The Oracle (+) marks an outer join, so notes without a matching specialty row still
            ' appear, with SP_NAME null.
            sSqlQuery = sSqlQuery & "   WHERE OPERATIONNOTES.OTNOTE_CODE = OPERA_SPECIALITY.OTNOTE_CODE(+) "
            If IpNo <> "" Then
                sSqlQuery = sSqlQuery & "   AND  OPERATIONNOTES.IP_NO = ? "
                AddParameter(cmd, IpNo)
            End If
            If OPIP <> "" Then
                sSqlQuery = sSqlQuery & "   AND  OPERATIONNOTES.OPIP = ? "
                AddParameter(cmd, OPIP)
            End If
            ' The patient filter is always applied; an empty PatientNo is bound as an empty
            ' string, not skipped.
            sSqlQuery = sSqlQuery & "    AND  OPERATIONNOTES.PT_NO = ? "
            AddParameter(cmd, PatientNo)
            If DoCode <> "" Then
                sSqlQuery = sSqlQuery & "   AND   OPERATIONNOTES.DO_CODE = ? "
                AddParameter(cmd, DoCode)
            End If
            ' The default #12:00:00 AM# is DateTime.MinValue, which equals Nothing, so the date
            ' filter is added only when a real date is passed. Only the date part is used in the
            ' comparison.
            If (optdate <> Nothing) Then
                sSqlQuery = sSqlQuery & "   AND   OPERATIONNOTES.OT_DATE <=to_date('" & optdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            End If
            sSqlQuery = sSqlQuery & " order by OTNOTE_CODE"
            cmd.CommandText = sSqlQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                ds.Load(dr)
            End Using
            conn.Close()
            Return ds
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the highest opn_key in the prescription table for the visit and patient, optionally
    ''' limited to one CV/TR serial. A result of 0 can mean either no row or a logged failure.
    ''' </summary>
    Public Function getLastOpnKey(ByVal IPNo As String, ByVal PatientNo As String, ByVal CvSlnoTrSlno As String) As Int64
        Dim appsettings As New AppSettings
        Dim conn As New OleDbConnection
        Dim sSqlQuery As String = ""
        Dim cmd As New OleDbCommand
        Dim dtConsultId As New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            sClinicalUser = appsettings.getclinicaluser
            ' nvl turns the null MAX of an empty match into 0, so CLng always receives a number.
            sSqlQuery = "select nvl(max(opn_Key),0) from " & sClinicalUser & " ipmedicinepresc "
            sSqlQuery = sSqlQuery & " where vsc_slno=? and pt_No=?"
            AddParameter(cmd, IPNo)
            AddParameter(cmd, PatientNo)
            ' The combined serial is bound twice because it may match either cv_slno or tr_slno.
            If CvSlnoTrSlno <> "" Then
                sSqlQuery = sSqlQuery & " and (cv_slno=? or tr_slno=?)"
                AddParameter(cmd, CvSlnoTrSlno)
                AddParameter(cmd, CvSlnoTrSlno)
            End If
            cmd.CommandText = sSqlQuery
            ' There is no explicit Close here; the Dispose in Finally releases the connection
            ' instead.
            Dim opnKey As Int64 = CLng(cmd.ExecuteScalar)
            getLastOpnKey = opnKey
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
End Class
