' Turns a completed online payment into a patient revisit with its receipt. It checks the portal
' settings and the payment-gateway setup for the hospital and finds the billing counter. It loads
' the patient, then picks the doctor and session from today's advance booking, the patient's last
' visit, or the payment info. It gets a token, builds the receipt lines and a receipt header,
' fills a visit object, and hands them all to RegistrationBLL.SaveRevisit in one call. The doctor,
' session and token must be settled before the receipt lines are built, because every line copies
' them.
Imports System.Transactions
Imports Cylaza.Sysatro.Security
Imports System.Web
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization
Imports System.Reflection

Partial Public Class OnlinePaymentBLL         'Online payment Class

#Region "Declarations"



#End Region

#Region "Methods"
    ''' <summary>
    ''' Books the paid visit and returns True only when SaveRevisit reports success. _dt must have
    ''' at least one row, and only its first row's Pt_no is read. _pgInfo supplies the hospital
    ''' code, fees, fallback doctor and session, order id and gateway id, and its Token is
    ''' overwritten with the token used. _PaymentResponseInfo.amount is read only for credit ("C")
    ''' patients. Any exception, including the validation messages thrown below, is logged in the
    ''' Catch block and turns into False.
    ''' </summary>
    Private Function SaveVisit(ByVal _dt As DataTable, ByVal _pgInfo As PGInfo, ByVal _PaymentResponseInfo As PaymentResponseInfo) As Boolean

        ' Used only in the Catch block to write the failure to the log file.
        Dim lerror As New AppSettings
        ' Starts as False; it is set to True only from the result of SaveRevisit.
        Dim IsSaveSuccess As Boolean
        Try
            Dim gnFun As New ClassDbFunctions
            Dim PotalUserBL As New PortalUserBLL
            Dim mPortalGatewaysData As DataTable
            Dim Opi As New OnlinePaymentDAL
            Dim PoralSettings As New DataTable
            Dim PortalGateways As New DataTable
            Dim objPortalAppointmnetDTO As New PortalAppointmnetDTO
            Dim objPortalUserBLL As New PortalUserBLL
            ' Codes read from the portal settings. Each one stays an empty string when its
            ' settings column is DBNull.
            Dim mStrOPcounter As String = ""
            Dim mStrBlCode As String = ""
            Dim mStrAdvcode As String = ""
            Dim mStrAdvPrice As Double = 0
            Dim mStrConsCode As String = ""
            Dim mStrConPrice As String = Convert.ToDouble(0)
            Dim mStrOpCounters As New DataTable
            Dim vis As New VisitDto
            Dim ReceiptHeader As New ReceiptDTO
            Dim mStrRegCode As String = ""
            Dim mStrRegPrice As String = Convert.ToDouble(0)
            Dim mReFund As Double = 0
            ' Each list gets an entry when a receipt line is flagged as edited, removed or saved.
            ' The header's IsEdited, IsRemoved and IsSaved come from whether each list is empty.
            Dim ArlNew As New ArrayList
            Dim ArlEdit As New ArrayList
            Dim ArlSave As New ArrayList
            Dim CashTotalAmt As Double = 0
            Dim Set1 As New SettingsBLL
            Dim RoomCode As String = ""
            Dim MlCodeRenew As String = ""
            Dim ScCode As String = ""
            Dim CashCodeRenew As String = ""
            Dim NewVisit As String = "N"
            Dim RegBll As New RegistrationBLL
            Dim dtPatalgene As New DataTable
            ' RcptLine holds the renewal ("RN") and consultation ("CN") lines. RcptByInstallLine
            ' holds the "RG" line. Both are passed to SaveRevisit as separate lists.
            Dim RcptLine As New List(Of Cylaza.Sysatro.CAS.Core.ReceiptDTO)
            Dim ConscodeRenew As String = ""
            Dim RegiCodeRenew As String = ""
            Dim RenewCodeRenew As String = ""
            Dim AdvanceCodeRenew As String = ""
            Dim SplCodeRenew As String = ""
            Dim MlcCodeRenew As String = ""
            Dim RegAmt As Double = 0
            Dim CollectedCashDisp As Double = 0
            Dim DiscountZeroamt As Double = 0
            Dim RealCashCollected As Double = 0
            Dim objHospBLL = New HospitalBLL
            Dim crit As New Cylaza.Sysatro.CAS.Core.Criteria
            Dim objHospitalDto As New HospitalDto
            Dim RcptByInstallLine As New List(Of Cylaza.Sysatro.CAS.Core.ReceiptDTO)
            Dim DoctorBl As New DoctorBLL
            Dim DocFeeRenew As New DataTable
            Dim dtOpDetails As New DataTable
            Dim objHospSettingDto As New HospitalSettingsDto
            ' Numbering for receipt lines. A line takes RecCount as Rpc_Cnt and RecCount + 1 as
            ' slno, then RecCount goes up by one. Example: when both fees are paid, RN gets cnt 1
            ' and slno 2, CN gets cnt 2 and slno 3, and RG gets cnt 3 and slno 4.
            Dim RecCount As Integer = 1
            Dim setBll As New SettingsBLL
            Dim objPatdto As New Cylaza.Sysatro.CAS.Core.PatientDto
            ' Set to "Y" only when today's advance booking supplies the token. That stops a new
            ' token from being generated and puts the booking serial on the visit.
            Dim DONTokenBooked As String = "N"
            Dim AppBkSlno As String = ""
            Dim mstrRegBar As String
            Dim mStrDaCode As String
            Dim MTempDocCode As String
            Dim TotCoPaymentAmt As Decimal
            Dim TotDeductAmt As Decimal
            Dim RenewDocSelected As String
            Dim ConDocRenew As String
            Dim mAppTime As Date
            Dim mRpcSlNo As String
            Dim mStrVscSlNo As String
            Dim netlineamt As Decimal
            ' An empty payment table stops processing before any lookup is made.
            If _dt.Rows.Count <= 0 Then
                Throw New Exception("Unable to find the payment information")
            End If

            ' Portal settings are fetched per hospital code. Row 0 is checked below and then read
            ' without further checks.
            PoralSettings = PotalUserBL.GetPortalSettings(_pgInfo.HoCode)

            ' The first hospital record returned for an empty criteria supplies HospitalDecimal.
            ' Every FormatNumber call below uses it, through CInt(mSplitVal), as its number of
            ' decimal places. Example: with 2 places and no digit grouping, 1500 becomes "1500.00"
            ' under a culture that uses a dot as the decimal separator.
            objHospitalDto = objHospBLL.Retrieve(crit)(0)
            Dim mSplitVal As String = Convert.ToDecimal(objHospitalDto.HospitalDecimal)

            Dim strNext As String

            ' The patient number comes from the first payment row's Pt_no and is used for every
            ' later patient lookup.
            If ((Not IsDBNull(_dt.Rows(0)("Pt_no"))) = True) Then

                strNext = CStr(_dt.Rows(0)("Pt_no"))

            End If

            ' RenewAdv is the registration/renewal fee and ConsAdv is the consultation fee.
            ' Together they decide which receipt lines are built and what the header's gross
            ' amount is.
            Dim RenewAdv = _pgInfo.RegFee
            Dim ConsAdv = _pgInfo.ConsFee

            ' The default patient type is used unless the patient row below supplies PT_CODE.
            objHospSettingDto = Set1.GetHospitalSettings()
            Dim strPtType As String = objHospSettingDto.DefaultPatientType

            ' A Nothing table and an empty table fail the same way, so row 0 can be read safely
            ' afterwards.
            If IsNothing(PoralSettings) Then
                Throw New Exception("Unable to get portal settings")
            Else
                If PoralSettings.Rows.Count = 0 Then
                    Throw New Exception("Unable to get portal settings")
                End If
            End If

            ' The portal user, outlet and OP counter are required. A DBNull in any of them aborts
            ' the save, and the message ends up in the log.
            If IsDBNull(PoralSettings.Rows(0)("PSC_DEFPORTALUSCODE")) = True Then
                Throw New Exception("Portal user not set in portal settings")
            End If

            If IsDBNull(PoralSettings.Rows(0)("PSC_DEFPORTALOUCODE")) = True Then
                Throw New Exception("Portal outlet not set in portal settings")
            End If

            If IsDBNull(PoralSettings.Rows(0)("PSC_OPCNTRCODE")) = True Then
                Throw New Exception("OP Counter not set in portal settings")
            End If

            ' Appending "" forces the value to a String.
            mStrOPcounter = PoralSettings.Rows(0)("PSC_OPCNTRCODE") & ""

            ' Optional procedure codes. When a column is missing, its code stays "" and its price
            ' stays 0.
            If Not IsDBNull(PoralSettings.Rows(0)("PSC_ADVCODE")) Then
                mStrAdvcode = PoralSettings.Rows(0)("PSC_ADVCODE")
                mStrAdvPrice = 0
            End If

            If Not IsDBNull(PoralSettings.Rows(0)("PSC_CONCODE")) Then
                mStrConsCode = PoralSettings.Rows(0)("PSC_CONCODE")
                mStrConPrice = 0
            End If

            If Not IsDBNull(PoralSettings.Rows(0)("PSC_REGCODE")) Then
                mStrRegCode = PoralSettings.Rows(0)("PSC_REGCODE")
                mStrRegPrice = 0
            End If

            ' Reads the gateway setup with an empty gateway id and mode "P". Row 0 must carry both
            ' a payment mode (BP_CODE) and a bank (BKC_CODE), or the save stops here.
            PortalGateways = PotalUserBL.GetSavedGateways(_pgInfo.HoCode, "", "P")
            Dim ranbooksr As String = ""

            If IsNothing(PortalGateways) Then
                Throw New Exception("Unable to get payment gateway info")
            Else
                If PortalGateways.Rows.Count = 0 Then
                    Throw New Exception("Unable to get payment gateway info")
                End If
            End If

            If IsDBNull(PortalGateways.Rows(0)("BP_CODE")) = True Then
                Throw New Exception("Payment mode not set against payment gateway")
            End If

            If IsDBNull(PortalGateways.Rows(0)("BKC_CODE")) = True Then
                Throw New Exception("Bank not set against payment gateway")
            End If

            ranbooksr = PortalGateways.Rows(0)("BKC_CODE")

            ' After the checks above the settings table is known to have a row, so the portal
            ' default user code always reaches the appointment DTO here.
            If Not IsNothing(PoralSettings) Then
                If PoralSettings.Rows.Count > 0 Then
                    objPortalAppointmnetDTO.UserCode = PoralSettings.Rows(0)("PSC_DEFPORTALUSCODE") & ""
                End If
            End If

            Dim DtOpcou As DataTable
            Dim objPortalUser = New PortalUserBLL
            ' Finds the counter row whose CN_CODE equals the configured OP counter. That row's
            ' BL_CODE becomes the billing code on the lines and the header. If no row matches, or
            ' BL_CODE is DBNull, mStrBlCode stays "".
            DtOpcou = objPortalUser.GetOPCounters(_pgInfo.HoCode.Trim)

            If Not IsNothing(DtOpcou) Then

                If DtOpcou.Rows.Count > 0 Then

                    Dim dr() = DtOpcou.Select("[CN_CODE]='" & mStrOPcounter & "'")

                    If (dr.Count > 0 AndAlso Not IsDBNull(dr(0)("BL_CODE"))) Then
                        mStrBlCode = dr(0)("BL_CODE")

                    End If
                End If

            End If

            Dim DtPis As DataTable
            ' The patient lookup must return a row. PTC_TYPE ("C", "M", "O", "R" or something
            ' else) later decides how payable, credit and cash amounts are split. PT_CODE, when
            ' present, replaces the default patient type.
            DtPis = RegBll.GetPatientById(strNext, "", "", "", "", "")
            Dim PtcTpe As String = CStr(IIf(IsDBNull(DtPis.Rows(0)("PTC_TYPE")) = True, "", DtPis.Rows(0)("PTC_TYPE")))

            If (IsDBNull(DtPis.Rows(0)("PT_CODE")) = True) Then
                strPtType = objHospSettingDto.DefaultPatientType
            Else
                strPtType = CStr(DtPis.Rows(0)("PT_CODE"))
            End If

            ' The scheme code. When it is non-empty, every receipt line is marked Rpc_Scheme "Y".
            Dim gnPatSc As String = DtPis.Rows(0)("SC_CODE").ToString
            ' A DBNull renewal date becomes Nothing, which is Date.MinValue, so ExDatefg is copied
            ' only when a real date exists.
            Dim rDate As Date = CDate(IIf(IsDBNull(DtPis.Rows(0)("PTD_RENW")) = True, Nothing, DtPis.Rows(0)("PTD_RENW")))
            Dim rTitle As String = CStr(IIf(IsDBNull(DtPis.Rows(0)("PTC_PTNAME")) = True, "", DtPis.Rows(0)("PTC_PTNAME")))
            Dim Sal As String = CStr(IIf(IsDBNull(DtPis.Rows(0)("SalutationCode")) = True, "", DtPis.Rows(0)("SalutationCode")))
            Dim ExDatefg As Date

            If Not rDate = Nothing Then
                ExDatefg = rDate.Date
            End If

            RcptLine.Clear()
            ' A result of "Z" forces a consultation line even when the consultation fee is zero.
            Dim CollDisplay As String = RegBll.FreeVisitBill(_pgInfo.HoCode.ToString)

            Dim dtRegPackage As DataTable
            ' Procedure codes per line type: REG_PD_CODE for the RG line, CON_PD_CODE for the CN
            ' line and the header, and REN_PD_CODE for the RN line, which is re-read below. With
            ' no rows, all of them stay "".
            dtRegPackage = RegBll.GetPatientRegistrationDetails()
            If dtRegPackage.Rows.Count > 0 Then

                RegiCodeRenew = dtRegPackage.Rows(0)("REG_PD_CODE").ToString
                ConscodeRenew = dtRegPackage.Rows(0)("CON_PD_CODE").ToString
                RenewCodeRenew = dtRegPackage.Rows(0)("REN_PD_CODE").ToString
                AdvanceCodeRenew = dtRegPackage.Rows(0)("ADV_PD_CODE").ToString
                MlcCodeRenew = dtRegPackage.Rows(0)("MLC_PD_CODE").ToString
                SplCodeRenew = dtRegPackage.Rows(0)("SPL_PD_CODE").ToString

            End If
            ' Today's advance bookings for this patient at this hospital. When any exist, they
            ' decide the doctor, department and session instead of the last visit.
            Dim DtPatientAdvanceBook As DataTable = RegBll.GetAdvanceBookedPatientList(DateTime.Now.Date, _pgInfo.HoCode.ToString, "", "", strNext)
            Dim BookSc As String = ""
            Dim DtOpSession As New DataTable
            Dim DoCodeken As String
            Dim DocPcCodeken As String
            Dim DocDeptDescken As String
            Dim DocNameken As String
            Dim sessionNameken As String
            Dim sessonCodeken As String
            Dim DonTokenOrTIme As String

            If Not DtPatientAdvanceBook Is Nothing AndAlso DtPatientAdvanceBook.Rows.Count > 0 Then

                ' Sorting by BK_SLNO with no filter makes row 0 the booking with the lowest
                ' serial, and only that booking is used.
                Dim drpatientAdvBooked() = DtPatientAdvanceBook.Select("", "BK_SLNO")

                DocDeptDescken = drpatientAdvBooked(0)("DPC_DESC").ToString

                DoCodeken = drpatientAdvBooked(0)("DO_CODE").ToString
                DocPcCodeken = drpatientAdvBooked(0)("DP_CODE").ToString
                DocNameken = drpatientAdvBooked(0)("DOC_NAME").ToString
                BookSc = DtPis.Rows(0)("SC_CODE").ToString
                sessionNameken = drpatientAdvBooked(0)("CSC_DESC").ToString
                sessonCodeken = drpatientAdvBooked(0)("CS_CODE").ToString
                DocNameken = String.Empty
                Dim viskey As String = ""
                Dim incare As New RegistrationBLL
                ' An empty argument asks for the hospital's mode. "T" is treated as time-based,
                ' and any other value means tokens. In token mode the booked token is reused,
                ' written back to _pgInfo.Token, and the booking serial is kept. In time mode only
                ' the booked datetime is taken, and DONTokenBooked stays "N", so a fresh token is
                ' generated further down.
                DonTokenOrTIme = incare.CheckTokenorTime("")
                If DonTokenOrTIme <> "T" Then
                    DonTokenOrTIme = drpatientAdvBooked(0)("DON_TOKEN").ToString
                    DONTokenBooked = "Y"
                    _pgInfo.Token = DonTokenOrTIme
                    AppBkSlno = drpatientAdvBooked(0)("BK_SLNO").ToString
                Else
                    DonTokenOrTIme = drpatientAdvBooked(0)("PTD_DATETIME").ToString
                End If
                DtOpSession = DoctorBl.GetDoctorFee(strNext, drpatientAdvBooked(0)("DO_CODE").ToString, "", DateTime.Now, "", PtcTpe, _pgInfo.HoCode.ToString, "D", "N")

            Else
                ' With no booking today, the visit key of the patient's last receipt for renewal
                ' is used to load that visit. If any step here finds nothing, the doctor and
                ' session come straight from the payment info.
                Dim dtReceiptNo As DataTable = RegBll.GetReceiptNoFromMastForRenewal(strNext, _pgInfo.HoCode.ToString, "")
                Dim VisitKey As String = ""

                If Not dtReceiptNo Is Nothing Then

                    If dtReceiptNo.Rows.Count > 0 Then
                        Dim dtVisit As New DataTable
                        VisitKey = dtReceiptNo.Rows(0)("VSC_SLNO").ToString()
                        dtVisit = RegBll.GetVisitDetailsForRevisit(VisitKey)
                        If Not dtVisit Is Nothing Then

                            If dtVisit.Rows.Count > 0 Then
                                ' In both arms DoCodeken ends up equal to _pgInfo.DoCode, because
                                ' the visit's doctor is taken only when it already matches.
                                If dtVisit.Rows(0)("DO_CODE").ToString <> _pgInfo.DoCode Then
                                    DoCodeken = _pgInfo.DoCode
                                Else
                                    DoCodeken = dtVisit.Rows(0)("DO_CODE").ToString
                                End If
                                DocDeptDescken = dtVisit.Rows(0)("DPC_DESC").ToString
                                DocPcCodeken = dtVisit.Rows(0)("DP_CODE").ToString
                                DocNameken = dtVisit.Rows(0)("DOC_NAME").ToString
                                BookSc = dtVisit.Rows(0)("SC_CODE").ToString
                                ' The scheme on the last visit replaces the patient's scheme code
                                ' for the rest of the save.
                                gnPatSc = dtVisit.Rows(0)("SC_CODE").ToString
                                ' The session comes from the first session row for the chosen
                                ' doctor. If no row comes back, sessonCodeken stays unassigned.
                                DtOpSession = RegBll.GetDoctorsession("", _pgInfo.HoCode.ToString, DoCodeken, "N")

                                If Not DtOpSession Is Nothing Then
                                    If DtOpSession.Rows.Count > 0 Then
                                        sessionNameken = DtOpSession.Rows(0)("CSC_DESC").ToString
                                        sessonCodeken = DtOpSession.Rows(0)("CS_CODE").ToString
                                    End If
                                End If

                                DocFeeRenew = DoctorBl.GetDoctorFee(strNext, DoCodeken, VisitKey, DateTime.Now, gnPatSc, strPtType, _pgInfo.HoCode.ToString, "D", "N")

                                ' The last visit's MLC code replaces the one from the registration
                                ' details.
                                MlcCodeRenew = dtVisit.Rows(0)("VSC_MLCODE").ToString

                            Else
                                ' When the visit details come back Nothing or empty, the doctor
                                ' and session from the payment info are used.
                                DoCodeken = _pgInfo.DoCode
                                sessonCodeken = _pgInfo.SessionCode
                            End If
                        Else
                            DoCodeken = _pgInfo.DoCode
                            sessonCodeken = _pgInfo.SessionCode
                        End If
                    Else
                        DoCodeken = _pgInfo.DoCode
                        sessonCodeken = _pgInfo.SessionCode
                    End If
                Else
                    DoCodeken = _pgInfo.DoCode
                    sessonCodeken = _pgInfo.SessionCode
                End If
            End If
            Dim ConTknOrteime As String
            Dim knCon As String
            ' A new token is generated unless a booked token was already taken. It is built from
            ' the patient, the current time, the doctor, the session and the hospital, and stored
            ' in _pgInfo.Token for the caller.
            If DONTokenBooked <> "Y" Then
                Dim counseling As New RegistrationBLL
                ConTknOrteime = counseling.CheckTokenorTime("")
                knCon = GenerateToken(strNext, Date.Now, DoCodeken, sessonCodeken, _pgInfo.HoCode.ToString)
                _pgInfo.Token = knCon

            Else
                knCon = _pgInfo.Token
            End If

            ' The renewal ("RN") line is added only when the renewal fee is non-zero. VstFeeFlag
            ' on every line records whether a consultation fee was paid.
            If RenewAdv <> 0 Then

                Dim RcptHeader = New ReceiptDTO()
                With RcptHeader
                    .slno = RecCount + 1
                    ' The date is the current culture's form of today's date joined to a 12-hour
                    ' time. Example: "...  02:05:09 PM".
                    .Rpd_Date = DateAndTime.Now().Date & " " & TimeOfDay.ToString("hh:mm:ss tt")
                    .Rpc_Cnt = RecCount
                    .Rpc_Cacr = strPtType
                    .Rpc_Code = "RN"
                    .Do_Code = DoCodeken
                    .sessioncode = sessonCodeken
                    .tokenno = knCon
                    If Val(ConsAdv) > 0 Then
                        .VstFeeFlag = "Y"
                    Else
                        .VstFeeFlag = "N"
                    End If
                    .roomcode = 0
                    ' The registration details are read again so the RN line gets REN_PD_CODE.
                    dtRegPackage = RegBll.GetPatientRegistrationDetails()
                    If dtRegPackage.Rows.Count > 0 Then

                        .Pd_Code = dtRegPackage.Rows(0)("REN_PD_CODE").ToString

                    End If

                    .Rpn_GroAmt = Convert.ToDecimal(RenewAdv)
                    CashTotalAmt = CashTotalAmt + Convert.ToDouble(RenewAdv)
                    .Rpn_DisPerc = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
                    .Rpn_DisAmt = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
                    RealCashCollected = 0

                    Dim taxFinalTotalTaxRegister As Decimal
                    Dim principalAmount As Decimal
                    Dim totaltaxch As Decimal
                    Dim taxFinalTotalTaxRegisterCr As Decimal
                    Dim taxFinalTotalTaxRegistersplit1cr As Decimal
                    Dim taxFinalTotalTaxRegistersplit2cr As Decimal
                    Dim taxFinalTotalTaxRegistersplit1 As Decimal
                    Dim taxFinalTotalTaxRegistersplit2 As Decimal
                    Dim taxFinalTotalTaxRegistersplit1_ch As Decimal
                    Dim taxFinalTotalTaxRegistersplit2_ch As Decimal


                    ' Net equals gross minus a zero discount, formatted with the hospital's
                    ' decimals and with commas removed. Example: a fee of 200 at 2 decimals gives
                    ' "200.00".
                    .Rpn_NetAmt = FormatNumber(Convert.ToDecimal(.Rpn_GroAmt - .Rpn_DisAmt), CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False).ToString().Replace(",", "")

                    principalAmount = 0
                    totaltaxch = 0
                    taxFinalTotalTaxRegister = 0
                    taxFinalTotalTaxRegistersplit1 = 0
                    taxFinalTotalTaxRegistersplit2 = 0
                    taxFinalTotalTaxRegistersplit1_ch = 0
                    taxFinalTotalTaxRegistersplit2_ch = 0

                    ' Online visit lines carry no tax, so every tax amount and split is zero.
                    .Rpn_Taxper = 0
                    .Rpc_Taxcode = ""
                    .Rpn_Tottax = 0
                    .Rpn_Tottaxch = 0
                    .Rpn_Tottaxcr = 0
                    .Rpn_Taxsplit1 = 0
                    .Rpn_Taxsplit2 = 0
                    .Rpn_Taxsplit1cr = 0
                    .Rpn_Taxsplit2cr = 0
                    .Rpn_Taxsplit1ch = 0
                    .Rpn_Taxsplit2ch = 0
                    DiscountZeroamt = Convert.ToDouble(.Rpn_NetAmt)
                    .Rpn_Refund = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
                    .Rpc_Cancel = "N"
                    .UserCode = ""
                    .Rpc_Patient = "N"
                    .RPN_QTY = ""
                    .Pt_No = strNext
                    .Da_Code = mStrDaCode
                    .Rpn_DeductPer = "0"
                    .Rpn_Deduct = "0"
                    .Rpn_Copayment = "0"
                    .Rpn_CopaymentPer = "0"
                    ' This sets the entry type on the receipt header object, not on the RN line.
                    ' It is set again further down.
                    ReceiptHeader.Rpc_Ent = "V"

                    If gnPatSc <> "" Then
                        .Rpc_Scheme = "Y"
                    Else
                        .Rpc_Scheme = "N"
                    End If

                    ' Reads the hospital code from the current web request's session, so this
                    ' method depends on running inside a request with session state.
                    .Mh_Code = HttpContext.Current.Session("HOCODE")
                    .Dc_Code = DoCodeken

                    RcptLine.Add(RcptHeader)
                    RecCount += 1
                End With
            End If
            ' A consultation ("CN") line is added when the consultation fee is positive or when
            ' free-visit mode returned "Z". Example: fee 0 with "Z" gives a line with gross 0, net
            ' 0, VstFeeFlag "N" and the free-visit procedure code.
            If Convert.ToDecimal(ConsAdv) > 0 Or CollDisplay = "Z" Then

                Dim RcptHeaderCons = New ReceiptDTO

                RcptHeaderCons.slno = RecCount + 1
                RcptHeaderCons.Rpd_Date = DateAndTime.Now().Date & " " & TimeOfDay.ToString("hh:mm:ss tt")
                RcptHeaderCons.Rpc_Cnt = RecCount
                RcptHeaderCons.Rpc_Cacr = strPtType
                RcptHeaderCons.Rpc_Code = "CN"
                RcptHeaderCons.Do_Code = DoCodeken
                RcptHeaderCons.sessioncode = sessonCodeken

                RcptHeaderCons.roomcode = ""
                RcptHeaderCons.tokenno = knCon
                If Val(ConsAdv) > 0 Then
                    RcptHeaderCons.VstFeeFlag = "Y"
                Else
                    RcptHeaderCons.VstFeeFlag = "N"
                End If
                vis.DoctorCode = DoCodeken
                ReceiptHeader.Do_Code = DoCodeken
                ' A free consultation uses the doctor-specific procedure from
                ' FreeVisitConsProcedure. A paid one uses the configured consultation procedure
                ' code.
                If CollDisplay = "Z" And Convert.ToDecimal(ConsAdv) = 0 Then
                    RcptHeaderCons.Pd_Code = RegBll.FreeVisitConsProcedure(ReceiptHeader.Do_Code, _pgInfo.HoCode.ToString)
                Else
                    RcptHeaderCons.Pd_Code = ConscodeRenew
                End If


                RcptHeaderCons.Rpn_GroAmt = Convert.ToDecimal(ConsAdv)
                CashTotalAmt = CashTotalAmt + ConsAdv
                DiscountZeroamt = (ConsAdv + mReFund)
                Dim billDisc As Boolean = False

                ' billDisc is False, so this block always runs and the discount is 0. Net equals
                ' gross when gross is positive and is 0 otherwise. Example: a fee of 350 gives net
                ' "350.00".
                If billDisc = False Then
                    RcptHeaderCons.Rpn_DisPerc = 0

                    If RcptHeaderCons.Rpn_GroAmt > 0 Then
                        RcptHeaderCons.Rpn_DisAmt = 0
                        RealCashCollected += mReFund
                    Else
                        RcptHeaderCons.Rpn_DisAmt = 0
                    End If

                    If RcptHeaderCons.Rpn_GroAmt > 0 Then
                        netlineamt = RcptHeaderCons.Rpn_GroAmt - RcptHeaderCons.Rpn_DisAmt
                    Else
                        netlineamt = 0
                    End If

                End If
                RcptHeaderCons.Rpn_NetAmt = FormatNumber(netlineamt, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False).ToString().Replace(",", "")
                RcptHeaderCons.Rpn_DeductPer = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False).ToString().Replace(",", "")
                RcptHeaderCons.Rpn_Deduct = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False).ToString().Replace(",", "")
                RcptHeaderCons.Rpn_Copayment = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False).ToString().Replace(",", "")
                RcptHeaderCons.Rpn_CopaymentPer = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False).ToString().Replace(",", "")

                Dim taxFinalTotalTaxRegister As Decimal
                Dim principalAmount As Decimal
                Dim totaltaxch As Decimal
                Dim taxFinalTotalTaxRegisterCr As Decimal
                Dim taxFinalTotalTaxRegistersplit1cr As Decimal
                Dim taxFinalTotalTaxRegistersplit2cr As Decimal
                Dim taxFinalTotalTaxRegistersplit1 As Decimal
                Dim taxFinalTotalTaxRegistersplit2 As Decimal
                Dim taxFinalTotalTaxRegistersplit1_ch As Decimal
                Dim taxFinalTotalTaxRegistersplit2_ch As Decimal
                Dim taxFinalTotalTaxRegistersplit1per As Decimal


                principalAmount = 0
                totaltaxch = 0
                taxFinalTotalTaxRegister = 0
                taxFinalTotalTaxRegistersplit1 = 0
                taxFinalTotalTaxRegistersplit2 = 0
                taxFinalTotalTaxRegistersplit1_ch = 0
                taxFinalTotalTaxRegistersplit2_ch = 0
                RcptHeaderCons.Rpn_Taxper = 0
                RcptHeaderCons.Rpc_Taxcode = ""
                RcptHeaderCons.Rpn_Tottax = 0
                RcptHeaderCons.Rpn_Tottaxch = 0
                RcptHeaderCons.Rpn_Tottaxcr = 0
                RcptHeaderCons.Rpn_Taxsplit1 = 0
                RcptHeaderCons.Rpn_Taxsplit2 = 0
                RcptHeaderCons.Rpn_Taxsplit1cr = 0
                RcptHeaderCons.Rpn_Taxsplit2cr = 0
                RcptHeaderCons.Rpn_Taxsplit1ch = 0
                RcptHeaderCons.Rpn_Taxsplit2ch = 0
                RcptHeaderCons.Rpn_Taxsplitper = 0


                RcptHeaderCons.Rpn_Refund = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
                RcptHeaderCons.Rpc_Cancel = "N"
                RcptHeaderCons.UserCode = ""

                ' The billing code found from the OP counter lookup.
                RcptHeaderCons.Bl_Code = mStrBlCode

                RcptHeaderCons.Rpc_Patient = "N"
                RcptHeaderCons.Pt_No = strNext
                RcptHeaderCons.Da_Code = mStrDaCode

                If gnPatSc <> "" Then
                    RcptHeaderCons.Rpc_Scheme = "Y"
                Else
                    RcptHeaderCons.Rpc_Scheme = "N"
                End If


                RcptHeaderCons.Mh_Code = HttpContext.Current.Session("hocode")

                RcptHeaderCons.Dc_Code = MTempDocCode
                ' All three flags are False here, so the list checks just below add nothing for
                ' this line.
                RcptHeaderCons.IsEdited = False
                RcptHeaderCons.IsRemoved = False
                RcptHeaderCons.IsSaved = False


                If RcptHeaderCons.IsEdited = True Then ArlNew.Add(1)
                If RcptHeaderCons.IsRemoved = True Then ArlEdit.Add(1)
                If RcptHeaderCons.IsSaved = True Then ArlSave.Add(1)

                RcptHeaderCons.RPN_QTY = ""
                RcptLine.Add(RcptHeaderCons)
                RecCount += 1
            End If
            ' The registration ("RG") line is always built, even when the renewal fee is 0. It is
            ' added to RcptByInstallLine, not RcptLine, and its Rpc_Cacr uses the patient's
            ' PTC_TYPE letter instead of the patient type code.
            CashTotalAmt = 0
            Dim RenewAmt As Decimal = 0
            Dim RcptHeaderMlc = New ReceiptDTO

            RcptHeaderMlc.slno = RecCount + 1
            RcptHeaderMlc.Rpd_Date = DateAndTime.Now().Date & " " & TimeOfDay.ToString("hh:mm:ss tt")
            RcptHeaderMlc.Rpc_Cnt = RecCount
            RcptHeaderMlc.Rpc_Cacr = PtcTpe
            RcptHeaderMlc.Rpc_Code = "RG"
            RcptHeaderMlc.Do_Code = DoCodeken
            RcptHeaderMlc.sessioncode = sessonCodeken
            RcptHeaderMlc.tokenno = knCon
            If Val(ConsAdv) > 0 Then
                RcptHeaderMlc.VstFeeFlag = "Y"
            Else
                RcptHeaderMlc.VstFeeFlag = "N"
            End If
            RcptHeaderMlc.roomcode = ""
            vis.DoctorCode = DoCodeken
            ReceiptHeader.Do_Code = DoCodeken
            RcptHeaderMlc.Pd_Code = RegiCodeRenew
            RcptHeaderMlc.Rpn_GroAmt = Convert.ToDecimal(RenewAdv)

            RenewAmt = Convert.ToDecimal(RcptHeaderMlc.Rpn_GroAmt)
            CashTotalAmt = CashTotalAmt + Convert.ToDouble(RcptHeaderMlc.Rpn_GroAmt)


            RcptHeaderMlc.Rpn_DisPerc = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
            RcptHeaderMlc.Rpn_DisAmt = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)


            ' Net is gross minus a zero discount. Example: a fee of 200 at 2 decimals gives
            ' "200.00".
            RcptHeaderMlc.Rpn_NetAmt = FormatNumber(RcptHeaderMlc.Rpn_GroAmt - RcptHeaderMlc.Rpn_DisAmt, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False).ToString().Replace(",", "")
            DiscountZeroamt = ConsAdv
            RcptHeaderMlc.Rpn_Refund = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
            RcptHeaderMlc.Rpc_Cancel = "N"
            RcptHeaderMlc.UserCode = ""
            RcptHeaderMlc.Bl_Code = mStrBlCode
            RcptHeaderMlc.Rpc_Patient = "N"
            RcptHeaderMlc.Pt_No = strNext
            RcptHeaderMlc.Da_Code = MTempDocCode
            RcptHeaderMlc.Rpn_DeductPer = "0"
            RcptHeaderMlc.Rpn_Deduct = "0"
            RcptHeaderMlc.Rpn_Copayment = "0"
            RcptHeaderMlc.Rpn_CopaymentPer = "0"
            If gnPatSc <> "" Then
                RcptHeaderMlc.Rpc_Scheme = "Y"
            Else
                RcptHeaderMlc.Rpc_Scheme = "N"
            End If

            RcptHeaderMlc.Mh_Code = _pgInfo.HoCode
            RcptHeaderMlc.Dc_Code = MTempDocCode
            RcptHeaderMlc.VSD_APPTIME = mAppTime
            RcptHeaderMlc.VSD_TOAPPTIME = mAppTime
            RcptHeaderMlc.Rpc_SlNo = mRpcSlNo
            RcptHeaderMlc.rpcslno = mRpcSlNo
            RcptHeaderMlc.vsclno = mStrVscSlNo
            RcptHeaderMlc.Vsc_SlNo = mStrVscSlNo
            RcptHeaderMlc.IsEdited = False
            RcptHeaderMlc.IsRemoved = False
            RcptHeaderMlc.IsSaved = False

            If RcptHeaderMlc.IsEdited = True Then ArlNew.Add(1)
            If RcptHeaderMlc.IsRemoved = True Then ArlEdit.Add(1)
            If RcptHeaderMlc.IsSaved = True Then ArlSave.Add(1)

            ' Adding this line is the last use of RecCount.
            RcptByInstallLine.Add(RcptHeaderMlc)
            RecCount += 1

            ' Header gross is the renewal fee plus the consultation fee, and the header discount
            ' is RealCashCollected. Example: 200 + 350 = 550, so net is "550.00" at 2 decimals.
            Dim TotalOnlyValue As Decimal = 0
            TotalOnlyValue += Convert.ToDecimal(ConsAdv)

            ReceiptHeader.Rpn_GroAmt = Convert.ToDecimal(RenewAdv + TotalOnlyValue)
            ReceiptHeader.Rpn_DisAmt = FormatNumber((RealCashCollected), CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False).ToString().Replace(",", "")
            If ReceiptHeader.Rpn_GroAmt > 0 Then
                ReceiptHeader.Rpn_NetAmt = FormatNumber(Convert.ToDecimal(ReceiptHeader.Rpn_GroAmt - ReceiptHeader.Rpn_DisAmt), CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False).ToString().Replace(",", "")
            Else
                ReceiptHeader.Rpn_NetAmt = Convert.ToDecimal(0)
            End If
            ReceiptHeader.Rpn_Collected = Convert.ToDecimal(0)
            ReceiptHeader.Rpn_AdjPaid = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
            ReceiptHeader.Rpn_AdjReceived = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
            ReceiptHeader.Rpn_Balance = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
            ReceiptHeader.Rpn_OutStand = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
            ReceiptHeader.Rpn_Refund = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
            ReceiptHeader.Rpn_TotDeduct = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
            ReceiptHeader.Rpn_TotCoPayment = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)

            ' Splits the header's net by PTC_TYPE. "C" and "O" make the patient pay all of it. "M"
            ' zeroes payable, credit and cash. "R" puts the whole net on credit. Any other type
            ' sets payable to the deduction plus co-payment totals when net is positive, and to
            ' zeros otherwise. Example: type "R" with net 550 gives Rpn_Credit "550.00" and
            ' payable 0.
            If PtcTpe = "C" Then
                ReceiptHeader.Rpn_PtPayable = FormatNumber(ReceiptHeader.Rpn_NetAmt, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False).ToString().Replace(",", "")
                ReceiptHeader.Rpn_Credit = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
            ElseIf PtcTpe = "M" Then
                ReceiptHeader.Rpn_PtPayable = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
                ReceiptHeader.Rpn_Credit = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
                ReceiptHeader.Rpn_Cash = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
            ElseIf PtcTpe = "O" Then
                ReceiptHeader.Rpn_PtPayable = FormatNumber(ReceiptHeader.Rpn_NetAmt, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False).ToString().Replace(",", "")
                ReceiptHeader.Rpn_Credit = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
            ElseIf PtcTpe = "R" Then
                ReceiptHeader.Rpn_PtPayable = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
                ReceiptHeader.Rpn_Credit = FormatNumber(ReceiptHeader.Rpn_NetAmt, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False).ToString().Replace(",", "")
            Else
                If ReceiptHeader.Rpn_NetAmt > 0 Then
                    ReceiptHeader.Rpn_TotDeduct = FormatNumber(TotDeductAmt, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False).ToString().Replace(",", "")
                    ReceiptHeader.Rpn_TotCoPayment = FormatNumber(TotCoPaymentAmt, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False).ToString().Replace(",", "")

                    ReceiptHeader.Rpn_PtPayable = FormatNumber(TotCoPaymentAmt + TotDeductAmt, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False).ToString().Replace(",", "")

                Else
                    ReceiptHeader.Rpn_TotDeduct = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False).ToString().Replace(",", "")
                    ReceiptHeader.Rpn_TotCoPayment = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False).ToString().Replace(",", "")
                    ReceiptHeader.Rpn_PtPayable = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
                    ReceiptHeader.Rpn_Actcredit = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
                End If

                If ReceiptHeader.Rpn_NetAmt - ReceiptHeader.Rpn_PtPayable > 0 Then
                End If
            End If

            ReceiptHeader.Sc_Code = gnPatSc
            ' Ins_SlNo is replaced by "" further down before the save.
            ReceiptHeader.Ins_SlNo = "NULL"


            ReceiptHeader.Rpn_Cheque = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
            ReceiptHeader.Rpn_Card = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)

            ' Collected cash first takes the net amount. The unconditional assignment after the
            ' patient-type block below replaces it.
            ReceiptHeader.Rpn_CollectedCash = FormatNumber(ReceiptHeader.Rpn_NetAmt, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False).ToString().Replace(",", "")
            ReceiptHeader.Rpn_BalanceCashReturn = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
            ' Because every line sets its flags to False, these lists stay empty and the header
            ' flags come out False. bIsAddedFeeEdit is considered only when a line was flagged as
            ' saved.
            If ArlNew.Count > 0 Then
                ReceiptHeader.IsEdited = True
            Else
                ReceiptHeader.IsEdited = False
            End If

            If ArlEdit.Count > 0 Then
                ReceiptHeader.IsRemoved = True
            Else
                ReceiptHeader.IsRemoved = False
            End If
            If ArlSave.Count > 0 Then

                If ReceiptHeader.Rpc_SlNo.Trim = "" And ReceiptHeader.Rpn_NetAmt > 0 Then
                    ReceiptHeader.bIsAddedFeeEdit = True
                Else
                    ReceiptHeader.bIsAddedFeeEdit = False
                End If

                ReceiptHeader.IsSaved = True

            End If
            ' The gateway order id is stored on the receipt so the receipt can be matched to the
            ' payment.
            ReceiptHeader.Opc_Key = _pgInfo.OrderId

            vis.VisitDate = DateAndTime.Now().Date & " " & TimeOfDay.ToString("hh:mm:ss tt")

            vis.PatientNo = strNext
            vis.DoctorCode = DoCodeken
            vis.EmergencyVisit = False
            vis.MLC = False

            vis.MLC = False
            vis.HospitalCode = _pgInfo.HoCode
            vis.UserCode = PoralSettings.Rows(0)("PSC_DEFPORTALUSCODE")
            vis.cn_Code = mStrOPcounter
            vis.vsc_Type = "D"
            ' Records the host name and OS account of the process running this code, not the
            ' patient's device.
            vis.vsc_Machine = Net.Dns.GetHostName()
            vis.vsc_OsUser = Environment.UserName
            vis.vsc_Module = "OP"
            vis.vsc_InHouse = "N"
            vis.InsuranceNo = ""
            vis.SchemeCode = gnPatSc
            ' Stays 0 unless a booked token was reused, in which case the booking serial is
            ' stored.
            vis.App_BkSlno = 0

            If DONTokenBooked = "Y" Then
                vis.App_BkSlno = AppBkSlno
            End If

            vis.telecons = "N"
            vis.pt_No = strNext

            ReceiptHeader.Rpd_Date = DateAndTime.Now().Date & " " & TimeOfDay.ToString("hh:mm:ss tt")
            ReceiptHeader.Rpc_Cacr = PtcTpe
            ReceiptHeader.Rpc_Ent = "V"
            ReceiptHeader.Cn_Code = mStrOPcounter
            ReceiptHeader.Pt_No = strNext
            ReceiptHeader.Ptc_Name = rTitle
            ReceiptHeader.Cu_Code = ""
            ReceiptHeader.MultiHospitalCode = _pgInfo.HoCode

            ReceiptHeader.Pd_Code = ConscodeRenew
            ReceiptHeader.Us_Code = ""
            ReceiptHeader.Rpc_Cancel = "N"
            ReceiptHeader.Bl_Code = mStrBlCode
            ReceiptHeader.Do_Code = DoCodeken

            ReceiptHeader.Rpc_Patient = "N"
            ReceiptHeader.Rpc_Code = "RG"

            If ConDocRenew <> "" Then
                vis.vsc_confeeRenewd = ConDocRenew
            Else
                vis.vsc_confeeRenewd = "N"
            End If

            vis.DoctorCode = DoCodeken

            ' This check decides the final flag. ConDocRenew is kept only when RenewDocSelected is
            ' "Y", and otherwise the flag is "N".
            If RenewDocSelected = "Y" Then
                vis.vsc_confeeRenewd = ConDocRenew
            Else
                vis.vsc_confeeRenewd = "N"
            End If

            ReceiptHeader.Do_Code = DoCodeken
            ' The financial year is looked up for today's date. The same value is assigned again
            ' below.
            ReceiptHeader.Rpc_FinYear = setBll.GetFinancialYear(Date.Now.Date)
            ReceiptHeader.Bl_Code = mStrBlCode

            ' Reads the gateway row for the actual gateway id in mode "D". Its row 0 is read only
            ' for credit patients, for the bank and switch codes.
            mPortalGatewaysData = PotalUserBL.GetSavedGateways(_pgInfo.HoCode, _pgInfo.GatewayId, "D")

            Dim CreditCardVal As Decimal = 0
            Dim SubTotalInsure As Decimal = 0

            ReceiptHeader.Rpc_CollPrint = "N"
            ReceiptHeader.Rpc_CashType = "Y"      'make the Cashtype variable to say the receipt is collected in cash in Bill
            ReceiptHeader.Sa_Code = Sal
            ReceiptHeader.Ins_SlNo = ""
            ReceiptHeader.Rpc_Scheme = ReceiptHeader.Rpc_Scheme
            ReceiptHeader.Rpc_EmpCode = ""
            If PtcTpe = "M" Then

                ReceiptHeader.Cmt_Code = ""

            End If
            ReceiptHeader.Mh_Code = _pgInfo.HoCode
            ReceiptHeader.Rpc_Machine = ""
            ReceiptHeader.Rpc_OsUser = Environment.UserName
            ReceiptHeader.Rpc_Module = "OP"
            ReceiptHeader.Rpc_InHouse = "N"
            ReceiptHeader.Rpc_OpdCode = ""
            ReceiptHeader.Rpc_CardAppCode = ""
            Dim strToktime As String
            Dim tokTime As New RegistrationBLL

            ' In time-based mode the visit gets serial 0 and an empty standby value.
            strToktime = tokTime.CheckTokenorTime("")
            If strToktime = "T" Then
                vis.vsn_SerialNo = 0
                vis.ptc_StandBy = ""
            End If

            ' For credit ("C") patients the gateway amount is stored as a card payment, cash and
            ' cheque are zero, and the bank and switch codes both take the gateway's BKC_CODE.
            If PtcTpe = "C" Then 'Credit Patient 
                ReceiptHeader.Rpc_AccNo = ""
                ReceiptHeader.Rpc_CardNo = ""
                ReceiptHeader.Rpd_ExpiryDate = Nothing
                ReceiptHeader.Rpd_ChqDate = Nothing
                ReceiptHeader.Rpc_CardName = ""
                ReceiptHeader.Rpc_No = ""
                ReceiptHeader.Rpn_Cash = 0
                ReceiptHeader.Rpc_Name = ""
                ReceiptHeader.Rpn_BalanceCashReturn = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)

                ' A non-numeric amount makes Convert.ToDecimal throw, which ends up in the Catch
                ' block and returns False.
                ReceiptHeader.Rpn_Card = Convert.ToDecimal(_PaymentResponseInfo.amount)
                ReceiptHeader.Rpn_Cheque = 0
                ReceiptHeader.Bp_Code = ""
                ReceiptHeader.Rpc_Banktranstype = ""
                ReceiptHeader.Rpc_CcAuthCode = ""
                ReceiptHeader.Bkc_Code = mPortalGatewaysData.Rows(0)("BKC_CODE").ToString
                ReceiptHeader.Sw_Code = mPortalGatewaysData.Rows(0)("BKC_CODE").ToString

            End If

            ReceiptHeader.Rpc_CanRemark = ""

            ReceiptHeader.Rpc_FinYear = setBll.GetFinancialYear(Date.Now.Date)

            ReceiptHeader.Da_Code = ""
            ReceiptHeader.Dc_Code = ""

            ReceiptHeader.MultiHospitalCode = _pgInfo.HoCode
            ReceiptHeader.firstname = rTitle
            ReceiptHeader.middlename = ""
            ReceiptHeader.lastname = ""
            ReceiptHeader.UserCode = ""
            ReceiptHeader.Cn_Code = mStrOPcounter
            ReceiptHeader.Rpc_Type = "O"
            ReceiptHeader.Bl_Code = mStrBlCode
            If ReceiptHeader.Bl_Code = "" Then
                ReceiptHeader.Bl_Code = ""
            End If


            ReceiptHeader.Rpc_OpdCode = ""


            ReceiptHeader.emergency = "N"

            ' Gross is computed again from the two fees. Net is now stored as an unformatted
            ' decimal: gross minus discount, or 0 when gross is not positive.
            TotalOnlyValue = 0
            TotalOnlyValue += Convert.ToDecimal(ConsAdv)


            ReceiptHeader.Rpn_GroAmt = Convert.ToDecimal(RenewAdv + TotalOnlyValue)

            If ReceiptHeader.Rpn_GroAmt > 0 Then
                ReceiptHeader.Rpn_NetAmt = ReceiptHeader.Rpn_GroAmt - ReceiptHeader.Rpn_DisAmt
            Else
                ReceiptHeader.Rpn_NetAmt = 0
            End If

            ' The assignments right after this block set Rpc_CashType, Rpn_CollectedCash and
            ' Rpn_Collected for every type. Only Rpn_Cash and Rpn_Credit set here stay in effect.
            If PtcTpe = "O" Then
                ReceiptHeader.Rpc_CashType = "N"
                ReceiptHeader.Rpn_CollectedCash = 0
                ReceiptHeader.Rpn_Collected = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
            ElseIf PtcTpe = "C" Then
                ReceiptHeader.Rpc_CashType = ""
                ReceiptHeader.Rpn_CollectedCash = FormatNumber(CollectedCashDisp, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
                ReceiptHeader.Rpn_Collected = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
            ElseIf PtcTpe = "M" Then 'Mediclaim Patient
                ReceiptHeader.Rpc_CashType = ""
                ReceiptHeader.Rpn_CollectedCash = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
                ReceiptHeader.Rpn_Cash = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
                ReceiptHeader.Rpn_Collected = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
            ElseIf PtcTpe = "R" Then
                ReceiptHeader.Rpc_CashType = ""
                ReceiptHeader.Rpn_CollectedCash = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
                ReceiptHeader.Rpn_Cash = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
                ReceiptHeader.Rpn_Collected = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
                ReceiptHeader.Rpn_Credit = FormatNumber(ReceiptHeader.Rpn_NetAmt, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False).ToString().Replace(",", "")
            End If
            ReceiptHeader.Rpc_CashType = ""
            ReceiptHeader.Rpn_CollectedCash = FormatNumber(Val(CollectedCashDisp), CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
            ReceiptHeader.Rpn_Collected = FormatNumber(0, CInt(mSplitVal), TriState.UseDefault, TriState.UseDefault, TriState.False)
            ' The receipt header, like its lines, carries no tax.
            ReceiptHeader.Rpc_Taxonnet = 0
            ReceiptHeader.Rpn_Tottax = 0
            ReceiptHeader.Rpn_Taxsplit1 = 0
            ReceiptHeader.Rpn_Taxsplit2 = 0
            ReceiptHeader.Rpn_Tottaxch = 0
            ReceiptHeader.Rpn_Taxsplit1ch = 0
            ReceiptHeader.Rpn_Taxsplit2ch = 0
            ReceiptHeader.Rpn_Tottaxcr = 0
            ReceiptHeader.Rpn_Taxsplit1cr = 0
            ReceiptHeader.Rpn_Taxsplit2cr = 0
            Dim APpPayCondi As Boolean = False
            Dim Saveapp As Boolean = False
            'VISIT INSERTION 

            vis.vsc_Type = "D"
            ' This patient-type value is temporary, because Rpc_Cacr is set back to PTC_TYPE
            ' before the save.
            ReceiptHeader.Rpc_Cacr = "C"
            ReceiptHeader.Sc_Code = gnPatSc
            vis.SchemeCode = gnPatSc
            ReceiptHeader.PUN_SLNO = ""
            ReceiptHeader.APBK_BKSLNO = ""
            vis.PTC_MRDSERNO = ""

            Dim dtOpsetting As DataTable
            Dim RegtBll As New RegistrationBLL
            ' Reads OPC_SEP_CASHCOLLECTION from the OP settings. "Y" with a positive net for a "C"
            ' patient marks the receipt and visit "P". "N", or "Y" with a net of zero or less for
            ' a "C" patient, clears the cancel flag and stamps today's collection date. "Y" for
            ' any other patient type leaves Rpc_Cancel at "N" and the visit's cancel flag unset.
            dtOpsetting = RegtBll.GetFeeForRegistration(_pgInfo.HoCode)
            If dtOpsetting.Rows.Count > 0 Then
                If dtOpsetting.Rows(0)("OPC_SEP_CASHCOLLECTION").ToString() = "Y" And ReceiptHeader.Rpn_NetAmt > 0 And PtcTpe = "C" Then
                    ReceiptHeader.Rpc_Cancel = "P"
                    vis.vsc_Cancel = "P"
                    ReceiptHeader.RPC_COLLUSCODE = ""
                    ReceiptHeader.RPC_COLLCNCODE = ""
                ElseIf dtOpsetting.Rows(0)("OPC_SEP_CASHCOLLECTION").ToString() = "N" Or (dtOpsetting.Rows(0)("OPC_SEP_CASHCOLLECTION").ToString() = "Y" And ReceiptHeader.Rpn_NetAmt <= 0 And PtcTpe = "C") Then
                    ReceiptHeader.Rpc_Cancel = ""
                    vis.vsc_Cancel = ""
                    ReceiptHeader.RPD_COLLDATE = Date.Now.Date & " " & TimeOfDay.ToString("hh:mm:ss tt")
                    ReceiptHeader.RPC_COLLUSCODE = ""
                    ReceiptHeader.RPC_COLLCNCODE = ""
                End If
            End If
            vis.VSC_REFREQDOCODE = ""
            vis.VSC_REFREQHOCODE = ""
            Dim RegisterDates As String = ""
            RegisterDates = RegBll.Getportalsettings(_pgInfo.HoCode)
            Dim Regdate As Date
            Regdate = Nothing
            gnFun.ConvertToDate(Date.Now.Date, Regdate, "dd/MM/yyyy")


            vis.VSD_DATE = Date.Now()
            Dim MStrRgNo As String = ""
            ReceiptHeader.IsDoctor = True
            ReceiptHeader.Rpc_Custapprovalno = ""
            ReceiptHeader.Rpd_Custapprovaldt = Date.Now.Date
            vis.Vsc_Mlcode = ""
            vis.vsc_ActSlNo = mstrRegBar
            Dim deptCOde, PtNo, SessCOde As String
            deptCOde = DoCodeken
            PtNo = strNext
            SessCOde = sessonCodeken
            Dim AppPayYesNo As String = ""
            Dim msg As String = ""
            Dim visitkeyCheck As String = ""
            ' The visit-key check is given the doctor code, patient and session. Only "success" or
            ' "G" makes AppPayYesNo "Y", and any other reply leaves it empty.
            msg = RegBll.VisitkeyGeneration(deptCOde, PtNo, SessCOde, visitkeyCheck, "")
            If msg = "success" Then
                AppPayYesNo = "Y"
            ElseIf msg = "G" Then
                AppPayYesNo = "Y"
            End If

            objPatdto.PatientType = strPtType
            objPatdto.Ptc_Type = PtcTpe
            vis.vsc_Type = "D"
            ' The header's cash/credit field goes back to the patient's PTC_TYPE letter for the
            ' save.
            ReceiptHeader.Rpc_Cacr = PtcTpe

            vis.NewInsurance = True
            vis.PatientNo = strNext


            ' The patient total is the header's collected-cash value set above.
            objPatdto.ptnTotal = ReceiptHeader.Rpn_CollectedCash

            vis.SchemeCode = gnPatSc

            vis.VisitDate = Date.Now()
            vis.isseparatebill = "N"
            objPatdto.IsSaved = False
            ReceiptHeader.Rpc_Module = "OP"

            objPatdto.Compulsoryvisit = "Y"
            vis.VSC_TAXREQ = "N"
            ' The renewal date is stamped only when a positive renewal fee was paid.
            If Val(RenewAdv) > 0 Then
                objPatdto.dRenewaldate = Date.Now()
            End If
            objPatdto.st_code = ""
            vis.VRQ_SLNO = ""
            vis.VSC_ECCODE = "" 'vsc_outlet
            vis.VSC_ECCODE_START = "" 'vsc_outlet
            vis.VisitSlNoUnique = ""
            vis.PatientNo = strNext
            vis.userRemarks = ""
            ReceiptHeader.Rpc_userRemark = ""

            ' An empty insurance record is passed, so the revisit is saved without policy details.
            Dim objInsuranceDto As New Cylaza.Sysatro.CAS.Core.InsuranceDto
            objInsuranceDto.PolicyCode = ""
            objInsuranceDto.OrganisationCode = ""
            objInsuranceDto.SchemeCode = ""
            objInsuranceDto.MaxLimit_OP = 0
            objInsuranceDto.TPAId = ""
            objInsuranceDto.PolicyNumber = ""
            objInsuranceDto.InsuranceMemberID = ""
            objInsuranceDto.FromDate = Nothing

            ' The visit and the receipt are both attributed to the portal's default user from the
            ' settings.
            vis.UserCode = PoralSettings.Rows(0)("PSC_DEFPORTALUSCODE")
            ReceiptHeader.UserCode = PoralSettings.Rows(0)("PSC_DEFPORTALUSCODE")

            Dim objCreditLimit As New Cylaza.Sysatro.CAS.Core.CreditLimitDto
            ' One call persists the visit, the patient DTO, the RN/CN lines, the header and the RG
            ' line. Its Boolean result alone decides the method's return value. The header serial
            ' is copied to mRpcSlNo after the call.
            APpPayCondi = RegBll.SaveRevisit(vis, True, objPatdto, RcptLine, ReceiptHeader, RcptByInstallLine, "Y", AppPayYesNo, objInsuranceDto, Saveapp, objCreditLimit, Nothing)
            mRpcSlNo = ReceiptHeader.Rpc_SlNo

            If APpPayCondi = True Then
                IsSaveSuccess = True
            Else
                IsSaveSuccess = False
            End If

        Catch ex As Exception
            ' Logs the method name, the exception message, the request's raw URL and the exception
            ' itself. Nothing is rethrown, so callers see only a False result.
            lerror.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            IsSaveSuccess = False
        End Try
        ' False unless SaveRevisit returned True with no exception.
        Return IsSaveSuccess
    End Function

#End Region

End Class
