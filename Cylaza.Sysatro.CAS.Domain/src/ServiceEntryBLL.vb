' Business-layer entry point for service entries, which are procedure and equipment charges
' against an inpatient number. Almost every method builds a fresh ServiceEntryDAL and passes its
' arguments straight through, so no state is kept between calls. The two insert methods do real
' work first. InsertEquipServiceEntry looks up rate, discount, financial year and co-pay for each
' DTO before saving the whole list. InsertMultiServiceEntry keeps the entered rate, records a
' hospital rate, and, when given a credit-limit number, checks the summed discounts against a
' patient limit before saving.
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer


Public Class ServiceEntryBLL

    ''' <summary>
    ''' The financial year is passed through unchanged, and the DAL decides how the identifier is
    ''' derived from it.
    ''' </summary>
    Public Function GetServiceId(ByVal FinYear As String) As String
        Dim obvserviceentrydal As New Cylaza.Sysatro.CAS.SqlDataLayer.ServiceEntryDAL
        Return obvserviceentrydal.GetServiceId(FinYear)
    End Function

    ''' <summary>
    ''' Every filter defaults to an empty string, and the DAL alone decides whether an empty value
    ''' means no filter.
    ''' </summary>
    Public Function GetEquipProListByProDesc(Optional ByVal ProcedureName As String = "", Optional ByVal ScCode As String = "", Optional ByVal RcCode As String = "", Optional ByVal Hoc_Code As String = "", Optional ByVal Ou_Code As String = "") As System.Data.DataTable
        Dim obvserviceentrydal As New Cylaza.Sysatro.CAS.SqlDataLayer.ServiceEntryDAL
        Return obvserviceentrydal.GetEquipProListByProDesc(ProcedureName, ScCode, RcCode, Hoc_Code, Ou_Code)
    End Function
    Public Function GetEquipmentlist(Optional ByVal SqlQueryString As String = "", Optional ByVal Hoc_Code As String = "") As System.Data.DataTable
        Dim obvserviceentrydal As New Cylaza.Sysatro.CAS.SqlDataLayer.ServiceEntryDAL
        Return obvserviceentrydal.GetEquipmentlist(SqlQueryString, Hoc_Code)
    End Function
    ''' <summary>
    ''' sSchemeNameDisplay defaults to "N", the same default used by ListAllServiceEntry and the
    ''' GetInfoOn methods below.
    ''' </summary>
    Public Function GetMultiProListByProDesc(Optional ByVal ProcedureName As String = "", Optional ByVal ScCode As String = "", Optional ByVal RcCode As String = "", Optional ByVal Ho_Code As String = "", _
                                                 Optional ByVal Ou_code As String = "", Optional ByVal sSchemeNameDisplay As String = "N") As System.Data.DataTable
        Dim obvserviceentrydal As New Cylaza.Sysatro.CAS.SqlDataLayer.ServiceEntryDAL
        Return obvserviceentrydal.GetMultiProListByProDesc(ProcedureName, ScCode, RcCode, Ho_Code, Ou_code, sSchemeNameDisplay)
    End Function

    Public Function GetDiscountAuthlist(Optional ByVal SqlQueryString As String = "") As System.Data.DataTable
        Dim obvserviceentrydal As New Cylaza.Sysatro.CAS.SqlDataLayer.ServiceEntryDAL
        Return obvserviceentrydal.GetDiscountAuthlist(SqlQueryString)
    End Function
    Public Function GetDiscountCategList(Optional ByVal SqlQueryString As String = "") As System.Data.DataTable
        Dim obvserviceentrydal As New Cylaza.Sysatro.CAS.SqlDataLayer.ServiceEntryDAL
        Return obvserviceentrydal.GetDiscountCategList(SqlQueryString)
    End Function
    ''' <summary>
    ''' InsertEquipServiceEntry calls this with billType "I" for insured, non-package entries, and
    ''' the returned string is assigned directly to the DTO's ServiceRate.
    ''' </summary>
    Public Function getProcSchemeRate(ByVal scCode As String, ByVal billType As String, ByVal rcCode As String, ByVal proCode As String, Optional ByVal MhCode As String = "") As String
        Dim obvserviceentrydal As New Cylaza.Sysatro.CAS.SqlDataLayer.ServiceEntryDAL
        Return obvserviceentrydal.getProcSchemeRate(scCode, billType, rcCode, proCode, MhCode)
    End Function

    Public Function getProcSchemeDiscount(ByVal scCode As String, ByVal billType As String, ByVal rcCode As String, ByVal proCode As String, Optional ByVal MhCode As String = "") As String
        Dim obvserviceentrydal As New Cylaza.Sysatro.CAS.SqlDataLayer.ServiceEntryDAL
        Return obvserviceentrydal.getProcSchemeDiscount(scCode, billType, rcCode, proCode, MhCode)
    End Function

    ''' <summary>
    ''' This is the non-insured counterpart of getProcSchemeRate, looked up by procedure, rate code
    ''' and hospital code only.
    ''' </summary>
    Public Function getProcServiceRate(ByVal proCode As String, ByVal rcCode As String, ByVal mhCode As String) As String
        Dim obvserviceentrydal As New Cylaza.Sysatro.CAS.SqlDataLayer.ServiceEntryDAL
        Return obvserviceentrydal.getProcServiceRate(proCode, rcCode, mhCode)
    End Function
    Public Function getProcServiceDiscount(Optional ByVal ProcCode As String = "", Optional ByVal RcCode As String = "") As String
        Dim obvserviceentrydal As New Cylaza.Sysatro.CAS.SqlDataLayer.ServiceEntryDAL
        Return obvserviceentrydal.getProcServiceDiscount(ProcCode, RcCode)
    End Function

    ''' <summary>
    ''' Each DTO is priced in place, rate, discount, year and co-pay, and the whole list is then
    ''' saved in one DAL call.
    ''' </summary>
    Public Function InsertEquipServiceEntry(ByVal _ServiceEntryDtoList As List(Of ServiceEntryDto), Optional ByVal crdLmtPntNo As String = "") As String
        Try
            Dim _ServiceEntryDAL As New ServiceEntryDAL
            Dim obvSettings As New SettingsBLL()
            Dim sSetlDtls As String = ""
            ' The financial year is taken from today's date once and stamped on every entry in the
            ' list.
            Dim FinYear As Integer = obvSettings.GetFinancialYear(DateTime.Now.Date)
            Dim sResult As String = ""
            ' iSvcRate holds the gross amount, quantity times rate, and is reset for each entry.
            Dim iSvcRate As Double = 0.0

            For Each _ServiceEntryDto As ServiceEntryDto In _ServiceEntryDtoList
                _ServiceEntryDto.Service_EdtDate = DateTime.Now()
                iSvcRate = 0.0
                ' Only non-package entries, svc_package "N" with an empty pkcode, get a looked-up
                ' rate. Any other entry takes packageRate with zero discount. VB's And evaluates
                ' both sides.
                If _ServiceEntryDto.svc_package = "N" And _ServiceEntryDto.svc_pkcode = "" Then
                    If _ServiceEntryDto.IsInsured Then
                        _ServiceEntryDto.ServiceRate = getProcSchemeRate(_ServiceEntryDto.ScCode, "I", _ServiceEntryDto.RC_Code, _ServiceEntryDto.ProcedureCode, _ServiceEntryDto.MultiHospitalCode)
                        _ServiceEntryDto.ServiceDiscPersnt = getProcSchemeDiscount(_ServiceEntryDto.ScCode, "I", _ServiceEntryDto.RC_Code, _ServiceEntryDto.ProcedureCode, _ServiceEntryDto.MultiHospitalCode)
                    Else
                        _ServiceEntryDto.ServiceRate = getProcServiceRate(_ServiceEntryDto.ProcedureCode, _ServiceEntryDto.RC_Code, _ServiceEntryDto.MultiHospitalCode)
                        _ServiceEntryDto.ServiceDiscPersnt = getProcServiceDiscount(_ServiceEntryDto.ProcedureCode, _ServiceEntryDto.RC_Code)
                    End If
                Else
                    _ServiceEntryDto.ServiceRate = _ServiceEntryDto.packageRate
                    _ServiceEntryDto.ServiceDiscPersnt = 0
                End If
                ' For example, quantity 2 at rate 150 gives a gross of 300. A 10 percent discount
                ' then gives a ServiceDiscAmt of 30.
                iSvcRate = _ServiceEntryDto.ServiceQty * _ServiceEntryDto.ServiceRate

                ' When the discount percent is zero, ServiceDiscAmt keeps whatever value the DTO
                ' already carried.
                If _ServiceEntryDto.ServiceDiscPersnt <> 0 Then
                    _ServiceEntryDto.ServiceDiscAmt = (iSvcRate * _ServiceEntryDto.ServiceDiscPersnt) / 100.0
                End If

                _ServiceEntryDto.Service_FinYear = FinYear
                ' The same non-package test gates the co-pay step, so package entries never get a
                ' co-pay computed here.
                If _ServiceEntryDto.svc_package = "N" And _ServiceEntryDto.svc_pkcode = "" Then
                    If _ServiceEntryDto.IsInsured Then
                        Dim pbll As New InPatientBLL
                        ' The insurance serial is fetched for the first insured entry, using that
                        ' entry's IP_No, and reused for later entries. If the lookup returns
                        ' empty, the next insured entry queries again.
                        If sSetlDtls.Length <= 0 Then
                            sSetlDtls = pbll.getInPatientInsurNo(_ServiceEntryDto.IP_No, "")
                        End If
                        _ServiceEntryDto.INS_Slno = sSetlDtls
                        ' An empty serial or "0" means no scheme applies, and IP_coPayamt is left
                        ' untouched.
                        If _ServiceEntryDto.INS_Slno.Length > 0 AndAlso _ServiceEntryDto.INS_Slno <> "0" Then

                            Dim dtIns As DataTable

                            dtIns = pbll.InsuranceScheme(_ServiceEntryDto.IP_No, _ServiceEntryDto.INS_Slno)
                            ' Only the first row is read. An empty table throws, which the Catch
                            ' below turns into "False".
                            _ServiceEntryDto.IP_CoPayPercnt = Convert.ToDouble(dtIns.Rows(0)("CoPayPrsnt"))
                            Dim copaybasedon As String = ""
                            copaybasedon = dtIns.Rows(0)("CoPayBasedOn")
                            ' "N" applies co-pay to the net amount after discount, and "G" applies
                            ' it to the gross. For gross 300, discount 30 and 20 percent co-pay,
                            ' "N" gives 54 and "G" gives 60. Any other value leaves the amount
                            ' unchanged.
                            If _ServiceEntryDto.IP_CoPayPercnt <> 0 And copaybasedon = "N" Then
                                _ServiceEntryDto.IP_coPayamt = ((iSvcRate - _ServiceEntryDto.ServiceDiscAmt) * _ServiceEntryDto.IP_CoPayPercnt) / 100.0
                            ElseIf _ServiceEntryDto.IP_CoPayPercnt <> 0 And copaybasedon = "G" Then
                                _ServiceEntryDto.IP_coPayamt = (iSvcRate * _ServiceEntryDto.IP_CoPayPercnt) / 100.0
                            End If 'If copaybasedon = "N"
                        End If 'If _ServiceEntryDto.INS_Slno.Length > 0 Then
                    End If 'If _ServiceEntryDto.IsInsured Then
                End If
            Next

            ' The DAL's string result is returned as-is once every entry in the list has been
            ' priced.
            sResult = _ServiceEntryDAL.InsertEquipServiceEntry(_ServiceEntryDtoList)

            Return sResult
        Catch ex As Exception
            Dim objAS As New SqlDataLayer.AppSettings
            ' Errors are logged to a text file, and the caller sees only the string "False", not
            ' an exception.
            objAS.SaveTextToFile("ServiceEntry.bll InsertEquipServiceEntry()" & ex.Message)
            Return "False"
        End Try
    End Function
    ''' <summary>
    ''' Unlike the equipment insert, the rate and discount percent already on each DTO are used
    ''' without any lookup.
    ''' </summary>
    Public Function InsertMultiServiceEntry(ByVal _ServiceEntryDtoList As List(Of ServiceEntryDto), Optional ByVal crdLmtPntNo As String = "") As String
        Try
            Dim _ServiceEntryDAL As New ServiceEntryDAL
            Dim obvSettings As New SettingsBLL()
            Dim FinYear As Integer = obvSettings.GetFinancialYear(DateTime.Now.Date)
            Dim oPrlBll As New InPatientBLL
            Dim sResult As String = ""
            Dim slRate As Double = 0.0
            Dim FreeCanDisAmt As Double = 0.0
            Dim PaidCanDisAmt As Double = 0.0
            Dim ReactCanDisAmt As Double = 0.0
            Dim PrevReactCanDisAmt As Double = 0.0
            For Each _ServiceEntryDto As ServiceEntryDto In _ServiceEntryDtoList
                _ServiceEntryDto.Service_EdtDate = DateTime.Now()
                Dim iSvcRate As Double = 0.0


                ' This uses the same gross and discount arithmetic as the equipment insert, and a
                ' zero percent again keeps the existing ServiceDiscAmt.
                iSvcRate = _ServiceEntryDto.ServiceQty * _ServiceEntryDto.ServiceRate
                If _ServiceEntryDto.ServiceDiscPersnt <> 0 Then
                    _ServiceEntryDto.ServiceDiscAmt = (iSvcRate * _ServiceEntryDto.ServiceDiscPersnt) / 100.0
                End If
                _ServiceEntryDto.Service_FinYear = FinYear
                ' GetBasicProcedureRate is queried twice when the value is present, once for the
                ' null test and once for the value. Only HospitalRate from row 0 is read, and
                ' DBNull becomes 0.
                slRate = Convert.ToDouble(IIf(IsDBNull(oPrlBll.GetBasicProcedureRate(_ServiceEntryDto.ProcedureCode).Rows(0)("HospitalRate")) = True, "0", oPrlBll.GetBasicProcedureRate(_ServiceEntryDto.ProcedureCode).Rows(0)("HospitalRate")))

                ' A positive basic rate is recorded as the hospital rate, labelled "IP Rate".
                ' Otherwise the entry's own rate is copied and labelled "Entered Rate".
                If slRate > 0 Then
                    _ServiceEntryDto.Service_HospitalRate = slRate
                    _ServiceEntryDto.Service_RateInfo = "IP Rate"
                Else
                    _ServiceEntryDto.Service_HospitalRate = _ServiceEntryDto.ServiceRate
                    _ServiceEntryDto.Service_RateInfo = "Entered Rate"
                End If
                ' slRate is cleared so the next entry cannot inherit this rate.
                slRate = 0.0

                ' Discounts are totalled only when a credit-limit number is given. "I", or "A"
                ' with ServiceSlno "NIL", counts as free. "A" with a real serial adds to
                ' reactivated and to previous-discount totals. "C" with a real serial counts as
                ' paid. Other combinations are not counted.
                If crdLmtPntNo <> "" Then

                    If _ServiceEntryDto.ServiceCancel = "I" Or (_ServiceEntryDto.ServiceCancel = "A" And _ServiceEntryDto.ServiceSlno = "NIL") Then
                        FreeCanDisAmt = FreeCanDisAmt + _ServiceEntryDto.ServiceDiscAmt
                    ElseIf _ServiceEntryDto.ServiceCancel = "A" And _ServiceEntryDto.ServiceSlno <> "NIL" Then
                        ReactCanDisAmt = ReactCanDisAmt + _ServiceEntryDto.ServiceDiscAmt
                        PrevReactCanDisAmt = PrevReactCanDisAmt + _ServiceEntryDto.PreviousDiscAmount
                    ElseIf _ServiceEntryDto.ServiceCancel = "C" And _ServiceEntryDto.ServiceSlno <> "NIL" Then
                        PaidCanDisAmt = PaidCanDisAmt + _ServiceEntryDto.ServiceDiscAmt
                    End If
                End If
            Next
            Dim sRes As String
            If crdLmtPntNo <> "" Then
                ' When every total is zero, the list is saved without passing crdLmtPntNo to the
                ' DAL.
                If FreeCanDisAmt <> 0 Or PaidCanDisAmt <> 0 Or ReactCanDisAmt <> 0 Or PrevReactCanDisAmt <> 0 Then
                    Dim nspsdal As New NSPatientSearchDAL
                    ' The second argument combines previous reactivated and paid amounts, and the
                    ' third combines free and reactivated amounts. The result codes "-1" and "-2"
                    ' are mapped to the messages below.
                    sRes = nspsdal.PatientWiseDiscCheck(crdLmtPntNo, PrevReactCanDisAmt + PaidCanDisAmt, FreeCanDisAmt + ReactCanDisAmt)
                    If sRes = "-1" Then
                        Return "Discount Limit has Already Reached for the Patient"
                    ElseIf sRes = "-2" Then
                        Return "Discount Limit Date is less than Current Date"
                    ElseIf sRes <> FreeCanDisAmt + ReactCanDisAmt Then
                        Return "Given discount is not within the limit, Maximum Discount Limit is:" & sRes & ""
                    Else
                        ' Only this path hands crdLmtPntNo to the DAL, after the limit check has
                        ' returned exactly the requested total.
                        sResult = _ServiceEntryDAL.InsertMultiServiceEntry(_ServiceEntryDtoList, crdLmtPntNo)
                    End If
                Else
                    sResult = _ServiceEntryDAL.InsertMultiServiceEntry(_ServiceEntryDtoList)
                End If
            Else
                sResult = _ServiceEntryDAL.InsertMultiServiceEntry(_ServiceEntryDtoList)
            End If

            Return sResult
        Catch ex As Exception
            Dim objAS As New SqlDataLayer.AppSettings
            objAS.SaveTextToFile("ServiceEntry.bll InsertMultiServiceEntry()" & ex.Message)
            Return "False"
        End Try
    End Function
    ''' <summary>
    ''' Cancel and delete return the DAL's Boolean. They have no Try block, so exceptions reach the
    ''' caller, unlike the inserts.
    ''' </summary>
    Public Function CancelServiceEntry(ByVal _ServiceEntryDto As ServiceEntryDto) As Boolean
        Dim _ServiceEntryDAL As New ServiceEntryDAL
        Return _ServiceEntryDAL.CancelServiceEntry(_ServiceEntryDto)
    End Function
    Public Function DeleteServiceEntry(ByVal _ServiceEntryDto As ServiceEntryDto) As Boolean
        Dim _ServiceEntryDAL As New ServiceEntryDAL
        Return _ServiceEntryDAL.DeleteServiceEntry(_ServiceEntryDto)
    End Function

    ''' <summary>
    ''' The ordering, scheme display, scheme code and hide-cancel options are all forwarded to the
    ''' DAL unchanged.
    ''' </summary>
    Public Function ListAllServiceEntry(ByVal _serviceEntryDto As ServiceEntryDto, Optional ByVal sOrder As String = "", Optional ByVal sSchemeNameDisplay As String = "N", Optional ByVal ScCode As String = "", Optional ByVal sHideCancel As String = "") As System.Data.DataTable
        Dim _ServiceEntryDAL As New ServiceEntryDAL
        Return _ServiceEntryDAL.ListAllServiceEntry(_serviceEntryDto, sOrder, sSchemeNameDisplay, ScCode, sHideCancel)
    End Function
    Public Function GetInfoOnEquipServiceEntry(ByVal _serviceEntryDto As ServiceEntryDto, Optional ByVal sSchemeNameDisplay As String = "N", Optional ByVal ScCode As String = "") As System.Data.DataTable
        Dim _ServiceEntryDAL As New ServiceEntryDAL
        Return _ServiceEntryDAL.GetInfoOnEquipServiceEntry(_serviceEntryDto, sSchemeNameDisplay, ScCode)
    End Function
    Public Function GetInfoOnMultiServiceEntry(ByVal _serviceEntryDto As ServiceEntryDto, Optional ByVal sSchemeNameDisplay As String = "N", Optional ByVal ScCode As String = "") As System.Data.DataTable
        Dim _ServiceEntryDAL As New ServiceEntryDAL
        Return _ServiceEntryDAL.GetInfoOnMultiServiceEntry(_serviceEntryDto, sSchemeNameDisplay, ScCode)
    End Function

    ''' <summary>
    ''' This forwards to the DAL with the hospital, scheme, procedure and rate codes in that order.
    ''' </summary>
    Public Function GetSchemeServiceCopay(ByVal mhcode As String, ByVal sccode As String, ByVal PDcode As String, ByVal RCcode As String) As DataTable
        Dim serentData = New ServiceEntryDAL()
        Return serentData.GetSchemeServiceCopay(mhcode, sccode, PDcode, RCcode)
    End Function
    ''' <summary>
    ''' Quantity and old quantity are passed as strings, and the DAL's string reply is returned
    ''' without interpretation.
    ''' </summary>
    Public Function GetPackageItemAvail(ByVal PageCode As String, ByVal pkCode As String, ByVal ipNO As String, ByVal pdCode As String, ByVal Qty As String, ByVal OldQty As String) As String
        Dim serentDat = New ServiceEntryDAL()
        Return serentDat.GetPackageItemAvail(PageCode, pkCode, ipNO, pdCode, Qty, OldQty)
    End Function

    Public Function GetMultiProListByProDescPK(ByVal IPNO As String, ByVal PkCode As String, Optional ByVal ProcedureName As String = "", Optional ByVal Hoc_Code As String = "", Optional ByVal Ou_Code As String = "", Optional ByVal Equip As String = "") As System.Data.DataTable
        Dim obvserviceentrydal As New Cylaza.Sysatro.CAS.SqlDataLayer.ServiceEntryDAL
        Return obvserviceentrydal.GetMultiProListByProDescPK(IPNO, PkCode, ProcedureName, Hoc_Code, Ou_Code, Equip)
    End Function
    ''' <summary>
    ''' Every argument is a string, including the covered and previously covered amounts, and the
    ''' DAL's reply is returned unchanged.
    ''' </summary>
    Public Function CreditLimit(ByVal Mode As String, ByVal IpNo As String, ByVal InsSlno As String, ByVal MhCode As String, ByVal Covered As String, ByVal PreCovered As String) As String
        Return New ServiceEntryDAL().CreditLimit(Mode, IpNo, InsSlno, MhCode, Covered, PreCovered)
    End Function
    Public Function CheckCreditLimit(ByVal IPNo As String) As DataTable
        Return New ServiceEntryDAL().CheckCreditLimit(IPNo)
    End Function

    ''' <summary>
    ''' The transaction type and serial are forwarded, and the previous value comes back as a
    ''' string.
    ''' </summary>
    Public Function GetPreviousValue(ByVal TransType As String, ByVal SlNo As String) As String
        Return New ServiceEntryDAL().GetPreviousValue(TransType, SlNo)
    End Function
    ''' <summary>
    ''' The summary is fetched by inpatient number and hospital code, and the table is returned
    ''' without filtering.
    ''' </summary>
    Public Function getServiceSummary(ByVal ipNo As String, ByVal mhCode As String) As DataTable
        Dim serentData = New ServiceEntryDAL()
        Return serentData.getServiceSummary(ipNo, mhCode)
    End Function


End Class
