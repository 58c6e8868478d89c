' Fronts procedure billing lookups, bill and refund numbering, saves, updates and cancels, each
' through a new CAProcedureBillingDAL created per call, so no state is shared. Results pass back
' unchanged, except in CheckDayClose, which turns a number into a Boolean.
Imports System
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class CAProcedureBillingBLL


    Public Function Patientinfo(ByVal ptno As String) As DataTable
        Dim objprocedurebill As New CAProcedureBillingDAL
        Return objprocedurebill.Patientinfo(ptno)
    End Function
    Public Function PatientScheme(ByVal ptno As String, ByVal VisitDate As DateTime) As DataTable
        Dim objprocedurebill As New CAProcedureBillingDAL
        Return objprocedurebill.PatientScheme(ptno, VisitDate)
    End Function


    Public Function GetProcedurBillno(ByVal BLCODE As String, ByVal RPCCACR As String, ByVal RPCPatient As String) As String
        Dim objprocedurebill As New CAProcedureBillingDAL
        Return objprocedurebill.GetProcedurBillno(BLCODE, RPCCACR, RPCPatient)
    End Function
    Public Function GetProcedurRefundno(ByVal BLCODE As String, ByVal RPCCACR As String) As String
        Dim objprocedurebill As New CAProcedureBillingDAL
        Return objprocedurebill.GetProcedurRefundno(BLCODE, RPCCACR)
    End Function
    Public Function GetProcedurRefundSlno() As String
        Dim objprocedurebill As New CAProcedureBillingDAL
        Return objprocedurebill.GetProcedurRefundSlno()
    End Function

    ''' <summary>
    ''' The bill master DTO and its detail list go to the data layer in one call. crdLmtPntNo
    ''' defaults to an empty string, and the result is a String rather than a success flag.
    ''' </summary>
    Public Function SaveProcedureBill(ByVal _ProcedureDto As CAProcedureBillingDto, ByVal _BillDetailsList As List(Of CAProcedureBillDetlsDto), Optional ByVal crdLmtPntNo As String = "") As String
        Dim _ProcedureBillDal As New CAProcedureBillingDAL
        Return _ProcedureBillDal.SaveProcedureBill(_ProcedureDto, _BillDetailsList, crdLmtPntNo)
    End Function
    ''' <summary>
    ''' Takes the same arguments as SaveProcedureBill plus RPNO and RPSLNO, which are handed through
    ''' unchanged.
    ''' </summary>
    Public Function UpdateProcedureBill(ByVal _ProcedureDto As CAProcedureBillingDto, ByVal _BillDetailsList As List(Of CAProcedureBillDetlsDto), ByVal RPNO As String, ByVal RPSLNO As String, Optional ByVal crdLmtPntNo As String = "") As String
        Dim _ProcedureBillDal As New CAProcedureBillingDAL
        Return _ProcedureBillDal.UpdateProcedureBill(_ProcedureDto, _BillDetailsList, RPNO, RPSLNO, crdLmtPntNo)
    End Function
    Public Function CancelBills(ByVal ProcedreBillDTO As CAProcedureBillingDto) As Boolean
        Dim objProcedureBill As New CAProcedureBillingDAL
        Return objProcedureBill.CancelBills(ProcedreBillDTO)
    End Function
    ''' <summary>
    ''' Calls the data layer's GetVisitDetails, plural, and returns its Boolean as it is.
    ''' </summary>
    Public Function GetVisitDetail(ByVal VisitSlNo As String) As Boolean
        Dim objProcedureBill As New CAProcedureBillingDAL
        Return objProcedureBill.GetVisitDetails(VisitSlNo)
    End Function
    ''' <summary>
    ''' Any nonzero value from CheckdayClose yields True, and zero yields False. For example, 0
    ''' gives False, while 1 or -1 gives True.
    ''' </summary>
    Public Function CheckDayClose(ByVal CounterCode As String, ByVal Slno As String) As Boolean
        Dim ObjProcedureBill As New CAProcedureBillingDAL

        Return (ObjProcedureBill.CheckdayClose(CounterCode, Slno) <> 0)
    End Function
    ''' <summary>
    ''' This method and GetFAParamValue take no arguments and return the data layer's value as it
    ''' is.
    ''' </summary>
    Public Function GetPostedDate() As DateTime
        Dim Objopbill As New CAProcedureBillingDAL
        Return Objopbill.GetPostedDate

    End Function

    Public Function GetFAParamValue() As Boolean
        Dim _OpBillDal As New CAProcedureBillingDAL
        Return _OpBillDal.GetFAParamValue
    End Function
End Class
