' Handles procedure refunds: reading billed procedures, saving, listing and cancelling refunds,
' and fetching rows for printing. Each method creates its own CAProcedureRefundDAL and returns its
' result unchanged, so calls share no state.
Imports System
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class CAProcedureRefundBLL

    Public Function CA_GetPatientDetails(ByVal BillNo As String, ByVal BLCode As String, ByVal BillDate As Date) As DataTable
        Dim oCAProcBillDAL As New CAProcedureRefundDAL
        Return oCAProcBillDAL.CA_GetPatientDetails(BillNo, BLCode, BillDate)
    End Function
    Public Function CA_GetProcedureDetails(ByVal RPCSlno As String) As DataTable
        Dim oCAProcBillDAL As New CAProcedureRefundDAL
        Return oCAProcBillDAL.CA_GetProcedureDetails(RPCSlno)
    End Function
    ''' <summary>
    ''' The refund master DTO and its detail list go to the data layer together. crdLmtPntNo
    ''' defaults to an empty string, and the String result comes back as it is.
    ''' </summary>
    Public Function SaveProcedureBillRefund(ByVal _ProcedureDto As CAProcedureRefundDto, ByVal _BillDetailsList As List(Of CAProcedureRefundDetailsDto), Optional ByVal crdLmtPntNo As String = "") As String
        Dim _ProcedureBillDal As New CAProcedureRefundDAL
        Return _ProcedureBillDal.SaveProcedureBillRefund(_ProcedureDto, _BillDetailsList, crdLmtPntNo)
    End Function
    Public Function CA_GetProcedureBillDetails(ByVal RPCSlno As String) As DataTable
        Dim oCAProcBillDAL As New CAProcedureRefundDAL
        Return oCAProcBillDAL.CA_GetProcedureBillDetails(RPCSlno)
    End Function

    ''' <summary>
    ''' Overloaded with the String-only CA_GetRefundBillDetails below. A call whose first argument
    ''' is a Date binds here, and the four optional filters default to empty strings.
    ''' </summary>
    Public Function CA_GetRefundBillDetails(ByVal RFDate As DateTime, Optional ByVal RefundNo As String = "", Optional ByVal PatientId As String = "", Optional ByVal PatientName As String = "", Optional ByVal BillSerial As String = "") As DataTable
        Dim _ProcBillRFDal As New CAProcedureRefundDAL
        Return _ProcBillRFDal.CA_GetRefundBillDetails(RFDate, RefundNo, PatientId, PatientName, BillSerial)
    End Function

    Public Function CA_GetRefundBillMaster(ByVal RFCSlno As String) As DataTable
        Dim _ProcBillRFDal As New CAProcedureRefundDAL
        Return _ProcBillRFDal.CA_GetRefundBillMaster(RFCSlno)
    End Function

    ''' <summary>
    ''' A call with one String argument binds to this overload, so CA_GetRefundBillDetails(slno)
    ''' comes here. CA_GetRefundBillDetails(Today) binds to the date search above instead.
    ''' </summary>
    Public Function CA_GetRefundBillDetails(ByVal RFCSlno As String) As DataTable
        Dim _ProcBillRFDal As New CAProcedureRefundDAL
        Return _ProcBillRFDal.CA_GetRefundBillDetails(RFCSlno)
    End Function

    ''' <summary>
    ''' crdLmtPntNo is optional and defaults to an empty string, as in the save method. The Boolean
    ''' comes straight from the data layer.
    ''' </summary>
    Public Function CA_RefundBillCancel(ByVal RFCSlno As String, Optional ByVal crdLmtPntNo As String = "") As Boolean
        Dim _ProcBillRFDal As New CAProcedureRefundDAL
        Return _ProcBillRFDal.CA_RefundBillCancel(RFCSlno, crdLmtPntNo)
    End Function

    Public Function GetPatientBillMasterforPrint(ByVal RPC_SLNO As String) As DataTable
        Dim _ProcBillRFDal As New CAProcedureRefundDAL
        Return _ProcBillRFDal.GetPatientBillMasterforPrint(RPC_SLNO)
    End Function

    Public Function GetPatientBillDetailsforPrint(ByVal RPC_SLNO As String) As DataTable
        Dim _ProcBillRFDal As New CAProcedureRefundDAL
        Return _ProcBillRFDal.GetPatientBillDetailsforPrint(RPC_SLNO)
    End Function

End Class
