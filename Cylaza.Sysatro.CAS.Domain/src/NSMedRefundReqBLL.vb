' Forwards medicine refund request lookups, saves and cancellations to NSMedRefundReqDAL, creating
' a new DAL object inside each method so no state carries between calls. Arguments, including the
' optional ones, reach the DAL unchanged, and every result is returned as the DAL produced it.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class NSMedRefundReqBLL

  Public Function GetPharmacy(Optional ByVal _Fltr As String = "", Optional Ph_oucode As String = "") As DataTable
    Dim _NSMedRefundReqDAL As New NSMedRefundReqDAL
    Return _NSMedRefundReqDAL.GetPharmacy(_Fltr, Ph_oucode)
  End Function
  ''' <summary>
  ''' dVisitDate defaults to Nothing, which for a Date is Date.MinValue rather than a null, so the
  ''' DAL receives that value when the caller omits it; sPatientNo defaults to an empty string.
  ''' </summary>
  Public Function GetMEDBills(ByVal _IpNo As String, Optional ByVal sPatientNo As String = "", Optional ByVal dVisitDate As Date = Nothing) As DataTable
    Dim _NSMedRefundReqDAL As New NSMedRefundReqDAL
    Return _NSMedRefundReqDAL.GetMEDBills(_IpNo, sPatientNo, dVisitDate)
  End Function

  ''' <summary>
  ''' _BmcSlnoList is one string, not a collection, and is passed through as is.
  ''' </summary>
  Public Function GetMEDDetls(ByVal _BmcSlnoList As String, Optional ByVal _Itmcode As String = "") As DataTable
    Dim _NSMedRefundReqDAL As New NSMedRefundReqDAL
    Return _NSMedRefundReqDAL.GetMEDDetls(_BmcSlnoList, _Itmcode)
  End Function

  ''' <summary>
  ''' The whole request goes to the DAL as one master DTO plus _mhcode in a single save call.
  ''' </summary>
  Public Function SaveMedRefundReq(ByVal _MedDtoMast As NSMedRefundReqMastDto,
                                   ByVal _mhcode As String) As Boolean
    Dim _NSMedRefundReqDAL As New NSMedRefundReqDAL
    Return _NSMedRefundReqDAL.SaveMedRefundReq(_MedDtoMast, _mhcode)
  End Function
  Public Function GetItemWiseList(ByVal _ipno As String, Optional ByVal sPatientNo As String = "", Optional ByVal dVisitDate As Date = Nothing) As DataTable
    Dim _NSMedRefundReqDAL As New NSMedRefundReqDAL
    Return _NSMedRefundReqDAL.GetItemWiseList(_ipno, sPatientNo, dVisitDate)
  End Function
  Public Function GetItemWiseDetl(ByVal _ipno As String, ByVal _itcode As String) As DataTable
    Dim _NSMedRefundReqDAL As New NSMedRefundReqDAL
    Return _NSMedRefundReqDAL.GetItemWiseDetl(_ipno, _itcode)
  End Function

  Public Function LoadRefundList(ByVal _ipno As String, Optional ByVal sPatientNo As String = "", Optional ByVal dVisitDate As Date = Nothing) As DataTable
    Dim _NSMedRefundReqDAL As New NSMedRefundReqDAL
    Return _NSMedRefundReqDAL.LoadRefundList(_ipno, sPatientNo, dVisitDate)
  End Function

  ''' <summary>
  ''' Only Slno and itemcode are required; Billno, DOCTYPE, ItemSLNO and DOCNO default to empty
  ''' strings, so a caller that omits them sends empties rather than Nothing.
  ''' </summary>
  Public Function CancelRefundRequest(ByVal Slno As String, ByVal itemcode As String, Optional ByVal Billno As String = "", Optional ByVal DOCTYPE As String = "",
                                      Optional ByVal ItemSLNO As String = "", Optional ByVal DOCNO As String = "") As Boolean
    Dim _NSMedRefundReqDAL As New NSMedRefundReqDAL
    Return _NSMedRefundReqDAL.CancelRefundRequest(Slno, itemcode, Billno, DOCTYPE, ItemSLNO, DOCNO)
  End Function
  Public Function GetMedCount(ByVal _ipno As String, ByVal ItemCode As String) As DataTable
    Dim _NSMedRefundReqDAL As New NSMedRefundReqDAL
    Return _NSMedRefundReqDAL.GetMedCount(_ipno, ItemCode)
  End Function
  Public Function LoadMedRefundRequestList(ByVal _ipno As String, Optional ByVal ReqNo As String = "") As DataTable
    Dim _NSMedRefundReqDAL As New NSMedRefundReqDAL
    Return _NSMedRefundReqDAL.LoadMedRefundRequestList(_ipno, ReqNo)
  End Function
End Class
