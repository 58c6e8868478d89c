' Wraps DietApprovalDAL for the diet approval screen: listing orders by nursing station and date
' range, loading order details, approving, cancelling and listing orders. Each method creates a
' new DietApprovalDAL, forwards its arguments unchanged, and returns the result, so no state is
' kept between calls.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class DietApprovalBLL

    ''' <summary>
    ''' A FromDate or ToDate left out is Nothing, which becomes DateTime.MinValue. A call with no
    ''' dates therefore passes that value for both bounds, not an absent range.
    ''' </summary>
    Public Function LoadDietApprovalList(Optional _Nscode As String = "", Optional ByVal FromDate As DateTime = Nothing, Optional ByVal ToDate As DateTime = Nothing, Optional spstatus As String = "", Optional _DietStatus As String = "") As DataTable
        Dim objData = New DietApprovalDAL()
        Return objData.LoadDietApprovalList(_Nscode, FromDate, ToDate, spstatus, _DietStatus)
    End Function
    Public Function LoadDietDetl(_Dbslno As String, Optional _DietStatus As String = "") As DataTable
        Dim objData = New DietApprovalDAL()
        Return objData.LoadDietDetl(_Dbslno, _DietStatus)
    End Function
    Public Function LoadDietDetails(_Dbslno As String, Optional _DietStatus As String = "") As DataTable
        Dim objData = New DietApprovalDAL()
        Return objData.LoadDietDetails(_Dbslno, _DietStatus)
    End Function
    ''' <summary>
    ''' Approval works on a list of string keys, not DTOs. _DietStatus is applied to the whole batch
    ''' in one call.
    ''' </summary>
    Public Function SaveDietApproval(_DietApprovallst As List(Of String), Optional _DietStatus As String = "") As Boolean
        Dim objData = New DietApprovalDAL()
        Return objData.SaveDietApproval(_DietApprovallst, _DietStatus)
    End Function
    Public Function LoadNurStation(Optional _fltr As String = "") As DataTable
        Dim objData = New DietApprovalDAL()
        Return objData.LoadNurStation(_fltr)
    End Function
    ''' <summary>
    ''' Only Dbslno is required. autorepeate and ipno default to empty strings when not given.
    ''' </summary>
    Public Function CancelDiet(Dbslno As String, Optional autorepeate As String = "", Optional ipno As String = "") As Boolean
        Dim objData = New DietApprovalDAL()
        Return objData.CancelDiet(Dbslno, autorepeate, ipno)
    End Function
    ''' <summary>
    ''' This has the same parameters as DietOrderListBystandersIcuPat below; the two differ only in
    ''' which data-layer method they call.
    ''' </summary>
    Public Function DietOrderList(Optional _Nscode As String = "", Optional ByVal _FromDate As DateTime = Nothing, Optional ByVal _ToDate As DateTime = Nothing, Optional _PtNo As String = "") As DataTable
        Dim objData = New DietApprovalDAL()
        Return objData.DietOrderList(_Nscode, _FromDate, _ToDate, _PtNo)
    End Function
    Public Function DietOrderListBystandersIcuPat(Optional _Nscode As String = "", Optional ByVal _FromDate As DateTime = Nothing, Optional ByVal _ToDate As DateTime = Nothing, Optional _PtNo As String = "") As DataTable
        Dim objData = New DietApprovalDAL()
        Return objData.DietOrderListBystandersIcuPat(_Nscode, _FromDate, _ToDate, _PtNo)
    End Function

End Class
