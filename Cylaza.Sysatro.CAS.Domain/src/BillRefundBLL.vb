' Gives the refund screens a business-layer entry point for bill and receipt refunds. Every method
' hands its arguments to a new BillRefundDAL and returns that object's answer untouched. Nothing
' is checked, cached or combined here. Because each call gets its own data-layer object, no
' instance state carries over between requests. Checks such as CheckRefund and CheckBilling return
' strings, so what their results mean is decided by the data layer.
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Public Class BillRefundBLL

    Public Function GetDate() As String
        Dim objRefundDAL As New BillRefundDAL
        ' GetDate is called without parentheses, which Visual Basic allows for a parameterless
        ' member. Its value is returned as a string.
        Return objRefundDAL.GetDate
    End Function
    Public Function GetBillserialNo(ByVal blcode As String, ByVal mhcode As String) As String
        Dim objRefundDAL As New BillRefundDAL
        Return objRefundDAL.GetBillserialNo(blcode, mhcode)
    End Function

    Public Function GetReceiptRefundNo(ByVal blcode As String, ByVal refundtype As String, ByVal mhcode As String) As String
        Dim objRefundDAL As New BillRefundDAL
        Return objRefundDAL.GetReceiptRefundNo(blcode, refundtype, mhcode)
    End Function
    Public Function GetReceiptRefundslNo(ByVal finyear As String, ByVal mhcode As String) As String
        Dim objRefundDAL As New BillRefundDAL
        Return objRefundDAL.GetReceiptRefundslNo(finyear, mhcode)
    End Function
    Public Function GetPatientDetails(ByVal rpno As String, ByVal blcode As String, ByVal Billtype As String, ByVal rpddate As Date, ByVal refundtype As String) As DataTable
        Dim objRefundDAL As New BillRefundDAL
        Return objRefundDAL.GetPatientDetails(rpno, blcode, Billtype, rpddate, refundtype)
    End Function
    ''' <summary>
    ''' When omitted, the optional arguments reach the data layer as Nothing for the log, empty
    ''' strings for mode and ReqSlno, and False for BasedOnRequest. The detail list and the master
    ''' record are both handed over in the same single call.
    ''' </summary>
    Public Function SaveRecieptBillRefund(ByVal RefundRecieptList As List(Of BillRefundDto), ByVal RefundRecieptMast As BillRefundDto, ByVal insSlno As String, Optional ByVal appplog As ApplogDto = Nothing, Optional ByVal mode As String = "", Optional ByVal BasedOnRequest As Boolean = False, Optional ByVal ReqSlno As String = "") As String

        Dim objRefundDAL As New BillRefundDAL
        Return objRefundDAL.SaveRecieptBillRefund(RefundRecieptList, RefundRecieptMast, insSlno, appplog, mode, BasedOnRequest, ReqSlno)

    End Function
    ''' <summary>
    ''' rpno and flag default to empty strings, so callers that give only the two serial numbers
    ''' still reach the same four-argument data-layer call.
    ''' </summary>
    Public Function GetItemDetails(ByVal rpcslno As String, ByVal opcslno As String, Optional ByVal rpno As String = "", Optional ByVal flag As String = "") As DataTable
        Dim objRefundDAL As New BillRefundDAL
        Return objRefundDAL.GetItemDetails(rpcslno, opcslno, rpno, flag)
    End Function
    Public Function GetItemDetailssearch(ByVal rfcslno As String) As DataTable
        Dim objRefundDAL As New BillRefundDAL
        Return objRefundDAL.GetItemDetailssearch(rfcslno)
    End Function
    Public Function PrintBillRefund(ByVal rfcslno As String) As DataTable
        Dim objRefundDAL As New BillRefundDAL
        Return objRefundDAL.PrintBillRefund(rfcslno)
    End Function
    Public Function GetOPdaycloseOPBill(ByVal rfcslno As String, ByVal counter As String) As String
        Dim objRefundDAL As New BillRefundDAL
        Return objRefundDAL.GetOPdaycloseOPBill(rfcslno, counter)
    End Function

    Public Function CheckRefundBill(ByVal rfcslno As String) As String
        Dim objRefundDAL As New BillRefundDAL
        Return objRefundDAL.CheckRefundBill(rfcslno)
    End Function
    ''' <summary>
    ''' All seven arguments, including machine, are forwarded in the order received, and the string
    ''' result is the data layer's verdict.
    ''' </summary>
    Public Function CheckBilling(ByVal rpNo As String, ByVal blCode As String, ByVal billType As String, ByVal rpdDate As Date, ByVal sfrom As String, ByVal refType As String, ByVal machine As String) As String
        Dim objRefundDAL As New BillRefundDAL
        Return objRefundDAL.CheckBilling(rpNo, blCode, billType, rpdDate, sfrom, refType, machine)
    End Function

    Public Function CheckRefund(ByVal rpcSlno As String, ByVal mhCode As String) As String
        Dim objRefundDAL As New BillRefundDAL
        Return objRefundDAL.CheckRefund(rpcSlno, mhCode)
    End Function
    ''' <summary>
    ''' Takes the same inputs as CheckRefund but calls a separate data-layer check,
    ''' CheckRefundPtpayonly.
    ''' </summary>
    Public Function CheckRefundPtpayonly(ByVal rpcSlno As String, ByVal mhCode As String) As String
        Dim objRefundDAL As New BillRefundDAL
        Return objRefundDAL.CheckRefundPtpayonly(rpcSlno, mhCode)
    End Function
    Public Function OPRefundRequestReq(ByVal mhcode As String) As String
        Dim objRefundDAL As New BillRefundDAL
        Return objRefundDAL.OPRefundRequestReq(mhcode)
    End Function
End Class
