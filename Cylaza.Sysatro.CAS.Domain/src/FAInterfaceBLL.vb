' Passes finance-interface requests through to a SqlDataLayer FAInterfaceDAL. The requests cover
' Tally posting dates and intermediate-table clean-up, account mappings and their saves,
' monitoring queries over date ranges, and company, branch, book, account-head and voucher access.
' Each public method builds its own FAInterfaceDAL, makes exactly one call on it and returns that
' call's result unchanged, so no state carries over between calls and no call order is enforced
' here. Apart from trimming in two methods, nothing here alters the values handed on. Every Try
' has only a Finally, so exceptions from the data layer reach the caller as thrown.
Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

''' <summary>
''' Declares no fields, so an instance holds nothing between calls and separate calls share nothing
''' inside this class; the only per-call state is the local DAL variable.
''' </summary>
Public Class FAInterfaceBLL

    ''' <summary>
    ''' Returns the DAL's result as a String, not a Date, so a caller that needs a date must parse
    ''' it. Neither argument is trimmed here, unlike HO_CODE in GetTallyCompanies.
    ''' </summary>
    Public Function GetTallyInterfacedate(ByVal HospitalCode As String, ByVal Tallytype As String) As String
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetTallyInterfacedate(HospitalCode, Tallytype)
        Finally

        End Try
    End Function

#Region "Tally Interface"

    ''' <summary>
    ''' HO_CODE is trimmed before it is passed on, so "  H01 " reaches the DAL as "H01", and the
    ''' default "" stays "". Passing Nothing explicitly throws NullReferenceException at .Trim,
    ''' because the call is made on a null reference.
    ''' </summary>
    Public Function GetTallyCompanies(Optional ByVal HO_CODE As String = "") As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetTallyCompanies(HO_CODE.Trim)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Only HO_CODE is trimmed. PostType goes through as given, so " X" and "X" reach the DAL as
    ''' different values.
    ''' </summary>
    Public Function GetTallyPostType(Optional ByVal HO_CODE As String = "", Optional ByVal PostType As String = "") As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetTallyPostType(HO_CODE.Trim, PostType)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' The dates go across as Date values rather than text, which leaves formatting to the DAL. No
    ''' check here that dFromDate is not after dToDate, so a reversed range reaches the DAL
    ''' unchanged.
    ''' </summary>
    Public Function GetTallyInterfaceDetails(ByVal dFromDate As Date, ByVal dToDate As Date, ByVal xXmlType As String, ByVal MhCode As String) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetTallyInterfaceDetails(dFromDate, dToDate, xXmlType, MhCode)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' The Boolean comes straight from the DAL. If the DAL throws, no Boolean is returned and the
    ''' exception goes to the caller, so a False result and a failure are told apart by catching,
    ''' not by the return value.
    ''' </summary>
    Public Function UpdatePostDate(ByVal Type As String, ByVal dPostDate As Date, ByVal MhCode As String) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.UpdatePostDate(Type, dPostDate, MhCode)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' The two dates are Strings here, unlike the Date parameters of the query methods. Their text
    ''' format is therefore set by the caller, and nothing here parses or checks them before they
    ''' are passed on.
    ''' </summary>
    Public Function DeleteTallyIntermediatetables(ByVal Type As String, ByVal postdate As String, ByVal posttodate As String) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.DeleteTallyIntermediatetables(Type, postdate, posttodate)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' All five parameters are Strings and go to the DAL in declared order. Swapping two of them
    ''' still compiles, so positional callers must keep the order Type, mhcode, postdate, usercode,
    ''' firsttime.
    ''' </summary>
    Public Function GetProcedureTallyIntegration(ByVal Type As String, ByVal mhcode As String, ByVal postdate As String, ByVal usercode As String, ByVal firsttime As String) As String
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetProcedureTallyIntegration(Type, mhcode, postdate, usercode, firsttime)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Has the same parameter list as GetProcedureTallyIntegration but calls a separate DAL method.
    ''' Changing one of the two therefore leaves the other's behaviour untouched, and the same
    ''' all-String ordering risk applies.
    ''' </summary>
    Public Function GetProcedureFAPosting(ByVal Type As String, ByVal mhcode As String, ByVal postdate As String, ByVal usercode As String, ByVal firsttime As String) As String
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetProcedureFAPosting(Type, mhcode, postdate, usercode, firsttime)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' DebitCreditType comes first, followed by the same four values GetTallyInterfaceDetails
    ''' takes, so a caller can reuse the same range, type and code to pair detail rows with their
    ''' totals.
    ''' </summary>
    Public Function GetTallyInterfaceTotalAmt(ByVal DebitCreditType As String, ByVal dFromDate As Date, ByVal dToDate As Date, ByVal xXmlType As String, ByVal MhCode As String) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetTallyInterfaceTotalAmt(DebitCreditType, dFromDate, dToDate, xXmlType, MhCode)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Takes a single date rather than a range, unlike its neighbours. Any span the DAL derives
    ''' from it is decided there, not here.
    ''' </summary>
    Public Function GetTableMonitoring(ByVal dFromDate As Date, ByVal xXmlType As String, ByVal MhCode As String) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetTableMonitoring(dFromDate, xXmlType, MhCode)
        Finally
        End Try
    End Function

#End Region


#Region "Tally Mapping"

    ''' <summary>
    ''' The search keyword defaults to Nothing while alltype defaults to "". When both are omitted,
    ''' the DAL receives a null keyword but an empty alltype. A test that compares the keyword with
    ''' "" would not match Nothing, although String.IsNullOrEmpty treats the two alike.
    ''' </summary>
    Public Function GetCustomerMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetCustomerMapping(HospitalCode, bPendingOnly, alltype, strSearchKeywd)
        Finally
        End Try


    End Function

    ''' <summary>
    ''' Same parameter shape as GetCustomerMapping. HospitalCode is not trimmed, so surrounding
    ''' spaces reach the DAL.
    ''' </summary>
    Public Function GetBankMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetBankMapping(HospitalCode, bPendingOnly, alltype, strSearchKeywd)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' ProcCategoryCode and OutletCode come before alltype and the keyword. For example,
    ''' GetIPMapping("H", True, , "O1") leaves ProcCategoryCode as "" and sets OutletCode to "O1",
    ''' with the rest at their defaults.
    ''' </summary>
    Public Function GetIPMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal ProcCategoryCode As String = "", Optional ByVal OutletCode As String = "", Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetIPMapping(HospitalCode, bPendingOnly, ProcCategoryCode, OutletCode, alltype, strSearchKeywd)
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Uses the same order as GetIPMapping, but the keyword parameter is named strKeywd.
    ''' Named-argument calls must use that name, not strSearchKeywd.
    ''' </summary>
    Public Function GetLabMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal ProcCategoryCode As String = "", Optional ByVal OutletCode As String = "", Optional ByVal alltype As String = "", Optional ByVal strKeywd As String = Nothing) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetLabMapping(HospitalCode, bPendingOnly, ProcCategoryCode, OutletCode, alltype, strKeywd)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Both HospitalCode and Stcode are required here; there are no optional defaults to fall back
    ''' on.
    ''' </summary>
    Public Function GetIteamMarking(ByVal HospitalCode As String, ByVal Stcode As String) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetIteamMarking(HospitalCode, Stcode)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' One of the marking lookups keyed by hospital and store code. Each calls its own DAL method,
    ''' so a change to one marking query does not carry over to the others.
    ''' </summary>
    Public Function GetSaleAndTaxMarking(ByVal HospitalCode As String, ByVal Stcode As String) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetSaleAndTaxMarking(HospitalCode, Stcode)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Same two-key lookup as GetSaleAndTaxMarking but through a separate DAL member.
    ''' </summary>
    Public Function GetTaxMarking(ByVal HospitalCode As String, ByVal Stcode As String) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetTaxMarking(HospitalCode, Stcode)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Same two-key lookup again, via its own DAL member.
    ''' </summary>
    Public Function GetSalesMarking(ByVal HospitalCode As String, ByVal Stcode As String) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetSalesMarking(HospitalCode, Stcode)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' The DAL call receives HospitalCode, bPendingOnly, alltype and strKeywd, in that order.
    ''' </summary>
    Public Function GetSupplierMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal ProcCategoryCode As String = "", Optional ByVal alltype As String = "", Optional ByVal strKeywd As String = Nothing) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetSupplierMapping(HospitalCode, bPendingOnly, alltype, strKeywd)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Follows the common mapping-query shape. bPendingOnly is forwarded as a plain Boolean with no
    ''' default, so every caller must choose it.
    ''' </summary>
    Public Function GetUserMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetUserMapping(HospitalCode, bPendingOnly, alltype, strSearchKeywd)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Same mapping-query shape. The optional values pass through untouched, including a Nothing
    ''' keyword.
    ''' </summary>
    Public Function GetOPSurgeryMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetOPSurgeryMapping(HospitalCode, bPendingOnly, alltype, strSearchKeywd)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' The order differs from GetIPMapping: alltype and the keyword come before the outlet and
    ''' procedure codes. GetOPMapping("H", False, "", Nothing, "O1") sets strOutletCode to "O1";
    ''' copying GetIPMapping's positional order would put the codes in the wrong slots.
    ''' </summary>
    Public Function GetOPMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing, Optional ByVal strOutletCode As String = "", Optional ByVal strProcCode As String = "") As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetOPMapping(HospitalCode, bPendingOnly, alltype, strSearchKeywd, strOutletCode, strProcCode)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Same four-parameter mapping query, through its own DAL member.
    ''' </summary>
    Public Function GetDiscountCategoryMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetDiscountCategoryMapping(HospitalCode, bPendingOnly, alltype, strSearchKeywd)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Same four-parameter mapping query, through its own DAL member.
    ''' </summary>
    Public Function GetPettyCashHeadMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetPettyCashHeadMapping(HospitalCode, bPendingOnly, alltype, strSearchKeywd)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' SearchVal defaults to "" and is not trimmed, so any padding a caller adds becomes part of
    ''' the search text the DAL receives.
    ''' </summary>
    Public Function GetCustomerMaster(ByVal HospitalCode As String, Optional ByVal SearchVal As String = "") As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetCustomerMaster(HospitalCode, SearchVal)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Takes no hospital code, unlike GetCustomerMaster. Any narrowing comes only from SearchVal.
    ''' </summary>
    Public Function GetAccountMaster(Optional ByVal SearchVal As String = "") As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetAccountMaster(SearchVal)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Like GetAccountMaster, the only input is the optional search text.
    ''' </summary>
    Public Function GetProcedures(Optional ByVal SearchVal As String = "") As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetProcedures(SearchVal)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Like GetAccountMaster, the only input is the optional search text.
    ''' </summary>
    Public Function GetBillCounterMaster(Optional ByVal SearchVal As String = "") As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetBillCounterMaster(SearchVal)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' stcode is optional, defaulting to "", and is passed on untrimmed.
    ''' </summary>
    Public Function StoreVat(Optional ByVal stcode As String = "") As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.StoreVat(stcode)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' The hospital code is the only filter; it is forwarded without trimming or checks.
    ''' </summary>
    Public Function GetMarkingScreen(ByVal HospitalCode As String) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetMarkingScreen(HospitalCode)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Forwards to the DAL member StoreMaster, not to a member of the same name as this method.
    ''' Look for StoreMaster when tracing this call into the data layer.
    ''' </summary>
    Public Function GetStoreMaster(Optional ByVal stcode As String = "") As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.StoreMaster(stcode)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' The DAL receives the caller's own list instance, because a ByVal list parameter passes the
    ''' reference. Nothing and empty lists are not checked here and reach the DAL as given; the
    ''' Boolean result is the DAL's.
    ''' </summary>
    Public Function SaveCustomerMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveCustomerMapping(_FaAccMapList)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Saves through the DAL's bank-mapping member. The same list-reference and no-validation rules
    ''' as SaveCustomerMapping apply.
    ''' </summary>
    Public Function SaveBankMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveBankMapping(_FaAccMapList)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Same list-in, Boolean-out pattern, routed to the IP mapping save.
    ''' </summary>
    Public Function SaveIPMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveIPMapping(_FaAccMapList)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Same list-in, Boolean-out pattern, routed to the lab mapping save.
    ''' </summary>
    Public Function SaveLabMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveLabMapping(_FaAccMapList)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Same list-in, Boolean-out pattern, routed to the supplier mapping save.
    ''' </summary>
    Public Function SaveSupplierMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveSupplierMapping(_FaAccMapList)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Same list-in, Boolean-out pattern, routed to the user mapping save.
    ''' </summary>
    Public Function SaveUserMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveUserMapping(_FaAccMapList)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Same list-in, Boolean-out pattern, routed to the OP surgery mapping save.
    ''' </summary>
    Public Function SaveOPSurgeryMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveOPSurgeryMapping(_FaAccMapList)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Same list-in, Boolean-out pattern, routed to the OP mapping save.
    ''' </summary>
    Public Function SaveOPMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveOPMapping(_FaAccMapList)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Same list-in, Boolean-out pattern, routed to the discount category mapping save.
    ''' </summary>
    Public Function SaveDiscountCategoryMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveDiscountCategoryMapping(_FaAccMapList)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Same list-in, Boolean-out pattern, routed to the petty cash head mapping save.
    ''' </summary>
    Public Function SavePettyCashHeadMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SavePettyCashHeadMapping(_FaAccMapList)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Takes a list of FICashAc rather than FAAccountMapDto, so it cannot be fed the lists the
    ''' mapping saves use.
    ''' </summary>
    Public Function SaveCashAc(ByVal __CashListDto As List(Of FICashAc)) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveCashAc(__CashListDto)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Takes a list of FICreditAc; as with the other saves, the list reaches the DAL unchecked.
    ''' </summary>
    Public Function SaveCreditAc(ByVal _CreditListDto As List(Of FICreditAc)) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveCreditAc(_CreditListDto)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Takes a list of FIBankAc, which is separate from the bank-mapping list that SaveBankMapping
    ''' takes.
    ''' </summary>
    Public Function SaveBankAc(ByVal _BankListDto As List(Of FIBankAc)) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveBankAc(_BankListDto)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Takes no arguments, so whatever the DAL returns is the complete settings result; no
    ''' filtering happens here.
    ''' </summary>
    Public Function GetTallySettings() As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetTallySettings()
        Finally
        End Try
    End Function

    ''' <summary>
    ''' typeid is a String and goes through unchanged, so numeric-looking ids are compared however
    ''' the DAL compares text.
    ''' </summary>
    Public Function GetTallyNarrations(ByVal typeid As String) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetTallyNarrations(typeid)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Despite the parameter name, this takes one FAGeneralJournalMappingDto, not a list.
    ''' </summary>
    Public Function SaveTallyGenSettings(ByVal _FaAccMapList As FAGeneralJournalMappingDto) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveTallyGenSettings(_FaAccMapList)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Takes a single FANarration object, not a list, and returns the DAL's Boolean.
    ''' </summary>
    Public Function SaveTallyNarration(ByVal _FaAccMapList As FANarration) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveTallyNarration(_FaAccMapList)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Declared without an As clause, so the result is typed Object and callers must cast it. It
    ''' passes the literal "" to FillDataAccountMaster, and there is no parameter for supplying
    ''' another value.
    ''' </summary>
    Public Function FillData()
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.FillDataAccountMaster("")
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Returns Object, since no return type is declared. The real type depends entirely on what the
    ''' DAL hands back.
    ''' </summary>
    Public Function GetPostingType()
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetPostingType()
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Another Object-typed getter with no inputs, forwarding one DAL call.
    ''' </summary>
    Public Function GetTaxOrStore()
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetTaxOrStore()
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Object-typed getter; any conversion to a table or list is left to the caller.
    ''' </summary>
    Public Function GetDrowAccounts()
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetDrowAccounts()
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Object-typed getter; the caller must cast to the type the DAL actually returns.
    ''' </summary>
    Public Function GetBankAccounts()
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetBankAccounts()
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Object-typed getter with no parameters, routed to the bank payment type query.
    ''' </summary>
    Public Function GetBankPaymentType()
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetBankPaymentType()
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Object-typed getter with no parameters, routed to the credit payment type query.
    ''' </summary>
    Public Function GetCreditPaymentType()
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetCreditPaymentType()
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Object-typed getter with no parameters, routed to the credit accounts query.
    ''' </summary>
    Public Function GetCreditAccounts()
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetCreditAccounts()
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Object-typed read counterpart of SaveParameterSettings, which takes an FAInterfaceDto. This
    ''' getter's declaration does not promise that same type back.
    ''' </summary>
    Public Function GetParameterSettings()
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetParameterSettings()
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Takes a list of FIPurchaseTax; the Boolean result is whatever the DAL reports.
    ''' </summary>
    Public Function SaveStoremark(ByVal FAInterfacePurList As List(Of FIPurchaseTax)) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveStoremark(FAInterfacePurList)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Takes a list of FLTaxMarking and forwards it unchanged.
    ''' </summary>
    Public Function SaveItemTax(ByVal FAInterfaceTaxList As List(Of FLTaxMarking)) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveItemTax(FAInterfaceTaxList)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Takes a list of FLIteamSalePh and forwards it unchanged.
    ''' </summary>
    Public Function SaveTaxPharmacy(ByVal FAInterfaceTaxPhList As List(Of FLIteamSalePh)) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveTaxPharmacy(FAInterfaceTaxPhList)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Saves one FAInterfaceDto. There is no list form, so several settings objects mean several
    ''' calls.
    ''' </summary>
    Public Function SaveParameterSettings(ByVal _param As FAInterfaceDto) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveParameterSettings(_param)
        Finally

        End Try
    End Function

#End Region

#Region "Table Monitoring"

    ''' <summary>
    ''' The four monitoring inputs match GetTallyInterfaceDetails, so the same range, type and code
    ''' can be reused across these consolidated queries.
    ''' </summary>
    Public Function GetOPConsolidateCashBills(ByVal dFromDate As Date, ByVal dToDate As Date, ByVal xXmlType As String, ByVal MhCode As String) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetOPConsolidateCashBills(dFromDate, dToDate, xXmlType, MhCode)
        Finally
            ' Runs after the Return expression has already been evaluated, so clearing the local
            ' reference does not affect the table handed back to the caller.
            _Dal = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same monitoring inputs; this Finally also clears the local reference after the result is
    ''' taken.
    ''' </summary>
    Public Function GetCautionDepositConsolidated(ByVal dFromDate As Date, ByVal dToDate As Date, ByVal xXmlType As String, ByVal MhCode As String) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetCautionDepositConsolidated(dFromDate, dToDate, xXmlType, MhCode)
        Finally
            _Dal = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same four monitoring inputs, forwarded to the advance receipts query.
    ''' </summary>
    Public Function GetAdvanceReceipts(ByVal dFromDate As Date, ByVal dToDate As Date, ByVal xXmlType As String, ByVal MhCode As String) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetAdvanceReceipts(dFromDate, dToDate, xXmlType, MhCode)
        Finally
            _Dal = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Same four monitoring inputs, forwarded to the IP cash consolidated query.
    ''' </summary>
    Public Function GetIPCashConsolidated(ByVal dFromDate As Date, ByVal dToDate As Date, ByVal xXmlType As String, ByVal MhCode As String) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetIPCashConsolidated(dFromDate, dToDate, xXmlType, MhCode)
        Finally
            _Dal = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Bill-to-bill query for OP credit. It uses the same inputs and has no range check here.
    ''' </summary>
    Public Function GetOPCreditBilltoBill(ByVal dFromDate As Date, ByVal dToDate As Date, ByVal xXmlType As String, ByVal MhCode As String) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetOPCreditBilltoBill(dFromDate, dToDate, xXmlType, MhCode)
        Finally
            _Dal = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Bill-to-bill query for IP credit. Dates pass as Date values, not text.
    ''' </summary>
    Public Function GetIPCreditBilltoBill(ByVal dFromDate As Date, ByVal dToDate As Date, ByVal xXmlType As String, ByVal MhCode As String) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetIPCreditBilltoBill(dFromDate, dToDate, xXmlType, MhCode)
        Finally
            _Dal = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collection query for OP credit, with the same four inputs passed straight through.
    ''' </summary>
    Public Function GetOPCreditCollectionBtB(ByVal dFromDate As Date, ByVal dToDate As Date, ByVal xXmlType As String, ByVal MhCode As String) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetOPCreditCollectionBtB(dFromDate, dToDate, xXmlType, MhCode)
        Finally
            _Dal = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Has the mapping-query shape rather than the monitoring shape, and its Finally is empty,
    ''' unlike the monitoring methods around it.
    ''' </summary>
    Public Function GetProcedureCategoryMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetProcedureCategoryMapping(HospitalCode, bPendingOnly, alltype, strSearchKeywd)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Save partner of GetProcedureCategoryMapping. The list is forwarded unchecked and the DAL's
    ''' Boolean is returned.
    ''' </summary>
    Public Function SaveProcedureCategoryMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveProcedureCategoryMapping(_FaAccMapList)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Collection query for IP credit, with the same inputs as the OP collection query.
    ''' </summary>
    Public Function GetIPCreditCollectionBtB(ByVal dFromDate As Date, ByVal dToDate As Date, ByVal xXmlType As String, ByVal MhCode As String) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetIPCreditCollectionBtB(dFromDate, dToDate, xXmlType, MhCode)
        Finally
            _Dal = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same mapping-query shape. The keyword defaults to Nothing, not "".
    ''' </summary>
    Public Function GetHospitalIncomeGroupMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetHospitalIncomeGroupMapping(HospitalCode, bPendingOnly, alltype, strSearchKeywd)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Save partner of GetHospitalIncomeGroupMapping, with the same list-reference behaviour as the
    ''' other saves.
    ''' </summary>
    Public Function SaveHospitalIncomeGroupMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveHospitalIncomeGroupMapping(_FaAccMapList)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Saves one FAAccountMapDto rather than a list. Nothing here runs CheckAccountExistance first.
    ''' </summary>
    Public Function SaveAccountInfo(ByVal _FAAccountMappingDto As FAAccountMapDto) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveAccountInfo(_FAAccountMappingDto)
        Finally

        End Try

    End Function

    ''' <summary>
    ''' The keyword defaults to "" here, not Nothing as in the mapping queries, so an omitted
    ''' keyword reaches the DAL as an empty string.
    ''' </summary>
    Public Function GetAccountsDetials(Optional ByVal strSearchKeywd As String = "") As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetAccountsDetials(strSearchKeywd)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Takes the whole DTO rather than a key. Which fields identify the account is decided in the
    ''' DAL.
    ''' </summary>
    Public Function DeleteAccount(ByVal _FAAccountMappingDto As FAAccountMapDto) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.DeleteAccount(_FAAccountMappingDto)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Only reports a Boolean from the DAL. A caller that wants a check before saving must make
    ''' both calls itself, and nothing here holds the data steady between them.
    ''' </summary>
    Public Function CheckAccountExistance(ByVal _FAAccountMappingDto As FAAccountMapDto) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.CheckAccountExistance(_FAAccountMappingDto)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' IP cash bill-to-bill query. Its Finally clears the local reference, matching the other
    ''' monitoring queries.
    ''' </summary>
    Public Function GetIPCashBillToBill(ByVal dFromDate As Date, ByVal dToDate As Date, ByVal xXmlType As String, ByVal MhCode As String) As System.Data.DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetIPCashBillToBill(dFromDate, dToDate, xXmlType, MhCode)
        Finally
            _Dal = Nothing
        End Try
    End Function

#End Region

#Region "Account Interface - Tally"

    ''' <summary>
    ''' Takes no arguments and returns the DAL's table as is.
    ''' </summary>
    Public Function GetAllCompanies() As DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL()
            Return _Dal.GetAllCompanies()
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Like GetAllCompanies, it takes no filter.
    ''' </summary>
    Public Function GetAllBranches() As DataTable

        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL()
            Return _Dal.GetAllBranches()
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Count defaults to 50 and PageNumber to 1, so GetAllBooks(3) asks the DAL for (3, 50, 1).
    ''' Zero or negative values are not checked here.
    ''' </summary>
    Public Function GetAllBooks(ByVal BranchCode As Integer, Optional ByVal Count As Integer = 50, Optional ByVal PageNumber As Integer = 1) As DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL()
            Return _Dal.GetAllBooks(BranchCode, Count, PageNumber)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Uses the same paging defaults as GetAllBooks; GetAllAccountHeads(3, 20, 2) passes those
    ''' three values unchanged.
    ''' </summary>
    Public Function GetAllAccountHeads(ByVal BranchCode As Integer, Optional ByVal Count As Integer = 50, Optional ByVal PageNumber As Integer = 1) As DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL()
            Return _Dal.GetAllAccountHeads(BranchCode, Count, PageNumber)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Uses the same paging defaults, forwarded without validation.
    ''' </summary>
    Public Function GetAllCostCentres(ByVal BranchCode As Integer, Optional ByVal Count As Integer = 50, Optional ByVal PageNumber As Integer = 1) As DataTable
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL()
            Return _Dal.GetAllCostCentres(BranchCode, Count, PageNumber)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns whatever list the DAL gives back, so callers should read results from the return
    ''' value rather than rely on changes to their input list.
    ''' </summary>
    Public Function CreateVoucher(ByVal vouchers As List(Of Voucher)) As List(Of Voucher)
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL()
            Return _Dal.CreateVoucher(vouchers)
        Finally
            _Dal = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes a list of FAAccountHeadDto and returns the DAL's Boolean.
    ''' </summary>
    Public Function SaveAccountHeads(ByVal accountHeads As List(Of FAAccountHeadDto)) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveAccountHeads(accountHeads)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' No return type is declared, so the result is Object; the DAL decides what is returned.
    ''' </summary>
    Public Function ImportTallyHeads(ByVal accountHeads As List(Of FAAccountHeadDto))

        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.ImportTallyHeads(accountHeads)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Also Object-typed. It takes the head list and an optional search text, which defaults to ""
    ''' and is passed on untrimmed.
    ''' </summary>
    Public Function GetTallyHeadsNotInAccounts(ByVal accountHeads As List(Of FAAccountHeadDto), Optional ByVal SearchVal As String = "")

        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.GetTallyHeadsNotInAccounts(accountHeads, SearchVal)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Saves a single FAAccountHeadDto, the one-item form next to SaveAccountHeads.
    ''' </summary>
    Public Function SaveTallyAccountHeads(ByVal _FAAccountMappingDto As FAAccountHeadDto) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.SaveTallyAccountHeads(_FAAccountMappingDto)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Existence check for a single head. As with CheckAccountExistance, nothing here links it to
    ''' the save.
    ''' </summary>
    Public Function CheckTallyAccountExistance(ByVal _FAAccountMappingDto As FAAccountHeadDto) As Boolean
        Dim _Dal As FAInterfaceDAL = Nothing
        Try
            _Dal = New Cylaza.Sysatro.CAS.SqlDataLayer.FAInterfaceDAL
            Return _Dal.CheckTallyAccountExistance(_FAAccountMappingDto)
        Finally

        End Try
    End Function
#End Region

End Class
