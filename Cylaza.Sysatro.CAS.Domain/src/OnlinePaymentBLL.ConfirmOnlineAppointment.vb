' Confirms a paid online appointment: it checks the portal settings and the saved payment gateway,
' prices the booking, builds an optional receipt, and hands both to the appointment status update.
' Portal settings give the OP counter, the default user and default fee codes. The counter then
' gives the BL code, and the gateway gives the bank code. Fee rows returned for the patient
' override the default codes and amounts. The consultation row may carry a percentage or fixed
' discount. Any failure along the way is logged and reported as False rather than thrown to the
' caller.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Partial Public Class OnlinePaymentBLL
    ''' <summary>
    ''' Only the first row of _dt is read, for OPC_TRANSACTIONID and OPC_KEY. An empty table raises
    ''' an exception, which the Catch turns into False. Otherwise the result is whatever
    ''' UpdateAppointmentStatus reports.
    ''' </summary>
    Private Function ConfirmOnlineAppointment(ByVal _dt As DataTable, ByVal _pgInfo As PGInfo, ByVal _PaymentResponseInfo As PaymentResponseInfo) As Boolean
        ' Declared outside the Try so the Catch block can still use it to write the error log.
        Dim _Settings As New AppSettings
        Try
            Dim _genfunction As New ClassDbFunctions
            Dim objappdto As New AppointmentDto()
            Dim _PortalBL As New PortalUserBLL()
            Dim _PortalDAL As New OnlinePaymentDAL()
            Dim _dtPortalSettings As New DataTable
            Dim dtGatewayDetls As New DataTable
            Dim dtoupdAPP As New PortalAppointmnetDTO()
            Dim _Portaluser As New PortalUserBLL()
            Dim _OpCounter As String = "" 'cn_Code
            Dim _BlCode As String = "" 'bl_code
            Dim _AdvCode As String = ""
            Dim _Advfees As Double = 0
            Dim _conCode As String = ""
            Dim _ConFees As String = CStr(0.0)
            Dim _dtAppStatus As New DataTable
            Dim _regCode As String = ""
            Dim _regFees As String = CStr(0.0)
            Dim _discount As Double = 0
            Dim _dtUpdSts As Boolean
            Dim _Settingsbo As New SettingsBLL
            Dim ptRegno As String = ""
            Dim ptAddress As String = ""
            Dim patEmailId As String = ""
            Dim patMobileNo As String = ""
            Dim _ConDisc As Decimal
            Dim confeewithVAT As String = "N"
            Dim bankCode As String
            If _dt.Rows.Count > 0 Then
                'Retrieving the portal settings.
                _dtPortalSettings = _PortalBL.GetPortalSettings(_pgInfo.HoCode)
                ' Each missing setting below throws with its own message. That message ends up in
                ' the log written by the Catch, so it identifies which portal setting is absent.
                If IsNothing(_dtPortalSettings) Then
                    Throw New Exception("Unable to get portal settings")
                End If
                If _dtPortalSettings.Rows.Count = 0 Then
                    Throw New Exception("Unable to get portal settings")
                End If
                If IsDBNull(_dtPortalSettings.Rows(0)("PSC_DEFPORTALUSCODE")) Then
                    Throw New Exception("Portal user not set in portal settings")
                End If
                If IsDBNull(_dtPortalSettings.Rows(0)("PSC_DEFPORTALOUCODE")) Then
                    Throw New Exception("Portal outlet not set in portal settings")
                End If
                If IsDBNull(_dtPortalSettings.Rows(0)("PSC_OPCNTRCODE")) Then
                    Throw New Exception("OP Counter not set in portal settings")
                Else
                    _OpCounter = _dtPortalSettings.Rows(0)("PSC_OPCNTRCODE") & ""
                End If

                ' These defaults take the code from settings with a zero fee. If the fee table
                ' later has no row of that type, the code stays but no receipt line is made for
                ' it, since lines need a positive fee.
                If IsDBNull(_dtPortalSettings.Rows(0)("PSC_ADVCODE")) = False Then
                    _AdvCode = _dtPortalSettings.Rows(0)("PSC_ADVCODE")
                    _Advfees = 0
                End If
                If IsDBNull(_dtPortalSettings.Rows(0)("PSC_CONCODE")) = False Then
                    _conCode = _dtPortalSettings.Rows(0)("PSC_CONCODE")
                    _ConFees = "0"
                End If
                If IsDBNull(_dtPortalSettings.Rows(0)("PSC_REGCODE")) = False Then
                    _regCode = _dtPortalSettings.Rows(0)("PSC_REGCODE")
                    _regFees = "0"
                End If

                'end of retrieving the portal settings.

                'Need to get the bank  object from the appointments items which have to confirm
                dtGatewayDetls = _PortalBL.GetSavedGateways(_pgInfo.HoCode, "", "P")
                bankCode = ""
                If IsNothing(dtGatewayDetls) Then
                    Throw New Exception("Unable to get payment gateway info")
                End If
                If dtGatewayDetls.Rows.Count = 0 Then
                    Throw New Exception("Unable to get payment gateway info")
                End If
                If IsDBNull(dtGatewayDetls.Rows(0)("BP_CODE")) Then
                    Throw New Exception("Payment mode not set against payment gateway")
                End If
                If IsDBNull(dtGatewayDetls.Rows(0)("BKC_CODE")) Then
                    Throw New Exception("Bank not set against payment gateway")
                Else
                    bankCode = dtGatewayDetls.Rows(0)("BKC_CODE")
                End If

                If Not IsNothing(_dtPortalSettings) AndAlso _dtPortalSettings.Rows.Count > 0 Then
                    ' The default portal user code from settings becomes the user recorded on the
                    ' appointment update.
                    dtoupdAPP.UserCode = _dtPortalSettings.Rows(0)("PSC_DEFPORTALUSCODE") & ""
                End If

                Dim dtOPCounters As DataTable
                Dim _portaluser1 As New PortalUserBLL
                dtOPCounters = _portaluser1.GetOPCounters(_pgInfo.HoCode.Trim)
                Dim _dr As DataRow()
                If IsNothing(dtOPCounters) = False AndAlso dtOPCounters.Rows.Count > 0 Then
                    ' Finds the counter row whose CN_CODE matches the configured OP counter to
                    ' read its BL_CODE. With no match or a null value, _BlCode stays empty.
                    _dr = dtOPCounters.Select("[CN_CODE]='" & _OpCounter & "'")
                    If _dr.Count > 0 AndAlso IsDBNull(_dr(0)("BL_CODE")) = False Then
                        _BlCode = _dr(0)("BL_CODE")
                    End If
                End If
                Dim ptName As String = ""
                Dim _appBLL2 As New AppointmentBLL
                Dim _dt1 As DataTable
                Dim discFormat As Double
                ' Loads the booking for the transaction id. The rest of the method reads from its
                ' first row, including in the status update after the fee block.
                _dt1 = _appBLL2.GetAppointmentInfo(_dt.Rows(0)("OPC_TRANSACTIONID"), _pgInfo.HoCode.Trim(), "", "S")
                Dim PortalRTMast As New PortalReceiptMastDTO
                Dim PortalreceiptDtlDTos As New List(Of PortalReceiptDetlDTO)
                If _dt1.Rows.Count > 0 Then
                    Dim objpatient As New Core.PatientDto()
                    Dim _PatBl As New PatientBLL()
                    Dim _crit As New Core.Criteria()
                    Dim _appFeeCalcDTO As New AppFeeCalcDTO
                    ' A null patient number becomes an empty criterion value. ElementAtOrDefault
                    ' returns Nothing when no patient matches, so a blank PatientDto is used and
                    ' the fee lookup still runs with the hospital code.
                    _crit.Add("PtNo", "=", If(Not IsDBNull(_dt1.Rows(0)("ApBk_PtNo")), _dt1.Rows(0)("ApBk_PtNo"), ""), "")
                    objpatient = _PatBl.Retrieve(_crit).ElementAtOrDefault(0)
                    If IsNothing(objpatient) Then
                        objpatient = New Core.PatientDto()
                    End If
                    objpatient.MultiHospitalCode = _pgInfo.HoCode
                    _appFeeCalcDTO.RequiredDate = If(Not IsDBNull(_dt1.Rows(0)("ApBk_AppDate")), _dt1.Rows(0)("ApBk_AppDate"), "")
                    _appFeeCalcDTO.Doctor = If(Not IsDBNull(_dt1.Rows(0)("ApBk_DoctorCode")), _dt1.Rows(0)("ApBk_DoctorCode"), "")
                    ptRegno = If(Not IsDBNull(_dt1.Rows(0)("ApBk_SessionCode")), _dt1.Rows(0)("ApBk_SessionCode"), "")
                    ptAddress = If(Not IsDBNull(_dt1.Rows(0)("CSC_DESC")), _dt1.Rows(0)("CSC_DESC"), "")
                    Dim appTeleC As String = "D"
                    ' A teleconsult booking asks the fee lookup for mode "V", any other for "D".
                    If _dt1.Rows(0).Item("ADC_TELECONSULT").ToString() = "Y" Then appTeleC = "V"
                    Dim _appBL As New AppointmentBLL
                    Dim dtfees As DataTable = _appBL.GetFeesForPatient(objpatient, _appFeeCalcDTO, "PATIENTPORTAL", appTeleC)
                    If IsNothing(dtfees) = False AndAlso dtfees.Rows.Count > 0 Then
                        ' Rows are matched by TYP. A later row of the same type overwrites the
                        ' code and fee taken from an earlier one.
                        For i As Integer = 0 To dtfees.Rows.Count - 1
                            If dtfees.Rows(i).Item("TYP") = "AD" Then
                                If IsDBNull(dtfees.Rows(i)("PD_CODE")) = False Then
                                    _AdvCode = dtfees.Rows(i)("PD_CODE")
                                    _Advfees = Val(dtfees.Rows(i).Item("FEE"))
                                Else
                                    _AdvCode = ""
                                    _Advfees = 0
                                End If
                            End If
                            If dtfees.Rows(i).Item("TYP") = "CN" Then
                                If IsDBNull(dtfees.Rows(i)("PD_CODE")) = False Then
                                    _conCode = dtfees.Rows(i)("PD_CODE")
                                    ' FeesColumn is a comma-separated list. Blank first and second
                                    ' entries are replaced with "0" so Convert.ToDecimal does not
                                    ' fail on an empty string.
                                    Dim FormatStr As String() = dtfees.Rows(i)("FeesColumn").Split(",")
                                    If FormatStr(0) = "" Then FormatStr(0) = "0"
                                    If FormatStr(1) = "" Then FormatStr(1) = "0"

                                    ' Only the eight-entry form enables the teleconsult fee and
                                    ' the fixed discount in entry 7. Any other length falls back
                                    ' to the percentage discount below.
                                    If FormatStr.Count = 8 Then
                                        If FormatStr(7) = "" Then FormatStr(7) = "0"
                                        If _dt1.Rows(0).Item("ADC_TELECONSULT") = "Y" Then
                                            Dim _appBL1 As New AppointmentBLL
                                            Dim dtconsultFees As DataTable
                                            dtconsultFees = _appBL1.GetTeleconsultFeesForPatient(objpatient.HospitalCode, _appFeeCalcDTO.Doctor, objpatient.SchemeCode)

                                            ' When the teleconsult lookup gives a positive
                                            ' ConsultFee, that fee is both gross and net. No
                                            ' discount is computed in this branch, so _discount
                                            ' keeps its earlier value.
                                            If IsNothing(dtconsultFees) = False AndAlso dtconsultFees.Rows.Count > 0 AndAlso Val(dtconsultFees.Rows(0).Item("ConsultFee").ToString()) > 0 Then
                                                _ConDisc = Val(dtconsultFees.Rows(0).Item("ConsultFee").ToString())
                                                _ConFees = Val(dtconsultFees.Rows(0).Item("ConsultFee").ToString())
                                            Else
                                                ' Percentage discount: entries 0 and 1 are
                                                ' multiplied and divided by 100. For example,
                                                ' "500,10" with FEE 500 gives a discount of 50, and
                                                ' _ConDisc, the net consultation amount, of 450.
                                                _ConDisc = Val(dtfees.Rows(i).Item("FEE")) - CDec(Convert.ToDecimal(FormatStr(0)) * Convert.ToDecimal(FormatStr(1)) / 100)
                                                discFormat = FormatNumber(FormatStr(1), 2)
                                                _discount = FormatNumber(Convert.ToDecimal(FormatStr(0)) * Convert.ToDecimal(FormatStr(1)) / 100, 2)
                                                _ConFees = Val(dtfees.Rows(i).Item("FEE"))
                                            End If
                                        Else
                                            ' A nonzero entry 7 is a fixed discount amount. For
                                            ' example, FEE 500 with entry 7 of "30" gives a
                                            ' discount of 30 and a net of 470.
                                            If FormatStr(7) <> "0" Then
                                                _ConDisc = Val(dtfees.Rows(i).Item("FEE")) - Convert.ToDecimal(FormatStr(7))
                                                _discount = FormatNumber(FormatStr(7), 2)
                                            Else
                                                _ConDisc = Val(dtfees.Rows(i).Item("FEE")) - CDec(Convert.ToDecimal(FormatStr(0)) * Convert.ToDecimal(FormatStr(1)) / 100)
                                                discFormat = FormatNumber(FormatStr(1), 2)
                                                _discount = FormatNumber(Convert.ToDecimal(FormatStr(0)) * Convert.ToDecimal(FormatStr(1)) / 100, 2)
                                            End If
                                            _ConFees = Val(dtfees.Rows(i).Item("FEE"))
                                        End If
                                        ' An "F" in entry 6 sets confeewithVAT, which later forces
                                        ' ADCCONSULTFEE to "N" on the appointment update.
                                        If FormatStr(6) = "F" Then
                                            confeewithVAT = "Y"
                                        Else
                                            confeewithVAT = "N"
                                        End If
                                    Else
                                        _ConDisc = Val(dtfees.Rows(i).Item("FEE")) - CDec(Convert.ToDecimal(FormatStr(0)) * Convert.ToDecimal(FormatStr(1)) / 100)
                                        discFormat = FormatNumber(FormatStr(1), 2)
                                        _discount = FormatNumber(Convert.ToDecimal(FormatStr(0)) * Convert.ToDecimal(FormatStr(1)) / 100, 2)
                                        _ConFees = Val(dtfees.Rows(i).Item("FEE"))
                                    End If
                                Else
                                    ' A consultation row without a PD_CODE clears both code and
                                    ' fee, so no consultation receipt line is made.
                                    _conCode = ""
                                    _ConFees = "0"
                                End If
                            End If

                            ' Registration rows are read from TYP "RN" but written to the receipt
                            ' detail as code "RG".
                            If dtfees.Rows(i).Item("TYP") = "RN" Then
                                If IsDBNull(dtfees.Rows(i)("PD_CODE")) = False Then
                                    _regCode = dtfees.Rows(i)("PD_CODE")
                                    _regFees = Val(dtfees.Rows(i).Item("FEE"))
                                Else
                                    _regCode = ""
                                    _regFees = "0"
                                End If
                            End If
                        Next
                    End If
                End If

                ' A receipt is built only when the gateway amount and the summed fees are both
                ' positive. The sum adds the string fees numerically to the Double advance fee.
                ' Otherwise the update receives Nothing in place of a receipt.
                If Val(_pgInfo.Amount) > 0 And Val(_Advfees + _ConFees + _regFees) > 0 Then
                    With PortalRTMast
                        .Blcode = _BlCode
                        .CnCode = _OpCounter

                        .PtNo = If(Not IsDBNull(_dt1.Rows(0)("ApBk_PtNo")), _dt1.Rows(0)("ApBk_PtNo"), "")
                        .Sacode = _dt1.Rows(0)("ApBk_PtSalutationCode")
                        .BKC_CODE = bankCode
                        ' With a patient number, name, email and mobile come from the patient
                        ' record and RpcEnt is "V". Without one, the booking name is used with
                        ' RpcEnt "N".
                        If (.PtNo.Trim.Length > 0) Then
                            Dim objpatientBLL As New PatientBLL()
                            Dim dtPatDetls As DataTable

                            dtPatDetls = objpatientBLL.GetPatientById(.PtNo, "", "", "", "")
                            If Not IsNothing(dtPatDetls) AndAlso dtPatDetls.Rows.Count > 0 Then
                                .Ptname = dtPatDetls.Rows(0)("PTC_PTNAME")
                                ptName = .Ptname

                                patEmailId = dtPatDetls.Rows(0)("PTC_EMAIL").ToString().ToLower().Trim()
                                patMobileNo = dtPatDetls.Rows(0)("PTC_MOBILE").ToString().Trim()
                            End If
                            .RpcEnt = "V"
                        Else
                            Dim objSalutationBl As New SalutationBLL
                            Dim dtSalutation As DataTable = objSalutationBl.RetrieveAsDt()
                            Dim _ptNameSal As String = ""
                            If IsNothing(dtSalutation) = False AndAlso dtSalutation.Select("[SaCode]='" & .Sacode & "'").Count > 0 Then
                                _ptNameSal = dtSalutation.Select("[SaCode]='" & .Sacode & "'")(0).Item("SaAlias")
                            End If
                            ' Removes the salutation alias followed by a space from the booked
                            ' name. For example, "Mr John" with alias "Mr" becomes "John".
                            .Ptname = _dt1.Rows(0)("ApBk_PtName").ToString().Replace(_ptNameSal + " ", "").ToString().Trim()
                            ptName = .Ptname
                            .RpcEnt = "N"
                        End If
                        .RPMGROAMT = Val(_Advfees + _ConFees + _regFees)
                        .RPNDISAMT = Val(_discount) '/*Discount Amount*/
                        ' Example: advance 0, consultation 500 and registration 100 with a
                        ' discount of 50 give gross 600, net 550. The card amount equals the net.
                        .RPNNETAMT = .RPMGROAMT - .RPNDISAMT '/*Net Amount*/
                        .RPNCARD = .RPNNETAMT
                        .RpcCACR = "C"
                        .RpcType = "O"
                        .RPCPATIENT = "N"
                        .UserCode = _dtPortalSettings.Rows(0)("PSC_DEFPORTALUSCODE")
                        .MultiHospitalCode = _pgInfo.HoCode
                        .DO_CODE = _dt1.Rows(0)("ApBk_DoctorCode")
                        ' Detail lines are added in the fixed order advance, consultation,
                        ' registration. Each needs a nonblank code and a positive fee.
                        If (_AdvCode.Trim.Length > 0 And Val(_Advfees) > 0) Then
                            Dim PortalreceiptDtlDTO As New PortalReceiptDetlDTO
                            With PortalreceiptDtlDTO
                                .PD_CODE = _AdvCode
                                .RPN_GROAMT = _Advfees
                                .RPN_NETAMT = _Advfees
                                .UserCode = _dtPortalSettings.Rows(0)("PSC_DEFPORTALUSCODE")
                                .MultiHospitalCode = _pgInfo.HoCode.Trim
                                .DO_CODE = _dt1.Rows(0)("ApBk_DoctorCode")
                                .RPC_CACR = "C"
                                .RPC_CODE = "AD"
                            End With
                            PortalreceiptDtlDTos.Add(PortalreceiptDtlDTO)
                        End If
                        If (_conCode.Trim.Length > 0 And Val(_ConFees) > 0) Then
                            Dim PortalreceiptDtlDTO As New PortalReceiptDetlDTO
                            With PortalreceiptDtlDTO
                                .PD_CODE = _conCode
                                .RPN_GROAMT = _ConFees
                                ' Only the consultation line carries a discount. Its net is
                                ' _ConDisc, while the advance and registration lines have net
                                ' equal to gross.
                                .RPN_DISPER = discFormat
                                .RPN_DISAMT = _discount
                                .RPN_NETAMT = _ConDisc
                                .UserCode = _dtPortalSettings.Rows(0)("PSC_DEFPORTALUSCODE")
                                .MultiHospitalCode = _pgInfo.HoCode.Trim
                                .DO_CODE = _dt1.Rows(0)("ApBk_DoctorCode")
                                .RPC_CACR = "C"
                                .RPC_CODE = "CN"
                            End With
                            PortalreceiptDtlDTos.Add(PortalreceiptDtlDTO)
                        End If
                        If Val(_regFees) > 0 AndAlso _regCode.Trim.Length > 0 Then
                            Dim PortalreceiptDtlDTO As New PortalReceiptDetlDTO
                            With PortalreceiptDtlDTO
                                .PD_CODE = _regCode
                                .RPN_GROAMT = _regFees
                                .RPN_NETAMT = _regFees
                                .UserCode = _dtPortalSettings.Rows(0)("PSC_DEFPORTALUSCODE")
                                .MultiHospitalCode = _pgInfo.HoCode.Trim
                                .DO_CODE = _dt1.Rows(0)("ApBk_DoctorCode")
                                .RPC_CACR = "C"
                                .RPC_CODE = "RG"
                                ' Adding a registration line also stamps the current time as the
                                ' renewal date on the appointment update.
                                dtoupdAPP.dRenewaldate = Date.Now
                            End With
                            PortalreceiptDtlDTos.Add(PortalreceiptDtlDTO)
                        End If
                        ' Lines are numbered in list order as zero-padded three-digit strings,
                        ' "001", "002", "003".
                        Dim sno As Integer = 1
                        For Each pt As PortalReceiptDetlDTO In PortalreceiptDtlDTos
                            pt.RPC_CNT = sno.ToString("000")
                            sno += 1
                        Next
                        .LstDetlDto = PortalreceiptDtlDTos
                    End With
                Else
                    PortalRTMast = Nothing
                End If

                Dim _mobile As Object
                _mobile = If(IsDBNull(_dt1.Rows(0).Item("ApBk_PtMobile")), "", _dt1.Rows(0).Item("ApBk_PtMobile"))
                With dtoupdAPP
                    .ADCCANCEL = "N"
                    ' The booking is identified to the update by the payment row's transaction id
                    ' and key. The gateway's order display id is kept as the reference number.
                    .BkSlno = _dt.Rows(0)("OPC_TRANSACTIONID")
                    .OpcKey = _dt.Rows(0)("OPC_KEY")
                    .MultiHospitalCode = _pgInfo.HoCode.ToString.Trim
                    .RefNumber = _PaymentResponseInfo.OrderDisplayId.Trim.ToString
                    .ResponseString = ""
                    ' The booked date string is parsed with the dd/MM/yyyy pattern for AppDate.
                    _genfunction.ConvertToDate(_dt1.Rows(0).Item("ApBk_CAppDate"), .AppDate, "dd/MM/yyyy")
                    .tokenNo = _dt1.Rows(0).Item("ApBk_AppToken")
                    If Not IsDBNull(_dt1.Rows(0).Item("ApBk_AppFrom")) Then
                        .Fromdate = _dt1.Rows(0).Item("ApBk_AppFrom")
                    Else
                        .Fromdate = Nothing
                    End If
                    .Mobile = patMobileNo
                    .Email = patEmailId
                    .PatientName = ptName
                    .PatientNumber = If(Not IsDBNull(_dt1.Rows(0).Item("ApBk_PtNo")), _dt1.Rows(0).Item("ApBk_PtNo"), "")
                    .DoCode = _dt1.Rows(0).Item("ApBk_DoctorCode")

                    ' ADCCONSULTFEE is "Y" for a positive consultation fee unless the fee format
                    ' marked it with "F". If neither applies, it is left unset here.
                    If CDbl(_ConFees) > 0 Then
                        .ADCCONSULTFEE = "Y"
                    End If
                    If confeewithVAT = "Y" Then
                        .ADCCONSULTFEE = "N"
                    End If
                End With

                Dim outoaresponse As Object
                outoaresponse = New Object()
                Dim _udtBAppBKAPPBLL As New PortalUserBLL
                ' Saves the appointment status and the receipt, or Nothing, in one call with mode
                ' "S". Its Boolean result becomes this method's result.
                _dtUpdSts = _udtBAppBKAPPBLL.UpdateAppointmentStatus(dtoupdAPP, PortalRTMast, "S")
                If (_dtUpdSts) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception("Unable to find the payment information")
            End If
        Catch Ex As Exception
            ' Logs the method name, the exception message and the request's raw URL, then reports
            ' failure instead of rethrowing.
            _Settings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + Ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, Ex, "", "")
            Return False
        End Try
    End Function
End Class
