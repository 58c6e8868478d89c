' Builds claim and prior-authorization XML requests from patient, visit, diagnosis, doctor and
' procedure-request rows read over OLE DB. Each request is written to a file under an XML folder
' resolved with Server.MapPath, and the file's text is returned. Other methods add a row to
' CEED_LOG and read those rows back, return a visit's ICD or drug codes as string arrays, and turn
' comma-separated ICD or CPT code lists into one-row summary tables. Each method opens and
' disposes its own connection, so they need no call order. What they share is the quote-doubling
' helper for concatenated SQL and the parameter helper for IN lists. Errors are logged through
' AppSettings.SaveTextToFile; the generators return a failure message, SaveCEEDLog rethrows, and
' the lookups return Nothing.
Imports System.IO
Imports System.Xml
Imports System.Data.OleDb
Imports System.Xml.Serialization
Imports System.Net
Imports System.Web
Imports System.Web.Mail
Imports System.Globalization
Imports Cylaza.Sysatro.CAS.Core
''' <summary>
''' Server.MapPath in the XML generators resolves through the Server property inherited from Page.
''' </summary>
Public Class CeedDAL
    Inherits System.Web.UI.Page

    Private sClinicalUser As String = ""

    ''' <summary>
    ''' Doubles every single quote so a value can sit inside a '...' literal in the concatenated SQL
    ''' below; for example O'Neil becomes O''Neil. Any other character passes through unchanged.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Turns a comma-separated code list into positional OLE DB parameters on cmd and returns the
    ''' matching "?,?,..." text for an IN clause. For example "'A01', B02" adds p1="A01" and
    ''' p2="B02" and returns "?,?". Empty input still yields one piece, so "" adds p1="" and returns
    ''' "?". OLE DB binds ? by position, so the names are only labels, and the marks must be spliced
    ''' into the same command that received the parameters.
    ''' </summary>
    Private Shared Function AddInListParameters(ByVal cmd As OleDbCommand, ByVal values As String) As String
        Dim marks As New List(Of String)
        For Each part As String In Trim(values).Split(","c)
            ' Spaces are trimmed first and single quotes second, so a quoted list and a bare list
            ' give the same values.
            Dim code As String = part.Trim().Trim("'"c)
            marks.Add("?")
            ' marks.Count is read after Add, so the names are 1-based: p1, p2 and so on.
            cmd.Parameters.AddWithValue("p" & marks.Count.ToString(), code)
        Next
        Return String.Join(",", marks.ToArray())
    End Function

    ''' <summary>
    ''' Loads one patient's demographics and nurse weight, the visit's encounter type, its diagnoses
    ''' and the doctor's registration number into CeedDto objects, then writes a Claims/Claim
    ''' document with one Activity per entry in _CeedDTOInv. On success it returns the text of the
    ''' written file. On any exception it rolls back, logs, and returns a failure message followed
    ''' by the exception text instead of XML.
    ''' </summary>
    Function Generate_CeedXML(ByVal ptNo As String, ByVal VisitNo As String, ByVal DoCode As String, ByVal _CeedDTOInv As List(Of CeedDto)) As String
        Dim cn As OleDbTransaction
        Dim cnnOLEDB As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sql As String = "", _appSettings As New AppSettings
        Dim _CeedDto As CeedDto
        Dim _CeedDiag As CeedDto
        Dim _CeedDTOList As List(Of CeedDto)

        ' This outer Try/Finally disposes the command and connection on every path, including the
        ' Exit Function calls inside the inner block.
        Try
            Dim pCon As String = "", pPatientNo As String = "", dt As New DataTable, errMsg As String = "", filenam As String = "", filepath As String = "", xmlString As String = "", Pay_resp As String = ""
            Dim xDoc As New System.Xml.XmlDocument, dbF As New ClassDbFunctions, strCons As String = ""
            _CeedDto = New CeedDto()
            _CeedDTOList = New List(Of CeedDto)
            Try
                ' pCon is placed directly in front of NURSE_ASSESSMENT and OPDIAGNOSIS with no
                ' separator added, so the value it returns must already form a valid table prefix.
                pCon = _appSettings.GetClinicalUser
                cnnOLEDB.ConnectionString = _appSettings.GetConnectionString()

                cnnOLEDB.Open()
                cmd.Connection = cnnOLEDB
                cn = cnnOLEDB.BeginTransaction()
                cmd.Transaction = cn

                ' The (+) marks NURSE_ASSESSMENT as the optional side of an outer join, so the
                ' patient row still comes back when no assessment exists for this visit;
                ' opn_weight is then null. Putting VSC_SLNO(+) in the join condition keeps that
                ' visit filter from discarding the patient.
                sql = "SELECT patient.pt_no, "
                sql &= "  patient.ptc_nationality, "
                sql &= "  patient.ptd_dob, "
                sql &= "  patient.ptc_sex, "
                sql &= "  NUR.opn_weight "
                sql &= "FROM patient, "
                sql &= pCon & " NURSE_ASSESSMENT NUR "
                sql &= "WHERE patient.pt_no=NUR.PT_NO(+) "
                sql &= "AND nur.VSC_SLNO(+)='" & SqlText(VisitNo) & "' "
                sql &= "AND patient.pt_no  ='" & SqlText(ptNo) & "'"
                cmd.CommandText = sql

                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using
                ' When several assessment rows match, each pass overwrites the same DTO fields, so
                ' the last row read wins.
                If dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Select()
                        ' Every null column is replaced by the string "1" rather than left empty.
                        _CeedDto.pt_no = IIf(IsDBNull(row("pt_no")), "1", row("pt_no"))
                        _CeedDto.ptc_nationality = IIf(IsDBNull(row("ptc_nationality")), "1", row("ptc_nationality"))
                        _CeedDto.ptd_dob = IIf(IsDBNull(row("ptd_dob")), "1", row("ptd_dob"))
                        _CeedDto.ptc_sex = IIf(IsDBNull(row("ptc_sex")), "1", row("ptc_sex"))
                        _CeedDto.opn_weight = IIf(IsDBNull(row("opn_weight")), "1", row("opn_weight"))
                        ' Convert.ToDecimal followed by Math.Round uses the default to-even
                        ' rounding on midpoints: 72.5 becomes 72, 73.5 becomes 74, and 72.6
                        ' becomes 73. The "1" substituted for a null weight stays "1".
                        _CeedDto.opn_weight = Math.Round(Convert.ToDecimal(_CeedDto.opn_weight)).ToString()
                    Next
                End If
                ' Reset drops both rows and columns, so the next Load builds the schema of the
                ' next query instead of merging into this one.
                dt.Reset()

                ' The visit row is chosen by visit serial and doctor code. ENCOUNTERTYPE is
                ' outer-joined, so a missing encounter code gives a null ECC_VALUE, which becomes
                ' "1".
                sql = "SELECT ENCOUNTERTYPE.ECC_VALUE,visitdetl.sc_code "
                sql &= "FROM visitdetl, "
                sql &= "  ENCOUNTERTYPE "
                sql &= " WHERE ENCOUNTERTYPE.EC_CODE(+)=visitdetl.vsc_eccode "
                sql &= " AND visitdetl.vsc_slno     ='" & SqlText(VisitNo) & "'"
                sql &= "AND visitdetl.DO_CODE   ='" & SqlText(DoCode) & "' "
                cmd.CommandText = sql

                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using
                If dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Select()
                        _CeedDto.ECC_VALUE = IIf(IsDBNull(row("ECC_VALUE")), "1", row("ECC_VALUE"))
                        _CeedDto.SC_CODE = IIf(IsDBNull(row("SC_CODE")), "1", row("SC_CODE"))
                    Next
                End If

                dt.Reset()

                sql = "SELECT ICC_VERSION, "
                sql &= "  ICD_CODE, "
                sql &= "  DECODE(PRIMARY,1,'Principal',2,'Secondary') AS LevelType "
                sql &= "FROM " & pCon & " OPDIAGNOSIS "
                sql &= "WHERE vsc_slno='" & SqlText(VisitNo) & "' "
                sql &= "AND DO_CODE   ='" & SqlText(DoCode) & "' "

                cmd.CommandText = sql

                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using

                ' Each diagnosis row gets its own CeedDto in _CeedDTOList, so several Diagnosis
                ' elements can be written. With no rows the list stays empty and no Diagnosis
                ' element is emitted.
                If dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Select()
                        _CeedDiag = New CeedDto
                        _CeedDiag.ICC_VERSION = IIf(IsDBNull(row("ICC_VERSION")), "1", row("ICC_VERSION"))
                        ' Only these two stored version labels are rewritten; any other value,
                        ' including the "1" used for null, is written as it stands.
                        If _CeedDiag.ICC_VERSION = "10-CM" Then
                            _CeedDiag.ICC_VERSION = "ICD10"
                        ElseIf _CeedDiag.ICC_VERSION = "ICD-9" Then
                            _CeedDiag.ICC_VERSION = "ICD9"
                        End If

                        ' The SQL selects ICD_CODE but the row is indexed as "ICD_Code". DataRow
                        ' finds the column because name lookup falls back to a case-insensitive
                        ' match.
                        _CeedDiag.ICD_CODE = IIf(IsDBNull(row("ICD_Code")), "1", row("ICD_Code"))
                        _CeedDiag.LevelType = IIf(IsDBNull(row("LevelType")), "1", row("LevelType"))
                        _CeedDTOList.Add(_CeedDiag)
                    Next

                End If
                dt.Reset()

                ' Only DOC_REGNO is read. It is kept in DocName and written as the Clinician of
                ' every Activity.
                sql = "select DOC_REGNO from doctor where do_code='" & SqlText(DoCode) & "'"
                cmd.CommandText = sql

                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using

                If dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Select()
                        _CeedDto.DocName = IIf(IsDBNull(row("DOC_REGNO")), "1", row("DOC_REGNO"))
                    Next

                End If
                ' The XML folder is resolved relative to the parent of the current request's
                ' directory. If it does not exist, XmlWriter.Create throws and the Catch returns
                ' the failure message.
                Dim lsFilePrePath = Server.MapPath("..") + "\XML\"
                ' The name follows the pattern CEEDReq_dd-MM-yyyy HH-mm-ss_ followed by 32 hex
                ' digits from the GUID's "N" format, so two requests in the same second still get
                ' different files.
                filenam = "CEEDReq_" + Format(Now, "dd-MM-yyyy HH-mm-ss") & "_" & Guid.NewGuid().ToString("N") & ".xml"

                filenam = lsFilePrePath + filenam
                Dim settings As XmlWriterSettings = New XmlWriterSettings()
                settings.Indent = True
                ' Because of the GUID a clash is very unlikely, but an existing file of the same
                ' name is deleted before writing.
                If File.Exists(filenam) Then
                    Kill(filenam)
                End If
                Using writer As XmlWriter = XmlWriter.Create(filenam, settings)
                    writer.WriteStartDocument()
                    writer.WriteStartElement("Claims")
                    writer.WriteStartElement("Claim")
                    'Claim ID
                    _CeedDto.SC_CODE = VisitNo & DoCode
                    ' SC_CODE is overwritten just above with VisitNo & DoCode, so the value read
                    ' from visitdetl is not used. Visit "V100" with doctor "D7" gives the claim ID
                    ' "V100D7".
                    writer.WriteElementString("ID", _CeedDto.SC_CODE)

                    writer.WriteStartElement("Person")
                    writer.WriteElementString("ID", _CeedDto.pt_no)
                    ' Invariant culture keeps the slashes literal whatever the server's culture
                    ' is.
                    writer.WriteElementString("BirthDate", _CeedDto.ptd_dob.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                    writer.WriteElementString("Gender", _CeedDto.ptc_sex)
                    writer.WriteElementString("Weight", _CeedDto.opn_weight)
                    writer.WriteEndElement()

                    writer.WriteStartElement("Encounter")
                    writer.WriteElementString("Type", _CeedDto.ECC_VALUE)
                    writer.WriteEndElement()
                    For Each _Diagnosis As CeedDto In _CeedDTOList
                        writer.WriteStartElement("Diagnosis")
                        writer.WriteElementString("CodeTerm", _Diagnosis.ICC_VERSION)
                        writer.WriteElementString("Type", _Diagnosis.LevelType)
                        writer.WriteElementString("Code", _Diagnosis.ICD_CODE)
                        writer.WriteEndElement()
                    Next

                    'Activity 
                    For Each _Ceed In _CeedDTOInv

                        ' Each caller-supplied CeedDto becomes one Activity. ProcedureCode
                        ' supplies the ID, CodeTerm is a fixed literal, a blank InvId gives Code
                        ' "1", and the doctor's registration number is written as Clinician.
                        writer.WriteStartElement("Activity")

                        writer.WriteElementString("ID", _Ceed.ProcedureCode)
                        writer.WriteElementString("CodeTerm", "CPT4v2012")
                        ' The date uses day/month/year order and the hour uses the 24-hour clock,
                        ' both with invariant culture.
                        writer.WriteElementString("Start", _Ceed.Start.ToString("dd/MM/yyyy HH:mm", CultureInfo.InvariantCulture))
                        If _Ceed.InvId <> "" Then
                            writer.WriteElementString("Code", _Ceed.InvId)
                        Else
                            writer.WriteElementString("Code", "1")
                        End If
                        writer.WriteElementString("Quantity", _Ceed.Quantity)
                        writer.WriteElementString("Clinician", _CeedDto.DocName)
                        writer.WriteEndElement()
                    Next
                    ' This closes Claim only. Close on the next line ends the still-open Claims
                    ' root and flushes the file.
                    writer.WriteEndElement()
                    ' The writer must be closed before ReadAllText so that all content is flushed
                    ' and the file handle is released. The returned string is the indented file
                    ' text, including the XML declaration.
                    writer.Close()
                    Dim responeXML As String = ""
                    responeXML = File.ReadAllText(filenam)
                    Generate_CeedXML = responeXML
                    ' Exit Function inside Using still disposes the writer, and the outer Finally
                    ' still disposes the command and connection.
                    Exit Function

                End Using

            Catch ex As Exception
                ' cn is still Nothing if opening the connection or beginning the transaction
                ' failed, so a rollback runs only once a transaction exists.
                If cn IsNot Nothing Then cn.Rollback()

                ' The log entry includes HttpContext.Current.Request.RawUrl, so this path expects
                ' to run inside an HTTP request.
                _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                ' Callers receive this text in place of XML and can only tell it apart by its
                ' content.
                Generate_CeedXML = "Failed to Generate Request for CEED." & ex.Message
                Exit Function
            End Try

        Finally
            cmd.Dispose()
            cnnOLEDB.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds one row to CEED_LOG for a consult with the next serial number, commits, and returns
    ''' True. On failure it rolls back, logs, and throws a wrapping exception. This differs from the
    ''' XML generators, which return a message instead of throwing.
    ''' </summary>
    Function SaveCEEDLog(ByVal _opConsultDto As Core.OpConsultDto, ByVal msg As String) As Boolean

        Dim cn As OleDbTransaction
        Dim _appSettings As New AppSettings
        Dim cnnOLEDB As New OleDbConnection
        Dim cmdInsOLEDB As New OleDbCommand
        Try

            cnnOLEDB.ConnectionString = _appSettings.GetConnectionString()
            cnnOLEDB.Open()
            cmdInsOLEDB.Connection = cnnOLEDB
            cn = cnnOLEDB.BeginTransaction()
            cmdInsOLEDB.Transaction = cn

            Dim NextID As Long
            Dim sql As String
            ' The exclusive lock is held until Commit or Rollback, so two concurrent calls cannot
            ' both read the same MAX and insert a duplicate CLN_SLNO.
            sql = "LOCK TABLE CEED_LOG IN EXCLUSIVE MODE"
            cmdInsOLEDB.CommandText = sql
            cmdInsOLEDB.ExecuteNonQuery()
            ' nvl starts numbering at 1 on an empty table (0+1). When the highest serial is 41,
            ' the new row gets 42.
            sql = "SELECT nvl(MAX(CLN_SLNO),0)+1  MaxSlNo  FROM CEED_LOG "
            cmdInsOLEDB.CommandText = sql
            ' ExecuteScalar returns an Object, which is implicitly converted to Long here.
            NextID = cmdInsOLEDB.ExecuteScalar()
            ' IP_NO is stored empty, CLD_EDTDATE takes the database sysdate, and CLC_STATUS is
            ' always 'N'. The message has its quotes doubled like the other text values.
            sql = "Insert into CEED_LOG (CLN_SLNO, PT_NO, VSC_SLNO, IP_NO, DO_CODE, VSD_DATE, CLD_EDTDATE, US_CODE, CLC_MSG, CLC_STATUS) " & _
                            "Values(" & _
                             "" & NextID & ", '" & SqlText(_opConsultDto.PatientNo) & "', " & _
                            "'" & SqlText(_opConsultDto.VisitSlNo) & "', '', " & _
                            "'" & SqlText(_opConsultDto.DoctorCode) & "', " & "TO_DATE('" & _opConsultDto.VisitDate.ToString("dd/MM/yyy") & "','dd/MM/yyyy'), " & _
                            "sysdate, '" & SqlText(_opConsultDto.UserCode) & "', " & _
                            "'" & msg.Replace("'", "''") & "','" & "N" & "')"

            cmdInsOLEDB.CommandText = sql
            cmdInsOLEDB.ExecuteNonQuery()
            ' The commit stores the row and releases the table lock taken above.
            cn.Commit()
            cnnOLEDB.Close()

            SaveCEEDLog = True
        Catch ex As Exception
            If cn IsNot Nothing Then cn.Rollback()

            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed on SaveCEEDLog", ex)

        Finally
            cmdInsOLEDB.Dispose()
            cnnOLEDB.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every CEED_LOG row for the patient, visit and doctor with serial, message and edit
    ''' date, newest first. On error it logs and returns Nothing. It opens no transaction because it
    ''' only reads.
    ''' </summary>
    Public Function LoadResponse(ByVal ptno As String, ByVal doCode As String, Optional ByVal visitNo As String = "") As DataTable


        Dim dt As New DataTable, _appSettings As New AppSettings
        Dim cnn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sql As String = ""

        Try
            cnn.ConnectionString = _appSettings.GetConnectionString()
            cnn.Open()
            cmd.Connection = cnn

            sql = "        SELECT CLN_SLNO,CLC_MSG,CLD_EDTDATE FROM CEED_LOG"
            sql += " WHERE PT_NO='" & SqlText(ptno) & "'"
            sql += " AND VSC_SLNO='" & SqlText(visitNo) & "'"
            sql += " AND DO_CODE='" & SqlText(doCode) & "'"
            ' The descending order puts the most recent log entry at row 0.
            sql += " ORDER BY CLN_SLNO DESC"
            cmd.CommandText = sql

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Runs the same four queries as Generate_CeedXML and writes a similar claim, but under a
    ''' Claim.Submission root. The encounter Type and the diagnosis CodeTerm are fixed literals,
    ''' diagnosis codes are trimmed, and each Activity also gets a Type of 3 and an empty
    ''' PriorAuthorizationID. Files use the same CEEDReq_ name pattern in the same folder. Errors
    ''' return a failure message, as in the other generator.
    ''' </summary>
    Function Generate_AWMEREMedXML(ByVal ptNo As String, ByVal VisitNo As String, ByVal DoCode As String, ByVal _CeedDTOInv As List(Of CeedDto)) As String
        Dim cn As OleDbTransaction
        Dim cnnOLEDB As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sql As String = "", _appSettings As New AppSettings
        Dim _CeedDto As CeedDto
        Dim _CeedDiag As CeedDto
        Dim _CeedDTOList As List(Of CeedDto)

        Try
            Dim pCon As String = "", pPatientNo As String = "", dt As New DataTable, errMsg As String = "", filenam As String = "", filepath As String = "", xmlString As String = "", Pay_resp As String = ""
            Dim xDoc As New System.Xml.XmlDocument, dbF As New ClassDbFunctions, strCons As String = ""
            _CeedDto = New CeedDto()
            _CeedDTOList = New List(Of CeedDto)
            Try
                pCon = _appSettings.GetClinicalUser
                cnnOLEDB.ConnectionString = _appSettings.GetConnectionString()

                cnnOLEDB.Open()
                cmd.Connection = cnnOLEDB
                cn = cnnOLEDB.BeginTransaction()
                cmd.Transaction = cn

                ' Same patient and nurse-weight outer join as in Generate_CeedXML; a patient
                ' without an assessment for the visit still returns a row.
                sql = "SELECT patient.pt_no, "
                sql &= "  patient.ptc_nationality, "
                sql &= "  patient.ptd_dob, "
                sql &= "  patient.ptc_sex, "
                sql &= "  NUR.opn_weight "
                sql &= "FROM patient, "
                sql &= pCon & " NURSE_ASSESSMENT NUR "
                sql &= "WHERE patient.pt_no=NUR.PT_NO(+) "
                sql &= "AND nur.VSC_SLNO(+)='" & SqlText(VisitNo) & "' "
                sql &= "AND patient.pt_no  ='" & SqlText(ptNo) & "'"
                cmd.CommandText = sql

                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using
                If dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Select()
                        _CeedDto.pt_no = IIf(IsDBNull(row("pt_no")), "1", row("pt_no"))
                        _CeedDto.ptc_nationality = IIf(IsDBNull(row("ptc_nationality")), "1", row("ptc_nationality"))
                        _CeedDto.ptd_dob = IIf(IsDBNull(row("ptd_dob")), "1", row("ptd_dob"))
                        _CeedDto.ptc_sex = IIf(IsDBNull(row("ptc_sex")), "1", row("ptc_sex"))
                        _CeedDto.opn_weight = IIf(IsDBNull(row("opn_weight")), "1", row("opn_weight"))
                        ' The weight is rounded to a whole number with to-even midpoints, as in
                        ' Generate_CeedXML.
                        _CeedDto.opn_weight = Math.Round(Convert.ToDecimal(_CeedDto.opn_weight)).ToString()
                    Next
                End If
                dt.Reset()

                ' ECC_VALUE is loaded here but is not written in this document; only DocName and
                ' the patient fields from these queries reach the output.
                sql = "SELECT ENCOUNTERTYPE.ECC_VALUE,visitdetl.sc_code "
                sql &= "FROM visitdetl, "
                sql &= "  ENCOUNTERTYPE "
                sql &= " WHERE ENCOUNTERTYPE.EC_CODE(+)=visitdetl.vsc_eccode "
                sql &= " AND visitdetl.vsc_slno     ='" & SqlText(VisitNo) & "'"
                sql &= "AND visitdetl.DO_CODE   ='" & SqlText(DoCode) & "' "
                cmd.CommandText = sql

                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using
                If dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Select()
                        _CeedDto.ECC_VALUE = IIf(IsDBNull(row("ECC_VALUE")), "1", row("ECC_VALUE"))
                        _CeedDto.SC_CODE = IIf(IsDBNull(row("SC_CODE")), "1", row("SC_CODE"))
                    Next
                End If

                dt.Reset()

                ' Diagnoses for the visit and doctor. Level 1 maps to Principal and level 2 to
                ' Secondary; other levels become "1".
                sql = "SELECT ICC_VERSION, "
                sql &= "  ICD_CODE, "
                sql &= "  DECODE(PRIMARY,1,'Principal',2,'Secondary') AS LevelType "
                sql &= "FROM " & pCon & " OPDIAGNOSIS "
                sql &= "WHERE vsc_slno='" & SqlText(VisitNo) & "' "
                sql &= "AND DO_CODE   ='" & SqlText(DoCode) & "' "

                cmd.CommandText = sql

                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using

                If dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Select()
                        _CeedDiag = New CeedDto
                        _CeedDiag.ICC_VERSION = IIf(IsDBNull(row("ICC_VERSION")), "1", row("ICC_VERSION"))
                        If _CeedDiag.ICC_VERSION = "10-CM" Then
                            _CeedDiag.ICC_VERSION = "ICD10"
                        ElseIf _CeedDiag.ICC_VERSION = "ICD-9" Then
                            _CeedDiag.ICC_VERSION = "ICD9"
                        End If

                        _CeedDiag.ICD_CODE = IIf(IsDBNull(row("ICD_Code")), "1", row("ICD_Code"))
                        _CeedDiag.LevelType = IIf(IsDBNull(row("LevelType")), "1", row("LevelType"))
                        _CeedDTOList.Add(_CeedDiag)
                    Next

                End If
                dt.Reset()

                sql = "select DOC_REGNO from doctor where do_code='" & SqlText(DoCode) & "'"
                cmd.CommandText = sql

                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using

                If dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Select()
                        ' When the doctor query returns no row, DocName keeps whatever CeedDto
                        ' starts with.
                        _CeedDto.DocName = IIf(IsDBNull(row("DOC_REGNO")), "1", row("DOC_REGNO"))
                    Next

                End If
                Dim lsFilePrePath = Server.MapPath("..") + "\XML\"
                filenam = "CEEDReq_" + Format(Now, "dd-MM-yyyy HH-mm-ss") & "_" & Guid.NewGuid().ToString("N") & ".xml"

                filenam = lsFilePrePath + filenam
                Dim settings As XmlWriterSettings = New XmlWriterSettings()
                settings.Indent = True
                If File.Exists(filenam) Then
                    Kill(filenam)
                End If
                Using writer As XmlWriter = XmlWriter.Create(filenam, settings)
                    writer.WriteStartDocument()
                    ' The root element name contains a dot, which is legal in XML names.
                    writer.WriteStartElement("Claim.Submission")
                    writer.WriteStartElement("Claim")
                    'Claim ID
                    _CeedDto.SC_CODE = VisitNo & DoCode
                    writer.WriteElementString("ID", _CeedDto.SC_CODE)

                    writer.WriteStartElement("Person")
                    writer.WriteElementString("ID", _CeedDto.pt_no)
                    writer.WriteElementString("BirthDate", _CeedDto.ptd_dob.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                    writer.WriteElementString("Gender", _CeedDto.ptc_sex)
                    writer.WriteElementString("Weight", _CeedDto.opn_weight)
                    writer.WriteEndElement()

                    writer.WriteStartElement("Encounter")
                    ' The encounter Type is the literal "3" instead of the ECC_VALUE read earlier.
                    writer.WriteElementString("Type", "3")
                    writer.WriteEndElement()
                    For Each _Diagnosis As CeedDto In _CeedDTOList
                        writer.WriteStartElement("Diagnosis")
                        writer.WriteElementString("CodeTerm", "ICD10")
                        writer.WriteElementString("Type", _Diagnosis.LevelType)
                        ' Trim strips the padding from stored codes; for example "A1  " is written
                        ' as "A1".
                        writer.WriteElementString("Code", _Diagnosis.ICD_CODE.Trim)
                        writer.WriteEndElement()
                    Next

                    'Activity 
                    For Each _Ceed In _CeedDTOInv

                        writer.WriteStartElement("Activity")

                        writer.WriteElementString("ID", _Ceed.ProcedureCode)
                        writer.WriteElementString("CodeTerm", "CPT4v2012")
                        writer.WriteElementString("Start", _Ceed.Start.ToString("dd/MM/yyyy HH:mm", CultureInfo.InvariantCulture))
                        ' The Integer 3 is implicitly converted to the string "3" for
                        ' WriteElementString.
                        writer.WriteElementString("Type", 3)

                        If _Ceed.InvId <> "" Then
                            writer.WriteElementString("Code", _Ceed.InvId)
                        Else
                            writer.WriteElementString("Code", "1")
                        End If
                        writer.WriteElementString("Quantity", _Ceed.Quantity)
                        writer.WriteElementString("Clinician", _CeedDto.DocName)
                        ' An empty string still emits the element, as an empty
                        ' PriorAuthorizationID.
                        writer.WriteElementString("PriorAuthorizationID", "")
                        writer.WriteEndElement()
                    Next
                    ' The two end calls close Claim and then the Claim.Submission root, in that
                    ' order.
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.Close()
                    Dim responeXML As String = ""
                    responeXML = File.ReadAllText(filenam)
                    Generate_AWMEREMedXML = responeXML
                    Exit Function

                End Using

            Catch ex As Exception
                If cn IsNot Nothing Then cn.Rollback()

                _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Generate_AWMEREMedXML = "Failed to Generate_AWMEREMedXML ." & ex.Message
                Exit Function
            End Try

        Finally
            cmd.Dispose()
            cnnOLEDB.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the ICD codes recorded for the visit and doctor, in the order the query yields them,
    ''' with "1" for null codes. StrArr(100) has indices 0 to 100, so the result always has 101
    ''' slots; three diagnoses give three codes followed by 98 Nothing entries. On error the
    ''' function value is never assigned, so it returns Nothing.
    ''' </summary>
    Function Generate_Icds(ByVal ptNo As String, ByVal VisitNo As String, ByVal DoCode As String) As String()
        Dim cn As OleDbTransaction
        Dim cnnOLEDB As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sql As String = "", _appSettings As New AppSettings, dt As DataTable
        Dim pCon As String = "", icdString As String = "", Pay_resp As String = ""
        Dim IcdsName As New DataTable
        Try
            pCon = _appSettings.GetClinicalUser
            cnnOLEDB.ConnectionString = _appSettings.GetConnectionString()

            cnnOLEDB.Open()
            cmd.Connection = cnnOLEDB
            cn = cnnOLEDB.BeginTransaction()
            cmd.Transaction = cn
            ' The array size is fixed here, before the row count is known.
            Dim StrArr(100) As String

            ' ptNo is not used as a filter; rows are selected by visit serial and doctor code
            ' only.
            sql = "SELECT ICC_VERSION, "
            sql &= "  ICD_CODE, "
            sql &= "  DECODE(PRIMARY,1,'Principal',2,'Secondary') AS LevelType "
            sql &= "FROM " & pCon & " OPDIAGNOSIS "
            sql &= "WHERE vsc_slno='" & SqlText(VisitNo) & "' "
            sql &= "AND DO_CODE   ='" & SqlText(DoCode) & "' "

            cmd.CommandText = sql

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                IcdsName.Load(dr)
            End Using

            If IcdsName.Rows.Count > 0 Then
                Dim cnt As Integer = 0

                For Each row As DataRow In IcdsName.Select()
                    StrArr(cnt) = IIf(IsDBNull(row("ICD_Code")), "1", row("ICD_Code"))
                    cnt = cnt + 1
                Next
            End If
            IcdsName.Reset()
            Generate_Icds = StrArr.ToArray

        Catch ex As Exception
            If cn IsNot Nothing Then cn.Rollback()

            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            cmd.Dispose()
            cnnOLEDB.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the EMN_CODE values of the prescriptions for the patient, visit and doctor, in a
    ''' 101-slot array shaped like Generate_Icds. Null codes become "1", unused slots stay Nothing,
    ''' and Nothing is returned after a logged error.
    ''' </summary>
    Function Generate_Drug(ByVal ptNo As String, ByVal VisitNo As String, ByVal DoCode As String) As String()
        Dim cn As OleDbTransaction
        Dim cnnOLEDB As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sql As String = "", _appSettings As New AppSettings, dt As DataTable
        Dim pCon As String = "", icdString As String = "", Pay_resp As String = ""
        Dim IcdsName As New DataTable
        Try
            pCon = _appSettings.GetClinicalUser
            cnnOLEDB.ConnectionString = _appSettings.GetConnectionString()

            cnnOLEDB.Open()
            cmd.Connection = cnnOLEDB
            cn = cnnOLEDB.BeginTransaction()
            cmd.Transaction = cn
            Dim StrArr(100) As String

            ' Only EMN_CODE is read from this result set.
            sql = "SELECT EMN_CODE,IT_CODE "

            sql &= "  BRAND_NAME "

            sql &= "FROM " & pCon & " OPMEDICINEPRESC "
            sql &= "WHERE vsc_slno='" & SqlText(VisitNo) & "' "
            sql &= "AND DO_CODE   ='" & SqlText(DoCode) & "' "
            sql &= "AND PT_NO   ='" & SqlText(ptNo) & "' "

            cmd.CommandText = sql

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                IcdsName.Load(dr)
            End Using

            If IcdsName.Rows.Count > 0 Then
                Dim cnt As Integer = 0

                For Each row As DataRow In IcdsName.Select()
                    StrArr(cnt) = IIf(IsDBNull(row("EMN_CODE")), "1", row("EMN_CODE"))
                    cnt = cnt + 1
                Next
            End If
            Generate_Drug = StrArr.ToArray


        Catch ex As Exception
            If cn IsNot Nothing Then cn.Rollback()

            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            cmd.Dispose()
            cnnOLEDB.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Looks up a comma-separated list of ICD codes and folds the matches into a single-row table.
    ''' IcdCode holds the codes, Description the descriptions, and CodeDesc code(description) pairs,
    ''' each joined with commas. For input "'A01','B02'" with descriptions X and Y the row holds
    ''' "A01,B02", "X,Y" and "A01(X),B02(Y)". Without an ORDER BY, the order follows whatever the
    ''' database returns. On error it logs and returns Nothing.
    ''' </summary>
    Function LoadSuggestedDiagnosis(ByVal StrICD As String) As DataTable
        Dim dt As New DataTable, _appSettings As New AppSettings
        Dim cnn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sql As String = ""
        Dim IcdCode As String
        Dim IcdDesc As String
        Dim IcdDescs As String
        Dim dtOld As New DataTable
        Try
            cnn.ConnectionString = _appSettings.GetConnectionString()
            cnn.Open()
            cmd.Connection = cnn

            ' Both sides are trimmed, so codes stored with padding still match. The IN list holds
            ' one ? per input code, bound in order by AddInListParameters.
            sql = "SELECT trim(IC_Code) IC_Code,trim(ICC_Desc) ICC_Desc  from ICDSCODES where trim(ic_code) in (" & AddInListParameters(cmd, StrICD) & ")"
            cmd.CommandText = sql

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            dtOld.Columns.Add("IcdCode")
            dtOld.Columns.Add("Description")
            dtOld.Columns.Add("CodeDesc")
            Dim dr1 As DataRow
            ' One row is created before the loop and added once, so the result always has exactly
            ' one row, even when no code matches.
            dr1 = dtOld.NewRow
            For Each dr As DataRow In dt.Rows
                ' The accumulators start as Nothing, and VB string comparison treats Nothing as
                ' equal to "", so the first value gets no leading comma.
                If IcdCode <> "" Then
                    IcdCode = IcdCode + ","
                End If
                IcdCode = IcdCode & dr.Item("IC_Code")
                If IcdDescs <> "" Then
                    IcdDescs = IcdDescs + ","
                End If
                IcdDescs = IcdDescs & dr.Item("ICC_Desc")
                If IcdDesc <> "" Then
                    IcdDesc = IcdDesc + ","
                End If
                IcdDesc = IcdDesc & dr.Item("IC_Code") & "(" & dr.Item("ICC_Desc") & ")"
            Next
            dr1.Item("IcdCode") = IcdCode
            dr1.Item("Description") = IcdDescs
            dr1.Item("CodeDesc") = IcdDesc
            dtOld.Rows.Add(dr1)
            ' AcceptChanges marks the row Unchanged, so the table reports no pending changes to
            ' callers.
            dtOld.AcceptChanges()
            Return dtOld

        Catch ex As Exception

            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Folds a comma-separated CPT code list into a single-row table in the same way as
    ''' LoadSuggestedDiagnosis. It has four comma-joined columns: codes, PDC_CPTDESC texts, pdc_desc
    ''' texts, and code(pdc_desc) pairs. Matching uses trimmed codes and positional IN parameters.
    ''' It returns Nothing after a logged error.
    ''' </summary>
    Function LoadSuggestedCPT(ByVal StrCPT As String) As DataTable
        Dim dt As New DataTable, _appSettings As New AppSettings
        Dim cnn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sql As String = ""
        Dim CPTCode As String
        Dim CPTDesc As String
        Dim PdcDesc As String
        Dim Description As String
        Dim dtOld As New DataTable
        Try
            cnn.ConnectionString = _appSettings.GetConnectionString()
            cnn.Open()
            cmd.Connection = cnn

            sql = "SELECT trim(CPT_Code) CPT_Code,trim(PDC_CPTDESC) PDC_CPTDESC,trim(pdc_desc) pdc_desc from prodescription where trim(CPT_code) in (" & AddInListParameters(cmd, StrCPT) & ")"
            cmd.CommandText = sql

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            dtOld.Columns.Add("CPTCode")
            dtOld.Columns.Add("CptDesc")
            dtOld.Columns.Add("PdcDesc")
            dtOld.Columns.Add("Description")
            Dim dr1 As DataRow
            dr1 = dtOld.NewRow
            For Each dr As DataRow In dt.Rows
                If CPTCode <> "" Then
                    CPTCode = CPTCode + ","
                End If
                CPTCode = CPTCode & dr.Item("CPT_Code")
                If CPTDesc <> "" Then
                    CPTDesc = CPTDesc + ","
                End If
                CPTDesc = CPTDesc & dr.Item("PDC_CPTDESC")
                If PdcDesc <> "" Then
                    PdcDesc = PdcDesc + ","
                End If
                PdcDesc = PdcDesc & dr.Item("pdc_desc")
                If Description <> "" Then
                    Description = Description + ","
                End If
                ' The combined Description pairs each code with pdc_desc, not with PDC_CPTDESC.
                Description = Description & dr.Item("CPT_Code") & "(" & dr.Item("pdc_desc") & ")"

            Next
            dr1.Item("CPTCode") = CPTCode
            dr1.Item("CptDesc") = CPTDesc
            dr1.Item("PdcDesc") = PdcDesc
            dr1.Item("Description") = Description
            dtOld.Rows.Add(dr1)
            dtOld.AcceptChanges()
            Return dtOld

        Catch ex As Exception

            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Writes a Prior.Request document for one consult: a Header, then an Authorization with
    ''' member, payer and encounter data, diagnoses, and one Activity per requested procedure.
    ''' Attachments can be embedded, and Resubmission data is added when earlier resubmissions
    ''' exist. eAuthId and FileName are ByRef: eAuthId receives the authorization ID written, and
    ''' FileName is rewritten from the bare name to the full path. It returns the file text, or a
    ''' failure message after rollback and logging.
    ''' </summary>
    Function Generate_eAuthorization(ByVal ptNo As String, ByVal VisitNo As String, ByVal DoCode As String, ByVal _CeedDTOInv As List(Of CeedDto), ByRef _opConsultDto As OpConsultDto, _HospitalDto As HospitalDto, Optional ByVal eAuthCancel As Boolean = False, Optional ByVal sEnvironment As String = "", Optional ByRef eAuthId As String = "", Optional ByRef FileName As String = "", Optional ByRef Proc_Folder As String = "", Optional Procedure As String() = Nothing, Optional ProcFile As String() = Nothing, Optional ByVal Remarks As String = "", Optional ByVal bCancel As Boolean = False) As String
        Dim cn As OleDbTransaction
        Dim cnnOLEDB As New OleDbConnection
        Dim cmd As New OleDbCommand, _appSettings As New AppSettings
        Dim sql As String = ""
        Dim _CeedDto As CeedDto
        Dim _CeedDTOList As List(Of CeedDto)
        Dim SettingsDal As New SettingsDAL

        Try
            Dim pCon As String = "", pPatientNo As String = "", dt As New DataTable, errMsg As String = "", filenam As String = "", filepath As String = "", xmlString As String = "", Pay_resp As String = "", sReceiverid = "", strpartnerid As String = "", strServerid As String = "", DispositionFlag As String = ""
            Dim xDoc As New System.Xml.XmlDocument, dbF As New ClassDbFunctions, strCons As String = ""
            Dim cuInsurance As New InsuranceDto()
            Dim cuInsuranceDal As New InsuranceDAL()

            Dim _eAuthDto As New DoctorDto()
            Dim _eAuthDal As New DoctorDAL()
            Dim _PtabDto As New PatientDto(), filePath2 As String = "", strSenderID As String = ""
            Dim _PatientDAL As New PatientDAL(), sCond As String = ""
            _CeedDto = New CeedDto()
            _CeedDTOList = New List(Of CeedDto)
            Dim ProcFile2() As String, ln As Integer = 0, EAuthId2 As String = "", FileName2 As String = ""
            Dim hospid As String = "", sSubmittedeAuthId As String = "", Count As Integer
            Dim _HospitalDal As New HospitalDAL(), cri As New Criteria(), _HospitalSettings As New HospitalSettingsDto()
            Try
                pCon = _appSettings.GetClinicalUser
                cnnOLEDB.ConnectionString = _appSettings.GetConnectionString()

                cnnOLEDB.Open()
                cmd.Connection = cnnOLEDB
                cn = cnnOLEDB.BeginTransaction()
                cmd.Transaction = cn
                ' bCancel is folded into eAuthCancel, so either flag produces a Cancellation
                ' request.
                If bCancel = True Then
                    eAuthCancel = True
                End If

                ' The insurance, doctor and patient lookups go through other DAL classes. Each
                ' takes the first entry of the returned list.
                cuInsurance = cuInsuranceDal.GetInsurancesByInsSlNo(_opConsultDto.InsuranceSlNo)           'Get Insurance details
                ' cri is cleared before each use so the doctor condition does not carry into the
                ' patient lookup.
                cri.Clear()
                cri.Add("DoCode", "=", _opConsultDto.DoctorCode, "")
                _eAuthDto = _eAuthDal.GetDoctor(cri)(0)    'get doctor details

                cri.Clear()
                cri.Add("PtNo", "=", _opConsultDto.PatientNo, "")
                _PtabDto = _PatientDAL.GetPatient(cri)(0)
                ' patient details
                _HospitalSettings = SettingsDal.GetHospitalSettings("")

                ' Same patient and nurse-weight outer join as in the claim generators, filling
                ' _CeedDto.
                sql = "SELECT patient.pt_no, "
                sql &= "  patient.ptc_nationality, "
                sql &= "  patient.ptd_dob, "
                sql &= "  patient.ptc_sex, "
                sql &= "  NUR.opn_weight "
                sql &= "FROM patient, "
                sql &= pCon & " NURSE_ASSESSMENT NUR "
                sql &= "WHERE patient.pt_no=NUR.PT_NO(+) "
                sql &= "AND nur.VSC_SLNO(+)='" & SqlText(VisitNo) & "' "
                sql &= "AND patient.pt_no  ='" & SqlText(ptNo) & "'"
                cmd.CommandText = sql

                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using
                If dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Select()
                        _CeedDto.pt_no = IIf(IsDBNull(row("pt_no")), "1", row("pt_no"))
                        _CeedDto.ptc_nationality = IIf(IsDBNull(row("ptc_nationality")), "1", row("ptc_nationality"))
                        _CeedDto.ptd_dob = IIf(IsDBNull(row("ptd_dob")), "1", row("ptd_dob"))
                        _CeedDto.ptc_sex = IIf(IsDBNull(row("ptc_sex")), "1", row("ptc_sex"))
                        _CeedDto.opn_weight = IIf(IsDBNull(row("opn_weight")), "1", row("opn_weight"))
                        _CeedDto.opn_weight = Math.Round(Convert.ToDecimal(_CeedDto.opn_weight)).ToString()
                    Next
                End If
                dt.Reset()

                sql = "SELECT ENCOUNTERTYPE.ECC_VALUE,visitdetl.sc_code "
                sql &= "FROM visitdetl, "
                sql &= "  ENCOUNTERTYPE "
                sql &= " WHERE ENCOUNTERTYPE.EC_CODE(+)=visitdetl.vsc_eccode "
                sql &= " AND visitdetl.vsc_slno     ='" & SqlText(VisitNo) & "'"
                sql &= "AND visitdetl.DO_CODE   ='" & SqlText(DoCode) & "' "
                cmd.CommandText = sql

                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using
                If dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Select()
                        _CeedDto.ECC_VALUE = IIf(IsDBNull(row("ECC_VALUE")), "1", row("ECC_VALUE"))
                        _CeedDto.SC_CODE = IIf(IsDBNull(row("SC_CODE")), "1", row("SC_CODE"))
                    Next
                End If

                dt.Reset()

                Dim dtDiagnosis As New DataTable
                sql = "SELECT ICC_VERSION, "
                sql &= "  ICD_CODE,PRIMARY ICD_LEVEL, "
                sql &= "  DECODE(PRIMARY,1,'Principal',2,'Secondary') AS LevelType "
                sql &= "FROM " & pCon & " OPDIAGNOSIS "
                sql &= "WHERE vsc_slno='" & SqlText(VisitNo) & "' "
                sql &= "AND DO_CODE   ='" & SqlText(DoCode) & "' "

                cmd.CommandText = sql

                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dtDiagnosis.Load(dr)
                End Using

                ' dt was reset after the encounter query, so this Load gets only the doctor's
                ' registration number.
                sql = "select DOC_REGNO from doctor where do_code='" & SqlText(DoCode) & "'"
                cmd.CommandText = sql

                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using

                If dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Select()
                        _CeedDto.DocName = IIf(IsDBNull(row("DOC_REGNO")), "1", row("DOC_REGNO"))
                    Next

                End If
                Dim lsFilePrePath = Server.MapPath("..") + "\XML\"
                ' The caller supplies only the file name. After this line the ByRef FileName holds
                ' the full path, which the caller also sees.
                FileName = lsFilePrePath + FileName
                Dim settings As XmlWriterSettings = New XmlWriterSettings()
                settings.Indent = True
                If File.Exists(FileName) Then
                    Kill(FileName)
                End If
                Using writer As XmlWriter = XmlWriter.Create(FileName, settings)
                    writer.WriteStartDocument()
                    writer.WriteStartElement("Prior.Request")

                    writer.WriteStartElement("Header")
                    writer.WriteElementString("SenderID", _HospitalDto.HospitalSenderID)

                    ' With an insurance serial, the receiver is the TPA receiver ID if present,
                    ' else the insurer's receiver ID, else an empty string. Without an insurance
                    ' serial the literal "DHA" is written.
                    If _opConsultDto.InsuranceSlNo.Trim.Length > 0 Then
                        If cuInsurance.TPAReceiverID.Trim.Length > 0 Then
                            strSenderID = cuInsurance.TPAReceiverID
                        ElseIf cuInsurance.InsuranceReceiverID.Trim.Length > 0 Then
                            strSenderID = cuInsurance.InsuranceReceiverID
                        End If

                        writer.WriteElementString("ReceiverID", strSenderID)
                    Else
                        writer.WriteElementString("ReceiverID", "DHA")
                    End If

                    ' Unlike the other dates, Format uses the current culture here, where "/"
                    ' stands for that culture's date separator.
                    writer.WriteElementString("TransactionDate", Format(DateTime.Now, "dd/MM/yyyy HH:mm"))
                    ' The Integer 1 is implicitly converted to "1".
                    writer.WriteElementString("RecordCount", 1)
                    ' sEnvironment is written unchanged, so an empty argument gives an empty
                    ' DispositionFlag.
                    writer.WriteElementString("DispositionFlag", sEnvironment)
                    writer.WriteEndElement()
                    'Header Completed
                    sql = " Select nvl(count(*),0) from  insprocreqmst where nvl(inn_resubcount,0)>0 and INC_VSCSLNO = '" & SqlText(_opConsultDto.VisitSlNo) & "' and DO_CODE='" & SqlText(_opConsultDto.DoctorCode) & "' and INSPROCREQMST.PT_NO='" & SqlText(_opConsultDto.PatientNo) & "'  "
                    Dim Submitcnt As String = ""
                    cmd.CommandText = sql
                    Submitcnt = cmd.ExecuteScalar
                    writer.WriteStartElement("Authorization")

                    ' Cancellations and resubmissions reuse the consult's stored eAuthID.
                    ' Otherwise a new ID is built from the sender ID, "-OK", OpnKey, "VS", the
                    ' trimmed visit serial, "-" and a 14-digit yyyyMMddHHmmss timestamp; sender
                    ' "H1", key 55 and visit "V9 " give "H1-OK55VSV9-" followed by the timestamp.
                    ' eAuthId is set before the rest of the document is written, so the caller
                    ' sees the value even if a later step fails.
                    If eAuthCancel = True Or Val(Submitcnt) <> 0 Then
                        eAuthId = _opConsultDto.eAuthID
                        sSubmittedeAuthId = eAuthId
                    Else
                        sSubmittedeAuthId = _HospitalDto.HospitalSenderID + "-OK" + _opConsultDto.OpnKey.ToString + "VS" + _opConsultDto.VisitSlNo.Trim + "-" + DateTime.Now.ToString("yyyyMMddHHmmss")
                        eAuthId = sSubmittedeAuthId
                    End If

                    If eAuthCancel = True Then
                        writer.WriteElementString("Type", "Cancellation")
                    Else
                        writer.WriteElementString("Type", "Authorization")
                    End If

                    writer.WriteElementString("ID", sSubmittedeAuthId)
                    Dim dt2 As DataTable
                    ' Only cancellations carry IDPayer. It comes from the first matching
                    ' INSPROCREQMST row and is blank when that value is null or no row exists.
                    If eAuthCancel = True Then
                        dt2 = New DataTable
                        sql = " select  inC_eAuthIDPAYER from INSPROCREQMST where "
                        sql = sql & " INSPROCREQMST.PT_NO='" & SqlText(_opConsultDto.PatientNo) & "' "
                        sql = sql & " AND INSPROCREQMST.INC_VSCSLNO = '" & SqlText(_opConsultDto.VisitSlNo) & "' "
                        sql = sql & " and DO_CODE='" & SqlText(_opConsultDto.DoctorCode) & "' "
                        cmd.CommandText = sql
                        Using dr As OleDbDataReader = cmd.ExecuteReader()
                            dt2.Load(dr)
                        End Using
                        If dt2.Rows.Count > 0 Then
                            writer.WriteElementString("IDPayer", IIf(IsDBNull(dt2.Rows(0).Item("inC_eAuthIDPAYER")), "", dt2.Rows(0).Item("inC_eAuthIDPAYER")))
                        Else
                            writer.WriteElementString("IDPayer", "")
                        End If

                    End If
                    ' MemberID falls back from the insurance member ID to the policy number, and
                    ' then to the literal "SelfPay".
                    If cuInsurance.InsuranceMemberID.Trim.Length > 0 Then
                        writer.WriteElementString("MemberID", cuInsurance.InsuranceMemberID)
                    ElseIf cuInsurance.PolicyNumber.Trim.Length > 0 Then
                        writer.WriteElementString("MemberID", cuInsurance.PolicyNumber)

                    Else
                        writer.WriteElementString("MemberID", "SelfPay")

                    End If
                    ' PayerID uses the same fallback: insurance payer ID, then policy payer ID,
                    ' then "SelfPay".
                    If cuInsurance.InsurancePayerID.Trim.Length > 0 Then
                        strpartnerid = cuInsurance.InsurancePayerID.Trim
                    ElseIf cuInsurance.PolicyPayerID.Trim.Length > 0 Then
                        strpartnerid = cuInsurance.PolicyPayerID.Trim
                    Else
                        strpartnerid = "SelfPay"
                    End If

                    writer.WriteElementString("PayerID", strpartnerid)

                    ' When the patient's civil card number is blank, this fixed literal is written
                    ' instead.
                    writer.WriteElementString("EmiratesIDNumber", IIf(_PtabDto.PtCivilCardNo.Trim.Length > 0, _PtabDto.PtCivilCardNo.Trim, "999-9999-9999999-9"))
                    writer.WriteElementString("DateOrdered", Date.Today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))

                    writer.WriteStartElement("Encounter")
                    writer.WriteElementString("FacilityID", _HospitalDto.HospitalSenderID)
                    writer.WriteElementString("Type", 1)
                    writer.WriteEndElement()

                    ' Select with sort "ICD_LEVEL" orders diagnoses by ascending level, so level 1
                    ' comes first. Levels other than 1 or 2 are written as Admitting. The Code
                    ' element is left out when the code is null.
                    For Each dr As DataRow In dtDiagnosis.Select("", "ICD_LEVEL")
                        writer.WriteStartElement("Diagnosis")
                        writer.WriteElementString("Type", IIf(dr("ICD_LEVEL") = 1, "Principal", IIf(dr("ICD_LEVEL") = 2, "Secondary", "Admitting")))
                        If IsDBNull(dr("ICD_CODE")) = False Then
                            writer.WriteElementString("Code", dr("ICD_CODE").ToString.Trim)
                        End If
                        writer.WriteEndElement()
                    Next

                    'Activity 

                    Dim dtActivity As DataTable

                    dtActivity = New DataTable
                    ' Activities come from the stored request master and detail rows for this
                    ' consult, joined to the procedure view and the visit's scheme. The Rate is
                    ' the scheme OP rate less its discount percentage, with the procedure rate
                    ' used when the scheme code is null. A rate of 200 with a 10 percent discount
                    ' gives 200 - (10*200)/100 = 180.
                    sql = " select INSPROCREQDETL.INC_SLNO,INSPROCREQDETL.PD_CODE,PRODESCRIPTION.CPT_CODE,INSPROCREQDETL.PRN_QTY,nvl(INSPROCREQDETL.INS_MARK,'N') INS_MARK,"
                    sql &= " INSPROCREQDETL.PR_SLNO,nvl(INSPROCREQDETL.REMARKS,'') REMARKS,nvl(INSPROCREQMST.INS_PRIORITY,'L') PRIORITY,"
                    sql &= " decode(Scheme.sc_CODE,null, PRODESCRIPTION.PDN_RATE ,Scheme.SCN_OPRATE -((( SCHEME.SCN_DISCOUNTPER )*nvl(Scheme.SCN_OPRATE,0))/100)) Rate, "
                    sql &= " INS_DATE,inc_filepath,PRODESCRIPTION.PDC_ECLAIMTYPE "
                    sql &= " from INSPROCREQMST,INSPROCREQDETL,VW_PRODESCRIPTION PRODESCRIPTION,Schemeop Scheme "
                    sql = sql & " where INSPROCREQMST.INC_SLNO=INSPROCREQDETL.INC_SLNO and PRODESCRIPTION.pd_code=INSPROCREQDETL.pd_code and INSPROCREQMST.PT_NO='" & SqlText(_opConsultDto.PatientNo) & "' "
                    sql = sql & " AND INSPROCREQMST.INC_VSCSLNO = '" & SqlText(_opConsultDto.VisitSlNo) & "' "
                    sql = sql & " and DO_CODE='" & SqlText(_opConsultDto.DoctorCode) & "' "
                    sql &= " AND PRODESCRIPTION.pd_code=Scheme.pd_code"
                    sql &= " AND PRODESCRIPTION.mh_code =scheme.SCC_MHCODE"
                    sql &= " AND Scheme.sc_CODE=(select sc_code from visitmast where vsc_slno=INSPROCREQMST.INC_VSCSLNO and pt_no=INSPROCREQMST.PT_NO )"
                    ' The hospital code is read from the current HTTP session, so this query needs
                    ' a live session with HoCode set.
                    sql = sql & " AND scheme.SCC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "'"
                    cmd.CommandText = sql
                    Using dr As OleDbDataReader = cmd.ExecuteReader()
                        dtActivity.Load(dr)
                    End Using
                    For Each dr As DataRow In dtActivity.Rows
                        writer.WriteStartElement("Activity")
                        ' The activity ID joins the request serial and procedure code; serial 120
                        ' and code "P5" give "120-P5".
                        writer.WriteElementString("ID", dr("INC_SLNO") & "-" & dr("PD_CODE"))
                        writer.WriteElementString("Start", CDate(dr("INS_DATE")).ToString("dd/MM/yyyy HH:mm", CultureInfo.InvariantCulture))
                        ' Type comes from the procedure's PDC_ECLAIMTYPE, with "3" used when that
                        ' is null. A null CPT code gives Code "1".
                        If IsDBNull(dr("PDC_ECLAIMTYPE")) = False Then
                            writer.WriteElementString("Type", dr("PDC_ECLAIMTYPE"))
                        Else
                            writer.WriteElementString("Type", "3")
                        End If
                        If IsDBNull(dr("CPT_CODE")) = False Then
                            writer.WriteElementString("Code", dr("CPT_CODE"))
                        Else
                            writer.WriteElementString("Code", "1")
                        End If
                        ' Quantity and Net are written from the row values through implicit
                        ' conversion to string.
                        writer.WriteElementString("Quantity", dr("PRN_QTY"))
                        writer.WriteElementString("Net", dr("Rate"))
                        writer.WriteElementString("Clinician", _CeedDto.DocName)
                        ' Procedure and ProcFile are parallel arrays matched by index. The file at
                        ' ProcFile(i) is attached to this Activity only when the trimmed
                        ' Procedure(i) equals the row's PD_CODE, and an empty entry is skipped.
                        If ProcFile IsNot Nothing AndAlso ProcFile.Length > 0 Then
                            For i As Integer = 0 To Procedure.Length - 1
                                If Not IsDBNull(ProcFile(i)) And Procedure(i).Trim = dr("PD_CODE") Then
                                    Dim item = ProcFile(i)
                                    If item <> "" Then
                                        filePath2 = Server.MapPath(".") + "\..\Documents\Temp\" + item
                                        ' Each attachment is downloaded with the hospital
                                        ' settings' FTP credentials from FtpImagePath + "/" +
                                        ' Proc_Folder + file name. It is saved under
                                        ' Documents\Temp, and FileMode.Create overwrites an
                                        ' earlier copy of the same name.
                                        Using fs As New FileStream(filePath2, FileMode.Create)
                                            Using wc As New WebClient()
                                                wc.Credentials = New NetworkCredential(_HospitalSettings.FtpUserName, _HospitalSettings.FtpPassword)
                                                Dim imageBytes As Byte() = wc.DownloadData(_HospitalSettings.FtpImagePath + "/" + Proc_Folder + "" + item)

                                                fs.Write(imageBytes, 0, imageBytes.Length)
                                            End Using
                                            ' The stream is closed before File.ReadAllBytes
                                            ' reopens the same path a few lines below.
                                            fs.Close()
                                        End Using
                                        _appSettings.SaveTextToFile("Attachment start  File name : " & item, Nothing, "", "")

                                        filePath = Server.MapPath(".") + "\..\Documents\Temp\" + item
                                        Dim fn2 As String, mContentType As String = ""
                                        fn2 = Path.GetFileName(item)
                                        ' Only the first ten characters of the file name are kept,
                                        ' for the log line below.
                                        fn2 = fn2.Substring(0, 10)
                                        Dim Fstring As String = fn2
                                        _appSettings.SaveTextToFile(" File ptno : " & Fstring & " ptno: " & ptNo, Nothing, "", "")
                                        _appSettings.SaveTextToFile("Read as byte " & lsFilePrePath, Nothing, "", "")
                                        Dim fileData As Byte() = File.ReadAllBytes(filePath)

                                        writer.WriteStartElement("Observation")
                                        writer.WriteElementString("Type", "File")
                                        writer.WriteElementString("Code", "File")

                                        ' Base64 inflates the data by a third; a 3000-byte file
                                        ' becomes 4000 characters inside the Value element.
                                        writer.WriteElementString("Value", Convert.ToBase64String(fileData))
                                        writer.WriteElementString("ValueType", "File")

                                        writer.WriteEndElement()
                                        _appSettings.SaveTextToFile("Read as byte end ", Nothing, "", "")
                                        item = ""
                                    End If

                                End If
                            Next
                        End If

                        ' A first submission (count 0) puts Remarks in a Comments observation in
                        ' every Activity. Resubmissions carry Remarks in the Resubmission block
                        ' instead.
                        If Val(Submitcnt) = 0 Then
                            If Remarks <> "" Then

                                writer.WriteStartElement("Observation")
                                writer.WriteElementString("Type", "Text")
                                writer.WriteElementString("Code", "Comments")
                                writer.WriteElementString("Value", Remarks)
                                writer.WriteElementString("ValueType", "Other")
                                writer.WriteEndElement()

                            End If

                        End If
                        writer.WriteEndElement()
                    Next
                    ' Resubmission is written only for non-cancellation requests with earlier
                    ' resubmissions, so a cancellation never carries it.
                    If eAuthCancel = False AndAlso Val(Submitcnt) <> 0 Then
                        writer.WriteStartElement("Resubmission")
                        writer.WriteElementString("Type", "correction")
                        If Remarks <> "" Then
                            writer.WriteElementString("Comment", Remarks)

                        End If
                        writer.WriteEndElement()
                    End If
                    ' These close Authorization and then the Prior.Request root before the writer
                    ' is closed.
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.Close()
                    Dim responeXML As String = ""
                    ' The file is read back from the full path stored in FileName, after Close has
                    ' flushed it.
                    responeXML = File.ReadAllText(FileName)
                    Generate_eAuthorization = responeXML
                    Exit Function

                End Using

            Catch ex As Exception
                If cn IsNot Nothing Then cn.Rollback()

                _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                ' ByRef outputs already assigned, such as eAuthId and FileName, keep their new
                ' values when this failure message is returned.
                Generate_eAuthorization = "Failed to Generate Request for eAuthorization." & ex.Message
                Exit Function
            End Try

        Finally
            cmd.Dispose()
            cnnOLEDB.Dispose()
        End Try
    End Function
End Class
