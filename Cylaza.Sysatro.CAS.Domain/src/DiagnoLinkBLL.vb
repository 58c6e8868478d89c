' Forwards requests, as the method names put them, for TPA and insurance lookups, OP and IP bills
' and invoices, remarks, policy details, audit, review, queries and assorted codes to
' DiagnoLinkDAL. Each method constructs a DiagnoLinkDAL inline for that one call and passes its
' arguments in the same order to the data-layer method of the same name. The result, whether
' DataTable, String or Boolean, comes back unchanged. The class holds no fields and adds no checks
' or conversions, so calls share no state here and can be made in any order. Exceptions from the
' data layer reach the caller as raised.
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

''' <summary>
''' Represents  DiagnoLink
''' </summary>
''' <remarks>
''' </remarks>
''' 
Public Class DiagnoLinkBLL

    ''' <summary>
    ''' Loads TPA list 
    ''' </summary>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function LoadTPAList(Optional ByVal SearchWord As String = "") As DataTable
        ' SearchWord defaults to ""; the DAL instance exists only for this one expression and is
        ' not kept.
        Return (New DiagnoLinkDAL).LoadTPAList(SearchWord)
    End Function

    ''' <summary>
    ''' Loads Insurances
    ''' </summary>
    ''' <param name="TpaCode"></param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function LoadInsurances(Optional ByVal SearchWord As String = "", Optional ByVal TpaCode As String = "") As DataTable
        ' Both SearchWord and TpaCode default to empty strings, so LoadInsurances() sends ("",
        ' "").
        Return (New DiagnoLinkDAL).LoadInsurances(SearchWord, TpaCode)
    End Function
    ''' <summary>
    ''' Only FromDate and ToDate are required; the ten optional String filters default to "". They
    ''' are forwarded by position, so their order must line up with the data layer's signature.
    ''' </summary>
    Public Function GetOPBills(ByVal FromDate As Date, ByVal ToDate As Date, _
           Optional ByVal TPScheme As String = "", Optional ByVal Insurance As String = "", Optional ByVal DataType As String = "", Optional ByVal tpain As String = "", Optional ByVal modules As String = "", Optional ByVal billno As String = "", Optional ByVal patientno As String = "", Optional ByVal excludezeroclaim As String = "", Optional ByVal spe As String = "", Optional ByVal doc As String = "") As DataTable

        ' The modules argument is the only filter here that GetIPBills lacks.
        Dim _Dal As New DiagnoLinkDAL
        Return _Dal.GetOPBills(FromDate, ToDate, TPScheme, Insurance, DataType, tpain, modules, billno, patientno, excludezeroclaim, spe, doc)

    End Function
    ''' <summary>
    ''' IP counterpart of GetOPBills, with nine optional String filters all defaulting to "" and no
    ''' modules filter.
    ''' </summary>
    Public Function GetIPBills(ByVal FromDate As Date, ByVal ToDate As Date, _
              Optional ByVal TPScheme As String = "", Optional ByVal Insurance As String = "", Optional ByVal DataType As String = "", Optional ByVal tpain As String = "", Optional ByVal billno As String = "", Optional ByVal patientno As String = "", Optional ByVal excludezeroclaim As String = "", Optional ByVal spe As String = "", Optional ByVal doc As String = "") As DataTable

        Dim _Dal As New DiagnoLinkDAL
        Return _Dal.GetIPBills(FromDate, ToDate, TPScheme, Insurance, DataType, tpain, billno, patientno, excludezeroclaim, spe, doc)

    End Function

    ''' <summary>
    ''' Both ModuleNo and BillMode are required here, while LoadIPInvoices needs only ModuleNo.
    ''' </summary>
    Public Function GetOPInvoices(ByVal ModuleNo As String, ByVal BillMode As String) As DataTable

        Return (New DiagnoLinkDAL).GetOPInvoices(ModuleNo, BillMode)
    End Function

    Public Function LoadIPInvoices(ByVal ModuleNo As String) As DataTable
        Return (New DiagnoLinkDAL).LoadIPInvoices(ModuleNo)
    End Function

    ''' <summary>
    ''' An omitted FromDate or ToDate is Nothing, which for a Date means its default value. The data
    ''' layer therefore receives the minimum Date rather than a missing value.
    ''' </summary>
    Public Function GetRemarksEntry(ByVal ModuleNo As String, ByVal BillMode As String, ByVal Topup As String, Optional ByVal FromDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing, Optional ByVal excludezeroclaim As String = "") As DataTable

        Return (New DiagnoLinkDAL).GetRemarksEntry(ModuleNo, BillMode, Topup, FromDate, ToDate, excludezeroclaim)
    End Function

    ''' <summary>
    ''' Same date defaulting as GetRemarksEntry, but without BillMode or Topup.
    ''' </summary>
    Public Function GetIPRemarksEntry(ByVal ModuleNo As String, Optional ByVal FromDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing, Optional ByVal excludezeroclaim As String = "") As DataTable

        Return (New DiagnoLinkDAL).GetIPRemarksEntry(ModuleNo, FromDate, ToDate, excludezeroclaim)
    End Function

    ''' <summary>
    ''' Six required values come first. _ApplogDTO defaults to Nothing and is forwarded as such, so
    ''' handling a missing log object is left to the data layer.
    ''' </summary>
    Public Function SaveOPRemarks(ByVal ModuleName As String, ByVal Serial As String, ByVal Remarks As String, _
          ByVal Modifier As String, ByVal OPActivity As String, ByVal ModuleNo As String, _
          Optional ByVal ApprovalCode As String = "", Optional ByVal Toothno As String = "", _
          Optional ByVal pdcode As String = "", _
          Optional ByVal _ApplogDTO As ApplogDto = Nothing, _
          Optional ByVal reqcode As String = "") As Boolean

        Return (New DiagnoLinkDAL).SaveOPRemarks(ModuleName, Serial, Remarks, Modifier, OPActivity, ModuleNo, ApprovalCode, Toothno, pdcode, _ApplogDTO, reqcode)
    End Function

    ''' <summary>
    ''' Unlike SaveOPRemarks, ModuleNo is optional here, and IpNo and Drgproccode are added. The
    ''' optional strings default to "" and _ApplogDTO to Nothing, with thirteen values passed by
    ''' position.
    ''' </summary>
    Public Function SaveIPRemarks(ByVal ModType As String, ByVal Serial As String, ByVal Remarks As String, _
          ByVal Modifier As String, ByVal IPActivity As String, Optional ByVal ApprovalCode As String = "", Optional ByVal IpNo As String = "", Optional ByVal ModuleNo As String = "", Optional ByVal Toothno As String = "", Optional ByVal pdcode As String = "", _
          Optional ByVal _ApplogDTO As ApplogDto = Nothing, _
          Optional ByVal Drgproccode As String = "", _
          Optional ByVal reqcode As String = "") As Boolean

        Return (New DiagnoLinkDAL).SaveIPRemarks(ModType, Serial, Remarks, Modifier, IPActivity, ApprovalCode, IpNo, ModuleNo, Toothno, pdcode, _ApplogDTO, Drgproccode, reqcode)
    End Function

    ''' <summary>
    ''' ModuleName, ModuleNo and InsuranceNo are required; Pt_No, TopUp and tpain default to empty
    ''' strings.
    ''' </summary>
    Public Function GetOPPolicyDetails(ByVal ModuleName As String, ByVal ModuleNo As String, ByVal InsuranceNo As String, Optional ByVal Pt_No As String = "", Optional ByVal TopUp As String = "", Optional ByVal tpain As String = "") As DataTable

        Return (New DiagnoLinkDAL).GetOPPolicyDetails(ModuleName, ModuleNo, InsuranceNo, Pt_No, TopUp, tpain)
    End Function

    ''' <summary>
    ''' slNo and OPIP are required; ModuleNo, topup and uscode default to empty strings.
    ''' </summary>
    Public Function SaveAudit(ByVal slNo As String, ByVal OPIP As String, Optional ByVal ModuleNo As String = "", Optional ByVal topup As String = "", Optional ByVal uscode As String = "") As Boolean

        Return (New DiagnoLinkDAL).SaveAudit(slNo, OPIP, ModuleNo, topup, uscode)
    End Function

    ''' <summary>
    ''' Four required strings, Page among them, precede the optional topup and uscode.
    ''' </summary>
    Public Function SaveConfirmReview(ByVal ModuleNo As String, ByVal Slno As String, ByVal Page As String, ByVal OPIP As String, Optional ByVal topup As String = "", Optional ByVal uscode As String = "") As Boolean

        Return (New DiagnoLinkDAL).SaveConfirmReview(ModuleNo, Slno, Page, OPIP, topup, uscode)
    End Function

    ''' <summary>
    ''' All five values are required, and none is checked for emptiness before forwarding.
    ''' </summary>
    Public Function SendQuery(ByVal slNo As String, ByVal Query As String, ByVal ptNo As String, ByVal doCode As String, ByVal Target As String) As Boolean

        Return (New DiagnoLinkDAL).SendQuery(slNo, Query, ptNo, doCode, Target)
    End Function

    ''' <summary>
    ''' Takes the same slNo and ptNo values that SendQuery receives.
    ''' </summary>
    Public Function GetQueryList(ByVal slNo As String, ByVal ptNo As String) As DataTable
        Return (New DiagnoLinkDAL).GetQueryList(slNo, ptNo)
    End Function

    ''' <summary>
    ''' Fourteen values are passed by position; the eight optional ones, PolicyNo through emirateid,
    ''' default to empty strings.
    ''' </summary>
    Public Function SavePolicyDetails(ByVal ModuleName As String, ByVal PtNo As String, _
        ByVal OPIP As String, ByVal InsuranceNo As String, ByVal IpNo As String, ByVal ModuleNo As String, _
        Optional ByVal PolicyNo As String = "", Optional ByVal CardNo As String = "", Optional ByVal ClaimNo As String = "", Optional ByVal ApprovalCode As String = "", Optional ByVal Romcode As String = "", _
        Optional ByVal encounter As String = "", Optional ByVal vscslno As String = "", Optional ByVal emirateid As String = "") As Boolean

        Return (New DiagnoLinkDAL).SavePolicyDetails(ModuleName, PtNo, OPIP, InsuranceNo, IpNo, ModuleNo, PolicyNo, CardNo, ClaimNo, ApprovalCode, Romcode, encounter, vscslno, emirateid)
    End Function

    ''' <summary>
    ''' Argument order differs from GetOPPolicyDetails: InsuranceNo comes first, then IpNo and PtNo,
    ''' with tpain before topup.
    ''' </summary>
    Public Function GetIPPolicyDetails(ByVal InsuranceNo As String, ByVal IpNo As String, ByVal PtNo As String, Optional ByVal tpain As String = "", Optional ByVal topup As String = "") As DataTable

        Return (New DiagnoLinkDAL).GetIPPolicyDetails(InsuranceNo, IpNo, PtNo, tpain, topup)
    End Function

    ''' <summary>
    ''' tpain defaults to an empty string.
    ''' </summary>
    Public Function LoadInsDetails(ByVal InsuranceNo As String, Optional ByVal tpain As String = "") As DataTable
        Return (New DiagnoLinkDAL).LoadInsDetails(InsuranceNo, tpain)
    End Function

    ''' <summary>
    ''' Parameterless lookup, as are GetRomCode and GetReqDoctor.
    ''' </summary>
    Public Function GetICDMandatoryDL() As DataTable
        Return (New DiagnoLinkDAL).GetICDMandatoryDL()
    End Function

    Public Function GetICDMarking(ByVal DoCode As String, ByVal ModuleNo As String) As DataTable
        Return (New DiagnoLinkDAL).GetICDMarking(DoCode, ModuleNo)
    End Function

    ''' <summary>
    ''' Both insNo and topup are required.
    ''' </summary>
    Public Function GetTopupInsurance(ByVal insNo As String, ByVal topup As String) As DataTable
        Return (New DiagnoLinkDAL).GetTopupInsurance(insNo, topup)
    End Function

    Public Function GetRomCode() As DataTable
        Return (New DiagnoLinkDAL).GetRomCode()
    End Function

    ''' <summary>
    ''' defaultvalue falls back to "N" when omitted.
    ''' </summary>
    Public Function GetEncounterType(ByVal moduletype As String, Optional ByVal defaultvalue As String = "N") As DataTable
        Return (New DiagnoLinkDAL).GetEncounterType(moduletype, defaultvalue)
    End Function

    ''' <summary>
    ''' Returns the String produced by the data layer; SaveInsslno is the matching write and takes
    ''' Incode and slno.
    ''' </summary>
    Public Function GetInsslno(ByVal OPIP As String, ByVal slno As String, ByVal ModuleName As String, ByVal tpup As String) As String
        Return (New DiagnoLinkDAL).GetInsslno(OPIP, slno, ModuleName, tpup)
    End Function

    Public Function SaveInsslno(ByVal Incode As String, ByVal slno As String) As Boolean
        Return (New DiagnoLinkDAL).SaveInsslno(Incode, slno)
    End Function

    Public Function GetReqDoctor() As DataTable
        Return (New DiagnoLinkDAL).GetReqDoctor()
    End Function

    ''' <summary>
    ''' Returns a String with no arguments, unlike GetReqDoctor, which returns a DataTable.
    ''' </summary>
    Public Function GetReqDoctorflag() As String
        Return (New DiagnoLinkDAL).GetReqDoctorflag()
    End Function

    Public Function GetReqDoctordptype(ByVal docode As String) As String
        Return (New DiagnoLinkDAL).GetReqDoctordptype(docode)
    End Function

    Public Function GetAppReq(ByVal sccode As String, ByVal pdcode As String) As String
        Return (New DiagnoLinkDAL).GetAppReq(sccode, pdcode)
    End Function

    ''' <summary>
    ''' Only Billmode is required; the seven other selectors default to empty strings, and the
    ''' result is a String.
    ''' </summary>
    Public Function GetDiagnosisIPOP(ByVal Billmode As String, Optional ByVal IPNO As String = "", Optional ByVal VSC_Slno As String = "", Optional ByVal pt_no As String = "", Optional ByVal Do_Code As String = "", Optional ByVal ModuleNo As String = "", Optional ByVal ModuleName As String = "", Optional ByVal BillNo As String = "") As String
        Return (New DiagnoLinkDAL).GetDiagnosisIPOP(Billmode, IPNO, VSC_Slno, pt_no, Do_Code, ModuleNo, ModuleName, BillNo)
    End Function

    ''' <summary>
    ''' Both billno and modules are required, and the String status is returned unchanged.
    ''' </summary>
    Public Function GetClaimStatus(ByVal billno As String, ByVal modules As String) As String
        Return (New DiagnoLinkDAL).GetClaimStatus(billno, modules)
    End Function

    ''' <summary>
    ''' _ApplogDTO defaults to Nothing and is passed on as given, as in SaveOPRemarks and
    ''' SaveIPRemarks.
    ''' </summary>
    Public Function CancelReviewProcess(ByVal billno As String, ByVal modules As String, ByVal review As String, ByVal tpup As String, Optional ByVal _ApplogDTO As ApplogDto = Nothing) As Boolean
        Return (New DiagnoLinkDAL).CancelReviewProcess(billno, modules, review, tpup, _ApplogDTO)
    End Function


End Class
