' Forwards issue-to-patient work to the IP issue data layer, and SaveIssueToPatient is the one
' method that adds logic before saving. It stamps the current financial year on the master DTO
' through SettingsBLL, then checks every detail line's quantities. It calls the DAL save only when
' all lines pass. The other lookups, the delete and the update return whatever the shared DAL
' instance gives back.
Option Explicit On

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

''' <summary>
''' One data-layer instance is created with each BLL object and shared by all its calls.
''' </summary>
Public Class IPIssuetoPatientsBLL
    Dim _IpIssuetoPatDAL As New IPIssuetoPatientsDAL
    Public Function GetIsuranceDataDetails(ByVal IpNo As String, Optional ByVal sVscslno As String = "") As DataTable
        Return _IpIssuetoPatDAL.GetIsuranceDataDetails(IpNo, sVscslno)
    End Function


    Public Function GenIssueNoForIssueToPatients(ByVal OuCode As String, Optional ByVal sIpNo As String = "") As String
        Return _IpIssuetoPatDAL.GenIssueNoForIssueToPatients(OuCode, sIpNo)
    End Function


    Public Function GetCessAmount(ByVal OuCode As String) As String
        Return _IpIssuetoPatDAL.GetCessAmount(OuCode)
    End Function

    Public Function GetMedcineCess(ByVal OuCode As String) As Integer
        Return _IpIssuetoPatDAL.GetMedcineCess(OuCode)
    End Function

    ''' <summary>
    ''' _decimalCnt defaults to 2 and, like crdLmtPntNo, is handed to the DAL unchanged.
    ''' </summary>
    Public Function SaveIssueToPatient(ByVal IssuetoPatientMast As IPIssuetoPatientsDto, ByVal IssuetoPatientDetl As List(Of IPIssuetoPatientsDto), Optional ByVal crdLmtPntNo As String = "", Optional ByVal _decimalCnt As Integer = 2) As String

        'Check Zero Qty
        Dim _ZeroQty, _ZeroLooseQty As Double
        Dim bmc_fincode As String
        Dim _settingsBLL As New SettingsBLL
        ' The year comes from the current system clock and is written onto the master DTO before
        ' validation, so the caller's object is changed even when the check below throws.
        bmc_fincode = _settingsBLL.GetFinancialYear(System.DateTime.Now())
        IssuetoPatientMast.BMC_FINYEAR = bmc_fincode

        ' Every line is checked before any save is attempted. An empty list skips the loop and
        ' goes straight to the DAL, while a Nothing list makes For Each throw.
        For Each ITEM In IssuetoPatientDetl
            _ZeroQty = ITEM.BDN_QTY
            _ZeroLooseQty = ITEM.BDN_LOOSE

            ' Only the sum is tested. Qty 0 with loose 0 throws; qty 2 with loose 0, or qty 0 with
            ' loose 5, passes; qty 3 with loose -3 also sums to 0 and throws.
            If (_ZeroQty + _ZeroLooseQty) = 0 Then
                Throw New Exception("Quantity or Loose quantity cannot be zero..")
            End If
        Next
        Return _IpIssuetoPatDAL.SaveIssueToPatient(IssuetoPatientMast, IssuetoPatientDetl, crdLmtPntNo, _decimalCnt)
    End Function

    ''' <summary>
    ''' OutletCode is typed Object and passed on as it is.
    ''' </summary>
    Public Function GetMasterData(ByVal IP_No As String, ByVal OutletCode As Object, Optional ByVal sShowAllOutlet As String = "", Optional ByVal sPtno As String = "") As DataTable
        Return _IpIssuetoPatDAL.GetMasterData(IP_No, OutletCode, sShowAllOutlet, sPtno)
    End Function

    Public Function GetChildDatas(ByVal ReqNo As String, ByVal Imno As String, ByVal OuCode As String) As DataTable
        Return _IpIssuetoPatDAL.GetChildDatas(ReqNo, Imno, OuCode)
    End Function

    Public Function DeleteIssueToPatient(ByVal ReqNo As String, ByVal BmNo As String, ByVal OuCode As String, ByVal UsCode As String, Optional ByVal crdLmtPntNo As String = "", Optional ByVal remarks As String = "") As String
        Return _IpIssuetoPatDAL.DeleteIssueToPatient(ReqNo, BmNo, OuCode, UsCode, crdLmtPntNo, remarks)
    End Function

    Public Function GetPCCntrCode(ByVal OuCode As String) As String
        Return _IpIssuetoPatDAL.GetPCCntrCode(OuCode)
    End Function

    Public Function GetSchemeCopay(ByVal mhcode As String, ByVal sccode As String, ByVal itcode As String) As DataTable
        Return _IpIssuetoPatDAL.GetSchemeCopay(mhcode, sccode, itcode)
    End Function
    Public Function CheckMedicineValidation(ByVal oucode As String, ByVal itcode As String) As Integer
        Return _IpIssuetoPatDAL.CheckMedicineValidation(oucode, itcode)
    End Function

    Public Function GetPatOucode(Ipno As String) As String
        Return _IpIssuetoPatDAL.GetPatOucode(Ipno)
    End Function
    Public Function UpdateIssueToPatient(ByVal IssuetoPatientDetl As List(Of IPIssuetoPatientsDto), Optional ByVal _BmcSlno As String = "", _
                                         Optional ByVal BmNo As String = "", Optional ByVal OuCode As String = "", _
                                         Optional ByVal UsCode As String = "", _
                                         Optional ByVal crdLmtPntNo As String = "") As String
        Dim _settingsBLL As New SettingsBLL
        ' The decimal count is fixed at 2 here, whereas SaveIssueToPatient lets the caller choose
        ' it.
        Dim _DecimalCnt As Integer = 2

        Return _IpIssuetoPatDAL.UpdateIssueToPatient(IssuetoPatientDetl, _BmcSlno, BmNo, OuCode, UsCode, crdLmtPntNo, _DecimalCnt)
    End Function


    Public Function GetGstParameters(ByVal MhCode As String) As DataTable
        Return _IpIssuetoPatDAL.GetGstParameters(MhCode)
    End Function

    Public Function GetGstItemDetails(ByVal ItCode As String) As DataTable
        Return _IpIssuetoPatDAL.GetGstItemDetails(ItCode)
    End Function

    Public Function GetVisitkeyDetails(ByVal sVscslno As String) As DataTable
        Return _IpIssuetoPatDAL.GetVisitkeyDetails(sVscslno)
    End Function
End Class
