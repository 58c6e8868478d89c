' Reads outpatient consultation records from an Oracle database and writes a few of their text
' fields back. FillConsultationDto uses OracleClient with named bind parameters and returns one
' filled OpConsultDto. The other methods use OleDb: GetOpVisits and GetOpVisitsInGivenLimits list
' visits, IsEditable checks the edit window, and Update saves the record. Each method first copies
' the clinical schema prefix from AppSettings into the shared sClinicalUser field and only then
' builds its SQL. Failures are logged through AppSettings.SaveTextToFile. Readers then return
' Nothing or False, while Update rolls back and rethrows.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OracleClient


Partial Public Class OpConsultDAL
    ''' <summary>
    ''' Text placed directly in front of the consultation-related table names, so any separator such
    ''' as a trailing dot has to be part of the value itself. Every method overwrites it before
    ''' building SQL. Because it is an instance field, calls made on the same instance share it.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Finds the consultation by visit serial, patient and doctor within the current hospital
    ''' session. With Prevdata = "Y" it instead returns this patient's consultation on the visit
    ''' whose serial comes immediately before VisitSlNo.
    ''' </summary>
    Public Function GetOpConsultation(ByVal VisitSlNo As String, ByVal PatientNo As String, ByVal DoctorCode As String, Optional ByVal Prevdata As String = "N") As OpConsultDto
        Return FillConsultationDto(0, VisitSlNo, PatientNo, DoctorCode, Prevdata)
    End Function

    ''' <summary>
    ''' Finds a consultation only by its key. The visit, patient, doctor and hospital filters are
    ''' then left out of the query.
    ''' </summary>
    Public Function GetOpConsultation(ByVal OpnKey As Long) As OpConsultDto
        Return FillConsultationDto(OpnKey)
    End Function

    ''' <summary>
    ''' Joins consultation (A), visit master (B), visit detail (C), doctor, users and salutation.
    ''' The reader maps each column by position, so the SELECT list order has to stay in step with
    ''' the indexes read below. If no row matches, an empty new dto is returned rather than Nothing.
    ''' If several rows match, each row overwrites the dto in turn. Fields guarded by "If Not
    ''' IsDBNull" can then keep a value from an earlier row. Any exception returns Nothing.
    ''' </summary>
    Private Function FillConsultationDto(Optional ByVal OpnKey As Long = 0, Optional ByVal VisitSlNo As String = "", Optional ByVal PatientNo As String = "", Optional ByVal DoctorCode As String = "", Optional ByVal Prevdata As String = "N") As OpConsultDto
        Dim settings As New AppSettings
        Dim sqlCommand As OracleCommand
        Dim sqlConnection As New OracleConnection
        sqlCommand = New OracleCommand
        Dim _opConsultDto As New OpConsultDto
        Dim sSql As String = ""
        Try
            sClinicalUser = settings.GetClinicalUser()
            sqlConnection.ConnectionString = settings.GetConnectionStringForFunc
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            If Prevdata = "Y" Then sSql = " SELECT * from ("
            sSql = sSql & " SELECT A.OPN_KEY, "
            sSql = sSql & "       NVL (B.VSC_SLNO, ' ') VSC_SLNO, "
            sSql = sSql & "       B.PT_NO, "
            sSql = sSql & "       C.DO_CODE, "
            sSql = sSql & "       C.VSD_DATE, "
            sSql = sSql & "       NVL (A.US_CODE, ' ') US_CODE, "
            sSql = sSql & "       A.ENT_DATE, "
            ' In Oracle an empty string literal is NULL, so NVL(x,'') can still return NULL. This
            ' is why the reader below checks IsDBNull on these columns.
            sSql = sSql & "       NVL (A.ALLERGIES, '') FOODALLERGIES, "
            sSql = sSql & "       NVL (B.INS_SLNO, '') INS_SLNO, "
            sSql = sSql & "       A.CONSULT_START_DATE ConsultStartTime, "
            sSql = sSql & "       NVL (A.OTHERADV, '') OtherAdvice, "
            sSql = sSql & "       NVL (OPC_DIAGN, '') OPC_DIAGN, "
            sSql = sSql & "       NVL (SPECIAL_COMMENTS, '') SPECIAL_COMMENTS, "
            ' When no complaint is recorded, the followup column is shown as the complaint.
            sSql = sSql & "       NVL (OPC_COMPLAINT, A.followup) OPC_COMPLAINT, "
            sSql = sSql & "       A.Opc_Outsideinv History_Complaint, "
            sSql = sSql & "       A.opc_Remarks GeneralExam, A.Localexam LocalExam,A.PASTHISTORY, A.OPC_DRCOMMENTS,A.opd_reviewdate,  "
            sSql = sSql & "       OTHER_REPORTS, PLAN_TREATMENT, opc_procedure, NursNotes, handout, ANAES_SURGERY,A.OPC_DISPOSAL,A.OPC_DISPOSALTIME,A.OPC_DISPOSALREMARKS,A.ALLERGIES, "
            sSql = sSql & " A.CURRMEDI as MedicationHistory"

            sSql = sSql & " ,NVL(USERS.USC_REALNAME,USERS.USC_NAME) USERNAME,DOCTOR.DOC_NAME,"
            sSql = sSql & " NVL(salutation.sac_alias,'Dr.') as DocSalutAlias,"
            sSql = sSql & " C.VSC_STATUS,NVL(C.VSC_RECONSULT,'N') VSC_RECONSULT,NVL(B.VSC_MLC,'N') VSC_MLC,"

            sSql = sSql & " A.OPC_eAuthID, "
            sSql = sSql & " nvl(A.SIGN_AUTHORISED,'N') SIGN_AUTHORISED, "
            sSql = sSql & " NVL(OPC_HIDESPLCOMMENT,'N') OPC_HIDESPLCOMMENT, NVL(VSC_FOLLOWUP,'N') VSC_FOLLOWUP, "
            ' The review type code is turned into a letter: 0 becomes D, 1 becomes W, 2 becomes M
            ' and 3 becomes Y; any other code gives NULL. The rownumber column at position 44
            ' exists only for the previous-visit filter and is never copied into the dto.
            sSql = sSql & " nvl(OPN_REVIEWDAYS,0) REVIEWDAYS,decode(OPN_REVIEWTYPE,0,'D',1,'W',2,'M',3,'Y','') REVIEWTYPE,otherinvest,row_number() over  ( order by B.VSC_SLNO DESC) rownumber,"
            sSql = sSql & " B.VSD_DATE VisitDatetime,nvl(opc_MigratedData,'N')opc_MigratedData "

            ' Only oppatientconsult gets the sClinicalUser prefix; the other tables are named
            ' without it.
            sSql = sSql & "  FROM " & sClinicalUser & "oppatientconsult A, visitmast B, visitdetl C "
            sSql = sSql & " ,doctor,users,salutation"
            sSql = sSql & " WHERE   A.VSC_SLNO = B.VSC_SLNO "
            sSql = sSql & "        AND B.VSC_SLNO=C.VSC_SLNO AND "
            ' Oracle (+) outer join: a doctor with no salutation row still matches, and
            ' DocSalutAlias then falls back to 'Dr.'.
            sSql = sSql & "        doctor.SA_CODE=salutation.sa_code(+) AND "
            ' A positive key replaces every other filter. Zero or a negative key uses visit,
            ' patient, doctor and hospital instead.
            If OpnKey > 0 Then
                sSql = sSql & "    A.OPN_KEY=" & CStr(OpnKey) & "  "
            Else
                If Prevdata = "Y" Then
                    ' Serials are compared as strings, so the order is lexical. For example,
                    ' 'V0010' < 'V0011' selects earlier visits, but 'V9' sorts after 'V10'.
                    sSql = sSql & "    B.VSC_SLNO<'" & Replace(VisitSlNo, "'", "''") & "'  AND  "
                Else
                    sSql = sSql & "    B.VSC_SLNO='" & Replace(VisitSlNo, "'", "''") & "'  AND  "
                End If
                sSql = sSql & "    B.PT_NO='" & Replace(PatientNo, "'", "''") & "'   AND  "
                ' DoctorCode may hold several codes in the inner form of a quoted list, for
                ' example "D1', 'D2". Each code gets its own bind parameter (:DoCode0, :DoCode1,
                ' ...). An empty or Nothing DoctorCode still gives one element, the empty string,
                ' so the IN list is never syntactically empty.
                Dim doctorCodes As String() = SplitInList(DoctorCode)
                ' VB array bounds are upper indexes, so this array holds exactly
                ' doctorCodes.Length names.
                Dim doCodeParams(doctorCodes.Length - 1) As String
                For i As Integer = 0 To doctorCodes.Length - 1
                    doCodeParams(i) = ":DoCode" & i
                    sqlCommand.Parameters.Add("DoCode" & i, OracleType.VarChar).Value = doctorCodes(i)
                Next
                sSql = sSql & "    C.DO_CODE in (" & String.Join(",", doCodeParams) & ") "
                ' Ties the consultation's hospital to the visit detail's hospital so that a visit
                ' seen at several hospitals is not mixed up.
                sSql = sSql & "    AND A.OPC_MHCODE=C.MH_CODE "

                '' Show Consult and prescriptions of only Current Hospital
                sSql = sSql & "    AND A.OPC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' "
            End If
            ' These two joins tie consultation, doctor master and visit detail to the same doctor.
            ' A consultation whose doctor has no doctor row is dropped.
            sSql = sSql & "    AND A.DO_CODE=DOCTOR.DO_CODE"
            sSql = sSql & "    AND A.DO_CODE=C.DO_CODE"
            ' Outer join on users, so a consultation with no matching user still appears; USERNAME
            ' is then NULL.
            sSql = sSql & "  AND A.US_CODE=USERS.US_CODE(+)"
            If Prevdata = "Y" Then sSql = sSql & " ORDER BY B.VSC_SLNO DESC ) where rownumber=1 "
            sqlCommand.CommandText = sSql
            Using myReader As OracleDataReader = sqlCommand.ExecuteReader()
                While myReader.Read()
                    ' Column 0, OPN_KEY, is read with GetValue and CLng because Oracle NUMBER does
                    ' not come back as a fixed .NET integer type.
                    If myReader.IsDBNull(0) Then
                        _opConsultDto.OpnKey = 0
                    Else
                        _opConsultDto.OpnKey = CLng(myReader.GetValue(0))
                    End If
                    ' Columns 1 to 4 are read without NULL checks. VSC_SLNO is NVL'd to a space,
                    ' but a NULL patient number, doctor code or visit date throws here, and the
                    ' method then returns Nothing through the catch.
                    _opConsultDto.VisitSlNo = myReader.GetString(1)
                    _opConsultDto.PatientNo = myReader.GetString(2)
                    _opConsultDto.DoctorCode = myReader.GetString(3)
                    ' VisitDate comes from the visit detail row (C). VisitDateTime near the end
                    ' comes from the visit master row (B).
                    _opConsultDto.VisitDate = myReader.GetDateTime(4)
                    If myReader.IsDBNull(5) Then
                        _opConsultDto.UserCode = ""
                    Else
                        _opConsultDto.UserCode = myReader.GetString(5)
                    End If

                    If Not myReader.IsDBNull(6) Then
                        _opConsultDto.EntryDate = myReader.GetDateTime(6)
                    End If
                    If myReader.IsDBNull(7) Then
                        _opConsultDto.FoodEnvironOtherAllergies = ""
                    Else
                        _opConsultDto.FoodEnvironOtherAllergies = myReader.GetString(7)
                    End If
                    If myReader.IsDBNull(8) Then
                        _opConsultDto.InsuranceSlNo = ""
                    Else
                        _opConsultDto.InsuranceSlNo = myReader.GetString(8)
                    End If
                    If Not myReader.IsDBNull(9) Then
                        _opConsultDto.ConsultStartTime = myReader.GetDateTime(9)
                    End If
                    If myReader.IsDBNull(10) Then
                        _opConsultDto.OtherPrescriptionAdvices = ""
                    Else
                        _opConsultDto.OtherPrescriptionAdvices = myReader.GetString(10)
                    End If
                    If myReader.IsDBNull(11) Then
                        _opConsultDto.OtherDiagnosis = ""
                    Else
                        _opConsultDto.OtherDiagnosis = myReader.GetString(11)
                    End If
                    If myReader.IsDBNull(12) Then
                        _opConsultDto.SpecialComments = ""
                    Else
                        _opConsultDto.SpecialComments = myReader.GetString(12)
                    End If
                    If myReader.IsDBNull(13) Then
                        _opConsultDto.Complaints = ""
                    Else
                        _opConsultDto.Complaints = myReader.GetString(13)
                    End If


                    If myReader.IsDBNull(14) Then
                        _opConsultDto.HistoryOfComplaints = ""
                    Else
                        _opConsultDto.HistoryOfComplaints = myReader.GetString(14)
                    End If
                    If myReader.IsDBNull(15) Then
                        _opConsultDto.GeneralExam = ""
                    Else
                        _opConsultDto.GeneralExam = myReader.GetString(15)
                    End If

                    If myReader.IsDBNull(16) Then
                        _opConsultDto.LocalExam = ""
                    Else
                        _opConsultDto.LocalExam = myReader.GetString(16)
                    End If
                    If myReader.IsDBNull(17) Then
                        _opConsultDto.PastMedicalHistory = ""
                    Else
                        _opConsultDto.PastMedicalHistory = myReader.GetString(17)
                    End If
                    If myReader.IsDBNull(18) Then
                        _opConsultDto.DoctorsComment = ""
                    Else
                        _opConsultDto.DoctorsComment = myReader.GetString(18)
                    End If

                    If Not myReader.IsDBNull(19) Then
                        _opConsultDto.ReviewDate = myReader.GetDateTime(19)
                    End If


                    If Not myReader.IsDBNull(20) Then
                        _opConsultDto.TreatmentSurgeryOtherReports = myReader.GetString(20)
                    End If
                    If Not myReader.IsDBNull(21) Then
                        _opConsultDto.TreatmentSurgeryPlan = myReader.GetString(21)
                    End If
                    If Not myReader.IsDBNull(22) Then
                        _opConsultDto.TreatmentSurgeryProcedure = myReader.GetString(22)
                    End If
                    If Not myReader.IsDBNull(23) Then
                        _opConsultDto.TreatmentSurgeryObservationNotes = myReader.GetString(23)
                    End If
                    If Not myReader.IsDBNull(24) Then
                        _opConsultDto.TreatmentSurgeryHandout = myReader.GetString(24)
                    End If
                    If Not myReader.IsDBNull(25) Then
                        _opConsultDto.TreatmentSurgeryAnaesthesiaNotes = myReader.GetString(25)
                    End If
                    ' Disposal codes are expanded: H becomes Home, A becomes Admission, and any
                    ' other non-null code becomes Referral.
                    If Not myReader.IsDBNull(26) Then
                        If myReader.GetString(26) = "H" Then
                            _opConsultDto.Disposal = "Home"
                        ElseIf myReader.GetString(26) = "A" Then
                            _opConsultDto.Disposal = "Admission"
                        Else
                            _opConsultDto.Disposal = "Referral"
                        End If
                    End If
                    If Not myReader.IsDBNull(27) Then
                        _opConsultDto.DisposalTime = myReader.GetString(27)
                    End If
                    If Not myReader.IsDBNull(28) Then
                        _opConsultDto.DisposalRemarks = myReader.GetString(28)
                    End If
                    If Not myReader.IsDBNull(29) Then
                        _opConsultDto.OtherAllergy = myReader.GetString(29)
                    End If
                    If Not myReader.IsDBNull(30) Then
                        _opConsultDto.MedicationHistory = myReader.GetString(30)
                    End If
                    If Not myReader.IsDBNull(31) Then
                        _opConsultDto.UserName = myReader.GetString(31)
                    End If
                    If Not myReader.IsDBNull(32) Then
                        _opConsultDto.DoctorName = myReader.GetString(32)
                    End If
                    If Not myReader.IsDBNull(33) Then
                        _opConsultDto.DoctorSalutAlias = myReader.GetString(33)
                    End If
                    If Not myReader.IsDBNull(34) Then
                        _opConsultDto.VisitStatus = myReader.GetString(34)
                    End If
                    If Not myReader.IsDBNull(35) Then
                        ' VSC_RECONSULT is NVL'd to 'N' in the query, so this branch always runs.
                        ' Only an exact "Y" sets the flag.
                        If myReader.GetString(35) = "Y" Then
                            _opConsultDto.IsReConsult = True
                        Else
                            _opConsultDto.IsReConsult = False
                        End If
                    End If

                    ' MLC is normalised so that anything other than "Y" is stored as "N".
                    If Not myReader.IsDBNull(36) Then
                        If myReader.GetString(36) = "Y" Then
                            _opConsultDto.MLC = "Y"
                        Else
                            _opConsultDto.MLC = "N"
                        End If
                    End If
                    If Not myReader.IsDBNull(37) Then
                        _opConsultDto.eAuthID = myReader.GetString(37)
                    End If


                    If Not myReader.IsDBNull(38) Then
                        _opConsultDto.SignAuthorized = myReader.GetString(38)
                    End If


                    If Not myReader.IsDBNull(39) Then
                        _opConsultDto.HideSplComment = myReader.GetString(39)
                    End If

                    If Not myReader.IsDBNull(40) Then
                        _opConsultDto.FollowUpVisit = myReader.GetString(40)
                    End If

                    If Not myReader.IsDBNull(41) Then
                        ' REVIEWDAYS is a NUMBER NVL'd to 0. CInt converts the provider's numeric
                        ' value and throws if it is outside Integer range.
                        _opConsultDto.ReviewAfter = CInt(myReader.GetValue(41))
                    End If

                    If Not myReader.IsDBNull(42) Then
                        _opConsultDto.ReviewPeriod = myReader.GetString(42)
                    End If

                    If Not myReader.IsDBNull(43) Then
                        _opConsultDto.OtherInvgst = myReader.GetString(43)
                    End If

                    ' Index 44 (rownumber) is skipped on purpose, so the remaining positions are
                    ' one higher than the previous field count suggests.
                    If Not myReader.IsDBNull(45) Then
                        _opConsultDto.VisitDateTime = myReader.GetDateTime(45)
                    End If

                    If Not myReader.IsDBNull(46) Then
                        _opConsultDto.MigratedData = myReader.GetString(46)
                    End If

                End While
            End Using
            ' Closed explicitly on success; the Finally block disposes the command and connection
            ' on both paths.
            sqlConnection.Close()
            Return _opConsultDto
        Catch ex As Exception
            ' The built SQL is logged first so the failing statement can be replayed. The second
            ' log line reads HttpContext.Current.Request, so this handler needs a live web
            ' request.
            settings.SaveTextToFile("Query for Testing:" & sSql.Trim, Nothing, "", "")
            settings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Splits a list of the form A', 'B on a quote, comma and quote with optional spaces around the
    ''' comma. "P1' , 'P2" gives {"P1","P2"}, and a value without that separator gives one element.
    ''' Outer quotes are not stripped: "'P1','P2'" gives {"'P1", "P2'"}.
    ''' </summary>
    Private Shared Function SplitInList(ByVal value As String) As String()
        If value Is Nothing Then value = ""
        Return System.Text.RegularExpressions.Regex.Split(value, "'\s*,\s*'")
    End Function

    ''' <summary>
    ''' Reports problems by throwing, with a message naming the first missing field, so a True
    ''' result is the only value it ever returns. A zero-tick VisitDate is the default DateTime,
    ''' meaning no date was set. A Nothing string field throws NullReferenceException instead of the
    ''' message.
    ''' </summary>
    Private Function IsValid(ByVal _opConsultDto As OpConsultDto) As Boolean
        If _opConsultDto.DoctorCode.Length = 0 Then
            Throw New Exception("Cannot Save Consultation. Invalid Doctor Code.")
        End If
        If _opConsultDto.VisitDate.Ticks = 0 Then
            Throw New Exception("Cannot Save Consultation. Invalid Visit Date.")
        End If
        If _opConsultDto.PatientNo.Length = 0 Then
            Throw New Exception("Cannot Save Consultation. Invalid Patient Number.")
        End If
        If _opConsultDto.VisitSlNo.Length = 0 Then
            Throw New Exception("Cannot Save Consultation. Invalid Visit Serial Number.")
        End If
        Return True
    End Function


    ''' <summary>
    ''' Saves five text columns of one consultation, identified by OpnKey. The connection and
    ''' transaction are optional. If the caller passes none, it opens its own, commits and closes.
    ''' If the caller passes only a connection, it commits its own transaction but leaves that
    ''' connection open. If the caller passes a transaction, committing is left to the caller. On
    ''' error it rolls back whichever transaction is in use, including the caller's, then logs and
    ''' rethrows wrapped.
    ''' </summary>
    Public Function Update(ByVal _opConsultDto As OpConsultDto, Optional ByVal _sqlCon As OleDb.OleDbConnection = Nothing, Optional ByVal _oleDbTrans As OleDb.OleDbTransaction = Nothing) As OpConsultDto
        Dim settings As New AppSettings
        Dim sqlCommand As New OleDb.OleDbCommand
        Dim dalEvent As New OpConsultDAL
        Dim CloseConnection As Boolean = False
        Dim OwnConnection As Boolean = False
        Dim sSql As String = ""
        Try
            sClinicalUser = settings.GetClinicalUser()
            If IsNothing(_sqlCon) Then
                _sqlCon = New System.Data.OleDb.OleDbConnection()
                _sqlCon.ConnectionString = settings.GetConnectionString()
                _sqlCon.Open()
                OwnConnection = True
            End If
            sqlCommand.Connection = _sqlCon
            If IsNothing(_oleDbTrans) Then
                _oleDbTrans = _sqlCon.BeginTransaction()
                CloseConnection = True
            End If
            sqlCommand.Transaction = _oleDbTrans
            With _opConsultDto
                ' Every property used here is called with .Replace, so a Nothing value throws,
                ' which triggers the rollback. NotesProcedureReport is written to OTHER_REPORTS,
                ' the same column FillConsultationDto reads into TreatmentSurgeryOtherReports.
                sSql = " Update  " & sClinicalUser & "oppatientconsult set "
                sSql = sSql & "OTHERADV ='" & .OtherPrescriptionAdvices.Replace("'", "''") & "',"
                sSql = sSql & "OTHER_REPORTS='" & .NotesProcedureReport.Replace("'", "''") & "',"
                sSql = sSql & "SPECIAL_COMMENTS='" & .SpecialComments.Replace("'", "''") & "',"
                sSql = sSql & "OPC_DIAGN ='" & .OtherDiagnosis.Replace("'", "''") & "',"
                sSql = sSql & "ALLERGIES ='" & .FoodEnvironOtherAllergies.Replace("'", "''") & "'"

                ' If no row has this key, zero rows change and the dto is still returned
                ' unchanged.
                sSql = sSql & " Where OPN_KEY='" & .OpnKey & "'"
            End With

            sqlCommand.CommandText = sSql
            sqlCommand.ExecuteNonQuery()
            ' CloseConnection records that this method began the transaction, so only then does it
            ' commit.
            If CloseConnection Then
                _oleDbTrans.Commit()
                If OwnConnection Then _sqlCon.Close()
            End If
            Return _opConsultDto
        Catch ex As Exception
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            settings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Update OpConsultation.", ex)
        Finally
            ' The command and any owned connection are disposed only when this method began the
            ' transaction; otherwise the command is left as it is.
            If CloseConnection Then
                sqlCommand.Dispose()
                If OwnConnection Then _sqlCon.Dispose()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Lists consultations for one or more patients, newest visit first and higher key first within
    ''' a visit. Unless _unhideVistAndPres is "Y", two kinds of rows are removed: those of doctors
    ''' listed in doctorHideSettings (except the current doctor) and those flagged
    ''' OPC_HIDDENCONSULTATION (unless the current doctor wrote them). A positive opnKey limits the
    ''' list to the current doctor's consultations with smaller keys. Failures return Nothing.
    ''' </summary>
    Public Function GetOpVisits(ByVal PatientNo As String, Optional ByVal DoctorCode As String = "", Optional ByVal opnKey As Long = 0, Optional ByVal _unhideVistAndPres As String = "N") As DataTable
        Dim settings As New AppSettings
        Dim sqlCommand As OleDbCommand
        Dim sqlConnection As New OleDbConnection
        sqlCommand = New OleDbCommand
        Dim dtEvent As New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = settings.GetClinicalUser()
            sqlConnection.ConnectionString = settings.GetConnectionString()
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            ' The doctor code defaults to the session's DoCode. If the session has none,
            ' DoctorCode becomes Nothing, the .Trim below throws, and the method returns Nothing.
            If DoctorCode = "" Then DoctorCode = HttpContext.Current.Session("DoCode")
            sSql = "  Select A.OPN_KEY, A.VSC_SLNO VisitSlNo, A.PT_NO PatientNo, A.DO_CODE DoCode, A.VSD_DATE VisitDate,A.US_CODE UserCode,A.ENT_DATE EntryDate,initcap(B.DOC_NAME) Doctor,initcap(C.SPC_DESC) Speciality,A.OPC_DISPOSAL,MHC_DESC,nvl(E.SAC_ALIAS,'Dr') as SalutAlieas,A.opc_mhcode from  "
            sSql = sSql & " " & sClinicalUser & "oppatientconsult A,Doctor B,Speciality C,MULTIHOSPITAL D,salutation E where   "
            sSql = sSql & "A.do_code=B.DO_CODE and B.SP_CODE=C.SP_CODE and B.SA_CODE=E.SA_CODE(+) and "
            sSql = sSql & "A.opc_mhcode=D.mh_code and "
            If _unhideVistAndPres <> "Y" Then
                sSql = sSql & " A.do_code not in "
                ' With no current doctor, every doctor in doctorHideSettings is excluded.
                ' Otherwise the current doctor is kept out of that exclusion list.
                If DoctorCode.Trim = "" Then
                    sSql = sSql & "(select do_code from " & sClinicalUser & "doctorHideSettings ) and "
                Else
                    sSql = sSql & "(select do_code from " & sClinicalUser & "doctorHideSettings where do_code<>'" & Replace(DoctorCode, "'", "''") & "') and "
                End If
                sSql = sSql & " (NVL(OPC_HIDDENCONSULTATION,'N')='N' or A.do_code='" & Replace(DoctorCode, "'", "''") & "') and "
            End If
            ' Used for paging back through a doctor's history: only keys below opnKey are
            ' returned. For example, opnKey 120 returns 119 and lower for that doctor.
            If opnKey > 0 Then sSql = sSql & "A.opn_key<" & opnKey & " and A.Do_Code='" & Replace(DoctorCode.Trim, "'", "''") & "' and "
            Dim patientNos As String() = SplitInList(PatientNo)
            Dim ptNoParams(patientNos.Length - 1) As String
            For i As Integer = 0 To patientNos.Length - 1
                ' OleDb binds by position, not by name, so the order of the "?" markers has to
                ' match the order of Parameters.Add. No other "?" appears in this statement.
                ptNoParams(i) = "?"
                sqlCommand.Parameters.Add("PtNo" & i, OleDbType.VarChar).Value = patientNos(i)
            Next
            sSql = sSql & "A.PT_NO in (" & String.Join(",", ptNoParams) & ") order by A.VSD_DATE desc,opn_key Desc "
            sqlCommand.CommandText = sSql

            Using myReader As System.Data.OleDb.OleDbDataReader = sqlCommand.ExecuteReader()
                ' DataTable.Load takes its column names from the SQL aliases, for example
                ' VisitSlNo, PatientNo, DoCode and SalutAlieas, and callers read them by those
                ' names.
                dtEvent.Load(myReader)
            End Using
            sqlConnection.Close()
            Return dtEvent
        Catch ex As Exception
            settings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists one patient's consultations whose visit day falls in an inclusive date range. Unlike
    ''' GetOpVisits, no hide settings are applied and only a single patient number is matched.
    ''' </summary>
    Public Function GetOpVisitsInGivenLimits(ByVal PatientNo As String, Optional ByVal DoctorCode As String = "", Optional ByVal FrmDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing) As DataTable
        Dim settings As New AppSettings
        Dim sqlCommand As OleDbCommand
        Dim sqlConnection As New OleDbConnection
        sqlCommand = New OleDbCommand
        Dim dtEvent As New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = settings.GetClinicalUser()
            sqlConnection.ConnectionString = settings.GetConnectionString()
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            sSql = "  Select A.OPN_KEY, A.VSC_SLNO VisitSlNo, A.PT_NO PatientNo, A.DO_CODE DoCode, A.VSD_DATE VisitDate,A.US_CODE UserCode,A.ENT_DATE EntryDate,initcap(B.DOC_NAME) Doctor,initcap(C.SPC_DESC) Speciality,A.OPC_DISPOSAL,MHC_DESC,nvl(E.SAC_ALIAS,'Dr') as SalutAlieas,A.opc_mhcode from  "
            sSql = sSql & " " & sClinicalUser & "oppatientconsult A,Doctor B,Speciality C,MULTIHOSPITAL D,salutation E where   "
            sSql = sSql & "A.do_code=B.DO_CODE and B.SP_CODE=C.SP_CODE and B.SA_CODE=E.SA_CODE(+) and "
            sSql = sSql & "A.opc_mhcode=D.mh_code and "
            sSql = sSql & "A.PT_NO='" & Replace(PatientNo, "'", "''") & "' "
            ' An omitted Date parameter is DateTime.MinValue, which equals Nothing, so that bound
            ' is left out.
            If FrmDate <> Nothing Then
                ' Both sides are cut to whole days: trunc removes the time from the column, and
                ' the format drops the time of the parameter. A ToDate at 18:30 therefore still
                ' includes every visit on that day. The invariant culture keeps the text in the
                ' dd/MM/yyyy form that to_date parses.
                sSql = sSql & "       AND trunc(A.VSD_DATE)>=to_date('" & FrmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If
            If ToDate <> Nothing Then
                sSql = sSql & "       AND trunc(A.VSD_DATE)<=to_date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If
            sSql = sSql & "order by A.VSD_DATE desc,opn_key Desc "
            sqlCommand.CommandText = sSql
            Using myReader As System.Data.OleDb.OleDbDataReader = sqlCommand.ExecuteReader()
                dtEvent.Load(myReader)
            End Using
            sqlConnection.Close()
            Return dtEvent
        Catch ex As Exception
            settings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Decides whether a consultation can still be edited by comparing elapsed whole hours with the
    ''' doctor's DataBlockHours. The start time is taken from the first source that gives a
    ''' non-negative hour count: the approval date, then the consultation start (CONSULT_START_DATE,
    ''' else ENT_DATE), then the visit date. For example, 30 h 40 min elapsed gives floor(1.2778 ×
    ''' 24) = 30. That is allowed when DataBlockHours is 30 or more and refused when it is 24. Any
    ''' failure returns False.
    ''' </summary>
    Public Function IsEditable(ByVal VisitSlNo As String, ByVal PatientNo As String, ByVal DoctorCode As String) As Boolean
        Dim settings As New AppSettings
        Dim sqlConnection As New OleDbConnection
        Dim sqlCommand As OleDbCommand
        sqlCommand = New OleDbCommand
        Dim _opConsultDto As New OpConsultDto
        Dim _objSettings As New DoctorSettingsDto
        Dim _cSettings As New SettingsDAL
        ' -1 marks no hour count found yet. A start time in the future also gives a negative count
        ' and so falls through to the next source.
        Dim CurHour As Long = -1
        Dim sSql As String = ""

        Try
            ' A non-empty cvslno request value allows editing without any time check. A missing
            ' value is Nothing, which VB treats as equal to "", so the check goes on.
            If HttpContext.Current.Request("cvslno") <> "" Then
                Return True
            End If
            ' Doctor settings are loaded before any query. A failure here is caught and gives
            ' False.
            _objSettings = _cSettings.GetDoctorSettings(DoctorCode)
            sClinicalUser = settings.GetClinicalUser()
            sqlConnection.ConnectionString = settings.GetConnectionString()
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection

            'oppatientConsult Table has CONSULT_START_DATE and ENT_DATE fields.
            'If CONSULT_START_DATE is there then use it as Consulatation start time, else use ENT_DATE

            sSql = "Select floor((sysdate-APRVDDATE)*24) from " & sClinicalUser & "approvalrequest where  "
            sSql = sSql & " VSC_SLNO='" & Replace(VisitSlNo, "'", "''") & "' and  "
            sSql = sSql & "    PT_NO='" & Replace(PatientNo, "'", "''") & "' and  "
            sSql = sSql & "   DO_CODE='" & Replace(DoctorCode, "'", "''") & "' "

            sqlCommand.CommandText = sSql
            Using myReader As OleDbDataReader = sqlCommand.ExecuteReader()
                ' Only the first row is used. A NULL approval date makes CLng(DBNull) throw, which
                ' ends the method with False instead of trying the next source.
                If myReader.HasRows Then
                    myReader.Read()
                    CurHour = CLng(myReader.GetValue(0))
                End If
            End Using

            If CurHour < 0 Then
                sSql = " Select floor((sysdate-nvl(CONSULT_START_DATE,ENT_DATE))*24) from " & sClinicalUser & "oppatientconsult where  "
                sSql = sSql & "    VSC_SLNO='" & Replace(VisitSlNo, "'", "''") & "' and  "
                sSql = sSql & "    PT_NO='" & Replace(PatientNo, "'", "''") & "' and  "
                sSql = sSql & "   DO_CODE='" & Replace(DoctorCode, "'", "''") & "' "

                sqlCommand.CommandText = sSql
                Using myReader As OleDbDataReader = sqlCommand.ExecuteReader()
                    If myReader.HasRows Then
                        myReader.Read()
                        CurHour = CLng(myReader.GetValue(0))
                    End If
                End Using
            End If

            ' Last fallback: the visit date from the visit master, matched through the visit
            ' detail row for this patient and doctor.
            If CurHour < 0 Then
                sSql = " Select floor((sysdate-B.VSD_DATE)*24) from visitdetl A,visitmast B where A.VSC_SLNO=B.VSC_SLNO  and "
                sSql = sSql & "  A.VSC_SLNO='" & Replace(VisitSlNo, "'", "''") & "' and  "
                sSql = sSql & "    A.PT_NO='" & Replace(PatientNo, "'", "''") & "' and  "
                sSql = sSql & "   A.DO_CODE='" & Replace(DoctorCode, "'", "''") & "' "

                sqlCommand.CommandText = sSql
                Using myReader As OleDbDataReader = sqlCommand.ExecuteReader()
                    If myReader.HasRows Then
                        myReader.Read()
                        CurHour = CLng(myReader.GetValue(0))
                    End If
                End Using
            End If

            sqlConnection.Close()

            ' If none of the three sources gave a non-negative hour count, editing is refused.
            If CurHour < 0 Then Return False
            ' The limit is inclusive, so a count exactly equal to DataBlockHours is still
            ' editable.
            If _objSettings.DataBlockHours >= CurHour Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            settings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

End Class
