' Stores and reads infertility consultation records through OLE DB, building Oracle-style SQL text
' (to_date, sysdate, NVL, (+) joins) by string concatenation. Create and Update each run on one
' connection and one transaction: they write the main INFERTILITY row, whose column set depends on
' the page code "MED", "SURG", "SEM" or "FOS", and then write child rows to INFERTILITY_OBST for
' "MED" or INFERTILITY_SEMEN for "SEM", committing only after every statement has run. The read
' methods each open their own connection and load the matching rows into a DataTable, most of them
' narrowed to the hospital code held in the web session. Every method first loads the table-name
' prefix into the shared field sClinicalUser. On any exception, each method logs through
' AppSettings.SaveTextToFile and returns False or Nothing instead of rethrowing.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization
Imports System.Web


Public Class InfertilityDAL
    ''' <summary>
    ''' Prefix written directly in front of every clinical table name, with no separator added, so a
    ''' value of "CLIN." turns "INFERTILITY" into "CLIN.INFERTILITY". Every method reassigns it from
    ''' AppSettings.GetClinicalUser before building SQL, so no method relies on a value left by an
    ''' earlier call.
    ''' </summary>
    Dim sClinicalUser As String = ""
    ''' <summary>
    ''' Inserts one INFERTILITY row for the visit, plus obstetric rows when page is "MED" or semen
    ''' rows when page is "SEM". It returns True only after the commit; any exception rolls back, is
    ''' logged and yields False. A page value other than the four codes writes only the common
    ''' columns. The list for the active page must not be Nothing, because its Count is read: a
    ''' Nothing list throws, the transaction rolls back and the method returns False.
    ''' </summary>
    Public Function Create(ByVal _infertilityDto As InfertilityDto, ByVal _OpConsultDto As OpConsultDto, ByVal _infertilityobList As List(Of InfertilityObstDto), ByVal _infertilitySemenList As List(Of InfertilitySemenDto), ByVal page As String) As Boolean
        Dim objAppSettings As AppSettings = New AppSettings
        Dim oleTrans As OleDbTransaction
        Dim oleDBConnection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim _opConsultDetailsDto As New OpConsultDto
        Dim _opDAL As New OpConsultDAL
        Dim dt As New DataTable
        Dim result As Boolean
        Dim SQL As String = ""
        Dim intStatus As Integer = 0
        Try
            ' The prefix must be loaded before any SQL is built, because every table name below is
            ' concatenated from it.
            sClinicalUser = objAppSettings.GetClinicalUser
            ' Looks up an existing consultation for this visit, patient and doctor. Its OpnKey
            ' decides below whether a new consultation is saved. This call is made before the
            ' transaction begins and is not passed the transaction.
            _opConsultDetailsDto = _opDAL.GetOpConsultation(_OpConsultDto.VisitSlNo, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, "N")
            oleDBConnection.ConnectionString = objAppSettings.GetConnectionString()
            oleDBConnection.Open()
            cmd.Connection = oleDBConnection
            ' The consultation save and every insert below run inside this transaction, so a
            ' failure at any later statement also undoes the earlier ones.
            oleTrans = oleDBConnection.BeginTransaction()

            ' The command carries the transaction, and all statements reuse this one command, so
            ' each of them joins the transaction.
            cmd.Transaction = oleTrans
            ' An OpnKey of 0 means no consultation exists yet, so one is saved now. Save receives
            ' this connection and transaction so that its write can commit or roll back together
            ' with the infertility rows. Otherwise the existing consultation and its key are
            ' reused.
            If _opConsultDetailsDto.OpnKey = 0 Then
                _OpConsultDto = _opDAL.Save(_OpConsultDto, oleDBConnection, oleTrans, "")
            Else
                _OpConsultDto = _opConsultDetailsDto
            End If
            ' Both branches leave a key in _OpConsultDto. If the key is still 0, the throw sends
            ' control to the Catch, which rolls back and returns False before any infertility row
            ' is written.
            If _OpConsultDto.OpnKey = 0 Then
                Throw New Exception("Failed to Save OpConsultation.")
            End If

            ' The column list and the VALUES list are built in parallel. Each page block in the
            ' column list has a matching page block in the VALUES list, in the same order. To add
            ' or remove a column, change both lists at the same position, or the counts or the
            ' pairing will no longer line up.
            With _infertilityDto
                SQL = "       INSERT INTO " + sClinicalUser + "INFERTILITY("
                SQL += "      OPN_KEY,VSC_SLNO, PT_NO, DO_CODE,IN_HUSOCC,IN_HUSEDU,IN_HUSAGE,IN_WIFEOCC, IN_WIFEEDU,IN_WIFEAGE,"
                ' "MED" adds the medical history columns, including the single date column
                ' IN_LMPDATE.
                If page = "MED" Then
                    SQL += "  INFERTILITY, IN_PAIN,IN_CLOT,IN_MYEAR,IN_MMONTH,IN_TYEAR,IN_TMONTH,IN_PRESS,IN_DM, IN_DB,"
                    SQL += " IN_THYROID,IN_PRESSDATA, IN_DMDATA,IN_DBDATA,IN_THYROIDDATA, IN_ILLNESS, IN_ILLNESSDATA, IN_LMPDATE, "
                End If
                ' "SURG" adds the IN_LAP_, IN_HYS_ and IN_BAS_ columns and the two surgical
                ' "other" remark columns.
                If page = "SURG" Then
                    SQL += "IN_LAP_DATE,IN_LAP_UTRUS,IN_LAP_UTRUSDATA,IN_LAP_ROVARY,IN_LAP_ROVARYDATA,IN_LAP_LOVARY,IN_LAP_LOVARYDATA,"
                    SQL += "   IN_LAP_CYSTECTOMY, IN_LAP_LOD, IN_LAP_RTUBE, IN_LAP_LTUBE, IN_LAP_ADHESION, IN_LAP_ENDOMETRIOSIS, "
                    SQL += "IFC_SURLSOTHER,IN_HYS_CAVITY,IN_HYS_CAVITYDATA,IN_GALACTORHEA,IN_HIRSUITISM,IN_BAS_SCAN,IN_BAS_UTRUS,"
                    SQL += "IN_BAS_UTRYSDATA, IN_BAS_ROVARY, IN_BAS_ROVARYDATA, IN_BAS_LOVARY, IN_BAS_LOVARYDATA, IFC_SURBSOTHER, "
                End If
                ' "SEM" adds the semen remark and morphology columns. The individual semen results
                ' go into INFERTILITY_SEMEN further down.
                If page = "SEM" Then
                    SQL += "IN_SEMREMARKS,IN_MORPHOLOGY,IN_MORPHOLOGYDATA,"
                End If
                ' "FOS" adds the IFD_FS/IFN_FS/IFC_FS columns, which GetFolicleList later reads
                ' back across visits.
                If page = "FOS" Then
                    SQL += "IFD_FSDATE,IFN_FSDAY,IFN_FSENDOM,IFC_FSUNIT,IFC_FSROV,IFC_FSLOV,IFC_FSPOM,IFC_FSREMARKS,"
                End If
                ' The common columns follow for every page. INC_MHCODE and US_CODE take session
                ' values, and IND_DATE and IND_EDTDATE both receive sysdate on insert.
                SQL += " IN_HUSNAME,IN_WIFENAME,INC_MHCODE,IND_DATE,US_CODE,IND_EDTDATE,"
                SQL += " IFC_CHIEFCOMPLAINT, IFC_MARRIEDLIFR, IFC_MEDICALHISTORY, IFC_SURGICALHISTORY, IFC_PREVTREATMENT, IFD_LMP, IFD_PMP, IFN_P, IFN_L, IFN_A, IFN_E, "
                SQL += " IFC_LCB, IFC_FAMILYHISTORY, IFC_DRUGHISTORY, IFC_SMOKING, IFC_INFERTREMARKS, IFC_ALCOHOLIC, IFC_PASTMEDHISTORY, IFC_PASTSURGHISTORY, "
                SQL += " IFC_DYSPAREUNIA, IFC_COITALDYSINFUNCTION, IFC_KNOWLEDGE, IFN_WEIGHT, IFN_HEIGHT, IFC_GENERALEXAM, IFC_BREASTEXAM, IFC_ABDOMINALEXAM, IFC_SUI,"
                SQL += " IFC_VULVA, IFC_VAGINA, IFC_PERSPECULUM, IFC_PERVIGINALEXAM, IFC_BLOOD, IFC_URINE, IFC_USG, IFC_SEMEN, IFC_HSG, IFC_DISGNOSIS, IFC_ADVICE,"
                SQL += " IFC_FOLLOWUP, IFC_WELLBUILT, IFC_UNDERWEIGHT, IFC_OVERWEIGHT, IFC_OBESE, IFC_MORBIDOBESE, IFC_DIABETICDIET, IFC_PCODIET, IFC_IRONRICH,"
                SQL += " IFC_LOWSODIUM, IFC_LOWCHOLESTROL, IFC_HIGHPROTEIN,IFC_CYCLE,IFC_CYCLEREMARKS,IFC_LOCALREMARKS "
                SQL += " )"
                SQL += "  VALUES ("
                ' The first value is the key from _OpConsultDto, which is either the newly saved
                ' consultation or the existing one, not a key from _infertilityDto. Every value is
                ' written as a quoted literal, numbers included: a husband age of 32 goes in as
                ' '32', and the database converts it. Free-text fields are trimmed and have their
                ' quotes doubled; SqlText fields only have their quotes doubled.
                SQL += "   '" & _OpConsultDto.OpnKey & "','" & SqlText(.VisitSlno) & "','" & SqlText(.PtNo) & "','" & SqlText(.DoCode) & "','" & Replace(Trim(.IN_HUSOCC), "'", "''") & "',"
                SQL += "   '" & Replace(Trim(.IN_HUSEDU), "'", "''") & "','" & SqlText(.IN_HUSAGE) & "','" & Replace(Trim(.IN_WIFEOCC), "'", "''") & "','" & Replace(Trim(.IN_WIFEEDU), "'", "''") & "','" & SqlText(.IN_WIFEAGE) & "',"
                If page = "MED" Then
                    SQL += "   '" & SqlText(.INFERTILITY) & "','" & SqlText(.IN_PAIN) & "','" & SqlText(.IN_CLOT) & "','" & SqlText(.IN_MYEAR) & "','" & SqlText(.IN_MMONTH) & "',"
                    SQL += "   '" & SqlText(.IN_TYEAR) & "','" & SqlText(.IN_TMONTH) & "','" & SqlText(.IN_PRESS) & "','" & SqlText(.IN_DM) & "','" & SqlText(.IN_DB) & "',"
                    SQL += "   '" & SqlText(.IN_THYROID) & "','" & Replace(Trim(.IN_PRESSDATA), "'", "''") & "','" & Replace(Trim(.IN_DMDATA), "'", "''") & "','" & Replace(Trim(.IN_DBDATA), "'", "''") & "','" & Replace(Trim(.IN_THYROIDDATA), "'", "''") & "',"
                    ' A date equal to Nothing (for a Date, its default value) becomes an unquoted
                    ' NULL. Any other date is formatted as dd/MM/yyyy and parsed back by to_date
                    ' with the same mask. InvariantCulture makes the "/" placeholder a literal
                    ' slash whatever the server culture is, so a day of 5 and a month of 3 always
                    ' render as 05/03/yyyy. IIf evaluates both branches, so ToString runs even for
                    ' the default date.
                    SQL += "   '" & SqlText(.IN_ILLNESS) & "','" & Replace(Trim(.IN_ILLNESSDATA), "'", "''") & "'," & IIf(.IN_LMPDATE = Nothing, "NULL", "to_date('" & .IN_LMPDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "','dd/mm/yyyy')") & ","
                End If
                If page = "SURG" Then
                    ' The surgical block starts with an unquoted NULL or to_date expression for
                    ' the date and then switches to quoted text values.
                    SQL = SQL & " " & (IIf(.IN_LAP_DATE = Nothing, "NULL", "to_date('" & .IN_LAP_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/mm/yyyy')")) & ",'" & SqlText(.IN_LAP_UTRUS) & "',"
                    SQL += "'" & Replace(Trim(.IN_LAP_UTRUSDATA), "'", "''") & "','" & SqlText(.IN_LAP_ROVARY) & "','" & Replace(Trim(.IN_LAP_ROVARYDATA), "'", "''") & "','" & SqlText(.IN_LAP_LOVARY) & "','" & Replace(Trim(.IN_LAP_LOVARYDATA), "'", "''") & "', "
                    SQL += "'" & SqlText(.IN_LAP_CYSTECTOMY) & "','" & SqlText(.IN_LAP_LOD) & "','" & SqlText(.IN_LAP_RTUBE) & "','" & SqlText(.IN_LAP_LTUBE) & "','" & SqlText(.IN_LAP_ADHESION) & "', '" & SqlText(.IN_LAP_ENDOMETRIOSIS) & "',"
                    SQL += "'" & Replace(Trim(.IFC_SURLSOTHER), "'", "''") & "','" & SqlText(.IN_HYS_CAVITY) & "','" & Replace(Trim(.IN_HYS_CAVITYDATA), "'", "''") & "','" & SqlText(.IN_GALACTORHEA) & "','" & SqlText(.IN_HIRSUITISM) & "', '" & SqlText(.IN_BAS_SCAN) & "','" & SqlText(.IN_BAS_UTRUS) & "',"
                    SQL += "'" & Replace(Trim(.IN_BAS_UTRYSDATA), "'", "''") & "','" & SqlText(.IN_BAS_ROVARY) & "','" & Replace(Trim(.IN_BAS_ROVARYDATA), "'", "''") & "','" & SqlText(.IN_BAS_LOVARY) & "','" & Replace(Trim(.IN_BAS_LOVARYDATA), "'", "''") & "', '" & Replace(Trim(.IFC_SURBSOTHER), "'", "''") & "',"
                End If
                If page = "SEM" Then
                    SQL += " '" & Replace(Trim(.IN_SEMREMARKS), "'", "''") & "','" & SqlText(.IN_MORPHOLOGY) & "','" & Replace(Trim(.IN_MORPHOLOGYDATA), "'", "''") & "',"
                End If
                If page = "FOS" Then
                    ' Same date handling as the other page dates: NULL for the default value,
                    ' otherwise a dd/MM/yyyy to_date expression.
                    SQL += " " & (IIf(.IFD_FSDATE = Nothing, "NULL", "to_date('" & .IFD_FSDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/mm/yyyy')")) & ",'" & SqlText(.IFN_FSDAY) & "','" & SqlText(.IFN_FSENDOM) & "',"
                    SQL += "'" & SqlText(.IFC_FSUNIT) & "','" & Replace(Trim(.IFC_FSROV), "'", "''") & "','" & Replace(Trim(.IFC_FSLOV), "'", "''") & "','" & Replace(Trim(.IFC_FSPOM), "'", "''") & "','" & Replace(Trim(.IFC_FSREMARKS), "'", "''") & "', "
                End If
                ' The session values fill INC_MHCODE and US_CODE, and sysdate fills IND_DATE and
                ' IND_EDTDATE, matching the order of the common columns. ASP.NET session keys
                ' ignore case, so "hoCode" here and "HoCode" in the read methods reach the same
                ' value.
                SQL += "   '" & Replace(Trim(.IN_HUSNAME), "'", "''") & "','" & Replace(Trim(.IN_WIFENAME), "'", "''") & "','" & HttpContext.Current.Session("hoCode") & "',sysdate,'" & HttpContext.Current.Session("USERCODE") & "',sysdate,"

                SQL += "'" & SqlText(.IFC_CHIEFCOMPLAINT) & "','" & SqlText(.IFC_MARRIEDLIFR) & "','" & SqlText(.IFC_MEDICALHISTORY) & "','" & SqlText(.IFC_SURGICALHISTORY) & "','" & SqlText(.IFC_PREVTREATMENT) & "',"

                ' Same NULL-or-to_date result as the IIf form above, written as If/Else. Each
                ' branch carries its own trailing comma.
                If .IFD_LMP <> Nothing Then
                    SQL = SQL & "to_date('" & .IFD_LMP.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "','dd/mm/yyyy'),"
                Else
                    SQL = SQL & "NULL,"
                End If
                If .IFD_PMP <> Nothing Then
                    SQL = SQL & "to_date('" & .IFD_PMP.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "','dd/mm/yyyy'),"
                Else
                    SQL = SQL & "NULL,"
                End If
                SQL += "'" & SqlText(.IFN_P) & "','" & SqlText(.IFN_L) & "','" & SqlText(.IFN_A) & "','" & SqlText(.IFN_E) & "',"
                SQL += "'" & SqlText(.IFC_LCB) & "','" & SqlText(.IFC_FAMILYHISTORY) & "','" & SqlText(.IFC_DRUGHISTORY) & "','" & SqlText(.IFC_SMOKING) & "','" & SqlText(.IFC_INFERTREMARKS) & "','" & SqlText(.IFC_ALCOHOLIC) & "','" & SqlText(.IFC_PASTMEDHISTORY) & "','" & SqlText(.IFC_PASTSURGHISTORY) & "',"
                SQL += "'" & SqlText(.IFC_DYSPAREUNIA) & "','" & SqlText(.IFC_COITALDYSINFUNCTION) & "','" & SqlText(.IFC_KNOWLEDGE) & "','" & SqlText(.IFN_WEIGHT) & "','" & SqlText(.IFN_HEIGHT) & "',"
                SQL += "'" & SqlText(.IFC_GENERALEXAM) & "','" & SqlText(.IFC_BREASTEXAM) & "','" & SqlText(.IFC_ABDOMINALEXAM) & "','" & SqlText(.IFC_SUI) & "',"
                SQL += "'" & SqlText(.IFC_VULVA) & "','" & SqlText(.IFC_VAGINA) & "','" & SqlText(.IFC_PERSPECULUM) & "','" & SqlText(.IFC_PERVIGINALEXAM) & "','" & SqlText(.IFC_BLOOD) & "','" & SqlText(.IFC_URINE) & "','" & SqlText(.IFC_USG) & "','" & SqlText(.IFC_SEMEN) & "','" & SqlText(.IFC_HSG) & "','" & SqlText(.IFC_DISGNOSIS) & "','" & SqlText(.IFC_ADVICE) & "',"
                SQL += "'" & SqlText(.IFC_FOLLOWUP) & "','" & SqlText(.IFC_WELLBUILT) & "','" & SqlText(.IFC_UNDERWEIGHT) & "','" & SqlText(.IFC_OVERWEIGHT) & "','" & SqlText(.IFC_OBESE) & "','" & SqlText(.IFC_MORBIDOBESE) & "','" & SqlText(.IFC_DIABETICDIET) & "','" & SqlText(.IFC_PCODIET) & "','" & SqlText(.IFC_IRONRICH) & "',"
                ' The last value has no trailing comma, and the ")" that follows closes the list.
                ' The total number of values must equal the number of columns for the chosen page,
                ' or the statement fails and the whole save rolls back.
                SQL += "'" & SqlText(.IFC_LOWSODIUM) & "','" & SqlText(.IFC_LOWCHOLESTROL) & "','" & SqlText(.IFC_HIGHPROTEIN) & "','" & SqlText(.IFC_CYCLE) & "','" & SqlText(.IFC_CYCLEREMARKS) & "','" & SqlText(.IFC_LOCALREMARKS) & "'"
                SQL += ")"
            End With
            ' The main row goes in before any child row. The child inserts reuse the same key
            ' values.
            cmd.CommandText = SQL
            cmd.ExecuteNonQuery()
            ' Obstetric rows are written only for "MED". Each list item becomes one INSERT
            ' carrying the same OPN_KEY, visit, patient and doctor as the main row, plus the
            ' session hospital code and sysdate. An empty list writes nothing.
            If page = "MED" Then
                If _infertilityobList.Count > 0 Then
                    For Each _infertilityob1 As InfertilityObstDto In _infertilityobList
                        With _infertilityob1
                            SQL = "       INSERT INTO " + sClinicalUser + "INFERTILITY_OBST"
                            SQL += " (OPN_KEY, VSC_SLNO, PT_NO, DO_CODE, OBST_SLNO, OBST_SPONTANIOUS, OBST_TREATED, OBST_UPT, OBST_SCAN, OBST_DC, OBST_LBIRTH, OBST_SEX, OBST_AGE, IOC_MHCODE,IOD_DATE)"
                            SQL += " VALUES('" & _OpConsultDto.OpnKey & "', '" & SqlText(_infertilityDto.VisitSlno) & "', '" & SqlText(_infertilityDto.PtNo) & "',"
                            SQL += "    '" & SqlText(_infertilityDto.DoCode) & "', '" & SqlText(.OBST_SLNO) & "', '" & SqlText(.OBST_SPONTANIOUS) & "', '" & SqlText(.OBST_TREATED) & "',"
                            SQL = SQL & " '" & SqlText(.OBST_UPT) & "', '" & SqlText(.OBST_SCAN) & "', '" & SqlText(.OBST_DC) & "', '" & SqlText(.OBST_LBIRTH) & "', '" & SqlText(.OBST_SEX) & "', '" & SqlText(.OBST_AGE) & "', '" & HttpContext.Current.Session("hoCode") & "',sysdate)"
                            cmd.CommandText = SQL
                            cmd.ExecuteNonQuery()
                        End With
                    Next
                End If
            End If
            ' Semen rows are written only for "SEM". Unlike the main row's dates, ISD_DATE has no
            ' NULL branch: the item's date is always formatted and passed to to_date.
            If page = "SEM" Then
                If _infertilitySemenList.Count > 0 Then
                    For Each _infertilitysem As InfertilitySemenDto In _infertilitySemenList
                        With _infertilitysem
                            SQL = "       INSERT INTO " + sClinicalUser + "INFERTILITY_SEMEN"
                            SQL += " (OPN_KEY, VSC_SLNO, PT_NO, DO_CODE, ISN_SLNO, ISD_DATE, ISC_VOLUME, ISC_VISCOSITY, ISC_TOTSPERMCNT, ISN_ACTIVEMOT, ISN_SLUGGMOT, ISN_DEAD, ISC_PUS, ISC_RBC, ISN_NORMAL, ISN_ABNORMAL, ISC_MHCODE,IFSD_DATE)"
                            SQL += " VALUES('" & _OpConsultDto.OpnKey & "', '" & SqlText(_infertilityDto.VisitSlno) & "', '" & SqlText(_infertilityDto.PtNo) & "',"
                            SQL += "    '" & SqlText(_infertilityDto.DoCode) & "', '" & SqlText(Convert.ToString(.ISN_SLNO)) & "',to_date('" & .ISD_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/mm/yyyy'), '" & SqlText(.ISC_VOLUME) & "', '" & SqlText(.ISC_VISCOSITY) & "',"
                            SQL += " '" & SqlText(.ISC_TOTSPERMCNT) & "', '" & SqlText(.ISN_ACTIVEMOT) & "', '" & SqlText(.ISN_SLUGGMOT) & "', '" & SqlText(.ISN_DEAD) & "', '" & SqlText(.ISC_PUS) & "', '" & SqlText(.ISC_RBC) & "','" & SqlText(.ISN_NORMAL) & "','" & SqlText(.ISN_ABNORMAL) & "', '" & HttpContext.Current.Session("hoCode") & "',sysdate)"
                            cmd.CommandText = SQL
                            cmd.ExecuteNonQuery()
                        End With
                    Next
                End If
            End If

            ' The commit runs only after the main row and every child row have been inserted. A
            ' failure before this point leaves nothing committed.
            oleTrans.Commit()
            oleDBConnection.Close()
            result = True
        Catch ex As Exception
            ' oleTrans is still Nothing when the failure came before BeginTransaction, for example
            ' during the consultation lookup or while opening the connection. In that case there
            ' is nothing to roll back.
            If oleTrans IsNot Nothing Then oleTrans.Rollback()
            ' The log line records the class and method names, the exception message and the raw
            ' request URL, and the exception object itself is passed along.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = False
        Finally
            ' Runs on success and on failure. Disposing the connection also closes it if the Catch
            ' path left it open.
            cmd.Dispose()
            oleDBConnection.Dispose()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Rewrites the main INFERTILITY row for the page in place, then replaces the page's child rows
    ''' wholesale: it deletes all of them and reinserts the given list. It returns True after the
    ''' commit, or False after a rollback and a log entry. Unlike Create, it never saves a
    ''' consultation; it relies on _OpConsultDto already carrying the OpnKey of the row to change.
    ''' </summary>
    Public Function Update(ByVal _infertilityDto As InfertilityDto, ByVal _OpConsultDto As OpConsultDto, ByVal _infertilityobList As List(Of InfertilityObstDto), ByVal _infertilitySemenList As List(Of InfertilitySemenDto), ByVal page As String) As Boolean
        Dim objAppSettings As AppSettings = New AppSettings
        Dim oleTrans As OleDbTransaction
        Dim oleDBConnection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim _opConsultDetailsDto As New OpConsultDto
        Dim _opDAL As New OpConsultDAL
        Dim dt As New DataTable
        Dim SQL As String = ""
        Dim intValue As Integer = 0
        Dim result As Boolean
        Try
            Dim _infertilityDto1 As InfertilityDto
            oleDBConnection.ConnectionString = objAppSettings.GetConnectionString()
            oleDBConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            oleTrans = oleDBConnection.BeginTransaction()
            cmd.Transaction = oleTrans
            cmd.Connection = oleDBConnection

            _infertilityDto1 = _infertilityDto

            ' The SET list uses the same page blocks as Create's column list. The key columns,
            ' INC_MHCODE and IND_DATE are never changed. IND_EDTDATE and US_CODE are refreshed to
            ' record when the row was edited and by which user.
            SQL = "       UPDATE " + sClinicalUser + "INFERTILITY  SET "
            SQL = SQL & " IN_HUSOCC='" & Replace(Trim(_infertilityDto1.IN_HUSOCC), "'", "''") & "',"
            SQL = SQL & "   IN_HUSEDU='" & Replace(Trim(_infertilityDto1.IN_HUSEDU), "'", "''") & "',IN_HUSAGE='" & SqlText(_infertilityDto1.IN_HUSAGE) & "',IN_WIFEOCC='" & Replace(Trim(_infertilityDto1.IN_WIFEOCC), "'", "''") & "',IN_WIFEEDU='" & Replace(Trim(_infertilityDto1.IN_WIFEEDU), "'", "''") & "',IN_WIFEAGE='" & SqlText(_infertilityDto1.IN_WIFEAGE) & "',"
            If page = "MED" Then
                SQL = SQL & "  INFERTILITY= '" & SqlText(_infertilityDto1.INFERTILITY) & "',IN_PAIN='" & SqlText(_infertilityDto1.IN_PAIN) & "',IN_CLOT='" & SqlText(_infertilityDto1.IN_CLOT) & "',IN_MYEAR='" & SqlText(_infertilityDto1.IN_MYEAR) & "',IN_MMONTH='" & SqlText(_infertilityDto1.IN_MMONTH) & "',"
                SQL = SQL & "  IN_TYEAR= '" & SqlText(_infertilityDto1.IN_TYEAR) & "',IN_TMONTH='" & SqlText(_infertilityDto1.IN_TMONTH) & "',IN_PRESS='" & SqlText(_infertilityDto1.IN_PRESS) & "',IN_DM='" & SqlText(_infertilityDto1.IN_DM) & "',IN_DB='" & SqlText(_infertilityDto1.IN_DB) & "',"
                SQL = SQL & "  IN_THYROID= '" & SqlText(_infertilityDto1.IN_THYROID) & "',IN_PRESSDATA='" & Replace(Trim(_infertilityDto1.IN_PRESSDATA), "'", "''") & "',IN_DMDATA='" & Replace(Trim(_infertilityDto1.IN_DMDATA), "'", "''") & "',IN_DBDATA='" & Replace(Trim(_infertilityDto1.IN_DBDATA), "'", "''") & "',IN_THYROIDDATA='" & Replace(Trim(_infertilityDto1.IN_THYROIDDATA), "'", "''") & "',"
                ' IN_LMPDATE follows the same rule as on insert: NULL for a default date,
                ' otherwise a dd/MM/yyyy to_date expression.
                SQL = SQL & "   IN_ILLNESS='" & SqlText(_infertilityDto1.IN_ILLNESS) & "',IN_ILLNESSDATA='" & SqlText(_infertilityDto1.IN_ILLNESSDATA) & "',IN_LMPDATE= " & (IIf(_infertilityDto1.IN_LMPDATE = Nothing, "NULL", "to_date('" & _infertilityDto1.IN_LMPDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "','dd/mm/yyyy')")) & ","
            End If
            If page = "SURG" Then
                ' The page dates in this SET list follow the same NULL-or-to_date pattern as in
                ' Create.
                SQL = SQL & "IN_LAP_DATE=" & (IIf(_infertilityDto1.IN_LAP_DATE = Nothing, "NULL", "to_date('" & _infertilityDto1.IN_LAP_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/mm/yyyy')")) & ",IN_LAP_UTRUS='" & SqlText(_infertilityDto1.IN_LAP_UTRUS) & "',"
                SQL = SQL & "IN_LAP_UTRUSDATA='" & Replace(Trim(_infertilityDto1.IN_LAP_UTRUSDATA), "'", "''") & "',IN_LAP_ROVARY='" & SqlText(_infertilityDto1.IN_LAP_ROVARY) & "',IN_LAP_ROVARYDATA='" & Replace(Trim(_infertilityDto1.IN_LAP_ROVARYDATA), "'", "''") & "',IN_LAP_LOVARY='" & SqlText(_infertilityDto1.IN_LAP_LOVARY) & "',IN_LAP_LOVARYDATA='" & Replace(Trim(_infertilityDto1.IN_LAP_LOVARYDATA), "'", "''") & "', "
                SQL = SQL & "IN_LAP_CYSTECTOMY='" & SqlText(_infertilityDto1.IN_LAP_CYSTECTOMY) & "',IN_LAP_LOD='" & SqlText(_infertilityDto1.IN_LAP_LOD) & "',IN_LAP_RTUBE='" & SqlText(_infertilityDto1.IN_LAP_RTUBE) & "',IN_LAP_LTUBE='" & SqlText(_infertilityDto1.IN_LAP_LTUBE) & "',IN_LAP_ADHESION='" & SqlText(_infertilityDto1.IN_LAP_ADHESION) & "',IN_LAP_ENDOMETRIOSIS= '" & SqlText(_infertilityDto1.IN_LAP_ENDOMETRIOSIS) & "',"
                SQL = SQL & "IFC_SURLSOTHER='" & Replace(Trim(_infertilityDto1.IFC_SURLSOTHER), "'", "''") & "',IN_HYS_CAVITY='" & SqlText(_infertilityDto1.IN_HYS_CAVITY) & "',IN_HYS_CAVITYDATA='" & Replace(Trim(_infertilityDto1.IN_HYS_CAVITYDATA), "'", "''") & "',IN_GALACTORHEA='" & SqlText(_infertilityDto1.IN_GALACTORHEA) & "',IN_HIRSUITISM='" & SqlText(_infertilityDto1.IN_HIRSUITISM) & "',IN_BAS_SCAN= '" & SqlText(_infertilityDto1.IN_BAS_SCAN) & "',IN_BAS_UTRUS='" & SqlText(_infertilityDto1.IN_BAS_UTRUS) & "',"
                SQL = SQL & "IN_BAS_UTRYSDATA='" & Replace(Trim(_infertilityDto1.IN_BAS_UTRYSDATA), "'", "''") & "',IN_BAS_ROVARY='" & SqlText(_infertilityDto1.IN_BAS_ROVARY) & "',IN_BAS_ROVARYDATA='" & Replace(Trim(_infertilityDto1.IN_BAS_ROVARYDATA), "'", "''") & "',IN_BAS_LOVARY='" & SqlText(_infertilityDto1.IN_BAS_LOVARY) & "',IN_BAS_LOVARYDATA='" & Replace(Trim(_infertilityDto1.IN_BAS_LOVARYDATA), "'", "''") & "', IFC_SURBSOTHER='" & Replace(Trim(_infertilityDto1.IFC_SURBSOTHER), "'", "''") & "',"
            End If
            If page = "SEM" Then
                SQL = SQL & " IN_SEMREMARKS='" & Replace(Trim(_infertilityDto1.IN_SEMREMARKS), "'", "''") & "',IN_MORPHOLOGY='" & SqlText(_infertilityDto1.IN_MORPHOLOGY) & "',IN_MORPHOLOGYDATA='" & Replace(Trim(_infertilityDto1.IN_MORPHOLOGYDATA), "'", "''") & "',"
            End If
            If page = "FOS" Then
                SQL = SQL & "IFD_FSDATE=" & (IIf(_infertilityDto1.IFD_FSDATE = Nothing, "NULL", "to_date('" & _infertilityDto1.IFD_FSDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/mm/yyyy')")) & ",IFN_FSDAY='" & SqlText(_infertilityDto1.IFN_FSDAY) & "',IFN_FSENDOM='" & SqlText(_infertilityDto1.IFN_FSENDOM) & "',"
                SQL = SQL & "IFC_FSUNIT='" & SqlText(_infertilityDto1.IFC_FSUNIT) & "',IFC_FSROV='" & Replace(Trim(_infertilityDto1.IFC_FSROV), "'", "''") & "',IFC_FSLOV='" & Replace(Trim(_infertilityDto1.IFC_FSLOV), "'", "''") & "',IFC_FSPOM='" & Replace(Trim(_infertilityDto1.IFC_FSPOM), "'", "''") & "',IFC_FSREMARKS='" & Replace(Trim(_infertilityDto1.IFC_FSREMARKS), "'", "''") & "', "
            End If
            ' The common columns are written for every page, so a save from any page overwrites
            ' the names, histories, examinations and advice with the values in the DTO.
            SQL = SQL & "   IN_HUSNAME='" & Replace(Trim(_infertilityDto1.IN_HUSNAME), "'", "''") & "',IN_WIFENAME='" & Replace(Trim(_infertilityDto1.IN_WIFENAME), "'", "''") & "',IND_EDTDATE=sysdate,US_CODE='" & HttpContext.Current.Session("USERCODE") & "',"
            SQL += "IFC_CHIEFCOMPLAINT='" & SqlText(_infertilityDto1.IFC_CHIEFCOMPLAINT) & "',IFC_MARRIEDLIFR='" & SqlText(_infertilityDto1.IFC_MARRIEDLIFR) & "',IFC_MEDICALHISTORY='" & SqlText(_infertilityDto1.IFC_MEDICALHISTORY) & "',IFC_SURGICALHISTORY='" & SqlText(_infertilityDto1.IFC_SURGICALHISTORY) & "',IFC_PREVTREATMENT='" & SqlText(_infertilityDto1.IFC_PREVTREATMENT) & "',"
            ' IFD_LMP and IFD_PMP are always assigned, so a default date clears a stored value to
            ' NULL.
            If _infertilityDto1.IFD_LMP <> Nothing Then
                SQL = SQL & "IFD_LMP=to_date('" & _infertilityDto1.IFD_LMP.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "','dd/mm/yyyy'),"
            Else
                SQL = SQL & "IFD_LMP=NULL,"
            End If

            If _infertilityDto1.IFD_PMP <> Nothing Then
                SQL = SQL & "IFD_PMP=to_date('" & _infertilityDto1.IFD_PMP.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "','dd/mm/yyyy'),"
            Else
                SQL = SQL & "IFD_PMP=NULL,"
            End If
            SQL += "IFN_P='" & SqlText(_infertilityDto1.IFN_P) & "',IFN_L='" & SqlText(_infertilityDto1.IFN_L) & "',IFN_A='" & SqlText(_infertilityDto1.IFN_A) & "',IFN_E='" & SqlText(_infertilityDto1.IFN_E) & "',"
            SQL += "IFC_LCB='" & SqlText(_infertilityDto1.IFC_LCB) & "',IFC_FAMILYHISTORY='" & SqlText(_infertilityDto1.IFC_FAMILYHISTORY) & "',IFC_DRUGHISTORY='" & SqlText(_infertilityDto1.IFC_DRUGHISTORY) & "',IFC_SMOKING='" & SqlText(_infertilityDto1.IFC_SMOKING) & "',IFC_INFERTREMARKS='" & SqlText(_infertilityDto1.IFC_INFERTREMARKS) & "',IFC_ALCOHOLIC='" & SqlText(_infertilityDto1.IFC_ALCOHOLIC) & "',IFC_PASTMEDHISTORY='" & SqlText(_infertilityDto1.IFC_PASTMEDHISTORY) & "',IFC_PASTSURGHISTORY='" & SqlText(_infertilityDto1.IFC_PASTSURGHISTORY) & "',"
            SQL += "IFC_DYSPAREUNIA='" & SqlText(_infertilityDto1.IFC_DYSPAREUNIA) & "',IFC_COITALDYSINFUNCTION='" & SqlText(_infertilityDto1.IFC_COITALDYSINFUNCTION) & "',IFC_KNOWLEDGE='" & SqlText(_infertilityDto1.IFC_KNOWLEDGE) & "',IFN_WEIGHT='" & SqlText(_infertilityDto1.IFN_WEIGHT) & "',IFN_HEIGHT='" & SqlText(_infertilityDto1.IFN_HEIGHT) & "',IFC_GENERALEXAM='" & SqlText(_infertilityDto1.IFC_GENERALEXAM) & "',IFC_BREASTEXAM='" & SqlText(_infertilityDto1.IFC_BREASTEXAM) & "',IFC_ABDOMINALEXAM='" & SqlText(_infertilityDto1.IFC_ABDOMINALEXAM) & "',IFC_SUI='" & SqlText(_infertilityDto1.IFC_SUI) & "',"
            SQL += "IFC_VULVA='" & SqlText(_infertilityDto1.IFC_VULVA) & "',IFC_VAGINA='" & SqlText(_infertilityDto1.IFC_VAGINA) & "',IFC_PERSPECULUM='" & SqlText(_infertilityDto1.IFC_PERSPECULUM) & "',IFC_PERVIGINALEXAM='" & SqlText(_infertilityDto1.IFC_PERVIGINALEXAM) & "',IFC_BLOOD='" & SqlText(_infertilityDto1.IFC_BLOOD) & "',IFC_URINE='" & SqlText(_infertilityDto1.IFC_URINE) & "',IFC_USG='" & SqlText(_infertilityDto1.IFC_USG) & "',IFC_SEMEN='" & SqlText(_infertilityDto1.IFC_SEMEN) & "',IFC_HSG='" & SqlText(_infertilityDto1.IFC_HSG) & "',IFC_DISGNOSIS='" & SqlText(_infertilityDto1.IFC_DISGNOSIS) & "',IFC_ADVICE='" & SqlText(_infertilityDto1.IFC_ADVICE) & "',"
            SQL += "IFC_FOLLOWUP='" & SqlText(_infertilityDto1.IFC_FOLLOWUP) & "',IFC_WELLBUILT='" & SqlText(_infertilityDto1.IFC_WELLBUILT) & "',IFC_UNDERWEIGHT='" & SqlText(_infertilityDto1.IFC_UNDERWEIGHT) & "',IFC_OVERWEIGHT='" & SqlText(_infertilityDto1.IFC_OVERWEIGHT) & "',IFC_OBESE='" & SqlText(_infertilityDto1.IFC_OBESE) & "',IFC_MORBIDOBESE='" & SqlText(_infertilityDto1.IFC_MORBIDOBESE) & "',IFC_DIABETICDIET='" & SqlText(_infertilityDto1.IFC_DIABETICDIET) & "',IFC_PCODIET='" & SqlText(_infertilityDto1.IFC_PCODIET) & "',IFC_IRONRICH='" & SqlText(_infertilityDto1.IFC_IRONRICH) & "',"
            ' The last assignment has no trailing comma, because the WHERE clause follows
            ' directly.
            SQL += "IFC_LOWSODIUM='" & SqlText(_infertilityDto1.IFC_LOWSODIUM) & "',IFC_LOWCHOLESTROL='" & SqlText(_infertilityDto1.IFC_LOWCHOLESTROL) & "',IFC_HIGHPROTEIN='" & SqlText(_infertilityDto1.IFC_HIGHPROTEIN) & "',IFC_CYCLE='" & SqlText(_infertilityDto1.IFC_CYCLE) & "',IFC_CYCLEREMARKS='" & SqlText(_infertilityDto1.IFC_CYCLEREMARKS) & "',IFC_LOCALREMARKS='" & SqlText(_infertilityDto1.IFC_LOCALREMARKS) & "' "
            ' The row is matched on consultation key, visit, patient, doctor and the session
            ' hospital code. If none matches, ExecuteNonQuery affects zero rows without raising an
            ' error, and Update still commits and returns True, because the row count is not
            ' checked.
            SQL = SQL & " WHERE   OPN_KEY='" & _OpConsultDto.OpnKey & "' and VSC_SLNO ='" & SqlText(_infertilityDto1.VisitSlno) & "' and "
            SQL = SQL & " PT_NO ='" & SqlText(_infertilityDto1.PtNo) & "' and DO_CODE ='" & SqlText(_infertilityDto1.DoCode) & "' and  INC_MHCODE='" & HttpContext.Current.Session("hoCode") & "'"

            ' From here on, the key fields are read from the _infertilityDto parameter, not from
            ' this local.
            _infertilityDto1 = Nothing
            cmd.CommandText = SQL
            cmd.ExecuteNonQuery()
            ' For "MED", every obstetric row for this consultation, visit, patient, doctor and
            ' hospital is deleted, and then the list is reinserted. An empty list therefore leaves
            ' no rows. The delete and the inserts share the transaction, so a failing insert
            ' brings the old rows back on rollback.
            If page = "MED" Then
                SQL = "Delete from " + sClinicalUser + "INFERTILITY_OBST Where OPN_KEY='" & _OpConsultDto.OpnKey & "' and VSC_SLNO ='" & SqlText(_infertilityDto.VisitSlno) & "' and "
                SQL = SQL & "  PT_NO ='" & SqlText(_infertilityDto.PtNo) & "' and DO_CODE ='" & SqlText(_infertilityDto.DoCode) & "' and  IOC_MHCODE='" & HttpContext.Current.Session("hoCode") & "'"
                cmd.CommandText = SQL
                cmd.ExecuteNonQuery()

                If _infertilityobList.Count > 0 Then
                    For Each _infertilityob1 As InfertilityObstDto In _infertilityobList
                        With _infertilityob1
                            SQL = "       INSERT INTO " + sClinicalUser + "INFERTILITY_OBST"
                            SQL += " (OPN_KEY, VSC_SLNO, PT_NO, DO_CODE, OBST_SLNO, OBST_SPONTANIOUS, OBST_TREATED, OBST_UPT, OBST_SCAN, OBST_DC, OBST_LBIRTH, OBST_SEX, OBST_AGE, IOC_MHCODE,IOD_DATE)"
                            SQL += " VALUES('" & _OpConsultDto.OpnKey & "', '" & SqlText(_infertilityDto.VisitSlno) & "', '" & SqlText(_infertilityDto.PtNo) & "',"
                            SQL += "    '" & SqlText(_infertilityDto.DoCode) & "', '" & SqlText(.OBST_SLNO) & "', '" & SqlText(.OBST_SPONTANIOUS) & "', '" & SqlText(.OBST_TREATED) & "',"
                            SQL = SQL & " '" & SqlText(.OBST_UPT) & "', '" & SqlText(.OBST_SCAN) & "', '" & SqlText(.OBST_DC) & "', '" & SqlText(.OBST_LBIRTH) & "', '" & SqlText(.OBST_SEX) & "', '" & SqlText(.OBST_AGE) & "', '" & HttpContext.Current.Session("hoCode") & "',sysdate)"
                            cmd.CommandText = SQL
                            cmd.ExecuteNonQuery()
                        End With
                    Next
                End If
            End If
            ' For "SEM", the semen rows are replaced the same way: delete all rows for the key
            ' set, then insert each list item. The hospital column here is ISC_MHCODE.
            If page = "SEM" Then
                SQL = "Delete from " + sClinicalUser + "INFERTILITY_SEMEN Where OPN_KEY='" & _OpConsultDto.OpnKey & "' and VSC_SLNO ='" & SqlText(_infertilityDto.VisitSlno) & "' and "
                SQL = SQL & "  PT_NO ='" & SqlText(_infertilityDto.PtNo) & "' and DO_CODE ='" & SqlText(_infertilityDto.DoCode) & "' and  ISC_MHCODE='" & HttpContext.Current.Session("hoCode") & "'"
                cmd.CommandText = SQL
                cmd.ExecuteNonQuery()
                If _infertilitySemenList.Count > 0 Then
                    For Each _infertilitysem As InfertilitySemenDto In _infertilitySemenList
                        With _infertilitysem
                            SQL = "       INSERT INTO " + sClinicalUser + "INFERTILITY_SEMEN"
                            SQL += " (OPN_KEY, VSC_SLNO, PT_NO, DO_CODE, ISN_SLNO, ISD_DATE, ISC_VOLUME, ISC_VISCOSITY, ISC_TOTSPERMCNT, ISN_ACTIVEMOT, ISN_SLUGGMOT, ISN_DEAD, ISC_PUS, ISC_RBC, ISN_NORMAL, ISN_ABNORMAL, ISC_MHCODE,IFSD_DATE)"
                            SQL += " VALUES('" & _OpConsultDto.OpnKey & "', '" & SqlText(_infertilityDto.VisitSlno) & "', '" & SqlText(_infertilityDto.PtNo) & "',"
                            SQL += "    '" & SqlText(_infertilityDto.DoCode) & "', '" & SqlText(Convert.ToString(.ISN_SLNO)) & "',to_date('" & .ISD_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/mm/yyyy'), '" & SqlText(.ISC_VOLUME) & "', '" & SqlText(.ISC_VISCOSITY) & "',"
                            SQL += " '" & SqlText(.ISC_TOTSPERMCNT) & "', '" & SqlText(.ISN_ACTIVEMOT) & "', '" & SqlText(.ISN_SLUGGMOT) & "', '" & SqlText(.ISN_DEAD) & "', '" & SqlText(.ISC_PUS) & "', '" & SqlText(.ISC_RBC) & "','" & SqlText(.ISN_NORMAL) & "','" & SqlText(.ISN_ABNORMAL) & "', '" & HttpContext.Current.Session("hoCode") & "',sysdate)"
                            cmd.CommandText = SQL
                            cmd.ExecuteNonQuery()
                        End With
                    Next
                End If

            End If
            ' The update, the delete and the reinserts become visible together only at this
            ' commit.
            oleTrans.Commit()
            oleDBConnection.Close()
            result = True
        Catch ex As Exception
            ' As in Create, the rollback is skipped when the failure came before the transaction
            ' existed.
            If oleTrans IsNot Nothing Then oleTrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = False
        Finally
            cmd.Dispose()
            oleDBConnection.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns every column of the INFERTILITY rows that match patient, visit, consultation key,
    ''' doctor and the session hospital code. No match gives an empty DataTable and an error gives
    ''' Nothing, so callers must handle both. opnkey is compared as a quoted string literal, just as
    ''' Create and Update write it.
    ''' </summary>
    Public Function GetInfertilityData(ByVal ptno As String, ByVal visitno As String, ByVal opnkey As String, ByVal docode As String) As DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim objAppSettings As AppSettings = New AppSettings
        Dim SQL As String = ""

        Dim dt As New DataTable

        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            ' The prefix is loaded only after the connection opens, but still before the SQL that
            ' uses it is built.
            sClinicalUser = objAppSettings.GetClinicalUser

            cmd.Connection = con
            SQL = " SELECT * "
            SQL += " FROM "
            SQL += "   " + sClinicalUser + "INFERTILITY"
            SQL += " WHERE "
            SQL += " PT_NO ='" & SqlText(ptno) & "' and VSC_SLNO = '" & SqlText(visitno) & "' and OPN_KEY = '" & SqlText(opnkey) & "' and DO_CODE='" & SqlText(docode) & "' "
            ' Limiting the query to the session hospital code keeps rows written under another
            ' hospital out of the result.
            SQL = SQL & " and INC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"
            cmd.CommandText = SQL

            ' dt.Load reads every row while the reader is open. The Using block closes the reader,
            ' and the Finally still disposes the connection after the Return inside Try.
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the obstetric child rows for the same key set, filtered on IOC_MHCODE for the
    ''' hospital. There is no ORDER BY, so the row order is left to the database. Errors yield
    ''' Nothing.
    ''' </summary>
    Public Function GetObst_Data(ByVal ptno As String, ByVal visitno As String, ByVal opnkey As String, ByVal docode As String) As DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim objAppSettings As AppSettings = New AppSettings
        Dim SQL As String = ""

        Dim dt As New DataTable

        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            sClinicalUser = objAppSettings.GetClinicalUser

            cmd.Connection = con
            SQL = " SELECT * "
            SQL += " FROM "
            SQL += "   " + sClinicalUser + "INFERTILITY_OBST"
            SQL += " WHERE "
            SQL += " PT_NO ='" & SqlText(ptno) & "' and VSC_SLNO = '" & SqlText(visitno) & "' and OPN_KEY = '" & SqlText(opnkey) & "' and DO_CODE='" & SqlText(docode) & "' "
            ' The hospital filter uses the child table's own column name, which differs from the
            ' parent's INC_MHCODE.
            SQL = SQL & " and IOC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"
            cmd.CommandText = SQL

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the semen child rows for the same key set, filtered on ISC_MHCODE. There is no ORDER
    ''' BY, and errors yield Nothing.
    ''' </summary>
    Public Function GetSemen_Data(ByVal ptno As String, ByVal visitno As String, ByVal opnkey As String, ByVal docode As String) As DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim objAppSettings As AppSettings = New AppSettings
        Dim SQL As String = ""

        Dim dt As New DataTable

        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            cmd.Connection = con
            SQL = " SELECT * "
            SQL += " FROM "
            SQL += "   " + sClinicalUser + "INFERTILITY_SEMEN"
            SQL += " WHERE "
            SQL += " PT_NO ='" & SqlText(ptno) & "' and VSC_SLNO = '" & SqlText(visitno) & "' and OPN_KEY = '" & SqlText(opnkey) & "' and DO_CODE='" & SqlText(docode) & "' "
            SQL = SQL & " and ISC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"
            cmd.CommandText = SQL

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the follicle columns from every INFERTILITY row for this patient and doctor in the
    ''' session hospital that has IFD_FSDATE set and was created no later than the end of
    ''' visitdate's day, newest IFD_FSDATE first. This gives the history across visits up to the
    ''' given visit.
    ''' </summary>
    Public Function GetFolicleList(ByVal ptno As String, ByVal docode As String, ByVal visitdate As DateTime) As DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim objAppSettings As AppSettings = New AppSettings
        Dim SQL As String = ""

        Dim dt As New DataTable

        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            sClinicalUser = objAppSettings.GetClinicalUser

            cmd.Connection = con
            SQL = " SELECT  IFD_FSDATE,IFN_FSDAY,IFN_FSENDOM,IFC_FSUNIT,IFC_FSROV,IFC_FSLOV,IFC_FSPOM,IFC_FSREMARKS "
            SQL += " FROM "
            SQL += "   " + sClinicalUser + "INFERTILITY "
            SQL += " WHERE "
            SQL += " PT_NO ='" & SqlText(ptno) & "' and  DO_CODE='" & SqlText(docode) & "' "
            ' Rows saved from pages other than "FOS" normally leave IFD_FSDATE NULL, and this
            ' condition drops them.
            SQL = SQL & " and INC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' and IFD_FSDATE is not null"
            ' Appending 23:59:59 and parsing with hh24 includes the whole visit day, so a row
            ' created at 18:30 that day still qualifies. IND_DATE holds the sysdate from Create.
            ' Oracle format elements ignore case, so MM here means month, as in the other masks.
            SQL = SQL & " and  IND_DATE <= TO_DATE ('" & visitdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            SQL += "  order by IFD_FSDATE desc"
            cmd.CommandText = SQL

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the visits that have an infertility record for the patient, with the visit date cut to
    ''' the day, the doctor's name with its salutation alias, the consultation key and the hospital
    ''' description. Unlike the other reads, it has no session hospital filter, so it covers all
    ''' hospitals. Rows come back newest first.
    ''' </summary>
    Public Function GetPreviousVisitdates(ByVal Ptno As String) As DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim objAppSettings As AppSettings = New AppSettings
        Dim SQL As String = ""
        Dim dt As New DataTable
        Dim oldval As String = ""
        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            cmd.Connection = con
            ' DISTINCT applies to all selected columns. Two records on the same day with different
            ' doctors or consultation keys therefore stay as separate rows.
            SQL = "SELECT DISTINCT TRUNC(VISITMAST.VSD_DATE) visitDate, "
            SQL += "  VISITMAST.VSC_SLNO AS Slno, "
            SQL += "    INF.DO_CODE, "
            SQL += "  NVL(S.SAC_ALIAS,'Dr') AS SalutAlias, "
            SQL += "  D.DOC_NAME,INF.OPN_KEY, "
            SQL += "  INF.INC_MHCODE, "
            SQL += "  MH.MHC_DESC "
            ' Only INFERTILITY carries the clinical prefix. VISITMAST, DOCTOR, MULTIHOSPITAL and
            ' salutation are resolved by name from the connection's default schema.
            SQL = SQL & "FROM " & sClinicalUser & "INFERTILITY INF, "
            SQL += "  VISITMAST, "
            SQL += "  DOCTOR D, "
            SQL += "  MULTIHOSPITAL MH, "
            SQL += "  salutation S "
            SQL = SQL & "WHERE INF.pt_no         = '" & SqlText(Ptno) & "' "
            SQL += "AND VISITMAST.VSC_SLNO = INF.VSC_SLNO "
            SQL += "AND INF.Do_code         =D.DO_CODE "
            SQL += "AND INF.INC_MHCODE      =MH.MH_CODE "
            ' The (+) outer join keeps doctors that have no salutation row. NVL then shows 'Dr'
            ' for them.
            SQL += "AND D.SA_CODE          =S.SA_CODE(+) "
            SQL += "ORDER BY visitDate DESC"
            cmd.CommandText = SQL
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the patient's INFERTILITY rows for a doctor in the session hospital, each joined to
    ''' its OPPATIENTCONSULT row by OPN_KEY and ordered by the consultation date. SELECT * brings
    ''' back the columns of both tables. Errors yield Nothing.
    ''' </summary>
    Public Function GetInfertilityDatabyDate(ByVal ptno As String, ByVal fromdate As DateTime, ByVal todate As DateTime, ByVal docode As String) As DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim objAppSettings As AppSettings = New AppSettings
        Dim SQL As String = ""
        Dim dt As New DataTable
        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            cmd.Connection = con
            SQL = " SELECT * "
            SQL += " FROM "
            SQL += "   " + sClinicalUser + "INFERTILITY," + sClinicalUser + "OPPATIENTCONSULT "
            SQL += " WHERE   "
            ' With the (+) outer join, infertility rows that have no consultation row are still
            ' returned, with NULL consultation columns, as long as no date range is applied.
            SQL += "  INFERTILITY.OPN_KEY=OPPATIENTCONSULT.OPN_KEY(+) and "
            SQL += "  INFERTILITY.PT_NO ='" & SqlText(ptno) & "'   and INFERTILITY.DO_CODE='" & SqlText(docode) & "' "
            ' The range is applied only when both dates differ from Nothing. If either one is the
            ' default value, the range is skipped and all dates are returned.
            If todate <> Nothing And fromdate <> Nothing Then
                ' The range runs inclusively from 00:00:00 on fromdate to 23:59:59 on todate. A
                ' row without a consultation has a NULL VSD_DATE and is dropped once the range
                ' applies.
                SQL += "  and OPPATIENTCONSULT.VSD_DATE BETWEEN to_date('" & fromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                SQL += "  AND to_date('" & todate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "

            End If
            SQL = SQL & " and INC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' order by OPPATIENTCONSULT.VSD_DATE"
            cmd.CommandText = SQL
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a '...' literal, turning it's into
    ''' it''s. It does not trim, unlike the Replace(Trim(...)) calls used for free text. A Nothing
    ''' value gives Nothing, which the &amp; concatenations treat as an empty string, so the field
    ''' is written as ''.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

End Class
