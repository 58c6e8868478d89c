' Saves a batch of surgery requests to an Oracle database in one OleDb transaction, inserting new
' requests and rewriting existing ones along with their surgeon, anaesthetist, equipment and
' diagnosis detail rows. The batch gets one shared number, either generated by GEN_SUR_REQ_SLNO or
' taken from an existing entry's request number, and writes it to SR_SLNOUQ on each master row;
' each inserted request also gets its own SR_SLNO from the same function. Inpatient entries are
' first checked against the patient's status, and a listed discharge code stops the save and
' returns that code's description. When the assessment module is enabled, each request is also
' tied to a PATIENTASSESSMENT row and an ASS_SURGERY costing row through PAN_CODE. Every statement
' shares one command object, so placeholder parameters are cleared between statements, and an
' exception rolls back the open transaction, is logged and yields False.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class TheaterDAL

#Region "Public Methods"
    ''' <summary>
    ''' Returns True after committing the batch, False when a step throws, or a description String
    ''' when an inpatient's status blocks the save; with no declared return type the result is
    ''' Object, so callers must tell these apart. Entries with an empty ReqNo are inserted, entries
    ''' with a ReqNo update the existing request. Every statement built here runs on one connection
    ''' and one transaction, so nothing is committed unless the loop over the whole list finishes.
    ''' </summary>
    Public Function SaveSurgeryRequest(ByVal SurgeryRequestList As List(Of SurgeryRequestDto))
        ' Stays Nothing until BeginTransaction succeeds; the Catch block tests it so that a
        ' failure while opening the connection does not call Rollback on a missing transaction.
        Dim objTransaction As OleDb.OleDbTransaction
        Dim objAppSettings As New AppSettings
        Dim strQuery As String
        Dim strRequestNo As String
        ' Receives the affected-row count of the latest ExecuteNonQuery; only the non-inpatient
        ' master insert checks it, and throws when it is zero.
        Dim intInsertStatus As Integer
        ' The connection and command are created before the Try so that the Finally block can
        ' dispose them on whichever path the method leaves by.
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim strStatus As String = ""
        intInsertStatus = 0
        ' noOfclin and pStatus hold the text returned by the VALD_PTNO and FIND_PATIENTSTATUS
        ' database functions; both are compared with a single-space string, so a blank result has
        ' to come back as exactly one space to match.
        Dim noOfclin As String
        Dim pStatus As String
        ' Filled from GetClinicalUser and pasted directly in front of the clinicalparam table name
        ' in the organisation-unit lookups, so any separator it needs to name a schema must
        ' already be part of its value.
        Dim SysParam_clin As String = ""
        Try
            ' Opening the connection happens inside the Try, so a bad connection string or an
            ' unreachable server lands in the Catch and returns False.
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            SysParam_clin = objAppSettings.GetClinicalUser()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            ' One local transaction covers every statement of the batch, including the
            ' PATIENTASSESSMENT table lock, which Oracle keeps until this transaction commits or
            ' rolls back.
            objTransaction = objOleDbConnection.BeginTransaction()
            ' OleDb refuses to run a command on a connection that has a pending local transaction
            ' unless the command's Transaction points at it, so this assignment must come before
            ' the first Execute call.
            objOleDbCommand.Transaction = objTransaction
            Dim context As SurgeryRequestDto
            ' Takes the first distinct MultiHospitalCode in list order; it only feeds the
            ' batch-wide number query below, while the per-request numbers use each entry's own
            ' code and several lookups use the session's HoCode instead.
            Dim hoCode As String = SurgeryRequestList.Select(Function(c) c.MultiHospitalCode).Distinct.ElementAtOrDefault(0).ToString
            Dim existlist As New List(Of SurgeryRequestDto)
            ' Entries that already carry a request number, sorted by MultiHospitalCode descending;
            ' only its first element is used, to supply the shared SR_SLNOUQ value when the batch
            ' contains a saved request.
            existlist = SurgeryRequestList.Where(Function(c1) c1.ReqNo <> "").OrderByDescending(Function(c) c.MultiHospitalCode).Select(Function(c) c).ToList
            Dim newSurgeryRequest As New List(Of SurgeryRequestDto)
            ' Sorting by ReqNo descending puts entries with a request number ahead of those with
            ' an empty one, because an empty string sorts lowest: ReqNo values "", "A2", "A1" are
            ' processed as "A2", "A1", "". Updates therefore run before inserts inside the
            ' transaction.
            newSurgeryRequest = SurgeryRequestList.OrderByDescending(Function(c) c.ReqNo).Select(Function(c) c).ToList
            '------------------------------------------------------------------------
            'GET REQUEST NO
            '-----------------------------------------------------------------------
            strQuery = "SELECT GEN_SUR_REQ_SLNO(" & Date.Now.Year & ",'" & hoCode & "') FROM DUAL"
            ' The batch-wide number is built from the current year and the first entry's hospital
            ' code; it is written to SR_SLNOUQ on every master row inserted or updated below,
            ' tying the requests of one save together.
            objOleDbCommand.CommandText = strQuery
            Dim strRequestNo1 As Object
            strRequestNo1 = objOleDbCommand.ExecuteScalar
            ' When the batch holds a saved request, that request's ReqNo replaces the generated
            ' number, so new and edited entries in the same save all receive it as SR_SLNOUQ.
            If existlist.Count > 0 Then
                If existlist(0).ReqNo <> "" Then
                    strRequestNo1 = existlist(0).ReqNo
                End If
            End If
            '------------------------------------------------------------------------
            'INSERT SURGERY Request Details
            '-----------------------------------------------------------------------
            For Each context In newSurgeryRequest
                ' Reused for both positional parameters of each master insert or update.
                Dim objOleDbParameter As OleDbParameter
                '--------------------------------------------------------------------
                'CHECK recoverd or expired in case of insert in my connect
                '-------------------------------------------------------------------
                If context.ReqNo = "" Then
                    Dim Context1 As SurgeryRequestDto
                    Context1 = context
                    ' Only inpatients (PatType "I") go through the status and patient-number
                    ' checks; any other type is inserted by the Else branch further down, whose
                    ' insert also writes SRC_VSC_SLNOUNIQ.
                    If Context1.PatType = "I" Then
                        strQuery = "SELECT FIND_PATIENTSTATUS('" & EscapeSqlText(Context1.PatientNo) & "') FROM DUAL"
                        objOleDbCommand.CommandText = strQuery
                        ' The status text picks the path: a single space or "N" lets the insert
                        ' continue, one of the codes in the Select Case below ends the method with
                        ' its description, and any other value inserts nothing for this entry.
                        pStatus = objOleDbCommand.ExecuteScalar.ToString
                        If pStatus = " " Or pStatus = "N" Then
                            strQuery = "SELECT VALD_PTNO('" & EscapeSqlText(Context1.PatientNo) & "') FROM DUAL"
                            objOleDbCommand.CommandText = strQuery
                            ' A blank VALD_PTNO result (a single space) skips the master and
                            ' detail inserts for this entry without raising an error; any other
                            ' text lets them run.
                            noOfclin = objOleDbCommand.ExecuteScalar.ToString()
                            If noOfclin <> " " Then
                                ' The admission lookup is matched on the session's HoCode, not on
                                ' this entry's MultiHospitalCode.
                                strQuery = "SELECT FIND_ADMIT_IPNO('" & EscapeSqlText(Context1.PatientNo) & "','" & HttpContext.Current.Session("HoCode") & "') FROM DUAL"
                                objOleDbCommand.CommandText = strQuery
                                Dim strIPNo As String
                                strIPNo = objOleDbCommand.ExecuteScalar.ToString
                                Dim strYear As Integer
                                '------------------------------------------------------------------------
                                'GET REQUEST NO
                                '-----------------------------------------------------------------------
                                strYear = Date.Now.Year
                                ' Each inserted request gets its own SR_SLNO from GEN_SUR_REQ_SLNO
                                ' with the current year and the entry's hospital code; the same
                                ' value keys the resource and diagnosis rows and the later
                                ' PAN_CODE link, so it must exist before any of them are written.
                                strQuery = "SELECT GEN_SUR_REQ_SLNO(" & strYear & ",'" & EscapeSqlText(Context1.MultiHospitalCode) & "') FROM DUAL"
                                objOleDbCommand.CommandText = strQuery
                                strRequestNo = objOleDbCommand.ExecuteScalar.ToString
                                ' A blank OuCode is filled first from the clinical parameter row
                                ' of the session's hospital, then from the outlet described as
                                ' CLINICAL; the value assigned back to the DTO is what the insert
                                ' below uses.
                                If String.IsNullOrEmpty(Context1.OuCode.Trim) Then
                                    ' The table name is the clinical prefix followed by
                                    ' clinicalparam, and the row is chosen by the session HoCode
                                    ' rather than by this entry's MultiHospitalCode.
                                    strQuery = "select CPC_OUCODE from " + SysParam_clin + "clinicalparam where MH_CODE='" & System.Web.HttpContext.Current.Session("HoCode") & "'"
                                    objOleDbCommand.CommandText = strQuery
                                    ' Concatenating "" turns a missing result (Nothing) into an
                                    ' empty string, so the equality test that follows works
                                    ' without a separate null check.
                                    Context1.OuCode = objOleDbCommand.ExecuteScalar & ""
                                    If Context1.OuCode = "" Then
                                        strQuery = " select ou_code from outlet where ouc_desc='CLINICAL' "
                                        objOleDbCommand.CommandText = strQuery
                                        ' If several outlets carry the CLINICAL description,
                                        ' ExecuteScalar keeps the first column of the first row
                                        ' returned.
                                        Context1.OuCode = objOleDbCommand.ExecuteScalar & ""
                                    End If
                                End If
                                ' From here OuCode holds SQL text rather than a plain code: either
                                ' a scalar subquery that Oracle evaluates during the insert, or
                                ' the escaped code wrapped in quotes. That is why it is spliced
                                ' into the VALUES list without quotes of its own.
                                If Context1.OuCode = "" Then
                                    Context1.OuCode = "(Select ou_code from outlet where OUC_DESC='CLINICAL')"
                                Else
                                    Context1.OuCode = "'" + EscapeSqlText(Context1.OuCode) + "'"
                                End If
                                ' The column list and the VALUES list are matched purely by
                                ' position, so adding or removing a column means editing both in
                                ' the same order. SRC_REMARKS and SRC_SIGMEDICALPROB are bound
                                ' through ? placeholders instead of literals.
                                strQuery = "INSERT INTO  PATSURREQMAST("
                                strQuery = strQuery & "   SR_CODE,RQ_SURDATE,RQ_DOCODE,SRC_PRIORITY,AN_CODE,IP_NO,"
                                strQuery = strQuery & "   OU_CODE,SR_SLNO,RQ_DATE,US_CODE,SRC_TYPE,"
                                strQuery = strQuery & "   EDDATE,RQ_STATUS,SRC_REMARKS,MH_CODE,SR_SLNOUQ,PT_NO,SW_CODE,SRN_HOURS,SP_PTCODE,SRC_RESCHEDULE,"
                                strQuery = strQuery & "  SRC_MEDICAL,SRC_SURGICAL,SRC_OBS,SRC_OTHER,SRC_OTHERDETAILS,SRC_ACCOMODATIONTYPE,SRC_SITE,SRC_SIDE,"
                                strQuery = strQuery & "  SRC_ASSTREQUIRED,SRC_ISOLATIONROOM,SRC_PREANAESTHAPP,SRC_BLOODREQUIRED,SRN_BLOODREQUNITS,SRC_BLOODREQTYPE,"
                                strQuery = strQuery & "  SRC_BLOODINVESTIGATION,SRC_SIGMEDICALPROB ,SS_CODE,PRC_OTHERDIAG,PRN_PRIORITYSLNO,PRN_STOPMEDICINEDAYS,"
                                strQuery = strQuery & "  PRC_ANTICOAGMEDICATION,PRC_MEDICINES,PRC_SURGERYNAME,PRC_PRIMARY,PRC_PREOPINSTRUCT ) "
                                strQuery = strQuery & "   VALUES ('" & EscapeSqlText(Context1.SurgeryCode) & "',"
                                ' The pattern passed to GetDateString mirrors the Oracle mask
                                ' 'dd/MM/yyyy HH12:MI AM': with that pattern a time of 14:30 reads
                                ' 02:30 PM and is parsed back through the 12-hour field and the
                                ' meridian marker, which also accepts PM.
                                strQuery = strQuery & "To_DATE('" & New ClassDbFunctions().GetDateString(Context1.SurDate, "dd/MM/yyyy hh:mm tt") & "','dd/MM/yyyy HH12:MI AM'),'" & EscapeSqlText(Context1.ReqDocCode) & "',"
                                strQuery = strQuery & "'" & EscapeSqlText(Context1.SurPriority) & "',"


                                strQuery = strQuery & "   '" & EscapeSqlText(Context1.AnsTypeCode) & "',"
                                strQuery = strQuery & "'" & EscapeSqlText(Context1.IpNo) & "',"
                                strQuery = strQuery & Context1.OuCode & ","

                                ' SR_SLNO takes the per-request number; the batch-wide number goes
                                ' into SR_SLNOUQ a few values later.
                                strQuery = strQuery & "'" & strRequestNo & "',"
                                strQuery = strQuery & "SYSDATE,"
                                strQuery = strQuery & "'" & EscapeSqlText(Context1.UserCode) & "',"
                                strQuery = strQuery & "   '" & EscapeSqlText(Context1.SurTypeCode) & "', "
                                ' This segment fills EDDATE with an empty literal, which Oracle
                                ' stores as NULL, RQ_STATUS with "R", SRC_REMARKS with the first ?
                                ' placeholder, then MH_CODE, SR_SLNOUQ with the batch-wide number,
                                ' PT_NO and SW_CODE.
                                strQuery = strQuery & "   '" & "','" & "R',?,'" & EscapeSqlText(context.MultiHospitalCode) & "','" & EscapeSqlText(strRequestNo1) & "','" & EscapeSqlText(Context1.PatientNo) & "','" & EscapeSqlText(Context1.WoundLevel) & "',"

                                ' SurDuration goes into SRN_HOURS without quotes, so its text form
                                ' has to be a plain number for the statement to parse.
                                strQuery = strQuery & "" & Context1.SurDuration & ",'" & EscapeSqlText(Context1.SurPaymentType) & "','" & EscapeSqlText(Context1.SurReschedule) & "',"
                                strQuery = strQuery & "   '" & EscapeSqlText(Context1.SurMedical) & "','" & EscapeSqlText(Context1.SurSurgical) & "','" & EscapeSqlText(Context1.SurObs) & "','" & EscapeSqlText(Context1.SurOther) & "','" & EscapeSqlText(Context1.SurOtherDet) & "','" & EscapeSqlText(Context1.SurAccType) & "','" & EscapeSqlText(Context1.SurSite) & "','" & EscapeSqlText(Context1.SurSide) & "',"

                                strQuery = strQuery & " '" & EscapeSqlText(Context1.SurAssistReq) & "','" & EscapeSqlText(Context1.SurIsolationRoom) & "','" & EscapeSqlText(Context1.SurPreAnesApp) & "','" & EscapeSqlText(Context1.SurBloodReq) & "','" & EscapeSqlText(Context1.SurBloodReqUnits) & "',"

                                ' The second ? placeholder here is SRC_SIGMEDICALPROB, followed by
                                ' SS_CODE from SurPosition; PrioritySlno and, on the next line,
                                ' Prn_Stopmedicinedays are written unquoted as numbers.
                                strQuery = strQuery & "'" & EscapeSqlText(Context1.SurBloodReqType) & "','" & EscapeSqlText(Context1.SurBloodInvest) & "',?,'" & EscapeSqlText(Context1.SurPosition) & "','" & EscapeSqlText(Context1.OtherDiagnosis) & "'," & Context1.PrioritySlno & ","
                                strQuery = strQuery & "" & Context1.Prn_Stopmedicinedays & ",'" & EscapeSqlText(Context1.Prc_Anticoagmedication) & "','" & EscapeSqlText(Context1.Prc_Medicines) & "','" & EscapeSqlText(Context1.SurgeryFreeText) & "','" & EscapeSqlText(Context1.PrimarySurgery) & "','" & EscapeSqlText(Context1.PreOperativeInstruct) & "')"
                                objOleDbCommand.CommandText = strQuery
                                ' OleDb binds ? placeholders by position and ignores the empty
                                ' names, so Remarks must be added before SurSignificantMedProblems
                                ' to match their order in the SQL text.
                                objOleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                                objOleDbParameter.Value = Context1.Remarks
                                objOleDbCommand.Parameters.Add(objOleDbParameter)
                                objOleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                                objOleDbParameter.Value = Context1.SurSignificantMedProblems
                                objOleDbCommand.Parameters.Add(objOleDbParameter)
                                intInsertStatus = objOleDbCommand.ExecuteNonQuery
                                ' The same command object runs every later statement, so its
                                ' parameters are cleared here; a leftover parameter would be sent
                                ' along with the next SQL, which has no placeholders.
                                objOleDbCommand.Parameters.Clear()
                                '------------------------------------------------------------------------------------------------------------------
                                '------------------------Insert Resource------------------------------------------
                                strQuery = ""

                                ' Surgeons go into PATSURREQRESOURCEDETL under the new SR_SLNO,
                                ' with DO_CODE for the doctor, SRN_ORDER unquoted as a number and
                                ' SRC_RESOURCETYPE from DoctorType; an empty list writes no rows.
                                For Each resource In Context1.SurDoctorCode
                                    Dim resource1 As ResourceDetailDTO
                                    resource1 = resource
                                    strQuery = " INSERT INTO PATSURREQRESOURCEDETL (SR_SLNO, "
                                    strQuery = strQuery & "                                   SRC_TYPE, "
                                    strQuery = strQuery & "                                   DO_CODE, "
                                    strQuery = strQuery & "                                   SRN_ORDER, "
                                    strQuery = strQuery & "                                   US_CODE, "
                                    strQuery = strQuery & "                                   SRD_CREATEDDATE,SRC_RESOURCETYPE) "
                                    strQuery = strQuery & "     VALUES ('" & strRequestNo & "', "
                                    strQuery = strQuery & "             '" & resource1.DocType & "', "
                                    strQuery = strQuery & "             '" & resource1.DoCode & "', "
                                    strQuery = strQuery & "             " & resource1.Order & ", "
                                    strQuery = strQuery & "             '" & resource1.UserCode & "', "
                                    strQuery = strQuery & "             SYSDATE,'" & resource1.DoctorType & "') "
                                    objOleDbCommand.CommandText = strQuery
                                    intInsertStatus = objOleDbCommand.ExecuteNonQuery
                                Next
                                '------------------------Insert Resource------------------------------------------
                                strQuery = ""

                                ' Anaesthetists use the same table and column layout as the
                                ' surgeons; only the source list differs, so the two kinds are
                                ' told apart by the DocType and DoctorType values each DTO
                                ' carries.
                                For Each resource In Context1.AnaesDoctorCode
                                    Dim resource1 As ResourceDetailDTO
                                    resource1 = resource
                                    strQuery = " INSERT INTO PATSURREQRESOURCEDETL (SR_SLNO, "
                                    strQuery = strQuery & "                                   SRC_TYPE, "
                                    strQuery = strQuery & "                                   DO_CODE, "
                                    strQuery = strQuery & "                                   SRN_ORDER, "
                                    strQuery = strQuery & "                                   US_CODE, "
                                    strQuery = strQuery & "                                   SRD_CREATEDDATE,SRC_RESOURCETYPE) "
                                    strQuery = strQuery & "     VALUES ('" & strRequestNo & "', "
                                    strQuery = strQuery & "             '" & resource1.DocType & "', "
                                    strQuery = strQuery & "             '" & resource1.DoCode & "', "
                                    strQuery = strQuery & "             " & resource1.Order & ", "
                                    strQuery = strQuery & "             '" & resource1.UserCode & "', "
                                    strQuery = strQuery & "             SYSDATE,'" & resource1.DoctorType & "') "
                                    objOleDbCommand.CommandText = strQuery
                                    intInsertStatus = objOleDbCommand.ExecuteNonQuery
                                Next
                                '------------------------Insert EQUIPMENT------------------------------------------

                                For Each resource In Context1.EquipmentList
                                    ' Equipment rows share the resource table but fill EQ_CODE
                                    ' from EqCode and SRC_TYPE from EqType instead of the doctor
                                    ' columns, while SRC_RESOURCETYPE still comes from DoctorType.
                                    Dim resource1 As ResourceDetailDTO
                                    resource1 = resource
                                    strQuery = " INSERT INTO PATSURREQRESOURCEDETL (SR_SLNO, "
                                    strQuery = strQuery & "                                   SRC_TYPE, "
                                    strQuery = strQuery & "                                   EQ_CODE, "
                                    strQuery = strQuery & "                                   SRN_ORDER, "
                                    strQuery = strQuery & "                                   US_CODE, "
                                    strQuery = strQuery & "                                   SRD_CREATEDDATE,SRC_RESOURCETYPE) "
                                    strQuery = strQuery & "     VALUES ('" & strRequestNo & "', "
                                    strQuery = strQuery & "             '" & resource1.EqType & "', "
                                    strQuery = strQuery & "             '" & resource1.EqCode & "', "
                                    strQuery = strQuery & "             " & resource1.Order & ", "
                                    strQuery = strQuery & "             '" & resource1.UserCode & "', "
                                    strQuery = strQuery & "             SYSDATE,'" & resource1.DoctorType & "') "
                                    objOleDbCommand.CommandText = strQuery
                                    intInsertStatus = objOleDbCommand.ExecuteNonQuery
                                Next

                                '------------------------Insert Diagnosis------------------------------------------

                                For Each resource In Context1.SurDiagnosis
                                    ' Each diagnosis becomes a SURGDIAGNOSIS row under the new
                                    ' SR_SLNO; PT_NO and SR_CODE come from the diagnosis DTO
                                    ' itself rather than from the request, and ED_DATE is the
                                    ' database time.
                                    Dim resource1 As SurgeryDignosisDTO
                                    resource1 = resource
                                    strQuery = " INSERT INTO SURGDIAGNOSIS (SR_SLNO, "
                                    strQuery = strQuery & "                           PT_NO, "
                                    strQuery = strQuery & "                           SR_CODE, "
                                    strQuery = strQuery & "                           IC_CODE, "
                                    strQuery = strQuery & "                           US_CODE, "
                                    strQuery = strQuery & "                           ED_DATE, "
                                    strQuery = strQuery & "                           ICC_VERSION, "
                                    strQuery = strQuery & "                           SDN_REPORT, "
                                    strQuery = strQuery & "                           SDN_PRIMARY) "
                                    strQuery = strQuery & "     VALUES ('" & strRequestNo & "', "
                                    strQuery = strQuery & "             '" & resource1.Ptno & "', "
                                    strQuery = strQuery & "             '" & resource1.SrCode & "', "
                                    strQuery = strQuery & "             '" & resource1.ICCode & "', "
                                    strQuery = strQuery & "             '" & resource1.UserCode & "', "
                                    strQuery = strQuery & "             SYSDATE, "
                                    strQuery = strQuery & "             '" & resource1.ICCVersion & "', "
                                    strQuery = strQuery & "             '" & resource1.SdnReport & "', "
                                    strQuery = strQuery & "             '" & resource1.SdnPrimary & "') "
                                    objOleDbCommand.CommandText = strQuery
                                    intInsertStatus = objOleDbCommand.ExecuteNonQuery
                                Next

                            End If
                        Else

                            ' Reached when the status is neither blank nor "N": a matching code
                            ' ends the whole method with a description String instead of True or
                            ' False. This Return leaves without Commit, while the Finally block
                            ' still disposes the command and connection. An unmatched code falls
                            ' out of the Select and the method carries on.
                            Select Case pStatus
                                Case "R"
                                    Return "Recovered"
                                Case "E"
                                    Return "Expired"
                                Case "Q"
                                    Return "Discharge on Request"
                                Case "U"
                                    Return "Unchanged"
                                Case "D"
                                    Return "Diagnosis Only"
                                Case "A"
                                    Return "Absconded"
                                Case "T"
                                    Return "Autopsy"
                                Case "H"
                                    Return "Transfered To Other Hospital"
                                Case "O"
                                    Return "Others"
                            End Select
                        End If
                    Else

                        ' Non-inpatient requests are inserted without the status and
                        ' patient-number checks, with their own SR_SLNO generated from the entry's
                        ' hospital code as above.
                        Dim strYear As Integer
                        '------------------------------------------------------------------------
                        'GET REQUEST NO
                        '-----------------------------------------------------------------------
                        strYear = Date.Now.Year
                        strQuery = "SELECT GEN_SUR_REQ_SLNO(" & strYear & ",'" & EscapeSqlText(context.MultiHospitalCode) & "') FROM DUAL"
                        objOleDbCommand.CommandText = strQuery
                        strRequestNo = objOleDbCommand.ExecuteScalar.ToString


                        ' This branch tests OuCode without trimming and, when it is blank, tries
                        ' only the clinical parameter row; if that is empty too, the outlet lookup
                        ' is left to the subquery text instead of a separate query.
                        If Context1.OuCode = "" Then
                            strQuery = "select CPC_OUCODE from " + SysParam_clin + "clinicalparam where MH_CODE='" & System.Web.HttpContext.Current.Session("HoCode") & "'"
                            objOleDbCommand.CommandText = strQuery
                            Context1.OuCode = objOleDbCommand.ExecuteScalar & ""
                            If Context1.OuCode = "" Then
                                Context1.OuCode = "(Select ou_code from outlet where OUC_DESC='CLINICAL')"
                            Else
                                Context1.OuCode = "'" + Context1.OuCode + "'"
                            End If
                        Else
                            Context1.OuCode = "'" + EscapeSqlText(Context1.OuCode) + "'"
                        End If


                        strQuery = "INSERT INTO  PATSURREQMAST("
                        strQuery = strQuery & "   SR_CODE,RQ_SURDATE,RQ_DOCODE,SRC_PRIORITY,AN_CODE,IP_NO,"
                        strQuery = strQuery & "   OU_CODE,SR_SLNO,RQ_DATE,US_CODE,SRC_TYPE,"
                        strQuery = strQuery & "   EDDATE,RQ_STATUS,SRC_REMARKS,MH_CODE,SR_SLNOUQ,PT_NO,SW_CODE,SRN_HOURS,SP_PTCODE,SRC_RESCHEDULE,"
                        strQuery = strQuery & "  SRC_MEDICAL,SRC_SURGICAL,SRC_OBS,SRC_OTHER,SRC_OTHERDETAILS,SRC_ACCOMODATIONTYPE,SRC_SITE,SRC_SIDE,"
                        strQuery = strQuery & "  SRC_ASSTREQUIRED,SRC_ISOLATIONROOM,SRC_PREANAESTHAPP,SRC_BLOODREQUIRED,SRN_BLOODREQUNITS,SRC_BLOODREQTYPE,SRC_BLOODINVESTIGATION,"
                        ' Compared with the inpatient insert, this column list adds
                        ' SRC_VSC_SLNOUNIQ between SS_CODE and PRC_OTHERDIAG; the VALUES list adds
                        ' Vsc_Slno at the same position, keeping the two lists aligned.
                        strQuery = strQuery & "  SRC_SIGMEDICALPROB ,SS_CODE,SRC_VSC_SLNOUNIQ,PRC_OTHERDIAG,PRN_PRIORITYSLNO,PRN_STOPMEDICINEDAYS,"
                        strQuery = strQuery & "  PRC_ANTICOAGMEDICATION,PRC_MEDICINES,PRC_SURGERYNAME,PRC_PRIMARY,PRC_PREOPINSTRUCT ) "
                        strQuery = strQuery & "   VALUES ('" & EscapeSqlText(Context1.SurgeryCode) & "',"
                        ' Same date pattern and Oracle mask pairing as the inpatient insert.
                        strQuery = strQuery & "To_DATE('" & New ClassDbFunctions().GetDateString(Context1.SurDate, "dd/MM/yyyy hh:mm tt") & "','dd/MM/yyyy HH12:MI AM'),'" & EscapeSqlText(Context1.ReqDocCode) & "',"
                        strQuery = strQuery & "'" & EscapeSqlText(Context1.SurPriority) & "',"


                        strQuery = strQuery & "   '" & EscapeSqlText(Context1.AnsTypeCode) & "',"
                        strQuery = strQuery & "'" & EscapeSqlText(Context1.IpNo) & "',"
                        strQuery = strQuery & Context1.OuCode & ","
                        strQuery = strQuery & "'" & strRequestNo & "',"
                        strQuery = strQuery & "SYSDATE,"
                        strQuery = strQuery & "'" & EscapeSqlText(Context1.UserCode) & "',"
                        strQuery = strQuery & "   '" & EscapeSqlText(Context1.SurTypeCode) & "', "
                        ' Same sequence as the inpatient insert: empty EDDATE, status "R", the
                        ' remarks placeholder, then hospital code and the batch-wide SR_SLNOUQ.
                        strQuery = strQuery & "   '" & "','" & "R',?,'" & EscapeSqlText(context.MultiHospitalCode) & "','" & EscapeSqlText(strRequestNo1) & "','" & EscapeSqlText(Context1.PatientNo) & "','" & EscapeSqlText(Context1.WoundLevel) & "',"

                        strQuery = strQuery & "" & Context1.SurDuration & ",'" & EscapeSqlText(Context1.SurPaymentType) & "','" & EscapeSqlText(Context1.SurReschedule) & "',"
                        strQuery = strQuery & "   '" & EscapeSqlText(Context1.SurMedical) & "','" & EscapeSqlText(Context1.SurSurgical) & "','" & EscapeSqlText(Context1.SurObs) & "','" & EscapeSqlText(Context1.SurOther) & "','" & EscapeSqlText(Context1.SurOtherDet) & "','" & EscapeSqlText(Context1.SurAccType) & "','" & EscapeSqlText(Context1.SurSite) & "','" & EscapeSqlText(Context1.SurSide) & "',"

                        strQuery = strQuery & " '" & EscapeSqlText(Context1.SurAssistReq) & "','" & EscapeSqlText(Context1.SurIsolationRoom) & "','" & EscapeSqlText(Context1.SurPreAnesApp) & "','" & EscapeSqlText(Context1.SurBloodReq) & "','" & EscapeSqlText(Context1.SurBloodReqUnits) & "',"
                        strQuery = strQuery & " '" & EscapeSqlText(Context1.SurBloodReqType) & "','" & EscapeSqlText(Context1.SurBloodInvest) & "',?,'" & EscapeSqlText(Context1.SurPosition) & "','" & Context1.Vsc_Slno & "','" & EscapeSqlText(Context1.OtherDiagnosis) & "'," & Context1.PrioritySlno & ","
                        strQuery = strQuery & "" & Context1.Prn_Stopmedicinedays & ",'" & EscapeSqlText(Context1.Prc_Anticoagmedication) & "','" & EscapeSqlText(Context1.Prc_Medicines) & "','" & EscapeSqlText(Context1.SurgeryFreeText) & "','" & EscapeSqlText(Context1.PrimarySurgery) & "','" & EscapeSqlText(Context1.PreOperativeInstruct) & "')"
                        objOleDbCommand.CommandText = strQuery
                        ' Parameters are added in SQL order again: Remarks first, then
                        ' SurSignificantMedProblems.
                        objOleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                        objOleDbParameter.Value = Context1.Remarks
                        objOleDbCommand.Parameters.Add(objOleDbParameter)
                        objOleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                        objOleDbParameter.Value = Context1.SurSignificantMedProblems
                        objOleDbCommand.Parameters.Add(objOleDbParameter)
                        intInsertStatus = objOleDbCommand.ExecuteNonQuery
                        ' A zero row count here becomes an exception carrying the SQL text, which
                        ' sends control to the Catch block, rolls back the transaction and returns
                        ' False.
                        If intInsertStatus = 0 Then
                            Throw New System.Exception(" Error in sql Query: " + strQuery)
                        End If

                        objOleDbCommand.Parameters.Clear()
                        '------------------------------------------------------------------------------------------------------------------
                        '------------------------Insert Resource------------------------------------------
                        strQuery = ""

                        ' These detail loops repeat the inpatient ones: surgeons, anaesthetists
                        ' and equipment into PATSURREQRESOURCEDETL and diagnoses into
                        ' SURGDIAGNOSIS, keyed by this entry's new SR_SLNO.
                        For Each resource In Context1.SurDoctorCode
                            Dim resource1 As ResourceDetailDTO
                            resource1 = resource
                            strQuery = " INSERT INTO PATSURREQRESOURCEDETL (SR_SLNO, "
                            strQuery = strQuery & "                                   SRC_TYPE, "
                            strQuery = strQuery & "                                   DO_CODE, "
                            strQuery = strQuery & "                                   SRN_ORDER, "
                            strQuery = strQuery & "                                   US_CODE, "
                            strQuery = strQuery & "                                   SRD_CREATEDDATE,SRC_RESOURCETYPE) "
                            strQuery = strQuery & "     VALUES ('" & strRequestNo & "', "
                            strQuery = strQuery & "             '" & resource1.DocType & "', "
                            strQuery = strQuery & "             '" & resource1.DoCode & "', "
                            strQuery = strQuery & "             " & resource1.Order & ", "
                            strQuery = strQuery & "             '" & resource1.UserCode & "', "
                            strQuery = strQuery & "             SYSDATE,'" & resource1.DoctorType & "') "
                            objOleDbCommand.CommandText = strQuery
                            intInsertStatus = objOleDbCommand.ExecuteNonQuery
                        Next
                        '------------------------Insert Resource------------------------------------------
                        strQuery = ""

                        For Each resource In Context1.AnaesDoctorCode
                            Dim resource1 As ResourceDetailDTO
                            resource1 = resource
                            strQuery = " INSERT INTO PATSURREQRESOURCEDETL (SR_SLNO, "
                            strQuery = strQuery & "                                   SRC_TYPE, "
                            strQuery = strQuery & "                                   DO_CODE, "
                            strQuery = strQuery & "                                   SRN_ORDER, "
                            strQuery = strQuery & "                                   US_CODE, "
                            strQuery = strQuery & "                                   SRD_CREATEDDATE,SRC_RESOURCETYPE) "
                            strQuery = strQuery & "     VALUES ('" & strRequestNo & "', "
                            strQuery = strQuery & "             '" & resource1.DocType & "', "
                            strQuery = strQuery & "             '" & resource1.DoCode & "', "
                            strQuery = strQuery & "             " & resource1.Order & ", "
                            strQuery = strQuery & "             '" & resource1.UserCode & "', "
                            strQuery = strQuery & "             SYSDATE,'" & resource1.DoctorType & "') "
                            objOleDbCommand.CommandText = strQuery
                            intInsertStatus = objOleDbCommand.ExecuteNonQuery
                        Next
                        '------------------------Insert EQUIPMENT------------------------------------------

                        For Each resource In Context1.EquipmentList
                            Dim resource1 As ResourceDetailDTO
                            resource1 = resource
                            strQuery = " INSERT INTO PATSURREQRESOURCEDETL (SR_SLNO, "
                            strQuery = strQuery & "                                   SRC_TYPE, "
                            strQuery = strQuery & "                                   EQ_CODE, "
                            strQuery = strQuery & "                                   SRN_ORDER, "
                            strQuery = strQuery & "                                   US_CODE, "
                            strQuery = strQuery & "                                   SRD_CREATEDDATE,SRC_RESOURCETYPE) "
                            strQuery = strQuery & "     VALUES ('" & strRequestNo & "', "
                            strQuery = strQuery & "             '" & resource1.EqType & "', "
                            strQuery = strQuery & "             '" & resource1.EqCode & "', "
                            strQuery = strQuery & "             " & resource1.Order & ", "
                            strQuery = strQuery & "             '" & resource1.UserCode & "', "
                            strQuery = strQuery & "             SYSDATE,'" & resource1.DoctorType & "') "
                            objOleDbCommand.CommandText = strQuery
                            intInsertStatus = objOleDbCommand.ExecuteNonQuery
                        Next

                        '------------------------Insert Diagnosis------------------------------------------

                        For Each resource In Context1.SurDiagnosis
                            Dim resource1 As SurgeryDignosisDTO
                            resource1 = resource
                            strQuery = " INSERT INTO SURGDIAGNOSIS (SR_SLNO, "
                            strQuery = strQuery & "                           PT_NO, "
                            strQuery = strQuery & "                           SR_CODE, "
                            strQuery = strQuery & "                           IC_CODE, "
                            strQuery = strQuery & "                           US_CODE, "
                            strQuery = strQuery & "                           ED_DATE, "
                            strQuery = strQuery & "                           ICC_VERSION, "
                            strQuery = strQuery & "                           SDN_REPORT, "
                            strQuery = strQuery & "                           SDN_PRIMARY) "
                            strQuery = strQuery & "     VALUES ('" & strRequestNo & "', "
                            strQuery = strQuery & "             '" & resource1.Ptno & "', "
                            strQuery = strQuery & "             '" & resource1.SrCode & "', "
                            strQuery = strQuery & "             '" & resource1.ICCode & "', "
                            strQuery = strQuery & "             '" & resource1.UserCode & "', "
                            strQuery = strQuery & "             SYSDATE, "
                            strQuery = strQuery & "             '" & resource1.ICCVersion & "', "
                            strQuery = strQuery & "             '" & resource1.SdnReport & "', "
                            strQuery = strQuery & "             '" & resource1.SdnPrimary & "') "
                            objOleDbCommand.CommandText = strQuery
                            intInsertStatus = objOleDbCommand.ExecuteNonQuery
                        Next
                    End If


                    '********************** Assessment module saving starts here*************************
                    If GetAssessmentEnabled() = "Y" Then
                        '***************************************************************************************************
                        '------  Save the TimeLine Starts here ------------
                        '***************************************************************************************************
                        Dim PAN_CODE As Integer
                        ' This block runs for each new entry that reaches it when
                        ' GetAssessmentEnabled returns "Y", on the same transaction. The codes
                        ' start empty so that a missing admission or visit row writes empty
                        ' strings, which Oracle stores as NULL, instead of failing.
                        Dim sc_code As String
                        Dim ip_ins_slno As String
                        Dim rc_code As String
                        Dim rs_code As String
                        Dim strsql As String
                        PAN_CODE = 0
                        sc_code = ""
                        ip_ins_slno = ""
                        rc_code = ""
                        rs_code = ""
                        strsql = ""
                        '**************** Get the Max PAN_CODE from PATIENTASSESSMENT ***********************************
                        strsql = " LOCK TABLE PATIENTASSESSMENT IN EXCLUSIVE MODE "
                        ' Locks PATIENTASSESSMENT exclusively until this transaction commits or
                        ' rolls back, so no other session can insert a row between the MAX+1 read
                        ' below and the insert that uses it.
                        objOleDbCommand.CommandText = strsql
                        objOleDbCommand.ExecuteNonQuery()
                        strsql = " SELECT NVL(MAX(PAN_CODE) ,0)+1 AS LASTID FROM PATIENTASSESSMENT "
                        objOleDbCommand.CommandText = strsql
                        ' The next PAN_CODE is one above the current maximum, or 1 for an empty
                        ' table through NVL: a maximum of 41 yields 42.
                        PAN_CODE = objOleDbCommand.ExecuteScalar()
                        ' With an admission number, room category, admission reason, SC_CODE and
                        ' INS_SLNO come from the admission; otherwise SC_CODE and INS_SLNO come
                        ' from today's visit and the room and reason codes stay empty.
                        If Context1.IpNo.ToString().Length > 0 Then
                            Dim IP_dt As New DataTable
                            strQuery = "SELECT IPADMISS.RC_CODE,IPADMISS.RS_CODE,IPADMISS.SC_CODE,IPADMISS.INS_SLNO FROM IPADMISS WHERE IP_NO='" + Context1.IpNo + "'"
                            Dim IPadmiss_reader As OleDbDataReader
                            objOleDbCommand.CommandText = strQuery
                            ' The reader is loaded into a DataTable and disposed straight away
                            ' because the same connection and command run further statements,
                            ' which need the connection free of an open reader.
                            IPadmiss_reader = objOleDbCommand.ExecuteReader

                            Using IPadmiss_reader
                                IP_dt.Load(IPadmiss_reader)
                            End Using
                            ' Only the first returned row is used, and each DBNull column is
                            ' mapped to an empty string before assignment.
                            If IP_dt.Rows.Count > 0 And IP_dt IsNot Nothing Then
                                If IsDBNull(IP_dt.Rows(0)("SC_CODE")) Then
                                    sc_code = ""
                                Else
                                    sc_code = IP_dt.Rows(0)("SC_CODE")
                                End If
                                If IsDBNull(IP_dt.Rows(0)("INS_SLNO")) Then
                                    ip_ins_slno = ""
                                Else
                                    ip_ins_slno = IP_dt.Rows(0)("INS_SLNO")
                                End If
                                If IsDBNull(IP_dt.Rows(0)("RC_CODE")) Then
                                    rc_code = ""
                                Else
                                    rc_code = IP_dt.Rows(0)("RC_CODE")
                                End If
                                If IsDBNull(IP_dt.Rows(0)("RS_CODE")) Then
                                    rs_code = ""
                                Else
                                    rs_code = IP_dt.Rows(0)("RS_CODE")
                                End If
                            End If
                        Else
                            Dim VS_dt As New DataTable
                            strQuery = "  SELECT VISITKEY.VSC_SLNO,VISITKEY.INS_SLNO,VISITKEY.SC_CODE FROM VISITKEY WHERE VISITKEY.PT_NO='" & Context1.PatientNo & "' AND   "
                            ' The range runs from midnight today, through trunc(sysdate), to
                            ' 23:59:59 today, so only visits dated on the database's current day
                            ' match; the query is further limited to the session's HoCode.
                            strQuery += " VISITKEY.VSD_DATE between trunc(sysdate) and  to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
                            strQuery = strQuery & " and VISITKEY.VSC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "'"
                            Dim VS_reader As OleDbDataReader
                            objOleDbCommand.CommandText = strQuery
                            VS_reader = objOleDbCommand.ExecuteReader

                            Using VS_reader
                                VS_dt.Load(VS_reader)
                            End Using
                            ' Only SC_CODE and INS_SLNO are taken from the first visit row, so for
                            ' a visit PAC_ROOMCATCODE, PAC_ADMREASONCODE and the later ASS_SURGERY
                            ' RC_CODE receive empty values.
                            If VS_dt.Rows.Count > 0 And VS_dt IsNot Nothing Then
                                If IsDBNull(VS_dt.Rows(0)("SC_CODE")) Then
                                    sc_code = ""
                                Else
                                    sc_code = VS_dt.Rows(0)("SC_CODE")
                                End If
                                If IsDBNull(VS_dt.Rows(0)("INS_SLNO")) Then
                                    ip_ins_slno = ""
                                Else
                                    ip_ins_slno = VS_dt.Rows(0)("INS_SLNO")
                                End If

                            End If
                        End If

                        '*****************************************************************************************************
                        strsql = ""
                        '*********** Create a Row in PATIENTASSESSMENT table for the PAN_CODE *********************************************
                        strsql = " INSERT INTO PATIENTASSESSMENT ( "
                        ' Creates the assessment header: PAC_ASSREASONCODE is fixed to 'SR' and
                        ' PAC_ASSESSMENTPENDING to 'Y', the doctor is the requesting doctor, and
                        ' PAD_ASMTDATE is the surgery date without its time.
                        strsql += "   PAN_CODE, PT_NO, IP_NO,  "
                        strsql += "   PAD_ADDDATE, "
                        strsql += "PAC_DOCODE,"
                        strsql += "PAC_ASSREASONCODE, "
                        strsql += "   PAC_ADMREASONCODE,"
                        strsql += "   PAC_ASSESSMENTPENDING, "
                        strsql += " PAC_ROOMCATCODE,"
                        strsql += "   mh_code,SC_CODE,PAD_ASMTDATE,INS_SLNO)  "

                        strsql = strsql + "VALUES (" & PAN_CODE & ", "
                        strsql = strsql + " '" & Context1.PatientNo & "', "
                        strsql = strsql + " '" & Context1.IpNo & "', "
                        strsql += " SYSDATE, "
                        strsql = strsql + " '" & Context1.ReqDocCode & "', "
                        strsql += " 'SR', "
                        strsql = strsql + " '" & rs_code & "', "
                        strsql += " 'Y', "
                        strsql = strsql + " '" & rc_code & "', "
                        strsql = strsql + " '" & Context1.MultiHospitalCode.Trim() & "','" & sc_code.Trim() & "',"

                        If Context1.SurDate.ToString().Length > 0 Then
                            ' Formatting with the invariant culture keeps '/' as the separator
                            ' whatever the server culture is, so the 'dd/MM/yyyy' mask parses the
                            ' text; the time of day is dropped.
                            strsql += "  to_date('" + Context1.SurDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy'), "
                        Else
                            strsql += " NULL, "
                        End If

                        strsql = strsql + " '" & ip_ins_slno.Trim() & "') "

                        objOleDbCommand.CommandText = strsql
                        intInsertStatus = objOleDbCommand.ExecuteNonQuery()
                        '***********************Delete the Existing rows from the ASS_SURGERY table***********************
                        strsql = "Delete from  ASS_SURGERY where PAN_CODE=" & PAN_CODE & ""
                        ' Clears any costing rows already tied to this PAN_CODE so that the single
                        ' ASS_SURGERY row inserted below is the only one for the assessment.
                        objOleDbCommand.CommandText = strsql
                        objOleDbCommand.ExecuteNonQuery()
                        '********************************************************************************************
                        Dim AS_SLNO As Integer
                        Dim DO_CODE As String
                        AS_SLNO = 0
                        DO_CODE = ""
                        '**************** Get the Max AS_SLNO from ASS_SURGERY ***********************************
                        strsql = " SELECT NVL(MAX(AS_SLNO) ,0)+1 AS LASTID FROM ASS_SURGERY "
                        objOleDbCommand.CommandText = strsql
                        ' AS_SLNO is the current maximum plus one, or 1 when ASS_SURGERY is empty.
                        AS_SLNO = objOleDbCommand.ExecuteScalar()

                        '***************************************************************************************************
                        '------  Save the TimeLine Ends here ------------
                        '***************************************************************************************************
                        For Each resource In Context1.SurDoctorCode
                            ' Chooses the doctor for ASS_SURGERY: a surgeon typed "CHEIFSURG" wins
                            ' and stops the scan; otherwise the first assistant typed ASTSURG01,
                            ' 02 or 03 in list order is kept. For [ASTSURG02 D7, ASTSURG01 D3]
                            ' DO_CODE ends as D7, and adding a CHEIFSURG D1 anywhere makes it D1.
                            ' With no match DO_CODE stays empty.
                            Dim resource1 As ResourceDetailDTO
                            resource1 = resource
                            If resource1.DoctorType = "CHEIFSURG" Then
                                DO_CODE = resource1.DoCode
                                Exit For

                            ElseIf resource1.DoctorType = "ASTSURG01" Then
                                If DO_CODE = "" Then DO_CODE = resource1.DoCode

                            ElseIf resource1.DoctorType = "ASTSURG01" Then
                                If DO_CODE = "" Then DO_CODE = resource1.DoCode

                            ElseIf resource1.DoctorType = "ASTSURG02" Then
                                If DO_CODE = "" Then DO_CODE = resource1.DoCode

                            ElseIf resource1.DoctorType = "ASTSURG03" Then
                                If DO_CODE = "" Then DO_CODE = resource1.DoCode

                            End If
                        Next
                        strQuery = " SELECT MHC_DEFASSESSMENTROOMCATEGORY from MULTIHOSPITAL WHERE MH_CODE='" & HttpContext.Current.Session("HoCode") & "'  "
                        objOleDbCommand.CommandText = strQuery
                        Dim rc_code1 As Object
                        ' The hospital's default assessment room category is what prices the
                        ' surgery. When MULTIHOSPITAL has no row for the session HoCode,
                        ' ExecuteScalar returns Nothing and the ToString call a few statements
                        ' below throws, rolling back the batch.
                        rc_code1 = objOleDbCommand.ExecuteScalar()
                        Dim totalSurgeryAMt As Double = 0.0
                        Dim SurgeryDT As New DataTable
                        ' The surgery price and the theatre amount are both looked up with an
                        ' empty third argument; they are added together only when the surgery
                        ' lookup returns a row.
                        SurgeryDT = GetSurgeryAmt(Context1.SurgeryCode, rc_code1, "", HttpContext.Current.Session("HoCode"))

                        Dim ThreadTimeAMount As Double = 0
                        ThreadTimeAMount = GetThatreAmount(Context1.SurgeryCode.ToString(), rc_code1.ToString(), "")


                        If SurgeryDT.Rows.Count > 0 Then
                            ' Val reads the leading number of AMT and gives 0 for non-numeric
                            ' text, so an AMT of "1500" plus a theatre amount of 250 gives 1750.
                            ' With no surgery row the total stays 0 and the theatre amount is not
                            ' counted.
                            totalSurgeryAMt = Val(SurgeryDT.Rows(0)("AMT").ToString()) + ThreadTimeAMount
                        End If


                        '***************************************************************************************
                        '*************************** Insert Record into ASS_SURGERY ****************************

                        strsql = " INSERT INTO ASS_SURGERY (AS_SLNO, "
                        ' RC_CODE here is the admission's room category, empty for a visit, not
                        ' the hospital default used for pricing above; AS_EXPTDATE is the surgery
                        ' date without its time.
                        strsql = strsql + " PAN_CODE, "
                        strsql = strsql + " AS_EXPTDATE, "
                        strsql = strsql + " SR_CODE, "
                        strsql = strsql + " ANATHESIATYPE, "
                        strsql = strsql + " TOTALAMT,"
                        strsql = strsql + " RC_CODE,DO_CODE) "
                        strsql = strsql + " VALUES  (" & AS_SLNO & " "
                        strsql = strsql + " ," & PAN_CODE & " "

                        If Context1.SurDate.ToString().Length > 0 Then
                            strsql += " , to_date('" + Context1.SurDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy') "
                        Else
                            strsql += " NULL, "
                        End If
                        strsql = strsql + " , '" & Context1.SurgeryCode & "' "
                        strsql = strsql + " , '" & Context1.AnsTypeCode & "'"
                        strsql = strsql + " , " & totalSurgeryAMt & ""

                        strsql = strsql + " ,'" & rc_code & "','" & DO_CODE & "') "

                        objOleDbCommand.CommandText = strsql
                        objOleDbCommand.ExecuteNonQuery()
                        Dim strQuerysr As String
                        ' Links the request to its assessment by writing PAN_CODE onto the master
                        ' row with this entry's SR_SLNO; the update branch finds the assessment
                        ' again through this column.
                        strQuerysr = " UPDATE  PATSURREQMAST SET PATSURREQMAST.PAN_CODE=" + PAN_CODE.ToString() + " WHERE SR_SLNO='" + strRequestNo + "' "

                        objOleDbCommand.CommandText = strQuerysr
                        objOleDbCommand.ExecuteNonQuery()

                    End If


                Else

                    ' Saved requests are rewritten in place by SR_SLNO. Unlike the insert, OU_CODE
                    ' is written from the DTO as given with no clinical or outlet lookup, and
                    ' RQ_STATUS, RQ_DOCODE, MH_CODE and PT_NO are left as they are.
                    strQuery = "UPDATE  PATSURREQMAST SET "
                    strQuery = strQuery & " RQ_SURDATE=To_DATE('" & New ClassDbFunctions().GetDateString(context.SurDate, "dd/MM/yyyy hh:mm tt") & "','dd/MM/yyyy HH12:MI AM'),SRC_PRIORITY='" & EscapeSqlText(context.SurPriority) & "',"


                    strQuery = strQuery & " AN_CODE='" & EscapeSqlText(context.AnsTypeCode) & "',IP_NO='" & EscapeSqlText(context.IpNo) & "',OU_CODE='" & EscapeSqlText(context.OuCode) & "',"
                    strQuery = strQuery & " US_CODE='" & EscapeSqlText(context.UserCode) & "',SR_CODE='" & EscapeSqlText(context.SurgeryCode) & "',SRC_TYPE='" & EscapeSqlText(context.SurTypeCode) & "',"

                    ' SRC_REMARKS is the first ? and SRC_SIGMEDICALPROB, a few lines down, the
                    ' second; the parameters added below follow that order.
                    strQuery = strQuery & " SW_CODE = '" & EscapeSqlText(context.WoundLevel) & "',SRC_REMARKS=?, "
                    strQuery = strQuery & " SRN_HOURS = '" & EscapeSqlText(context.SurDuration) & "',SP_PTCODE='" & EscapeSqlText(context.SurPaymentType) & "',SRC_RESCHEDULE='" & EscapeSqlText(context.SurReschedule) & "', "
                    strQuery = strQuery & " SRC_MEDICAL = '" & EscapeSqlText(context.SurMedical) & "',SRC_SURGICAL ='" & EscapeSqlText(context.SurSurgical) & "',SRC_OBS ='" & EscapeSqlText(context.SurObs) & "', "
                    strQuery = strQuery & " SRC_OTHER = '" & EscapeSqlText(context.SurOther) & "',SRC_OTHERDETAILS='" & EscapeSqlText(context.SurOtherDet) & "',SRC_ACCOMODATIONTYPE='" & EscapeSqlText(context.SurAccType) & "', "
                    strQuery = strQuery & " SRC_SITE = '" & EscapeSqlText(context.SurSite) & "',SRC_SIDE ='" & EscapeSqlText(context.SurSide) & "',SRC_ASSTREQUIRED='" & EscapeSqlText(context.SurAssistReq) & "', "
                    strQuery = strQuery & " SRC_ISOLATIONROOM = '" & EscapeSqlText(context.SurIsolationRoom) & "',SRC_PREANAESTHAPP='" & EscapeSqlText(context.SurPreAnesApp) & "',SRC_BLOODREQUIRED='" & EscapeSqlText(context.SurBloodReq) & "', "
                    strQuery = strQuery & " SRN_BLOODREQUNITS = '" & EscapeSqlText(context.SurBloodReqUnits) & "',SRC_BLOODREQTYPE='" & EscapeSqlText(context.SurBloodReqType) & "',SRC_BLOODINVESTIGATION='" & EscapeSqlText(context.SurBloodInvest) & "', "
                    strQuery = strQuery & " SRC_SIGMEDICALPROB  = ?,SS_CODE ='" & EscapeSqlText(context.SurPosition) & "',PRC_OTHERDIAG='" & EscapeSqlText(context.OtherDiagnosis) & "',PRN_PRIORITYSLNO=" & context.PrioritySlno & ", "
                    strQuery = strQuery & " PRN_STOPMEDICINEDAYS = " & context.Prn_Stopmedicinedays & ",PRC_ANTICOAGMEDICATION = '" & EscapeSqlText(context.Prc_Anticoagmedication) & "',"
                    ' SR_SLNOUQ is set to the batch-wide number, which in any batch holding a
                    ' saved request is the ReqNo of the first entry in existlist.
                    strQuery = strQuery & " PRC_MEDICINES = '" & EscapeSqlText(context.Prc_Medicines) & "',PRC_SURGERYNAME = '" & EscapeSqlText(context.SurgeryFreeText) & "',PRC_PRIMARY = '" & EscapeSqlText(context.PrimarySurgery) & "' ,SR_SLNOUQ = '" & EscapeSqlText(strRequestNo1) & "',"
                    strQuery = strQuery & " PRC_PREOPINSTRUCT = '" & EscapeSqlText(context.PreOperativeInstruct) & "' "

                    strQuery = strQuery & " WHERE SR_SLNO='" & EscapeSqlText(context.ReqNo) & "'"
                    objOleDbCommand.CommandText = strQuery
                    ' Clearing before adding keeps the shared command free of parameters from an
                    ' earlier statement, since the two added here must be the only ones and must
                    ' follow SQL order.
                    objOleDbCommand.Parameters.Clear()
                    objOleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                    objOleDbParameter.Value = context.Remarks
                    objOleDbCommand.Parameters.Add(objOleDbParameter)
                    objOleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                    objOleDbParameter.Value = context.SurSignificantMedProblems
                    objOleDbCommand.Parameters.Add(objOleDbParameter)

                    intInsertStatus = objOleDbCommand.ExecuteNonQuery
                    objOleDbCommand.Parameters.Clear()
                    '------------------------------------------------------------------------------------------------------------------------------
                    strQuery = "DELETE FROM PATSURREQRESOURCEDETL WHERE SR_SLNO='" & EscapeSqlText(context.ReqNo) & "'"
                    ' Detail rows are replaced rather than merged: all resource and diagnosis rows
                    ' for the request are deleted and rebuilt from the DTO lists, so an empty list
                    ' leaves the request with none of that kind.
                    objOleDbCommand.CommandText = strQuery
                    intInsertStatus = objOleDbCommand.ExecuteNonQuery
                    strQuery = "DELETE FROM SURGDIAGNOSIS WHERE SR_SLNO='" & EscapeSqlText(context.ReqNo) & "'"
                    objOleDbCommand.CommandText = strQuery
                    intInsertStatus = objOleDbCommand.ExecuteNonQuery
                    '------------------------Insert Resource------------------------------------------
                    strQuery = ""
                    ' The detail inserts below are keyed by strRequestNo, so it takes the existing
                    ' number here; the assessment link at the end uses it as well.
                    strRequestNo = context.ReqNo
                    ' Same surgeon, anaesthetist, equipment and diagnosis inserts as for new
                    ' requests, now keyed by the existing SR_SLNO.
                    For Each resource In context.SurDoctorCode
                        Dim resource1 As ResourceDetailDTO
                        resource1 = resource
                        strQuery = " INSERT INTO PATSURREQRESOURCEDETL (SR_SLNO, "
                        strQuery = strQuery & "                                   SRC_TYPE, "
                        strQuery = strQuery & "                                   DO_CODE, "
                        strQuery = strQuery & "                                   SRN_ORDER, "
                        strQuery = strQuery & "                                   US_CODE, "
                        strQuery = strQuery & "                                   SRD_CREATEDDATE,SRC_RESOURCETYPE) "
                        strQuery = strQuery & "     VALUES ('" & strRequestNo & "', "
                        strQuery = strQuery & "             '" & resource1.DocType & "', "
                        strQuery = strQuery & "             '" & resource1.DoCode & "', "
                        strQuery = strQuery & "             " & resource1.Order & ", "
                        strQuery = strQuery & "             '" & resource1.UserCode & "', "
                        strQuery = strQuery & "             SYSDATE,'" & resource1.DoctorType & "') "
                        objOleDbCommand.CommandText = strQuery
                        intInsertStatus = objOleDbCommand.ExecuteNonQuery
                    Next
                    '------------------------Insert Resource------------------------------------------
                    strQuery = ""

                    For Each resource In context.AnaesDoctorCode
                        Dim resource1 As ResourceDetailDTO
                        resource1 = resource
                        strQuery = " INSERT INTO PATSURREQRESOURCEDETL (SR_SLNO, "
                        strQuery = strQuery & "                                   SRC_TYPE, "
                        strQuery = strQuery & "                                   DO_CODE, "
                        strQuery = strQuery & "                                   SRN_ORDER, "
                        strQuery = strQuery & "                                   US_CODE, "
                        strQuery = strQuery & "                                   SRD_CREATEDDATE,SRC_RESOURCETYPE) "
                        strQuery = strQuery & "     VALUES ('" & strRequestNo & "', "
                        strQuery = strQuery & "             '" & resource1.DocType & "', "
                        strQuery = strQuery & "             '" & resource1.DoCode & "', "
                        strQuery = strQuery & "             " & resource1.Order & ", "
                        strQuery = strQuery & "             '" & resource1.UserCode & "', "
                        strQuery = strQuery & "             SYSDATE,'" & resource1.DoctorType & "') "
                        objOleDbCommand.CommandText = strQuery
                        intInsertStatus = objOleDbCommand.ExecuteNonQuery
                    Next
                    '-------------------------Insert Resource-------------------------------

                    strQuery = ""
                    For Each resource In context.EquipmentList
                        Dim resource1 As ResourceDetailDTO
                        resource1 = resource
                        strQuery = " INSERT INTO PATSURREQRESOURCEDETL (SR_SLNO, "
                        strQuery = strQuery & "                                   SRC_TYPE, "
                        strQuery = strQuery & "                                   EQ_CODE, "
                        strQuery = strQuery & "                                   SRN_ORDER, "
                        strQuery = strQuery & "                                   US_CODE, "
                        strQuery = strQuery & "                                   SRD_CREATEDDATE,SRC_RESOURCETYPE) "
                        strQuery = strQuery & "     VALUES ('" & strRequestNo & "', "
                        strQuery = strQuery & "             '" & resource1.EqType & "', "
                        strQuery = strQuery & "             '" & resource1.EqCode & "', "
                        strQuery = strQuery & "             " & resource1.Order & ", "
                        strQuery = strQuery & "             '" & resource1.UserCode & "', "
                        strQuery = strQuery & "             SYSDATE,'" & resource1.DoctorType & "') "
                        objOleDbCommand.CommandText = strQuery
                        intInsertStatus = objOleDbCommand.ExecuteNonQuery
                    Next

                    '------------------------Insert Diagnosis------------------------------------------
                    strQuery = ""
                    For Each resource In context.SurDiagnosis
                        Dim resource1 As SurgeryDignosisDTO
                        resource1 = resource
                        strQuery = " INSERT INTO SURGDIAGNOSIS (SR_SLNO, "
                        strQuery = strQuery & "                           PT_NO, "
                        strQuery = strQuery & "                           SR_CODE, "
                        strQuery = strQuery & "                           IC_CODE, "
                        strQuery = strQuery & "                           US_CODE, "
                        strQuery = strQuery & "                           ED_DATE, "
                        strQuery = strQuery & "                           ICC_VERSION, "
                        strQuery = strQuery & "                           SDN_REPORT, "
                        strQuery = strQuery & "                           SDN_PRIMARY) "
                        strQuery = strQuery & "     VALUES ('" & strRequestNo & "', "
                        strQuery = strQuery & "             '" & resource1.Ptno & "', "
                        strQuery = strQuery & "             '" & resource1.SrCode & "', "
                        strQuery = strQuery & "             '" & resource1.ICCode & "', "
                        strQuery = strQuery & "             '" & resource1.UserCode & "', "
                        strQuery = strQuery & "             SYSDATE, "
                        strQuery = strQuery & "             '" & resource1.ICCVersion & "', "
                        strQuery = strQuery & "             '" & resource1.SdnReport & "', "
                        strQuery = strQuery & "             '" & resource1.SdnPrimary & "') "
                        objOleDbCommand.CommandText = strQuery
                        intInsertStatus = objOleDbCommand.ExecuteNonQuery
                    Next
                    '********************** Assessment module saving starts here*************************
                    If GetAssessmentEnabled() = "Y" Then
                        '***************************************************************************************************
                        '------  Save the TimeLine Starts here ------------
                        '***************************************************************************************************
                        Dim PAN_CODE As Integer
                        ' The update branch starts its assessment work with the same empty
                        ' defaults, but takes the PATIENTASSESSMENT lock only when it has to
                        ' create a new assessment.
                        Dim sc_code As String
                        Dim ip_ins_slno As String
                        Dim rc_code As String
                        Dim rs_code As String
                        Dim strsql As String
                        PAN_CODE = 0
                        sc_code = ""
                        ip_ins_slno = ""
                        rc_code = ""
                        rs_code = ""
                        strsql = ""
                        ' The admission or visit lookups match the new-request path, except that
                        ' the visit query below filters by patient and date only, with no hospital
                        ' condition.
                        If context.IpNo.ToString().Length > 0 Then
                            Dim IP_dt As New DataTable
                            strQuery = "SELECT IPADMISS.RC_CODE,IPADMISS.RS_CODE,IPADMISS.SC_CODE,IPADMISS.INS_SLNO FROM IPADMISS WHERE IP_NO='" + context.IpNo + "'"
                            Dim IPadmiss_reader As OleDbDataReader
                            objOleDbCommand.CommandText = strQuery
                            IPadmiss_reader = objOleDbCommand.ExecuteReader

                            Using IPadmiss_reader
                                IP_dt.Load(IPadmiss_reader)
                            End Using
                            If IP_dt.Rows.Count > 0 And IP_dt IsNot Nothing Then
                                If IsDBNull(IP_dt.Rows(0)("SC_CODE")) Then
                                    sc_code = ""
                                Else
                                    sc_code = IP_dt.Rows(0)("SC_CODE")
                                End If
                                If IsDBNull(IP_dt.Rows(0)("INS_SLNO")) Then
                                    ip_ins_slno = ""
                                Else
                                    ip_ins_slno = IP_dt.Rows(0)("INS_SLNO")
                                End If
                                If IsDBNull(IP_dt.Rows(0)("RC_CODE")) Then
                                    rc_code = ""
                                Else
                                    rc_code = IP_dt.Rows(0)("RC_CODE")
                                End If
                                If IsDBNull(IP_dt.Rows(0)("RS_CODE")) Then
                                    rs_code = ""
                                Else
                                    rs_code = IP_dt.Rows(0)("RS_CODE")
                                End If
                            End If
                        Else
                            Dim VS_dt As New DataTable
                            strQuery = "  SELECT VISITKEY.VSC_SLNO,VISITKEY.INS_SLNO,VISITKEY.SC_CODE FROM VISITKEY WHERE VISITKEY.PT_NO='" & context.PatientNo & "' AND   "
                            strQuery += " VISITKEY.VSD_DATE between trunc(sysdate) and  to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
                            Dim VS_reader As OleDbDataReader
                            objOleDbCommand.CommandText = strQuery
                            VS_reader = objOleDbCommand.ExecuteReader

                            Using VS_reader
                                VS_dt.Load(VS_reader)
                            End Using
                            If VS_dt.Rows.Count > 0 And VS_dt IsNot Nothing Then
                                If IsDBNull(VS_dt.Rows(0)("SC_CODE")) Then
                                    sc_code = ""
                                Else
                                    sc_code = VS_dt.Rows(0)("SC_CODE")
                                End If
                                If IsDBNull(VS_dt.Rows(0)("INS_SLNO")) Then
                                    ip_ins_slno = ""
                                Else
                                    ip_ins_slno = VS_dt.Rows(0)("INS_SLNO")
                                End If

                            End If
                        End If
                        ' Finds the assessment already linked to this request; the join drops a
                        ' master row whose PAN_CODE is NULL or points at no PATIENTASSESSMENT row.
                        strsql = " SELECT PATSURREQMAST.PAN_CODE "
                        strsql += "  FROM PATIENTASSESSMENT, PATSURREQMAST "
                        strsql += " WHERE PATIENTASSESSMENT.PAN_CODE = PATSURREQMAST.PAN_CODE "
                        strsql = strsql + " AND PATSURREQMAST.SR_SLNO='" & context.ReqNo & "' "
                        objOleDbCommand.CommandText = strsql
                        ' With no row ExecuteScalar returns Nothing, which converts to 0 for the
                        ' Integer, so an unlinked request takes the insert path below.
                        PAN_CODE = objOleDbCommand.ExecuteScalar()
                        ' Creating a fresh assessment uses the same exclusive lock and MAX+1
                        ' numbering as for new requests.
                        If PAN_CODE = 0 Then '' INSERT OTHER PARAMETERS IN PATIENTASSESSMENT TABLE
                            strsql = " LOCK TABLE PATIENTASSESSMENT IN EXCLUSIVE MODE "
                            objOleDbCommand.CommandText = strsql
                            objOleDbCommand.ExecuteNonQuery()
                            strsql = " SELECT NVL(MAX(PAN_CODE) ,0)+1 AS LASTID FROM PATIENTASSESSMENT "
                            objOleDbCommand.CommandText = strsql
                            PAN_CODE = objOleDbCommand.ExecuteScalar()
                            strsql = ""


                            strsql = " INSERT INTO PATIENTASSESSMENT ( "
                            strsql += "   PAN_CODE, PT_NO, IP_NO,  "
                            strsql += "   PAD_ADDDATE, "
                            strsql += "PAC_DOCODE,"
                            strsql += "PAC_ASSREASONCODE, "
                            strsql += "   PAC_ADMREASONCODE,"
                            strsql += "   PAC_ASSESSMENTPENDING, "
                            strsql += " PAC_ROOMCATCODE,"
                            strsql += "   mh_code,SC_CODE,PAD_ASMTDATE,INS_SLNO)  "

                            strsql = strsql + "VALUES (" & PAN_CODE & ", "
                            strsql = strsql + " '" & context.PatientNo & "', "
                            strsql = strsql + " '" & context.IpNo & "', "
                            strsql += " SYSDATE, "
                            strsql = strsql + " '" & context.ReqDocCode & "', "
                            strsql += " 'SR', "
                            strsql = strsql + " '" & rs_code & "', "
                            strsql += " 'Y', "
                            strsql = strsql + " '" & rc_code & "', "
                            strsql = strsql + " '" & context.MultiHospitalCode.Trim() & "','" & sc_code.Trim() & "',"

                            If context.SurDate.ToString().Length > 0 Then
                                strsql += "  to_date('" + context.SurDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy'), "
                            Else
                                strsql += " NULL, "
                            End If

                            strsql = strsql + " '" & ip_ins_slno.Trim() & "') "

                            objOleDbCommand.CommandText = strsql
                            intInsertStatus = objOleDbCommand.ExecuteNonQuery()
                        Else ' UPDATE THE EXISTING COLUMS IN PATINETASSESSMENT TABLE
                            ' An existing assessment is updated only where PAN_CODE, MH_CODE,
                            ' PT_NO and IP_NO all match the request. With an empty IpNo the
                            ' IP_NO='' test compares with NULL in Oracle and matches nothing, so
                            ' no row changes; PAD_ASMTDATE is written from the surgery date with
                            ' no NULL case.
                            strsql = "UPDATE PATIENTASSESSMENT SET "
                            strsql = strsql + " PAC_DOCODE='" & context.ReqDocCode & "', "
                            strsql = strsql + " PAC_ADMREASONCODE='" & rs_code & "', "
                            strsql = strsql + " PAC_ROOMCATCODE='" & rc_code & "', "
                            strsql = strsql + " SC_CODE='" & sc_code.Trim() & "',"
                            strsql = strsql + "PAD_ASMTDATE=to_date('" + context.SurDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy'),"
                            strsql = strsql + "INS_SLNO='" & ip_ins_slno.Trim() & "'"
                            strsql = strsql + " WHERE "
                            strsql = strsql + " PAN_CODE=" & PAN_CODE & " AND "
                            strsql = strsql + " MH_CODE='" + context.MultiHospitalCode + "' AND "
                            strsql = strsql + " PT_NO='" & context.PatientNo & "' AND IP_NO='" & context.IpNo & "'"
                            objOleDbCommand.CommandText = strsql
                            intInsertStatus = objOleDbCommand.ExecuteNonQuery()
                        End If

                        '********************************************************************************************************
                        '***********************Delete the Existing rows from the ASS_SURGERY table***********************
                        strsql = "Delete from  ASS_SURGERY where PAN_CODE=" & PAN_CODE & ""
                        ' For an edited request this delete removes the ASS_SURGERY row that may
                        ' already exist for its PAN_CODE, so the recalculated row replaces it.
                        objOleDbCommand.CommandText = strsql
                        objOleDbCommand.ExecuteNonQuery()
                        '********************************************************************************************
                        Dim AS_SLNO As Integer
                        Dim DO_CODE As String
                        AS_SLNO = 0
                        DO_CODE = ""
                        '**************** Get the Max AS_SLNO from ASS_SURGERY ***********************************
                        strsql = " SELECT NVL(MAX(AS_SLNO) ,0)+1 AS LASTID FROM ASS_SURGERY "
                        objOleDbCommand.CommandText = strsql
                        AS_SLNO = objOleDbCommand.ExecuteScalar()

                        '***************************************************************************************************
                        '------  Save the TimeLine Ends here ------------
                        '***************************************************************************************************
                        For Each resource In context.SurDoctorCode
                            ' Same doctor choice as for new requests: CHEIFSURG first, otherwise
                            ' the first ASTSURG01 to 03 in list order.
                            Dim resource1 As ResourceDetailDTO
                            resource1 = resource
                            If resource1.DoctorType = "CHEIFSURG" Then
                                DO_CODE = resource1.DoCode
                                Exit For

                            ElseIf resource1.DoctorType = "ASTSURG01" Then
                                If DO_CODE = "" Then DO_CODE = resource1.DoCode

                            ElseIf resource1.DoctorType = "ASTSURG01" Then
                                If DO_CODE = "" Then DO_CODE = resource1.DoCode

                            ElseIf resource1.DoctorType = "ASTSURG02" Then
                                If DO_CODE = "" Then DO_CODE = resource1.DoCode

                            ElseIf resource1.DoctorType = "ASTSURG03" Then
                                If DO_CODE = "" Then DO_CODE = resource1.DoCode

                            End If
                        Next
                        strQuery = " SELECT MHC_DEFASSESSMENTROOMCATEGORY from MULTIHOSPITAL WHERE MH_CODE='" & HttpContext.Current.Session("HoCode") & "'  "
                        objOleDbCommand.CommandText = strQuery
                        Dim rc_code1 As Object
                        ' Pricing repeats the new-request steps, with the same default room
                        ' category from the session hospital and the same exception when
                        ' MULTIHOSPITAL has no row for it.
                        rc_code1 = objOleDbCommand.ExecuteScalar()
                        Dim totalSurgeryAMt As Double = 0.0
                        Dim SurgeryDT As New DataTable
                        SurgeryDT = GetSurgeryAmt(context.SurgeryCode, rc_code1, "", HttpContext.Current.Session("HoCode"))

                        Dim ThreadTimeAMount As Double = 0
                        ThreadTimeAMount = GetThatreAmount(context.SurgeryCode.ToString(), rc_code1.ToString(), "")

                        If SurgeryDT.Rows.Count > 0 Then
                            totalSurgeryAMt = Val(SurgeryDT.Rows(0)("AMT").ToString()) + ThreadTimeAMount
                        End If

                        '***************************************************************************************
                        '*************************** Insert Record into ASS_SURGERY ****************************

                        strsql = " INSERT INTO ASS_SURGERY (AS_SLNO, "
                        strsql = strsql + " PAN_CODE, "
                        strsql = strsql + " AS_EXPTDATE, "
                        strsql = strsql + " SR_CODE, "
                        strsql = strsql + " ANATHESIATYPE, "
                        strsql = strsql + " TOTALAMT,"
                        strsql = strsql + " RC_CODE,DO_CODE) "
                        strsql = strsql + " VALUES  (" & AS_SLNO & " "
                        strsql = strsql + " ," & PAN_CODE & " "
                        If context.SurDate.ToString().Length > 0 Then
                            strsql += " , to_date('" + context.SurDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy') "
                        Else
                            strsql += " NULL, "
                        End If
                        strsql = strsql + " , '" & context.SurgeryCode & "' "
                        strsql = strsql + " , '" & context.AnsTypeCode & "'"
                        strsql = strsql + " , " & totalSurgeryAMt & " "

                        strsql = strsql + " ,'" & rc_code & "','" & DO_CODE & "') "

                        objOleDbCommand.CommandText = strsql
                        objOleDbCommand.ExecuteNonQuery()
                        Dim strQuerysr As String
                        ' Rewrites the link on the master row; for an existing assessment PAN_CODE
                        ' is unchanged, while for one created above this is what attaches it to
                        ' the request.
                        strQuerysr = " UPDATE  PATSURREQMAST SET PATSURREQMAST.PAN_CODE=" + PAN_CODE.ToString() + " WHERE SR_SLNO='" + strRequestNo + "' "

                        objOleDbCommand.CommandText = strQuerysr
                        objOleDbCommand.ExecuteNonQuery()

                    End If


                End If
            Next
            ' Commit runs only after the loop has finished every entry without an exception or a
            ' status return.
            objTransaction.Commit()
            objOleDbConnection.Close()
            Return True
        Catch exp As Exception
            ' Rollback undoes every statement run on this transaction, including those for entries
            ' processed before the failing one, and releases the PATIENTASSESSMENT lock.
            If objTransaction IsNot Nothing Then objTransaction.Rollback()
            ' The log text carries the declaring type, method name, exception message and the
            ' current request's RawUrl; it reads HttpContext.Current, as the session lookups do,
            ' so this method expects to run inside a web request.
            objAppSettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), exp, "", "")
            ' False tells the caller the batch was rolled back; the exception itself is not
            ' rethrown.
            Return False
        Finally
            ' Runs on every exit, including the status-description Return, so the command and
            ' connection are disposed even when neither Commit nor Rollback was called.
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
#End Region


End Class
