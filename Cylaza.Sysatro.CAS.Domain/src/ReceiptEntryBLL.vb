' Handles receipt entry work by delegating every call to ReceiptEntryDAL. The calls cover serial
' and receipt number generation, lookups of admissions, advances, receipts, banks and payment
' types, saving and deleting receipts, track log entries and cash close checks. Each method
' creates a new data-layer object, forwards its arguments unchanged and returns the String,
' Boolean or DataTable it receives. No field or cache is kept, so values from the GEN_ methods are
' not remembered here. Any ordering of generating, saving and logging is left to the caller and
' the data layer.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Public Class ReceiptEntryBLL

    ''' <summary>
    ''' The Boolean is the data layer's answer for the given dmcslno, with no extra checks added
    ''' here.
    ''' </summary>
    Public Function Checksystem(ByVal dmcslno As String) As Boolean

        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.Checksystem(dmcslno)

    End Function
    ''' <summary>
    ''' The result comes back as a string. Callers that read it as an amount or flag must handle
    ''' whatever text the data layer returns.
    ''' </summary>
    Public Function Getpastrydueinfo(ByVal mhcode As String) As String
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.Getpastrydueinfo(mhcode)
    End Function
    Public Function Getipc_dispassissuereq(ByVal mhcode As String) As String
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.Getipc_dispassissuereq(mhcode)
    End Function
    Public Function Getpastrydueamnt(ByVal ipno As String, ByVal mhcode As String) As String
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.Getpastrydueamnt(ipno, mhcode)
    End Function

    ''' <summary>
    ''' Each call asks the data layer afresh, and nothing is held between calls.
    ''' </summary>
    Public Function GEN_IRCSLNO(ByVal mhcode As String) As String
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.GEN_IRCSLNO(mhcode)
    End Function
    ''' <summary>
    ''' Takes no arguments, so its value depends only on what the data layer reads.
    ''' </summary>
    Public Function GEN_FINYEAR() As String
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.GEN_FINYEAR()
    End Function

    Public Function GEN_RECEIPT_NO(ByVal ipcncode As String) As String
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.GEN_RECEIPT_NO(ipcncode)
    End Function

    ''' <summary>
    ''' The date range goes through as given. This layer neither checks that fromdate precedes
    ''' todate nor strips time parts.
    ''' </summary>
    Public Function GetIpAdmiss(ByVal fromdate As DateTime, ByVal todate As DateTime) As DataTable
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.GetIpAdmiss(fromdate, todate)
    End Function
    Public Function GetIpAdvance(ByVal fromdate As DateTime, ByVal todate As DateTime) As DataTable
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.GetIpAdvance(fromdate, todate)
    End Function

    Public Function GetIpReceipt(ByVal mhcode As String, ByVal fromdate As DateTime, ByVal todate As DateTime) As DataTable
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.GetIpReceipt(mhcode, fromdate, todate)
    End Function

    ''' <summary>
    ''' Bill number, type and date are forwarded in this order. GetdataAdv takes the same three
    ''' arguments.
    ''' </summary>
    Public Function Getdatacash(ByVal bilno As String, ByVal type As String, ByVal billdate As DateTime) As DataTable
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.Getdatacash(bilno, type, billdate)
    End Function

    Public Function Getdatacashsrch(ByVal dmcslno As String) As DataTable
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.Getdatacashsrch(dmcslno)
    End Function

    Public Function GetPatDetcash(ByVal ipno As String) As DataTable
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.GetPatDetcash(ipno)
    End Function

    Public Function GetDmslnocash(ByVal dmcslno As String) As DataTable
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.GetDmslnocash(dmcslno)
    End Function

    Public Function GetAuthority() As DataTable
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.GetAuthority()
    End Function

    Public Function GetCategory() As DataTable
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.GetCategory()
    End Function
    Public Function GetBankDetails() As DataTable
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.GetBankDetails()
    End Function

    Public Function GetSwipMachine() As DataTable
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.GetSwipMachine()
    End Function
    ''' <summary>
    ''' Omitting bp_code sends an empty string to the data layer.
    ''' </summary>
    Public Function GetBankPaymenttype(Optional bp_code As String = "") As DataTable
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.GetBankPaymenttype(bp_code)
    End Function
    Public Function GetdataAdv(ByVal bilno As String, ByVal type As String, ByVal billdate As DateTime) As DataTable
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.GetdataAdv(bilno, type, billdate)
    End Function
    Public Function GetdataAdvsrch(ByVal arslno As String) As DataTable
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.GetdataAdvsrch(arslno)
    End Function
    ''' <summary>
    ''' Returns the data layer's string result unchanged, and no exception handling wraps the save.
    ''' </summary>
    Public Function SaveIpReceipt(obj_rcptnty As ReceiptEntryDto) As String
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.SaveIpReceipt(obj_rcptnty)
    End Function
    ''' <summary>
    ''' The DTO is forwarded together with ipno, the remarks and the patient name, in that order.
    ''' </summary>
    Public Function Sendreq(ByVal obj_rcptnty As ReceiptEntryDto, ByVal ipno As String, ByVal rmrks As String, ByVal ptname As String) As Boolean
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.Sendreq(obj_rcptnty, ipno, rmrks, ptname)
    End Function

    ''' <summary>
    ''' sReason defaults to an empty string, so a delete without a reason still reaches the data
    ''' layer, carrying that empty value along with lmtMode.
    ''' </summary>
    Public Function deleteIPreceipt(ByVal ircslno As String, ByVal lmtMode As String, Optional ByVal sReason As String = "") As String
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.deleteIPreceipt(ircslno, lmtMode, sReason)
    End Function

    Public Function SearchResult(ByVal ircslno As String) As DataTable
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.SearchResult(ircslno)
    End Function

    Public Function Getvsession() As DataTable
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.Getvsession()
    End Function
    ''' <summary>
    ''' Inserttracklog and Deletetracklog both take a ReceiptEntryDto and return the data layer's
    ''' Boolean unchanged.
    ''' </summary>
    Public Function Inserttracklog(ByVal obj_rcptnty As ReceiptEntryDto) As Boolean
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.Inserttracklog(obj_rcptnty)
    End Function

    Public Function Deletetracklog(ByVal obj_rcptnty As ReceiptEntryDto) As Boolean
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.Deletetracklog(obj_rcptnty)
    End Function

    ''' <summary>
    ''' The Y and N variants take different keys. This one takes a user code, a serial and a date,
    ''' while ChkcashclosedoneN takes a cncode and a serial.
    ''' </summary>
    Public Function ChkcashclosedoneY(ByVal USCODE As String, ByVal IRCSLNO As String, ByVal IRDDATE As DateTime) As String
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.ChkcashclosedoneY(USCODE, IRCSLNO, IRDDATE)
    End Function
    Public Function ChkcashclosedoneN(ByVal cncode As String, ByVal IRCSLNO As String) As String
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.ChkcashclosedoneN(cncode, IRCSLNO)
    End Function
    Public Function Getcashclosehospital(ByVal mhcode As String) As String
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.Getcashclosehospital(mhcode)
    End Function

    ''' <summary>
    ''' The count comes back as a string, not a number.
    ''' </summary>
    Public Function GetIPPATIENTRELEASEREQcount(ByVal ipno As String) As String
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.GetIPPATIENTRELEASEREQcount(ipno)
    End Function


    ''' <summary>
    ''' No parameters are passed; the result depends only on the data layer.
    ''' </summary>
    Public Function CheckCreditcardExpdt() As String
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.CheckCreditcardExpdt()
    End Function

    Public Function CheckTransactionBlock(ByVal dmcslno As String) As String
        Dim _ReceiptEntryDAL As New ReceiptEntryDAL()
        Return _ReceiptEntryDAL.CheckTransactionBlock(dmcslno)
    End Function


End Class
