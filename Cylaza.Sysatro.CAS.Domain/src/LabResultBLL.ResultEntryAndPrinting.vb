' Serves as the business-layer entry point for lab result entry, verification, printing, delivery,
' templates and dashboard lookups, handing each request to LabResultDAL. Every method creates its
' own new LabResultDAL and forwards its arguments. No fields or shared state exist in this part of
' the class, so no call depends on another having run first. Optional parameters fill in defaults
' such as "N", "Y", "B", "L", 0, empty strings or False before the data layer sees them. Two
' methods add logic of their own: GetResultFromFormula chains a formula evaluation into a result
' update, and GetHistopathologySettings falls back to saving defaults when the settings query
' returns no rows.
Imports System.Data
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Partial Public Class LabResultBLL
    ''' <summary>
    ''' Passes the user code straight to the DAL and returns its DataTable as is, with no
    ''' empty-result or null check at this layer.
    ''' </summary>
    Public Function GetDefaultLabTechnician(ByVal US_CODE As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetDefaultLabTechnician(US_CODE)
    End Function

    ''' <summary>
    ''' Both filters default to empty strings, so a call with no arguments forwards "" for sFilter
    ''' and MHcode; how an empty filter is read is decided in the DAL.
    ''' </summary>
    Public Function GetProceduresListForWorkListPrinting(Optional ByVal sFilter As String = "", Optional ByVal MHcode As String = "") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetProceduresListForWorkListPrinting(sFilter, MHcode)
    End Function

    ''' <summary>
    ''' sWord defaults to "" and is forwarded unchanged as the antibiotic search text.
    ''' </summary>
    Public Function GetAntibiotics(Optional ByVal sWord As String = "") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetAntibiotics(sWord)
    End Function

    ''' <summary>
    ''' Declared without an As clause, so VB gives it an Object return type; callers get whatever
    ''' the DAL save returns and must convert it themselves.
    ''' </summary>
    Public Function SaveMicroscopyResultEntry(ByVal MicroscopyReultEntry As MicroscopyResult)
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.SaveMicroscopyResultEntry(MicroscopyReultEntry)
    End Function

    ''' <summary>
    ''' Takes its keys in the order serial, count, procedure code, and forwards them in that order;
    ''' FPrint defaults to "N" and goes last.
    ''' </summary>
    Public Function GetMicroscopyMaster(ByVal Bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, Optional FPrint As Char = "N") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetMicroscopyMaster(Bmcslno, bmccnt, pdcode, FPrint)
    End Function

    ''' <summary>
    ''' Uses the same key order and FPrint default as GetMicroscopyMaster, so the same three values
    ''' can feed both calls.
    ''' </summary>
    Public Function GetAntibioticsForResult(ByVal Bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, Optional FPrint As Char = "N") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetAntibioticsForResult(Bmcslno, bmccnt, pdcode, FPrint)
    End Function

    ''' <summary>
    ''' RequiredAction and CancelFurther are required; CompleteResult and chkWBKey default to "N".
    ''' All five values reach the DAL in declared order, and its String result comes back unchanged.
    ''' </summary>
    Public Function SaveMicrobiologyResult(ByVal _MicrobiologyParameters As MicrobiologyResultMaster, ByVal RequiredAction As String, ByVal CancelFurther As String, Optional ByVal CompleteResult As String = "N", Optional ByVal chkWBKey As String = "N") As String
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.SaveMicrobiologyResult(_MicrobiologyParameters, RequiredAction, CancelFurther, CompleteResult, chkWBKey)
    End Function

    ''' <summary>
    ''' Returns a MicrobiologyResultMaster rather than a DataTable; that type matches the first
    ''' parameter of SaveMicrobiologyResult.
    ''' </summary>
    Public Function GetExistingMicrobiologyResult(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String) As MicrobiologyResultMaster
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetExistingMicrobiologyResult(BillBookNo, BillNo, Test)
    End Function
    ''' <summary>
    ''' Has no return type, so the result is Object; the method name and the DAL method name are
    ''' spelled the same and must stay in step.
    ''' </summary>
    Public Function SaveCultruSesitvityResult(ByVal CSResultDTO As CultureSensitivityResult)
        Dim ResultEntryDal As New LabResultDAL
        Return ResultEntryDal.SaveCultruSesitvityResult(CSResultDTO)
    End Function

    ''' <summary>
    ''' Keys follow the serial, count, procedure-code order; Fprint defaults to "N" and is forwarded
    ''' last.
    ''' </summary>
    Public Function GetCultureAndSencitivityGenInfoLoad(ByVal Bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, Optional ByVal Fprint As Char = "N") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetCultureAndSencitivityGenInfoLoad(Bmcslno, bmccnt, pdcode, Fprint)
    End Function

    ''' <summary>
    ''' Takes the same three keys as the culture loader above but no print flag.
    ''' </summary>
    Public Function GetAntiBioticEntry(ByVal Bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetAntiBioticEntry(Bmcslno, bmccnt, pdcode)
    End Function

    ''' <summary>
    ''' Takes no arguments; any choice of default lab is made entirely in the DAL.
    ''' </summary>
    Public Function GetDefaultLab() As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetDefaultLab()
    End Function
    ''' <summary>
    ''' Returns a LABParameterSettingDTO, the same type SaveParameters accepts, so a loaded object
    ''' can be edited and handed back for saving.
    ''' </summary>
    Public Function GetLabParameter(ByVal HospitalCode As String, ByVal LabOu_Code As String) As LABParameterSettingDTO
        Dim LabresultParameter As New LabResultDAL
        Return LabresultParameter.GetLabParameter(HospitalCode, LabOu_Code)
    End Function
    ''' <summary>
    ''' The Boolean success flag is whatever the DAL returns; nothing is checked or retried here.
    ''' </summary>
    Public Function SaveParameters(ByVal Dto As LABParameterSettingDTO) As Boolean
        Dim LabResultPara As New LabResultDAL
        Return LabResultPara.SaveParameters(Dto)
    End Function

    ''' <summary>
    ''' The year is passed as a string, and the serial comes back as a String exactly as the DAL
    ''' builds it.
    ''' </summary>
    Public Function GetLastRHTypeResultSerial(ByVal MHcode As String, ByVal yearStr As String) As String
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetLastRHTypeResultSerial(MHcode, yearStr)
    End Function

    ''' <summary>
    ''' Returns whatever DTO the DAL hands back; this layer does not compare it with the object
    ''' passed in.
    ''' </summary>
    Public Function SaveRHTypeResult(ByVal _TRHparameters As TypeRHResultEntryDto, ByVal RequiredAction As String) As TypeRHResultEntryDto
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.SaveRHTypeResult(_TRHparameters, RequiredAction)
    End Function

    ''' <summary>
    ''' Uses the same bill-book, bill and test key shape as GetExistingMicrobiologyResult, but
    ''' returns a DataTable instead of a typed object.
    ''' </summary>
    Public Function GetExistingRHTypeResult(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetExistingRHTypeResult(BillBookNo, BillNo, Test)
    End Function

    ''' <summary>
    ''' The Integer rights value from the DAL is returned as is; its interpretation is left to the
    ''' caller.
    ''' </summary>
    Public Function GetUserRights(ByVal ModuleDescription As String, ByVal UserCode As String, ByVal MH_CODE As String) As Integer
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetUserRights(ModuleDescription, UserCode, MH_CODE)
    End Function

    ''' <summary>
    ''' Key order here is serial, procedure code, count, unlike the serial, count, procedure-code
    ''' order of GetMicroscopyMaster, so arguments copied between the two must be reordered.
    ''' </summary>
    Public Function GetHistoPathologyResult(ByVal Bmc_Slno As String, ByVal pd_Code As String, ByVal Bmc_cnt As String, Optional ByVal FPrint As Char = "N") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetHistoPathologyResult(Bmc_Slno, pd_Code, Bmc_cnt, FPrint)
    End Function

    ''' <summary>
    ''' Returns the HistopathologyDTO the DAL produces after saving.
    ''' </summary>
    Public Function SaveHistopathologyResult(ByVal HistoDTo As HistopathologyDTO) As HistopathologyDTO
        Dim LabResultDto As New LabResultDAL
        Return LabResultDto.SaveHistopathologyResult(HistoDTo)
    End Function


    ''' <summary>
    ''' Shares the serial, procedure code, count order of GetHistoPathologyResult, not that of the
    ''' microscopy loaders.
    ''' </summary>
    Public Function GetDCResultEntryDetails(ByVal bmcSlno As String, ByVal Pdcode As String, ByVal bmcCnt As String) As DataTable
        Dim LabRe As New LabResultDAL
        Return LabRe.GetDCResultEntryDetails(bmcSlno, Pdcode, bmcCnt)
    End Function

    ''' <summary>
    ''' Has no As clause, so the DAL's save result is returned as Object.
    ''' </summary>
    Public Function SaveDcResultEntry(ByVal DcresultEntrydto As DCResultEntryDto)
        Dim Labre As New LabResultDAL
        Return Labre.SaveDcResultEntry(DcresultEntrydto)
    End Function

    ''' <summary>
    ''' RequiredAction is forwarded with the DTO, and the DAL's returned SemenAnalysisDto goes back
    ''' to the caller.
    ''' </summary>
    Public Function SaveSemenAnalysisResult(ByVal _SemenAnalysisParameters As SemenAnalysisDto, ByVal RequiredAction As String) As SemenAnalysisDto
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.SaveSemenAnalysisResult(_SemenAnalysisParameters, RequiredAction)
    End Function

    ''' <summary>
    ''' Only Pg_Code and lbCode are required. The eight optional filters default to "" or False and
    ''' are passed positionally, so any reordering here must be mirrored in the DAL signature.
    ''' </summary>
    Public Function GetResultVerification(ByVal Pg_Code As String, ByVal lbCode As String, Optional ByVal _Filter As String = "", Optional ByVal MH_CODE As String = "", Optional ByVal BillNO As String = "", Optional ByVal PT_NO As String = "", Optional ByVal dblVeri As Boolean = False, Optional ByVal ProResult As Boolean = False, Optional ByVal bAddendum As Boolean = False, Optional ByVal sRhCode As String = "") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetResultVerification(Pg_Code, lbCode, _Filter, MH_CODE, BillNO, PT_NO, dblVeri, ProResult, bAddendum, sRhCode)
    End Function

    ''' <summary>
    ''' BmcSlno sits third and BmcCnt last, after the two Boolean flags, so positional callers must
    ''' keep that split order.
    ''' </summary>
    Public Function GetResultVerificationCheck(ByVal pdcode As String, ByVal lbCode As String, Optional ByVal BmcSlno As String = "", Optional ByVal dblVeri As Boolean = False, Optional ByVal ProResult As Boolean = False, Optional ByVal BmcCnt As String = "") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetResultVerificationCheck(pdcode, lbCode, BmcSlno, dblVeri, ProResult, BmcCnt)
    End Function

    ''' <summary>
    ''' Forwards to the DAL's SaveBlockPrint, whose name differs from this method's. The key
    ''' parameters are typed Object, so any value compiles here and conversion happens in the DAL.
    ''' Mode defaults to "B", DbVeri to False and FrmVerification to "Y".
    ''' </summary>
    Public Function SaveUpdateBlockPrint(ByVal Pd_CODE As Object, ByVal BmcSlno As Object, ByVal BmcCnt As Object, ByVal testPD_CODE As Object, ByVal PtNo As Object, ByVal chkAll As Boolean, ByVal usCode As String, ByVal Reason As String, Optional ByVal Mode As Char = "B", Optional ByVal DbVeri As Boolean = False, Optional ByVal FrmVerification As Char = "Y")
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.SaveBlockPrint(Pd_CODE, BmcSlno, BmcCnt, testPD_CODE, PtNo, chkAll, usCode, Reason, Mode, DbVeri, FrmVerification)
    End Function


    ''' <summary>
    ''' sFrom defaults to ""; the Boolean result comes straight from the DAL.
    ''' </summary>
    Public Function UpdateResultChecking(ByVal LRVDto As LabResultVerifyDTO, Optional ByVal sFrom As String = "") As Boolean
        Dim LabResultDto As New LabResultDAL
        Return LabResultDto.UpdateResultChecking(LRVDto, sFrom)
    End Function

    ''' <summary>
    ''' DblVeri and ProResult are Char here, while GetResultVerification takes them as Boolean, so
    ''' callers must convert between the two forms.
    ''' </summary>
    Public Function UpdateALLResultChecking(ByVal BmcSlno As String, ByVal Type As String, ByVal DblVeri As Char, ByVal ProResult As Char, ByVal Pg_Code As String, ByVal pdCodes As String) As String
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.UpdateALLResultChecking(BmcSlno, Type, DblVeri, ProResult, Pg_Code, pdCodes)
    End Function

    ''' <summary>
    ''' Has the same signature as UpdateALLResultChecking but reaches a different DAL method, so the
    ''' two must not be swapped.
    ''' </summary>
    Public Function UpdateAllPreVerification(ByVal BmcSlno As String, ByVal Type As String, ByVal DblVeri As Char, ByVal ProResult As Char, ByVal Pg_Code As String, ByVal pdCodes As String) As String
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.UpdateAllPreVerification(BmcSlno, Type, DblVeri, ProResult, Pg_Code, pdCodes)
    End Function



    ''' <summary>
    ''' Takes no arguments and returns the DAL's report-type table.
    ''' </summary>
    Public Function GetFormatedReportType() As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetFormatedReportType()
    End Function

    ''' <summary>
    ''' The date range is required. DateFilterType defaults to "B", and the other filters default to
    ''' empty strings; all eight values are forwarded positionally.
    ''' </summary>
    Public Function GetDataForResultPrint(ByVal FromDate As Date, ByVal ToDate As Date, ByVal OuCode As String, Optional ByVal PgCodes As String = "", Optional ByVal DateFilterType As String = "B", Optional ByVal sFilterDt As String = "", Optional ByVal sPtno As String = "", Optional ByVal sRhCode As String = "") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetDataForResultPrint(FromDate, ToDate, OuCode, PgCodes, DateFilterType, sFilterDt, sPtno, sRhCode)
    End Function

    ''' <summary>
    ''' pgCode and SmcSlno default to "", so a bill number alone is enough to call it.
    ''' </summary>
    Public Function GetTestDataForPrint(ByVal BillNo As String, Optional ByVal pgCode As String = "", Optional ByVal SmcSlno As String = "") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetTestDataForPrint(BillNo, pgCode, SmcSlno)
    End Function

    ''' <summary>
    ''' Follows the same bill-book, bill and test pattern as the other existing-result loaders.
    ''' </summary>
    Public Function GetExistingSemenAnalysisResult(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetExistingSemenAnalysisResult(BillBookNo, BillNo, Test)
    End Function

    ''' <summary>
    ''' Returns a String from the technician code.
    ''' </summary>
    Public Function GetLabTechFromCode(ByVal TechCode As String) As String
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetLabTechFromCode(TechCode)
    End Function

    ''' <summary>
    ''' Both arguments are required and are forwarded in order.
    ''' </summary>
    Public Function GetRadiologyTestDescription(ByVal mh_code As String, ByVal ReptType As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetRadiologyTestDescription(mh_code, ReptType)
    End Function

    ''' <summary>
    ''' Returns the DAL's Boolean save result.
    ''' </summary>
    Public Function SaveFormatedFormTemplate(ByVal FrmDTO As FormatedFormTemplate) As Boolean
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.SaveFormatedFormTemplate(FrmDTO)
    End Function

    ''' <summary>
    ''' _filter defaults to "" and is passed unchanged.
    ''' </summary>
    Public Function GetFormatedReportForm(Optional ByVal _filter As String = "") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetFormatedReportForm(_filter)
    End Function

    ''' <summary>
    ''' Takes only the hospital code.
    ''' </summary>
    Public Function GetLabTestDescription(ByVal mh_code As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetLabTestDescription(mh_code)
    End Function

    ''' <summary>
    ''' bmno and pdcode are optional and default to "".
    ''' </summary>
    Public Function GetPatientInfoInPrint(ByVal bmcslno As String, ByVal bmccnt As String, Optional ByVal bmno As String = "", Optional ByVal pdcode As String = "") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetPatientInfoInPrint(bmcslno, bmccnt, bmno, pdcode)
    End Function

    ''' <summary>
    ''' Forwards the number alone to the DAL.
    ''' </summary>
    Public Function GetIpStatus(ByVal ipno As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetIpStatus(ipno)
    End Function

    ''' <summary>
    ''' Forwards the patient number alone to the DAL.
    ''' </summary>
    Public Function GetPatType(ByVal ptno As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetPatType(ptno)
    End Function

    ''' <summary>
    ''' FromPrint is a String defaulting to "N", not a Char as in the microscopy loaders.
    ''' </summary>
    Public Function GetResult(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal pdcodesub As String, Optional ByVal FromPrint As String = "N") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetResult(bmcslno, bmccnt, pdcode, pdcodesub, FromPrint)
    End Function

    ''' <summary>
    ''' Takes no count key, only the serial and procedure code; _From defaults to "".
    ''' </summary>
    Public Function GetDCResultPrint(ByVal bmcslno As String, ByVal pdcode As String, Optional ByVal _From As String = "") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetDCResultPrint(bmcslno, pdcode, _From)
    End Function

    ''' <summary>
    ''' Returns the page-break setting as a String, with no conversion.
    ''' </summary>
    Public Function GetPageBreakParam(ByVal MhCode As String) As String
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetPageBreakParam(MhCode)
    End Function

    ''' <summary>
    ''' Mtype defaults to "" and goes last after the three keys.
    ''' </summary>
    Public Function GetMasterDataForMicrobiologyPrint(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, Optional ByVal Mtype As String = "") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetMasterDataForMicrobiologyPrint(bmcslno, bmccnt, pdcode, Mtype)
    End Function

    ''' <summary>
    ''' Takes only Mrcslno, so it depends on a key the caller got from an earlier microbiology
    ''' query.
    ''' </summary>
    Public Function GetOrganismDataForPrint(ByVal Mrcslno As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetOrganismDataForPrint(Mrcslno)
    End Function

    ''' <summary>
    ''' MrcSlno has no As clause, so VB types it as Object and any value is accepted here.
    ''' </summary>
    Public Function GetAntibioticsPrint(ByVal MrcSlno) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetAntibioticsPrint(MrcSlno)
    End Function

    ''' <summary>
    ''' Takes only the hospital code.
    ''' </summary>
    Public Function GetDeliveryRemarksFooterNotes(ByVal MhCode As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetDeliveryRemarksFooterNotes(MhCode)
    End Function

    ''' <summary>
    ''' MH_CODE and OU_CODE are required, and FPrint is a String defaulting to "N".
    ''' </summary>
    Public Function GetScanResultResultEntry(ByVal bmcslno As String, ByVal bmcCnt As String, ByVal pdcode As String, ByVal PdCodeSub As String, ByVal MH_CODE As String, ByVal OU_CODE As String, Optional ByVal FPrint As String = "N") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetScanResultResultEntry(bmcslno, bmcCnt, pdcode, PdCodeSub, MH_CODE, OU_CODE, FPrint)
    End Function

    ''' <summary>
    ''' Returns the DTO the DAL hands back after saving.
    ''' </summary>
    Public Function SaveFormatedFormResultEntry(ByVal FFDTO As FormatedFormResultDTO) As FormatedFormResultDTO
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.SaveFormatedFormResultEntry(FFDTO)
    End Function

    ''' <summary>
    ''' mainPro is required along with the bill and test keys.
    ''' </summary>
    Public Function GetSampleAndWorkNum(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String, ByVal mainPro As String) As DataTable
        Dim LabresultDal As New LabResultDAL
        Return LabresultDal.GetSampleAndWorkNum(BillBookNo, BillNo, Test, mainPro)
    End Function

    ''' <summary>
    ''' The CytologyDto returned is the DAL's result, not checked here.
    ''' </summary>
    Public Function SaveCytologyResult(ByVal _CytologyParameters As CytologyDto, ByVal RequiredAction As String) As CytologyDto
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.SaveCytologyResult(_CytologyParameters, RequiredAction)
    End Function

    ''' <summary>
    ''' Mirrors the other existing-result loaders' key shape.
    ''' </summary>
    Public Function GetExistingCytologyResult(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetExistingCytologyResult(BillBookNo, BillNo, Test)
    End Function


    ''' <summary>
    ''' Returns the DAL's Boolean.
    ''' </summary>
    Public Function SaveFreeFormTemplate(ByVal FreeFrmDTO As FreeFormTemplateDTO) As Boolean
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.SaveFreeFormTemplate(FreeFrmDTO)
    End Function

    ''' <summary>
    ''' _Filter defaults to "".
    ''' </summary>
    Public Function GetFreeFormTemplate(Optional ByVal _Filter As String = "") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetFreeFormTemplate(_Filter)
    End Function

    ''' <summary>
    ''' _From defaults to "" and is forwarded last.
    ''' </summary>
    Public Function GetStoolResultForPrint(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, Optional ByVal _From As String = "") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetStoolResultForPrint(bmcslno, bmccnt, pdcode, _From)
    End Function

    ''' <summary>
    ''' Same shape as GetStoolResultForPrint.
    ''' </summary>
    Public Function GetGttResultForPrint(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, Optional ByVal _From As String = "") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetGttResultForPrint(bmcslno, bmccnt, pdcode, _From)
    End Function

    ''' <summary>
    ''' Needs the three keys and has no print flag.
    ''' </summary>
    Public Function GetAntiBioticResultInCultrureSesitivity(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetAntiBioticResultInCultrureSesitivity(bmcslno, bmccnt, pdcode)
    End Function


    ''' <summary>
    ''' Takes two procedure codes, mastpdcode and pdcode, which go to the DAL in that order.
    ''' </summary>
    Public Function GetMicroscopyResultForPrint(ByVal bmcslno As String, ByVal bmccnt As String, ByVal mastpdcode As String, ByVal pdcode As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetMicroscopyResultForPrint(bmcslno, bmccnt, mastpdcode, pdcode)
    End Function

    '-----------------------Insert into Result Status---------------------'

    Public Function UpdatePrintStatus(ByVal DtDist As DataTable, Optional ByVal PrintStatus As String = "Y")
        ' Passes the DataTable whole; PrintStatus defaults to "Y". With no As clause, the DAL's
        ' result comes back as Object.
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.UpdatePrintStatus(DtDist, PrintStatus)
    End Function

    ''' <summary>
    ''' Has the same parameters and default as UpdatePrintStatus, so the same table can be handed to
    ''' both.
    ''' </summary>
    Public Function InsertDupPrintLog(ByVal DtDist As DataTable, Optional ByVal PrintStatus As String = "Y")
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.InsertDupPrintLog(DtDist, PrintStatus)
    End Function

    ''' <summary>
    ''' Only the first five of the seventeen parameters are required. DeliveryStatus defaults to
    ''' "Y", groupwisepdcode to "N" and the rest to "", all forwarded positionally.
    ''' </summary>
    Public Function GetReadyToDeliverResults(ByVal Prgroup As String, ByVal LabOutLet As String, ByVal MH_Code As String, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal BillNo As String = "", Optional ByVal PatientNo As String = "", Optional ByVal PatientName As String = "", Optional ByVal MainProcedure As String = "", Optional ByVal SubProcedure As String = "", Optional ByVal FilterTxt As String = "", Optional ByVal DeliveryStatus As Char = "Y", Optional ByVal groupwisepdcode As Char = "N", Optional ByVal ServiceNo As String = "", Optional ByVal SampleNo As String = "", Optional ByVal WorklistNo As String = "", Optional ByVal sRhCode As String = "") As DataTable
        Dim LabresultDal As New LabResultDAL
        Return LabresultDal.GetReadyToDeliverResults(Prgroup, LabOutLet, MH_Code, FromDate, ToDate, BillNo, PatientNo, PatientName, MainProcedure, SubProcedure, FilterTxt, DeliveryStatus, groupwisepdcode, ServiceNo, SampleNo, WorklistNo, sRhCode)
    End Function

    ''' <summary>
    ''' Its parameter list and defaults match GetReadyToDeliverResults exactly, including
    ''' DeliveryStatus "Y", so only the DAL method differs.
    ''' </summary>
    Public Function GetDeliverdResults(ByVal Prgroup As String, ByVal LabOutLet As String, ByVal MH_Code As String, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal BillNo As String = "", Optional ByVal PatientNo As String = "", Optional ByVal PatientName As String = "", Optional ByVal MainProcedure As String = "", Optional ByVal SubProcedure As String = "", Optional ByVal FilterTxt As String = "", Optional ByVal DeliveryStatus As Char = "Y", Optional ByVal groupwisepdcode As Char = "N", Optional ByVal ServiceNo As String = "", Optional ByVal SampleNo As String = "", Optional ByVal WorklistNo As String = "", Optional ByVal sRhCode As String = "") As DataTable
        Dim LabresultDal As New LabResultDAL
        Return LabresultDal.GetDeliverdResults(Prgroup, LabOutLet, MH_Code, FromDate, ToDate, BillNo, PatientNo, PatientName, MainProcedure, SubProcedure, FilterTxt, DeliveryStatus, groupwisepdcode, ServiceNo, SampleNo, WorklistNo, sRhCode)
    End Function

    ''' <summary>
    ''' Uses the same "Y" and "N" defaults as the two delivery queries above.
    ''' </summary>
    Public Function UpdateResultDeliveryStatus(ByVal _ReadyToDeliverResults As ReadyToDeliverResults, Optional ByVal DeliveryStatus As Char = "Y", Optional ByVal groupwisepdcode As Char = "N") As Boolean
        Dim LabresultDal As New LabResultDAL
        Return LabresultDal.UpdateResultDeliveryStatus(_ReadyToDeliverResults, DeliveryStatus, groupwisepdcode)
    End Function

    ''' <summary>
    ''' The list is handed over whole; with no As clause the return is Object.
    ''' </summary>
    Public Function SaveUserGroupWiseProcedures(ByVal ListOfProcedures As List(Of UserGroupProceduresDTO), ByVal CMODULE As String)
        Dim LabresultDal As New LabResultDAL
        Return LabresultDal.SaveUserGroupWiseProcedures(ListOfProcedures, CMODULE)
    End Function

    ''' <summary>
    ''' UserGrp is an Integer, unlike most keys here, which are strings.
    ''' </summary>
    Public Function GetUserGroupProcedures(ByVal UserGrp As Integer, ByVal CMODULE As String) As DataTable
        Dim LabresultDal As New LabResultDAL
        Return LabresultDal.GetUserGroupProcedures(UserGrp, CMODULE)
    End Function


    ''' <summary>
    ''' Takes only the test's procedure code.
    ''' </summary>
    Public Function getProcedureFormula(ByVal TestPdCode As String) As DataTable
        Dim LabresultDal As New LabResultDAL
        Return LabresultDal.getProcedureFormula(TestPdCode)
    End Function

    ''' <summary>
    ''' Pd_Code comes first, ahead of BmcSlno and BmcCnt.
    ''' </summary>
    Public Function GetResultForFormulaCalculation(ByVal Pd_Code As String, ByVal BmcSlno As String, ByVal BmcCnt As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetResultForFormulaCalculation(Pd_Code, BmcSlno, BmcCnt)
    End Function

    ''' <summary>
    ''' Chains two DAL calls on one LabResultDAL instance: it evaluates the formula, then stores the
    ''' numeric outcome against the given test, serial and count.
    ''' </summary>
    Public Function GetResultFromFormula(ByVal _Formula As String, ByVal _Test As String, ByVal _BmcSlno As String, ByVal _BmcCnt As String) As String
        Dim LabResultDal As New LabResultDAL
        Dim result As String = ""
        ' Only the formula text is evaluated; _Test, _BmcSlno and _BmcCnt are used only by the
        ' update branch.
        result = LabResultDal.GetResultFromFormula(_Formula)
        ' Trim lets padded text such as " E " count as the marker, and the untrimmed value is
        ' returned in that case without writing any result.
        If result.Trim = "E" Then
            Return result
        Else
            ' For example, "12.5" becomes 12.5 through CDbl and is stored with UpdateResultEntry,
            ' whose result is returned as String. CDbl follows the current culture and throws
            ' InvalidCastException for text that is neither the marker nor numeric.
            Return LabResultDal.UpdateResultEntry(CDbl(result), _Test, _BmcSlno, _BmcCnt)
        End If

    End Function

    ''' <summary>
    ''' gr_code defaults to "".
    ''' </summary>
    Public Function GerGrossMaster(Optional ByVal gr_code As String = "") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GerGrossMaster(gr_code)
    End Function


    ''' <summary>
    ''' _From defaults to "" and follows the bill, book and test keys.
    ''' </summary>
    Public Function GetRHTypeResultPrintingDetails(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String, Optional ByVal _From As String = "") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetRHTypeResultPrintingDetails(BillBookNo, BillNo, Test, _From)
    End Function

    ''' <summary>
    ''' Uses the bill-book, bill and test key shape.
    ''' </summary>
    Public Function GetUrineMicroscopyPrintingDetails(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetUrineMicroscopyPrintingDetails(BillBookNo, BillNo, Test)
    End Function


    ''' <summary>
    ''' Uses the same three-key shape as the other printing-detail loaders.
    ''' </summary>
    Public Function GetSemenAnalysisResultPrintingDetails(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetSemenAnalysisResultPrintingDetails(BillBookNo, BillNo, Test)
    End Function

    ''' <summary>
    ''' Uses the same three-key shape as the other printing-detail loaders.
    ''' </summary>
    Public Function GetCytologyResultPrintingDetails(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetCytologyResultPrintingDetails(BillBookNo, BillNo, Test)
    End Function
    ''' <summary>
    ''' Five filters are required, and serviceno defaults to "".
    ''' </summary>
    Public Function GetPrintBlockUnblock(ByVal Filter As String, ByVal Clinic As String, ByVal BillNo As String, ByVal Pt_Type As String, ByVal pt_no As String, Optional ByVal serviceno As String = "") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetPrintBlockUnblock(Filter, Clinic, BillNo, Pt_Type, pt_no, serviceno)
    End Function

    ''' <summary>
    ''' Mirrors SaveUpdateBlockPrint's Object keys and defaults but calls a DAL method of its own
    ''' name.
    ''' </summary>
    Public Function SaveUpdateUnBlockPrint(ByVal Pd_CODE As Object, ByVal BmcSlno As Object, ByVal BmcCnt As Object, ByVal testPD_CODE As Object, ByVal PtNo As Object, ByVal chkAll As Boolean, ByVal usCode As String, ByVal Reason As String, Optional ByVal Mode As Char = "B", Optional ByVal DbVeri As Boolean = False, Optional ByVal FrmVerification As Char = "Y")
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.SaveUpdateUnBlockPrint(Pd_CODE, BmcSlno, BmcCnt, testPD_CODE, PtNo, chkAll, usCode, Reason, Mode, DbVeri, FrmVerification)
    End Function

    ''' <summary>
    ''' SigType defaults to "L".
    ''' </summary>
    Public Function GetLabTechnicianSignatures(Optional ByVal SigType As Char = "L") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetLabTechnicianSignatures(SigType)
    End Function

    ''' <summary>
    ''' Takes the same four keys as GetSampleAndWorkNum.
    ''' </summary>
    Public Function GetPROGROUPcodeName(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String, ByVal mainPro As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetPROGROUPcodeName(BillBookNo, BillNo, Test, mainPro)
    End Function

    ''' <summary>
    ''' The date range and five filters are required, and serviceno defaults to "".
    ''' </summary>
    Public Function GetApprovedResult(ByVal Fadte As Date, ByVal ToDate As Date, ByVal BillNo As String, ByVal Pt_No As String, ByVal CliCode As String, ByVal Billtype As String, ByVal LbOuCode As String, Optional ByVal serviceno As String = "") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetApprovedResult(Fadte, ToDate, BillNo, Pt_No, CliCode, Billtype, LbOuCode, serviceno)
    End Function


    ''' <summary>
    ''' The whole list goes to the DAL in one call, and its Boolean is returned.
    ''' </summary>
    Public Function SaveApprovedResultCancelation(ByVal AppDTOList As List(Of ApprovedResultCancelationDTO)) As Boolean
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.SaveApprovedResultCancelation(AppDTOList)
    End Function

    ''' <summary>
    ''' Filtered only by hospital code.
    ''' </summary>
    Public Function GetTodayPendingDataForDashBoard(ByVal MhCode As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetTodayPendingDataForDashBoard(MhCode)
    End Function

    ''' <summary>
    ''' Type is required and passed after the hospital code.
    ''' </summary>
    Public Function GetActivityDataForDashBoard(ByVal MhCode As String, ByVal Type As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetActivityDataForDashBoard(MhCode, Type)
    End Function

    ''' <summary>
    ''' Filtered only by hospital code.
    ''' </summary>
    Public Function GetLabBillsDataForDashBoard(ByVal MhCode As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetLabBillsDataForDashBoard(MhCode)
    End Function

    ''' <summary>
    ''' Filtered only by hospital code.
    ''' </summary>
    Public Function GetLabIPOPBillsDataForDashBoard(ByVal MhCode As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetLabIPOPBillsDataForDashBoard(MhCode)
    End Function

    ''' <summary>
    ''' Both the hospital code and the filter are required.
    ''' </summary>
    Public Function GetTestNamesInLabResult(ByVal Mh_Code As String, ByVal _Filter As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetTestNamesInLabResult(Mh_Code, _Filter)
    End Function
    ''' <summary>
    ''' _flag is an Integer defaulting to 0, and deliveredclinic defaults to "".
    ''' </summary>
    Public Function GetTestStatusBillDetails(ByVal Mh_Code As String, ByVal Fadate As Date, ByVal ToDate As Date, ByVal _fliter As String, Optional ByVal _flag As Integer = 0, Optional ByVal deliveredclinic As String = "") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetTestStatusBillDetails(Mh_Code, Fadate, ToDate, _fliter, _flag, deliveredclinic)
    End Function

    ''' <summary>
    ''' deliveredclinic defaults to "".
    ''' </summary>
    Public Function GetTestStatusResultDetails(ByVal Mh_Code As String, ByVal bmc_slno As String, ByVal LABOUTLET As String, Optional ByVal deliveredclinic As String = "") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetTestStatusResultDetails(Mh_Code, bmc_slno, LABOUTLET, deliveredclinic)
    End Function

    ''' <summary>
    ''' Type is a required Char, and serviceno defaults to "".
    ''' </summary>
    Public Function GetOutSideTest(ByVal Lb_Code As String, ByVal Fdate As Date, ByVal Tdate As Date, ByVal Type As Char, ByVal ptno As String, ByVal billNo As String, Optional ByVal serviceno As String = "") As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetOutSideTest(Lb_Code, Fdate, Tdate, Type, ptno, billNo, serviceno)
    End Function

    ''' <summary>
    ''' AllBill is required, and MarkAsProvisional defaults to False.
    ''' </summary>
    Public Function UpdateFileUploadInOutSideTest(ByVal bmcSlno As String, ByVal bmcCnt As String, ByVal ptno As String, ByVal MainPdCode As String, ByVal SubPdCode As String, ByVal AllBill As Boolean, Optional ByVal MarkAsProvisional As Boolean = False) As Boolean
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.UpdateFileUploadInOutSideTest(bmcSlno, bmcCnt, ptno, MainPdCode, SubPdCode, AllBill, MarkAsProvisional)
    End Function
    ''' <summary>
    ''' AcceptedSample defaults to False.
    ''' </summary>
    Public Function GetSammpleReceiptData(ByVal LabOutlet As String, ByVal DateFrom As Date, ByVal DateTo As Date, Optional ByVal AcceptedSample As Boolean = False) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.GetSammpleReceiptData(LabOutlet, DateFrom, DateTo, AcceptedSample)
    End Function
    ''' <summary>
    ''' Returns the DAL's DataTable for the four keys.
    ''' </summary>
    Public Function ConfirmPanicResultDoctorViewed(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String, ByVal mainPro As String) As DataTable
        Dim LabResultDal As New LabResultDAL
        Return LabResultDal.ConfirmPanicResultDoctorViewed(BillBookNo, BillNo, Test, mainPro)
    End Function

    Public Function GetHistopathologySettings() As DataTable
        Dim LabresultDal As New LabResultDAL
        ' When the first settings query has rows, the query runs again and that second table is
        ' returned. When it is empty, SaveDefaultHistoPathologySettings runs and its table is
        ' returned instead.
        If LabresultDal.GetHistopathologySettings.Rows.Count > 0 Then Return LabresultDal.GetHistopathologySettings Else Return LabresultDal.SaveDefaultHistoPathologySettings
    End Function

End Class
