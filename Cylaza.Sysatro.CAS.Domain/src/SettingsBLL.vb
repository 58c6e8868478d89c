' Forwards requests for settings, lookup tables, doctor marking, forms, attachments, chat, SMS and
' scoring configuration to SettingsDAL from the SqlDataLayer namespace. Every method creates a new
' SettingsDAL, hands its arguments over in the same order and returns the data layer's result
' as-is. The class therefore keeps no fields, shares no state between calls and needs no
' particular call order. Optional parameters fill in defaults such as an empty string, "T" or "0"
' before forwarding. Only SendSms adds a check of its own, returning False for a blank number or
' message before the data layer is reached. No method catches exceptions, so data-layer failures
' reach the caller.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

''' <summary>
''' Has no fields, and each method makes its own SettingsDAL, so instances of this class can be
''' created and discarded freely and no two calls share a data-layer object.
''' </summary>
Public Class SettingsBLL

    ''' <summary>
    ''' DoCode is passed through untouched; whether an empty or unknown code gives Nothing or an
    ''' empty DoctorSettingsDto depends on SettingsDAL, not on this layer.
    ''' </summary>
    Public Function GetDoctorSettings(ByVal DoCode As String) As DoctorSettingsDto
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetDoctorSettings(DoCode)
    End Function
    ''' <summary>
    ''' Takes no argument and calls the data layer's GetHospitalSettings with an empty string, so
    ''' callers here cannot choose that parameter's value. GetHospitalSettingsForApi and
    ''' GetFtpSettings return the same DTO type through separate data-layer methods.
    ''' </summary>
    Public Function GetHospitalSettings() As HospitalSettingsDto
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetHospitalSettings("")
    End Function
    ''' <summary>
    ''' Returns the data layer's Boolean unchanged; the DTO is not validated here, so a Nothing DTO
    ''' is forwarded as Nothing.
    ''' </summary>
    Public Function SaveDoctorSettings(ByVal _docSettDto As DoctorSettingsDto) As Boolean
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.SaveDoctorSettings(_docSettDto)
    End Function
    Public Function SaveHospitalSettings(ByVal _hosSettDto As HospitalSettingsDto) As Boolean
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.SaveHospitalSettings(_hosSettDto)
    End Function
    ''' <summary>
    ''' Accepts the same HospitalSettingsDto type as SaveHospitalSettings but routes it to a
    ''' separate data-layer method, so one DTO type can be saved along either path.
    ''' </summary>
    Public Function SaveDischargeSummarySettings(ByVal _hosSettDto As HospitalSettingsDto) As Boolean
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.SaveDischargeSummarySettings(_hosSettDto)
    End Function
    ''' <summary>
    ''' The three optional filters default to empty strings and are forwarded positionally as
    ''' MHCode, OPIP, Callfrom; GetAllDoctors below takes the identical parameter list in the same
    ''' order.
    ''' </summary>
    Public Function GetMarkedDoctors(ByVal sUserCode As String, Optional ByVal MHCode As String = "", Optional ByVal OPIP As String = "", Optional ByVal Callfrom As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetMarkedDoctors(sUserCode, MHCode, OPIP, Callfrom)
    End Function
    Public Function GetAllDoctors(ByVal sUserCode As String, Optional ByVal MHCode As String = "", Optional ByVal OPIP As String = "", Optional ByVal Callfrom As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetAllDoctors(sUserCode, MHCode, OPIP, Callfrom)
    End Function
    ''' <summary>
    ''' The doctor codes arrive as one String while DoctorMarkDto is an optional list defaulting to
    ''' Nothing; both are forwarded together, so a caller that omits the list passes Nothing to the
    ''' data layer alongside the string.
    ''' </summary>
    Public Function SaveUsersDoctorMarking(ByVal sUserCode As String, ByVal sDoctorCodes As String, ByVal sDefaultDo_Code As String, ByVal MHCode As String, Optional ByVal OPIP As String = "", Optional DoctorMarkDto As List(Of DoctorMarkingDto) = Nothing) As Boolean
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.SaveUsersDoctorMarking(sUserCode, sDoctorCodes, sDefaultDo_Code, MHCode, OPIP, DoctorMarkDto)
    End Function
    Public Function GetEClaimSettings() As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetEClaimSettings()
    End Function
    ''' <summary>
    ''' Most lookups from here down share one shape: an optional filter defaulting to empty,
    ''' sometimes a drop flag defaulting to "T" and an extra code, all forwarded unchanged. Example:
    ''' GetNationality() with no arguments calls the data layer with ("", "T", "").
    ''' </summary>
    Public Function GetNationality(Optional ByVal sFilter As String = "", Optional ByVal drop As String = "T", Optional ByVal NationCode As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetNationality(sFilter, drop, NationCode)
    End Function
    Public Function GetDistrict(Optional ByVal sFilter As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetDistrict(sFilter)
    End Function
    Public Function GetRegion(Optional ByVal sFilter As String = "", Optional ByVal drop As String = "T") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetRegion(sFilter, drop)
    End Function
    Public Function GetHospital(Optional ByVal sFilter As String = "", Optional ByVal drop As String = "T") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetHospital(sFilter, drop)
    End Function
    ''' <summary>
    ''' NC_CODE defaults to empty and goes third, after sFilter and drop; naming only NC_CODE:=x
    ''' produces a data-layer call of ("", "T", x).
    ''' </summary>
    Public Function GetState(Optional ByVal sFilter As String = "", Optional ByVal drop As String = "T", Optional ByVal NC_CODE As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetState(sFilter, drop, NC_CODE)
    End Function
    Public Function GetOrganisation(Optional ByVal sFilter As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetOrganisation(sFilter)
    End Function
    ''' <summary>
    ''' Orderby is forwarded as a plain string after the filter and flag; its content is not checked
    ''' at this layer.
    ''' </summary>
    Public Function GetReligion(Optional ByVal sFilter As String = "", Optional ByVal drop As String = "T", Optional ByVal Orderby As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetReligion(sFilter, drop, Orderby)
    End Function
    Public Function GetBloodGroup(Optional ByVal sFilter As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetBloodGroup(sFilter)
    End Function
    Public Function GetRelations(Optional ByVal sFilter As String = "", Optional ByVal Orderby As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetRelations(sFilter, Orderby)
    End Function
    Public Function GetTPA(Optional ByVal sFilter As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetTPA(sFilter)
    End Function
    Public Function GetInsurance(Optional ByVal sFilter As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetInsurance(sFilter)
    End Function
    ''' <summary>
    ''' InsuaranceCode is forwarded as the second argument; with both defaults the data layer
    ''' receives two empty strings.
    ''' </summary>
    Public Function GetPolicyMaster(Optional ByVal sFilter As String = "", Optional ByVal InsuaranceCode As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetPolicyMaster(sFilter, InsuaranceCode)
    End Function
    Public Function GetInsuranceOrganisation(Optional ByVal sFilter As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetInsuranceOrganisation(sFilter)
    End Function
    Public Function GetSchemeforpatedit(Optional ByVal sFilter As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetSchemeforpatedit(sFilter)
    End Function
    Public Function GetScheme(Optional ByVal sFilter As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetScheme(sFilter)
    End Function
    Public Function GetSourceofInformation(Optional ByVal sFilter As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetSourceofInformation(sFilter)
    End Function
    Public Function GetDiscountAuthority(Optional ByVal sFilter As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetDiscountAuthority(sFilter)
    End Function
    Public Function GetCounterPaymentType(Optional ByVal sFilter As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetCounterPaymentType(sFilter)
    End Function
    ''' <summary>
    ''' sPtCode is forwarded after sFilter, whereas Getpatienttypeforedit below reaches a separate
    ''' data-layer method with only a filter.
    ''' </summary>
    Public Function Getpatienttype(Optional ByVal sFilter As String = "", Optional ByVal sPtCode As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.Getpatienttype(sFilter, sPtCode)
    End Function
    Public Function Getpatienttypeforedit(Optional ByVal sFilter As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.Getpatienttypeforedit(sFilter)
    End Function
    ''' <summary>
    ''' Unlike the lookups around it, takes a required Date and returns a String rather than a
    ''' DataTable, both passed straight through.
    ''' </summary>
    Public Function GetFinancialYear(ByVal dDate As Date) As String
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetFinancialYear(dDate)
    End Function
    Public Function GetOPDTypes(Optional ByVal sHospitalCode As String = "", Optional ByVal OPDCode As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetOPDTypes(sHospitalCode, OPDCode)
    End Function
    ''' <summary>
    ''' PatientNo, VisitSlNo and FormCode are required and OPIP defaults to empty; GetDynFormDetails
    ''' and SaveDynFormDetails further down take the same kind of identifying values under other
    ''' parameter names.
    ''' </summary>
    Public Function GetDynFormEntryList(ByVal PatientNo As String, ByVal VisitSlNo As String, ByVal FormCode As String, Optional ByVal OPIP As String = "") As DataTable
        Dim obj As New SettingsDAL
        Return obj.GetDynFormEntryList(PatientNo, VisitSlNo, FormCode, OPIP)
    End Function
    Public Function GetDoctorDepartment() As DataTable
        Dim obj As New SettingsDAL
        Return obj.GetDoctorDepartment()
    End Function
    Public Function GetRoomCategory() As DataTable
        Dim obj As New SettingsDAL
        Return obj.GetRoomCategory()
    End Function
    Public Function GetRoomRate(Optional ByVal _sfilter As String = "") As DataTable
        Dim obj As New SettingsDAL
        Return obj.GetRoomRate(_sfilter)
    End Function
    Public Function GetPackageRate(Optional ByVal _sfilter As String = "") As DataTable
        Dim obj As New SettingsDAL
        Return obj.GetPackageRate(_sfilter)
    End Function
    Public Function GetProcedureCategory() As DataTable
        Dim obj As New SettingsDAL
        Return obj.GetProcedureCategory()
    End Function
    ''' <summary>
    ''' _incon defaults to empty and goes second; the FD variant below adds IPOP and Scheme after
    ''' it, and the OPForFD variant keeps just these two arguments.
    ''' </summary>
    Public Function GetPRrocedureRate(Optional ByVal _sfilter As String = "", Optional ByVal _incon As String = "") As DataTable
        Dim obj As New SettingsDAL
        Return obj.GetPRrocedureRate(_sfilter, _incon)
    End Function
    Public Function GetSurgeryDetails(Optional ByVal _sfilter As String = "") As DataTable
        Dim obj As New SettingsDAL
        Return obj.GetSurgeryDetails(_sfilter)
    End Function
    ''' <summary>
    ''' Type is required and comes first, unlike GetSurgeryDetails, which takes only an optional
    ''' filter.
    ''' </summary>
    Public Function GetSurgeryDetailsFD(ByVal Type As String, Optional ByVal sFilter As String = "") As DataTable
        Dim obj As New SettingsDAL
        Return obj.GetSurgeryDetailsFD(Type, sFilter)
    End Function
    Public Function GetDepartment() As DataTable
        Dim obj As New SettingsDAL
        Return obj.GetDepartment()
    End Function
    Public Function GetPRrocedureRateFD(Optional ByVal sFilter As String = "", Optional ByVal _incon As String = "", Optional ByVal IPOP As String = "", Optional ByVal Scheme As String = "") As DataTable
        Dim obj As New SettingsDAL
        Return obj.GetPRrocedureRateFD(sFilter, _incon, IPOP, Scheme)
    End Function
    Public Function GetPRrocedureRateOPForFD(Optional ByVal sFilter As String = "", Optional ByVal _incon As String = "") As DataTable
        Dim obj As New SettingsDAL
        Return obj.GetPRrocedureRateOPForFD(sFilter, _incon)
    End Function
    ''' <summary>
    ''' Both codes default to empty, so GetBillCounter() with no arguments sends ("", "") to the
    ''' data layer.
    ''' </summary>
    Public Function GetBillCounter(Optional ByVal sCounterCode As String = "", Optional ByVal sCounterName As String = "") As DataTable
        Dim obj As New SettingsDAL
        Return obj.GetBillCounter(sCounterCode, sCounterName)
    End Function

    ''' <summary>
    ''' Takes the same DoctorSettingsDto type used by SaveDoctorSettings but stores it through a
    ''' separate data-layer method.
    ''' </summary>
    Public Function SaveApacheSettings(ByVal _DocSettingDto As DoctorSettingsDto) As Boolean
        Dim _SettingDal As New SettingsDAL
        Return _SettingDal.SaveApacheSettings(_DocSettingDto)

    End Function

    Public Function GetApacheSettings(Optional ByVal ApacheSlno As String = "") As DataTable
        Dim _SettingDal As New SettingsDAL
        Return _SettingDal.GetApacheSettings(ApacheSlno)

    End Function
    ''' <summary>
    ''' Nothing is cached here, so each permission check for a user code and unique ID pair goes
    ''' back to the data layer and returns its Boolean unchanged.
    ''' </summary>
    Public Function ChkUserPermission(ByVal _UserCode As String, ByVal _UniqueID As String) As Boolean
        Dim _SettingDal As New SettingsDAL
        Return _SettingDal.ChkUserPermission(_UserCode, _UniqueID)
    End Function
    ''' <summary>
    ''' Builds the data-layer object inline for this single call, with the same effect as the
    ''' local-variable form used by the other methods.
    ''' </summary>
    Public Function GetMandatoryFieldsForModule(ByVal cModuleName As String) As DataTable
        Return New SettingsDAL().GetMandatoryFieldsForModule(cModuleName)
    End Function
    Public Function GetDynFormDetails(ByVal Ptno As String, ByVal Vistnumber As String, ByVal Formcode As String, Optional ByVal IPOP As String = "") As DataTable
        Dim _SettingDal As New SettingsDAL
        Return _SettingDal.GetDynFormDetails(Ptno, Vistnumber, Formcode, IPOP)
    End Function

    ''' <summary>
    ''' Pagemode defaults to the string "0" and IPOP to empty, both following Ptno, Vistnumber,
    ''' Ipnumber, Docode and Formcode. Example: a call with only the five required values sends
    ''' Pagemode "0" and IPOP "" to the data layer.
    ''' </summary>
    Public Function SaveDynFormDetails(ByVal Ptno As String, ByVal Vistnumber As String, ByVal Ipnumber As String, ByVal Docode As String, ByVal Formcode As String, Optional ByVal Pagemode As String = "0", Optional ByVal IPOP As String = "") As Boolean
        Dim _SettingDal As New SettingsDAL
        Return _SettingDal.SaveDynFormDetails(Ptno, Vistnumber, Ipnumber, Docode, Formcode, Pagemode, IPOP)
    End Function
    Public Function GetOutletForChart(Optional ByVal type As String = "") As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetOutletForChart(type)
    End Function
    ''' <summary>
    ''' Calls the data layer's SaveDoctorFavorites, whose name is spelled differently from this
    ''' method, so renaming either side means updating this call. The dictionary is passed on as the
    ''' same reference, and DoCode defaults to empty.
    ''' </summary>
    Public Function SaveDotorFavorites(ByVal _docSettFavorute As Dictionary(Of String, Integer), Optional ByVal DoCode As String = "") As Boolean
        Dim _SettingDal As New SettingsDAL
        Return _SettingDal.SaveDoctorFavorites(_docSettFavorute, DoCode)
    End Function
    ''' <summary>
    ''' The data-layer method called here is named LoadDoctorFavoriteVitals, which differs from this
    ''' method's name.
    ''' </summary>
    Public Function LoadDoctorFavoritesVitals() As DataTable
        Dim _SettingDal As New SettingsDAL
        Return _SettingDal.LoadDoctorFavoriteVitals()
    End Function
    Public Function LoadOPCounter() As DataTable
        Dim _SettingDal As New SettingsDAL
        Return _SettingDal.LoadOPCounter()
    End Function
    ''' <summary>
    ''' The data layer's Boolean comes back directly, and no default is substituted when DoCode is
    ''' empty.
    ''' </summary>
    Public Function GetDoctorNKASettings(ByVal DoCode As String) As Boolean
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetDoctorNKASettings(DoCode)
    End Function
    ''' <summary>
    ''' Follows the same pattern as GetDoctorNKASettings: a doctor code goes in and the data layer's
    ''' Boolean comes out unchanged.
    ''' </summary>
    Public Function GetDoctorInvPendingRequestSettings(ByVal DoCode As String) As Boolean
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetDoctorInvPendingRequestSettings(DoCode)
    End Function
    Public Function getAgeGroupsList(Optional ByVal AgCode As String = "") As DataTable
        Dim obj As New SettingsDAL()
        Return obj.getAgeGroupsList(AgCode)
    End Function
    Public Function GetHospitalSettingsForApi() As HospitalSettingsDto
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetHospitalSettingsForApi()
    End Function

    ''' <summary>
    ''' All three strings are required and are forwarded in the order sType, sFrom, DpCode.
    ''' </summary>
    Public Function GetTreatmentSummaryOrder(ByVal sType As String, ByVal sFrom As String, ByVal DpCode As String) As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetTreatmentSummaryOrder(sType, sFrom, DpCode)
    End Function
    Public Function GetSummaryOrderType() As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetSummaryOrderType()
    End Function
    ''' <summary>
    ''' The list is passed on as the same reference and is neither copied nor checked here, so an
    ''' empty or Nothing list reaches the data layer as given.
    ''' </summary>
    Public Function SaveSummaryOrder(ByVal _OrderList As List(Of SummaryOrderDisplaydto)) As Boolean
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.SaveSummaryOrder(_OrderList)
    End Function
    ''' <summary>
    ''' Returns the same HospitalSettingsDto type as GetHospitalSettings, from a separate data-layer
    ''' method that takes no argument.
    ''' </summary>
    Public Function GetFtpSettings() As HospitalSettingsDto
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetFtpSettings()
    End Function

    ''' <summary>
    ''' All six values are required. This method, DeleteCommonAttachment and GetCommonAttachments
    ''' all use ModuleSlno and ModuleType as their shared identifying pair.
    ''' </summary>
    Public Function SaveCommonAttachment(ByVal ModuleSlno As String, ByVal Filename As String, ByVal Ftpfilename As String, ByVal ModuleType As String, ByVal Uscode As String, ByVal Hocode As String) As Boolean
        Return New SettingsDAL().SaveCommonAttachment(ModuleSlno, Filename, Ftpfilename, ModuleType, Uscode, Hocode)
    End Function

    ''' <summary>
    ''' Seqslno, Uscode and Mhcode default to empty and are forwarded after ModuleSlno, Filename and
    ''' ModuleType.
    ''' </summary>
    Public Function DeleteCommonAttachment(ByVal ModuleSlno As String, ByVal Filename As String, ByVal ModuleType As String, Optional ByVal Seqslno As String = "", Optional ByVal Uscode As String = "", Optional ByVal Mhcode As String = "") As Boolean
        Return New SettingsDAL().DeleteCommonAttachment(ModuleSlno, Filename, ModuleType, Seqslno, Uscode, Mhcode)
    End Function

    Public Function GetCommonAttachments(ByVal ModuleSlno As String, ByVal ModuleType As String) As DataTable
        Return New SettingsDAL().GetCommonAttachments(ModuleSlno, ModuleType)
    End Function
    Public Function GetActiveLoginUsers(ByVal UsCode As String) As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.GetActiveLoginUsers(UsCode)
    End Function

    ''' <summary>
    ''' Although named as a save, this returns the DataTable produced by the data layer rather than
    ''' a Boolean, passed back unchanged.
    ''' </summary>
    Public Function SaveChatSettings(ByVal UserCode As String, ByVal _sHotKeys As String, ByVal _sDefaultDisplay As String, ByVal type As String) As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.SaveChatSettings(UserCode, _sHotKeys, _sDefaultDisplay, type)
    End Function

    ''' <summary>
    ''' The list of ElliderChat items is forwarded as the same reference, and the String result from
    ''' the data layer is returned as-is.
    ''' </summary>
    Public Function SaveChatHistory(ByVal _ChatListreturn As List(Of ElliderChat)) As String
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.SaveChatHistory(_ChatListreturn)
    End Function

    Public Function LoadOfflineChat(ByVal suserCode As String, ByVal MhCode As String) As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.LoadOfflineChat(suserCode, MhCode)
    End Function
    ''' <summary>
    ''' LastChatId defaults to 0 and NoofChats to 100. Example: LoadChatHistory(u, m) sends (u, m,
    ''' 0, 100) to the data layer.
    ''' </summary>
    Public Function LoadChatHistory(ByVal sUserCode As String, ByVal MhCode As String, Optional ByVal LastChatId As Long = 0, Optional ByVal NoofChats As Integer = 100) As DataTable
        Dim _objSettingsDal As New SettingsDAL
        Return _objSettingsDal.LoadChatHistory(sUserCode, MhCode, LastChatId, NoofChats)
    End Function

    ''' <summary>
    ''' doCode and sMode default to empty and are forwarded after sVscslno and ptNo.
    ''' </summary>
    Public Function GetExternalReferenceDetails(ByVal sVscslno As String, ByVal ptNo As String, Optional ByVal doCode As String = "", Optional ByVal sMode As String = "") As DataTable
        Dim obj As New SettingsDAL
        Return obj.GetExternalReferenceDetails(sVscslno, ptNo, doCode, sMode)
    End Function

    ''' <summary>
    ''' Returns the data layer's String rather than a Boolean, without changing it.
    ''' </summary>
    Public Function SaveExternalReference(ByVal _ExtReferenceDto As ExtReferenceDto) As String
        Dim obj As New SettingsDAL
        Return obj.SaveExternalReference(_ExtReferenceDto)
    End Function
    Public Function GetServiceParam(ByVal MocOption As String, ByVal Type As String) As DataTable
        Dim obj As New SettingsDAL
        Return obj.GetServiceParam(MocOption, Type)
    End Function

    ''' <summary>
    ''' Checks the number first and then the message, and returns False before SendSMS if either is
    ''' Nothing or empty, so the data layer sees only DTOs with both filled. A message of only
    ''' spaces is not empty and passes. A Nothing smsDto raises NullReferenceException at the first
    ''' check. Example: a filled MobileNo with Message "" returns False at the second check.
    ''' </summary>
    Public Function SendSms(ByVal smsDto As SmsDto) As Boolean
        Dim obj As New SettingsDAL
        If (String.IsNullOrEmpty(smsDto.MobileNo)) Then
            Return False
        End If
        If (String.IsNullOrEmpty(smsDto.Message)) Then
            Return False
        End If
        ' Reached only when both checks pass, and returns the data layer's Boolean unchanged.
        Return obj.SendSMS(smsDto)
    End Function
    Public Function GetParamDetailsForPACS() As DataTable
        Dim obj As New SettingsDAL
        Return obj.GetParamDetailsForPACS()
    End Function
    Public Function GetDiabeticPassportSettings(ByVal sType As String) As DataTable
        Dim obj As New SettingsDAL
        Return obj.GetDiabeticPassportSettings(sType)
    End Function
    ''' <summary>
    ''' The passport list is forwarded as the same reference, with no checks at this layer.
    ''' </summary>
    Public Function SaveDiabeticPassportMaster(_templateDtolist As List(Of DisbeticPassport)) As Boolean
        Dim obj As New SettingsDAL
        Return obj.SaveDiabeticPassportMaster(_templateDtolist)
    End Function
    Public Function GetDiabeticPassportDoctorSettings(ByVal Docode As String) As DataTable
        Dim obj As New SettingsDAL
        Return obj.GetDiabeticPassportDoctorSettings(Docode)
    End Function
    Public Function GetSOFAScoreSettings() As DataTable
        Dim obj As New SettingsDAL
        Return obj.GetSOFAScoreSettings()
    End Function
    ''' <summary>
    ''' The detail list and DoCode are forwarded in that order; neither is checked here.
    ''' </summary>
    Public Function SaveDiabeticPassportDoctor(_templateDtolist As List(Of DisbeticPassportDetails), DoCode As String) As Boolean
        Dim obj As New SettingsDAL
        Return obj.SaveDiabeticPassportDoctor(_templateDtolist, DoCode)
    End Function
    Public Function SaveSOFAScoreSettings(_templateDtolist As List(Of SOFAScoreSettings)) As Boolean
        Dim obj As New SettingsDAL
        Return obj.SaveSOFAScoreSettings(_templateDtolist)
    End Function
    ''' <summary>
    ''' Takes an Integer key, unlike most methods here, which take string keys, and forwards it
    ''' unchanged.
    ''' </summary>
    Public Function GetSOFAScore(ByVal dpnSlno As Integer) As DataTable
        Dim obj As New SettingsDAL
        Return obj.GetSOFAScore(dpnSlno)
    End Function
End Class
