' Saves and reloads the dental diagnosis rows of an outpatient consultation over OleDb, using
' Oracle-style SQL (NVL, SYSDATE, TO_DATE, the (+) outer join). SaveDentalDiagnosis first makes
' sure a consultation exists. It then adds a periodontics consultation row if that key has none,
' and replaces every diagnosis row for the key, all in one transaction. LoadDentalDiagnosis reads
' the rows back with their ICD descriptions and dental master coordinates. Both methods set the
' shared sClinicalUser schema prefix before building SQL, so each call refreshes it rather than
' relying on an earlier one.
Imports System.Data.OleDb
Imports System.Web

Imports Cylaza.Sysatro.CAS.Core

Partial Public Class DentalOrderingDAL


#Region "Private Members"


#End Region

#Region "Dental Diagnosis "
#Region "Insert"
    ''' <summary>
    ''' Returns True only after the commit. Every failure is rolled back, logged and rethrown as a
    ''' wrapped exception, so callers get an exception rather than False.
    ''' </summary>
    Public Function SaveDentalDiagnosis(ByVal _DiagnosisDtoList As List(Of DiagnosisDto), ByVal _opConsultDto As OpConsultDto, Optional ByVal _datafrom As String = "") As Boolean

        Dim AppSettings As New AppSettings
        Dim con As New OleDb.OleDbConnection
        Dim Command As New OleDb.OleDbCommand
        Dim ClsDbFunctions As New ClassDbFunctions
        Dim defval As New OpConsultDto
        Dim OpconDal As New OpConsultDAL
        Dim Tran As OleDb.OleDbTransaction
        Dim strQuery As String = ""
        Dim strQuery1 As String = ""
        Dim otherdiagcheck As String
        Dim cntvalue As Integer = 0
        Try
            sClinicalUser = AppSettings.GetClinicalUser()

            otherdiagcheck = _opConsultDto.OtherDiagnosis.Replace("'", "''")

            ' The code treats an OpnKey of 0 in this result as meaning no consultation is stored
            ' yet for this visit, patient and doctor.
            defval = OpconDal.GetOpConsultation(_opConsultDto.VisitSlNo, _opConsultDto.PatientNo, _opConsultDto.DoctorCode, "N")

            con.ConnectionString = AppSettings.GetConnectionString
            con.Open()
            Command.Connection = con
            ' The transaction starts before the consultation save, and OpconDal.Save is passed
            ' this connection and transaction. A later failure can then roll back a newly created
            ' consultation together with the diagnoses.
            Tran = con.BeginTransaction
            Command.Transaction = Tran

            If defval.OpnKey = 0 Then

                _opConsultDto = OpconDal.Save(_opConsultDto, con, Tran, _datafrom)
            Else
                ' When a consultation already exists, the caller's DTO is replaced by the stored
                ' one. From here on, the key, patient, doctor, visit and date values come from the
                ' database, not from the caller.
                _opConsultDto = defval

            End If

            If _opConsultDto.OpnKey = 0 Then
                Throw New Exception("Failed to Save OpConsultation.")
            End If

            ' Checks whether a periodontics consultation row already exists for this key. If it
            ' does, that step is skipped.
            strQuery = "SELECT OPN_KEY FROM " & sClinicalUser & " periodonticsconsult WHERE OPN_KEY=" & (_opConsultDto.OpnKey) & ""

            Command.CommandText = strQuery
            Dim ckOpn As Object = Command.ExecuteScalar()

            If ckOpn Is Nothing OrElse IsDBNull(ckOpn) Then
                ' The exclusive lock lasts until commit or rollback. This stops two concurrent
                ' saves from reading the same maximum and inserting the same GI_SLNO.
                Command.CommandText = "LOCK TABLE " & sClinicalUser & "periodonticsconsult IN EXCLUSIVE MODE"
                Command.ExecuteNonQuery()
                ' Next serial number: if the highest GI_SLNO is 41, the result is 42. On an empty
                ' table, nvl turns the null max into 0, giving 1.
                strQuery = " SELECT nvl(max(GI_SLNO),0)+1 SLNO"
                strQuery = strQuery & " FROM  " & sClinicalUser & " periodonticsconsult   "

                Command.CommandText = strQuery
                ' ExecuteScalar returns an Object that is implicitly converted to Integer here.
                cntvalue = Command.ExecuteScalar

                strQuery = "INSERT "
                strQuery = strQuery & "INTO " & sClinicalUser & "periodonticsconsult "
                strQuery = strQuery & "  ( "
                strQuery = strQuery & "    GI_SLNO , "
                strQuery = strQuery & "    OPN_KEY, "
                strQuery = strQuery & "    PT_NO, "
                strQuery = strQuery & "    VSC_SLNO, "

                strQuery = strQuery & "    DO_CODE, "
                strQuery = strQuery & "    VSD_DATE, "
                strQuery = strQuery & "    US_CODE, "
                strQuery = strQuery & "    ENT_DATE, "
                strQuery = strQuery & "    EDIT_DATE) "
                strQuery = strQuery & " VALUES("
                strQuery = strQuery & "  " & cntvalue & "," & _opConsultDto.OpnKey & ",'" & _opConsultDto.PatientNo & "','" & _opConsultDto.VisitSlNo & "','" & _opConsultDto.DoctorCode & "',"
                ' The visit date is formatted with the invariant culture to match the dd/MM/yyyy
                ' mask in TO_DATE, so the server's culture cannot swap day and month.
                strQuery = strQuery & " TO_DATE('" & _opConsultDto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"

                ' The user code comes from the web session, so this path needs a live HttpContext.
                strQuery = strQuery & " '" & HttpContext.Current.Session("USERCODE") & "',SYSDATE,SYSDATE)"

                Command.CommandText = strQuery
                Command.ExecuteNonQuery()

            End If

            ' Delete-then-insert: the list passed in becomes the full set of diagnoses for this
            ' key. Entries flagged Removed are not re-inserted, which deletes them, and an empty
            ' list clears every row.
            strQuery = "Delete from " & sClinicalUser & "DENTALDIAGNOSIS where opn_key=" & _opConsultDto.OpnKey

            Command.CommandText = strQuery
            Command.ExecuteNonQuery()

            For Each _DiagnosisDto As DiagnosisDto In _DiagnosisDtoList
                With _DiagnosisDto
                    If Not .Removed Then


                        strQuery = " INSERT INTO " & sClinicalUser & "DENTALDIAGNOSIS (opn_key, "
                        strQuery = strQuery & " VSC_SLNO, "
                        strQuery = strQuery & " PT_NO, "
                        strQuery = strQuery & " DO_CODE, "
                        strQuery = strQuery & " DDN_REPORT, "
                        strQuery = strQuery & " DDN_PRIMARY, "
                        strQuery = strQuery & " ICD_CODE, "
                        strQuery = strQuery & " ICC_VERSION, "
                        strQuery = strQuery & " DDD_EDITDATE, "
                        strQuery = strQuery & " US_CODE,MH_CODE,DDC_DATAFROM,DDC_TOOTHNO,DDC_SURFACE,DDN_SLNO,DDC_COORDS,DDC_PDCODE) "
                        ' Only OpnKey is written into the SQL text. The other values go through
                        ' positional ? placeholders, which OleDb binds by order, not by name, so
                        ' the AddWithValue calls below must follow the column list exactly.
                        strQuery = strQuery & " VALUES (" & _opConsultDto.OpnKey & ", "
                        strQuery = strQuery & "?, "
                        strQuery = strQuery & "?, "
                        strQuery = strQuery & "?, "

                        strQuery = strQuery & "?, "
                        strQuery = strQuery & "?, "
                        strQuery = strQuery & "?, "
                        strQuery = strQuery & "?, "
                        strQuery = strQuery & "sysdate, "
                        strQuery = strQuery & "?,?,?,?,  "
                        strQuery = strQuery & "?,?,?,?)"


                        Command.CommandText = strQuery
                        ' The same command is reused on each pass, so the previous row's
                        ' parameters must be cleared first.
                        Command.Parameters.Clear()
                        ' Null strings are sent as empty strings. Type and Level are passed
                        ' through unchanged.
                        Command.Parameters.AddWithValue("VSC_SLNO", If(_opConsultDto.VisitSlNo, ""))
                        Command.Parameters.AddWithValue("PT_NO", If(_opConsultDto.PatientNo, ""))
                        Command.Parameters.AddWithValue("DO_CODE", If(_opConsultDto.DoctorCode, ""))
                        Command.Parameters.AddWithValue("DDN_REPORT", _DiagnosisDto.Type)
                        Command.Parameters.AddWithValue("DDN_PRIMARY", _DiagnosisDto.Level)
                        Command.Parameters.AddWithValue("ICD_CODE", If(_DiagnosisDto.ICD_Code, ""))
                        Command.Parameters.AddWithValue("ICC_VERSION", If(_DiagnosisDto.ICD_Version, ""))
                        Command.Parameters.AddWithValue("US_CODE", If(_DiagnosisDto.UserCode, ""))
                        Command.Parameters.AddWithValue("MH_CODE", If(.MultiHospitalCode, ""))
                        Command.Parameters.AddWithValue("DDC_DATAFROM", If(_datafrom, ""))
                        Command.Parameters.AddWithValue("DDC_TOOTHNO", If(_DiagnosisDto.ToothNo, ""))
                        Command.Parameters.AddWithValue("DDC_SURFACE", If(_DiagnosisDto.ToothSurface, ""))
                        Command.Parameters.AddWithValue("DDN_SLNO", If(_DiagnosisDto.ToothSlno, ""))
                        Command.Parameters.AddWithValue("DDC_COORDS", If(_DiagnosisDto.Coords, ""))
                        Command.Parameters.AddWithValue("DDC_PDCODE", If(_DiagnosisDto.ToothPdcode, ""))
                        Command.ExecuteNonQuery()
                    End If
                End With
            Next

            Tran.Commit()
            con.Close()

            Return True

        Catch ex As Exception
            ' Tran is still Nothing if the failure happened before BeginTransaction, for example
            ' while opening the connection or looking up the consultation.
            If Tran IsNot Nothing Then Tran.Rollback()
            AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A primary key failure on the diagnosis table is recognised by the constraint name in
            ' the provider's message and reported with its own wrapper message.
            If ex.Message.Contains("PK_DENTALDIAGNOSIS") Then
                Throw New Exception("Primary Key Violation Found.", ex)
            Else
                Throw New Exception("Failed to Save Diagnosis.", ex)
            End If
        Finally
            ' Disposal runs on both success and failure paths; the connection is disposed even
            ' though it was already closed after the commit.
            Command.Dispose()
            con.Dispose()
        End Try

    End Function
#End Region

#Region "Load"

    'Load Dental Diagnosis details
    Public Function LoadDentalDiagnosis(ByVal PatientNo As String, ByVal DoCode As String, Optional ByVal OPNkey As Integer = 0) As DataTable
        ' Builds one parameterised query whose filters depend on the arguments and loads every
        ' matching row into a DataTable. Returns Nothing on any error instead of throwing, so
        ' callers must check for it.
        Dim objAppSettings As New AppSettings
        Dim con As New OleDb.OleDbConnection
        Dim command As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim query As String = ""
        Dim PdFlag As String = ""


        Try
            con.ConnectionString = objAppSettings.GetConnectionString
            con.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            command.Connection = con

            query = "SELECT "
            query = query & "   DENTALDIAGNOSIS.OPN_KEY,"
            query = query & "     DENTALDIAGNOSIS.VSC_SLNO,"
            query = query & "     DENTALDIAGNOSIS.PT_NO,"
            query = query & "     DENTALDIAGNOSIS.DO_CODE,"
            ' Rows with no stored report type or primary flag come back as 2 in ICD_TYPE and
            ' ICD_LEVEL.
            query = query & "     NVL(DENTALDIAGNOSIS.DDN_REPORT,2) ICD_TYPE,"
            query = query & "     DENTALDIAGNOSIS.ICD_CODE,"
            query = query & "     NVL(DENTALDIAGNOSIS.DDN_PRIMARY,2) ICD_LEVEL,"

            query = query & "     DENTALDIAGNOSIS.ICC_VERSION ICD_VERSION,"
            query = query & "    ICDSCODES.ICC_DESC ICD_DESC ,"

            query = query & "    DDC_TOOTHNO ToothNo,"
            query = query & "   DDC_SURFACE Surface,"
            query = query & "   DDN_SLNO ,"
            query = query & "   DDC_COORDS Coords ,"
            query = query & "    DENTMAST.PDC_COORDINATE MSTCOORDS,DDC_PDCODE,"
            ' Two constant columns are added to every row: IcdExcluded is always empty and
            ' IsRemoved is always 'N'.
            query = query & " '' IcdExcluded, 'N' IsRemoved"
            query = query & "     FROM " & sClinicalUser & "DENTALDIAGNOSIS, ICDSCODES,PRODENTALMAST DENTMAST,PRODENTALDETL DENTDETL "
            ' The ICD join on code plus version and the master join on PD_CODE are inner joins. A
            ' diagnosis without a matching ICD or master row is therefore left out, while the (+)
            ' keeps rows that have no detail match.
            query = query & "     WHERE DENTALDIAGNOSIS.ICD_CODE = ICDSCODES.IC_CODE"
            query = query & "    AND DENTALDIAGNOSIS.ICC_VERSION=ICDSCODES.ICC_VERSION"
            query = query & "   AND DENTALDIAGNOSIS.DDC_PDCODE    =DENTMAST.PD_CODE"
            query = query & "  AND DENTALDIAGNOSIS.DDN_SLNO       =DENTDETL.PD_SLNO(+)"

            ' Placeholders are bound in order: PT_NO first, then DO_CODE when it is added.
            query = query & "    AND DENTALDIAGNOSIS.PT_NO=?"
            command.Parameters.AddWithValue("PT_NO", If(PatientNo, ""))

            ' An empty DoCode skips the doctor filter. In Visual Basic a Nothing string also
            ' compares equal to String.Empty, so it is skipped too.
            If DoCode <> String.Empty Then
                query = query & "    AND DENTALDIAGNOSIS.DO_CODE=?"
                command.Parameters.AddWithValue("DO_CODE", DoCode)
            End If
            ' An OPNkey of 0 returns the patient's diagnoses across all consultations. Any other
            ' value limits the result to that one consultation.
            If Not OPNkey = 0 Then
                query = query & "    AND DENTALDIAGNOSIS.OPN_KEY='" & OPNkey & "'"
            End If
            ' Results are ordered by DDN_SLNO.
            query = query & " ORDER BY  DDN_SLNO "

            command.CommandText = query
            Using reader As OleDbDataReader = command.ExecuteReader
                dt.Load(reader)
            End Using


            con.Close()
            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            con.Dispose()
        End Try
    End Function

#End Region
#End Region

End Class
