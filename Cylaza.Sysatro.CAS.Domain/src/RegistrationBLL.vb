' Business-layer entry point for outpatient registration, visits, receipts and their lookups;
' almost every public method builds a fresh RegistrationDAL (SavePatientRegistration and
' SaveForeigner use PatientDAL) and returns that call's result unchanged, and the class has no
' fields. SaveVisit and SaveRevisit do real work before persisting. They pass the visit and
' patient DTOs through ValidateDto, which turns Nothing string properties into empty strings and
' doubles single quotes. They then total the bill lines not marked IsRemoved and require the
' receipt header to match each total within 0.0001. Any mismatch, or an "R" receipt with a
' positive patient payable, throws an exception whose inner exception reads "Validation", and
' nothing is handed to the data layer. GetPatientById and GetBirthEntryReg reject an empty patient
' id before any data access.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
''' <summary>
''' Because there are no fields, each method stands alone: a call builds its own data-access object,
''' and nothing computed in one call is visible to the next. Methods may be called in any order. The
''' only sequencing inside the class is validate-then-persist in SaveVisit and SaveRevisit.
''' </summary>
Public Class RegistrationBLL
    ''' <summary>
    ''' Creates a RegistrationDAL for this one call and returns its DataTable untouched. No
    ''' filtering, caching or null check happens here, so an empty table or an exception from the
    ''' data layer reaches the caller as is. Most methods below follow this same shape.
    ''' </summary>
    Public Function GetFeeForRegistration(mhcode As String) As DataTable
        Dim bllreg As RegistrationDAL = New RegistrationDAL
        Return bllreg.GetFeeForRegistration(mhcode)
    End Function
    ''' <summary>
    ''' countercode is forwarded without trimming or checking, so a Nothing or blank code goes
    ''' straight to the data layer.
    ''' </summary>
    Public Function CheckPaymentType(ByVal countercode As String) As DataTable
        Dim bllreg As RegistrationDAL = New RegistrationDAL
        Return bllreg.CheckPaymentType(countercode)
    End Function
    ''' <summary>
    ''' The four strings are forwarded in the order they arrive (IPfilter, OPfilter, IPfilter_DIS,
    ''' Identity). All are String, so two swapped arguments at a call site would not be caught here.
    ''' </summary>
    Public Function Get_patdata_K7(ByVal IPfilter As String, ByVal OPfilter As String, IPfilter_DIS As String, Identity As String) As DataTable
        Dim bllreg As RegistrationDAL = New RegistrationDAL
        Return bllreg.Get_patdata_K7(IPfilter, OPfilter, IPfilter_DIS, Identity)
    End Function
    ''' <summary>
    ''' Returns the data layer's Boolean directly; this layer adds no retry or logging when the
    ''' result is False.
    ''' </summary>
    Public Function Update_patdata_K7(ByVal HHN_SLNO As String) As Boolean
        Dim bllreg As RegistrationDAL = New RegistrationDAL
        Return bllreg.Update_patdata_K7(HHN_SLNO)
    End Function

    ''' <summary>
    ''' BK_SLNO, mhcode and status are passed in the order received; status is plain text and is not
    ''' checked against any set of allowed values here.
    ''' </summary>
    Public Function Update_patConfirmation_WP(BK_SLNO As String, mhcode As String, ByVal status As String) As Boolean
        Dim bllreg As RegistrationDAL = New RegistrationDAL
        Return bllreg.Update_patConfirmation_WP(BK_SLNO, mhcode, status)
    End Function
    ''' <summary>
    ''' Takes no arguments, so the data layer alone decides which registrations the table holds.
    ''' </summary>
    Public Function GetPatientRegistrationDetails() As DataTable
        Dim DALpat As RegistrationDAL = New RegistrationDAL()
        Return DALpat.GetPatientRegistrationDetails()
    End Function
    Public Function selectbarcode(patno As String) As DataTable
        Dim DALpat As RegistrationDAL = New RegistrationDAL()
        Return DALpat.selectbarcode(patno)
    End Function
    ''' <summary>
    ''' opdccode goes through unchanged; an unknown code yields whatever table the data layer
    ''' builds, possibly empty.
    ''' </summary>
    Public Function GetPatientCode(ByVal opdccode As String) As DataTable
        Dim _RegistrationDAL As RegistrationDAL = New RegistrationDAL()
        Return _RegistrationDAL.GetPatientCode(opdccode)
    End Function
    Public Function GetPatientTypeCode(ByVal patientCode As String) As DataTable
        Dim _RegistrationDAL As RegistrationDAL = New RegistrationDAL()
        Return _RegistrationDAL.GetPatientTypeCode(patientCode)
    End Function
    ''' <summary>
    ''' Persists through PatientDAL rather than RegistrationDAL. Unlike SaveVisit, the DTO is not
    ''' passed through ValidateDto first, so string properties that are Nothing or contain single
    ''' quotes reach the data layer as they are.
    ''' </summary>
    Public Function SavePatientRegistration(ByVal _PatientDto As PatientDto) As Boolean
        Dim _RegistrationDAL As PatientDAL = New PatientDAL()
        Return _RegistrationDAL.SavePatientRegistration(_PatientDto)
    End Function
    ''' <summary>
    ''' Takes the same PatientDAL route as SavePatientRegistration and likewise skips ValidateDto;
    ''' only the DAL method called differs.
    ''' </summary>
    Public Function SaveForeigner(ByVal _PatientDto As PatientDto) As Boolean
        Dim _RegistrationDAL As PatientDAL = New PatientDAL()
        Return _RegistrationDAL.SaveForeigner(_PatientDto)
    End Function
    ''' <summary>
    ''' Saves a visit with its bill. It cleans the visit and patient DTOs, adds up every bill line
    ''' not marked IsRemoved, and checks the receipt header against each running total. Only when
    ''' every check passes does RegistrationDAL.SaveVisit run, and its Boolean becomes the result.
    ''' The insurance, top-insurance, credit-limit, IsInsurance and setFlag arguments are not
    ''' inspected here and go to the data layer with the rest. _ListVisitBilling plays no part in
    ''' the reconciliation.
    ''' </summary>
    Public Function SaveVisit(ByVal _visitDto As VisitDto, ByVal NewRegistration As Boolean, ByVal _patientDto As PatientDto, ByVal _ListBilling As List(Of ReceiptDTO), ByVal _receipt As ReceiptDTO, ByVal _ListVisitBilling As List(Of ReceiptDTO), Optional ByVal setFlag As String = "", Optional ByVal _insuranceDto As InsuranceDto = Nothing, Optional ByVal _topinsuranceDto As TopInsuranceDto = Nothing, Optional ByVal IsInsurance As Boolean = False, Optional ByVal dpcode As String = "", Optional ByVal _CreditLimitDto As CreditLimitDto = Nothing) As Boolean
        ' The DAL object is created first but used only on the final Return, so a failed check
        ' never reaches a DAL save call.
        Dim _RegistrationDAL As RegistrationDAL = New RegistrationDAL()
        ' ValidateDto edits the object in place and returns it. Both DTOs must be non-Nothing,
        ' because ValidateDto calls GetType on its argument.
        _visitDto = ValidateDto(_visitDto)
        _patientDto = ValidateDto(_patientDto)
        ' Each accumulator starts at zero on every call. With an empty _ListBilling all totals
        ' stay zero, so the receipt must carry zero in every checked field to pass.
        Dim dtotalcopayment As Decimal = 0
        Dim dtotalDeduct As Decimal = 0
        Dim dtotalDiscount As Decimal = 0
        Dim dtotalNetamount As Decimal = 0
        Dim dtotalGroamount As Decimal = 0
        Dim dTotaltax As Decimal = 0
        Dim dTotaltaxCH As Decimal = 0
        Dim dTotaltaxCR As Decimal = 0
        Dim dTotaltaxSplit1 As Decimal = 0
        Dim dTotaltaxSplit2 As Decimal = 0
        Dim dTotaltaxSplit1CH As Decimal = 0
        Dim dTotaltaxSplit2CH As Decimal = 0
        Dim dTotaltaxSplit1CR As Decimal = 0
        Dim dTotaltaxSplit2CR As Decimal = 0
        ' Tolerance for every comparison below: a difference up to 0.0001 is accepted and anything
        ' larger fails. Example: a receipt net of 100.00 against a line sum of 100.00005 passes,
        ' while against 100.001 it throws.
        Dim dValidate As Decimal = 0.0001
        Try
            ' _ListBilling must not be Nothing. For Each over Nothing raises a
            ' NullReferenceException, which the Catch rethrows.
            For Each _BillItem As ReceiptDTO In _ListBilling
                ' Lines flagged IsRemoved count toward no total, even though they stay in the list
                ' that is later passed to the data layer.
                If Not _BillItem.IsRemoved Then
                    ' Gross per line is rebuilt as net plus discount rather than read from the
                    ' line. Example: net 90 with discount 10 adds 100 to gross; two such lines
                    ' give gross 200, discount 20 and net 180.
                    dtotalGroamount += _BillItem.Rpn_NetAmt + _BillItem.Rpn_DisAmt
                    dtotalDiscount += _BillItem.Rpn_DisAmt
                    dtotalNetamount += _BillItem.Rpn_NetAmt
                    ' Total tax is summed separately from its CH and CR parts so that the
                    ' cross-check after the header comparisons can relate them.
                    dTotaltax += _BillItem.Rpn_Tottax
                    dtotalDeduct += _BillItem.Rpn_Deduct
                    dtotalcopayment += _BillItem.Rpn_Copayment
                    dTotaltaxCH += _BillItem.Rpn_Tottaxch
                    dTotaltaxCR += _BillItem.Rpn_Tottaxcr
                    dTotaltaxSplit1 += _BillItem.Rpn_Taxsplit1
                    dTotaltaxSplit2 += _BillItem.Rpn_Taxsplit2
                    dTotaltaxSplit1CH += _BillItem.Rpn_Taxsplit1ch
                    dTotaltaxSplit2CH += _BillItem.Rpn_Taxsplit2ch
                    dTotaltaxSplit1CR += _BillItem.Rpn_Taxsplit1cr
                    dTotaltaxSplit2CR += _BillItem.Rpn_Taxsplit2ch
                End If
            Next
            ' Header checks run in a fixed order and stop at the first mismatch, so the message
            ' names only the earliest failing field even if several are wrong. Each exception
            ' carries an inner exception whose message is "Validation", which lets callers tell
            ' these failures apart from data-layer errors.
            If (Math.Abs(_receipt.Rpn_NetAmt - dtotalNetamount) > dValidate) Then
                Throw New Exception("Mismatch in net amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_DisAmt - dtotalDiscount) > dValidate) Then
                Throw New Exception("Mismatch in discount", New Exception("Validation"))
            End If
            ' The receipt's gross must equal the summed per-line net plus discount. For example,
            ' lines (90, 10) and (45, 5) require an Rpn_GroAmt of 150.
            If (Math.Abs(_receipt.Rpn_GroAmt - dtotalGroamount) > dValidate) Then
                Throw New Exception("Mismatch in gross amount", New Exception("Validation"))
            End If
            ' Co-payment and deduct totals are reconciled the same way; the patient-payable rule
            ' further down refers to these amounts in its message.
            If (Math.Abs(_receipt.Rpn_TotCoPayment - dtotalcopayment) > dValidate) Then
                Throw New Exception("Mismatch in copay amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_TotDeduct - dtotalDeduct) > dValidate) Then
                Throw New Exception("Mismatch in deduct amount", New Exception("Validation"))
            End If
            ' Total tax, and then its CH and CR parts, are each compared with their own line sums
            ' before the split-level fields are checked.
            If (Math.Abs(_receipt.Rpn_Tottax - dTotaltax) > dValidate) Then
                Throw New Exception("Mismatch in tax amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_Tottaxch - dTotaltaxCH) > dValidate) Then
                Throw New Exception("Mismatch in tax(CH) amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_Tottaxcr - dTotaltaxCR) > dValidate) Then
                Throw New Exception("Mismatch in tax(CR) amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_Taxsplit1 - dTotaltaxSplit1) > dValidate) Then
                Throw New Exception("Mismatch in tax(1) amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_Taxsplit2 - dTotaltaxSplit2) > dValidate) Then
                Throw New Exception("Mismatch in tax(2) amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_Taxsplit1ch - dTotaltaxSplit1CH) > dValidate) Then
                Throw New Exception("Mismatch in tax(CH1) amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_Taxsplit2ch - dTotaltaxSplit2CH) > dValidate) Then
                Throw New Exception("Mismatch in tax(CH2) amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_Taxsplit1cr - dTotaltaxSplit1CR) > dValidate) Then
                Throw New Exception("Mismatch in tax(CR1) amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_Taxsplit2ch - dTotaltaxSplit2CR) > dValidate) Then
                Throw New Exception("Mismatch in tax(CR2) amount", New Exception("Validation"))
            End If
            ' Checks consistency among the lines themselves: summed total tax must equal summed CH
            ' tax plus summed CR tax. Example: lines with tax 18 (CH 10, CR 8) and tax 6 (CH 6, CR
            ' 0) give 24 = 16 + 8 and pass. A line with tax 18 but CH 10 and CR 7 fails by 1.
            If (Math.Abs(dTotaltax - (dTotaltaxCH + dTotaltaxCR)) > dValidate) Then
                Throw New Exception("Mismatch in tax amount", New Exception("Validation"))
            End If
            ' Refuses a receipt whose Rpc_Cacr is "R" while Rpn_PtPayable is above zero; the
            ' message asks for the OPCredit payment mode instead. A payable of exactly zero, or
            ' any other Rpc_Cacr value, passes this check.
            If _receipt.Rpc_Cacr = "R" And _receipt.Rpn_PtPayable > 0 Then
                Throw New Exception("Co-payment / Deduct exists, Patient payment mode should be OPCredit", New Exception("Validation"))
            End If
            ' Reached only after every check passes; the Boolean returned here is the method's
            ' result.
            Return _RegistrationDAL.SaveVisit(_visitDto, NewRegistration, _patientDto, _ListBilling, _receipt, _ListVisitBilling, setFlag, _insuranceDto, _topinsuranceDto, IsInsurance, "", _CreditLimitDto)
        Catch ex As Exception
            ' A bare Throw rethrows the same exception with its original stack trace, so
            ' validation failures and data-layer failures both reach the caller unchanged. The Try
            ' block adds no cleanup or translation.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Prepares a DTO for saving by visiting every public property through reflection and rewriting
    ''' the readable String ones: Nothing becomes an empty string and each single quote is doubled,
    ''' so it's becomes it''s. The edit is not idempotent, because a second pass doubles the quotes
    ''' again. Non-string properties are left alone.
    ''' </summary>
    Private Function ValidateDto(ByVal _dto As DTO) As DTO
        Dim property_ As System.Reflection.PropertyInfo
        ' GetType returns the runtime type, so properties declared on derived DTOs such as
        ' VisitDto or PatientDto are included, not only those declared on DTO.
        For Each property_ In _dto.[GetType]().GetProperties()
            ' Only readable String properties are rewritten. SetValue is then called without a
            ' CanWrite test, so every such property on a DTO passed here needs a setter.
            If property_.CanRead AndAlso property_.PropertyType Is _
                GetType(System.String) Then
                ' sets the value to String.Empty if the property is
                ' Nothing.
                If IsNothing(property_.GetValue(_dto, Nothing)) Then
                    ' A Nothing value is replaced with "", so every String property leaves this
                    ' method non-Nothing.
                    property_.SetValue(_dto, "", Nothing)
                Else
                    ' Reads the value a second time and replaces each ' with two; a string without
                    ' quotes is written back with the same content.
                    property_.SetValue(_dto, property_.GetValue(_dto, Nothing).ToString().Replace("'", "''"), Nothing)
                End If
            End If
        Next
        ' Returns the same instance it was given, after editing it in place.
        Return _dto
    End Function
    Public Function GetRegType() As DataTable
        Dim bllreg As RegistrationDAL = New RegistrationDAL
        Return bllreg.GetRegType()
    End Function
    ''' <summary>
    ''' mhcode passes through as is. This method and GetFeeForRegistration both take only mhcode but
    ''' call different DAL methods.
    ''' </summary>
    Public Function GetOPFeeDetails(mhcode As String) As DataTable
        Dim _RegistrationDAL As RegistrationDAL = New RegistrationDAL
        Return _RegistrationDAL.GetOPFeeDetails(mhcode)
    End Function
    ''' <summary>
    ''' pt_no is forwarded unchanged, and the scheme table comes straight from the data layer.
    ''' </summary>
    Public Function GetPatientScheme(ByVal pt_no As String) As DataTable
        Dim _RegistrationDAL As RegistrationDAL = New RegistrationDAL()
        Return _RegistrationDAL.GetPatientScheme(pt_no)
    End Function
    ''' <summary>
    ''' uscode and searchval are forwarded in that order; searchval is not trimmed or escaped here.
    ''' </summary>
    Public Function GetComplementType(uscode As String, searchval As String) As DataTable
        Dim _RegistrationDAL As RegistrationDAL = New RegistrationDAL()
        Return _RegistrationDAL.GetComplementType(uscode, searchval)
    End Function
    ''' <summary>
    ''' Takes no arguments, so the print-header table depends only on what the data layer reads.
    ''' </summary>
    Public Function OpPrinterHead() As DataTable
        Dim _RegistrationDAL As RegistrationDAL = New RegistrationDAL()
        Return _RegistrationDAL.OpPrinterHead()
    End Function
    ''' <summary>
    ''' vscslno is optional and defaults to an empty string, which is forwarded explicitly, so the
    ''' data layer always receives three arguments.
    ''' </summary>
    Public Function OPRegistrationPrint(rpcslno As String, ptno As String, Optional ByVal vscslno As String = "") As DataTable
        Dim _RegistrationDAL As RegistrationDAL = New RegistrationDAL()
        Return _RegistrationDAL.OPRegistrationPrint(rpcslno, ptno, vscslno)
    End Function
    ''' <summary>
    ''' PrintCount is forwarded as given. No bound or sign check happens here, so zero or a negative
    ''' count reaches the data layer.
    ''' </summary>
    Public Function OpPrintCopy(ByVal Slno As String, PrintCount As Integer) As Boolean
        Dim _RegistrationDAL As RegistrationDAL = New RegistrationDAL()
        Return _RegistrationDAL.OpPrintCopy(Slno, PrintCount)
    End Function
    ''' <summary>
    ''' Uses the same ptno and mhcode pair as OpRegistrationStickerPrint below but calls a separate
    ''' DAL method.
    ''' </summary>
    Public Function OpRegistrationStickerPrintSubData(ptno As String, mhcode As String) As DataTable
        Dim _RegistrationDAL As RegistrationDAL = New RegistrationDAL()
        Return _RegistrationDAL.OpRegistrationStickerPrintSubData(ptno, mhcode)
    End Function
    Public Function OpRegistrationStickerPrint(ptno As String, mhcode As String) As DataTable
        Dim _RegistrationDAL As RegistrationDAL = New RegistrationDAL()
        Return _RegistrationDAL.OpRegistrationStickerPrint(ptno, mhcode)
    End Function
    ''' <summary>
    ''' All three keys are required here, unlike OPRegistrationPrint, where vscslno is optional.
    ''' </summary>
    Public Function OPReceiptDetail(rpcslno As String, ptno As String, vscslno As String) As DataTable
        Dim _RegistrationDAL As RegistrationDAL = New RegistrationDAL()
        Return _RegistrationDAL.OPReceiptDetail(rpcslno, ptno, vscslno)
    End Function
    ''' <summary>
    ''' visitno is the fourth key; GetReceiptNoFromMastForRenewal below takes the same first three
    ''' keys without it.
    ''' </summary>
    Public Function GetReceiptNoFromMast(ByVal ptno As String, mhcode As String, countercode As String, visitno As String) As DataTable
        Dim _RegistrationDAL As RegistrationDAL = New RegistrationDAL()
        Return _RegistrationDAL.GetReceiptNoFromMast(ptno, mhcode, countercode, visitno)
    End Function
    Public Function GetReceiptNoFromMastForRenewal(ByVal ptno As String, mhcode As String, countercode As String) As DataTable
        Dim _RegistrationDAL As RegistrationDAL = New RegistrationDAL()
        Return _RegistrationDAL.GetReceiptNoFromMastForRenewal(ptno, mhcode, countercode)
    End Function
    ''' <summary>
    ''' vsc_slno and mhcode go through unchanged, and the doctor table is returned as built.
    ''' </summary>
    Public Function GetVisitDoctors(ByVal vsc_slno As String, ByVal mhcode As String) As DataTable
        Dim _RegistrationDAL As RegistrationDAL = New RegistrationDAL()
        Return _RegistrationDAL.GetVisitDoctors(vsc_slno, mhcode)
    End Function

    ''' <summary>
    ''' rpcslno and vscslno are forwarded in order; there is no patient number here, unlike
    ''' OPReceiptDetail.
    ''' </summary>
    Public Function OPReceiptMastDetail(ByVal rpcslno As String, ByVal vscslno As String) As DataTable
        Dim _RegistrationDAL As RegistrationDAL = New RegistrationDAL()
        Return _RegistrationDAL.OPReceiptMastDetail(rpcslno, vscslno)
    End Function
    ''' <summary>
    ''' Returns a String status rather than a table. regdate is a Date, so any time part it holds is
    ''' passed along with it.
    ''' </summary>
    Public Function GetOPDayCloseStatus(ByVal rpcslno As String, usercode As String, regdate As Date) As String
        Dim _RegistrationDAL As RegistrationDAL = New RegistrationDAL()
        Return _RegistrationDAL.GetOPDayCloseStatus(rpcslno, usercode, regdate)
    End Function
    ''' <summary>
    ''' Builds the DAL inline and returns its Boolean. The bill lines and receipt are not reconciled
    ''' here the way SaveVisit does before saving, and the ApplogDto goes to the data layer
    ''' untouched.
    ''' </summary>
    Public Function DeletePatientDetails(ByVal _ListBilling As List(Of ReceiptDTO), ByVal _receipt As ReceiptDTO, ByVal _ApplogDTO As ApplogDto) As Boolean
        Return New RegistrationDAL().DeletePatientDetails(_ListBilling, _receipt, _ApplogDTO)
    End Function
    ''' <summary>
    ''' The String result of the data layer is returned directly; its meaning is decided there.
    ''' </summary>
    Public Function CheckValidOpNumber(ByVal Pt_No As String) As String
        Return New RegistrationDAL().CheckValidOpNumber(Pt_No)
    End Function
    ''' <summary>
    ''' GraceHours defaults to 0 and is always forwarded, so an omitted value reaches the data layer
    ''' as 0 rather than being left out.
    ''' </summary>
    Public Function CheckDeathOfPatient(ByVal Pt_No As String, Optional ByVal GraceHours As Integer = 0) As String
        Return New RegistrationDAL().CheckDeathOfPatient(Pt_No, GraceHours)
    End Function
    ''' <summary>
    ''' This method and CheckBlockPatient both take a single patient number and return tables from
    ''' different DAL methods.
    ''' </summary>
    Public Function GetRPBlockPatient(ByVal ptno As String) As DataTable
        Return New RegistrationDAL().GetRPBlockPatient(ptno)
    End Function
    ''' <summary>
    ''' patientDate, Pt_No and mhcode are passed on in that order; a String result comes back.
    ''' </summary>
    Public Function CheckAdvanceBookingOfPatient(ByVal patientDate As Date, ByVal Pt_No As String, ByVal mhcode As String) As String
        Return New RegistrationDAL().CheckAdvanceBookingOfPatient(patientDate, Pt_No, mhcode)
    End Function
    Public Function CheckBlockPatient(ByVal Pt_No As String) As DataTable
        Return New RegistrationDAL().CheckBlockPatient(Pt_No)
    End Function
    ''' <summary>
    ''' fromDate and toDate are not compared or ordered here, so a reversed range reaches the data
    ''' layer as given.
    ''' </summary>
    Public Function GettingAppointmentDates(ByVal fromDate As Date, ByVal toDate As Date) As String
        Return New RegistrationDAL().GettingAppointmentDates(fromDate, toDate)
    End Function
    ''' <summary>
    ''' p_period is Decimal here, while CheckRenewalOfPatient takes an Integer period, so a
    ''' fractional period survives only on this path.
    ''' </summary>
    Public Function GettingRenewalDate(ByVal p_renw As Date, ByVal p_today As Date, ByVal p_period As Decimal, ByVal p_type As String) As String
        Return New RegistrationDAL().GettingRenewalDate(p_renw, p_today, p_period, p_type)
    End Function
    Public Function CheckPatientFee(ByVal Pt_code As String) As DataTable
        Return New RegistrationDAL().CheckPatientFee(Pt_code)
    End Function
    ''' <summary>
    ''' Pt_code and the two dates are forwarded unchanged; the date range is not checked here.
    ''' </summary>
    Public Function Getcrossdoctorlist(ByVal Pt_code As String, fromdate As Date, Todate As Date) As DataTable
        Return New RegistrationDAL().Getcrossdoctorlist(Pt_code, fromdate, Todate)
    End Function
    Public Function GetCrossConsultationDetails(ccddate As Date, ptno As String, mhcode As String) As DataTable
        Return New RegistrationDAL().GetCrossConsultationDetails(ccddate, ptno, mhcode)
    End Function
    ''' <summary>
    ''' Five values go through in order, including DOCVISIT as plain text.
    ''' </summary>
    Public Function GetDoctorSessionDetails(p_docode As String, p_cscode As String, p_date As Date, p_mhcode As String, DOCVISIT As String) As DataTable
        Return New RegistrationDAL().GetDoctorSessionDetails(p_docode, p_cscode, p_date, p_mhcode, DOCVISIT)
    End Function
    ''' <summary>
    ''' p_token is an Integer. The duplicate test itself happens in the data layer, and its table is
    ''' returned unchanged.
    ''' </summary>
    Public Function CheckTokenDuplicate(p_date As Date, p_docode As String, p_cscode As String, p_token As Integer, p_ptno As String, p_mhcode As String) As DataTable
        Return New RegistrationDAL().CheckTokenDuplicate(p_date, p_docode, p_cscode, p_token, p_ptno, p_mhcode)
    End Function
    Public Function GetVisitSerialNoFromVisitKey(ptno As String, mhcode As String) As DataTable
        Return New RegistrationDAL().GetVisitSerialNoFromVisitKey(ptno, mhcode)
    End Function
    ''' <summary>
    ''' Same four keys as GetReceiptSerialNo below, routed to a separate DAL method used for renewal
    ''' updates.
    ''' </summary>
    Public Function GetReceiptSerialNoForRenewalUpdate(ptno As String, mhcode As String, countercode As String, vscslno As String) As DataTable
        Return New RegistrationDAL().GetReceiptSerialNoForRenewalUpdate(ptno, mhcode, countercode, vscslno)
    End Function
    Public Function GetReceiptSerialNo(ptno As String, mhcode As String, countercode As String, vscslno As String) As DataTable
        Return New RegistrationDAL().GetReceiptSerialNo(ptno, mhcode, countercode, vscslno)
    End Function
    ''' <summary>
    ''' Returns the data layer's String for the patient and mhcode; it is not interpreted here.
    ''' </summary>
    Public Function CheckPharmacyDuePatient(ByVal Pt_No As String, ByVal mhcode As String) As String
        Return New RegistrationDAL().CheckPharmacyDuePatient(Pt_No, mhcode)
    End Function
    ''' <summary>
    ''' period is an Integer. Because this file relies on Option Strict being off, a Decimal
    ''' argument is narrowed implicitly with banker's rounding; for example, 2.5 becomes 2 and 3.5
    ''' becomes 4.
    ''' </summary>
    Public Function CheckRenewalOfPatient(ByVal p_renw As Date, ByVal p_today As Date, ByVal period As Integer, ByVal p_type As String) As String
        Return New RegistrationDAL().CheckRenewalOfPatient(p_renw, p_today, period, p_type)
    End Function
    ''' <summary>
    ''' vsslno is declared as a Date and forwarded as a Date alongside vistdate; all seven values
    ''' keep their positions.
    ''' </summary>
    Public Function GetConsultationFeeForOpVisit(ptno As String, docode As String, vsslno As Date, vistdate As Date, sccode As String, ptcode As String, mhcode As String) As DataTable
        Return New RegistrationDAL().GetConsultationFeeForOpVisit(ptno, docode, vsslno, vistdate, sccode, ptcode, mhcode)
    End Function
    ''' <summary>
    ''' Revisit counterpart of SaveVisit: it runs the same DTO cleaning and bill-line
    ''' reconciliation, then RegistrationDAL.SaveRevisit receives setFlag, visitKeyGen and the
    ''' optional advance list. setFlag and visitKeyGen are required here, whereas SaveVisit treats
    ''' setFlag as optional, and no top-insurance DTO is accepted.
    ''' </summary>
    Public Function SaveRevisit(ByVal _visitDto As VisitDto, ByVal NewRegistration As Boolean, ByVal _patientDto As PatientDto, ByVal _ListBilling As List(Of ReceiptDTO), ByVal _receipt As ReceiptDTO, ByVal _ListVisitBilling As List(Of ReceiptDTO), ByVal setFlag As String, visitKeyGen As String, Optional ByVal _insuranceDto As InsuranceDto = Nothing, Optional ByVal IsInsurance As Boolean = False, Optional ByVal _CreditLimitDto As CreditLimitDto = Nothing, Optional ByVal _ListAdvance As List(Of BillingDto) = Nothing) As Boolean
        Dim _RegistrationDAL As RegistrationDAL = New RegistrationDAL()
        ' Each DTO is cleaned once per call. Calling this method again with the same objects
        ' doubles their quotes again.
        _visitDto = ValidateDto(_visitDto)
        _patientDto = ValidateDto(_patientDto)
        Dim dtotalcopayment As Decimal = 0
        Dim dtotalDeduct As Decimal = 0
        Dim dtotalDiscount As Decimal = 0
        Dim dtotalNetamount As Decimal = 0
        Dim dtotalGroamount As Decimal = 0
        Dim dTotaltax As Decimal = 0
        Dim dTotaltaxCH As Decimal = 0
        Dim dTotaltaxCR As Decimal = 0
        Dim dTotaltaxSplit1 As Decimal = 0
        Dim dTotaltaxSplit2 As Decimal = 0
        Dim dTotaltaxSplit1CH As Decimal = 0
        Dim dTotaltaxSplit2CH As Decimal = 0
        Dim dTotaltaxSplit1CR As Decimal = 0
        Dim dTotaltaxSplit2CR As Decimal = 0
        ' Same 0.0001 tolerance as SaveVisit. A change to one method's rules has to be repeated in
        ' the other, or the two save paths will accept different receipts.
        Dim dValidate As Decimal = 0.0001
        Try
            ' An empty list yields all-zero totals, so a receipt with any non-zero checked field
            ' fails.
            For Each _BillItem As ReceiptDTO In _ListBilling
                If Not _BillItem.IsRemoved Then
                    ' Per-line gross is again net plus discount; for example, net 250 with
                    ' discount 50 contributes 300.
                    dtotalGroamount += _BillItem.Rpn_NetAmt + _BillItem.Rpn_DisAmt
                    dtotalDiscount += _BillItem.Rpn_DisAmt
                    dtotalNetamount += _BillItem.Rpn_NetAmt
                    dTotaltax += _BillItem.Rpn_Tottax
                    dtotalDeduct += _BillItem.Rpn_Deduct
                    dtotalcopayment += _BillItem.Rpn_Copayment
                    dTotaltaxCH += _BillItem.Rpn_Tottaxch
                    dTotaltaxCR += _BillItem.Rpn_Tottaxcr
                    dTotaltaxSplit1 += _BillItem.Rpn_Taxsplit1
                    dTotaltaxSplit2 += _BillItem.Rpn_Taxsplit2
                    dTotaltaxSplit1CH += _BillItem.Rpn_Taxsplit1ch
                    dTotaltaxSplit2CH += _BillItem.Rpn_Taxsplit2ch
                    dTotaltaxSplit1CR += _BillItem.Rpn_Taxsplit1cr
                    dTotaltaxSplit2CR += _BillItem.Rpn_Taxsplit2ch
                End If
            Next
            ' The first failing comparison decides the message; later fields are not examined once
            ' one check throws.
            If (Math.Abs(_receipt.Rpn_NetAmt - dtotalNetamount) > dValidate) Then
                Throw New Exception("Mismatch in net amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_DisAmt - dtotalDiscount) > dValidate) Then
                Throw New Exception("Mismatch in discount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_GroAmt - dtotalGroamount) > dValidate) Then
                Throw New Exception("Mismatch in gross amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_TotCoPayment - dtotalcopayment) > dValidate) Then
                Throw New Exception("Mismatch in copay amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_TotDeduct - dtotalDeduct) > dValidate) Then
                Throw New Exception("Mismatch in deduct amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_Tottax - dTotaltax) > dValidate) Then
                Throw New Exception("Mismatch in tax amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_Tottaxch - dTotaltaxCH) > dValidate) Then
                Throw New Exception("Mismatch in tax(CH) amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_Tottaxcr - dTotaltaxCR) > dValidate) Then
                Throw New Exception("Mismatch in tax(CR) amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_Taxsplit1 - dTotaltaxSplit1) > dValidate) Then
                Throw New Exception("Mismatch in tax(1) amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_Taxsplit2 - dTotaltaxSplit2) > dValidate) Then
                Throw New Exception("Mismatch in tax(2) amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_Taxsplit1ch - dTotaltaxSplit1CH) > dValidate) Then
                Throw New Exception("Mismatch in tax(CH1) amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_Taxsplit2ch - dTotaltaxSplit2CH) > dValidate) Then
                Throw New Exception("Mismatch in tax(CH2) amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_Taxsplit1cr - dTotaltaxSplit1CR) > dValidate) Then
                Throw New Exception("Mismatch in tax(CR1) amount", New Exception("Validation"))
            End If
            If (Math.Abs(_receipt.Rpn_Taxsplit2ch - dTotaltaxSplit2CR) > dValidate) Then
                Throw New Exception("Mismatch in tax(CR2) amount", New Exception("Validation"))
            End If
            ' Checks that the lines' total tax splits into CH plus CR within the tolerance; for
            ' example, a total of 12 with CH 7 and CR 5 passes.
            If (Math.Abs(dTotaltax - (dTotaltaxCH + dTotaltaxCR)) > dValidate) Then
                Throw New Exception("Mismatch in tax amount", New Exception("Validation"))
            End If
            ' Same patient-payable rule as SaveVisit: a receipt with Rpc_Cacr "R" and an
            ' Rpn_PtPayable above zero is refused before saving.
            If _receipt.Rpc_Cacr = "R" And _receipt.Rpn_PtPayable > 0 Then
                Throw New Exception("Co-payment / Deduct exists, Patient payment mode should be OPCredit", New Exception("Validation"))
            End If
            ' _ListAdvance may be Nothing, which is its default; it is not examined here and is
            ' handed over as is.
            Return _RegistrationDAL.SaveRevisit(_visitDto, NewRegistration, _patientDto, _ListBilling, _receipt, _ListVisitBilling, setFlag, visitKeyGen, _insuranceDto, IsInsurance, _CreditLimitDto, _ListAdvance)
        Catch ex As Exception
            ' Rethrows unchanged and keeps the original stack trace.
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Both arguments default to empty strings, which are forwarded. The filter text reaches the
    ''' data layer exactly as the caller built it.
    ''' </summary>
    Public Function GetPatientListForRevisit(Optional ByVal sFilterConditions As String = "", Optional ByVal mhcode As String = "") As DataTable
        Return New RegistrationDAL().GetPatientListForRevisit(sFilterConditions, mhcode)
    End Function
    Public Function GetCFirmStatus(ByVal ptno As String, ByVal mhCode As String) As String
        Dim _RegistrationDAL As RegistrationDAL = New RegistrationDAL()
        Return _RegistrationDAL.GetCFirmStatus(ptno, mhCode)
    End Function
    ''' <summary>
    ''' Returns the data layer's String status for the patient and mhCode given.
    ''' </summary>
    Public Function GetPatInsuranceStatus(ByVal ptno As String, ByVal mhCode As String) As String
        Return New RegistrationDAL().GetPatInsuranceStatus(ptno, mhCode)
    End Function
    Public Function GetCrossConsultation(ByVal vscslno As String) As String
        Return New RegistrationDAL().GetCrossConsultation(vscslno)
    End Function
    Public Function GetBlockPostedData() As String
        Return New RegistrationDAL().GetBlockPostedData()
    End Function
    Public Function GetTransDoctorDetails(ByVal vscslno As String) As String
        Return New RegistrationDAL().GetTransDoctorDetails(vscslno)
    End Function
    ''' <summary>
    ''' Three keys go through and a String comes back; any decision about deletion is left to the
    ''' caller.
    ''' </summary>
    Public Function GetVisitDetailsForDeletion(ByVal vscslno As String, ByVal ptno As String, ByVal docode As String) As String
        Return New RegistrationDAL().GetVisitDetailsForDeletion(vscslno, ptno, docode)
    End Function
    ''' <summary>
    ''' receiptdate is a Date and mode is plain text; both are forwarded with ptno.
    ''' </summary>
    Public Function GetReceiptDetailsForDeletion(ByVal ptno As String, ByVal receiptdate As Date, ByVal mode As String) As String
        Return New RegistrationDAL().GetReceiptDetailsForDeletion(ptno, receiptdate, mode)
    End Function
    Public Function GetSalutationForRegistration(Optional ByVal sFilterConditions As String = "") As DataTable
        Return New RegistrationDAL().GetSalutationForRegistration(sFilterConditions)
    End Function
    ''' <summary>
    ''' All four arguments are optional and default to empty strings. Each is forwarded, so an
    ''' omitted value reaches the data layer as "".
    ''' </summary>
    Public Function GetPendingVisitRequisitionDetails(Optional ByVal sFilterConditions As String = "", Optional ByVal mhcode As String = "", Optional ByVal vsctype As String = "", Optional ByVal callFrom As String = "") As DataTable
        Return New RegistrationDAL().GetPendingVisitRequisitionDetails(sFilterConditions, mhcode, vsctype, callFrom)
    End Function
    ''' <summary>
    ''' Returns the Integer the data layer computes for the given mhcode.
    ''' </summary>
    Public Function GetCrossConsultationFreeVisitCount(ByVal mhcode As String) As Integer
        Return New RegistrationDAL().GetCrossConsultationFreeVisitCount(mhcode)
    End Function
    ''' <summary>
    ''' visitDate is a String here, not a Date, so its format is whatever the caller supplies.
    ''' </summary>
    Public Function GetTotalVisitCount(ByVal pt_no As String, ByVal visitDate As String) As Integer
        Return New RegistrationDAL().GetTotalVisitCount(pt_no, visitDate)
    End Function
    Public Function SetCancelFlag(ByVal vrqSlNo As String, ByVal userCode As String) As Boolean
        Return New RegistrationDAL().SetCancelFlag(vrqSlNo, userCode)
    End Function
    ''' <summary>
    ''' Saves the whole list in one data-layer call; an empty list or Nothing is passed on
    ''' unchecked.
    ''' </summary>
    Public Function SaveVisitCloseEntry(ByVal VisitList As List(Of OPVisitCloseDto)) As Boolean
        Return New RegistrationDAL().SaveVisitCloseEntry(VisitList)
    End Function
    Public Function GetVisitDetailsForRevisit(ByVal vscslno As String) As DataTable
        Return New RegistrationDAL().GetVisitDetailsForRevisit(vscslno)
    End Function
    Public Function GetDoctorFeeForRenewal(ByVal docode As String, ByVal mhcode As String) As DataTable
        Return New RegistrationDAL().GetDoctorFeeForRenewal(docode, mhcode)
    End Function
    Public Function GetVisitNoForRenewal(ByVal mhcode As String) As String
        Return New RegistrationDAL().GetVisitNoForRenewal(mhcode)
    End Function
    Public Function GetMRDSerialno() As String
        Return New RegistrationDAL().GetMRDSerialno()
    End Function
    ''' <summary>
    ''' Returns a String for ptno straight from the data layer.
    ''' </summary>
    Public Function Getavldisc(ByVal ptno As String) As String
        Return New RegistrationDAL().Getavldisc(ptno)
    End Function
    Public Function userdislimit(ByVal uscode As String, ByVal mhcode As String) As DataTable
        Return New RegistrationDAL().userdislimit(uscode, mhcode)
    End Function
    Public Function GetOrganisationCustomer(ByVal orgcode As String, ByVal mhcode As String) As DataTable
        Return New RegistrationDAL().GetOrganisationCustomer(orgcode, mhcode)
    End Function
    ''' <summary>
    ''' Adds ptno to the cucode and mhcode pair that GetCreditLimit below takes on its own.
    ''' </summary>
    Public Function GetPatientCreditLimit(ByVal ptno As String, ByVal cucode As String, ByVal mhcode As String) As DataTable
        Return New RegistrationDAL().GetPatientCreditLimit(ptno, cucode, mhcode)
    End Function
    Public Function GetCreditLimit(ByVal cucode As String, ByVal mhcode As String) As DataTable
        Return New RegistrationDAL().GetCreditLimit(cucode, mhcode)
    End Function
    ''' <summary>
    ''' autoSession defaults to "N" and is always forwarded.
    ''' </summary>
    Public Function GetDoctorsession(ByVal searchVal As String, ByVal mhcode As String, ByVal docode As String, Optional autoSession As String = "N") As DataTable
        Return New RegistrationDAL().GetDoctorsession(searchVal, mhcode, docode, autoSession)
    End Function
    ''' <summary>
    ''' Returns the Integer produced by the data layer; no threshold or interpretation is applied
    ''' here.
    ''' </summary>
    Public Function CheckVisit(ByVal ptno As String, ByVal docode As String, ByVal cscode As String, ByVal vsddate As Date, ByVal mhcode As String) As Integer
        Return New RegistrationDAL().CheckVisit(ptno, docode, cscode, vsddate, mhcode)
    End Function
    Public Function GetInsuranceOrganisation(Optional ByVal sFilter As String = "") As DataTable
        Return New RegistrationDAL().GetInsuranceOrganisation(sFilter)
    End Function
    Public Function Getvisitkeydetails(ByVal PatientNo As String, ByVal HospitalCode As String) As DataTable
        Return New RegistrationDAL().Getvisitkeydetails(PatientNo, HospitalCode)
    End Function
    Public Function Checkvisitstatus(ByVal docode As String, ByVal ptno As String, ByVal hocode As String) As String
        Return New RegistrationDAL().Checkvisitstatus(docode, ptno, hocode)
    End Function
    ''' <summary>
    ''' mhcode is optional and defaults to an empty string.
    ''' </summary>
    Public Function GetTPAbasedInsurance(ByVal tpacode As String, ByVal filter As String, Optional ByVal mhcode As String = "") As DataTable
        Return New RegistrationDAL().GetTPAbasedInsurance(tpacode, filter, mhcode)
    End Function
    ''' <summary>
    ''' Returns a Date that the data layer derives from insurefrom.
    ''' </summary>
    Public Function Checkinsurancevalidity(ByVal insurefrom As Date) As Date
        Return New RegistrationDAL().Checkinsurancevalidity(insurefrom)
    End Function
    ''' <summary>
    ''' nRows defaults to 0 and is forwarded unchanged, as in GetTaluk and GetDistrict.
    ''' </summary>
    Public Function GetAllScheme(ByVal filter As String, Optional ByVal nRows As Integer = 0) As DataTable
        Return New RegistrationDAL().GetAllScheme(filter, nRows)
    End Function
    ''' <summary>
    ''' regdate, day and month arrive as strings; any conversion happens in the data layer, which
    ''' returns the Date.
    ''' </summary>
    Public Function Nextrenewaldate(ByVal regdate As String, ByVal day As String, ByVal month As String) As Date
        Return New RegistrationDAL().Nextrenewaldate(regdate, day, month)
    End Function
    Public Function Findipno(ByVal ptno As String) As String
        Return New RegistrationDAL().Findipno(ptno)
    End Function
    ''' <summary>
    ''' The optional TpaCode, filter and PoCode default to empty strings and TPA defaults to "N";
    ''' all five are forwarded in order.
    ''' </summary>
    Public Function GetPolicy(InsCode As String, Optional TpaCode As String = "", Optional ByVal _FltrCondition As String = "", Optional ByVal PoCode As String = "", Optional ByVal TPA As String = "N") As DataTable
        Return New RegistrationDAL().GetPolicy(InsCode, TpaCode, _FltrCondition, PoCode, TPA)
    End Function
    Public Function Getactfeedetailscount(ptno As String, docode As String, mhcode As String, currentdate As Date) As Integer
        Return New RegistrationDAL().Getactfeedetailscount(ptno, docode, mhcode, currentdate)
    End Function
    Public Function GetInsurance(ByVal filter As String, Optional ByVal mhcode As String = "") As DataTable
        Return New RegistrationDAL().GetInsurance(filter, mhcode)
    End Function
    ''' <summary>
    ''' This overload takes four separate strings. The overload further down with a single optional
    ''' filter is chosen when a caller passes one argument or none.
    ''' </summary>
    Public Function GetPatientDuplication(ByVal patientname As String, ByVal address As String, ByVal MobileNo As String, ByVal DOB As String) As DataTable
        Return New RegistrationDAL().GetPatientDuplication(patientname, address, MobileNo, DOB)
    End Function
    Public Function GetDoctorDepartments(ByVal mhCode As String, Optional ByVal filter As String = "") As DataTable
        Return New RegistrationDAL().GetDoctorDepartments(mhCode, filter)
    End Function
    Public Function GetConsultDepartments(ByVal mhCode As String, Optional ByVal filter As String = "") As DataTable
        Return New RegistrationDAL().GetConsultDepartments(mhCode, filter)
    End Function
    ''' <summary>
    ''' The three optional strings default to empty and are forwarded together with doc_mhcode.
    ''' </summary>
    Public Function GetDoctorsForConsulting(ByVal doc_mhcode As String, Optional ByVal searchVal As String = "", Optional ByVal dpcode As String = "", Optional ByVal sFrom As String = "") As DataTable
        Return New RegistrationDAL().GetDoctorsForConsulting(doc_mhcode, searchVal, dpcode, sFrom)
    End Function
    Public Function CheckPatientAdmittedStatus(ByVal Pt_No As String) As String
        Return New RegistrationDAL().CheckPatientAdmittedStatus(Pt_No)
    End Function
    Public Function CheckPatientMessage(ByVal ptno As String) As DataTable
        Return New RegistrationDAL().CheckPatientMessage(ptno)
    End Function
    Public Function GetLatFeeDetails(ByVal visitregdate As Date, ByVal visitlastdate As Date, ByVal ptno As String, ByVal mhcode As String) As DataTable
        Return New RegistrationDAL().GetLatFeeDetails(visitregdate, visitlastdate, ptno, mhcode)
    End Function
    ''' <summary>
    ''' bkslno, DoCode and PatientNo default to empty strings; the NewPatient variant below takes
    ''' only bkslno.
    ''' </summary>
    Public Function GetAdvanceBookedPatientList(ByVal visitfromDate As Date, ByVal mhcode As String, Optional ByVal bkslno As String = "", Optional ByVal DoCode As String = "", Optional ByVal PatientNo As String = "") As DataTable
        Return New RegistrationDAL().GetAdvanceBookedPatientList(visitfromDate, mhcode, bkslno, DoCode, PatientNo)
    End Function
    Public Function GetAdvanceBookedPatientListNewPatient(ByVal visitfromDate As Date, ByVal mhcode As String, Optional ByVal bkslno As String = "") As DataTable
        Return New RegistrationDAL().GetAdvanceBookedPatientListNewPatient(visitfromDate, mhcode, bkslno)
    End Function
    ''' <summary>
    ''' opnlastvisit is an Integer; the resulting Date comes from the data layer.
    ''' </summary>
    Public Function GetLastFeedate(ByVal regdate As Date, ByVal opnlastvisit As Integer) As Date
        Return New RegistrationDAL().GetLastFeedate(regdate, opnlastvisit)
    End Function
    ''' <summary>
    ''' Refuses an empty PatientId before any data access. VB compares a Nothing string as equal to
    ''' "", so a Nothing id also takes the Else branch. The exception has no inner "Validation"
    ''' exception, unlike the save checks.
    ''' </summary>
    Public Function GetPatientById(ByVal PatientId As String, Optional ByVal type As String = "", Optional ByVal IPNO As String = "", Optional rpcslno As String = "", Optional ByVal mode As String = "", Optional ByVal vscslno As String = "") As DataTable
        If PatientId <> "" Then
            Return New RegistrationDAL().GetPatientById(PatientId, type, IPNO, rpcslno, mode, vscslno)
        Else
            Throw New Exception("Patient Id cannot be blank.")
        End If
    End Function
    ''' <summary>
    ''' starting defaults to False and is forwarded; GetServiceNumberWiseSearch has the same shape.
    ''' </summary>
    Public Function GetServiceWisePatient(ByVal ptcservno As String, ByVal mhcode As String, Optional ByVal starting As Boolean = False) As DataTable
        Return New RegistrationDAL().GetServiceWisePatient(ptcservno, mhcode, starting)
    End Function
    Public Function GetDoctorsConsultingRoom(ByVal do_date As Date, ByVal doc_mhcode As String, ByVal opdccode As String, ByVal searchval As String, Optional ByVal docode As String = "") As DataTable
        Return New RegistrationDAL().GetDoctorsConsultingRoom(do_date, doc_mhcode, opdccode, searchval, docode)
    End Function
    Public Function GetOpDocCategory(ByVal doc_mhcode As String, ByVal schemeCode As String, ByVal doCode As String) As DataTable
        Return New RegistrationDAL().GetOpDocCategory(doc_mhcode, schemeCode, doCode)
    End Function
    Public Function GetPendingvistRequisition(ByVal vrcreqslno As String) As DataTable
        Return New RegistrationDAL().GetPendingvistRequisition(vrcreqslno)
    End Function
    ''' <summary>
    ''' Has the same argument list as CheckVisit but is routed to a separate DAL method.
    ''' </summary>
    Public Function CheckEmergencyVisit(ByVal ptno As String, ByVal docode As String, ByVal cscode As String, ByVal vsddate As Date, ByVal mhcode As String) As Integer
        Return New RegistrationDAL().CheckEmergencyVisit(ptno, docode, cscode, vsddate, mhcode)
    End Function

    ''' <summary>
    ''' The name differs from the DAL method: this calls GetAppointment and returns its
    ''' IEnumerable(Of TempRegistrationDto) as is, without materialising it here.
    ''' </summary>
    Public Function Retrieve(ByVal _Criteria As Criteria, Optional ByVal mhcode As String = "") As IEnumerable(Of TempRegistrationDto)
        Return New RegistrationDAL().GetAppointment(_Criteria, mhcode)
    End Function
    Public Function Getportalsettings(ByVal mhcode As String) As String
        Return New RegistrationDAL().Getportalsettings(mhcode)
    End Function
    Public Function CheckTokenorTime(Optional ByVal mhcode As String = "") As String
        Return New RegistrationDAL().CheckTokenorTime(mhcode)
    End Function
    ''' <summary>
    ''' All three keys are optional and default to empty strings.
    ''' </summary>
    Public Function GetPPInsurancedetails(Optional ByVal punslno As String = "", Optional ByVal memberslno As String = "", Optional ByVal ptno As String = "") As DataTable
        Return New RegistrationDAL().GetPPInsurancedetails(punslno, memberslno, ptno)
    End Function
    Public Function GetServiceNumberWiseSearch(ByVal patserviceno As String, ByVal mhcode As String, Optional ByVal starting As Boolean = False) As DataTable
        Return New RegistrationDAL().GetServiceNumberWiseSearch(patserviceno, mhcode, starting)
    End Function
    Public Function GetpatientDetails(ByVal patientno As String) As DataTable
        Return New RegistrationDAL().GetpatientDetails(patientno)
    End Function
    Public Function GetPatientVisitDetail(ByVal PatNo As String, ByVal frmVal As String, ByVal toVal As String, ByVal mhcode As String, Optional ByVal PatientName As String = "") As DataTable
        Return New RegistrationDAL().GetPatientVisitDetail(PatNo, frmVal, toVal, mhcode, PatientName)
    End Function
    Public Function Getpatdetails(ByVal pattno As String) As DataTable
        Return New RegistrationDAL().Getpatdetails(pattno)
    End Function
    Public Function GetActivefee(ByVal patino As String, ByVal mhcode As String) As DataTable
        Return New RegistrationDAL().GetActivefee(patino, mhcode)
    End Function
    Public Function Getdetails(Optional ByVal Requestfrom As String = "") As DataTable
        Return New RegistrationDAL().Getdetails(Requestfrom)
    End Function
    ''' <summary>
    ''' field and menu are optional and default to empty strings; a String comes back.
    ''' </summary>
    Public Function GetdetailsforMANDT(Optional ByVal field As String = "", Optional ByVal menu As String = "") As String
        Return New RegistrationDAL().GetdetailsforMANDT(field, menu)
    End Function
    ''' <summary>
    ''' Sends the whole list in one call; the list is not checked or cleaned here.
    ''' </summary>
    Public Function Updatemandatoryfields(ByVal List As List(Of MandatoryfieldDTO)) As Boolean
        Return New RegistrationDAL().Updatemandatoryfields(List)
    End Function
    ''' <summary>
    ''' Forwards to RegistrationDAL.GenerateMandatoryFields, so the public name and the DAL name
    ''' differ.
    ''' </summary>
    Public Function GenerateMandatory(ByVal cmodule As String, ByVal us_code As String) As Boolean
        Return New RegistrationDAL().GenerateMandatoryFields(cmodule, us_code)
    End Function
    Public Function Getmandatoryfields() As DataTable
        Return New RegistrationDAL().Getmandatoryfields()
    End Function

    Public Function Getdiscountright(ByVal uscode As String) As DataTable
        Return New RegistrationDAL().Getdiscountright(uscode)
    End Function
    Public Function Getauthright() As DataTable
        Return New RegistrationDAL().Getauthright()
    End Function
    ''' <summary>
    ''' Declared without an As clause, so the return type is Object and the data layer's value is
    ''' returned as that type. sPatientId defaults to an empty string.
    ''' </summary>
    Public Function SaveERPatient(ByVal _patientDto As PatientDto, Optional ByVal sPatientId As String = "")
        Return New RegistrationDAL().SaveERPatient(_patientDto, sPatientId)
    End Function
    Public Function Getpatientnoexistance(ByVal ptno As String) As DataTable
        Return New RegistrationDAL().Getpatientnoexistance(ptno)
    End Function
    Public Function Saveoldpatient(ByVal oldpatient As OldpatDto) As Boolean
        Return New RegistrationDAL().Saveoldpatient(oldpatient)
    End Function
    Public Function OPReceiptWithoutDoctor(ByVal rpcslno As String) As DataTable
        Return New RegistrationDAL().OPReceiptWithoutDoctor(rpcslno)
    End Function
    ''' <summary>
    ''' Sends the patient, the edit-log entry and the application-log entry to the data layer in one
    ''' call; none of the three is checked or cleaned here.
    ''' </summary>
    Public Function Editpatient(ByVal _patientDto As PatientDto, ByVal _patienteditDto As patienteditlog, ByVal _applogDto As ApplogDto) As Boolean
        Return New RegistrationDAL().Editpatient(_patientDto, _patienteditDto, _applogDto)
    End Function
    Public Function CheckAdvanceBook(ByVal visitdate As Date, ByVal ptno As String, ByVal mhcode As String) As String
        Return New RegistrationDAL().CheckAdvanceBook(visitdate, ptno, mhcode)
    End Function
    ''' <summary>
    ''' Extends CheckAdvanceBook's arguments with type and docode and calls a separate DAL method.
    ''' </summary>
    Public Function CheckAdvanceBookBlock(ByVal visitdate As Date, ByVal ptno As String, ByVal type As String, ByVal docode As String, ByVal mhcode As String) As String
        Return New RegistrationDAL().CheckAdvanceBookBlock(visitdate, ptno, type, docode, mhcode)
    End Function
    Public Function GetInsuranceSelection(ByVal ptno As String, ByVal vsddate As Date, ByVal mhcode As String, ByVal vscSlno As String) As DataTable
        Return New RegistrationDAL().GetInsuranceSelection(ptno, vsddate, mhcode, vscSlno)
    End Function
    Public Function Getrefhospital(ByVal filter As String) As DataTable
        Return New RegistrationDAL().Getrefhospital(filter)
    End Function
    ''' <summary>
    ''' DefaultDoctor is optional and defaults to an empty string.
    ''' </summary>
    Public Function GetrefDoctor(ByVal rhcode As String, ByVal filter As String, Optional ByVal DefaultDoctor As String = "") As DataTable
        Return New RegistrationDAL().GetrefDoctor(rhcode, filter, DefaultDoctor)
    End Function
    Public Function GetRefhospitaldoctor(ByVal vscslno As String, Optional ByVal ptno As String = "") As DataTable
        Return New RegistrationDAL().GetRefhospitaldoctor(vscslno, ptno)
    End Function
    Public Function GetRecieptmastdetls(ByVal ptno As String) As DataTable
        Return New RegistrationDAL().GetRecieptmastdetls(ptno)
    End Function
    Public Function GetLinkedPatient(ByVal mainptno As String) As DataTable
        Return New RegistrationDAL().GetLinkedPatient(mainptno)
    End Function
    Public Function GetIDproofmaster(ByVal idsel As String, Optional ByVal UniqueID As String = "") As DataTable
        Return New RegistrationDAL().GetIDproofmaster(idsel, UniqueID)
    End Function
    Public Function GetIDproofpat(ByVal ptno As String) As DataTable
        Return New RegistrationDAL().GetIDproofpat(ptno)
    End Function
    Public Function GetforeignerScheme(ByVal SchemeCode As String) As String
        Return New RegistrationDAL().GetforeignerScheme(SchemeCode)
    End Function
    Public Function GetLastVisitDetl(ByVal Ptno As String) As String
        Return New RegistrationDAL().GetLastVisitDetl(Ptno)
    End Function
    ''' <summary>
    ''' Both codes default to Nothing and are forwarded as Nothing when omitted; the third DAL
    ''' argument is always an empty string.
    ''' </summary>
    Public Function GeneratePatientNo(Optional ByVal _OpCntCode As String = Nothing, Optional ByVal _DepCode As String = Nothing) As String
        Return New RegistrationDAL().GeneratePatientNo(_OpCntCode, _DepCode, "")
    End Function
    ''' <summary>
    ''' Uses a local variable instead of the inline form, with the same behaviour. fromDate is a
    ''' DateTime, so its time part is passed along.
    ''' </summary>
    Public Function GetEmergencySheduledDetails(ByVal fromDate As DateTime) As DataTable
        Dim bllreg As RegistrationDAL = New RegistrationDAL
        Return bllreg.GetEmergencySheduledDetails(fromDate)
    End Function
    Public Function GetOutlet(ByVal mhcode As String, Optional ByVal searchVal As String = "") As DataTable
        Return New RegistrationDAL().GetOutlet(mhcode, searchVal)
    End Function
    Public Function GetProceduringOutlet(ByVal mhcode As String, Optional ByVal searchVal As String = "") As DataTable
        Return New RegistrationDAL().GetProceduringOutlet(mhcode, searchVal)
    End Function
    Public Function GetConsultationBillingCounter(ByVal mhcode As String, Optional ByVal searchVal As String = "") As DataTable
        Return New RegistrationDAL().GetConsultationBillingCounter(mhcode, searchVal)
    End Function
    Public Function GetOBRegistrationProcedure(Optional ByVal searchVal As String = "") As DataTable
        Return New RegistrationDAL().GetOBRegistrationProcedure(searchVal)
    End Function
    Public Function GetsettingsofSelectedCounter(ByVal cncode As String, mhcode As String) As DataTable
        Return New RegistrationDAL().GetsettingsofSelectedCounter(cncode, mhcode)

    End Function
    ''' <summary>
    ''' The optional searchVal and BlCode default to empty strings and follow mhcode.
    ''' </summary>
    Public Function GetBillingSerial(ByVal mhcode As String, Optional ByVal searchVal As String = "", Optional ByVal BlCode As String = "") As DataTable
        Return New RegistrationDAL().GetBillingSerial(mhcode, searchVal, BlCode)
    End Function
    Public Function GetPharmacyOutlet(ByVal mhcode As String, Optional ByVal searchVal As String = "") As DataTable
        Return New RegistrationDAL().GetPharmacyOutlet(mhcode, searchVal)
    End Function
    Public Function GetPharmacyCounter(ByVal mhcode As String, Optional ByVal searchVal As String = "") As DataTable
        Return New RegistrationDAL().GetPharmacyCounter(mhcode, searchVal)
    End Function
    Public Function Getpatienttype(Optional ByVal searchVal As String = "") As DataTable
        Return New RegistrationDAL().Getpatienttype(searchVal)
    End Function
    Public Function GetCommonHeadsDescriptions(ByVal oucode As String, Optional ByVal searchVal As String = "") As DataTable
        Return New RegistrationDAL().GetCommonHeadsDescriptions(oucode, searchVal)
    End Function
    Public Function GetOpSurgerySettingsDescriptions(Optional ByVal searchVal As String = "") As DataTable
        Return New RegistrationDAL().GetOpSurgerySettingsDescriptions(searchVal)
    End Function
    Public Function GetNationality(Optional ByVal searchVal As String = "") As DataTable
        Return New RegistrationDAL().GetNationality(searchVal)
    End Function
    Public Function GetScheme(Optional ByVal searchVal As String = "") As DataTable
        Return New RegistrationDAL().GetScheme(searchVal)
    End Function
    Public Function GetBillHeadDetails(Optional ByVal searchVal As String = "", Optional ByVal oucode As String = "") As DataTable
        Return New RegistrationDAL().GetBillHeadDetails(searchVal, oucode)
    End Function
    Public Function Getcustomer(Optional ByVal searchVal As String = "") As DataTable
        Return New RegistrationDAL().Getcustomer(searchVal)
    End Function
    Public Function GetParamData(Optional ByVal searchVal As String = "") As DataTable
        Return New RegistrationDAL().GetParamData("")
    End Function
    Public Function GetParamDataSub(ByVal MhCode As String, ByVal CnCode As String) As DataTable
        Return New RegistrationDAL().GetParamDataSub(MhCode, CnCode)
    End Function
    Public Function GetUserCashClose() As DataTable
        Return New RegistrationDAL().GetUserCashClose()
    End Function
    Public Function GetUserCashCloseMultiHospital(ByVal MhCode As String) As DataTable
        Return New RegistrationDAL().GetUserCashCloseMultiHospital(MhCode)
    End Function
    ''' <summary>
    ''' This method and GenerateParamData take the same OpParamDto and ApplogDto pair but call
    ''' different DAL methods.
    ''' </summary>
    Public Function SaveParamData(ByVal SaveDto As OpParamDto, ByVal _ApplogDTO As ApplogDto) As Boolean
        Return New RegistrationDAL().SaveParamData(SaveDto, _ApplogDTO)
    End Function
    Public Function GenerateParamData(ByVal SaveDto As OpParamDto, ByVal _ApplogDTO As ApplogDto) As Boolean
        Return New RegistrationDAL().GenerateParamData(SaveDto, _ApplogDTO)
    End Function
    Public Function GetProCategories(ByVal Searchval As String) As DataTable
        Return New RegistrationDAL().GetProCategories(Searchval)
    End Function
    Public Function GetStaffCredit(ByVal Searchval As String) As DataTable
        Return New RegistrationDAL().GetStaffCredit(Searchval)
    End Function
    Public Function GetStaffScheme(ByVal Searchval As String) As DataTable
        Return New RegistrationDAL().GetStaffScheme(Searchval)
    End Function
    Public Function GetDoctorDetails(ByVal doCode As String) As DataTable
        Return New RegistrationDAL().GetDoctorDetails(doCode)
    End Function
    ''' <summary>
    ''' Returns an Integer from the data layer for the date, hospital, counter and doctor given.
    ''' </summary>
    Public Function GetDoctorScheduleTimeBased(ByVal do_date As Date, ByVal doc_mhcode As String, ByVal docode As String, ByVal opdccode As String) As Integer
        Return New RegistrationDAL().GetDoctorScheduleTimeBased(do_date, doc_mhcode, docode, opdccode)
    End Function
    Public Function CheckForVisit(vscSlno As String, rpcSlno As String, mode As String) As String
        Return New RegistrationDAL().CheckForVisit(vscSlno, rpcSlno, mode)
    End Function
    ''' <summary>
    ''' vscSlno is taken ByRef and passed on. A serial number that the data layer assigns through a
    ''' ByRef parameter therefore reaches the caller's variable, while the String result is returned
    ''' separately.
    ''' </summary>
    Public Function VisitkeyGeneration(doCode As String, ptNo As String, csCode As String, ByRef vscSlno As String, machine As String) As String
        Return New RegistrationDAL().VisitkeyGeneration(doCode, ptNo, csCode, vscSlno, machine)
    End Function
    Public Function CheckVisitDoctorChange(vscSlno As String, doCode As String) As String
        Return New RegistrationDAL().CheckVisitDoctorChange(vscSlno, doCode)
    End Function
    Public Function GetPendingVisitDetails(ptNo As String) As DataTable
        Return New RegistrationDAL().GetPendingVisitDetails(ptNo)
    End Function
    Public Function GetBirthEntryRegPtno(ipno As String) As String
        Return New RegistrationDAL().GetBirthEntryRegPtno(ipno)
    End Function
    ''' <summary>
    ''' Uses the same blank-id guard as GetPatientById, including for Nothing; the three optional
    ''' filters default to empty strings.
    ''' </summary>
    Public Function GetBirthEntryReg(ByVal PatientId As String, Optional ByVal type As String = "", Optional ByVal IPNO As String = "", Optional ByVal rpcslno As String = "") As DataTable
        If PatientId <> "" Then
            Return New RegistrationDAL().GetBirthEntryReg(PatientId, type, IPNO, rpcslno)
        Else
            Throw New Exception("Patient Id cannot be blank.")
        End If

    End Function
    Public Function GetTPANameOP(Optional ByVal sFilter As String = "") As DataTable
        Return New RegistrationDAL().GetTPANameOP(sFilter)

    End Function
    Public Function Validation_Insurancedetails(inCode As String) As DataTable
        Return New RegistrationDAL().Validation_Insurancedetails(inCode)
    End Function
    Public Function Validation_Doctordetails(doCode As String) As DataTable
        Return New RegistrationDAL().Validation_Doctordetails(doCode)
    End Function
    Public Function Validation_Policydetails(payId As String, inCode As String) As DataTable
        Return New RegistrationDAL().Validation_Policydetails(payId, inCode)
    End Function
    Public Function Validation_Hospitaldetails() As String
        Return New RegistrationDAL().Validation_Hospitaldetails()
    End Function
    ''' <summary>
    ''' nRows defaults to 0.
    ''' </summary>
    Public Function GetTaluk(ByVal filter As String, Optional ByVal nRows As Integer = 0) As DataTable
        Return New RegistrationDAL().GetTaluk(filter, nRows)
    End Function
    Public Function GetInsuranceFromReceipt(ptno As String, mhcode As String, rpcSlno As String) As DataTable
        Return New RegistrationDAL().GetInsuranceFromReceipt(ptno, mhcode, rpcSlno)
    End Function
    Public Function GetDoctorFeeForRenewalFromScheme(scCode As String, doCode As String, mhCode As String) As DataTable
        Return New RegistrationDAL().GetDoctorFeeForRenewalFromScheme(scCode, doCode, mhCode)
    End Function
    ''' <summary>
    ''' Returns a Double from the data layer.
    ''' </summary>
    Public Function RegistrationRenewalFee(ptNo As String, doCode As String, vsdDate As Date, scCode As String, ptCode As String, mhCode As String) As Double
        Return New RegistrationDAL().RegistrationRenewalFee(ptNo, doCode, vsdDate, scCode, ptCode, mhCode)
    End Function
    Public Function FreeVisitBill(mhCode As String) As String
        Return New RegistrationDAL().FreeVisitBill(mhCode)
    End Function
    Public Function FreeVisitConsProcedure(doCode As String, mhCode As String) As String
        Return New RegistrationDAL().FreeVisitConsProcedure(doCode, mhCode)
    End Function
    ''' <summary>
    ''' ValidOnly is forwarded as given; any filtering is done by the data layer.
    ''' </summary>
    Public Function GetInsurances(PatientNo As String, ValidOnly As Boolean) As DataTable
        Return New RegistrationDAL().GetInsurances(PatientNo, ValidOnly)
    End Function
    Public Function GetPriorityTokenStartNo(doCode As String, csCode As String, mhCode As String) As Integer
        Return New RegistrationDAL().GetPriorityTokenStartNo(doCode, csCode, mhCode)
    End Function
    Public Function BookedTokenDetailsForPriority(doCode As String, csCode As String, mhCode As String, dDate As Date) As DataTable
        Return New RegistrationDAL().BookedTokenDetailsForPriority(doCode, csCode, mhCode, dDate)
    End Function
    Public Function Validation_Tpadetails(tpCode As String) As DataTable
        Return New RegistrationDAL().Validation_Tpadetails(tpCode)
    End Function
    Public Function OPCreditLimitDetails(ptNo As String, cuCode As String, mhCode As String) As DataTable
        Return New RegistrationDAL().OPCreditLimitDetails(ptNo, cuCode, mhCode)
    End Function
    Public Function GetBackdayEditing() As DataTable
        Return New RegistrationDAL().GetBackdayEditing()
    End Function
    Public Function GetAppointmentDetails(bkSlno As Integer) As DataTable
        Return New RegistrationDAL().GetAppointmentDetails(bkSlno)
    End Function
    Public Function GetNationalityDetailsForEIDA(sNation As String) As DataTable
        Return New RegistrationDAL().GetNationalityDetailsForEIDA(sNation)
    End Function
    Public Function GetMlcType(filter As String) As DataTable
        ' VB names are case-insensitive, so GetMlctype here is the same DAL member as GetMlcType.
        Return New RegistrationDAL().GetMlctype(filter)
    End Function
    Public Function GetRelations(ByVal filter As String, saCode As String) As DataTable
        Return New RegistrationDAL().GetRelations(filter, saCode)
    End Function

    ''' <summary>
    ''' sMode defaults to an empty string and nRows to 0, as in GetRegionAgainstPin.
    ''' </summary>
    Public Function GetRegionDetails(filter As String, Optional ByVal sMode As String = "", Optional ByVal nRows As Integer = 0) As DataTable
        Return New RegistrationDAL().GetRegionDetails(filter, sMode, nRows)
    End Function
    Public Function GetDistrict(filter As String, Optional ByVal nRows As Integer = 0) As DataTable
        Return New RegistrationDAL().GetDistrict(filter, nRows)
    End Function
    Public Function GetOccupation(Optional ByVal filter As String = "") As DataTable
        Return New RegistrationDAL().GetOccupation(filter)
    End Function
    Public Function GetBloodGroup(Optional ByVal filter As String = "") As DataTable
        Return New RegistrationDAL().GetBloodGroup(filter)
    End Function
    Public Function GetAgent(Optional ByVal filter As String = "") As DataTable
        Return New RegistrationDAL().GetAgent(filter)
    End Function
    Public Function GetPatientEmployeeDetails(ptNo As String) As DataTable
        Return New RegistrationDAL().GetPatientEmployeeDetails(ptNo)
    End Function
    Public Function GetMandatoryFieldList(screen As String) As DataTable
        Return New RegistrationDAL().GetMandatoryFieldList(screen)
    End Function
    Public Function GetHmsPath() As String
        Return New RegistrationDAL().GetHmsPath()
    End Function
    Public Function GetprocedureTaxDetails() As DataTable
        Return New RegistrationDAL().GetprocedureTaxDetails()
    End Function
    Public Function GetSessionForAppointment(time As String, Optional ByVal csCode As String = "") As DataTable
        Return New RegistrationDAL().GetSessionForAppointment(time, csCode)
    End Function
    Public Function GetSerialNo(do_date As Date, doc_mhcode As String, opdccode As String, docode As String) As Integer
        Return New RegistrationDAL().GetSerialNo(do_date, doc_mhcode, opdccode, docode)
    End Function
    ''' <summary>
    ''' Returns the data layer's Boolean for the visit, patient, insurance serial and scheme given.
    ''' </summary>
    Public Function CheckVisitForSeparateBill(VscSlno As String, Pt_no As String, insSlno As String, ScCode As String) As Boolean
        Return New RegistrationDAL().CheckVisitForSeparateBill(VscSlno, Pt_no, insSlno, ScCode)
    End Function
    Public Function GetPANCardDetails(PatientNo As String) As String
        Return New RegistrationDAL().GetPANCardDetails(PatientNo)
    End Function
    ''' <summary>
    ''' SearchDate defaults to Nothing, which for a Date means DateTime.MinValue, so an omitted date
    ''' reaches the data layer as that value rather than as null.
    ''' </summary>
    Public Function GetKIOSKRegPatients(Optional ByVal PatientNo As String = "", Optional ByVal SearchDate As Date = Nothing, Optional ByVal RegNo As String = "") As DataTable
        Return New RegistrationDAL().GetKIOSKRegPatients(PatientNo, SearchDate, RegNo)
    End Function
    ''' <summary>
    ''' Returns the KIOSkRegistrationDTO handed back by the data layer rather than a Boolean, so
    ''' callers read the outcome from the returned object.
    ''' </summary>
    Public Function SaveKioskRegistartion(ByVal KIOSKRegDTO As KIOSkRegistrationDTO) As KIOSkRegistrationDTO
        Dim bllreg As RegistrationDAL = New RegistrationDAL
        Return bllreg.SaveKioskRegistration(KIOSKRegDTO)
    End Function
    Public Function GetKRPatientNo() As Integer
        Return New RegistrationDAL().GetKRPatientNo()
    End Function
    ''' <summary>
    ''' PrNo is an Integer; the String that comes back is produced by the data layer.
    ''' </summary>
    Public Function GetKioskRegPatientNumber(ByVal PrNo As Integer) As String
        Return New RegistrationDAL().GetKioskRegPatientNumber(PrNo)
    End Function
    ''' <summary>
    ''' Uses RegistrationDAL, unlike SavePatientRegistration's PatientDAL, and does not run
    ''' ValidateDto on the DTO.
    ''' </summary>
    Public Function SavePatientAttachments(ByVal _patientDto As PatientDto) As Boolean
        Dim _RegistrationDAL As RegistrationDAL = New RegistrationDAL()
        Return _RegistrationDAL.SavePatientAttachments(_patientDto)
    End Function
    Public Function GetDischargeDetails(ptNo As String) As DataTable
        Return New RegistrationDAL().GetDischargeDetails(ptNo)
    End Function
    Public Function GetRegOrRenewalFromScheme(scCode As String, pdCode As String, mhCode As String) As DataTable
        Return New RegistrationDAL().GetRegOrRenewalFromScheme(scCode, pdCode, mhCode)
    End Function
    ''' <summary>
    ''' Returns a Double from the data layer; Type is forwarded as plain text.
    ''' </summary>
    Public Function CheckFeeFromOnineAppointment(mhcode As String, bk_slno As String, Type As String) As Double
        Return New RegistrationDAL().CheckFeeFromOnineAppointment(mhcode, bk_slno, Type)
    End Function
    Public Function GetApproximateTimeOfToken(PtNo As String, VscSlno As String) As String
        Return New RegistrationDAL().GetApproximateTimeOfToken(PtNo, VscSlno)
    End Function
    ''' <summary>
    ''' Saves a visit together with a list of VisitDto without the receipt reconciliation that
    ''' SaveRevisit performs; the list is forwarded as is.
    ''' </summary>
    Public Function SaveRevisitList(ByVal _visitDto As VisitDto, ByVal _ListVisitBilling As List(Of VisitDto)) As Boolean
        Return New RegistrationDAL().SaveRevisitList(_visitDto, _ListVisitBilling)
    End Function
    Public Function GetDoctors(Optional ByVal sFilterConditions As String = "") As DataTable
        Return New RegistrationDAL().GetDoctors(sFilterConditions)
    End Function
    Public Function GetMlcTy(Optional ByVal filter As String = "") As DataTable
        ' Calls GetMlcty, which differs from GetMlcType above only by case; both take a filter,
        ' but this one makes it optional.
        Return New RegistrationDAL().GetMlcty(filter)
    End Function
    Public Function GetMLCNo() As String
        Return New RegistrationDAL().GetMLCNo()
    End Function
    ''' <summary>
    ''' Mode is plain text, and the Boolean result comes straight from the data layer.
    ''' </summary>
    Public Function SaveMlcEntry(ByVal _MLCEntryDto As MLCEntryDto, Mode As String) As Boolean
        Return New RegistrationDAL().SaveMlcEntry(_MLCEntryDto, Mode)
    End Function
    Public Function MLCSearch(_Filter As String) As DataTable
        Return New RegistrationDAL().MLCSearch(_Filter)
    End Function
    Public Function MLCDetails(_Filter As String) As DataTable
        Return New RegistrationDAL().MLCDetails(_Filter)
    End Function
    ''' <summary>
    ''' Returns an Integer for the date and patient given.
    ''' </summary>
    Public Function CheckVisitcountForPatient(dVisit As Date, ptNo As String) As Integer
        Return New RegistrationDAL().CheckVisitcountForPatient(dVisit, ptNo)
    End Function
    Public Function CreatePatientAPI(ByVal _patientDto As PatientDto) As String
        Return New RegistrationDAL().CreatePatientAPI(_patientDto)
    End Function
    ''' <summary>
    ''' sProvider and sPatientID default to empty strings; dob is a Date.
    ''' </summary>
    Public Function CheckDuplicatePatientAPI(dob As Date, mobileNo As String, Optional ByVal sProvider As String = "", Optional ByVal sPatientID As String = "") As DataTable
        Return New RegistrationDAL().CheckDuplicatePatientAPI(dob, mobileNo, sProvider, sPatientID)
    End Function
    Public Function CheckDeptwiseInsMaxLimitVisit(sPatientID As String, sInsSlno As String, sDpCode As String) As DataTable
        Return New RegistrationDAL().CheckDeptwiseInsMaxLimitVisit(sPatientID, sInsSlno, sDpCode)
    End Function
    Public Function GetInsurancePaymentType(sPatientID As String, ByVal sInsSlno As String) As DataTable
        Return New RegistrationDAL().GetInsurancePaymentType(sPatientID, sInsSlno)
    End Function
    Public Function GetPaymentModewiseAmount(rpcSlno As String) As DataTable
        Return New RegistrationDAL().GetPaymentModewiseAmount(rpcSlno)
    End Function
    ''' <summary>
    ''' Overload of GetPatientDuplication that takes one optional filter; a call with no arguments
    ''' resolves here.
    ''' </summary>
    Public Function GetPatientDuplication(Optional ByVal sfilter As String = "") As DataTable
        Return New RegistrationDAL().GetPatientDuplication(sfilter)
    End Function


    Public Function GetPatientPassportNumDuplication(Optional ByVal sfilter As String = "") As DataTable
        Return New RegistrationDAL().GetPatientPassportNumDuplication(sfilter)
    End Function
    ''' <summary>
    ''' Like SaveERPatient, it has no As clause and so returns Object; bmcslno defaults to an empty
    ''' string.
    ''' </summary>
    Public Function UpdateERPatient(ByVal _patientDto As PatientDto, ByVal _patienteditDto As patienteditlog, Optional ByVal bmcslno As String = "")
        Return New RegistrationDAL().UpdateERPatient(_patientDto, _patienteditDto, bmcslno)
    End Function
    Public Function GetLanguage() As DataTable
        Return New RegistrationDAL().GetLanguage()
    End Function
    Public Function GetInvoiceDetails(BillType As String, dFromDate As Date, dTodate As Date) As DataTable
        Return New RegistrationDAL().GetInvoiceDetails(BillType, dFromDate, dTodate)
    End Function
    Public Function ValidPatientScheme(ptNo As String, mhCode As String, scCode As String) As Integer
        Return New RegistrationDAL().ValidPatientScheme(ptNo, mhCode, scCode)
    End Function
    Public Function CheckAdvanceAmtPatient(ByVal Pt_No As String, ByVal mhcode As String, sModule As String) As String
        Return New RegistrationDAL().CheckAdvanceAmtPatient(Pt_No, mhcode, sModule)
    End Function
    ''' <summary>
    ''' CInt converts whatever the data layer returns into an Integer. A fractional number rounds to
    ''' the nearest even integer (2.5 gives 2, 3.5 gives 4), and a value that is non-numeric or
    ''' outside the Integer range throws.
    ''' </summary>
    Public Function UpdateRecordPrint(ptno As String) As Integer
        Return CInt(New RegistrationDAL().UpdateRecordPrint(ptno))
    End Function
    Public Function GetSchemeOpDocRenewDays(docode As String, schemecode As String) As Integer
        Return New RegistrationDAL().GetSchemeOpDocRenewDays(docode, schemecode)
    End Function
    ''' <summary>
    ''' sMode defaults to an empty string and nRows to 0; both are forwarded along with sWord and
    ''' pin.
    ''' </summary>
    Public Function GetRegionAgainstPin(sWord As String, pin As String, Optional ByVal sMode As String = "", Optional ByVal nRows As Integer = 0) As DataTable
        Return New RegistrationDAL().GetRegionAgainstPin(sWord, pin, sMode, nRows)
    End Function
End Class
