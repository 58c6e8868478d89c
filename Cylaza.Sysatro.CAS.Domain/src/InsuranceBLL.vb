' Puts a business-layer facade over SQLDataLayer.InsuranceDAL for insurance policies,
' pre-requests, procedure and surgery approvals, claim checklists and batches, receipts, credit
' limits, bill settlement, rejection reports and a few lookup lists. Every public method creates
' its own InsuranceDAL inside its body, passes the caller's arguments along in the same order, and
' returns whatever that call yields. Because the class holds no fields, no state is shared between
' calls, and nothing here enforces an order in which the methods must be used. A few methods
' depart from plain forwarding: three wrap the call in Try/Catch, two fix an argument value
' themselves, and one calls LabResultDAL instead of InsuranceDAL.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer


''' <summary>
''' Has no fields and only a parameterless constructor, so one instance behaves exactly like
''' another. A caller can create one per request or keep one around with the same results, because
''' each method opens its own data-layer object and discards it when it returns.
''' </summary>
Public Class InsuranceBLL

#Region "Constuctor"

    ''' <summary>
    ''' Empty on purpose in effect: nothing has to be set up before calling a method, and no
    ''' data-layer object exists until a method runs.
    ''' </summary>
    Public Sub New()
    End Sub

#End Region

    '*****************************************************************
    Public Function GetResubmissionCount(ByVal slno As String) As DataTable
        ' A fresh InsuranceDAL per call means no data-layer object is reused across calls from
        ' this class; the local goes out of scope when the method returns.
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        ' slno goes through as a string with no trimming, parsing or empty check here, so an empty
        ' or Nothing value reaches the data layer exactly as given.
        Return _Instance.GetResubmissionCount(slno)

    End Function

    ''' <summary>
    ''' ValidOnly is forwarded unchanged; any narrowing of the rows it causes happens inside
    ''' InsuranceDAL.GetInsurances, not in this layer.
    ''' </summary>
    Public Function GetInsurances(ByVal PatientNo As String, ByVal ValidOnly As Boolean) As DataTable

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetInsurances(PatientNo, ValidOnly)

    End Function

    ''' <summary>
    ''' Returns a typed InsuranceDto instead of a DataTable. Whatever object the data layer builds
    ''' for the serial number, Nothing included if it returns that, reaches the caller untouched.
    ''' </summary>
    Public Function GetInsurancesByInsSlNo(ByVal InsuranceSerialNo As String) As InsuranceDto
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetInsurancesByInsSlNo(InsuranceSerialNo)

    End Function

    ''' <summary>
    ''' name is sent verbatim, so any matching rule, partial or exact, belongs to
    ''' InsuranceDAL.GetInsurancebyname.
    ''' </summary>
    Public Function GetInsurancebyname(ByVal name As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetInsurancebyname(name)
    End Function
    ''' <summary>
    ''' Calling GetInsurance() with no argument forwards the empty-string default as the filter;
    ''' what an empty filter selects is left to the data layer.
    ''' </summary>
    Public Function GetInsurance(Optional ByVal sFilterConditions As String = "") As DataTable

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetInsurance(sFilterConditions)

    End Function

    ''' <summary>
    ''' Both keys default to empty strings, so a caller may supply only PatientNo, only InsSlno by
    ''' name, or neither; each combination reaches the DAL with the two positions unchanged.
    ''' </summary>
    Public Function GetPolicyDetails(Optional ByVal PatientNo As String = "", Optional ByVal InsSlno As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetPolicyDetails(PatientNo, InsSlno)

    End Function
    ''' <summary>
    ''' Same parameter shape and defaults as GetPolicyDetails but routed to
    ''' InsuranceDAL.LoadInsuranceDetails, so the two can return different tables for identical
    ''' arguments.
    ''' </summary>
    Public Function LoadInsuranceDetails(Optional ByVal PatientNo As String = "", Optional ByVal InsSlno As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.LoadInsuranceDetails(PatientNo, InsSlno)

    End Function
    ''' <summary>
    ''' Sixteen optional filters arrive here. The DAL call below is positional, so adding, removing
    ''' or reordering a parameter in this signature must be mirrored exactly in the argument list,
    ''' or values silently land in the wrong slots.
    ''' </summary>
    Public Function GetPendingClaimsReSubmission(Optional ByVal HoCode As String = "", Optional ByVal TPA As String = "", _
                                            Optional ByVal Insurance As String = "", Optional ByVal BillFrom As Date = Nothing, _
                                            Optional ByVal Billto As Date = Nothing, Optional ByVal PatientID As String = "", _
                                            Optional ByVal PatientName As String = "", Optional ByVal BillNo As String = "", _
                                            Optional ByVal OP As Boolean = False, Optional ByVal IP As Boolean = False, _
                                            Optional ByVal Pharmacy As Boolean = False, _
                                            Optional ByVal Billing As Boolean = False, _
                                            Optional ByVal searchMode As String = "PC", Optional ByVal SerialNo As String = "", _
                                            Optional ByVal BatchNo As String = "", Optional ByVal CustomerCode As String = "") As DataTable

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        ' BillFrom and Billto default to Nothing, which for a Date is Date.MinValue rather than a
        ' null reference; that value is what the data layer sees when the caller leaves the range
        ' open. searchMode defaults to "PC".
        Return _Instance.GetPendingClaimsReSubmission(HoCode, TPA, Insurance, BillFrom, Billto, PatientID, PatientName, BillNo, OP, IP, Pharmacy, Billing, searchMode, SerialNo, BatchNo, CustomerCode)


    End Function
    ''' <summary>
    ''' Takes the same sixteen filters as GetPendingClaimsReSubmission plus sClaimNo, seventeen in
    ''' all, forwarded positionally to InsuranceDAL.GetPendingClaims.
    ''' </summary>
    Public Function GetPendingClaims(Optional ByVal HoCode As String = "", Optional ByVal TPA As String = "", _
                                           Optional ByVal Insurance As String = "", Optional ByVal BillFrom As Date = Nothing, _
                                           Optional ByVal Billto As Date = Nothing, Optional ByVal PatientID As String = "", _
                                           Optional ByVal PatientName As String = "", Optional ByVal BillNo As String = "", _
                                           Optional ByVal OP As Boolean = False, Optional ByVal IP As Boolean = False, _
                                           Optional ByVal Pharmacy As Boolean = False, _
                                           Optional ByVal Billing As Boolean = False, _
                                           Optional ByVal searchMode As String = "PC", Optional ByVal SerialNo As String = "", _
                                           Optional ByVal BatchNo As String = "", Optional ByVal CustomerCode As String = "", Optional ByVal sClaimNo As String = "") As DataTable

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        ' OP, IP, Pharmacy and Billing all default to False; a call that sets none of them
        ' forwards four False values, and how that combination is read is decided by the data
        ' layer.
        Return _Instance.GetPendingClaims(HoCode, TPA, Insurance, BillFrom, Billto, PatientID, PatientName, BillNo, OP, IP, Pharmacy, Billing, searchMode, SerialNo, BatchNo, CustomerCode, sClaimNo)


    End Function

    ''' <summary>
    ''' Swaps the TPA and Insurance filters for cust_code while still taking CustomerCode at the
    ''' end, so two customer strings travel to the DAL in the second and last positions.
    ''' </summary>
    Public Function GetCust_PendingClaims(Optional ByVal HoCode As String = "", Optional ByVal cust_code As String = "", _
                                             Optional ByVal BillFrom As Date = Nothing, _
                                             Optional ByVal Billto As Date = Nothing, Optional ByVal PatientID As String = "", _
                                             Optional ByVal PatientName As String = "", Optional ByVal BillNo As String = "", _
                                             Optional ByVal OP As Boolean = False, Optional ByVal IP As Boolean = False, _
                                             Optional ByVal Pharmacy As Boolean = False, _
                                             Optional ByVal Billing As Boolean = False, _
                                             Optional ByVal searchMode As String = "PC", Optional ByVal SerialNo As String = "", _
                                             Optional ByVal BatchNo As String = "", Optional ByVal CustomerCode As String = "") As DataTable

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        ' Fifteen arguments are forwarded. cust_code and CustomerCode are both strings, so
        ' exchanging them in this list would still compile and would pass each value into the
        ' other's slot.
        Return _Instance.GetCust_PendingClaims(HoCode, cust_code, BillFrom, Billto, PatientID, PatientName, BillNo, OP, IP, Pharmacy, Billing, searchMode, SerialNo, BatchNo, CustomerCode)


    End Function

    ''' <summary>
    ''' Signature identical to GetCust_PendingClaims, defaults included; only the target DAL method
    ''' differs, so the same set of filter values can be passed to either.
    ''' </summary>
    Public Function GetCust_PendingClaimsReSubmission(Optional ByVal HoCode As String = "", Optional ByVal cust_code As String = "", _
                                             Optional ByVal BillFrom As Date = Nothing, _
                                             Optional ByVal Billto As Date = Nothing, Optional ByVal PatientID As String = "", _
                                             Optional ByVal PatientName As String = "", Optional ByVal BillNo As String = "", _
                                             Optional ByVal OP As Boolean = False, Optional ByVal IP As Boolean = False, _
                                             Optional ByVal Pharmacy As Boolean = False, _
                                             Optional ByVal Billing As Boolean = False, _
                                             Optional ByVal searchMode As String = "PC", Optional ByVal SerialNo As String = "", _
                                             Optional ByVal BatchNo As String = "", Optional ByVal CustomerCode As String = "") As DataTable

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        ' Forwards the fifteen values in declaration order to
        ' InsuranceDAL.GetCust_PendingClaimsReSubmission.
        Return _Instance.GetCust_PendingClaimsReSubmission(HoCode, cust_code, BillFrom, Billto, PatientID, PatientName, BillNo, OP, IP, Pharmacy, Billing, searchMode, SerialNo, BatchNo, CustomerCode)

    End Function


    ''' <summary>
    ''' Drops TPA and Insurance entirely but keeps CustomerCode and sClaimNo, giving fifteen
    ''' parameters that go in order to InsuranceDAL.GetPendingBills.
    ''' </summary>
    Public Function GetPendingBills(Optional ByVal HoCode As String = "", Optional ByVal BillFrom As Date = Nothing, _
                                        Optional ByVal Billto As Date = Nothing, Optional ByVal PatientID As String = "", _
                                        Optional ByVal PatientName As String = "", Optional ByVal BillNo As String = "", _
                                        Optional ByVal OP As Boolean = False, Optional ByVal IP As Boolean = False, _
                                        Optional ByVal Pharmacy As Boolean = False, _
                                        Optional ByVal Billing As Boolean = False, _
                                        Optional ByVal searchMode As String = "PC", Optional ByVal SerialNo As String = "", _
                                        Optional ByVal BatchNo As String = "", Optional ByVal CustomerCode As String = "", _
                                        Optional ByVal sClaimNo As String = "") As DataTable

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        ' As in the other pending-bill searches, any Date left out is Date.MinValue by the time it
        ' reaches the data layer.
        Return _Instance.GetPendingBills(HoCode, BillFrom, Billto, PatientID, PatientName, BillNo, OP, IP, Pharmacy, Billing, searchMode, SerialNo, BatchNo, CustomerCode, sClaimNo)

    End Function

    ''' <summary>
    ''' BillType and SerialNo are required; sortorder defaults to an empty string and SelType to
    ''' "Y", and all four reach the DAL unchanged.
    ''' </summary>
    Public Function GetCheckList(ByVal BillType As String, ByVal SerialNo As String, Optional ByVal sortorder As String = "", Optional ByVal SelType As String = "Y") As DataTable

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetCheckList(BillType, SerialNo, sortorder, SelType)

    End Function

    ''' <summary>
    ''' Same as GetCheckList with a required checkno inserted third, so callers passing sortorder or
    ''' SelType by position must shift them one place to the right.
    ''' </summary>
    Public Function GetCheckListResubmission(ByVal BillType As String, ByVal SerialNo As String, ByVal checkno As String, Optional ByVal sortorder As String = "", Optional ByVal SelType As String = "Y") As DataTable

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetCheckListResubmission(BillType, SerialNo, checkno, sortorder, SelType)

    End Function
    ''' <summary>
    ''' Six strings are required and qseq is optional; when it is omitted an empty string is sent as
    ''' the seventh argument. The Boolean comes straight from InsuranceDAL.SaveFilePath.
    ''' </summary>
    Public Function SaveFilePath(ByVal Slno As String, ByVal Type As String, ByVal Billtype As String, ByVal Patslno As String, ByVal Flag As String, ByVal Flagtype As String, Optional ByVal qseq As String = "") As Boolean
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.SaveFilePath(Slno, Type, Billtype, Patslno, Flag, Flagtype, qseq)

    End Function
    ''' <summary>
    ''' The OpCreditDTO is optional with a Nothing default, so a plain receipt call forwards a null
    ''' credit object. The CollectionDTO returned is whatever the DAL hands back; nothing here
    ''' alters it.
    ''' </summary>
    Public Function InsertReceiptMaster(ByVal _CollcetionDto As CollectionDTO, Optional ByVal _OPCreditDTO As OpCreditDTO = Nothing) As CollectionDTO

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.InsertReceiptMaster(_CollcetionDto, _OPCreditDTO)
    End Function
    ''' <summary>
    ''' The DTO is the only parameter yet still Optional with a Nothing default, so
    ''' InsertCreditLimit() with no argument sends Nothing to the data layer.
    ''' </summary>
    Public Function InsertCreditLimit(Optional ByVal _OPCreditDTO As OpCreditDTO = Nothing) As OpCreditDTO

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.InsertCreditLimit(_OPCreditDTO)
    End Function
    ''' <summary>
    ''' Both keys are required strings and are forwarded as given; the Boolean result is the DAL's
    ''' own.
    ''' </summary>
    Public Function DeleteCreditLimit(ByVal PatientNo As String, ByVal CustomerCode As String) As Boolean
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.DeleteCreditLimit(PatientNo, CustomerCode)

    End Function
    ''' <summary>
    ''' Defaults to Nothing rather than the empty string used by most optional strings in this
    ''' class, so an omitted patientNo reaches the DAL as a null reference.
    ''' </summary>
    Public Function GetCreditLimitData(Optional ByVal patientNo As String = Nothing) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetCreditLimitData(patientNo)

    End Function
    ''' <summary>
    ''' Returns a String from the DAL rather than a Boolean; its content is whatever
    ''' InsuranceDAL.RefundReceiptMaster produces for the collection.
    ''' </summary>
    Public Function RefundReceiptMaster(ByVal _CollcetionDto As CollectionDTO) As String
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.RefundReceiptMaster(_CollcetionDto)
    End Function

    ''' <summary>
    ''' Any exception from the insert is caught and replaced by a new System.Exception built from
    ''' the message text alone, with no inner exception. A caller therefore cannot catch the data
    ''' layer's specific exception type here; it must catch Exception.
    ''' </summary>
    Public Function InsertCheckedBillInfo(ByVal _InsuranceCheckBillDto As InsuranceCheckBillDto, ByVal EditStatusCode As String) As Boolean
        Try
            Dim _Instance As New SQLDataLayer.InsuranceDAL
            ' EditStatusCode travels beside the DTO unchanged; when no exception occurs the
            ' Boolean from the DAL is returned directly.
            Return _Instance.InsertCheckedBillInfo(_InsuranceCheckBillDto, EditStatusCode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Same catch-and-rethrow shape as InsertCheckedBillInfo, with an extra checkno argument and a
    ''' String result instead of a Boolean.
    ''' </summary>
    Public Function InsertCheckedBillInfoReSubmission(ByVal _InsuranceCheckBillDto As InsuranceCheckBillDto, ByVal EditStatusCode As String, ByVal checkno As String) As String
        Try
            Dim _Instance As New SQLDataLayer.InsuranceDAL
            ' checkno goes third, after the DTO and EditStatusCode, matching the DAL's parameter
            ' order.
            Return _Instance.InsertCheckedBillInfoReSubmission(_InsuranceCheckBillDto, EditStatusCode, checkno)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Both dates are required here, unlike the many optional-date methods, so no Date.MinValue
    ''' default can reach the DAL through this path.
    ''' </summary>
    Public Function GetReimbursmentRequests(ByVal fromDate As Date, ByVal todate As Date) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetReimbursmentRequests(fromDate, todate)
    End Function

    ''' <summary>
    ''' Declares no return type, so the result is typed Object and callers must cast it to use it.
    ''' The three numbered variants below share this shape, each calling its own DAL method with the
    ''' same date pair.
    ''' </summary>
    Public Function GetReimbursementStatus(ByVal fdte As Date, ByVal tdte As Date)
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetReimbursementStatus(fdte, tdte)
    End Function
    ''' <summary>
    ''' Same fdte and tdte pair, sent to InsuranceDAL.GetReimbursementStatus1; result typed Object.
    ''' </summary>
    Public Function GetReimbursementStatus1(ByVal fdte As Date, ByVal tdte As Date)
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetReimbursementStatus1(fdte, tdte)
    End Function
    ''' <summary>
    ''' Sends the pair to GetReimbursementStatus2; nothing in this class combines or compares the
    ''' numbered variants.
    ''' </summary>
    Public Function GetReimbursementStatus2(ByVal fdte As Date, ByVal tdte As Date)
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetReimbursementStatus2(fdte, tdte)
    End Function
    ''' <summary>
    ''' Sends the pair to GetReimbursementStatus3; which variant to call is entirely the caller's
    ''' choice.
    ''' </summary>
    Public Function GetReimbursementStatus3(ByVal fdte As Date, ByVal tdte As Date)
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetReimbursementStatus3(fdte, tdte)
    End Function

    ''' <summary>
    ''' The third Try/Catch wrapper in the class. On success the Integer count from the DAL comes
    ''' back; on failure only the message survives, in a new Exception.
    ''' </summary>
    Public Function GetItemsExistsCount(ByVal ModuleName As String, ByVal ModuleSerial As String, ByVal ItemCode As String, ByVal ItemCheckedStatus As String) As Integer

        Try
            Dim _Instance As New SQLDataLayer.InsuranceDAL
            Return _Instance.GetItemsExistsCount(ModuleName, ModuleSerial, ItemCode, ItemCheckedStatus)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' AssessmentCode defaults to an empty string and is forwarded as such.
    ''' </summary>
    Public Function GetAssessmentDetails(Optional ByVal AssessmentCode As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetAssessmentDetails(AssessmentCode)
    End Function
    ''' <summary>
    ''' Takes no arguments, so the value depends only on the data layer. No caching happens here, so
    ''' every call reaches InsuranceDAL again.
    ''' </summary>
    Public Function GetHospitalHOC() As String
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetHospitalHOC()
    End Function

    ''' <summary>
    ''' The optional filter string is forwarded verbatim to InsuranceDAL.GetTPA.
    ''' </summary>
    Public Function GetTPA(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetTPA(sFilterConditions)

    End Function
    ''' <summary>
    ''' Same one-filter shape as GetTPA, routed to GetRejCat.
    ''' </summary>
    Public Function GetRejCat(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetRejCat(sFilterConditions)

    End Function

    ''' <summary>
    ''' TpaCode is required; sFilterConditions, Topup and Incode default to empty strings and are
    ''' forwarded in that order.
    ''' </summary>
    Public Function GetInsuranceList(ByVal TpaCode As String, Optional ByVal sFilterConditions As String = "", Optional ByVal Topup As String = "", Optional ByVal Incode As String = "") As DataTable

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetInsuranceList(TpaCode, sFilterConditions, Topup, Incode)

    End Function

    ''' <summary>
    ''' Parameterless lookup; the table comes straight from InsuranceDAL.GetBanks.
    ''' </summary>
    Public Function GetBanks() As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetBanks()
    End Function
    ''' <summary>
    ''' Same lookup as GetBanks but passes MHCode to a separate DAL method.
    ''' </summary>
    Public Function GetBanksByMH_CODE(ByVal MHCode As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetBanksByMH_CODE(MHCode)
    End Function
    ''' <summary>
    ''' Parameterless; returns a DataTable.
    ''' </summary>
    Public Function Getbankpayment() As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.Getbankpayment()
    End Function
    ''' <summary>
    ''' Returns a String, unlike Getbankpayment's DataTable, from its own DAL method.
    ''' </summary>
    Public Function GetbankpaymentCredit_DD() As String
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetbankpaymentCredit_DD()
    End Function
    ''' <summary>
    ''' Parameterless lookup returning the DAL's table.
    ''' </summary>
    Public Function GetSwipemachines() As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetSwipemachines()
    End Function

    ''' <summary>
    ''' Optional filter forwarded verbatim; LoadDiscountAuthority below has the same shape.
    ''' </summary>
    Public Function LoadDiscountCategory(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.LoadDiscountCategory(sFilterConditions)

    End Function

    ''' <summary>
    ''' Forwards its optional filter to InsuranceDAL.LoadDiscountAuthority.
    ''' </summary>
    Public Function LoadDiscountAuthority(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.LoadDiscountAuthority(sFilterConditions)

    End Function
    ''' <summary>
    ''' Returns a String from the data layer; this class does no formatting of it.
    ''' </summary>
    Public Function GetFinantialYear() As String
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetFinantialYear()

    End Function

    ''' <summary>
    ''' Three optional strings default to empty and keep the order sFilterConditions, HoCode,
    ''' CustType through to the DAL.
    ''' </summary>
    Public Function GetCustomer(Optional ByVal sFilterConditions As String = "", Optional ByVal HoCode As String = "", Optional ByVal CustType As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetCustomer(sFilterConditions, HoCode, CustType)

    End Function
    ''' <summary>
    ''' Same three parameters and defaults as GetCustomer; only the target DAL method differs.
    ''' </summary>
    Public Function Getcorperate_Customer(Optional ByVal sFilterConditions As String = "", Optional ByVal HoCode As String = "", Optional ByVal CustType As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.Getcorperate_Customer(sFilterConditions, HoCode, CustType)

    End Function
    ''' <summary>
    ''' Returns the receipt number string produced by InsuranceDAL.GenerateReceiptNo. This class
    ''' neither reserves nor checks it, so any uniqueness rests with the data layer.
    ''' </summary>
    Public Function GenerateReceiptNo(ByVal _dto As DTO) As String

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GenerateReceiptNo(_dto)
    End Function

    ''' <summary>
    ''' Amnt is a String, not a number, so no parsing or range check happens before the DAL.
    ''' ins_slno is the only optional parameter and defaults to empty.
    ''' </summary>
    Public Function SaveIPCreditLimit(ByVal ipno As String, ByVal cu_code As String, ByVal Amnt As String, ByVal in_code As String, ByVal ho_code As String, ByVal _insuranceDto As InsurancePreRequestMasterDto, ByVal Flag As String, Optional ByVal ins_slno As String = "") As Boolean
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        ' Eight values are forwarded in declaration order, the pre-request DTO and Flag sitting
        ' between the codes and ins_slno.
        Return _Instance.SaveIPCreditLimit(ipno, cu_code, Amnt, in_code, ho_code, _insuranceDto, Flag, ins_slno)

    End Function
    ''' <summary>
    ''' Passes only the DTO; the Boolean outcome is the DAL's.
    ''' </summary>
    Public Function SaveInsurencePreRequest(ByVal _insuranceDto As InsurancePreRequestMasterDto) As Boolean

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.SaveInsurencePreRequest(_insuranceDto)
    End Function
    ''' <summary>
    ''' Flag is required; ho_code, PreReqSlNo, ins_slno and ip_no default to empty strings, so a
    ''' caller can name just the ones it needs.
    ''' </summary>
    Public Function updateSeperateInsuranceFile(ByVal _insuranceDto As InsurancePreRequestMasterDto, ByVal Flag As String, Optional ByVal ho_code As String = "", Optional ByVal PreReqSlNo As String = "", Optional ByVal ins_slno As String = "", Optional ByVal ip_no As String = "") As Boolean

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.updateSeperateInsuranceFile(_insuranceDto, Flag, ho_code, PreReqSlNo, ins_slno, ip_no)
    End Function

    ''' <summary>
    ''' sIpNo is optional and defaults to empty; Flag is required and goes second.
    ''' </summary>
    Public Function UpdateInsurencePreRequest(ByVal _insuranceDto As InsurancePreRequestMasterDto, ByVal Flag As String, Optional ByVal sIpNo As String = "") As Boolean

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.UpdateInsurencePreRequest(_insuranceDto, Flag, sIpNo)
    End Function
    ''' <summary>
    ''' ApprAmnt is passed as a String, like Amnt in SaveIPCreditLimit, so its numeric form is
    ''' interpreted by the DAL.
    ''' </summary>
    Public Function UpdateIPcreditLimit(ByVal ip_no As String, ByVal cu_code As String, ByVal ApprAmnt As String, ByVal _insuranceDto As InsurancePreRequestMasterDto, ByVal Flag As String, Optional ByVal ins_slno As String = "") As Boolean

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.UpdateIPcreditLimit(ip_no, cu_code, ApprAmnt, _insuranceDto, Flag, ins_slno)
    End Function
    ''' <summary>
    ''' Same shape as UpdateOPPatInsurance below, differing only in the DAL method called.
    ''' </summary>
    Public Function UpdateIPPatInsurance(ByVal amnt As String, ByVal _insuranceDto As InsurancePreRequestMasterDto, ByVal Flag As String, Optional ByVal ins_slno As String = "") As Boolean

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.UpdateIPPatInsurance(amnt, _insuranceDto, Flag, ins_slno)
    End Function
    ''' <summary>
    ''' amnt, DTO, Flag and optional ins_slno go through in order to
    ''' InsuranceDAL.UpdateOPPatInsurance.
    ''' </summary>
    Public Function UpdateOPPatInsurance(ByVal amnt As String, ByVal _insuranceDto As InsurancePreRequestMasterDto, ByVal Flag As String, Optional ByVal ins_slno As String = "") As Boolean

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.UpdateOPPatInsurance(amnt, _insuranceDto, Flag, ins_slno)
    End Function
    ''' <summary>
    ''' Status is required and sFilter optional; both dates are required, so the range is always
    ''' explicit.
    ''' </summary>
    Public Function GetInsurancePreRequestList(ByVal dFromDate As Date, ByVal dToDate As Date, ByVal Status As String, Optional ByVal sFilter As String = "") As DataTable

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetInsurancePreRequestList(dFromDate, dToDate, Status, sFilter)
    End Function

    ''' <summary>
    ''' Single-key lookup; the serial number is forwarded as given.
    ''' </summary>
    Public Function GetInsurancePreRequest(ByVal PreReqSlNo As String) As DataTable

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetInsurancePreRequest(PreReqSlNo)
    End Function

    ''' <summary>
    ''' sfilter and spe are required strings; MhCode defaults to empty.
    ''' </summary>
    Public Function GetDoctors(ByVal sfilter As String, ByVal spe As String, Optional ByVal MhCode As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetDoctors(sfilter, spe, MhCode)

    End Function
    ''' <summary>
    ''' InsCode and Tpacode are required; the filter and PoCode default to empty strings.
    ''' </summary>
    Public Function GetPolicy(ByVal InsCode As String, ByVal Tpacode As String, Optional ByVal _FltrCondition As String = "", Optional ByVal PoCode As String = "") As DataTable

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetPolicy(InsCode, Tpacode, _FltrCondition, PoCode)
    End Function
    ''' <summary>
    ''' Nine parameters; flag, TPA, Insurance, Doctor and ptno default to empty, and ReqType
    ''' defaults to "ALL".
    ''' </summary>
    Public Function GetProcedureRequests(ByVal fromDate As Date, ByVal todate As Date, ByVal status As String, Optional ByVal flag As String = "", Optional ByVal TPA As String = "", Optional ByVal Insurance As String = "", _
                                         Optional ByVal Doctor As String = "", Optional ByVal ptno As String = "", Optional ByVal ReqType As String = "ALL") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetProcedureRequests(fromDate, todate, status, flag, TPA, Insurance, Doctor, ptno, ReqType)
    End Function

    ''' <summary>
    ''' flag defaults to empty and _Eauthflag to "N"; all three values reach the DAL unchanged.
    ''' </summary>
    Public Function GetProcedureDetails(ByVal ProcSlNo As String, Optional ByVal flag As String = "", Optional ByVal _Eauthflag As String = "N") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetProcedureDetails(ProcSlNo, flag, _Eauthflag)
    End Function
    ''' <summary>
    ''' Same parameters and defaults as GetProcedureDetails, routed to GetProcedureDetails_pro.
    ''' </summary>
    Public Function GetProcedureDetails_pro(ByVal ProcSlNo As String, Optional ByVal flag As String = "", Optional ByVal _Eauthflag As String = "N") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetProcedureDetails_pro(ProcSlNo, flag, _Eauthflag)
    End Function
    ''' <summary>
    ''' _Flag and tpa default to empty and are forwarded after ProcSlNo.
    ''' </summary>
    Public Function GetInsuranceDetailsByProcedureId(ByVal ProcSlNo As String, Optional ByVal _Flag As String = "", Optional ByVal tpa As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetInsuranceDetailsByProcedureId(ProcSlNo, _Flag, tpa)
    End Function
    ''' <summary>
    ''' status is required; the two dates default to Nothing, which is Date.MinValue, and ReqType
    ''' and ptno default to empty strings.
    ''' </summary>
    Public Function GetSurgeryRequests(ByVal status As String, Optional ByVal BookingNo As String = "", Optional ByVal TPA As String = "", Optional ByVal Insurance As String = "", Optional ByVal Doctor As String = "", Optional ByVal DFromDate As Date = Nothing, Optional ByVal DToDate As Date = Nothing, Optional ByVal ReqType As String = "", Optional ByVal ptno As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetSurgeryRequests(status, BookingNo, TPA, Insurance, Doctor, DFromDate, DToDate, ReqType, ptno)
    End Function
    ''' <summary>
    ''' Thirteen parameters with ApprovalDate required; hdntype defaults to "OP", ReqType to "R",
    ''' and SendDetailsDto to Nothing, so a call without mail or SMS details forwards a null object.
    ''' </summary>
    Public Function UpdateSurgeryRequestTable(ByVal flag As String, ByVal BookingNo As String, ByVal ApprovalDate As Date, Optional ByVal ApprovalCode As String = "", Optional ByVal Remarks As String = "", _
                                             Optional ByVal UserCode As String = "", Optional ByVal FileUrl As String = "", Optional ByVal ApprFilepath As String = "", Optional ByVal hdntype As String = "OP", Optional ByVal ReqType As String = "R", _
                                             Optional ByVal patientNo As String = "", Optional ByVal SendDetailsDto As SendMailsSmsDetails = Nothing, Optional ByVal SendFlag As String = "") As Boolean

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        ' Arguments keep declaration order, with SendDetailsDto and SendFlag last.
        Return _Instance.UpdateSurgeryRequestTable(flag, BookingNo, ApprovalDate, ApprovalCode, Remarks, UserCode, FileUrl, ApprFilepath, hdntype, ReqType, patientNo, SendDetailsDto, SendFlag)
    End Function
    ''' <summary>
    ''' Twenty-two parameters, seven of them ArrayLists. Each ArrayList is passed by reference to
    ''' the DAL as the same object, and nothing here checks that their lengths match or copies them.
    ''' This overload differs from the List(Of InsProcApproveDto) one further down only in its
    ''' parameters.
    ''' </summary>
    Public Function ApproveProcedureRequest(ByVal IncSlno As String, ByVal ProcedureCodes As ArrayList, ByVal UserCode As String, ByVal sign As String, ByVal ApprovalCodes As ArrayList, ByVal Approvaldates As ArrayList, ByVal ArrExdate As ArrayList, ByVal Remarks As ArrayList, ByVal _DocRemarks As ArrayList, ByVal mode As ArrayList, ByVal HoCode As String, ByVal Flag As String, ByVal Query As String, ByVal DoCode As String, ByVal PtNo As String, ByVal AskTo As String, Optional ByVal ApprFilepath As String = "", Optional ByVal ClaimFilePath As String = "", Optional ByVal _Billtype As String = "OP", Optional ByVal _SendDetails As SendMailsSmsDetails = Nothing, Optional ByVal SendFlag As String = "", Optional ByVal ProcFile As String() = Nothing) As Boolean

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        ' Optional tail: ApprFilepath, ClaimFilePath, _Billtype defaulting to "OP", _SendDetails
        ' defaulting to Nothing, SendFlag, and ProcFile defaulting to Nothing.
        Return _Instance.ApproveProcedureRequest(IncSlno, ProcedureCodes, UserCode, sign, ApprovalCodes, Approvaldates, ArrExdate, Remarks, _DocRemarks, mode, HoCode, Flag, Query, DoCode, PtNo, AskTo, ApprFilepath, ClaimFilePath, _Billtype, _SendDetails, SendFlag, ProcFile)

    End Function
    ''' <summary>
    ''' Optional parameters without ByVal are still passed ByVal, which is Visual Basic's default;
    ''' fileflag defaults to False and _Billtype to "OP".
    ''' </summary>
    Public Function SendProcedureRequest(ByVal IncSlno As String, ByVal remarks As String, ByVal userCode As String, Optional ByVal FileUrl As String = "", Optional ByVal _Billtype As String = "OP", Optional Patslno As String = "", Optional Docode As String = "", Optional procFilepath As String = "", Optional eAuthFileID As String = "", Optional fileflag As Boolean = False) As Boolean

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.SendProcedureRequest(IncSlno, remarks, userCode, FileUrl, _Billtype, Patslno, Docode, procFilepath, eAuthFileID, fileflag)

    End Function
    ''' <summary>
    ''' Takes InsuranceClaimBatchDetDto; UpdateBatchDetails and InsertBatchDetails below take
    ''' InsuranceClaimBatchDto, a different type.
    ''' </summary>
    Public Function CreateBatch(ByVal _insBatchDto As InsuranceClaimBatchDetDto) As Boolean

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.CreateBatch(_insBatchDto)

    End Function
    ''' <summary>
    ''' count is a String defaulting to empty, forwarded as is for the resubmission batch.
    ''' </summary>
    Public Function CreateBatchReSubmission(ByVal _insBatchDto As InsuranceClaimBatchDetDto, Optional ByVal count As String = "") As Boolean

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.CreateBatchReSubmission(_insBatchDto, count)

    End Function

    ''' <summary>
    ''' Flag defaults to empty; the Boolean comes from InsuranceDAL.UpdateBatchDetails.
    ''' </summary>
    Public Function UpdateBatchDetails(ByVal _insBatchDto As InsuranceClaimBatchDto, Optional ByVal Flag As String = "") As Boolean

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.UpdateBatchDetails(_insBatchDto, Flag)

    End Function
    ''' <summary>
    ''' Both batchNo and MhCode are required; any change to the stored number is made by the data
    ''' layer.
    ''' </summary>
    Public Function IncrementBatchNo(ByVal batchNo As String, ByVal MhCode As String) As Boolean

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.IncrementBatchNo(batchNo, MhCode)

    End Function

    ''' <summary>
    ''' callfrom defaults to empty; the date pair is required.
    ''' </summary>
    Public Function GetApproveFile_detl(ByVal incslno As String, ByVal fromDate As Date, ByVal todate As Date, Optional ByVal callfrom As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetApproveFile_detl(incslno, fromDate, todate, callfrom)
    End Function
    ''' <summary>
    ''' incslno is the only key; the two methods below take the same key and call their own DAL
    ''' methods.
    ''' </summary>
    Public Function GetattachFile_detl(ByVal incslno As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetattachFile_detl(incslno)
    End Function
    ''' <summary>
    ''' Same key as GetattachFile_detl, different DAL method.
    ''' </summary>
    Public Function GetattachFile_detlByQueryask(ByVal incslno As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetattachFile_detlByQueryask(incslno)
    End Function
    ''' <summary>
    ''' Same key again, routed to GetattachFile_detlByQueryreply.
    ''' </summary>
    Public Function GetattachFile_detlByQueryreply(ByVal incslno As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetattachFile_detlByQueryreply(incslno)
    End Function
    ''' <summary>
    ''' Returns the batch number string for the hospital code; no formatting is applied here.
    ''' </summary>
    Public Function GetBatchNo(ByVal HospitalCode As String) As String
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetBatchNo(HospitalCode)
    End Function

    ''' <summary>
    ''' Forwards the InsuranceClaimBatchDto unchanged and returns the DAL's Boolean.
    ''' </summary>
    Public Function InsertBatchDetails(ByVal _insBatchDto As InsuranceClaimBatchDto) As Boolean
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.InsertBatchDetails(_insBatchDto)
    End Function
    ''' <summary>
    ''' FromDate and Toadate are Strings here, not Dates, so the date format is whatever the caller
    ''' and DAL agree on. custcode is the last of eight parameters.
    ''' </summary>
    Public Function GetBatchDetails(ByVal FromDate As String, ByVal Toadate As String, Optional ByVal TPA As String = "", Optional ByVal InsCode As String = "", Optional ByVal BatchNo As String = "", Optional ByVal Flag As String = "", Optional ByVal _sfliter As String = "", Optional ByVal custcode As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetBatchDetails(FromDate, Toadate, TPA, InsCode, BatchNo, Flag, _sfliter, custcode)
    End Function
    ''' <summary>
    ''' custCode sits fifth here, before BatchNo, while GetBatchDetails has it last, so positional
    ''' calls cannot be copied between the two.
    ''' </summary>
    Public Function GetCust_BatchDetails(ByVal FromDate As String, ByVal Toadate As String, Optional ByVal TPA As String = "", Optional ByVal InsCode As String = "", Optional ByVal custCode As String = "", Optional ByVal BatchNo As String = "", Optional ByVal Flag As String = "", Optional ByVal _sfliter As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetCust_BatchDetails(FromDate, Toadate, TPA, InsCode, custCode, BatchNo, Flag, _sfliter)
    End Function
    ''' <summary>
    ''' MhCode is required and forwarded as given.
    ''' </summary>
    Public Function GetCounters(ByVal MhCode As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetCounters(MhCode)
    End Function
    ''' <summary>
    ''' Both dates are optional and default to Nothing, that is Date.MinValue, while the three
    ''' string keys default to empty.
    ''' </summary>
    Public Function GetRecieptDetails(Optional ByVal FromDate As Date = Nothing, Optional ByVal ToDAte As Date = Nothing, Optional ByVal RecieptNo As String = "", Optional ByVal ReciepSlNo As String = "", Optional ByVal Mhcode As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetRecieptDetails(FromDate, ToDAte, RecieptNo, ReciepSlNo, Mhcode)

    End Function
    ''' <summary>
    ''' ReciepSlNo defaults to empty and is forwarded unchanged.
    ''' </summary>
    Public Function GetTotalAmountByRecieptNo(Optional ByVal ReciepSlNo As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetTotalAmountByRecieptNo(ReciepSlNo)

    End Function
    ''' <summary>
    ''' Calls InsertAllrecieptDetails; Visual Basic identifiers are case-insensitive, so this is the
    ''' DAL's InsertAllRecieptDetails member.
    ''' </summary>
    Public Function InsertAllRecieptDetails(ByVal _receiptDto As InsuranceDto, Optional ByVal Type As String = "") As Boolean
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.InsertAllrecieptDetails(_receiptDto, Type)

    End Function
    ''' <summary>
    ''' Returns a String for the serial number given; nothing here interprets it.
    ''' </summary>
    Public Function receiptorder(ByVal recieptslno As String) As String

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.receiptorder(recieptslno)

    End Function
    ''' <summary>
    ''' ReceiptDetailsDto is forwarded unchanged; UpdateRecieptDetails below takes the same type.
    ''' </summary>
    Public Function InsertRecieptDetails(ByVal _receiptDto As ReceiptDetailsDto) As Boolean

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.InsertRecieptDetails(_receiptDto)

    End Function

    ''' <summary>
    ''' Both BillSlNo and modules are required.
    ''' </summary>
    Public Function GetRecieptsbyBillNo(ByVal BillSlNo As String, ByVal modules As String) As DataTable

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetRecieptsbyBillNo(BillSlNo, modules)

    End Function

    ''' <summary>
    ''' Same DTO type as InsertRecieptDetails, passed to the DAL's update method.
    ''' </summary>
    Public Function UpdateRecieptDetails(ByVal _receiptDto As ReceiptDetailsDto) As Boolean

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.UpdateRecieptDetails(_receiptDto)

    End Function

    ''' <summary>
    ''' _topinsuranceDto is optional with a Nothing default; the String returned is the DAL's.
    ''' </summary>
    Public Function AddPolicyToPatients(ByVal _insuranceDto As InsuranceDto, Optional ByVal _topinsuranceDto As TopInsuranceDto = Nothing) As String

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.AddPolicyToPatients(_insuranceDto, _topinsuranceDto)

    End Function
    ''' <summary>
    ''' Returns a typed PolicyValidationDto built by the data layer from insuranceCode.
    ''' </summary>
    Public Function GetDetailsForPolicyValidation(ByVal insuranceCode As String) As PolicyValidationDto
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetDetailsForPolicyValidation(insuranceCode)

    End Function

    ''' <summary>
    ''' Passes the InsuranceDto through and returns the DAL's Boolean.
    ''' </summary>
    Public Function AttachPolicyCard(ByVal _insDto As InsuranceDto) As Boolean
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.AttachPolicyCard(_insDto)
    End Function

    Public Function ExportDivToExcel(ByVal div As String)
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return Nothing

    End Function
    ''' <summary>
    ''' Parameterless; the table comes from InsuranceDAL.GetHospitalDetails.
    ''' </summary>
    Public Function GetHospitalDetails() As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetHospitalDetails()

    End Function
    ''' <summary>
    ''' Status defaults to "ALL"; insurance, tpa and ptno default to empty strings.
    ''' </summary>
    Public Function GetPreapprovalRequestList(ByVal FromDate As Date, ByVal ToDAte As Date, Optional ByVal Status As String = "ALL", Optional ByVal insurance As String = "", Optional ByVal tpa As String = "", Optional ByVal ptno As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetPreapprovalRequestList(FromDate, ToDAte, Status, insurance, tpa, ptno)
    End Function
    ''' <summary>
    ''' No return type is declared, so the result is typed Object; RType defaults to "L".
    ''' </summary>
    Public Function GetTestData(ByVal ptno As String, ByVal FromDate As Date, ByVal ToDAte As Date, Optional ByVal RType As String = "L")
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetTestData(ptno, FromDate, ToDAte, RType)
    End Function
    ''' <summary>
    ''' Seven parameters; ReportType defaults to "E", and MenuType and MenuName default to empty.
    ''' </summary>
    Public Function GetUserMenuData(ByVal HoCode As String, ByVal UserId As String, ByVal UserName As String, ByVal sModule As String, Optional ByVal ReportType As String = "E", Optional ByVal MenuType As String = "", Optional ByVal MenuName As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetUserMenuData(HoCode, UserId, UserName, sModule, ReportType, MenuType, MenuName)
    End Function
    ''' <summary>
    ''' Parameterless lookup from InsuranceDAL.Getweblink.
    ''' </summary>
    Public Function Getweblink() As DataTable

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.Getweblink()
    End Function
    ''' <summary>
    ''' Calls GetBedDatas, whose name differs from this method's; sWord defaults to empty.
    ''' </summary>
    Public Function GetBedDetails(Optional ByVal sWord As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetBedDatas(sWord)
    End Function
    ''' <summary>
    ''' Routed to GetRespectiveBedDatas, again under a different name on the DAL.
    ''' </summary>
    Public Function GetRespectiveBedDetails(ByVal patientNo As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetRespectiveBedDatas(patientNo)
    End Function
    ''' <summary>
    ''' Routed to GetIPcreditLimitDatas with both keys required.
    ''' </summary>
    Public Function GetIPcreditLimit(ByVal ipno As String, ByVal cu_code As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetIPcreditLimitDatas(ipno, cu_code)
    End Function

    ''' <summary>
    ''' Supplies a fixed "S" as the DAL's third argument, so callers of this method cannot choose
    ''' that value.
    ''' </summary>
    Public Function GetMailDetailsByProcedureId(ByVal ProcSlNo As String, Optional ByVal Flag As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetMailDetailsByProcedureId(ProcSlNo, Flag, "S")
    End Function
    ''' <summary>
    ''' No return type is declared, so the result is typed Object; all four arguments are required.
    ''' </summary>
    Public Function AddingProcedureSendMailDetails(ByVal PatientNo As String, ByVal UserCode As String, ByVal _SendDetails As SendMailsSmsDetails, ByVal Flag As String)
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.AddingProcedureSendMailDetails(PatientNo, UserCode, _SendDetails, Flag)
    End Function

    ''' <summary>
    ''' Query_flg defaults to empty and is forwarded third.
    ''' </summary>
    Public Function GetQueryData(ByVal Slno As String, ByVal Type As String, Optional ByVal Query_flg As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetQueryData(Slno, Type, Query_flg)
    End Function
    ''' <summary>
    ''' patientType is required; ippatientNo and patientNo default to empty strings.
    ''' </summary>
    Public Function GetDiagnosisDetails(ByVal strDocode As String, ByVal strVscslno As String, ByVal patientType As String, Optional ByVal ippatientNo As String = "", Optional ByVal patientNo As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetDiagnosisDetails(strDocode, strVscslno, patientType, ippatientNo, patientNo)
    End Function
    ''' <summary>
    ''' Twelve parameters; _Billtype defaults to "OP" and Flags2 to "Proc", and Patslno, Flags2 and
    ''' FilePath are declared without ByVal, which still means ByVal.
    ''' </summary>
    Public Function SaveQueryLog(ByVal Slno As String, ByVal Type As String, ByVal Flag As String, ByVal Query As String, ByVal DoCode As String, ByVal PtNo As String, ByVal AskTo As String, Optional ByVal FileUrl As String = "", Optional ByVal _Billtype As String = "OP", Optional Patslno As String = "", Optional Flags2 As String = "Proc", Optional FilePath As String = "") As Boolean

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.SaveQueryLog(Slno, Type, Flag, Query, DoCode, PtNo, AskTo, FileUrl, _Billtype, Patslno, Flags2, FilePath)

    End Function
    ''' <summary>
    ''' Same five-parameter shape as GetDiagnosisDetails, routed to GetNSDiagnosisList.
    ''' </summary>
    Public Function GetNSDiagnosisList(ByVal Docode As String, ByVal Vsc_slno As String, ByVal Pattype As String, Optional ByVal IpNo As String = "", Optional ByVal Ptno As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetNSDiagnosisList(Docode, Vsc_slno, Pattype, IpNo, Ptno)
    End Function
    ''' <summary>
    ''' Parameterless; the table comes from InsuranceDAL.BulkSms.
    ''' </summary>
    Public Function BulkSms() As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.BulkSms()
    End Function
    ''' <summary>
    ''' Four required strings forwarded in order.
    ''' </summary>
    Public Function GetInsuranceClaimfiles(ByVal slno As String, ByVal pt_no As String, ByVal visitslno As String, ByVal ipop As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetInsuranceClaimfiles(slno, pt_no, visitslno, ipop)
    End Function
    ''' <summary>
    ''' SelType defaults to "V" and IPOP to "OP"; docode defaults to empty.
    ''' </summary>
    Public Function GetProcedureDetailsByVisit(ByVal patNo As String, ByVal pasfrmdate As Date, ByVal pastodate As Date, Optional ByVal docode As String = "", Optional ByVal SelType As String = "V", Optional ByVal IPOP As String = "OP") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetProcedureDetailsByVisit(patNo, pasfrmdate, pastodate, docode, SelType, IPOP)
    End Function
    ''' <summary>
    ''' The local is created with explicit parentheses, which in Visual Basic means the same as the
    ''' parenthesis-free form used elsewhere.
    ''' </summary>
    Public Function GetPreviousBill(ByVal PtNo As String, ByVal Type As String, ByVal BillFrom As Date, ByVal BillTo As Date, Optional ByVal CuCode As String = "") As DataTable

        Dim _Insatnce As New SQLDataLayer.InsuranceDAL()
        Return _Insatnce.GetPreviousBill(PtNo, Type, BillFrom, BillTo, CuCode)

    End Function
    ''' <summary>
    ''' Required date pair forwarded to GetFileuploadedDetailsEcliam.
    ''' </summary>
    Public Function GetFileuploadedDetailsEcliam(ByVal fDate As Date, ByVal tDate As Date) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetFileuploadedDetailsEcliam(fDate, tDate)
    End Function
    ''' <summary>
    ''' Same date pair, different DAL method.
    ''' </summary>
    Public Function GetUploadedFilesEcliam(ByVal fDate As Date, ByVal tDate As Date) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetUploadedFilesEcliam(fDate, tDate)
    End Function

    ''' <summary>
    ''' InsCodepas defaults to empty and is forwarded third.
    ''' </summary>
    Public Function GetRejectionSummaryEClaim(ByVal fDate As Date, ByVal tDate As Date, Optional ByVal InsCodepas As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL

        Return _Instance.GetRejectionSummaryEClaim(fDate, tDate, InsCodepas)
    End Function

    ''' <summary>
    ''' No return type is declared, so the result is typed Object; GetReSubmissionEclaim below has
    ''' the same signature.
    ''' </summary>
    Public Function GetEClaimSummaryStatus(ByVal fdte As Date, ByVal tdte As Date, Optional ByVal InsCodepas As String = "", Optional ByVal TpaCode As String = "")
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetEClaimSummaryStatus(fdte, tdte, InsCodepas, TpaCode)
    End Function

    ''' <summary>
    ''' Same four parameters as GetEClaimSummaryStatus; result typed Object.
    ''' </summary>
    Public Function GetReSubmissionEclaim(ByVal fdte As Date, ByVal tdte As Date, Optional ByVal InsCodepas As String = "", Optional ByVal TpaCode As String = "")
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetReSubmissionEclaim(fdte, tdte, InsCodepas, TpaCode)
    End Function
    ''' <summary>
    ''' Date pair only; result typed Object.
    ''' </summary>
    Public Function GetSubmFilesDetails(ByVal fdte As Date, ByVal tdte As Date)
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetSubmFilesDetails(fdte, tdte)
    End Function

    ''' <summary>
    ''' Both UserGrp and CModule are required.
    ''' </summary>
    Public Function GetDashboardSettings(ByVal UserGrp As String, ByVal CModule As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetDashboardSettings(UserGrp, CModule)
    End Function

    ''' <summary>
    ''' Calls LabResultDAL rather than InsuranceDAL, the only method in the class to do so, through
    ''' its GetgroupCodeForUser member.
    ''' </summary>
    Public Function GetGroupCodeForUser(ByVal UserCode As String, ByVal MhCode As String) As DataTable
        Dim _Instance As New SQLDataLayer.LabResultDAL
        Return _Instance.GetgroupCodeForUser(UserCode, MhCode)
    End Function

    ''' <summary>
    ''' Word is forwarded verbatim.
    ''' </summary>
    Public Function GetInsuranceName(ByVal Word As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetInsuranceName(Word)
    End Function

    ''' <summary>
    ''' Four required strings; any empty one is still sent.
    ''' </summary>
    Public Function GetInsuranceClosingList(ByVal InsCode As String, ByVal PatientNo As String, ByVal PatientName As String, ByVal PolicyNo As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetInsuranceClosingList(InsCode, PatientNo, PatientName, PolicyNo)
    End Function

    ''' <summary>
    ''' Passes the closing DTO through and returns the DAL's Boolean.
    ''' </summary>
    Public Function SaveInsuranceClosing(ByVal _objInsuranceClosingDto As InsuranceClosingDto) As Boolean
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.SaveInsuranceClosing(_objInsuranceClosingDto)
    End Function
    ''' <summary>
    ''' Returns a String from the data layer.
    ''' </summary>
    Public Function GetCurrencyNot() As String
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetCurrencyNot()
    End Function
    ''' <summary>
    ''' Four-parameter e-claim shape returning a typed DataTable, unlike GetEClaimSummaryStatus.
    ''' </summary>
    Public Function GetSubmissionEclaim(ByVal fDate As Date, ByVal tDate As Date, Optional ByVal InsCodepas As String = "", Optional ByVal TpaCode As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetSubmissionEclaim(fDate, tDate, InsCodepas, TpaCode)
    End Function
    ''' <summary>
    ''' Docode and SelCriter default to empty; GetEMRRejctionSummary below has the same signature.
    ''' </summary>
    Public Function GetEMRRejctiondetail(ByVal fDate As Date, ByVal tDate As Date, Optional ByVal Docode As String = "", Optional ByVal SelCriter As String = "") As DataTable

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetEMRRejctiondetail(fDate, tDate, Docode, SelCriter)


    End Function
    ''' <summary>
    ''' Same parameters as GetEMRRejctiondetail, routed to the summary method.
    ''' </summary>
    Public Function GetEMRRejctionSummary(ByVal fDate As Date, ByVal tDate As Date, Optional ByVal Docode As String = "", Optional ByVal SelCriter As String = "") As DataTable

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetEMRRejctionSummary(fDate, tDate, Docode, SelCriter)


    End Function
    ''' <summary>
    ''' Takes only SelCriter as an optional filter, with no doctor code.
    ''' </summary>
    Public Function GetSpecialityRejection(ByVal fDate As Date, ByVal tDate As Date, Optional ByVal SelCriter As String = "") As DataTable

        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetSpecialityRejection(fDate, tDate, SelCriter)


    End Function
    ''' <summary>
    ''' Nine parameters, seven of them optional strings defaulting to empty, forwarded in
    ''' declaration order.
    ''' </summary>
    Public Function GetRejctiondetail(ByVal fdte As Date, ByVal tdte As Date, Optional ByVal Docode As String = "", Optional ByVal SelCriter As String = "", Optional ByVal Type As String = "", Optional ByVal modules As String = "", Optional ByVal clinic As String = "", Optional ByVal customer As String = "", Optional ByVal denial As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetRejctiondetail(fdte, tdte, Docode, SelCriter, Type, modules, clinic, customer, denial)
    End Function
    ''' <summary>
    ''' Same as GetRejctiondetail plus amounttype as a tenth parameter.
    ''' </summary>
    Public Function GetInitialRejctionTrenddetail(ByVal fdte As Date, ByVal tdte As Date, Optional ByVal Docode As String = "", Optional ByVal SelCriter As String = "", Optional ByVal Type As String = "", Optional ByVal modules As String = "", Optional ByVal clinic As String = "", Optional ByVal customer As String = "", Optional ByVal denial As String = "", Optional ByVal amounttype As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetInitialRejctionTrenddetail(fdte, tdte, Docode, SelCriter, Type, modules, clinic, customer, denial, amounttype)
    End Function
    ''' <summary>
    ''' Signature identical to GetInitialRejctionTrenddetail; only the DAL target differs.
    ''' </summary>
    Public Function GetFinalRejctionTrenddetail(ByVal fdte As Date, ByVal tdte As Date, Optional ByVal Docode As String = "", Optional ByVal SelCriter As String = "", Optional ByVal Type As String = "", Optional ByVal modules As String = "", Optional ByVal clinic As String = "", Optional ByVal customer As String = "", Optional ByVal denial As String = "", Optional ByVal amounttype As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetFinalRejctionTrenddetail(fdte, tdte, Docode, SelCriter, Type, modules, clinic, customer, denial, amounttype)
    End Function
    ''' <summary>
    ''' Eight parameters with no Type argument, so positions after SelCriter differ from
    ''' GetRejctiondetail.
    ''' </summary>
    Public Function GetNonRecoverableClaimSummery(ByVal fdte As Date, ByVal tdte As Date, Optional ByVal Docode As String = "", Optional ByVal SelCriter As String = "", Optional ByVal modules As String = "", Optional ByVal clinic As String = "", Optional ByVal customer As String = "", Optional ByVal denial As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetNonRecoverableClaimSummery(fdte, tdte, Docode, SelCriter, modules, clinic, customer, denial)
    End Function

    ''' <summary>
    ''' No return type is declared, so the result is typed Object.
    ''' </summary>
    Public Function GetEClaimBIllSummary(ByVal fdte As Date, ByVal tdte As Date, Optional ByVal InsCodepas As String = "", Optional ByVal TpaCode As String = "")
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetEClaimBIllSummary(fdte, tdte, InsCodepas, TpaCode)
    End Function
    ''' <summary>
    ''' Four required strings in order ptno, docode, pdcode, ProcSlno.
    ''' </summary>
    Public Function GetBmcValueByProcedure(ByVal ptno As String, ByVal docode As String, ByVal pdcode As String, ByVal ProcSlno As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetBmcValueByProcedure(ptno, docode, pdcode, ProcSlno)
    End Function
    ''' <summary>
    ''' Every parameter is optional; both dates default to Date.MinValue and the six strings to
    ''' empty.
    ''' </summary>
    Public Function GetOutPatientList(Optional ByVal DoCode As String = "", Optional ByVal FromDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing, Optional ByVal ptno As String = "", Optional ByVal UserCode As String = "", Optional ByVal PageCallFrm As String = "", Optional ByVal ERList As String = "", Optional ByVal TriageCat As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetOutPatientList(DoCode, FromDate, ToDate, ptno, UserCode, PageCallFrm, ERList, TriageCat)
    End Function
    ''' <summary>
    ''' sFilter defaults to empty.
    ''' </summary>
    Public Function GetTPAName(Optional ByVal sFilter As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetTPAName(sFilter)


    End Function
    ''' <summary>
    ''' Three required strings forwarded in order.
    ''' </summary>
    Public Function GetInsuranceDetailsForCheckList(ByVal ptno As String, ByVal insCode As String, ByVal tpCode As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetInsuranceDetailsForCheckList(ptno, insCode, tpCode)
    End Function
    ''' <summary>
    ''' insurCode is the only key.
    ''' </summary>
    Public Function GetTopUpInsurance(ByVal insurCode As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetTopUpInsurance(insurCode)
    End Function

    ''' <summary>
    ''' Parameterless; the table comes from the DAL.
    ''' </summary>
    Public Function GetInsurancePeriodRange() As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetInsurancePeriodRange()
    End Function
    ''' <summary>
    ''' Returns the count as a String, not a number.
    ''' </summary>
    Public Function getapprfilecount(ByVal procSlNo As String) As String
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.getapprfilecount(procSlNo)

    End Function
    ''' <summary>
    ''' Returns a String from InsuranceDAL.FormatDecimal; no formatting is done here.
    ''' </summary>
    Public Function FormatDecimal() As String
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.FormatDecimal()
    End Function
    ''' <summary>
    ''' Returns a DataSet and calls GetProCategorypolicy, which Visual Basic resolves regardless of
    ''' letter case.
    ''' </summary>
    Public Function GetProCategoryPolicy(ByVal po_Code As String, ByVal code As String, ByVal codetype As String, ByVal strCond As String) As DataSet
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetProCategorypolicy(po_Code, code, codetype, strCond)
    End Function

    ''' <summary>
    ''' Overload with five required strings. A call with one or two string arguments binds to the
    ''' overload below instead, with the second string becoming pc_Code.
    ''' </summary>
    Public Function GetProCategory(ByVal po_Code As String, ByVal code As String, ByVal codetype As String, ByVal strCond As String, ByVal insslno As String) As DataSet
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetProCategory(po_Code, code, codetype, strCond, insslno)
    End Function
    ''' <summary>
    ''' Overload taking strCond and an optional pc_Code that defaults to empty; both return a
    ''' DataSet.
    ''' </summary>
    Public Function GetProCategory(ByVal strCond As String, Optional ByVal pc_Code As String = "") As DataSet
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetProCategory(strCond, pc_Code)
    End Function
    ''' <summary>
    ''' Mode defaults to "All"; the date pair is required and the six strings default to empty.
    ''' </summary>
    Public Function GetBillDetailsInd(ByVal Fdte As Date, ByVal Tdte As Date, Optional ByVal pt_no As String = "", Optional ByVal pt_name As String = "", Optional ByVal bill_no As String = "", Optional ByVal bill_serilno As String = "", Optional ByVal bill_type As String = "", Optional ByVal Mode As String = "All") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetBillDetailsInd(Fdte, Tdte, pt_no, pt_name, bill_no, bill_serilno, bill_type, Mode)
    End Function
    ''' <summary>
    ''' ProcessType defaults to "REQ" and Mode to "All"; GetBillDetailsIndmode below has the
    ''' identical signature.
    ''' </summary>
    Public Function GetBillDetailsIndmodePrint(ByVal Fdte As Date, ByVal Tdte As Date, Optional ByVal pt_no As String = "", Optional ByVal pt_name As String = "", Optional ByVal bill_no As String = "", Optional ByVal bill_type As String = "", Optional ByVal dis_mode As String = "", Optional ByVal DtlChk As String = "", Optional ByVal ProcessType As String = "REQ", Optional ByVal Mode As String = "All") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetBillDetailsIndmodePrint(Fdte, Tdte, pt_no, pt_name, bill_no, bill_type, dis_mode, DtlChk, ProcessType, Mode)
    End Function

    ''' <summary>
    ''' Same ten parameters as GetBillDetailsIndmodePrint, routed to a different DAL method.
    ''' </summary>
    Public Function GetBillDetailsIndmode(ByVal Fdte As Date, ByVal Tdte As Date, Optional ByVal pt_no As String = "", Optional ByVal pt_name As String = "", Optional ByVal bill_no As String = "", Optional ByVal bill_type As String = "", Optional ByVal dis_mode As String = "", Optional ByVal DtlChk As String = "", Optional ByVal ProcessType As String = "REQ", Optional ByVal Mode As String = "All") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetBillDetailsIndmode(Fdte, Tdte, pt_no, pt_name, bill_no, bill_type, dis_mode, DtlChk, ProcessType, Mode)
    End Function
    ''' <summary>
    ''' Returns a DataSet for the serial number given.
    ''' </summary>
    Public Function GetIpnoFromDisbillmastSlno(ByVal dmc_slno As String) As DataSet
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetIpnoFromDisbillmastSlno(dmc_slno)
    End Function
    ''' <summary>
    ''' Parameterless; returns the String from the DAL.
    ''' </summary>
    Public Function GetReimbursmentNo() As String
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetReimbursmentNo()
    End Function

    ''' <summary>
    ''' Master and detail DTOs plus FormType are all required.
    ''' </summary>
    Public Function InsertReimbursmentDetl(ByVal Ins_Reimbursment As ReimbursmentDto, ByVal Ins_Reimbursmentdetl As ReimbursmentdetlDto, ByVal FormType As String) As Boolean
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.InsertReimbursmentDetl(Ins_Reimbursment, Ins_Reimbursmentdetl, FormType)
    End Function
    ''' <summary>
    ''' pt_no defaults to empty.
    ''' </summary>
    Public Function GetMailDetailsForReimbursement(Optional ByVal pt_no As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetMailDetailsForReimbursement(pt_no)
    End Function
    ''' <summary>
    ''' Nineteen parameters; the amount and value fields are Strings, and rfnddate, chqdate and
    ''' banktrans default to Nothing, that is Date.MinValue.
    ''' </summary>
    Public Function GetReceiptdetl(ByVal receiptno As String, ByVal customer As String, ByVal fdate As Date, ByVal tdate As Date, ByVal counter As String, ByVal ccashvalue As String, ByVal cashamt As String, ByVal chqno As String, ByVal chqvalue As String, ByVal chqamt As String, ByVal rfrno As String, ByVal bankvalue As String, ByVal bankamt As String, ByVal deposbank As String, Optional ByVal rfnddate As Date = Nothing, Optional ByVal chqdate As Date = Nothing, Optional ByVal banktrans As Date = Nothing, Optional ByVal MhCode As String = "", Optional ByVal PatientNo As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetReceiptdetl(receiptno, customer, fdate, tdate, counter, ccashvalue, cashamt, chqno, chqvalue, chqamt, rfrno, bankvalue, bankamt, deposbank, rfnddate, chqdate, banktrans, MhCode, PatientNo)
    End Function
    ''' <summary>
    ''' Returns an Integer count; all four keys are required.
    ''' </summary>
    Public Function GetReceiptdetlcount(ByVal receiptno As String, ByVal customer As String, ByVal counter As String, ByVal RCCSLno As String) As Integer
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetReceiptdetlcount(receiptno, customer, counter, RCCSLno)
    End Function
    ''' <summary>
    ''' recpAmount is a Double, the only floating-point parameter in the class, passed as given.
    ''' </summary>
    Public Function ReceiptCollectionCancel(ByVal receiptno As String, ByVal customer As String, ByVal counter As String, ByVal RCCSlno As String, ByVal PatientNo As String, ByVal recpAmount As Double) As Boolean
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.ReceiptCollectionCancel(receiptno, customer, counter, RCCSlno, PatientNo, recpAmount)
    End Function
    ''' <summary>
    ''' Returns the serial number string for receiptno.
    ''' </summary>
    Public Function GetReceiptslno(ByVal receiptno As String) As String
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetReceiptslno(receiptno)
    End Function
    ''' <summary>
    ''' Overload taking a List(Of InsProcApproveDto), told apart from the twenty-two-parameter
    ''' version by its argument type; no return type is declared, so the result is typed Object.
    ''' </summary>
    Public Function ApproveProcedureRequest(ByVal IncProcApproveDtoList As List(Of InsProcApproveDto))
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.ApproveProcedureRequest(IncProcApproveDtoList)
    End Function
    ''' <summary>
    ''' Both receiptno and billno are required.
    ''' </summary>
    Public Function PrintCashCollection(ByVal receiptno As String, ByVal billno As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.PrintCashCollection(receiptno, billno)
    End Function
    ''' <summary>
    ''' Same receiptno and mhCode pair as GetReceiptDetails near the end, but a different DAL
    ''' method.
    ''' </summary>
    Public Function PrintCashReceipt(ByVal receiptno As String, ByVal mhCode As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.PrintCashReceipt(receiptno, mhCode)
    End Function
    ''' <summary>
    ''' Returns a typed InsEAuthorsation; Insurance and TPA default to empty.
    ''' </summary>
    Public Function EauthFlag(ByVal Cliniccode As String, Optional ByVal Insurance As String = "", Optional ByVal TPA As String = "") As InsEAuthorsation
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.EauthFlag(Cliniccode, Insurance, TPA)
    End Function
    'GetEauthDetails
    Public Function GetEauthDetails(ByVal VisitNo As String, ByVal inc_slno As String, ByVal DoCode As String) As InsEauthDetails
        ' Returns the InsEauthDetails the DAL builds from visit number, serial number and doctor
        ' code.
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetEauthDetails(VisitNo, inc_slno, DoCode)
    End Function
    ''' <summary>
    ''' recNo is required; five optional strings default to empty.
    ''' </summary>
    Public Function CheckMultipleBatch(ByVal recNo As String, Optional ByVal mode As String = "", Optional ByVal modulslno As String = "", Optional ByVal modul As String = "", Optional ByVal invNo As String = "", Optional ByVal rcnslno As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.CheckMultipleBatch(recNo, mode, modulslno, modul, invNo, rcnslno)
    End Function
    ''' <summary>
    ''' Both recNo and mode are required.
    ''' </summary>
    Public Function CheckBatchEntry(ByVal recNo As String, ByVal mode As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.CheckBatchEntry(recNo, mode)
    End Function
    ''' <summary>
    ''' balAmount is a String, so no numeric check happens here.
    ''' </summary>
    Public Function UpdateCollectnBalnc(ByVal balAmount As String, ByVal rccSlno As String) As Boolean
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.UpdateCollectnBalnc(balAmount, rccSlno)
    End Function
    ''' <summary>
    ''' Forwards rcno alone.
    ''' </summary>
    Public Function BillSettlementData(ByVal rcno As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.BillSettlementData(rcno)
    End Function
    ''' <summary>
    ''' Same three parameters as LoadAllBillsIncludingSettled below, different DAL method.
    ''' </summary>
    Public Function CheckMultipleInvoice(ByVal rcno As String, ByVal billNo As String, ByVal CusCode As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.CheckMultipleInvoice(rcno, billNo, CusCode)
    End Function
    ''' <summary>
    ''' Shares CheckMultipleInvoice's parameters.
    ''' </summary>
    Public Function LoadAllBillsIncludingSettled(ByVal rcno As String, ByVal billNo As String, ByVal CusCode As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.LoadAllBillsIncludingSettled(rcno, billNo, CusCode)
    End Function
    ''' <summary>
    ''' Twelve parameters; the four mode flags are Strings, the dates default to Date.MinValue and
    ''' chk to False.
    ''' </summary>
    Public Function SearchInvoiceDataFiltr(ByVal recNo As String, ByVal modeip As String, ByVal modeop As String, ByVal modeph As String, ByVal modebi As String, ByVal cuCode As String, Optional ByVal InvNo As String = "", Optional ByVal PtNo As String = "", Optional ByVal PatName As String = "", Optional ByVal FrmDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing, Optional ByVal chk As Boolean = False) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.SearchInvoiceDataFiltr(recNo, modeip, modeop, modeph, modebi, cuCode, InvNo, PtNo, PatName, FrmDate, ToDate, chk)
    End Function
    ''' <summary>
    ''' No return type is declared, so the result is typed Object; the same holds for most of the
    ''' settlement helpers from here down.
    ''' </summary>
    Public Function RejectionCategoryofBillsettlement(ByVal flag As String, ByVal mode As String, Optional ByVal rejcatg As String = "")
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.RejectionCategoryofBillsettlement(flag, mode, rejcatg)
    End Function
    ''' <summary>
    ''' flag defaults to empty; returns a String.
    ''' </summary>
    Public Function GetCustomerSettlement(ByVal recno As String, Optional ByVal flag As String = "") As String
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetCustomerSettlement(recno, flag)
    End Function
    ''' <summary>
    ''' Three required strings; result typed Object.
    ''' </summary>
    Public Function GetProcedureMarking(ByVal mode As String, ByVal bmcSlno As String, ByVal cuCode As String)
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetProcedureMarking(mode, bmcSlno, cuCode)
    End Function
    ''' <summary>
    ''' Both rcno and mode are required.
    ''' </summary>
    Public Function BatchDetails(ByVal rcno As String, ByVal mode As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.BatchDetails(rcno, mode)
    End Function
    ''' <summary>
    ''' Result typed Object.
    ''' </summary>
    Public Function MultipleEntryForSameBill(ByVal modul As String, ByVal cuSCode As String, ByVal BmcSlno As String)
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.MultipleEntryForSameBill(modul, cuSCode, BmcSlno)
    End Function
    ''' <summary>
    ''' Parameterless; result typed Object.
    ''' </summary>
    Public Function CheckProcedureMarking()
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.CheckProcedureMarking()
    End Function
    ''' <summary>
    ''' Same three-key shape as GetProcedureMarking; result typed Object.
    ''' </summary>
    Public Function Billdata(ByVal modul As String, ByVal bmcslno As String, ByVal cuCode As String)
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.Billdata(modul, bmcslno, cuCode)
    End Function
    ''' <summary>
    ''' Passes the ReceiptBillDetailsDto through; result typed Object.
    ''' </summary>
    Public Function InsertRecieptBillDetails(ByVal _receiptDto As ReceiptBillDetailsDto)
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.InsertRecieptBillDetails(_receiptDto)
    End Function
    ''' <summary>
    ''' Four required strings; result typed Object.
    ''' </summary>
    Public Function CheckInvoiceEntry(ByVal modul As String, ByVal modulslno As String, ByVal cuCode As String, ByVal InvNo As String)
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.CheckInvoiceEntry(modul, modulslno, cuCode, InvNo)
    End Function
    ''' <summary>
    ''' Single key; result typed Object.
    ''' </summary>
    Public Function CheckCountMultipleBatch(ByVal recNo As String)
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.CheckCountMultipleBatch(recNo)
    End Function
    ''' <summary>
    ''' Result typed Object.
    ''' </summary>
    Public Function InvoiceDetailsGrid(ByVal billNo As String, ByVal CuCode As String)
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.InvoiceDetailsGrid(billNo, CuCode)
    End Function
    ''' <summary>
    ''' Three required strings forwarded in order.
    ''' </summary>
    Public Function BackupReceiptDetails(ByVal modul As String, ByVal pkSlno As String, ByVal mode As String)
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.BackupReceiptDetails(modul, pkSlno, mode)
    End Function
    ''' <summary>
    ''' recpno defaults to empty.
    ''' </summary>
    Public Function GetFInalSettlementData(Optional ByVal recpno As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetFInalSettlementData(recpno)
    End Function
    ''' <summary>
    ''' Parameterless lookup.
    ''' </summary>
    Public Function GetHospitalMarking() As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetHospitalMarking()
    End Function
    ''' <summary>
    ''' Both mode and rccslno are required.
    ''' </summary>
    Public Function GetSettlementInvoiceView(ByVal mode As String, ByVal rccslno As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetSettlementInvoiceView(mode, rccslno)
    End Function
    ''' <summary>
    ''' Returns the String from InsuranceDAL.SaveFinalStatement.
    ''' </summary>
    Public Function SaveFinalStatement(ByVal _FinalSettlementDto As FinalSettlementDto) As String
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.SaveFinalStatement(_FinalSettlementDto)
    End Function
    ''' <summary>
    ''' Both arguments are required.
    ''' </summary>
    Public Function InvoiceDetails(ByVal mode As String, ByVal moduleSlno As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.InvoiceDetails(mode, moduleSlno)
    End Function
    ''' <summary>
    ''' Returns a DataTable from the DAL's delete call, not a Boolean.
    ''' </summary>
    Public Function DeleteBillDetails(ByVal modules As String, ByVal bmcSlno As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.DeleteBillDetails(modules, bmcSlno)
    End Function
    ''' <summary>
    ''' bilno and strCond default to empty.
    ''' </summary>
    Public Function GetBillDetailsforCancellation(ByVal rcsno As String, Optional ByVal bilno As String = "", Optional ByVal strCond As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetBillDetailsforCancellation(rcsno, bilno, strCond)
    End Function
    ''' <summary>
    ''' decFormat comes first, ahead of the receipt key.
    ''' </summary>
    Public Function GetBillDetailsforCancel(ByVal decFormat As String, ByVal rcsno As String, Optional ByVal bill_no As String = "") As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetBillDetailsforCancel(decFormat, rcsno, bill_no)
    End Function
    ''' <summary>
    ''' Both rcsno and fltr are required.
    ''' </summary>
    Public Function GetCustomerDetailsforDisplay(ByVal rcsno As String, ByVal fltr As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetCustomerDetailsforDisplay(rcsno, fltr)
    End Function
    ''' <summary>
    ''' Six optional strings default to empty; the amounts are Strings.
    ''' </summary>
    Public Function UpdateBillCancelDetails(ByVal rccSlno As String, ByVal bmcSlno As String, Optional ByVal rcnSl As String = "", Optional ByVal rcnAmt As String = "", Optional ByVal rcnPendamt As String = "", Optional ByVal rcnExtamt As String = "", Optional ByVal modules As String = "", Optional ByVal Reason As String = "") As Boolean
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.UpdateBillCancelDetails(rccSlno, bmcSlno, rcnSl, rcnAmt, rcnPendamt, rcnExtamt, modules, Reason)
    End Function
    ''' <summary>
    ''' Editcode is an Integer, while the other five parameters are strings; the String returned is
    ''' the DAL's.
    ''' </summary>
    Public Function LockBillDetails(ByVal Editcode As Integer, ByVal pkslno As String, Optional ByVal trscreen As String = "", Optional ByVal errstring As String = "", Optional ByVal Machine As String = "", Optional ByVal OsUser As String = "") As String
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.LockBillDetails(Editcode, pkslno, trscreen, errstring, Machine, OsUser)
    End Function
    ''' <summary>
    ''' Three required strings; returns the DAL's Boolean.
    ''' </summary>
    Public Function InsertFinishBillData(ByVal uid As String, ByVal Remarks As String, ByVal rcsno As String) As Boolean
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.InsertFinishBillData(uid, Remarks, rcsno)
    End Function
    ''' <summary>
    ''' Forwards rcsno alone.
    ''' </summary>
    Public Function GetBalAmtForBillSettlement(ByVal rcsno As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetBalAmtForBillSettlement(rcsno)
    End Function
    ''' <summary>
    ''' BatchNo is the only key.
    ''' </summary>
    Public Function GetBatchCount(ByVal BatchNo As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetBatchCount(BatchNo)
    End Function
    ''' <summary>
    ''' Single Date forwarded as given.
    ''' </summary>
    Public Function GetDoctorExpiry(ByVal Dt As Date) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetDoctorExpiry(Dt)
    End Function
    ''' <summary>
    ''' GetHospitalExpiryalert below takes the same two parameters.
    ''' </summary>
    Public Function GetHospitalExpiry(ByVal Dt As Date, ByVal hoc_status As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetHospitalExpiry(Dt, hoc_status)
    End Function
    ''' <summary>
    ''' Same Date and status pair as GetHospitalExpiry, different DAL method.
    ''' </summary>
    Public Function GetHospitalExpiryalert(ByVal Dt As Date, ByVal hoc_status As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetHospitalExpiryalert(Dt, hoc_status)
    End Function

    ''' <summary>
    ''' No return type is declared, so the result is typed Object.
    ''' </summary>
    Public Function UpdateBillFinalDetails(ByVal billDto As ReceiptBillDetailsDto, ByVal mode As String)
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.UpdateBillFinalDetails(billDto, mode)
    End Function
    ''' <summary>
    ''' The local is named _InsInstance but behaves like the others.
    ''' </summary>
    Public Function GetSpeciality(ByVal Sword As String) As DataTable
        Dim _InsInstance As New SQLDataLayer.InsuranceDAL

        Return _InsInstance.GetSpeciality(Sword)
    End Function
    ''' <summary>
    ''' Sword is forwarded verbatim.
    ''' </summary>
    Public Function GetRelation(ByVal Sword As String) As DataTable
        Dim _InsInstance As New SQLDataLayer.InsuranceDAL
        Return _InsInstance.GetRelation(Sword)
    End Function

    ''' <summary>
    ''' Returns the InsuranceHospitalDto handed back by the DAL.
    ''' </summary>
    Public Function InsertHospInsurance(ByVal _InsHospitalDto As InsuranceHospitalDto) As InsuranceHospitalDto

        Dim _InsInstance As New SQLDataLayer.InsuranceDAL
        Return _InsInstance.InsertHospInsurance(_InsHospitalDto)
    End Function
    ''' <summary>
    ''' Date range and two strings, all required.
    ''' </summary>
    Public Function GetHospInsuranceList(ByVal FromDate As Date, ByVal ToDate As Date, ByVal Policy As String, ByVal Beneficiary As String) As DataTable
        Dim _InsInstance As New SQLDataLayer.InsuranceDAL
        Return _InsInstance.GetHospInsuranceList(FromDate, ToDate, Policy, Beneficiary)
    End Function
    ''' <summary>
    ''' hdnSlno defaults to empty.
    ''' </summary>
    Public Function GetHospInsuranceDetailList(ByVal HicSlno As String, Optional ByVal hdnSlno As String = "") As DataTable
        Dim _InsInstance As New SQLDataLayer.InsuranceDAL
        Return _InsInstance.GetHospInsuranceDetailList(HicSlno, hdnSlno)
    End Function
    ''' <summary>
    ''' sWord is forwarded as given.
    ''' </summary>
    Public Function GetPatient(ByVal sWord As String) As DataTable
        Dim _InsInstance As New SQLDataLayer.InsuranceDAL
        Return _InsInstance.GetPatient(sWord)

    End Function
    ''' <summary>
    ''' FileID is the only key.
    ''' </summary>
    Public Function GetInsproreqdetl(ByVal FileID As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetInsproreqdetl(FileID)

    End Function
    ''' <summary>
    ''' Returns a typed IndentHospitalSettingsDto.
    ''' </summary>
    Public Function GetHospitalSettings() As IndentHospitalSettingsDto
        Dim _instance As New SQLDataLayer.InsuranceDAL
        Return _instance.GetHospitalSettings()
    End Function
    ''' <summary>
    ''' Returns a String for the collection serial number.
    ''' </summary>
    Public Function CheckForPosting(ByVal rccSlno As String) As String
        Dim _instance As New SQLDataLayer.InsuranceDAL()
        Return _instance.CheckForPosting(rccSlno)

    End Function
    ''' <summary>
    ''' Parameterless; result typed Object.
    ''' </summary>
    Public Function GetDenialCategory()
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetDenialCategory()
    End Function
    ''' <summary>
    ''' Parameterless; result typed Object.
    ''' </summary>
    Public Function GetMultiHospital()
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetMultiHospital()
    End Function
    ''' <summary>
    ''' Routed to PrintCashReceiptDetail, not to a member named GetReceiptDetails.
    ''' </summary>
    Public Function GetReceiptDetails(ByVal receiptno As String, ByVal mhCode As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.PrintCashReceiptDetail(receiptno, mhCode)
    End Function

    ''' <summary>
    ''' Fixes the third DAL argument at DateTime.MinValue, so callers of this method cannot pass a
    ''' date.
    ''' </summary>
    Public Function GetCreditLimit(ByVal PatientNo As String, ByVal CustomerCode As String) As DataTable
        Dim _DAL As New SQLDataLayer.InsuranceDAL
        Return _DAL.GetCreditLimit(PatientNo, CustomerCode, DateTime.MinValue)

    End Function
    ''' <summary>
    ''' Combines collection and receipt DTOs; Type defaults to empty and _OPCreditDTO to Nothing.
    ''' </summary>
    Public Function InsertAllReciept(ByVal _CollcetionDto As CollectionDTO, ByVal _receiptDto As InsuranceDto, Optional ByVal Type As String = "", Optional ByVal _OPCreditDTO As OpCreditDTO = Nothing) As String
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.InsertAllReciept(_CollcetionDto, _receiptDto, Type, _OPCreditDTO)

    End Function
    Public Function GetCreditBillPostDate() As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        ' Called without parentheses, which Visual Basic treats the same as an empty argument
        ' list.
        Return _Instance.GetCreditBillPostDate

    End Function
    ''' <summary>
    ''' Parameterless lookup.
    ''' </summary>
    Public Function GetHospital() As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetHospital()
    End Function
    ''' <summary>
    ''' Parameterless; returns the DAL's table.
    ''' </summary>
    Public Function CheckHospital() As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.CheckHospital()
    End Function
    ''' <summary>
    ''' Both InsSlNo and PatientNo are required.
    ''' </summary>
    Public Function GetPatinsuranceDept(ByVal InsSlNo As String, ByVal PatientNo As String) As DataTable
        Dim _Instance As New SQLDataLayer.InsuranceDAL
        Return _Instance.GetPatinsuranceDept(InsSlNo, PatientNo)
    End Function
End Class
