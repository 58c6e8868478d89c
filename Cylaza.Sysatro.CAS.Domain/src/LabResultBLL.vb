' Business-layer access to laboratory results, work lists, normal ranges, microbiology, urine,
' stool, GTT and blood-group entry. Every method creates a new LabResultDAL, passes its arguments
' to the DAL method of the same name and returns that result unchanged, as a DataTable, String,
' Integer, Boolean, DTO or Object. No method reads or writes instance fields, so the class carries
' no state from one call to the next and the methods need no particular call order. The only
' changes made to input before the call are trims on some filter and hospital-code strings.
' Omitted optional parameters go down as their declared defaults: empty strings, zero,
' Date.MinValue for dates, or fixed flags such as "N" and "W".
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Partial Public Class LabResultBLL


    Private _getLabDeliverdTestDetails As DataTable
    Private _getNormalValueEditResult As DataTable

#Region "GetScanDates"

    ''' <summary>
    ''' IpNo is required and DoCode is optional. An omitted DoCode reaches the DAL as an empty
    ''' string, so leaving it out and passing "" give the same call.
    ''' </summary>
    Public Function GetScanDates(ByVal IpNo As String, Optional ByVal DoCode As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetScanDates(IpNo, DoCode)
    End Function

    ''' <summary>
    ''' Works like GetScanDates, but is keyed by Ptno instead of IpNo and calls the DAL's
    ''' GetScanDatesOP. DoCode defaults to empty in the same way.
    ''' </summary>
    Public Function GetScanDatesOP(ByVal Ptno As String, Optional ByVal DoCode As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetScanDatesOP(Ptno, DoCode)
    End Function

#End Region

#Region "Laboratory Result"


#Region "Get Lab Results"

    ' change in laboratory result
    Public Function GetLabResults( _
ByVal PatientNo As String, _
Optional ByVal FromDate As Date = Nothing, _
Optional ByVal ToDate As Date = Nothing, _
Optional ByVal BillSerial As String = "", _
Optional ByVal BmcCount As String = "", _
Optional ByVal PdCode As String = "", _
Optional ByVal PdCodeSub As String = "", _
Optional ByVal DoCode As String = "", _
Optional ByVal LabResultDisplay As String = "N", _
Optional ByVal DSSlno As Long = 0, _
Optional ByVal impInvgst As String = "", _
Optional ByVal OSNSlno As Long = 0, Optional ByVal OraConn As String = "") As DataTable
        ' All thirteen arguments are passed positionally, in the order declared above. An omitted
        ' FromDate or ToDate arrives as Date.MinValue, because Nothing assigned to a Date gives
        ' its default value. DSSlno and OSNSlno arrive as 0, LabResultDisplay as "N", and every
        ' other omitted string as empty.
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetLabResults(PatientNo, FromDate, ToDate, BillSerial, BmcCount, PdCode, PdCodeSub, DoCode, LabResultDisplay, DSSlno, impInvgst, OSNSlno, OraConn)
    End Function


    ''' <summary>
    ''' Selecte Lab Resuls the for right panel.
    ''' </summary>
    ''' <param name="DoCode">The do code.</param>
    ''' <returns>Integer</returns>
    Public Function SelecteLabResulsforRightPanel(ByVal DoCode As String) As Integer
        ' The Integer is whatever the DAL returns for DoCode. No default, range check or fallback
        ' is applied here.
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.SelecteLabResulsforRightPanel(DoCode)
    End Function

#End Region

#Region "Get Normal Value"

    ''' <summary>
    ''' An omitted ResultType is sent as an empty string, not Nothing.
    ''' </summary>
    Public Function GetNormalValue(ByVal BMC_SlNo As String, Optional ByVal ResultType As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetNormalValue(BMC_SlNo, ResultType)
    End Function

#End Region

#Region "Get Microbiology Result"

    ''' <summary>
    ''' BMC_SlNo is required. BMC_CNT, TSC_PDCODESUB and showantibiotic each default to an empty
    ''' string and follow it in that order.
    ''' </summary>
    Public Function GetMicrobiology(ByVal BMC_SlNo As String, Optional ByVal BMC_CNT As String = "", Optional ByVal TSC_PDCODESUB As String = "", Optional ByVal showantibiotic As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetMicrobiology(BMC_SlNo, BMC_CNT, TSC_PDCODESUB, showantibiotic)
    End Function

#End Region

#Region "Get Histopathology Result"

    ''' <summary>
    ''' Uses the same two-key shape as the glucose tolerance, urine micro, differential count,
    ''' stool, string-keyed free form and semen readers: a required BMC_SlNo and an optional BMC_CNT
    ''' that defaults to empty. Only the DAL method reached differs.
    ''' </summary>
    Public Function GetHistopathology(ByVal BMC_SlNo As String, Optional ByVal BMC_CNT As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetHistopathology(BMC_SlNo, BMC_CNT)
    End Function

#End Region

#Region "Get Glucose Tolerance Test Result"

    Public Function GetGlucoseToleranceTest(ByVal BMC_SlNo As String, Optional ByVal BMC_CNT As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetGlucoseToleranceTest(BMC_SlNo, BMC_CNT)
    End Function

#End Region

#Region "Get Formated Form Result"
    ''' <summary>
    ''' Takes two more optional keys than the two-key readers, pdcode and pdcodesub. Both go down
    ''' empty when omitted.
    ''' </summary>
    Public Function GetFormatedFormResult(ByVal BMC_SlNo As String, Optional ByVal BMC_CNT As String = "", Optional ByVal pdcode As String = "", Optional ByVal pdcodesub As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetFormatedFormResult(BMC_SlNo, BMC_CNT, pdcode, pdcodesub)
    End Function
#End Region
#Region "Get Urine Micro Result"
    Public Function GetUrineMicroResult(ByVal BMC_SlNo As String, Optional ByVal BMC_CNT As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetUrineMicroResult(BMC_SlNo, BMC_CNT)
    End Function
#End Region

#Region "Get Differential Count Result"

    Public Function GetDifferentialCountResult(ByVal BMC_SlNo As String, Optional ByVal BMC_CNT As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetDifferentialCountResult(BMC_SlNo, BMC_CNT)
    End Function

#End Region

#Region "GetStoolTestResult"
    ''' <summary>
    ''' Gets the stool test result.
    ''' </summary>
    ''' <param name="BMC_SlNo">The BMC_ sl no.</param>
    ''' <param name="BMC_CNT">The BMC_ CNT.</param>
    ''' <returns>DataTable</returns>
    Public Function GetStoolTestResult(ByVal BMC_SlNo As String, Optional ByVal BMC_CNT As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetStoolTestResult(BMC_SlNo, BMC_CNT) ' To fetch the datas from DB
    End Function

#End Region

#Region "Get Lab Scan Results"

    ' change in laboratory result
    Public Function GetScanResult(ByVal PatientNo As String,
                                  Optional ByVal FromDate As Date = Nothing,
                                  Optional ByVal ToDate As Date = Nothing,
                                  Optional ByVal BillSerial As String = "",
                                  Optional ByVal BmcCount As String = "",
                                  Optional ByVal pdCode As String = "",
                                  Optional ByVal Docode As String = "",
                                  Optional ByVal OraConn As String = "",
                                  Optional ByVal DSSlno As Long = 0,
                                  Optional ByVal impInvgst As String = "",
                                  Optional ByVal OSNSlno As Long = 0) As DataTable
        ' The parameter order differs from GetLabResults. OraConn comes right after Docode here
        ' but last there, and this method has no PdCodeSub or LabResultDisplay. A positional
        ' caller moving from one method to the other must reorder its arguments. Omitted dates
        ' again reach the DAL as Date.MinValue.
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetScanResult(PatientNo, FromDate, ToDate, BillSerial, BmcCount, pdCode, Docode, OraConn, DSSlno, impInvgst, OSNSlno)
    End Function

#End Region


#Region "Get Free form Result"
    ''' <summary>
    ''' Gets the free form result.
    ''' </summary>
    ''' <param name="BMC_SlNo">The BMC_ sl no.</param>
    ''' <param name="BMC_CNT">The BMC_ CNT.</param>
    ''' <returns>DataTable</returns>
    Public Function GetFreeFormResult(ByVal BMC_SlNo As String, Optional ByVal BMC_CNT As String = "") As DataTable
        ' GetFreeFormResult is overloaded by a version further down that takes a FreeFormDTO.
        ' Visual Basic calls this one when the first argument is a String and the other when it is
        ' a FreeFormDTO.
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetFreeFormResult(BMC_SlNo, BMC_CNT)
    End Function
#End Region
#Region "Get Semen Analysis Result"
    ''' <summary>
    ''' Gets the semen analysis.
    ''' </summary>
    ''' <param name="BMC_SlNo">The BMC_ sl no.</param>
    ''' <param name="BMC_CNT">The BMC_ CNT.</param>
    ''' <returns>DataTable</returns>
    Public Function GetSemenAnalysis(ByVal BMC_SlNo As String, Optional ByVal BMC_CNT As String = "") As DataTable

        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetSemenAnalysis(BMC_SlNo, BMC_CNT)

    End Function

#End Region
#Region "FavouriteProcResult"
    ''' <summary>
    ''' Both docode and ptno are required, so the DAL never receives an implicit empty value from
    ''' this method.
    ''' </summary>
    Public Function FavouriteProcResult(ByVal docode As String, ByVal ptno As String) As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.FavouriteProcResult(docode, ptno)
    End Function
#End Region

#Region "Get MELD SCORE Result"

    ''' <summary>
    ''' Pt_No and PdCode are required. Only Do_Code may be omitted, and it then goes down as an
    ''' empty string.
    ''' </summary>
    Public Function GetMELDScoreResult(ByVal Pt_No As String, ByVal PdCode As String, Optional ByVal Do_Code As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetMELDScoreResult(Pt_No, PdCode, Do_Code)
    End Function
#End Region

#Region "Get list of outlet and its corresponding methods"
    ''' <summary>
    ''' Gets the test result.
    ''' </summary>
    ''' <param name="Prgroup">The prgroup.</param>
    ''' <param name="LabOutLet">The lab out let.</param>
    ''' <param name="MH_Code">The M h_ code.</param>
    ''' <param name="_pdCode">The _pd code.</param>
    ''' <param name="_PtCode">The _ pt code.</param>
    ''' <param name="_OpIp">The _op ip.</param>
    ''' <param name="_Filter">The _filter.</param>
    ''' <returns>DataTable</returns>
    Public Function GetTestResult(ByVal Prgroup As String, ByVal LabOutLet As String, ByVal MH_Code As String, Optional ByVal _pdCode As String = "", Optional ByVal _PtCode As String = "", Optional ByVal _OpIp As String = "", Optional ByVal _Filter As String = "", Optional ByVal sRhCode As String = "") As DataTable
        ' Prgroup, LabOutLet and MH_Code are required. Five optional strings follow, including
        ' sRhCode. All eight reach the DAL in declaration order, each omitted one as empty.
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetTestResult(Prgroup, LabOutLet, MH_Code, _pdCode, _PtCode, _OpIp, _Filter, sRhCode)
    End Function
#End Region

#End Region

#Region "Get Lab Outlet"
    ' To get the lab details using Mh_code
    ''' <summary>
    ''' Gets the lab out let.
    ''' </summary>
    ''' <param name="MH_Code">The M h_ code.</param>
    ''' <returns>System.String.</returns>
    Public Function GetLabOutLet(Optional ByVal MH_Code As String = "") As String
        Dim _LabResultDAL As New LabResultDAL
        ' MH_Code is trimmed first, so "  A1 " and "A1" reach the DAL as the same key. The default
        ' empty string trims to empty. An explicit Nothing raises NullReferenceException at Trim,
        ' after the DAL object is created but before it is called.
        Return _LabResultDAL.GetLabOutLet(MH_Code.Trim())
    End Function

#End Region

#Region "Result Group Mode Entry Variables"

#Region "Get Procedure"

    Public Function GetProcedure(Optional ByVal MH_CODE As String = "", Optional ByVal _filter As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        ' Both MH_CODE and _filter are trimmed, so padding from an input box does not change the
        ' lookup. Nothing passed for either raises NullReferenceException at Trim.
        Return _LabResultDAL.GetProcedure(MH_CODE.Trim(), _filter.Trim())
    End Function
#End Region

#Region "Get MultiHospitals"

    Public Function GetMultiHospitals(Optional ByVal _filter As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        ' The filter is trimmed before the call, with the same Nothing rule as GetProcedure.
        Return _LabResultDAL.GetMultiHospitals(_filter.Trim())
    End Function

#End Region

#Region "Get PatientType"

    Public Function GetPatientType(Optional ByVal ptcode As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        ' ptcode is trimmed the same way. The default empty string goes down empty.
        Return _LabResultDAL.GetPatientType(ptcode.Trim())
    End Function

#End Region

#Region "Get Customer Multi"

    Public Function GetCustomerMulti(Optional ByVal _filter As String = "", Optional ByVal _MH_CODE As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        ' Only _filter is trimmed. _MH_CODE is passed as given, so a padded hospital code keeps
        ' its spaces here, while GetLabOutLet and GetProcedure trim theirs.
        Return _LabResultDAL.GetCustomerMulti(_filter.Trim(), _MH_CODE)
    End Function

#End Region

#Region "Get Docotr Multi"

    Public Function GetDocotrMulti(Optional ByVal _filter As String = "", Optional ByVal MH_CODE As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        ' Same trimming rule as GetCustomerMulti: the filter is trimmed and MH_CODE is not.
        Return _LabResultDAL.GetDocotrMulti(_filter.Trim(), MH_CODE)
    End Function

#End Region

#Region "Get Lab Test"

    Public Function GetLabTest(Optional ByVal _filter As String = "", Optional ByVal MH_CODE As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        ' Same trimming rule as GetCustomerMulti and GetDocotrMulti.
        Return _LabResultDAL.GetLabTest(_filter.Trim(), MH_CODE)
    End Function

#End Region

#End Region


#Region "Result Work List"

#Region "Get Procedure Groups"
    ''' <summary>
    ''' Gets the procedure groups.
    ''' </summary>
    ''' <param name="ModuleCode">The module code.</param>
    ''' <returns>DataTable</returns>
    Public Function GetProcedureGroups(ByVal ModuleCode As String, Optional ByVal Uscode As String = "") As DataTable
        ' ModuleCode is required and Uscode defaults to empty. Neither is trimmed, unlike the
        ' lookups in the region above.
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetProcedureGroups(ModuleCode, Uscode)
    End Function
#End Region

#Region "Get Patient Types"

    Public Function GetPatientTypes(Optional ByVal Searchval As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetPatientTypes(Searchval)
    End Function

#End Region

#Region "Get Work Groups"

    ''' <summary>
    ''' Hospital, outlet and search value all default to empty and are passed untrimmed in that
    ''' order.
    ''' </summary>
    Public Function GetWorkGroups(Optional ByVal MHcode As String = "", Optional ByVal OutLetCode As String = "", Optional ByVal Searchval As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetWorkGroups(MHcode, OutLetCode, Searchval)
    End Function

#End Region

#Region "Get Info For WorkList Preparation"

    Public Function GetInfoForWorkListPreparation(Optional ByVal MHcode As String = "", Optional ByVal OutLetCode As String = "", Optional ByVal FromDate As Date = Nothing, Optional ByVal Todate As Date = Nothing, Optional ByVal IPOPtype As String = "", Optional ByVal PriorityType As String = "", Optional ByVal workgroupStr As String = "", Optional ByVal PatientType As String = "", Optional ByVal ProcedureGroupStr As String = "", Optional ByVal VIPorVVIP As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        ' Takes ten optional filters, passed in declaration order. Omitted FromDate and Todate
        ' become Date.MinValue and every other omitted value becomes an empty string, so a call
        ' with no arguments still sends a full argument list to the DAL.
        Return _LabResultDAL.GetInfoForWorkListPreparation(MHcode, OutLetCode, FromDate, Todate, IPOPtype, PriorityType, workgroupStr, PatientType, ProcedureGroupStr, VIPorVVIP)
    End Function

#End Region

#Region "Get Hospital Duration"
    ''' <summary>
    ''' Has no access modifier, which makes it Public inside a class. The empty string assigned to
    ''' dttime is overwritten by the DAL result, so an empty or Nothing value from the DAL is
    ''' returned unchanged.
    ''' </summary>
    Function GetHospitalDuration(Optional ByVal MhCode As String = "") As String
        Dim _LabResultDAL As New LabResultDAL
        Dim dttime As String = ""
        dttime = _LabResultDAL.GetHospitalDuration(MhCode)
        Return dttime
    End Function
#End Region

#Region "Get IP Sample Collection Pending List"
    ''' <summary>
    ''' Gets IP Sample collection pending list
    ''' </summary>
    Function GetIPSampleCollectionPendingList(Optional ByVal MhCode As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Dim dtResult As New DataTable

        ' dtResult starts as a new empty DataTable but is replaced here. If the DAL returns
        ' Nothing, the caller gets Nothing, not an empty table.
        dtResult = _LabResultDAL.GetIPSampleCollectionPendingList(MhCode)

        Return dtResult
    End Function
#End Region

#Region "GetDoctorList"
    Public Function GetDoctorList(Optional ByVal sWord As String = "", Optional ByVal MhCode As String = "") As DataTable
        Dim _Dal As New LabResultDAL
        Dim dtDoctorList As New DataTable
        ' As in GetIPSampleCollectionPendingList, the table created just above is replaced by the
        ' DAL result. Both sWord and MhCode default to empty.
        dtDoctorList = _Dal.GetDoctorList(sWord, MhCode)
        Return dtDoctorList
    End Function
#End Region

#End Region

#Region "Work List Printing"

#Region "Get Next Work Num With Prefix Str"

    ''' <summary>
    ''' Keyed by hospital, outlet and work group, each optional. The DataTable is returned as the
    ''' DAL built it.
    ''' </summary>
    Public Function GetNextWorkNumWithPrefixStr(Optional ByVal MHcode As String = "", Optional ByVal OutLetCode As String = "", Optional ByVal WorkGroupCode As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetNextWorkNumWithPrefixStr(MHcode, OutLetCode, WorkGroupCode)
    End Function

#End Region

#Region "Get Last WorkList Serial"

    ''' <summary>
    ''' yearStr and identifyStr are passed as plain strings. No year formatting or validation
    ''' happens here.
    ''' </summary>
    Public Function GetLastWorkListSerial(Optional ByVal MHcode As String = "", Optional ByVal yearStr As String = "", Optional ByVal identifyStr As String = "") As String
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetLastWorkListSerial(MHcode, yearStr, identifyStr)
    End Function

#End Region

#Region "Update Work Numbers"

    Public Function UpdateWorkNumbers(ByVal _LabResultWorkListDto As LabResultWorkListDto, _
                                      ByVal firstno As Integer, ByVal lastno As Integer, _
                                      ByVal outLet As String, ByVal MHcode As String) As Boolean
        ' firstno and lastno are passed as given, along with the DTO, outLet and MHcode. This
        ' method applies no rule about their order or range, and the Boolean comes straight from
        ' the DAL.
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.UpdateWorkNumbers(_LabResultWorkListDto, firstno, lastno, outLet, MHcode)

    End Function

#End Region

#Region "Get Batches For Print Selection"

    ''' <summary>
    ''' Omitted frmDT and toDT reach the DAL as Date.MinValue. The four string filters default to
    ''' empty.
    ''' </summary>
    Public Function GetBatchesForPrintSelection(Optional ByVal MHcode As String = "", Optional ByVal frmDT As Date = Nothing, Optional ByVal toDT As Date = Nothing, Optional ByVal workgroup As String = "", Optional ByVal Tests As String = "", Optional ByVal _filter As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetBatchesForPrintSelection(MHcode, frmDT, toDT, workgroup, Tests, _filter)
    End Function

#End Region

#Region "Lab technician"

    ''' <summary>
    ''' _FIlter and LT_CODE both default to empty and are passed untrimmed.
    ''' </summary>
    Public Function GetLabTechnician(Optional ByVal _FIlter As String = "", Optional ByVal LT_CODE As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetLabTechnician(_FIlter, LT_CODE)
    End Function

#End Region

#Region "Get Approved Doctor By Type"
    ''' <summary>
    ''' DocType and HoCode are required. SearchVal and SelDocCode default to empty and follow them
    ''' in that order.
    ''' </summary>
    Public Function GetApprovedDoctorByType(ByVal DocType As String,
                                            ByVal HoCode As String,
                                            Optional ByVal SearchVal As String = "",
                                            Optional ByVal SelDocCode As String = "") As DataTable

        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetApprovedDoctorByType(DocType, HoCode, SearchVal, SelDocCode)
    End Function
#End Region

#Region "Get Method All"

    ''' <summary>
    ''' GetLabMethod and GetLabMethodFill take the same optional filter and differ only in the DAL
    ''' method they call.
    ''' </summary>
    Public Function GetLabMethod(Optional ByVal _FIlter As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetLabMethod(_FIlter)
    End Function

#End Region

#Region "Get Lab Method Fill"

    Public Function GetLabMethodFill(Optional ByVal _FIlter As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetLabMethodFill(_FIlter)
    End Function

#End Region

#Region "Get Symbol"

    ''' <summary>
    ''' Takes no arguments, so its result does not depend on any caller input.
    ''' </summary>
    Public Function GetSymbol() As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetSymbol()
    End Function

#End Region

#End Region

#Region "GetNormalValueResult"

    ''' <summary>
    ''' Pd_Code has no ByVal, which Visual Basic treats as ByVal by default, so it behaves like the
    ''' other parameters. All eight values are passed in declaration order.
    ''' </summary>
    Public Function GetNormalValueResult(ByVal _BmcSlno As String, _
                                         Optional ByVal pg_codes As String = "", _
                                         Optional ByVal LB_Outlet As String = "", _
                                         Optional ByVal MH_CODE As String = "", _
                                         Optional Pd_Code As String = "", _
                                         Optional ByVal bmc_cnt As String = "", _
                                         Optional ByVal ResultType As String = "", _
                                         Optional ByVal _Filter As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetNormalValueResult(_BmcSlno, pg_codes, LB_Outlet, MH_CODE, Pd_Code, bmc_cnt, ResultType, _Filter)
    End Function
#End Region

#Region "Work List Printing matter"
    Public Function GetWorkListPrintingMatter(Optional ByVal MHcode As String = "", Optional ByVal OutletCode As String = "", _
                                  Optional ByVal BatchesSelected As String = "", Optional ByVal Tests As String = "") As DataTable

        Dim _LabResultDAL As New LabResultDAL
        ' The hospital, outlet, batch string and test string default to empty and are passed
        ' unchanged. BatchesSelected is sent as one string, not a list.
        Return _LabResultDAL.GetWorkListPrintingMatter(MHcode, OutletCode, BatchesSelected, Tests)

    End Function
#End Region

#Region "GetLabResultStatusList"
    Public Function GetLabResultStatusList(Optional ByVal MHcode As String = "", Optional ByVal OutletCode As String = "", Optional ByVal frmDT As Date = Nothing, Optional ByVal toDT As Date = Nothing, Optional ByVal workGroup As String = "", _
                                           Optional ByVal IPOPtype As String = "", Optional ByVal ResultType As String = "", Optional ByVal ListBase As String = "W", _
                                           Optional ByVal ProcedureGroupStr As String = "", Optional ByVal PatientType As String = "", Optional ByVal srchWorklistNo As String = "", Optional ByVal srchSampleNo As String = "", Optional ByVal srchpatientName As String = "", Optional ByVal srchTest As String = "", Optional ByVal srchBillNo As String = "", Optional ByVal srchIPNo As String = "", Optional ByVal srchPtNo As String = "") As DataTable

        Dim _LabResultDAL As New LabResultDAL
        ' ListBase defaults to "W", the only non-empty string default in this method. The fourteen
        ' other strings default to empty and frmDT and toDT to Date.MinValue. All seventeen values
        ' are passed positionally, so a parameter added here must be added at the same position in
        ' the DAL call.
        Return _LabResultDAL.GetLabResultStatusList(MHcode, OutletCode, frmDT, toDT, workGroup, IPOPtype, ResultType, ListBase, ProcedureGroupStr, PatientType, srchWorklistNo, srchSampleNo, srchpatientName, srchTest, srchBillNo, srchIPNo, srchPtNo)

    End Function

#End Region
#Region "Get Nursing Station List"
    Public Function GetNursingStationList(Optional ByVal sWord As String = "", Optional ByVal MhCode As String = "") As DataTable
        Dim _Dal As New LabResultDAL
        Dim dtNursingStationList As New DataTable
        ' The empty table created above is replaced by the DAL result, so a Nothing from the DAL
        ' reaches the caller as Nothing.
        dtNursingStationList = _Dal.GetNursingStationList(sWord, MhCode)

        Return dtNursingStationList
    End Function
#End Region
#Region "Get Sample Lst"
    ''' <summary>
    ''' sWord and MhCode are passed untrimmed, both empty by default.
    ''' </summary>
    Public Function GetSampleTypes(Optional ByVal sWord As String = "", Optional ByVal MhCode As String = "") As DataTable
        Dim _Dal As New LabResultDAL
        Return _Dal.GetSampleTypes(sWord, MhCode)
    End Function
#End Region
#Region "Save IP Sample Collection"
    Function SaveIPSampleCollection(ByVal IPsampleCollectionList As List(Of LabResultDto)) As Object
        Dim _Dal As New LabResultDAL
        ' Has no access modifier, so it is Public. The whole list goes to the DAL in one call. The
        ' result is returned as Object without conversion, so callers must cast it themselves.
        Dim ObjReturn = _Dal.SaveIPSampleCollection(IPsampleCollectionList)

        Return ObjReturn
    End Function
#End Region

#Region "GetlabBackDaysParameter"
    Function GetLabBackdaysParameter(Optional ByVal MhCode As String = "") As Integer
        Dim _LabResultDAL As New LabResultDAL
        Dim intback As Integer = 0
        ' The initial 0 is overwritten, so the caller gets whatever Integer the DAL returns,
        ' including 0 or a negative value.
        intback = _LabResultDAL.GetLabBackdaysParameter(MhCode)
        Return intback
    End Function
#End Region

#Region "Getting the Pending Request for Collection list"
    ''' <summary>
    ''' FromDate and ToDate are required here, unlike most date filters in this class, so
    ''' Date.MinValue arrives only if the caller passes it. MhCode and LbCode default to empty.
    ''' </summary>
    Public Function GetPendingRequests(ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal MhCode As String = "", Optional ByVal LbCode As String = "") As DataTable
        Dim _Dal As New LabResultDAL
        Dim _Dt As New DataTable

        _Dt = _Dal.GetPendingRequests(FromDate, ToDate, MhCode, LbCode)

        Return _Dt
    End Function
#End Region

#Region "Normal Value Result Entry"

#Region "Get Age Category"

    Public Function GetAgeCategory(ByVal PD_Code As String, _
                                         ByVal Sex As Char, _
                                         ByVal Year As Integer, _
                                         ByVal Month As Integer, _
                                         ByVal Day As Integer) As String

        ' Sex is a Char, and Year, Month and Day are separate Integers. All are passed unchanged,
        ' with no check that Month or Day fall in a calendar range. The String result has the same
        ' type as the AgeCatCode argument of GetNormalRange and GetMethodWiseNormalRange.
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetAgeCategory(PD_Code, Sex, Year, Month, Day)

    End Function

#End Region

#Region "Get Normal Rrange"

    ''' <summary>
    ''' The category code comes first and the procedure code second, the reverse of GetAgeCategory,
    ''' which takes the procedure code first. Both are strings, so swapped arguments still compile.
    ''' </summary>
    Public Function GetNormalRange(ByVal AgeCatCode As String, ByVal pd_code As String) As DataTable

        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetNormalRange(AgeCatCode, pd_code)

    End Function

#End Region

#Region "GetMethodWiseNormalRange"

    ''' <summary>
    ''' Takes the same two keys as GetNormalRange, in the same order, plus a required Method_Code.
    ''' </summary>
    Public Function GetMethodWiseNormalRange(ByVal AgeCatCode As String, ByVal PD_code As String, ByVal Method_Code As String) As DataTable

        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetMethodWiseNormalRange(AgeCatCode, PD_code, Method_Code)
    End Function

#End Region

#Region "Get Right Div Values"

    Public Function GetRightDivValues(Optional ByVal MHcode As String = "", _
                                          Optional ByVal OutletCode As String = "", _
                                          Optional ByVal ProcessDate As Date = Nothing) As DataTable

        ' The DAL object is created inline and used for this single call. An omitted ProcessDate
        ' reaches it as Date.MinValue.
        Return New LabResultDAL().GetRightDivValues(MHcode, OutletCode, ProcessDate)

    End Function
#End Region

#Region "Save Result Entry"

    ''' <summary>
    ''' Public by default. All NormalValueResultEntryDTO rows are passed in one call, and the DAL's
    ''' Object is returned as is.
    ''' </summary>
    Function SaveResultEntry(ByVal ResultEntryDTO As List(Of NormalValueResultEntryDTO)) As Object

        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.SaveResultEntry(ResultEntryDTO)

    End Function

#End Region

#Region "Get Procedure Units"

    ''' <summary>
    ''' PD_code is required and sFilter defaults to empty.
    ''' </summary>
    Public Function GetProcedureUnits(ByVal PD_code As String, Optional ByVal sFilter As String = "") As DataTable

        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetProcedureUnits(PD_code, sFilter)

    End Function

#End Region

#Region "GetLabnameFRMcode"
    ''' <summary>
    ''' Public by default. Both codes default to empty and the String comes straight from the DAL.
    ''' </summary>
    Function GetLabnameFRMcode(Optional ByVal MHcode As String = "", Optional ByVal LabCode As String = "") As String

        Return New LabResultDAL().GetLabnameFRMcode(MHcode, LabCode)
    End Function

#End Region

#Region "Get Bill Counters"

    Public Function GetBillCounters(ByVal MhCode As String) As DataTable
        ' MhCode is required. The DAL object is created and used in one expression.
        Return (New LabResultDAL()).GetBillCounters(MhCode)
    End Function

#End Region


#Region "Save Urine Microscopy Result"

#Region "Get Right Div Detail Table"

    Public Function GetRightDivDetailTable(Optional ByVal MHcode As String = "", _
                                              Optional ByVal OutletCode As String = "", _
                                              Optional ByVal ProcessDate As Date = Nothing, Optional ByVal BaseStr As String = "") As DataTable
        ' Has one key more than GetRightDivValues, BaseStr. With all four arguments omitted, the
        ' DAL gets empty strings and Date.MinValue.
        Return New LabResultDAL().GetRightDivDetailTable(MHcode, OutletCode, ProcessDate, BaseStr)
    End Function

#End Region

#Region "Get Header Details For Result Screen"

    Public Function GetHeaderDetailsForResultScreen(ByVal BillBookNo As String) As DataTable
        ' Keyed by BillBookNo alone.
        Return New LabResultDAL().GetHeaderDetailsForResultScreen(BillBookNo)
    End Function

#End Region

#Region "Get Last Urine Microscopy Result Serial"

    ''' <summary>
    ''' Both parameters are required here, while GetLastWorkListSerial makes its year string
    ''' optional.
    ''' </summary>
    Public Function GetLastUrineMicroscopyResultSerial(ByVal MHcode As String, ByVal yearStr As String) As String
        Return New LabResultDAL().GetLastUrineMicroscopyResultSerial(MHcode, yearStr)
    End Function

#End Region

#Region "Get Existing Urine Microscopy Result"
    Public Function GetExistingUrineMicroscopyResult(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String) As DataTable

        ' The three string keys are required and passed in the order bill book, bill, test.
        Return New LabResultDAL().GetExistingUrineMicroscopyResult(BillBookNo, BillNo, Test)

    End Function
#End Region

#Region "Save Urine Microscopy Result"

    Public Function SaveUrineMicroscopyResult(ByVal _UMparameters As UrineMicroscopyResultEntryDto,
                                             ByVal RequiredAction As String) As UrineMicroscopyResultEntryDto

        ' The returned DTO is the one the DAL gives back, not necessarily the instance passed in.
        ' RequiredAction is passed as a plain string, and this method does not check its value.
        Return New LabResultDAL().SaveUrineMicroscopyResult(_UMparameters, RequiredAction)

    End Function

#End Region

#Region "Get Provional And Hide Status"

    Public Function GetProvionalAndHideStatus(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String, ByVal mainPro As String) As DataTable

        Dim _LabResultDAL As New LabResultDAL
        ' Takes the same three keys as GetExistingUrineMicroscopyResult plus a required mainPro,
        ' all passed in that order.
        Return _LabResultDAL.GetProvionalAndHideStatus(BillBookNo, BillNo, Test, mainPro)

    End Function

#End Region

#End Region

#Region "Save Result For GTT"
#Region "Get GTT data For Procedure"
    Public Function GetGttDataForProcedure(ByVal PdCode As String, Optional ByVal sFilter As String = "") As DataTable
        ' PdCode is required and sFilter defaults to empty.
        Return New LabResultDAL().GetGttDataForProcedure(PdCode, sFilter)
    End Function

    Public Function GetPatientDetailsforGtt(ByVal BmcSlno As String) As DataTable
        ' Keyed by BmcSlno alone.
        Return New LabResultDAL().GetPatientDetailsforGtt(BmcSlno)
    End Function

#End Region

#End Region


#Region "GetReport"

    Public Function GetReport(Optional ByVal _FIlter As String = "", Optional ByVal PD_Code As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        ' Both the filter and PD_Code default to empty.
        Return _LabResultDAL.GetReport(_FIlter, PD_Code)
    End Function

#End Region

#Region "Get Specimens"

    Public Function GetSpecimens(Optional ByVal Searchval As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        ' An omitted Searchval goes down as an empty string. The same applies to the investigation
        ' and organism-group lookups below.
        Return _LabResultDAL.GetSpecimens(Searchval)
    End Function

#End Region

#Region "Get Investigations"

    Public Function GetInvestigations(Optional ByVal Searchval As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetInvestigations(Searchval)
    End Function

#End Region

#Region "Get Organism Groups"

    Public Function GetOrganismGroups(Optional ByVal Searchval As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        Return _LabResultDAL.GetOrganismGroups(Searchval)
    End Function

#End Region


#Region "Get Growth Values"

    Public Function GetGrowthValues(Optional ByVal Searchval As String = "", Optional ByVal Specimen As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        ' Specimen follows Searchval, and both default to empty.
        Return _LabResultDAL.GetGrowthValues(Searchval, Specimen)
    End Function

#End Region

#Region "Get Organism Names"

    Public Function GetOrganismNames(Optional ByVal Searchval As String = "", Optional ByVal GroupName As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        ' GroupName follows Searchval, and both default to empty.
        Return _LabResultDAL.GetOrganismNames(Searchval, GroupName)
    End Function

#End Region

#Region "Get Antibiotics With Organism Code"

    Public Function GetAntibioticsWithOrganismCode(Optional ByVal OrganismCode As String = "") As DataTable
        Dim _LabResultDAL As New LabResultDAL
        ' An omitted OrganismCode is sent as an empty string.
        Return _LabResultDAL.GetAntibioticsWithOrganismCode(OrganismCode)
    End Function

#End Region

#Region "Save Free From"

    Public Function SaveFreeFormResult(ByVal FreFormDTO As FreeFormDTO) As FreeFormDTO

        Dim _LabResultDAL As New LabResultDAL
        ' Returns the FreeFormDTO the DAL gives back, which is not necessarily the one passed in.
        Return _LabResultDAL.SaveFreeFormResult(FreFormDTO)

    End Function

#End Region

#Region "Get Free Form Result"

    Public Function GetFreeFormResult(ByVal FreFormDTO As FreeFormDTO) As DataTable

        Dim _LabResultDAL As New LabResultDAL
        ' Second GetFreeFormResult overload. It passes the whole FreeFormDTO instead of the
        ' BMC_SlNo and BMC_CNT strings.
        Return _LabResultDAL.GetFreeFormResult(FreFormDTO)

    End Function

#End Region


#Region "GetNormalValue List"
    Public Function GetNormalValueList(ByVal PD_CODE As String) As DataTable
        Dim _LabResultDAL As New LabResultDAL
        ' PD_CODE is required.
        Return _LabResultDAL.GetNormalValueList(PD_CODE)
    End Function

#End Region

#Region "Get Previous Normal Value Results"

    Public Function GetPreviousNormalValueResults(ByVal pt_no As String, ByVal PD_CODE As String, ByVal BC_CODE As String) As DataTable
        Dim _LabResultDAL As New LabResultDAL
        ' All three keys are required and passed as patient, procedure, counter code.
        Return _LabResultDAL.GetPreviousNormalValueResults(pt_no, PD_CODE, BC_CODE)
    End Function

#End Region

#Region "Get Result Back Days"

    Public Function GetResultBackDays(ByVal BC_CODE As String) As String
        Dim _LabResultDAL As New LabResultDAL
        ' Returns a String, unlike GetLabBackdaysParameter, which returns an Integer. A caller
        ' must convert this value before using it in date arithmetic.
        Return _LabResultDAL.GetResultBackDays(BC_CODE)
    End Function

#End Region

#Region "Get Scm_slno from bmcno"
    Public Function GetSmcSlnoFromSampleCollection(ByVal BmcSlno As String, ByVal PdCode As String, ByVal BmcCnt As String, Optional ByVal MhCode As String = "") As DataTable
        ' BmcSlno, PdCode and BmcCnt are required and passed in that order. Only MhCode is
        ' optional.
        Return New LabResultDAL().GetSmcSlnoFromSampleCollection(BmcSlno, PdCode, BmcCnt, MhCode)
    End Function

#End Region

#Region "Save GTT Result entry"

    Public Function SaveGTTResultEntry(ByVal GtResultEntryList As List(Of GTTResultEntryDto)) As Object
        Dim _LabResultDAL As New LabResultDAL
        ' The whole GTTResultEntryDto list is passed in one call, and the Object result is
        ' returned uncast.
        Return _LabResultDAL.SaveGTTResultEntry(GtResultEntryList)

    End Function

    Public Function GetGttResultEntry(ByVal BmcSlno As String, ByVal PdCode As String, ByVal bmcCnt As String) As DataTable
        ' Keys are passed in the order BmcSlno, PdCode, bmcCnt, the same order used by the stool
        ' and blood-group readers.
        Return New LabResultDAL().GetGttResultEntry(BmcSlno, PdCode, bmcCnt)


    End Function

#End Region

#Region "getResulthideprovisional datas"
    Public Function Getresulthideprovisional(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String) As DataTable

        ' The order here is bmcslno, bmccnt, pdcode, which differs from the slno, pdcode, count
        ' order of the GTT, stool and blood-group readers. All three are strings, so a swapped
        ' pair still compiles.
        Return New LabResultDAL().Getresulthideprovisional(bmcslno, bmccnt, pdcode)
    End Function
#End Region

#Region "Get Blood Group"

    Public Function GetBloodGroup(Optional ByVal _FIlter As String = "") As DataTable

        Dim _LabResultDAL As New LabResultDAL

        ' The optional filter goes down untrimmed.
        Return _LabResultDAL.GetBloodGroup(_FIlter)

    End Function

#End Region

#Region "Get Blood Group Base On Values"

    Public Function GetBloodGroupBasedOnValue(ByVal _BlodGrpDTo As BloodGroupDeterminationDTO) As DataTable

        Dim _LabResultDAL As New LabResultDAL

        ' Takes a BloodGroupDeterminationDTO, the same type GetBloodGroupFactors returns, and
        ' gives back a DataTable.
        Return _LabResultDAL.GetBloodGroupBasedOnValue(_BlodGrpDTo)

    End Function

#End Region

#Region "Get Blood Group Factors"

    Public Function GetBloodGroupFactors(ByVal BG_CODE As String) As BloodGroupDeterminationDTO

        Dim _LabResultDAL As New LabResultDAL

        ' BG_CODE is required. The DTO returned is the DAL's, unchanged.
        Return _LabResultDAL.GetBloodGroupFactors(BG_CODE)

    End Function

#End Region

#Region "GetPatientInfoForResEntStl"
    Public Function GetPatientInfoForResEntStl(ByVal BmcSlno As String, ByVal PdCode As String, ByVal BmcCnt As String) As DataTable

        Dim _Dal As New LabResultDAL
        Dim _Dt As New DataTable

        ' The table created above is replaced by the DAL result, so a Nothing return reaches the
        ' caller as Nothing.
        _Dt = _Dal.GetPatientInfoForResEntStl(BmcSlno, PdCode, BmcCnt)

        Return _Dt

    End Function

#End Region


#Region "Save Stool Result Entry"
    Public Function SaveStoolResultEntry(ByVal StoolResultEntry As StoolResultEntryDto) As Object

        ' The Object result is returned uncast.
        Return New LabResultDAL().SaveStoolResultEntry(StoolResultEntry)

    End Function

#End Region

#Region "Get Stool Result Entry"

    Public Function GetStoolResultEntryDetails(ByVal BmcSlno As String, ByVal PdCode As String, ByVal BmcCnt As String) As DataTable
        ' Uses the same BmcSlno, PdCode, BmcCnt order as GetPatientInfoForResEntStl.
        Return New LabResultDAL().GetStoolResultEntryDetails(BmcSlno, PdCode, BmcCnt)
    End Function

#End Region

#Region "Save Blood Grout Determination Result"
    Public Function SaveBloodGroupDetrmResult(ByVal BloodGrpDtermDTO As BloodGroupDeterminationDTO) As BloodGroupDeterminationDTO

        Dim _LabResultDAL As New LabResultDAL

        ' Takes and returns BloodGroupDeterminationDTO, the type GetBloodGroupFactors produces,
        ' and returns the DAL's instance.
        Return _LabResultDAL.SaveBloodGroupDetrmResult(BloodGrpDtermDTO)

    End Function
#End Region

#Region "Get Blood Grout Determination Result"

    Public Function GetBloodGrpDetermEntry(ByVal BmcSlno As String, ByVal PdCode As String, ByVal BmcCnt As String, Optional ByVal Fprint As Char = "N"c) As DataTable

        Dim _LabResultDAL As New LabResultDAL

        ' Fprint is a Char that defaults to "N"c and is passed after the three string keys. Sex in
        ' GetAgeCategory is the only other Char parameter in this class.
        Return _LabResultDAL.GetBloodGrpDetermEntry(BmcSlno, PdCode, BmcCnt, Fprint)

    End Function
#End Region

#End Region

End Class
