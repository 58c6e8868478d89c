' Reads and writes patient document records in an Oracle database through OLE DB. It lists a
' patient's files, finds the scanned-file storage settings for a patient, inserts, replaces and
' deletes file rows, and records files attached to a discharge summary. Each public method opens
' its own connection from AppSettings, reloads the shared sClinicalUser prefix, and disposes its
' command and connection in Finally. Writers run inside one transaction, and the inserting ones
' take an exclusive table lock before computing the next serial as max plus one. Save,
' SaveDSPatientDetails and DeletePatientFile keep the patient row's PTC_SCANNED flag and
' PTN_SFNPATHID in step with the files, and GetScannedFilePath reads that path id back.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Utilities
Public Class PatientFileDAL
    ''' <summary>
    ''' Prefix joined directly to the front of several table names in the SQL. Each public method
    ''' reloads it from AppSettings before building its statements, so it only holds the value from
    ''' the latest call on this instance.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Binds the next positional OLE DB parameter. The "?" name is ignored and binding follows the
    ''' order of calls, so callers must add parameters in the same order as the placeholders appear
    ''' in the SQL text. Nothing or an empty string is sent as DBNull.
    ''' </summary>
    Private Sub AddTextParameter(ByVal cmd As OleDbCommand, ByVal value As String)
        If String.IsNullOrEmpty(value) Then
            cmd.Parameters.AddWithValue("?", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("?", value)
        End If
    End Sub

    ''' <summary>
    ''' Same binding rule for non-string values. Nothing or a zero-length string becomes DBNull, and
    ''' anything else, including a numeric 0, is bound as given, so a file size of 0 is stored as 0
    ''' rather than NULL.
    ''' </summary>
    Private Sub AddValueParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        If value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value).Length = 0) Then
            cmd.Parameters.AddWithValue("?", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("?", value)
        End If
    End Sub

    ''' <summary>
    ''' Returns the patient's file rows joined to their category description, optionally narrowed to
    ''' one category serial. On any error it logs and returns Nothing instead of throwing.
    ''' </summary>
    Public Function Loadfile(ByVal PatientNo As String, Optional PHYSLNO As String = "") As DataTable
        Dim sqlcon As New OleDb.OleDbConnection
        Dim sqlcmd As New OleDb.OleDbCommand
        Dim dt_file As New DataTable
        Dim objSettings As New AppSettings
        Try
            sqlcon.ConnectionString = objSettings.GetConnectionString()
            sqlcon.Open()
            sClinicalUser = objSettings.GetClinicalUser()
            sqlcmd.Connection = sqlcon
            Dim pa_Name As String = ""
            Dim pa_sqlstr As String = ""
            pa_sqlstr = " SELECT  PFID PFILEID,FILENAME FILENAME, "
            pa_sqlstr += " DESCRIPTION DESCRIPTION,ED_DATE EDITDATE, "
            ' The aliases rename columns in the returned DataTable (PFID arrives as PFILEID,
            ' ED_DATE as EDITDATE, FTP_FILENAME as FTPFILENAME), so consumers must read these
            ' names, not the table's.
            pa_sqlstr += " FILETYPE FILETYPE,FILESIZE FILESIZE,PATIENTFILES.PHY_SLNO PHYSLNO,FTP_FILENAME FTPFILENAME,DOCDATE,PHYCATEGORYMAST.PHY_DESC,PATIENTFILES.US_CODE  FROM  PATIENTFILES," & sClinicalUser & "PHYCATEGORYMAST "
            pa_sqlstr += " where PT_NO =? "
            ' Bound here because PT_NO's placeholder is the first in the text; the optional
            ' category placeholder below comes second.
            AddTextParameter(sqlcmd, PatientNo)

            ' The Oracle (+) outer join keeps files whose PHY_SLNO has no matching category, and
            ' for those rows PHY_DESC comes back NULL.
            pa_sqlstr += " and PATIENTFILES.PHY_SLNO=PHYCATEGORYMAST.PHY_SLNO(+) "
            ' An empty PHYSLNO means all categories. A value adds a second placeholder and its
            ' parameter together, so the positional order stays aligned.
            If PHYSLNO <> "" Then
                pa_sqlstr += " AND PATIENTFILES.PHY_SLNO =? "
                AddTextParameter(sqlcmd, PHYSLNO)
            End If

            ' Sorts by newest document date first, with ties broken by latest edit. In Oracle a
            ' descending sort places rows with a NULL DOCDATE at the top.
            pa_sqlstr += " ORDER BY DOCDATE desc,ED_DATE DESC "
            sqlcmd.CommandText = pa_sqlstr

            Using sdr As OleDbDataReader = sqlcmd.ExecuteReader
                ' DataTable.Load drains the reader inside the Using block, so the reader is closed
                ' before the connection is.
                dt_file.Load(sdr)
            End Using
            sqlcon.Close()
            Return dt_file
        Catch ex As Exception
            ' The failure is logged with the class, method and request URL. The Nothing return
            ' lets the caller tell an error apart from a patient with no files, which comes back
            ' as an empty table.
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlcmd.Dispose()
            sqlcon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Finds the scanned-file storage settings for a patient. It first reads the path id stored on
    ''' the patient row by Save or SaveDSPatientDetails, then returns the matching
    ''' Scannedfilesettings row, or every settings row when the patient has no id. Errors are logged
    ''' and Nothing is returned.
    ''' </summary>
    Public Function GetScannedFilePath(ByVal PtNo As String) As DataTable
        Dim sqlcon As New OleDb.OleDbConnection
        Dim sqlcmd As New OleDb.OleDbCommand
        Dim dt_file As New DataTable
        Dim objSettings As New AppSettings
        Dim pa_Name As String = ""
        Dim pa_sqlstr As String = ""
        Dim SfnPathID As Int64 = 0
        ' Defaults to "N", so without an IsPublicNetwork session value the decode below yields the
        ' internal SFC_HTTPPATH.
        Dim sNetwork As String = "N"
        Try
            sqlcon.ConnectionString = objSettings.GetConnectionString()
            sqlcon.Open()
            sClinicalUser = objSettings.GetClinicalUser()
            sqlcmd.Connection = sqlcon
            If Not IsNothing(System.Web.HttpContext.Current.Session("IsPublicNetwork")) Then
                sNetwork = System.Web.HttpContext.Current.Session("IsPublicNetwork")
            End If
            pa_sqlstr = "Select PTN_SFNPATHID from patient where pt_no=? "
            sqlcmd.CommandText = pa_sqlstr
            AddTextParameter(sqlcmd, PtNo)
            ' A NULL PTN_SFNPATHID becomes 0, which below means no filter. This covers a patient
            ' with no scanned files yet, or one reset by DeletePatientFile.
            SfnPathID = IIf(IsDBNull(sqlcmd.ExecuteScalar()), 0, sqlcmd.ExecuteScalar())
            ' Clearing is required because the same command is reused; otherwise the old PT_NO
            ' parameter would be bound to the decode placeholder.
            sqlcmd.Parameters.Clear()
            ' decode picks the public HTTP path when the bound flag is 'Y', falling back to
            ' SFC_HTTPPATH if the public path is NULL; any other flag returns SFC_HTTPPATH.
            ' Example: flag 'Y' with SFC_PUBLICHTTPPATH NULL gives SFC_HTTPPATH.
            pa_sqlstr = " SELECT  SCANNEDFILEPATH,FILE_ORDER,SFC_FTPPATH,SFC_FTPPATHUSNAME,SFC_FTPPATHPWD,decode(?,'Y',nvl(SFC_PUBLICHTTPPATH,SFC_HTTPPATH),SFC_HTTPPATH) SFC_HTTPPATH,SFN_PATHID "
            ' The decode placeholder sits in the select list, so it is the first and only
            ' positional parameter of this statement.
            AddTextParameter(sqlcmd, sNetwork)
            pa_sqlstr += " from " & sClinicalUser & "Scannedfilesettings "
            ' The path id is appended as a literal rather than a parameter, so the single bound
            ' parameter stays the decode flag. With SfnPathID at 0 no where clause is added, and
            ' all settings rows come back with the highest FILE_ORDER first.
            If SfnPathID > 0 Then
                pa_sqlstr += " where SFN_PATHID = " & SfnPathID
            End If
            pa_sqlstr += " ORDER BY FILE_ORDER desc"
            sqlcmd.CommandText = pa_sqlstr
            Using sdr As OleDbDataReader = sqlcmd.ExecuteReader
                dt_file.Load(sdr)
            End Using
            sqlcon.Close()
            Return dt_file
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlcmd.Dispose()
            sqlcon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Inserts one PATIENTFILES row and marks the patient as having scanned files, both in one
    ''' transaction. The new PFID is written back into the DTO's PatienntFileId so the caller can
    ''' use it. On failure the transaction is rolled back and a wrapping exception is thrown.
    ''' </summary>
    Public Function Save(ByVal _PatientFileDto As PatientFileDto) As Boolean
        Dim sqlcon As New OleDb.OleDbConnection
        Dim sqlcmd As New OleDb.OleDbCommand
        Dim sqlTran As OleDbTransaction
        Dim objSettings As New AppSettings
        Dim objDbfunc As New ClassDbFunctions
        Dim objopdisp As New OpConsultDto
        Dim objdispDAL As New OpConsultDAL
        Dim sSqlStr As String = ""
        Try
            sClinicalUser = objSettings.GetClinicalUser()
            sqlcon.ConnectionString = objSettings.GetConnectionString()
            sqlcon.Open()
            sqlcmd.Connection = sqlcon
            sqlTran = sqlcon.BeginTransaction()
            sqlcmd.Transaction = sqlTran
            ' The exclusive lock is held until commit or rollback, so two concurrent saves cannot
            ' both read the same maximum and produce the same PFID.
            sqlcmd.CommandText = " LOCK TABLE PATIENTFILES IN EXCLUSIVE MODE "
            sqlcmd.ExecuteNonQuery()
            ' The next id is max plus one, with nvl covering an empty table: no rows gives 1, and
            ' a highest PFID of 41 gives 42.
            sSqlStr = " select nvl(max(PFID),0)+1 MaxSlNo from PATIENTFILES "
            sqlcmd.CommandText = sSqlStr
            _PatientFileDto.PatienntFileId = sqlcmd.ExecuteScalar()

            sSqlStr = " Insert Into  PATIENTFILES  "
            sSqlStr += " ( PFID,"
            sSqlStr += " FILENAME, "
            sSqlStr += " DESCRIPTION , "
            sSqlStr += " DOCDATE , "
            sSqlStr += " DO_CODE , "
            sSqlStr += " US_CODE, "
            sSqlStr += " VSC_SLNO  ,  "
            sSqlStr += " IP_NO  , "
            sSqlStr += " ED_DATE, "
            sSqlStr += "  filesize , "
            sSqlStr += "  filetype,phy_slno,PT_NO,FTP_FILENAME ) "
            ' PFID and DOCDATE go in as literals, so the remaining eleven placeholders map in
            ' order to the eleven parameters added below. ED_DATE takes the server's sysdate.
            sSqlStr = sSqlStr & "  values('" & _PatientFileDto.PatienntFileId & "',?,?,"
            ' Formatting with the invariant culture keeps the day/month/year text matching the
            ' to_date mask whatever the thread's culture; the time of day is dropped.
            sSqlStr = sSqlStr & "to_date('" & _PatientFileDto.DocumentDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy '),?,"
            sSqlStr = sSqlStr & "?,?,"
            sSqlStr = sSqlStr & "?,sysdate,?,"
            sSqlStr = sSqlStr & "?,?,"
            sSqlStr = sSqlStr & "?,?) "
            sqlcmd.CommandText = sSqlStr
            AddTextParameter(sqlcmd, _PatientFileDto.PatientFileName)
            AddTextParameter(sqlcmd, _PatientFileDto.PatientDescription)
            AddTextParameter(sqlcmd, _PatientFileDto.DocCode)
            AddTextParameter(sqlcmd, _PatientFileDto.UserCode)
            AddTextParameter(sqlcmd, _PatientFileDto.VisitSlno)
            AddTextParameter(sqlcmd, _PatientFileDto.IpNo)
            AddValueParameter(sqlcmd, _PatientFileDto.PatientFileSize)
            AddTextParameter(sqlcmd, _PatientFileDto.PatientFileType)
            AddValueParameter(sqlcmd, _PatientFileDto.physlno)
            AddTextParameter(sqlcmd, _PatientFileDto.PtNo)
            AddTextParameter(sqlcmd, _PatientFileDto.ftpFileName)
            sqlcmd.ExecuteNonQuery()
            ' Cleared before reuse so the insert's parameters do not spill into the update's two
            ' placeholders.
            sqlcmd.Parameters.Clear()
            ' PTN_SFNPATHID records which storage settings row the patient's files use;
            ' GetScannedFilePath reads it back to choose that row.
            sSqlStr = " update patient set PTC_SCANNED='Y',PTN_SFNPATHID=? where pt_no=?"
            sqlcmd.CommandText = sSqlStr
            AddValueParameter(sqlcmd, _PatientFileDto.ftpFilePathID)
            AddTextParameter(sqlcmd, _PatientFileDto.PtNo)
            sqlcmd.ExecuteNonQuery()
            ' Committing also releases the table lock taken above.
            sqlTran.Commit()
            sqlcon.Close()
            Return True
        Catch ex As Exception
            If sqlTran IsNot Nothing Then sqlTran.Rollback()

            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save Patient File.", ex)
        Finally
            sqlcmd.Dispose()
            sqlcon.Dispose()
        End Try

    End Function
#Region "Discharges Summary Upload File"
    ''' <summary>
    ''' Attaches an uploaded file to a discharge summary for admission ip_no, optionally narrowed by
    ''' CVSLno and TrSlno. It reuses the matching summary's DS_SLNO if one exists and otherwise
    ''' creates a summary first. It then inserts a DISCHARGEPATIENTFILES row pointing at that
    ''' summary and updates the patient's scanned flag, all in one transaction.
    ''' </summary>
    Public Function SaveDSPatientDetails(ByVal _PatientFileDto As PatientFileDto, ByVal ip_no As String, Optional ByVal CVSLno As String = "", Optional ByVal TrSlno As String = "") As Boolean
        Dim sqlcon As New OleDb.OleDbConnection
        Dim sqlcmd As New OleDb.OleDbCommand
        Dim sqlTran As OleDbTransaction
        Dim objSettings As New AppSettings
        Dim objDbfunc As New ClassDbFunctions
        Dim objopdisp As New OpConsultDto
        Dim objdispDAL As New OpConsultDAL
        Dim MaxOpnbr As Integer = 0
        Dim DSSlno As Integer = 0
        Dim sSqlStr As String = ""

        Try
            sClinicalUser = objSettings.GetClinicalUser()
            sqlcon.ConnectionString = objSettings.GetConnectionString()
            sqlcon.Open()
            sqlcmd.Connection = sqlcon
            sqlTran = sqlcon.BeginTransaction()
            sqlcmd.Transaction = sqlTran
            ' nvl turns "no matching summary" into 0, which the branch below treats as the signal
            ' to create one. Filters follow the Where with IP_NO first and later ones joined by
            ' "and", each adding its parameter in placeholder order.
            sSqlStr = "Select nvl(max(ds_slno),0) From " & sClinicalUser & "dischargesummary Where  "
            If ip_no.Length > 0 Then
                sSqlStr = sSqlStr & " IP_NO= ?"
                AddTextParameter(sqlcmd, ip_no)
            End If
            If CVSLno.Length > 0 Then
                sSqlStr = sSqlStr & " and  CV_SLNO=?"
                AddTextParameter(sqlcmd, CVSLno)
            End If
            If TrSlno.Length > 0 Then
                sSqlStr = sSqlStr & " and TR_SLNO=? "
                AddTextParameter(sqlcmd, TrSlno)
            End If
            sqlcmd.CommandText = sSqlStr
            ' Example: an existing summary with DS_SLNO 7 for this admission returns 7, the
            ' creation block is skipped, and the file row below is linked to 7.
            DSSlno = sqlcmd.ExecuteScalar()
            sqlcmd.Parameters.Clear()
            ' A new summary is created only when nothing matched. Its serial is computed under an
            ' exclusive lock as the table-wide max plus one, not per admission.
            If DSSlno = 0 Then
                sSqlStr = " LOCK TABLE " & sClinicalUser & "dischargesummary IN EXCLUSIVE MODE "
                sqlcmd.CommandText = sSqlStr
                sqlcmd.ExecuteNonQuery()
                sSqlStr = " select nvl(max(DS_SLNO),0)+1 from   " & sClinicalUser & "dischargesummary "
                sqlcmd.CommandText = sSqlStr
                DSSlno = sqlcmd.ExecuteScalar()
                With _PatientFileDto
                    ' Admission and discharge timestamps are inlined as literals and the remaining
                    ' columns are bound. Each parameter is added right after its placeholder, so
                    ' the positional order cannot drift. ipc_status is fixed to 'Y'.
                    sSqlStr = "  insert into  " & sClinicalUser & "dischargesummary(DS_SLNO,IPD_DATE,IPD_DISC,IP_NO,PT_NO,US_CODE,DO_CODE,DSC_MHCODE,PTN_DAYAGE,PTN_MONTHAGE,PTN_YEARAGE,ipc_status,CV_SLNO,TR_SLNO) "
                    sSqlStr += " values( "
                    sSqlStr += " " & DSSlno & ", "
                    ' Under the invariant culture, tt writes AM or PM, which the Oracle AM element
                    ' accepts; hh paired with mi keeps the 12-hour clock consistent on both sides.
                    sSqlStr += " to_date('" & .ipddate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), "
                    sSqlStr += " to_date('" & .IPD_disc.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), "
                    sSqlStr += " ?, "
                    AddTextParameter(sqlcmd, .IpNo)
                    sSqlStr += " ?, "
                    AddTextParameter(sqlcmd, .PtNo)
                    sSqlStr += " ?, "
                    AddTextParameter(sqlcmd, .UserCode)
                    sSqlStr += " ?, "
                    AddTextParameter(sqlcmd, .DocCode)
                    sSqlStr += " ?, "
                    ' DSC_MHCODE comes from the HoCode session value; a missing or empty value is
                    ' bound as DBNull by AddTextParameter.
                    AddTextParameter(sqlcmd, CStr(System.Web.HttpContext.Current.Session("HoCode")))
                    sSqlStr += "?,"
                    AddValueParameter(sqlcmd, .DayAge)
                    sSqlStr += "?,"
                    AddValueParameter(sqlcmd, .MonthAge)
                    sSqlStr += "?,"
                    AddValueParameter(sqlcmd, .YearAge)
                    sSqlStr += "'Y',?,?"
                    AddTextParameter(sqlcmd, .CvSlno)
                    AddTextParameter(sqlcmd, .TrSlno)
                    sSqlStr += " )"
                End With
                sqlcmd.CommandText = sSqlStr
                sqlcmd.ExecuteNonQuery()
                ' Cleared so the summary insert's parameters are not resent with the following
                ' statements.
                sqlcmd.Parameters.Clear()
            End If

            '*** Inserting into the DISCHARGEPATIENTFILES
            sqlcmd.CommandText = " LOCK TABLE " & sClinicalUser & "DISCHARGEPATIENTFILES IN EXCLUSIVE MODE "
            sqlcmd.ExecuteNonQuery()
            ' DPN_SLNO is likewise max plus one under the lock taken just before. It overwrites
            ' the DTO's PatienntFileId, so after this call that property holds a
            ' DISCHARGEPATIENTFILES serial, not a PATIENTFILES id.
            sSqlStr = " select nvl(max(DPN_SLNO),0)+1 DPN_SLNO from " & sClinicalUser & "DISCHARGEPATIENTFILES "
            sqlcmd.CommandText = sSqlStr
            _PatientFileDto.PatienntFileId = sqlcmd.ExecuteScalar()

            sSqlStr = " Insert Into " & sClinicalUser & "DISCHARGEPATIENTFILES "
            sSqlStr += " (DPN_SLNO,"
            sSqlStr += " DS_SLNO, "
            sSqlStr += " PT_NO , "
            sSqlStr += " IP_NO , "
            sSqlStr += " DO_CODE , "
            sSqlStr += " US_CODE, "
            sSqlStr += " DPC_FILENAME  ,  "
            sSqlStr += " DPC_DESCRIPTION  , "
            sSqlStr += " DPD_DOCDATE, "
            sSqlStr += " DPD_EDDATE , "
            sSqlStr += "  DPN_FILESIZE,DPC_FILETYPE,DPC_FTPFILENAME) "
            ' The serial and DS_SLNO are literals, so the nine placeholders line up with the nine
            ' parameters added next: PT_NO, IP_NO, DO_CODE, US_CODE, file name, description, size,
            ' type and FTP file name. DPD_EDDATE is sysdate.
            sSqlStr = sSqlStr & "  values('" & _PatientFileDto.PatienntFileId & "','" & DSSlno & "',?,"
            sSqlStr = sSqlStr & "?,?,"
            sSqlStr = sSqlStr & "?,?,"
            sSqlStr = sSqlStr & "?,to_date('" & _PatientFileDto.DocumentDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy '),sysdate"
            sSqlStr = sSqlStr & ",?,?,"
            sSqlStr = sSqlStr & "?) "
            sqlcmd.CommandText = sSqlStr
            AddTextParameter(sqlcmd, _PatientFileDto.PtNo)
            AddTextParameter(sqlcmd, _PatientFileDto.IpNo)
            AddTextParameter(sqlcmd, _PatientFileDto.DocCode)
            AddTextParameter(sqlcmd, _PatientFileDto.UserCode)
            AddTextParameter(sqlcmd, _PatientFileDto.PatientFileName)
            AddTextParameter(sqlcmd, _PatientFileDto.PatientDescription)
            AddValueParameter(sqlcmd, _PatientFileDto.PatientFileSize)
            AddTextParameter(sqlcmd, _PatientFileDto.PatientFileType)
            AddTextParameter(sqlcmd, _PatientFileDto.ftpFileName)
            sqlcmd.ExecuteNonQuery()
            sqlcmd.Parameters.Clear()
            ' Same patient update as Save, so GetScannedFilePath also finds the storage settings
            ' for discharge files.
            sSqlStr = " update patient set PTC_SCANNED='Y',PTN_SFNPATHID=? where pt_no=?"
            sqlcmd.CommandText = sSqlStr
            AddValueParameter(sqlcmd, _PatientFileDto.ftpFilePathID)
            AddTextParameter(sqlcmd, _PatientFileDto.PtNo)
            sqlcmd.ExecuteNonQuery()
            ' Committing ends the transaction and releases both exclusive table locks.
            sqlTran.Commit()
            sqlcon.Close()
            Return True
        Catch ex As Exception
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save Patient File.", ex)
        Finally
            sqlcmd.Dispose()
            sqlcon.Dispose()
        End Try

    End Function


#End Region
    ''' <summary>
    ''' Deletes one PATIENTFILES row by PFID and, when PtNo is given, resets the patient's scanned
    ''' flag once no files remain. Both steps share a transaction, and failures roll back and
    ''' rethrow.
    ''' </summary>
    Public Function DeletePatientFile(ByVal FileId As String, Optional ByVal PtNo As String = "") As Boolean
        Dim sqlcon As New OleDb.OleDbConnection
        Dim sqlcmd As New OleDb.OleDbCommand
        Dim sqlTran As OleDbTransaction
        Dim objSettings As New AppSettings
        Dim objDbfunc As New ClassDbFunctions
        Dim objopdisp As New OpConsultDto
        Dim objdispDAL As New OpConsultDAL

        Dim sSqlStr As String = ""
        Try
            sClinicalUser = objSettings.GetClinicalUser()
            sqlcon.ConnectionString = objSettings.GetConnectionString()
            sqlcon.Open()
            sqlcmd.Connection = sqlcon
            sqlTran = sqlcon.BeginTransaction()
            sqlcmd.Transaction = sqlTran

            sSqlStr = "DELETE FROM PATIENTFILES WHERE PFID=?"
            sqlcmd.CommandText = sSqlStr
            AddTextParameter(sqlcmd, FileId)
            sqlcmd.ExecuteNonQuery()
            sqlcmd.Parameters.Clear()
            Dim iCount As Int64
            ' A blank PtNo skips this bookkeeping, leaving PTC_SCANNED and PTN_SFNPATHID unchanged
            ' even if the last file was removed.
            If PtNo.Trim() <> "" Then
                sSqlStr = "select Count(PFID) from PATIENTFILES where PT_No=?"
                sqlcmd.CommandText = sSqlStr
                AddTextParameter(sqlcmd, PtNo)
                ' The count runs inside the same transaction, so it already excludes the row just
                ' deleted. Example: deleting one of a patient's three files gives 2 and the flag
                ' stays 'Y'; deleting the last file gives 0.
                iCount = sqlcmd.ExecuteScalar()
                sqlcmd.Parameters.Clear()
                If iCount = 0 Then
                    ' Oracle stores the empty string as NULL, so PTN_SFNPATHID becomes NULL and
                    ' GetScannedFilePath then treats the patient as having no path id.
                    sSqlStr = " update patient set PTC_SCANNED='N',PTN_SFNPATHID='' where pt_no=?"
                    sqlcmd.CommandText = sSqlStr
                    AddTextParameter(sqlcmd, PtNo)
                    sqlcmd.ExecuteNonQuery()
                End If
            End If
            sqlTran.Commit()
            sqlcon.Close()
            Return True
        Catch ex As Exception
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Delete Patient File.", ex)
        Finally
            sqlcmd.Dispose()
            sqlcon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Replaces a case sheet: it removes any PATIENTFILES row for the same admission, document date
    ''' and file name, then inserts the new one with PFC_TYPE 'R'. Both steps run under one
    ''' transaction and table lock. Unlike Save, it does not touch the patient row.
    ''' </summary>
    Public Function SaveNSCaseSheet(ByVal _PatientFileDto As PatientFileDto) As Boolean
        Dim sqlcon As New OleDb.OleDbConnection
        Dim sqlcmd As New OleDb.OleDbCommand
        Dim sqlTran As OleDbTransaction
        Dim objSettings As New AppSettings
        Dim objDbfunc As New ClassDbFunctions
        Dim objopdisp As New OpConsultDto
        Dim objdispDAL As New OpConsultDAL
        Dim sSqlStr As String = ""
        Try
            sClinicalUser = objSettings.GetClinicalUser()
            sqlcon.ConnectionString = objSettings.GetConnectionString()
            sqlcon.Open()
            sqlcmd.Connection = sqlcon
            sqlTran = sqlcon.BeginTransaction()
            sqlcmd.Transaction = sqlTran
            ' The lock covers both the delete and the id calculation, so no other writer can take
            ' the replacement's serial in between.
            sqlcmd.CommandText = " LOCK TABLE PATIENTFILES IN EXCLUSIVE MODE "
            sqlcmd.ExecuteNonQuery()

            sSqlStr = " DELETE FROM PATIENTFILES "
            ' to_date with this mask yields midnight, so the match compares whole days, and a row
            ' whose DOCDATE carries a time of day would not match.
            sSqlStr = sSqlStr & "      WHERE IP_NO = ? AND DOCDATE = to_date('" & _PatientFileDto.DocumentDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy ') AND FILENAME=? "
            sqlcmd.CommandText = sSqlStr
            AddTextParameter(sqlcmd, _PatientFileDto.IpNo)
            AddTextParameter(sqlcmd, _PatientFileDto.PatientFileName)
            sqlcmd.ExecuteNonQuery()
            sqlcmd.Parameters.Clear()

            ' The id is computed after the delete, so it can be reused: if the removed row held
            ' the highest PFID, 42, the new row gets 42 again.
            sSqlStr = " select nvl(max(PFID),0)+1 MaxSlNo from PATIENTFILES "
            sqlcmd.CommandText = sSqlStr
            _PatientFileDto.PatienntFileId = sqlcmd.ExecuteScalar()


            sSqlStr = " Insert Into  PATIENTFILES  "
            sSqlStr += " ( PFID,"
            sSqlStr += " FILENAME, "
            sSqlStr += " DESCRIPTION , "
            sSqlStr += " DOCDATE , "
            sSqlStr += " DO_CODE , "
            sSqlStr += " US_CODE, "
            sSqlStr += " VSC_SLNO  ,  "
            sSqlStr += " IP_NO  , "
            sSqlStr += " ED_DATE, "
            sSqlStr += "  filesize , "
            ' Same column layout as Save plus PFC_TYPE, which is fixed to 'R' as a literal, so the
            ' parameter list is identical to Save's.
            sSqlStr += "  filetype,phy_slno,PT_NO,FTP_FILENAME,PFC_TYPE ) "
            sSqlStr = sSqlStr & "  values('" & _PatientFileDto.PatienntFileId & "',?,?,"
            sSqlStr = sSqlStr & "to_date('" & _PatientFileDto.DocumentDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy '),?,"
            sSqlStr = sSqlStr & "?,?,"
            sSqlStr = sSqlStr & "?,sysdate,?,"
            sSqlStr = sSqlStr & "?,?,"
            sSqlStr = sSqlStr & "?,?,'R') "
            sqlcmd.CommandText = sSqlStr
            AddTextParameter(sqlcmd, _PatientFileDto.PatientFileName)
            AddTextParameter(sqlcmd, _PatientFileDto.PatientDescription)
            AddTextParameter(sqlcmd, _PatientFileDto.DocCode)
            AddTextParameter(sqlcmd, _PatientFileDto.UserCode)
            AddTextParameter(sqlcmd, _PatientFileDto.VisitSlno)
            AddTextParameter(sqlcmd, _PatientFileDto.IpNo)
            AddValueParameter(sqlcmd, _PatientFileDto.PatientFileSize)
            AddTextParameter(sqlcmd, _PatientFileDto.PatientFileType)
            AddValueParameter(sqlcmd, _PatientFileDto.physlno)
            AddTextParameter(sqlcmd, _PatientFileDto.PtNo)
            AddTextParameter(sqlcmd, _PatientFileDto.ftpFileName)
            sqlcmd.ExecuteNonQuery()
            sqlTran.Commit()
            sqlcon.Close()
            Return True
        Catch ex As Exception
            If sqlTran IsNot Nothing Then sqlTran.Rollback()

            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save Patient File.", ex)
        Finally
            sqlcmd.Dispose()
            sqlcon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists a patient's files whose category has PCC_TYPE 'R', most recently edited first. Errors
    ''' are logged and Nothing is returned.
    ''' </summary>
    Public Function LoadNSCaseSheet(ByVal PatientNo As String) As DataTable
        Dim sqlcon As New OleDb.OleDbConnection
        Dim sqlcmd As New OleDb.OleDbCommand
        Dim dt_file As New DataTable
        Dim objSettings As New AppSettings
        Try
            sqlcon.ConnectionString = objSettings.GetConnectionString()
            sqlcon.Open()
            sClinicalUser = objSettings.GetClinicalUser()
            sqlcmd.Connection = sqlcon
            Dim pa_Name As String = ""
            Dim pa_sqlstr As String = ""
            pa_sqlstr = " SELECT  PFID PFILEID,FILENAME FILENAME, "
            pa_sqlstr += " DESCRIPTION DESCRIPTION,ED_DATE EDITDATE, "
            pa_sqlstr += " FILETYPE FILETYPE,FILESIZE FILESIZE,PATIENTFILES.PHY_SLNO PHYSLNO,FTP_FILENAME FTPFILENAME,DOCDATE  FROM  PATIENTFILES," & sClinicalUser & "phycategorymast "
            pa_sqlstr += " where PT_NO =? "
            AddTextParameter(sqlcmd, PatientNo)
            ' A plain inner join, unlike Loadfile's outer join, so files without a category or
            ' with another category type are left out. The select list also omits PHY_DESC and
            ' US_CODE, so consumers get fewer columns than from Loadfile.
            pa_sqlstr += " AND PATIENTFILES.PHY_SLNO = phycategorymast.PHY_SLNO "
            pa_sqlstr += " AND phycategorymast.PCC_TYPE = 'R' "
            pa_sqlstr += " ORDER BY ED_DATE DESC "
            sqlcmd.CommandText = pa_sqlstr

            Using sdr As OleDbDataReader = sqlcmd.ExecuteReader
                dt_file.Load(sdr)
            End Using
            sqlcon.Close()
            Return dt_file
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlcmd.Dispose()
            sqlcon.Dispose()
        End Try

    End Function
End Class
