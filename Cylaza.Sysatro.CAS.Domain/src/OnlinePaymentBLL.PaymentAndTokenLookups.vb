' Each function creates a new OnlinePaymentDAL and returns its result unchanged, so all filtering,
' validation and querying happen in the data layer, and calls share no state.
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Partial Public Class OnlinePaymentBLL

#Region "Online Payment details"
    ''' <summary>
    ''' Omitted arguments reach the data layer as empty strings, Status "All" and dates of Nothing,
    ''' which is Date.MinValue; the data layer decides how these defaults filter.
    ''' </summary>
    Public Function GetPaymentDetails(Optional ByVal Ptno As String = "", _
                                      Optional ByVal HoCode As String = "", _
                                      Optional ByVal Fromdate As Date = Nothing, _
                                      Optional ByVal Todate As Date = Nothing, _
                                      Optional ByVal OnlinePaymentKey As String = "", _
                                      Optional ByVal Status As String = "All", _
                                      Optional ByVal PaymentGateway As String = "", _
                                      Optional ByVal TxnID As String = "") As DataTable
        Dim OnlinePaymentDAL As New OnlinePaymentDAL()
        Return OnlinePaymentDAL.GetPaymentDetails(Ptno, HoCode, Fromdate, Todate, OnlinePaymentKey, Status, PaymentGateway, TxnID)
    End Function

    Public Function GetPayment(ByVal PaymentId As String) As DataTable
        Dim OnlinePaymentDAL As New OnlinePaymentDAL()
        Return OnlinePaymentDAL.GetPayment(PaymentId)
    End Function

    ''' <summary>
    ''' The data layer alone decides what counts as a duplicate for this transaction ID and ptno.
    ''' </summary>
    Public Function CheckDuplicatePayment(ByVal TransID As String, ByVal ptno As String) As Integer
        Dim OnlinePaymentDAL As New OnlinePaymentDAL()
        Return OnlinePaymentDAL.CheckDuplicatePayment(TransID, ptno)
    End Function

    Public Function GetBankDetails(sProvider As String, Hocode As String) As DataTable
        Dim OnlinePaymentDAL As New OnlinePaymentDAL()
        Return OnlinePaymentDAL.GetBankDetails(sProvider, Hocode)
    End Function

    ''' <summary>
    ''' No check for an empty or missing token is made here.
    ''' </summary>
    Public Function GetToken(ByVal Opc_key As String) As String
        Dim OnlinePaymentDAL As New OnlinePaymentDAL()
        Return OnlinePaymentDAL.GetToken(Opc_key)
    End Function
#End Region


End Class
