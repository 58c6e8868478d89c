' Forwards a date-range request for future procedure lists to EMRFutureProcedureRequestsListDAL;
' omitted dates arrive there as DateTime.MinValue.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class EMRFutureProcedureRequestsListBLL
    Public Function GetFutureProceduresList(Optional ByVal FromDate As DateTime = Nothing, Optional ByVal ToDate As DateTime = Nothing) As DataTable
        Dim dtData As DataTable
        Dim dalTemplate As New EMRFutureProcedureRequestsListDAL

        dtData = dalTemplate.GetFutureProceduresList(FromDate, ToDate)
        Return dtData
    End Function
End Class
