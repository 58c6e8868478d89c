' Reads and writes discharge-summary data over one OLE DB connection per call: the doctor list
' kept for a summary, referring doctors, unit-head footer names, and scanned patient files with
' their summary number. Every SQL statement uses positional "?" markers, filled through
' AddSqlParameter in the exact order the markers appear in the text. Table names are prefixed with
' sClinicalUser, which each public method reloads from AppSettings before building SQL, so the
' prefix must carry its own separator. Writes run in a transaction that is committed or rolled
' back before the connection is disposed. Failures are logged; some methods then return False or
' Nothing, while the file methods rethrow.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Partial Public Class DischargeSummaryDAL

    ''' <summary>
    ''' OLE DB ignores parameter names here, so each call binds the next "?" in the SQL text.
    ''' Callers must add values in marker order. A Nothing value is stored as DBNull so the column
    ''' becomes NULL.
    ''' </summary>
    Private Shared Sub AddSqlParameter(ByVal _OleDbCommand As OleDbCommand, ByVal value As String)
        If value Is Nothing Then
            _OleDbCommand.Parameters.AddWithValue("?", DBNull.Value)
        Else
            _OleDbCommand.Parameters.AddWithValue("?", value)
        End If
    End Sub

    ''' <summary>
    ''' Replaces the doctor list of one admission's summary (IP number plus CV and TR numbers) with
    ''' the given list, all in one transaction. It returns True on commit, or False after rolling
    ''' back and logging.
    ''' </summary>
    Public Function SaveDoctor(ByVal _disApprovalDoctordto As List(Of DischargeSummaryDto), ByVal PtNo As String, ByVal ip_no As String, Optional ByVal CVSLno As String = "", Optional ByVal TrSlno As String = "", Optional ByVal Mode As String = "") As Boolean
        Dim _appSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim sDSl As Long
        Dim _dt As New DataTable
        Dim _tran As OleDbTransaction
        Dim sData As String = ""
        Dim _ClassDbFunctions As New ClassDbFunctions

        Dim iIpSLno As Integer

        iIpSLno = 0

        Try
            _OleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            sClinicalUser = _appSettings.GetClinicalUser

            ' The delete and all inserts share this transaction, so a failure partway leaves the
            ' old doctor list in place.
            _tran = _OleDbConnection.BeginTransaction
            _OleDbCommand.Transaction = _tran

            _OleDbCommand.Parameters.Clear()
            ' An empty CVSLno or TrSlno matches only rows where that column is NULL, not any
            ' value. For example, with IP "A" and no CV number, a summary stored under CV 5 is
            ' ignored and the result is 0.
            sSql = "Select nvl(max(ds_slno),0) From " & sClinicalUser & "dischargesummary Where  "
            If ip_no.Length > 0 Then
                sSql += " IP_NO= ?"
                AddSqlParameter(_OleDbCommand, ip_no)
            End If

            If CVSLno.Length > 0 Then
                sSql += " and  CV_SLNO=?"
                AddSqlParameter(_OleDbCommand, CVSLno)
            Else
                sSql += " and CV_SLNO is null"
            End If

            If TrSlno.Length > 0 Then
                sSql += " and TR_SLNO=? "
                AddSqlParameter(_OleDbCommand, TrSlno)
            Else
                sSql += " and TR_SLNO is null"
            End If

            _OleDbCommand.CommandText = sSql
            ' This is 0 when no matching summary exists, and that 0 is still written to each
            ' doctor row below.
            iIpSLno = _OleDbCommand.ExecuteScalar

            _OleDbCommand.Parameters.Clear()
            ' The delete uses the same IP/CV/TR filter as the lookup above, so only this summary's
            ' old doctors are removed before the list is rewritten.
            sSql = "delete from " & sClinicalUser & "Doctorsettings WHERE "
            If ip_no.Length > 0 Then
                sSql += " IP_NO= ?"
                AddSqlParameter(_OleDbCommand, ip_no)
            End If

            If CVSLno.Length > 0 Then
                sSql += " and  CV_SLNO=?"
                AddSqlParameter(_OleDbCommand, CVSLno)
            Else
                sSql += " and CV_SLNO is null"
            End If

            If TrSlno.Length > 0 Then
                sSql += " and TR_SLNO=? "
                AddSqlParameter(_OleDbCommand, TrSlno)
            Else
                sSql += " and TR_SLNO is null"
            End If

            _OleDbCommand.CommandText = sSql
            _OleDbCommand.ExecuteNonQuery()

            With _disApprovalDoctordto
                For Each _Doctor As DischargeSummaryDto In _disApprovalDoctordto

                    _OleDbCommand.Parameters.Clear()
                    ' The next code is counted over every row for the IP number, whatever its CV
                    ' or TR number. Rows inserted earlier in this loop are visible within the
                    ' transaction. So if other summaries of the admission already hold codes 1 and
                    ' 2, three doctors get 3, 4 and 5.
                    sSql = "Select nvl(max(code),0) code from " & "" & sClinicalUser & "Doctorsettings where ip_no=?"
                    AddSqlParameter(_OleDbCommand, ip_no)
                    _OleDbCommand.CommandText = sSql
                    sDSl = _OleDbCommand.ExecuteScalar + 1

                    _OleDbCommand.Parameters.Clear()
                    sSql = "INSERT INTO " & sClinicalUser & "doctorsettings(CODE,PT_NO,IP_NO,DO_CODE,DOC_NAME,RANK,QUAL,cv_slno,ds_slno,tr_slno) VALUES("
                    sSql += "?,?,?,? ,  " & _
                               "?,? ,? ,?,?,?)"
                    AddSqlParameter(_OleDbCommand, CStr(sDSl))
                    AddSqlParameter(_OleDbCommand, PtNo)
                    AddSqlParameter(_OleDbCommand, ip_no)
                    AddSqlParameter(_OleDbCommand, Trim(_Doctor.DoctorCode))
                    AddSqlParameter(_OleDbCommand, Trim(_Doctor.DoctorName))
                    AddSqlParameter(_OleDbCommand, Trim(_Doctor.Rank))
                    AddSqlParameter(_OleDbCommand, Trim(_Doctor.DoctorQual))
                    AddSqlParameter(_OleDbCommand, CVSLno)
                    ' Each doctor row records the summary number found by the first query, tying
                    ' the list to that summary, or 0 while the admission has no summary yet.
                    AddSqlParameter(_OleDbCommand, CStr(iIpSLno))
                    AddSqlParameter(_OleDbCommand, TrSlno)
                    _OleDbCommand.CommandText = sSql
                    _OleDbCommand.ExecuteNonQuery()

                Next

            End With

            _tran.Commit()
            _OleDbConnection.Close()
            Return True
        Catch ex As Exception
            ' _tran is still Nothing if the connection failed to open, so the rollback is skipped
            ' then.
            If _tran IsNot Nothing Then _tran.Rollback()
            ' The log line reads the current HTTP request's URL, so this method is meant to run
            ' inside a web request.
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active referring doctors (DOC_STATUS 'Y') as DoCode and an INITCAP'd DocName, sorted
    ''' by name. It returns Nothing after logging any failure.
    ''' </summary>
    Public Function GetRefDoctors(ByVal sFilter As String, Optional ByVal refDocode As String = "") As DataTable

        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim _DataTable As New DataTable
        Dim sSQL As String = ""

        Try
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()

            _OleDbConnection.Open()

            _OleDbCommand.Connection = _OleDbConnection

            sSQL = "SELECT DO_CODE As DoCode,INITCAP(DOC_NAME) DocName "
            sSQL += " FROM REFDOCTOR "
            sSQL += " Where DOC_STATUS='Y'"

            ' The filter is a case-folded substring match. For example, " smi " becomes "%SMI%",
            ' which finds stored upper-case names that contain SMI. The filter marker is added
            ' before the code marker, matching their order in the SQL.
            If sFilter <> "" Then
                sSQL += "  AND DOC_NAME LIKE ? "
                AddSqlParameter(_OleDbCommand, "%" & sFilter.Trim.ToUpper & "%")
            End If

            If refDocode <> "" Then
                sSQL += " AND DO_CODE=? "
                AddSqlParameter(_OleDbCommand, refDocode)
            End If
            sSQL += "  ORDER BY DOC_NAME"
            _OleDbCommand.CommandText = sSQL
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using

            _OleDbConnection.Close()
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Lists a patient's discharge files, newest edit first, with aliased columns such as PFILEID
    ''' and FTPFILENAME. PHY_DESC always comes back as an empty literal. It returns Nothing after
    ''' logging any failure.
    ''' </summary>
    Public Function Loadfile(ByVal PatientNo As String, Optional ByVal DsSlno As String = "") As DataTable

        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim _DataTable As New DataTable
        Dim sSQL As String = ""
        Dim sCriteria As String = ""


        Try

            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()

            _OleDbConnection.Open()

            sClinicalUser = _AppSettings.GetClinicalUser

            _OleDbCommand.Connection = _OleDbConnection
            sSQL = "SELECT DPN_SLNO PFILEID,DS_SLNO,DPC_FILENAME FILENAME,DPC_DESCRIPTION DESCRIPTION,DPD_EDDATE EDITDATE,  "
            sSQL += "DPC_FILETYPE FILETYPE,DPN_FILESIZE FILESIZE,DPC_FTPFILENAME FTPFILENAME,DPD_DOCDATE DOCDATE,'' PHY_DESC,DISCHARGEPATIENTFILES.PHY_SLNO PHYSLNO,DISCHARGEPATIENTFILES.US_CODE FROM " & sClinicalUser & "DISCHARGEPATIENTFILES "
            sSQL += " where PT_NO =? "
            AddSqlParameter(_OleDbCommand, PatientNo)
            ' "0" or an empty value lists every file of the patient across summaries. Any other
            ' value limits the list to that summary.
            If DsSlno <> "0" AndAlso DsSlno <> "" Then
                sSQL += " AND DS_SLNO =? "
                AddSqlParameter(_OleDbCommand, DsSlno)
            End If
            sSQL += " ORDER BY DPD_EDDATE DESC "

            _OleDbCommand.CommandText = sSQL

            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using
            _OleDbConnection.Close()
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Returns, for each unit the given doctor belongs to, that unit's head doctor(s) (DUC_HEAD
    ''' 'Y') within the hospital held in the session. Each row also carries the given doctor's own
    ''' formatted name as Admitted.
    ''' </summary>
    Public Function Loadfooter(ByVal docode As String) As DataTable

        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim _DataTable As New DataTable
        Dim sSQL As String = ""
        Dim sCriteria As String = ""


        Try

            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()

            _OleDbConnection.Open()

            sClinicalUser = _AppSettings.GetClinicalUser

            _OleDbCommand.Connection = _OleDbConnection

            sSQL = "         SELECT"
            sSQL += "  DOCUNITDETL.do_code,"
            ' Dots are stripped from the salutation alias and ". " is added back, so an alias
            ' "Dr." gives "Dr. " followed by the name, then INITCAP. With no salutation the outer
            ' join yields NULL, which Oracle's || treats as empty.
            sSQL += "   initcap(replace(Salutation.SAC_ALIAS,'.','') || '. ' ||Doc_name) Head,"
            ' This subquery returns the same value on every row. Its marker is the first of the
            ' three in the SQL, so docode is bound here, before the marker in the IN list.
            sSQL += "    (select initcap(replace(Salutation.SAC_ALIAS,'.','') || '. ' ||doctor.doc_name) docname from doctor,Salutation where doctor.DO_CODE = ? and  doctor.SA_CODE = Salutation.sa_code(+)) Admitted"
            AddSqlParameter(_OleDbCommand, docode)
            sSQL += "             FROM "
            sSQL += "         DOCUNITDETL,"
            sSQL += "            unit,"
            sSQL += "         doctor,"
            sSQL += "          salutation "
            sSQL += "           WHERE "
            sSQL += "              DOCUNITDETL.ut_code = unit.ut_code"
            sSQL += "      and doctor.SA_CODE = salutation.sa_code(+)"
            sSQL += "      AND DOCUNITDETL.do_code = doctor.do_code"
            ' The IN list holds every unit code of the given doctor, so a doctor in two units can
            ' produce head rows from both.
            sSQL += "       AND DOCUNITDETL.ut_code IN("
            sSQL += "         SELECT"
            sSQL += "       ut_code "
            sSQL += "       FROM "
            sSQL += "         DOCUNITDETL "
            sSQL += "       WHERE "
            sSQL += "         Do_code = ?"
            AddSqlParameter(_OleDbCommand, docode)
            sSQL += "      )"
            sSQL += "       AND DUC_HEAD='Y'"
            ' MH_CODE is taken from the HoCode session value, so results depend on the caller's
            ' session as well as on docode.
            sSQL += "        AND DOCUNITDETL.MH_CODE = ?"
            AddSqlParameter(_OleDbCommand, CStr(HttpContext.Current.Session("HoCode")))
            sSQL += "            ORDER BY"
            sSQL += "            DOCUNITDETL.ut_code "
            _OleDbCommand.CommandText = sSQL

            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using
            _OleDbConnection.Close()
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try


    End Function


    ''' <summary>
    ''' Stores one scanned file against the admission's discharge summary. It creates that summary
    ''' first when none exists, then marks the patient as scanned, all in one transaction. On
    ''' failure it rolls back, logs and throws a wrapping exception.
    ''' </summary>
    Public Function SaveDSPatientDetails(ByVal _PatientFileDto As PatientFileDto, ByVal ip_no As String, Optional ByVal CVSLno As String = "", Optional ByVal TrSlno As String = "") As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim _tran As OleDbTransaction
        Dim _ClassDbFunctions As New ClassDbFunctions
        Dim _OpConsultDto As New OpConsultDto
        Dim _OpConsultDAL As New OpConsultDAL
        Dim _Pano As Integer = 0
        Dim iDSl As Integer = 0
        Dim sSql As String = ""


        Try
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()

            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _tran = _OleDbConnection.BeginTransaction
            _OleDbCommand.Transaction = _tran

            _OleDbCommand.Parameters.Clear()
            ' Unlike SaveDoctor, an empty CV or TR number adds no condition here, so the newest
            ' summary of the IP number is found whatever its CV/TR values. LoadDsslno uses this
            ' same lookup.
            sSql = "Select nvl(max(ds_slno),0) From " & sClinicalUser & "dischargesummary Where  "
            If ip_no.Length > 0 Then
                sSql += " IP_NO= ?"
                AddSqlParameter(_OleDbCommand, ip_no)
            End If

            If CVSLno.Length > 0 Then
                sSql += " and  CV_SLNO=?"
                AddSqlParameter(_OleDbCommand, CVSLno)
            End If

            If TrSlno.Length > 0 Then
                sSql += " and TR_SLNO=? "
                AddSqlParameter(_OleDbCommand, TrSlno)
            End If

            _OleDbCommand.CommandText = sSql
            iDSl = _OleDbCommand.ExecuteScalar

            ' 0 means no summary was found, so a new one is numbered and inserted. Otherwise the
            ' file is attached to the existing summary number.
            If iDSl = 0 Then
                _OleDbCommand.Parameters.Clear()
                ' The exclusive lock lasts until commit or rollback. Concurrent saves therefore
                ' wait instead of reading the same maximum and inserting duplicate numbers.
                sSql = " LOCK TABLE " & sClinicalUser & "dischargesummary IN EXCLUSIVE MODE "
                _OleDbCommand.CommandText = sSql
                _OleDbCommand.ExecuteNonQuery()
                ' Summary numbers are global, the table maximum plus one, not per admission. An
                ' empty table gives 1.
                sSql = " select nvl(max(DS_SLNO),0)+1 from   " & sClinicalUser & "dischargesummary "
                _OleDbCommand.CommandText = sSql
                iDSl = _OleDbCommand.ExecuteScalar

                With _PatientFileDto

                    sSql = "  insert into  " & sClinicalUser & "dischargesummary(DS_SLNO,IPD_DATE,IPD_DISC,IP_NO,PT_NO,US_CODE,DO_CODE,DSC_MHCODE,PTN_DAYAGE,PTN_MONTHAGE,PTN_YEARAGE,ipc_status,CV_SLNO,TR_SLNO) "
                    sSql += " values( "
                    sSql += " ?, "
                    AddSqlParameter(_OleDbCommand, CStr(iDSl))
                    ' The .NET pattern (12-hour clock, invariant AM/PM) mirrors the Oracle mask,
                    ' where MM is month and mi is minutes. A 3 PM admission passes "03:…:… PM" and
                    ' Oracle reads it back as 15:…. Changing one pattern without the other breaks
                    ' the conversion.
                    sSql += " to_date(?,'dd/MM/yyyy hh:mi:ss AM'), "
                    AddSqlParameter(_OleDbCommand, (.ipddate).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))

                    sSql += " to_date(?,'dd/MM/yyyy hh:mi:ss AM'), "
                    AddSqlParameter(_OleDbCommand, (.IPD_disc).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))


                    sSql += " ?, "
                    AddSqlParameter(_OleDbCommand, .IpNo)
                    sSql += " ?, "
                    AddSqlParameter(_OleDbCommand, .PtNo)
                    sSql += " ?, "
                    AddSqlParameter(_OleDbCommand, .UserCode)
                    sSql += " ?, "
                    AddSqlParameter(_OleDbCommand, .DocCode)

                    sSql += " ?, "
                    AddSqlParameter(_OleDbCommand, CStr(HttpContext.Current.Session("HoCode")))
                    sSql += "?,"
                    AddSqlParameter(_OleDbCommand, CStr(.DayAge))
                    sSql += "?,"
                    AddSqlParameter(_OleDbCommand, CStr(.MonthAge))
                    sSql += "?,"
                    AddSqlParameter(_OleDbCommand, CStr(.YearAge))

                    ' ipc_status is fixed to 'Y'. CV and TR numbers for the new summary come from
                    ' the DTO, not from the CVSLno/TrSlno arguments used in the lookup.
                    sSql += "'Y',?,?"
                    AddSqlParameter(_OleDbCommand, .CvSlno)
                    AddSqlParameter(_OleDbCommand, .TrSlno)

                    sSql += " )"
                End With

                _OleDbCommand.CommandText = sSql
                _OleDbCommand.ExecuteNonQuery()
            End If

            _OleDbCommand.Parameters.Clear()
            ' This uses the same lock-then-max+1 scheme as the summary table. The new file number
            ' is written back to the DTO, which keeps it even if a later step fails and the
            ' transaction rolls back.
            _OleDbCommand.CommandText = " LOCK TABLE " & sClinicalUser & "DISCHARGEPATIENTFILES IN EXCLUSIVE MODE "
            _OleDbCommand.ExecuteNonQuery()
            sSql = " select nvl(max(DPN_SLNO),0)+1 DPN_SLNO from " & sClinicalUser & "DISCHARGEPATIENTFILES "
            _OleDbCommand.CommandText = sSql
            _PatientFileDto.PatienntFileId = _OleDbCommand.ExecuteScalar

            sSql = " Insert Into " & sClinicalUser & "DISCHARGEPATIENTFILES "
            sSql += " (DPN_SLNO,"
            sSql += " DS_SLNO, "
            sSql += " PT_NO , "
            sSql += " IP_NO , "
            sSql += " DO_CODE , "
            sSql += " US_CODE, "
            sSql += " DPC_FILENAME  ,  "
            sSql += " DPC_DESCRIPTION  , "
            sSql += " DPD_DOCDATE, "
            sSql += " DPD_EDDATE , "
            sSql += "  DPN_FILESIZE,DPC_FILETYPE,DPC_FTPFILENAME,PHY_SLNO) "
            ' There are fourteen columns but thirteen markers, because DPD_EDDATE is set to the
            ' database clock (sysdate). The nine parameters below fill the markers in order up to
            ' the document date, and the four after it fill the ones appended next.
            sSql += "  values(?,?,?,?,?,?,?,?,to_date(?,'dd/MM/yyyy '),sysdate"
            AddSqlParameter(_OleDbCommand, _PatientFileDto.PatienntFileId)
            AddSqlParameter(_OleDbCommand, CStr(iDSl))
            AddSqlParameter(_OleDbCommand, _PatientFileDto.PtNo)
            AddSqlParameter(_OleDbCommand, _PatientFileDto.IpNo)
            AddSqlParameter(_OleDbCommand, _PatientFileDto.DocCode)
            AddSqlParameter(_OleDbCommand, _PatientFileDto.UserCode)
            AddSqlParameter(_OleDbCommand, _PatientFileDto.PatientFileName)
            AddSqlParameter(_OleDbCommand, _PatientFileDto.PatientDescription)
            ' Only the date part is sent, so DPD_DOCDATE is stored at midnight of that day.
            AddSqlParameter(_OleDbCommand, _PatientFileDto.DocumentDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            sSql += ",?"
            AddSqlParameter(_OleDbCommand, CStr(_PatientFileDto.PatientFileSize))
            sSql += ",?,"
            AddSqlParameter(_OleDbCommand, _PatientFileDto.PatientFileType)
            sSql += "?,"
            AddSqlParameter(_OleDbCommand, _PatientFileDto.ftpFileName)
            sSql += "?) "
            AddSqlParameter(_OleDbCommand, CStr(_PatientFileDto.physlno))
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.ExecuteNonQuery()

            _OleDbCommand.Parameters.Clear()
            ' The patient row is flagged as scanned and given the file's path id whenever a file
            ' is saved, inside the same transaction as the file row.
            sSql = " update patient set PTC_SCANNED='Y',PTN_SFNPATHID=? where pt_no=?"
            AddSqlParameter(_OleDbCommand, CStr(_PatientFileDto.ftpFilePathID))
            AddSqlParameter(_OleDbCommand, _PatientFileDto.PtNo)
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.ExecuteNonQuery()
            _tran.Commit()
            _OleDbConnection.Close()
            Return True

        Catch ex As Exception
            If _tran IsNot Nothing Then _tran.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike SaveDoctor, failure is reported to the caller as an exception, not a False
            ' result.
            Throw New Exception("Failed to Save Patient File.", ex)
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns as text the summary number that SaveDSPatientDetails would attach a file to for the
    ''' same arguments, or "0" when none exists yet. Failures are logged and rethrown wrapped.
    ''' </summary>
    Public Function LoadDsslno(ByVal ip_no As String, Optional ByVal CVSLno As String = "", Optional ByVal TrSlno As String = "") As String
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim _tran As OleDbTransaction
        Dim _ClassDbFunctions As New ClassDbFunctions
        Dim _OpConsultDto As New OpConsultDto
        Dim _OpConsultDAL As New OpConsultDAL
        Dim _Pano As Integer = 0
        Dim iDSl As Integer = 0
        Dim sSql As String = ""


        Try
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()

            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _tran = _OleDbConnection.BeginTransaction
            _OleDbCommand.Transaction = _tran

            ' For example, for an IP number whose only summary is numbered 12 under CV 5, a call
            ' without a CV number returns "12". SaveDoctor with the same arguments would find no
            ' summary, because it requires a NULL CV number.
            sSql = "Select nvl(max(ds_slno),0) From " & sClinicalUser & "dischargesummary Where  "
            If ip_no.Length > 0 Then
                sSql += " IP_NO= ?"
                AddSqlParameter(_OleDbCommand, ip_no)
            End If

            If CVSLno.Length > 0 Then
                sSql += " and  CV_SLNO=?"
                AddSqlParameter(_OleDbCommand, CVSLno)
            End If

            If TrSlno.Length > 0 Then
                sSql += " and TR_SLNO=? "
                AddSqlParameter(_OleDbCommand, TrSlno)
            End If

            _OleDbCommand.CommandText = sSql
            iDSl = _OleDbCommand.ExecuteScalar
            ' Only a read runs in this transaction. The commit just ends it before the connection
            ' closes.
            _tran.Commit()
            _OleDbConnection.Close()
            Return CStr(iDSl)
        Catch ex As Exception
            If _tran IsNot Nothing Then _tran.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load Patient File.", ex)
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes one discharge file row by its DPN_SLNO. It returns True even when no row matched,
    ''' because the affected count is not checked. The patient's scanned flag set by
    ''' SaveDSPatientDetails is left unchanged.
    ''' </summary>
    Public Function DeletePatientFile(ByVal FileId As String) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim _tran As OleDbTransaction
        Dim _ClassDbFunctions As New ClassDbFunctions
        Dim _OpConsultDto As New OpConsultDto
        Dim _OpConsultDAL As New OpConsultDAL
        Dim sSql As String = ""
        Try
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _tran = _OleDbConnection.BeginTransaction()
            _OleDbCommand.Transaction = _tran
            sSql = "DELETE FROM " & sClinicalUser & "DISCHARGEPATIENTFILES WHERE DPN_SLNO=?"
            AddSqlParameter(_OleDbCommand, FileId)
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.ExecuteNonQuery()
            _tran.Commit()
            _OleDbConnection.Close()
            Return True
        Catch ex As Exception
            If _tran IsNot Nothing Then _tran.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failure is logged and rethrown wrapped after rollback, the same way the other file
            ' methods report it.
            Throw New Exception("Failed to Delete Patient File.", ex)
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function


End Class
