''' <summary>
''' Forwards surgery reschedule lookups to a new NSSurgeryRescheduleListDAL on each call: the
''' pending list for a booking date range, optionally narrowed to one patient, and the details for
''' one TbSlno.
''' </summary>
Public Class NSSurgeryRescheduleListBLL
    Public Function GetSurReSchPendList(ByVal SurBkFrom As Date, ByVal SurBkTo As Date, Optional ByVal _ptno As String = "") As System.Data.DataTable
        Dim DAL As New SqlDataLayer.NSSurgeryRescheduleListDAL
        Return DAL.GetSurReSchPendList(SurBkFrom, SurBkTo, _ptno)
    End Function
    Public Function GetReSchDetl(ByVal TbSlno As String) As System.Data.DataTable
        Dim DAL As New SqlDataLayer.NSSurgeryRescheduleListDAL
        Return DAL.GetReSchDetl(TbSlno)
    End Function
End Class
