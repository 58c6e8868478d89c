' Reads and saves line-care nursing records through OleDb, using Oracle-style SQL (to_char,
' decode, nvl, sysdate, (+) joins). GetPeripheralLines joins peripheral rows to their
' LinesandTubesCare header and the performing nurse's name, while SaveCentralVenousLines creates
' or touches a header row and then inserts or rewrites one central venous row, all inside one
' transaction. Both methods open and dispose their own connection from AppSettings, log any
' exception through SaveTextToFile and report failure by a return value instead of throwing.
' AddSqlParameters binds values by position only, so each call must come in the same order as the
' ? placeholders in the SQL text being built.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LinesAndTubesCareDAL


    ''' <summary>
    ''' SerialNo fills the single placeholder. With Preview "Y" it is read as a header key and
    ''' returns every peripheral row of that header, ordered by lpn_slno; otherwise it is read as
    ''' one peripheral row key. Returns Nothing on any error, so callers must tell that apart from
    ''' an empty table.
    ''' </summary>
    Public Function GetPeripheralLines(ByVal SerialNo As String, Optional Preview As String = "") As DataTable
        Dim sqlstring As String = ""
        Dim _AppSettings As AppSettings = New AppSettings()
        Dim formAccessConnection As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim _DataTable As DataTable = New DataTable()

        Try
            formAccessConnection.ConnectionString = _AppSettings.GetConnectionString()
            formAccessConnection.Open()
            oCmd.Connection = formAccessConnection

            ' The dates come back as text in a 12-hour form with am/pm, not as DateTime values, so
            ' consumers receive strings.
            sqlstring = " select LinesandTubesCare.Lcn_Slno, Lpn_Slno, LPC_ACTIVITY, to_char(LPD_ACTIVITYDATE, 'dd/MM/yyyy hh:mi:ss am') LPD_ACTIVITYDATE, LPC_PERFORMUSCODE, "
            sqlstring += " LPC_SITEHAND, LPC_SITEFOREARM, LPC_SITEANTECUBITAL, LPC_SITEUPPERARM, LPC_SITEFOOT, LPC_SITESCALP, LPC_SITEDIGITAL, LPC_SITETHUMB, "
            sqlstring += " LPC_SITEEJV, LPC_SITELEFTSUBCLAVIAN, LPC_SITELEG, LPC_LATERALITYLEFT, LPC_LATERALITYRIGHT, LPC_GAUGEG14, LPC_GAUGEG16, LPC_GAUGEG18, "
            sqlstring += " LPC_GAUGEG20, LPC_GAUGEG22, LPC_GAUGEG24, LPC_GAUGEG26, LPC_SITEASSESSLEAKING, LPC_SITEASSESSPARTIALLYOUT, LPC_SITEASSESSKINKED, "
            sqlstring += " LPC_SITEASSESSACCIDENTREMOVAL, LPN_SITEASSESSSCORE, LPN_VIPSCORE, LPC_SITECARELINEFLUSH, LPC_SITECARETRANSPDRESSAPPLIED, "
            sqlstring += " LPC_SITECAREDRESSINGCHANGED, LPC_SITECARECANNULAREMOVED, LPC_SITECAREHEMOSTASISACHIEVED, LPC_SITECAREBANDAIDAPPLIED, "
            sqlstring += " LPC_SITECAREDRESSINGDRYINTACT, LPC_SITECAREPRESURELLIMITSPUMP, LPC_OTHERREMARKS, nr_name, "
            sqlstring += " to_char(LPD_ENTDATE, 'dd/MM/yyyy hh:mi:ss am') LPD_ENTDATE, "
            ' Maps the one-letter activity code to a label; a code not listed here yields NULL in
            ' the Activity column.
            sqlstring += " decode(LPC_ACTIVITY, 'A', 'Assisted for Insertion', 'M', 'Monitoring', 'R', 'Removal', 'D', 'Discontinued', 'I', 'Insertion') Activity "
            ' The (+) outer join keeps rows whose performer code has no matching nurse; nr_name is
            ' then NULL.
            sqlstring += " from LinesandTubesCarePeripheral, LinesandTubesCare, nurse where nurse.nr_slno(+) = LPC_PERFORMUSCODE "
            ' The clause ends with a dangling "and", so whichever branch follows must add exactly
            ' one condition to finish the WHERE clause.
            sqlstring += " and LinesandTubesCare.Lcn_Slno = LinesandTubesCarePeripheral.Lcn_Slno and "
            If Preview = "Y" Then
                sqlstring += " LinesandTubesCare.Lcn_Slno = ? "
                sqlstring += " order by lpn_slno "
            Else
                sqlstring += " LPN_SLNO = ? "
            End If
            ' One parameter serves both branches because each adds exactly one placeholder.
            AddSqlParameters(oCmd, SerialNo)
            oCmd.CommandText = sqlstring
            ' Load copies all rows into the table before the reader is disposed, so the result
            ' stays usable after the connection closes.
            Using reader As OleDbDataReader = oCmd.ExecuteReader()
                _DataTable.Load(reader)
            End Using
            formAccessConnection.Close()
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("GetPeripheralLines :" + ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            formAccessConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the central venous serial number, either newly generated or the FormSlno passed in,
    ''' or "" on failure. An empty LcnSlno together with activity "A" creates a new header; an empty
    ''' FormSlno inserts a new detail row, and otherwise that row is updated.
    ''' </summary>
    Public Function SaveCentralVenousLines(ByVal _CentralVenousLineDto As CentralVenousLineDto, ByVal FormSlno As String, ByVal LcnSlno As String, ByVal FormName As String) As String
        Dim sqlstring As String = ""
        Dim _AppSettings As AppSettings = New AppSettings()
        Dim formAccessConnection As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim OleTrans As OleDbTransaction = Nothing

        Try
            formAccessConnection.ConnectionString = _AppSettings.GetConnectionString()
            formAccessConnection.Open()
            oCmd.Connection = formAccessConnection
            ' Every statement below runs on this transaction, so the header and detail changes
            ' commit or roll back together.
            OleTrans = formAccessConnection.BeginTransaction()
            oCmd.Transaction = OleTrans
            With _CentralVenousLineDto
                ' A new header is created only for activity "A" with no header key; in every other
                ' case the existing header's edit date is refreshed using LcnSlno.
                If .Activity = "A" And LcnSlno = "" Then
                    ' The exclusive lock lasts until commit or rollback, so no other session can
                    ' read the same max+1 before this insert lands. For example, a maximum of 41
                    ' gives 42, and an empty table gives nvl(NULL,0)+1 = 1.
                    oCmd.CommandText = "LOCK TABLE LinesandTubesCare IN EXCLUSIVE MODE"
                    oCmd.ExecuteNonQuery()
                    sqlstring = "Select nvl(max(LCN_SLNO), 0)+1 from LinesandTubesCare "
                    oCmd.CommandText = sqlstring
                    ' ExecuteScalar returns an Object holding a number, which is converted to
                    ' String here and reused as the header key for the detail row.
                    LcnSlno = oCmd.ExecuteScalar()
                    sqlstring = "INSERT INTO LinesandTubesCare (LCN_SLNO, PT_NO, IP_NO, DO_CODE, BD_CODE, TH_CODE, LCD_ENTDATE, LCD_EDTDATE, US_CODE, LTC_MAINDESC) values "
                    sqlstring += "(?, ?, ?, ?, ?, ?, sysdate, sysdate, "
                    ' Parameters are added between SQL fragments; the six values here line up with
                    ' the six ? just appended, before the sysdate literals.
                    AddSqlParameters(oCmd, LcnSlno, .PatNo, .IpNo, .DoCode, .BedCode, .ThCode)
                    sqlstring += " ?, ?) "
                    AddSqlParameters(oCmd, .UsCode, FormName)
                    oCmd.CommandText = sqlstring
                    oCmd.ExecuteNonQuery()
                    ' Clearing is needed because the command object is reused; leftover parameters
                    ' would shift positional binding for the next statement.
                    oCmd.Parameters.Clear()
                Else
                    sqlstring = "UPDATE LinesandTubesCare SET LCD_EDTDATE= sysdate where Lcn_slno=? "
                    AddSqlParameters(oCmd, LcnSlno)
                    oCmd.CommandText = sqlstring
                    oCmd.ExecuteNonQuery()
                    oCmd.Parameters.Clear()
                End If

                If FormSlno = "" Then
                    ' Same lock-and-max+1 scheme as the header, applied to the detail table's own
                    ' serial.
                    oCmd.CommandText = "LOCK TABLE LinesandTubesCareCentralVenous IN EXCLUSIVE MODE"
                    oCmd.ExecuteNonQuery()
                    sqlstring = "Select nvl(max(LVN_SLNO), 0)+1 from LinesandTubesCareCentralVenous "
                    oCmd.CommandText = sqlstring
                    FormSlno = oCmd.ExecuteScalar
                    sqlstring = "INSERT INTO LinesandTubesCareCentralVenous (LCN_SLNO, LVN_SLNO, LVC_ACTIVITY, Lvc_PerformDoCode, LVC_BUNDLECOMPLHANDWASH, "
                    sqlstring += " LVC_BUNDLECOMPLAPPRPPE, LVC_BUNDLECOMPLSKINPREP, LVC_BUNDLECOMPLWIDEDRAP, LVC_BUNDLECOMPLALLERGSKINPREP, LVC_LINETYPESINGLE, "
                    sqlstring += " LVC_LINETYPEDOUBLE, LVC_LINETYPETRIPPLE, LVC_LINETYPECATHPORT, LVC_LINETYPEPICCLINE, LVC_LINETYPEHICKMANCATH, "
                    sqlstring += " LVC_LINETYPEUMBLICALVENOUSCATH, LVC_LINETYPEDLDSTRAIGHTCATH, LVC_LINETYPEDLDCURVEDCATH, LVC_CATHETERSIZE, LVC_LATERALLYLEFT, "
                    sqlstring += " LVC_LATERALLYRIGHT, LVC_LATERALLYUMBLICAL, LVC_SITESUBCLAVIAN, LVC_SITEINTERNALJUGULAR, LVC_SITEFEMORAL, LVC_SITEBRACHIAL, "
                    sqlstring += " LVC_SITEUMBILICUS, LVC_INSERTIONINDICATION, LVC_SITEASSESSNORMAL, LVC_SITEASSESSREDNESS, LVC_SITEASSESSLEAKING, LVC_SITEASSESSOOZING, "
                    sqlstring += " LVC_SITEASSESSBACKFLOWABSENCE, LVC_SITEASSESSDRESSINGDRY, LVC_SITEASSESSSWELLING, LVC_SITEASSESSPARTIALLYOUT, LVC_SITEASSESSKINKED, "
                    sqlstring += " LVC_SITEASSESSACCIDENTALREMVL, LVC_SITECARELINESECURED, LVC_SITECARESITECLEANED, LVC_SITECARETRANSPDRESSAPLLIED, "
                    sqlstring += " LVC_SITECAREPRESSUREBAGIVFLUID, LVC_SITECAREDRESSINGCHANGED, LVC_SITECARELINEREMOVED, LVC_SITECAREHEMOSTASISACHIEVED, "
                    sqlstring += " LVC_SITECAREDRESSINGAPPLIED, LVC_SITECAREBIOPETCHAPPLIED, LVC_OTHERREMARKS, LVN_SLNOINSERTION, LVD_ENTDATE, LVD_EDTDATE, US_CODE, "
                    sqlstring += " LVD_ACTIVITYDATE, LVC_PERFORMUSCODE, LVC_PERFORMEDBY) "
                    sqlstring += " values (?, ?, ?, ?, "
                    ' The performer code goes to Lvc_PerformDoCode only when UserMode is "D", and
                    ' to LVC_PERFORMUSCODE only when it is "N", so at most one of the two columns
                    ' holds it and the other gets "".
                    AddSqlParameters(oCmd, LcnSlno, FormSlno, .Activity, IIf(.UserMode = "D", .InsertedDoCode, ""))
                    sqlstring += " ?, ?, ?, ?, "
                    AddSqlParameters(oCmd, .HandWashingDone, .PPEUsed, .ChlorhexidineSkinPrepDone, .WideDrapingDone)
                    sqlstring += " ?, ?, ?, ?, "
                    AddSqlParameters(oCmd, .AllergicChlorhexidineSkinPrep, .TypeSingleLumen, .TypeDoubleLumen, .TypeTrippleLumen)
                    sqlstring += " ?, ?, ?, ?, "
                    AddSqlParameters(oCmd, .TypePortCath, .TypePICC, .TypeHickManCath, .TypeUmblicalVenousCath)
                    sqlstring += " ?, ?, ?, ?, "
                    AddSqlParameters(oCmd, .TypeDualLumenStraight, .TypeDualLumenCurved, .CatheterSize, .LaterallyLeft)
                    sqlstring += " ?, ?, ?, ?, "
                    AddSqlParameters(oCmd, .LaterallyRight, .LaterallyUmblical, .SiteSubclavian, .SiteInternalJugular)
                    sqlstring += " ?, ?, ?, ?, "
                    AddSqlParameters(oCmd, .SiteFemoral, .SiteBrachial, .SiteUmbilicus, .InsertIndication)
                    sqlstring += " ?, ?, ?, ?, "
                    AddSqlParameters(oCmd, .SiteAssesNormalCleanIntact, .SiteAssesRedness, .SiteAssesLeaking, .SiteAssesOozing)
                    sqlstring += " ?, ?, ?, ?,"
                    AddSqlParameters(oCmd, .SiteAssesBackFlowAbsent, .SiteAssesDressingDryIntact, .SiteAssesSwelling, .SiteAssesPartialOut)
                    sqlstring += " ?, ?, ?, ?, "
                    AddSqlParameters(oCmd, .SiteAssesKinked, .SiteAssesAccidentalRemoval, .LineSecured, .SiteCleaned)
                    sqlstring += " ?, ?, ?, ?, "
                    AddSqlParameters(oCmd, .TransparentDressing, .PressureBagConnected, .DressingChanged, .LineRemoved)
                    sqlstring += " ?, ?, ?, ?, "
                    AddSqlParameters(oCmd, .HemostasisAchieved, .DressingApplied, .BiopetchApplied, .Others)
                    sqlstring += " ?, sysdate, sysdate, ?, "
                    ' For activity "A" the insertion link is stored as ""; for any other activity
                    ' it carries SlnoInsertion.
                    AddSqlParameters(oCmd, IIf(.Activity <> "A", .SlnoInsertion, ""), .UsCode)
                    ' The activity date is embedded as a literal rather than a parameter, so it
                    ' adds no placeholder and the positional count stays aligned. The invariant
                    ' culture keeps the AM/PM marker in English to match the TO_DATE mask; for
                    ' instance a time of 14:07:09 is written as 02:07:09 PM. Without DateRqd "Y"
                    ' the column is stored as NULL.
                    If .DateRqd = "Y" Then
                        sqlstring += " TO_DATE('" + .ActivityDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy hh:mi:ss AM') "
                    Else
                        sqlstring += " null "
                    End If
                    sqlstring += ", ?, ? ) "
                    ' These last two values fill the ", ?, ?" placed after the date literal,
                    ' completing the values list.
                    AddSqlParameters(oCmd, IIf(.UserMode = "N", .InsertedDoCode, ""), .UserMode)

                Else
                    ' The header's edit date is refreshed first, then its parameters are cleared
                    ' so the detail UPDATE starts binding from the first placeholder.
                    sqlstring = "UPDATE LinesandTubesCare SET LCD_EDTDATE= sysdate where Lcn_slno=? "
                    AddSqlParameters(oCmd, LcnSlno)
                    oCmd.CommandText = sqlstring
                    oCmd.ExecuteNonQuery()
                    oCmd.Parameters.Clear()
                    ' Every listed column is rewritten from the DTO, and a property left as
                    ' Nothing becomes NULL. The activity code, insertion link and entry date are
                    ' not in this list and keep their inserted values.
                    sqlstring = " UPDATE LinesandTubesCareCentralVenous SET Lvc_PerformDoCode= ?, "
                    sqlstring += " LVC_BUNDLECOMPLHANDWASH= ?, "
                    AddSqlParameters(oCmd, IIf(.UserMode = "D", .InsertedDoCode, ""), .HandWashingDone)
                    sqlstring += " LVC_BUNDLECOMPLAPPRPPE= ?, LVC_BUNDLECOMPLSKINPREP= ?, "
                    AddSqlParameters(oCmd, .PPEUsed, .ChlorhexidineSkinPrepDone)
                    sqlstring += " LVC_BUNDLECOMPLWIDEDRAP= ?, LVC_BUNDLECOMPLALLERGSKINPREP= ?, "
                    AddSqlParameters(oCmd, .WideDrapingDone, .AllergicChlorhexidineSkinPrep)
                    sqlstring += " LVC_LINETYPESINGLE= ?, LVC_LINETYPEDOUBLE= ?, "
                    AddSqlParameters(oCmd, .TypeSingleLumen, .TypeDoubleLumen)
                    sqlstring += " LVC_LINETYPETRIPPLE= ?, LVC_LINETYPECATHPORT= ?, "
                    AddSqlParameters(oCmd, .TypeTrippleLumen, .TypePortCath)
                    sqlstring += " LVC_LINETYPEPICCLINE= ?, LVC_LINETYPEHICKMANCATH= ?, "
                    AddSqlParameters(oCmd, .TypePICC, .TypeHickManCath)
                    sqlstring += " LVC_LINETYPEUMBLICALVENOUSCATH= ?, LVC_LINETYPEDLDSTRAIGHTCATH= ?, "
                    AddSqlParameters(oCmd, .TypeUmblicalVenousCath, .TypeDualLumenStraight)
                    sqlstring += " LVC_LINETYPEDLDCURVEDCATH= ?, LVC_CATHETERSIZE= ?, "
                    AddSqlParameters(oCmd, .TypeDualLumenCurved, .CatheterSize)
                    sqlstring += " LVC_LATERALLYLEFT= ?, LVC_LATERALLYRIGHT= ?, "
                    AddSqlParameters(oCmd, .LaterallyLeft, .LaterallyRight)
                    sqlstring += " LVC_LATERALLYUMBLICAL= ?, LVC_SITESUBCLAVIAN= ?, "
                    AddSqlParameters(oCmd, .LaterallyUmblical, .SiteSubclavian)
                    sqlstring += " LVC_SITEINTERNALJUGULAR= ?, LVC_SITEFEMORAL= ?, "
                    AddSqlParameters(oCmd, .SiteInternalJugular, .SiteFemoral)
                    sqlstring += " LVC_SITEBRACHIAL= ?, LVC_SITEUMBILICUS= ?, "
                    AddSqlParameters(oCmd, .SiteBrachial, .SiteUmbilicus)
                    sqlstring += " LVC_INSERTIONINDICATION= ?, LVC_SITEASSESSNORMAL= ?, "
                    AddSqlParameters(oCmd, .InsertIndication, .SiteAssesNormalCleanIntact)
                    sqlstring += " LVC_SITEASSESSREDNESS= ?, LVC_SITEASSESSLEAKING= ?, "
                    AddSqlParameters(oCmd, .SiteAssesRedness, .SiteAssesLeaking)
                    sqlstring += " LVC_SITEASSESSOOZING= ?, LVC_SITEASSESSBACKFLOWABSENCE= ?, "
                    AddSqlParameters(oCmd, .SiteAssesOozing, .SiteAssesBackFlowAbsent)
                    sqlstring += " LVC_SITEASSESSDRESSINGDRY= ?, LVC_SITEASSESSSWELLING= ?, "
                    AddSqlParameters(oCmd, .SiteAssesDressingDryIntact, .SiteAssesSwelling)
                    sqlstring += " LVC_SITEASSESSPARTIALLYOUT= ?, LVC_SITEASSESSKINKED= ?, "
                    AddSqlParameters(oCmd, .SiteAssesPartialOut, .SiteAssesKinked)
                    sqlstring += " LVC_SITEASSESSACCIDENTALREMVL= ?, LVC_SITECARELINESECURED= ?, "
                    AddSqlParameters(oCmd, .SiteAssesAccidentalRemoval, .LineSecured)
                    sqlstring += " LVC_SITECARESITECLEANED= ?, LVC_SITECARETRANSPDRESSAPLLIED= ?, "
                    AddSqlParameters(oCmd, .SiteCleaned, .TransparentDressing)
                    sqlstring += " LVC_SITECAREPRESSUREBAGIVFLUID= ?, LVC_SITECAREDRESSINGCHANGED= ?, "
                    AddSqlParameters(oCmd, .PressureBagConnected, .DressingChanged)
                    sqlstring += " LVC_SITECARELINEREMOVED= ?, LVC_SITECAREHEMOSTASISACHIEVED= ?, "
                    AddSqlParameters(oCmd, .LineRemoved, .HemostasisAchieved)
                    sqlstring += " LVC_SITECAREDRESSINGAPPLIED= ?, LVC_SITECAREBIOPETCHAPPLIED= ?, "
                    AddSqlParameters(oCmd, .DressingApplied, .BiopetchApplied)
                    sqlstring += " LVC_OTHERREMARKS= ?, LVD_EDTDATE= sysdate, US_CODE = ? "
                    AddSqlParameters(oCmd, .Others, .UsCode)
                    ' Unlike the insert, leaving DateRqd other than "Y" keeps the stored activity
                    ' date instead of setting it to NULL.
                    If .DateRqd = "Y" Then
                        sqlstring += " , LVD_ACTIVITYDATE = "
                        sqlstring += " TO_DATE('" + .ActivityDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    sqlstring += " ,LVC_PERFORMUSCODE = ?, LVC_PERFORMEDBY=? "
                    AddSqlParameters(oCmd, IIf(.UserMode = "N", .InsertedDoCode, ""), .UserMode)
                    ' Both keys must match, so a FormSlno belonging to a different header updates
                    ' nothing.
                    sqlstring += " where LVN_SLNO=? and Lcn_slno=? "
                    AddSqlParameters(oCmd, FormSlno, LcnSlno)
                End If

                ' Runs whichever detail statement was built above, insert or update, still inside
                ' the transaction.
                oCmd.CommandText = sqlstring
                oCmd.ExecuteNonQuery()
            End With
            ' Commit makes both rows visible and releases the exclusive table locks taken above.
            OleTrans.Commit()
            formAccessConnection.Close()
            Return FormSlno
        Catch ex As Exception
            ' Rollback discards a newly inserted header as well as the detail change and frees the
            ' locks; the method then returns "" as its failure signal.
            If OleTrans IsNot Nothing Then
                If OleTrans IsNot Nothing Then OleTrans.Rollback()
            End If
            _AppSettings.SaveTextToFile("LinesAndTubesCareDAL ; Method Name : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + ", Exception Name: " + ex.Message + " Exception Source : " + ex.Source, Nothing, "", "")
            Return ""
        Finally
            oCmd.Dispose()
            formAccessConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' OleDb ignores the "?" name and binds by order of addition. Nothing is replaced with
    ''' DBNull.Value so the column receives SQL NULL; the parameter type is inferred from each
    ''' value's runtime type.
    ''' </summary>
    Private Shared Sub AddSqlParameters(ByVal cmd As OleDbCommand, ByVal ParamArray values As Object())
        For Each value As Object In values
            cmd.Parameters.AddWithValue("?", If(value, DBNull.Value))
        Next
    End Sub

End Class
