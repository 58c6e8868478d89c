' Writes the insurance side of patient billing to an Oracle database over OLE DB: patient policies
' with an optional top-up policy, pre-approval requests and their status changes, insurer answers
' on procedure and surgery requests, claim batch rows, reimbursement claims and collection
' receipts. The methods that reach the database open their own connection from AppSettings, load
' positional "?" statements into one command through OPBillDAL.OpBillSql, and dispose command and
' connection in Finally. Multi-step saves share one transaction on that command and roll it back
' when an exception reaches their Catch. Caught errors are logged through SaveTextToFile and
' returned as False, "" or Nothing instead of being rethrown. New keys come from MAX+1 queries run
' on the same command, and the session's HoCode and UserCode fill the hospital and user columns.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web

Partial Public Class InsuranceDAL

#Region "Patient policy"

    ''' <summary>
    ''' Adds the patient's policy to PATINSURANCE in one transaction and returns its INS_SLNO ("" after
    ''' a logged error). A top-up policy, when given, is added first and linked to the main one
    ''' through PTC_COPAYDED_INSSLNO, which the policy lists read as topupinsurance.
    ''' </summary>
    Public Function AddPolicyToPatients(ByVal _insuranceDto As InsuranceDto, Optional ByVal _topinsuranceDto As TopInsuranceDto = Nothing) As String
        ' The connection, command and transaction are declared before Try so that Finally can
        ' dispose them and Catch can roll back. The transaction stays Nothing until
        ' BeginTransaction succeeds, which is what the Rollback check in Catch tests.
        Dim appSettings As New AppSettings
        Dim connection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim transaction As OleDbTransaction = Nothing
        Try
            connection.ConnectionString = appSettings.GetConnectionString()
            connection.Open()
            cmd.Connection = connection
            ' Both inserts run on cmd under this one transaction, so a failure while adding the
            ' main policy also removes the top-up row added just before it.
            transaction = connection.BeginTransaction()
            cmd.Transaction = transaction
            Dim sTopUpSlno As String = ""
            ' Appending "" turns a Nothing code into text, so a top-up DTO without an insurer code
            ' is skipped like a missing DTO. The top-up goes in first because its new INS_SLNO has
            ' to exist before the main row can point at it.
            If _topinsuranceDto IsNot Nothing AndAlso (_topinsuranceDto.InsuranceCode & "") <> "" Then
                ' A top-up row itself points at no other policy, so an empty link is passed.
                sTopUpSlno = InsertPatPolicy(cmd, _topinsuranceDto, "")
                ' Written back so that the caller's top-up DTO carries the number it was saved
                ' under.
                _topinsuranceDto.InsuranceSerialNo = sTopUpSlno
            End If
            ' The main row stores sTopUpSlno in PTC_COPAYDED_INSSLNO; without a top-up the empty
            ' text from above is passed.
            _insuranceDto.InsuranceSerialNo = InsertPatPolicy(cmd, _insuranceDto, sTopUpSlno)
            transaction.Commit()
            connection.Close()
            ' Reached only after Commit. When any step fails, the caller gets "" from Catch
            ' instead, although the DTOs may already carry numbers assigned above.
            Return _insuranceDto.InsuranceSerialNo
        Catch ex As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            ' The log line names class and method through reflection and adds the request's
            ' RawUrl, so this path expects to run inside an HTTP request.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
    End Function

    ' Adds one PATINSURANCE row from an InsuranceDto or a TopInsuranceDto (the two share these
    ' member names, read late-bound) under the next INS_SLNO, and returns that number.
    Private Function InsertPatPolicy(ByVal cmd As OleDbCommand, ByVal p As Object, ByVal sTopUpSlno As String) As String
        ' The next number is one more than the highest INS_SLNO read as a number: with rows up to
        ' 41 it gives 42, and on an empty table NVL turns the missing MAX into 0, so the first
        ' policy gets 1. TO_NUMBER makes "10" rank above "9". The value is read on cmd, so it
        ' belongs to the caller's transaction.
        Dim sSlno As String = OPBillDAL.OpBillSql(cmd, "SELECT NVL(MAX(TO_NUMBER(INS_SLNO)),0)+1 FROM PATINSURANCE").ExecuteScalar() & ""
        ' The "?" markers are bound by position: the 36 values below must stay in column order,
        ' and EDDATE is filled by the database through SYSDATE. p is read late-bound, so a DTO
        ' lacking any of these members fails at run time and the caller's Catch rolls back.
        ' SchemeBasedOnTPA is stored as 'Y' or 'N', and both dates pass through InsDateValue, so
        ' an unset date becomes NULL.
        OPBillDAL.OpBillSql(cmd, "INSERT INTO PATINSURANCE (INS_SLNO, PT_NO, IN_CODE, TP_CODE, TPA_ID, PO_CODE, POC_TYPE, INS_POLICYNO, INC_MEMBERID, OR_CODE, VISIT_REASON, " &
               "IND_PFDATE, IND_PTO, OP_COPAYMENTPER, PH_COPAYMENTPER, OP_CONCOPAYMENTPER, OP_COPAYFORALL, OP_COPERBASEDON, IND_MAXLIMIT, OP_MAXCEILING, OPN_DEDUCTPER, " &
               "OPN_PRODEDUCTPER, OPN_PHDEDUCTPER, OP_DEDUCTAMT, OPN_PRODEDUCTAMT, OPN_PHDEDUCTAMT, IND_IPMAXLIMIT, IP_COPERBASEDON, IP_COPAYMENTPER, PHIP_COPAYMENTPER, " &
               "INC_SCHEMEBASEDON, INS_CARDFILENAME, INS_CARDPATH, PTC_COPAYDED_INSSLNO, PTC_MHCODE, US_CODE, EDDATE) " &
               "VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,SYSDATE)",
               sSlno, p.PatientNo, p.InsuranceCode, p.TPACode, p.TPAId, p.PolicyCode, p.PolicyType, p.PolicyNumber, p.InsuranceMemberID, p.OrganisationCode,
               p.Reason, InsDateValue(p.FromDate), InsDateValue(p.ToDate), p.OPCoPaymentPer, p.PHCoPaymentPer, p.OPConsultCoPaymentPer, p.OPCopayForAll,
               p.OPCoPerBasedOn, p.MaxLimit_OP, p.CopayCeiling_OP, p.OpDeductPer, p.OpDeductProcPer, p.OpDeductPhPer, p.OPDeductAmt, p.OpDeductProcAmount,
               p.OpDeductPhAmount, p.IpMaxLimit, p.IPCoPerBasedOn, p.IPCoPayProcPer, p.IPCoPayPHPer, If(CBool(p.SchemeBasedOnTPA), "Y", "N"), p.FtpCardFileName,
               p.FtpCardFilePath, sTopUpSlno, HttpContext.Current.Session("HoCode") & "", HttpContext.Current.Session("UserCode") & "").ExecuteNonQuery()
        Return sSlno
    End Function

#End Region

#Region "Pre-approval request"

    ''' <summary>
    ''' Adds a pre-approval request to INSPREREQMST, as GetInsurancePreRequest reads it, under the next
    ''' INSPRE_SLNO (put back in the DTO), as a fresh request (no extension) pending ('P') unless the
    ''' DTO brings a status.
    ''' </summary>
    Public Function SaveInsurencePreRequest(ByVal _insuranceDto As InsurancePreRequestMasterDto) As Boolean
        Dim obj_AppSettings As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Try
            conn.ConnectionString = obj_AppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            With _insuranceDto
                ' CLng keeps the serial as a Long in the DTO. As in InsertPatPolicy, NVL gives 1
                ' as the first number on an empty table.
                .InsurancePreReqSlNo = CLng(OPBillDAL.OpBillSql(cmd, "SELECT NVL(MAX(INSPRE_SLNO),0)+1 FROM INSPREREQMST").ExecuteScalar())
                ' A request without its own number is known by its serial number: serial 57 gives
                ' PRE_NO "57".
                If (.PreReqNo & "") = "" Then .PreReqNo = CStr(.InsurancePreReqSlNo)
                ' Only the first letter of Type goes into INSIPOP, so "IP" is stored as "I". An
                ' unset PreReqDate is taken as now, NVL(?,'P') makes a NULL status pending, and
                ' INSPRE_EXTSTATUS starts at the literal 'N'.
                OPBillDAL.OpBillSql(cmd, "INSERT INTO INSPREREQMST (INSPRE_SLNO, PRE_NO, INSIPOP, INSPRE_DATE, INS_SLNO, PT_NO, TP_CODE, IN_CODE, PO_CODE, PO_TYPE, INS_POLICYNO, BD_CODE, INSPRE_AMT, " &
                       "INSPRE_REQ_USER, INS_STAYDAY, INSPRE_REMARK, INS_REASON, INS_DOCODE, IP_NO, INSPRE_STATUS, INSPRE_EXTSTATUS, MH_CODE) " &
                       "VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,NVL(?,'P'),'N',?)",
                       .InsurancePreReqSlNo, .PreReqNo, Left(.Type & "", 1), If(.PreReqDate = Date.MinValue, Date.Now, .PreReqDate), .Ins_slno, .PatientNo, .TpaCode,
                       .InsuranceCode, .PolicyCode, .PolicyType, .PolicyNo, .BedCode, .PreReqAmount, .PreReqUser, .NoOfDays, .PreReqRemarks, .Reason, .DoctorCode,
                       .ip_no, .PreReqStatus, HttpContext.Current.Session("HoCode") & "")
            End With
            ' OpBillSql only loaded the insert into cmd inside the With block; this line runs it.
            ' CBool turns the affected-row count into True for one row and False for none.
            Return CBool(cmd.ExecuteNonQuery())
        Catch ex As Exception
            obj_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Changes pre-approval request InsurancePreReqSlNo by Flag: "Edit" its request details, "Extend"
    ''' its extension (INSPRE_EXTSTATUS 'E'), "Cancel" its cancellation, "Send" (status 'S'),
    ''' "Reject" (status 'R') or "Approve" (status 'A') with their remarks and files, and "Asked" /
    ''' "iAsked" and "Reply" / "iReply" its query and answer. sIpNo, when given, becomes its IP_NO.
    ''' </summary>
    Public Function UpdateInsurencePreRequest(ByVal _insuranceDto As InsurancePreRequestMasterDto, ByVal Flag As String, Optional ByVal sIpNo As String = "") As Boolean
        Dim obj_AppSettings As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        ' sSet and values are built in step: each "?" added to sSet gets its value appended in the
        ' same order, because OLE DB binds by position. The key is appended last so that it lines
        ' up with the WHERE marker.
        Dim sSet As String
        Dim values As New List(Of Object)
        Try
            conn.ConnectionString = obj_AppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            With _insuranceDto
                Select Case Flag
                    Case "Edit"
                        sSet = "INSPRE_AMT=?, INS_STAYDAY=?, INSPRE_REMARK=?, INS_REASON=?, INS_DOCODE=?, BD_CODE=?"
                        values.AddRange(New Object() {.PreReqAmount, .NoOfDays, .PreReqRemarks, .Reason, .DoctorCode, .BedCode})
                    Case "Extend"
                        ' An extension sends the request back to pending ('P') and stamps
                        ' INSPRE_EXTSTATUS 'E'. An unset ExtDate is taken as now.
                        sSet = "INSPRE_EXTSTATUS='E', INSPRE_STATUS='P', INSPRE_EXTAMT=?, INS_EXTSTAYDAY=?, INS_EXTDATE=?, INS_EXTREASON=?"
                        values.AddRange(New Object() {.ExtAmount, .ExtNoOfDays, If(.ExtDate = Date.MinValue, Date.Now, .ExtDate), .ExtRemarks})
                    Case "Cancel"
                        sSet = "INS_CANCEL='Y', CANCEL_DTE=SYSDATE, CANCEL_USER=?, CANCEL_REMARK=?"
                        ' An empty CancelUser falls back to the session's UserCode.
                        values.AddRange(New Object() {If(.CancelUser & "" <> "", .CancelUser, HttpContext.Current.Session("UserCode") & ""), .CancelRemarks})
                    Case "Send"
                        ' NVL keeps the stored send file when the bound path is NULL, so a resend
                        ' without a new file leaves the earlier one in place.
                        sSet = "INSPRE_STATUS='S', INC_SENDREMARK=?, INC_SENDFILEPATH=NVL(?,INC_SENDFILEPATH)"
                        values.AddRange(New Object() {.Ins_Send_Remarks, .Ins_SendFilePath})
                    Case "Reject"
                        sSet = "INSPRE_STATUS='R', INS_APPROV_REMARK=?"
                        values.Add(.ApproveRemarks)
                    Case "Approve"
                        ' The approval date falls back to now when unset. As with sending, NVL
                        ' keeps an earlier approval file when none is bound.
                        sSet = "INSPRE_STATUS='A', INS_APPROVDATE=?, INS_APPROVAMT=?, INS_APPOVENTED_USER=?, INSAPPROVCODE=?, INS_APPROV_REMARK=?, INC_APPROVFILEPATH=NVL(?,INC_APPROVFILEPATH)"
                        values.AddRange(New Object() {If(.ApprovedDate = Date.MinValue, Date.Now, .ApprovedDate), .ApprovedAmnt, .ApprovedUser, .ApproveCode, .ApproveRemarks, .Ins_ApprFilePath})
                    ' "Asked" and "iAsked" run the same update, and so do "Reply" and "iReply".
                    Case "Asked", "iAsked"
                        sSet = "INC_QUERYADD=?"
                        values.Add(.Ins_queryAsked)
                    Case "Reply", "iReply"
                        sSet = "INC_QUERYREPLID=?"
                        values.Add(.Ins_queryReplied)
                    Case Else
                        ' Any other flag throws before the database is touched; Catch logs it and
                        ' the method returns False.
                        Throw New Exception("Unknown flag " & Flag)
                End Select
                ' Every accepted flag also stamps the edit date and user; an empty EditUser falls
                ' back to the session's UserCode.
                sSet &= ", EDIT_DATE=SYSDATE, EDIT_USER=?"
                values.Add(If(.EditUser & "" <> "", .EditUser, HttpContext.Current.Session("UserCode") & ""))
                ' IP_NO is written only when sIpNo is given; otherwise the column is not in the
                ' statement and keeps its value.
                If sIpNo <> "" Then
                    sSet &= ", IP_NO=?"
                    values.Add(sIpNo)
                End If
                values.Add(.InsurancePreReqSlNo)
            End With
            ' Worked case: Flag "Reject" without sIpNo gives "UPDATE INSPREREQMST SET
            ' INSPRE_STATUS='R', INS_APPROV_REMARK=?, EDIT_DATE=SYSDATE, EDIT_USER=? WHERE
            ' INSPRE_SLNO=?" with the values {ApproveRemarks, user, InsurancePreReqSlNo}.
            OPBillDAL.OpBillSql(cmd, "UPDATE INSPREREQMST SET " & sSet & " WHERE INSPRE_SLNO=?", values.ToArray())
            ' True when the row exists and was updated; a serial number that matches no row
            ' updates nothing and gives False.
            Return CBool(cmd.ExecuteNonQuery())
        Catch ex As Exception
            obj_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Stores the send (Flag "Send") or approval file (any other flag) of pre-approval request
    ''' PreReqSlNo (the DTO's number when omitted) on its INSPREREQMST row, with ip_no as its IP_NO
    ''' when given.
    ''' </summary>
    Public Function updateSeperateInsuranceFile(ByVal _insuranceDto As InsurancePreRequestMasterDto, ByVal Flag As String, Optional ByVal ho_code As String = "", Optional ByVal PreReqSlNo As String = "", Optional ByVal ins_slno As String = "", Optional ByVal ip_no As String = "") As Boolean
        Dim obj_AppSettings As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Try
            conn.ConnectionString = obj_AppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            ' Flag picks the file column: "Send" writes INC_SENDFILEPATH and every other flag
            ' writes INC_APPROVFILEPATH. IP_NO and INS_SLNO go through NVL, so a NULL leaves the
            ' stored value. A non-empty PreReqSlNo takes precedence over the DTO's serial number
            ' as the key.
            OPBillDAL.OpBillSql(cmd, "UPDATE INSPREREQMST SET " & If(Flag = "Send", "INC_SENDFILEPATH", "INC_APPROVFILEPATH") & "=?, IP_NO=NVL(?,IP_NO), INS_SLNO=NVL(?,INS_SLNO) WHERE INSPRE_SLNO=?",
                   If(Flag = "Send", _insuranceDto.Ins_SendFilePath, _insuranceDto.Ins_ApprFilePath), ip_no, ins_slno,
                   If(PreReqSlNo <> "", PreReqSlNo, CStr(_insuranceDto.InsurancePreReqSlNo)))
            ' As in the other updates, CBool gives False when no row has that INSPRE_SLNO.
            Return CBool(cmd.ExecuteNonQuery())
        Catch ex As Exception
            obj_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets the admission's credit limit with the customer (IPCREDITLIMIT) to the approved amount,
    ''' adding the row when there is none, then records the approval on the policy and the
    ''' pre-approval request as UpdateIPPatInsurance does.
    ''' </summary>
    Public Function UpdateIPcreditLimit(ByVal ip_no As String, ByVal cu_code As String, ByVal ApprAmnt As String, ByVal _insuranceDto As InsurancePreRequestMasterDto, ByVal Flag As String, Optional ByVal ins_slno As String = "") As Boolean
        Dim obj_AppSettings As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Try
            conn.ConnectionString = obj_AppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            ' The row is updated first and inserted only when none matched IP_NO and CU_CODE, so
            ' repeated approvals overwrite the limit instead of adding rows. A first approval of
            ' 50000 inserts the row, and a later one of 65000 replaces CREDIT_LIMIT.
            If OPBillDAL.OpBillSql(cmd, "UPDATE IPCREDITLIMIT SET CREDIT_LIMIT=? WHERE IP_NO=? AND CU_CODE=?", ApprAmnt, ip_no, cu_code).ExecuteNonQuery() = 0 Then
                OPBillDAL.OpBillSql(cmd, "INSERT INTO IPCREDITLIMIT (IP_NO, CU_CODE, CREDIT_LIMIT, IN_CODE, MH_CODE) VALUES (?,?,?,?,?)",
                       ip_no, cu_code, ApprAmnt, _insuranceDto.InsuranceCode, HttpContext.Current.Session("HoCode") & "").ExecuteNonQuery()
            End If
            conn.Close()
        Catch ex As Exception
            obj_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failure here returns before the policy and pre-approval request are touched.
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
        ' Runs only after the limit was saved and its connection disposed. Its result becomes this
        ' method's result.
        Return UpdateIPPatInsurance(ApprAmnt, _insuranceDto, Flag, ins_slno)
    End Function

#End Region

#Region "Procedure and surgery requests"

    ''' <summary>
    ''' Records the insurer's answer on procedure request IncSlno in one transaction: each listed
    ''' procedure gets its mark (INS_MARK, e.g. 'Y' approved, 'R' rejected), remark and file on
    ''' INSPROCREQDETL and its approval code, date, expiry and doctor remark on the PATPROCDREQDET
    ''' line GetProcedureDetails_pro reads them from; a request left with no pending line is closed
    ''' ('Y') and keeps ApprFilepath. A Query then goes to the query log (SaveQueryLog) and, with a
    ''' SendFlag, the mail or SMS to the send list (AddingProcedureSendMailDetails).
    ''' </summary>
    Public Function ApproveProcedureRequest(ByVal IncSlno As String, ByVal ProcedureCodes As ArrayList, ByVal UserCode As String, ByVal sign As String, ByVal ApprovalCodes As ArrayList, ByVal Approvaldates As ArrayList, ByVal ArrExdate As ArrayList, ByVal Remarks As ArrayList, ByVal _DocRemarks As ArrayList, ByVal mode As ArrayList, ByVal HoCode As String, ByVal Flag As String, ByVal Query As String, ByVal DoCode As String, ByVal PtNo As String, ByVal AskTo As String, Optional ByVal ApprFilepath As String = "", Optional ByVal ClaimFilePath As String = "", Optional ByVal _Billtype As String = "OP", Optional ByVal _SendDetails As SendMailsSmsDetails = Nothing, Optional ByVal SendFlag As String = "", Optional ByVal ProcFile As String() = Nothing) As Boolean
        Dim appSettings As New AppSettings
        Dim connection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim transaction As OleDbTransaction = Nothing
        Try
            connection.ConnectionString = appSettings.GetConnectionString()
            connection.Open()
            cmd.Connection = connection
            transaction = connection.BeginTransaction()
            cmd.Transaction = transaction
            ' ProcedureCodes drives the loop, and each other list is read at the same index. A
            ' list that is missing or shorter yields an empty text or NULL for that procedure
            ' instead of an index error (InsListItem, InsListValue).
            For i As Integer = 0 To ProcedureCodes.Count - 1
                Dim sMode As String = InsListItem(mode, i)
                ' INS_MARK takes the mode as given. REMARKS and the per-procedure file use NVL, so
                ' a NULL keeps the stored value, and ProcFile is read only when it holds an entry
                ' at this index.
                OPBillDAL.OpBillSql(cmd, "UPDATE INSPROCREQDETL SET INS_MARK=?, MARK_USCODE=?, REMARKS=NVL(?,REMARKS), INC_FILEPATH=NVL(?,INC_FILEPATH) WHERE INC_SLNO=? AND PD_CODE=?",
                       sMode, UserCode, InsListItem(Remarks, i), If(ProcFile IsNot Nothing AndAlso i < ProcFile.Length, ProcFile(i), ""), IncSlno, ProcedureCodes(i)).ExecuteNonQuery()
                ' The PATPROCDREQDET lines are found through INSPROCREQDETL: the subquery gives
                ' the PR_SLNO, PD_CODE and PRN_ITEMSLNO of this procedure on request IncSlno.
                ' PAC_REJECT is 'Y' for mode 'R' and NULL for any other mode, so a line rejected
                ' earlier and approved now loses its reject mark. Date texts must be dd/MM/yyyy,
                ' as read by InsDateValue.
                OPBillDAL.OpBillSql(cmd, "UPDATE PATPROCDREQDET SET INS_APPROVALCODE=?, INS_APPDATE=?, PRD_APPEXPDATE=?, REMARKS=NVL(?,REMARKS), PAC_REJECT=? " &
                       "WHERE (PR_SLNO, PD_CODE, PRN_ITEMSLNO) IN (SELECT PR_SLNO, PD_CODE, PRN_ITEMSLNO FROM INSPROCREQDETL WHERE INC_SLNO=? AND PD_CODE=?)",
                       InsListItem(ApprovalCodes, i), InsDateValue(InsListValue(Approvaldates, i)), InsDateValue(InsListValue(ArrExdate, i)), InsListItem(_DocRemarks, i),
                       If(sMode = "R", CObj("Y"), DBNull.Value), IncSlno, ProcedureCodes(i)).ExecuteNonQuery()
            Next
            ' Closing runs after the loop, inside the same transaction, so the pending check sees
            ' every mark written by this call.
            InsCloseProcedureRequest(cmd, IncSlno, ApprFilepath)
            transaction.Commit()
            connection.Close()
        Catch ex As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
        ' The query log and the mail run after Commit and outside the transaction. They cannot
        ' undo the committed marks, and the True returned below reflects only the committed
        ' transaction.
        If Query <> "" Then SaveQueryLog(IncSlno, "R", Flag, Query, DoCode, PtNo, AskTo, ClaimFilePath, _Billtype)
        If SendFlag <> "" AndAlso _SendDetails IsNot Nothing Then AddingProcedureSendMailDetails(PtNo, UserCode, _SendDetails, SendFlag)
        Return True
    End Function

    ''' <summary>
    ''' Records an e-authorisation answer, one DTO per procedure line of the request: a line with a
    ''' denial code is rejected ('R') and keeps the code (INC_DENIALCODE), one without is approved
    ''' ('Y') with the approval code on its PATPROCDREQDET line. Requests left with no pending line
    ''' are closed ('Y'). One transaction; True or False.
    ''' </summary>
    Public Function ApproveProcedureRequest(ByVal IncProcApproveDtoList As List(Of InsProcApproveDto)) As Boolean
        Dim appSettings As New AppSettings
        Dim connection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim transaction As OleDbTransaction = Nothing
        Dim lstRequests As New List(Of String)
        Try
            connection.ConnectionString = appSettings.GetConnectionString()
            connection.Open()
            cmd.Connection = connection
            transaction = connection.BeginTransaction()
            cmd.Transaction = transaction
            For Each oDto As InsProcApproveDto In IncProcApproveDtoList
                ' A denial code that is only blanks counts as no denial once trimmed.
                Dim bDenied As Boolean = (oDto.DenialCode & "").Trim <> ""
                ' A line is marked 'R' when denied and 'Y' otherwise; an empty Remarks falls back
                ' to EauthComment.
                OPBillDAL.OpBillSql(cmd, "UPDATE INSPROCREQDETL SET INS_MARK=?, INC_DENIALCODE=?, REMARKS=NVL(?,REMARKS), MARK_USCODE=? WHERE INC_SLNO=? AND PD_CODE=? AND PRN_ITEMSLNO=?",
                       If(bDenied, "R", "Y"), oDto.DenialCode, If(oDto.Remarks & "" <> "", oDto.Remarks, oDto.EauthComment), HttpContext.Current.Session("UserCode") & "",
                       oDto.IncSlNo, oDto.PdCode, oDto.ItemSlno).ExecuteNonQuery()
                ' Unlike the list overload, this match includes PRN_ITEMSLNO, so each DTO touches
                ' exactly one item line even when a procedure code appears twice on a request.
                OPBillDAL.OpBillSql(cmd, "UPDATE PATPROCDREQDET SET INS_APPROVALCODE=?, INS_APPDATE=SYSDATE, PAC_REJECT=? " &
                       "WHERE (PR_SLNO, PD_CODE, PRN_ITEMSLNO) IN (SELECT PR_SLNO, PD_CODE, PRN_ITEMSLNO FROM INSPROCREQDETL WHERE INC_SLNO=? AND PD_CODE=? AND PRN_ITEMSLNO=?)",
                       oDto.ApprovalCode, If(bDenied, CObj("Y"), DBNull.Value), oDto.IncSlNo, oDto.PdCode, oDto.ItemSlno).ExecuteNonQuery()
                ' Request numbers are collected once each: five DTOs spread over two requests lead
                ' to two close calls.
                If Not lstRequests.Contains(oDto.IncSlNo) Then lstRequests.Add(oDto.IncSlNo)
            Next
            ' The close check runs only after every line of the batch is marked, so a request
            ' answered in one batch closes in that batch.
            For Each sIncSlno As String In lstRequests
                InsCloseProcedureRequest(cmd, sIncSlno, "")
            Next
            transaction.Commit()
            connection.Close()
            Return True
        Catch ex As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
    End Function

    ' Closes procedure request IncSlno ('Y') once none of its lines is pending, keeping the
    ' approval file when one is given.
    Private Sub InsCloseProcedureRequest(ByVal cmd As OleDbCommand, ByVal IncSlno As String, ByVal ApprFilepath As String)
        ' A line counts as pending while its INS_MARK is NULL or 'N'. With lines marked 'Y', 'R'
        ' and NULL, the request stays open and the update touches no row; once the last line gets
        ' any other mark, INC_CLOSE becomes 'Y'. A zero-row update is not an error, so callers may
        ' call this after every answer.
        OPBillDAL.OpBillSql(cmd, "UPDATE INSPROCREQMST SET INC_APPRFILEPATH=NVL(?,INC_APPRFILEPATH), INC_CLOSE='Y' WHERE INC_SLNO=? " &
               "AND NOT EXISTS (SELECT 1 FROM INSPROCREQDETL WHERE INSPROCREQDETL.INC_SLNO=INSPROCREQMST.INC_SLNO AND NVL(INSPROCREQDETL.INS_MARK,'N')='N')",
               ApprFilepath, IncSlno).ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Marks procedure request IncSlno sent to the insurer ('S', as GetProcedureRequests lists
    ''' "Sent") with its send remark, claim form (the first of FileUrl's "~" list) and e-auth file id;
    ''' its lines get the send date and, with fileflag, procFilepath.
    ''' </summary>
    Public Function SendProcedureRequest(ByVal IncSlno As String, ByVal remarks As String, ByVal userCode As String, Optional ByVal FileUrl As String = "", Optional ByVal _Billtype As String = "OP", Optional ByVal Patslno As String = "", Optional ByVal Docode As String = "", Optional ByVal procFilepath As String = "", Optional ByVal eAuthFileID As String = "", Optional ByVal fileflag As Boolean = False) As Boolean
        Dim appSettings As New AppSettings
        Dim connection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim transaction As OleDbTransaction = Nothing
        Try
            connection.ConnectionString = appSettings.GetConnectionString()
            connection.Open()
            cmd.Connection = connection
            transaction = connection.BeginTransaction()
            cmd.Transaction = transaction
            ' INC_CLOSE 'S' marks the request as sent. Only the first "~" item of FileUrl is kept,
            ' so "form.pdf~scan.pdf" stores "form.pdf"; a Nothing FileUrl becomes text first and
            ' splits into one item, so index 0 exists. The claim form and e-auth id use NVL to
            ' keep stored values.
            OPBillDAL.OpBillSql(cmd, "UPDATE INSPROCREQMST SET INC_CLOSE='S', INC_SENDREMARK=?, INC_SENDUSCODE=?, INC_CLAIMFORMPATH=NVL(?,INC_CLAIMFORMPATH), INC_EAUTHID=NVL(?,INC_EAUTHID) WHERE INC_SLNO=?",
                   remarks, userCode, (FileUrl & "").Split("~"c)(0), eAuthFileID, IncSlno).ExecuteNonQuery()
            ' Every line of the request gets the send date. The procedure file path is passed only
            ' when fileflag is set.
            OPBillDAL.OpBillSql(cmd, "UPDATE INSPROCREQDETL SET INS_SENDDATE=SYSDATE, INC_FILEPATH=NVL(?,INC_FILEPATH) WHERE INC_SLNO=?",
                   If(fileflag, procFilepath, ""), IncSlno).ExecuteNonQuery()
            transaction.Commit()
            connection.Close()
            Return True
        Catch ex As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Records the insurer's answer on a surgery booking (ReqType "S", THEATBOOK by TB_SLNO) or
    ''' surgery request (otherwise, PATSURREQMAST by SR_SLNO), as GetSurgeryRequests reads them:
    ''' flag "Approve"/"A" sets INS_STATUS 'A' with the approval date, "Reject"/"R" 'R', "Send"/"S"
    ''' 'S', and any other one-letter flag is stored as it is. An approval or rejection keeps its
    ''' code and remark (INS_APPCODE, INS_APPREMARK) and a send its user, date and remark
    ''' (INS_SENDUSCOD, INS_SENDDATE, INS_SENDREMARK), the columns TheaterDAL carries from a request
    ''' to its booking. A booking also keeps the approval and claim files. With a SendFlag the mail
    ''' or SMS goes to the send list.
    ''' </summary>
    Public Function UpdateSurgeryRequestTable(ByVal flag As String, ByVal BookingNo As String, ByVal ApprovalDate As Date, Optional ByVal ApprovalCode As String = "", Optional ByVal Remarks As String = "",
                                              Optional ByVal UserCode As String = "", Optional ByVal FileUrl As String = "", Optional ByVal ApprFilepath As String = "", Optional ByVal hdntype As String = "OP", Optional ByVal ReqType As String = "R",
                                              Optional ByVal patientNo As String = "", Optional ByVal SendDetailsDto As SendMailsSmsDetails = Nothing, Optional ByVal SendFlag As String = "") As Boolean
        Dim appSettings As New AppSettings
        Dim connection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sStatus As String
        Try
            ' "Approve" and "A" both give 'A', and the same holds for reject and send. Any other
            ' flag, such as "Q", is stored in INS_STATUS unchanged.
            Select Case flag
                Case "Approve", "A" : sStatus = "A"
                Case "Reject", "R" : sStatus = "R"
                Case "Send", "S" : sStatus = "S"
                Case Else : sStatus = flag
            End Select
            connection.ConnectionString = appSettings.GetConnectionString()
            connection.Open()
            cmd.Connection = connection
            Dim sSet As String = "INS_STATUS=?, INS_APPDATE=?"
            ' INS_APPDATE gets ApprovalDate only for status 'A'; every other status binds NULL, so
            ' a reject or send clears an earlier approval date. A Date.MinValue approval date also
            ' becomes NULL through InsDateValue.
            Dim values As New List(Of Object) From {sStatus, If(sStatus = "A", InsDateValue(ApprovalDate), DBNull.Value)}
            ' Approvals and rejections both record the insurer's code and remark; other statuses
            ' leave those columns as they are.
            If sStatus = "A" Or sStatus = "R" Then
                sSet &= ", INS_APPCODE=?, INS_APPREMARK=?"
                values.AddRange(New Object() {ApprovalCode, Remarks})
            ElseIf sStatus = "S" Then
                ' A send stamps the database time and the sending user, who falls back to the
                ' session's UserCode when none is given.
                sSet &= ", INS_SENDDATE=SYSDATE, INS_SENDUSCOD=?, INS_SENDREMARK=?"
                values.AddRange(New Object() {If(UserCode <> "", UserCode, HttpContext.Current.Session("UserCode") & ""), Remarks})
            End If
            ' Only bookings (ReqType "S") carry the approval and claim files. NVL keeps stored
            ' paths when NULL is bound, and FileUrl keeps its first "~" item, as in
            ' SendProcedureRequest.
            If ReqType = "S" Then
                sSet &= ", TBC_APPRFILEPATH=NVL(?,TBC_APPRFILEPATH), TBC_CLAIMFORMPATH=NVL(?,TBC_CLAIMFORMPATH)"
                values.AddRange(New Object() {ApprFilepath, (FileUrl & "").Split("~"c)(0)})
            End If
            values.Add(BookingNo)
            ' Table and key column both follow ReqType: "S" with BookingNo 12 updates THEATBOOK
            ' where TB_SLNO=12, and any other ReqType updates PATSURREQMAST where SR_SLNO=12.
            ' BookingNo was added last to match the WHERE marker.
            OPBillDAL.OpBillSql(cmd, "UPDATE " & If(ReqType = "S", "THEATBOOK", "PATSURREQMAST") & " SET " & sSet & " WHERE " & If(ReqType = "S", "TB_SLNO", "SR_SLNO") & "=?", values.ToArray())
            ' When no row matches, False is returned; Finally still disposes, and the mail below
            ' is not sent.
            If cmd.ExecuteNonQuery() = 0 Then Return False
            connection.Close()
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
        ' The mail or SMS runs only after the status was saved and the connection disposed.
        If SendFlag <> "" AndAlso SendDetailsDto IsNot Nothing Then AddingProcedureSendMailDetails(patientNo, UserCode, SendDetailsDto, SendFlag)
        Return True
    End Function

#End Region

#Region "Claim batch"

    ''' <summary>
    ''' Adds the bill to claim batch BatchNo: one INS_CLAIMSTATUS row (INS_MAINSLNO = SlNo) with the
    ''' claim's amounts.
    ''' </summary>
    Public Function CreateBatch(ByVal _insBatchDto As InsuranceClaimBatchDetDto) As Boolean
        ' A first submission takes INN_NUMBER from the DTO's Reqcount.
        Return InsertClaimStatus(_insBatchDto, _insBatchDto.Reqcount)
    End Function

    ''' <summary>
    ''' As CreateBatch, for a resubmission: INN_NUMBER takes count, the submission count, when
    ''' given.
    ''' </summary>
    Public Function CreateBatchReSubmission(ByVal _insBatchDto As InsuranceClaimBatchDetDto, Optional ByVal count As String = "") As Boolean
        ' Val reads the leading number of count: "3" gives 3, "3rd" gives 3, and "x" gives 0. An
        ' empty count keeps Reqcount.
        Return InsertClaimStatus(_insBatchDto, If(count <> "", CLng(Val(count)), _insBatchDto.Reqcount))
    End Function

    ''' <summary>
    ''' Shared by both batch methods. It adds one INS_CLAIMSTATUS row with lNumber in INN_NUMBER,
    ''' takes now for an unset InsuranceDate and the session's HoCode for an empty HospitalCode, and
    ''' returns True when the row was added or False after a logged error.
    ''' </summary>
    Private Function InsertClaimStatus(ByVal _insBatchDto As InsuranceClaimBatchDetDto, ByVal lNumber As Long) As Boolean
        Dim appSettings As New AppSettings
        Dim connection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Try
            connection.ConnectionString = appSettings.GetConnectionString()
            connection.Open()
            cmd.Connection = connection
            With _insBatchDto
                OPBillDAL.OpBillSql(cmd, "INSERT INTO INS_CLAIMSTATUS (INS_MAINSLNO, INN_NUMBER, INS_MODULE, INS_STATUS, INS_DATE, US_CODE, EDITDATE, INS_SLNO, MH_CODE, INS_SUBNO, INS_SEQNO, " &
                       "INS_REMARKS, IND_SUBMITTEDAMT, IND_WRITEOFFAMT, IND_SETTLEDAMT, IND_REJECTEDDAMT, INC_TYPE, INC_TOPBILL) VALUES (?,?,?,?,?,?,SYSDATE,?,?,?,?,?,?,?,?,?,?,?)",
                       .SlNo, lNumber, .Modules, .InsStatus, If(.InsuranceDate = Date.MinValue, Date.Now, .InsuranceDate), HttpContext.Current.Session("UserCode") & "",
                       .InsuranceNo, If(.HospitalCode & "" <> "", .HospitalCode, HttpContext.Current.Session("HoCode") & ""), .BatchNo, .InsSeqNo, .Remarks,
                       .SubmittedAmount, .WriteOffAmount, .SettledAmount, .RejecteAmount, .InsType, .TopUpBill)
            End With
            Return CBool(cmd.ExecuteNonQuery())
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The admission and patient of discharge bill dmc_slno, as a one-table DataSet, or Nothing on
    ''' error.
    ''' </summary>
    Public Function GetIpnoFromDisbillmastSlno(ByVal dmc_slno As String) As DataSet
        Dim appSettings As New AppSettings
        Dim connection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim ds As New DataSet
        Try
            connection.ConnectionString = appSettings.GetConnectionString()
            connection.Open()
            cmd.Connection = connection
            ' The adapter runs cmd on the already open connection. Fill puts the rows into one
            ' table named "Table", which has no rows when dmc_slno matches no bill.
            OPBillDAL.OpBillSql(cmd, "SELECT IP_NO, PT_NO, DMC_SLNO FROM DISBILLMAST WHERE DMC_SLNO=?", dmc_slno)
            Using oAdapter As New OleDbDataAdapter(cmd)
                oAdapter.Fill(ds)
            End Using
            Return ds
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
    End Function

#End Region

#Region "Reimbursement"

    ''' <summary>
    ''' The next reimbursement number (RI_NO) of the session's hospital, or Nothing on error.
    ''' </summary>
    Public Function GetReimbursmentNo() As String
        Dim appSettings As New AppSettings
        Dim connection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Try
            connection.ConnectionString = appSettings.GetConnectionString()
            connection.Open()
            cmd.Connection = connection
            ' Numbers count per hospital: MH_CODE filters the MAX, so each hospital's first claim
            ' gets 1, and NVL keeps the result a number when a hospital has no claims yet. This
            ' only reads; InsertReimbursmentDetl repeats the same query inside its transaction.
            Return OPBillDAL.OpBillSql(cmd, "SELECT NVL(MAX(TO_NUMBER(RI_NO)),0)+1 FROM INS_REIMBURSMENTMAST WHERE MH_CODE=?", HttpContext.Current.Session("HoCode") & "").ExecuteScalar() & ""
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a reimbursement claim's stage in one transaction. Without a Reimbursmentslno the claim
    ''' is added (INS_REIMBURSMENTMAST, next RIC_SLNO, RI_NO from GetReimbursmentNo's rule when none
    ''' is given), received now; otherwise it moves to stage FormType (the RIC_STATUS codes the
    ''' reimbursement lists count: 'R' received, 'C' checked, 'A' acknowledged, 'Y' returned) with
    ''' that stage's date. The checklist items (INS_REIMBURSMENTDETL) are rewritten with their flags.
    ''' </summary>
    Public Function InsertReimbursmentDetl(ByVal Ins_Reimbursment As ReimbursmentDto, ByVal Ins_Reimbursmentdetl As ReimbursmentdetlDto, ByVal FormType As String) As Boolean
        Dim appSettings As New AppSettings
        Dim connection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim transaction As OleDbTransaction = Nothing
        ' Session values are read once and reused for both the hospital filter and the user
        ' columns.
        Dim sMhCode As String = HttpContext.Current.Session("HoCode") & ""
        Dim sUser As String = HttpContext.Current.Session("UserCode") & ""
        Try
            connection.ConnectionString = appSettings.GetConnectionString()
            connection.Open()
            cmd.Connection = connection
            transaction = connection.BeginTransaction()
            cmd.Transaction = transaction
            With Ins_Reimbursment
                If (.Reimbursmentslno & "") = "" Then
                    ' RIC_SLNO is numbered across all hospitals, while RI_NO below is numbered per
                    ' hospital.
                    .Reimbursmentslno = OPBillDAL.OpBillSql(cmd, "SELECT NVL(MAX(TO_NUMBER(RIC_SLNO)),0)+1 FROM INS_REIMBURSMENTMAST").ExecuteScalar() & ""
                    If (.rei_no & "") = "" Then .rei_no = OPBillDAL.OpBillSql(cmd, "SELECT NVL(MAX(TO_NUMBER(RI_NO)),0)+1 FROM INS_REIMBURSMENTMAST WHERE MH_CODE=?", sMhCode).ExecuteScalar() & ""
                    ' RID_RECVDDATE is the database time, and RIC_STATUS is FormType, or 'R' when
                    ' FormType is empty. An unset claim date is taken as now, and an empty
                    ' receiving user or hospital falls back to the session's.
                    OPBillDAL.OpBillSql(cmd, "INSERT INTO INS_REIMBURSMENTMAST (RIC_SLNO, RI_NO, PT_NO, IP_NO, RIC_BILLTYPE, RIC_MODULESLNO, RID_DATE, RID_RECVDDATE, RIC_RECVDUSCODE, RID_DUEDATE, " &
                           "RIC_REMARKS, RIC_STATUS, RIC_CANCEL, MH_CODE) VALUES (?,?,?,?,?,?,?,SYSDATE,?,?,?,?,?,?)",
                           .Reimbursmentslno, .rei_no, .rei_ptno, .rei_ipno, .rei_billtype, .rei_moduleslno, If(.rei_Date = Date.MinValue, Date.Now, .rei_Date),
                           If(.rei_Recvuscode & "" <> "", .rei_Recvuscode, sUser), InsDateValue(.rei_duedate), .rei_remarks, If(FormType <> "", FormType, "R"), .rei_cancel,
                           If(.mhcode & "" <> "", .mhcode, sMhCode)).ExecuteNonQuery()
                Else
                    Dim sStage As String
                    ' Each stage stamps its own date column. Any FormType other than "C", "A" or
                    ' "Y", including "R", restamps the received date and user.
                    Select Case FormType
                        Case "C" : sStage = "RID_CHECKDATE=SYSDATE"
                        Case "A" : sStage = "RID_ACKDATE=SYSDATE"
                        Case "Y" : sStage = "RID_RETURNDATE=SYSDATE, RIC_RETUSCODE=?"
                        Case Else : sStage = "RID_RECVDDATE=SYSDATE, RIC_RECVDUSCODE=?"
                    End Select
                    Dim stageValues As New List(Of Object) From {FormType, .rei_remarks, InsDateValue(.rei_duedate), .rei_cancel}
                    ' The "Y" stage and the fallback stage end with a user marker, so
                    ' EndsWith("?") tells whether the session user must be bound before the key.
                    ' For FormType "C" the values are {"C", remarks, due date, cancel, key}; for
                    ' "Y" the user comes before the key.
                    If sStage.EndsWith("?") Then stageValues.Add(sUser)
                    stageValues.Add(.Reimbursmentslno)
                    ' Remarks, due date and cancel flag go through NVL, so NULL values keep what
                    ' the claim already has.
                    OPBillDAL.OpBillSql(cmd, "UPDATE INS_REIMBURSMENTMAST SET RIC_STATUS=?, RIC_REMARKS=NVL(?,RIC_REMARKS), RID_DUEDATE=NVL(?,RID_DUEDATE), RIC_CANCEL=NVL(?,RIC_CANCEL), " & sStage & " WHERE RIC_SLNO=?",
                           stageValues.ToArray()).ExecuteNonQuery()
                End If
                ' The checklist is replaced, not merged: all item rows of the claim are deleted
                ' and the given ones inserted, so a call without Ins_Reimbursmentdetl or itemcode
                ' leaves the claim with no items.
                OPBillDAL.OpBillSql(cmd, "DELETE FROM INS_REIMBURSMENTDETL WHERE RIC_SLNO=?", .Reimbursmentslno).ExecuteNonQuery()
                If Ins_Reimbursmentdetl IsNot Nothing AndAlso Ins_Reimbursmentdetl.itemcode IsNot Nothing Then
                    ' Each flag list is read at the item's index; a shorter or missing list gives
                    ' "" for that item.
                    For i As Integer = 0 To Ins_Reimbursmentdetl.itemcode.Count - 1
                        OPBillDAL.OpBillSql(cmd, "INSERT INTO INS_REIMBURSMENTDETL (RIC_SLNO, INSCL_ITEMCODE, RIC_CANCEL, RIC_RECVD, RIC_CHECKED, RIC_ACKD, RIC_RETURNED) VALUES (?,?,?,?,?,?,?)",
                               .Reimbursmentslno, Ins_Reimbursmentdetl.itemcode(i), InsListItem(Ins_Reimbursmentdetl.rei_cancel, i), InsListItem(Ins_Reimbursmentdetl.rei_recvd, i),
                               InsListItem(Ins_Reimbursmentdetl.rei_chked, i), InsListItem(Ins_Reimbursmentdetl.rei_ackd, i), InsListItem(Ins_Reimbursmentdetl.rei_returned, i)).ExecuteNonQuery()
                    Next
                End If
            End With
            transaction.Commit()
            connection.Close()
            Return True
        Catch ex As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
    End Function

#End Region

#Region "Receipt collection"

    ''' <summary>
    ''' Adds a collection receipt (RECPCOLLECTIONMAST, as PrintCashReceipt reads it) with its payment
    ''' split, numbered by GEN_OPRECEIPT_NO and the next RCC_SLNO unless the DTO brings them, the
    ''' balance open for the bills. A patient's credit limit in _OPCreditDTO is saved with it
    ''' (InsertCreditLimit). Returns the DTO with its numbers, or Nothing after a logged error.
    ''' </summary>
    Public Function InsertReceiptMaster(ByVal _CollcetionDto As CollectionDTO, Optional ByVal _OPCreditDTO As OpCreditDTO = Nothing) As CollectionDTO
        Dim appSettings As New AppSettings
        Dim connection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim transaction As OleDbTransaction = Nothing
        Dim sMhCode As String = HttpContext.Current.Session("HoCode") & ""
        Try
            connection.ConnectionString = appSettings.GetConnectionString()
            connection.Open()
            cmd.Connection = connection
            transaction = connection.BeginTransaction()
            cmd.Transaction = transaction
            With _CollcetionDto
                ' The receipt number comes from the database function GEN_OPRECEIPT_NO for the
                ' session's hospital and is read on cmd inside this transaction. A number already
                ' set on the DTO is kept.
                If (.RecieptNo & "") = "" Then .RecieptNo = OPBillDAL.OpBillSql(cmd, "SELECT GEN_OPRECEIPT_NO(?) FROM DUAL", sMhCode).ExecuteScalar() & ""
                If (.RecieptSlno & "") = "" Then .RecieptSlno = OPBillDAL.OpBillSql(cmd, "SELECT NVL(MAX(TO_NUMBER(RCC_SLNO)),0)+1 FROM RECPCOLLECTIONMAST").ExecuteScalar() & ""
                ' The receipt total is the sum of the five payment modes: cash 500 and card 250
                ' give 750.
                Dim dTotal As Double = .Cash + .Cheque + .DD + .CreditCard + .NEFTTransfer
                ' The total is bound twice, so RCN_BALAMT starts equal to RCN_AMOUNT, with the
                ' whole amount still open. PatientAdvance is stored as 'Y' or 'N', and unset
                ' cheque or NEFT dates become NULL.
                OPBillDAL.OpBillSql(cmd, "INSERT INTO RECPCOLLECTIONMAST (RCC_SLNO, RC_NO, RCD_DATE, CU_CODE, RCN_AMOUNT, RCN_BALAMT, RCN_CASH, RCN_CHK, RCN_DD, RCN_CARD, RCN_NEFT, RCD_CHQDDDATE, " &
                       "RCC_CHQDDNO, RCC_ACCNO, RCC_BANK, RCC_CRNAME, RCD_NEFTDATE, RCC_NEFTREFNO, RCC_NEFTBANK, RCC_HOSBKCCODE, SW_CODE, RCC_FINYEAR, CN_CODE, DA_CODE, DC_CODE, " &
                       "RCC_PATIENTADVANCE, RCC_PTNO, US_CODE, MH_CODE) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)",
                       .RecieptSlno, .RecieptNo, If(.receiptDate = Date.MinValue, Date.Now, .receiptDate), .CustomerCode, dTotal, dTotal, .Cash, .Cheque, .DD, .CreditCard,
                       .NEFTTransfer, InsDateValue(.ChequeOrDdDate), .ChequeOrDdNo, .AccountNo, .Bank, .CreditCardName, InsDateValue(.NeftDate), .NeftRefNo, .NeftBank,
                       .HospitalBank, .creditCardswipe_code, .FinYear, .CounterCode, .DiscountAuthority, .DicountCategory, If(.PatientAdvance, "Y", "N"), .PatientNo,
                       HttpContext.Current.Session("UserCode") & "", sMhCode).ExecuteNonQuery()
            End With
            ' This runs before Commit, so an exception from it that reaches Catch rolls back the
            ' receipt.
            If _OPCreditDTO IsNot Nothing Then InsertCreditLimit(_OPCreditDTO)
            transaction.Commit()
            connection.Close()
            ' The same DTO instance is returned, now holding its receipt and serial numbers.
            Return _CollcetionDto
        Catch ex As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' After a rollback the caller's DTO may still hold the numbers assigned above.
            Return Nothing
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds the receipt (InsertReceiptMaster) and then its bill lines under it
    ''' (InsertAllRecieptDetails, which also settles the receipt's totals). Returns the receipt's
    ''' RCC_SLNO, or "" when either step fails; a receipt whose lines fail is removed again.
    ''' </summary>
    Public Function InsertAllReciept(ByVal _CollcetionDto As CollectionDTO, ByVal _receiptDto As InsuranceDto, Optional ByVal Type As String = "", Optional ByVal _OPCreditDTO As OpCreditDTO = Nothing) As String
        ' The receipt master is committed on its own before any bill line is saved.
        Dim oReceipt As CollectionDTO = InsertReceiptMaster(_CollcetionDto, _OPCreditDTO)
        If oReceipt Is Nothing Then Return ""
        ' Each bill line is stamped with the new receipt's serial and number so that
        ' InsertAllRecieptDetails files it under this receipt.
        If _receiptDto.ReceiptItemsList IsNot Nothing Then
            For Each oLine As ReceiptDetailsDto In _receiptDto.ReceiptItemsList
                oLine.RecieptSlno = oReceipt.RecieptSlno
                oLine.ReciepNo = oReceipt.RecieptNo
            Next
        End If
        ' The receipt's serial number is returned only when the lines were saved too.
        If InsertAllRecieptDetails(_receiptDto, Type) Then Return oReceipt.RecieptSlno

        ' The master row is already committed, so a failed line save is undone by deleting it on a
        ' fresh connection. A failure of this delete is only logged, and the caller still gets "".
        Dim appSettings As New AppSettings
        Dim connection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Try
            connection.ConnectionString = appSettings.GetConnectionString()
            connection.Open()
            cmd.Connection = connection
            OPBillDAL.OpBillSql(cmd, "DELETE FROM RECPCOLLECTIONMAST WHERE RCC_SLNO=?", oReceipt.RecieptSlno).ExecuteNonQuery()
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
        Return ""
    End Function

#End Region

    ' A date (or a "dd/MM/yyyy" text) as a parameter value; an unset date or empty text is NULL.
    Private Shared Function InsDateValue(ByVal value As Object) As Object
        ' Nothing and DBNull both become a database NULL, so callers can pass a missing list item
        ' straight in.
        If value Is Nothing OrElse IsDBNull(value) Then Return DBNull.Value
        If TypeOf value Is Date Then
            ' Date.MinValue serves as the unset date in the DTOs and is stored as NULL.
            If CDate(value) = Date.MinValue Then Return DBNull.Value
            Return value
        End If
        ' Text keeps only its part before the first space, so "dd/MM/yyyy hh:mm" is read by its
        ' date. Text in any other layout makes ParseExact throw a FormatException, which the
        ' calling method's Catch handles.
        Dim sText As String = value.ToString.Trim
        If sText = "" Then Return DBNull.Value
        Return Date.ParseExact(sText.Split(" "c)(0), "dd/MM/yyyy", CultureInfo.InvariantCulture)
    End Function

    ' Item i of a list, or Nothing when the list is missing or shorter.
    Private Shared Function InsListValue(ByVal list As ArrayList, ByVal i As Integer) As Object
        ' A missing list or an index past its end gives Nothing instead of an
        ' ArgumentOutOfRangeException, so parallel lists may be shorter than the list that drives
        ' the loop.
        If list Is Nothing OrElse i >= list.Count Then Return Nothing
        Return list(i)
    End Function

    ' Item i of a list as text ("" when missing).
    Private Shared Function InsListItem(ByVal list As ArrayList, ByVal i As Integer) As String
        ' Appending "" turns Nothing into "" and any other item into its text.
        Return InsListValue(list, i) & ""
    End Function

End Class
