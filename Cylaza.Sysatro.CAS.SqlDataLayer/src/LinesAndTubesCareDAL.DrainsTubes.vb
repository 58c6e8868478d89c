' Saves and reads drain and tube care records through OLE DB, using Oracle SQL such as nvl,
' sysdate, decode and the (+) outer join. SaveDrainsTubes writes a header row in LinesandTubesCare
' and a detail row in linesandtubescaredrainstubes inside one transaction. New keys are taken as
' max+1 while an exclusive table lock is held. It returns the detail key, or an empty string on
' failure. LoadHistory_DrainsTubes and GetDrainsTubes read those rows back and decode the
' one-letter activity codes into labels, and GetActivity supplies the same letters for a form.
' Each method opens its own connection from AppSettings, logs exceptions with SaveTextToFile, and
' returns "" or Nothing instead of throwing.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection

Partial Public Class LinesAndTubesCareDAL

#Region "Save Lines And Tubes"

    ''' <summary>
    ''' Decides between two writes. A new header row is inserted only when Activity is "A" and no
    ''' header key was passed; otherwise the existing header's edit date is refreshed. After that, a
    ''' new detail row is inserted when FormSlno is empty, or the row named by FormSlno is updated.
    ''' The return value is the generated or passed-in FormSlno, so callers can keep it for later
    ''' updates.
    ''' </summary>
    Public Function SaveDrainsTubes(ByVal _DrainsTubesDto As DrainsTubesDto, ByVal FormSlno As String, ByVal LcnSlno As String, ByVal FormName As String) As String
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strSQL As String = ""
        Dim Trans As OleDbTransaction
        Dim app As New AppSettings
        Try
            conn.ConnectionString = app.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            ' Every statement below runs on this one transaction, so the header write and the
            ' detail write commit together or are rolled back together in the Catch block.
            Trans = conn.BeginTransaction()
            cmd.Transaction = Trans
            With _DrainsTubesDto
                If (.Activity = "A") And LcnSlno = "" Then
                    ' The exclusive lock lasts until commit or rollback. Two concurrent saves
                    ' therefore cannot both read the same max and produce the same header key.
                    strSQL = "LOCK TABLE LinesandTubesCare IN EXCLUSIVE MODE"
                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()
                    ' nvl turns an empty table's NULL max into 0, so the first key is 1. If the
                    ' current max is 41, the next key is 42.
                    strSQL = "Select nvl(max(LCN_SLNO), 0)+1 from LinesandTubesCare "
                    cmd.CommandText = strSQL
                    ' The scalar result is converted to String, and it is written into the INSERT
                    ' text as a literal rather than bound as a parameter.
                    LcnSlno = cmd.ExecuteScalar()
                    strSQL = "INSERT INTO LinesandTubesCare (LCN_SLNO, PT_NO, IP_NO, DO_CODE, BD_CODE, TH_CODE, LCD_ENTDATE, LCD_EDTDATE, US_CODE, LTC_MAINDESC) values "
                    strSQL = strSQL & "(" & LcnSlno & ", ?, ?, ?, ?, ?, sysdate, sysdate, "
                    ' OLE DB binds parameters by position, and the "?" names are ignored. Each
                    ' AddWithValue must follow the same order as the ? marks in the final SQL.
                    ' If(x, "") sends an empty string in place of Nothing.
                    cmd.Parameters.AddWithValue("?", If(.PatNo, ""))
                    cmd.Parameters.AddWithValue("?", If(.IpNo, ""))
                    cmd.Parameters.AddWithValue("?", If(.DoCode, ""))
                    cmd.Parameters.AddWithValue("?", If(.BedCode, ""))
                    cmd.Parameters.AddWithValue("?", If(.ThCode, ""))
                    strSQL = strSQL & " ?, ?) "
                    cmd.Parameters.AddWithValue("?", If(.UsCode, ""))
                    ' FormName is stored as LTC_MAINDESC, the column GetActivity matches against
                    ' when it lists the activities a form allows.
                    cmd.Parameters.AddWithValue("?", If(FormName, ""))
                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()
                    ' The command is reused for the next statement, so old parameters must be
                    ' removed. Otherwise they would shift every positional binding that follows.
                    cmd.Parameters.Clear()
                Else
                    strSQL = "UPDATE LinesandTubesCare SET LCD_EDTDATE= sysdate where Lcn_slno=? "
                    cmd.Parameters.AddWithValue("?", If(LcnSlno, ""))
                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                End If
                ' An empty FormSlno means a new detail row; any other value is treated as the key
                ' of an existing detail row under LcnSlno.
                If (FormSlno = "") Then
                    ' The table lock is held until commit or rollback, so the key read below stays unique.
                    strSQL = "LOCK TABLE linesandtubescaredrainstubes IN EXCLUSIVE MODE"
                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()
                    strSQL = "Select nvl(max(LDN_SLNO), 0)+1 from linesandtubescaredrainstubes "
                    cmd.CommandText = strSQL
                    ' The detail key uses the same max+1 scheme under its own table lock. For
                    ' example, max 7 gives 8, which is also the value this method returns.
                    FormSlno = cmd.ExecuteScalar()
                    strSQL = "INSERT INTO linesandtubescaredrainstubes (LCN_SLNO, LDN_SLNO, LDC_ACTIVITY, Ldc_PerformDoCode, LDC_DRAINTUBETYPE, " &
                     " LDC_DRAINTUBEASSESSINTACT, LDC_DRAINTUBEASSESSKINKED, LDC_DRAINTUBEASSESSOCCLUDED, LDC_DRAINTUBEASSESSDISLODGED, " &
                     " LDC_DRAINTUBEASSESSADEQUATE, LDC_DRAINTUBEASSESSNOTDRAINING, LDC_DRAINTUBEASSESSINCREASED, LDC_DRAINTUBEASSESSOSCILLATING, " &
                     " LDC_DRAINTUBEASSESSTIDALING, LDC_DRAINTUBEASSESSLEAKING, LDC_DRAINTUBEASSESSACCIREMVL, LDC_DRAINCOLORBLOODY, LDC_DRAINCOLORBLOODTINGED, " &
                     " LDC_GAUGESEROUS, LDC_GAUGESEROSAGUINOUS, LDC_GAUGESTRAWCOLOURED, LDC_GAUGECLEARFLUID, LDC_GAUGECLOUDY, LDC_GAUGEYELLOW, LDC_CAREFLUSHED, " &
                     " LDC_CARESECURED, LDC_CARECONTINUOUSDRAIN, LDC_CAREADHESIVECHANGED, LDC_CAREREMOVED, LDC_OTHERREMARKS, LDN_SLNOINSERTION, LDD_ENTDATE, " &
                     " LDD_EDTDATE, US_CODE, LDD_ACTIVITYDATE, LDC_PERFORMUSCODE, LDC_PERFORMEDBY) "
                    ' Placeholders are added in small groups just before their values, so that the
                    ' ? count and the parameter order can be checked group by group against the
                    ' column list.
                    strSQL = strSQL & " values (?, ?, ?,  ?, ?, "
                    cmd.Parameters.AddWithValue("?", If(LcnSlno, ""))
                    cmd.Parameters.AddWithValue("?", If(FormSlno, ""))
                    cmd.Parameters.AddWithValue("?", If(.Activity, ""))
                    ' The performer code goes to Ldc_PerformDoCode only when UserMode is "D", and
                    ' to LDC_PERFORMUSCODE only when it is "N". LDC_PERFORMEDBY records which one
                    ' applies. IIf returns Object, and the outer If replaces a Nothing code with
                    ' "".
                    cmd.Parameters.AddWithValue("?", If(IIf(.UserMode = "D", .InsertedDoCode, ""), ""))
                    cmd.Parameters.AddWithValue("?", If(.TubeDrainType, ""))
                    strSQL = strSQL & " ?, ?, ?, ?, ?, "
                    cmd.Parameters.AddWithValue("?", If(.IntactPatent, ""))
                    cmd.Parameters.AddWithValue("?", If(.Kinked, ""))
                    cmd.Parameters.AddWithValue("?", If(.Occluded, ""))
                    cmd.Parameters.AddWithValue("?", If(.Dislodged, ""))
                    cmd.Parameters.AddWithValue("?", If(.DrainingAdequate, ""))
                    strSQL = strSQL & " ?, ?, ?, ?, ?, "
                    cmd.Parameters.AddWithValue("?", If(.NotDraining, ""))
                    cmd.Parameters.AddWithValue("?", If(.IncreasedDrain, ""))
                    cmd.Parameters.AddWithValue("?", If(.Oscillating, ""))
                    cmd.Parameters.AddWithValue("?", If(.Tidaling, ""))
                    cmd.Parameters.AddWithValue("?", If(.Leaking, ""))
                    strSQL = strSQL & " ?, ?, ?, ?, "
                    cmd.Parameters.AddWithValue("?", If(.AccidentalRemoval, ""))
                    cmd.Parameters.AddWithValue("?", If(.Color_Bloody, ""))
                    cmd.Parameters.AddWithValue("?", If(.Color_BloodTinged, ""))
                    cmd.Parameters.AddWithValue("?", If(.Gauge_Serous, ""))
                    strSQL = strSQL & " ?, ?, ?, "
                    cmd.Parameters.AddWithValue("?", If(.Gauge_Serosaguinous, ""))
                    cmd.Parameters.AddWithValue("?", If(.Gauge_StrawColoured, ""))
                    cmd.Parameters.AddWithValue("?", If(.Gauge_ClearFluid, ""))
                    strSQL = strSQL & " ?, ?, ?, ?, ?, "
                    cmd.Parameters.AddWithValue("?", If(.Gauge_Cloudy, ""))
                    cmd.Parameters.AddWithValue("?", If(.Gauge_Yellow, ""))
                    cmd.Parameters.AddWithValue("?", If(.Flushed, ""))
                    cmd.Parameters.AddWithValue("?", If(.Secured, ""))
                    cmd.Parameters.AddWithValue("?", If(.ContinuousDrainage, ""))
                    ' The entry date and edit date both come from the database clock through
                    ' sysdate, so they use no parameters.
                    strSQL = strSQL & " ?, ?, ?, ?, sysdate, sysdate,"
                    cmd.Parameters.AddWithValue("?", If(.AdhesiveChanged, ""))
                    cmd.Parameters.AddWithValue("?", If(.Removed, ""))
                    cmd.Parameters.AddWithValue("?", If(.Other, ""))
                    ' LDN_SLNOINSERTION gets SlnoInsertion for every activity except "A".
                    ' LoadHistory_DrainsTubes numbers rows within groups of this value.
                    cmd.Parameters.AddWithValue("?", If(IIf(.Activity <> "A", .SlnoInsertion, ""), ""))
                    strSQL = strSQL & " ?, "
                    cmd.Parameters.AddWithValue("?", If(.UsCode, ""))
                    ' The activity date is written into the SQL as a literal. For example, a time
                    ' of 14:07:09 is formatted as "02:07:09 PM", which the Oracle mask hh:mi:ss AM
                    ' reads back. Invariant culture keeps the "/" separator and the AM/PM
                    ' designators fixed whatever the server's locale.
                    If (.DateRqd = "Y") Then
                        strSQL = strSQL & " TO_DATE('" & .ActivityDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss AM') "

                    Else
                        ' When DateRqd is not "Y", a new row gets a NULL activity date.
                        ' LoadHistory_DrainsTubes filters on that date, so such a row does not
                        ' appear in the history.
                        strSQL = strSQL & " null "
                    End If
                    ' The date literal or null uses no parameter, so these two ? marks come
                    ' straight after US_CODE, in the order performer code and then UserMode.
                    strSQL = strSQL & " , ?, ?) "
                    cmd.Parameters.AddWithValue("?", If(IIf(.UserMode = "N", .InsertedDoCode, ""), ""))
                    cmd.Parameters.AddWithValue("?", If(.UserMode, ""))
                Else
                    ' The update path also refreshes the header's edit date, so the header shows
                    ' when any of its details last changed.
                    strSQL = "UPDATE LinesandTubesCare SET LCD_EDTDATE= sysdate where Lcn_slno=? "
                    cmd.Parameters.AddWithValue("?", If(LcnSlno, ""))
                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                    ' The update rewrites the performer and every assessment, colour, gauge and
                    ' care column. It leaves LDC_ACTIVITY, LDN_SLNOINSERTION and LDD_ENTDATE
                    ' unchanged.
                    strSQL = " UPDATE linesandtubescaredrainstubes SET Ldc_PerformDoCode = ?, "
                    cmd.Parameters.AddWithValue("?", If(IIf(.UserMode = "D", .InsertedDoCode, ""), ""))
                    strSQL = strSQL & " LDC_DRAINTUBETYPE = ?, "
                    cmd.Parameters.AddWithValue("?", If(.TubeDrainType, ""))
                    strSQL = strSQL & " LDC_DRAINTUBEASSESSINTACT = ?, LDC_DRAINTUBEASSESSKINKED = ?, "
                    cmd.Parameters.AddWithValue("?", If(.IntactPatent, ""))
                    cmd.Parameters.AddWithValue("?", If(.Kinked, ""))
                    strSQL = strSQL & " LDC_DRAINTUBEASSESSOCCLUDED = ?, LDC_DRAINTUBEASSESSDISLODGED = ?, "
                    cmd.Parameters.AddWithValue("?", If(.Occluded, ""))
                    cmd.Parameters.AddWithValue("?", If(.Dislodged, ""))
                    strSQL = strSQL & " LDC_DRAINTUBEASSESSADEQUATE = ?, LDC_DRAINTUBEASSESSNOTDRAINING = ?, "
                    cmd.Parameters.AddWithValue("?", If(.DrainingAdequate, ""))
                    cmd.Parameters.AddWithValue("?", If(.NotDraining, ""))
                    strSQL = strSQL & " LDC_DRAINTUBEASSESSINCREASED = ?, LDC_DRAINTUBEASSESSOSCILLATING = ?, "
                    cmd.Parameters.AddWithValue("?", If(.IncreasedDrain, ""))
                    cmd.Parameters.AddWithValue("?", If(.Oscillating, ""))
                    strSQL = strSQL & " LDC_DRAINTUBEASSESSTIDALING = ?, LDC_DRAINTUBEASSESSLEAKING = ?, "
                    cmd.Parameters.AddWithValue("?", If(.Tidaling, ""))
                    cmd.Parameters.AddWithValue("?", If(.Leaking, ""))
                    strSQL = strSQL & " LDC_DRAINTUBEASSESSACCIREMVL = ?, LDC_DRAINCOLORBLOODY = ?, "
                    cmd.Parameters.AddWithValue("?", If(.AccidentalRemoval, ""))
                    cmd.Parameters.AddWithValue("?", If(.Color_Bloody, ""))
                    strSQL = strSQL & " LDC_DRAINCOLORBLOODTINGED = ?, LDC_GAUGESEROUS = ?, "
                    cmd.Parameters.AddWithValue("?", If(.Color_BloodTinged, ""))
                    cmd.Parameters.AddWithValue("?", If(.Gauge_Serous, ""))
                    strSQL = strSQL & " LDC_GAUGESEROSAGUINOUS = ?, LDC_GAUGESTRAWCOLOURED = ?, "
                    cmd.Parameters.AddWithValue("?", If(.Gauge_Serosaguinous, ""))
                    cmd.Parameters.AddWithValue("?", If(.Gauge_StrawColoured, ""))
                    strSQL = strSQL & " LDC_GAUGECLEARFLUID = ?, LDC_GAUGECLOUDY = ?, LDC_GAUGEYELLOW = ?, "
                    cmd.Parameters.AddWithValue("?", If(.Gauge_ClearFluid, ""))
                    cmd.Parameters.AddWithValue("?", If(.Gauge_Cloudy, ""))
                    cmd.Parameters.AddWithValue("?", If(.Gauge_Yellow, ""))
                    strSQL = strSQL & " LDC_CAREFLUSHED = ?, LDC_CARESECURED = ?, LDC_CARECONTINUOUSDRAIN = ?, "
                    cmd.Parameters.AddWithValue("?", If(.Flushed, ""))
                    cmd.Parameters.AddWithValue("?", If(.Secured, ""))
                    cmd.Parameters.AddWithValue("?", If(.ContinuousDrainage, ""))
                    strSQL = strSQL & " LDC_CAREADHESIVECHANGED = ?, LDC_CAREREMOVED = ?, LDC_OTHERREMARKS = ?, "
                    cmd.Parameters.AddWithValue("?", If(.AdhesiveChanged, ""))
                    cmd.Parameters.AddWithValue("?", If(.Removed, ""))
                    cmd.Parameters.AddWithValue("?", If(.Other, ""))
                    strSQL = strSQL & " LDD_EDTDATE = sysdate, US_CODE = ? "
                    cmd.Parameters.AddWithValue("?", If(.UsCode, ""))
                    ' Unlike the insert, an update without DateRqd = "Y" leaves the stored
                    ' activity date as it is instead of clearing it.
                    If (.DateRqd = "Y") Then
                        strSQL = strSQL & " , LDD_ACTIVITYDATE = "
                        strSQL = strSQL & " TO_DATE('" & .ActivityDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss AM') "

                    End If

                    strSQL = strSQL & " , LDC_PERFORMUSCODE = ?, LDC_PERFORMEDBY =? "
                    cmd.Parameters.AddWithValue("?", If(IIf(.UserMode = "N", .InsertedDoCode, ""), ""))
                    cmd.Parameters.AddWithValue("?", If(.UserMode, ""))

                    ' The row must match both keys, so a detail key passed with the wrong header
                    ' key updates nothing.
                    strSQL = strSQL & " where LDN_SLNO=? and Lcn_slno=? "
                    cmd.Parameters.AddWithValue("?", If(FormSlno, ""))
                    cmd.Parameters.AddWithValue("?", If(LcnSlno, ""))
                End If
                ' This one execution runs whichever detail INSERT or UPDATE was built above. Its
                ' parameters are never cleared, because the command is disposed afterwards.
                cmd.CommandText = strSQL
                cmd.ExecuteNonQuery()
            End With
            ' Committing ends the transaction and releases both exclusive table locks taken
            ' earlier.
            Trans.Commit()
            conn.Close()
            Return FormSlno

        Catch ex As Exception
            ' Rollback undoes any header or detail write already made and releases the locks. The
            ' empty string returned lets callers tell a failure apart from a real key.
            If Trans IsNot Nothing Then Trans.Rollback()
            app.SaveTextToFile("LinesAndTubesCareDAL ; Method Name : " & MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source)
            Return ""
        Finally
            ' Disposal runs on both the success path and the error path. Disposing the connection
            ' also closes it if an exception left it open.
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

#End Region

#Region "Save Form"

    ''' <summary>
    ''' Returns the drain and tube history for one patient, IP number and DoCode, ordered by header
    ''' key and then detail key. The date filter compares only the day of LDD_ACTIVITYDATE, so rows
    ''' with a NULL activity date never match. Returns Nothing on any error, so callers must check
    ''' for it separately from an empty table.
    ''' </summary>
    Public Function LoadHistory_DrainsTubes(ByVal PtNo As String, ByVal IPNo As String, ByVal DoCode As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim strSql As String = ""
        Dim AppSet As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Try
            conn.ConnectionString = AppSet.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            ' slno counts rows within each LDN_SLNOINSERTION value in detail-key order. For
            ' example, detail rows 7, 9 and 12 that all point to insertion 5 get slno 1, 2 and 3.
            ' Rows with a NULL value form their own group.
            strSql = " select * from (SELECT case when LDN_SLNOINSERTION is null then ROW_NUMBER() OVER ( PARTITION BY LDN_SLNOINSERTION ORDER BY LDN_SLNO) "
            strSql = strSql & " else ROW_NUMBER() OVER (PARTITION BY LDN_SLNOINSERTION ORDER BY LDN_SLNO ) end slno, LCN_SLNO, LDN_SLNO FormSlno, Activity, '' Site, "
            strSql = strSql + " Type, LDD_ACTIVITYDATE ActivityDate, usc_name from( "
            ' decode maps the stored letters to labels. Any letter not listed becomes NULL in the
            ' Activity column.
            strSql = strSql + " select LinesandTubesCare.LCN_SLNO, LDN_SLNO, decode(LDC_ACTIVITY, 'A', 'Assisted for Insertion', 'M', 'Monitoring', 'R', 'Removal', "
            strSql = strSql + " 'D', 'Discontinued', 'I', 'Insertion') Activity, "
            ' to_char returns the activity date as text in dd/MM/yyyy hh:mi:ss am form, so
            ' ActivityDate arrives in the DataTable as a string, not a date.
            strSql = strSql + " LDC_DRAINTUBETYPE Type, to_char(LDD_ACTIVITYDATE, 'dd/MM/yyyy hh:mi:ss am') LDD_ACTIVITYDATE, USC_REALNAME usc_name, LDN_SLNOINSERTION "
            ' These are inner joins, so a detail row whose US_CODE has no matching users row is
            ' left out of the history.
            strSql = strSql + " from LinesandTubesCare, linesandtubescaredrainstubes, users where users.us_code=linesandtubescaredrainstubes.us_code and "
            strSql = strSql & " LinesandTubesCare.LCN_SLNO = linesandtubescaredrainstubes.LCN_SLNO and pt_no= ? and ip_no =? "
            cmd.Parameters.AddWithValue("?", If(PtNo, ""))
            cmd.Parameters.AddWithValue("?", If(IPNo, ""))
            strSql = strSql & " and LinesandTubesCare.do_code= ? and trunc(LDD_ACTIVITYDATE) between "
            cmd.Parameters.AddWithValue("?", If(DoCode, ""))
            ' Only the day part of each bound is sent, and the column is truncated with trunc.
            ' Both FromDate and ToDate therefore include their whole day.
            strSql = strSql + " TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') and  "
            strSql = strSql + " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') order by LCN_SLNO, LDN_SLNO) "
            strSql = strSql & " ) order by lcn_slno, FORMSLNO "
            cmd.CommandText = strSql
            Using drd As OleDbDataReader = cmd.ExecuteReader
                ' DataTable.Load reads the whole result set before the reader is closed, so the
                ' table stays usable after the connection is disposed.
                dt.Load(drd)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            AppSet.SaveTextToFile("LoadHistory_DrainsTubes :" + ex.Message)
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region

#Region "Get Form"
    ''' <summary>
    ''' When Preview is "Y", SerialNo is treated as a header key and all of that header's detail
    ''' rows are returned in detail-key order. Otherwise SerialNo is matched against the detail key
    ''' LDN_SLNO. Returns Nothing on error.
    ''' </summary>
    Public Function GetDrainsTubes(ByVal SerialNo As String, Optional ByVal Preview As String = "") As DataTable
        Dim strSql As String = ""
        Dim AppSet As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Try
            conn.ConnectionString = AppSet.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            strSql = " select LinesandTubesCare.Lcn_Slno, LDN_SLNO, LDC_ACTIVITY, LDC_PERFORMDOCODE, LDC_DRAINTUBETYPE, LDC_DRAINTUBEASSESSINTACT, "
            strSql = strSql & " LDC_DRAINTUBEASSESSKINKED, LDC_DRAINTUBEASSESSOCCLUDED, LDC_DRAINTUBEASSESSDISLODGED, LDC_DRAINTUBEASSESSADEQUATE, "
            strSql = strSql & " LDC_DRAINTUBEASSESSNOTDRAINING, LDC_DRAINTUBEASSESSINCREASED, LDC_DRAINTUBEASSESSOSCILLATING, LDC_DRAINTUBEASSESSTIDALING, "
            strSql = strSql & " LDC_DRAINTUBEASSESSLEAKING, LDC_DRAINTUBEASSESSACCIREMVL, LDC_DRAINCOLORBLOODY, LDC_DRAINCOLORBLOODTINGED, LDC_GAUGESEROUS, "
            strSql = strSql & " LDC_GAUGESEROSAGUINOUS, LDC_GAUGESTRAWCOLOURED, LDC_GAUGECLEARFLUID, LDC_GAUGECLOUDY, LDC_GAUGEYELLOW, LDC_CAREFLUSHED, LDC_CARESECURED, "
            strSql = strSql & " LDC_CARECONTINUOUSDRAIN, LDC_CAREADHESIVECHANGED, LDC_CAREREMOVED, LDC_OTHERREMARKS, doc_name, "
            strSql = strSql & " to_char(LDD_ENTDATE, 'dd/MM/yyyy hh:mi:ss am') LDD_ENTDATE, decode(LDC_ACTIVITY, 'A', 'Assisted for Insertion', 'M', 'Monitoring', "
            strSql = strSql & " 'R', 'Removal', 'D', 'Discontinued', 'I', 'Insertion') Activity, to_char(LDD_ACTIVITYDATE, 'dd/MM/yyyy hh:mi:ss am') LDD_ACTIVITYDATE, "
            ' A row saved with no performer flag reads back as "D", the same value the save uses
            ' for a doctor performer.
            strSql = strSql & " LDC_PERFORMUSCODE, NVL(LDC_PERFORMEDBY, 'D') LDC_PERFORMEDBY, NR_NAME "
            ' The (+) outer joins keep detail rows whose performer is not found. Doctor is joined
            ' on Ldc_PerformDoCode and Nurse on LDC_PERFORMUSCODE, matching where the save puts
            ' each kind of performer code.
            strSql = strSql & " from linesandtubescaredrainstubes, LinesandTubesCare, doctor, Nurse where doctor.do_code(+) = LDC_PERFORMDOCODE "
            strSql = strSql & " and LinesandTubesCare.Lcn_Slno = linesandtubescaredrainstubes.Lcn_Slno and NR_SLNO(+) = LDC_PERFORMUSCODE AND "
            If Preview = "Y" Then
                strSql = strSql & " LinesandTubesCare.Lcn_Slno = ? "
                strSql = strSql & " order by ldn_slno "
            Else
                strSql = strSql & " LDN_SLNO = ? "
            End If
            ' Each branch above ends with exactly one ? mark, so one bound value serves either
            ' kind of key.
            cmd.Parameters.AddWithValue("?", If(SerialNo, ""))
            cmd.CommandText = strSql
            Using drd As OleDbDataReader = cmd.ExecuteReader
                dt.Load(drd)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            AppSet.SaveTextToFile("GetDrainsTubes :" + ex.Message)
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the active activities for a form, matched case-insensitively on ltc_MainDesc and
    ''' sorted by lan_order. ActivityId gives the same one-letter codes that SaveDrainsTubes stores
    ''' and the other queries decode. An activity name not in the decode list gets a NULL
    ''' ActivityId. A Nothing FormName makes ToUpper throw, which is caught, so the method returns
    ''' Nothing.
    ''' </summary>
    Public Function GetActivity(ByVal FormName As String) As DataTable
        Dim strSql As String = ""
        Dim AppSet As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Try
            conn.ConnectionString = AppSet.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            strSql = " select distinct initcap(Lac_Activity) Activity, decode(upper(Lac_Activity), 'INSERTION', 'I', 'ASSISTED FOR INSERTION', 'A', 'MONITORING', 'M', "
            strSql = strSql & " 'DISCONTINUED', 'D', 'REMOVAL', 'R') ActivityId, lan_order from LinesandTubesCareActivity where upper(ltc_MainDesc)=? "
            cmd.Parameters.AddWithValue("?", FormName.ToUpper())
            ' nvl treats a NULL status as "N", so only rows explicitly marked "Y" are listed.
            strSql = strSql & " and nvl(Lac_status,'N')='Y' order by lan_order"
            cmd.CommandText = strSql
            Using drd As OleDbDataReader = cmd.ExecuteReader
                dt.Load(drd)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            AppSet.SaveTextToFile("GetActivity :" + ex.Message)
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region

End Class
