' Stores and reads clinical notes for one visit, doctor and patient in the ERENTRY table, together
' with the allergy and vital rows for each entry in ERALLERGYVITALS, through Oracle SQL sent over
' OleDb. Save is the only write path: inside one transaction it finds the entry for the visit,
' doctor and patient and either updates it and rebuilds its allergy rows, or locks the table,
' takes the next key and inserts a new entry. GetERData, GetAllergyDetails and GetPatientVisits
' read those rows back. GetClinicalOutLet and GetClinicalPharmacy look up single codes. Each
' method opens and disposes its own connection and takes the schema prefix from AppSettings.
' Failures are logged through SaveTextToFile rather than thrown.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Web
Imports System.Globalization
Public Class ERDataDAL

    ''' <summary>
    ''' Holds the SQL text being built. GetERData, GetAllergyDetails and Save overwrite it on every
    ''' call, while the last three methods declare a local ssql that hides this field.
    ''' </summary>
    Dim ssql As String = ""
    ''' <summary>
    ''' Filled from GetClinicalUser at the start of every method and placed directly before each
    ''' table name, so it decides which tables every query reaches.
    ''' </summary>
    Dim sClinicalUser As String = ""
    ''' <summary>
    ''' Returns ERENTRY rows, newest ERD_CREATEDATE first. The visit, doctor and patient filter
    ''' applies only when all three strings are non-empty, and a nonzero ERNSlno adds a filter on
    ''' the entry key. A Nothing string throws on .Length, and the Catch then returns Nothing.
    ''' </summary>
    Public Function GetERData(ByVal VisitSlno As String, ByVal PatNo As String, ByVal DoCode As String, Optional ByVal ERNSlno As Integer = 0) As DataTable
        Dim _AppSettings As New AppSettings
        Dim objCon As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim objDT As New DataTable
        Dim dr As OleDbDataReader
        Try
            objCon.ConnectionString = _AppSettings.GetConnectionString
            objCon.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()
            objCmd.Connection = objCon
            ssql = " SELECT * FROM " & sClinicalUser & " ERENTRY  WHERE "
            ' And evaluates all three tests, so one empty string drops the whole filter. OleDb
            ' binds ? placeholders by position, not by name, so the parameters are added in the
            ' same order as VSC_SLNO, DO_CODE, PT_NO in the text.
            If VisitSlno.Length > 0 And PatNo.Length > 0 And DoCode.Length > 0 Then
                ssql = ssql & " VSC_SLNO=? AND DO_CODE=? AND PT_NO=?"
                objCmd.Parameters.AddWithValue("VSC_SLNO", VisitSlno)
                objCmd.Parameters.AddWithValue("DO_CODE", DoCode)
                objCmd.Parameters.AddWithValue("PT_NO", PatNo)
            End If
            If ERNSlno <> 0 Then
                ' EndsWith tells whether a condition already follows WHERE. With the visit filter
                ' the text ends "PT_NO=?", so " AND" is added. Without it the key test follows
                ' WHERE directly.
                If Not ssql.EndsWith("WHERE ") Then ssql = ssql & " AND"
                ' The key is an Integer, so CStr yields only digits; for example 17 gives
                ' "ERN_ERSLNO=17".
                ssql = ssql & "  ERN_ERSLNO=" & CStr(ERNSlno) & ""
            End If
            ssql = ssql & " order by ERD_CREATEDATE DESC"
            objCmd.CommandText = ssql
            dr = objCmd.ExecuteReader
            Using dr
                objDT.Load(dr)
            End Using
            objCon.Close()
            Return objDT
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, rather than an empty table, is how a failed read reaches the caller.
            Return Nothing
        Finally
            ' Runs on both the success and the failure path, so the connection is released even
            ' when an error came before Close.
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every ERALLERGYVITALS row for one entry key, in no set order; this is the same key
    ''' that Save writes into each allergy row.
    ''' </summary>
    Public Function GetAllergyDetails(ByVal ERNSlno As Integer) As DataTable
        Dim _AppSettings As New AppSettings
        Dim objCon As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim objDT As New DataTable
        Dim dr As OleDbDataReader
        Try
            objCon.ConnectionString = _AppSettings.GetConnectionString
            objCon.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()
            objCmd.Connection = objCon
            ssql = " select * from " & sClinicalUser & " ERALLERGYVITALS where ERN_ERSLNO=" & CStr(ERNSlno) & ""
            objCmd.CommandText = ssql
            dr = objCmd.ExecuteReader
            Using dr
                objDT.Load(dr)
            End Using
            objCon.Close()
            Return objDT
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Saves one entry and its allergy rows on a single connection and transaction, so either every
    ''' statement commits or none does. Returns True after commit. On an exception it logs and falls
    ''' out of the function without a Return, which gives False.
    ''' </summary>
    Public Function Save(ByVal ERSoapDto As Core.ERSOAPDTO, ByVal _OpConsultDTO As OpConsultDto, Optional ByVal CallFrom As String = "") As Boolean
        Dim _AppSettings As New AppSettings
        Dim objCon As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim objTrans As OleDbTransaction
        Dim _OpConsultDTO_Temp As New OpConsultDto
        Dim _OpConsultDal As New OpConsultDAL
        Try
            objCon.ConnectionString = _AppSettings.GetConnectionString
            objCon.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()
            objCmd.Connection = objCon
            objTrans = objCon.BeginTransaction()
            objCmd.Transaction = objTrans
            Dim iERNSlno As Integer = 0
            With ERSoapDto
                ' Reads the consultation for the same visit, patient and doctor. Only the "WE"
                ' branch below uses the result.
                _OpConsultDTO_Temp = _OpConsultDal.GetOpConsultation(.VisitSlno, .PtNo, .DoCode, "N")
                ' When CallFrom is "WE" and no consultation was found (OpnKey 0), the passed
                ' consultation is saved on this same connection and transaction, so it commits or
                ' fails together with the entry. Otherwise the found one replaces it. Any other
                ' CallFrom keeps the caller's DTO. The OpnKey of whichever DTO remains goes into
                ' OPN_KEY on insert.
                If CallFrom = "WE" Then
                    If _OpConsultDTO_Temp.OpnKey = 0 Then
                        _OpConsultDTO = _OpConsultDal.Save(_OpConsultDTO, objCon, objTrans, "")
                    Else
                        _OpConsultDTO = _OpConsultDTO_Temp
                    End If
                End If
                ssql = " select ERN_ERSLNO from " & sClinicalUser & " ERENTRY where VSC_SLNO=? AND DO_CODE=?"
                ssql = ssql & " AND PT_NO=?"
                objCmd.Parameters.Clear()
                objCmd.Parameters.AddWithValue("VSC_SLNO", .VisitSlno & "")
                objCmd.Parameters.AddWithValue("DO_CODE", .DoCode & "")
                objCmd.Parameters.AddWithValue("PT_NO", .PtNo & "")
                objCmd.CommandText = ssql
                ' With no matching row ExecuteScalar returns Nothing, and CInt(Nothing) is 0, so a
                ' new visit takes the insert branch.
                iERNSlno = CInt(objCmd.ExecuteScalar)
                If iERNSlno > 0 Then

                    ' Only ERD_EDDATE moves on update; ERD_CREATEDATE keeps the value from the
                    ' insert. The date is written as dd/MM/yyyy text with the invariant culture,
                    ' so the server culture cannot change the digits, and to_date reads it back
                    ' with the same mask. For example, day 5 of month 3 becomes "05/03/" followed
                    ' by the year. The time of day is dropped.
                    ssql = " UPDATE " & sClinicalUser & " ERENTRY SET ERD_EDDATE= to_date('" & Date.Now.ToString("dd/MM/yyyy",
                                                                                                                 CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"

                    ssql = ssql & "ERC_TREATMENT=?,ERC_SYSTEICEXAM=?,ERC_PROGRESSNOTES=?,"
                    ssql = ssql & "ERC_PRESILLINGNESS=?,ERC_PLAN=?,ERC_PASTHISTORY=?,"
                    ssql = ssql & "ERC_LOCALEXAM=?,ERC_IMPRESSION=?,ERC_CONSULTATION=?,"
                    ssql = ssql & "ERC_COMPLAINT=?,ERC_CNSLTREASON=?,ERC_ALLERGIC=?,"
                    ssql = ssql & " ERC_DOCCONSULTN=?,ERC_CONSLTNNOTES=? "
                    ssql = ssql & " WHERE ERN_ERSLNO=" & CStr(iERNSlno) & ""

                    ' Fourteen values are bound in the order of the fourteen placeholders above.
                    ' The entry key is placed in the text, not bound.
                    objCmd.Parameters.Clear()
                    objCmd.Parameters.AddWithValue("ERC_TREATMENT", .Treatment)
                    objCmd.Parameters.AddWithValue("ERC_SYSTEICEXAM", .Systemic)
                    objCmd.Parameters.AddWithValue("ERC_PROGRESSNOTES", .ProgressNotes)
                    objCmd.Parameters.AddWithValue("ERC_PRESILLINGNESS", .PresentIll)
                    objCmd.Parameters.AddWithValue("ERC_PLAN", .plan)
                    objCmd.Parameters.AddWithValue("ERC_PASTHISTORY", .PastHistory)
                    objCmd.Parameters.AddWithValue("ERC_LOCALEXAM", .LocalExm)
                    objCmd.Parameters.AddWithValue("ERC_IMPRESSION", .Impression)
                    objCmd.Parameters.AddWithValue("ERC_CONSULTATION", .Consultation)
                    objCmd.Parameters.AddWithValue("ERC_COMPLAINT", .Complaint)
                    objCmd.Parameters.AddWithValue("ERC_CNSLTREASON", .Reason)
                    objCmd.Parameters.AddWithValue("ERC_ALLERGIC", .IsAllergic)
                    objCmd.Parameters.AddWithValue("ERC_DOCCONSULTN", .DocConsultation)
                    objCmd.Parameters.AddWithValue("ERC_CONSLTNNOTES", .ConsultationNotes)
                    objCmd.CommandText = ssql
                    objCmd.ExecuteNonQuery()

                    ' Allergy rows are replaced wholesale: all rows for the entry are deleted,
                    ' then rebuilt from the list. Saving with IsAllergic other than "Y" leaves the
                    ' entry with no allergy rows.
                    ssql = " DELETE  from " & sClinicalUser & " ERALLERGYVITALS where ERN_ERSLNO=" & CStr(iERNSlno) & ""
                    objCmd.Parameters.Clear()
                    objCmd.CommandText = ssql
                    objCmd.ExecuteNonQuery()
                    If .IsAllergic = "Y" Then
                        If .lstAllergySymptoms.Count > 0 Then
                            For i As Integer = 0 To .lstAllergySymptoms.Count - 1
                                ' A symptom is kept here when either value is non-empty text, and
                                ' that text is stored as given. The insert branch instead needs a
                                ' nonzero number, so a Triage of "0" is stored on update but
                                ' skipped on a first save.
                                If .lstAllergySymptoms(i).byDoctor <> "" Or .lstAllergySymptoms(i).Triage <> "" Then
                                    ' The column list and the VALUES list grow together so that
                                    ' they stay aligned. Triage alone gives
                                    ' "(ERN_ERSLNO,ERC_DESC,ERN_TRIAGE) VALUES(key,?,?)". ERC_DESC
                                    ' is always present, and a missing description is bound as an
                                    ' empty string.
                                    ssql = " INSERT INTO " & sClinicalUser & "ERALLERGYVITALS (ERN_ERSLNO,ERC_DESC"
                                    If .lstAllergySymptoms(i).Triage <> "" Then
                                        ssql = ssql & ",ERN_TRIAGE"
                                    End If
                                    If .lstAllergySymptoms(i).byDoctor <> "" Then
                                        ssql = ssql & ",ERN_BYDOCTOR"
                                    End If
                                    ssql = ssql & ")"
                                    ssql = ssql & " VALUES(" & CStr(iERNSlno) & ",?"
                                    ' The command is reused for each row, so the parameters left
                                    ' over from the previous row must be removed first.
                                    objCmd.Parameters.Clear()
                                    objCmd.Parameters.AddWithValue("ERC_DESC", .lstAllergySymptoms(i).ERDescription & "")
                                    If .lstAllergySymptoms(i).Triage <> "" Then
                                        ssql = ssql & ",?"
                                        objCmd.Parameters.AddWithValue("ERN_TRIAGE", .lstAllergySymptoms(i).Triage)
                                    End If
                                    If .lstAllergySymptoms(i).byDoctor <> "" Then
                                        ssql = ssql & ",?"
                                        objCmd.Parameters.AddWithValue("ERN_BYDOCTOR", .lstAllergySymptoms(i).byDoctor)
                                    End If
                                    ssql = ssql & ")"
                                    objCmd.CommandText = ssql
                                    objCmd.ExecuteNonQuery()
                                End If
                            Next
                        End If
                    End If

                Else
                    ' The next key is the highest existing one plus 1, e.g. 41 gives 42. An empty
                    ' table gives 1.
                    ' The table is held until commit so that no other save reads the same highest key.
                    ssql = "LOCK TABLE " & sClinicalUser & " ERENTRY IN EXCLUSIVE MODE"
                    objCmd.Parameters.Clear()
                    objCmd.CommandText = ssql
                    objCmd.ExecuteNonQuery()
                    ssql = "SELECT NVL(MAX(ERN_ERSLNO),0)+1 ERSLNO   FROM " & sClinicalUser & " ERENTRY"
                    objCmd.Parameters.Clear()
                    objCmd.CommandText = ssql
                    iERNSlno = CInt(objCmd.ExecuteScalar)

                    ' OPN_KEY and the new ERN_ERSLNO are written into the text as numbers. The
                    ' other nineteen values are bound.
                    ssql = "INSERT INTO " & sClinicalUser & " ERENTRY (VSC_SLNO,PT_NO,DO_CODE ,OPN_KEY,ERN_ERSLNO,US_CODE,MH_CODE,"
                    ssql = ssql & "ERD_EDDATE,ERD_CREATEDATE,ERC_TREATMENT,ERC_SYSTEICEXAM,ERC_PROGRESSNOTES,ERC_PRESILLINGNESS,"
                    ssql = ssql & "ERC_PLAN,ERC_PASTHISTORY,ERC_LOCALEXAM,ERC_IMPRESSION,ERC_CONSULTATION,ERC_COMPLAINT,"
                    ssql = ssql & "ERC_CNSLTREASON,ERC_ALLERGIC,ERC_DOCCONSULTN,ERC_CONSLTNNOTES)"

                    ssql = ssql & " VALUES( ?, ?,?, " & CStr(_OpConsultDTO.OpnKey) & ","
                    ssql = ssql & " " & CStr(iERNSlno) & ",?,?,"

                    ' ERD_EDDATE and ERD_CREATEDATE both get today's date, so a new entry starts
                    ' with equal dates. GetERData orders by the creation date.
                    ssql = ssql & "  to_date('" & Date.Now.ToString("dd/MM/yyyy",
                                                                   CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    ssql = ssql & "  to_date('" & Date.Now.ToString("dd/MM/yyyy",
                                                                    CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"

                    ssql = ssql & "?,?,?,?,?,"
                    ssql = ssql & " ?,?,?,?,?,"
                    ssql = ssql & " ?,?,"
                    ssql = ssql & " ?,?"
                    ssql = ssql & ")"
                    ' These go in placeholder order: VSC_SLNO, PT_NO, DO_CODE, then US_CODE and
                    ' MH_CODE, then the fourteen note fields. This differs from the lookup's
                    ' VSC_SLNO, DO_CODE, PT_NO order because it follows the column list.
                    objCmd.Parameters.AddWithValue("VSC_SLNO", .VisitSlno & "")
                    objCmd.Parameters.AddWithValue("PT_NO", .PtNo & "")
                    objCmd.Parameters.AddWithValue("DO_CODE", .DoCode & "")
                    ' The user and hospital codes come from the web session. & "" turns a missing
                    ' session key into an empty string.
                    objCmd.Parameters.AddWithValue("US_CODE", HttpContext.Current.Session("USERCODE") & "")
                    objCmd.Parameters.AddWithValue("MH_CODE", HttpContext.Current.Session("HOCODE") & "")
                    objCmd.Parameters.AddWithValue("ERC_TREATMENT", .Treatment)
                    objCmd.Parameters.AddWithValue("ERC_SYSTEICEXAM", .Systemic)
                    objCmd.Parameters.AddWithValue("ERC_PROGRESSNOTES", .ProgressNotes)
                    objCmd.Parameters.AddWithValue("ERC_PRESILLINGNESS", .PresentIll)
                    objCmd.Parameters.AddWithValue("ERC_PLAN", .plan)
                    objCmd.Parameters.AddWithValue("ERC_PASTHISTORY", .PastHistory)
                    objCmd.Parameters.AddWithValue("ERC_LOCALEXAM", .LocalExm)
                    objCmd.Parameters.AddWithValue("ERC_IMPRESSION", .Impression)
                    objCmd.Parameters.AddWithValue("ERC_CONSULTATION", .Consultation)
                    objCmd.Parameters.AddWithValue("ERC_COMPLAINT", .Complaint)
                    objCmd.Parameters.AddWithValue("ERC_CNSLTREASON", .Reason)
                    objCmd.Parameters.AddWithValue("ERC_ALLERGIC", .IsAllergic)
                    objCmd.Parameters.AddWithValue("ERC_DOCCONSULTN", .DocConsultation)
                    objCmd.Parameters.AddWithValue("ERC_CONSLTNNOTES", .ConsultationNotes)
                    objCmd.CommandText = ssql
                    objCmd.ExecuteNonQuery()
                    If .IsAllergic = "Y" Then
                        If .lstAllergySymptoms.Count > 0 Then
                            For i As Integer = 0 To .lstAllergySymptoms.Count - 1
                                ' Val reads the leading number of the text. An empty or
                                ' non-numeric value gives 0 and the symptom is skipped; "37.5" is
                                ' kept. CDbl below converts the whole string, so text such as
                                ' "12abc" passes Val but throws there, which makes the entire save
                                ' fail.
                                If Val(.lstAllergySymptoms(i).byDoctor & "") <> 0 Or Val(.lstAllergySymptoms(i).Triage & "") <> 0 Then
                                    ssql = " INSERT INTO " & sClinicalUser & "ERALLERGYVITALS (ERN_ERSLNO,ERC_DESC"
                                    If Val(.lstAllergySymptoms(i).Triage & "") <> 0 Then
                                        ssql = ssql & ",ERN_TRIAGE"
                                    End If
                                    If Val(.lstAllergySymptoms(i).byDoctor & "") <> 0 Then
                                        ssql = ssql & ",ERN_BYDOCTOR"
                                    End If
                                    ssql = ssql & ")"
                                    ssql = ssql & " VALUES(" & CStr(iERNSlno) & ",?"
                                    objCmd.Parameters.Clear()
                                    objCmd.Parameters.AddWithValue("ERC_DESC", .lstAllergySymptoms(i).ERDescription & "")
                                    If Val(.lstAllergySymptoms(i).Triage & "") <> 0 Then
                                        ssql = ssql & ",?"
                                        objCmd.Parameters.AddWithValue("ERN_TRIAGE", CDbl(.lstAllergySymptoms(i).Triage))
                                    End If
                                    If Val(.lstAllergySymptoms(i).byDoctor & "") <> 0 Then
                                        ssql = ssql & ",?"
                                        objCmd.Parameters.AddWithValue("ERN_BYDOCTOR", CDbl(.lstAllergySymptoms(i).byDoctor))
                                    End If
                                    ssql = ssql & ")"
                                    objCmd.CommandText = ssql
                                    objCmd.ExecuteNonQuery()

                                End If
                            Next

                        End If
                    End If


                End If

            End With
            ' Commit comes only after every statement has run. Any exception before it skips the
            ' commit, and the Catch returns False.
            objTrans.Commit()
            objCon.Close()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the outlet code from clinicalparam for the hospital code held in the session. If
    ''' none is found, it falls back to the outlet whose description is 'CLINICAL'; that table has
    ''' no schema prefix. It returns an empty string when neither query finds a row, and Nothing
    ''' after a logged exception.
    ''' </summary>
    Public Function GetClinicalOutLet() As String
        Dim _AppSettings As New AppSettings
        Dim objCon As New OleDbConnection, objCmd As New OleDbCommand, ssql As String = "", isClinicalOutlet As String = ""
        Try
            objCon.ConnectionString = _AppSettings.GetConnectionString
            objCon.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()
            objCmd.Connection = objCon
            ssql = "select CPC_OUCODE from " & sClinicalUser & "clinicalparam where MH_CODE=?"
            objCmd.Parameters.AddWithValue("MH_CODE", HttpContext.Current.Session("HoCode") & "")
            objCmd.CommandText = ssql
            ' No row gives Nothing, which & "" turns into an empty string. This empty string is
            ' what triggers the fallback.
            isClinicalOutlet = objCmd.ExecuteScalar & ""
            If isClinicalOutlet = "" Then
                ssql = " select ou_code from outlet where ouc_desc='CLINICAL' "
                objCmd.Parameters.Clear()
                objCmd.CommandText = ssql
                isClinicalOutlet = objCmd.ExecuteScalar & ""
            End If
            Return isClinicalOutlet

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists a patient's visits as consultations plus ER entries that have no consultation key,
    ''' newest first. The doctor code controls which hidden doctors and hidden consultations are
    ''' still shown.
    ''' </summary>
    Public Function GetPatientVisits(ByVal PatientNo As String, ByVal DoCode As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim objCon As New OleDbConnection, objCmd As New OleDbCommand, objDT As New DataTable, dr As OleDbDataReader, ssql As String = ""
        Try
            sClinicalUser = _AppSettings.GetClinicalUser()
            objCon.ConnectionString = _AppSettings.GetConnectionString
            objCon.Open()
            objCmd.Connection = objCon

            ssql = "  Select A.OPN_KEY, A.VSC_SLNO VisitSlNo, A.PT_NO PatientNo, A.DO_CODE DoCode, A.VSD_DATE VisitDate,A.US_CODE UserCode,"
            ssql = ssql & " A.ENT_DATE EntryDate,initcap(B.DOC_NAME) Doctor,initcap(C.SPC_DESC) Speciality,A.OPC_DISPOSAL,MHC_DESC,nvl(E.SAC_ALIAS,'Dr') as SalutAlieas,A.opc_mhcode from  "
            ssql = ssql & " " & sClinicalUser & "oppatientconsult A,Doctor B,Speciality C,MULTIHOSPITAL D,salutation E where   "
            ' The (+) outer join keeps doctors with no salutation, and NVL then gives them 'Dr'.
            ssql = ssql & "A.do_code=B.DO_CODE and B.SP_CODE=C.SP_CODE and B.SA_CODE=E.SA_CODE(+) and "
            ssql = ssql & "A.opc_mhcode=D.mh_code and "
            ' Doctors listed in doctorHideSettings are left out unless they are the requesting
            ' doctor. Consultations flagged as hidden appear only to their own doctor.
            ssql = ssql & " A.do_code not in(select do_code from " & sClinicalUser & "doctorHideSettings where do_code<>? ) and "
            ssql = ssql & " (NVL(OPC_HIDDENCONSULTATION,'N')='N' or A.do_code=?) and "
            ssql = ssql & "A.PT_NO=?"
            ' UNION ALL matches columns by position, so the ER part supplies 0 for OPN_KEY and ''
            ' for OPC_DISPOSAL. The result takes its column names from the first SELECT, so
            ' MH_CODE appears under opc_mhcode.
            ssql = ssql & " UNION ALL "
            ssql = ssql & "   SELECT 0 OPN_KEY,"
            ssql = ssql & "  A.VSC_SLNO VisitSlNo,"
            ssql = ssql & "  A.PT_NO PatientNo,"
            ssql = ssql & "  A.DO_CODE DoCode,"
            ssql = ssql & "  A.ERD_CREATEDATE VisitDate,"
            ssql = ssql & "  A.US_CODE UserCode,"
            ssql = ssql & "  A.ERD_CREATEDATE EntryDate,"
            ssql = ssql & "  initcap(B.DOC_NAME) Doctor,"
            ssql = ssql & "  initcap(C.SPC_DESC) Speciality,"
            ssql = ssql & "                '' OPC_DISPOSAL,"
            ssql = ssql & "  MHC_DESC,"
            ssql = ssql & "  NVL(E.SAC_ALIAS,'Dr') AS SalutAlieas,"
            ssql = ssql & "     A.MH_CODE "
            ssql = ssql & "  FROM " & sClinicalUser & " erentry A,"
            ssql = ssql & "    Doctor B,"
            ssql = ssql & "    Speciality C,"
            ssql = ssql & "    MULTIHOSPITAL D,"
            ssql = ssql & "    salutation E"
            ssql = ssql & "  WHERE A.do_code = B.DO_CODE"
            ssql = ssql & "          AND B.SP_CODE      =C.SP_CODE"
            ssql = ssql & "          AND B.SA_CODE      =E.SA_CODE(+)"
            ssql = ssql & "          AND A.mh_code   =D.mh_code"
            ssql = ssql & "          AND A.PT_NO                         =?"
            ' Only entries with OPN_KEY 0 are listed, so an entry linked to a consultation is not
            ' shown a second time beside that consultation.
            ssql = ssql & "          and a.opn_key =0"
            ' This ORDER BY applies to the whole union and uses the alias VisitDate, which is
            ' ERD_CREATEDATE for ER rows.
            ssql = ssql & " order by VisitDate desc"

            ' Four values bound by position: the hide-list doctor, the hidden-flag doctor, the
            ' consultation patient, and the ER patient. Their names play no part in binding.
            objCmd.Parameters.AddWithValue("DO_CODE_HIDE", DoCode & "")
            objCmd.Parameters.AddWithValue("DO_CODE", DoCode & "")
            objCmd.Parameters.AddWithValue("PT_NO", PatientNo & "")
            objCmd.Parameters.AddWithValue("ER_PT_NO", PatientNo & "")
            objCmd.CommandText = ssql
            dr = objCmd.ExecuteReader
            Using dr
                objDT.Load(dr)
            End Using
            objCon.Close()
            Return objDT
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the pharmacy code set for a doctor in one hospital. It returns an empty string when
    ''' no row exists, and Nothing after a logged exception, because the Catch has no Return.
    ''' </summary>
    Public Function GetClinicalPharmacy(ByVal DoCode As String, ByVal mhcode As String) As String
        Dim _AppSettings As New AppSettings
        Dim objCon As New OleDbConnection, objCmd As New OleDbCommand, ssql As String = "", isClinicalPharmacy As String = ""
        Try
            objCon.ConnectionString = _AppSettings.GetConnectionString
            objCon.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            objCmd.Connection = objCon
            ssql = "select PH_CODE from " & sClinicalUser & "PHARMACYSETTINGS where DO_CODE=? and PHC_MHCODE=?"
            objCmd.Parameters.AddWithValue("DO_CODE", DoCode & "")
            objCmd.Parameters.AddWithValue("PHC_MHCODE", mhcode & "")
            objCmd.CommandText = ssql
            isClinicalPharmacy = objCmd.ExecuteScalar & ""
            Return isClinicalPharmacy

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
End Class
