' Data access for the lines and tubes care forms, run against an Oracle database over OLE DB. It
' reads the headline captions for a form and activity, lists active nurses, saves a peripheral
' line entry, and loads peripheral line history for one patient admission and date range. Every
' method opens its own connection from AppSettings and disposes it in Finally. Failures are logged
' through SaveTextToFile and reported as Nothing or an empty string rather than thrown. Saving
' writes or stamps the LinesandTubesCare header first, because the detail row carries its
' LCN_SLNO, and both writes share one transaction.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class LinesAndTubesCareDAL
    Dim sClinicalUser As String = ""

#Region " Left Headlines Details"
    ''' <summary>
    ''' Returns the LTC_SUBDESC captions for one form and activity, ordered by the master's
    ''' LTN_ORDER and then alphabetically. The result has a single column and may be empty. A
    ''' Nothing FormName or Activity makes the ToUpper call throw inside the Try, so the method logs
    ''' the error and returns Nothing.
    ''' </summary>
    Public Function GetLeftHeadlines(ByVal FormName As String, ByVal Activity As String) As DataTable
        Dim objFaults As New AppSettings()
        Dim Reader As System.Data.OleDb.OleDbDataReader
        Dim Connection As New System.Data.OleDb.OleDbConnection
        Dim Oledbcommand As New System.Data.OleDb.OleDbCommand
        Dim dtResults As New DataTable
        Dim sSql As String = ""
        Try
            Connection.ConnectionString = objFaults.GetConnectionString
            Connection.Open()
            Oledbcommand.Connection = Connection

            sSql = "SELECT LTC_SUBDESC FROM linesandtubescaremast, linesandtubescareactivity WHERE LinesAndTubesCareMast.LTN_SLNO = linesAndTubesCareActivity.LTN_SLNO "
            ' NVL turns a null status into 'N', so a row is listed only when both its master and
            ' activity status are explicitly 'Y'.
            sSql = sSql + " AND NVL(LinesAndTubesCareMast.LTC_STATUS, 'N')='Y' AND NVL(linesAndTubesCareActivity.LAC_STATUS, 'N')='Y' "
            ' Both sides are upper-cased, so "Insertion" and "INSERTION" match the same rows.
            sSql = sSql + " AND upper(LinesAndTubesCareMast.LTC_MAINDESC) = ? AND upper(LAC_ACTIVITY)=?"
            Oledbcommand.Parameters.AddWithValue("?", FormName.ToUpper)
            Oledbcommand.Parameters.AddWithValue("?", Activity.ToUpper)
            ' ORDER BY is appended after the parameters are added, which is harmless because it
            ' holds no "?" marker and the positional binding order stays the same.
            sSql = sSql + " ORDER BY LinesAndTubesCareMast.LTN_ORDER, LTC_SUBDESC "

            Oledbcommand.CommandText = sSql
            Reader = Oledbcommand.ExecuteReader
            Using Reader
                dtResults.Load(Reader)
            End Using
            Connection.Close()
            Return dtResults

        Catch ex As Exception
            objFaults.SaveTextToFile("Failed to Retrieve Form's left Headlines  :" & ex.Message, Nothing, "", "")

            ' Callers must test for Nothing, since a failure never returns an empty table.
            Return Nothing
        Finally
            Oledbcommand.Dispose()
            Connection.Dispose()
        End Try
    End Function
#End Region

#Region " Nurses List "

    ''' <summary>
    ''' Returns the name and number of every nurse whose status is 'Y', sorted by name. SqlStr is
    ''' optional extra filter text placed after the status condition.
    ''' </summary>
    Public Function GetNursesList(ByVal SqlStr As String) As DataTable
        Dim objFaults As New AppSettings()
        Dim Oledbcommand As New System.Data.OleDb.OleDbCommand
        Dim Oledbconnection As New System.Data.OleDb.OleDbConnection
        Dim sSql As String = ""
        Dim dtTemp As New DataTable

        Try
            Oledbconnection.ConnectionString = objFaults.GetConnectionString
            Oledbconnection.Open()
            Oledbcommand.Connection = Oledbconnection
            sSql = "SELECT nr_name, nr_slno from nurse WHERE nr_STATUS='Y' "
            ' SqlStr is appended verbatim with no separator, so it must start with its own leading
            ' " and ...". It must also end with a space, because "order by" follows it directly.
            If SqlStr <> "" Then
                sSql = sSql & SqlStr
            End If
            sSql = sSql + "order by nr_name "
            Oledbcommand.CommandText = sSql
            Using Reader As System.Data.OleDb.OleDbDataReader = Oledbcommand.ExecuteReader
                dtTemp.Load(Reader)
            End Using

            ' Connection.Close is not called here. The Dispose in Finally releases the connection
            ' on both success and failure.
            Return dtTemp
        Catch ex As Exception
            objFaults.SaveTextToFile("LinesAndTubesCareDAL ; Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            Oledbcommand.Dispose()
            Oledbconnection.Dispose()
        End Try
    End Function

#End Region

#Region "Save Form"
    ''' <summary>
    ''' Saves one peripheral line entry and its care header in one transaction. It returns the new
    ''' or existing FormSlno on success and an empty string on failure. An empty LcnSlno with
    ''' activity "I" creates a header, and an empty FormSlno inserts a detail row. Any other
    ''' FormSlno updates the row that matches both FormSlno and LcnSlno.
    ''' </summary>
    Public Function SavePeripheralLines(ByVal _LinesAndTubesCareDto As LinesAndTubesCareDto, ByVal FormSlno As String, ByVal LcnSlno As String, ByVal FormName As String) As String
        Dim objFaults As New AppSettings()
        Dim Oledbconnection As New System.Data.OleDb.OleDbConnection
        Dim OledbTransaction As System.Data.OleDb.OleDbTransaction = Nothing
        Dim Oledbcommand As New System.Data.OleDb.OleDbCommand
        Dim sSql As String = ""
        Try
            Oledbconnection.ConnectionString = objFaults.GetConnectionString
            Oledbconnection.Open()
            Oledbcommand.Connection = Oledbconnection
            OledbTransaction = Oledbconnection.BeginTransaction()
            Oledbcommand.Transaction = OledbTransaction

            With _LinesAndTubesCareDto
                'Insert Into LinesAndTubes Care
                If .Activity = "I" And LcnSlno = "" Then
                    ' Oracle holds the exclusive lock until the transaction commits or rolls back.
                    ' A second save running at the same moment waits here instead of reading the
                    ' same maximum.
                    Oledbcommand.CommandText = "LOCK TABLE LinesandTubesCare IN EXCLUSIVE MODE"
                    Oledbcommand.ExecuteNonQuery()
                    sSql = "Select nvl(max(LCN_SLNO), 0)+1 from LinesandTubesCare "
                    Oledbcommand.CommandText = sSql
                    ' The numeric scalar is converted implicitly to text. That text is used both
                    ' as the header key and as the LCN_SLNO of the detail row below.
                    LcnSlno = Oledbcommand.ExecuteScalar

                    sSql = "INSERT INTO LinesandTubesCare (LCN_SLNO, PT_NO, IP_NO, DO_CODE, BD_CODE, TH_CODE, LCD_ENTDATE, LCD_EDTDATE, US_CODE, LTC_MAINDESC) values "
                    sSql = sSql & "("
                    sSql = sSql & "?, "
                    ' If(x, "") sends a Nothing value as an empty string, unlike the partial
                    ' class's AddSqlParameters helper, which sends DBNull. Oracle stores the empty
                    ' string as NULL either way.
                    Oledbcommand.Parameters.AddWithValue("?", If(LcnSlno, ""))
                    sSql = sSql & "?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.PatNo, ""))
                    sSql = sSql & "?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.IpNo, ""))
                    sSql = sSql & "?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.DoCode, ""))
                    sSql = sSql & "?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.BedCode, ""))
                    sSql = sSql & "?, sysdate, sysdate, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.ThCode, ""))
                    sSql = sSql & " ?, ?) "
                    Oledbcommand.Parameters.AddWithValue("?", If(.UsCode, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(FormName, ""))
                    Oledbcommand.CommandText = sSql
                    Oledbcommand.ExecuteNonQuery()
                    ' The command is reused for the detail statement, so the header's eight
                    ' parameters must be cleared first.
                    Oledbcommand.Parameters.Clear()

                Else
                    ' When the header already exists, only its edit date changes. Its patient,
                    ' admission and form fields are left as first written.
                    sSql = "UPDATE LinesandTubesCare SET LCD_EDTDATE= sysdate where Lcn_slno=? "
                    Oledbcommand.Parameters.AddWithValue("?", If(LcnSlno, ""))
                    Oledbcommand.CommandText = sSql
                    Oledbcommand.ExecuteNonQuery()
                    Oledbcommand.Parameters.Clear()

                End If

                ' The new LPN_SLNO is the maximum over the whole peripheral table plus one, not a
                ' count within this header.
                If FormSlno = "" Then
                    Oledbcommand.CommandText = "LOCK TABLE LinesandTubesCarePeripheral IN EXCLUSIVE MODE"
                    Oledbcommand.ExecuteNonQuery()
                    sSql = "Select nvl(max(LPN_SLNO), 0)+1 from LinesandTubesCarePeripheral "
                    Oledbcommand.CommandText = sSql
                    FormSlno = Oledbcommand.ExecuteScalar

                    sSql = "INSERT INTO LinesandTubesCarePeripheral (LCN_SLNO, LPN_SLNO, LPC_ACTIVITY, LPD_ACTIVITYDATE, LPC_PERFORMUSCODE, LPC_SITEHAND, LPC_SITEFOREARM, "
                    sSql = sSql & " LPC_SITEANTECUBITAL, LPC_SITEUPPERARM, LPC_SITEFOOT, LPC_SITESCALP, LPC_SITEDIGITAL, LPC_SITETHUMB, LPC_SITEEJV, LPC_SITELEFTSUBCLAVIAN, "
                    sSql = sSql & " LPC_SITELEG, LPC_LATERALITYLEFT, LPC_LATERALITYRIGHT, LPC_GAUGEG14, LPC_GAUGEG16, LPC_GAUGEG18, LPC_GAUGEG20, LPC_GAUGEG22, LPC_GAUGEG24, "
                    sSql = sSql & " LPC_GAUGEG26, LPC_SITEASSESSLEAKING, LPC_SITEASSESSPARTIALLYOUT, LPC_SITEASSESSKINKED, LPC_SITEASSESSACCIDENTREMOVAL, LPN_SITEASSESSSCORE, "
                    sSql = sSql & " LPN_VIPSCORE, LPC_SITECARELINEFLUSH, LPC_SITECARETRANSPDRESSAPPLIED, LPC_SITECAREDRESSINGCHANGED, LPC_SITECARECANNULAREMOVED, "
                    sSql = sSql & " LPC_SITECAREHEMOSTASISACHIEVED, LPC_SITECAREBANDAIDAPPLIED, LPC_SITECAREDRESSINGDRYINTACT, LPC_SITECAREPRESURELLIMITSPUMP, "
                    sSql = sSql & " LPC_OTHERREMARKS, LPN_SLNOINSERTION, LPD_ENTDATE, LPD_EDTDATE, US_CODE) values ("
                    sSql = sSql & "?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(LcnSlno, ""))
                    sSql = sSql & "?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(FormSlno, ""))
                    sSql = sSql & "?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.Activity, ""))
                    ' The activity date is written into the SQL as a literal in the
                    ' LPD_ACTIVITYDATE position, so it takes no parameter slot. The next value
                    ' bound is PerformUsCode. Without DateRqd "Y" the column gets null.
                    If .DateRqd = "Y" Then
                        sSql = sSql & " TO_DATE('" & .ActivityDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss AM') "
                    Else
                        sSql = sSql & " null "
                    End If
                    sSql = sSql & " , ?, ?, ?, ?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.PerformUsCode, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteHand, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteForeArm, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteAntecubital, ""))
                    sSql = sSql & " ?, ?, ?, ?, ?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteUpperArm, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteFoot, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteScalp, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteDigital, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteThumb, ""))
                    sSql = sSql & " ?, ?, ?, ?, ?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteEJV, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteLeftSubclavian, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteLeg, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.LateralityLeft, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.LateralityRight, ""))
                    ' These eight markers carry the seven gauge flags plus Leaking. The marker
                    ' groups do not line up with the column lines above, so match values to
                    ' columns by counting positions: 41 markers, with the date and two sysdate
                    ' values making up the 44 columns.
                    sSql = sSql & " ?, ?, ?, ?, ?, ?, ?, ?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.G14, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.G16, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.G18, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.G20, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.G22, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.G24, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.G26, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.Leaking, ""))
                    sSql = sSql & " ?, ?, ?, ? "
                    Oledbcommand.Parameters.AddWithValue("?", If(.PartialOut, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.Kinked, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.AccidentalRemoval, ""))
                    ' An empty score is sent as DBNull instead of an empty string. The other flags
                    ' fall back to "".
                    Oledbcommand.Parameters.AddWithValue("?", IIf(.SiteAssessScore <> "", .SiteAssessScore, DBNull.Value))
                    sSql = sSql & " , ?, "
                    Oledbcommand.Parameters.AddWithValue("?", IIf(.VIPScore <> "", .VIPScore, DBNull.Value))
                    sSql = sSql & " ?, ?, ?, ?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.LineFlushed, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.TransparentDressing, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.DressingChanged, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.CannulaRemoved, ""))
                    sSql = sSql & " ?, ?, ?, ?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.HemostasisAchieved, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.BandAidApplied, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.DressingDryAndIntact, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.PressureLimitsPumpsReset, ""))
                    ' The last three markers take Others, the insertion link and UsCode. Both
                    ' sysdate values fill the entry and edit dates.
                    sSql = sSql & " ?, ?, sysdate, sysdate, ?) "
                    Oledbcommand.Parameters.AddWithValue("?", If(.Others, ""))
                    ' Only non-insertion entries keep the link to their insertion entry. IIf
                    ' returns Object, so the outer If turns a Nothing SlnoInsertion into "".
                    Oledbcommand.Parameters.AddWithValue("?", If(IIf(.Activity <> "I", .SlnoInsertion, ""), ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.UsCode, ""))

                Else
                    ' The header edit date is stamped before the detail update, inside the same
                    ' transaction.
                    sSql = "UPDATE LinesandTubesCare SET LCD_EDTDATE= sysdate where Lcn_slno=? "
                    Oledbcommand.Parameters.AddWithValue("?", If(LcnSlno, ""))
                    Oledbcommand.CommandText = sSql
                    Oledbcommand.ExecuteNonQuery()
                    Oledbcommand.Parameters.Clear()

                    sSql = " UPDATE LinesandTubesCarePeripheral SET "
                    ' When DateRqd is not "Y", LPD_ACTIVITYDATE is left out of the SET list and
                    ' keeps its stored value. The date text ends with a comma because
                    ' LPC_PERFORMUSCODE always follows it.
                    If .DateRqd = "Y" Then
                        sSql = sSql & " LPD_ACTIVITYDATE = "
                        sSql = sSql & " TO_DATE('" & .ActivityDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss AM'), "
                    End If

                    ' The update binds 37 parameters in SET order, followed by the two WHERE keys.
                    ' Any column added here needs its value added at the same position.
                    sSql = sSql & " LPC_PERFORMUSCODE=?, LPC_SITEHAND=?, LPC_SITEFOREARM=?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.PerformUsCode, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteHand, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteForeArm, ""))
                    sSql = sSql & " LPC_SITEANTECUBITAL=?, LPC_SITEUPPERARM=?, LPC_SITEFOOT=?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteAntecubital, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteUpperArm, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteFoot, ""))
                    sSql = sSql & " LPC_SITESCALP=?, LPC_SITEDIGITAL=?, LPC_SITETHUMB=?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteScalp, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteDigital, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteThumb, ""))
                    sSql = sSql & " LPC_SITEEJV=?, LPC_SITELEFTSUBCLAVIAN= ?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteEJV, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteLeftSubclavian, ""))
                    sSql = sSql & " LPC_SITELEG=?, LPC_LATERALITYLEFT= ?, LPC_LATERALITYRIGHT= ?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.SiteLeg, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.LateralityLeft, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.LateralityRight, ""))
                    sSql = sSql & " LPC_GAUGEG14=?, LPC_GAUGEG16=?, LPC_GAUGEG18=?, LPC_GAUGEG20=?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.G14, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.G16, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.G18, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.G20, ""))
                    sSql = sSql & " LPC_GAUGEG22=?, LPC_GAUGEG24=?, LPC_GAUGEG26=?, LPC_SITEASSESSLEAKING=?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.G22, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.G24, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.G26, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.Leaking, ""))
                    sSql = sSql & " LPC_SITEASSESSPARTIALLYOUT=?, LPC_SITEASSESSKINKED=?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.PartialOut, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.Kinked, ""))
                    sSql = sSql & " LPC_SITEASSESSACCIDENTREMOVAL=?, LPN_SITEASSESSSCORE=?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.AccidentalRemoval, ""))
                    Oledbcommand.Parameters.AddWithValue("?", IIf(.SiteAssessScore <> "", .SiteAssessScore, DBNull.Value))
                    sSql = sSql & " LPN_VIPSCORE=?, LPC_SITECARELINEFLUSH=?, "
                    Oledbcommand.Parameters.AddWithValue("?", IIf(.VIPScore <> "", .VIPScore, DBNull.Value))
                    Oledbcommand.Parameters.AddWithValue("?", If(.LineFlushed, ""))
                    sSql = sSql & " LPC_SITECARETRANSPDRESSAPPLIED=?, LPC_SITECAREDRESSINGCHANGED=?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.TransparentDressing, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.DressingChanged, ""))
                    sSql = sSql & " LPC_SITECARECANNULAREMOVED=?, LPC_SITECAREHEMOSTASISACHIEVED=?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.CannulaRemoved, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.HemostasisAchieved, ""))
                    sSql = sSql & " LPC_SITECAREBANDAIDAPPLIED=?, LPC_SITECAREDRESSINGDRYINTACT=?, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.BandAidApplied, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.DressingDryAndIntact, ""))
                    sSql = sSql & " LPC_SITECAREPRESURELLIMITSPUMP=?, LPC_OTHERREMARKS=?, LPD_EDTDATE=sysdate, "
                    Oledbcommand.Parameters.AddWithValue("?", If(.PressureLimitsPumpsReset, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(.Others, ""))
                    ' Both keys must match, so a FormSlno saved under a different LcnSlno updates
                    ' no row, and the method still returns FormSlno.
                    sSql = sSql & " US_CODE=? where LPN_SLNO=? and Lcn_slno=? "
                    Oledbcommand.Parameters.AddWithValue("?", If(.UsCode, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(FormSlno, ""))
                    Oledbcommand.Parameters.AddWithValue("?", If(LcnSlno, ""))
                End If
                ' Whichever branch ran, this executes the single detail INSERT or UPDATE built
                ' above.
                Oledbcommand.CommandText = sSql
                Oledbcommand.ExecuteNonQuery()

            End With

            ' The header and detail writes, including any new numbers taken under the locks, are
            ' committed together.
            OledbTransaction.Commit()
            Oledbconnection.Close()
            Return FormSlno

        Catch ex As Exception
            ' The transaction is Nothing when the failure came before BeginTransaction, for
            ' example when the connection would not open. Otherwise the rollback undoes the header
            ' write as well and releases the table locks.
            If OledbTransaction IsNot Nothing Then OledbTransaction.Rollback()
            objFaults.SaveTextToFile("LinesAndTubesCareDAL ; Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            ' An empty string is the only failure signal; the message goes to the log.
            Return ""
        Finally
            Oledbcommand.Dispose()
            Oledbconnection.Dispose()
        End Try
    End Function
#End Region

#Region "Load History"

    ''' <summary>
    ''' Lists peripheral line entries for one patient, admission and header DoCode whose activity
    ''' day falls in the given range. Each row has a running number, the header and entry numbers,
    ''' the activity text, a comma-separated site list, an empty Type column, the formatted activity
    ''' date and the recording user's name.
    ''' </summary>
    Public Function LoadHistory_PeripheralLines(ByVal PtNo As String, ByVal IPNo As String, ByVal DoCode As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim objFaults As New AppSettings()
        Dim Reader As System.Data.OleDb.OleDbDataReader
        Dim Connection As New System.Data.OleDb.OleDbConnection
        Dim Oledbcommand As New System.Data.OleDb.OleDbCommand
        Dim dtResults As New DataTable
        Dim sSql As String = ""
        Try
            Connection.ConnectionString = objFaults.GetConnectionString
            Connection.Open()
            Oledbcommand.Connection = Connection

            ' slno numbers the entries within each group that shares an LPN_SLNOINSERTION, in
            ' LPN_SLNO order. Entries with a null link are grouped together, because PARTITION BY
            ' puts all nulls in one partition.
            sSql = " select * from (SELECT case when LPN_SLNOINSERTION is null then ROW_NUMBER() OVER ( PARTITION BY LPN_SLNOINSERTION ORDER BY LPN_SLNO) "
            sSql = sSql & " else ROW_NUMBER() OVER (PARTITION BY LPN_SLNOINSERTION ORDER BY LPN_SLNO ) end slno, LCN_SLNO, LPN_SLNO FormSlno, Activity, "
            ' rtrim strips the trailing ", " left by the last flagged site, so "Hand, Foot, "
            ' becomes "Hand, Foot". An entry with no flagged sites gets a null Site.
            sSql = sSql & " rtrim(Site, ', ') Site, '' Type, LPD_ACTIVITYDATE Activitydate, usc_name FROM (SELECT LinesandTubesCare.LCN_SLNO, LPN_SLNO, "
            sSql = sSql & " DECODE(LPC_ACTIVITY, 'A', 'Assisted for Insertion', 'M', 'Monitoring', 'R', 'Removal', 'D', 'Discontinued', 'I', 'Insertion') Activity, "
            ' A null site flag counts as 'N', so only flags stored as 'Y' add their label.
            sSql = sSql & " (CASE WHEN NVL(LPC_SITEHAND, 'N')='Y' THEN 'Hand, ' END ||''|| CASE WHEN NVL(LPC_SITEFOREARM, 'N')='Y' THEN 'Fore Arm, ' END ||''|| "
            sSql = sSql & " CASE WHEN NVL(LPC_SITEANTECUBITAL, 'N')='Y' THEN 'Antecubital, ' END ||''|| CASE WHEN NVL(LPC_SITEUPPERARM, 'N')='Y' THEN 'Upper Arm, ' END "
            sSql = sSql & " ||''|| CASE WHEN NVL(LPC_SITEFOOT, 'N')='Y' THEN 'Foot, ' END ||''|| CASE WHEN NVL(LPC_SITESCALP, 'N')='Y' THEN 'Scalp, ' END ||''|| "
            sSql = sSql & " CASE WHEN NVL(LPC_SITEDIGITAL, 'N')='Y' THEN 'Digital, ' END ||''|| CASE WHEN NVL(LPC_SITETHUMB, 'N')='Y' THEN 'Thumb, ' END ||'' || "
            sSql = sSql & " CASE WHEN NVL(LPC_SITEEJV, 'N')='Y' THEN 'EJV, ' END ||''|| CASE WHEN NVL(LPC_SITELEFTSUBCLAVIAN, 'N')='Y' THEN 'Left Subclavian, ' END ||''|| "
            sSql = sSql & " CASE WHEN NVL(LPC_SITELEG, 'N')='Y' THEN 'Leg, ' END)Site, TO_CHAR(LPD_ACTIVITYDATE, 'dd/MM/yyyy hh:mi:ss am') LPD_ACTIVITYDATE, USC_REALNAME usc_name, "
            ' This is an inner join on users, so an entry whose US_CODE has no users row is left
            ' out of the history.
            sSql = sSql & " LPN_SLNOINSERTION FROM LinesandTubesCare, LinesandTubesCarePeripheral, users where users.us_code=LinesandTubesCarePeripheral.us_code and "
            sSql = sSql & " LinesandTubesCare.LCN_SLNO = LinesandTubesCarePeripheral.LCN_SLNO and pt_no= ? and ip_no =? "
            Oledbcommand.Parameters.AddWithValue("?", If(PtNo, ""))
            Oledbcommand.Parameters.AddWithValue("?", If(IPNo, ""))
            ' trunc drops the time of day from the stored date. An entry at 23:59 on the ToDate
            ' day is therefore still inside the range.
            sSql = sSql & " and LinesandTubesCare.do_code= ? and trunc(LPD_ACTIVITYDATE) between "
            Oledbcommand.Parameters.AddWithValue("?", If(DoCode, ""))
            ' Only the day part of FromDate and ToDate is written into the literal, so any time
            ' they carry is ignored. The invariant culture keeps the "/" separators fixed to match
            ' the 'dd/MM/yyyy' mask.
            sSql = sSql & " TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') and  "
            sSql = sSql & " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') order by LCN_SLNO, LPN_SLNO) "
            ' The outer ORDER BY sets the returned order: by header number, then by entry number.
            sSql = sSql & " ) order by lcn_slno,  FORMSLNO "

            Oledbcommand.CommandText = sSql
            Reader = Oledbcommand.ExecuteReader
            Using Reader
                dtResults.Load(Reader)
            End Using
            Connection.Close()
            Return dtResults

        Catch ex As Exception
            objFaults.SaveTextToFile("LoadHistory_PeripheralLines :" & ex.Message, Nothing, "", "")

            ' As in the other readers, failure gives Nothing rather than an empty table.
            Return Nothing
        Finally
            Oledbcommand.Dispose()
            Connection.Dispose()
        End Try
    End Function
#End Region

End Class
