' Reads and writes certificate templates in CERT_TEMPLATES and keeps an audit trail of changes in
' CERT_TEMPLATES_LOG. Every table name is built from the sClinicalUser prefix, which each public
' method reloads from AppSettings before it builds any SQL. SaveTemplate and InactivateTemplate
' run in one transaction. Each writes the template change first and then appends a log row whose
' LOGID is the current maximum plus one, so the change and its log row commit or roll back
' together. FillTemplates and GetTemplateLog only read, applying optional filters. They copy the
' result into a new DataTable whose columns have caller-facing names.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Public Class TemplateDAL
    ''' <summary>
    ''' Prefix placed in front of every table name in this class. It is overwritten from
    ''' App.GetClinicalUser() at the start of each public method, so its value always belongs to the
    ''' most recent call on this instance.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Updates the template when TemplateId is above zero; otherwise it inserts a new one with the
    ''' next CTID. It then appends a log row in both cases and returns the template's id. On an
    ''' insert, the new id is also written back onto the DTO.
    ''' </summary>
    Public Function SaveTemplate(_TemplateDto As TemplateDto) As Integer
        Dim App As AppSettings = New AppSettings
        Dim oConn As New OleDbConnection
        Dim myCommand As New OleDbCommand
        Dim myDa As New OleDbDataAdapter
        Dim oTrans As OleDbTransaction = Nothing
        Dim sDrOrSp As String = ""
        Dim sSql As String = ""
        Try
            sClinicalUser = App.GetClinicalUser()
            oConn.ConnectionString = App.GetConnectionString()
            myCommand.Connection = oConn
            oConn.Open()
            ' The transaction is started before the lock so that the lock is held until the Commit
            ' or Rollback below.
            oTrans = oConn.BeginTransaction
            myCommand.Transaction = oTrans
            ' Both tables are locked until commit or rollback so the max-plus-one ids read below
            ' cannot be read by another save at the same time.
            myCommand.CommandText = "LOCK TABLE " & sClinicalUser & "CERT_TEMPLATES, " & sClinicalUser & "CERT_TEMPLATES_LOG IN EXCLUSIVE MODE"
            myCommand.ExecuteNonQuery()

            ' Finds the doctor's department through the doctor's speciality. ExecuteScalar returns
            ' Nothing when the doctor has no row, and concatenating with "" turns that into an
            ' empty string, which is then stored as DP_CODE.
            sSql = "SELECT DP_CODE FROM doctor , speciality WHERE doctor.SP_CODE = speciality.SP_CODE "
            sSql = sSql & " AND DO_CODE = ?"
            myCommand.CommandText = sSql
            myCommand.Parameters.Add("DO_CODE", OleDbType.Char).Value = If(_TemplateDto.docode, "")
            sDrOrSp = myCommand.ExecuteScalar() & ""
            ' The same command object is reused for every statement. Its parameters must be
            ' cleared so that the next statement's positional ? markers bind only to its own
            ' values.
            myCommand.Parameters.Clear()


            ' The whole table is loaded so the adapter can work on a DataTable with the real
            ' schema. Load leaves every loaded row Unchanged, so Update later sends only the one
            ' row edited or added below.
            sSql = "Select * from " & sClinicalUser & "CERT_TEMPLATES "
            Dim dtTemplates As New DataTable("dtTemplates")
            myCommand.CommandText = sSql
            Using dr As OleDbDataReader = myCommand.ExecuteReader()
                dtTemplates.Load(dr)
            End Using

            If _TemplateDto.TemplateId > 0 Then
                sSql = " Update " & sClinicalUser & "CERT_TEMPLATES SET  "
                ' OleDb binds ? markers by position, not by name, so the parameters below must be
                ' added in the same order as the markers. The fourth constructor argument is the
                ' source column the adapter reads each value from in the changed row.
                sSql = sSql & " CTNAME=?,  CTEMPLATE=?, DO_CODE = ? ,DP_CODE = ?  Where CTID=" & _TemplateDto.TemplateId
                myCommand.CommandText = sSql

                myCommand.Parameters.Add(New OleDbParameter("CTNAME", OleDbType.VarChar, 250, "CTNAME"))
                ' LongVarChar with size Integer.MaxValue lets the template body be longer than the
                ' 250 characters allowed for the name.
                myCommand.Parameters.Add(New OleDbParameter("CTEMPLATE", OleDbType.LongVarChar, Integer.MaxValue, "CTEMPLATE"))
                myCommand.Parameters.Add(New OleDbParameter("DO_CODE", OleDbType.Char, 4, "DO_CODE"))
                myCommand.Parameters.Add(New OleDbParameter("DP_CODE", OleDbType.Char, 4, "DP_CODE"))
                myDa.UpdateCommand = myCommand

                ' If no loaded row has this CTID, rUpd is Nothing. The With block then throws, and
                ' the catch turns that into "Failed to Save Template.".
                Dim rUpd = dtTemplates.Select("CTID=" & _TemplateDto.TemplateId, "").FirstOrDefault()
                With rUpd
                    .Item("CTNAME") = _TemplateDto.TemplateName
                    .Item("CTEMPLATE") = _TemplateDto.Template
                    .Item("DO_CODE") = _TemplateDto.docode
                    .Item("DP_CODE") = sDrOrSp
                End With
                ' Only the row modified above is in Modified state, so Update issues a single
                ' UPDATE through UpdateCommand. ACTIVE is not in the SET list, so an edit never
                ' changes it.
                myDa.Update(dtTemplates)

            Else
                ' Next id is the highest CTID plus one: an empty table gives 1 through nvl, and a
                ' highest CTID of 41 gives 42. The exclusive lock keeps two saves from getting the
                ' same number.
                sSql = "select nvl(max(CTID),0)+1 MaxSlNo from " & sClinicalUser & "CERT_TEMPLATES"
                myCommand.CommandText = sSql
                ' Written back onto the DTO so that the log row and the return value both carry
                ' the new id.
                _TemplateDto.TemplateId = myCommand.ExecuteScalar()

                sSql = "INSERT INTO " & sClinicalUser & "CERT_TEMPLATES "
                sSql &= "(CTID,CTNAME,CTEMPLATE,ACTIVE,DO_CODE,DP_CODE) "
                sSql &= " VALUES(?, ? ,? ,? ,? , ? )"
                myCommand.CommandText = sSql

                myCommand.Parameters.Add(New OleDbParameter("CTID", OleDbType.Numeric, 10, "CTID"))
                myCommand.Parameters.Add(New OleDbParameter("CTNAME", OleDbType.VarChar, 250, "CTNAME"))
                myCommand.Parameters.Add(New OleDbParameter("CTEMPLATE", OleDbType.LongVarChar, Integer.MaxValue, "CTEMPLATE"))
                myCommand.Parameters.Add(New OleDbParameter("ACTIVE", OleDbType.Char, 1, "ACTIVE"))
                myCommand.Parameters.Add(New OleDbParameter("DO_CODE", OleDbType.Char, 4, "DO_CODE"))
                myCommand.Parameters.Add(New OleDbParameter("DP_CODE", OleDbType.Char, 4, "DP_CODE"))
                myDa.InsertCommand = myCommand


                'insert new row to dtTemplates
                Dim dr = dtTemplates.NewRow()
                With dr
                    .Item("CTID") = _TemplateDto.TemplateId
                    .Item("CTNAME") = _TemplateDto.TemplateName
                    .Item("CTEMPLATE") = _TemplateDto.Template
                    .Item("ACTIVE") = _TemplateDto.Active
                    .Item("DO_CODE") = _TemplateDto.docode
                    .Item("DP_CODE") = sDrOrSp
                End With
                dtTemplates.Rows.Add(dr)

                myDa.Update(dtTemplates)
            End If


            'Save Log
            'get LogId
            myCommand.Parameters.Clear()
            ' Rows are loaded only so that NewRow below has the log table's columns. The adapter
            ' sends just the one added row.
            sSql = "Select * from " & sClinicalUser & "CERT_TEMPLATES_LOG "
            Dim dtTemplatesLog As New DataTable("dtTemplatesLog")
            myCommand.CommandText = sSql
            Using dr As OleDbDataReader = myCommand.ExecuteReader()
                dtTemplatesLog.Load(dr)
            End Using

            ' Same max-plus-one rule as CTID. The lock taken at the start keeps LOGID unique
            ' between concurrent saves and inactivations.
            sSql = "select nvl(max(LOGID),0)+1 MaxSlNo from " & sClinicalUser & "CERT_TEMPLATES_LOG"
            myCommand.CommandText = sSql
            Dim LogId As Integer = CInt(myCommand.ExecuteScalar())

            sSql = "INSERT INTO " & sClinicalUser & "CERT_TEMPLATES_LOG "
            sSql &= "(LOGID,CTID,CTNAME,CTEMPLATE,ACTIVE,LOG_DATE,US_CODE,DO_CODE,DP_CODE) "
            sSql &= " VALUES(?,?,?,?,?,?,?,?,?)"
            myCommand.CommandText = sSql
            myCommand.Parameters.Clear()

            myCommand.Parameters.Add(New OleDbParameter("LOGID", OleDbType.Numeric, 10, "LOGID"))
            myCommand.Parameters.Add(New OleDbParameter("CTID", OleDbType.Numeric, 10, "CTID"))
            myCommand.Parameters.Add(New OleDbParameter("CTNAME", OleDbType.VarChar, 250, "CTNAME"))
            myCommand.Parameters.Add(New OleDbParameter("CTEMPLATE", OleDbType.LongVarChar, Integer.MaxValue, "CTEMPLATE"))
            myCommand.Parameters.Add(New OleDbParameter("ACTIVE", OleDbType.Char, 1, "ACTIVE"))
            ' LOG_DATE is filled from the application server's clock through Date.Now, not from
            ' the database clock.
            myCommand.Parameters.Add(New OleDbParameter("LOG_DATE", OleDbType.Date, 20, "LOG_DATE"))
            myCommand.Parameters.Add(New OleDbParameter("US_CODE", OleDbType.Char, 4, "US_CODE"))
            myCommand.Parameters.Add(New OleDbParameter("DO_CODE", OleDbType.Char, 4, "DO_CODE"))
            myCommand.Parameters.Add(New OleDbParameter("DP_CODE", OleDbType.Char, 4, "DP_CODE"))
            myDa.InsertCommand = myCommand

            Dim drLog = dtTemplatesLog.NewRow()
            With drLog
                .Item("LOGID") = LogId
                .Item("CTID") = _TemplateDto.TemplateId
                .Item("CTNAME") = _TemplateDto.TemplateName
                .Item("CTEMPLATE") = _TemplateDto.Template
                .Item("ACTIVE") = _TemplateDto.Active
                .Item("LOG_DATE") = Date.Now
                ' UserCode is read through the DTO type. DirectCast works only because TemplateDto
                ' is DTO or derives from it.
                .Item("US_CODE") = DirectCast(_TemplateDto, DTO).UserCode
                .Item("DO_CODE") = _TemplateDto.docode
                .Item("DP_CODE") = sDrOrSp
            End With
            dtTemplatesLog.Rows.Add(drLog)

            myDa.Update(dtTemplatesLog)

            ' Commit makes the template change and its log row permanent together, and it releases
            ' both table locks.
            oTrans.Commit()
            oConn.Close()

            Return _TemplateDto.TemplateId
        Catch ex As Exception
            ' Rollback undoes whichever of the template write and the log write had already run,
            ' and it frees the locks.
            If oTrans IsNot Nothing Then
                If oTrans IsNot Nothing Then oTrans.Rollback()
            End If
            ' An error whose text names the UK_CERT_TEMPLATES constraint is rethrown as
            ' "Duplicate" without being logged, so the caller can tell it apart. Every other error
            ' is written to the log file together with the request URL, then wrapped and rethrown.
            If ex.Message.Contains("UK_CERT_TEMPLATES") Then
                Throw New Exception("Duplicate", ex)
            Else
                App.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Throw New Exception("Failed to Save Template.", ex)
            End If
        Finally
            ' Runs on success and on failure, so the connection is released even after a rollback.
            myCommand.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns only active templates, sorted by name. A non-empty sFilterConditions narrows the
    ''' result to one CTID. With TemplateType 2, the department of sDoCode is looked up first, and
    ''' the result becomes that department's templates owned by other doctors. Otherwise a non-empty
    ''' sDoCode limits the result to that doctor's own templates.
    ''' </summary>
    Public Function FillTemplates(Optional ByVal sFilterConditions As String = "", Optional ByVal sDoCode As String = "", Optional TemplateType As Integer = 0) As DataTable

        Dim App As AppSettings = New AppSettings
        Dim oConn As New OleDbConnection
        Dim myCommand As New OleDbCommand
        Dim oTransTab As New DataTable
        Dim dtReturn As New DataTable
        Dim sDrOrSp As String = ""
        Dim sSql As String = ""
        Try
            oConn.ConnectionString = App.GetConnectionString
            oConn.Open()
            sClinicalUser = App.GetClinicalUser()
            myCommand.Connection = oConn

            ' The department lookup is done only for TemplateType 2. For any other type, sDrOrSp
            ' stays empty, so the doctor filter further down is used.
            If TemplateType = 2 Then
                sSql = "SELECT DP_CODE FROM doctor , speciality WHERE doctor.SP_CODE = speciality.SP_CODE "
                sSql = sSql & " AND DO_CODE = ?"
                myCommand.CommandText = sSql
                myCommand.Parameters.Add("DO_CODE", OleDbType.Char).Value = If(sDoCode, "")
                sDrOrSp = myCommand.ExecuteScalar() & ""
                myCommand.Parameters.Clear()
            End If

            sSql = "Select CTID,CTNAME,CTEMPLATE,ED_DATE,ACTIVE from " & sClinicalUser & "CERT_TEMPLATES Where Active='Y' "
            If (sFilterConditions <> "") Then
                ' Val reads the leading number of the text, so "12abc" filters on CTID=12, and
                ' text with no leading digits gives CTID=0.
                sSql = sSql & " AND CTID=" & Val(sFilterConditions)
            End If

            ' Parameters are added in the same order as the two ? markers: DP_CODE first, then
            ' DO_CODE.
            If (sDrOrSp <> "") Then
                sSql = sSql & " AND DP_CODE= ?"
                sSql = sSql & " AND DO_CODE <> ?"
                myCommand.Parameters.Add("DP_CODE", OleDbType.Char).Value = sDrOrSp
                myCommand.Parameters.Add("DO_CODE", OleDbType.Char).Value = If(sDoCode, "")
            ElseIf (sDoCode <> "") Then
                sSql = sSql & " AND DO_CODE= ?"
                myCommand.Parameters.Add("DO_CODE", OleDbType.Char).Value = sDoCode
            End If

            sSql &= " Order By CTNAME "

            myCommand.CommandText = sSql
            Using dr As OleDbDataReader = myCommand.ExecuteReader()
                oTransTab.Load(dr)

            End Using

            ' Columns are added without a type, so they hold strings, and values such as ED_DATE
            ' are stored as text in the returned table.
            dtReturn.Columns.Add("TemplateId")
            dtReturn.Columns.Add("TemplateName")
            dtReturn.Columns.Add("Template")
            dtReturn.Columns.Add("Edate")
            dtReturn.Columns.Add("Active")


            For Each row As DataRow In oTransTab.Rows
                Dim nr = dtReturn.NewRow()
                nr("TemplateId") = row.Item("CTID")
                nr("TemplateName") = row.Item("CTNAME")
                nr("Template") = row.Item("CTEMPLATE")
                nr("Edate") = row.Item("ED_DATE")
                nr("Active") = row.Item("ACTIVE")
                dtReturn.Rows.Add(nr)
            Next
            oConn.Close()
            Return dtReturn
        Catch ex As Exception
            App.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike GetTemplateLog, a failure here is logged and then rethrown, so callers never
            ' receive Nothing from this method.
            Throw New Exception("Failed to Fill FillTempltes", ex)
        Finally
            myCommand.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns log entries joined to their user's name, newest first, with optional filters on
    ''' template id, log id and an ED_DATE range. On any error it logs the failure and returns
    ''' Nothing instead of throwing.
    ''' </summary>
    Public Function GetTemplateLog(ByVal _TemplId As String, Optional _LogId As String = "", Optional _FromDate As Date = Nothing, Optional _ToDate As Date = Nothing) As DataTable
        Dim App As AppSettings = New AppSettings
        Dim oConn As New OleDbConnection
        Dim myCommand As New OleDbCommand
        Dim oTransTab As New DataTable
        Dim dtReturn As New DataTable

        Dim sSql As String = ""
        Try
            oConn.ConnectionString = App.GetConnectionString
            oConn.Open()
            sClinicalUser = App.GetClinicalUser()
            myCommand.Connection = oConn

            sSql = "Select "
            sSql &= " A.LOGID,"
            sSql &= " A.CTID,"
            sSql &= " A.CTNAME,"
            sSql &= " A.CTEMPLATE,"
            sSql &= " A.ED_DATE,"
            sSql &= " A.ACTIVE,"
            sSql &= " A.LOG_DATE,"
            sSql &= " A.US_CODE,"
            sSql &= " B.USC_NAME"
            ' This is an inner join on US_CODE, so log rows whose user has no USERS row are left
            ' out. Only log rows with ACTIVE = 'Y' are returned, so entries that recorded any
            ' other ACTIVE value do not appear.
            sSql &= " from " & sClinicalUser & "CERT_TEMPLATES_LOG A,USERS B Where A.Active='Y' "
            sSql &= " AND A.US_CODE=B.US_CODE"

            If Not String.IsNullOrEmpty(_TemplId) Then
                sSql &= " AND A.CTID=?"
                ' The id is bound as text, and the database converts it when comparing it with
                ' CTID.
                myCommand.Parameters.Add("CTID", OleDbType.VarChar).Value = _TemplId
            End If
            If Not String.IsNullOrEmpty(_LogId) Then
                sSql &= " AND A.LOGID=?"
                myCommand.Parameters.Add("LOGID", OleDbType.VarChar).Value = _LogId
            End If

            ' An omitted Date arrives as its default value with zero ticks, so the Ticks test is
            ' what decides whether the lower bound is applied.
            If (Not IsNothing(_FromDate)) AndAlso (_FromDate.Ticks > 0) Then
                ' The invariant culture keeps the slashes and digit order matching the
                ' 'dd/mm/yyyy' mask whatever the server's culture is. TRUNC drops the time of day,
                ' so both bounds include the whole day.
                sSql &= "  AND TRUNC(A.ED_DATE)>=TO_DATE ('" & _FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') "
            End If

            If (Not IsNothing(_ToDate)) AndAlso (_ToDate.Ticks > 0) Then
                sSql &= "  AND TRUNC(A.ED_DATE)<=TO_DATE ('" & _ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') "
            End If

            sSql &= " ORDER BY A.LOG_DATE DESC"
            myCommand.CommandText = sSql
            Using dr As OleDbDataReader = myCommand.ExecuteReader()
                oTransTab.Load(dr)
            End Using

            ' Columns are untyped, so every value here is stored as a string as well.
            dtReturn.Columns.Add("LogId")
            dtReturn.Columns.Add("TemplateId")
            dtReturn.Columns.Add("TemplateName")
            dtReturn.Columns.Add("Template")
            dtReturn.Columns.Add("Edate")
            dtReturn.Columns.Add("LogDate")
            dtReturn.Columns.Add("Active")
            dtReturn.Columns.Add("UserCode")
            dtReturn.Columns.Add("UserName")

            For Each row As DataRow In oTransTab.Rows
                Dim nr = dtReturn.NewRow()
                nr("LogId") = row.Item("LOGID")
                nr("TemplateId") = row.Item("CTID")
                nr("TemplateName") = row.Item("CTNAME")
                nr("Template") = row.Item("CTEMPLATE")
                nr("Edate") = row.Item("ED_DATE")
                nr("LogDate") = row.Item("LOG_DATE")
                nr("Active") = row.Item("ACTIVE")
                nr("UserCode") = row.Item("US_CODE")
                nr("UserName") = row.Item("USC_NAME")
                dtReturn.Rows.Add(nr)
            Next
            oConn.Close()

            Return dtReturn
        Catch ex As Exception
            App.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must check for Nothing, because failures are not rethrown here.
            Return Nothing
        Finally
            myCommand.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes the DTO's ACTIVE value to an existing template and logs the change in one
    ''' transaction. When TemplateId is zero or negative, nothing is written: the locks are taken
    ''' and the empty transaction is committed. The return value is the id that was passed in.
    ''' </summary>
    Public Function InactivateTemplate(_TemplateDto As TemplateDto) As Integer
        Dim App As AppSettings = New AppSettings
        Dim oConn As New OleDbConnection
        Dim myCommand As New OleDbCommand
        Dim myDa As New OleDbDataAdapter
        Dim oTrans As OleDbTransaction = Nothing
        Dim sDrOrSp As String = ""
        Dim sSql As String = ""
        Try
            sClinicalUser = App.GetClinicalUser()
            oConn.ConnectionString = App.GetConnectionString()
            myCommand.Connection = oConn
            oConn.Open()
            oTrans = oConn.BeginTransaction
            myCommand.Transaction = oTrans
            ' Locked in the same order as in SaveTemplate so the max-plus-one LOGID is not shared.
            myCommand.CommandText = "LOCK TABLE " & sClinicalUser & "CERT_TEMPLATES, " & sClinicalUser & "CERT_TEMPLATES_LOG IN EXCLUSIVE MODE"
            myCommand.ExecuteNonQuery()


            If _TemplateDto.TemplateId > 0 Then
                ' ACTIVE comes straight from the DTO, so this same call can also set a template
                ' back to active. A Nothing value is sent as an empty string.
                sSql = " Update " & sClinicalUser & "CERT_TEMPLATES SET ACTIVE=? Where CTID=" & _TemplateDto.TemplateId
                myCommand.CommandText = sSql
                myCommand.Parameters.Add("ACTIVE", OleDbType.Char).Value = If(_TemplateDto.Active, "")
                ' Run directly rather than through the adapter, because only one column of a known
                ' row changes.
                myCommand.ExecuteNonQuery()
                myCommand.Parameters.Clear()


                'Save Log
                'get LogId
                sSql = "Select * from " & sClinicalUser & "CERT_TEMPLATES_LOG "
                ' Loaded only so that NewRow below gets the log table's columns.
                Dim dtTemplatesLog As New DataTable("dtTemplatesLog")
                myCommand.CommandText = sSql
                Using dr As OleDbDataReader = myCommand.ExecuteReader()
                    dtTemplatesLog.Load(dr)
                End Using

                sSql = "select nvl(max(LOGID),0)+1 MaxSlNo from " & sClinicalUser & "CERT_TEMPLATES_LOG"
                myCommand.CommandText = sSql
                ' Same max-plus-one LOGID rule as in SaveTemplate. It relies on the same table
                ' lock.
                Dim LogId As Integer = CInt(myCommand.ExecuteScalar())

                sSql = "INSERT INTO " & sClinicalUser & "CERT_TEMPLATES_LOG "
                sSql &= "(LOGID,CTID,CTNAME,CTEMPLATE,ACTIVE,LOG_DATE,US_CODE,DO_CODE,DP_CODE) "
                sSql &= " VALUES(?,?,?,?,?,?,?,?,?)"
                myCommand.CommandText = sSql
                myCommand.Parameters.Clear()

                myCommand.Parameters.Add(New OleDbParameter("LOGID", OleDbType.Numeric, 10, "LOGID"))
                myCommand.Parameters.Add(New OleDbParameter("CTID", OleDbType.Numeric, 10, "CTID"))
                myCommand.Parameters.Add(New OleDbParameter("CTNAME", OleDbType.VarChar, 250, "CTNAME"))
                myCommand.Parameters.Add(New OleDbParameter("CTEMPLATE", OleDbType.LongVarChar, Integer.MaxValue, "CTEMPLATE"))
                myCommand.Parameters.Add(New OleDbParameter("ACTIVE", OleDbType.Char, 1, "ACTIVE"))
                myCommand.Parameters.Add(New OleDbParameter("LOG_DATE", OleDbType.Date, 20, "LOG_DATE"))
                myCommand.Parameters.Add(New OleDbParameter("US_CODE", OleDbType.Char, 4, "US_CODE"))
                myCommand.Parameters.Add(New OleDbParameter("DO_CODE", OleDbType.Char, 4, "DO_CODE"))
                myCommand.Parameters.Add(New OleDbParameter("DP_CODE", OleDbType.Char, 4, "DP_CODE"))
                myDa.InsertCommand = myCommand

                Dim drLog = dtTemplatesLog.NewRow()
                With drLog
                    .Item("LOGID") = LogId
                    .Item("CTID") = _TemplateDto.TemplateId
                    ' The name and body in the log row come from the DTO, not from the stored
                    ' template, so the caller must fill them for the log to match the template.
                    .Item("CTNAME") = _TemplateDto.TemplateName
                    .Item("CTEMPLATE") = _TemplateDto.Template
                    .Item("ACTIVE") = _TemplateDto.Active
                    .Item("LOG_DATE") = Date.Now
                    .Item("US_CODE") = DirectCast(_TemplateDto, DTO).UserCode
                    .Item("DO_CODE") = _TemplateDto.docode
                    .Item("DP_CODE") = sDrOrSp
                End With
                dtTemplatesLog.Rows.Add(drLog)

                myDa.Update(dtTemplatesLog)
            End If

            ' Commits the ACTIVE change and its log row together, and it releases the locks.
            oTrans.Commit()
            oConn.Close()

            Return _TemplateDto.TemplateId
        Catch ex As Exception
            If oTrans IsNot Nothing Then
                If oTrans IsNot Nothing Then oTrans.Rollback()
            End If
            ' Same error handling as SaveTemplate, including the "Duplicate" check and the same
            ' wrapped message.
            If ex.Message.Contains("UK_CERT_TEMPLATES") Then
                Throw New Exception("Duplicate", ex)
            Else
                App.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Throw New Exception("Failed to Save Template.", ex)
            End If
        Finally
            myCommand.Dispose()
            oConn.Dispose()
        End Try
    End Function
End Class
