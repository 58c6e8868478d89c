' Backs the outpatient visit-close workflow by forwarding each request to a new OPVisitCloseDAL
' and returning the result as-is. It covers listing visits to close or still pending, reading
' bills, receipts and visit details, and saving closures. Saving has two entry points that take
' the same OPVisitCloseDto list and mode. The caller picks one depending on whether the rows came
' from the visit list or the pending list. No state is held between calls.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Public Class OPVisitCloseBLL
    ''' <summary>
    ''' _SubFilter defaults to an empty string and is always forwarded, so the data layer gets two
    ''' arguments even when the caller supplies one.
    ''' </summary>
    Public Function GetVisitList(ByVal _Filter As String, Optional ByVal _SubFilter As String = "") As DataTable
        Dim OPVisitCloseDAL As New SqlDataLayer.OPVisitCloseDAL
        Return OPVisitCloseDAL.GetVisitList(_Filter, _SubFilter)
    End Function
    Public Function GetVisitPendingList(ByVal _Filter As String) As DataTable
        Dim OPVisitCloseDAL As New SqlDataLayer.OPVisitCloseDAL
        Return OPVisitCloseDAL.GetVisitPendingList(_Filter)
    End Function
    ''' <summary>
    ''' sfrom defaults to "" and is passed on every call. Note that the argument order here is
    ''' vscslno then docode, which is the reverse of GetBillstatus in the reopen layer.
    ''' </summary>
    Public Function GetOPBills(ByVal vscslno As String, ByVal docode As String, Optional ByVal sfrom As String = "") As DataTable
        Dim OPVisitCloseDAL As New SqlDataLayer.OPVisitCloseDAL

        Return OPVisitCloseDAL.GetOPBills(vscslno, docode, sfrom)

    End Function

    Public Function GetBillDetails(ByVal vscslno As String, ByVal ptno As String) As DataTable
        Dim OPVisitCloseDAL As New SqlDataLayer.OPVisitCloseDAL
        Return OPVisitCloseDAL.GetBillDetails(vscslno, ptno)


    End Function
    ''' <summary>
    ''' Returns a single String rather than a table, keyed by the unique visit serial.
    ''' </summary>
    Public Function GetVisitDetails(ByVal VSCSLNOUNIQ As String) As String
        Dim OPVisitCloseDAL As New SqlDataLayer.OPVisitCloseDAL
        Return OPVisitCloseDAL.GetVisitDetails(VSCSLNOUNIQ)


    End Function

    Public Function GetRecieptDetails(ByVal VSCSLNO As String) As DataTable
        Dim OPVisitCloseDAL As New SqlDataLayer.OPVisitCloseDAL
        Return OPVisitCloseDAL.GetRecieptDetails(VSCSLNO)

    End Function

    ''' <summary>
    ''' mode defaults to "" and is forwarded untouched. The whole list goes to the data layer in one
    ''' call.
    ''' </summary>
    Public Function SaveVisitCloseEntry(ByVal VisitList As List(Of OPVisitCloseDto), Optional _
                                   ByVal mode As String = "") As Boolean
        Dim OPVisitCloseDAL As New SqlDataLayer.OPVisitCloseDAL
        Return OPVisitCloseDAL.SaveVisitCloseEntry(VisitList, mode)

    End Function

    Public Function SaveVisitCloseEntryfromPendingList(ByVal VisitList As List(Of OPVisitCloseDto), Optional _
                                   ByVal mode As String = "") As Boolean
        Dim OPVisitCloseDAL As New SqlDataLayer.OPVisitCloseDAL
        Return OPVisitCloseDAL.SaveVisitCloseEntryfromPendingList(VisitList, mode)

    End Function
    ''' <summary>
    ''' Returns the data layer's date as a String with no parsing or formatting applied here.
    ''' </summary>
    Public Function GetDate() As String
        Dim OPVisitCloseDAL As New SqlDataLayer.OPVisitCloseDAL
        Return OPVisitCloseDAL.GetDate()

    End Function

End Class
