' Records a portal-paid or free outpatient revisit for one patient. It builds a visit record, a
' set of fee line items and a receipt header, then passes them together to
' RegistrationBLL.SaveRevisit. The single method first reads and checks the portal settings, the
' payment gateway and the patient. It then takes the doctor, session and token from today's
' advance booking, or else from the patient's last visit and the gateway info. Renewal and
' consultation lines go into one list and the registration line into a second list, while the
' shared header sums their fees and sets payer fields by patient type. Any exception, including
' the validation throws, is logged and turns into a False result.
#Region "Imports"
Imports System.IO
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.Security
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.Page
Imports System.Web.HttpContext
Imports System.Globalization
Imports SautinSoft.Document
Imports System.Net.Mail
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography
#End Region


Partial Public Class OnlinePaymentBLL

    ''' <summary>
    ''' Returns True only when SaveRevisit reports success; every failure, whether a validation
    ''' throw or a data error, ends in the Catch and returns False. _pgInfo supplies the hospital
    ''' code, the registration and consultation fees, the fallback doctor and session, the gateway
    ''' id and the order id. Its Token property is written back with the token the visit uses, so a
    ''' caller can read that token after the call.
    ''' </summary>
    Public Function SaveFreeVisit(ByVal _pgInfo As PGInfo, ByVal _PatientID As String) As Boolean
        ' Created before the Try block so the Catch handler can still use it to write the error
        ' log.
        Dim AppSettings As New AppSettings
        Try
            Dim obj As New ClassDbFunctions
            Dim BL As New PortalUserBLL

            Dim DA As New OnlinePaymentDAL
            Dim dtPortalSettings As New DataTable
            Dim dtPaymentGateway As New DataTable
            Dim portalAppointmnetDTO As New PortalAppointmnetDTO
            Dim PortalBL As New PortalUserBLL

            Dim cn_Code As String = ""
            Dim BL_CODE As String = ""
            Dim Ba_Code As String = ""
            Dim AppFee As Double = 0.0
            Dim conCode As String = ""
            Dim RccAuth As String = "0"
            Dim dtResult As New DataTable
            Dim visitDTO As New VisitDto
            Dim ReceiptDTO As New ReceiptDTO

            Dim regCode As String = ""
            Dim bookingfee As String = "0"
            'Declaration
            Dim IsEdited As New ArrayList
            Dim IsRemoved As New ArrayList
            Dim IsSaved As New ArrayList
            Dim reg_Disc_Amount As Double = 0.0
            Dim AppSetBL As New SettingsBLL
            Dim strDocMRDNo As String = ""
            Dim strde_Code As String = ""
            Dim strAppointmentCode As String = ""
            Dim vsc_TokenNo As String = ""
            Dim AppNeed As String = "N"
            Dim RegBL As New RegistrationBLL
            Dim dtPatient As New DataTable
            Dim lstReceipt As New List(Of ReceiptDTO)
            Dim strReg_PD_CODE As String = ""
            Dim strCON_PD_CODE As String = ""
            Dim strREN_PD_CODE As String = ""
            Dim strADV_PD_CODE As String = ""
            Dim strMLC_PD_CODE As String = ""
            Dim strSpl_PD_CODE As String = ""
            Dim RegFee As Double = 0.0
            Dim FreeVisitConsFee As Double = 0.0
            Dim regGrosAmt As Double = 0.0
            Dim TotalAmt As Double = 0.0
            Dim totalDisc As Double = 0.0
            Dim TotalNetAmount As Double = 0.0

            Dim hospDecimalBLL As New HospitalBLL
            Dim criteria As New Criteria
            Dim hospDto As New HospitalDto
            Dim totalCollected As Double = 0
            Dim lstReceipt1 As New List(Of ReceiptDTO)

            Dim docBL As New DoctorBLL
            Dim dtReceiptno As New DataTable
            Dim dtDocSession As New DataTable
            Dim hosDTO As New HospitalSettingsDto
            Dim Slno As Integer = 1
            Dim ObjSettings As New SettingsBLL
            Dim PatBL As New PatientDto
            Dim AppBooked As String = "N"
            Dim AppSlno As String = ""

            Dim vsc_ActSlNo As String
            Dim dabtCode As String
            Dim strDcCode As String
            Dim CopaymentAmount As Decimal
            Dim DeductAmt As Decimal
            Dim strUpdateFlag As String
            Dim con_Updateflag As String
            Dim VSD_APPDATE As Date
            Dim strSlNo As String
            Dim sessionCode As String
            Dim strVisitSLNO As String
            Dim ConsNetAmt As Decimal

            Dim patID As String
            Dim strPType As String
            Dim pt_Type As String
            Dim sc_code As String
            Dim renewalDate As Date
            Dim reg_hidden_ToDate As Date
            Dim patientName As String
            Dim salutationCode As String
            Dim doCode As String
            Dim dpCode As String
            Dim strDeptDesc As String
            Dim strDoctorName As String
            Dim strSessionDesc As String
            Dim strTokenOrTime As String
            Dim strtime As String
            Dim PrevVisitSlno As String
            Dim strMLC As String
            Dim tokenno As String
            Dim tokenType As String
            Dim drVisit As DataRow()

            'Get the portal settings
            dtPortalSettings = BL.GetPortalSettings(_pgInfo.HoCode)

            ' Takes the first hospital record returned for an empty Criteria. Only its
            ' HospitalDecimal value is used below, as the number of decimal places for amounts.
            hospDto = hospDecimalBLL.Retrieve(criteria)(0)

            Dim Decimal_point As String

            ' Decimal_point holds the decimal-place count as text. Every FormatNumber call below
            ' passes it as the digits-after-decimal argument, with digit grouping turned off. For
            ' example, with a value of 2, a fee of 1250 formats as 1250.00.
            Decimal_point = Convert.ToDecimal(hospDto.HospitalDecimal)

            patID = _PatientID
            RegFee = _pgInfo.RegFee
            FreeVisitConsFee = _pgInfo.ConsFee
            ' The hospital's default patient type is the starting value of strPType and is kept
            ' later when the patient row has a null PT_CODE.
            hosDTO = AppSetBL.GetHospitalSettings
            strPType = hosDTO.DefaultPatientType

            ' Each of these settings checks throws, so a missing settings row or a null user,
            ' outlet or counter code reaches the Catch and the method returns False with a logged
            ' message.
            If IsNothing(dtPortalSettings) Then
                Throw New Exception("Unable to get portal settings")
            End If
            If dtPortalSettings.Rows.Count = 0 Then
                Throw New Exception("Unable to get portal settings")
            End If
            'portal user code from settings

            If IsDBNull(dtPortalSettings.Rows(0)("PSC_DEFPORTALUSCODE")) Then

                Throw New Exception("Portal user not set in portal settings")
            End If
            'portal outlet code from settings
            If IsDBNull(dtPortalSettings.Rows(0)("PSC_DEFPORTALOUCODE")) Then

                Throw New Exception("Portal outlet not set in portal settings")
            End If

            'OP Counter code from settings
            If IsDBNull(dtPortalSettings.Rows(0)("PSC_OPCNTRCODE")) Then
                Throw New Exception("OP Counter not set in portal settings")
            End If

            ' The OP counter code is later stamped on both the visit and the receipt header, and
            ' it is used to find the billing code of that counter.
            cn_Code = dtPortalSettings.Rows(0)("PSC_OPCNTRCODE") & ""
            ' The advance, consultation and registration codes are read only when configured. The
            ' amount or flag paired with each one is set to zero in the same step.
            If Not IsDBNull(dtPortalSettings.Rows(0)("PSC_ADVCODE")) Then
                Ba_Code = dtPortalSettings.Rows(0)("PSC_ADVCODE")
                AppFee = 0.0
            End If
            If Not IsDBNull(dtPortalSettings.Rows(0)("PSC_CONCODE")) Then
                conCode = dtPortalSettings.Rows(0)("PSC_CONCODE")
                RccAuth = "0"
            End If
            If Not IsDBNull(dtPortalSettings.Rows(0)("PSC_REGCODE")) Then

                regCode = dtPortalSettings.Rows(0)("PSC_REGCODE")
                bookingfee = "0"
            End If
            'portal payment gateway from settings
            dtPaymentGateway = BL.GetSavedGateways(_pgInfo.HoCode, "", "P")
            Dim bkc_code As String = ""
            ' The gateway list fetched with mode "P" must have a first row with a payment mode and
            ' a bank. Otherwise the method throws before any receipt is built.
            If IsNothing(dtPaymentGateway) Then
                Throw New Exception("Unable to get payment gateway info")
            End If
            If dtPaymentGateway.Rows.Count = 0 Then
                Throw New Exception("Unable to get payment gateway info")
            End If
            'get payment mode from gateways
            If IsDBNull(dtPaymentGateway.Rows(0)("BP_CODE")) Then
                Throw New Exception("Payment mode not set against payment gateway")
            End If

            'if bank not set against payment gateway
            If IsDBNull(dtPaymentGateway.Rows(0)("BKC_CODE")) Then
                Throw New Exception("Bank not set against payment gateway")
            End If

            ' The bank code is taken from the first gateway row only.
            bkc_code = dtPaymentGateway.Rows(0)("BKC_CODE")


            ''get the portal user from settings

            If IsNothing(dtPortalSettings) = False Then
                ' The portal default user code set here is the same one assigned to the visit's
                ' UserCode further down.
                If dtPortalSettings.Rows.Count > 0 Then
                    portalAppointmnetDTO.UserCode = dtPortalSettings.Rows(0)("PSC_DEFPORTALUSCODE") & ""
                End If
            End If

            ''get the bl_code for the counter selected from settings

            Dim _BL As New PortalUserBLL
            ' The hospital's OP counters are loaded so the configured counter can be matched to
            ' its BL_CODE.
            Dim dtCounters As DataTable = _BL.GetOPCounters(_pgInfo.HoCode.Trim)
            Dim drow As DataRow()
            If IsNothing(dtCounters) = False Then
                If dtCounters.Rows.Count > 0 Then
                    ' Filters the counters by the configured counter code. BL_CODE stays empty
                    ' when no row matches or the matching BL_CODE is null, and that empty value
                    ' then flows into the consultation line, the registration line and the header.
                    drow = dtCounters.Select("[CN_CODE]='" & cn_Code & "'")

                    If drow.Count > 0 AndAlso Not IsDBNull(drow(0)("BL_CODE")) Then
                        BL_CODE = drow(0)("BL_CODE")
                    End If
                End If
            End If

            ' The patient is fetched by id alone, and its first row supplies the category, type,
            ' scheme, renewal date, name and salutation used throughout the method.
            dtPatient = RegBL.GetPatientById(patID, "", "", "", "", "")
            ' pt_Type is the patient category used for every payer branch below ("C", "M", "O",
            ' "R" or anything else). strPType becomes the patient's own PT_CODE, or falls back to
            ' the hospital default when that column is null.
            pt_Type = IIf(IsDBNull(dtPatient.Rows(0)("PTC_TYPE")), "", dtPatient.Rows(0)("PTC_TYPE"))
            If IsDBNull(dtPatient.Rows(0)("PT_CODE")) Then
                strPType = hosDTO.DefaultPatientType
            Else
                strPType = dtPatient.Rows(0)("PT_CODE")
            End If
            ' A non-empty scheme code marks each line item as a scheme receipt ("Y"). It may be
            ' replaced below by the scheme code of the previous visit.
            sc_code = dtPatient.Rows(0)("SC_CODE").ToString
            ' A null renewal date becomes Nothing, which for a Date is Date.MinValue, so the check
            ' below leaves reg_hidden_ToDate unset in that case.
            renewalDate = IIf(IsDBNull(dtPatient.Rows(0)("PTD_RENW")), Nothing, dtPatient.Rows(0)("PTD_RENW"))
            patientName = IIf((IsDBNull(dtPatient.Rows(0)("PTC_PTNAME"))), "", dtPatient.Rows(0)("PTC_PTNAME"))
            salutationCode = IIf((IsDBNull(dtPatient.Rows(0)("SalutationCode"))), "", dtPatient.Rows(0)("SalutationCode"))
            If renewalDate <> Date.MinValue Then
                reg_hidden_ToDate = renewalDate.Date
            End If
            lstReceipt.Clear()

            ' A "Z" result forces a consultation line even when the consultation fee is zero, and
            ' switches that line to a special free-visit procedure code.
            Dim strFreeVisitBill As String = RegBL.FreeVisitBill(_pgInfo.HoCode.ToString())

            Dim dtRenewalDetails As DataTable
            ' These are the procedure codes for the registration, consultation, renewal, advance,
            ' MLC and special fee types. If no row comes back, every code stays an empty string.
            dtRenewalDetails = RegBL.GetPatientRegistrationDetails()

            If dtRenewalDetails.Rows.Count > 0 Then
                strReg_PD_CODE = dtRenewalDetails.Rows(0)("REG_PD_CODE").ToString
                strCON_PD_CODE = dtRenewalDetails.Rows(0)("CON_PD_CODE").ToString
                strREN_PD_CODE = dtRenewalDetails.Rows(0)("REN_PD_CODE").ToString
                strADV_PD_CODE = dtRenewalDetails.Rows(0)("ADV_PD_CODE").ToString
                strMLC_PD_CODE = dtRenewalDetails.Rows(0)("MLC_PD_CODE").ToString
                strSpl_PD_CODE = dtRenewalDetails.Rows(0)("SPL_PD_CODE").ToString

            End If

            Dim dtAdvDetails As DataTable
            ' Looks for advance bookings for this patient dated today. A booking, when present,
            ' takes priority over the previous-visit path for choosing the doctor and session.
            dtAdvDetails = RegBL.GetAdvanceBookedPatientList(System.DateTime.Now.Date, _pgInfo.HoCode.ToString(), "", "", patID)

            Dim strScCode As String = ""
            Dim dtDoctorFee As New DataTable

            If dtAdvDetails IsNot Nothing AndAlso dtAdvDetails.Rows.Count > 0 Then
                ' An empty filter with a sort on BK_SLNO returns every booking row in ascending
                ' serial order, so the first row is the booking with the lowest serial.
                drVisit = dtAdvDetails.Select("", "BK_SLNO")
                strDeptDesc = drVisit(0)("DPC_DESC").ToString
                doCode = drVisit(0)("DO_CODE").ToString
                dpCode = drVisit(0)("DP_CODE").ToString
                strDoctorName = drVisit(0)("DOC_NAME").ToString
                strScCode = dtPatient.Rows(0)("SC_CODE").ToString
                strSessionDesc = drVisit(0)("CSC_DESC").ToString
                sessionCode = drVisit(0)("CS_CODE").ToString
                ' In this branch the doctor name is left empty even though the booking row
                ' supplied one.
                strDoctorName = String.Empty
                strtime = ""

                Dim objTokenBL As New RegistrationBLL
                ' When the token mode is anything other than "T", the booked token is reused,
                ' AppBooked becomes "Y" and the booking serial is kept. This makes the token step
                ' below skip GenerateToken and ties the visit to the booking. In "T" mode only the
                ' booking's date-time is read, and a fresh token is generated later.
                strTokenOrTime = objTokenBL.CheckTokenorTime("")
                If strTokenOrTime <> "T" Then
                    strTokenOrTime = drVisit(0)("DON_TOKEN").ToString
                    AppBooked = "Y"
                    _pgInfo.Token = strTokenOrTime
                    AppSlno = drVisit(0)("BK_SLNO").ToString
                Else
                    strTokenOrTime = drVisit(0)("PTD_DATETIME").ToString
                End If
                ' The doctor fee is looked up for the booked doctor as of now, with the patient
                ' category and the hospital code.
                dtDoctorFee = docBL.GetDoctorFee(patID, drVisit(0)("DO_CODE").ToString, "", DateTime.Now, "", pt_Type, _pgInfo.HoCode.ToString, "D", "N")
            Else
                ' With no booking for today, the patient's latest receipt eligible for renewal
                ' leads to the previous visit, which supplies the department, scheme and session.
                dtReceiptno = RegBL.GetReceiptNoFromMastForRenewal(patID, _pgInfo.HoCode.ToString, "")
                PrevVisitSlno = ""
                If dtReceiptno IsNot Nothing AndAlso dtReceiptno.Rows.Count > 0 Then
                    Dim dtVisitDetails As New DataTable
                    PrevVisitSlno = dtReceiptno.Rows(0)("VSC_SLNO").ToString
                    dtVisitDetails = RegBL.GetVisitDetailsForRevisit(PrevVisitSlno)
                    If dtVisitDetails IsNot Nothing AndAlso dtVisitDetails.Rows.Count > 0 Then
                        ' Either branch leaves doCode equal to _pgInfo.DoCode. The previous visit
                        ' still supplies the department and doctor name, and it overwrites
                        ' sc_code, which changes Rpc_Scheme on every line and the header's
                        ' Sc_Code.
                        If dtVisitDetails.Rows(0)("DO_CODE").ToString <> _pgInfo.DoCode Then
                            doCode = _pgInfo.DoCode
                        Else
                            doCode = dtVisitDetails.Rows(0)("DO_CODE").ToString
                        End If
                        strDeptDesc = dtVisitDetails.Rows(0)("DPC_DESC").ToString
                        dpCode = dtVisitDetails.Rows(0)("DP_CODE").ToString
                        strDoctorName = dtVisitDetails.Rows(0)("DOC_NAME").ToString
                        strScCode = dtVisitDetails.Rows(0)("SC_CODE").ToString
                        sc_code = dtVisitDetails.Rows(0)("SC_CODE").ToString
                        ' The session comes from the first session row for the chosen doctor. If
                        ' there are no rows, sessionCode stays Nothing in this path.
                        dtDocSession = RegBL.GetDoctorsession("", _pgInfo.HoCode.ToString, doCode, "N")
                        If dtDocSession IsNot Nothing AndAlso dtDocSession.Rows.Count > 0 Then
                            strSessionDesc = dtDocSession.Rows(0)("CSC_DESC").ToString
                            sessionCode = dtDocSession.Rows(0)("CS_CODE").ToString
                        End If
                        dtDoctorFee = docBL.GetDoctorFee(patID, doCode, PrevVisitSlno, DateTime.Now, sc_code, strPType, _pgInfo.HoCode.ToString, "D", "N")
                        strMLC = dtVisitDetails.Rows(0)("VSC_MLCODE").ToString
                    Else
                        ' When there is no previous visit, or no prior receipt at all, both the
                        ' doctor and the session come straight from the gateway info.
                        doCode = _pgInfo.DoCode
                        sessionCode = _pgInfo.SessionCode
                    End If
                Else
                    doCode = _pgInfo.DoCode
                    sessionCode = _pgInfo.SessionCode
                End If
            End If

            ' A new token is generated unless the booked token was reused. This includes an
            ' advance booking in "T" mode. The generated token is written back to _pgInfo.Token so
            ' the caller sees it.
            If AppBooked <> "Y" Then
                Dim objTokenTypeBL As New RegistrationBLL
                tokenType = objTokenTypeBL.CheckTokenorTime("")
                tokenno = GenerateToken(patID, DateTime.Now, doCode, sessionCode, _pgInfo.HoCode.ToString)
                _pgInfo.Token = tokenno
            Else
                tokenno = _pgInfo.Token
            End If

            ''renewal fee receipt
            If RegFee <> 0 Then
                ' The renewal line is built only when RegFee is non-zero. Numbering works like
                ' this: Slno starts at 1, and each added line gets slno = Slno + 1 and Rpc_Cnt =
                ' Slno, after which Slno is incremented. With both fees set, the renewal,
                ' consultation and registration lines get slno 2, 3, 4 and Rpc_Cnt 1, 2, 3.
                Dim RenReceiptDTO As New ReceiptDTO
                RenReceiptDTO.slno = Slno + 1
                RenReceiptDTO.Rpd_Date = DateTime.Now.Date & " " & TimeOfDay.ToString("hh:mm:ss tt")
                RenReceiptDTO.Rpc_Cnt = Slno
                RenReceiptDTO.Rpc_Cacr = strPType
                RenReceiptDTO.Rpc_Code = "RN"
                RenReceiptDTO.Do_Code = doCode
                RenReceiptDTO.sessioncode = sessionCode
                RenReceiptDTO.tokenno = tokenno
                ' The same rule sets VstFeeFlag on all three lines: "Y" when the consultation fee
                ' is positive and "N" otherwise.
                If Val(FreeVisitConsFee) > 0 Then
                    RenReceiptDTO.VstFeeFlag = "Y"
                Else
                    RenReceiptDTO.VstFeeFlag = "N"
                End If
                RenReceiptDTO.roomcode = 0
                ' The registration details are read again to take REN_PD_CODE. If that query
                ' returns no row, Pd_Code is left unset on this line.
                dtRenewalDetails = RegBL.GetPatientRegistrationDetails()
                If dtRenewalDetails.Rows.Count > 0 Then
                    RenReceiptDTO.Pd_Code = dtRenewalDetails.Rows(0)("REN_PD_CODE").ToString
                End If
                RenReceiptDTO.Rpn_GroAmt = RegFee
                TotalAmt += RegFee
                RenReceiptDTO.Rpn_DisPerc = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
                RenReceiptDTO.Rpn_DisAmt = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
                totalDisc = 0
                ' The net amount is the gross amount minus a zero discount, rounded to the
                ' hospital's decimals with any commas removed. For example, a RegFee of 150 with 2
                ' decimals gives 150.00.
                RenReceiptDTO.Rpn_NetAmt = FormatNumber(Convert.ToDecimal(RenReceiptDTO.Rpn_GroAmt - RenReceiptDTO.Rpn_DisAmt), Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False).ToString.Replace(",", "")
                Dim REN_TAXAmount As Decimal = 0
                Dim REN_TAXSplitAmt1 As Decimal = 0
                Dim REN_TAXSplitAmt2 As Decimal = 0
                Dim REN_TAXAmountCh As Decimal = 0
                Dim REN_TAXSplitAmt1Ch As Decimal = 0
                Dim REN_TAXSplitAmt2Ch As Decimal = 0
                Dim REN_TAXAmountCr As Decimal = 0
                Dim REN_TAXSplitAmt1Cr As Decimal = 0
                ' No tax is charged on a renewal: the rate, the code and every total and split
                ' field are zero or empty.
                RenReceiptDTO.Rpn_Taxper = 0
                RenReceiptDTO.Rpc_Taxcode = ""
                RenReceiptDTO.Rpn_Tottax = 0
                RenReceiptDTO.Rpn_Tottaxch = 0
                RenReceiptDTO.Rpn_Tottaxcr = 0
                RenReceiptDTO.Rpn_Taxsplit1 = 0
                RenReceiptDTO.Rpn_Taxsplit2 = 0
                RenReceiptDTO.Rpn_Taxsplit1cr = 0
                RenReceiptDTO.Rpn_Taxsplit2cr = 0
                RenReceiptDTO.Rpn_Taxsplit1ch = 0
                RenReceiptDTO.Rpn_Taxsplit2ch = 0
                TotalNetAmount = RenReceiptDTO.Rpn_NetAmt
                RenReceiptDTO.Rpn_Refund = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
                RenReceiptDTO.Rpc_Cancel = "N"
                RenReceiptDTO.UserCode = ""
                RenReceiptDTO.Rpc_Patient = "N"
                RenReceiptDTO.RPN_QTY = ""
                RenReceiptDTO.Pt_No = patID
                RenReceiptDTO.Da_Code = dabtCode
                RenReceiptDTO.Rpn_DeductPer = "0"
                RenReceiptDTO.Rpn_Deduct = "0"
                RenReceiptDTO.Rpn_Copayment = "0"
                RenReceiptDTO.Rpn_CopaymentPer = "0"
                ' This sets the entry type on the receipt header, not on the renewal line. The
                ' header gets the same value again later.
                ReceiptDTO.Rpc_Ent = "V"
                If sc_code <> "" Then
                    RenReceiptDTO.Rpc_Scheme = "Y"
                Else
                    RenReceiptDTO.Rpc_Scheme = "N"
                End If
                ' The hospital code for this line is read from session state under "HOCODE", so
                ' this line needs an HTTP session. The registration line and the header use
                ' _pgInfo.HoCode instead.
                RenReceiptDTO.Mh_Code = HttpContext.Current.Session("HOCODE")
                RenReceiptDTO.Dc_Code = doCode
                lstReceipt.Add(RenReceiptDTO)
                Slno = Slno + 1
            End If

            ''consultation fee receipt
            If CDec(FreeVisitConsFee) > 0 Or strFreeVisitBill = "Z" Then
                ' The consultation line is built when the fee is positive or the free-visit flag
                ' is "Z". VB's Or evaluates both sides, so CDec runs even when the flag alone
                ' decides.
                Dim ConsReceiptDTO As New ReceiptDTO
                ConsReceiptDTO.slno = Slno + 1
                ConsReceiptDTO.Rpd_Date = DateTime.Now.Date & " " & TimeOfDay.ToString("hh:mm:ss tt")
                ConsReceiptDTO.Rpc_Cnt = Slno
                ConsReceiptDTO.Rpc_Cacr = strPType
                ConsReceiptDTO.Rpc_Code = "CN"
                ConsReceiptDTO.Do_Code = doCode
                ConsReceiptDTO.sessioncode = sessionCode
                ConsReceiptDTO.roomcode = ""
                ConsReceiptDTO.tokenno = tokenno
                If Val(FreeVisitConsFee) > 0 Then
                    ConsReceiptDTO.VstFeeFlag = "Y"
                Else
                    ConsReceiptDTO.VstFeeFlag = "N"
                End If
                visitDTO.DoctorCode = doCode
                ReceiptDTO.Do_Code = doCode
                ' A "Z" flag with a zero fee asks FreeVisitConsProcedure for a procedure code
                ' based on the doctor and hospital. Any other case uses CON_PD_CODE. For example,
                ' a fee of 0 with flag "Z" gives a free-visit procedure line with a net of 0.
                If strFreeVisitBill = "Z" And CDec(FreeVisitConsFee) = 0 Then
                    ConsReceiptDTO.Pd_Code = RegBL.FreeVisitConsProcedure(ReceiptDTO.Do_Code, _pgInfo.HoCode.ToString)
                Else
                    ConsReceiptDTO.Pd_Code = strCON_PD_CODE
                End If
                ConsReceiptDTO.Rpn_GroAmt = FreeVisitConsFee
                TotalAmt += FreeVisitConsFee
                TotalNetAmount = FreeVisitConsFee + reg_Disc_Amount
                ' ConsDiscEdited is False, so this block always runs. reg_Disc_Amount is 0
                ' throughout, so the line discount is 0 and totalDisc stays 0.
                Dim ConsDiscEdited As Boolean = False
                If Not ConsDiscEdited Then
                    ConsReceiptDTO.Rpn_DisPerc = 0
                    If ConsReceiptDTO.Rpn_GroAmt > 0 Then
                        ConsReceiptDTO.Rpn_DisAmt = 0
                        totalDisc += reg_Disc_Amount
                    Else
                        ConsReceiptDTO.Rpn_DisAmt = 0
                    End If
                    ' The net amount is the gross amount when the gross is positive and 0
                    ' otherwise. For example, a gross of 300 with 2 decimals is stored as 300.00.
                    If ConsReceiptDTO.Rpn_GroAmt > 0 Then
                        ConsNetAmt = ConsReceiptDTO.Rpn_GroAmt - ConsReceiptDTO.Rpn_DisAmt
                    Else
                        ConsNetAmt = 0
                    End If
                End If
                ConsReceiptDTO.Rpn_NetAmt = FormatNumber(ConsNetAmt, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False).ToString.Replace(",", "")
                ConsReceiptDTO.Rpn_DeductPer = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False).ToString.Replace(",", "")
                ConsReceiptDTO.Rpn_Deduct = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False).ToString.Replace(",", "")
                ConsReceiptDTO.Rpn_Copayment = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False).ToString.Replace(",", "")
                ConsReceiptDTO.Rpn_CopaymentPer = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False).ToString.Replace(",", "")
                Dim CON_TAXAmount As Decimal = 0
                Dim CON_TAXSplitAmt1 As Decimal = 0
                Dim CON_TAXSplitAmt2 As Decimal = 0
                Dim CON_TAXAmountCh As Decimal = 0
                Dim CON_TAXSplitAmt1Ch As Decimal = 0
                Dim CON_TAXSplitAmt2Ch As Decimal = 0
                Dim CON_TAXAmountCr As Decimal = 0
                Dim CON_TAXSplitAmt1Cr As Decimal = 0
                Dim CON_TAXSplitAmt2Cr As Decimal = 0
                Dim CON_TAXPer As Decimal = 0
                ConsReceiptDTO.Rpn_Taxper = 0
                ConsReceiptDTO.Rpc_Taxcode = ""
                ConsReceiptDTO.Rpn_Tottax = 0
                ConsReceiptDTO.Rpn_Tottaxch = 0
                ConsReceiptDTO.Rpn_Tottaxcr = 0
                ConsReceiptDTO.Rpn_Taxsplit1 = 0
                ConsReceiptDTO.Rpn_Taxsplit2 = 0
                ConsReceiptDTO.Rpn_Taxsplit1cr = 0
                ConsReceiptDTO.Rpn_Taxsplit2cr = 0
                ConsReceiptDTO.Rpn_Taxsplit1ch = 0
                ConsReceiptDTO.Rpn_Taxsplit2ch = 0
                ConsReceiptDTO.Rpn_Taxsplitper = 0
                ConsReceiptDTO.Rpn_Refund = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
                ConsReceiptDTO.Rpc_Cancel = "N"
                ConsReceiptDTO.UserCode = ""
                ' The counter's billing code is set on the consultation and registration lines but
                ' not on the renewal line.
                ConsReceiptDTO.Bl_Code = BL_CODE
                ConsReceiptDTO.Rpc_Patient = "N"
                ConsReceiptDTO.Pt_No = patID
                ConsReceiptDTO.Da_Code = dabtCode
                If sc_code <> "" Then
                    ConsReceiptDTO.Rpc_Scheme = "Y"
                Else
                    ConsReceiptDTO.Rpc_Scheme = "N"
                End If
                ConsReceiptDTO.Mh_Code = HttpContext.Current.Session("hocode")
                ' strDcCode and dabtCode are not assigned in this method, so Dc_Code and Da_Code
                ' here carry Nothing.
                ConsReceiptDTO.Dc_Code = strDcCode
                ' All three flags are False, so none of the ArrayLists grows here. That leaves the
                ' header's IsEdited and IsRemoved False and skips the IsSaved block below.
                ConsReceiptDTO.IsEdited = False
                ConsReceiptDTO.IsRemoved = False
                ConsReceiptDTO.IsSaved = False
                If ConsReceiptDTO.IsEdited Then
                    IsEdited.Add(1)
                End If
                If ConsReceiptDTO.IsRemoved Then
                    IsRemoved.Add(1)
                End If
                If ConsReceiptDTO.IsSaved Then
                    IsSaved.Add(1)
                End If
                ConsReceiptDTO.RPN_QTY = ""
                lstReceipt.Add(ConsReceiptDTO)
                Slno = Slno + 1
            End If

            ''registration receipt
            TotalAmt = 0
            ' The registration line is always created, whatever the fees, and it goes into
            ' lstReceipt1 rather than lstReceipt. Its gross is RegFee, the same amount the renewal
            ' line carries when RegFee is non-zero. It uses pt_Type for Rpc_Cacr, while the other
            ' lines use strPType.
            Dim RegGroAmt As Decimal = 0
            Dim RegReceiptDTO As New ReceiptDTO
            RegReceiptDTO.slno = Slno + 1
            RegReceiptDTO.Rpd_Date = DateTime.Now.Date & " " & TimeOfDay.ToString("hh:mm:ss tt")
            RegReceiptDTO.Rpc_Cnt = Slno
            RegReceiptDTO.Rpc_Cacr = pt_Type
            RegReceiptDTO.Rpc_Code = "RG"
            RegReceiptDTO.Do_Code = doCode
            RegReceiptDTO.sessioncode = sessionCode
            RegReceiptDTO.tokenno = tokenno
            If Val(FreeVisitConsFee) > 0 Then
                RegReceiptDTO.VstFeeFlag = "Y"
            Else
                RegReceiptDTO.VstFeeFlag = "N"
            End If
            RegReceiptDTO.roomcode = ""
            visitDTO.DoctorCode = doCode
            ReceiptDTO.Do_Code = doCode
            RegReceiptDTO.Pd_Code = strReg_PD_CODE
            RegReceiptDTO.Rpn_GroAmt = RegFee
            RegGroAmt = Convert.ToDecimal(RegReceiptDTO.Rpn_GroAmt)
            TotalAmt += RegReceiptDTO.Rpn_GroAmt
            RegReceiptDTO.Rpn_DisPerc = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
            RegReceiptDTO.Rpn_DisAmt = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
            RegReceiptDTO.Rpn_NetAmt = FormatNumber(RegReceiptDTO.Rpn_GroAmt - RegReceiptDTO.Rpn_DisAmt, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False).ToString.Replace(",", "")
            TotalNetAmount = FreeVisitConsFee
            RegReceiptDTO.Rpn_Refund = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
            RegReceiptDTO.Rpc_Cancel = "N"
            RegReceiptDTO.UserCode = ""
            RegReceiptDTO.Bl_Code = BL_CODE
            RegReceiptDTO.Rpc_Patient = "N"
            RegReceiptDTO.Pt_No = patID
            RegReceiptDTO.Da_Code = strDcCode
            RegReceiptDTO.Rpn_DeductPer = "0"
            RegReceiptDTO.Rpn_Deduct = "0"
            RegReceiptDTO.Rpn_Copayment = "0"
            RegReceiptDTO.Rpn_CopaymentPer = "0"
            If sc_code <> "" Then
                RegReceiptDTO.Rpc_Scheme = "Y"
            Else
                RegReceiptDTO.Rpc_Scheme = "N"
            End If
            RegReceiptDTO.Mh_Code = _pgInfo.HoCode
            RegReceiptDTO.Dc_Code = strDcCode
            ' VSD_APPDATE, strSlNo and strVisitSLNO are never assigned here. The appointment times
            ' therefore hold Date.MinValue and the serial fields hold Nothing when passed to the
            ' save.
            RegReceiptDTO.VSD_APPTIME = VSD_APPDATE
            RegReceiptDTO.VSD_TOAPPTIME = VSD_APPDATE
            RegReceiptDTO.Rpc_SlNo = strSlNo
            RegReceiptDTO.rpcslno = strSlNo
            RegReceiptDTO.vsclno = strVisitSLNO
            RegReceiptDTO.Vsc_SlNo = strVisitSLNO
            RegReceiptDTO.IsEdited = False
            RegReceiptDTO.IsRemoved = False
            RegReceiptDTO.IsSaved = False
            If RegReceiptDTO.IsEdited Then
                IsEdited.Add(1)
            End If
            If RegReceiptDTO.IsRemoved Then
                IsRemoved.Add(1)
            End If
            If RegReceiptDTO.IsSaved Then
                IsSaved.Add(1)
            End If
            lstReceipt1.Add(RegReceiptDTO)
            Slno = Slno + 1

            ' The header gross is RegFee plus the consultation fee. For example, 200 + 300 gives
            ' 500, and with a zero discount the net is 500.00. A gross of zero or less forces the
            ' net to 0.
            Dim consAmt As Decimal = 0
            consAmt = consAmt + CDec(FreeVisitConsFee)
            ReceiptDTO.Rpn_GroAmt = RegFee + consAmt
            ReceiptDTO.Rpn_DisAmt = FormatNumber(totalDisc, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False).ToString.Replace(",", "")
            If ReceiptDTO.Rpn_GroAmt > 0 Then
                ReceiptDTO.Rpn_NetAmt = FormatNumber(Convert.ToDecimal(ReceiptDTO.Rpn_GroAmt - ReceiptDTO.Rpn_DisAmt), Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False).ToString.Replace(",", "")
            Else
                ReceiptDTO.Rpn_NetAmt = 0
            End If
            ReceiptDTO.Rpn_Collected = 0
            ReceiptDTO.Rpn_AdjPaid = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
            ReceiptDTO.Rpn_AdjReceived = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
            ReceiptDTO.Rpn_Balance = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
            ReceiptDTO.Rpn_OutStand = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
            ReceiptDTO.Rpn_Refund = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
            ReceiptDTO.Rpn_TotDeduct = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
            ReceiptDTO.Rpn_TotCoPayment = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)

            ' This branch splits the net amount by patient category. For "C" and "O" the patient
            ' pays the net, for "R" the net goes to credit, and for "M" all parts are zero. Other
            ' categories use the deductible plus the co-payment.
            If pt_Type = "C" Then
                ReceiptDTO.Rpn_PtPayable = FormatNumber(ReceiptDTO.Rpn_NetAmt, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False).ToString.Replace(",", "")
                ReceiptDTO.Rpn_Credit = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
            ElseIf pt_Type = "M" Then
                ReceiptDTO.Rpn_PtPayable = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
                ReceiptDTO.Rpn_Credit = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
                ReceiptDTO.Rpn_Cash = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
            ElseIf pt_Type = "O" Then
                ReceiptDTO.Rpn_PtPayable = FormatNumber(ReceiptDTO.Rpn_NetAmt, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False).ToString.Replace(",", "")
                ReceiptDTO.Rpn_Credit = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
            ElseIf pt_Type = "R" Then
                ReceiptDTO.Rpn_PtPayable = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
                ReceiptDTO.Rpn_Credit = FormatNumber(ReceiptDTO.Rpn_NetAmt, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False).ToString.Replace(",", "")
            Else
                If ReceiptDTO.Rpn_NetAmt > 0 Then
                    ' DeductAmt and CopaymentAmount are not assigned earlier in this method, so
                    ' they hold Decimal's default of 0 and the patient payable here formats as
                    ' zero.
                    ReceiptDTO.Rpn_TotDeduct = FormatNumber(DeductAmt, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False).ToString.Replace(",", "")
                    ReceiptDTO.Rpn_TotCoPayment = FormatNumber(CopaymentAmount, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False).ToString.Replace(",", "")
                    ReceiptDTO.Rpn_PtPayable = FormatNumber(CopaymentAmount + DeductAmt, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False).ToString.Replace(",", "")

                Else
                    ReceiptDTO.Rpn_TotDeduct = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False).ToString.Replace(",", "")
                    ReceiptDTO.Rpn_TotCoPayment = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False).ToString.Replace(",", "")
                    ReceiptDTO.Rpn_PtPayable = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
                    ReceiptDTO.Rpn_Actcredit = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
                End If

            End If
            ReceiptDTO.Sc_Code = sc_code

            ' This "NULL" text is replaced by an empty string further down, before the save.
            ReceiptDTO.Ins_SlNo = "NULL"

            ReceiptDTO.Rpn_Cheque = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
            ReceiptDTO.Rpn_Card = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
            ' Collected cash starts as the net amount, but it is reassigned later from
            ' totalCollected, which is 0.
            ReceiptDTO.Rpn_CollectedCash = FormatNumber(ReceiptDTO.Rpn_NetAmt, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False).ToString.Replace(",", "")

            ReceiptDTO.Rpn_BalanceCashReturn = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)

            ' The ArrayLists stay empty because every line set its flags to False. The header
            ' therefore ends with IsEdited and IsRemoved False and leaves IsSaved unchanged.
            If IsEdited.Count > 0 Then
                ReceiptDTO.IsEdited = True
            Else
                ReceiptDTO.IsEdited = False
            End If
            If IsRemoved.Count > 0 Then
                ReceiptDTO.IsRemoved = True
            Else
                ReceiptDTO.IsRemoved = False
            End If
            If IsSaved.Count > 0 Then

                If ReceiptDTO.Rpc_SlNo.Trim = "" And ReceiptDTO.Rpn_NetAmt > 0 Then
                    ReceiptDTO.bIsAddedFeeEdit = True
                Else
                    ReceiptDTO.bIsAddedFeeEdit = False
                End If
                ReceiptDTO.IsSaved = True
            End If

            ' The gateway order id is stored on the header as the key that links this receipt to
            ' the online payment.
            ReceiptDTO.Opc_Key = _pgInfo.OrderId

            ' The visit date is first set as a date-plus-time string and then replaced by Date.Now
            ' before the save.
            visitDTO.VisitDate = DateTime.Now.Date & " " & TimeOfDay.ToString("hh:mm:ss tt")
            visitDTO.PatientNo = patID
            visitDTO.DoctorCode = doCode

            visitDTO.EmergencyVisit = False
            visitDTO.MLC = False
            visitDTO.MLC = False
            visitDTO.HospitalCode = _pgInfo.HoCode

            ' The visit is recorded under the portal default user from settings, which was checked
            ' for null at the start.
            visitDTO.UserCode = dtPortalSettings.Rows(0)("PSC_DEFPORTALUSCODE")
            visitDTO.cn_Code = cn_Code

            visitDTO.vsc_Type = "D"
            ' These are the host name and the OS account of the process running this code, not of
            ' the portal user.
            visitDTO.vsc_Machine = Net.Dns.GetHostName()
            visitDTO.vsc_OsUser = Environment.UserName
            visitDTO.vsc_Module = "OP"

            visitDTO.vsc_InHouse = "N"
            visitDTO.InsuranceNo = ""


            visitDTO.SchemeCode = sc_code
            visitDTO.App_BkSlno = 0

            ' The booking serial is attached only when the booked token was reused. Otherwise
            ' App_BkSlno stays 0.
            If AppBooked = "Y" Then
                visitDTO.App_BkSlno = AppSlno
            End If

            visitDTO.telecons = "N"

            visitDTO.pt_No = patID

            ReceiptDTO.Rpd_Date = DateTime.Now.Date & " " & TimeOfDay.ToString("hh:mm:ss tt")

            ReceiptDTO.Rpc_Cacr = pt_Type
            ReceiptDTO.Rpc_Ent = "V"

            ReceiptDTO.Cn_Code = cn_Code

            ReceiptDTO.Pt_No = patID

            ReceiptDTO.Ptc_Name = patientName

            ReceiptDTO.Cu_Code = ""
            ReceiptDTO.MultiHospitalCode = _pgInfo.HoCode
            ReceiptDTO.Pd_Code = strCON_PD_CODE

            ReceiptDTO.Us_Code = ""
            ReceiptDTO.Rpc_Cancel = "N"

            ReceiptDTO.Bl_Code = BL_CODE
            ReceiptDTO.Do_Code = doCode
            ReceiptDTO.Rpc_Patient = "N"
            ReceiptDTO.Rpc_Code = "RG"

            ' con_Updateflag and strUpdateFlag are never assigned, and VB compares Nothing as an
            ' empty string. So the first check yields "N", and the second check, which sets the
            ' final value, also yields "N".
            If con_Updateflag <> "" Then
                visitDTO.vsc_confeeRenewd = con_Updateflag
            Else
                visitDTO.vsc_confeeRenewd = "N"
            End If
            visitDTO.DoctorCode = doCode
            If strUpdateFlag = "Y" Then
                visitDTO.vsc_confeeRenewd = con_Updateflag
            Else
                visitDTO.vsc_confeeRenewd = "N"
            End If

            ReceiptDTO.Do_Code = doCode

            ' The financial year is computed from today's date and is assigned again further down
            ' with the same input.
            ReceiptDTO.Rpc_FinYear = ObjSettings.GetFinancialYear(Date.Now.Date)
            ReceiptDTO.Bl_Code = BL_CODE

            ' The gateway table is reloaded for the specific gateway id in mode "D". Its first row
            ' supplies both Bkc_Code and Sw_Code for cash ("C") patients.
            dtPaymentGateway = BL.GetSavedGateways(_pgInfo.HoCode, _pgInfo.GatewayId, "D")

            Dim ChequeAmount As Decimal = 0
            Dim CardAmount As Decimal = 0

            ReceiptDTO.Rpc_CollPrint = "N"
            ReceiptDTO.Rpc_CashType = "Y"
            ReceiptDTO.Sa_Code = salutationCode


            ReceiptDTO.Ins_SlNo = ""
            ReceiptDTO.Rpc_Scheme = ReceiptDTO.Rpc_Scheme

            ReceiptDTO.Rpc_EmpCode = ""
            If pt_Type = "M" Then
                ReceiptDTO.Cmt_Code = ""
            End If
            ReceiptDTO.Mh_Code = _pgInfo.HoCode
            ReceiptDTO.Rpc_Machine = ""
            ReceiptDTO.Rpc_OsUser = Environment.UserName
            ReceiptDTO.Rpc_Module = "OP"
            ReceiptDTO.Rpc_InHouse = "N"
            ReceiptDTO.Rpc_OpdCode = ""

            ReceiptDTO.Rpc_CardAppCode = ""

            Dim objSerialBL As New RegistrationBLL
            Dim strSerialType As String
            strSerialType = objSerialBL.CheckTokenorTime("")
            ' When the serial type is "T", the visit serial number is set to 0 and the standby
            ' field is cleared.
            If strSerialType = "T" Then
                visitDTO.vsn_SerialNo = 0
                visitDTO.ptc_StandBy = ""
            End If

            If pt_Type = "C" Then
                ReceiptDTO.Rpc_AccNo = ""
                ReceiptDTO.Rpc_CardNo = ""
                ReceiptDTO.Rpd_ExpiryDate = Date.MinValue
                ReceiptDTO.Rpd_ChqDate = Date.MinValue

                ReceiptDTO.Rpc_CardName = ""
                ReceiptDTO.Rpc_No = ""
                ReceiptDTO.Rpn_Cash = 0
                ReceiptDTO.Rpc_Name = ""
                ReceiptDTO.Rpn_BalanceCashReturn = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)

                ReceiptDTO.Rpn_Cheque = 0
                ReceiptDTO.Bp_Code = ""
                ReceiptDTO.Rpc_Banktranstype = ""
                ReceiptDTO.Rpc_CcAuthCode = ""
                ReceiptDTO.Bkc_Code = dtPaymentGateway.Rows(0)("BKC_CODE").ToString()
                ReceiptDTO.Sw_Code = dtPaymentGateway.Rows(0)("BKC_CODE").ToString()
            End If
            ReceiptDTO.Rpc_CanRemark = ""
            ReceiptDTO.Rpc_FinYear = ObjSettings.GetFinancialYear(Date.Now.Date)

            ReceiptDTO.Da_Code = ""
            ReceiptDTO.Dc_Code = ""

            ReceiptDTO.MultiHospitalCode = _pgInfo.HoCode
            ReceiptDTO.firstname = patientName
            ReceiptDTO.middlename = ""
            ReceiptDTO.lastname = ""

            ReceiptDTO.UserCode = ""

            ReceiptDTO.Cn_Code = cn_Code

            ReceiptDTO.Rpc_Type = "O"

            ReceiptDTO.Bl_Code = BL_CODE
            If ReceiptDTO.Bl_Code = "" Then
                ReceiptDTO.Bl_Code = ""
            End If

            ReceiptDTO.Rpc_OpdCode = ""


            ReceiptDTO.emergency = "N"

            ' Gross and net are recomputed as plain numbers, without formatting, from RegFee, the
            ' consultation fee and the formatted discount, which is 0.
            consAmt = 0
            consAmt = consAmt + CDec(FreeVisitConsFee)
            ReceiptDTO.Rpn_GroAmt = RegFee + consAmt


            If ReceiptDTO.Rpn_GroAmt > 0 Then
                ReceiptDTO.Rpn_NetAmt = ReceiptDTO.Rpn_GroAmt - ReceiptDTO.Rpn_DisAmt
            Else
                ReceiptDTO.Rpn_NetAmt = 0
            End If

            ' The per-category collection fields are set here. The three assignments after this
            ' block overwrite CashType, CollectedCash and Collected for every category, so only
            ' Rpn_Cash and Rpn_Credit set inside the branches carry through.
            If pt_Type = "O" Then
                ReceiptDTO.Rpc_CashType = "N"
                ReceiptDTO.Rpn_CollectedCash = 0
                ReceiptDTO.Rpn_Collected = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)

            ElseIf pt_Type = "C" Then
                ReceiptDTO.Rpc_CashType = ""
                ReceiptDTO.Rpn_CollectedCash = FormatNumber(totalCollected, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
                ReceiptDTO.Rpn_Collected = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
            ElseIf pt_Type = "M" Then
                ReceiptDTO.Rpc_CashType = ""
                ReceiptDTO.Rpn_CollectedCash = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
                ReceiptDTO.Rpn_Cash = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
                ReceiptDTO.Rpn_Collected = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)

            ElseIf pt_Type = "R" Then
                ReceiptDTO.Rpc_CashType = ""
                ReceiptDTO.Rpn_CollectedCash = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
                ReceiptDTO.Rpn_Cash = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
                ReceiptDTO.Rpn_Collected = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
                ReceiptDTO.Rpn_Credit = FormatNumber(ReceiptDTO.Rpn_NetAmt, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False).ToString.Replace(",", "")
            End If

            ' totalCollected is 0 throughout, so the collected cash on the header ends at zero for
            ' every category.
            ReceiptDTO.Rpc_CashType = ""
            ReceiptDTO.Rpn_CollectedCash = FormatNumber(Val(totalCollected), Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
            ReceiptDTO.Rpn_Collected = FormatNumber(0, Decimal_point, TriState.UseDefault, TriState.UseDefault, TriState.False)
            ReceiptDTO.Rpc_Taxonnet = "0"
            ReceiptDTO.Rpn_Tottax = 0
            ReceiptDTO.Rpn_Taxsplit1 = 0
            ReceiptDTO.Rpn_Taxsplit2 = 0
            ReceiptDTO.Rpn_Tottaxch = 0
            ReceiptDTO.Rpn_Taxsplit1ch = 0
            ReceiptDTO.Rpn_Taxsplit2ch = 0
            ReceiptDTO.Rpn_Tottaxcr = 0
            ReceiptDTO.Rpn_Taxsplit1cr = 0
            ReceiptDTO.Rpn_Taxsplit2cr = 0

            Dim saved As Boolean = False
            Dim administrationOpt As Boolean = False

            visitDTO.vsc_Type = "D"
            ' Rpc_Cacr is set to "C" only for the steps in between. It is reset to pt_Type before
            ' the save, and the cash-collection check below reads pt_Type directly.
            ReceiptDTO.Rpc_Cacr = "C"
            ReceiptDTO.Sc_Code = sc_code
            visitDTO.SchemeCode = sc_code
            ReceiptDTO.PUN_SLNO = ""
            ReceiptDTO.APBK_BKSLNO = ""
            visitDTO.PTC_MRDSERNO = ""

            Dim objFeeBL As New RegistrationBLL
            Dim dtRegFee As DataTable
            ' And binds tighter than Or, so the second condition reads: flag "N", or (flag "Y" and
            ' net <= 0 and category "C"). For example, flag "Y", net 500, category "C" marks the
            ' receipt and visit "P". Flag "Y", net 0, category "C" clears both and stamps the
            ' collection date. Flag "Y" with category "O" matches neither branch, so the receipt
            ' keeps "N".
            dtRegFee = objFeeBL.GetFeeForRegistration(_pgInfo.HoCode)
            If dtRegFee.Rows.Count > 0 Then
                If dtRegFee.Rows(0)("OPC_SEP_CASHCOLLECTION").ToString = "Y" And Convert.ToDecimal(ReceiptDTO.Rpn_NetAmt) > 0 And pt_Type = "C" Then
                    ReceiptDTO.Rpc_Cancel = "P"
                    visitDTO.vsc_Cancel = "P"
                    ReceiptDTO.RPC_COLLUSCODE = ""
                    ReceiptDTO.RPC_COLLCNCODE = ""
                ElseIf dtRegFee.Rows(0)("OPC_SEP_CASHCOLLECTION").ToString = "N" Or dtRegFee.Rows(0)("OPC_SEP_CASHCOLLECTION").ToString = "Y" And Convert.ToDecimal(ReceiptDTO.Rpn_NetAmt) <= 0 And pt_Type = "C" Then
                    ReceiptDTO.Rpc_Cancel = ""
                    visitDTO.vsc_Cancel = ""
                    ReceiptDTO.RPD_COLLDATE = DateTime.Now.Date & " " & TimeOfDay.ToString("hh:mm:ss tt")
                    ReceiptDTO.RPC_COLLUSCODE = ""
                    ReceiptDTO.RPC_COLLCNCODE = ""
                End If
            End If

            visitDTO.VSC_REFREQDOCODE = ""
            visitDTO.VSC_REFREQHOCODE = ""

            Dim portalSetting As String = ""
            portalSetting = RegBL.Getportalsettings(_pgInfo.HoCode)

            Dim dtConvertedDate As Date = Nothing
            obj.ConvertToDate(Date.Now.Date, dtConvertedDate, "dd/MM/yyyy")
            visitDTO.VSD_DATE = Date.Now

            Dim strMessage As String = ""
            ReceiptDTO.IsDoctor = True
            ReceiptDTO.Rpc_Custapprovalno = ""
            ReceiptDTO.Rpd_Custapprovaldt = Date.Now.Date
            visitDTO.Vsc_Mlcode = ""
            visitDTO.vsc_ActSlNo = vsc_ActSlNo

            Dim strVisitDoc As String = doCode
            Dim strVisitPatient As String = patID
            Dim strVisitSession As String = sessionCode
            Dim strKeyResult As String = ""
            Dim strVisitKey As String = ""
            Dim strKeyFlag As String = ""
            ' The visit key result sets strKeyFlag to "Y" for "success" or "G". Any other result
            ' leaves it empty, and it is passed as is to SaveRevisit.
            strKeyResult = RegBL.VisitkeyGeneration(strVisitDoc, strVisitPatient, strVisitSession, strVisitKey, "")
            If strKeyResult = "success" Then
                strKeyFlag = "Y"
            ElseIf strKeyResult = "G" Then
                strKeyFlag = "Y"
            End If

            ' PatBL is a PatientDto that carries the patient type, category, total and renewal
            ' date into the save call.
            PatBL.PatientType = strPType
            PatBL.Ptc_Type = pt_Type

            visitDTO.vsc_Type = "D"

            ReceiptDTO.Rpc_Cacr = pt_Type
            visitDTO.NewInsurance = True

            visitDTO.PatientNo = patID

            ' The patient total is the header's collected cash, which is zero by this point.
            PatBL.ptnTotal = ReceiptDTO.Rpn_CollectedCash
            visitDTO.SchemeCode = sc_code

            visitDTO.VisitDate = Date.Now

            visitDTO.isseparatebill = "N"

            PatBL.IsSaved = False

            ReceiptDTO.Rpc_Module = "OP"
            PatBL.Compulsoryvisit = "Y"
            visitDTO.VSC_TAXREQ = "N"

            ' A positive RegFee stamps the renewal date as now. With a zero RegFee, dRenewaldate
            ' is not set here.
            If Val(RegFee) > 0 Then
                PatBL.dRenewaldate = Date.Now
            End If

            PatBL.st_code = ""
            visitDTO.VRQ_SLNO = ""
            visitDTO.VSC_ECCODE = ""
            visitDTO.VSC_ECCODE_START = ""
            visitDTO.VisitSlNoUnique = ""
            visitDTO.PatientNo = patID
            visitDTO.userRemarks = ""
            ReceiptDTO.Rpc_userRemark = ""


            ''create insurance dto
            Dim insuranceDTO As New InsuranceDto
            ' An empty insurance record is built, so the revisit is saved with no policy, scheme,
            ' TPA or limit.
            insuranceDTO.PolicyCode = ""
            insuranceDTO.OrganisationCode = ""
            insuranceDTO.SchemeCode = ""
            insuranceDTO.MaxLimit_OP = 0
            insuranceDTO.TPAId = ""
            insuranceDTO.PolicyNumber = ""
            insuranceDTO.InsuranceMemberID = ""
            insuranceDTO.FromDate = Nothing
            ' The visit user code is assigned again from the same settings value used earlier.
            visitDTO.UserCode = dtPortalSettings.Rows(0)("PSC_DEFPORTALUSCODE")

            Dim creditLimDTO As New CreditLimitDto

            ' One call persists everything together. It receives the visit, the patient info, the
            ' renewal and consultation lines, the receipt header, the separate registration line
            ' list, the visit-key flag, the blank insurance and credit-limit records, and
            ' administrationOpt set to False.
            saved = RegBL.SaveRevisit(visitDTO, True, PatBL, lstReceipt, ReceiptDTO, lstReceipt1, "Y", strKeyFlag, insuranceDTO, administrationOpt, creditLimDTO, Nothing)

            strSlNo = ReceiptDTO.Rpc_SlNo

            ' Only a True result from SaveRevisit makes the method return True. Any other result
            ' falls through to False.
            If saved = True Then
                Return True
            End If

            Return False

        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw URL of the
            ' current request. Because every error, including the settings and gateway checks, is
            ' caught here, the caller receives only False and must read the log to learn the
            ' cause.
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl, ex, "", "")
            Return False
        End Try
    End Function

End Class
