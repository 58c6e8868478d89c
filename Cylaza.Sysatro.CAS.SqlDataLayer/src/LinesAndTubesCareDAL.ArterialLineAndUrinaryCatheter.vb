' Reads and writes lines-and-tubes care records in an Oracle database through OleDb. Two queries
' return arterial line forms as DataTables, and one transactional save creates or updates a
' urinary catheter form under a shared LinesandTubesCare header row. Each public method opens its
' own connection from AppSettings, binds its values by position through AddSqlTextParameter, and
' disposes the command and connection in Finally. On failure the reads log to the AppSettings text
' file and return Nothing, and the save returns an empty string, so callers must test for those
' results. Header and form serial numbers are taken as max plus one under exclusive table locks
' inside the save transaction.
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LinesAndTubesCareDAL

    ''' <summary>
    ''' Returns one row per arterial line form for a patient, admission and doctor whose activity
    ''' day falls between FromDate and ToDate. Both ends are included because the activity date is
    ''' truncated to its day before the between test. Rows are ordered by header number and then
    ''' form number. Returns Nothing after logging if anything fails, including opening the
    ''' connection.
    ''' </summary>
    Public Function LoadHistory_ArterialLine(ByVal PtNo As String, ByVal IPNo As String, ByVal DoCode As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim strSql As String = ""
        Dim _AppSettings As AppSettings = New AppSettings
        Dim _oleDBConnection As New System.Data.OleDb.OleDbConnection
        Dim _TreatmentInstructionsCommand As New System.Data.OleDb.OleDbCommand
        Dim dtHistory As New DataTable

        Try
            _oleDBConnection.ConnectionString = _AppSettings.GetConnectionString
            _oleDBConnection.Open()

            _TreatmentInstructionsCommand.Connection = _oleDBConnection

            ' Both branches of the case compute the same numbering. Rows are partitioned by
            ' LAN_SLNOINSERTION and numbered by LAN_SLNO, so forms 7, 9 and 12 that point at the
            ' same insertion get slno 1, 2 and 3. All rows with a null insertion reference fall
            ' into one shared partition.
            strSql = " select * from (SELECT case when LAN_SLNOINSERTION is null then ROW_NUMBER() OVER ( PARTITION BY LAN_SLNOINSERTION ORDER BY LAN_SLNO) "
            strSql += " else ROW_NUMBER() OVER (PARTITION BY LAN_SLNOINSERTION ORDER BY LAN_SLNO ) end slno, LCN_SLNO, LAN_SLNO FormSlno, Activity, "
            ' Each chosen site except Dorsalis pedis is followed by a comma and a space, and rtrim
            ' strips trailing commas and spaces. For example, Radial plus Femoral gives 'Radial,
            ' Femoral' rather than 'Radial, Femoral, '. Type is always an empty string column.
            strSql += " rtrim(Site, ', ') Site, '' Type, LAD_ACTIVITYDATE ActivityDate, usc_name from( "
            strSql += " select LinesandTubesCare.LCN_SLNO, LAN_SLNO, decode(LAC_ACTIVITY, 'A', 'Assisted for Insertion', 'M', 'Monitoring', 'R', 'Removal', 'D', "
            strSql += " 'Discontinued', 'I', 'Insertion') Activity, (case when nvl(LAC_SITERADIAL, 'N')='Y' then 'Radial, ' end ||''|| "
            strSql += " case when nvl(LAC_SITEFEMORAL, 'N')='Y' then 'Femoral, ' "
            strSql += " end||''|| case when nvl(LAC_SITEUMBILICUS, 'N')='Y' then 'Umbilicus, ' end||''|| case when nvl(LAC_SITEBRACHIAL, 'N')='Y' then 'Brachial, ' "
            strSql += " end||''|| case when nvl(LAC_SITEDORSALISPEDIS, 'N')='Y' then 'Dorsalis pedis' end)Site, "
            ' The activity date becomes text here, using a 12-hour clock with an am/pm marker, so
            ' the ActivityDate column of the returned table is a string and not a date.
            strSql += " to_char(LAD_ACTIVITYDATE, 'dd/MM/yyyy hh:mi:ss am') LAD_ACTIVITYDATE, USC_REALNAME usc_name, LAN_SLNOINSERTION "
            ' The inner join to users drops any form whose us_code has no matching user row.
            strSql += " from LinesandTubesCare, LinesandTubesCareArterialLine, users where users.us_code=LinesandTubesCareArterialLine.us_code and "
            strSql += " LinesandTubesCare.LCN_SLNO = LinesandTubesCareArterialLine.LCN_SLNO and pt_no= ? and ip_no = ? "
            strSql += " and LinesandTubesCare.do_code= ? and trunc(LAD_ACTIVITYDATE) between "
            ' The bounds are formatted with the invariant culture so the digits always fit the
            ' dd/MM/yyyy mask given to TO_DATE, whatever the thread culture. Only the date part of
            ' FromDate and ToDate is used.
            strSql += " TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') and  "
            strSql += " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') order by LCN_SLNO, LAN_SLNO) "
            ' The outer order by sets the row order of the result; FORMSLNO is the alias of
            ' LAN_SLNO.
            strSql += " ) order by lcn_slno, FORMSLNO "

            _TreatmentInstructionsCommand.CommandText = strSql
            ' OleDb matches placeholders by position, so these three calls must stay in the same
            ' order as pt_no, ip_no and do_code in the SQL text.
            AddSqlTextParameter(_TreatmentInstructionsCommand, PtNo)
            AddSqlTextParameter(_TreatmentInstructionsCommand, IPNo)
            AddSqlTextParameter(_TreatmentInstructionsCommand, DoCode)
            Using _Reader As OleDb.OleDbDataReader = _TreatmentInstructionsCommand.ExecuteReader()
                ' DataTable.Load reads every row before the reader closes, so the table stays
                ' usable after the connection is released.
                dtHistory.Load(_Reader)
            End Using

            _oleDBConnection.Close()

            Return dtHistory

        Catch ex As System.Exception
            _AppSettings.SaveTextToFile("LoadHistory_ArterialLine :" & ex.Message, Nothing, "", "")
            ' Nothing means the read failed, while an empty table means the query ran and found no
            ' forms.
            Return Nothing
        Finally
            _TreatmentInstructionsCommand.Dispose()
            _oleDBConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored arterial line form columns, the names of the performing doctor and nurse,
    ''' and the decoded activity label. With Preview "Y", SerialNo is a header number and every form
    ''' under it is returned ordered by LAN_SLNO. With any other value, SerialNo is a single form
    ''' number. Returns Nothing after logging on failure.
    ''' </summary>
    Public Function GetArterialLine(ByVal SerialNo As String, Optional ByVal Preview As String = "") As DataTable
        Dim strSql As String = ""
        Dim _AppSettings As AppSettings = New AppSettings
        Dim _oleDBConnection As New System.Data.OleDb.OleDbConnection
        Dim _TreatmentInstructionsCommand As New System.Data.OleDb.OleDbCommand
        Dim dtHistory As New DataTable

        Try
            _oleDBConnection.ConnectionString = _AppSettings.GetConnectionString
            _oleDBConnection.Open()

            _TreatmentInstructionsCommand.Connection = _oleDBConnection

            strSql = " select LinesandTubesCare.Lcn_Slno, LAN_SLNO, LAC_ACTIVITY, LAC_PERFORMDOCODE, LAC_LINETYPE, LAC_LATERALITYLEFT, LAC_LATERALITYRIGHT, "
            strSql += " LAC_LATERALITYUMBILICAL, LAC_SITERADIAL, LAC_SITEFEMORAL, LAC_SITEUMBILICUS, LAC_SITEBRACHIAL, LAC_SITEDORSALISPEDIS, LAC_INSERTIONINDICATION, "
            strSql += " LAC_SITEASSESSNORMAL, LAC_SITEASSESSREDNESS, LAC_SITEASSESSLEAKING, LAC_SITEASSESSOOZING, LAC_SITEASSESSBACKFLOWABSENCE, "
            strSql += " LAC_SITEASSESSDRYINTACTDRESS, LAC_SITEASSESSSWELLING, LAC_SITEASSESSPARTIALLYOUT, LAC_SITEASSESSKINKED, LAC_SITEASSESSACCIDENLREMOVAL, "
            strSql += " LAC_SITECARELINESECURED, LAC_SITECARESITECLEANED, LAC_SITECARETRANSPDRESSAPPLIED, LAC_SITECAREINTERMITTENTFLUSH, "
            strSql += " LAC_SITECAREPRESSUREBAGIVFLUID, LAC_SITECAREDRESSINGCHANGED, LAC_SITECARELINEREMOVED, LAC_SITECAREHEMOSTASISACHIEVED, "
            strSql += " LAC_SITECAREDRESSINGAPPLIED, LAC_OTHERREMARKS, doc_name, "
            ' Entry and activity dates are returned as 12-hour text with am/pm, in the same format
            ' as LoadHistory_ArterialLine.
            strSql += " to_char(LAD_ENTDATE, 'dd/MM/yyyy hh:mi:ss am') LAD_ENTDATE, decode(LAC_ACTIVITY, 'A', 'Assisted for Insertion', 'M', 'Monitoring', "
            strSql += " 'R', 'Removal', 'D', 'Discontinued', 'I', 'Insertion') Activity, to_char(LAD_ACTIVITYDATE, 'dd/MM/yyyy hh:mi:ss am') LAD_ACTIVITYDATE, "
            ' A null performer type is reported as 'D', so rows without one read as
            ' doctor-performed.
            strSql += " LAC_PERFORMUSCODE, NVL(LAC_PERFORMEDBY, 'D') LAC_PERFORMEDBY, NR_NAME "
            ' The (+) markers outer join doctor and Nurse, so a form still comes back, with null
            ' names, when its performer codes match no doctor or nurse. The header join stays
            ' inner.
            strSql += " from LinesandTubesCareArterialLine, LinesandTubesCare, doctor, Nurse where doctor.do_code(+) = LAC_PERFORMDOCODE "
            ' The text ends in AND, so each branch below must append exactly one condition with
            ' one placeholder, because only SerialNo is bound.
            strSql += " and LinesandTubesCare.Lcn_Slno = LinesandTubesCareArterialLine.Lcn_Slno and NR_SLNO(+)=LAC_PERFORMUSCODE AND"
            If Preview = "Y" Then
                strSql += " LinesandTubesCare.Lcn_Slno = ? "
                strSql += " order by lan_slno "
            Else
                strSql += " LAN_SLNO = ? "
            End If

            _TreatmentInstructionsCommand.CommandText = strSql
            AddSqlTextParameter(_TreatmentInstructionsCommand, SerialNo)
            Using _Reader As OleDb.OleDbDataReader = _TreatmentInstructionsCommand.ExecuteReader()
                dtHistory.Load(_Reader)
            End Using

            _oleDBConnection.Close()

            Return dtHistory

        Catch ex As System.Exception
            _AppSettings.SaveTextToFile("GetArterialLine :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            _TreatmentInstructionsCommand.Dispose()
            _oleDBConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves a urinary catheter form in one transaction and returns its form number, or an empty
    ''' string after rollback and logging if any step fails. A new header row is created only when
    ''' Activity is "A" and LcnSlno is empty; otherwise the header named by LcnSlno has its edit
    ''' date refreshed. An empty FormSlno inserts a new form row, and any other value updates the
    ''' row matching both FormSlno and LcnSlno. For example, a first assisted save passes empty
    ''' LcnSlno and FormSlno and gets the new form number back; later edits pass both numbers.
    ''' </summary>
    Public Function SaveUrinaryCathetral(ByVal _UrinaryCathetralDto As UrinaryCathetralDto, ByVal FormSlno As String, ByVal LcnSlno As String, ByVal FormName As String) As String
        Dim _AppSettings As AppSettings = New AppSettings
        Dim _OleDbTransaction As System.Data.OleDb.OleDbTransaction = Nothing

        Dim _oleDBConnection As New System.Data.OleDb.OleDbConnection
        Dim _UrinaryCathetralCommand As New System.Data.OleDb.OleDbCommand
        Dim Rtrn As String
        Dim strSql As String = ""
        Try
            _oleDBConnection.ConnectionString = _AppSettings.GetConnectionString
            _oleDBConnection.Open()

            _UrinaryCathetralCommand.Connection = _oleDBConnection
            ' Every statement below runs on this transaction, so the header row, the form row and
            ' the table locks are committed or rolled back together.
            _OleDbTransaction = _oleDBConnection.BeginTransaction
            _UrinaryCathetralCommand.Transaction = _OleDbTransaction

            With _UrinaryCathetralDto

                If .Activity = "A" And LcnSlno = "" Then
                    ' The next number is max + 1, for example 41 gives 42. nvl makes an empty
                    ' table start at 1.
                    ' The table lock is held until commit or rollback, so concurrent saves take
                    ' their header numbers one after another.
                    strSql = "LOCK TABLE LinesandTubesCare IN EXCLUSIVE MODE"
                    _UrinaryCathetralCommand.CommandText = strSql
                    _UrinaryCathetralCommand.ExecuteNonQuery()
                    strSql = "Select nvl(max(LCN_SLNO), 0)+1 from LinesandTubesCare "
                    _UrinaryCathetralCommand.CommandText = strSql
                    ' ExecuteScalar returns the numeric max + 1, which is converted to a string
                    ' here and then bound as text like every other value.
                    LcnSlno = _UrinaryCathetralCommand.ExecuteScalar

                    ' Entry and edit dates both take the database clock, and FormName is stored as
                    ' the header description.
                    strSql = "INSERT INTO LinesandTubesCare (LCN_SLNO, PT_NO, IP_NO, DO_CODE, BD_CODE, TH_CODE, LCD_ENTDATE, LCD_EDTDATE, US_CODE, LTC_MAINDESC) values "
                    strSql += "(?, ?, ?, ?, ?, ?, sysdate, sysdate, " _
                                  & " ?, ?) "
                    _UrinaryCathetralCommand.CommandText = strSql
                    AddSqlTextParameter(_UrinaryCathetralCommand, LcnSlno)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .PatNo)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .IpNo)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .DoCode)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .BedCode)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .ThCode)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .UsCode)
                    AddSqlTextParameter(_UrinaryCathetralCommand, FormName)
                    _UrinaryCathetralCommand.ExecuteNonQuery()
                    ' The command object is reused for every statement, so its parameters are
                    ' cleared after each execution. Leftover values would shift the positional
                    ' binding of the next statement.
                    _UrinaryCathetralCommand.Parameters.Clear()
                Else

                    ' For an existing header only the edit date changes; the patient, admission
                    ' and doctor stored on it are kept.
                    strSql = "UPDATE LinesandTubesCare SET LCD_EDTDATE= sysdate where Lcn_slno= ? "
                    _UrinaryCathetralCommand.CommandText = strSql
                    AddSqlTextParameter(_UrinaryCathetralCommand, LcnSlno)
                    _UrinaryCathetralCommand.ExecuteNonQuery()
                    _UrinaryCathetralCommand.Parameters.Clear()
                End If

                If FormSlno = "" Then

                    ' The form number uses the same max + 1 numbering as the header, under its own
                    ' exclusive lock held until commit, so two saves cannot take the same form
                    ' number.
                    strSql = "LOCK TABLE LinesandTubesCareUrinaryCath IN EXCLUSIVE MODE"
                    _UrinaryCathetralCommand.CommandText = strSql
                    _UrinaryCathetralCommand.ExecuteNonQuery()
                    strSql = "Select nvl(max(LUN_SLNO), 0)+1 from LinesandTubesCareUrinaryCath "
                    _UrinaryCathetralCommand.CommandText = strSql
                    FormSlno = _UrinaryCathetralCommand.ExecuteScalar

                    ' The column list holds 48 columns: 45 placeholders, two sysdate values and
                    ' the activity date literal. The parameter calls below must add exactly 45
                    ' values in this column order.
                    strSql = "INSERT INTO LinesandTubesCareUrinaryCath (LCN_SLNO, LUN_SLNO, LUC_ACTIVITY, LUC_SIZE5F, LUC_SIZE6F, "
                    strSql += " LUC_SIZE8F, LUC_SIZE10F, LUC_SIZE12F, LUC_SIZE14F, LUC_SIZE16F, LUC_SIZE18F, LUC_SIZE20F, LUC_SIZE22F, LUC_SIZE24F, "
                    strSql += " LUC_CATHETERTYPEFOLEY, LUC_CATHETERTYPESILICON, LUC_CATHETERTYPESILICONCOATED, LUC_CATHETERTYPEPLAINRUBBER, LUC_LUMENSINGLE, "
                    strSql += " LUC_LUMENDOUBLE, LUC_LUMENTRIPLE, LUC_CARESTRICTASEPTICTECHNIQUE, LUC_CAREIMMEDIATEDRAIN, LUC_CARESECURED, LUC_CARECONTINUOUSDRAINBAG, "
                    strSql += " LUC_CAREHANGEDBLADDER, LUC_CARECATHETER, LUC_CAREPERINEAL, LUC_CARECATHREMOVED, LUC_CAREBLADDERIRRIGATION, LUC_CARECLAMPED, "
                    strSql += " LUC_CAREURINEDRAIN, LUC_REMOVALREASONDRORDER, LUC_REMOVALREASONPTREFUSED, LUC_REMOVALREASONTUBEOCCLUSION, "
                    strSql += " LUC_REMOVALREASONSTRICTIOMONTR, LUC_REMOVALREASONDUECHANGE, LUC_REMOVALREASONACCIDTLREMVL, LUC_REMOVALREASONREMVDBFPOSTOP, "
                    strSql += " LUC_OTHERREMARKS, LUN_SLNOINSERTION, LUD_ENTDATE, LUD_EDTDATE, US_CODE, LUD_ACTIVITYDATE, LUC_PERFORMDOCODE, "
                    strSql += " LUC_PERFORMUSCODE, LUC_PERFORMEDBY) "
                    strSql += " values (?, ?, ?, " _
                                  & " ?, ?, ?, " _
                                  & " ?, ?, ?, ?, ?, ?, " _
                                  & " ?, ?, ?, ?, ?, " _
                                  & " ?, ?, ?, ?, ?, " _
                                  & " ?, ?, ?, ?, " _
                                  & " ?, ?, ?, ?, ?, " _
                                  & " ?, ?, ?, ?, ?, " _
                                  & " ?, ?, ?, ?, " _
                                  & " ?, sysdate, sysdate, ?, "

                    ' The activity date is written into the SQL text rather than bound. With the
                    ' invariant culture, 14:30 becomes 02:30:00 PM, which fits the hh:mi:ss AM
                    ' mask. When DateRqd is not "Y", the column gets null.
                    If .DateRqd = "Y" Then
                        strSql += " TO_DATE('" & .ActivityDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss AM') "
                    Else
                        strSql += " null "
                    End If

                    ' The last three placeholders take the performer doctor code, the performer
                    ' user code and the performer type.
                    strSql += " , ?, ?, ?) "

                    ' No Parameters.Clear is needed before these calls, because the header branch
                    ' above already cleared its parameters and the lock and max statements bound
                    ' none.
                    AddSqlTextParameter(_UrinaryCathetralCommand, LcnSlno)
                    AddSqlTextParameter(_UrinaryCathetralCommand, FormSlno)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Activity)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size5F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size6F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size8F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size10F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size12F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size14F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size16F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size18F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size20F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size22F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size24F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Type_Foleys)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Type_Silicon)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Type_SiliconCoat)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Type_Rubber)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Lumen_Single)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Lumen_Double)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Lumen_Triple)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .AsepticTechniq)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .ImmediateDrain)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .SecuredCatheter)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .ContinuousDrainage)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .HangedBlwLvl)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .CatheterCare)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .PerinealCare)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .RemovedCatheter)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .BladderIrrigation)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Clamped)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .DrainOfUrine)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .DocOrder)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Refused)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .TubeOcclusion)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .MonitoringStopped)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .DueForChange)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .AccidentalRmvl)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .RemovedBefore48hrs)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Others)
                    ' The insertion reference is stored for every activity except "I". An
                    ' insertion form itself gets an empty value, while other forms carry the
                    ' caller's SlnoInsertion.
                    AddSqlTextParameter(_UrinaryCathetralCommand, IIf(.Activity <> "I", .SlnoInsertion, ""))
                    AddSqlTextParameter(_UrinaryCathetralCommand, .UsCode)
                    ' InsertedDoCode goes into the doctor column when UserMode is "D" and into the
                    ' user column when it is "N". The other column gets an empty string, and any
                    ' other mode leaves both columns empty.
                    AddSqlTextParameter(_UrinaryCathetralCommand, IIf(.UserMode = "D", .InsertedDoCode, ""))
                    AddSqlTextParameter(_UrinaryCathetralCommand, IIf(.UserMode = "N", .InsertedDoCode, ""))
                    AddSqlTextParameter(_UrinaryCathetralCommand, .UserMode)

                Else

                    ' The header edit date is set again before the form row is updated. For an
                    ' existing header this repeats the update made above, within the same
                    ' transaction.
                    strSql = "UPDATE LinesandTubesCare SET LCD_EDTDATE= sysdate where Lcn_slno= ? "
                    _UrinaryCathetralCommand.CommandText = strSql
                    AddSqlTextParameter(_UrinaryCathetralCommand, LcnSlno)
                    _UrinaryCathetralCommand.ExecuteNonQuery()
                    _UrinaryCathetralCommand.Parameters.Clear()

                    ' The update leaves the activity code, insertion reference and entry date as
                    ' first saved. It binds 43 values: 37 form fields, the user, three performer
                    ' values, then FormSlno and LcnSlno for the where clause.
                    strSql = " UPDATE LinesandTubesCareUrinaryCath SET LUC_SIZE5F = ?, LUC_SIZE6F = ?, LUC_SIZE8F = ?, " _
                            & " LUC_SIZE10F = ?, LUC_SIZE12F = ?, LUC_SIZE14F = ?, LUC_SIZE16F = ?, " _
                            & " LUC_SIZE18F = ?, LUC_SIZE20F = ?, LUC_SIZE22F = ?, LUC_SIZE24F = ?, " _
                            & " LUC_CATHETERTYPEFOLEY = ?, LUC_CATHETERTYPESILICON = ?, " _
                            & " LUC_CATHETERTYPESILICONCOATED = ?, LUC_CATHETERTYPEPLAINRUBBER = ?, " _
                            & " LUC_LUMENSINGLE = ?, LUC_LUMENDOUBLE = ?, LUC_LUMENTRIPLE = ?, " _
                            & " LUC_CARESTRICTASEPTICTECHNIQUE = ?, LUC_CAREIMMEDIATEDRAIN = ?, " _
                            & " LUC_CARESECURED = ?, LUC_CARECONTINUOUSDRAINBAG = ?, " _
                            & " LUC_CAREHANGEDBLADDER = ?, LUC_CARECATHETER = ?, LUC_CAREPERINEAL = ?, " _
                            & " LUC_CARECATHREMOVED = ?, LUC_CAREBLADDERIRRIGATION = ?, " _
                            & " LUC_CARECLAMPED = ?, LUC_CAREURINEDRAIN = ?, LUC_REMOVALREASONDRORDER = ?, " _
                            & " LUC_REMOVALREASONPTREFUSED = ?, LUC_REMOVALREASONTUBEOCCLUSION = ?, " _
                            & " LUC_REMOVALREASONSTRICTIOMONTR = ?, LUC_REMOVALREASONDUECHANGE = ?, " _
                            & " LUC_REMOVALREASONACCIDTLREMVL = ?, LUC_REMOVALREASONREMVDBFPOSTOP = ?, " _
                            & " LUC_OTHERREMARKS  = ?, LUD_EDTDATE= sysdate, US_CODE = ? "

                    ' Without DateRqd "Y", the stored activity date is left unchanged instead of
                    ' being cleared, unlike the insert, which writes null.
                    If .DateRqd = "Y" Then
                        strSql += " , LUD_ACTIVITYDATE = "
                        strSql += " TO_DATE('" & .ActivityDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss AM') "
                    End If

                    strSql += " , LUC_PERFORMDOCODE = ?, "
                    strSql += " LUC_PERFORMUSCODE = ?, LUC_PERFORMEDBY= ? "

                    ' Both FormSlno and LcnSlno must match for the row to change.
                    strSql += " where LUN_SLNO= ? and Lcn_slno= ? "

                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size5F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size6F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size8F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size10F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size12F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size14F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size16F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size18F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size20F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size22F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Size24F)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Type_Foleys)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Type_Silicon)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Type_SiliconCoat)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Type_Rubber)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Lumen_Single)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Lumen_Double)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Lumen_Triple)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .AsepticTechniq)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .ImmediateDrain)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .SecuredCatheter)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .ContinuousDrainage)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .HangedBlwLvl)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .CatheterCare)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .PerinealCare)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .RemovedCatheter)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .BladderIrrigation)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Clamped)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .DrainOfUrine)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .DocOrder)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Refused)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .TubeOcclusion)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .MonitoringStopped)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .DueForChange)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .AccidentalRmvl)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .RemovedBefore48hrs)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .Others)
                    AddSqlTextParameter(_UrinaryCathetralCommand, .UsCode)
                    AddSqlTextParameter(_UrinaryCathetralCommand, IIf(.UserMode = "D", .InsertedDoCode, ""))
                    AddSqlTextParameter(_UrinaryCathetralCommand, IIf(.UserMode = "N", .InsertedDoCode, ""))
                    AddSqlTextParameter(_UrinaryCathetralCommand, .UserMode)
                    AddSqlTextParameter(_UrinaryCathetralCommand, FormSlno)
                    AddSqlTextParameter(_UrinaryCathetralCommand, LcnSlno)

                End If

                ' Only the form statement, insert or update, runs here, using the text and
                ' parameters that the branch above prepared.
                _UrinaryCathetralCommand.CommandText = strSql
                _UrinaryCathetralCommand.ExecuteNonQuery()
            End With
            ' Commit ends the transaction and releases both table locks. The returned FormSlno is
            ' the newly taken number for an insert or the caller's own number for an update.
            _OleDbTransaction.Commit()
            _oleDBConnection.Close()
            Rtrn = FormSlno
            Return Rtrn

        Catch ex As System.Exception
            ' The transaction exists only after BeginTransaction has run, so a failure while
            ' opening the connection skips the rollback.
            If _OleDbTransaction IsNot Nothing Then
                If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            End If
            ' The log line names the method through reflection and includes the exception source.
            _AppSettings.SaveTextToFile("LinesAndTubesCareDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            ' An empty string tells the caller nothing was saved, since a successful save always
            ' returns a non-empty form number.
            Rtrn = ""
            Return Rtrn
        Finally
            _UrinaryCathetralCommand.Dispose()
            _oleDBConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Binds Value as the next positional text parameter; OleDb ignores the "?" name, so parameters
    ''' must be added in placeholder order. Nothing becomes an empty string, and any other value is
    ''' stored through ToString, so numbers such as the header number travel as text.
    ''' </summary>
    Private Shared Sub AddSqlTextParameter(ByVal Command As System.Data.OleDb.OleDbCommand, ByVal Value As Object)
        Dim ParameterText As String = ""
        If Value IsNot Nothing Then
            ParameterText = Value.ToString
        End If
        Command.Parameters.Add("?", System.Data.OleDb.OleDbType.VarWChar).Value = ParameterText
    End Sub

End Class
