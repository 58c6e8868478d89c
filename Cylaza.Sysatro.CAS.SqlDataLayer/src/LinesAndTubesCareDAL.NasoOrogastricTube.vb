' Reads and writes tube-care nursing records in a database that takes Oracle-style SQL (decode,
' nvl, sysdate, "(+)" outer joins, LOCK TABLE). Records have two levels: a header row in
' LinesandTubesCare keyed by LCN_SLNO, and entry rows in a per-tube table with their own serial
' that point back to the header. SaveNasoOrogastricTube creates or updates a header and one
' naso/orogastric entry in one transaction and returns the entry serial. The Get methods take that
' serial back, or a header serial in preview mode. Each method opens and disposes its own
' connection, logs failures through SaveTextToFile and returns Nothing or an empty string instead
' of throwing.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LinesAndTubesCareDAL


    ''' <summary>
    ''' Returns endotracheal entries joined to their header. With Preview "Y", SerialNo is a header
    ''' LCN_SLNO and every entry under it comes back. Any other value, including the default, treats
    ''' SerialNo as one entry's LEN_SLNO.
    ''' </summary>
    Public Function GetEndotrachealTubeCare(ByVal SerialNo As String, Optional ByVal Preview As String = "") As System.Data.DataTable

        Dim Query As String = ""
        Dim _AppSettings As New AppSettings()
        Dim oledbConn As New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim dt As New System.Data.DataTable
        Try

            ' The connection string comes from AppSettings on every call, so each call opens and
            ' closes its own connection rather than sharing one.
            oledbConn.ConnectionString = _AppSettings.GetConnectionString()
            oledbConn.Open()

            sqlCmd.Connection = oledbConn

            ' Date columns are converted to text with to_char, so the returned DataTable holds
            ' formatted strings, not date values, for LED_ACTIVITYDATE and LED_ENTDATE.
            Query = " SELECT LinesandTubesCare.Lcn_Slno, LEN_SLNO, LEC_ACTIVITY, to_char(LED_ACTIVITYDATE, 'dd/MM/yyyy hh:mi:ss am') LED_ACTIVITYDATE, "

            Query += " LEC_PERFORMDOCODE, LEC_READINESSSEDATED, LEC_READINESSAPPROPRIATE, "
            Query += " LEC_READINESSSUCTION, LEC_READINESSAMBUCONNECTED, LEC_READINESSVENTILATORSTANDBY, LEC_READINESSNA, LEC_INSERTIONINDICATION, "
            Query += " LEC_INSERTIONSITEORAL, LEC_INSERTIONSITENASAL, LEC_INSERTIONSITECUFFED, LEC_INSERTIONSITEUNCUFFED, LEC_SIZE, LEC_LIPLEVEL, "
            Query += " LEC_PLACECONFIRMEDAUSCULTATION, LEC_PLACECONFIRMEDBYCHESTXRAY, LEC_PLACECONFIRMEDCAPNOGRAPHY, LEC_PLACECONFIRMEDBILATCHESTMV, "
            Query += " LEC_PLACECONFIRMEDO2SATURATION, LEC_CARETUBESECURED, LEC_CARESUCTIONED, LEC_CAREVENTILATORCONNECTED, LEC_CAREORALCARE, "
            Query += " LEC_CARESUBGLOTTICSUCTION, LEC_CARECUFFDEFLATED, LEC_CAREOROPHARYNGEALSUCTION, LEC_CAREO2BYFACEMASK, LEC_CAREFOWLERPOSITION, "

            Query += " LEC_VAPBUNDLEBEDELEVATION, LEC_VAPBUNDLEMOUTHWASH, LEC_VAPBUNDLEDAILYSEDATION, LEC_VAPBUNDLEPROTONPUMP, LEC_VAPBUNDLH2RECEPTORE, "
            Query += " LEC_VAPBUNDLEANTACID, LEC_VAPBUNDLELOWMOLECULARWT, LEC_VAPBUNDLEUNFRACTIONHEPARIN, LEC_VAPBUNDLEOTHRBLOODTHINNERS, LEC_VAPBUNDLETEDAPPLIED, "
            Query += " LEC_VAPBUNDLEDVTPUMP, LEC_VAPBUNDLEFREQUENTPOSCHANGE, LEC_VAPBUNDLENA, LEC_OTHERREMARKS, LEC_REMOVALREASONSPNDBREATHING, "
            Query += " LEC_REMOVALREASONACCIDTLREMVL, LEC_REMOVALREASONRPLCEWITHTUBE, LEC_REMOVALREASONNA, doc_name InsertBy, "

            Query += " to_char(LED_ENTDATE, 'dd/MM/yyyy hh:mi:ss am') LED_ENTDATE, decode(LEC_ACTIVITY, 'A', 'Assisted for Insertion', 'M', 'Monitoring', "
            Query += " 'R', 'Removal', 'D', 'Discontinued', 'I', 'Insertion') Activity, "
            ' A row with no LEC_PERFORMEDBY reads as 'D', the same mode under which the save
            ' method fills the doctor performer column.
            Query += " LEC_PERFORMUSCODE, NVL(LEC_PERFORMEDBY, 'D') LEC_PERFORMEDBY, NR_NAME "

            ' The "(+)" marks make doctor and Nurse outer joins, so an entry whose performer code
            ' matches no row still comes back, with doc_name or NR_NAME null. The join to the
            ' header is an inner join.
            Query += " FROM LinesandTubesCareEndotracheal,  LinesandTubesCare,  doctor, Nurse WHERE doctor.do_code(+) = LEC_PERFORMDOCODE "
            Query += " AND LinesandTubesCare.Lcn_Slno = LinesandTubesCareEndotracheal.Lcn_Slno and NR_SLNO(+)= LEC_PERFORMUSCODE AND "

            ' The query text ends with a dangling AND, so exactly one of these two conditions must
            ' be appended. Only the preview form adds an ORDER BY, because it can return many
            ' rows.
            If Preview = "Y" Then
                Query = Query & " LinesandTubesCare.Lcn_Slno = ? "
                Query += " order by len_slno "
            Else
                Query = Query & " LEN_SLNO = ? "
            End If

            sqlCmd.CommandText = Query
            ' OLE DB binds "?" markers by position, not by name, so the single value fills the
            ' only marker. A Nothing serial is sent as an empty string.
            sqlCmd.Parameters.AddWithValue("SerialNo", If(SerialNo, ""))

            ' DataTable.Load pulls in all rows and the column schema from the reader. The Using
            ' block closes the reader before the connection is closed.
            Using sqlreader = sqlCmd.ExecuteReader()
                dt.Load(sqlreader)
            End Using
            oledbConn.Close()

            Return dt

        Catch ex As Exception
            ' On any failure the message is logged and Nothing is returned, so callers must check
            ' for Nothing before reading rows.
            _AppSettings.SaveTextToFile("GetEndotrachealTubeCare :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            ' Finally disposes the command and connection on both the success path and the failure
            ' path.
            sqlCmd.Dispose()
            oledbConn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Saves one naso/orogastric entry and, when needed, its header, all in one transaction. An
    ''' empty FormSlno means insert a new entry, otherwise update that entry. It returns the entry
    ''' serial on success and an empty string on failure, after rolling back.
    ''' </summary>
    Public Function SaveNasoOrogastricTube(ByVal _NasoOrogastricTubeDto As Core.NasoOrogastricTubeDto, ByVal FormSlno As String, ByVal LcnSlno As String, ByVal FormName As String) As String

        Dim _AppSettings As New AppSettings()
        Dim objcmd As New OleDbCommand
        Dim oledbConn As New OleDbConnection
        Dim oledbTran As OleDbTransaction
        Dim Query As String = ""
        Try
            oledbConn.ConnectionString = _AppSettings.GetConnectionString()
            oledbConn.Open()

            objcmd.Connection = oledbConn
            ' Every statement below runs in this transaction, so header and entry are committed or
            ' rolled back together. The table locks taken below also last until then.
            oledbTran = oledbConn.BeginTransaction()
            objcmd.Transaction = oledbTran

            With _NasoOrogastricTubeDto
                ' A new header is created only for activity "A" with no header serial. Any other
                ' combination updates the header named by LcnSlno.
                If .Activity = "A" And LcnSlno = "" Then

                    ' Locking the header table before reading its maximum stops two concurrent
                    ' saves from computing the same next LCN_SLNO.
                    Query = "LOCK TABLE LinesandTubesCare IN EXCLUSIVE MODE"
                    objcmd.CommandText = Query
                    objcmd.ExecuteNonQuery()
                    ' The next header serial is the current maximum plus one. For example, a
                    ' maximum of 41 gives 42, and an empty table gives nvl(null, 0)+1 = 1.
                    ' ExecuteScalar's numeric result is converted into the string LcnSlno.
                    Query = "Select nvl(max(LCN_SLNO), 0)+1 from LinesandTubesCare "
                    objcmd.CommandText = Query
                    LcnSlno = objcmd.ExecuteScalar()

                    ' Both the entry and edit dates are set from the database clock. LTC_MAINDESC
                    ' receives the FormName argument.
                    Query = "INSERT INTO LinesandTubesCare (LCN_SLNO, PT_NO, IP_NO, DO_CODE, BD_CODE, TH_CODE, LCD_ENTDATE, LCD_EDTDATE, US_CODE, LTC_MAINDESC) values "
                    Query = Query & "(?, ?, ?, ?, ?, ?, sysdate, sysdate, "
                    Query = Query & " ?, ?) "
                    ' These eight values must be added in the same order as the eight markers in
                    ' the VALUES list, because markers are matched by position.
                    objcmd.Parameters.AddWithValue("LcnSlno", If(LcnSlno, ""))
                    objcmd.Parameters.AddWithValue("PatNo", If(.PatNo, ""))
                    objcmd.Parameters.AddWithValue("IpNo", If(.IpNo, ""))
                    objcmd.Parameters.AddWithValue("DoCode", If(.DoCode, ""))
                    objcmd.Parameters.AddWithValue("BedCode", If(.BedCode, ""))
                    objcmd.Parameters.AddWithValue("ThCode", If(.ThCode, ""))
                    objcmd.Parameters.AddWithValue("UsCode", If(.UsCode, ""))
                    objcmd.Parameters.AddWithValue("FormName", If(FormName, ""))
                    objcmd.CommandText = Query
                    objcmd.ExecuteNonQuery()

                Else

                    ' On the update path the header keeps its data and only its edit date moves to
                    ' sysdate.
                    Query = "UPDATE LinesandTubesCare SET LCD_EDTDATE= sysdate where Lcn_slno=? "
                    objcmd.Parameters.AddWithValue("LcnSlno", If(LcnSlno, ""))
                    objcmd.CommandText = Query
                    objcmd.ExecuteNonQuery()

                End If
                ' Clearing the parameters matters because the entry statement below binds its own
                ' positional list. Leftover header values would shift every marker.
                objcmd.Parameters.Clear()

                If FormSlno = "" Then     'insert

                    ' Entries use the same max-plus-one numbering as headers. FormSlno becomes
                    ' the return value.
                    ' The table lock is held until commit or rollback, so concurrent saves take
                    ' their serials one after another.
                    Query = "LOCK TABLE LinesandTubesCareNasoOrogastrc IN EXCLUSIVE MODE"
                    objcmd.CommandText = Query
                    objcmd.ExecuteNonQuery()
                    Query = "Select nvl(max(LNN_SLNO), 0)+1 from LinesandTubesCareNasoOrogastrc "
                    objcmd.CommandText = Query
                    FormSlno = objcmd.ExecuteScalar()

                    ' The insert lists 36 columns. Two take sysdate and one takes either a date
                    ' literal or null, so 33 markers are filled by the parameters added below.
                    Query = "INSERT INTO LinesandTubesCareNasoOrogastrc (LCN_SLNO, LNN_SLNO, LNC_ACTIVITY, LNC_SIZE5F, LNC_SIZE6F, "
                    Query = Query & " LNC_SIZE8F, LNC_SIZE10F, LNC_SIZE12F, LNC_SIZE14F, LNC_SIZE16F, LNC_SIZE18F, LNC_INSERTEDTHRUGHLEFTNOSTRIL, "
                    Query = Query & " LNC_INSERTEDTHRUGHRIGHTNOSTRIL, LNC_INSERTEDTHRUGHORALACTIVITY, LNC_TUBEPLACEINTACT, LNC_TUBEPLACESTOMACH, LNC_TUBEPLACEKINKED, "
                    Query = Query & " LNC_TUBEPLACEOCCLUSION, LNC_TUBEPLACEDISLODGED, LNC_TUBEPLACEACCIDENTALREMOVAL, LNC_CONFIRMATIONASPIRATION, LNC_CONFIRMATIONASCULTATION, "
                    Query = Query & " LNC_CONFIRMATIONXRAY, LNC_CAREFLUSHED, LNC_CARESECURED, LNC_CARECONTINUOUSDRAINAGE, LNC_CAREADHESIVECHANGED, LNC_CAREREMOVED, "
                    Query = Query & " LNC_OTHERREMARKS, LNN_SLNOINSERTION, LND_ENTDATE, LND_EDTDATE, US_CODE, LND_ACTIVITYDATE, Lnc_PerformDoCode, "
                    Query = Query & " Lnc_PerformUsCode, LNC_PERFORMEDBY) "
                    Query = Query & " values (?, ?, ?, "
                    Query = Query & " ?, ?, ?, "
                    Query = Query & " ?, ?, ?, ?, ?, ?, "
                    Query = Query & " ?, ?, ?, ?, ?, "
                    Query = Query & " ?, ?, ?, ?, ?, "
                    Query = Query & " ?, ?, ?, ?, ?, "
                    Query = Query & " ?, ?, ?, sysdate, sysdate, ?, "
                    ' With DateRqd other than "Y", LND_ACTIVITYDATE is stored as null. Such
                    ' entries then never match the date range in LoadHistory_NasoOrogastricTube.
                    If .DateRqd = "Y" Then
                        ' The activity date is written into the SQL text, not bound. The
                        ' invariant-culture pattern produces text such as "… 02:07:09 PM", which
                        ' the Oracle mask 'dd/MM/yyyy hh:mi:ss AM' reads back as the same instant.
                        Query = Query & " TO_DATE('" & .ActivityDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss AM') "
                    Else
                        Query = Query & " null "
                    End If
                    ' These last three markers come after the inlined date, so the date takes no
                    ' parameter slot and the parameter list below stays at 33.
                    Query = Query & " , ?, ?, ?) "

                    ' Parameter order mirrors the column list exactly: header serial, entry
                    ' serial, activity, the eight sizes, sites, placement, confirmation, care,
                    ' remarks, insertion link, user and the three performer values.
                    objcmd.Parameters.AddWithValue("LcnSlno", If(LcnSlno, ""))
                    objcmd.Parameters.AddWithValue("FormSlno", If(FormSlno, ""))
                    objcmd.Parameters.AddWithValue("Activity", If(.Activity, ""))
                    objcmd.Parameters.AddWithValue("Size5F", If(.Size5F, ""))
                    objcmd.Parameters.AddWithValue("Size6F", If(.Size6F, ""))
                    objcmd.Parameters.AddWithValue("Size8F", If(.Size8F, ""))
                    objcmd.Parameters.AddWithValue("Size10F", If(.Size10F, ""))
                    objcmd.Parameters.AddWithValue("Size12F", If(.Size12F, ""))
                    objcmd.Parameters.AddWithValue("Size14F", If(.Size14F, ""))
                    objcmd.Parameters.AddWithValue("Size16F", If(.Size16F, ""))
                    objcmd.Parameters.AddWithValue("Size18F", If(.Size18F, ""))
                    objcmd.Parameters.AddWithValue("LeftNostril", If(.LeftNostril, ""))
                    objcmd.Parameters.AddWithValue("RightNostril", If(.RightNostril, ""))
                    objcmd.Parameters.AddWithValue("OralActivity", If(.OralActivity, ""))
                    objcmd.Parameters.AddWithValue("IntactPatent", If(.IntactPatent, ""))
                    objcmd.Parameters.AddWithValue("PlacedInStomach", If(.PlacedInStomach, ""))
                    objcmd.Parameters.AddWithValue("Kinked", If(.Kinked, ""))
                    objcmd.Parameters.AddWithValue("Occlusion", If(.Occlusion, ""))
                    objcmd.Parameters.AddWithValue("Dislodged", If(.Dislodged, ""))
                    objcmd.Parameters.AddWithValue("AccidentalRemoval", If(.AccidentalRemoval, ""))
                    objcmd.Parameters.AddWithValue("Confirm_Aspiration", If(.Confirm_Aspiration, ""))
                    objcmd.Parameters.AddWithValue("Confirm_Ascultation", If(.Confirm_Ascultation, ""))
                    objcmd.Parameters.AddWithValue("Confirm_Xray", If(.Confirm_Xray, ""))
                    objcmd.Parameters.AddWithValue("Flushed", If(.Flushed, ""))
                    objcmd.Parameters.AddWithValue("Secured", If(.Secured, ""))
                    objcmd.Parameters.AddWithValue("ContinuousDrainage", If(.ContinuousDrainage, ""))
                    objcmd.Parameters.AddWithValue("AdhesiveChanged", If(.AdhesiveChanged, ""))
                    objcmd.Parameters.AddWithValue("Removed", If(.Removed, ""))
                    objcmd.Parameters.AddWithValue("Others", If(.Others, ""))
                    ' SlnoInsertion is stored only for activities other than "A". An "A" entry
                    ' always gets an empty insertion link.
                    objcmd.Parameters.AddWithValue("SlnoInsertion", If(IIf(.Activity <> "A", .SlnoInsertion, ""), ""))
                    objcmd.Parameters.AddWithValue("UsCode", If(.UsCode, ""))
                    ' InsertedDoCode goes into the doctor column when UserMode is "D" and into the
                    ' nurse column when it is "N". Any other mode leaves both empty. UserMode
                    ' itself is stored as LNC_PERFORMEDBY.
                    objcmd.Parameters.AddWithValue("PerformDoCode", If(IIf(.UserMode = "D", .InsertedDoCode, ""), ""))
                    objcmd.Parameters.AddWithValue("PerformUsCode", If(IIf(.UserMode = "N", .InsertedDoCode, ""), ""))
                    objcmd.Parameters.AddWithValue("UserMode", If(.UserMode, ""))

                Else

                    ' Updating an existing entry also stamps the header's edit date. Parameters
                    ' are cleared afterwards so the entry update binds from its first marker.
                    Query = "UPDATE LinesandTubesCare SET LCD_EDTDATE= sysdate where Lcn_slno=? "
                    objcmd.Parameters.AddWithValue("LcnSlno", If(LcnSlno, ""))
                    objcmd.CommandText = Query
                    objcmd.ExecuteNonQuery()
                    objcmd.Parameters.Clear()

                    ' The entry update overwrites every clinical field with the DTO's values. A
                    ' field left Nothing in the DTO is written as an empty string, not kept.
                    Query = " UPDATE LinesandTubesCareNasoOrogastrc SET LNC_SIZE5F = ?, LNC_SIZE6F = ?, LNC_SIZE8F = ?, "
                    Query = Query & " LNC_SIZE10F = ?, LNC_SIZE12F = ?, LNC_SIZE14F = ?, "
                    Query = Query & " LNC_SIZE16F = ?, LNC_SIZE18F = ?, LNC_INSERTEDTHRUGHLEFTNOSTRIL = ?, "
                    Query = Query & " LNC_INSERTEDTHRUGHRIGHTNOSTRIL = ?, LNC_INSERTEDTHRUGHORALACTIVITY = ?, "
                    Query = Query & " LNC_TUBEPLACEINTACT = ?, LNC_TUBEPLACESTOMACH = ?, "
                    Query = Query & " LNC_TUBEPLACEKINKED = ?, LNC_TUBEPLACEOCCLUSION = ?, LNC_TUBEPLACEDISLODGED = ?, "
                    Query = Query & " LNC_TUBEPLACEACCIDENTALREMOVAL = ?, LNC_CONFIRMATIONASPIRATION = ?, "
                    Query = Query & " LNC_CONFIRMATIONASCULTATION = ?, LNC_CONFIRMATIONXRAY = ?, "
                    Query = Query & " LNC_CAREFLUSHED = ?, LNC_CARESECURED = ?, LNC_CARECONTINUOUSDRAINAGE = ?, "
                    Query = Query & " LNC_CAREADHESIVECHANGED = ?, LNC_CAREREMOVED = ?, LNC_OTHERREMARKS = ?, "

                    Query = Query & " LND_EDTDATE = sysdate, US_CODE = ? "

                    ' The activity date changes only when DateRqd is "Y". Otherwise the stored
                    ' date is left as it was, unlike the insert, which would store null.
                    If .DateRqd = "Y" Then
                        Query = Query & " , LND_ACTIVITYDATE = "
                        Query = Query & " TO_DATE('" & .ActivityDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    Query = Query & " , Lnc_PerformDoCode = ?, "
                    Query = Query & " Lnc_PerformUsCode =?, LNC_PERFORMEDBY=? "

                    ' Matching on both the entry serial and the header serial means an entry
                    ' serial paired with the wrong header updates nothing, and no error is raised.
                    Query = Query & " where LNN_SLNO=? and Lcn_slno=? "

                    ' The order is the 29 SET markers, then the three performer markers, then the
                    ' two WHERE keys. Adding or moving a column needs the same move here.
                    objcmd.Parameters.AddWithValue("Size5F", If(.Size5F, ""))
                    objcmd.Parameters.AddWithValue("Size6F", If(.Size6F, ""))
                    objcmd.Parameters.AddWithValue("Size8F", If(.Size8F, ""))
                    objcmd.Parameters.AddWithValue("Size10F", If(.Size10F, ""))
                    objcmd.Parameters.AddWithValue("Size12F", If(.Size12F, ""))
                    objcmd.Parameters.AddWithValue("Size14F", If(.Size14F, ""))
                    objcmd.Parameters.AddWithValue("Size16F", If(.Size16F, ""))
                    objcmd.Parameters.AddWithValue("Size18F", If(.Size18F, ""))
                    objcmd.Parameters.AddWithValue("LeftNostril", If(.LeftNostril, ""))
                    objcmd.Parameters.AddWithValue("RightNostril", If(.RightNostril, ""))
                    objcmd.Parameters.AddWithValue("OralActivity", If(.OralActivity, ""))
                    objcmd.Parameters.AddWithValue("IntactPatent", If(.IntactPatent, ""))
                    objcmd.Parameters.AddWithValue("PlacedInStomach", If(.PlacedInStomach, ""))
                    objcmd.Parameters.AddWithValue("Kinked", If(.Kinked, ""))
                    objcmd.Parameters.AddWithValue("Occlusion", If(.Occlusion, ""))
                    objcmd.Parameters.AddWithValue("Dislodged", If(.Dislodged, ""))
                    objcmd.Parameters.AddWithValue("AccidentalRemoval", If(.AccidentalRemoval, ""))
                    objcmd.Parameters.AddWithValue("Confirm_Aspiration", If(.Confirm_Aspiration, ""))
                    objcmd.Parameters.AddWithValue("Confirm_Ascultation", If(.Confirm_Ascultation, ""))
                    objcmd.Parameters.AddWithValue("Confirm_Xray", If(.Confirm_Xray, ""))
                    objcmd.Parameters.AddWithValue("Flushed", If(.Flushed, ""))
                    objcmd.Parameters.AddWithValue("Secured", If(.Secured, ""))
                    objcmd.Parameters.AddWithValue("ContinuousDrainage", If(.ContinuousDrainage, ""))
                    objcmd.Parameters.AddWithValue("AdhesiveChanged", If(.AdhesiveChanged, ""))
                    objcmd.Parameters.AddWithValue("Removed", If(.Removed, ""))
                    objcmd.Parameters.AddWithValue("Others", If(.Others, ""))
                    objcmd.Parameters.AddWithValue("UsCode", If(.UsCode, ""))
                    objcmd.Parameters.AddWithValue("PerformDoCode", If(IIf(.UserMode = "D", .InsertedDoCode, ""), ""))
                    objcmd.Parameters.AddWithValue("PerformUsCode", If(IIf(.UserMode = "N", .InsertedDoCode, ""), ""))
                    objcmd.Parameters.AddWithValue("UserMode", If(.UserMode, ""))
                    objcmd.Parameters.AddWithValue("FormSlno", If(FormSlno, ""))
                    objcmd.Parameters.AddWithValue("LcnSlno", If(LcnSlno, ""))

                End If
                ' One ExecuteNonQuery serves both the insert and the update, since each branch
                ' leaves its text and parameters ready.
                objcmd.CommandText = Query
                objcmd.ExecuteNonQuery()

            End With
            ' The commit happens before the return. On the insert path FormSlno now holds the new
            ' entry serial; on the update path it is returned unchanged.
            oledbTran.Commit()
            oledbConn.Close()
            Return FormSlno
        Catch ex As Exception
            ' oledbTran stays Nothing if the failure happens before BeginTransaction, so rollback
            ' is attempted only once a transaction exists.
            If oledbTran IsNot Nothing Then
                If oledbTran IsNot Nothing Then oledbTran.Rollback()
            End If
            _AppSettings.SaveTextToFile("LinesAndTubesCareDAL ; Method Name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + ", Exception Name: " + ex.Message + " Exception Source : " + ex.Source, Nothing, "", "")
            ' Callers detect failure by the empty string, since no exception leaves this method.
            Return ""
        Finally
            objcmd.Dispose()
            oledbConn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Lists naso/orogastric entries for one patient, admission and doctor whose activity day falls
    ''' between FromDate and ToDate inclusive. Each row carries a running number, a readable site
    ''' and the saving user's name.
    ''' </summary>
    Public Function LoadHistory_NasoOrogastricTube(ByVal PtNo As String, ByVal IPNo As String, ByVal DoCode As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable

        Dim Query As String = ""
        Dim _AppSettings As New AppSettings()
        Dim oledbConn As New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim dt As New System.Data.DataTable
        Try

            oledbConn.ConnectionString = _AppSettings.GetConnectionString()
            oledbConn.Open()

            sqlCmd.Connection = oledbConn

            ' Both branches number entries in LNN_SLNO order within their LNN_SLNOINSERTION group.
            ' Entries that share an insertion link count 1, 2, 3, and entries with no link are
            ' numbered together as one group.
            Query = " select * from (SELECT case when LNN_SLNOINSERTION is null then ROW_NUMBER() OVER ( PARTITION BY LNN_SLNOINSERTION ORDER BY LNN_SLNO) "
            Query = Query & " else ROW_NUMBER() OVER (PARTITION BY LNN_SLNOINSERTION ORDER BY LNN_SLNO ) end slno, LCN_SLNO, LNN_SLNO FormSlno, Activity, "
            Query = Query & " rtrim(Site, ', ') Site, '' Type, LND_ACTIVITYDATE ActivityDate, usc_name from( "
            Query = Query & " select LinesandTubesCare.LCN_SLNO, LNN_SLNO, decode(LNC_ACTIVITY, 'A', 'Assisted for Insertion', 'M', 'Monitoring', 'R', 'Removal', "
            Query = Query & " 'D', 'Discontinued', 'I', 'Insertion') Activity, "

            ' Each flagged site adds its label, and a null flag counts as 'N'. For example, left
            ' and right flagged gives "Left Nostril, Right Nostril, ", which the outer rtrim with
            ' the set ", " cuts to "Left Nostril, Right Nostril".
            Query = Query & " (case when nvl(LNC_INSERTEDTHRUGHLEFTNOSTRIL, 'N')='Y' then 'Left Nostril, ' end ||''|| "
            Query = Query & " case when nvl(LNC_INSERTEDTHRUGHRIGHTNOSTRIL, 'N')='Y' then 'Right Nostril, ' end||''|| case when nvl(LNC_INSERTEDTHRUGHORALACTIVITY, 'N')='Y' "
            Query = Query & " then 'Oral Activity' end)Site, "

            ' ActivityDate is returned as formatted text, so later ordering or comparison on it in
            ' the DataTable is by string, not by date.
            Query = Query & " to_char(LND_ACTIVITYDATE, 'dd/MM/yyyy hh:mi:ss am') LND_ACTIVITYDATE, USC_REALNAME usc_name, LNN_SLNOINSERTION "
            ' The join to users is an inner join, so an entry whose US_CODE has no users row is
            ' left out of the history.
            Query = Query & " from LinesandTubesCare, LinesandTubesCareNasoOrogastrc, users where users.us_code=LinesandTubesCareNasoOrogastrc.us_code and "
            Query = Query & " LinesandTubesCare.LCN_SLNO = LinesandTubesCareNasoOrogastrc.LCN_SLNO and pt_no= ? and ip_no =? "
            ' trunc drops the time of day, so a whole ToDate day is included. The two range dates
            ' are inlined as dd/MM/yyyy literals, not bound, which leaves the three markers for
            ' patient, admission and doctor.
            Query = Query & " and LinesandTubesCare.do_code= ? and trunc(LND_ACTIVITYDATE) between "
            Query = Query & " TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') and  "
            Query = Query & " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') order by LCN_SLNO, LNN_SLNO) "
            ' The final order is header serial, then entry serial, so entries of one header stay
            ' together in saving order.
            Query = Query & " ) order by lcn_slno, FORMSLNO "


            sqlCmd.CommandText = Query
            ' These three values fill the markers in query order: pt_no, ip_no, then do_code.
            sqlCmd.Parameters.AddWithValue("PtNo", If(PtNo, ""))
            sqlCmd.Parameters.AddWithValue("IPNo", If(IPNo, ""))
            sqlCmd.Parameters.AddWithValue("DoCode", If(DoCode, ""))

            Using sqlreader = sqlCmd.ExecuteReader()
                dt.Load(sqlreader)
            End Using
            oledbConn.Close()

            Return dt


        Catch ex As Exception
            ' A failure logs the message and returns Nothing rather than an empty table.
            _AppSettings.SaveTextToFile("LoadHistory_NasoOrogastricTube :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            sqlCmd.Dispose()
            oledbConn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns naso/orogastric entries joined to their header. Preview "Y" takes SerialNo as a
    ''' header LCN_SLNO and returns all its entries in LNN_SLNO order. Any other Preview takes it as
    ''' one entry's LNN_SLNO.
    ''' </summary>
    Public Function GetNasoOrogastricTube(ByVal SerialNo As String, Optional ByVal Preview As String = "") As DataTable

        Dim Query As String = ""
        Dim _AppSettings As New AppSettings()
        Dim oledbConn As New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim dt As New System.Data.DataTable
        Try

            oledbConn.ConnectionString = _AppSettings.GetConnectionString()
            oledbConn.Open()

            sqlCmd.Connection = oledbConn

            ' The columns cover every field written by SaveNasoOrogastricTube, so a caller can
            ' refill the form from one row before saving it back with the same serials.
            Query = " select LinesandTubesCare.Lcn_Slno, LNN_SLNO, LNC_ACTIVITY, LNC_SIZE5F, LNC_SIZE6F, LNC_SIZE8F, LNC_SIZE10F, "
            Query = Query & " LNC_SIZE12F, LNC_SIZE14F, LNC_SIZE16F, LNC_SIZE18F, LNC_INSERTEDTHRUGHLEFTNOSTRIL, LNC_INSERTEDTHRUGHRIGHTNOSTRIL, "
            Query = Query & " LNC_INSERTEDTHRUGHORALACTIVITY, LNC_TUBEPLACEINTACT, LNC_TUBEPLACESTOMACH, LNC_TUBEPLACEKINKED, LNC_TUBEPLACEOCCLUSION, LNC_TUBEPLACEDISLODGED, "
            Query = Query & " LNC_TUBEPLACEACCIDENTALREMOVAL, LNC_CONFIRMATIONASPIRATION, LNC_CONFIRMATIONASCULTATION, LNC_CONFIRMATIONXRAY, LNC_CAREFLUSHED, LNC_CARESECURED, "
            Query = Query & " LNC_CARECONTINUOUSDRAINAGE, LNC_CAREADHESIVECHANGED, LNC_CAREREMOVED, LNC_OTHERREMARKS, "
            Query = Query & " to_char(LND_ENTDATE, 'dd/MM/yyyy hh:mi:ss am') LND_ENTDATE, decode(LNC_ACTIVITY, 'A', 'Assisted for Insertion', 'M', 'Monitoring', "
            Query = Query & " 'R', 'Removal', 'D', 'Discontinued', 'I', 'Insertion') Activity, to_char(LND_ACTIVITYDATE, 'dd/MM/yyyy hh:mi:ss am') LND_ACTIVITYDATE, "
            ' A missing LNC_PERFORMEDBY reads as 'D', which matches the save's doctor mode.
            Query = Query & " LNC_PERFORMDOCODE, doc_name, LNC_PERFORMUSCODE, NVL(LNC_PERFORMEDBY, 'D') LNC_PERFORMEDBY, NR_NAME "
            ' Doctor and nurse are outer joined on the performer codes, so entries without a
            ' matching performer still return, with null names. The header join is inner.
            Query = Query & " from LinesandTubesCareNasoOrogastrc, LinesandTubesCare, doctor, NURSE where doctor.do_code(+)=LNC_PERFORMDOCODE and "
            Query = Query & " LinesandTubesCare.Lcn_Slno = LinesandTubesCareNasoOrogastrc.Lcn_Slno And NR_SLNO(+)= LNC_PERFORMUSCODE AND "

            ' The query text ends with AND, so one of these two conditions must always be appended
            ' for the SQL to be complete.
            If Preview = "Y" Then
                Query = Query & " LinesandTubesCare.Lcn_Slno = ? "
                Query += " order by lnn_slno "
            Else
                Query = Query & " LNN_SLNO = ? "
            End If

            sqlCmd.CommandText = Query
            sqlCmd.Parameters.AddWithValue("SerialNo", If(SerialNo, ""))

            Using sqlreader = sqlCmd.ExecuteReader()
                dt.Load(sqlreader)
            End Using
            oledbConn.Close()

            Return dt

        Catch ex As Exception
            ' On failure the message is logged and Nothing is returned, so callers must test for
            ' Nothing before using rows.
            _AppSettings.SaveTextToFile("GetNasoOrogastricTube :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            sqlCmd.Dispose()
            oledbConn.Dispose()
        End Try

    End Function

End Class
