' Reads and writes line-care records for central venous and arterial lines in an Oracle database
' over OLE DB, one partial part of LinesAndTubesCareDAL. Each method opens its own connection from
' AppSettings.GetConnectionString, runs SQL whose "?" placeholders are bound in the order the
' parameters are added, and disposes the command and connection in Finally. LinesandTubesCare is
' the parent row keyed by LCN_SLNO, and each line-type table keys its entries by its own serial
' under that parent. On any exception the methods log the message through AppSet.SaveTextToFile
' and return Nothing (reads) or "" (the save) instead of throwing.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization

Partial Public Class LinesAndTubesCareDAL

    ''' <summary>
    ''' Returns one row per central venous entry for a patient, admission and doctor whose activity
    ''' falls on any calendar day from FromDate to ToDate inclusive, with readable activity, site
    ''' and user name; returns Nothing if anything fails.
    ''' </summary>
    Public Function LoadHistory_CentralVenousLines(ByVal PtNo As String, ByVal IPNo As String, ByVal DoCode As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim OraSql As String = ""
        Dim AppSet As AppSettings = New AppSettings
        Dim dbConnection As OleDbConnection = New OleDbConnection
        Dim dbCommand As OleDbCommand = New OleDbCommand
        Dim dtData As DataTable = New DataTable

        Try

            dbConnection.ConnectionString = AppSet.GetConnectionString
            dbConnection.Open()

            dbCommand.Connection = dbConnection
            ' slno numbers entries within each LVN_SLNOINSERTION group by ascending LVN_SLNO, so
            ' entries 7 and 9 linked to insertion 5 get slno 1 and 2; both CASE branches compute
            ' the same thing, and rows with a null link all share one partition.
            OraSql = " select * from (SELECT case when LVN_SLNOINSERTION is null then ROW_NUMBER() OVER ( PARTITION BY LVN_SLNOINSERTION ORDER BY LVN_SLNO) "
            OraSql = OraSql & " else ROW_NUMBER() OVER (PARTITION BY LVN_SLNOINSERTION ORDER BY LVN_SLNO ) end slno, LCN_SLNO, LVN_SLNO FormSlno, Activity, "
            ' Site arrives from the inner query with a trailing ", " after the last flagged site,
            ' which rtrim strips; Type is always an empty column.
            OraSql = OraSql & " rtrim(Site, ', ') Site, '' Type, LVD_ACTIVITYDATE ActivityDate, usc_name from( "
            OraSql = OraSql & " select LinesandTubesCare.LCN_SLNO, LVN_SLNO, decode(LVC_ACTIVITY, 'A', 'Assisted for Insertion', 'M', 'Monitoring', 'R', 'Removal', "
            OraSql = OraSql & " 'D', 'Discontinued', 'I', 'Insertion') "
            ' Each site flag that is 'Y' adds its label, so Subclavian and Femoral set gives
            ' 'Subclavian, Femoral, ' which the outer rtrim turns into 'Subclavian, Femoral'; with
            ' no flag set Oracle concatenates nulls to null.
            OraSql = OraSql & " Activity, (case when nvl(LVC_SITESUBCLAVIAN, 'N')='Y' then 'Subclavian, ' end ||''|| case when nvl(LVC_SITEINTERNALJUGULAR, 'N')='Y' then "
            OraSql = OraSql & " 'Internal jugular, ' end||''|| case when nvl(LVC_SITEFEMORAL, 'N')='Y' then 'Femoral, ' end||''|| case when nvl(LVC_SITEBRACHIAL, 'N')='Y' "
            OraSql = OraSql & " then 'Brachial, ' end||''|| case when nvl(LVC_SITEUMBILICUS, 'N')='Y' then 'Umblicus' end)Site, "
            ' The activity date leaves the query as formatted text, not a date, so ActivityDate in
            ' the DataTable is a string.
            OraSql = OraSql & " to_char(LVD_ACTIVITYDATE, 'dd/MM/yyyy hh:mi:ss am') LVD_ACTIVITYDATE, USC_REALNAME usc_name, LVN_SLNOINSERTION "
            OraSql = OraSql & " from LinesandTubesCare, LinesandTubesCareCentralVenous, users where users.us_code=LinesandTubesCareCentralVenous.us_code and "
            ' The three "?" placeholders are bound by position, in the order pt_no, ip_no,
            ' do_code, matching the AddWithValue calls below.
            OraSql = OraSql & " LinesandTubesCare.LCN_SLNO = LinesandTubesCareCentralVenous.LCN_SLNO and pt_no= ? and ip_no = ? "
            ' trunc drops the time part so the range compares whole days; the two bounds are
            ' written into the SQL as invariant dd/MM/yyyy text rather than bound as parameters.
            OraSql = OraSql & " and LinesandTubesCare.do_code= ? and trunc(LVD_ACTIVITYDATE) between "
            OraSql = OraSql & " TO_DATE('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') and  "
            OraSql = OraSql & " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') order by LCN_SLNO, LVN_SLNO) "
            ' Final ordering groups rows by parent record and then by entry serial, regardless of
            ' the inner ORDER BY.
            OraSql = OraSql & " ) order by lcn_slno, FORMSLNO "

            dbCommand.CommandText = OraSql
            ' A Nothing argument is bound as an empty string, which Oracle treats as null, so that
            ' filter then matches no row.
            dbCommand.Parameters.AddWithValue("?", If(PtNo, ""))
            dbCommand.Parameters.AddWithValue("?", If(IPNo, ""))
            dbCommand.Parameters.AddWithValue("?", If(DoCode, ""))

            Using dbDr As OleDbDataReader = dbCommand.ExecuteReader
                dtData.Load(dbDr)
            End Using
            dbConnection.Close()
            Return dtData

        Catch ex As Exception
            ' Errors are swallowed after logging; callers must check for Nothing rather than an
            ' empty table.
            AppSet.SaveTextToFile("LoadHistory_CentralVenousLines :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            ' Runs on both paths, so the connection is released even when Close was skipped by an
            ' exception.
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads every stored column of central venous entries plus decoded activity, formatted dates
    ''' and the performing doctor's and nurse's names; Preview chooses whether SerialNo is a parent
    ''' LCN_SLNO or a single LVN_SLNO.
    ''' </summary>
    Public Function GetCentralVenousLines(ByVal SerialNo As String, Optional ByVal Preview As String = "") As DataTable
        Dim OraSql As String = ""
        Dim AppSet As AppSettings = New AppSettings
        Dim dbConnection As OleDbConnection = New OleDbConnection
        Dim dbCommand As OleDbCommand = New OleDbCommand
        Dim dtData As DataTable = New DataTable
        Try
            dbConnection.ConnectionString = AppSet.GetConnectionString
            dbConnection.Open()

            dbCommand.Connection = dbConnection

            OraSql = " select LinesandTubesCare.Lcn_Slno, LVN_SLNO, LVC_ACTIVITY, LVC_PERFORMDOCODE, LVC_BUNDLECOMPLHANDWASH, LVC_BUNDLECOMPLAPPRPPE, "
            OraSql = OraSql & " LVC_BUNDLECOMPLSKINPREP, LVC_BUNDLECOMPLWIDEDRAP, LVC_BUNDLECOMPLALLERGSKINPREP, LVC_LINETYPESINGLE, LVC_LINETYPEDOUBLE, LVC_LINETYPETRIPPLE, "
            OraSql = OraSql & " LVC_LINETYPECATHPORT, LVC_LINETYPEPICCLINE, LVC_LINETYPEHICKMANCATH, LVC_LINETYPEUMBLICALVENOUSCATH, LVC_LINETYPEDLDSTRAIGHTCATH, "
            OraSql = OraSql & " LVC_LINETYPEDLDCURVEDCATH, LVC_CATHETERSIZE, LVC_LATERALLYLEFT, LVC_LATERALLYRIGHT, LVC_LATERALLYUMBLICAL, LVC_SITESUBCLAVIAN, "
            OraSql = OraSql & " LVC_SITEINTERNALJUGULAR, LVC_SITEFEMORAL, LVC_SITEBRACHIAL, LVC_SITEUMBILICUS, LVC_INSERTIONINDICATION, LVC_SITEASSESSNORMAL, "
            OraSql = OraSql & " LVC_SITEASSESSREDNESS, LVC_SITEASSESSLEAKING, LVC_SITEASSESSOOZING, LVC_SITEASSESSBACKFLOWABSENCE, LVC_SITEASSESSDRESSINGDRY, "
            OraSql = OraSql & " LVC_SITEASSESSSWELLING, LVC_SITEASSESSPARTIALLYOUT, LVC_SITEASSESSKINKED, LVC_SITEASSESSACCIDENTALREMVL, LVC_SITECARELINESECURED, "
            OraSql = OraSql & " LVC_SITECARESITECLEANED, LVC_SITECARETRANSPDRESSAPLLIED, LVC_SITECAREPRESSUREBAGIVFLUID, LVC_SITECAREDRESSINGCHANGED, LVC_SITECARELINEREMOVED, "
            OraSql = OraSql & " LVC_SITECAREHEMOSTASISACHIEVED, LVC_SITECAREDRESSINGAPPLIED, LVC_SITECAREBIOPETCHAPPLIED, LVC_OTHERREMARKS, doc_name, "
            OraSql = OraSql & " to_char(LVD_ENTDATE, 'dd/MM/yyyy hh:mi:ss am') LVD_ENTDATE, decode(LVC_ACTIVITY, 'A', 'Assisted for Insertion', 'M', 'Monitoring', "
            OraSql = OraSql & " 'R', 'Removal', 'D', 'Discontinued', 'I', 'Insertion') Activity, to_char(LVD_ACTIVITYDATE, 'dd/MM/yyyy hh:mi:ss am') LVD_ACTIVITYDATE, "
            ' A null performed-by value is reported as 'D', so older rows read as performed by a
            ' doctor.
            OraSql = OraSql & " LVC_PERFORMUSCODE, NVL(LVC_PERFORMEDBY, 'D') LVC_PERFORMEDBY, NR_NAME "
            ' The (+) outer joins keep the entry even when no doctor or nurse row matches, leaving
            ' doc_name or NR_NAME null.
            OraSql = OraSql & " from LinesandTubesCareCentralVenous, LinesandTubesCare, doctor, NURSE where doctor.do_code(+) = LVC_PERFORMDOCODE "
            OraSql = OraSql & " and LinesandTubesCare.Lcn_Slno = LinesandTubesCareCentralVenous.Lcn_Slno and NR_SLNO(+) = LVC_PERFORMUSCODE and "
            ' Only the exact string "Y" selects all entries under a parent, ordered by entry
            ' serial; any other value, including the default "", selects the one entry whose
            ' LVN_SLNO matches.
            If Preview = "Y" Then
                OraSql = OraSql & " LinesandTubesCare.Lcn_Slno = ? "
                OraSql = OraSql & " order by lVn_slno "
            Else
                OraSql = OraSql & " LVN_SLNO = ? "
            End If
            dbCommand.CommandText = OraSql
            ' The same single parameter feeds whichever filter was appended above.
            dbCommand.Parameters.AddWithValue("?", If(SerialNo, ""))
            Using dbDr As OleDbDataReader = dbCommand.ExecuteReader
                dtData.Load(dbDr)
            End Using
            dbConnection.Close()
            Return dtData
        Catch ex As Exception
            AppSet.SaveTextToFile("GetPeripheralLines :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves one arterial line entry inside a single transaction, creating the parent
    ''' LinesandTubesCare row when needed, and returns the entry's LAN_SLNO (new or given) or "" on
    ''' failure.
    ''' </summary>
    Public Function SaveArterialLine(ByVal _ArterialLineDto As ArterialLineDto, ByVal FormSlno As String, ByVal LcnSlno As String, ByVal FormName As String) As String
        Dim AppSet As AppSettings = New AppSettings
        Dim dbCommand As OleDbCommand = New OleDbCommand
        Dim dbConnection As OleDbConnection = New OleDbConnection
        Dim OraSql As String = ""
        Dim dbTran As OleDbTransaction = Nothing

        Try
            dbConnection.ConnectionString = AppSet.GetConnectionString
            dbConnection.Open()

            dbCommand.Connection = dbConnection
            ' Every statement below runs on this transaction, so a failure at any step rolls back
            ' the parent insert and the entry together.
            dbTran = dbConnection.BeginTransaction
            dbCommand.Transaction = dbTran
            With _ArterialLineDto

                ' A new parent is created only for activity "A" with no parent serial; every other
                ' call expects LcnSlno to name an existing parent. In VB a Nothing string also
                ' compares equal to "".
                If .Activity = "A" And LcnSlno = "" Then
                    OraSql = "Select nvl(max(LCN_SLNO), 0)+1 from LinesandTubesCare "
                    ' The exclusive table lock is held until commit or rollback, so two saves
                    ' cannot read the same max+1 serial.
                    dbCommand.CommandText = "LOCK TABLE LinesandTubesCare IN EXCLUSIVE MODE"
                    dbCommand.ExecuteNonQuery()
                    dbCommand.CommandText = OraSql
                    ' The scalar result is converted to a string and later concatenated into the
                    ' INSERT text and bound for the entry's LCN_SLNO.
                    LcnSlno = dbCommand.ExecuteScalar

                    ' LTC_MAINDESC receives FormName; both timestamps come from the database
                    ' clock.
                    OraSql = "INSERT INTO LinesandTubesCare (LCN_SLNO, PT_NO, IP_NO, DO_CODE, BD_CODE, TH_CODE, LCD_ENTDATE, LCD_EDTDATE, US_CODE, LTC_MAINDESC) values "
                    OraSql = OraSql & "(" & LcnSlno & ", ?, ?, ?, ?, ?, sysdate, sysdate, "
                    OraSql = OraSql & " ?, ?) "
                    dbCommand.Parameters.Clear()
                    dbCommand.Parameters.AddWithValue("?", If(.PatNo, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.IpNo, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.DoCode, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.BedCode, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.ThCode, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.UsCode, ""))
                    dbCommand.Parameters.AddWithValue("?", If(FormName, ""))
                    dbCommand.CommandText = OraSql
                    dbCommand.ExecuteNonQuery()

                Else
                    ' Existing parents only have their edit timestamp refreshed here.
                    OraSql = "UPDATE LinesandTubesCare SET LCD_EDTDATE= sysdate where Lcn_slno= ? "
                    dbCommand.Parameters.Clear()
                    dbCommand.Parameters.AddWithValue("?", If(LcnSlno, ""))
                    dbCommand.CommandText = OraSql
                    dbCommand.ExecuteNonQuery()
                End If

                ' An empty FormSlno means a new arterial entry; a non-empty one means update that
                ' entry under LcnSlno.
                If FormSlno = "" Then
                    OraSql = "Select nvl(max(LAN_SLNO), 0)+1 from LinesandTubesCareArterialLine "
                    dbCommand.Parameters.Clear()
                    ' Same lock-then-max+1 scheme as the parent serial, applied to LAN_SLNO.
                    dbCommand.CommandText = "LOCK TABLE LinesandTubesCareArterialLine IN EXCLUSIVE MODE"
                    dbCommand.ExecuteNonQuery()
                    dbCommand.CommandText = OraSql
                    FormSlno = dbCommand.ExecuteScalar

                    OraSql = "INSERT INTO LinesandTubesCareArterialLine (LCN_SLNO, LAN_SLNO, LAC_ACTIVITY, Lac_PerformDoCode, LAC_LINETYPE, "
                    OraSql = OraSql & " LAC_LATERALITYLEFT, LAC_LATERALITYRIGHT, LAC_LATERALITYUMBILICAL, LAC_SITERADIAL, LAC_SITEFEMORAL, LAC_SITEUMBILICUS, LAC_SITEBRACHIAL, "
                    OraSql = OraSql & " LAC_SITEDORSALISPEDIS, LAC_INSERTIONINDICATION, LAC_SITEASSESSNORMAL, LAC_SITEASSESSREDNESS, LAC_SITEASSESSLEAKING, "
                    OraSql = OraSql & " LAC_SITEASSESSOOZING, LAC_SITEASSESSBACKFLOWABSENCE, LAC_SITEASSESSDRYINTACTDRESS, LAC_SITEASSESSSWELLING, LAC_SITEASSESSPARTIALLYOUT, "
                    OraSql = OraSql & " LAC_SITEASSESSKINKED, LAC_SITEASSESSACCIDENLREMOVAL, LAC_SITECARELINESECURED, LAC_SITECARESITECLEANED, LAC_SITECARETRANSPDRESSAPPLIED, "
                    OraSql = OraSql & " LAC_SITECAREINTERMITTENTFLUSH, LAC_SITECAREPRESSUREBAGIVFLUID, LAC_SITECAREDRESSINGCHANGED, LAC_SITECARELINEREMOVED, "
                    OraSql = OraSql & " LAC_SITECAREHEMOSTASISACHIEVED, LAC_SITECAREDRESSINGAPPLIED, LAC_OTHERREMARKS, LAN_SLNOINSERTION, LAD_ENTDATE, LAD_EDTDATE, US_CODE, "
                    ' Placeholder text and AddWithValue calls are appended in lockstep because OLE
                    ' DB binds "?" strictly by position; adding a column means adding both in the
                    ' same spot.
                    OraSql = OraSql & " LAD_ACTIVITYDATE, LAC_PERFORMUSCODE, LAC_PERFORMEDBY) values (?, " & FormSlno & ", ?,  "
                    dbCommand.Parameters.AddWithValue("?", If(LcnSlno, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.Activity, ""))
                    OraSql = OraSql & " ?, ?, "
                    ' With UserMode "D" the performer code is stored as a doctor code here and the
                    ' user-code column gets ""; with "N" the roles swap, mirroring the
                    ' doctor/nurse pair GetCentralVenousLines joins on.
                    dbCommand.Parameters.AddWithValue("?", If(IIf(.UserMode = "D", .InsertedDoCode, ""), ""))
                    dbCommand.Parameters.AddWithValue("?", If(.LineType, ""))
                    OraSql = OraSql & " ?, ?, ?, ?, ?, "
                    dbCommand.Parameters.AddWithValue("?", If(.LaterallyLeft, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.LaterallyRight, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.LaterallyUmbilical, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.SiteRadial, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.SiteFemoral, ""))
                    OraSql = OraSql & " ?, ?, ?, ?, "
                    dbCommand.Parameters.AddWithValue("?", If(.SiteUmbilicus, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.SiteBrachial, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.DorsalisPedis, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.InsertIndication, ""))
                    OraSql = OraSql & " ?, ?, ?, ?, "
                    dbCommand.Parameters.AddWithValue("?", If(.SiteAssesNormalCleanIntact, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.SiteAssesRedness, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.SiteAssesLeaking, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.SiteAssesOozing, ""))
                    OraSql = OraSql & " ?, ?, ?, ?,"
                    dbCommand.Parameters.AddWithValue("?", If(.SiteAssesBackFlowAbsent, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.SiteAssesDressingDryIntact, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.SiteAssesSwelling, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.SiteAssesPartialOut, ""))
                    OraSql = OraSql & " ?, ?, ?, ?, "
                    dbCommand.Parameters.AddWithValue("?", If(.SiteAssesKinked, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.SiteAssesAccidentalRemoval, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.LineSecured, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.SiteCleaned, ""))
                    OraSql = OraSql & " ?, ?, ?, ?, "
                    dbCommand.Parameters.AddWithValue("?", If(.TransparentDressing, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.IntermittentFlushing, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.PressureBagConnected, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.DressingChanged, ""))
                    OraSql = OraSql & " ?, ?, ?, ?, "
                    dbCommand.Parameters.AddWithValue("?", If(.LineRemoved, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.HemostasisAchieved, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.DressingApplied, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.Others, ""))
                    OraSql = OraSql & " ?, sysdate, sysdate, ?, "
                    ' Only non-"A" activities store the link to their insertion entry; an
                    ' assisted-insertion entry stores an empty value.
                    dbCommand.Parameters.AddWithValue("?", If(IIf(.Activity <> "A", .SlnoInsertion, ""), ""))
                    dbCommand.Parameters.AddWithValue("?", If(.UsCode, ""))

                    ' The activity date is written as 12-hour text with AM/PM, so 14:05:09 becomes
                    ' "02:05:09 PM" and 'hh:mi:ss AM' parses it back to 14:05:09; without DateRqd
                    ' "Y" the column is null.
                    If .DateRqd = "Y" Then
                        OraSql = OraSql & " TO_DATE('" & .ActivityDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss AM') "
                    Else
                        OraSql = OraSql & " null "
                    End If
                    OraSql = OraSql & " , ?, ? ) "
                    dbCommand.Parameters.AddWithValue("?", If(IIf(.UserMode = "N", .InsertedDoCode, ""), ""))
                    ' LAC_PERFORMEDBY stores the raw UserMode, recording which of the two
                    ' performer columns holds the code.
                    dbCommand.Parameters.AddWithValue("?", If(.UserMode, ""))

                Else
                    ' Refreshes the parent's edit time again on the update path; the first branch
                    ' has already done so unless a new parent was created.
                    OraSql = "UPDATE LinesandTubesCare SET LCD_EDTDATE= sysdate where Lcn_slno= ? "
                    dbCommand.Parameters.Clear()
                    dbCommand.Parameters.AddWithValue("?", If(LcnSlno, ""))
                    dbCommand.CommandText = OraSql
                    dbCommand.ExecuteNonQuery()

                    dbCommand.Parameters.Clear()
                    ' The update rewrites every form field but not LAC_ACTIVITY or
                    ' LAN_SLNOINSERTION, so an entry's activity and insertion link stay as first
                    ' saved.
                    OraSql = " UPDATE LinesandTubesCareArterialLine SET Lac_PerformDoCode = ?, "
                    dbCommand.Parameters.AddWithValue("?", If(IIf(.UserMode = "D", .InsertedDoCode, ""), ""))
                    OraSql = OraSql & " LAC_LINETYPE = ?, "
                    dbCommand.Parameters.AddWithValue("?", If(.LineType, ""))
                    OraSql = OraSql & " LAC_LATERALITYLEFT = ?, LAC_LATERALITYRIGHT = ?, "
                    dbCommand.Parameters.AddWithValue("?", If(.LaterallyLeft, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.LaterallyRight, ""))
                    OraSql = OraSql & " LAC_LATERALITYUMBILICAL = ?, LAC_SITERADIAL = ?, "
                    dbCommand.Parameters.AddWithValue("?", If(.LaterallyUmbilical, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.SiteRadial, ""))
                    OraSql = OraSql & " LAC_SITEFEMORAL = ?, LAC_SITEUMBILICUS = ?, LAC_SITEBRACHIAL = ?, "
                    dbCommand.Parameters.AddWithValue("?", If(.SiteFemoral, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.SiteUmbilicus, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.SiteBrachial, ""))
                    OraSql = OraSql & " LAC_SITEDORSALISPEDIS = ?, LAC_INSERTIONINDICATION = ?, "
                    dbCommand.Parameters.AddWithValue("?", If(.DorsalisPedis, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.InsertIndication, ""))
                    OraSql = OraSql & " LAC_SITEASSESSNORMAL = ?, LAC_SITEASSESSREDNESS = ?, "
                    dbCommand.Parameters.AddWithValue("?", If(.SiteAssesNormalCleanIntact, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.SiteAssesRedness, ""))
                    OraSql = OraSql & " LAC_SITEASSESSLEAKING = ?, LAC_SITEASSESSOOZING = ?, "
                    dbCommand.Parameters.AddWithValue("?", If(.SiteAssesLeaking, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.SiteAssesOozing, ""))
                    OraSql = OraSql & " LAC_SITEASSESSBACKFLOWABSENCE = ?, LAC_SITEASSESSDRYINTACTDRESS = ?,"
                    dbCommand.Parameters.AddWithValue("?", If(.SiteAssesBackFlowAbsent, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.SiteAssesDressingDryIntact, ""))
                    OraSql = OraSql & " LAC_SITEASSESSSWELLING = ?, LAC_SITEASSESSPARTIALLYOUT = ?, "
                    dbCommand.Parameters.AddWithValue("?", If(.SiteAssesSwelling, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.SiteAssesPartialOut, ""))
                    OraSql = OraSql & " LAC_SITEASSESSKINKED = ?, LAC_SITEASSESSACCIDENLREMOVAL = ?, "
                    dbCommand.Parameters.AddWithValue("?", If(.SiteAssesKinked, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.SiteAssesAccidentalRemoval, ""))
                    OraSql = OraSql & " LAC_SITECARELINESECURED = ?, LAC_SITECARESITECLEANED = ?, "
                    dbCommand.Parameters.AddWithValue("?", If(.LineSecured, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.SiteCleaned, ""))
                    OraSql = OraSql & " LAC_SITECARETRANSPDRESSAPPLIED = ?, LAC_SITECAREINTERMITTENTFLUSH = ?, "
                    dbCommand.Parameters.AddWithValue("?", If(.TransparentDressing, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.IntermittentFlushing, ""))
                    OraSql = OraSql & " LAC_SITECAREPRESSUREBAGIVFLUID = ?, LAC_SITECAREDRESSINGCHANGED = ?, "
                    dbCommand.Parameters.AddWithValue("?", If(.PressureBagConnected, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.DressingChanged, ""))
                    OraSql = OraSql & " LAC_SITECARELINEREMOVED = ?, LAC_SITECAREHEMOSTASISACHIEVED = ?, "
                    dbCommand.Parameters.AddWithValue("?", If(.LineRemoved, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.HemostasisAchieved, ""))
                    OraSql = OraSql & " LAC_SITECAREDRESSINGAPPLIED = ?, LAC_OTHERREMARKS= ?, LAD_EDTDATE= sysdate, "
                    dbCommand.Parameters.AddWithValue("?", If(.DressingApplied, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.Others, ""))
                    OraSql = OraSql & " US_CODE = ? "
                    dbCommand.Parameters.AddWithValue("?", If(.UsCode, ""))

                    ' When DateRqd is not "Y" the stored activity date is left unchanged rather
                    ' than cleared.
                    If .DateRqd = "Y" Then
                        OraSql = OraSql & " , LAD_ACTIVITYDATE = "
                        OraSql = OraSql & " TO_DATE('" & .ActivityDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss AM') "
                    End If
                    OraSql = OraSql & " , LAC_PERFORMUSCODE= ?, LAC_PERFORMEDBY= ? "
                    dbCommand.Parameters.AddWithValue("?", If(IIf(.UserMode = "N", .InsertedDoCode, ""), ""))
                    dbCommand.Parameters.AddWithValue("?", If(.UserMode, ""))

                    ' The row is matched on both its own serial and its parent, so a FormSlno
                    ' under a different parent updates nothing.
                    OraSql = OraSql & " where LAN_SLNO= ? and Lcn_slno= ? "
                    dbCommand.Parameters.AddWithValue("?", If(FormSlno, ""))
                    dbCommand.Parameters.AddWithValue("?", If(LcnSlno, ""))

                End If
                ' Executes whichever INSERT or UPDATE was built above.
                dbCommand.CommandText = OraSql
                dbCommand.ExecuteNonQuery()
            End With
            ' Commit also releases the exclusive table locks taken for serial generation.
            dbTran.Commit()
            dbConnection.Close()
            Return FormSlno
        Catch ex As Exception
            ' Undoes any parent insert or timestamp change already made in this transaction.
            If dbTran IsNot Nothing Then dbTran.Rollback()
            AppSet.SaveTextToFile("LinesAndTubesCareDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            ' An empty return signals failure; on success the caller gets the new or given
            ' LAN_SLNO.
            Return ""
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

End Class
