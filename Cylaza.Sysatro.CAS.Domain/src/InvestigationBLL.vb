' Investigation operations are exposed here as public methods: item lookup, saving orders,
' favourites, result lists and remarks, billing and credit checks, MRI requests, consents and
' templates. Each method creates its own InvestigationDAL, passes its arguments on to one DAL
' method and returns that method's result unchanged. The class holds no fields, so nothing carries
' over between calls and no call order is required. Apart from argument passing, the only logic
' here is in GetResults, which drops the patient name when a patient number is given, and in
' ChangeViewStatus, which reuses the DAL's lab-remarks save to mark a result as viewed.
Imports System.Data.OracleClient
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer


''' <summary>
''' An instance carries no state, because every method works through a local InvestigationDAL that
''' is dropped when the method returns.
''' </summary>
Public Class InvestigationBLL

#Region "Old"

    ''' <summary>
    ''' Arguments reach InvestigationDAL.GetItems in the same order. When omitted, DoCode,
    ''' SchemeCode, sFilter and InsSlNo are empty, bFavourite is True, ConsultType is "O", and
    ''' ICDList is Nothing rather than an empty list.
    ''' </summary>
    Public Function GetItems(ByVal InvType As InvestigationDto.InvestigationType,
                             Optional ByVal DoCode As String = "",
                              Optional ByVal bFavourite As Boolean = True,
                              Optional ByVal SchemeCode As String = "",
                              Optional ByVal Insured As Boolean = False,
                              Optional ByVal sFilter As String = "",
                              Optional ByVal ListSchemeStateY As Boolean = False,
                              Optional ByVal ConsultType As String = "O",
                              Optional ByVal DeptWisePrcd As Boolean = False,
                              Optional ByVal InsSlNo As String = "",
                              Optional ByVal ICDList As List(Of String) = Nothing) As DataTable
        Dim InvestigationDal As New InvestigationDAL
        Return InvestigationDal.GetItems(InvType, DoCode, bFavourite, SchemeCode, Insured, sFilter, ListSchemeStateY, ConsultType, DeptWisePrcd, InsSlNo, ICDList)
    End Function

    ''' <summary>
    ''' The InvestigationDto list and the OpConsultDto are passed on together with the request flag
    ''' and comment. MHCode and sDraft are empty strings when omitted. The DAL's Boolean is returned
    ''' as is.
    ''' </summary>
    Public Function Save(ByVal _invDtoList As List(Of InvestigationDto), ByVal _OpConsultDto As OpConsultDto, ByVal bSendRequest As Boolean, ByVal Comment As String, Optional ByVal MHCode As String = "", Optional ByVal sDraft As String = "") As Boolean
        Dim InvestigationDal As New InvestigationDAL
        Return InvestigationDal.Save(_invDtoList, _OpConsultDto, bSendRequest, Comment, MHCode, sDraft)
    End Function

    ''' <summary>
    ''' Mode is passed through untouched, so the values it accepts are decided by
    ''' InvestigationDAL.AddRemoveFavourites. ConsultType defaults to "O" and CoCode to an empty
    ''' string.
    ''' </summary>
    Public Function AddRemoveFavourites(ByVal PdCode As String, ByVal DoCode As String, ByVal Mode As String, Optional ByVal ConsultType As String = "O", Optional ByVal CoCode As String = "") As Boolean
        Dim InvestigationDal As New InvestigationDAL
        Return InvestigationDal.AddRemoveFavourites(PdCode, DoCode, Mode, ConsultType, CoCode)

    End Function

    ''' <summary>
    ''' No return type is declared, so callers receive Object and must cast it. InvType defaults to
    ''' Nothing, which for an enum means the value 0, not an absent value. CallFrom is passed by
    ''' name, so any DAL parameters between DoCode and CallFrom keep the DAL's own defaults.
    ''' </summary>
    Public Function LoadInvestigations(ByVal OpnKey As Long, Optional ByVal InvType As InvestigationDto.InvestigationType = Nothing, Optional ByVal DoCode As String = "", Optional ByVal CallFrom As String = "")
        Dim InvestigationDal As New InvestigationDAL
        Return InvestigationDal.LoadInvestigations(OpnKey, InvType, DoCode, CallFrom:=CallFrom)
    End Function

    ''' <summary>
    ''' There is no As clause, so this returns Object. VistDate is a String, so the visit date
    ''' reaches the DAL in whatever text form the caller gives.
    ''' </summary>
    Public Function LoadDoctorsComment(ByVal VistDate As String, ByVal DoCode As String, ByVal Pt_No As String)
        Dim InvestigationDal As New InvestigationDAL
        Return InvestigationDal.LoadDoctorsComment(VistDate, DoCode, Pt_No)
    End Function

    ''' <summary>
    ''' CallFrom and PtNo default to empty strings and are passed as such. The count comes back as a
    ''' Long.
    ''' </summary>
    Public Function GetResultCount(ByVal DoCode As String, Optional ByVal CallFrom As String = "", Optional ByVal PtNo As String = "") As Long
        Dim InvestigationDal As New InvestigationDAL
        Return InvestigationDal.GetResultCount(DoCode, CallFrom, PtNo)
    End Function

    ''' <summary>
    ''' Nursing station and OuCode are passed as the fourth and fifth filters. All three optional
    ''' filters default to empty strings, not Nothing.
    ''' </summary>
    Public Function GetResultAlerts(ByVal DoCode As String, Optional ByVal CallFrom As String = "", Optional ByVal PtNo As String = "", Optional ByVal nurStation As String = "", Optional ByVal OuCode As String = "") As DataTable
        Dim InvestigationDal As New InvestigationDAL
        Return InvestigationDal.GetResultAlerts(DoCode, CallFrom, PtNo, nurStation, OuCode)
    End Function

    Public Function GetTotalAmount(ByVal OpnKey As Long) As DataTable
        Dim InvestigationDal As New InvestigationDAL
        Return InvestigationDal.GetTotalAmount(OpnKey)
    End Function

    ''' <summary>
    ''' The String from the DAL for this pdcode and ScCode pair is returned without inspection.
    ''' </summary>
    Public Function GetProcedureApprReqd(ByVal pdcode As String, ByVal ScCode As String) As String
        Dim InvestigationDal As New InvestigationDAL
        Return InvestigationDal.GetProcedureApprReqd(pdcode, ScCode)
    End Function

    ''' <summary>
    ''' DoCode, DocList and PntList default to Nothing, while the other string filters default to
    ''' empty, so the DAL can receive either form. FromDate and ToDate default to Nothing, which for
    ''' DateTime is DateTime.MinValue (1 Jan 0001), not a null. Status defaults to 1 and BillType to
    ''' "ALL".
    ''' </summary>
    Public Function GetResults(Optional ByVal DoCode As String = Nothing,
                               Optional ByVal PatientNo As String = "",
                               Optional ByVal PatientName As String = "",
                               Optional ByVal DateType As String = "",
                                Optional ByVal FromDate As DateTime = Nothing,
                                Optional ByVal ToDate As DateTime = Nothing,
                               Optional ByVal Status As Integer = 1,
                               Optional ByVal nurStation As String = "",
                               Optional ByVal callfrom As String = "",
                               Optional ByVal DocList As String = Nothing,
                               Optional ByVal _CallTab As String = "",
                               Optional ByVal PntList As String = Nothing,
                               Optional ByVal BillType As String = "ALL", Optional ByVal OuCode As String = "") As DataTable
        Dim InvestigationDal As New InvestigationDAL
        ' A patient number takes precedence over a name. For example, PatientNo "P100" with
        ' PatientName "ABC" sends "P100" and "" to the DAL. Visual Basic's <> "" treats Nothing as
        ' empty, so a Nothing PatientNo keeps the name.
        If PatientNo <> "" Then
            PatientName = ""
        End If
        Return InvestigationDal.GetResults(DoCode, PatientNo, PatientName, DateType, FromDate, ToDate, Status, nurStation, callfrom, DocList, _CallTab, PntList, BillType, OuCode)
    End Function

    ''' <summary>
    ''' The result is assigned to the function name instead of using Return, which has the same
    ''' effect because nothing follows. With no As clause the value is an Object.
    ''' </summary>
    Public Function GetInvestigationRequests(Optional ByVal DoCode As String = Nothing, Optional ByVal PatientNo As String = "", Optional ByVal VisitNo As String = "")
        Dim InvestigationDal As New InvestigationDAL
        GetInvestigationRequests = InvestigationDal.GetInvestigationRequests(DoCode, PatientNo, VisitNo)
    End Function

    ''' <summary>
    ''' The four leading keys are required. The view, inform and denial flag-and-remark groups,
    ''' bDenialchk, prSlno and BSendSms follow in the same order as the DAL's parameters, and all
    ''' default to False or empty.
    ''' </summary>
    Public Function SaveLabRemarks(ByVal BillSerial As String, ByVal BmcCount As String, ByVal PdCode As String, ByVal PdCodeSub As String, Optional ByVal bView As Boolean = False, Optional ByVal ViewRemarks As String = "", Optional ByVal bInform As Boolean = False, Optional ByVal InformRemarks As String = "", Optional ByVal ViewedDoCode As String = "", Optional ByVal bDenial As Boolean = False, Optional ByVal bDenialchk As Boolean = False, Optional ByVal DenialRemarks As String = "", Optional ByVal prSlno As String = "", Optional ByVal BSendSms As Boolean = False) As Boolean
        Dim InvestigationDal As New InvestigationDAL
        Return InvestigationDal.SaveLabRemarks(BillSerial, BmcCount, PdCode, PdCodeSub, bView, ViewRemarks, bInform, InformRemarks, ViewedDoCode, bDenial, bDenialchk, DenialRemarks, prSlno, BSendSms)
    End Function

    ''' <summary>
    ''' This mirrors SaveLabRemarks but is keyed by the Integer ScanNo, and PdCode and BillSerial
    ''' come after the remark arguments. A positional call copied from the lab version would
    ''' therefore put values in the wrong places.
    ''' </summary>
    Public Function SaveRadiologyRemarks(ByVal ScanNo As Integer, Optional ByVal bView As Boolean = False, Optional ByVal ViewRemarks As String = "", Optional ByVal bInform As Boolean = False, Optional ByVal InformRemarks As String = "", Optional ByVal ViewedDoCode As String = "", Optional ByVal bDenial As Boolean = False, Optional ByVal bDenialchk As Boolean = False, Optional ByVal DenialRemarks As String = "", Optional ByVal prSlno As String = "", Optional ByVal PdCode As String = "", Optional ByVal BillSerial As String = "", Optional ByVal BSendSms As Boolean = False) As Boolean
        Dim InvestigationDal As New InvestigationDAL
        Return InvestigationDal.SaveRadiologyRemarks(ScanNo, bView, ViewRemarks, bInform, InformRemarks, ViewedDoCode, bDenial, bDenialchk, DenialRemarks, prSlno, PdCode, BillSerial, BSendSms)
    End Function

#End Region


    ''' <summary>
    ''' Both arguments default to empty strings. sFilterConditions reaches the DAL as one string,
    ''' unchanged.
    ''' </summary>
    Public Function GetInvestigation(Optional ByVal sFilterConditions As String = "", Optional ByVal sRoomCode As String = "") As DataTable
        Dim InvestigationDal As New InvestigationDAL()
        Return InvestigationDal.GetInvestigation(sFilterConditions, sRoomCode)
    End Function

    ''' <summary>
    ''' This forwards to the DAL's LoadTabularLabResult. ToDate is declared ByRef, unlike FromDate,
    ''' and DrWise defaults to "N".
    ''' </summary>
    Public Function LoadTabularResult(ByVal PatientNo As String, ByVal FromDate As Date, ByRef ToDate As Date, Optional ByVal StrPdcode As String = "", Optional ByVal DrWise As String = "N", Optional ByVal docode As String = "") As DataTable
        Dim InvestigationDal As New InvestigationDAL()
        Return InvestigationDal.LoadTabularLabResult(PatientNo, FromDate, ToDate, StrPdcode, DrWise, docode)
    End Function

    ''' <summary>
    ''' This maps to the DAL's GetAllNurseProcedures. Both filters are empty when omitted.
    ''' </summary>
    Public Function LoadNursProcedures(Optional ByVal Searchval As String = "", Optional ByVal OuCode As String = "") As DataTable
        Dim InvestigationDal As New InvestigationDAL()
        Return InvestigationDal.GetAllNurseProcedures(Searchval, OuCode)
    End Function

    Public Function LoadInvestigationsForAppointment(ByVal VsdDate As Date, ByVal Ptno As String) As DataTable
        Dim InvestigationDal As New InvestigationDAL()
        Return InvestigationDal.LoadInvestigationsForAppointment(VsdDate, Ptno)
    End Function

    ''' <summary>
    ''' The template to load is chosen by TemplateCode, which defaults to an empty string along with
    ''' DoCode and SchemeCode.
    ''' </summary>
    Public Function GetTemplateItems(ByVal InvType As InvestigationDto.InvestigationType, Optional ByVal DoCode As String = "", Optional ByVal SchemeCode As String = "", Optional ByVal TemplateCode As String = "") As DataTable
        Dim dal As New InvestigationDAL
        Return dal.GetTemplateItems(InvType, DoCode, SchemeCode, TemplateCode)

    End Function

    ''' <summary>
    ''' DocCode is ByRef and is passed as the DAL argument, so if the DAL's parameter is also ByRef,
    ''' any change it makes reaches the caller's variable. itemSlno defaults to 0, and the DAL's
    ''' String is returned.
    ''' </summary>
    Public Function CheckItemBilling(ByVal pdcode As String, ByRef DocCode As String, ByVal PatientNo As String, ByVal VisitNo As String, Optional ByVal pkCode As String = "", Optional ByVal _prslno As String = "", Optional ByVal itemSlno As Integer = 0) As String
        Dim InvestigationDal As New InvestigationDAL()
        Return InvestigationDal.CheckItemBilling(pdcode, DocCode, PatientNo, VisitNo, pkCode, _prslno, itemSlno)
    End Function

    ''' <summary>
    ''' This forwards to GetProcedureforDocFavourite. bFavourites defaults to True and ConsultType
    ''' to "O".
    ''' </summary>
    Public Function LoadProcedureForFavourite(ByVal DocCode As String, ByVal FilterVal As String, Optional ByVal ProCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal ConsultType As String = "O", Optional ByVal SecondaryDesc As String = "", Optional ByVal ProGroup As String = "") As DataTable
        Dim dal As New InvestigationDAL()
        Return dal.GetProcedureforDocFavourite(DocCode, FilterVal, ProCode, bFavourites, ConsultType, SecondaryDesc, ProGroup)
    End Function

    ''' <summary>
    ''' It takes the same parameters and defaults as LoadProcedureForFavourite but calls the
    ''' department variant in the DAL.
    ''' </summary>
    Public Function GetProcedureforDeptFavourite(ByVal DocCode As String, ByVal FilterVal As String, Optional ByVal ProCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal ConsultType As String = "O", Optional ByVal SecondaryDesc As String = "", Optional ByVal ProGroup As String = "") As DataTable
        Dim dal As New InvestigationDAL()
        Return dal.GetProcedureforDeptFavourite(DocCode, FilterVal, ProCode, bFavourites, ConsultType, SecondaryDesc, ProGroup)
    End Function

    ''' <summary>
    ''' The department save takes the same InverstigationFavouriteDTO list as SaveFavourite. The two
    ''' differ only in the DAL method called.
    ''' </summary>
    Public Function SaveDepartFavourite(ByVal _ProcedureDtoList As List(Of InverstigationFavouriteDTO), Optional ByVal ConsultType As String = "O") As Boolean
        Dim dal As New InvestigationDAL()
        Return dal.SaveDepartFavourite(_ProcedureDtoList, ConsultType)
    End Function

    Public Function SaveFavourite(ByVal _ProcedureDtoList As List(Of InverstigationFavouriteDTO), Optional ByVal ConsultType As String = "O") As Boolean
        Dim dal As New InvestigationDAL()
        Return dal.SaveFavourite(_ProcedureDtoList, ConsultType)
    End Function

    Public Function GetProcedureType() As DataTable
        Dim InvestigationDal As New InvestigationDAL
        Return InvestigationDal.GetProcedureType()
    End Function

    ''' <summary>
    ''' This calls the DAL's SaveLabRemarks directly, not this class's SaveLabRemarks. It passes
    ''' bView True and DoCode as ViewedDoCode by name. The remark, inform and denial arguments are
    ''' not supplied, so they take the DAL method's own defaults.
    ''' </summary>
    Public Function ChangeViewStatus(ByVal Billno As String, ByVal BillCount As String, ByVal MainCode As String, ByVal SubCode As String, ByVal DoCode As String) As Boolean
        Dim InvestigationDal As New InvestigationDAL
        Return InvestigationDal.SaveLabRemarks(Billno, BillCount, MainCode, SubCode, True, ViewedDoCode:=DoCode)
    End Function

    ''' <summary>
    ''' The Boolean comes from the DAL's CheckPendingStatus. VisitSlno is empty when omitted.
    ''' </summary>
    Public Function CheckResultStatus(ByVal DoCode As String, ByVal PatientNo As String, Optional ByVal VisitSlno As String = "") As Boolean
        Dim InvestigationDal As New InvestigationDAL
        Return InvestigationDal.CheckPendingStatus(DoCode, PatientNo, VisitSlno)
    End Function

    ''' <summary>
    ''' ICDList comes first here. The remaining filters match GetItems up to ConsultType, without
    ''' DeptWisePrcd or InsSlNo. No As clause is given, so the result is an Object.
    ''' </summary>
    Public Function GetItemsByICDMapping(ByVal ICDList As List(Of String), ByVal InvType As InvestigationDto.InvestigationType, Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal SchemeCode As String = "", Optional ByVal Insured As Boolean = False, Optional ByVal sFilter As String = "", Optional ByVal ListSchemeStateY As Boolean = False, Optional ByVal ConsultType As String = "O")
        Dim InvestigationDal As New InvestigationDAL
        Return InvestigationDal.GetItemsByICDMapping(ICDList, InvType, DoCode, bFavourites, SchemeCode, Insured, sFilter, ListSchemeStateY, ConsultType)
    End Function

    Public Function GetProcedureDate(ByVal ptno As String, ByVal pdcode As String) As DataTable
        Dim InvestigationDal As New InvestigationDAL()
        Return InvestigationDal.GetProcedureDate(ptno, pdcode)
    End Function

    ''' <summary>
    ''' This works like Save, but a DischargeInvestigationDTO takes the place of the OpConsultDto
    ''' and there is no sDraft argument. It forwards to SaveDischargeInvgst.
    ''' </summary>
    Public Function SaveDischrgeInvgst(ByVal _invDtoList As List(Of InvestigationDto), ByVal _dischargeInvgstDto As DischargeInvestigationDTO, ByVal bSendRequest As Boolean, ByVal Comment As String, Optional ByVal MHCode As String = "") As Boolean
        Dim dal As New InvestigationDAL
        Return dal.SaveDischargeInvgst(_invDtoList, _dischargeInvgstDto, bSendRequest, Comment, MHCode)
    End Function

    ''' <summary>
    ''' The data comes from the DAL's LoadDischargeProcedure for the IPNo and DoCode pair.
    ''' </summary>
    Public Function LoadDischargeInvgst(ByVal IPNo As String, ByVal DoCode As String) As DataTable
        Dim InvestigationDAL As New InvestigationDAL
        Return InvestigationDAL.LoadDischargeProcedure(IPNo, DoCode)
    End Function


    ''' <summary>
    ''' The parameters and defaults match the first nine of GetResults. There is no patient-name
    ''' clearing, so a number and a name both reach the DAL.
    ''' </summary>
    Public Function GetOutsideProcedure(Optional ByVal DoCode As String = Nothing, Optional ByVal PatientNo As String = "",
                               Optional ByVal PatientName As String = "",
                               Optional ByVal DateType As String = "",
                                Optional ByVal FromDate As DateTime = Nothing,
                                Optional ByVal ToDate As DateTime = Nothing,
                               Optional ByVal Status As Integer = 1,
                               Optional ByVal nurStation As String = "",
                               Optional ByVal callfrom As String = "") As DataTable

        Dim InvestigationDal As New InvestigationDAL
        Return InvestigationDal.GetOutsideProcedure(DoCode, PatientNo, PatientName, DateType, FromDate, ToDate, Status, nurStation, callfrom)
    End Function

    ''' <summary>
    ''' PACode defaults to 0 when omitted. The other four keys are required.
    ''' </summary>
    Public Function GetPathologyRequest(ByVal PatientNo As String, ByVal VisitOrIpNo As String,
                                        ByVal Pdcode As String, ByVal docode As String, Optional ByVal PACode As Integer = 0) As DataTable
        Dim dal As New InvestigationDAL
        Return dal.GetPathologyRequest(PatientNo, VisitOrIpNo, Pdcode, docode, PACode)
    End Function

    ''' <summary>
    ''' DocCode is ByRef here, as in CheckItemBilling. VisitNo and pkCode are optional, and the
    ''' result is a DataTable rather than a String.
    ''' </summary>
    Public Function CheckProcedureTimePeriod(ByVal pdcode As String, ByRef DocCode As String, ByVal PatientNo As String, Optional ByVal VisitNo As String = "", Optional ByVal pkCode As String = "") As DataTable
        Dim InvestigationDal As New InvestigationDAL()
        Return InvestigationDal.CheckProcedureTimePeriod(pdcode, DocCode, PatientNo, VisitNo, pkCode)
    End Function

    ''' <summary>
    ''' chkIncludeMed defaults to True. HoCode and DoCode default to empty strings.
    ''' </summary>
    Public Function GetBilledProceFavList(ByVal Fr_Date As Date, ByVal To_Date As Date, Optional ByVal DoCode As String = "", Optional ByVal chkIncludeMed As Boolean = True, Optional ByVal HoCode As String = "", Optional ByVal IPOP As String = "") As DataTable
        Dim dal As New InvestigationDAL()
        Return dal.GetBilledProceFavList(Fr_Date, To_Date, DoCode, chkIncludeMed, HoCode)
    End Function

    Public Function SaveBillWiseProceFav(ByVal _invetsgationDto As InvestigationDto) As Boolean
        Dim dal As New InvestigationDAL()
        Return dal.SaveBillWiseProcedureFav(_invetsgationDto)
    End Function

    ''' <summary>
    ''' The customer limit comes back as a Double, with the customer code given first.
    ''' </summary>
    Public Function GetCustomerCreditLimit(ByVal CustomerCode As String, ByVal Visitdate As Date, ByVal PatientNo As String, ByVal creditAmount As Double) As Double
        Dim InvestigationDal As New InvestigationDAL()
        Return InvestigationDal.GetCustomerCreditLimit(CustomerCode, Visitdate, PatientNo, creditAmount)
    End Function

    ''' <summary>
    ''' The patient version takes PatientNo before the customer code and returns a String, so its
    ''' result cannot be used directly where GetCustomerCreditLimit's Double is expected.
    ''' </summary>
    Public Function GetPatientCreditLimit(ByVal PatientNo As String, ByVal CuCode As String, ByVal Visitdate As Date, ByVal creditAmount As Double) As String
        Dim InvestigationDal As New InvestigationDAL()
        Return InvestigationDal.GetPatientCreditLimit(PatientNo, CuCode, Visitdate, creditAmount)
    End Function

    Public Function GetCustomer(ByVal VisitSlNo As String, ByVal PatientNo As String, ByVal DoctorCode As String) As String
        Dim InvestigationDal As New InvestigationDAL()
        Return InvestigationDal.GetCustomer(VisitSlNo, PatientNo, DoctorCode)
    End Function

    Public Function GetGroupwiseProcedures(ByVal Type As String, Optional ByVal sWord As String = "") As DataTable
        Dim dal As New InvestigationDAL()
        Return dal.GetGroupwiseProcedures(Type, sWord)
    End Function

    ''' <summary>
    ''' bInsert defaults to False. The DAL's String result is returned unchanged.
    ''' </summary>
    Public Function UpdateAuthorizationID(ByVal _OpConsultDto As OpConsultDto, Optional ByVal bInsert As Boolean = False) As String
        Dim dal As New InvestigationDAL()
        Return dal.UpdateAuthorizationID(_OpConsultDto, bInsert)
    End Function

    Public Function CheckNNullPdCode(ByVal sPdCode As String, ByVal sHoCode As String) As DataTable
        Dim dal As New InvestigationDAL()
        Return dal.CheckNNullPdCode(sPdCode, sHoCode)
    End Function
    ''' <summary>
    ''' This takes no arguments and returns the DAL's String as is.
    ''' </summary>
    Public Function CheckInvestgationBlock() As String
        Dim InvestigationDal As New InvestigationDAL()
        Return InvestigationDal.CheckInvestgationBlock()
    End Function

    ''' <summary>
    ''' The result type is passed as resultype. vsclno and ipno are optional and empty by default.
    ''' </summary>
    Public Function GetLatestSMSTime(ByVal resultype As String, Optional ByVal vsclno As String = "", Optional ByVal ipno As String = "") As String
        Dim inv As New InvestigationDAL()
        Return inv.GetLatestSMSTime(resultype, vsclno, ipno)
    End Function

    Public Function CheckRemarksRequired(ByVal PdCode As String) As String
        Dim inv As New InvestigationDAL()
        Return inv.CheckRemarksRequired(PdCode)
    End Function

    ''' <summary>
    ''' The insured amount is a Double computed by the DAL from Type, visit, patient and doctor.
    ''' </summary>
    Public Function GetInsuredAmount(ByVal Type As String, ByVal vscslno As String, ByVal pt_no As String, ByVal doCode As String) As Double
        Dim inv As New InvestigationDAL()
        Return inv.GetInsuredAmount(Type, vscslno, pt_no, doCode)
    End Function

    ''' <summary>
    ''' Although the local variable is named MriDAL, this is the same InvestigationDAL class as
    ''' elsewhere.
    ''' </summary>
    Public Function GetMRIMaster(ByVal sType As String) As DataTable
        Dim MriDAL As New InvestigationDAL
        Return MriDAL.GetMRIMaster(sType)

    End Function

    Public Function GetMRIRequest(ByVal ptno As String, ByVal docode As String, ByVal VisitNo As String) As DataTable
        Dim MriDAL As New InvestigationDAL
        Return MriDAL.GetMRIRequest(ptno, docode, VisitNo)

    End Function

    Public Function GetMRIStudies(ByVal nMrSlno As Long) As DataTable
        Dim MriDAL As New InvestigationDAL
        Return MriDAL.GetMRIStudies(nMrSlno)
    End Function

    ''' <summary>
    ''' The three String arrays are reference types, so the DAL receives the caller's own arrays,
    ''' not copies.
    ''' </summary>
    Public Function SaveMRIRequest(ByVal _MriReqdto As MRIRequestDTO, ByVal MRIRoutine() As String, ByVal MRISpecial() As String, ByVal MRIOther() As String) As Boolean
        Dim MriDAL As New InvestigationDAL
        Return MriDAL.SaveMRIRequest(_MriReqdto, MRIRoutine, MRISpecial, MRIOther)
    End Function

    ''' <summary>
    ''' The two String arrays are passed through as given, and the DAL's String result is returned.
    ''' </summary>
    Public Function SaveConsent(ByVal _Consent As ConsentDto, ByVal Surgery() As String, ByVal Surgeryname() As String) As String
        Dim dal As New InvestigationDAL
        Return dal.SaveConsent(_Consent, Surgery, Surgeryname)
    End Function

    ''' <summary>
    ''' A consent is located by patient, visit, doctor and the Long nConsentNo.
    ''' </summary>
    Public Function LoadConsent(ByVal Ptno As String, ByVal VisitNo As String, ByVal docode As String, ByVal nConsentNo As Long) As DataTable
        Dim Inesgdal As New InvestigationDAL
        Return Inesgdal.LoadConsent(Ptno, VisitNo, docode, nConsentNo)
    End Function
    ''' <summary>
    ''' Procedures are read by nConsentNo and filtered by sType.
    ''' </summary>
    Public Function LoadConsentProcedures(ByVal nConsentNo As Long, ByVal sType As String) As DataTable
        Dim Inesgdal As New InvestigationDAL
        Return Inesgdal.LoadConsentProcedures(nConsentNo, sType)
    End Function

    ''' <summary>
    ''' The DAL's Long result is returned unchanged.
    ''' </summary>
    Public Function SaveElectroNeurophysiology(ByVal _Electro As ElectroNeurophysiologyDto) As Long
        Dim dal As New InvestigationDAL
        Return dal.SaveElectroNeurophysiology(_Electro)
    End Function

    ''' <summary>
    ''' The lookup is by patient, visit, doctor and the Long nElectroNo.
    ''' </summary>
    Public Function LoadElectroNeurophysiology(ByVal Ptno As String, ByVal VisitNo As String, ByVal docode As String, ByVal nElectroNo As Long) As DataTable
        Dim dal As New InvestigationDAL
        Return dal.LoadElectroNeurophysiology(Ptno, VisitNo, docode, nElectroNo)
    End Function
    Public Function GetInvestigationDetails(ByVal Ptno As String) As DataTable
        Dim dal As New InvestigationDAL
        Return dal.GetInvestigationDetails(Ptno)
    End Function
    Public Function GetExternalLab(ByVal LbCode As String) As DataTable
        Dim Inesgdal As New InvestigationDAL
        Return Inesgdal.GetExternalLab(LbCode)
    End Function
    ''' <summary>
    ''' The default #12:00:00 AM# is a time-only literal whose date part is 1 Jan 0001, so it equals
    ''' Date.MinValue, the same as the Nothing defaults used elsewhere.
    ''' </summary>
    Public Function GeteGFRResult(ByVal pt_no As String, Optional ByVal dFromdate As Date = #12:00:00 AM#, Optional ByVal dToDate As Date = #12:00:00 AM#) As DataTable
        Dim Inesgdal As New InvestigationDAL
        Return Inesgdal.GeteGFRResult(pt_no, dFromdate, dToDate)
    End Function
    Public Function GetRadiologyInvgstchecklist(ByVal pt_no As String, ByVal VscSlno As String, ByVal do_code As String, ByVal prSlno As String, ByVal visitdate As Date, ByVal pccode As String, ByVal ipno As String) As DataTable
        Dim Inesgdal As New InvestigationDAL
        Return Inesgdal.GetRadiologyInvgstchecklist(pt_no, VscSlno, do_code, prSlno, visitdate, pccode, ipno) 'Get Radiology checklist among ordered laboratory investigation
    End Function

    ''' <summary>
    ''' _sDocode defaults to an empty string. The DAL's String result is returned as is.
    ''' </summary>
    Public Function SaveInvestigationTemplate(ByVal _InvgstDtoList As List(Of InvestigationDto), ByVal sTemplateName As String, Optional ByVal _sDocode As String = "") As String
        Dim dal As New InvestigationDAL()
        Return dal.SaveInvestigationTemplate(_InvgstDtoList, sTemplateName, _sDocode)
    End Function

End Class
