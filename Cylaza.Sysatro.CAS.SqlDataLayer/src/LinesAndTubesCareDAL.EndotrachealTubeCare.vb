' Saves and reads endotracheal tube care entries kept in two Oracle tables: a header row in
' LinesandTubesCare and detail rows in LinesandTubesCareEndotracheal, linked by LCN_SLNO.
' SaveEndotrachealTubeCare runs in a single transaction. It first creates or touches the header,
' then inserts or updates the detail row. New keys are taken as max+1 while the table is
' exclusively locked. LoadHistory_EndotrachealTubeCare reads the detail rows back, joined to their
' header and to users, for one patient, IP number, DoCode and day range. Both methods open their
' own connection from AppSettings, log failures through SaveTextToFile, and return "" or Nothing
' instead of throwing.
Imports System.Data.OleDb
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LinesAndTubesCareDAL

#Region "Save and Load Endotracheal Tube Care"
    ''' <summary>
    ''' Returns the detail key (LEN_SLNO) that was written, or "" on any failure. An empty LcnSlno
    ''' or FormSlno asks for a new header or detail row. Both arguments are ByVal, so a newly
    ''' generated key changes only the local copy. Only FormSlno is handed back to the caller.
    ''' </summary>
    Public Function SaveEndotrachealTubeCare(ByVal _EndotrachealTubeCareDto As EndotrachealTubeCareDto, ByVal FormSlno As String, ByVal LcnSlno As String, ByVal FormName As String) As String
        Dim oTransaction As OleDbTransaction

        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        Dim SQLString As String
        SQLString = ""
        ' OleDb binds "?" placeholders by position, not by name, so every call must add values in
        ' exactly the order their placeholders appear in the SQL text. A Nothing value is bound as
        ' "".
        Dim AddParameters As Action(Of Object()) = Sub(values As Object())
                                                       For Each value As Object In values
                                                           _OleDbCommand.Parameters.AddWithValue("?", If(value, ""))
                                                       Next
                                                   End Sub
        Try
            With _OleDbConnection
                .ConnectionString = _AppSettings.GetConnectionString
                .Open()
                _OleDbCommand.Connection = _OleDbConnection
                ' Every statement below runs on this transaction, so the header and detail changes
                ' are committed or rolled back together.
                oTransaction = _OleDbConnection.BeginTransaction

                _OleDbCommand.Transaction = oTransaction

                With _EndotrachealTubeCareDto
                    _OleDbCommand.Parameters.Clear()
                    ' A new header row is created only when the activity is "A" and no header key
                    ' was supplied. Any other combination reuses the supplied LcnSlno and only
                    ' refreshes its edit date.
                    If .Activity = "A" And LcnSlno = "" Then
                        ' The exclusive lock is held until commit or rollback. This stops another
                        ' session from reading the same max value before this insert lands. For
                        ' example, a current max of 41 yields 42, and an empty table yields
                        ' nvl(null,0)+1 = 1.
                        _OleDbCommand.CommandText = "LOCK TABLE LinesandTubesCare IN EXCLUSIVE MODE"
                        _OleDbCommand.ExecuteNonQuery()
                        SQLString = "Select nvl(max(LCN_SLNO), 0)+1 from LinesandTubesCare "
                        _OleDbCommand.CommandText = SQLString
                        ' ExecuteScalar returns an Object, and it is converted implicitly to the
                        ' String key used by every later statement.
                        LcnSlno = _OleDbCommand.ExecuteScalar
                        SQLString = "INSERT INTO LinesandTubesCare (LCN_SLNO, PT_NO, IP_NO, DO_CODE, BD_CODE, TH_CODE, " _
                        & "LCD_ENTDATE, LCD_EDTDATE, US_CODE, LTC_MAINDESC) values " _
                        & "(?, ?, ?, ?, ?, ?, sysdate, sysdate, " _
                        & " ?, ?) "
                        ' The values follow the column list after the two sysdate columns are
                        ' skipped. FormName is stored in LTC_MAINDESC.
                        AddParameters(New Object() {LcnSlno, .PatNo, .IpNo, .DoCode, .BedCode, .ThCode, .UsCode, FormName})
                        _OleDbCommand.CommandText = SQLString
                        _OleDbCommand.ExecuteNonQuery()
                    Else
                        SQLString = "UPDATE LinesandTubesCare SET LCD_EDTDATE= sysdate where Lcn_slno=? "
                        AddParameters(New Object() {LcnSlno})
                        _OleDbCommand.CommandText = SQLString
                        _OleDbCommand.ExecuteNonQuery()
                    End If

                    ' An empty FormSlno means a new detail row; otherwise the existing detail row
                    ' identified by FormSlno and LcnSlno is overwritten.
                    If FormSlno = "" Then
                        _OleDbCommand.Parameters.Clear()
                        _OleDbCommand.CommandText = "LOCK TABLE LinesandTubesCareEndotracheal IN EXCLUSIVE MODE"
                        _OleDbCommand.ExecuteNonQuery()
                        ' The same lock-then-max+1 numbering as the header, applied to LEN_SLNO,
                        ' gives the new detail row its key.
                        SQLString = "Select nvl(max(LEN_SLNO), 0)+1 from LinesandTubesCareEndotracheal "
                        _OleDbCommand.CommandText = SQLString
                        FormSlno = _OleDbCommand.ExecuteScalar

                        SQLString = "INSERT INTO LinesandTubesCareEndotracheal (LCN_SLNO, LEN_SLNO, LEC_ACTIVITY, LED_ACTIVITYDATE, Lec_PerformDoCode, "
                        SQLString &= " LEC_READINESSSEDATED, LEC_READINESSAPPROPRIATE, LEC_READINESSSUCTION, LEC_READINESSAMBUCONNECTED, LEC_READINESSVENTILATORSTANDBY, "
                        SQLString &= " LEC_READINESSNA, LEC_INSERTIONINDICATION, LEC_INSERTIONSITEORAL, LEC_INSERTIONSITENASAL, LEC_INSERTIONSITECUFFED, "
                        SQLString &= " LEC_INSERTIONSITEUNCUFFED, LEC_SIZE, LEC_LIPLEVEL, LEC_PLACECONFIRMEDAUSCULTATION, LEC_PLACECONFIRMEDBYCHESTXRAY, "
                        SQLString &= " LEC_PLACECONFIRMEDCAPNOGRAPHY, LEC_PLACECONFIRMEDBILATCHESTMV, LEC_PLACECONFIRMEDO2SATURATION, LEC_CARETUBESECURED, LEC_CARESUCTIONED, "
                        SQLString &= " LEC_CAREVENTILATORCONNECTED, LEC_CAREORALCARE, LEC_CARESUBGLOTTICSUCTION, LEC_CARECUFFDEFLATED, LEC_CAREOROPHARYNGEALSUCTION, "
                        SQLString &= " LEC_CAREO2BYFACEMASK, LEC_CAREFOWLERPOSITION, LEC_VAPBUNDLEBEDELEVATION, LEC_VAPBUNDLEMOUTHWASH, LEC_VAPBUNDLEDAILYSEDATION, "
                        SQLString &= " LEC_VAPBUNDLEPROTONPUMP, LEC_VAPBUNDLH2RECEPTORE, LEC_VAPBUNDLEANTACID, LEC_VAPBUNDLELOWMOLECULARWT, LEC_VAPBUNDLEUNFRACTIONHEPARIN, "
                        SQLString &= " LEC_VAPBUNDLEOTHRBLOODTHINNERS, LEC_VAPBUNDLETEDAPPLIED, LEC_VAPBUNDLEDVTPUMP, LEC_VAPBUNDLEFREQUENTPOSCHANGE, LEC_VAPBUNDLENA, "
                        SQLString &= " LEC_OTHERREMARKS, LEC_REMOVALREASONSPNDBREATHING, LEC_REMOVALREASONACCIDTLREMVL, LEC_REMOVALREASONRPLCEWITHTUBE, LEC_REMOVALREASONNA, "
                        SQLString &= " LEN_SLNOINSERTION, LED_ENTDATE, LED_EDTDATE, US_CODE, LEC_PERFORMUSCODE, LEC_PERFORMEDBY) "
                        ' The SQL text and the parameter list are built in step so their positions
                        ' stay aligned. The first three placeholders are LcnSlno, FormSlno and the
                        ' activity code.
                        SQLString &= " values (?, ?, ?, "
                        AddParameters(New Object() {LcnSlno, FormSlno, .Activity})
                        ' The activity date is sent as text in invariant culture with a 12-hour
                        ' clock and AM/PM, matching the Oracle mask. For example, 14:05:09 becomes
                        ' "02:05:09 PM". When DateRqd is not "Y", a literal null is written and no
                        ' parameter is added, so the later positions still line up.
                        If .DateRqd = "Y" Then
                            SQLString &= " TO_DATE(?, 'dd/MM/yyyy hh:mi:ss AM') "
                            AddParameters(New Object() {.ActivityDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)})
                        Else
                            SQLString &= " null "
                        End If

                        ' These placeholders run from Lec_PerformDoCode to LEC_PERFORMEDBY. The
                        ' two sysdate literals fill LED_ENTDATE and LED_EDTDATE and take no
                        ' parameter, so they must stay at exactly that position between the
                        ' LEN_SLNOINSERTION and US_CODE placeholders.
                        SQLString &= " , ?, ?, ?, ?, " _
                        & "?, " _
                        & " ?, ?, ?, ?, " _
                        & "?, " _
                        & " ?, ?, ?, ?, " _
                        & "?, ?, " _
                        & " ?, ?, ?, ?, " _
                        & "?, " _
                        & " ?, ?, ?, ?, " _
                        & "?, " _
                        & " ?, ?, ?, ?, " _
                        & "?, " _
                        & " ?, ?, ?, ?, " _
                        & " ?, ?, ?, ?, " _
                        & " ?, ?, ?, ?, " _
                        & " ?, ?, " _
                        & " ?, ?, sysdate, sysdate, ?, " _
                        & " ?, ?) "
                        ' InsertedDoCode goes to Lec_PerformDoCode only when UserMode is "D" and
                        ' to LEC_PERFORMUSCODE only when UserMode is "N"; otherwise both receive
                        ' "". LEN_SLNOINSERTION gets SlnoInsertion for every activity except "A".
                        ' LEC_PERFORMEDBY stores UserMode itself.
                        AddParameters(New Object() {IIf(.UserMode = "D", .InsertedDoCode, ""), .Sedated, .Accessories, .Suction, _
                            .AmbuConnOxygen, _
                            .VentilatorStandBy, .NotApplicable, .InsertIndication, .Site_Oral, _
                            .Site_Nasal, _
                            .Site_Cuffed, .Site_Uncuffed, .Size, .LipLevel, _
                            .Auscultation, .ChestXray, _
                            .Capnography, .BilateralChestMvmt, .O2Saturation, .TubeSecured, _
                            .Suctioned, _
                            .Ventilator, .OralCare, .SubglotticSuction, .CuffDeflated, _
                            .OropharyngealSuction, _
                            .O2byFaceMask, .FowlerPosition, .HeadOfBedElevation, .MouthWash, _
                            .DailySedation, _
                            .ProtonPumpInhibitors, .H2ReceptorAntagonist, .Antacid, .LowMolecularWeight, _
                            .UnfractionatedHeparin, .OtherBloodThinners, .TEDApplied, .DVTPump, _
                            .FrqntPositionChange, .VAP_NotApplicable, .Details, .SpontaneousBreathing, _
                            .AccidentalRmvl, .tracheostomyTube, _
                            .ReasonNotApplicable, IIf(.Activity <> "A", .SlnoInsertion, ""), .UsCode, _
                            IIf(.UserMode = "N", .InsertedDoCode, ""), .UserMode})
                    Else
                        ' On the update path the header edit date is refreshed again here, under
                        ' its own cleared parameter list, before the detail row is rewritten.
                        _OleDbCommand.Parameters.Clear()
                        SQLString = "UPDATE LinesandTubesCare SET LCD_EDTDATE= sysdate where Lcn_slno=? "
                        AddParameters(New Object() {LcnSlno})
                        _OleDbCommand.CommandText = SQLString
                        _OleDbCommand.ExecuteNonQuery()

                        _OleDbCommand.Parameters.Clear()
                        ' The update leaves LEC_ACTIVITY, LEN_SLNOINSERTION and LED_ENTDATE
                        ' unchanged. Only the fields listed here are rewritten.
                        SQLString = " UPDATE LinesandTubesCareEndotracheal SET "
                        ' The date placeholder is first in the SET list, so its parameter is added
                        ' before all the others. Without DateRqd = "Y", the stored activity date
                        ' is kept.
                        If .DateRqd = "Y" Then
                            SQLString &= " LED_ACTIVITYDATE = TO_DATE(?, 'dd/MM/yyyy hh:mi:ss AM'), "
                            AddParameters(New Object() {.ActivityDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)})
                        End If
                        SQLString &= " Lec_PerformDoCode = ?, LEC_READINESSSEDATED = ?, "
                        SQLString &= " LEC_READINESSAPPROPRIATE = ?, LEC_READINESSSUCTION = ?, "
                        SQLString &= " LEC_READINESSAMBUCONNECTED = ?, LEC_READINESSVENTILATORSTANDBY = ?, "
                        SQLString &= " LEC_READINESSNA = ?, LEC_INSERTIONINDICATION = ?, "
                        SQLString &= " LEC_INSERTIONSITEORAL = ?, LEC_INSERTIONSITENASAL = ?, "
                        SQLString &= " LEC_INSERTIONSITECUFFED = ?, LEC_INSERTIONSITEUNCUFFED = ?, LEC_SIZE = ?, "
                        SQLString &= " LEC_LIPLEVEL = ?, LEC_PLACECONFIRMEDAUSCULTATION = ?, "
                        SQLString &= " LEC_PLACECONFIRMEDBYCHESTXRAY = ?, LEC_PLACECONFIRMEDCAPNOGRAPHY = ?, "
                        SQLString &= " LEC_PLACECONFIRMEDBILATCHESTMV = ?, LEC_PLACECONFIRMEDO2SATURATION = ?, "
                        SQLString &= " LEC_CARETUBESECURED = ?, LEC_CARESUCTIONED = ?, "
                        SQLString &= " LEC_CAREVENTILATORCONNECTED = ?, LEC_CAREORALCARE = ?, "
                        SQLString &= " LEC_CARESUBGLOTTICSUCTION = ?, LEC_CARECUFFDEFLATED = ?, "
                        SQLString &= " LEC_CAREOROPHARYNGEALSUCTION = ?, LEC_CAREO2BYFACEMASK = ?, "
                        SQLString &= " LEC_CAREFOWLERPOSITION = ?, LEC_VAPBUNDLEBEDELEVATION = ?, "
                        SQLString &= " LEC_VAPBUNDLEMOUTHWASH = ?, LEC_VAPBUNDLEDAILYSEDATION = ?, "
                        SQLString &= " LEC_VAPBUNDLEPROTONPUMP = ?, LEC_VAPBUNDLH2RECEPTORE = ?, "
                        SQLString &= " LEC_VAPBUNDLEANTACID = ?, LEC_VAPBUNDLELOWMOLECULARWT = ?, "
                        SQLString &= " LEC_VAPBUNDLEUNFRACTIONHEPARIN = ?, LEC_VAPBUNDLEOTHRBLOODTHINNERS = ?, "
                        SQLString &= " LEC_VAPBUNDLETEDAPPLIED = ?, LEC_VAPBUNDLEDVTPUMP = ?, "
                        SQLString &= " LEC_VAPBUNDLEFREQUENTPOSCHANGE = ?, LEC_VAPBUNDLENA = ?, "
                        SQLString &= " LEC_OTHERREMARKS = ?, LEC_REMOVALREASONSPNDBREATHING = ?, "
                        SQLString &= " LEC_REMOVALREASONACCIDTLREMVL = ?, LEC_REMOVALREASONRPLCEWITHTUBE = ?, "
                        SQLString &= " LEC_REMOVALREASONNA = ?, LED_EDTDATE = sysdate, US_CODE  = ?, "
                        SQLString &= " LEC_PERFORMUSCODE =?, LEC_PERFORMEDBY =? "
                        SQLString &= " where LEN_SLNO=? and Lcn_slno=? "
                        ' Same order as the SET list, with the same UserMode rules for the two
                        ' InsertedDoCode columns. The list ends with FormSlno and LcnSlno for the
                        ' WHERE clause. If that pair matches no row, nothing is updated and no
                        ' error is raised.
                        AddParameters(New Object() {IIf(.UserMode = "D", .InsertedDoCode, ""), .Sedated, _
                            .Accessories, .Suction, _
                            .AmbuConnOxygen, .VentilatorStandBy, _
                            .NotApplicable, .InsertIndication, _
                            .Site_Oral, .Site_Nasal, _
                            .Site_Cuffed, .Site_Uncuffed, .Size, _
                            .LipLevel, .Auscultation, _
                            .ChestXray, .Capnography, _
                            .BilateralChestMvmt, .O2Saturation, _
                            .TubeSecured, .Suctioned, _
                            .Ventilator, .OralCare, _
                            .SubglotticSuction, .CuffDeflated, _
                            .OropharyngealSuction, .O2byFaceMask, _
                            .FowlerPosition, .HeadOfBedElevation, _
                            .MouthWash, .DailySedation, _
                            .ProtonPumpInhibitors, .H2ReceptorAntagonist, _
                            .Antacid, .LowMolecularWeight, _
                            .UnfractionatedHeparin, .OtherBloodThinners, _
                            .TEDApplied, .DVTPump, _
                            .FrqntPositionChange, .VAP_NotApplicable, _
                            .Details, .SpontaneousBreathing, _
                            .AccidentalRmvl, .tracheostomyTube, _
                            .ReasonNotApplicable, .UsCode, _
                            IIf(.UserMode = "N", .InsertedDoCode, ""), .UserMode, _
                            FormSlno, LcnSlno})
                    End If

                    ' Runs whichever detail statement was built above, the INSERT or the UPDATE,
                    ' using the parameters collected alongside it.
                    _OleDbCommand.CommandText = SQLString
                    _OleDbCommand.ExecuteNonQuery()
                End With

                ' Committing makes both rows visible and releases the table locks taken for
                ' numbering.
                oTransaction.Commit()
                _OleDbConnection.Close()

                Return FormSlno
            End With
        Catch ex As Exception
            ' Rolling back discards the header and detail changes together, so no half-saved entry
            ' remains. The caller sees only the "" return value; the exception text goes to the
            ' log file.
            If oTransaction IsNot Nothing Then
                If oTransaction IsNot Nothing Then oTransaction.Rollback()
            End If
            _AppSettings.SaveTextToFile("LinesAndTubesCareDAL ; " & _
                                    "Method Name : " & _
                                    MethodBase.GetCurrentMethod.Name & _
                                    ", Exception Name: " & ex.Message & _
                                    " Exception Source : " & ex.Source, Nothing, "", "")
            Return ""
        Finally
            ' Runs on success and failure alike, so the command and connection are released even
            ' after the early Return statements.
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per detail entry for the patient, IP number and DoCode whose activity day
    ''' falls within FromDate..ToDate inclusive. Returns Nothing if the query fails.
    ''' </summary>
    Public Function LoadHistory_EndotrachealTubeCare(PtNo As String, IPNo As String, DoCode As String, _
                                  FromDate As Date, ToDate As Date) As DataTable
        Dim SQLString As String = ""
        Dim oAppSettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection()
        Dim oOleDbCommand As New OleDbCommand()
        Dim oDataTable As New DataTable
        Try
            With oOleDbConnection
                .ConnectionString = oAppSettings.GetConnectionString()
                .Open()
                oOleDbCommand.Connection = oOleDbConnection

                ' slno numbers rows within each LEN_SLNOINSERTION group in LEN_SLNO order; both
                ' CASE branches compute the same expression. Oracle puts all null references in
                ' one partition. For example, rows with no insertion reference are numbered 1, 2,
                ' 3, and rows pointing at insertion 7 start again at 1.
                SQLString = " select * from (SELECT case when LEN_SLNOINSERTION is null then ROW_NUMBER() OVER ( PARTITION BY LEN_SLNOINSERTION ORDER BY LEN_SLNO) "
                SQLString &= " else ROW_NUMBER() OVER (PARTITION BY LEN_SLNOINSERTION ORDER BY LEN_SLNO ) end slno, LCN_SLNO, LEN_SLNO FormSlno, Activity, "
                ' rtrim strips trailing commas and spaces left by the site list, and Type is a
                ' constant empty column, which Oracle returns as null.
                SQLString &= " rtrim(Site, ', ') Site, '' Type, LED_ACTIVITYDATE ActivityDate, usc_name from( "
                ' Each activity code is mapped to a readable label; a code not listed decodes to
                ' null.
                SQLString &= " select LinesandTubesCare.LCN_SLNO, LEN_SLNO, decode(LEC_ACTIVITY, 'A', 'Assisted for Insertion', 'M', 'Monitoring', 'R', 'Removal', "
                SQLString &= " 'D', 'Discontinued', 'I', 'Insertion') Activity, "
                ' Each site flag set to 'Y' adds its word, and a null flag counts as 'N'. For
                ' example, Oral and Cuffed give "Oral, Cuffed, ", which trims to "Oral, Cuffed".
                ' With no flags set, Site is null.
                SQLString &= " (case when nvl(LEC_INSERTIONSITEORAL, 'N')='Y' then 'Oral, ' end ||''|| "
                SQLString &= " case when nvl(LEC_INSERTIONSITENASAL, 'N')='Y' then 'Nasal, ' end||''|| case when nvl(LEC_INSERTIONSITECUFFED, 'N')='Y' "
                SQLString &= " then 'Cuffed, ' end||''|| case when nvl(LEC_INSERTIONSITEUNCUFFED, 'N')='Y' then 'Uncuffed' end)Site, "
                ' ActivityDate is returned as text in a 12-hour format, not as a date value.
                SQLString &= " to_char(LED_ACTIVITYDATE, 'dd/MM/yyyy hh:mi:ss am') LED_ACTIVITYDATE, USC_REALNAME usc_name, LEN_SLNOINSERTION "
                ' An inner join to users supplies the real name, so detail rows whose US_CODE has
                ' no matching user are left out.
                SQLString &= " from LinesandTubesCare, LinesandTubesCareEndotracheal, users where users.us_code=LinesandTubesCareEndotracheal.us_code and "
                SQLString &= " LinesandTubesCare.LCN_SLNO = LinesandTubesCareEndotracheal.LCN_SLNO and pt_no= ? and ip_no =? "
                ' trunc drops the time of day, so any time on ToDate still matches. The two bounds
                ' are embedded as invariant-culture dd/MM/yyyy literals.
                SQLString &= " and LinesandTubesCare.do_code= ? and trunc(LED_ACTIVITYDATE) between "
                SQLString &= " TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') and  "
                SQLString &= " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') order by LCN_SLNO, LEN_SLNO) "
                ' The outer ORDER BY sets the final row order; the inner ORDER BY does not.
                SQLString &= " ) order by lcn_slno, FORMSLNO "
                oOleDbCommand.CommandText = SQLString
                ' Positional parameters are added in placeholder order: pt_no, ip_no, then
                ' LinesandTubesCare.do_code. A Nothing argument is bound as "".
                oOleDbCommand.Parameters.AddWithValue("?", If(PtNo, ""))
                oOleDbCommand.Parameters.AddWithValue("?", If(IPNo, ""))
                oOleDbCommand.Parameters.AddWithValue("?", If(DoCode, ""))
                Using oOleDbDataReader As OleDbDataReader = oOleDbCommand.ExecuteReader
                    ' DataTable.Load builds its columns from the reader's schema, so callers see
                    ' the aliases slno, FormSlno, Activity, Site, Type, ActivityDate and usc_name.
                    oDataTable.Load(oOleDbDataReader)
                End Using
                oOleDbConnection.Close()
                Return oDataTable
            End With
        Catch ex As Exception
            ' Failures are logged with the message only, and Nothing is returned, so callers must
            ' check for Nothing before using the table.
            oAppSettings.SaveTextToFile("LoadHistory_EndotrachealTubeCare :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

#End Region

End Class
