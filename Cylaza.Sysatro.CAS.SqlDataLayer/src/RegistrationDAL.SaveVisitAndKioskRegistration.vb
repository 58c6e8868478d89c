' Records outpatient visits, kiosk self-registrations and invoice lists against the hospital
' database. SaveVisit and SaveRevisit both funnel into SaveRegistrationVisit. It opens one OleDb
' transaction and passes the same command to InsertVisitPolicy, InsertVisitReceipt and VisitDAL's
' SavePatientOnCommand, so the patient, policy, receipt and visit rows commit or roll back
' together. Each serial is drawn from a database generator function on that command before the
' rows that carry it are written. OleDb binds the ? placeholders by position, so the arguments
' given to OPBillDAL.OpBillSql must keep the exact order of the placeholders in each statement.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class RegistrationDAL

#Region "Visit registration"

    ''' <summary>
    ''' Registers an OP visit in one transaction (SaveRegistrationVisit), with a new visit key. A new
    ''' patient is written first when NewRegistration. setFlag and dpcode are not used. Throws
    ''' "Failed to Save Visit" after rollback and logging.
    ''' </summary>
    Public Function SaveVisit(ByVal _visitDto As VisitDto, ByVal NewRegistration As Boolean, ByVal _patientDto As PatientDto, ByVal _ListBilling As List(Of ReceiptDTO), ByVal _receipt As ReceiptDTO, ByVal _ListVisitBilling As List(Of ReceiptDTO), Optional ByVal setFlag As String = "", Optional ByVal _insuranceDto As InsuranceDto = Nothing, Optional ByVal _topinsuranceDto As TopInsuranceDto = Nothing, Optional ByVal IsInsurance As Boolean = False, Optional ByVal dpcode As String = "", Optional ByVal _CreditLimitDto As CreditLimitDto = Nothing) As Boolean
        ' Passing "Y" means SaveVisit always opens a fresh visit key, and passing Nothing for the
        ' advance list means it never writes OPBILLADV rows.
        Return SaveRegistrationVisit(_visitDto, NewRegistration, _patientDto, _ListBilling, _receipt, _ListVisitBilling, "Y", _insuranceDto, _topinsuranceDto, _CreditLimitDto, Nothing)
    End Function

    ''' <summary>
    ''' Registers a revisit as SaveVisit does. visitKeyGen "Y" opens a new visit key; otherwise the
    ''' visit joins _visitDto.VisitSlNoUnique (as SaveRevisitList does) when that is given. The
    ''' advances in _ListAdvance are adjusted against the receipt (OPBILLADV, module OPR). setFlag
    ''' is not used.
    ''' </summary>
    Public Function SaveRevisit(ByVal _visitDto As VisitDto, ByVal NewRegistration As Boolean, ByVal _patientDto As PatientDto, ByVal _ListBilling As List(Of ReceiptDTO), ByVal _receipt As ReceiptDTO, ByVal _ListVisitBilling As List(Of ReceiptDTO), ByVal setFlag As String, ByVal visitKeyGen As String, Optional ByVal _insuranceDto As InsuranceDto = Nothing, Optional ByVal IsInsurance As Boolean = False, Optional ByVal _CreditLimitDto As CreditLimitDto = Nothing, Optional ByVal _ListAdvance As List(Of BillingDto) = Nothing) As Boolean
        ' If(visitKeyGen, "") turns a Nothing argument into "", so the "Y" test inside
        ' SaveRegistrationVisit still works. No top-up policy is passed, so a NewInsurance revisit
        ' writes only the main policy, with an empty PTC_COPAYDED_INSSLNO.
        Return SaveRegistrationVisit(_visitDto, NewRegistration, _patientDto, _ListBilling, _receipt, _ListVisitBilling, If(visitKeyGen, ""), _insuranceDto, Nothing, _CreditLimitDto, _ListAdvance)
    End Function

    ''' <summary>
    ''' The visit, in one transaction: the patient (VisitDAL's SavePatient) when NewRegistration; a
    ''' new policy in PATINSURANCE (a top-up policy first, linked through PTC_COPAYDED_INSSLNO) when
    ''' NewInsurance, and the visit's INSURANCEDETL row when it has a policy; VISITKEY (unless the
    ''' visit joins an existing key), the receipt (RECEIPTMAST and one RECEIPTDETL row per line of
    ''' _ListBilling not removed, read back by OPReceiptDetail) when there are lines; VISITMAST with
    ''' the receipt's RPC_SLNO; per doctor line of _ListVisitBilling (or the visit's doctor when
    ''' there is none) VISIT_DOCTORS and VISITDETL, and its appointment marked. The adjusted
    ''' advances, the patient's open OP credit limit and a kiosk registration (PATREGISTRATION.
    ''' PRC_PTNO) are updated with it. Serials and numbers are set back on the DTOs.
    ''' </summary>
    Private Function SaveRegistrationVisit(ByVal _visitDto As VisitDto, ByVal NewRegistration As Boolean, ByVal _patientDto As PatientDto, ByVal _ListBilling As List(Of ReceiptDTO), ByVal _receipt As ReceiptDTO, ByVal _ListVisitBilling As List(Of ReceiptDTO), ByVal visitKeyGen As String, ByVal _insuranceDto As InsuranceDto, ByVal _topinsuranceDto As TopInsuranceDto, ByVal _CreditLimitDto As CreditLimitDto, ByVal _ListAdvance As List(Of BillingDto)) As Boolean
        ' The connection, command and transaction are local to this call. The helpers receive cmd
        ' itself rather than opening their own connection, and cmd and cn are disposed in the
        ' Finally block.
        Dim oAppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim oTransaction As OleDbTransaction = Nothing
        Try
            cn.ConnectionString = oAppSettings.GetConnectionString()
            cn.Open()
            sClinicalUser = oAppSettings.GetClinicalUser()
            cmd.Connection = cn
            ' Every later statement runs on cmd under this transaction, so a failure at any step
            ' rolls back all rows already written in this call.
            oTransaction = cn.BeginTransaction
            cmd.Transaction = oTransaction

            ' An empty hospital code on the visit falls back to the session's HoCode. Appending ""
            ' turns a missing session value into "" instead of Nothing.
            Dim hoCode As String = If(String.IsNullOrEmpty(_visitDto.HospitalCode), HttpContext.Current.Session("HoCode") & "", _visitDto.HospitalCode)
            Dim hosSettings As HospitalSettingsDto = New SettingsDAL().GetHospitalSettings(hoCode)
            ' The counter code defaults to the hospital's OpVisitCounter. It feeds VISITMAST and
            ' VISITDETL, and it fills the receipt's Cn_Code when that is empty.
            Dim cnCode As String = If(String.IsNullOrEmpty(_visitDto.cn_Code), hosSettings.OpVisitCounter, _visitDto.cn_Code)
            ' Date.MinValue marks an unset visit date, which becomes the current moment, time
            ' included. The time of day matters later, because the session lookup matches on its
            ' hours and minutes.
            Dim visitDate As Date = If(_visitDto.VisitDate = Date.MinValue, DateTime.Now, _visitDto.VisitDate)
            Dim userCode As String = _visitDto.UserCode & ""
            ' The user code is taken from the visit first, then from the receipt's Us_Code, and
            ' last from the session's UserCode.
            If userCode = "" AndAlso _receipt IsNot Nothing Then userCode = _receipt.Us_Code & ""
            If userCode = "" Then userCode = HttpContext.Current.Session("UserCode") & ""

            ' Visit serial and visit number, as SaveRevisitList makes them.
            Dim sNo As String = OPBillDAL.OpBillSql(cmd, "SELECT GEN_VSCSLNO(?,?) FROM DUAL", Date.Today.Year, hoCode).ExecuteScalar() & ""
            ' The generator's first two characters are replaced by the hospital code: with hoCode
            ' "H1", a result of "AB000015" gives "H1000015". A result of two characters or fewer,
            ' empty included, falls back to the current year followed by "000001", without the
            ' hospital prefix.
            Dim visitSlno As String = If(sNo.Length > 2, hoCode & sNo.Substring(2), Date.Today.Year & "000001")
            Dim visitNo As String = OPBillDAL.OpBillSql(cmd, "SELECT GEN_VSNO('N',?) FROM DUAL", hoCode).ExecuteScalar() & ""
            ' An empty result from GEN_VSNO starts the visit number at "000001".
            If visitNo = "" Then visitNo = "000001"

            ' For a new patient, the visit serial is set on the patient DTO before the save. The
            ' shared command's leftover parameters are cleared before SavePatientOnCommand
            ' receives it. The DTO it returns replaces _patientDto, and its PtNo becomes the
            ' visit's patient.
            If NewRegistration Then
                _patientDto.VisitSlno = visitSlno
                cmd.Parameters.Clear()
                _patientDto = New VisitDAL().SavePatientOnCommand(_patientDto, hosSettings, cmd)
                _visitDto.PatientNo = _patientDto.PtNo
            ElseIf String.IsNullOrEmpty(_visitDto.PatientNo) AndAlso _patientDto IsNot Nothing Then
                _visitDto.PatientNo = _patientDto.PtNo
            End If
            Dim ptNo As String = _visitDto.PatientNo & ""
            ' The throw lands in the Catch block, which rolls back anything already written in
            ' this call, a freshly saved patient included.
            If ptNo = "" Then Throw New Exception("Patient number is missing.")

            ' Policy: a new one is added to PATINSURANCE; the visit is then linked in INSURANCEDETL.
            If _visitDto.NewInsurance AndAlso _insuranceDto IsNot Nothing Then
                Dim sTopUp As String = ""
                ' A top-up policy is written only when it has an InsuranceCode. It is written
                ' before the main policy so that its serial can go into the main policy's
                ' PTC_COPAYDED_INSSLNO. Without a top-up, sTopUp stays empty.
                If _topinsuranceDto IsNot Nothing AndAlso (_topinsuranceDto.InsuranceCode & "") <> "" Then
                    sTopUp = InsertVisitPolicy(cmd, _topinsuranceDto, ptNo, "", hoCode, userCode, visitDate)
                    _topinsuranceDto.InsuranceSerialNo = sTopUp
                End If
                ' The main policy's serial and scheme become the visit's InsuranceNo and
                ' SchemeCode. From there they flow into INSURANCEDETL, VISITKEY, VISITMAST and the
                ' receipt's fallbacks.
                _insuranceDto.InsuranceSerialNo = InsertVisitPolicy(cmd, _insuranceDto, ptNo, sTopUp, hoCode, userCode, visitDate)
                _visitDto.InsuranceNo = _insuranceDto.InsuranceSerialNo
                _visitDto.SchemeCode = _insuranceDto.SchemeCode
            End If
            ' This link runs for a policy created just above and also for one the visit already
            ' referenced.
            If (_visitDto.InsuranceNo & "") <> "" Then
                ' INS_NO counts the visits under one policy. The first gets 1 through
                ' NVL(MAX,0)+1, and if rows 1 and 2 exist the next gets 3.
                Dim insNo As Object = OPBillDAL.OpBillSql(cmd, "SELECT NVL(MAX(INS_NO),0)+1 FROM INSURANCEDETL WHERE INS_SLNO = ?", _visitDto.InsuranceNo).ExecuteScalar()
                OPBillDAL.OpBillSql(cmd, "INSERT INTO INSURANCEDETL (INS_SLNO, INS_NO, PT_NO, VSC_SLNO, EDDATE, US_CODE) VALUES (?, ?, ?, ?, SYSDATE, ?)",
                       _visitDto.InsuranceNo, insNo, ptNo, visitSlno, userCode).ExecuteNonQuery()
            End If

            ' Visit key: a new one, or the day's key the visit joins.
            Dim visitKey As String = _visitDto.VisitSlNoUnique & ""
            ' A VISITKEY row is written only for a new key. A visit joining an existing
            ' VisitSlNoUnique reuses that key and adds no VISITKEY row.
            If visitKeyGen = "Y" OrElse visitKey = "" Then
                ' The key generator receives today's date rather than visitDate.
                Dim sKey As String = OPBillDAL.OpBillSql(cmd, "SELECT GEN_VISITKEY(?,?) FROM DUAL", Date.Today, hoCode).ExecuteScalar() & ""
                ' As with the visit serial, the hospital code replaces the first two characters:
                ' "AB123" with hoCode "H9" becomes "H9123". The fallback here is the two-digit
                ' year plus "000001".
                visitKey = If(sKey.Length > 2, hoCode & sKey.Substring(2), Date.Today.Year.ToString.Substring(2) & "000001")
                ' The new key starts with VSD_BILLGENERATED 'N' and VSC_FROM 'V', and
                ' EmergencyVisit is stored as 'Y' or 'N'.
                OPBillDAL.OpBillSql(cmd, "INSERT INTO VISITKEY (VSC_SLNO, VSD_DATE, PT_NO, VSD_BILLGENERATED, INS_SLNO, SC_CODE, EMERGENCY_REG, VSC_FROM, VSC_MHCODE, VSC_TAXREQ) VALUES (?, ?, ?, 'N', ?, ?, ?, 'V', ?, ?)",
                       visitKey, visitDate, ptNo, _visitDto.InsuranceNo, _visitDto.SchemeCode, If(_visitDto.EmergencyVisit, "Y", "N"), hoCode, _visitDto.VSC_TAXREQ).ExecuteNonQuery()
            End If

            ' Receipt.
            Dim receiptLines As New List(Of ReceiptDTO)
            ' Lines that are Nothing or flagged IsRemoved never reach the receipt.
            If _ListBilling IsNot Nothing Then receiptLines.AddRange(_ListBilling.Where(Function(l) l IsNot Nothing AndAlso Not l.IsRemoved))
            Dim receiptSlno As String = ""
            ' Without a receipt or without kept lines, receiptSlno stays "". VISITMAST then gets
            ' an empty RPC_SLNO, VISITDETL gets fee flag 'N', and the advance and credit-limit
            ' steps are skipped.
            If _receipt IsNot Nothing AndAlso receiptLines.Count > 0 Then
                receiptSlno = InsertVisitReceipt(cmd, _receipt, receiptLines, ptNo, visitKey, hoCode, userCode, cnCode, _visitDto)
            End If

            ' vsc_Type defaults to "D", and the financial year is computed from visitDate.
            ' VSC_SLNOUNIQ holds the visit key that also ties VISITKEY, VISIT_DOCTORS and
            ' RECEIPTMAST together.
            OPBillDAL.OpBillSql(cmd, "INSERT INTO VISITMAST (PT_NO, VSC_TYPE, VS_NO, VSD_DATE, VSC_SLNO, VSC_ENT, US_CODE, VSC_PATIENT, CN_CODE, VSC_FINYEAR, INS_SLNO, SC_CODE, " &
                   "VSC_SLNOUNIQ, VSC_MLC, EMERGENCY_VISIT, VISIT_FROM_CLINICAL, VSD_EDDATE, MH_CODE, RPC_SLNO, VSC_MODULE, VSC_MACHINE, VSC_OSUSER, VSC_INHOUSE, " &
                   "PTC_MRDSERNO, VSC_MLCODE, VSC_USERREMARKS) VALUES (?, ?, ?, ?, ?, 'V', ?, 'N', ?, FN_GETFINYEAR(?), ?, ?, ?, ?, ?, 'WO', SYSDATE, ?, ?, 'OP', ?, ?, ?, ?, ?, ?)",
                   ptNo, If(String.IsNullOrEmpty(_visitDto.vsc_Type), "D", _visitDto.vsc_Type), visitNo, visitDate, visitSlno, userCode, cnCode, visitDate,
                   _visitDto.InsuranceNo, _visitDto.SchemeCode, visitKey, If(_visitDto.MLC, "Y", "N"), If(_visitDto.EmergencyVisit, "Y", "N"), hoCode, receiptSlno,
                   _visitDto.vsc_Machine, _visitDto.vsc_OsUser, _visitDto.vsc_InHouse, _visitDto.PTC_MRDSERNO, _visitDto.Vsc_Mlcode, _visitDto.userRemarks).ExecuteNonQuery()

            ' One VISITDETL row per doctor line; the visit's own doctor when no line is given.
            Dim doctorLines As New List(Of ReceiptDTO)
            ' A doctor line must have a non-empty Do_Code. Lines that are Nothing or removed are
            ' dropped, as for the receipt.
            If _ListVisitBilling IsNot Nothing Then doctorLines.AddRange(_ListVisitBilling.Where(Function(l) l IsNot Nothing AndAlso Not l.IsRemoved AndAlso (l.Do_Code & "") <> ""))
            ' The fallback line copies the visit's own doctor fields. A zero token or booking
            ' serial becomes "", so the loop generates a token and skips the booking update.
            If doctorLines.Count = 0 Then
                Dim oOwn As New ReceiptDTO
                oOwn.Do_Code = _visitDto.DoctorCode
                oOwn.sessioncode = _visitDto.cs_Code
                oOwn.tokenno = If(_visitDto.vsn_Token > 0, _visitDto.vsn_Token.ToString, "")
                oOwn.roomcode = _visitDto.vsc_RoomCode
                oOwn.Rpc_Cnt = _visitDto.Rpc_Cnt
                oOwn.APBK_BKSLNO = If(_visitDto.App_BkSlno > 0, _visitDto.App_BkSlno.ToString, "")
                oOwn.VSD_APPTIME = _visitDto.vsd_AppTime
                oOwn.VSD_TOAPPTIME = _visitDto.vsd_ToappTime
                doctorLines.Add(oOwn)
            End If
            ' firstToken keeps the first nonzero token across the doctor lines, and it is later
            ' copied back to vsn_Token.
            Dim firstToken As Integer = 0
            For Each oLine As ReceiptDTO In doctorLines
                Dim doCode As String = oLine.Do_Code & ""
                ' The session code comes from the line, then from the visit's cs_Code, and only
                ' then from a lookup.
                Dim sessionCode As String = If(String.IsNullOrEmpty(oLine.sessioncode), _visitDto.cs_Code & "", oLine.sessioncode)
                If sessionCode = "" Then
                    ' The visit time is compared as an HHmm number, so 14:05 becomes 1405 and is
                    ' checked against the session start and end in hh24mi form. MIN picks the
                    ' lowest code when several of the doctor's sessions cover that time.
                    sessionCode = OPBillDAL.OpBillSql(cmd, "SELECT MIN(CSESSION.CS_CODE) FROM CSESSION, DOCSESSION WHERE CSESSION.CS_CODE = DOCSESSION.CS_CODE AND DOCSESSION.DO_CODE = ? AND DOCSESSION.SSC_MHCODE = ? " &
                                         "AND ? BETWEEN TO_NUMBER(TO_CHAR(CSN_STIME,'hh24mi')) AND TO_NUMBER(TO_CHAR(CSN_ETIME,'hh24mi'))", doCode, hoCode, CInt(visitDate.ToString("HHmm"))).ExecuteScalar() & ""
                End If
                If sessionCode = "" Then
                    ' If none of the doctor's sessions covers that time, any session covering it
                    ' is taken. If that also finds none, an empty session code is used.
                    sessionCode = OPBillDAL.OpBillSql(cmd, "SELECT MIN(CS_CODE) FROM CSESSION WHERE ? BETWEEN TO_NUMBER(TO_CHAR(CSN_STIME,'hh24mi')) AND TO_NUMBER(TO_CHAR(CSN_ETIME,'hh24mi'))",
                                         CInt(visitDate.ToString("HHmm"))).ExecuteScalar() & ""
                End If
                ' Val makes a missing or non-numeric token 0, which triggers generation below.
                Dim token As Integer = CInt(Val(oLine.tokenno & ""))
                If token <= 0 Then
                    ' Only the two fixed function names can be concatenated into this statement.
                    ' Time-based appointment mode uses GEN_TIME_TOKEN, and every other mode uses
                    ' GEN_TOKEN.
                    Dim sTokenFn As String = If(hosSettings.AppointmentMode = HospitalSettingsDto.AppointmentModes.Time, "GEN_TIME_TOKEN", "GEN_TOKEN")
                    token = CInt(Val(OPBillDAL.OpBillSql(cmd, "SELECT " & sTokenFn & "(?,?,?,?) FROM DUAL", visitDate.Date, doCode, sessionCode, hoCode).ExecuteScalar() & ""))
                End If
                If firstToken = 0 Then firstToken = token
                Dim docConType As String
                ' Central hospitals read the consultation type per hospital from DOCTOR_MULTI;
                ' others read it from DOCTOR.
                If hosSettings.CentralHospital Then
                    docConType = OPBillDAL.OpBillSql(cmd, "SELECT DOC_CONTYPE FROM DOCTOR_MULTI WHERE DO_CODE = ? AND MH_CODE = ?", doCode, hoCode).ExecuteScalar() & ""
                Else
                    docConType = OPBillDAL.OpBillSql(cmd, "SELECT DOC_CONTYPE FROM DOCTOR WHERE DO_CODE = ?", doCode).ExecuteScalar() & ""
                End If
                ' A result of 'Y' is stored as VSC_FIRST 'F', and any other result as 'R'.
                Dim visitStatus As String = OPBillDAL.OpBillSql(cmd, "SELECT CHK_PATVISITSTATUS(?,?,?,0,?) FROM DUAL", doCode, ptNo, visitSlno, hoCode).ExecuteScalar() & ""
                Dim rpcCnt As String = oLine.Rpc_Cnt & ""
                ' A line without its own counter borrows the counter of the first receipt line for
                ' the same doctor. For example, unnumbered receipt lines for D1 and D2 receive
                ' "001" and "002" in InsertVisitReceipt, so D2's visit line gets "002".
                If rpcCnt = "" AndAlso receiptSlno <> "" Then
                    Dim oFee As ReceiptDTO = receiptLines.FirstOrDefault(Function(l) (l.Do_Code & "") = doCode)
                    If oFee IsNot Nothing Then rpcCnt = oFee.Rpc_Cnt & ""
                End If
                ' Val makes a missing booking serial 0, which means no booking.
                Dim bkSlno As Long = CLng(Val(oLine.APBK_BKSLNO & ""))

                ' VISIT_DOCTORS holds one row per key and doctor, so a revisit that joins the key
                ' with the same doctor adds no second row. VISITDETL still gets a row.
                If CInt(OPBillDAL.OpBillSql(cmd, "SELECT COUNT(*) FROM VISIT_DOCTORS WHERE VSC_SLNOUNIQ = ? AND DO_CODE = ?", visitKey, doCode).ExecuteScalar()) = 0 Then
                    OPBillDAL.OpBillSql(cmd, "INSERT INTO VISIT_DOCTORS (VSC_SLNOUNIQ, DO_CODE, VSC_BILLSTATUS, DOC_MHCODE) VALUES (?, ?, 'N', ?)", visitKey, doCode, hoCode).ExecuteNonQuery()
                End If
                ' VSC_FEES is 'Y' only when a receipt counter was found. RPC_CACR comes from the
                ' receipt when one was written, otherwise from the visit. The referral doctor
                ' falls back to the visit's DO_NAME and DO_CODE, BK_SLNO is null without a
                ' booking, and VSD_LASTFEEDT is set to today only when a receipt exists.
                OPBillDAL.OpBillSql(cmd, "INSERT INTO VISITDETL (MH_CODE, DO_CODE, CS_CODE, VSN_TOKEN, VS_NO, VSD_DATE, VSC_SLNO, PT_NO, VSC_MARK, VSC_FEES, VSC_ENT, RPC_CNT, VSC_PATIENT, " &
                       "DOC_CONTYPE, CN_CODE, US_CODE, VSC_IND, VSN_ORDER, VSC_ADVBKFEE, VSC_ENTRY, VSC_FIRST, PRIORITY, RPC_CACR, VSC_REFDOCTOR, VSC_REFDOCODE, VSC_CONFEE_RENEWED, " &
                       "VSD_EDDATE, BK_SLNO, VSC_ROOMCODE, VSD_LASTFEEDT, VSC_OPDCODE, VSD_APPTIME, VSD_TOAPPTIME, VSC_REFREQDOCODE, VSC_REFREQHOCODE, VSC_ECCODE, VSC_ECCODE_START, " &
                       "VSC_TAXREQ, VSN_SERIALNO, PTC_STANDBY) " &
                       "VALUES (?, ?, ?, ?, ?, ?, ?, ?, 'N', ?, 'V', ?, 'N', ?, ?, ?, 'N', ?, 'N', 'V', ?, 'N', ?, ?, ?, ?, SYSDATE, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
                       hoCode, doCode, sessionCode, token, visitNo, visitDate.Date, visitSlno, ptNo, If(rpcCnt <> "", "Y", "N"), rpcCnt, docConType, cnCode, userCode,
                       _visitDto.vsn_Order, If(visitStatus = "Y", "F", "R"), If(_receipt IsNot Nothing AndAlso receiptSlno <> "", _receipt.Rpc_Cacr, If(_visitDto.rpc_Cacr, "")),
                       If(oLine.RefDoctor, _visitDto.DO_NAME), If(oLine.RefDoctorcode, _visitDto.DO_CODE), _visitDto.vsc_confeeRenewd,
                       If(bkSlno > 0, CObj(bkSlno), DBNull.Value), If(String.IsNullOrEmpty(oLine.roomcode), _visitDto.vsc_RoomCode, oLine.roomcode),
                       If(receiptSlno <> "", CObj(Date.Today), DBNull.Value), _visitDto.vsc_OpdCode, oLine.VSD_APPTIME, oLine.VSD_TOAPPTIME, _visitDto.VSC_REFREQDOCODE,
                       _visitDto.VSC_REFREQHOCODE, _visitDto.VSC_ECCODE, _visitDto.VSC_ECCODE_START, _visitDto.VSC_TAXREQ, _visitDto.vsn_SerialNo, _visitDto.ptc_StandBy).ExecuteNonQuery()
                ' The booked slot for this hospital is marked used and tied to the visit serial.
                If bkSlno > 0 Then
                    OPBillDAL.OpBillSql(cmd, "UPDATE ADVBOOKBLCK SET PTC_MARK = 'Y', VSC_SLNO = ? WHERE BK_SLNO = ? AND LH_CODE = ?", visitSlno, bkSlno, hoCode).ExecuteNonQuery()
                End If
            Next

            If receiptSlno <> "" Then
                ' A Nothing advance list is treated as empty. Only SaveRevisit can supply
                ' advances.
                For Each oAdvance As BillingDto In If(_ListAdvance, New List(Of BillingDto))
                    ' Advances without an Ar_Slno are skipped. Val turns an empty amount into 0.
                    If String.IsNullOrEmpty(oAdvance.Ar_Slno) Then Continue For
                    OPBillDAL.OpBillSql(cmd, "INSERT INTO OPBILLADV (OPC_SLNO, AR_SLNO, OAC_AMOUNT, OAC_CANCEL, OAC_MHCODE, OAC_MODULE) VALUES (?, ?, ?, 'N', ?, 'OPR')",
                           receiptSlno, oAdvance.Ar_Slno, Val(oAdvance.Oac_Amount & ""), hoCode).ExecuteNonQuery()
                Next
                ' Credit given to the patient on this receipt is added to the open OP credit limit
                ' (the row RegistrationDAL reads by patient, customer and hospital).
                If _CreditLimitDto IsNot Nothing AndAlso _receipt.Rpn_Credit > 0 Then
                    ' The customer comes from the credit-limit DTO, otherwise from the receipt's
                    ' Cu_Code.
                    Dim cuCode As String = If(String.IsNullOrEmpty(_CreditLimitDto.CU_CODE), _receipt.Cu_Code & "", _CreditLimitDto.CU_CODE)
                    ' Only an open row, with CREDIT_STATUS 'N' or null, is increased.
                    Dim nRows As Integer = OPBillDAL.OpBillSql(cmd, "UPDATE OPCREDITLIMIT SET CREDIT_GIVEN = NVL(CREDIT_GIVEN,0) + ? WHERE PT_NO = ? AND CU_CODE = ? AND OPC_MHCODE = ? AND NVL(CREDIT_STATUS,'N') = 'N'",
                                                  _receipt.Rpn_Credit, ptNo, cuCode, hoCode).ExecuteNonQuery()
                    ' With no open row and a positive limit, a new row starts with this receipt's
                    ' credit as its given amount. For example, credit 500 and limit 2000 give a
                    ' row with limit 2000 and given 500. With a limit of 0 or less, nothing is
                    ' recorded.
                    If nRows = 0 AndAlso Val(_CreditLimitDto.CREDIT_LIMIT & "") > 0 Then
                        OPBillDAL.OpBillSql(cmd, "INSERT INTO OPCREDITLIMIT (PT_NO, FROM_DATE, TO_DATE, CREDIT_LIMIT, CREDIT_GIVEN, CU_CODE, CREDIT_STATUS, US_CODE, OPC_MHCODE, EDDATE) VALUES (?, ?, ?, ?, ?, ?, 'N', ?, ?, SYSDATE)",
                               ptNo, _CreditLimitDto.FROM_DATE, _CreditLimitDto.TO_DATE, Val(_CreditLimitDto.CREDIT_LIMIT & ""), _receipt.Rpn_Credit, cuCode, userCode, hoCode).ExecuteNonQuery()
                    End If
                End If
            End If

            ' A kiosk registration converted here is marked with the patient number.
            If _receipt IsNot Nothing AndAlso Val(_receipt.KioskPtNo & "") > 0 Then
                ' Val lets a missing or non-numeric KioskPtNo fail the "> 0" test above. The
                ' PATREGISTRATION row that SaveKioskRegistration wrote then receives the new
                ' patient number.
                OPBillDAL.OpBillSql(cmd, "UPDATE PATREGISTRATION SET PRC_PTNO = ? WHERE PR_NO = ?", ptNo, CInt(Val(_receipt.KioskPtNo))).ExecuteNonQuery()
            End If

            ' The visit numbers are copied back only after a successful commit. Values set
            ' earlier, such as the policy serials, the patient's VisitSlno and the receipt's
            ' serial and number, stay on their DTOs even when a later step rolls back.
            oTransaction.Commit()
            cn.Close()
            _visitDto.VisitSlNo = visitSlno
            _visitDto.VisitSlNoUnique = visitKey
            _visitDto.VisitNo = visitNo
            _visitDto.rpc_sLno = receiptSlno
            ' vsn_Token is overwritten only when a nonzero token was obtained.
            If firstToken > 0 Then _visitDto.vsn_Token = firstToken
            Return True
        Catch ex As Exception
            ' The transaction is Nothing if the failure came before BeginTransaction, for example
            ' in Open, so there is nothing to roll back.
            If oTransaction IsNot Nothing Then oTransaction.Rollback()
            ' The log entry includes the request's RawUrl, so this path relies on
            ' HttpContext.Current.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers see one fixed message, with the real cause kept as InnerException.
            Throw New Exception("Failed to Save Visit", ex)
        Finally
            ' Disposing the connection also closes it on the failure path, where Close was not
            ' reached.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ' Adds one PATINSURANCE row (InsuranceDto or TopInsuranceDto, read late-bound through the
    ' members the two share) under the next gen_parequest_slno number, as VisitDAL.SaveVisit does.
    Private Function InsertVisitPolicy(ByVal cmd As OleDbCommand, ByVal p As Object, ByVal ptNo As String, ByVal sTopUp As String, ByVal hoCode As String, ByVal userCode As String, ByVal visitDate As Date) As String
        ' The year passed is the visit date's year, not today's.
        Dim sNo As String = OPBillDAL.OpBillSql(cmd, "SELECT GEN_PAREQUEST_SLNO(?,?) FROM DUAL", visitDate.Year, hoCode).ExecuteScalar() & ""
        ' An empty generator result falls back to the current year plus "000001". That value then
        ' loses its first two characters like any other result.
        If sNo = "" Then sNo = Date.Today.Year & "000001"
        ' Math.Min keeps Substring valid for results shorter than two characters: "7" gives just
        ' the hospital code. "AB00042" with hoCode "H1" gives "H100042".
        Dim sSlno As String = hoCode & sNo.Substring(Math.Min(2, sNo.Length))
        ' Because p is Object, every member is resolved at run time. A member missing on the
        ' passed type throws, and the caller rolls back. CDate throws on an empty or unparsable
        ' FromDate or ToDate. CBool(SchemeBasedOnTPA) maps to 'T' or 'P'. sTopUp is empty for the
        ' top-up policy itself and for a main policy without one.
        OPBillDAL.OpBillSql(cmd, "INSERT INTO PATINSURANCE (INS_SLNO, PT_NO, IN_CODE, TP_CODE, TPA_ID, PO_CODE, POC_TYPE, INS_POLICYNO, INC_MEMBERID, OR_CODE, VISIT_REASON, " &
               "IND_PFDATE, IND_PTO, OP_COPAYMENTPER, PH_COPAYMENTPER, OP_CONCOPAYMENTPER, OP_COPAYFORALL, OP_COPERBASEDON, IND_MAXLIMIT, OP_MAXCEILING, OPN_DEDUCTPER, " &
               "OPN_PRODEDUCTPER, OPN_PHDEDUCTPER, OP_DEDUCTAMT, OPN_PRODEDUCTAMT, OPN_PHDEDUCTAMT, IND_IPMAXLIMIT, IP_COPERBASEDON, IP_COPAYMENTPER, PHIP_COPAYMENTPER, " &
               "INC_SCHEMEBASEDON, INS_CARDFILENAME, INS_CARDPATH, PTC_COPAYDED_INSSLNO, PTC_MHCODE, US_CODE, EDDATE) " &
               "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, SYSDATE)",
               sSlno, If(String.IsNullOrEmpty(p.PatientNo), ptNo, p.PatientNo), p.InsuranceCode, p.TPACode, p.TPAId, p.PolicyCode, p.PolicyType, p.PolicyNumber,
               p.InsuranceMemberID, p.OrganisationCode, p.Reason, CDate(p.FromDate), CDate(p.ToDate), p.OPCoPaymentPer, p.PHCoPaymentPer,
               p.OPConsultCoPaymentPer, p.OPCopayForAll, p.OPCoPerBasedOn, p.MaxLimit_OP, p.CopayCeiling_OP, p.OpDeductPer, p.OpDeductProcPer, p.OpDeductPhPer,
               p.OPDeductAmt, p.OpDeductProcAmount, p.OpDeductPhAmount, p.IpMaxLimit, p.IPCoPerBasedOn, p.IPCoPayProcPer, p.IPCoPayPHPer,
               If(CBool(p.SchemeBasedOnTPA), "T", "P"), p.FtpCardFileName, p.FtpCardFilePath, sTopUp, hoCode, userCode).ExecuteNonQuery()
        Return sSlno
    End Function

    ' Writes the visit's receipt on the caller's transaction: RPC_SLNO from GEN_RPCSLNO, RP_NO from
    ' GEN_RPNO, the RECEIPTMAST row (VSC_SLNO = visit key, as SaveRevisitList links it) and one
    ' RECEIPTDETL row per line. Sets the serial and number back on _receipt; returns the serial.
    Private Function InsertVisitReceipt(ByVal cmd As OleDbCommand, ByVal _receipt As ReceiptDTO, ByVal lines As List(Of ReceiptDTO), ByVal ptNo As String, ByVal visitKey As String, ByVal hoCode As String, ByVal userCode As String, ByVal cnCode As String, ByVal _visitDto As VisitDto) As String
        With _receipt
            ' The receipt serial generator receives the current year as a string. The receipt
            ' number comes from bill code, cash/credit flag, patient flag and hospital.
            .Rpc_SlNo = OPBillDAL.OpBillSql(cmd, "SELECT GEN_RPCSLNO(?,?) FROM DUAL", DateTime.Now.Year.ToString(), hoCode).ExecuteScalar() & ""
            .rp_no = OPBillDAL.OpBillSql(cmd, "SELECT GEN_RPNO(?,?,?,?) FROM DUAL", .Bl_Code, .Rpc_Cacr, .Rpc_Patient, hoCode).ExecuteScalar() & ""
            .Pt_No = ptNo
            .Vsc_SlNo = visitKey
            ' The filled Cn_Code also serves as the fallback collection counter below.
            If String.IsNullOrEmpty(.Cn_Code) Then .Cn_Code = cnCode
            ' RPD_DATE, the collection date and the financial year all use the database SYSDATE
            ' rather than visitDate. Insurance and scheme fall back to the visit's values, and the
            ' collecting user falls back to userCode.
            OPBillDAL.OpBillSql(cmd, "INSERT INTO RECEIPTMAST (RP_NO, BL_CODE, RPD_DATE, RPC_TYPE, RPC_SLNO, RPC_CACR, RPC_ENT, CN_CODE, SA_CODE, PT_NO, PTC_NAME, CU_CODE, DO_CODE, " &
                   "RPN_GROAMT, RPN_DISAMT, RPN_NETAMT, RPC_PATIENT, RPC_FINYEAR, US_CODE, MH_CODE, VSC_SLNO, INS_SLNO, SC_CODE, RPN_TOTDEDUCT, RPN_TOTCOPAYMENT, " &
                   "RPN_PTPAYABLE, RPN_CREDIT, RPN_CASH, RPN_CHEQUE, RPN_CARD, RPC_EMPCODE, CMT_CODE, RPC_NAME, RPC_ACCNO, RPD_CHQDATE, RPC_NO, RPC_CARDNO, RPC_CARDNAME, " &
                   "RPD_EXPDATE, RPC_MACHINE, RPC_OSUSER, RPC_MODULE, RPC_INHOUSE, RPC_OPDCODE, RPC_CARDAPPCODE, RPC_CCAUTHCODE, RPN_COLLEDCASH, RPN_BALANCECASHRETURN, " &
                   "RPC_USERREMARKS, RPC_COPERBASEDON, RPC_COLLUSCODE, RPD_COLLDATE, RPC_COLLCNCODE, RPN_ACTCREDIT, RPC_BANKTRANSTYPE, BP_CODE, BKC_CODE, SW_CODE, " &
                   "RPC_STAFFCREDIT, RPC_CUSTAPPROVALNO, RPC_TAXONNET, RPN_TOTTAX, RPN_TOTTAXCH, RPN_TOTTAXCR, RPN_TAXSPLIT1, RPN_TAXSPLIT2, RPN_ADVAMOUNT, " &
                   "RPC_BILLNOPREFIX, RPC_SWBKCODE, RPC_PTCODE) " &
                   "VALUES (?, ?, SYSDATE, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, FN_GETFINYEAR(SYSDATE), ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, " &
                   "?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, SYSDATE, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
                   .rp_no, .Bl_Code, .Rpc_Type, .Rpc_SlNo, .Rpc_Cacr, .Rpc_Ent, .Cn_Code, .Sa_Code, ptNo, .Ptc_Name, .Cu_Code, .Do_Code,
                   .Rpn_GroAmt, .Rpn_DisAmt, .Rpn_NetAmt, .Rpc_Patient, userCode, hoCode, visitKey, If(String.IsNullOrEmpty(.Ins_SlNo), _visitDto.InsuranceNo, .Ins_SlNo),
                   If(String.IsNullOrEmpty(.Sc_Code), _visitDto.SchemeCode, .Sc_Code), .Rpn_TotDeduct, .Rpn_TotCoPayment,
                   .Rpn_PtPayable, .Rpn_Credit, .Rpn_Cash, .Rpn_Cheque, .Rpn_Card, .Rpc_EmpCode, .Cmt_Code, .Rpc_Name, .Rpc_AccNo, .Rpd_ChqDate, .Rpc_No, .Rpc_CardNo, .Rpc_CardName,
                   .Rpd_ExpiryDate, .Rpc_Machine, .Rpc_OsUser, .Rpc_Module, .Rpc_InHouse, .Rpc_OpdCode, .Rpc_CardAppCode, .Rpc_CcAuthCode, .Rpn_CollectedCash, .Rpn_BalanceCashReturn,
                   .Rpc_userRemark, .Rpc_Coperbasedon, If(String.IsNullOrEmpty(.RPC_COLLUSCODE), userCode, .RPC_COLLUSCODE), If(String.IsNullOrEmpty(.RPC_COLLCNCODE), .Cn_Code, .RPC_COLLCNCODE),
                   .Rpn_Actcredit, .Rpc_Banktranstype, .Bp_Code, .Bkc_Code, .Sw_Code,
                   .Rpc_Staffcredit, .Rpc_Custapprovalno, .Rpc_Taxonnet, .Rpn_Tottax, .Rpn_Tottaxch, .Rpn_Tottaxcr, .Rpn_Taxsplit1, .Rpn_Taxsplit2, .Advance,
                   .BillnoPrefix, .Rpc_swbkcode, .Rpc_PtCode).ExecuteNonQuery()

            Dim lineNo As Integer = 0
            For Each oLine As ReceiptDTO In lines
                lineNo += 1
                ' Counters follow the position among the kept lines, and a line that already has a
                ' counter keeps it while the position still advances. Lines with no counter, "005"
                ' and no counter therefore get "001", "005" and "003".
                If String.IsNullOrEmpty(oLine.Rpc_Cnt) Then oLine.Rpc_Cnt = lineNo.ToString("000")
                ' Each line receives the header's serial and number. SaveRegistrationVisit later
                ' reads these lines to find a doctor's fee counter.
                oLine.Rpc_SlNo = .Rpc_SlNo
                oLine.rp_no = .rp_no
                ' The cash/credit flag and doctor fall back to the header's values when a line
                ' lacks them. Quantity, deduction and copayment values pass through Val, so empty
                ' ones become 0.
                OPBillDAL.OpBillSql(cmd, "INSERT INTO RECEIPTDETL (RP_NO, BL_CODE, RPD_DATE, PT_NO, RPC_SLNO, RPC_CNT, RPC_CACR, RPC_CODE, DO_CODE, PD_CODE, RPC_PATIENT, RPN_QTY, RPN_RATE, " &
                       "RPN_GROAMT, RPN_DISPER, RPN_DISAMT, RPN_NETAMT, US_CODE, MH_CODE, RPC_SCHEME, RPN_DEDUCT, OPN_DEDUCTPER, RPN_COPAYMENT, RPN_COPAYMENTPER, DC_CODE, DA_CODE, " &
                       "RPC_TAXCODE, RPN_TAXPER, RPN_TAXSPLITPER, RPN_TOTTAX, RPN_TOTTAXCH, RPN_TOTTAXCR, RPN_TAXSPLIT1, RPN_TAXSPLIT2, RPN_TAXSPLIT1CH, RPN_TAXSPLIT2CH, " &
                       "RPN_TAXSPLIT1CR, RPN_TAXSPLIT2CR) " &
                       "VALUES (?, ?, SYSDATE, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
                       .rp_no, .Bl_Code, ptNo, .Rpc_SlNo, oLine.Rpc_Cnt, If(String.IsNullOrEmpty(oLine.Rpc_Cacr), .Rpc_Cacr, oLine.Rpc_Cacr), oLine.Rpc_Code,
                       If(String.IsNullOrEmpty(oLine.Do_Code), .Do_Code, oLine.Do_Code), oLine.Pd_Code, .Rpc_Patient, Val(oLine.RPN_QTY & ""), oLine.Rpn_Rate,
                       oLine.Rpn_GroAmt, oLine.Rpn_DisPerc, oLine.Rpn_DisAmt, oLine.Rpn_NetAmt, userCode, hoCode, oLine.Rpc_Scheme, Val(oLine.Rpn_Deduct & ""),
                       Val(oLine.Rpn_DeductPer & ""), Val(oLine.Rpn_Copayment & ""), Val(oLine.Rpn_CopaymentPer & ""), oLine.Dc_Code, oLine.Da_Code,
                       oLine.Rpc_Taxcode, oLine.Rpn_Taxper, oLine.Rpn_Taxsplitper, oLine.Rpn_Tottax, oLine.Rpn_Tottaxch, oLine.Rpn_Tottaxcr, oLine.Rpn_Taxsplit1,
                       oLine.Rpn_Taxsplit2, oLine.Rpn_Taxsplit1ch, oLine.Rpn_Taxsplit2ch, oLine.Rpn_Taxsplit1cr, oLine.Rpn_Taxsplit2cr).ExecuteNonQuery()
            Next
            Return .Rpc_SlNo
        End With
    End Function

#End Region

#Region "Kiosk registration"

    ''' <summary>
    ''' Adds a kiosk self-registration to PATREGISTRATION, the row GetKIOSKRegPatients reads back
    ''' (PRC_PTNO stays empty until the patient is registered), under the next PR_NO (as
    ''' GetKRPatientNo gives it), set back on the DTO and returned. ImageData (the signature, as
    ''' sent) goes to PRC_SIGNIMAGE with PRC_SIGNED 'Y'. Nothing after a logged error.
    ''' </summary>
    Public Function SaveKioskRegistration(ByVal KIOSKRegDTO As KIOSkRegistrationDTO) As KIOSkRegistrationDTO
        Dim clsAppSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim trans As OleDbTransaction = Nothing
        Try
            con.ConnectionString = clsAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            trans = con.BeginTransaction
            cmd.Transaction = trans
            With KIOSKRegDTO
                ' The first registration gets 1 from NVL(MAX,0)+1, and the number is read inside
                ' this transaction.
                .PRNo = CInt(OPBillDAL.OpBillSql(cmd, "SELECT NVL(MAX(PR_NO),0)+1 FROM PATREGISTRATION").ExecuteScalar())
                ' An empty or Nothing ImageData gives PRC_SIGNED 'N' and a null PRC_SIGNIMAGE.
                Dim bSigned As Boolean = Not String.IsNullOrEmpty(.ImageData)
                ' Values bind by position: .Relative fills PRC_RELATION, .Gender fills PRC_SEX,
                ' .Relation fills RE_CODE, .RefHosCode fills PRC_REFREQHOCODE and .RefDoctor fills
                ' PRC_REFREQDOCODE. PRC_PTNO is not in the column list.
                OPBillDAL.OpBillSql(cmd, "INSERT INTO PATREGISTRATION (PR_NO, PRD_DATE, SA_CODE, PRC_PTNAME, PRD_DOB, PRN_YEARAGE, PRN_MONTHAGE, PRN_DAYAGE, MS_CODE, PRC_RELATION, PRC_SEX, " &
                       "RE_CODE, DP_CODE, DO_CODE, PRC_MOBILE, PRC_LOPHONE, PRC_EMAIL, OC_CODE, RL_CODE, PRC_PLACEOFWORK, PRC_LOADD1, PRC_LOADD2, PRC_LOADD3, PRC_LOADD4, " &
                       "RG_CODE, PRC_DTCODE, ST_CODE, PRC_LOPIN, PRC_PRADD1, PRC_PRADD2, PRC_PRADD3, PRC_PRADD4, PRC_PRADD5, PRC_PRRGCODE, PRC_PRDTCODE, PRC_PRSTCODE, " &
                       "PRC_PRPIN, NC_CODE, PRC_CONSENTAPROVEDBY, PRC_CONSIGNEDREL_CODE, PRC_AADHAARID, PRC_REFREQHOCODE, PRC_REFREQDOCODE, PRC_SIGNED, PRC_SIGNIMAGE) " &
                       "VALUES (?, SYSDATE, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
                       .PRNo, .SalutationCode, .PatientName, .DOB, .YearAge, .MonthAge, .DayAge, .MaritalStatus, .Relative, .Gender,
                       .Relation, .DeptCode, .DoctorCode, .MobileNo, .LocalPhoneNo, .Email, .Occupation, .ReligionCode, .PlaceofWork, .LOAddress1, .LOAddress2, .LOAddress3, .LOAddress4,
                       .LORegion, .LODistrict, .LOState, .LOPIN, .PRAddress1, .PRAddress2, .PRAddress3, .PRAddress4, .PRAddress5, .PRRegion, .PRDistrict, .PRState,
                       .PRPIN, .NationalityCode, .ConcentApprovedBy, .ConcentRelation, .AadhaarID, .RefHosCode, .RefDoctor, If(bSigned, "Y", "N"),
                       If(bSigned, CObj(.ImageData), DBNull.Value)).ExecuteNonQuery()
            End With
            trans.Commit()
            con.Close()
            Return KIOSKRegDTO
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            clsAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike SaveRegistrationVisit, failure is reported by returning Nothing instead of
            ' throwing, so callers must test the result.
            Return Nothing
        Finally
            cmd.Dispose()
            con.Close()
        End Try
    End Function

#End Region

#Region "Invoices"

    ''' <summary>
    ''' The invoices of one kind made between dFromDate and dTodate (whole days) in the session's
    ''' hospital, not cancelled, by bill date: BillType OPR (registration/consultation receipts,
    ''' RECEIPTMAST), OPC (OP bills, OPBILLMAST), BIL (lab/procedure bills, BILLMAST), PBL
    ''' (pharmacy bills, PBILLMAST) or IP/IPC (discharge bills, DISBILLMAST). Columns: BLTYPE,
    ''' BILLSLNO, BILLNO, DISPBILLNO, BILLDATE, PT_NO, PTC_PTNAME, CU_CODE, CUC_NAME, CACR, NETAMT,
    ''' CREDITAMT. An empty table for another kind; Nothing on error.
    ''' </summary>
    Public Function GetInvoiceDetails(ByVal BillType As String, ByVal dFromDate As Date, ByVal dTodate As Date) As DataTable
        Dim clsAppSettings As New AppSettings
        Dim Con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        ' These names are filled only from the fixed cases below and then spliced into the query
        ' text.
        Dim sTable As String = "", sSlno As String = "", sNo As String = "", sDisp As String = "", sDate As String = ""
        Dim sName As String = "", sCacr As String = "", sNet As String = "", sCredit As String = "", sCancel As String = "", sLabel As String = BillType & ""
        Try
            ' The match ignores case. A Nothing BillType becomes "" and returns an empty table
            ' with no columns before any connection opens.
            Select Case sLabel.ToUpper
                Case "OPR"
                    sTable = "RECEIPTMAST" : sSlno = "RPC_SLNO" : sNo = "RP_NO" : sDisp = "RPC_DISPBILLNO" : sDate = "RPD_DATE" : sName = "PTC_NAME"
                    sCacr = "RPC_CACR" : sNet = "RPN_NETAMT" : sCredit = "RPN_CREDIT" : sCancel = "RPC_CANCEL"
                Case "OPC"
                    ' OP bills have no name column of their own, so an empty sName makes the name
                    ' fall back to NULL.
                    sTable = "OPBILLMAST" : sSlno = "OPC_SLNO" : sNo = "OP_NO" : sDisp = "OPC_DISPBILLNO" : sDate = "OPD_DATE" : sName = ""
                    sCacr = "OPC_CACR" : sNet = "OPN_NETAMT" : sCredit = "OPN_CREDIT" : sCancel = "OPN_CANCEL"
                Case "BIL"
                    sTable = "BILLMAST" : sSlno = "BMC_SLNO" : sNo = "BM_NO" : sDisp = "BMC_DISPBILLNO" : sDate = "BMD_DATE" : sName = "PTC_NAME"
                    sCacr = "BMC_CACR" : sNet = "BMN_NETAMT" : sCredit = "BMN_CREDIT" : sCancel = "BMC_CANCEL"
                Case "PBL"
                    ' Pharmacy bills have no separate display number, so BM_NO serves as both
                    ' BILLNO and DISPBILLNO.
                    sTable = "PBILLMAST" : sSlno = "BMC_SLNO" : sNo = "BM_NO" : sDisp = "BM_NO" : sDate = "BMD_DATE" : sName = "HOC_PTNAME"
                    sCacr = "BMC_CACR" : sNet = "BMN_NETAMT" : sCredit = "BMN_CREDIT" : sCancel = "BMC_CANCEL"
                Case "IP", "IPC"
                    sTable = "DISBILLMAST" : sSlno = "DMC_SLNO" : sNo = "DM_NO" : sDisp = "DMC_DISPBILLNO" : sDate = "DMD_DATE" : sName = ""
                    ' Both "IP" and "IPC" are labelled "IPC" in the BLTYPE column.
                    sCacr = "DMC_CACR" : sNet = "DMN_NETAMT" : sCredit = "DMN_CREDIT" : sCancel = "DMC_CANCEL" : sLabel = "IPC"
                Case Else
                    Return dt
            End Select

            Con.ConnectionString = clsAppSettings.GetConnectionString
            Con.Open()
            cmd.Connection = Con
            Dim sQuery As String = "SELECT '" & sLabel.ToUpper & "' BLTYPE, B." & sSlno & " BILLSLNO, B." & sNo & " BILLNO, B." & sDisp & " DISPBILLNO, B." & sDate & " BILLDATE, B.PT_NO, "
            ' The PATIENT name wins, and the bill's own name column is used when the bill has no
            ' matching patient.
            sQuery &= "NVL(P.PTC_PTNAME, " & If(sName = "", "NULL", "B." & sName) & ") PTC_PTNAME, B.CU_CODE, C.CUC_NAME, B." & sCacr & " CACR, "
            sQuery &= "NVL(B." & sNet & ",0) NETAMT, NVL(B." & sCredit & ",0) CREDITAMT "
            sQuery &= "FROM " & sTable & " B, PATIENT P, CUSTOMER C "
            ' The (+) outer joins keep bills with no matching patient or customer. A null cancel
            ' flag counts as not cancelled.
            sQuery &= "WHERE P.PT_NO(+) = B.PT_NO AND C.CU_CODE(+) = B.CU_CODE AND NVL(B." & sCancel & ",'N') = 'N' "
            sQuery &= "AND B." & sDate & " >= ? AND B." & sDate & " <= ? AND B.MH_CODE = ? "
            sQuery &= "ORDER BY B." & sDate & ", B." & sNo
            cmd.Parameters.AddWithValue("?", dFromDate.Date)
            ' The end date is widened to 23:59:59 of dTodate, so bills made at any time on the
            ' last day are included.
            cmd.Parameters.AddWithValue("?", dTodate.Date.AddDays(1).AddSeconds(-1))
            ' The hospital comes from the session's HOCODE, not from a parameter.
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HOCODE") & "")
            cmd.CommandText = sQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Con.Close()
            Return dt
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' An error returns Nothing, whereas an unknown bill kind returns an empty table, so
            ' callers can tell the two apart.
            Return Nothing
        Finally
            cmd.Dispose()
            Con.Close()
        End Try
    End Function

#End Region

End Class
