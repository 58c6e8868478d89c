#Region " Imports "
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
#End Region

Partial Public Class OnlinePaymentBLL


#Region " Method : GetPaymentHistory "
    ''' <summary>
    ''' To GetPaymentHistory
    ''' </summary>
    ''' <param name="PortalUser">The Portal User to retrieve Payment History for</param>
    Public Function GetPaymentHistory(ByVal PortalUser As String, _
                                      Optional ByVal Ptno As String = "", _
                                      Optional ByVal HoCode As String = "", _
                                      Optional ByVal Fromdate As DateTime = Nothing, _
                                      Optional ByVal Todate As DateTime = Nothing, _
                                      Optional ByVal OnlinePaymentKey As String = "", _
                                      Optional ByVal Status As String = "All") As DataTable

        Dim objDAL As New OnlinePaymentDAL
        ' Unset dates arrive as DateTime.MinValue, the default a DateTime takes for Nothing, and
        ' Status defaults to "All". Every filter passes through unchanged, so the data layer
        ' decides how empty or minimum values are treated.
        Return objDAL.GetPaymentHistory(PortalUser, Ptno, HoCode, Fromdate, Todate, OnlinePaymentKey, Status)

    End Function
#End Region

#Region " Method : UpdatePaymentStatus "
    ''' <summary>
    ''' Update the payment status with the payment gateway response
    ''' </summary>
    Public Function UpdateOnlinePayment(ByVal _pgInfo As PGInfo, ByVal _OnlinePaymentDto As PaymentResponseInfo) As Boolean


        Dim ObjDAL As New OnlinePaymentDAL
        ' The gateway response goes to the data layer unchecked, and its Boolean result is
        ' returned as is.
        Return ObjDAL.UpdatePaymentStatus(_pgInfo, _OnlinePaymentDto)

    End Function
#End Region


#Region " Method : UpdatePatientNo "
    ''' <summary>
    ''' Update the online payment with new Patient No
    ''' </summary>
    Public Function UpdatePatientNo(ByVal _OnlinePaymentDto As OnlinePaymentDto) As Boolean


        ' A new data layer object is created on each call, so no state is shared between updates.
        Dim ObjDAL As New OnlinePaymentDAL
        Return ObjDAL.UpdatePatientNo(_OnlinePaymentDto)

    End Function
#End Region


End Class
