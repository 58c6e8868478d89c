' Builds a CEED claim request as an XML file from patient, visit, diagnosis and doctor data read
' over OleDb, and provides a few lookups and FTP helpers for the e-claim flow. Generate_CeedXML
' opens one connection and transaction and runs four parameterized queries in turn, reusing one
' DataTable that is reset between them. It collects the values into CeedDto objects and then
' writes a Claim document to a uniquely named file. UploadFile calls FolderCreate so the
' EclaimSubDocs folder exists before it streams a file by FTP PUT. The other public methods each
' open their own connection, log failures through AppSettings.SaveTextToFile and return Nothing
' when an exception occurs.
Imports System.Xml
Imports System.Data
Imports System.Data.OleDb
Imports System.DateTime
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Security.Cryptography
Imports System.Net
Imports System.IO
Imports System.Globalization
Imports System.Linq


Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns an empty string on success, or "Failed to Generate Request for CEED." followed by
    ''' the exception message. The XML is written straight to disk rather than returned. Patient,
    ''' encounter and diagnosis data come from the database, while every Activity element comes from
    ''' the caller's _CeedDTOInv list.
    ''' </summary>
    Public Function Generate_CeedXML(ByVal ptNo As String, VisitNo As String, ByVal DoCode As String, ByVal _CeedDTOInv As List(Of CeedDto)) As String
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim _ClassDbFunctions As ClassDbFunctions
        Dim _AppSettings As AppSettings
        Dim _OleDbTrans As OleDbTransaction
        _AppSettings = New AppSettings
        Dim _FileName As String = ""
        Dim _sQuery As String = ""
        Dim Msg As String = ""
        Dim _ClinicianUser As String = ""
        Dim sSCCode As String = ""
        Dim _LoginName As String
        Dim SC_CODE As String = ""
        Dim INSName As String = ""
        Dim _Dt As New DataTable
        Dim ICD_CODE As String = ""

        Dim ICD10If As String = ""
        Dim _CeedDTO As New CeedDto
        Dim _CeedDTOICD As New List(Of CeedDto)

        Dim _document As New XmlDocument()
        _ClassDbFunctions = New ClassDbFunctions

        Dim xmlWriter As XmlTextWriter = Nothing
        Dim root As XmlElement
        Dim childroot As XmlElement
        Dim END000 As XmlElement
        Dim SDG As XmlElement
        Dim WIM As XmlElement
        Dim OBR As XmlElement

        Dim StrMH As String = ""
        Dim strUniqueID As String = ""
        Dim ID As String = ""

        Try

            ' This value is placed in front of the NURSE_ASSESSMENT and OPDIAGNOSIS table names in
            ' the queries below, so those two tables are read through it while the others are not.
            _ClinicianUser = _AppSettings.GetClinicalUser

            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()

            _OleDbCommand.Connection = _OleDbConnection
            ' All queries below run inside this transaction, which the Catch block rolls back on
            ' any exception.
            _OleDbTrans = _OleDbConnection.BeginTransaction()
            _OleDbCommand.Transaction = _OleDbTrans

            ''''Pat details

            _sQuery = "SELECT patient.pt_no, "
            _sQuery = _sQuery + "  patient.ptc_nationality, "
            _sQuery = _sQuery + "  patient.ptd_dob, "
            _sQuery = _sQuery + "  patient.ptc_sex, "
            _sQuery = _sQuery + "  NUR.opn_weight "
            _sQuery = _sQuery + "FROM patient, "
            _sQuery = _sQuery + _ClinicianUser & " NURSE_ASSESSMENT NUR "
            ' The (+) outer joins still return the patient row when no nursing assessment exists
            ' for the visit. In that case opn_weight comes back as DBNull and becomes "1".
            _sQuery = _sQuery + "WHERE patient.pt_no=NUR.PT_NO(+) "
            ' OleDb placeholders are positional. The parameters must be added in the order the
            ' question marks appear, here VisitNo first and then ptNo.
            _sQuery = _sQuery + "AND nur.VSC_SLNO(+)=? "
            _sQuery = _sQuery + "AND patient.pt_no  =?"


            _OleDbCommand.CommandText = _sQuery
            _OleDbCommand.Parameters.Clear()
            ' If() turns a Nothing argument into an empty string, so the parameter never receives
            ' a null reference.
            _OleDbCommand.Parameters.AddWithValue("?", If(VisitNo, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(ptNo, ""))

            Using _OleDbReader = _OleDbCommand.ExecuteReader()
                _Dt.Load(_OleDbReader)
            End Using
            If _Dt.Rows.Count > 0 Then
                For Each DRfill As DataRow In _Dt.Select
                    ' Every DBNull column falls back to the string "1". If the query returns
                    ' several rows, the values from the last row overwrite the earlier ones.
                    _CeedDTO.pt_no = IIf(IsDBNull(DRfill("pt_no")) = True, "1", DRfill("pt_no"))
                    _CeedDTO.ptc_nationality = IIf(IsDBNull(DRfill("ptc_nationality")) = True, "1", DRfill("ptc_nationality"))
                    _CeedDTO.ptd_dob = IIf(IsDBNull(DRfill("ptd_dob")) = True, "1", DRfill("ptd_dob"))
                    _CeedDTO.ptc_sex = IIf(IsDBNull(DRfill("ptc_sex")) = True, "1", DRfill("ptc_sex"))
                    _CeedDTO.opn_weight = IIf(IsDBNull(DRfill("opn_weight")) = True, "1", DRfill("opn_weight"))
                    ' Math.Round on a Decimal rounds halves to even, so 72.5 becomes "72" and 73.5
                    ' becomes "74". The "1" fallback stays "1".
                    _CeedDTO.opn_weight = Math.Round(Convert.ToDecimal(_CeedDTO.opn_weight)).ToString
                Next
            End If

            ' Reset removes both the rows and the columns. Without it the next Load would merge
            ' the visit result into the patient schema and leave stale rows behind.
            _Dt.Reset()
            '''Visit details
            _sQuery = "SELECT ENCOUNTERTYPE.ECC_VALUE,visitdetl.sc_code "
            _sQuery = _sQuery + "FROM visitdetl, "
            _sQuery = _sQuery + "  ENCOUNTERTYPE "
            ' The outer join keeps the visit row even when it has no encounter type, in which case
            ' ECC_VALUE falls back to "1". The SC_CODE read here is replaced at the claim ID step
            ' further down.
            _sQuery = _sQuery + " WHERE ENCOUNTERTYPE.EC_CODE(+)=visitdetl.vsc_eccode "

            _sQuery = _sQuery + " AND visitdetl.vsc_slno     =?"
            _sQuery = _sQuery + "AND visitdetl.DO_CODE   =? "

            _OleDbCommand.CommandText = _sQuery
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(VisitNo, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(DoCode, ""))
            Using _OleDbReader = _OleDbCommand.ExecuteReader()
                _Dt.Load(_OleDbReader)
            End Using
            If _Dt.Rows.Count > 0 Then
                For Each DRfill As DataRow In _Dt.Select
                    _CeedDTO.ECC_VALUE = IIf(IsDBNull(DRfill("ECC_VALUE")) = True, "1", DRfill("ECC_VALUE"))
                    _CeedDTO.SC_CODE = IIf(IsDBNull(DRfill("SC_CODE")) = True, "1", DRfill("SC_CODE"))
                Next
            End If
            _Dt.Reset()

            ''---ICD Details

            _sQuery = "SELECT ICC_VERSION, "
            _sQuery = _sQuery + "  ICD_CODE, "
            ' DECODE maps PRIMARY 1 to "Principal" and 2 to "Secondary". Any other value yields
            ' NULL, which becomes "1" when LevelType is read below.
            _sQuery = _sQuery + "  DECODE(PRIMARY,1,'Principal',2,'Secondary') AS LevelType "
            _sQuery = _sQuery + "FROM " & _ClinicianUser & " OPDIAGNOSIS "
            _sQuery = _sQuery + "WHERE vsc_slno=? "
            _sQuery = _sQuery + "AND DO_CODE   =? "


            _OleDbCommand.CommandText = _sQuery
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(VisitNo, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(DoCode, ""))

            Using _OleDbReader = _OleDbCommand.ExecuteReader()
                _Dt.Load(_OleDbReader)
            End Using
            If _Dt.Rows.Count > 0 Then
                For Each DRfill As DataRow In _Dt.Select
                    Dim _CeedDTOICDItem As New CeedDto
                    _CeedDTOICDItem.ICC_VERSION = IIf(IsDBNull(DRfill("ICC_VERSION")) = True, "1", DRfill("ICC_VERSION"))
                    ' Only these two version labels are normalized, "10-CM" to "ICD10" and "ICD-9"
                    ' to "ICD9". Any other value, including the "1" fallback, is written
                    ' unchanged.
                    If _CeedDTOICDItem.ICC_VERSION = "10-CM" Then
                        _CeedDTOICDItem.ICC_VERSION = "ICD10"
                    ElseIf _CeedDTOICDItem.ICC_VERSION = "ICD-9" Then
                        _CeedDTOICDItem.ICC_VERSION = "ICD9"
                    End If
                    _CeedDTOICDItem.ICD_CODE = IIf(IsDBNull(DRfill("ICD_Code")) = True, "1", DRfill("ICD_Code"))
                    _CeedDTOICDItem.LevelType = IIf(IsDBNull(DRfill("LevelType")) = True, "1", DRfill("LevelType"))
                    ' Each diagnosis row gets its own CeedDto, kept in the order the rows are
                    ' read. The query has no ORDER BY, so that order is up to the database.
                    _CeedDTOICD.Add(_CeedDTOICDItem)
                Next
            End If

            _Dt.Reset()

            ''''doc
            _sQuery = "select DOC_REGNO from doctor where do_code=?"

            _OleDbCommand.CommandText = _sQuery
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(DoCode, ""))

            Using _OleDbReader = _OleDbCommand.ExecuteReader()
                _Dt.Load(_OleDbReader)
            End Using
            If _Dt.Rows.Count > 0 Then
                For Each DRfill As DataRow In _Dt.Select
                    ' The doctor's registration number is stored in DocName and later written as
                    ' the Clinician of every Activity.
                    _CeedDTO.DocName = IIf(IsDBNull(DRfill("DOC_REGNO")) = True, "1", DRfill("DOC_REGNO"))
                Next
            End If


            ' The file goes in an XML folder under the parent of the current request's directory,
            ' which must already exist. The name combines a dd-MM-yyyy HH-mm-ss timestamp with a
            ' 32-hex-digit GUID, so two requests in the same second still get different files.
            _FileName = Server.MapPath("..") + "\XML\CEEDReq_" + Format(Now, "dd-MM-yyyy HH-mm-ss") & "_" & Guid.NewGuid().ToString("N") & ".xml"
            ' Passing Nothing as the encoding makes XmlTextWriter write UTF-8. No
            ' WriteStartDocument call is made, so no XML declaration is emitted.
            xmlWriter = New XmlTextWriter(_FileName, Nothing)
            xmlWriter.WriteStartElement("Claim")


            ' The claim ID is VisitNo followed by DoCode. For example, visit "1205" and doctor
            ' "D07" give "1205D07". This overwrites the SC_CODE value loaded from visitdetl.
            _CeedDTO.SC_CODE = VisitNo + DoCode
            xmlWriter.WriteElementString("ID", _CeedDTO.SC_CODE)
            '''Patient details

            xmlWriter.WriteStartElement("Person")
            xmlWriter.WriteElementString("ID", _CeedDTO.pt_no)
            ' The invariant culture keeps the slash separators and digit forms fixed whatever the
            ' server culture is.
            xmlWriter.WriteElementString("BirthDate", _CeedDTO.ptd_dob.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            xmlWriter.WriteElementString("Gender", _CeedDTO.ptc_sex)
            xmlWriter.WriteElementString("Weight", _CeedDTO.opn_weight)

            xmlWriter.WriteEndElement()

            '''Visit details
            xmlWriter.WriteStartElement("Encounter")
            xmlWriter.WriteElementString("Type", _CeedDTO.ECC_VALUE)
            xmlWriter.WriteEndElement()

            '''ICD Details
            For Each _CeedDTOICDItem1 As CeedDto In _CeedDTOICD
                xmlWriter.WriteStartElement("Diagnosis")

                xmlWriter.WriteElementString("CodeTerm", _CeedDTOICDItem1.ICC_VERSION)
                xmlWriter.WriteElementString("Type", _CeedDTOICDItem1.LevelType)
                xmlWriter.WriteElementString("Code", _CeedDTOICDItem1.ICD_CODE)
                xmlWriter.WriteEndElement()
            Next

            '''''procedure
            For Each _CeedDTOItem As CeedDto In _CeedDTOInv
                xmlWriter.WriteStartElement("Activity")
                xmlWriter.WriteElementString("ID", _CeedDTOItem.ProcedureCode)
                xmlWriter.WriteElementString("CodeTerm", "CPT4v2012")
                xmlWriter.WriteElementString("Start", _CeedDTOItem.Start.ToString("dd/MM/yyyy HH:mm", CultureInfo.InvariantCulture))
                If _CeedDTOItem.InvId <> "" Then
                    xmlWriter.WriteElementString("Code", _CeedDTOItem.InvId)
                Else
                    xmlWriter.WriteElementString("Code", "1")
                End If
                xmlWriter.WriteElementString("Quantity", _CeedDTOItem.Quantity)
                xmlWriter.WriteElementString("Clinician", _CeedDTO.DocName)
                xmlWriter.WriteEndElement()
            Next
            ' Closes the Claim root element. The file is only flushed and released when the writer
            ' is closed in Finally.
            xmlWriter.WriteEndElement()


            Msg = ""
            Return Msg
        Catch ex As Exception
            ' The Nothing check covers failures before BeginTransaction, such as a connection that
            ' could not be opened.
            If _OleDbTrans IsNot Nothing Then _OleDbTrans.Rollback()
            ' Builds the log line from the method and type names via reflection plus the request
            ' URL, so it depends on HttpContext.Current being available.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Msg = "Failed to Generate Request for CEED." & ex.Message

        Finally
            ' Closing the writer here releases the file handle on both success and failure paths.
            ' Disposing the connection ends any work that was not committed.
            If xmlWriter IsNot Nothing Then xmlWriter.Close()
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()

        End Try


        Return Msg
    End Function


    ''' <summary>
    ''' Returns the CEC_MSG rows logged in CEEDECLAIMLOGMAST for the given submission number. A
    ''' missing match gives an empty table and a failure gives Nothing. With no argument, an empty
    ''' string is bound to the parameter.
    ''' </summary>
    Public Function LoadResponse(Optional ByVal SubNo As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbCommandUpdate As OleDbCommand
        Dim _OleDbConnection As OleDbConnection
        Dim _strUpdateSQL As String
        Dim _sQuery As String = ""
        Dim _dt As New DataTable
        _OleDbConnection = New OleDbConnection
        _OleDbCommand = New OleDbCommand

        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            _sQuery = "        SELECT CEC_MSG FROM CEEDECLAIMLOGMAST"
            _sQuery = _sQuery + " WHERE CEN_SUBNO=?"
            _OleDbCommand.CommandText = _sQuery
            ' If() maps a Nothing SubNo to an empty string before it is bound to the positional
            ' placeholder.
            _OleDbCommand.Parameters.AddWithValue("?", If(SubNo, ""))

            Using _OleDbReader = _OleDbCommand.ExecuteReader()
                _dt.Load(_OleDbReader)
            End Using


            Return _dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Uploads a local file to Ftppath with FTP STOR using the supplied credentials. It returns
    ''' True once the server response arrives, returns False if FolderCreate reports False, and
    ''' rethrows any WebException after logging it.
    ''' </summary>
    Private Function UploadFile(ByVal SourceFile As String, ByVal Ftppath As String, ByVal ftpUserName As String, ByVal ftpPassword As String) As Boolean
        Dim _AppSettings As New AppSettings
        Try
            ''''upload request
            Dim FileReq As FtpWebRequest = WebRequest.Create(Ftppath)
            ' Set the method of request to FTP PUT file
            FileReq.Method = WebRequestMethods.Ftp.UploadFile
            ' Supply the user credentials
            FileReq.Credentials = New NetworkCredential(ftpUserName, ftpPassword)
            ' Specify the data transfer type
            FileReq.UsePassive = True
            ' Binary mode sends the bytes exactly as read. KeepAlive False closes the control
            ' connection once this single request finishes.
            FileReq.UseBinary = True
            FileReq.KeepAlive = False

            ''---folder exist check
            Dim _SettingsDAL As New SettingsDAL
            Dim _HospitalSettingsDto As New HospitalSettingsDto
            ' The folder check uses the FTP path and credentials from the hospital settings, not
            ' the Ftppath and credentials passed to this method.
            _HospitalSettingsDto = _SettingsDAL.GetHospitalSettings("")


            'Need to create an FTP folder
            If FolderCreate("EclaimSubDocs/", _HospitalSettingsDto.FtpUserName, _HospitalSettingsDto.FtpPassword, _HospitalSettingsDto.FtpImagePath) = True Then

                'Need to read an existing file
                Dim byteBuffer() As Byte 'to read the data in file
                ' Open requires the source file to exist; a missing file raises an exception
                ' instead of uploading an empty file.
                Using FileStm As New FileStream(SourceFile, FileMode.Open)
                    ' The upper bound is Length - 1 because VB array bounds are inclusive. A
                    ' 2048-byte file gives indices 0 to 2047, exactly its size.
                    ReDim byteBuffer(FileStm.Length - 1)
                    FileStm.Read(byteBuffer, 0, FileStm.Length)
                    FileStm.Flush()
                    FileStm.Close()
                End Using
                'we send the contents of bytebuffer
                FileReq.ContentLength = byteBuffer.Length
                'Stream stream for filereq 
                Using FileStmReq As Stream = FileReq.GetRequestStream()
                    ' ContentLength was set to the buffer length before the request stream was
                    ' opened, so the whole buffer is written in one call.
                    FileStmReq.Write(byteBuffer, 0, byteBuffer.Length)
                    FileStmReq.Flush()
                    FileStmReq.Close()
                End Using
                ' GetResponse is what completes the transfer and reports the server's reply. The
                ' Using block releases the response before True is returned.
                Using resp As FtpWebResponse = FileReq.GetResponse()
                    Return True
                End Using
            Else
                Return False
            End If
        Catch ex As System.Net.WebException
            Dim resp As FtpWebResponse = ex.Response
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Throw without an argument rethrows the caught WebException with its original stack
            ' trace after it has been logged.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Sends an FTP MKD for folder_name under ftpPath. It returns True on every path that does not
    ''' throw: after creating the folder, when the folder already exists, and after logging any
    ''' other WebException. Exceptions of other types propagate.
    ''' </summary>
    Private Function FolderCreate(ByVal folder_name As String, ByVal userName As String, ByVal pass As String, ByVal ftpPath As String) As Boolean
        Try
            Dim ftp1 As FtpWebRequest = DirectCast(FtpWebRequest.Create(ftpPath & "/" & folder_name), FtpWebRequest)

            ftp1.Credentials = New NetworkCredential(userName, pass)
            ftp1.Method = WebRequestMethods.Ftp.MakeDirectory
            ftp1.KeepAlive = False

            Dim response1 As FtpWebResponse = DirectCast(ftp1.GetResponse(), FtpWebResponse)

            response1.Close()
        Catch ex As WebException
            Dim resp As FtpWebResponse = DirectCast(ex.Response, FtpWebResponse)

            ' The server answers MKD on an existing directory with status 550, which this library
            ' reports as ActionNotTakenFileUnavailable. That case is treated as success without
            ' logging.
            If resp IsNot Nothing AndAlso resp.StatusCode = FtpStatusCode.ActionNotTakenFileUnavailable Then Return True '-- folder already exists

            ' The error response is closed before logging so its connection is released.
            If resp IsNot Nothing Then resp.Close()

            Dim _AppSettings As New AppSettings
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Returns whatever is stored under the "CentralHospital" session key, which is Nothing if the
    ''' key is absent. If the connection cannot be opened, it logs the error and returns Nothing.
    ''' </summary>
    Public Function GetMultihosp() As String
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As OleDbConnection
        Dim _OleDbReader As OleDbDataReader
        Dim _sQuery As String = ""
        _OleDbConnection = New OleDbConnection
        _OleDbCommand = New OleDbCommand
        Dim Msg As String
        Dim _dt As New DataTable
        Dim vlstod As String


        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            ' Session is reached through HttpContext.Current, so this only works inside a request
            ' that has session state.
            vlstod = HttpContext.Current.Session("CentralHospital")
            Return vlstod

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns the ECLAIMFORMNOREQUIRED column for the given insurer code. The table is empty when
    ''' no insurer matches, and the method returns Nothing when the query fails.
    ''' </summary>
    Public Function GetCalimformno(ByVal InsCode As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim _sQuery As String = ""

        Dim _dt As New DataTable

        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection


            _sQuery = "select ECLAIMFORMNOREQUIRED from insurancemaster where in_code=?"
            _OleDbCommand.CommandText = _sQuery
            _OleDbCommand.Parameters.AddWithValue("?", If(InsCode, ""))

            Using _OleDbReader = _OleDbCommand.ExecuteReader()
                _dt.Load(_OleDbReader)
            End Using

            ' The connection is closed before returning. The Dispose calls in Finally still run
            ' afterwards.
            _OleDbConnection.Close()
            Return _dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the Opc_Concode rows from VW_OPPARAM for one MH_CODE. The table is empty when
    ''' nothing matches, and the method returns Nothing on failure.
    ''' </summary>
    Public Function Getconcode(ByVal Hosval As String, Optional ByVal MHcode As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim _sQuery As String = ""

        Dim _dt As New DataTable
        Dim inscode As String = ""
        Dim InName As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' An empty MHcode, including the optional default, is replaced by the "HoCode" session
            ' value. If that key is absent too, If() below binds an empty string.
            If MHcode = "" Then
                MHcode = HttpContext.Current.Session("HoCode")
            End If

            _sQuery = "Select Opc_Concode From VW_OPPARAM where MH_CODE=? "

            _OleDbCommand.CommandText = _sQuery
            _OleDbCommand.Parameters.AddWithValue("?", If(MHcode, ""))

            Using _OleDbReader = _OleDbCommand.ExecuteReader()
                _dt.Load(_OleDbReader)
            End Using
            _OleDbConnection.Close()
            Return _dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function


End Class
