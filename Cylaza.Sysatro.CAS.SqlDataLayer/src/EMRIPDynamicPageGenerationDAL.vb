' Reads and writes dynamically built clinical entry pages through OleDb. GenerateTreeForType and
' DetLabelheadings return the EMR_DATAMAST rows that define a page's fields. SaveRequest,
' UpdateRequest and UpdateDynForm store field values as rows in IPCOMPLAINTEXAM or
' OPCOMPLAINTEXAM, chosen by the DTO's OPIP. SaveDynForm stores values in DYNFORMDATAMAST and
' DynFormDataDetl. Every save or update also writes rows to the matching log tables, and the Get
' methods read back current rows, lists of saves, log lists or one logged version. Each method
' opens its own connection from AppSettings, prefixes table names with GetClinicalUser, and on any
' exception hands a message to SaveTextToFile and returns Nothing. The EDN_SLNO values from the
' tree are the keys each saved entry carries, and the IcnSlno or DFC_SLNO a save returns is what
' later reads and updates take back.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

''' <summary>
''' The class has no fields. Every method creates its own AppSettings, connection and command, so
''' calls share only the database and the web session. Methods read
''' HttpContext.Current.Session("HoCode") and Request.RawUrl, so they need a live web request;
''' outside one HttpContext.Current is Nothing.
''' </summary>
Public Class EMRIPDynamicPageGenerationDAL
    ''' <summary>
    ''' Returns the active EMR_DATAMAST rows of one EDN_TYPE as a depth-first tree. Roots are rows
    ''' with no EDN_PARENTSLNO, each child follows its parent, and siblings are ordered by
    ''' EDN_ORDER. LEVEL gives each row's depth, with 1 for a root. A non-empty ednSlno keeps only
    ''' rows whose EDN_SLNO is in that comma list. An empty table means nothing matched; Nothing
    ''' means a step threw.
    ''' </summary>
    Public Function GenerateTreeForType(ByVal _Type As String, Optional ByVal ednSlno As String = "") As DataTable
        ' AppSettings supplies the table prefix, the connection string and the error sink used in
        ' the Catch block.
        Dim dc As New AppSettings
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As New DataTable
        Dim ClinicalUser As String
        Dim strSql As String = ""

        Try

            ' The returned value is glued straight onto each table name below, so any schema
            ' separator has to be part of it.
            ClinicalUser = dc.GetClinicalUser

            con.ConnectionString = dc.GetConnectionString()
            con.Open()

            cmd.Connection = con

            ' The select list is built piece by piece. NVL turns a null EDC_MANDATORY into 'N', so
            ' readers see either 'N' or a stored value and never null.
            strSql = " SELECT ROWNUM,"
            strSql = strSql & " EDN_SLNO,"
            strSql = strSql & " EDC_DESC,"
            strSql = strSql & " EDN_TYPE,"
            strSql = strSql & " EDN_ACTIVE,"
            strSql = strSql & " EDD_DATE,"
            strSql = strSql & " EDC_USERCODE,"
            strSql = strSql & " EDN_ORDER,"
            strSql = strSql & " EDC_REPKEY,"
            strSql = strSql & " EDN_PARENTSLNO,  "
            strSql = strSql & " EDC_CONTROLTYPE, "
            strSql = strSql & " EDC_CONTROLDATA,EDC_CONTROLSTYLE,EDC_CONTROLSCRIPT,EDN_PARENTFORM,EMC_TYPE,"
            strSql = strSql & " LEVEL,  "
            strSql = strSql & " NVL(EMR_DATAMAST.EDC_MANDATORY,'N') EDC_MANDATORY, "
            strSql = strSql & " EDN_TEMPLATESLNO"
            strSql = strSql & " FROM " & ClinicalUser & "EMR_DATAMAST "
            ' OleDb binds '?' placeholders by position, not by name. The AddWithValue calls must
            ' therefore follow the order of the '?' marks in the final text, and _Type is added
            ' first because its mark comes first. A Nothing _Type is bound as an empty string.
            strSql = strSql & " WHERE EDN_TYPE = ?"
            cmd.Parameters.AddWithValue("?", If(_Type, String.Empty))
            ' ednSlno is split on commas and one '?' is emitted per item. For "12,15,20" the
            ' clause becomes EDN_SLNO in (?,?,?), and the three values 12, 15 and 20 are added
            ' after _Type. Items are bound without trimming, so spaces around commas reach the
            ' database as part of the value.
            If ednSlno <> "" Then
                Dim ednSlnoList As String() = ednSlno.Split(","c)
                strSql = strSql & " AND EDN_SLNO in (" & String.Join(",", Enumerable.Repeat("?", ednSlnoList.Length)) & ") "
                For Each ednSlnoItem As String In ednSlnoList
                    cmd.Parameters.AddWithValue("?", ednSlnoItem)
                Next
            End If
            ' In a hierarchical query these WHERE conditions are checked on each row after the
            ' tree is walked; they do not prune the walk. An active row under an inactive parent
            ' is therefore still returned, and its LEVEL still counts that parent. In the same
            ' way, the EDN_SLNO list does not pull in the children of listed rows.
            strSql = strSql & " AND EDN_ACTIVE=1 "
            strSql = strSql & " START WITH EMR_DATAMAST.EDN_PARENTSLNO IS NULL "
            strSql = strSql & " CONNECT BY PRIOR EDN_SLNO = "
            strSql = strSql & " EDN_PARENTSLNO "
            ' ORDER SIBLINGS BY sorts only among rows that share a parent, so every child stays
            ' directly after its parent. A plain ORDER BY here would break that nesting.
            strSql = strSql & " ORDER SIBLINGS BY EDN_ORDER"

            cmd.CommandText = strSql

            ' Load copies all rows while the reader is open. The Using block closes the reader
            ' before the Finally disposes the command and the connection.
            Using r = cmd.ExecuteReader()
                dt.Load(r)
            End Using
            Return dt

        Catch ex As Exception
            ' On any failure, a message built from the class name, the method name, the exception
            ' text and the request URL is passed with the exception to SaveTextToFile, and Nothing
            ' is returned. Callers must test for Nothing rather than expect an exception.
            dc.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs on both the return path and the error path, so the connection is
            ' released either way.
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Stores a new set of field values for one page. OPIP = "IP" writes IPCOMPLAINTEXAM and its
    ''' log; any other value writes the OP tables. Each entry in ListOfEntry gets one main row and
    ''' one log row. All of them share a new ICN_SLNO and a new log number, inside one transaction.
    ''' The new ICN_SLNO is written back into IcnSlno and the same DTO is returned. On failure the
    ''' transaction is rolled back and Nothing is returned.
    ''' </summary>
    Public Function SaveRequest(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto) As EMRIPDynamicPageGenerationDto

        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand

        ' Declared without a value, so it stays Nothing if the connection fails to open before
        ' BeginTransaction. The Catch checks for that before rolling back.
        Dim tran As OleDb.OleDbTransaction
        Dim ClinicalUser As String

        Dim dc As New AppSettings
        Dim strSql As String = ""
        Dim CurrentSlno As String = ""

        Dim LogSlno As String = ""
        ' Captured once before any SQL runs, so every log row written by this call carries the
        ' same log time.
        Dim logTime As DateTime = DateTime.Now
        Try

            ClinicalUser = dc.GetClinicalUser
            con.ConnectionString = dc.GetConnectionString()
            con.Open()

            cmd.Connection = con
            ' Every statement below runs through cmd on this transaction, so the serial-number
            ' reads and all inserts commit or roll back together.
            tran = con.BeginTransaction
            cmd.Transaction = tran


            ' Only the exact string "IP" picks this branch. "OP", an empty value and Nothing all
            ' fall to the Else.
            If _EMRIPdynDto.OPIP = "IP" Then

                ' Next ICN_SLNO for this OPN_KEY and EDN_TYPE: MAX+1, or '1' when no row exists
                ' yet. With existing serials 1, 2 and 3 the result is 4. It is stored on the DTO
                ' so that the inserts below and the caller both see it.
                strSql = "SELECT nvl(MAX(ICN_SLNO)+1,'1') from " & ClinicalUser & "IPCOMPLAINTEXAM WHERE OPN_KEY='" & _EMRIPdynDto.OpnKey & "' AND EDN_TYPE=" & _EMRIPdynDto.EdnType
                cmd.CommandText = strSql
                _EMRIPdynDto.IcnSlno = cmd.ExecuteScalar

                ' One log number serves the whole save. It is MAX+1 over the entire
                ' IPCOMPLAINTEXAM_LOG table regardless of key, and every log row this call writes
                ' reuses it, so the number groups one save's rows.
                strSql = "SELECT nvl(MAX(LOG_SLNO)+1,'1') from " & ClinicalUser & "IPCOMPLAINTEXAM_LOG "
                cmd.CommandText = strSql
                CurrentSlno = cmd.ExecuteScalar

                ' With an empty ListOfEntry no rows are inserted. The transaction still commits
                ' and the DTO still comes back with a fresh IcnSlno.
                For Each entry As EMRIPDynamicPageGenerationEntry In _EMRIPdynDto.ListOfEntry


                    ' The numeric keys OpnKey, EdnType, IcnSlno and EdnSlno are written without
                    ' quotes, and text values inside quotes. The numeric ones must hold plain
                    ' numbers for the statement to parse.
                    strSql = " INSERT INTO " & ClinicalUser & "IPCOMPLAINTEXAM (OPN_KEY, "
                    strSql = strSql & "                             EDN_TYPE, "
                    strSql = strSql & "                             ICN_SLNO, "
                    strSql = strSql & "                             IP_NO, "
                    strSql = strSql & "                             DO_CODE, "
                    strSql = strSql & "                             TR_SLNO, "
                    strSql = strSql & "                             CV_SLNO, "
                    strSql = strSql & "                             ICD_ENTDATE, "
                    strSql = strSql & "                             EDN_SLNO, "
                    strSql = strSql & "                             ICC_DATA, "
                    strSql = strSql & "                             US_CODE,ICC_MHCODE) "
                    strSql = strSql & "     VALUES (" & _EMRIPdynDto.OpnKey & ","
                    strSql = strSql & _EMRIPdynDto.EdnType & ","
                    strSql = strSql & _EMRIPdynDto.IcnSlno & ","
                    strSql = strSql & "'" & _EMRIPdynDto.IpNo & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.DoctorCode & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.TransSlNo & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.CVSlNo & "', "
                    ' CdEntDate is formatted with the invariant culture as 12-hour time with an
                    ' AM/PM marker, matching the to_date mask. The web server's regional settings
                    ' therefore do not change how the database reads the text.
                    strSql = strSql & "to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'), "
                    strSql = strSql & entry.EdnSlno & ","
                    ' Single quotes in IccData are replaced with spaces before the value is put
                    ' between quotes, so a quote in the data cannot end the literal early. The
                    ' stored text therefore differs from the input wherever it held a quote. A
                    ' Nothing IccData throws here and aborts the whole save.
                    strSql = strSql & "'" & entry.IccData.Replace("'", " ") & "', "
                    ' ICC_MHCODE comes from the session value HoCode, not from the DTO, so rows
                    ' are tagged with whatever HoCode the current session holds.
                    strSql = strSql & "'" & _EMRIPdynDto.UserCode & "','" & HttpContext.Current.Session("HoCode") & "') "
                    cmd.CommandText = strSql
                    cmd.ExecuteNonQuery()

                    ' Log copy of the row just inserted, with LOG_SLNO and LOG_DATE added. This IP
                    ' log insert has no ICC_MHCODE column.
                    strSql = " INSERT INTO " & ClinicalUser & "IPCOMPLAINTEXAM_LOG ("
                    strSql = strSql & "                             LOG_SLNO, "
                    strSql = strSql & "                             OPN_KEY, "
                    strSql = strSql & "                             EDN_TYPE, "
                    strSql = strSql & "                             ICN_SLNO, "
                    strSql = strSql & "                             IP_NO, "
                    strSql = strSql & "                             DO_CODE, "
                    strSql = strSql & "                             TR_SLNO, "
                    strSql = strSql & "                             CV_SLNO, "
                    strSql = strSql & "                             ICD_ENTDATE, "
                    strSql = strSql & "                             EDN_SLNO, "
                    strSql = strSql & "                             ICC_DATA, "
                    strSql = strSql & "                             US_CODE, "
                    strSql = strSql & "                             LOG_DATE) "
                    strSql = strSql & "     VALUES (" & CurrentSlno & ","
                    strSql = strSql & _EMRIPdynDto.OpnKey & ","
                    strSql = strSql & _EMRIPdynDto.EdnType & ","
                    strSql = strSql & _EMRIPdynDto.IcnSlno & ","
                    strSql = strSql & "'" & _EMRIPdynDto.IpNo & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.DoctorCode & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.TransSlNo & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.CVSlNo & "', "
                    strSql = strSql & "to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'), "
                    strSql = strSql & entry.EdnSlno & ","
                    strSql = strSql & "'" & entry.IccData.Replace("'", " ") & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.UserCode & "', "
                    ' LOG_DATE takes logTime from the start of the call, formatted the same way as
                    ' CdEntDate.
                    strSql = strSql & "to_date('" & logTime.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am')) "
                    cmd.CommandText = strSql
                    cmd.ExecuteNonQuery()

                Next

            Else

                ' OP counterpart of the IP serial read: MAX(ICN_SLNO)+1 for this OPN_KEY and
                ' EDN_TYPE in OPCOMPLAINTEXAM, or '1' for the first save.
                strSql = "SELECT nvl(MAX(ICN_SLNO)+1,'1') from " & ClinicalUser & "OPCOMPLAINTEXAM WHERE OPN_KEY='" & _EMRIPdynDto.OpnKey & "'  AND EDN_TYPE=" & _EMRIPdynDto.EdnType
                cmd.CommandText = strSql
                _EMRIPdynDto.IcnSlno = cmd.ExecuteScalar


                ' The OP log numbers its rows in OL_SLNO. As on the IP side, one value is read
                ' over the whole table and shared by all log rows of this save.
                strSql = "SELECT nvl(MAX(OL_SLNO)+1,'1') from " & ClinicalUser & "OPCOMPLAINTEXAM_LOG "
                cmd.CommandText = strSql
                LogSlno = cmd.ExecuteScalar

                For Each entry As EMRIPDynamicPageGenerationEntry In _EMRIPdynDto.ListOfEntry


                    ' OP rows carry VisitSlNo in VSC_SLNO where IP rows carry IpNo in IP_NO. The
                    ' other columns match the IP insert, with OCC_MHCODE taking the session
                    ' HoCode.
                    strSql = " INSERT INTO " & ClinicalUser & "OPCOMPLAINTEXAM (OPN_KEY, "
                    strSql = strSql & "                             EDN_TYPE, "
                    strSql = strSql & "                             ICN_SLNO, "
                    strSql = strSql & "                             VSC_SLNO, "
                    strSql = strSql & "                             DO_CODE, "
                    strSql = strSql & "                             TR_SLNO, "
                    strSql = strSql & "                             CV_SLNO, "
                    strSql = strSql & "                             ICD_ENTDATE, "
                    strSql = strSql & "                             EDN_SLNO, "
                    strSql = strSql & "                             ICC_DATA, "
                    strSql = strSql & "                             US_CODE,OCC_MHCODE) "
                    strSql = strSql & "     VALUES (" & _EMRIPdynDto.OpnKey & ","
                    strSql = strSql & _EMRIPdynDto.EdnType & ","
                    strSql = strSql & _EMRIPdynDto.IcnSlno & ","
                    strSql = strSql & "'" & _EMRIPdynDto.VisitSlNo & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.DoctorCode & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.TransSlNo & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.CVSlNo & "', "
                    strSql = strSql & "to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'), "
                    strSql = strSql & entry.EdnSlno & ","
                    strSql = strSql & "'" & entry.IccData.Replace("'", " ") & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.UserCode & "','" & HttpContext.Current.Session("HoCode") & "') "
                    cmd.CommandText = strSql
                    cmd.ExecuteNonQuery()


                    ' Unlike the IP log, the OP log stores OCC_MHCODE and names its date columns
                    ' OLD_ENTDATE and OLD_DATE. OL_SLNO is passed as quoted text.
                    strSql = " INSERT INTO " & ClinicalUser & "OPCOMPLAINTEXAM_LOG (OL_SLNO,OPN_KEY, "
                    strSql = strSql & "                             EDN_TYPE, "
                    strSql = strSql & "                             ICN_SLNO, "
                    strSql = strSql & "                             VSC_SLNO, "
                    strSql = strSql & "                             DO_CODE, "
                    strSql = strSql & "                             TR_SLNO, "
                    strSql = strSql & "                             CV_SLNO, "
                    strSql = strSql & "                             OLD_ENTDATE, "
                    strSql = strSql & "                             EDN_SLNO, "
                    strSql = strSql & "                             ICC_DATA, "
                    strSql = strSql & "                             US_CODE,OCC_MHCODE,OLD_DATE) "
                    strSql = strSql & "     VALUES ('" & LogSlno & "'," & _EMRIPdynDto.OpnKey & ","
                    strSql = strSql & _EMRIPdynDto.EdnType & ","
                    strSql = strSql & _EMRIPdynDto.IcnSlno & ","
                    strSql = strSql & "'" & _EMRIPdynDto.VisitSlNo & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.DoctorCode & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.TransSlNo & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.CVSlNo & "', "
                    strSql = strSql & "to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'), "
                    strSql = strSql & entry.EdnSlno & ","
                    strSql = strSql & "'" & entry.IccData.Replace("'", " ") & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.UserCode & "', "
                    strSql = strSql & "'" & HttpContext.Current.Session("HoCode") & "', "
                    ' OLD_DATE takes logTime, so all OP log rows of this call share one timestamp.
                    strSql = strSql & " TO_DATE('" & logTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss AM'))"
                    cmd.CommandText = strSql
                    cmd.ExecuteNonQuery()

                Next

            End If


            ' Commit is reached only after every insert has succeeded. Any exception before it
            ' jumps to the Catch and rolls back, leaving neither main rows nor log rows.
            tran.Commit()

            Return _EMRIPdynDto

        Catch ex As Exception
            dc.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rollback runs only when a transaction was started; a failure in Open leaves tran as
            ' Nothing.
            If tran IsNot Nothing Then tran.Rollback()
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Re-saves the values of an existing page identified by OpnKey, EdnType and IcnSlno. It first
    ''' blanks ICC_DATA on all of that page's rows. Then, for each entry, it updates the matching
    ''' row if one exists or inserts it if not, and writes a log row. Fields missing from
    ''' ListOfEntry are therefore left blank rather than keeping their old values. All steps share
    ''' one transaction. The DTO comes back unchanged on success, and Nothing is returned on
    ''' failure.
    ''' </summary>
    Public Function UpdateRequest(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto) As EMRIPDynamicPageGenerationDto

        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand

        Dim tran As OleDb.OleDbTransaction
        Dim ClinicalUser As String

        Dim dc As New AppSettings
        Dim strSql As String = ""
        Dim CurrentSlno As String = ""

        Dim LogSlno As String = ""
        Dim logTime As DateTime = DateTime.Now
        Try

            ClinicalUser = dc.GetClinicalUser
            con.ConnectionString = dc.GetConnectionString()
            con.Open()

            cmd.Connection = con
            tran = con.BeginTransaction
            cmd.Transaction = tran

            If _EMRIPdynDto.OPIP = "IP" Then

                ' Clears every row of this page, keyed by OPN_KEY, EDN_TYPE, ICN_SLNO, IP_NO and
                ' the session HoCode, and stamps ICD_EDDATE with the database time. The loop below
                ' then only has to restore the values that are still sent.
                strSql = " UPDATE " & ClinicalUser & "IPCOMPLAINTEXAM "
                strSql = strSql & "   SET ICC_DATA =''"
                strSql = strSql & ",ICD_EDDATE=sysdate "
                strSql = strSql & " WHERE OPN_KEY=" & _EMRIPdynDto.OpnKey
                strSql = strSql & "      AND EDN_TYPE=" & _EMRIPdynDto.EdnType
                strSql = strSql & "      AND ICN_SLNO=" & _EMRIPdynDto.IcnSlno
                strSql = strSql & "      AND IP_NO='" & _EMRIPdynDto.IpNo & "'"
                strSql = strSql & "      AND ICC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"
                cmd.CommandText = strSql
                cmd.ExecuteNonQuery()

                ' One log number serves this whole update: MAX+1 over the full IP log. Each
                ' entry's log row reuses it, which groups the update in the log.
                strSql = "SELECT nvl(MAX(LOG_SLNO)+1,'1') from " & ClinicalUser & "IPCOMPLAINTEXAM_LOG "
                cmd.CommandText = strSql
                CurrentSlno = cmd.ExecuteScalar

                For Each entry As EMRIPDynamicPageGenerationEntry In _EMRIPdynDto.ListOfEntry


                    ' Counts existing rows for this entry's EDN_SLNO under the page's keys to
                    ' choose between UPDATE and INSERT. A count of 0 means the field has no row
                    ' yet under this ICN_SLNO.
                    strSql = "Select count(EDN_SLNO) from " & ClinicalUser & "IPCOMPLAINTEXAM "
                    strSql = strSql & " WHERE OPN_KEY=" & _EMRIPdynDto.OpnKey
                    strSql = strSql & "      AND EDN_TYPE=" & _EMRIPdynDto.EdnType
                    strSql = strSql & "      AND EDN_SLNO=" & entry.EdnSlno
                    strSql = strSql & "      AND ICN_SLNO=" & _EMRIPdynDto.IcnSlno
                    strSql = strSql & "      AND IP_NO='" & _EMRIPdynDto.IpNo & "'"
                    cmd.CommandText = strSql
                    Dim EdnCount As Integer = 0
                    EdnCount = Convert.ToInt32(cmd.ExecuteScalar)

                    ' For an existing row, the value, US_CODE, DO_CODE and ICD_EDDATE are
                    ' overwritten. ICD_ENTDATE, TR_SLNO and CV_SLNO keep their first-save values.
                    If EdnCount > 0 Then

                        strSql = " UPDATE " & ClinicalUser & "IPCOMPLAINTEXAM "
                        strSql = strSql & "   SET ICC_DATA ='" & entry.IccData.Replace("'", " ") & "'"
                        strSql = strSql & " , US_CODE = '" & _EMRIPdynDto.UserCode & "'"
                        strSql = strSql & ",ICD_EDDATE=sysdate, "
                        strSql = strSql & "   DO_CODE ='" & _EMRIPdynDto.DoctorCode & "' "
                        strSql = strSql & " WHERE OPN_KEY=" & _EMRIPdynDto.OpnKey
                        strSql = strSql & "      AND EDN_TYPE=" & _EMRIPdynDto.EdnType
                        strSql = strSql & "      AND EDN_SLNO=" & entry.EdnSlno
                        strSql = strSql & "      AND ICN_SLNO=" & _EMRIPdynDto.IcnSlno
                        strSql = strSql & "      AND IP_NO='" & _EMRIPdynDto.IpNo & "'"
                        strSql = strSql & "      AND ICC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"
                    Else
                        strSql = " INSERT INTO " & ClinicalUser & "IPCOMPLAINTEXAM (OPN_KEY, "
                        strSql = strSql & "                             EDN_TYPE, "
                        strSql = strSql & "                             ICN_SLNO, "
                        strSql = strSql & "                             IP_NO, "
                        strSql = strSql & "                             DO_CODE, "
                        strSql = strSql & "                             TR_SLNO, "
                        strSql = strSql & "                             CV_SLNO, "
                        strSql = strSql & "                             ICD_ENTDATE, "
                        strSql = strSql & "                             EDN_SLNO, "
                        strSql = strSql & "                             ICC_DATA, "
                        strSql = strSql & "                             US_CODE,ICC_MHCODE) "
                        strSql = strSql & "     VALUES (" & _EMRIPdynDto.OpnKey & ","
                        strSql = strSql & _EMRIPdynDto.EdnType & ","
                        strSql = strSql & _EMRIPdynDto.IcnSlno & ","
                        strSql = strSql & "'" & _EMRIPdynDto.IpNo & "', "
                        strSql = strSql & "'" & _EMRIPdynDto.DoctorCode & "', "
                        strSql = strSql & "'" & _EMRIPdynDto.TransSlNo & "', "
                        strSql = strSql & "'" & _EMRIPdynDto.CVSlNo & "', "
                        strSql = strSql & "to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'), "
                        strSql = strSql & entry.EdnSlno & ","
                        strSql = strSql & "'" & entry.IccData.Replace("'", " ") & "', "
                        strSql = strSql & "'" & _EMRIPdynDto.UserCode & "','" & HttpContext.Current.Session("HoCode") & "') "

                    End If

                    ' Runs whichever statement the branch above built. The command is reused, so
                    ' strSql must be fully rebuilt on each pass.
                    cmd.CommandText = strSql
                    cmd.ExecuteNonQuery()

                    ' The log row records the value as sent in this update, tagged with this
                    ' update's shared LOG_SLNO and logTime.
                    strSql = " INSERT INTO " & ClinicalUser & "IPCOMPLAINTEXAM_LOG ("
                    strSql = strSql & "                             LOG_SLNO, "
                    strSql = strSql & "                             OPN_KEY, "
                    strSql = strSql & "                             EDN_TYPE, "
                    strSql = strSql & "                             ICN_SLNO, "
                    strSql = strSql & "                             IP_NO, "
                    strSql = strSql & "                             DO_CODE, "
                    strSql = strSql & "                             TR_SLNO, "
                    strSql = strSql & "                             CV_SLNO, "
                    strSql = strSql & "                             ICD_ENTDATE, "
                    strSql = strSql & "                             EDN_SLNO, "
                    strSql = strSql & "                             ICC_DATA, "
                    strSql = strSql & "                             US_CODE, "
                    strSql = strSql & "                             LOG_DATE) "
                    strSql = strSql & "     VALUES (" & CurrentSlno & ","
                    strSql = strSql & _EMRIPdynDto.OpnKey & ","
                    strSql = strSql & _EMRIPdynDto.EdnType & ","
                    strSql = strSql & _EMRIPdynDto.IcnSlno & ","
                    strSql = strSql & "'" & _EMRIPdynDto.IpNo & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.DoctorCode & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.TransSlNo & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.CVSlNo & "', "
                    strSql = strSql & "to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'), "
                    strSql = strSql & entry.EdnSlno & ","
                    strSql = strSql & "'" & entry.IccData.Replace("'", " ") & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.UserCode & "',"
                    strSql = strSql & "to_date('" & logTime.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am')) "
                    cmd.CommandText = strSql
                    cmd.ExecuteNonQuery()

                Next

            Else

                ' OP clear step. Val turns an empty or non-numeric IcnSlno into 0 rather than
                ' leaving a gap in the SQL text; for example, Val("7") is 7 and Val("") is 0.
                strSql = " UPDATE " & ClinicalUser & "OPCOMPLAINTEXAM "
                strSql = strSql & "   SET ICC_DATA =''"
                strSql = strSql & ",ICD_EDDATE=sysdate"
                strSql = strSql & " WHERE OPN_KEY=" & _EMRIPdynDto.OpnKey
                strSql = strSql & "      AND EDN_TYPE=" & _EMRIPdynDto.EdnType
                strSql = strSql & "      AND ICN_SLNO=" & Val(_EMRIPdynDto.IcnSlno)
                strSql = strSql & "      AND VSC_SLNO='" & _EMRIPdynDto.VisitSlNo & "'"
                strSql = strSql & "      AND OCC_MHCODE ='" & HttpContext.Current.Session("HoCode") & "'"
                cmd.CommandText = strSql
                cmd.ExecuteNonQuery()

                ' OP log number for this update, shared by every OP log row written below.
                strSql = "SELECT nvl(MAX(OL_SLNO)+1,'1') from " & ClinicalUser & "OPCOMPLAINTEXAM_LOG "
                cmd.CommandText = strSql
                LogSlno = cmd.ExecuteScalar

                For Each entry As EMRIPDynamicPageGenerationEntry In _EMRIPdynDto.ListOfEntry


                    ' Existence check for this entry. On the OP side it filters on OPN_KEY,
                    ' EDN_TYPE, EDN_SLNO and ICN_SLNO.
                    strSql = "Select count(EDN_SLNO) from " & ClinicalUser & "OPCOMPLAINTEXAM "
                    strSql = strSql & " WHERE OPN_KEY=" & _EMRIPdynDto.OpnKey
                    strSql = strSql & "      AND EDN_TYPE=" & _EMRIPdynDto.EdnType
                    strSql = strSql & "      AND EDN_SLNO=" & entry.EdnSlno
                    strSql = strSql & "      AND ICN_SLNO=" & Val(_EMRIPdynDto.IcnSlno)
                    cmd.CommandText = strSql
                    Dim EdnCount As Integer = 0
                    EdnCount = Convert.ToInt32(cmd.ExecuteScalar)

                    ' Same update-or-insert choice as on the IP side. The OP UPDATE is scoped by
                    ' OCC_MHCODE from the session rather than by IP_NO.
                    If EdnCount > 0 Then

                        strSql = " UPDATE " & ClinicalUser & "OPCOMPLAINTEXAM "
                        strSql = strSql & "   SET ICC_DATA ='" & entry.IccData.Replace("'", " ") & "'"
                        strSql = strSql & " , US_CODE = '" & _EMRIPdynDto.UserCode & "'"
                        strSql = strSql & ",ICD_EDDATE=sysdate, "
                        strSql = strSql & "   DO_CODE ='" & _EMRIPdynDto.DoctorCode & "'"
                        strSql = strSql & " WHERE OPN_KEY=" & _EMRIPdynDto.OpnKey
                        strSql = strSql & "      AND EDN_TYPE=" & _EMRIPdynDto.EdnType
                        strSql = strSql & "      AND EDN_SLNO=" & entry.EdnSlno
                        strSql = strSql & "      AND ICN_SLNO=" & Val(_EMRIPdynDto.IcnSlno)
                        strSql = strSql & "      AND OCC_MHCODE ='" & HttpContext.Current.Session("HoCode") & "'"

                    Else
                        ' The inserted row uses Val(IcnSlno), so it joins the page's existing
                        ' serial.
                        strSql = " INSERT INTO " & ClinicalUser & "OPCOMPLAINTEXAM (OPN_KEY, "
                        strSql = strSql & "                             EDN_TYPE, "
                        strSql = strSql & "                             ICN_SLNO, "
                        strSql = strSql & "                             VSC_SLNO, "
                        strSql = strSql & "                             DO_CODE, "
                        strSql = strSql & "                             TR_SLNO, "
                        strSql = strSql & "                             CV_SLNO, "
                        strSql = strSql & "                             ICD_ENTDATE, "
                        strSql = strSql & "                             EDN_SLNO, "
                        strSql = strSql & "                             ICC_DATA, "
                        strSql = strSql & "                             US_CODE,OCC_MHCODE) "
                        strSql = strSql & "     VALUES (" & _EMRIPdynDto.OpnKey & ","
                        strSql = strSql & _EMRIPdynDto.EdnType & ","
                        strSql = strSql & Val(_EMRIPdynDto.IcnSlno) & ","
                        strSql = strSql & "'" & _EMRIPdynDto.VisitSlNo & "', "
                        strSql = strSql & "'" & _EMRIPdynDto.DoctorCode & "', "
                        strSql = strSql & "'" & _EMRIPdynDto.TransSlNo & "', "
                        strSql = strSql & "'" & _EMRIPdynDto.CVSlNo & "', "
                        strSql = strSql & "to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'), "
                        strSql = strSql & entry.EdnSlno & ","
                        strSql = strSql & "'" & entry.IccData.Replace("'", " ") & "', "
                        strSql = strSql & "'" & _EMRIPdynDto.UserCode & "','" & HttpContext.Current.Session("HoCode") & "') "
                    End If

                    cmd.CommandText = strSql
                    cmd.ExecuteNonQuery()


                    ' OP log row for this entry, with the shared OL_SLNO, the session HoCode and
                    ' logTime as OLD_DATE.
                    strSql = " INSERT INTO " & ClinicalUser & "OPCOMPLAINTEXAM_LOG (OL_SLNO,OPN_KEY, "
                    strSql = strSql & "                             EDN_TYPE, "
                    strSql = strSql & "                             ICN_SLNO, "
                    strSql = strSql & "                             VSC_SLNO, "
                    strSql = strSql & "                             DO_CODE, "
                    strSql = strSql & "                             TR_SLNO, "
                    strSql = strSql & "                             CV_SLNO, "
                    strSql = strSql & "                             OLD_ENTDATE, "
                    strSql = strSql & "                             EDN_SLNO, "
                    strSql = strSql & "                             ICC_DATA, "
                    strSql = strSql & "                             US_CODE,OCC_MHCODE,OLD_DATE) "
                    strSql = strSql & "     VALUES ('" & LogSlno & "'," & _EMRIPdynDto.OpnKey & ","
                    strSql = strSql & _EMRIPdynDto.EdnType & ","
                    strSql = strSql & Val(_EMRIPdynDto.IcnSlno) & ","
                    strSql = strSql & "'" & _EMRIPdynDto.VisitSlNo & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.DoctorCode & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.TransSlNo & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.CVSlNo & "', "
                    strSql = strSql & "to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'), "
                    strSql = strSql & entry.EdnSlno & ","
                    strSql = strSql & "'" & entry.IccData.Replace("'", " ") & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.UserCode & "', "
                    strSql = strSql & "'" & HttpContext.Current.Session("HoCode") & "', "
                    strSql = strSql & " TO_DATE('" & logTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss AM'))"
                    cmd.CommandText = strSql
                    cmd.ExecuteNonQuery()

                Next
            End If


            ' Commit makes the clear step and the per-entry writes visible together. Other
            ' sessions see either the old values or the new ones, never a page with every value
            ' blanked.
            tran.Commit()

            Return _EMRIPdynDto

        Catch ex As Exception
            dc.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If tran IsNot Nothing Then tran.Rollback()
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves a dynamic form into DYNFORMDATAMAST, DynFormDataDetl and their log tables. An empty
    ''' DFC_SLNO means a new form: a key comes from FN_GENDYNFORMSLNO, then the master row, log
    ''' number 1, and one detail row plus one detail-log row per entry are inserted. NurseAssessment
    ''' forms may also write a Nurse_assessment row and a visit status. A non-empty DFC_SLNO means
    ''' an edit: the next log number is taken, and each entry's detail row is updated and logged.
    ''' Either way DFC_SLNO is copied to IcnSlno and the work commits as one transaction.
    ''' </summary>
    Public Function SaveDynForm(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto) As EMRIPDynamicPageGenerationDto

        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand

        Dim tran As OleDb.OleDbTransaction
        Dim ClinicalUser As String

        Dim dc As New AppSettings
        Dim strSql As String = ""
        Dim CurrentSlno As String = ""

        Dim LogSlno As String = ""
        Dim logTime As DateTime = DateTime.Now
        Try

            ClinicalUser = dc.GetClinicalUser
            con.ConnectionString = dc.GetConnectionString()
            con.Open()

            cmd.Connection = con
            tran = con.BeginTransaction
            cmd.Transaction = tran

            If String.IsNullOrEmpty(_EMRIPdynDto.DFC_SLNO) Then
                'Generate a new Dynform Slno from a DB function
                strSql = "Select " & ClinicalUser & "FN_GENDYNFORMSLNO(to_char(sysdate,'YYYY'),'" & HttpContext.Current.Session("HoCode") & "') from dual"
                ' The function is given the current year from the database clock and the session
                ' HoCode. Its result becomes the form's key for every insert below and is kept on
                ' the DTO.
                cmd.CommandText = strSql
                _EMRIPdynDto.DFC_SLNO = cmd.ExecuteScalar

                'Insert a line of master data for the form
                strSql = " Insert into " & ClinicalUser & "DYNFORMDATAMAST (DFC_SLNO, DFD_DATE, DFC_FORMTYPE, DO_CODE, VSC_SLNO,  PT_NO, IP_NO, "
                ' DFC_FORMTYPE is filled from FormAction, which the NurseAssessment step below and
                ' the form-type filters in GetEdnTypeofSavedData test against.
                strSql = strSql & " DFN_OPNKEY,DFN_IPOPNKEY, EDN_TYPE, DFD_EDDATE, US_CODE, DFC_MHCODE,PD_CODE) "
                strSql = strSql & " values('" & _EMRIPdynDto.DFC_SLNO & "', "
                strSql = strSql & " to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'), "
                strSql = strSql & " '" & _EMRIPdynDto.FormAction & "', "
                strSql = strSql & " '" & _EMRIPdynDto.DoctorCode & "', "
                ' VSC_SLNO, PT_NO and IP_NO take the first three '?' marks. Their parameters are
                ' added now, before the rest of the text exists, which works because no other '?'
                ' is added to this statement.
                strSql = strSql & " ?, "
                strSql = strSql & " ?, "
                strSql = strSql & " ?, "
                ' Nothing values are bound as empty strings, so each of the three parameters
                ' always has a value to bind.
                cmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.VisitSlNo, ""))
                cmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.PtNo, ""))
                cmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.IpNo, ""))

                ' OpnKey goes into DFN_OPNKEY for OP forms or DFN_IPOPNKEY for IP forms, never
                ' both. The other column gets null, and both get null when Val(OpnKey) is 0 or
                ' OPIP is neither value. For OPIP "IP" and OpnKey "45", the two columns get null
                ' and 45.
                If _EMRIPdynDto.OPIP = "OP" And Val(_EMRIPdynDto.OpnKey) > 0 Then
                    strSql = strSql & " " & _EMRIPdynDto.OpnKey & ", "
                Else
                    strSql = strSql & " null, "
                End If

                If _EMRIPdynDto.OPIP = "IP" And Val(_EMRIPdynDto.OpnKey) > 0 Then
                    strSql = strSql & " " & _EMRIPdynDto.OpnKey & ", "
                Else
                    strSql = strSql & " null, "
                End If

                ' EdnType is written unquoted, so it must be numeric text. PD_CODE comes from
                ' sPdCode.
                strSql = strSql & " " & _EMRIPdynDto.EdnType & ", "
                strSql = strSql & " sysdate, "
                strSql = strSql & " '" & _EMRIPdynDto.UserCode & "','" & HttpContext.Current.Session("HoCode") & "','" & _EMRIPdynDto.sPdCode & "') "
                cmd.CommandText = strSql
                cmd.ExecuteNonQuery()
                ' Clears the three visit and patient parameters so they are not bound again to the
                ' next statement, which has no '?'.
                cmd.Parameters.Clear()
                ' A new form always starts its log numbering at 1. The edit branch continues from
                ' the form's highest DFN_LOGNO.
                _EMRIPdynDto.LogSlno = 1 'First entry

                'Insert a line of master log data for the form
                strSql = " Insert into  " & ClinicalUser & "DynFormDataMast_Log (DFC_SLNO, DFN_LOGNO, US_CODE, DFD_LOGDATE) "
                ' Master log row numbered LogSlno. The same number is stamped on every detail log
                ' row below, so one log number identifies one saved version of the whole form.
                strSql = strSql & " values('" & _EMRIPdynDto.DFC_SLNO & "'," & _EMRIPdynDto.LogSlno & ",'" & _EMRIPdynDto.UserCode & "',sysdate) "
                cmd.CommandText = strSql
                cmd.ExecuteNonQuery()

                ' Each entry becomes one DynFormDataDetl row keyed by DFC_SLNO and EDN_SLNO.
                ' Unlike in the complaint-exam tables, the value is bound as a parameter, so
                ' quotes in IccData are stored unchanged.
                For Each entry As EMRIPDynamicPageGenerationEntry In _EMRIPdynDto.ListOfEntry

                    'Insert each parameter under this form
                    strSql = " Insert into " & ClinicalUser & "DynFormDataDetl  "
                    strSql = strSql & "(DFC_SLNO, EDN_SLNO, DFC_DATA, DFD_EDDATE, US_CODE) "
                    strSql = strSql & "values( "
                    strSql = strSql & "'" & _EMRIPdynDto.DFC_SLNO & "', "
                    strSql = strSql & "" & entry.EdnSlno & ", "
                    strSql = strSql & "?, "
                    strSql = strSql & "sysdate, "
                    strSql = strSql & "'" & _EMRIPdynDto.UserCode & "' "
                    strSql = strSql & ") "

                    cmd.CommandText = strSql
                    ' The command object is reused, so the previous statement's parameters are
                    ' cleared before the single DFC_DATA value is bound to the one '?'.
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add(New OleDbParameter("DFC_DATA", entry.IccData))
                    cmd.ExecuteNonQuery()

                    'For log data insertion
                    strSql = " Insert into  " & ClinicalUser & "DynFormDataDetl_Log(DFC_SLNO, DFN_LOGNO, EDN_SLNO, DFC_DATA) "
                    ' The same value is written to the detail log under this save's log number.
                    strSql = strSql & " values('" & _EMRIPdynDto.DFC_SLNO & "'," & _EMRIPdynDto.LogSlno & "," & entry.EdnSlno & ",?) "
                    cmd.CommandText = strSql
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add(New OleDbParameter("DFC_DATA", entry.IccData))
                    cmd.ExecuteNonQuery()


                Next

                ' Extra step only for NurseAssessment forms that have a visit number. Trim makes
                ' Nothing and a blank VisitSlNo both count as missing.
                If _EMRIPdynDto.FormAction = "NurseAssessment" AndAlso Trim(_EMRIPdynDto.VisitSlNo) <> "" Then
                    ' A DynVisitDate left at its default has Ticks 0, which skips the
                    ' nurse-assessment insert.
                    If _EMRIPdynDto.DynVisitDate.Ticks > 0 Then
                        ' Counts existing Nurse_assessment rows for this patient, visit and
                        ' doctor, so this path adds at most one row for that combination.
                        strSql = "select count(*) from " & ClinicalUser & "Nurse_assessment where pt_no=? and vsc_slno=? and do_code='" & _EMRIPdynDto.DoctorCode & "'"
                        cmd.CommandText = strSql
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.PtNo, ""))
                        cmd.Parameters.AddWithValue("?", _EMRIPdynDto.VisitSlNo)
                        ' Runs only when no row exists; the count is compared with 0 directly.
                        If cmd.ExecuteScalar = 0 Then
                            cmd.Parameters.Clear()

                            ' NA_SLNO is MAX+1 over the whole Nurse_assessment table, or 1 when
                            ' the table is empty. With a highest value of 41, the new row gets 42.
                            strSql = "select nvl(max(NA_SLNO),0)+1 MaxSlNo from " & ClinicalUser & "nurse_assessment"
                            cmd.CommandText = strSql
                            Dim NaSlno As Integer = CType(cmd.ExecuteScalar, Integer)

                            ' NA_CODE is fixed at 1 for rows created here.
                            Dim NaCode As Integer = 1
                            strSql = " INSERT INTO " & ClinicalUser & " Nurse_assessment(NA_SLNO,NA_CODE,  VSC_SLNO, DO_CODE,"
                            strSql = strSql & " PT_NO,  VSD_DATE,"
                            strSql = strSql & "US_CODE,ENT_DATE,NAC_MHCODE, EDT_DATE) "
                            ' The two '?' marks are VSC_SLNO and then PT_NO, and the parameters
                            ' below are added in that order. Swapping them would store each value
                            ' in the other's column.
                            strSql = strSql & " VALUES ('" & NaSlno & "'," & NaCode & ",?,'" & _EMRIPdynDto.DoctorCode & "',"
                            ' DynVisitDate and the current time use a 24-hour format with the
                            ' matching hh24 mask. NAC_MHCODE comes from MultiHospitalCode, not
                            ' from the session HoCode used elsewhere.
                            strSql = strSql & "?,to_date('" & _EMRIPdynDto.DynVisitDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                            strSql = strSql & "'" & _EMRIPdynDto.UserCode & "',sysdate,'" & _EMRIPdynDto.MultiHospitalCode & "',to_date('" & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'))"

                            cmd.CommandText = strSql
                            cmd.Parameters.AddWithValue("?", _EMRIPdynDto.VisitSlNo)
                            cmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.PtNo, ""))
                            cmd.ExecuteNonQuery()

                            Dim OpStatus As String = ""
                            ' Reads this visit's status for the doctor; NVL makes a null status
                            ' read as 'P'.
                            strSql = "Select nvl(vsc_status,'P') vsc_status from visitdetl  where vsc_slno=? and Do_Code='" & _EMRIPdynDto.DoctorCode & "'"
                            cmd.CommandText = strSql
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("?", _EMRIPdynDto.VisitSlNo)
                            OpStatus = cmd.ExecuteScalar

                            ' Moves the visit from 'P' to 'B'. The update's own condition leaves
                            ' alone any row whose status is 'O'.
                            If OpStatus = "P" Then
                                'Update the OPD status
                                Dim str As String = "update visitdetl set vsc_status='B' where vsc_slno=? and Do_Code='" & _EMRIPdynDto.DoctorCode & "'  and nvl(vsc_status,'P')<>'O' "
                                cmd.CommandText = str
                                cmd.Parameters.Clear()
                                cmd.Parameters.AddWithValue("?", _EMRIPdynDto.VisitSlNo)
                                Dim Sts As Integer = cmd.ExecuteNonQuery
                            End If
                        End If

                    End If

                End If

            Else
                'Edit form / already saved form update
                strSql = "Select nvl(Max(DFN_LOGNO),0)+1 from " & ClinicalUser & "DynFormDataMast_Log where DFC_SLNO='" & _EMRIPdynDto.DFC_SLNO & "'"
                ' Edit path: the next log number for this form only. If logs 1 and 2 exist, this
                ' version is 3; a form with no log rows yet gets 1.
                cmd.CommandText = strSql
                _EMRIPdynDto.LogSlno = cmd.ExecuteScalar

                'Insert a line of master log data for the form
                strSql = " Insert into  " & ClinicalUser & "DynFormDataMast_Log (DFC_SLNO, DFN_LOGNO, US_CODE, DFD_LOGDATE) "
                ' The master row itself is not changed on edit; only this log row records who
                ' edited and when.
                strSql = strSql & " values('" & _EMRIPdynDto.DFC_SLNO & "'," & _EMRIPdynDto.LogSlno & ",'" & _EMRIPdynDto.UserCode & "',sysdate) "
                cmd.CommandText = strSql
                cmd.ExecuteNonQuery()
                ' Each entry updates its existing detail row. An EDN_SLNO with no detail row gets
                ' no insert on this path, so its UPDATE changes nothing, while its detail-log row
                ' is still written.
                For Each entry As EMRIPDynamicPageGenerationEntry In _EMRIPdynDto.ListOfEntry

                    strSql = " update " & ClinicalUser & "DynFormDataDetl set  DFC_DATA=?,DFD_EDDATE=sysdate where DFC_SLNO='" & _EMRIPdynDto.DFC_SLNO & "' and EDN_SLNO=" & entry.EdnSlno & " "
                    cmd.CommandText = strSql
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add(New OleDbParameter("DFC_DATA", entry.IccData))
                    cmd.ExecuteNonQuery()

                    'For log data insertion
                    strSql = " Insert into  " & ClinicalUser & "DynFormDataDetl_Log(DFC_SLNO, DFN_LOGNO, EDN_SLNO, DFC_DATA) "
                    strSql = strSql & " values('" & _EMRIPdynDto.DFC_SLNO & "'," & _EMRIPdynDto.LogSlno & "," & entry.EdnSlno & ",?) "
                    cmd.CommandText = strSql
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add(New OleDbParameter("DFC_DATA", entry.IccData))
                    cmd.ExecuteNonQuery()

                Next

            End If

            ' Copies the form key into IcnSlno, so callers read the saved key from the same
            ' property the complaint-exam saves fill.
            _EMRIPdynDto.IcnSlno = _EMRIPdynDto.DFC_SLNO

            tran.Commit()
            Return _EMRIPdynDto
        Catch ex As Exception
            dc.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If tran IsNot Nothing Then tran.Rollback()
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Runs the same sequence as UpdateRequest on IPCOMPLAINTEXAM or OPCOMPLAINTEXAM and their
    ''' logs, chosen by OPIP. It blanks the page's ICC_DATA, then updates or inserts each entry and
    ''' adds a log row. DYNFORMDATAMAST and its detail tables are not touched here. The DTO comes
    ''' back unchanged on success, and Nothing after a rollback.
    ''' </summary>
    Public Function UpdateDynForm(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto) As EMRIPDynamicPageGenerationDto

        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand

        Dim tran As OleDb.OleDbTransaction
        Dim ClinicalUser As String

        Dim dc As New AppSettings
        Dim strSql As String = ""
        Dim CurrentSlno As String = ""

        Dim LogSlno As String = ""
        Dim logTime As DateTime = DateTime.Now
        Try

            ClinicalUser = dc.GetClinicalUser
            con.ConnectionString = dc.GetConnectionString()
            con.Open()

            cmd.Connection = con
            tran = con.BeginTransaction
            cmd.Transaction = tran

            If _EMRIPdynDto.OPIP = "IP" Then

                ' Clear step keyed by OPN_KEY, EDN_TYPE, ICN_SLNO, IP_NO and the session HoCode,
                ' so entries missing from ListOfEntry end up blank after commit.
                strSql = " UPDATE " & ClinicalUser & "IPCOMPLAINTEXAM "
                strSql = strSql & "   SET ICC_DATA =''"
                strSql = strSql & ",ICD_EDDATE=sysdate "
                strSql = strSql & " WHERE OPN_KEY=" & _EMRIPdynDto.OpnKey
                strSql = strSql & "      AND EDN_TYPE=" & _EMRIPdynDto.EdnType
                strSql = strSql & "      AND ICN_SLNO=" & _EMRIPdynDto.IcnSlno
                strSql = strSql & "      AND IP_NO='" & _EMRIPdynDto.IpNo & "'"
                strSql = strSql & "      AND ICC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"
                cmd.CommandText = strSql
                cmd.ExecuteNonQuery()

                ' Shared IP log number for every log row of this call.
                strSql = "SELECT nvl(MAX(LOG_SLNO)+1,'1') from " & ClinicalUser & "IPCOMPLAINTEXAM_LOG "
                cmd.CommandText = strSql
                CurrentSlno = cmd.ExecuteScalar

                For Each entry As EMRIPDynamicPageGenerationEntry In _EMRIPdynDto.ListOfEntry


                    ' Existence test that decides between UPDATE and INSERT for this EDN_SLNO.
                    strSql = "Select count(EDN_SLNO) from " & ClinicalUser & "IPCOMPLAINTEXAM "
                    strSql = strSql & " WHERE OPN_KEY=" & _EMRIPdynDto.OpnKey
                    strSql = strSql & "      AND EDN_TYPE=" & _EMRIPdynDto.EdnType
                    strSql = strSql & "      AND EDN_SLNO=" & entry.EdnSlno
                    strSql = strSql & "      AND ICN_SLNO=" & _EMRIPdynDto.IcnSlno
                    strSql = strSql & "      AND IP_NO='" & _EMRIPdynDto.IpNo & "'"
                    cmd.CommandText = strSql
                    Dim EdnCount As Integer = 0
                    EdnCount = Convert.ToInt32(cmd.ExecuteScalar)

                    ' An existing row keeps its entry date and transaction fields; only the value,
                    ' user, doctor and ICD_EDDATE change.
                    If EdnCount > 0 Then

                        strSql = " UPDATE " & ClinicalUser & "IPCOMPLAINTEXAM "
                        strSql = strSql & "   SET ICC_DATA ='" & entry.IccData.Replace("'", " ") & "'"
                        strSql = strSql & " , US_CODE = '" & _EMRIPdynDto.UserCode & "'"
                        strSql = strSql & ",ICD_EDDATE=sysdate, "
                        strSql = strSql & "   DO_CODE ='" & _EMRIPdynDto.DoctorCode & "'"
                        strSql = strSql & " WHERE OPN_KEY=" & _EMRIPdynDto.OpnKey
                        strSql = strSql & "      AND EDN_TYPE=" & _EMRIPdynDto.EdnType
                        strSql = strSql & "      AND EDN_SLNO=" & entry.EdnSlno
                        strSql = strSql & "      AND ICN_SLNO=" & _EMRIPdynDto.IcnSlno
                        strSql = strSql & "      AND IP_NO='" & _EMRIPdynDto.IpNo & "'"
                        strSql = strSql & "      AND ICC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"
                    Else
                        ' A field with no row yet is added under the current ICN_SLNO, so the page
                        ' gains it without a new serial.
                        strSql = " INSERT INTO " & ClinicalUser & "IPCOMPLAINTEXAM (OPN_KEY, "
                        strSql = strSql & "                             EDN_TYPE, "
                        strSql = strSql & "                             ICN_SLNO, "
                        strSql = strSql & "                             IP_NO, "
                        strSql = strSql & "                             DO_CODE, "
                        strSql = strSql & "                             TR_SLNO, "
                        strSql = strSql & "                             CV_SLNO, "
                        strSql = strSql & "                             ICD_ENTDATE, "
                        strSql = strSql & "                             EDN_SLNO, "
                        strSql = strSql & "                             ICC_DATA, "
                        strSql = strSql & "                             US_CODE,ICC_MHCODE) "
                        strSql = strSql & "     VALUES (" & _EMRIPdynDto.OpnKey & ","
                        strSql = strSql & _EMRIPdynDto.EdnType & ","
                        strSql = strSql & _EMRIPdynDto.IcnSlno & ","
                        strSql = strSql & "'" & _EMRIPdynDto.IpNo & "', "
                        strSql = strSql & "'" & _EMRIPdynDto.DoctorCode & "', "
                        strSql = strSql & "'" & _EMRIPdynDto.TransSlNo & "', "
                        strSql = strSql & "'" & _EMRIPdynDto.CVSlNo & "', "
                        strSql = strSql & "to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'), "
                        strSql = strSql & entry.EdnSlno & ","
                        strSql = strSql & "'" & entry.IccData.Replace("'", " ") & "', "
                        strSql = strSql & "'" & _EMRIPdynDto.UserCode & "','" & HttpContext.Current.Session("HoCode") & "') "
                    End If

                    cmd.CommandText = strSql
                    cmd.ExecuteNonQuery()

                    ' Log row for this entry, carrying the shared LOG_SLNO and logTime.
                    strSql = " INSERT INTO " & ClinicalUser & "IPCOMPLAINTEXAM_LOG ("
                    strSql = strSql & "                             LOG_SLNO, "
                    strSql = strSql & "                             OPN_KEY, "
                    strSql = strSql & "                             EDN_TYPE, "
                    strSql = strSql & "                             ICN_SLNO, "
                    strSql = strSql & "                             IP_NO, "
                    strSql = strSql & "                             DO_CODE, "
                    strSql = strSql & "                             TR_SLNO, "
                    strSql = strSql & "                             CV_SLNO, "
                    strSql = strSql & "                             ICD_ENTDATE, "
                    strSql = strSql & "                             EDN_SLNO, "
                    strSql = strSql & "                             ICC_DATA, "
                    strSql = strSql & "                             US_CODE, "
                    strSql = strSql & "                             LOG_DATE) "
                    strSql = strSql & "     VALUES (" & CurrentSlno & ","
                    strSql = strSql & _EMRIPdynDto.OpnKey & ","
                    strSql = strSql & _EMRIPdynDto.EdnType & ","
                    strSql = strSql & _EMRIPdynDto.IcnSlno & ","
                    strSql = strSql & "'" & _EMRIPdynDto.IpNo & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.DoctorCode & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.TransSlNo & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.CVSlNo & "', "
                    strSql = strSql & "to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'), "
                    strSql = strSql & entry.EdnSlno & ","
                    strSql = strSql & "'" & entry.IccData.Replace("'", " ") & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.UserCode & "',"
                    strSql = strSql & "to_date('" & logTime.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am')) "
                    cmd.CommandText = strSql
                    cmd.ExecuteNonQuery()

                Next

            Else

                ' OP clear step. Val(IcnSlno) keeps the SQL valid when IcnSlno is empty, which
                ' gives ICN_SLNO=0.
                strSql = " UPDATE " & ClinicalUser & "OPCOMPLAINTEXAM "
                strSql = strSql & "   SET ICC_DATA =''"
                strSql = strSql & ",ICD_EDDATE=sysdate "
                strSql = strSql & " WHERE OPN_KEY=" & _EMRIPdynDto.OpnKey
                strSql = strSql & "      AND EDN_TYPE=" & _EMRIPdynDto.EdnType
                strSql = strSql & "      AND ICN_SLNO=" & Val(_EMRIPdynDto.IcnSlno)
                strSql = strSql & "      AND VSC_SLNO='" & _EMRIPdynDto.VisitSlNo & "'"
                strSql = strSql & "      AND OCC_MHCODE ='" & HttpContext.Current.Session("HoCode") & "'"
                cmd.CommandText = strSql
                cmd.ExecuteNonQuery()

                ' Shared OP log number for this call, MAX+1 over the whole OP log, or '1' when the
                ' log is empty.
                strSql = "SELECT nvl(MAX(OL_SLNO)+1,'1') from " & ClinicalUser & "OPCOMPLAINTEXAM_LOG "
                cmd.CommandText = strSql
                LogSlno = cmd.ExecuteScalar

                For Each entry As EMRIPDynamicPageGenerationEntry In _EMRIPdynDto.ListOfEntry


                    ' OP existence test, without the visit or HoCode conditions that the clear
                    ' step uses.
                    strSql = "Select count(EDN_SLNO) from " & ClinicalUser & "OPCOMPLAINTEXAM "
                    strSql = strSql & " WHERE OPN_KEY=" & _EMRIPdynDto.OpnKey
                    strSql = strSql & "      AND EDN_TYPE=" & _EMRIPdynDto.EdnType
                    strSql = strSql & "      AND EDN_SLNO=" & entry.EdnSlno
                    strSql = strSql & "      AND ICN_SLNO=" & Val(_EMRIPdynDto.IcnSlno)
                    cmd.CommandText = strSql
                    Dim EdnCount As Integer = 0
                    EdnCount = Convert.ToInt32(cmd.ExecuteScalar)

                    If EdnCount > 0 Then

                        ' For an existing OP row, the value, user, doctor and edit time are
                        ' overwritten; OCC_MHCODE limits it to the session's HoCode.
                        strSql = " UPDATE " & ClinicalUser & "OPCOMPLAINTEXAM "
                        strSql = strSql & "   SET ICC_DATA ='" & entry.IccData.Replace("'", " ") & "'"
                        strSql = strSql & " , US_CODE = '" & _EMRIPdynDto.UserCode & "'"
                        strSql = strSql & ",ICD_EDDATE=sysdate, "
                        strSql = strSql & "   DO_CODE ='" & _EMRIPdynDto.DoctorCode & "' "
                        strSql = strSql & " WHERE OPN_KEY=" & _EMRIPdynDto.OpnKey
                        strSql = strSql & "      AND EDN_TYPE=" & _EMRIPdynDto.EdnType
                        strSql = strSql & "      AND EDN_SLNO=" & entry.EdnSlno
                        strSql = strSql & "      AND ICN_SLNO=" & Val(_EMRIPdynDto.IcnSlno)
                        strSql = strSql & "      AND OCC_MHCODE ='" & HttpContext.Current.Session("HoCode") & "'"

                    Else
                        ' New OP row for a field not yet saved under this serial, with VisitSlNo
                        ' in VSC_SLNO.
                        strSql = " INSERT INTO " & ClinicalUser & "OPCOMPLAINTEXAM (OPN_KEY, "
                        strSql = strSql & "                             EDN_TYPE, "
                        strSql = strSql & "                             ICN_SLNO, "
                        strSql = strSql & "                             VSC_SLNO, "
                        strSql = strSql & "                             DO_CODE, "
                        strSql = strSql & "                             TR_SLNO, "
                        strSql = strSql & "                             CV_SLNO, "
                        strSql = strSql & "                             ICD_ENTDATE, "
                        strSql = strSql & "                             EDN_SLNO, "
                        strSql = strSql & "                             ICC_DATA, "
                        strSql = strSql & "                             US_CODE,OCC_MHCODE) "
                        strSql = strSql & "     VALUES (" & _EMRIPdynDto.OpnKey & ","
                        strSql = strSql & _EMRIPdynDto.EdnType & ","
                        strSql = strSql & Val(_EMRIPdynDto.IcnSlno) & ","
                        strSql = strSql & "'" & _EMRIPdynDto.VisitSlNo & "', "
                        strSql = strSql & "'" & _EMRIPdynDto.DoctorCode & "', "
                        strSql = strSql & "'" & _EMRIPdynDto.TransSlNo & "', "
                        strSql = strSql & "'" & _EMRIPdynDto.CVSlNo & "', "
                        strSql = strSql & "to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'), "
                        strSql = strSql & entry.EdnSlno & ","
                        strSql = strSql & "'" & entry.IccData.Replace("'", " ") & "', "
                        strSql = strSql & "'" & _EMRIPdynDto.UserCode & "','" & HttpContext.Current.Session("HoCode") & "') "

                    End If

                    cmd.CommandText = strSql
                    cmd.ExecuteNonQuery()


                    ' OP log row with the shared OL_SLNO, the session HoCode and logTime.
                    strSql = " INSERT INTO " & ClinicalUser & "OPCOMPLAINTEXAM_LOG (OL_SLNO,OPN_KEY, "
                    strSql = strSql & "                             EDN_TYPE, "
                    strSql = strSql & "                             ICN_SLNO, "
                    strSql = strSql & "                             VSC_SLNO, "
                    strSql = strSql & "                             DO_CODE, "
                    strSql = strSql & "                             TR_SLNO, "
                    strSql = strSql & "                             CV_SLNO, "
                    strSql = strSql & "                             OLD_ENTDATE, "
                    strSql = strSql & "                             EDN_SLNO, "
                    strSql = strSql & "                             ICC_DATA, "
                    strSql = strSql & "                             US_CODE,OCC_MHCODE,OLD_DATE) "
                    strSql = strSql & "     VALUES ('" & LogSlno & "'," & _EMRIPdynDto.OpnKey & ","
                    strSql = strSql & _EMRIPdynDto.EdnType & ","
                    strSql = strSql & Val(_EMRIPdynDto.IcnSlno) & ","
                    strSql = strSql & "'" & _EMRIPdynDto.VisitSlNo & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.DoctorCode & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.TransSlNo & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.CVSlNo & "', "
                    strSql = strSql & "to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'), "
                    strSql = strSql & entry.EdnSlno & ","
                    strSql = strSql & "'" & entry.IccData.Replace("'", " ") & "', "
                    strSql = strSql & "'" & _EMRIPdynDto.UserCode & "', "
                    strSql = strSql & "'" & HttpContext.Current.Session("HoCode") & "', "
                    strSql = strSql & " TO_DATE('" & logTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss AM'))"
                    cmd.CommandText = strSql
                    cmd.ExecuteNonQuery()

                Next
            End If


            ' The clear step, the writes and the log rows become visible together, or are all
            ' undone in the Catch.
            tran.Commit()

            Return _EMRIPdynDto

        Catch ex As Exception
            dc.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If tran IsNot Nothing Then tran.Rollback()
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the stored values of a complaint-exam page with the doctor name and user name. OPIP
    ''' "IP" reads IPCOMPLAINTEXAM; any other value reads OPCOMPLAINTEXAM joined to
    ''' OPPATIENTCONSULT. GetLastEntry keeps only the highest matching OPN_KEY; otherwise a given
    ''' OpnKey selects that key. A non-empty Drwise drops the OP visit and doctor filters, so rows
    ''' from all doctors for the patient come back. Rows are ordered by ICN_SLNO, and since each
    ''' save takes MAX+1, several saves of one key come out in save order.
    ''' </summary>
    Public Function GetSavedPageData(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto, Optional ByVal GetLastEntry As Boolean = False, Optional ByVal Drwise As String = "") As DataTable
        Dim dc As New AppSettings
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As New DataTable
        Dim ClinicalUser As String
        Dim strSql As String = ""

        Try

            ClinicalUser = dc.GetClinicalUser

            con.ConnectionString = dc.GetConnectionString()
            con.Open()

            cmd.Connection = con

            If _EMRIPdynDto.OPIP = "IP" Then

                strSql = " SELECT IPCOMPLAINTEXAM.OPN_KEY, "
                strSql = strSql & "       IPCOMPLAINTEXAM.EDN_TYPE, "
                strSql = strSql & "       IPCOMPLAINTEXAM.ICN_SLNO, "
                strSql = strSql & "       IPCOMPLAINTEXAM.IP_NO, "
                strSql = strSql & "       IPCOMPLAINTEXAM.DO_CODE, "
                strSql = strSql & "       DOCTOR.DOC_NAME, "
                strSql = strSql & "       IPCOMPLAINTEXAM.TR_SLNO, "
                strSql = strSql & "       IPCOMPLAINTEXAM.CV_SLNO, "
                strSql = strSql & "       to_char(IPCOMPLAINTEXAM.ICD_ENTDATE,'dd/MM/yyyy hh12:mi:ss AM') as ICD_ENTDATE, "
                strSql = strSql & "       IPCOMPLAINTEXAM.EDN_SLNO, "
                strSql = strSql & "       IPCOMPLAINTEXAM.ICC_DATA, "
                strSql = strSql & "       IPCOMPLAINTEXAM.US_CODE, "
                strSql = strSql & "       to_char(IPCOMPLAINTEXAM.ICD_EDDATE,'dd/MM/yyyy hh12:mi:ss AM') as ICD_EDDATE,"
                strSql = strSql & "       nvl(USERS.USC_REALNAME,USERS.USC_NAME) UserName "
                strSql = strSql & "  FROM " & ClinicalUser & "IPCOMPLAINTEXAM,DOCTOR,USERS "
                ' DOCTOR is an inner join, so rows whose DO_CODE has no DOCTOR row are left out.
                ' USERS uses the (+) outer join, so a missing user only leaves UserName null.
                strSql = strSql & " WHERE DOCTOR.DO_CODE=IPCOMPLAINTEXAM.DO_CODE and USERS.US_CODE(+)=IPCOMPLAINTEXAM.US_CODE "
                ' Each parameter is added right after its '?' text, which keeps the positional
                ' order correct as optional clauses are appended.
                strSql = strSql & " AND IP_NO=?"
                cmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.IpNo, ""))
                strSql = strSql & " AND EDN_TYPE=?"
                cmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.EdnType, ""))

                ' Latest page: the subquery finds the highest OPN_KEY for this IpNo and EdnType
                ' within the session HoCode. If none exists, MAX yields null and the outer query
                ' returns no rows.
                If GetLastEntry Then
                    strSql = strSql & "     AND OPN_KEY = "
                    strSql = strSql & "                (SELECT MAX (OPN_KEY) as OpnKey "
                    strSql = strSql & "                   FROM " & ClinicalUser & "IPCOMPLAINTEXAM "
                    strSql = strSql & "                  WHERE IP_NO = ? "
                    strSql = strSql & "                        AND EDN_TYPE = ? AND ICC_MHCODE=?) "
                    cmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.IpNo, ""))
                    cmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.EdnType, ""))
                    cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                ElseIf Not String.IsNullOrEmpty(_EMRIPdynDto.OpnKey) Then
                    strSql = strSql & " AND OPN_KEY=?"
                    cmd.Parameters.AddWithValue("?", _EMRIPdynDto.OpnKey)
                End If


                ' IcnSlno narrows the rows to one save; when it is empty, every save under the
                ' chosen keys is returned.
                If Not String.IsNullOrEmpty(_EMRIPdynDto.IcnSlno) Then
                    strSql = strSql & " AND ICN_SLNO=?"
                    cmd.Parameters.AddWithValue("?", _EMRIPdynDto.IcnSlno)
                End If

                strSql = strSql & "  ORDER BY ICN_SLNO ASC"

            Else

                strSql = " SELECT OPCOMPLAINTEXAM.OPN_KEY, "
                strSql = strSql & "       OPCOMPLAINTEXAM.EDN_TYPE, "
                strSql = strSql & "       OPCOMPLAINTEXAM.ICN_SLNO, "
                strSql = strSql & "       OPCOMPLAINTEXAM.VSC_SLNO, "
                strSql = strSql & "       OPCOMPLAINTEXAM.DO_CODE, "
                strSql = strSql & "       DOCTOR.DOC_NAME, "
                strSql = strSql & "       OPCOMPLAINTEXAM.TR_SLNO, "
                strSql = strSql & "       OPCOMPLAINTEXAM.CV_SLNO, "
                strSql = strSql & "       To_char(OPCOMPLAINTEXAM.ICD_ENTDATE,'dd/MM/yyyy hh12:mi:ss AM') as ICD_ENTDATE, "
                strSql = strSql & "       OPCOMPLAINTEXAM.EDN_SLNO, "
                strSql = strSql & "       OPCOMPLAINTEXAM.ICC_DATA, "
                strSql = strSql & "       OPCOMPLAINTEXAM.US_CODE, "
                strSql = strSql & "       to_char(OPCOMPLAINTEXAM.ICD_EDDATE,'dd/MM/yyyy hh12:mi:ss AM') as ICD_EDDATE,"
                strSql = strSql & "       nvl(USERS.USC_REALNAME,USERS.USC_NAME) UserName "
                ' OPPATIENTCONSULT is joined to reach pt_no, which the OP rows are filtered on
                ' below.
                strSql = strSql & "  FROM " & ClinicalUser & "OPCOMPLAINTEXAM,DOCTOR," & ClinicalUser & "OPPATIENTCONSULT,USERS "
                strSql = strSql & " WHERE OPPATIENTCONSULT.opn_key=OPCOMPLAINTEXAM.opn_key and DOCTOR.DO_CODE=OPCOMPLAINTEXAM.DO_CODE and USERS.US_CODE(+)=OPCOMPLAINTEXAM.US_CODE"
                ' With Drwise empty, the visit (when given) and the doctor restrict the rows. Any
                ' other Drwise value leaves both out.
                If Drwise = "" Then
                    If _EMRIPdynDto.VisitSlNo <> "" Then
                        strSql = strSql & " AND OPCOMPLAINTEXAM.VSC_SLNO=?"
                        cmd.Parameters.AddWithValue("?", _EMRIPdynDto.VisitSlNo)
                    End If
                    strSql = strSql & " AND OPCOMPLAINTEXAM.DO_CODE=?"
                    cmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.DoctorCode, ""))
                End If
                strSql = strSql & " AND EDN_TYPE=?"
                cmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.EdnType, ""))
                strSql = strSql & " AND pt_no=? "
                cmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.PtNo, ""))

                ' The subquery repeats the patient, type, visit and doctor filters under the same
                ' Drwise rule, adds OCC_MHCODE from the session, and the outer query keeps only
                ' its highest OPN_KEY. Its parameters are added in the same order as its '?'
                ' marks.
                If GetLastEntry Then

                    strSql = strSql & " AND OPCOMPLAINTEXAM.OPN_KEY=(SELECT MAX(OPCOMPLAINTEXAM.OPN_KEY) FROM " & ClinicalUser & "OPCOMPLAINTEXAM," & ClinicalUser & "OPPATIENTCONSULT "
                    strSql = strSql & " WHERE  OPPATIENTCONSULT.opn_key=OPCOMPLAINTEXAM.opn_key and EDN_TYPE=?"
                    cmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.EdnType, ""))
                    strSql = strSql & " AND pt_no=? "
                    cmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.PtNo, ""))
                    If Drwise = "" Then
                        If _EMRIPdynDto.VisitSlNo <> "" Then
                            strSql = strSql & " AND OPCOMPLAINTEXAM.VSC_SLNO=?"
                            cmd.Parameters.AddWithValue("?", _EMRIPdynDto.VisitSlNo)
                        End If
                        strSql = strSql & " AND OPCOMPLAINTEXAM.DO_CODE=?"
                        cmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.DoctorCode, ""))
                    End If
                    strSql = strSql & " AND OCC_MHCODE=?)"
                    cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                ElseIf Not String.IsNullOrEmpty(_EMRIPdynDto.OpnKey) Then
                    strSql = strSql & " AND OPCOMPLAINTEXAM.OPN_KEY=?"
                    cmd.Parameters.AddWithValue("?", _EMRIPdynDto.OpnKey)
                End If

                If Not String.IsNullOrEmpty(_EMRIPdynDto.IcnSlno) Then
                    strSql = strSql & " AND ICN_SLNO=?"
                    cmd.Parameters.AddWithValue("?", _EMRIPdynDto.IcnSlno)
                End If

                ' A comma list in EdnSlno limits the fields returned. "3,9" gives EDN_SLNO in
                ' (?,?), with 3 and 9 bound in that order after all earlier parameters. This
                ' filter exists only on the OP side.
                If Not String.IsNullOrEmpty(_EMRIPdynDto.EdnSlno) Then
                    Dim ednSlnoList As String() = _EMRIPdynDto.EdnSlno.Split(","c)
                    strSql = strSql & " AND EDN_SLNO in (" & String.Join(",", Enumerable.Repeat("?", ednSlnoList.Length)) & ")"
                    For Each ednSlnoItem As String In ednSlnoList
                        cmd.Parameters.AddWithValue("?", ednSlnoItem)
                    Next
                End If

                strSql = strSql & "  ORDER BY ICN_SLNO ASC"
            End If

            cmd.CommandText = strSql

            Using r = cmd.ExecuteReader()
                dt.Load(r)
            End Using
            ' Closes the connection before returning; the Finally still disposes both objects.
            con.Close()
            Return dt
        Catch ex As Exception
            dc.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the master and detail rows of saved dynamic forms for the session HoCode, one row
    ''' per detail field, with doctor and user names. A filter is added only when its value is set:
    ''' DFC_SLNO, EdnType, PtNo, sPdCode, the OP or IP key and number, and the entry day. The
    ''' aliases ICN_SLNO, ICC_DATA, ICD_ENTDATE and OPN_KEY give the result the same column names
    ''' GetSavedPageData returns for complaint-exam pages.
    ''' </summary>
    Public Function GetSavedFormData(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto) As DataTable
        Dim dc As New AppSettings
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As New DataTable
        Dim ClinicalUser As String
        Dim strSql As String = ""

        Try

            ClinicalUser = dc.GetClinicalUser

            con.ConnectionString = dc.GetConnectionString()
            con.Open()

            cmd.Connection = con


            strSql = " Select  A.DFC_SLNO ICN_SLNO, To_char(A.DFD_DATE,'dd/MM/yyyy hh12:mi:ss AM') as ICD_ENTDATE , A.DFC_FORMTYPE, A.DO_CODE,C.DOC_NAME, A.VSC_SLNO,A.PT_NO, A.IP_NO, A.DFN_OPNKEY OPN_KEY, A.DFN_IPOPNKEY,  "
            strSql = strSql & " A.EDN_TYPE, A.DFD_EDDATE, A.US_CODE, A.DFC_MHCODE,B.EDN_SLNO, B.DFC_DATA ICC_DATA, B.DFD_EDDATE DFD_EDDATE_DETL,nvl(USERS.USC_REALNAME,USERS.USC_NAME) UserName "
            ' Master and detail are inner-joined on DFC_SLNO, so a master with no detail rows is
            ' not returned. The doctor and user joins are outer.
            strSql = strSql & "   from " & ClinicalUser & "DynFormDataMast A," & ClinicalUser & "DynFormDataDetl B,Doctor C,USERS where A.DFC_SLNO=B.DFC_SLNO "
            strSql = strSql & " and A.DO_CODE=C.do_code(+)  and A.US_CODE=USERS.US_code(+)  and A.DFC_MHCODE=?"
            ' The session HoCode is always the first parameter, matching the first '?' in the
            ' text.
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))

            ' DFC_SLNO and EdnType are read through .Length, so they must be non-Nothing strings;
            ' empty means no filter. PtNo and sPdCode go through Len, which gives 0 for Nothing
            ' and skips the filter.
            If _EMRIPdynDto.DFC_SLNO.Length() > 0 Then
                strSql = strSql & " AND A.DFC_SLNO=?"
                cmd.Parameters.AddWithValue("?", _EMRIPdynDto.DFC_SLNO)
            End If
            If _EMRIPdynDto.EdnType.Length() > 0 Then
                strSql = strSql & " AND A.EDN_TYPE=?"
                cmd.Parameters.AddWithValue("?", _EMRIPdynDto.EdnType)
            End If
            If Len(_EMRIPdynDto.PtNo) > 0 Then
                strSql = strSql & " AND A.PT_NO=?"
                cmd.Parameters.AddWithValue("?", _EMRIPdynDto.PtNo)
            End If
            If Len(_EMRIPdynDto.sPdCode) > 0 Then
                strSql = strSql & " AND A.PD_CODE=?"
                cmd.Parameters.AddWithValue("?", _EMRIPdynDto.sPdCode)
            End If
            ' For OP, VSC_SLNO is always filtered, with Nothing bound as empty, and DFN_OPNKEY
            ' only when Val(OpnKey) is above 0. IP does the same with IP_NO and DFN_IPOPNKEY.
            ' These are the columns SaveDynForm fills by OPIP.
            If _EMRIPdynDto.OPIP = "OP" Then
                If Val(_EMRIPdynDto.OpnKey) > 0 Then
                    strSql = strSql & " AND A.DFN_OPNKEY=?"
                    cmd.Parameters.AddWithValue("?", _EMRIPdynDto.OpnKey)
                End If
                strSql = strSql & " AND A.VSC_SLNO=?"
                cmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.VisitSlNo, ""))
            End If
            If _EMRIPdynDto.OPIP = "IP" Then
                If Val(_EMRIPdynDto.OpnKey) > 0 Then
                    strSql = strSql & " AND A.DFN_IPOPNKEY=?"
                    cmd.Parameters.AddWithValue("?", _EMRIPdynDto.OpnKey)
                End If
                strSql = strSql & " AND A.IP_NO=?"
                cmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.IpNo, ""))
            End If
            ' IsNothing is False for any Date value, so the Ticks test is what decides: a default
            ' Date has Ticks 0 and skips the filter. Otherwise DFD_DATE must fall on that calendar
            ' day, from 00:00:00 to 23:59:59.
            If Not IsNothing(_EMRIPdynDto.EntDate) Then
                If _EMRIPdynDto.EntDate.Ticks > 0 Then
                    strSql = strSql & " AND A.DFD_DATE between TO_DATE('" & _EMRIPdynDto.EntDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSql = strSql & " AND TO_DATE('" & _EMRIPdynDto.EntDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
            End If
            ' Ascending DFC_SLNO keeps all detail rows of one form together.
            strSql = strSql & " order by  A.DFC_SLNO Asc"

            cmd.CommandText = strSql

            Using r = cmd.ExecuteReader()
                dt.Load(r)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            dc.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists the distinct saved complaint-exam pages, newest entry date first. EDN_SLNO and
    ''' ICC_DATA are not selected, so DISTINCT collapses the many field rows of one save into a
    ''' single row. IP filters on IpNo, EdnType and the session HoCode. OP joins oppatientconsult
    ''' and filters on whichever of PtNo, VisitSlNo and EdnType are non-empty. OpnKey and IcnSlno
    ''' narrow the list further when set.
    ''' </summary>
    Public Function GetListOfSavedMaster(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto) As DataTable

        Dim dc As New AppSettings
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As New DataTable
        Dim ClinicalUser As String
        Dim strSql As String = ""

        Try

            ClinicalUser = dc.GetClinicalUser

            con.ConnectionString = dc.GetConnectionString()
            con.Open()

            cmd.Connection = con

            If _EMRIPdynDto.OPIP = "IP" Then

                strSql = " SELECT DISTINCT IPCOMPLAINTEXAM.OPN_KEY as opnKey, "
                strSql = strSql & "       IPCOMPLAINTEXAM.EDN_TYPE, "
                strSql = strSql & "       IPCOMPLAINTEXAM.ICN_SLNO as IcnSlno, "
                strSql = strSql & "       IPCOMPLAINTEXAM.IP_NO, "
                strSql = strSql & "       IPCOMPLAINTEXAM.DO_CODE, "
                strSql = strSql & "       DOCTOR.DOC_NAME, "
                ' The raw ICD_ENTDATE is selected next to the formatted text because ORDER BY
                ' under SELECT DISTINCT may use only selected columns. Sorting on the raw date
                ' keeps true time order, whereas the day-first text would sort by day of month.
                strSql = strSql & "       IPCOMPLAINTEXAM.ICD_ENTDATE,"
                strSql = strSql & "       to_char(IPCOMPLAINTEXAM.ICD_ENTDATE,'dd/MM/yyyy hh12:mi:ss am') as IcdEntDate, "
                strSql = strSql & "       IPCOMPLAINTEXAM.US_CODE,USERS.USC_NAME "
                strSql = strSql & "  FROM " & ClinicalUser & "IPCOMPLAINTEXAM,DOCTOR,USERS "
                strSql = strSql & " WHERE DOCTOR.DO_CODE=IPCOMPLAINTEXAM.DO_CODE"
                strSql = strSql & " AND IP_NO='" & _EMRIPdynDto.IpNo & "'"
                ' IP requires EdnType here, written unquoted as numeric text. An empty value
                ' leaves the SQL incomplete, and the method then returns Nothing.
                strSql = strSql & " AND EDN_TYPE=" & _EMRIPdynDto.EdnType
                strSql = strSql & " AND ICC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"
                ' USERS is an inner join here, so saves by a US_CODE with no USERS row are not
                ' listed.
                strSql = strSql & " AND USERS.US_CODE=IPCOMPLAINTEXAM.US_CODE  "
                If Not String.IsNullOrEmpty(_EMRIPdynDto.OpnKey) Then
                    strSql = strSql & " AND OPN_KEY=" & _EMRIPdynDto.OpnKey
                End If


                If Not String.IsNullOrEmpty(_EMRIPdynDto.IcnSlno) Then
                    strSql = strSql & " AND ICN_SLNO=" & _EMRIPdynDto.IcnSlno
                End If

                strSql = strSql & "  ORDER BY ICD_ENTDATE DESC"

            Else

                strSql = " SELECT DISTINCT OPCOMPLAINTEXAM.OPN_KEY as opnKey, "
                strSql = strSql & "       OPCOMPLAINTEXAM.EDN_TYPE, "
                strSql = strSql & "       OPCOMPLAINTEXAM.ICN_SLNO as IcnSlno, "
                strSql = strSql & "       OPCOMPLAINTEXAM.VSC_SLNO, "
                strSql = strSql & "       OPCOMPLAINTEXAM.DO_CODE, "
                strSql = strSql & "       DOCTOR.DOC_NAME, "
                strSql = strSql & "       OPCOMPLAINTEXAM.ICD_ENTDATE,"
                strSql = strSql & "       to_char(OPCOMPLAINTEXAM.ICD_ENTDATE,'dd/MM/yyyy hh12:mi:ss am') as IcdEntDate, "
                strSql = strSql & "       OPCOMPLAINTEXAM.US_CODE,USERS.USC_NAME "
                strSql = strSql & "  FROM " & ClinicalUser & "OPCOMPLAINTEXAM," & ClinicalUser & "oppatientconsult,DOCTOR,USERS "
                strSql = strSql & " WHERE DOCTOR.DO_CODE=OPCOMPLAINTEXAM.DO_CODE and OPCOMPLAINTEXAM.OPN_KEY=oppatientconsult.OPN_KEY "

                ' Each OP filter is optional. With PtNo, VisitSlNo and EdnType all empty, only the
                ' session HoCode and the joins restrict the list.
                If _EMRIPdynDto.PtNo <> "" Then
                    strSql = strSql & " AND oppatientconsult.PT_NO='" & _EMRIPdynDto.PtNo & "'"
                End If
                If _EMRIPdynDto.VisitSlNo <> "" Then
                    strSql = strSql & " AND OPCOMPLAINTEXAM.VSC_SLNO='" & _EMRIPdynDto.VisitSlNo & "'"
                End If
                If _EMRIPdynDto.EdnType <> "" Then
                    strSql = strSql & " AND EDN_TYPE=" & _EMRIPdynDto.EdnType
                End If
                strSql = strSql & " AND OCC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"
                strSql = strSql & " AND USERS.US_CODE=OPCOMPLAINTEXAM.US_CODE  "

                If Not String.IsNullOrEmpty(_EMRIPdynDto.OpnKey) Then
                    strSql = strSql & " AND OPCOMPLAINTEXAM.OPN_KEY=" & _EMRIPdynDto.OpnKey
                End If

                If Not String.IsNullOrEmpty(_EMRIPdynDto.IcnSlno) Then
                    strSql = strSql & " AND ICN_SLNO=" & _EMRIPdynDto.IcnSlno
                End If

                strSql = strSql & "  ORDER BY ICD_ENTDATE DESC"


            End If

            cmd.CommandText = strSql

            Using r = cmd.ExecuteReader()
                dt.Load(r)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            dc.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists the logged versions of complaint-exam pages, newest LOG_DATE first. IP reads
    ''' IPCOMPLAINTEXAM_LOG by IpNo and EdnType; any other OPIP reads OPCOMPLAINTEXAM_LOG by
    ''' VisitSlNo and EdnType. OpnKey and IcnSlno narrow the list when set. A row's LogSlno and keys
    ''' are the values GetLogDataForRequestedPage takes to load that version.
    ''' </summary>
    Public Function GetLogListForSavedMaster(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto) As DataTable

        Dim dc As New AppSettings
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As New DataTable
        Dim ClinicalUser As String
        Dim strSql As String = ""

        Try

            ClinicalUser = dc.GetClinicalUser

            con.ConnectionString = dc.GetConnectionString()
            con.Open()

            cmd.Connection = con

            If _EMRIPdynDto.OPIP = "IP" Then

                strSql = " SELECT DISTINCT "
                ' Every log row of one save shares one log number, so DISTINCT over these columns
                ' gives one row per save rather than one per field.
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.LOG_SLNO as LogSlno, "
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.OPN_KEY as opnKey, "
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.EDN_TYPE, "
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.ICN_SLNO as IcnSlno, "
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.IP_NO, "
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.DO_CODE, "
                strSql = strSql & "       DOCTOR.DOC_NAME, "
                strSql = strSql & "       to_char(IPCOMPLAINTEXAM_LOG.ICD_ENTDATE,'dd/MM/yyyy hh12:mi:ss am') as IcdEntDate, "
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.US_CODE,"
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.LOG_DATE,"
                strSql = strSql & "       USERS.USC_NAME"
                strSql = strSql & " FROM " & ClinicalUser & "IPCOMPLAINTEXAM_LOG,DOCTOR,USERS "
                strSql = strSql & " WHERE DOCTOR.DO_CODE=IPCOMPLAINTEXAM_LOG.DO_CODE"
                ' This list has no HoCode filter; IP rows are matched on IP number and type, plus
                ' OpnKey and IcnSlno when set.
                strSql = strSql & " AND IP_NO='" & _EMRIPdynDto.IpNo & "'"
                strSql = strSql & " AND EDN_TYPE=" & _EMRIPdynDto.EdnType
                strSql = strSql & " AND USERS.US_CODE=IPCOMPLAINTEXAM_LOG.US_CODE "
                If Not String.IsNullOrEmpty(_EMRIPdynDto.OpnKey) Then
                    strSql = strSql & " AND OPN_KEY=" & _EMRIPdynDto.OpnKey
                End If


                If Not String.IsNullOrEmpty(_EMRIPdynDto.IcnSlno) Then
                    strSql = strSql & " AND ICN_SLNO=" & _EMRIPdynDto.IcnSlno
                End If

                strSql = strSql & "  ORDER BY LOG_DATE DESC"

            Else

                strSql = " SELECT DISTINCT "
                strSql = strSql & "       OPCOMPLAINTEXAM_LOG.OL_SLNO as LogSlno, "
                strSql = strSql & "       OPCOMPLAINTEXAM_LOG.OPN_KEY as opnKey, "
                strSql = strSql & "       OPCOMPLAINTEXAM_LOG.EDN_TYPE, "
                strSql = strSql & "       OPCOMPLAINTEXAM_LOG.ICN_SLNO as IcnSlno, "
                strSql = strSql & "       OPCOMPLAINTEXAM_LOG.VSC_SLNO, "
                strSql = strSql & "       OPCOMPLAINTEXAM_LOG.DO_CODE, "
                strSql = strSql & "       DOCTOR.DOC_NAME, "
                strSql = strSql & "       to_char(OPCOMPLAINTEXAM_LOG.OLD_ENTDATE,'dd/MM/yyyy hh12:mi:ss am') as IcdEntDate, "
                strSql = strSql & "       OPCOMPLAINTEXAM_LOG.US_CODE,"
                ' OLD_EDDATE is exposed as LOG_DATE, so both branches return a LOG_DATE column for
                ' the shared ORDER BY.
                strSql = strSql & "       OPCOMPLAINTEXAM_LOG.OLD_EDDATE LOG_DATE,"
                strSql = strSql & "       USERS.USC_NAME"
                strSql = strSql & " FROM " & ClinicalUser & "OPCOMPLAINTEXAM_LOG,DOCTOR,USERS "
                strSql = strSql & " WHERE DOCTOR.DO_CODE=OPCOMPLAINTEXAM_LOG.DO_CODE"
                strSql = strSql & " AND VSC_SLNO='" & _EMRIPdynDto.VisitSlNo & "'"
                strSql = strSql & " AND EDN_TYPE=" & _EMRIPdynDto.EdnType
                strSql = strSql & " AND USERS.US_CODE=OPCOMPLAINTEXAM_LOG.US_CODE "
                If Not String.IsNullOrEmpty(_EMRIPdynDto.OpnKey) Then
                    strSql = strSql & " AND OPN_KEY=" & _EMRIPdynDto.OpnKey
                End If

                If Not String.IsNullOrEmpty(_EMRIPdynDto.IcnSlno) Then
                    strSql = strSql & " AND ICN_SLNO=" & _EMRIPdynDto.IcnSlno
                End If

                strSql = strSql & "  ORDER BY LOG_DATE DESC"

            End If

            cmd.CommandText = strSql

            Using r = cmd.ExecuteReader()
                dt.Load(r)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            dc.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists the logged versions of dynamic forms for the session HoCode: each DynFormDataMast row
    ''' joined to its DynFormDataMast_LOG rows, newest log date first. The OpnKey column comes from
    ''' DFN_OPNKEY for OP, from DFN_IPOPNKEY for IP, and is empty otherwise. Unless FormAction is
    ''' "Consultation", OP rows are limited to the visit and doctor, and IP rows to the IP number
    ''' and doctor. A row's IcnSlno and LogSlno are the inputs GetLogDataForRequestedForm uses.
    ''' </summary>
    Public Function GetLogListOfSavedForms(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto) As DataTable

        Dim dc As New AppSettings
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As New DataTable
        Dim ClinicalUser As String
        Dim strSql As String = ""

        Try

            ClinicalUser = dc.GetClinicalUser

            con.ConnectionString = dc.GetConnectionString()
            con.Open()

            cmd.Connection = con


            strSql = " Select  A.DFC_SLNO IcnSlno,B.DFN_LOGNO LogSlno, B.DFD_LOGDATE LOG_DATE, A.DFC_FORMTYPE, A.DO_CODE, A.VSC_SLNO,A.PT_NO, A.IP_NO,  "
            If _EMRIPdynDto.OPIP = "OP" Then
                strSql = strSql & " A.DFN_OPNKEY OpnKey,"
            ElseIf _EMRIPdynDto.OPIP = "IP" Then
                strSql = strSql & " A.DFN_IPOPNKEY OpnKey,"
            Else
                strSql = strSql & " '' OpnKey,"
            End If
            strSql = strSql & " A.EDN_TYPE, A.DFD_EDDATE, A.US_CODE, A.DFC_MHCODE,U.USC_NAME "
            strSql = strSql & "   from " & ClinicalUser & "DynFormDataMast A," & ClinicalUser & "DynFormDataMast_LOG B,Doctor C,USERS U where  "
            ' The doctor join is outer, but the user join is inner, so a form whose US_CODE has no
            ' user row is not listed.
            strSql = strSql & " A.DFC_SLNO=B.DFC_SLNO AND A.DO_CODE=C.do_code(+) and A.DFC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' and U.US_CODE=A.US_CODE "

            ' EdnType is compared with 0 and added unquoted only when larger; an EdnType of 0
            ' lists every type.
            If _EMRIPdynDto.EdnType > 0 Then
                strSql = strSql & " and A.EDN_TYPE=" & _EMRIPdynDto.EdnType & ""
            End If

            If _EMRIPdynDto.FormAction <> "Consultation" Then
                If _EMRIPdynDto.OPIP = "OP" Then
                    strSql = strSql & " AND A.VSC_SLNO='" & _EMRIPdynDto.VisitSlNo & "'"
                    strSql = strSql & " AND A.DO_CODE='" & _EMRIPdynDto.DoctorCode & "'"
                ElseIf _EMRIPdynDto.OPIP = "IP" Then
                    strSql = strSql & " AND A.IP_NO='" & _EMRIPdynDto.IpNo & "'"
                    strSql = strSql & " AND A.DO_CODE='" & _EMRIPdynDto.DoctorCode & "'"
                End If
            End If

            ' DFC_SLNO and sPdCode are read through .Length, so both must be non-Nothing strings,
            ' with empty meaning no filter.
            If _EMRIPdynDto.DFC_SLNO.Length() > 0 Then
                strSql = strSql & " and A.DFC_SLNO='" & _EMRIPdynDto.DFC_SLNO & "'"
            End If
            If _EMRIPdynDto.sPdCode.Length() > 0 Then
                strSql = strSql & " and A.PD_CODE='" & _EMRIPdynDto.sPdCode & "'"
            End If
            ' Ordering by the log date puts the latest edit of each form first.
            strSql = strSql & " order by  B.DFD_LOGDATE Desc"

            cmd.CommandText = strSql

            Using r = cmd.ExecuteReader()
                dt.Load(r)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            dc.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists saved dynamic forms for the session HoCode, one row per DynFormDataMast row with
    ''' doctor and user names, highest DFC_SLNO first. The filters mirror GetLogListOfSavedForms,
    ''' except that on the IP side the IP number and the doctor are each applied only when
    ''' non-empty.
    ''' </summary>
    Public Function GetListOfSavedForms(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto) As DataTable

        Dim dc As New AppSettings
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As New DataTable
        Dim ClinicalUser As String
        Dim strSql As String = ""

        Try

            ClinicalUser = dc.GetClinicalUser

            con.ConnectionString = dc.GetConnectionString()
            con.Open()

            cmd.Connection = con


            strSql = " Select  A.DFC_SLNO IcnSlno, To_char(A.DFD_DATE,'dd/MM/yyyy hh12:mi:ss AM') IcdEntDate, A.DFC_FORMTYPE, A.DO_CODE, A.VSC_SLNO,A.PT_NO, A.IP_NO,A.US_CODE,U.USC_NAME,  "
            If _EMRIPdynDto.OPIP = "OP" Then
                strSql = strSql & " A.DFN_OPNKEY OpnKey,"
            ElseIf _EMRIPdynDto.OPIP = "IP" Then
                strSql = strSql & " A.DFN_IPOPNKEY OpnKey,"
            Else
                strSql = strSql & " '' OpnKey,"
            End If
            strSql = strSql & " A.EDN_TYPE, A.DFD_EDDATE, A.US_CODE, A.DFC_MHCODE,C.DOC_NAME "
            strSql = strSql & "   from " & ClinicalUser & "DynFormDataMast A,Doctor C,Users U where  "
            ' The doctor join is outer, so forms without a matching doctor still list, with
            ' DOC_NAME null.
            strSql = strSql & " A.DO_CODE=C.do_code(+) and A.DFC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"

            If _EMRIPdynDto.EdnType > 0 Then
                strSql = strSql & " and A.EDN_TYPE=" & _EMRIPdynDto.EdnType & ""
            End If

            ' "Consultation" skips the visit, IP number and doctor filters, so every form of the
            ' type within the HoCode is listed.
            If _EMRIPdynDto.FormAction <> "Consultation" Then
                If _EMRIPdynDto.OPIP = "OP" Then
                    strSql = strSql & " AND A.VSC_SLNO='" & _EMRIPdynDto.VisitSlNo & "'"
                    strSql = strSql & " AND A.DO_CODE='" & _EMRIPdynDto.DoctorCode & "'"
                ElseIf _EMRIPdynDto.OPIP = "IP" Then
                    ' On the IP side each filter is optional, so an empty IpNo lists forms for
                    ' every IP number.
                    If _EMRIPdynDto.IpNo <> "" Then
                        strSql = strSql & " AND A.IP_NO='" & _EMRIPdynDto.IpNo & "'"
                    End If

                    If _EMRIPdynDto.DoctorCode <> "" Then
                        strSql = strSql & " AND A.DO_CODE='" & _EMRIPdynDto.DoctorCode & "'"
                    End If
                End If
            End If

            If _EMRIPdynDto.DFC_SLNO.Length() > 0 Then
                strSql = strSql & " and A.DFC_SLNO='" & _EMRIPdynDto.DFC_SLNO & "'"
            End If
            If _EMRIPdynDto.sPdCode.Length() > 0 Then
                strSql = strSql & " and A.PD_CODE='" & _EMRIPdynDto.sPdCode & "'"
            End If
            ' The user join is inner and added last, so a form whose US_CODE has no Users row is
            ' not listed.
            strSql = strSql & " and U.US_CODE=A.US_CODE "
            strSql = strSql & " order by  A.DFC_SLNO Desc"

            cmd.CommandText = strSql

            Using r = cmd.ExecuteReader()
                dt.Load(r)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            dc.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    'Generates data-set to load saved page against requested log key
    Public Function GetLogDataForRequestedPage(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto) As DataTable

        ' Selects every field row of one logged page version, identified by OpnKey, EdnType,
        ' IcnSlno, LogSlno, and the visit (OP) or IP number; the numeric ones go in unquoted and
        ' must be set. Any OPIP other than "OP" or "IP" leaves the command text empty, and the
        ' exception that follows is caught, returning Nothing.
        Dim dc As New AppSettings
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As New DataTable
        Dim ClinicalUser As String
        Dim strSql As String = ""

        Try

            ClinicalUser = dc.GetClinicalUser

            con.ConnectionString = dc.GetConnectionString()
            con.Open()

            cmd.Connection = con

            If _EMRIPdynDto.OPIP = "OP" Then

                strSql = " SELECT OPCOMPLAINTEXAM_LOG.OL_SLNO LOG_SLNO, "
                strSql = strSql & "       OPCOMPLAINTEXAM_LOG.OPN_KEY, "
                strSql = strSql & "       OPCOMPLAINTEXAM_LOG.EDN_TYPE, "
                strSql = strSql & "       OPCOMPLAINTEXAM_LOG.ICN_SLNO, "
                strSql = strSql & "       OPCOMPLAINTEXAM_LOG.VSC_SLNO, "
                strSql = strSql & "       OPCOMPLAINTEXAM_LOG.DO_CODE, "
                ' Log columns are aliased to the main table's names ICD_ENTDATE and ICD_EDDATE, so
                ' an OP log version has the same column names as a current page.
                strSql = strSql & "       OPCOMPLAINTEXAM_LOG.OLD_ENTDATE ICD_ENTDATE, "
                strSql = strSql & "       OPCOMPLAINTEXAM_LOG.EDN_SLNO, "
                strSql = strSql & "       OPCOMPLAINTEXAM_LOG.ICC_DATA, "
                strSql = strSql & "       OPCOMPLAINTEXAM_LOG.OLD_EDDATE ICD_EDDATE, "
                strSql = strSql & "       OPCOMPLAINTEXAM_LOG.US_CODE, "
                strSql = strSql & "       OPCOMPLAINTEXAM_LOG.OLD_EDDATE LOG_DATE "
                strSql = strSql & " FROM " & ClinicalUser & "OPCOMPLAINTEXAM_LOG,DOCTOR "
                ' The inner join to DOCTOR only filters: rows whose DO_CODE has no doctor are
                ' dropped, and no doctor column is returned.
                strSql = strSql & " WHERE DOCTOR.DO_CODE=OPCOMPLAINTEXAM_LOG.DO_CODE"
                strSql = strSql & " AND VSC_SLNO='" & _EMRIPdynDto.VisitSlNo & "'"
                strSql = strSql & " AND EDN_TYPE=" & _EMRIPdynDto.EdnType
                strSql = strSql & " AND OPN_KEY=" & _EMRIPdynDto.OpnKey
                strSql = strSql & " AND ICN_SLNO=" & _EMRIPdynDto.IcnSlno
                strSql = strSql & " AND OL_SLNO=" & _EMRIPdynDto.LogSlno
            ElseIf _EMRIPdynDto.OPIP = "IP" Then

                strSql = " SELECT IPCOMPLAINTEXAM_LOG.LOG_SLNO, "
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.OPN_KEY, "
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.EDN_TYPE, "
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.ICN_SLNO, "
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.IP_NO, "
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.DO_CODE, "
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.TR_SLNO, "
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.CV_SLNO, "
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.ICD_ENTDATE, "
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.EDN_SLNO, "
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.ICC_DATA, "
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.ICD_EDDATE, "
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.US_CODE, "
                strSql = strSql & "       IPCOMPLAINTEXAM_LOG.LOG_DATE "
                strSql = strSql & " FROM " & ClinicalUser & "IPCOMPLAINTEXAM_LOG,DOCTOR "
                strSql = strSql & " WHERE DOCTOR.DO_CODE=IPCOMPLAINTEXAM_LOG.DO_CODE"
                ' The IP log carries its own LOG_SLNO, ICD_EDDATE and LOG_DATE columns, so no
                ' aliasing is needed on this side.
                strSql = strSql & " AND IP_NO='" & _EMRIPdynDto.IpNo & "'"
                strSql = strSql & " AND EDN_TYPE=" & _EMRIPdynDto.EdnType
                strSql = strSql & " AND OPN_KEY=" & _EMRIPdynDto.OpnKey
                strSql = strSql & " AND ICN_SLNO=" & _EMRIPdynDto.IcnSlno
                strSql = strSql & " AND LOG_SLNO=" & _EMRIPdynDto.LogSlno

            End If

            cmd.CommandText = strSql

            Using r = cmd.ExecuteReader()
                dt.Load(r)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            dc.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    'Generates data-set to load saved form against requested log key
    Public Function GetLogDataForRequestedForm(ByVal _EMRIPdynDto As EMRIPDynamicPageGenerationDto) As DataTable

        ' Reads a logged version of a dynamic form from the master log A, the detail log B and the
        ' current master C, joined on DFC_SLNO and restricted to the session HoCode. IcnSlno
        ' carries the form's DFC_SLNO here, as SaveDynForm sets it, and must be a non-Nothing
        ' string. The aliases ICN_SLNO, ICC_DATA and OPN_KEY match the names GetSavedFormData
        ' returns.
        Dim dc As New AppSettings
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As New DataTable
        Dim ClinicalUser As String
        Dim strSql As String = ""

        Try

            ClinicalUser = dc.GetClinicalUser

            con.ConnectionString = dc.GetConnectionString()
            con.Open()

            cmd.Connection = con

            strSql = " SELECT A.DFN_LOGNO LOG_SLNO, "
            strSql = strSql & "         A.DFC_SLNO ICN_SLNO, "
            ' ICD_ENTDATE here is the log date of the version, not the form's original DFD_DATE.
            strSql = strSql & "         A.DFD_LOGDATE AS ICD_ENTDATE, "
            strSql = strSql & "         C.DFC_FORMTYPE, "
            strSql = strSql & "         C.DO_CODE, "
            strSql = strSql & "         D.DOC_NAME, "
            strSql = strSql & "         C.VSC_SLNO, "
            strSql = strSql & "         C.PT_NO, "
            strSql = strSql & "         C.IP_NO, "
            strSql = strSql & "         C.DFN_OPNKEY OPN_KEY, "
            strSql = strSql & "         C.DFN_IPOPNKEY, "
            strSql = strSql & "         C.EDN_TYPE, "
            strSql = strSql & "         C.DFD_EDDATE, "
            strSql = strSql & "         A.US_CODE, "
            strSql = strSql & "         C.DFC_MHCODE, "
            strSql = strSql & "         B.EDN_SLNO, "
            strSql = strSql & "         B.DFC_DATA ICC_DATA, "
            strSql = strSql & "         A.DFD_LOGDATE DFD_EDDATE_DETL "
            strSql = strSql & "    FROM  " & ClinicalUser & "DynFormDataMast_log A, "
            strSql = strSql & "          " & ClinicalUser & "DynFormDataDetl_log B, "
            strSql = strSql & "          " & ClinicalUser & "DynFormDataMast C, "
            strSql = strSql & "         Doctor D "
            strSql = strSql & "   WHERE     A.DFC_SLNO = B.DFC_SLNO "
            strSql = strSql & "   AND A.DFC_SLNO = C.DFC_SLNO "
            strSql = strSql & " and C.DO_CODE=D.do_code(+)  and C.DFC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"

            If _EMRIPdynDto.IcnSlno.Length() > 0 Then
                strSql = strSql & " AND A.DFC_SLNO='" & _EMRIPdynDto.IcnSlno & "'"
            End If

            ' LogSlno passes through Val, so an empty value or 0 means no log-number filter, and
            ' every logged version of the form is returned.
            If Val(_EMRIPdynDto.LogSlno) > 0 Then
                strSql = strSql & " AND A.DFN_LOGNO=" & _EMRIPdynDto.LogSlno & ""
            End If

            strSql = strSql & " order by  A.DFC_SLNO Asc"

            cmd.CommandText = strSql

            Using r = cmd.ExecuteReader()
                dt.Load(r)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            dc.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns every row of AdmHistorySettings with ASC_DESC and ASN_EDNSLNO, the latter 0 where
    ''' null. No filter or order is applied, so row order is whatever the database returns.
    ''' </summary>
    Public Function GetAdmnSettings() As DataTable

        Dim dc As New AppSettings
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As New DataTable
        Dim ClinicalUser As String
        Dim strSql As String = ""

        Try

            ClinicalUser = dc.GetClinicalUser

            con.ConnectionString = dc.GetConnectionString()
            con.Open()

            cmd.Connection = con

            strSql = " SELECT ASC_DESC, nvl(ASN_EDNSLNO,0) ASN_EDNSLNO from " & ClinicalUser & "AdmHistorySettings "

            cmd.CommandText = strSql

            Using r = cmd.ExecuteReader()
                dt.Load(r)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            dc.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Finds the latest OP complaint-exam entry for a patient in two queries. The first returns the
    ''' highest VSC_SLNO among the patient's consults, matched on visit and doctor, within the
    ''' session HoCode. An aggregate without GROUP BY always gives one row, which holds DBNull when
    ''' nothing matches. Only when that value is present does a second query take the highest
    ''' ICN_SLNO within that visit and add it to the same row as a new LastIcnSlNo column. Callers
    ''' find LastIcnSlNo only when LastVscSlno is not null.
    ''' </summary>
    Public Function OPGetLastEntryForPt(ByVal PtNo As String) As DataTable
        Dim dc As New AppSettings
        Dim LastIcnSlNo As String = ""
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As New DataTable
        Dim ClinicalUser As String
        Dim strSql As String = ""


        Try

            ClinicalUser = dc.GetClinicalUser

            con.ConnectionString = dc.GetConnectionString()
            con.Open()

            cmd.Connection = con

            strSql = " SELECT max(OPCOMPLAINTEXAM.VSC_SLNO) as LastVscSlno "
            strSql = strSql & " from " & ClinicalUser & "OPCOMPLAINTEXAM," & ClinicalUser & "OPPatientConsult "
            strSql = strSql & " where OPPatientConsult.vsc_slno=opcomplaintexam.vsc_slno"
            strSql = strSql & " and OPPatientConsult.do_code=opcomplaintexam.do_code"
            ' PtNo and the session HoCode go into the text in quotes, so the aggregate covers only
            ' this patient's consults in this HoCode.
            strSql = strSql & "       AND OPPatientConsult.pt_no = '" & PtNo & "'"
            strSql = strSql & " AND OPPatientConsult.OPC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' "

            cmd.CommandText = strSql

            Using r = cmd.ExecuteReader()
                dt.Load(r)
            End Using

            'To Get Last entry For OPC
            If dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0).Item("LastVscSlno")) Then
                strSql = " SELECT max(OPCOMPLAINTEXAM.ICN_SLNO) as LastIcnSlNo "
                strSql = strSql & " from " & ClinicalUser & "OPCOMPLAINTEXAM," & ClinicalUser & "OPPatientConsult "
                strSql = strSql & " where OPPatientConsult.vsc_slno=opcomplaintexam.vsc_slno"
                strSql = strSql & "       AND OPPatientConsult.pt_no = '" & PtNo & "'"
                strSql = strSql & " and OPPatientConsult.do_code=opcomplaintexam.do_code"
                ' The first query's VSC_SLNO is inserted as quoted text, which ties the second
                ' query to the same visit.
                strSql = strSql & "       AND OPPatientConsult.vsc_slno = '" & dt.Rows(0).Item("LastVscSlno") & "'"
                strSql = strSql & " AND OPPatientConsult.OPC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' "

                cmd.CommandText = strSql

                LastIcnSlNo = cmd.ExecuteScalar
                ' The column is added only here, so it exists on the returned table only when this
                ' branch ran.
                dt.Columns.Add("LastIcnSlNo")
                dt.Rows(0).Item("LastIcnSlNo") = LastIcnSlNo
            End If

            con.Close()
            Return dt
        Catch ex As Exception
            dc.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the heading rows of a page layout: active EMR_DATAMAST rows of the given type whose
    ''' EDC_CONTROLTYPE is 'NEWDIV'. They come in the same parent-before-child, EDN_ORDER sibling
    ''' order that GenerateTreeForType uses. The WHERE conditions are applied after the tree walk,
    ''' so NEWDIV rows nested below other control types are still returned, in their tree position.
    ''' _EdnType is a Long, so it enters the text as digits.
    ''' </summary>
    Public Function DetLabelheadings(ByVal _EdnType As Long) As DataTable

        Dim dc As New AppSettings
        Dim LastIcnSlNo As String = ""
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As New DataTable
        Dim ClinicalUser As String
        Dim strSql As String = ""


        Try

            ClinicalUser = dc.GetClinicalUser

            con.ConnectionString = dc.GetConnectionString()
            con.Open()

            cmd.Connection = con

            strSql = " SELECT "
            strSql = strSql & " EDN_SLNO,"
            strSql = strSql & " EDC_DESC,"
            strSql = strSql & " EDN_TYPE,"
            strSql = strSql & " EDN_ORDER,"
            strSql = strSql & " EDC_REPKEY,"
            strSql = strSql & " EDN_PARENTSLNO,  "
            strSql = strSql & " EDN_TEMPLATESLNO"
            strSql = strSql & " FROM " & ClinicalUser & "EMR_DATAMAST "
            strSql = strSql & " WHERE EDN_TYPE = " & _EdnType
            strSql = strSql & " AND EDN_ACTIVE=1 and EDC_CONTROLTYPE='NEWDIV' "
            strSql = strSql & " START WITH EMR_DATAMAST.EDN_PARENTSLNO IS NULL "
            strSql = strSql & " CONNECT BY PRIOR EDN_SLNO = "
            strSql = strSql & " EDN_PARENTSLNO "
            ' Sibling ordering keeps headings in the same sequence as the fields from
            ' GenerateTreeForType for the same type.
            strSql = strSql & " ORDER SIBLINGS BY EDN_ORDER"


            cmd.CommandText = strSql

            Using r = cmd.ExecuteReader()
                dt.Load(r)
            End Using
            Return dt

        Catch ex As Exception
            dc.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists saved entries with their type, date, user name and EMR_DATAMAST report key, choosing
    ''' the source by _FormAction and _PageFor. "AllOther" reads DYNFORMDATAMAST forms of every form
    ''' type except Consultation and NurseAssessment. Any other value except "Consultation" reads
    ''' forms whose DFC_FORMTYPE equals it. "Consultation" reads IPCOMPLAINTEXAM or OPCOMPLAINTEXAM
    ''' according to _PageFor. Optional filters are added only for non-blank arguments. Results are
    ''' ordered by report key and then newest date, or by newest date alone for Consultation.
    ''' </summary>
    Public Function GetEdnTypeofSavedData(Optional ByVal _PtNo As String = "", Optional ByVal _VscSlno As String = "", Optional ByVal _DoCode As String = "", Optional ByVal _MhCode As String = "", Optional ByVal _IpNo As String = "", Optional ByVal _FormAction As String = "NurseAssessment", Optional ByVal _EntDate As Date = Nothing, Optional ByVal _PageType As String = "", Optional ByVal _PageFor As String = "IP", Optional ByVal sCallfrom As String = "", Optional ByVal dpcode As String = "", Optional ByVal sOpnKey As String = "") As DataTable
        Dim dc As New AppSettings
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As New DataTable
        Dim ClinicalUser As String
        Dim strSql As String = ""

        Try

            ClinicalUser = dc.GetClinicalUser

            con.ConnectionString = dc.GetConnectionString()
            con.Open()

            cmd.Connection = con

            If _FormAction = "AllOther" Then
                strSql = " SELECT DISTINCT D.DFC_SLNO,D.VSC_SLNO,D.EDN_TYPE,D.DFD_DATE,U.USC_NAME,E.EDC_REPKEY,E.EDN_PARENTFORM FROM " & ClinicalUser & "DYNFORMDATAMAST D," & ClinicalUser & "EMR_DATAMAST E,USERS U WHERE  "
                strSql = strSql & " D.DFC_FORMTYPE NOT IN ('Consultation','NurseAssessment') AND nvl(E.EDC_DISPLAYTYPE,'N')='N' "
                ' _PageFor "IP" narrows the rows to the IP number when one is given; "OP" keeps
                ' only forms with no IP_NO. The string arguments are trimmed directly, so none may
                ' be Nothing.
                If _PageFor = "IP" And _IpNo.Trim().Length > 0 Then
                    strSql = strSql & " AND D.IP_NO=? "
                    cmd.Parameters.AddWithValue("?", _IpNo)
                End If
                If _PageFor = "OP" Then
                    strSql = strSql & " AND D.IP_NO IS NULL "
                End If
                If _PtNo.Trim().Length > 0 Then
                    strSql = strSql & " AND D.PT_NO=? "
                    cmd.Parameters.AddWithValue("?", _PtNo)
                End If
                If _DoCode.Trim().Length > 0 Then
                    ' The doctor and HoCode values go into the text in quotes, while patient,
                    ' visit and type are bound. The AddWithValue calls follow the '?' order: IP
                    ' number, patient, visit, then type.
                    strSql = strSql & " AND D.DO_CODE='" & _DoCode & "' "
                End If
                If _VscSlno.Trim().Length > 0 Then
                    strSql = strSql & "  AND D.VSC_SLNO=? "
                    cmd.Parameters.AddWithValue("?", _VscSlno)
                End If
                If _MhCode.Trim().Length > 0 Then
                    strSql = strSql & " AND D.DFC_MHCODE='" & _MhCode & "' "
                End If
                If _PageType.Trim().Length > 0 Then
                    strSql = strSql & " AND D.EDN_TYPE=? "
                    cmd.Parameters.AddWithValue("?", _PageType)
                End If
                ' The default Date has Ticks 0, so passing no _EntDate skips the day filter.
                ' Otherwise DFD_DATE is kept within that day, from 00:00:00 to 23:59:59.
                If Not IsNothing(_EntDate) Then
                    If _EntDate.Ticks > 0 Then
                        strSql = strSql & " AND DFD_DATE between TO_DATE('" & _EntDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strSql = strSql & " AND TO_DATE('" & _EntDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                End If
                ' The join on EDN_TYPE brings in EDC_REPKEY and EDN_PARENTFORM. DISTINCT removes
                ' the duplicates it would produce, since many EMR_DATAMAST rows share one type.
                strSql = strSql & "  AND D.EDN_TYPE=E.EDN_TYPE AND U.US_CODE=D.US_CODE ORDER BY E.EDC_REPKEY, D.DFD_DATE DESC  "
            ElseIf _FormAction <> "Consultation" Then
                ' Same query for a single DFC_FORMTYPE, which also returns DFN_OPNKEY and DO_CODE.
                ' _FormAction goes into the text in quotes.
                strSql = " SELECT DISTINCT D.DFC_SLNO,D.VSC_SLNO,D.EDN_TYPE,D.DFD_DATE,U.USC_NAME,E.EDC_REPKEY,E.EDN_PARENTFORM,D.DFN_OPNKEY,D.DO_CODE FROM " & ClinicalUser & "DYNFORMDATAMAST D," & ClinicalUser & "EMR_DATAMAST E,USERS U WHERE  "
                strSql = strSql & "  D.DFC_FORMTYPE='" & _FormAction & "'  AND nvl(E.EDC_DISPLAYTYPE,'N')='N'"
                If _PageFor = "IP" And _IpNo.Trim().Length > 0 Then
                    strSql = strSql & " AND D.IP_NO=? "
                    cmd.Parameters.AddWithValue("?", _IpNo)
                End If
                If _PageFor = "OP" Then
                    strSql = strSql & " AND D.IP_NO IS NULL "
                End If
                If _PtNo.Trim().Length > 0 Then
                    strSql = strSql & " AND D.PT_NO=? "
                    cmd.Parameters.AddWithValue("?", _PtNo)
                End If
                If _DoCode.Trim().Length > 0 Then
                    strSql = strSql & " AND D.DO_CODE='" & _DoCode & "' "
                End If
                If _VscSlno.Trim().Length > 0 Then
                    strSql = strSql & "  AND D.VSC_SLNO=? "
                    cmd.Parameters.AddWithValue("?", _VscSlno)
                End If
                If _MhCode.Trim().Length > 0 Then
                    strSql = strSql & " AND D.DFC_MHCODE='" & _MhCode & "' "
                End If
                If _PageType.Trim().Length > 0 Then
                    strSql = strSql & " AND D.EDN_TYPE=? "
                    cmd.Parameters.AddWithValue("?", _PageType)
                End If
                If Not IsNothing(_EntDate) Then
                    If _EntDate.Ticks > 0 Then
                        strSql = strSql & " AND DFD_DATE between TO_DATE('" & _EntDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strSql = strSql & " AND TO_DATE('" & _EntDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                End If
                strSql = strSql & "  AND D.EDN_TYPE=E.EDN_TYPE AND U.US_CODE=D.US_CODE ORDER BY E.EDC_REPKEY, D.DFD_DATE DESC  "

            ElseIf _FormAction = "Consultation" And _PageFor = "IP" Then
                ' IP consultations list IPCOMPLAINTEXAM saves for the IP number, with Nothing
                ' bound as empty. sCallfrom "HISTORY" drops the display-type filter, so every
                ' EDC_DISPLAYTYPE is included.
                strSql = " SELECT DISTINCT I.OPN_KEY,I.ICN_SLNO,I.EDN_TYPE,I.ICD_ENTDATE,I.DO_CODE,U.USC_NAME,E.EDC_REPKEY,E.EDN_PARENTFORM "
                strSql = strSql & " FROM " & ClinicalUser & "IPCOMPLAINTEXAM I, USERS U, " & ClinicalUser & "EMR_DATAMAST E WHERE "
                strSql = strSql & " I.IP_NO=? AND U.US_CODE=I.US_CODE AND E.EDN_TYPE=I.EDN_TYPE  "
                cmd.Parameters.AddWithValue("?", If(_IpNo, ""))
                If sCallfrom <> "HISTORY" Then
                    strSql = strSql & "  AND nvl(E.EDC_DISPLAYTYPE,'N')='N' "
                End If
                If _DoCode.Trim().Length > 0 Then
                    strSql = strSql & " AND I.DO_CODE='" & _DoCode & "' "
                End If
                If _MhCode.Trim().Length > 0 Then
                    strSql = strSql & " AND I.ICC_MHCODE='" & _MhCode & "' "
                End If
                If _PageType.Trim().Length > 0 Then
                    strSql = strSql & " AND I.EDN_TYPE=? "
                    cmd.Parameters.AddWithValue("?", _PageType)
                End If
                ' sOpnKey is inserted as quoted text and limits the list to one OPN_KEY.
                If sOpnKey.Trim().Length > 0 Then
                    strSql = strSql & " AND I.OPN_KEY ='" & sOpnKey & "' "
                End If
                If Not IsNothing(_EntDate) Then
                    If _EntDate.Ticks > 0 Then
                        strSql = strSql & " AND I.ICD_ENTDATE between TO_DATE('" & _EntDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strSql = strSql & " AND TO_DATE('" & _EntDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                End If
                strSql = strSql & " ORDER BY I.ICD_ENTDATE DESC "

            ElseIf _FormAction = "Consultation" And _PageFor = "OP" Then
                ' OP consultations. With sCallfrom "HISTORY", the query also joins
                ' OPPATIENTCONSULT, DOCTOR and SPECIALITY, filters by patient and, when dpcode is
                ' set, by SPECIALITY.DP_CODE, and skips the doctor filter.
                strSql = " SELECT DISTINCT I.OPN_KEY,I.ICN_SLNO,I.VSC_SLNO,I.EDN_TYPE,I.ICD_ENTDATE,I.DO_CODE,U.USC_NAME,E.EDC_REPKEY,E.EDN_PARENTFORM "
                strSql = strSql & " FROM " & ClinicalUser & "OPCOMPLAINTEXAM I, USERS U, " & ClinicalUser & "EMR_DATAMAST E "
                If sCallfrom = "HISTORY" Then
                    strSql = strSql & ", " & ClinicalUser & "OPPATIENTCONSULT,DOCTOR,SPECIALITY "
                End If

                strSql = strSql & " WHERE "
                strSql = strSql & " U.US_CODE=I.US_CODE AND E.EDN_TYPE=I.EDN_TYPE  "
                If sCallfrom = "HISTORY" Then
                    strSql = strSql & " AND I.opn_key= OPPATIENTCONSULT.opn_key "
                    strSql = strSql & " AND Doctor.sp_code= SPECIALITY.SP_CODE "
                    strSql = strSql & " AND OPPATIENTCONSULT.pt_no=? "
                    cmd.Parameters.AddWithValue("?", If(_PtNo, ""))
                    If dpcode.Trim().Length > 0 Then
                        strSql = strSql & " AND SPECIALITY.DP_CODE='" & dpcode & "' "
                    End If
                Else
                    ' Outside HISTORY, the display-type filter applies unless sCallfrom is
                    ' "CASUALITY", and the doctor filter applies when _DoCode is set.
                    If sCallfrom <> "CASUALITY" Then
                        strSql = strSql & "  AND nvl(E.EDC_DISPLAYTYPE,'N')='N' "
                    End If

                    If _DoCode.Trim().Length > 0 Then
                        strSql = strSql & " AND I.DO_CODE='" & _DoCode & "' "
                    End If
                End If

                If _MhCode.Trim().Length > 0 Then
                    strSql = strSql & " AND I.OCC_MHCODE='" & _MhCode & "' "
                End If
                ' Type and visit parameters come after the patient parameter, matching the order
                ' of their '?' marks in the text.
                If _PageType.Trim().Length > 0 Then
                    strSql = strSql & " AND I.EDN_TYPE=? "
                    cmd.Parameters.AddWithValue("?", _PageType)
                End If
                If _VscSlno.Trim().Length > 0 Then
                    strSql = strSql & " AND I.VSC_SLNO=? "
                    cmd.Parameters.AddWithValue("?", _VscSlno)
                End If
                If Not IsNothing(_EntDate) Then
                    If _EntDate.Ticks > 0 Then
                        strSql = strSql & " AND I.ICD_ENTDATE between TO_DATE('" & _EntDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strSql = strSql & " AND TO_DATE('" & _EntDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                End If
                strSql = strSql & " ORDER BY I.ICD_ENTDATE DESC "

            End If

            ' If _FormAction is "Consultation" and _PageFor is neither "IP" nor "OP", no branch
            ' ran and the command text is empty. The exception that follows is caught, and Nothing
            ' is returned.
            cmd.CommandText = strSql

            Using r = cmd.ExecuteReader()
                dt.Load(r)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            dc.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

End Class
