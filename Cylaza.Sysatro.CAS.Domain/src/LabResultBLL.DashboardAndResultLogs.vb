' Forwards lab-result requests to a new LabResultDAL made in each call, and covers dashboards,
' interpretations, printing, test delivery and acceptance, machine interface results, result edit
' logs and outside-lab dispatch. Most methods pass their arguments through unchanged and return
' the data layer's DataTable, flag or string as it comes. GetInterPretation is the only method
' with its own branching: it prefers a saved interpretation and falls back to the template for the
' test. No instance state is read or written here, so the methods can be called in any order, and
' the workflow's ordering rests with the data layer and its callers.
#Region "Namespace"

Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Data.OracleClient

#End Region

Partial Public Class LabResultBLL

    ''' <summary>
    ''' The whole list goes to the data layer in one call, and the Boolean that comes back is the
    ''' data layer's success flag, returned as is.
    ''' </summary>
    Public Function UpdateHistoSetting(ByVal LbHstoSetingDtoList As List(Of HistopatholySettingDTO)) As Boolean
        Dim _ld As New LabResultDAL
        Return _ld.UpdateHistoSetting(LbHstoSetingDtoList)
    End Function

    ''' <summary>
    ''' Arguments are passed by position in the order serial, count, main procedure code,
    ''' sub-procedure code, so callers must keep that sequence.
    ''' </summary>
    Public Function GetPrintBlockDetails(ByVal BMC_SLNO As String, ByVal BMC_CNT As String, ByVal PD_CODE As String, ByVal TSC_PDCODESUB As String) As DataTable
        Dim _ld As New LabResultDAL
        Return _ld.GetPrintBlockDetails(BMC_SLNO, BMC_CNT, PD_CODE, TSC_PDCODESUB)
    End Function

#Region "Dash Board"

    ''' <summary>
    ''' The module name is the only filter this method applies before the data layer reads the
    ''' dashboard master rows.
    ''' </summary>
    Public Function GetDashboardMaster(ByVal ModuleName As String) As DataTable
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetDashboardMaster(ModuleName)
    End Function

    ''' <summary>
    ''' No return type is declared, so the result reaches callers as Object and they must convert
    ''' it. CModule defaults to "LR" and UserGroup to an empty string, and both are forwarded with
    ''' Type and the rights list.
    ''' </summary>
    Public Function SaveDashboardRights(ByVal LstDashboardDto As List(Of DasboardRightsDto), ByVal Type As String, Optional ByVal CModule As String = "LR", Optional ByVal UserGroup As String = "")
        Dim _SSdl As New LabResultDAL
        Return _SSdl.SaveDashboardRights(LstDashboardDto, Type, CModule, UserGroup)
    End Function

    ''' <summary>
    ''' The user group and module code are forwarded unchanged, and no default module is supplied
    ''' here, unlike SaveDashboardRights.
    ''' </summary>
    Public Function GetDashboardSettings(ByVal UserGrp As String, ByVal CModule As String) As DataTable
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetDashboardSettings(UserGrp, CModule)
    End Function

    ''' <summary>
    ''' The data layer method is spelled GetgroupCodeForUser, and VB name lookup ignores case, so
    ''' this call binds to it.
    ''' </summary>
    Public Function GetGroupCodeForUser(ByVal UserCode As String, ByVal MhCode As String) As DataTable
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetgroupCodeForUser(UserCode, MhCode)
    End Function

    ''' <summary>
    ''' The hospital code and Type string are forwarded as given, and the department-wise table is
    ''' returned unchanged.
    ''' </summary>
    Public Function GetLabDepartmetwiseDataForDashBoard(ByVal MhCode As String, ByVal Type As String) As DataTable
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetLabDepartmetwiseDataForDashBoard(MhCode, Type)
    End Function

    ''' <summary>
    ''' LastVal defaults to the string "-1" when omitted and is forwarded as is, so the data layer
    ''' decides what that default selects.
    ''' </summary>
    Public Function GetTopLabProcedures(ByVal MhCode As String, ByVal Type As String, Optional ByVal LastVal As String = "-1") As DataTable
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetTopLabProcedures(MhCode, Type, LastVal)
    End Function

    ''' <summary>
    ''' Only the hospital code is sent, so the alert rows come back for that one code.
    ''' </summary>
    Public Function GetAlertData(ByVal MhCode As String) As DataTable
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetAlertData(MhCode)
    End Function

    ''' <summary>
    ''' Takes the same single hospital code as GetAlertData but reads the high-priority pending
    ''' rows.
    ''' </summary>
    Public Function GetHighPriorityPendingDataForDashBoard(ByVal MhCode As String) As DataTable
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetHighPriorityPendingDataForDashBoard(MhCode)
    End Function

#End Region

    ''' <summary>
    ''' PrintStat defaults to "N" and is passed on unchanged together with the sample serial.
    ''' </summary>
    Public Function GetTestForPrint(ByVal BmscSlno As String, Optional ByVal PrintStat As String = "N") As DataTable
        '' Collecting all details for printing
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetTestForPrint(BmscSlno, PrintStat)
    End Function

    '' Added for new E 2.5
    Public Function GetSelectedResultFromVerification(ByVal BmcSlno As String, ByVal pdCodes As String) As DataTable
        ' pdCodes travels as one string, so a caller with several procedure codes has to pack them
        ' into it in whatever form the data layer parses.
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetSelectedResultFromVerification(BmcSlno, pdCodes)
    End Function
    '' Added for new E v2.72
    Public Function GetSelectedResultForMail(ByVal BmcSlno As String) As DataTable
        ' Only the sample serial is sent, and the mail-ready result table is returned unchanged.
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetSelectedResultForMail(BmcSlno)
    End Function

    '' Added for immunology normal values
    Public Function GetImmunologyNormalValues(ByVal BmcSlno As String, ByVal BmcCnt As String, ByVal pd_code As String, Optional ByVal _Filter As String = "") As DataTable
        ' _Filter defaults to an empty string and is forwarded unchanged with the serial, count
        ' and procedure code.
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetImmunologyNormalValues(BmcSlno, BmcCnt, pd_code, _Filter)
    End Function

    ''' <summary>
    ''' Calls the same data layer method as GetImmunologyNormalValues with an empty filter, and
    ''' sends the sub-procedure code in the procedure code position. For example,
    ''' GetImmunologyNormalValue("S1", "1", "P9") runs the same query as
    ''' GetImmunologyNormalValues("S1", "1", "P9").
    ''' </summary>
    Public Function GetImmunologyNormalValue(ByVal BmcSlno As String, ByVal BmcCnt As String, ByVal Pdcodesub As String) As DataTable
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetImmunologyNormalValues(BmcSlno, BmcCnt, Pdcodesub, "")
    End Function

    '' Added for Interpretation and Group Interpretation for each test
    Public Function GetInterPretation(ByVal bmcsno As String, ByVal bmc_cnt As String, ByVal MainpdCode As String, ByVal TestPdCode As String, ByVal Group As Char, Optional ByVal FrmSave As Char = "N"c, Optional ByVal FromPrint As String = "N") As DataTable
        ' Looks for a saved interpretation first. With FrmSave "Y" the saved rows are returned
        ' even when there are none, so a save flow sees exactly what is stored. With any other
        ' FrmSave, an empty saved result is replaced by the template interpretation. Group and
        ' FromPrint only affect the saved lookup.
        Dim _SSdl As New LabResultDAL
        Dim _Dt As New DataTable()
        _Dt = _SSdl.GetSavedInterPretationForEditing(bmcsno, bmc_cnt, MainpdCode, TestPdCode, Group, FromPrint)
        ' Only "Y" takes this branch. The default "N" and every other value fall through to the
        ' fallback check.
        If FrmSave = "Y" Then
            Return _Dt
        Else
            ' For example, editing a test with nothing saved gives zero rows, so the template is
            ' loaded, and once a saved row exists it wins and the template is never queried. The
            ' check reads Rows.Count, so it expects a table from the data layer, not Nothing.
            If _Dt.Rows.Count <= 0 Then
                _Dt = New DataTable()
                ' The fallback is keyed by TestPdCode alone, so the serial, count, main code and
                ' Group play no part in the template lookup.
                _Dt = _SSdl.GetInterPretation(TestPdCode)
            End If
            Return _Dt
        End If
    End Function
    ''' <summary>
    ''' HTMLDATA is typed Object and handed over untouched, and DeleteAction and TemplateType go
    ''' with it, with TemplateType empty by default.
    ''' </summary>
    Public Function SaveInterpretation(ByVal HTMLDATA As Object, ByVal PDCODE As String, ByVal MHCODE As String, ByVal USCODE As String, ByVal DeleteAction As Boolean, Optional ByVal TemplateType As String = "") As Boolean
        Dim _ld As New LabResultDAL
        Return _ld.SaveInterpretation(HTMLDATA, PDCODE, MHCODE, USCODE, DeleteAction, TemplateType)
    End Function

    ''' <summary>
    ''' TemplateType defaults to "I" here but to an empty string in SaveInterpretation, so a save
    ''' and a load that both omit it send different values. No return type is declared, so callers
    ''' receive Object.
    ''' </summary>
    Public Function LoadIntepretation(ByVal PDCODE As String, ByVal MHCODE As String, Optional ByVal TemplateType As String = "I")
        Dim _ld As New LabResultDAL
        Return _ld.LoadIntepretation(PDCODE, MHCODE, TemplateType)
    End Function

    ''' <summary>
    ''' Returns the one-character status the data layer gives for this procedure and hospital code.
    ''' </summary>
    Public Function LoadInterpretationStatus(ByVal PDCODE As String, ByVal MHCODE As String) As Char
        Dim _ld As New LabResultDAL
        Return _ld.LoadInterpretationStatus(PDCODE, MHCODE)
    End Function
    '' Added for labresult E v2.75
    Public Function GetAuthorizedData(ByVal bmcslno As String, ByVal pdcodesub As String, Optional ByVal SigType As String = "U", Optional ByVal bmccnt As String = "") As DataTable

        ' SigType defaults to "U" and bmccnt to an empty string, and both are forwarded with the
        ' serial and sub-procedure code.
        Dim _Lb As New LabResultDAL
        Return _Lb.GetAuthorizedData(bmcslno, pdcodesub, SigType, bmccnt)
    End Function

    '' Added for labresult E v2.75
    Public Function GetPreliminaryCheckedData(ByVal bmcslno As String, ByVal pdcodesub As String, Optional ByVal SigType As String = "U", Optional ByVal bmccnt As String = "") As DataTable

        ' Takes the same arguments and defaults as GetAuthorizedData but calls the
        ' preliminary-checked reader.
        Dim _Lb As New LabResultDAL
        Return _Lb.GetPreliminaryCheckedData(bmcslno, pdcodesub, SigType, bmccnt)
    End Function
    '' Added for labresult E v2.74
    Public Function GetDefaultSpecimenAndInvstgn(ByVal pdcode As String) As DataTable
        ' Only the procedure code is sent, and the default specimen and investigation rows are
        ' returned.
        Dim _Lb As New LabResultDAL
        Return _Lb.GetDefaultSpecimenAndInvstgn(pdcode)
    End Function

    ''' <summary>
    ''' MhCode has no declared type, so it is Object and any value is passed to the data layer as it
    ''' is.
    ''' </summary>
    Public Function GetPageNoParamater(ByVal MhCode) As DataTable
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetPageNoParamater(MhCode)
    End Function

    Public Function GetFixedHeadValues(ByVal PdCode As String) As DataTable
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetFixedHeadValues(PdCode)
    End Function
    ''' <summary>
    ''' Every parameter is optional with an empty-string default, so any of them can be left out,
    ''' and the data layer decides what an empty value means.
    ''' </summary>
    Public Function SaveEnteredCheckedstatus(Optional ByVal patientno As String = "", Optional ByVal bmcslno As String = "", Optional ByVal pdcmaincode As String = "", Optional ByVal pdcsubcode As String = "", Optional ByVal bmccnt As String = "", Optional ByVal status As String = "", Optional ByVal flag As String = "") As Boolean
        Dim _SSdl As New LabResultDAL
        Return _SSdl.SaveEnteredCheckedstatus(patientno, bmcslno, pdcmaincode, pdcsubcode, bmccnt, status, flag)
    End Function

    ''' <summary>
    ''' The data layer's result goes through CBool, so a value VB cannot convert to Boolean raises
    ''' InvalidCastException instead of giving False. sUrl defaults to an empty string.
    ''' </summary>
    Public Function SendSMSWhenLastLabResultVerified(ByVal bmcslno As String, Optional ByVal sUrl As String = "") As Boolean
        Dim _SSdl As New LabResultDAL
        Return CBool(_SSdl.SendSMSWhenLastLabResultVerified(bmcslno, sUrl))
    End Function

    ''' <summary>
    ''' Takes no arguments and returns the cancel reason master table as read.
    ''' </summary>
    Public Function GetLabCancelReasonMaster() As DataTable
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetLabCancelReasonMaster()
    End Function

    '' Added for getting OP visit Diagnosis
    Public Function GetOPDiagnosis(ByVal PtNo As String, ByVal MhCode As String) As DataTable
        ' The patient number and hospital code are forwarded unchanged to read the visit diagnosis
        ' rows.
        Dim _Lb As New LabResultDAL
        Return _Lb.GetOPDiagnosis(PtNo, MhCode)
    End Function
    Public Function getBillDetails(ByVal BmcSlno As String) As DataTable
        Dim _Lb As New LabResultDAL
        Return _Lb.getBillDetails(BmcSlno)
    End Function

    ''' <summary>
    ''' Filter is a single string forwarded unchanged.
    ''' </summary>
    Public Function GetLabEquipments(ByVal Filter As String) As DataTable
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetLabEquipments(Filter)
    End Function
    ''' <summary>
    ''' UnUpdated defaults to True, and the date range and flag are forwarded together.
    ''' </summary>
    Public Function GetCorrectivePreventiveActions(ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal UnUpdated As Boolean = True) As DataTable
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetCorrectivePreventiveActions(FromDate, ToDate, UnUpdated)
    End Function
    ''' <summary>
    ''' One action record is sent per call, and the Boolean comes back from the data layer as is.
    ''' </summary>
    Public Function UpdateCorrectivePreventiveActions(ByVal _item As CorrectivePreventiveActionDto) As Boolean
        Dim _SSdl As New LabResultDAL
        Return _SSdl.UpdateCorrectivePreventiveActions(_item)
    End Function

#Region "Test Delivery"

    ''' <summary>
    ''' The three delivery readers in this region take the same date range, lab code and hospital
    ''' code, in the same order, and each calls its own data layer reader.
    ''' </summary>
    Public Function GetLabDeliveryDetails(ByVal FDate As Date, ByVal ToDate As Date, ByVal SelLbCode As String, ByVal MhCode As String) As DataTable
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetLabDeliveryDetails(FDate, ToDate, SelLbCode, MhCode)
    End Function

    Public Function GetLabDeliverdTestDetails(ByVal FDate As Date, ByVal ToDate As Date, ByVal SelLbCode As String, ByVal MhCode As String) As DataTable
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetLabDeliverdTestDetails(FDate, ToDate, SelLbCode, MhCode)
    End Function
    ''' <summary>
    ''' The whole marking list is saved in one data layer call, and its Boolean is returned.
    ''' </summary>
    Public Function SaveTestDeliveryMarking(ByVal DtoList As List(Of TestDeliveryMark)) As Boolean
        Dim _SSdl As New LabResultDAL
        Return _SSdl.SaveTestDeliveryMarking(DtoList)
    End Function
#End Region
#Region "Test Acceptence"
    ''' <summary>
    ''' Uses the same four arguments as the delivery readers above, read for acceptance marking.
    ''' </summary>
    Public Function GetLabDeliverdTestMarkingDetails(ByVal FDate As Date, ByVal ToDate As Date, ByVal SelLbCode As String, ByVal MhCode As String) As DataTable
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetLabDeliverdTestMarkingDetails(FDate, ToDate, SelLbCode, MhCode)
    End Function

    ''' <summary>
    ''' Follows the same single-call list save as SaveTestDeliveryMarking, with acceptance DTOs.
    ''' </summary>
    Public Function SaveTestAcceptenceMarking(ByVal DtoList As List(Of TestAcceptenceMark)) As Boolean
        Dim _SSdl As New LabResultDAL
        Return _SSdl.SaveTestAcceptenceMarking(DtoList)
    End Function

    ''' <summary>
    ''' Forwards serial, count, main code and sub-procedure code in that order and returns the
    ''' combined result table.
    ''' </summary>
    Public Function GetCombinedResult(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal pdcodesub As String) As DataTable
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetCombinedResult(bmcslno, bmccnt, pdcode, pdcodesub)
    End Function


#End Region

    Public Function GetPendingLabProceduresForInterface(ByVal SampleDate As Date, ByVal LabOutlet As String) As DataTable
        ' From here on the data layer is created inline and its result is returned in the same
        ' expression, which works the same way as the local-variable methods above.
        Return New LabResultDAL().GetPendingLabProceduresForInterface(SampleDate, LabOutlet)
    End Function
    ''' <summary>
    ''' The single update object is forwarded whole, and the Boolean is the data layer's.
    ''' </summary>
    Public Function UpdateLabResultFromInterface(ByVal LabResultUpdation As LabResultUpdation) As Boolean
        Return New LabResultDAL().UpdateLabResultFromInterface(LabResultUpdation)
    End Function

    Public Function GetLabProcedureListForInterface(ByVal ProcedureCode As String) As DataTable
        Return New LabResultDAL().GetLabProcedureListForInterface(ProcedureCode)
    End Function

    ''' <summary>
    ''' No return type is declared, so the authentication result reaches callers as Object.
    ''' </summary>
    Public Function AuthenticateUser(ByVal UserName As String, ByVal gAuthorizationID As String)
        Return New LabResultDAL().AuthenticateUser(UserName, gAuthorizationID)
    End Function
    Public Function GetHeaderResultScreenSampleNo(ByVal Bookno As String, ByVal Billno As String, ByVal Procode As String) As DataTable
        Return New LabResultDAL().GetHeaderResultScreenSampleNo(Bookno, Billno, Procode)
    End Function


    ''' <summary>
    ''' Omitted dates default to Nothing, which for a Date is Date.MinValue rather than a null, so
    ''' the data layer gets that value when no range is given. The other filters default to empty
    ''' strings.
    ''' </summary>
    Public Function GetTestResultLogCountWise(Optional ByVal frmDate As Date = Nothing, Optional ByVal toDate As Date = Nothing, Optional ByVal BillNum As String = "", Optional ByVal PatientNum As String = "", Optional ByVal UserName As String = "", Optional ByVal serviceno As String = "") As DataTable 'serviceno added for user rights
        Return New LabResultDAL().GetTestResultLogCountWise(frmDate, toDate, BillNum, PatientNum, UserName, serviceno)
    End Function

    ''' <summary>
    ''' All eighteen parameters are optional and are forwarded in declaration order. The two dates
    ''' default to Date.MinValue, ListBase to "W", and every other string to empty.
    ''' </summary>
    Public Function GetSamplePendingForAcceptenceDetls(Optional ByVal MHcode As String = "", Optional ByVal OutletCode As String = "", Optional ByVal frmDT As Date = Nothing, Optional ByVal toDT As Date = Nothing, Optional ByVal workGroup As String = "", Optional ByVal IPOPtype As String = "", Optional ByVal ResultType As String = "", Optional ByVal ListBase As String = "W", Optional ByVal ProcedureGroupStr As String = "", Optional ByVal PatientType As String = "", Optional ByVal srchWorklistNo As String = "", Optional ByVal srchSampleNo As String = "", Optional ByVal srchpatientName As String = "", Optional ByVal srchTest As String = "", Optional ByVal srchBillNo As String = "", Optional ByVal srchIPNo As String = "", Optional ByVal Type As String = "", Optional ByVal srchPtNo As String = "") As DataTable
        Dim _lb As New LabResultDAL
        Return _lb.GetSamplePendingForAcceptenceDetls(MHcode, OutletCode, frmDT, toDT, workGroup, IPOPtype, ResultType, ListBase, ProcedureGroupStr, PatientType, srchWorklistNo, srchSampleNo, srchpatientName, srchTest, srchBillNo, srchIPNo, Type, srchPtNo)
    End Function

    ''' <summary>
    ''' sWord defaults to empty and is forwarded as the only filter.
    ''' </summary>
    Public Function GetEditUsers(Optional ByVal sWord As String = "") As DataTable
        Return New LabResultDAL().GetEditUsers(sWord)
    End Function

    ''' <summary>
    ''' As in GetTestResultLogCountWise, omitted dates reach the data layer as Date.MinValue.
    ''' </summary>
    Public Function GetTestResultLogIntermediateDetl(Optional ByVal frmDate As Date = Nothing, Optional ByVal toDate As Date = Nothing, Optional ByVal BmscSlno As String = "", Optional ByVal pdcodesub As String = "") As DataTable
        Return New LabResultDAL().GetTestResultLogIntermediateDetl(frmDate, toDate, BmscSlno, pdcodesub)
    End Function


    ''' <summary>
    ''' No return type is declared, so the patient info comes back as Object.
    ''' </summary>
    Public Function GetPatientInfoForEditLog(ByVal bmcslno As String)
        Return New LabResultDAL().GetPatientInfoForEditLog(bmcslno)
    End Function

    ''' <summary>
    ''' No return type is declared, so the result reaches callers as Object.
    ''' </summary>
    Public Function getNormalValueEditResult(ByVal BmcSlno As String, ByVal TestPdCode As String, ByVal MainPdCode As String, ByVal BmcCnt As String, ByVal EditDate As Date)
        Return New LabResultDAL().getNormalValueEditResult(BmcSlno, TestPdCode, MainPdCode, BmcCnt)
    End Function

    ''' <summary>
    ''' All three parameters default to empty strings and are forwarded in the order serial, count,
    ''' sub-procedure code.
    ''' </summary>
    Public Function GetMLPClogDateSlno(Optional ByVal BmscSlno As String = "", Optional ByVal BmcCnt As String = "", Optional ByVal PDCODESUB As String = "") As DataTable
        Return New LabResultDAL().GetMLPClogDateSlno(BmscSlno, BmcCnt, PDCODESUB)
    End Function

    ''' <summary>
    ''' GetMLPClogOrganisms and GetMLPClogAntibiotics take the same serial and period strings and
    ''' differ only in which data layer reader they call.
    ''' </summary>
    Public Function GetMLPClogOrganisms(Optional ByVal MRCslno As String = "", Optional ByVal PeriodDt As String = "") As DataTable
        Return New LabResultDAL().GetMLPClogOrganisms(MRCslno, PeriodDt)
    End Function

    Public Function GetMLPClogAntibiotics(Optional ByVal MRCslno As String = "", Optional ByVal PeriodDt As String = "") As DataTable
        Return New LabResultDAL().GetMLPClogAntibiotics(MRCslno, PeriodDt)
    End Function

    ''' <summary>
    ''' Takes the three log keys plus the period string, each defaulting to empty.
    ''' </summary>
    Public Function GetMLPClogDetail(Optional ByVal BmscSlno As String = "", Optional ByVal BmcCnt As String = "", Optional ByVal PDCODESUB As String = "", Optional ByVal PeriodDt As String = "") As DataTable
        Return New LabResultDAL().GetMLPClogDetail(BmscSlno, BmcCnt, PDCODESUB, PeriodDt)
    End Function
    ''' <summary>
    ''' The free-form, urine microscopy, DC and semen analysis logs each have a serial reader taking
    ''' serial, procedure code and count in that order, unlike the serial, count, code order of the
    ''' MLPC readers, and a details reader taking one serial string.
    ''' </summary>
    Public Function GetFreeFormLogSerail(ByVal BmcSlno As String, ByVal PdCode As String, ByVal BmcCnt As String) As DataTable
        Return New LabResultDAL().GetFreeFormLogSerail(BmcSlno, PdCode, BmcCnt)
    End Function

    ''' <summary>
    ''' RPCSLNO defaults to empty and is forwarded unchanged.
    ''' </summary>
    Public Function GetFreeFormLogDetails(Optional ByVal RPCSLNO As String = "") As DataTable
        Return New LabResultDAL().GetFreeFormLogDetails(RPCSLNO)
    End Function

    Public Function GetUrineMicroLogSerail(ByVal BmcSlno As String, ByVal PdCode As String, ByVal BmcCnt As String) As DataTable
        Return New LabResultDAL().GetUrineMicroLogSerail(BmcSlno, PdCode, BmcCnt)
    End Function

    Public Function GetUrineMicroLogDetails(Optional ByVal URCSLNO As String = "") As DataTable
        Return New LabResultDAL().GetUrineMicroLogDetails(URCSLNO)
    End Function
    Public Function GetDCLogSerail(ByVal BmcSlno As String, ByVal PdCode As String, ByVal BmcCnt As String) As DataTable
        Return New LabResultDAL().GetDCLogSerail(BmcSlno, PdCode, BmcCnt)
    End Function

    ''' <summary>
    ''' The parameter has the same name as the urine microscopy details reader's parameter, but it
    ''' is sent to the DC details reader.
    ''' </summary>
    Public Function GetDCLogDetails(Optional ByVal URCSLNO As String = "") As DataTable
        Return New LabResultDAL().GetDCLogDetails(URCSLNO)
    End Function
    ''' <summary>
    ''' The argument order is serial, test code, main code, count, which matches
    ''' getNormalValueEditResult.
    ''' </summary>
    Public Function GetHistopathologyEditDetails(ByVal BmcSlno As String, ByVal TestPdCode As String, ByVal MainPdCode As String, ByVal BmcCnt As String) As DataTable
        Return New LabResultDAL().GetHistopathologyEditDetails(BmcSlno, TestPdCode, MainPdCode, BmcCnt)
    End Function
    Public Function GetSEMENANALYSISLogSerail(ByVal BmcSlno As String, ByVal PdCode As String, ByVal BmcCnt As String) As DataTable
        Return New LabResultDAL().GetSEMENANALYSISLogSerail(BmcSlno, PdCode, BmcCnt)
    End Function

    Public Function GetSEMENANALYSISLogDetails(Optional ByVal SMNSLNO As String = "") As DataTable
        Return New LabResultDAL().GetSEMENANALYSISLogDetails(SMNSLNO)
    End Function

    ''' <summary>
    ''' Takes no arguments and declares no return type, so whatever the data layer returns reaches
    ''' callers as Object.
    ''' </summary>
    Public Function SaveMicrobiologySettings()
        Dim _ld As New LabResultDAL
        Return _ld.SaveMicrobiologySettings()
    End Function
    ''' <summary>
    ''' Returns the format string the data layer gives for the hospital code.
    ''' </summary>
    Public Function GetMicTypeFormat(ByVal MhCode As String) As String
        Dim _ld As New LabResultDAL
        Return _ld.GetMicTypeFormat(MhCode)
    End Function

    Public Function GetSampleCollectionDataForPrint(ByVal bmcslno As String, ByVal pdcode As String, ByVal pdcodesub As String) As DataTable
        Dim _lbr As New LabResultDAL
        Return _lbr.GetSampleCollectionDataForPrint(bmcslno, pdcode, pdcodesub)
    End Function

    ''' <summary>
    ''' Takes no arguments and returns one string parameter value from the data layer.
    ''' </summary>
    Public Function GetSampleCollectParam() As String
        Dim _lbr As New LabResultDAL
        Return _lbr.GetSampleCollectParam()
    End Function

    '' Added for getting discharge summary diagnosis information
    Public Function GetDischargeSummaryDiagnosis(ByVal PtNo As String) As DataTable
        Dim _Lb As New LabResultDAL
        Return _Lb.GetDischargeSummaryDiagnosis(PtNo)
    End Function
    '' Added for needing approved signature for E2.76
    Public Function getApprovedDocuser(ByVal BmcSlno As String, ByVal pdcode As String) As DataTable
        Dim dt As New DataTable
        Dim _Lb As New LabResultDAL
        ' The data layer's table replaces the empty one created above and is returned unchanged.
        dt = _Lb.getApprovedDocuser(BmcSlno, pdcode)

        Return dt
    End Function
    ''' <summary>
    ''' TestPdCode and SmcSlno default to empty strings, so a call with only the serial and
    ''' procedure code reaches the data layer with both of them empty.
    ''' </summary>
    Public Function GetMachineInterfaceData(ByVal BmcSlno As String, ByVal PdCode As String, Optional ByVal TestPdCode As String = "", Optional ByVal SmcSlno As String = "") As DataTable
        Dim _lbr As New LabResultDAL
        Return _lbr.GetMachineInterfaceData(BmcSlno, PdCode, TestPdCode, SmcSlno)
    End Function
    Public Function GetPgnorder(ByVal PG_CODE As String) As String
        Dim _lbr As New LabResultDAL
        Return _lbr.GetPgnorder(PG_CODE)
    End Function
    ''' <summary>
    ''' All six strings, including the new Result and NormType, are forwarded, and a one-character
    ''' status comes back.
    ''' </summary>
    Public Function UpdateMechineResultChanges(ByVal BmcSlno As String, ByVal PdCode As String, ByVal TestPdCode As String, ByVal Result As String, ByVal NormType As String, ByVal SmcSlno As String) As Char
        Dim _lbr As New LabResultDAL
        Return _lbr.UpdateMechineResultChanges(BmcSlno, PdCode, TestPdCode, Result, NormType, SmcSlno)
    End Function
    ''' <summary>
    ''' acceptedSample goes through as a Boolean and _filter defaults to empty, and the table is
    ''' returned unchanged.
    ''' </summary>
    Public Function GetSammpleReceiptDataGrouping(ByVal LabCode As String, ByVal dateFom As Date, ByVal dateTo As Date, ByVal acceptedSample As Boolean, Optional ByVal _filter As String = "") As DataTable
        Dim _LabRs As New LabResultDAL
        Dim DtTemp As DataTable = _LabRs.GetSammpleReceiptDataGrouping(LabCode, dateFom, dateTo, acceptedSample, _filter)
        Return DtTemp
    End Function


    '' Added for Adding pdcode in PatientStatus
    Public Function GetDataForAcceptence(ByVal BmcSlno As String, ByVal BmcCnt As String, ByVal MainPdCode As String) As DataTable
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetDataForAcceptence(BmcSlno, BmcCnt, MainPdCode)
    End Function
    ''' <summary>
    ''' Group-test counterpart of GetMachineInterfaceData, which takes only the serial and procedure
    ''' code.
    ''' </summary>
    Public Function GetMachineInterfaceDataForGroupTest(ByVal BmcSlno As String, ByVal PdCode As String) As DataTable
        Return New LabResultDAL().GetMachineInterfaceDataForGroupTest(BmcSlno, PdCode)
    End Function
    '12-03-2012
    Public Function UpdateMechineGroupResultChanges(ByVal DataArray As List(Of Dictionary(Of String, String))) As String
        ' The list of string-keyed dictionaries is forwarded whole, and the reply is a String
        ' rather than the Boolean the other list saves return.
        Return New LabResultDAL().UpdateMechineGroupResultChanges(DataArray)
    End Function
    '9-7-2012
    Public Function GetSampleCancellationData(ByVal FilterString As String) As DataTable
        Return New LabResultDAL().GetSampleCancellationData(FilterString)
    End Function
    '19-10-2012
    Public Function GetLabTestAlertDetails(ByVal Mh_Code As String, ByVal Fadate As Date, ByVal ToDate As Date, ByVal _flag As Integer) As System.Data.DataTable
        ' _flag is an Integer forwarded with the hospital code and date range.
        Dim _LaDal As New LabResultDAL
        Return _LaDal.GetLabTestAlertDetails(Mh_Code, Fadate, ToDate, _flag)
    End Function

    '9-07-12
    Public Function UpdateSampleCancellation(ByVal lbVerDToList As List(Of LabResultVerifyDTO)) As Boolean
        ' The list of verification DTOs is passed in one call, and the Boolean is the data
        ' layer's.
        Return New LabResultDAL().UpdateSampleCancellation(lbVerDToList)
    End Function

    Public Function GetLabs() As DataTable
        Return New LabResultDAL().GetLabs()
    End Function

    ''' <summary>
    ''' Both parameters are untyped optionals with empty-string defaults, so they are Object and
    ''' forwarded as given.
    ''' </summary>
    Public Function GetLabsForTest(Optional ByVal MHCODE = "", Optional ByVal PDCODE = "") As DataTable
        Return New LabResultDAL().GetLabsForTest(MHCODE, PDCODE)
    End Function
    '' Added for OutSide Test Delivery

    Public Function SaveOutSideLab(ByVal outsidetest As OutSideTestDto) As DataTable
        ' Returns the DataTable the data layer produces rather than a Boolean success flag.
        Return New LabResultDAL().SaveOutSideLab(outsidetest)
    End Function

    ''' <summary>
    ''' Type is a single Char and batchno defaults to 0.
    ''' </summary>
    Public Function GetOutSideTestDeliery(ByVal Lb_Code As String, ByVal Fdate As Date, ByVal Tdate As Date, ByVal Type As Char, ByVal ptno As String, ByVal billNo As String, Optional ByVal batchno As Decimal = 0) As DataTable
        Dim _LaDal As New LabResultDAL
        Return _LaDal.GetOutSideTestDeliery(Lb_Code, Fdate, Tdate, Type, ptno, billNo, batchno)
    End Function

    ''' <summary>
    ''' batchno defaults to 0 and sfiter to empty, and both are forwarded with the date range.
    ''' </summary>
    Public Function GetOutSideTestDelieryList(ByVal Fdate As Date, ByVal Tdate As Date, Optional ByVal batchno As Decimal = 0, Optional ByVal sfiter As String = "") As DataTable
        Dim _LaDal As New LabResultDAL
        Return _LaDal.GetOutSideTestDelieryList(Fdate, Tdate, batchno, sfiter)
    End Function

    Public Function getLabResultAlertCount(ByVal Mh_Code As String) As DataTable
        Dim _LaDal As New LabResultDAL
        Return _LaDal.getLabResultAlertCount(Mh_Code)
    End Function

    Public Function GetVerifiedTestUsingSlno(ByVal BmcSlno As String, ByVal PdCode As String, ByVal MhCode As String, Optional ByVal ptno As String = "", Optional ByVal pdCodeSub As String = "", Optional ByVal dFromDate As Date = Nothing, Optional ByVal dToDate As Date = Nothing) As DataTable
        Dim _SSdl As New LabResultDAL
        ' The data layer call always gets False as its last argument.
        ' GetVerifiedTestUsingSlnoWithoutMRD below calls a separate reader and passes MobileNo and
        ' finYear instead.
        Return _SSdl.GetVerifiedTestUsingSlno(BmcSlno, PdCode, MhCode, ptno, pdCodeSub, dFromDate, dToDate, False)
    End Function
    Public Function GetVerifiedTestUsingSlnoWithoutMRD(ByVal BmcSlno As String, ByVal PdCode As String, ByVal MhCode As String, Optional ByVal ptno As String = "", Optional ByVal pdCodeSub As String = "", Optional ByVal dFromDate As Date = Nothing, Optional ByVal dToDate As Date = Nothing, Optional ByVal MobileNo As String = "", Optional ByVal finYear As String = "") As DataTable
        Dim _SSdl As New LabResultDAL
        ' MobileNo and finYear default to empty and are forwarded with the other filters in order.
        Return _SSdl.GetVerifiedTestUsingSlnoWithoutMRD(BmcSlno, PdCode, MhCode, ptno, pdCodeSub, dFromDate, dToDate, MobileNo, finYear)
    End Function
    Public Function GetSelectedResultForTempPrint(ByVal BmcSlno As String) As DataTable
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetSelectedResultForTempPrint(BmcSlno)
    End Function
    '14-05-13
    Public Function GetRoomsforlabResult(ByVal Mhcode As String) As DataTable
        Dim _SSdl As New LabResultDAL
        Return _SSdl.GetRoomsforlabResult(Mhcode)
    End Function
    Public Function TV_SavePatient(ByVal ptid As String, ByVal Billslno As String, ByVal RoomId As String) As Boolean
        Dim _SSdl As New LabResultDAL
        ' The patient, bill serial and room id are sent as strings, and the Boolean comes back
        ' unchanged.
        Return _SSdl.TV_SavePatient(ptid, Billslno, RoomId)
    End Function
    '' Added for need of All test group result status update
    Public Function UpdateAllTestGroupResultSatus(ByVal BmcSlno As String, ByVal Type As String, ByVal DblVerification As String, ByVal Provis As String, ByVal PgCodes As String, ByVal PdCodes As String, ByVal BmcCnt As String)
        ' All seven string arguments are forwarded in order, and the result is Object because no
        ' return type is declared.
        Return New LabResultDAL().UpdateAllTestGroupResultSatus(BmcSlno, Type, DblVerification, Provis, PgCodes, PdCodes, BmcCnt)
    End Function
    '' Added for need of lab outlet list
    Public Function GetLabOutletList(Optional ByVal LabOutlet As String = "", Optional ByVal HospitalCode As String = "") As DataTable
        ' Both filters default to empty strings.
        Return New LabResultDAL().GetLabOutletList(LabOutlet, HospitalCode)
    End Function
    Public Function GetOutSideTestDelieryPrint(ByVal batchno As String) As DataTable
        Dim _LaDal As New LabResultDAL
        ' These batch readers take the batch number as a String, while GetOutSideTestDeliery takes
        ' it as a Decimal.
        Return _LaDal.GetOutSideTestDelieryPrint(batchno)
    End Function
    Public Function GetOutSideTestDetail(ByVal batchno As String) As DataTable
        Dim _LaDal As New LabResultDAL
        Return _LaDal.GetOutSideTestDetail(batchno)
    End Function

    Public Function GetPatientInfoInPrintNew(ByVal bmcslno As String, ByVal bmccnt As String, Optional ByVal bmno As String = "", Optional ByVal pdcode As String = "") As DataTable
        ' bmno and pdcode default to empty and follow the serial and count.
        Return New LabResultDAL().GetPatientInfoInPrintNew(bmcslno, bmccnt, bmno, pdcode)
    End Function
    ' Added for E 2.87   
    Public Function GetResultEntryBillWiseHomeLoad(ByVal Pg_Code As String, ByVal lbCode As String, Optional ByVal _Filter As String = "", Optional ByVal MH_CODE As String = "", Optional ByVal BillNO As String = "", Optional ByVal PT_NO As String = "", Optional ByVal dblVeri As Boolean = False, Optional ByVal ProResult As Boolean = False) As DataTable
        Dim _Rb As New LabResultDAL
        Dim Dt As New DataTable
        ' dblVeri and ProResult default to False, and the table from the data layer is returned
        ' unchanged.
        Dt = _Rb.GetResultEntryBillWiseHomeLoad(Pg_Code, lbCode, _Filter, MH_CODE, BillNO, PT_NO, dblVeri, ProResult)
        Return Dt
    End Function

    Public Function GetUserRightsCount(ByVal HoCode As String, ByVal UserId As String, ByVal UserName As String, ByVal sModule As String, Optional ByVal ReportType As String = "E", Optional ByVal UniqueID As String = "") As Integer
        Dim _Ld As New LabResultDAL
        ' Returns an Integer count, with ReportType defaulting to "E" and UniqueID to empty.
        Return _Ld.GetUserRightsCount(HoCode, UserId, UserName, sModule, ReportType, UniqueID)
    End Function
    '' Added for Clinical E v2.727
    Public Function GetDetailsOfUsers(ByVal Code As String, ByVal Type As String) As DataTable
        Dim _Lb As New LabResultDAL
        ' Code and Type are both required and are forwarded unchanged.
        Return _Lb.GetDetailsOfUsers(Code, Type)
    End Function
    Public Function GetPatientByIdforLb(ByVal PatientId As String, Optional ByVal Type As String = "", Optional ByVal IPNO As String = "") As DataTable
        Dim _ar As New LabResultDAL
        ' Type and IPNO default to empty strings.
        Return _ar.GetPatientByIdforLb(PatientId, Type, IPNO)
    End Function

    Public Function GetLastVisitNo(ByVal ptcode As String) As DataTable
        Dim _LBR As New LabResultDAL
        ' Only the patient code is sent, and the visit rows are returned as read.
        Return _LBR.GetLastVisitNo(ptcode)
    End Function


End Class
