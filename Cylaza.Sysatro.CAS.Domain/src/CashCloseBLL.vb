' Cash-closing operations pass straight through to the data layer. Every method creates a new
' CashCloseDAL and returns its result. They cover currencies and denominations, a user's start
' date, saving a close, listing, printing, verification and editing denominations. Several methods
' declare no return type, so in Visual Basic they return Object and callers must cast the result
' themselves. No state is held between calls.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Data.OracleClient

Public Class CashCloseBLL
    Public Function GetCurrency() As DataTable
        Dim _CashCloseDAL As New CashCloseDAL
        Return _CashCloseDAL.GetCurrency()
    End Function
    ''' <summary>
    ''' An empty CashCloseSerial is the default and is forwarded as it is; the DAL decides how a
    ''' given serial changes the denominations returned.
    ''' </summary>
    Public Function GetCurrencyDenominations(ByVal sCurrencyCode As String, Optional ByVal CashCloseSerial As String = "") As DataTable
        Dim _CashCloseDAL As New CashCloseDAL
        Return _CashCloseDAL.GetCurrencyDenominations(sCurrencyCode, CashCloseSerial)
    End Function

    ''' <summary>
    ''' Returns whatever start date the DAL works out for the user; this layer adds no checks of its
    ''' own.
    ''' </summary>
    Public Function GetStartDate(ByVal sUserCode As String) As Date
        Dim _CashCloseDAL As New CashCloseDAL
        Return _CashCloseDAL.GetStartDate(sUserCode)
    End Function
    ''' <summary>
    ''' Save returns a String from the DAL rather than a Boolean, and the DAL defines what that
    ''' string contains.
    ''' </summary>
    Public Function Save(ByVal _cashCloseDto As Core.CashCloseDto) As String
        Dim _CashCloseDAL As New CashCloseDAL
        Return _CashCloseDAL.Save(_cashCloseDto)
    End Function

    '[CASH CLOSE PRINT : 20170904 : START]
    Function LoadCashClose(ByVal Serial As String)
        ' There is no declared return type, so the DAL's result reaches the caller as Object.
        Dim _CashCloseDAL As New CashCloseDAL
        Return _CashCloseDAL.LoadCashClose(Serial)
    End Function
    '[CASH CLOSE PRINT : 20170904 : END]

    Function LoadCashCloseList(ByVal sUserCode As String)
        Dim _CashCloseDAL As New CashCloseDAL
        Return _CashCloseDAL.LoadCashCloseList(sUserCode)
    End Function

    'CASH CLOSE PRINT 20170926
    Function CashClosePrint(ByVal Serial As String)
        Dim _CashCloseDAL As New CashCloseDAL
        Return _CashCloseDAL.CashClosePrint(Serial)
    End Function
    'end CASH CLOSE PRINT 20170926

    Public Function GetReceiptInfo(ByVal FromDate As DateTime, ByVal EndDate As DateTime, ByVal HoCode As String, ByVal UserCode As String, Optional ByVal SerialNo As String = "") As DataTable
        ' SerialNo defaults to empty and is passed on together with the date range and the
        ' hospital and user codes.
        Dim _CashCloseDAL As New CashCloseDAL
        Return _CashCloseDAL.GetReceiptInfo(FromDate, EndDate, HoCode, UserCode, SerialNo)
    End Function

    ''' <summary>
    ''' Updating verification of Cash Close
    ''' </summary>
    ''' <param name="Vuser">Code of user who has performed the varification</param>
    ''' <param name="VslNo">Serial number of varification</param>
    ''' <param name="Vstatus">Updatting varification done that 'Y', Updatting verification undone 'N' </param>
    ''' <param name="MHCode">Store MHcode</param>
    ''' <returns></returns>
    ''' <remarks>Code added for PHARMACY/GIFTSHOP Combined Cash Closing</remarks>
    Public Function UpdateVerification(ByVal Vuser As String, ByVal VslNo As String, Optional ByVal Vstatus As String = "Y", Optional ByVal MHCode As String = "") As Boolean
        ' Vstatus defaults to "Y", so a plain call marks the close as verified; pass "N" to undo
        ' it. MHCode defaults to empty.
        Dim _CashCloseDAL As New CashCloseDAL
        Return _CashCloseDAL.UpdateVerification(Vuser, VslNo, Vstatus, MHCode)
    End Function


    Function CashClosePrintDup(ByVal Serial As String) As DataTable
        Dim _CashCloseDAL As New CashCloseDAL
        Return _CashCloseDAL.CashClosePrintDup(Serial)
    End Function

    '[CASH CLOSE MGMT : 20180119 : START]
    Public Function Shiftflagvalue() As String
        Dim _CashCloseDAL As New CashCloseDAL
        Return _CashCloseDAL.Shiftflagvalue()
    End Function

    ''' <summary>
    ''' The dates and codes are forwarded unchanged, with an empty sUserCode as the default. The
    ''' result is untyped and comes back as Object.
    ''' </summary>
    Public Function LoadCashCloseListView(ByVal FdATE As DateTime, ByVal TdATE As DateTime, ByVal HoCode As String, Optional ByVal sUserCode As String = "")
        Dim _CashCloseDAL As New CashCloseDAL
        Return _CashCloseDAL.LoadCashCloseListView(FdATE, TdATE, HoCode, sUserCode)
    End Function

    ''' <summary>
    ''' Applies the DTO's denominations to the close identified by cmcSlno, and the DAL's result is
    ''' returned as Object.
    ''' </summary>
    Function UpdateCloseDenominationView(ByVal _cashCloseDto As Core.CashCloseDto, ByVal cmcSlno As String)
        Dim _CashCloseDAL As New CashCloseDAL
        Return _CashCloseDAL.UpdateCloseDenominationView(_cashCloseDto, cmcSlno)
    End Function

    Function LoadCashCloseEditView(ByVal cmcSlno As String, ByVal crCode As String)
        Dim _CashCloseDAL As New CashCloseDAL
        Return _CashCloseDAL.LoadCashCloseEditView(cmcSlno, crCode)
    End Function
    '[CASH CLOSE MGMT : 20180119 : END]
End Class
