' Reads outpatient consultation details and a patient's admission numbers from the clinical
' database through OleDb. Each method opens its own connection from AppSettings, runs one query
' and maps the result into an OpConsultDto or a DataTable. Before querying, both methods assign
' the class-level sClinicalUser field, which this partial class shares with its other parts. On
' any exception each method logs the SQL text and the error through SaveTextToFile and returns
' Nothing, so callers must check for Nothing rather than catch.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class IPPrescriptionDAL

#Region "Declarations"
#End Region


#Region "FillConsultationDto"
    ''' <summary>
    ''' Chooses one filter by priority. A positive OpnKey wins. Otherwise a non-empty VisitSlNo
    ''' selects by visit, patient, doctor and session HoCode. Otherwise it takes the patient's
    ''' highest OPN_KEY with that doctor. For example, OpnKey=0, VisitSlNo="", PatientNo="P1" and
    ''' DoctorCode="D1" take the third branch. If no row matches, the returned DTO keeps its
    ''' constructor defaults. If several rows match, each row overwrites the previous one, so the
    ''' last row read wins.
    ''' </summary>
    Public Function FillConsultationDto(Optional ByVal OpnKey As Long = 0, Optional ByVal VisitSlNo As String = "", Optional ByVal PatientNo As String = "",
                            Optional ByVal DoctorCode As String = "") As OpConsultDto
        Dim oAppSetting As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim oOpConsultDto As New OpConsultDto
        Dim mrs As OleDbDataReader
        Dim cSql As String = ""
        Try
            ' The schema prefix is placed directly before oppatientconsult with no separator
            ' added, so its value must carry any separator itself. Only the consultation table
            ' gets the prefix.
            sClinicalUser = oAppSetting.GetClinicalUser

            oConnection.ConnectionString = oAppSetting.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection

            ' The reader below reads columns by ordinal 0 to 30, so this column order is a
            ' contract. Adding or removing a column shifts every later index. A.ALLERGIES appears
            ' twice: wrapped in NVL at index 7 and raw at index 29.
            cSql = " SELECT A.OPN_KEY, "
            cSql = cSql & "       NVL (B.VSC_SLNO, ' ') VSC_SLNO, "
            cSql = cSql & "       B.PT_NO, "          '2
            cSql = cSql & "       C.DO_CODE, "
            cSql = cSql & "       C.VSD_DATE, "
            cSql = cSql & "       NVL (A.US_CODE, ' ') US_CODE, "
            cSql = cSql & "       A.ENT_DATE, "
            cSql = cSql & "       NVL (A.ALLERGIES, '') ALLERGIES, "
            cSql = cSql & "       NVL (B.INS_SLNO, '') INS_SLNO, "
            cSql = cSql & "       A.CONSULT_START_DATE ConsultStartTime, "
            cSql = cSql & "       NVL (A.OTHERADV, '') OtherAdvice, "
            cSql = cSql & "       NVL (OPC_DIAGN, '') OPC_DIAGN, "
            cSql = cSql & "       NVL (SPECIAL_COMMENTS, '') SPECIAL_COMMENTS, "
            ' When OPC_COMPLAINT is null, the complaint falls back to the consultation's followup
            ' column.
            cSql = cSql & "       NVL (OPC_COMPLAINT, A.followup) OPC_COMPLAINT, "
            cSql = cSql & "       A.Opc_Outsideinv History_Complaint, "
            cSql = cSql & "       A.opc_Remarks GeneralExam, A.Localexam LocalExam,A.PASTHISTORY, A.OPC_DRCOMMENTS,A.opd_reviewdate,  "
            cSql = cSql & "       OTHER_REPORTS, PLAN_TREATMENT, opc_procedure, NursNotes, handout, ANAES_SURGERY,A.OPC_DISPOSAL,A.OPC_DISPOSALTIME,A.OPC_DISPOSALREMARKS,A.ALLERGIES, "
            cSql = cSql & " A.CURRMEDI as MedicationHistory"
            cSql = cSql & "  FROM " & sClinicalUser & "oppatientconsult A, visitmast B, visitdetl C "
            cSql = cSql & " WHERE   A.VSC_SLNO = B.VSC_SLNO "
            ' The text ends with "AND ", so every branch below must append at least one condition.
            cSql = cSql & "        AND B.VSC_SLNO=C.VSC_SLNO AND "
            ' OpnKey is a Long, so it is inlined as a number rather than added as a parameter.
            If OpnKey > 0 Then
                cSql = cSql & "    A.OPN_KEY=" & OpnKey & "  "

            ElseIf VisitSlNo <> "" Then
                ' OleDb binds "?" placeholders by position, not name, so parameters must be added
                ' in the order the placeholders appear in the text. Here that order is VisitSlNo,
                ' PatientNo, DoctorCode, HoCode.
                cSql = cSql & "    B.VSC_SLNO=?  AND  "
                oCommand.Parameters.AddWithValue("?", VisitSlNo)
                cSql = cSql & "    B.PT_NO=?   AND  "
                ' If(...,"") turns a Nothing passed by the caller into an empty string.
                oCommand.Parameters.AddWithValue("?", If(PatientNo, ""))
                cSql = cSql & "    C.DO_CODE=? "
                oCommand.Parameters.AddWithValue("?", If(DoctorCode, ""))
                cSql = cSql & "    AND A.OPC_MHCODE=C.MH_CODE "
                cSql = cSql & "    AND A.OPC_MHCODE=? "
                ' Reads HoCode from the ASP.NET session, so this branch needs HttpContext.Current
                ' and its session to exist, that is, it must run inside a web request.
                oCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
            Else
                cSql = cSql & "    B.PT_NO=?   AND  "
                oCommand.Parameters.AddWithValue("?", If(PatientNo, ""))
                cSql = cSql & "    C.DO_CODE=? "
                oCommand.Parameters.AddWithValue("?", If(DoctorCode, ""))
                cSql = cSql & "    AND A.OPC_MHCODE=C.MH_CODE "
                cSql = cSql & "    AND A.OPC_MHCODE=? "
                oCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
                ' This branch binds five parameters in order: PT_NO, DO_CODE, HoCode, PT_NO,
                ' DO_CODE. The subquery picks the largest OPN_KEY for the patient and doctor
                ' without the HoCode filter. If that consultation belongs to another HoCode, the
                ' outer query returns no row.
                cSql = cSql & " AND A.OPN_KEY=(SELECT MAX(OPN_KEY) FROM " & sClinicalUser & " OPPATIENTCONSULT WHERE PT_NO=? AND DO_CODE=?)"
                oCommand.Parameters.AddWithValue("?", If(PatientNo, ""))
                oCommand.Parameters.AddWithValue("?", If(DoctorCode, ""))
            End If

            oCommand.CommandText = cSql
            mrs = oCommand.ExecuteReader()

            Using mrs
                ' Each row rewrites the same DTO. With no rows the loop body never runs.
                Do While mrs.Read
                    'OpnKey
                    If mrs.IsDBNull(0) Then
                        oOpConsultDto.OpnKey = 0
                    Else
                        oOpConsultDto.OpnKey = CLng(mrs.GetValue(0))
                    End If
                    'Visit Serial Number
                    oOpConsultDto.VisitSlNo = mrs.GetString(1)
                    'Patient Number
                    oOpConsultDto.PatientNo = mrs.GetString(2)
                    'Doctor Code
                    oOpConsultDto.DoctorCode = mrs.GetString(3)
                    'Visit Date
                    oOpConsultDto.VisitDate = mrs.GetDateTime(4)
                    'User Code
                    If mrs.IsDBNull(5) Then
                        ' UserCode is assigned through the DTO base type.
                        DirectCast(oOpConsultDto, DTO).UserCode = ""
                    Else
                        DirectCast(oOpConsultDto, DTO).UserCode = mrs.GetString(5)
                    End If
                    'Entry Date
                    If Not mrs.IsDBNull(6) Then
                        oOpConsultDto.EntryDate = mrs.GetDateTime(6)
                    End If
                    'Allergies
                    If mrs.IsDBNull(7) Then
                        oOpConsultDto.FoodEnvironOtherAllergies = ""
                    Else
                        oOpConsultDto.FoodEnvironOtherAllergies = mrs.GetString(7)
                    End If
                    'Insurance Slno
                    If mrs.IsDBNull(8) Then
                        oOpConsultDto.InsuranceSlNo = ""
                    Else
                        oOpConsultDto.InsuranceSlNo = mrs.GetString(8)
                    End If
                    'Consultation Start Time
                    If Not mrs.IsDBNull(9) Then
                        oOpConsultDto.ConsultStartTime = mrs.GetDateTime(9)
                    End If
                    'Other Prescription Advice
                    If mrs.IsDBNull(10) Then
                        oOpConsultDto.OtherPrescriptionAdvices = ""
                    Else
                        oOpConsultDto.OtherPrescriptionAdvices = mrs.GetString(10)
                    End If
                    'Diagnosis
                    If mrs.IsDBNull(11) Then
                        oOpConsultDto.OtherDiagnosis = ""
                    Else
                        oOpConsultDto.OtherDiagnosis = mrs.GetString(11)
                    End If
                    'Special Comments
                    If mrs.IsDBNull(12) Then
                        oOpConsultDto.SpecialComments = ""
                    Else
                        oOpConsultDto.SpecialComments = mrs.GetString(12)
                    End If
                    ' The text columns from 13 to 18 follow the same rule as the earlier ones:
                    ' null becomes "", so these properties are always set when a row exists.
                    If mrs.IsDBNull(13) Then
                        oOpConsultDto.Complaints = ""
                    Else
                        oOpConsultDto.Complaints = mrs.GetString(13)
                    End If
                    If mrs.IsDBNull(14) Then
                        oOpConsultDto.HistoryOfComplaints = ""
                    Else
                        oOpConsultDto.HistoryOfComplaints = mrs.GetString(14)
                    End If
                    If mrs.IsDBNull(15) Then
                        oOpConsultDto.GeneralExam = ""
                    Else
                        oOpConsultDto.GeneralExam = mrs.GetString(15)
                    End If
                    If mrs.IsDBNull(16) Then
                        oOpConsultDto.LocalExam = ""
                    Else
                        oOpConsultDto.LocalExam = mrs.GetString(16)
                    End If
                    If mrs.IsDBNull(17) Then
                        oOpConsultDto.PastMedicalHistory = ""
                    Else
                        oOpConsultDto.PastMedicalHistory = mrs.GetString(17)
                    End If
                    If mrs.IsDBNull(18) Then
                        oOpConsultDto.DoctorsComment = ""
                    Else
                        oOpConsultDto.DoctorsComment = mrs.GetString(18)
                    End If
                    If Not mrs.IsDBNull(19) Then
                        oOpConsultDto.ReviewDate = mrs.GetDateTime(19)
                    End If
                    ' From column 20 on, a null leaves the property untouched rather than setting
                    ' "".
                    If Not mrs.IsDBNull(20) Then
                        oOpConsultDto.TreatmentSurgeryOtherReports = mrs.GetString(20)
                    End If
                    If Not mrs.IsDBNull(21) Then
                        oOpConsultDto.TreatmentSurgeryPlan = mrs.GetString(21)
                    End If
                    If Not mrs.IsDBNull(22) Then
                        oOpConsultDto.TreatmentSurgeryProcedure = mrs.GetString(22)
                    End If
                    If Not mrs.IsDBNull(23) Then
                        oOpConsultDto.TreatmentSurgeryObservationNotes = mrs.GetString(23)
                    End If
                    If Not mrs.IsDBNull(24) Then
                        oOpConsultDto.TreatmentSurgeryHandout = mrs.GetString(24)
                    End If
                    If Not mrs.IsDBNull(25) Then
                        oOpConsultDto.TreatmentSurgeryAnaesthesiaNotes = mrs.GetString(25)
                    End If
                    If Not mrs.IsDBNull(26) Then
                        ' Maps the one-letter code: "H" gives Home, "A" gives Admission, and any
                        ' other non-null value, such as "R" or "X", gives Referral. A null leaves
                        ' Disposal unset.
                        If mrs.GetString(26) = "H" Then
                            oOpConsultDto.Disposal = "Home"
                        ElseIf mrs.GetString(26) = "A" Then
                            oOpConsultDto.Disposal = "Admission"
                        Else
                            oOpConsultDto.Disposal = "Referral"
                        End If
                    End If
                    If Not mrs.IsDBNull(27) Then
                        oOpConsultDto.DisposalTime = mrs.GetString(27)
                    End If
                    If Not mrs.IsDBNull(28) Then
                        oOpConsultDto.DisposalRemarks = mrs.GetString(28)
                    End If
                    If Not mrs.IsDBNull(29) Then
                        ' This is the same ALLERGIES column as index 7, read raw, so OtherAllergy
                        ' receives the same text as FoodEnvironOtherAllergies except when it is
                        ' null.
                        oOpConsultDto.OtherAllergy = mrs.GetString(29)
                    End If
                    If Not mrs.IsDBNull(30) Then
                        oOpConsultDto.MedicationHistory = mrs.GetString(30)
                    End If



                Loop
            End Using
            ' The Finally block still disposes the command and connection after this, and on the
            ' error path too.
            oConnection.Close()
            Return oOpConsultDto
        Catch ex As Exception
            ' The query text is logged on its own first, then the message, method name and request
            ' URL. The second line also reads HttpContext.Current.Request, so logging assumes a
            ' live web request.
            oAppSetting.SaveTextToFile("Query for Testing:" & cSql.Trim(), Nothing, "", "")
            oAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a DataTable with a single ip_no column for the patient, newest admission first by
    ''' ipd_date. The table is empty when there are none. It returns Nothing on error. A Nothing
    ''' patient number is sent as "".
    ''' </summary>
    Public Function GetAllAdmissions(ByVal Patientno As String) As DataTable
        Dim oAppSetting As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim oOpConsultDto As New OpConsultDto
        Dim oDtAdmnos As New DataTable
        Dim cSql As String = ""
        Try
            sClinicalUser = oAppSetting.GetClinicalUser

            oConnection.ConnectionString = oAppSetting.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection

            cSql = "select ip_no  from ipadmiss where pt_no=? order by ipd_date desc"
            oCommand.Parameters.AddWithValue("?", If(Patientno, ""))

            oCommand.CommandText = cSql
            Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
                ' Load reads every row from the reader before the Using disposes it. The
                ' connection is released only by the Finally block.
                oDtAdmnos.Load(oDataReader)
            End Using
            Return oDtAdmnos
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Query for Testing:" & cSql.Trim(), Nothing, "", "")
            oAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
#End Region


End Class
