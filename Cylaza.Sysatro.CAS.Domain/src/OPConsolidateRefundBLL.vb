' Sends refund lookups, loads and saves to OPConsolidateRefundDAL without adding logic of its own.
' Each method creates a new DAL object for that single call and passes its parameters unchanged,
' including optional ones with their empty-string defaults. It then returns the DAL's String,
' DataTable or Boolean directly. Nothing is cached or shared between methods, so any needed order,
' such as fetching a number before saving, is left to callers and the DAL.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class OPConsolidateRefundBLL
    Public Function GetDate() As String
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.GetDate()
    End Function
    ''' <summary>
    ''' Both codes reach the DAL exactly as given, and blank values are not rejected here, so their
    ''' effect depends on the DAL.
    ''' </summary>
    Public Function GetRefundNo(blcode As String, paymenttype As String) As String
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.GetRefundNo(blcode, paymenttype)
    End Function
    ''' <summary>
    ''' finyear is a String here, unlike the Integer year taken by OPChartIssueBLL.GetSlno, so no
    ''' numeric conversion happens at this layer.
    ''' </summary>
    Public Function GetOPRefundSlNo(finyear As String, mhcode As String) As String
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.GetOPRefundSlNo(finyear, mhcode)
    End Function
    ''' <summary>
    ''' When mhcode is omitted, the DAL receives the empty-string default, so the DAL alone decides
    ''' what an empty code means.
    ''' </summary>
    Public Function GetPatientDetails(opno As String, opcacr As String, opddate As String, Optional mhcode As String = "") As DataTable
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.GetPatientDetails(opno, opcacr, opddate, mhcode)
    End Function
    Public Function Getreceiptmast(opcslno As String) As DataTable
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.Getreceiptmast(opcslno)
    End Function
    Public Function GetBillmast(opcslno As String) As DataTable
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.GetBillmast(opcslno)
    End Function
    Public Function GetRefundDetails(vscslno As String) As DataTable
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.GetRefundDetails(vscslno)
    End Function
    ''' <summary>
    ''' The three serial numbers go to the DAL in this positional order, and because all are
    ''' Strings, swapping rfcslno and opcslno would not be caught by the compiler.
    ''' </summary>
    Public Function GetRefundreceiptDetail(rfcslno As String, rpcslno As String, opcslno As String) As DataTable
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.GetRefundreceiptDetail(rfcslno, rpcslno, opcslno)
    End Function
    Public Function GetRefundBillDetail(rfcslno As String, bmcslno As String, opcslno As String) As DataTable
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.GetRefundBillDetail(rfcslno, bmcslno, opcslno)
    End Function
    ''' <summary>
    ''' The whole list, the log DTO and mode go to one DAL call, so handling of the batch is decided
    ''' there, and this method only relays the Boolean it returns.
    ''' </summary>
    Public Function SaveOPBillRefund(OPConsolidateRefundList As List(Of OPConsolidateRefundDto), _ApplogDTO As ApplogDto, Optional mode As String = "") As Boolean
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.SaveOPBillRefund(OPConsolidateRefundList, _ApplogDTO, mode)
    End Function
    Public Function GetRefundConsoleLoad(opcslno As String) As DataTable
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.GetRefundConsoleLoad(opcslno)
    End Function
    Public Function GetRefundConsoleReLoad(opcslno As String, refundtype As String) As DataTable
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.GetRefundConsoleReLoad(opcslno, refundtype)
    End Function
    Public Function GetRefundSlno(opcslno As String, refundtype As String) As DataTable
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.GetRefundSlno(opcslno, refundtype)
    End Function
    ''' <summary>
    ''' rfdate is passed as a Date while rfno and ptno stay Strings, and none is optional, so
    ''' callers must supply all three.
    ''' </summary>
    Public Function searchRefund(rfdate As Date, rfno As String, ptno As String) As DataTable
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.searchRefund(rfdate, rfno, ptno)
    End Function
    Public Function LoadRefund(rocslno As String) As DataTable
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.LoadRefund(rocslno)
    End Function
    Public Function LoadRecieptDetailRefund(rocslno As String, rpcslno As String) As DataTable
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.LoadRecieptDetailRefund(rocslno, rpcslno)
    End Function
    Public Function LoadBillDetailRefund(rocslno As String, bmcslno As String) As DataTable
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.LoadBillDetailRefund(rocslno, bmcslno)
    End Function
    Public Function LoadConsoleRefund(rocslno As String) As DataTable
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.LoadConsoleRefund(rocslno)
    End Function
    Public Function LoadRecieptRfslno(rocslno As String) As DataTable
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.LoadRecieptRfslno(rocslno)
    End Function
    Public Function LoadBillRfslno(rocslno As String) As DataTable
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.LoadBillRfslno(rocslno)
    End Function
    ''' <summary>
    ''' flag defaults to an empty string, so callers may omit it, and the DAL then receives that
    ''' empty string.
    ''' </summary>
    Public Function ConsolidatedRefundDetails(rocslno As String, Optional ByVal flag As String = "") As DataTable
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.ConsolidatedRefundDetails(rocslno, flag)
    End Function
    ''' <summary>
    ''' Only one DTO and mode are forwarded, with no log DTO, unlike SaveOPBillRefund.
    ''' </summary>
    Public Function SaveTransBlock(OPConsolidateRefundDto As OPConsolidateRefundDto, Optional mode As String = "") As Boolean
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.SaveTransBlock(OPConsolidateRefundDto, mode)
    End Function
    ''' <summary>
    ''' Takes the full DTO rather than separate keys, so callers must fill whichever fields the DAL
    ''' reads.
    ''' </summary>
    Public Function GetBlockCount(OPConsolidateRefundDto As OPConsolidateRefundDto) As DataTable
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.GetBlockCount(OPConsolidateRefundDto)
    End Function
    Public Function GetRefundInsurance(insslno As String, sccode As String) As DataTable
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.GetRefundInsurance(insslno, sccode)
    End Function
    Public Function GetCancelbilldetl(vscslno As String) As DataTable
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.GetCancelbilldetl(vscslno)
    End Function
    ''' <summary>
    ''' The list is relayed in one call, and an empty list is passed on instead of being
    ''' short-circuited here.
    ''' </summary>
    Public Function CancelPartialBill(ConsolidateRefundlist As List(Of OPConsolidateRefundDto)) As Boolean
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.CancelPartialBill(ConsolidateRefundlist)
    End Function
    ''' <summary>
    ''' The DAL's String is returned as is, and interpreting it is up to the caller.
    ''' </summary>
    Public Function GetOPdaycloseOPBillRefund(rocslno As String, counter As String) As String
        Dim OPConsolidateRefundDAL = New OPConsolidateRefundDAL
        Return OPConsolidateRefundDAL.GetOPdaycloseOPBillRefund(rocslno, counter)
    End Function
    ''' <summary>
    ''' Follows the same per-call pass-through as the other methods, with the DAL instance held in a
    ''' local named obj.
    ''' </summary>
    Public Function BackDaysEditing(rocslno As String) As String
        Dim obj = New OPConsolidateRefundDAL
        Return obj.BackDaysEditing(rocslno)
    End Function
End Class
