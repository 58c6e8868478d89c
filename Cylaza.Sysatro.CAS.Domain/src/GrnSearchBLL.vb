' Forwards GRN searches, GRN payment and paid lists, and GRN payment saves to a new GRNSearchDAL
' created for each call. It returns the DataTable or Boolean result unchanged and adds no checks.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class GRNSearchBLL

    ''' <summary>
    ''' grncode defaults to an empty string. Fdate, Tdate and stCode go through untouched, so
    ''' nothing here ensures Fdate is not after Tdate.
    ''' </summary>
    Public Function GRNwiseSearch(ByVal stCode As String, ByVal Fdate As Date, ByVal Tdate As Date, Optional ByVal grncode As String = "") As DataTable
        Dim _grnSearchDAL As New GRNSearchDAL
        Return _grnSearchDAL.GRNwiseSearch(stCode, Fdate, Tdate, grncode)
    End Function
    Public Function GRNwiseSearch2(ByVal PUC_SLNO As String, ByVal IT_CODE As String) As DataTable
        Dim _grnSearchDAL As New GRNSearchDAL
        Return _grnSearchDAL.GRNwiseSearch2(PUC_SLNO, IT_CODE)
    End Function
    ''' <summary>
    ''' GRNPaymentList and GRNPaidList take the same parameters, and sucode and stcode default to
    ''' empty strings when left out.
    ''' </summary>
    Public Function GRNPaymentList(ByVal Fdate As Date, ByVal Tdate As Date, ByVal grncode As String, Optional ByVal sucode As String = "", Optional ByVal stcode As String = "") As DataTable
        Dim _grnSearchDAL As New GRNSearchDAL
        Return _grnSearchDAL.GRNPaymentList(Fdate, Tdate, grncode, sucode, stcode)
    End Function
    Public Function GRNPaidList(ByVal Fdate As Date, ByVal Tdate As Date, ByVal grncode As String, Optional ByVal sucode As String = "", Optional ByVal stcode As String = "") As DataTable
        Dim _GRNSearchDAL As New GRNSearchDAL
        Return _GRNSearchDAL.GRNPaidList(Fdate, Tdate, grncode, sucode, stcode)
    End Function
    Public Function SaveGrnPayment(ByVal grnpayment As GRNPaymentDto) As Boolean
        Dim _GRNSearchDAL As New GRNSearchDAL
        Return _GRNSearchDAL.SaveGrnPayment(grnpayment)
    End Function

    Public Function GetTemGrnDetails(ByVal grcSlno As String, ByVal itCode As String) As DataTable
        Dim _GRNSearchDAL As New GRNSearchDAL
        Return _GRNSearchDAL.GetTemGrnDetails(grcSlno, itCode)
    End Function
End Class
