' Passes store requisition requests between callers and the data layer, creating a new
' StoreRequisitionDAL for each call so that no state is kept between calls. Most methods only
' forward their arguments and return the DAL result. InsertRequisitionRequest is the exception: it
' fills in the financial year, clears one of the two target codes and numbers the items before
' saving.
Imports System.Data
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class StoreRequisitionBLL
    Public Function GetNewStoreRequisitionNo() As String
        Dim oStoreReqDAL As New StoreRequisitionDAL
        Return oStoreReqDAL.GetNewStoreRequisitionNo
    End Function
    Public Function GetStoreRequestsList(Optional ByVal _storeReqDto As StoreRequisitionDto = Nothing) As DataTable
        Dim oStoreRequisitionDAL As New StoreRequisitionDAL
        Return oStoreRequisitionDAL.GetStoreRequestsList(_storeReqDto)
    End Function
    Public Function PendingStoreReqestMaster(ByVal outlet As String) As String
        Dim oStoreReqDal As New StoreRequisitionDAL
        Return oStoreReqDal.PendingStoreReqestMaster(outlet)
    End Function
    Public Function CheckForIntentAuthentication(ByVal _storereqDto As StoreRequisitionDto) As Boolean
        Dim oStoreReqDal As New StoreRequisitionDAL
        Return oStoreReqDal.CheckForIntentAuthentication(_storereqDto)
    End Function

    Public Function GetRequestedItemList(ByVal _storeReqDto As StoreRequisitionDto) As DataTable
        Dim oStoreRequisitionDAL As New StoreRequisitionDAL
        Return oStoreRequisitionDAL.GetRequestedItemList(_storeReqDto)
    End Function

    Public Function InsertRequisitionRequest(ByVal _StoreReq As StoreRequisitionDto) As Boolean
        Dim ostoreReqDal As New StoreRequisitionDAL
        Dim oSettingBll As New SettingsBLL
        ' The financial year comes from today's date on the machine running this code, not from
        ' any date carried in the DTO.
        _StoreReq.StoreReqFinYear = oSettingBll.GetFinancialYear(Date.Now.Date)

        ' StoreRqtTo must not be Nothing, because Trim is called on it. "P" keeps PharmCode and
        ' blanks StoreCode, and any other value keeps StoreCode and blanks PharmCode, so only one
        ' target reaches the DAL.
        If _StoreReq.StoreRqtTo.Trim() = "P" Then
            _StoreReq.StoreCode = ""
        Else
            _StoreReq.PharmCode = ""
        End If
        ' Items are renumbered on every insert, so any order a caller already set is overwritten.
        ' For example, three items become "1", "2" and "3" in list order. An empty list skips the
        ' loop, but ReqStoreItem itself must not be Nothing.
        Dim count As Integer = 1
        For Each item As StoreRequisItem In _StoreReq.ReqStoreItem
            item.SrItem_Order = CStr(count)
            count = count + 1
        Next
        Return ostoreReqDal.InsertRequisitionRequest(_StoreReq)
    End Function

    Public Function UpdateRequisitionRequest(ByVal _storeReqDto As StoreRequisitionDto) As Boolean
        Dim ostoreReqDAL As New StoreRequisitionDAL
        Return ostoreReqDAL.UpdateRequisitionRequest(_storeReqDto)
    End Function

    Public Function CancelRequisitionRequset(ByVal _storeReqDto As StoreRequisitionDto) As Boolean
        Dim ostoreReqDAL As New StoreRequisitionDAL
        Return ostoreReqDAL.CancelRequisitionRequset(_storeReqDto)
    End Function
End Class
