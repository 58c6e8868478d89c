' Serves inpatient credit-note work by forwarding every call to IPcreditnoteDAL and returning its
' DataTable, String, Double or Boolean result unchanged. The methods group by key. Bill lookup
' uses bill number and date. Bill sections are fetched by dmcslno. Setup lookups are scoped by
' mhcode. Saved entries are reloaded through the searchload methods by ricslno. Each method
' creates its own data-layer object. Any coordination between calls, such as adding and later
' removing a transaction block, is therefore left to the caller.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class IPcreditnoteBLL
    ''' <summary>
    ''' Keyed by bill number together with bill date, unlike the Fetch methods below, which take a
    ''' dmcslno.
    ''' </summary>
    Public Function GET_DMCSLNO(ByVal billno As String, ByVal billdate As Date) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.GET_DMCSLNO(billno, billdate)
    End Function
    ''' <summary>
    ''' Scoped by mhcode and also narrowed by bill type. GET_RICSLNO, Getparamsettings and
    ''' Blockposteddata take mhcode alone.
    ''' </summary>
    Public Function GET_RINO(ByVal billtype As String, ByVal mhcode As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.GET_RINO(billtype, mhcode)
    End Function
    Public Function GET_RICSLNO(ByVal mhcode As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.GET_RICSLNO(mhcode)
    End Function
    ''' <summary>
    ''' Takes no arguments, so the result depends only on the data layer and database state.
    ''' </summary>
    Public Function GET_FINYEAR() As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.GET_FINYEAR()
    End Function
    ''' <summary>
    ''' Returns a String rather than a Boolean, so callers must interpret the value the data layer
    ''' gives. InsertTransactionBlock and RemoveTransactionBlock take a whole IPCreditNoteDto and
    ''' return Boolean instead.
    ''' </summary>
    Public Function CheckTransactionBlock(ByVal dmcslno As String) As String
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.CheckTransactionBlock(dmcslno)
    End Function

    ''' <summary>
    ''' FetchDisBillDetails through FetchVisitDetailsSearch all take the same dmcslno, so one key
    ''' loads every one of these tables.
    ''' </summary>
    Public Function FetchDisBillDetails(ByVal dmcslno As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.FetchDisBillDetails(dmcslno)
    End Function
    Public Function FetchRoomRentDetails(ByVal dmcslno As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.FetchRoomRentDetails(dmcslno)
    End Function
    Public Function FetchServicesDetails(ByVal dmcslno As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.FetchServicesDetails(dmcslno)
    End Function
    ''' <summary>
    ''' The Search variants take the same dmcslno as their plain counterparts; only the DAL method
    ''' called differs.
    ''' </summary>
    Public Function FetchServicesDetailSearch(ByVal dmcslno As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.FetchServicesDetailSearch(dmcslno)
    End Function
    Public Function FetchVisitDetails(ByVal dmcslno As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.FetchVisitDetails(dmcslno)
    End Function
    Public Function FetchVisitDetailsSearch(ByVal dmcslno As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.FetchVisitDetailsSearch(dmcslno)
    End Function
    ''' <summary>
    ''' FetchVisitcode, FetchPharmcode and FetchPastrycode are keyed by mhcode, not by a bill.
    ''' </summary>
    Public Function FetchVisitcode(ByVal mhcode As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.FetchVisitcode(mhcode)
    End Function
    Public Function FetchPharmcode(ByVal mhcode As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.FetchPharmcode(mhcode)
    End Function
    Public Function FetchPharmDetails(ByVal dmcslno As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.FetchPharmDetails(dmcslno)
    End Function
    Public Function FetchGenbillDetails(ByVal dmcslno As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.FetchGenbillDetails(dmcslno)
    End Function
    
    Public Function FetchSurgeryDetailstop(ByVal dmcslno As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.FetchSurgeryDetailstop(dmcslno)
    End Function

    ''' <summary>
    ''' Returns one Double for PCCODE within the given dmcslno. PDCODE defaults to an empty string
    ''' and is passed through as such.
    ''' </summary>
    Public Function FetchSurgeryRATEDetailstop(ByVal PCCODE As String, ByVal dmcslno As String, Optional ByVal PDCODE As String = "") As Double
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.FetchSurgeryRATEDetailstop(PCCODE, dmcslno, PDCODE)
    End Function


    ''' <summary>
    ''' Keyed by srslno rather than dmcslno, unlike the other surgery fetch methods.
    ''' </summary>
    Public Function FetchSurgeryDetailsBottom(ByVal srslno As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.FetchSurgeryDetailsBottom(srslno)
    End Function
    ''' <summary>
    ''' Hands the whole IPCreditNoteDto to the data layer and returns its String result without
    ''' inspecting it.
    ''' </summary>
    Public Function savetomaster(ByVal objmast As Core.IPCreditNoteDto) As String
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.savetomaster(objmast)
    End Function
    Public Function Getparamsettings(ByVal mhcode As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.Getparamsettings(mhcode)
    End Function
    Public Function GetDiscountAuthority() As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.GetDiscountAuthority()
    End Function

    Public Function GetInsurance() As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.GetInsurance()
    End Function
    Public Function GetCustomer() As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.GetCustomer()
    End Function
    ''' <summary>
    ''' SearchData takes only a free filter, while SearchInsuranceData also narrows by inscode.
    ''' </summary>
    Public Function SearchData(ByVal Filter As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.SearchData(Filter)
    End Function
    Public Function SearchInsuranceData(ByVal Filter As String, ByVal inscode As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.SearchInsuranceData(Filter, inscode)
    End Function
    ''' <summary>
    ''' _filter defaults to an empty string, which the data layer receives as is.
    ''' </summary>
    Public Function SearchCreditNote(Optional ByVal _filter As String = "") As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.SearchCreditNote(_filter)
    End Function
    ''' <summary>
    ''' The searchload methods and getrefundamountdetails are all keyed by ricslno, so a single
    ''' ricslno reloads each section.
    ''' </summary>
    Public Function searchloadroomdetails(ByVal ricslno As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.searchloadroomdetails(ricslno)
    End Function
    Public Function searchloadservicedetails(ByVal ricslno As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.searchloadservicedetails(ricslno)
    End Function
    Public Function searchloadvisittype(ByVal ricslno As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.searchloadvisittype(ricslno)
    End Function
    Public Function getrefundamountdetails(ByVal ricslno As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.getrefundamountdetails(ricslno)
    End Function
    Public Function searchloadsurgerytop(ByVal ricslno As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.searchloadsurgerytop(ricslno)
    End Function
    Public Function searchloadsurgerybottom(ByVal ricslno As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.searchloadsurgerybottom(ricslno)
    End Function
    Public Function searchloadbill(ByVal ricslno As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.searchloadbill(ricslno)
    End Function
    Public Function searchloadpharmacy(ByVal ricslno As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.searchloadpharmacy(ricslno)
    End Function

    Public Function Blockposteddata(ByVal mhcode As String) As String
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.Blockposteddata(mhcode)
    End Function

    ''' <summary>
    ''' Only RIC_SLNO, ptno, usercode and remarks are required. cucode, paymenttype, netamount and
    ''' billno default to empty strings, and netamount is passed as a String, not as a number. The
    ''' String result comes straight from the data layer.
    ''' </summary>
    Public Function Billcancel(ByVal RIC_SLNO As String, ByVal ptno As String, ByVal usercode As String, ByVal remarks As String, Optional ByVal cucode As String = "", Optional ByVal paymenttype As String = "", Optional ByVal netamount As String = "", Optional ByVal billno As String = "") As String
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.Billcancel(RIC_SLNO, ptno, usercode, remarks, cucode, paymenttype, netamount, billno)
    End Function

    ''' <summary>
    ''' Insert and Remove are separate calls on separate DAL instances. Nothing in this class
    ''' removes a block that InsertTransactionBlock added; the caller must call
    ''' RemoveTransactionBlock itself.
    ''' </summary>
    Public Function InsertTransactionBlock(ByVal Obj_IPCreditNotedto As IPCreditNoteDto) As Boolean
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.InsertTransactionBlock(Obj_IPCreditNotedto)
    End Function


    Public Function RemoveTransactionBlock(ByVal Obj_IPCreditNotedto As IPCreditNoteDto) As Boolean
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.RemoveTransactionBlock(Obj_IPCreditNotedto)
    End Function
    Public Function FetchPastrycode(ByVal mhcode As String) As DataTable
        Dim ipcreditnoteDAL As New IPcreditnoteDAL
        Return ipcreditnoteDAL.FetchPastrycode(mhcode)
    End Function

End Class
