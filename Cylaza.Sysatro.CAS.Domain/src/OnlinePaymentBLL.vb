' Turns an online payment gateway result into a hospital accounting entry. SavePayment stores the
' payment record first. ProcessPayment later records the gateway outcome, reloads that stored row
' by order id and, only when the gateway reports success, dispatches by transaction type to a
' handler. The advance, bill collection and inpatient receipt handlers each load portal settings
' and the saved gateway row for the hospital code and gateway id, check the columns they need,
' then fill a DTO from those rows and the gateway amount. Failures are written to a text log
' through AppSettings and surface to callers as a False or unchanged result rather than an
' exception.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.Security

Partial Public Class OnlinePaymentBLL


    ''' <summary>
    ''' Hands the DTO straight to the data layer. On any exception it logs the error and returns the
    ''' same DTO the caller passed in, not a result from the data layer.
    ''' </summary>
    Public Function SavePayment(_OnlinePaymentDto As OnlinePaymentDto) As OnlinePaymentDto
        Try
            Dim _OnlinePaymentDal As New OnlinePaymentDAL
            Return _OnlinePaymentDal.SavePayment(_OnlinePaymentDto)
        Catch ex As Exception
            Dim clsAppSetng As New AppSettings
            ' The log text reads HttpContext.Current.Request.RawUrl, so this catch block assumes
            ' it runs inside a web request; every catch in this class builds its message the same
            ' way.
            clsAppSetng.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return _OnlinePaymentDto
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the status update succeeds, the stored payment row is found, the
    ''' gateway reports PayStatus and the chosen handler itself returns True. Every exception raised
    ''' here or inside the steps is logged and turned into False.
    ''' </summary>
    Public Function ProcessPayment(_pgInfo As PGInfo, _PaymentResponseInfo As PaymentResponseInfo, Optional BookedToken As String = "N") As Boolean
        Try
            Dim bSuccess As Boolean = False
            Dim dtPayment As New DataTable
            Dim _OnlinePaymentDAL As New OnlinePaymentDAL
            ' An empty or missing order id goes straight to the exception, so no status update or
            ' lookup happens.
            If String.IsNullOrEmpty(_pgInfo.OrderId) = False Then
                ' The status is written before PayStatus is checked, so a failed gateway payment
                ' is still recorded even though the method then returns False.
                bSuccess = _OnlinePaymentDAL.UpdatePaymentStatus(_pgInfo, _PaymentResponseInfo)
                If bSuccess = True Then
                    ' The handlers read the first row of this table for columns such as PT_NO,
                    ' Ip_no and OPC_TRANSACTIONID, so it must hold the record saved for this order
                    ' id.
                    dtPayment = _OnlinePaymentDAL.GetPayment(_pgInfo.OrderId)
                    If IsNothing(dtPayment) = False Then
                        If dtPayment.Rows.Count <= 0 Then

                            Throw New Exception("Unable to find payment info")
                        End If
                    Else
                        Throw New Exception("Unable to find payment info")
                    End If
                End If

            Else
                Throw New Exception("Invalid Order ID")
            End If

            ' A False update result and a gateway failure both land in the Else branch and end in
            ' the logged exception and False.
            If bSuccess = True And _pgInfo.PayStatus = True Then
                ' The match is on the upper-cased type, so "GeneralBill" and "generalbill" both
                ' reach the GENERALBILL case.
                Select Case _pgInfo.TransactionType.ToUpper()
                    Case "APPOINTMENT"
                        Return ConfirmOnlineAppointment(dtPayment, _pgInfo, _PaymentResponseInfo)
                    Case "PHARMACYBILL"
                        Return UpdateBillSettlement(dtPayment, _pgInfo, _PaymentResponseInfo)
                    Case "GENERALBILL"
                        Return UpdateBillSettlement(dtPayment, _pgInfo, _PaymentResponseInfo)
                    Case "DISCHARGEBILL"
                        Return SaveIpReceipt(dtPayment, _pgInfo, _PaymentResponseInfo)
                    Case "ADVANCE"
                        Return SaveAdvance(dtPayment, _pgInfo, _PaymentResponseInfo)
                    Case "CONSULTATION"
                        Return SaveVisit(dtPayment, _pgInfo, _PaymentResponseInfo)
                End Select
            Else
                Throw New Exception("Unable to find payment info")
            End If

            ' Reached only when the type matches none of the cases, such as an empty string, and
            ' then the payment counts as not processed.
            Return False
        Catch ex As Exception
            Dim clsAppSetng As New AppSettings
            clsAppSetng.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records the online payment as an OP advance entry. It returns True when the data layer hands
    ''' back a non-blank string.
    ''' </summary>
    Private Function SaveAdvance(_dt As DataTable, _pgInfo As PGInfo, _PaymentResponseInfo As PaymentResponseInfo) As Boolean
        Dim clsAppSetng As New AppSettings
        Try
            Dim _OPAdvanceDal As New OPAdvanceDAL
            Dim _OPAdvanceDto As New OPAdvanceDto
            Dim _ApplogDto As New ApplogDto
            Dim _PortalUserBLL As New PortalUserBLL
            Dim dtsettings As New DataTable
            Dim dtGateways As New DataTable
            Dim _resultString As String = ""
            If _dt.Rows.Count <= 0 Then
                Throw New Exception("Unable to find the payment information")
            End If
            ' Portal settings supply the default portal user, outlet and OP counter written into
            ' the advance, so each must be non-null before any DTO field is set.
            dtsettings = _PortalUserBLL.GetPortalSettings(_pgInfo.HoCode)
            If IsNothing(dtsettings) = True Then
                Throw New Exception("Unable to get portal settings")
            End If
            If dtsettings.Rows.Count = 0 Then
                Throw New Exception("Unable to get portal settings")
            End If
            If IsDBNull(dtsettings.Rows(0)("PSC_DEFPORTALUSCODE")) Then
                Throw New Exception("Portal user not set in portal settings")
            End If
            If IsDBNull(dtsettings.Rows(0)("PSC_DEFPORTALOUCODE")) Then
                Throw New Exception("Portal outlet not set in portal settings")
            End If
            If IsDBNull(dtsettings.Rows(0)("PSC_OPCNTRCODE")) Then
                Throw New Exception("OP Counter not set in portal settings")
            End If

            ' The first gateway row supplies the pay type, bank, payment mode and transaction
            ' type. A missing BP_CODE or BKC_CODE stops the save.
            dtGateways = _PortalUserBLL.GetSavedGateways(_pgInfo.HoCode, _pgInfo.GatewayId, "P")
            If IsNothing(dtGateways) = True Then
                Throw New Exception("Unable to get payment gateway info")
            End If
            If dtGateways.Rows.Count = 0 Then
                Throw New Exception("Unable to get payment gateway info")
            End If
            If IsDBNull(dtGateways.Rows(0)("BP_CODE")) Then
                Throw New Exception("Payment mode not set against payment gateway")
            End If
            If IsDBNull(dtGateways.Rows(0)("BKC_CODE")) Then
                Throw New Exception("Bank not set against payment gateway")
            End If

            With _OPAdvanceDto
                .PT_NO = _dt.Rows(0)("PT_NO") & ""
                .CashAmount = 0.0
                ' Pay type "C" books the whole amount as card. Any other value books it as a
                ' cheque, using the gateway receipt number as the cheque number, today as the
                ' cheque date and the last 30 characters of the transaction id as the reference.
                ' Right returns the whole id when it is shorter than 30.
                If dtGateways.Rows(0)("PGC_PAYTYPE") = "C" Then
                    .CheqAmount = 0.0
                    .CardAmount = _PaymentResponseInfo.amount
                Else
                    .CheqAmount = _PaymentResponseInfo.amount
                    .CardAmount = 0.0
                    .CheqNo = _PaymentResponseInfo.PGReceiptNo
                    .CheqDate = DateTime.Today
                    .Chqref = Right(_PaymentResponseInfo.PGTransactionId, 30)
                End If

                ' Cash is always zero here, so the total equals whichever of card or cheque
                ' received the gateway amount.
                .TotAdvAmount = _PaymentResponseInfo.amount
                .AdvType = "C"
                .AdvDate = System.DateTime.Now
                .AdvNO = ""
                .AdvDescription = "Paid through online"
                .Opc_Banktranstype = dtGateways.Rows(0)("BPC_TRANSTYPE") & ""
                .Bkc_Code = dtGateways.Rows(0)("BKC_CODE") & ""
                .Bp_Code = dtGateways.Rows(0)("BP_CODE") & ""
                .SLNO = ""
                ' Uses GetFinYear below. If that fails, the advance is saved with an empty
                ' financial year.
                .FinYear = GetFinYear(System.DateTime.Today)
                .US_CODE = dtsettings.Rows(0)("PSC_DEFPORTALUSCODE")
                .ARD_SETTLED = 0.0
                .CN_CODE = dtsettings.Rows(0)("PSC_OPCNTRCODE")
                .BL_CODE = ""
                .MH_CODE = _pgInfo.HoCode
                .OPC_OP = "Y"
                ' When the payment row carries an Ip_no, the advance is flagged for IP and linked
                ' to that admission. Otherwise only the OP flag applies.
                If IsDBNull(_dt.Rows(0)("Ip_no")) = False Then
                    .OPC_IP = "Y"
                    .Ip_No = CStr(_dt.Rows(0)("Ip_no"))
                Else
                    .OPC_IP = "N"

                End If

                .OPC_BILL = "Y"
                .OPC_PHARM = "Y"
                .OU_CODE = dtsettings.Rows(0)("PSC_DEFPORTALOUCODE")
                .OPC_IPCNCODE = Nothing
                .OPC_BLCNCODE = Nothing
                .OPC_PHCNCODE = Nothing
                ' The gateway order id is stored as the online payment key, tying the advance back
                ' to the row saved by SavePayment.
                .OnlinePaymentKey = _PaymentResponseInfo.OrderId

            End With

            ' The application log entry records the client IP and the portal version alongside the
            ' advance.
            With _ApplogDto
                .APC_MACHINE = clsAppSetng.GetClientIPAddress()
                .APC_MODULEFROM = "Patient Portal " & clsAppSetng.GetVersionNumber()
            End With

            _resultString = _OPAdvanceDal.SaveAdvanceEntry(_OPAdvanceDto, _ApplogDto, "S")

            ' Whitespace-only results count as failure, because the string is trimmed before its
            ' length is tested.
            If _resultString.Trim.Length > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' No value is returned after logging, so by Visual Basic rules the Boolean function
            ' yields False.
            clsAppSetng.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Function

    ''' <summary>
    ''' Settles a general or pharmacy bill through the collection data layer, using the same
    ''' settings and gateway checks as SaveAdvance.
    ''' </summary>
    Private Function UpdateBillSettlement(_dt As DataTable, _pgInfo As PGInfo, _PaymentResponseInfo As PaymentResponseInfo) As Boolean
        Dim clsAppSetng As New AppSettings
        Try

            Dim _ColDal As New CollectionDAL
            Dim _BillCollDto As New BillCollectionDto
            Dim _ApplogDto As New ApplogDto
            Dim _PortalUserBLL As New PortalUserBLL
            Dim dtsettings As New DataTable
            Dim dtGateways As New DataTable
            Dim bSuccess As Boolean
            If _dt.Rows.Count <= 0 Then
                Throw New Exception("Unable to find the payment information")
            End If
            dtsettings = _PortalUserBLL.GetPortalSettings(_pgInfo.HoCode)
            If IsNothing(dtsettings) = True Then
                Throw New Exception("Unable to get portal settings")
            End If
            If dtsettings.Rows.Count = 0 Then
                Throw New Exception("Unable to get portal settings")
            End If
            If IsDBNull(dtsettings.Rows(0)("PSC_DEFPORTALUSCODE")) Then
                Throw New Exception("Portal user not set in portal settings")
            End If
            If IsDBNull(dtsettings.Rows(0)("PSC_DEFPORTALOUCODE")) Then
                Throw New Exception("Portal outlet not set in portal settings")
            End If
            If IsDBNull(dtsettings.Rows(0)("PSC_OPCNTRCODE")) Then
                Throw New Exception("OP Counter not set in portal settings")
            End If

            dtGateways = _PortalUserBLL.GetSavedGateways(_pgInfo.HoCode, _pgInfo.GatewayId, "P")
            If IsNothing(dtGateways) = True Then
                Throw New Exception("Unable to get payment gateway info")
            End If
            If dtGateways.Rows.Count = 0 Then
                Throw New Exception("Unable to get payment gateway info")
            End If
            If IsDBNull(dtGateways.Rows(0)("BP_CODE")) Then
                Throw New Exception("Payment mode not set against payment gateway")
            End If
            If IsDBNull(dtGateways.Rows(0)("BKC_CODE")) Then
                Throw New Exception("Bank not set against payment gateway")
            End If
            With _BillCollDto
                ' The bill serial comes from the stored OPC_TRANSACTIONID. Appending "" turns a
                ' DBNull column into an empty string instead of failing the assignment.
                .BMC_SLNO = _dt.Rows(0)("OPC_TRANSACTIONID") & ""
                .CASHAMT = 0.0
                .CASHSETTLED = 0.0
                .CASHRET = 0.0
                ' The card branch also carries SW_CODE. In the non-card branch the bank, mode and
                ' reference fields are set only when the amount is positive, so a zero amount
                ' leaves them unset.
                If dtGateways.Rows(0)("PGC_PAYTYPE") = "C" Then
                    .CARDAMT = _PaymentResponseInfo.amount
                    .CHEQUEAMT = 0.0
                    .BKC_CODE = dtGateways.Rows(0)("BKC_CODE") & ""
                    .BMC_BANKTRANSTYPE = dtGateways.Rows(0)("BPC_TRANSTYPE") & ""
                    .BP_CODE = dtGateways.Rows(0)("BP_CODE") & ""
                    .SW_CODE = dtGateways.Rows(0)("SW_CODE") & ""
                Else
                    .CARDAMT = 0.0
                    .CHEQUEAMT = _PaymentResponseInfo.amount
                    If .CHEQUEAMT > 0 Then
                        .CHEQUENO = _PaymentResponseInfo.PGReceiptNo
                        .CHEQUEDATE = DateTime.Today
                        .CHEQUEBANK = ""
                        ' Only the last 20 characters of the gateway transaction id are kept in
                        ' this field, unlike the 30 used for advances and IP receipts.
                        .CHEQUEBANKACNO = Right(_PaymentResponseInfo.PGTransactionId, 20)
                        .BKC_CODE = dtGateways.Rows(0)("BKC_CODE") & ""
                        .BMC_BANKTRANSTYPE = dtGateways.Rows(0)("BPC_TRANSTYPE") & ""
                        .BP_CODE = dtGateways.Rows(0)("BP_CODE") & ""
                    End If
                End If

                .CN_CODE = dtsettings.Rows(0)("PSC_OPCNTRCODE")
                .US_CODE = dtsettings.Rows(0)("PSC_DEFPORTALUSCODE")
                ' A DBNull Ip_no becomes an empty string, so bills without an admission still
                ' save.
                .IPNO = _dt.Rows(0)("Ip_no") & ""
                .OnlinePayementKey = _PaymentResponseInfo.OrderId
            End With

            ' This comparison is case-sensitive, unlike the Select in ProcessPayment. A type such
            ' as "GENERALBILL" reaches this method but matches neither branch, so bSuccess stays
            ' False and nothing is saved.
            If _pgInfo.TransactionType = "GeneralBill" Then
                bSuccess = _ColDal.SaveCollectionEntry("Billing", _BillCollDto)
            ElseIf _pgInfo.TransactionType = "PharmacyBill" Then
                bSuccess = _ColDal.SaveCollectionEntry("Pharmacy Billing", _BillCollDto)
            End If

            If bSuccess = True Then
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            clsAppSetng.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves an inpatient receipt for a discharge bill. It needs the IP counter from portal
    ''' settings rather than the OP counter the other handlers check.
    ''' </summary>
    Private Function SaveIpReceipt(_dt As DataTable, _pgInfo As PGInfo, _PaymentResponseInfo As PaymentResponseInfo) As Boolean
        Dim clsAppSetng As New AppSettings
        Try
            Dim _recdal As New ReceiptEntryDAL
            Dim _ReceiptEntryDto As New ReceiptEntryDto
            Dim _ApplogDto As New ApplogDto
            Dim _PortalUserBLL As New PortalUserBLL
            Dim dtsettings As New DataTable
            Dim dtGateways As New DataTable
            Dim bSuccess As Boolean

            Dim _ReceiptEntryBLL As New ReceiptEntryBLL
            If _dt.Rows.Count <= 0 Then
                Throw New Exception("Unable to find the payment information")
            End If
            dtsettings = _PortalUserBLL.GetPortalSettings(_pgInfo.HoCode)
            If IsNothing(dtsettings) = True Then
                Throw New Exception("Unable to get portal settings")
            End If
            If dtsettings.Rows.Count = 0 Then
                Throw New Exception("Unable to get portal settings")
            End If
            If IsDBNull(dtsettings.Rows(0)("PSC_DEFPORTALUSCODE")) Then
                Throw New Exception("Portal user not set in portal settings")
            End If
            If IsDBNull(dtsettings.Rows(0)("PSC_DEFPORTALOUCODE")) Then
                Throw New Exception("Portal outlet not set in portal settings")
            End If
            If IsDBNull(dtsettings.Rows(0)("PSC_IPCNTRCODE")) Then
                Throw New Exception("IP Counter not set in portal settings")
            End If

            dtGateways = _PortalUserBLL.GetSavedGateways(_pgInfo.HoCode, _pgInfo.GatewayId, "P")
            If IsNothing(dtGateways) = True Then
                Throw New Exception("Unable to get payment gateway info")
            End If
            If dtGateways.Rows.Count = 0 Then
                Throw New Exception("Unable to get payment gateway info")
            End If
            If IsDBNull(dtGateways.Rows(0)("BP_CODE")) Then
                Throw New Exception("Payment mode not set against payment gateway")
            End If
            If IsDBNull(dtGateways.Rows(0)("BKC_CODE")) Then
                Throw New Exception("Bank not set against payment gateway")
            End If
            With _ReceiptEntryDto

                ' The receipt and serial numbers are left blank here, and the financial year and
                ' date are taken at the time of processing.
                .IRC_CLOSE = "Y"
                .DMC_SLNO = _dt.Rows(0)("OPC_TRANSACTIONID") & ""
                .IR_NO = ""
                .IRC_SLNO = ""
                .IRC_FINYEAR = GetFinYear(System.DateTime.Today)
                .IRD_DATE = System.DateTime.Now
                .DMC_TYPE = "C"
                .PT_NO = _dt.Rows(0)("Pt_no") & ""
                .Ip_No = _dt.Rows(0)("Ip_no") & ""
                .IRN_DISCOUNT = 0
                .IRC_DESC = "Paid through online"
                .IRN_AMOUNT = 0
                .IRN_CHEQUE = 0
                ' Pay type "C" books the amount as card with its SW_CODE. Any other type books it
                ' as NEFT, with the receipt number as the reference, today as the NEFT date and
                ' the last 30 characters of the transaction id in the bank field.
                If dtGateways.Rows(0)("PGC_PAYTYPE") = "C" Then
                    .IRN_CARD = _PaymentResponseInfo.amount
                    .SW_CODE = dtGateways.Rows(0)("SW_CODE") & ""
                    .IRN_NEFT = 0
                Else
                    .IRN_NEFT = _PaymentResponseInfo.amount
                    .IRC_NEFTREFNO = _PaymentResponseInfo.PGReceiptNo
                    .IRD_NEFTDATE = DateTime.Today
                    .IRC_NEFTBANK = Right(_PaymentResponseInfo.PGTransactionId, 30)
                    .IRN_CARD = 0
                End If

                .IRN_REFCARD = 0
                .IRN_REFCHEQ = 0
                ' The total is the full gateway amount and the balance is zero, so the receipt is
                ' recorded as paying the amount in full with no discount.
                .IRN_TOTAL = _PaymentResponseInfo.amount
                .IRN_BALANCE = 0
                .IRC_BANKTRANSTYPE = dtGateways.Rows(0)("BPC_TRANSTYPE") & ""
                .BP_CODE = dtGateways.Rows(0)("BP_CODE") & ""
                .IRC_HOSBKCCODE = dtGateways.Rows(0)("BKC_CODE") & ""
                .IPC_MHCODE = _pgInfo.HoCode
                .IPC_ENT = "I"
                .IRC_PATIENT = "N"
                .IRC_CANCEL = ""
                .US_CODE = dtsettings.Rows(0)("PSC_DEFPORTALUSCODE")
                ' The IP counter code is validated above, so appending "" only guards the
                ' conversion to string.
                .CN_CODE = dtsettings.Rows(0)("PSC_IPCNTRCODE") & ""
                .OnlinePayementKey = _PaymentResponseInfo.OrderId

            End With
            ' The outcome is simply the data layer's Boolean; any exception is logged and returns
            ' False.
            bSuccess = _recdal.SaveIpReceipt(_ReceiptEntryDto)

            If bSuccess = True Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            clsAppSetng.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the financial year label from the start month returned by GetHON_FMONTH. A start
    ''' month of 1 gives the four-digit calendar year. Otherwise the result is two two-digit years
    ''' joined together.
    ''' </summary>
    Private Function GetFinYear(Billdate As DateTime) As String
        Dim objOPAdvancebll As New OPAdvanceBLL
        Dim result As String
        Dim strFinYear As String = ""
        Dim _SetSQl As New AppSettings
        Try
            Dim iHoFnStPerd As Int32 = objOPAdvancebll.GetHON_FMONTH()
            If iHoFnStPerd = 1 Then
                strFinYear = Billdate.Year
            Else
                ' With a start month of 4, a date in month 5 of a year whose two-digit form is 24
                ' gives "24" & "25" = "2425". A date in month 2 of that year falls in the previous
                ' year and gives "23" & "24" = "2324".
                If (Convert.ToInt32(Billdate.Month) >= iHoFnStPerd) Then
                    strFinYear = Billdate.ToString("yy") & (Convert.ToInt64(Billdate.ToString("yy")) + 1).ToString()
                Else
                    strFinYear = (Convert.ToInt64(Billdate.ToString("yy")) - 1).ToString() & Billdate.ToString("yy")
                End If
            End If
            result = strFinYear
        Catch ex As Exception
            _SetSQl.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' On any error the label is empty, and callers store that empty value in the advance
            ' or receipt.
            result = ""
        End Try
        Return result
    End Function


End Class
