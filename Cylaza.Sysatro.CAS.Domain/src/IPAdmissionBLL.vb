' Exposes inpatient admission, discharge, death and birth entry, room booking and blocking,
' advance, discount and OP-to-IP bill transfer operations as a thin layer over IPAdmissionDAL:
' each public function forwards its arguments to a data-layer method of the same or a near name
' and returns that result unchanged. Two routes to the data layer coexist: some functions reuse
' the one IPAdmissionDAL held in the class field, created when the IPAdmissionBLL is constructed,
' while others build a fresh IPAdmissionDAL inside the call. CheckPharmacyDuePatient goes to
' RegistrationDAL instead. Only GetPatientById checks its input, and only GetDischargeDetail
' converts arguments before forwarding, so this class adds no ordering rules, transactions or
' error handling of its own. GetRoomType, GetInsurances and GetAdmissionReason are overloaded by
' parameter count, and a few functions declare no return type and so hand back Object.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

''' <summary>
''' Holds no state except the DAL field, so constructing an IPAdmissionBLL costs one IPAdmissionDAL
''' construction and nothing more; every result a caller sees is the data layer's own value or
''' exception, passed straight through.
''' </summary>
Public Class IPAdmissionBLL
    ''' <summary>
    ''' Built by the field initializer once per IPAdmissionBLL instance and shared by every function
    ''' that names _IPAdmissionDAL; functions that declare a local _DAL never touch it, so anything
    ''' the DAL keeps between calls is seen only along this shared path.
    ''' </summary>
    Dim _IPAdmissionDAL As IPAdmissionDAL = New IPAdmissionDAL
    ''' <summary>
    ''' The value comes back as a String rather than a Date, so parsing it and handling its format
    ''' is left to the caller.
    ''' </summary>
    Public Function GetIpParamDate(ByVal mhcode As String) As String
        Return _IPAdmissionDAL.GetIpParamDate(mhcode)
    End Function
    ''' <summary>
    ''' mhcode is optional and defaults to an empty string, which is forwarded as is; the shared DAL
    ''' decides what that means for the returned table.
    ''' </summary>
    Public Function IpPrinterHead(Optional ByVal mhcode As String = "") As DataTable
        Return _IPAdmissionDAL.IpPrinterHead(mhcode)
    End Function
    ''' <summary>
    ''' Keyed by ipno, unlike the neighbouring parameter lookups that take mhcode; the DataTable
    ''' from the shared DAL is returned untouched.
    ''' </summary>
    Public Function GetTaxRequiredParameter(ByVal ipno As String) As DataTable
        Return _IPAdmissionDAL.GetTaxRequiredParameter(ipno)
    End Function

    ''' <summary>
    ''' Maps to the DAL's GetDischargebilledPatients and always supplies an empty string as its
    ''' fourth argument, so callers of this function can set only the patient number, name and bill
    ''' date.
    ''' </summary>
    Public Function LoadDisBillPatients(ByVal PatientNo As String, ByVal PatientName As String, ByVal DisBilldate As Date) As DataTable
        Return _IPAdmissionDAL.GetDischargebilledPatients(PatientNo, PatientName, DisBilldate, "")
    End Function
    ''' <summary>
    ''' The Boolean is the DAL's own result; this layer neither retries nor raises when it comes
    ''' back False.
    ''' </summary>
    Public Function SendSMSWhenDisBillReady(ByVal dmcslno As String) As Boolean
        Return _IPAdmissionDAL.SendSMSWhenDisBillReady(dmcslno)
    End Function
    ''' <summary>
    ''' Counter rows for mhCode come straight from the shared DAL as a DataTable.
    ''' </summary>
    Public Function GetCounter(ByVal mhCode As String) As DataTable
        Return _IPAdmissionDAL.GetCounter(mhCode)
    End Function

#Region "Discharge"
    ''' <summary>
    ''' type, HoCode and vdate are forwarded in the same order to the DAL function of the same name.
    ''' </summary>
    Public Function GetAdmissionRequisition(ByVal type As String, ByVal HoCode As String, ByVal vdate As Date) As DataTable
        Return _IPAdmissionDAL.GetAdmissionRequisition(type, HoCode, vdate)
    End Function
    ''' <summary>
    ''' The whole list goes over in one call; List is a reference type, so the DAL works on the
    ''' caller's own List and DTO objects, and any change it makes to them is visible to the caller
    ''' afterwards.
    ''' </summary>
    Public Function UpdateAdmissionRequisition(ByVal List As List(Of Core.AdmissionRequisitionDto)) As Boolean
        Return _IPAdmissionDAL.UpdateAdmissionRequisition(List)
    End Function
    ''' <summary>
    ''' Requisitions for HoCode on vdate; pairs with GetAdmissionRequisition above, which also takes
    ''' a type.
    ''' </summary>
    Public Function GetDischargeRequisition(ByVal HoCode As String, ByVal vdate As Date) As DataTable
        Return _IPAdmissionDAL.GetDischargeRequisition(HoCode, vdate)
    End Function
    ''' <summary>
    ''' ReqDate is a Date, so callers supply a typed value rather than text, unlike
    ''' SaveDischargeEntry below.
    ''' </summary>
    Public Function GetDischargeStatus(ByVal HoCode As String, ByVal ReqDate As Date) As DataTable
        Return _IPAdmissionDAL.GetDischargeStatus(HoCode, ReqDate)
    End Function
    ''' <summary>
    ''' One IpNo in, a DataTable out, with nothing filtered or reshaped here.
    ''' </summary>
    Public Function GetDischargeDetails(ByVal IpNo As String) As DataTable
        Return _IPAdmissionDAL.GetDischargeDetails(IpNo)
    End Function
    ''' <summary>
    ''' Dischargedate is a String, not a Date, so any parsing of it happens in the DAL; the five
    ''' arguments keep their order on the way through.
    ''' </summary>
    Public Function SaveDischargeEntry(ByVal status As String, ByVal Uscode As String, ByVal ipno As String, ByVal Slno As String, ByVal Dischargedate As String) As Boolean
        Return _IPAdmissionDAL.SaveDischargeEntry(status, Uscode, ipno, Slno, Dischargedate)
    End Function
    ''' <summary>
    ''' Returns the DAL's value for IPno as a String, not a Date.
    ''' </summary>
    Public Function Getdate(ByVal IPno As String) As String
        Return _IPAdmissionDAL.Getdate(IPno)
    End Function
    ''' <summary>
    ''' Both Ipno and mhcode are needed; the serial number comes back as a String.
    ''' </summary>
    Public Function GetSLNO(ByVal Ipno As String, ByVal mhcode As String) As String
        Return _IPAdmissionDAL.GetSLNO(Ipno, mhcode)
    End Function
#End Region

    ''' <summary>
    ''' Same shape as GetSLNO but keyed by mhcode alone.
    ''' </summary>
    Public Function GetSerialNo(ByVal mhcode As String) As String
        Return _IPAdmissionDAL.GetSerialNo(mhcode)
    End Function
    ''' <summary>
    ''' The public name is spelled GetRealtion while the DAL method is GetRelation; callers must use
    ''' the spelling here.
    ''' </summary>
    Public Function GetRealtion() As DataTable
        Return _IPAdmissionDAL.GetRelation()
    End Function
    ''' <summary>
    ''' Returns a String rather than a Boolean, so callers compare against whatever marker the DAL
    ''' produces.
    ''' </summary>
    Public Function ChkDeathEntryDuplication(ByVal pno As String) As String
        Return _IPAdmissionDAL.ChkDeathEntryDuplication(pno)
    End Function

#Region "DeathEntry"
    ''' <summary>
    ''' sFrom defaults to an empty string and is forwarded with Ptn to the shared DAL.
    ''' </summary>
    Public Function Getdata(ByVal Ptn As String, Optional ByVal sFrom As String = "") As DataTable
        Return _IPAdmissionDAL.Getdata(Ptn, sFrom)
    End Function
    ''' <summary>
    ''' Reason rows for one dr_slno, returned as the DAL builds them.
    ''' </summary>
    Public Function GetDeathReason(ByVal dr_slno As String) As DataTable
        Return _IPAdmissionDAL.GetDeathReason(dr_slno)
    End Function
    ''' <summary>
    ''' IPOP is optional with an empty default; Ptn and drslno are required.
    ''' </summary>
    Public Function GetDeathDetails(ByVal Ptn As String, ByVal drslno As String, Optional ByVal IPOP As String = "") As DataTable
        Return _IPAdmissionDAL.GetDeathDetails(Ptn, drslno, IPOP)
    End Function
    ''' <summary>
    ''' Both filters are optional, so a caller can pass only icdscat and get the DAL's unfiltered
    ''' result for that category.
    ''' </summary>
    Public Function GetICDSDescription(ByVal icdscat As String, Optional ByVal icdnamfilter As String = "", Optional ByVal icdcodefilter As String = "") As DataTable
        Return _IPAdmissionDAL.GetICDSDescription(icdscat, icdnamfilter, icdcodefilter)
    End Function
    ''' <summary>
    ''' searchval goes through unchanged; any pattern matching is the DAL's concern.
    ''' </summary>
    Public Function GetICDSCategory(ByVal searchval As String) As DataTable
        Return _IPAdmissionDAL.GetICDSCategory(searchval)
    End Function
    ''' <summary>
    ''' An Integer result, so a caller can test it against zero to decide whether RegNo is already
    ''' in use.
    ''' </summary>
    Public Function GetDuplicateRegNo(ByVal RegNo As String) As Integer
        Return _IPAdmissionDAL.GetDuplicateRegNo(RegNo)
    End Function
    ''' <summary>
    ''' Saves the ICD list and the death entry in one DAL call; SaveMode selects the DAL's
    ''' behaviour, and the String it returns is passed back unchanged.
    ''' </summary>
    Public Function SaveDeathEntry(ByVal _ListDeathICDDto As List(Of DeathIcdDto), ByVal ObjDeathEntryDto As DeathEntryDto, ByVal SaveMode As String) As String
        Return _IPAdmissionDAL.SaveDeathEntry(_ListDeathICDDto, ObjDeathEntryDto, SaveMode)
    End Function
    ''' <summary>
    ''' Spelled SerachDeathEntry here but forwards to the DAL's SearchDeathEntry; both arguments are
    ''' optional and default to empty strings.
    ''' </summary>
    Public Function SerachDeathEntry(Optional ByVal CallFrom As String = "", Optional ByVal _filter As String = "") As DataTable
        Return _IPAdmissionDAL.SearchDeathEntry(CallFrom, _filter)
    End Function
    ''' <summary>
    ''' All six arguments, including the list of ICD codes, go to the DAL in the same order; the
    ''' Boolean result is the DAL's.
    ''' </summary>
    Public Function DeleteDeathEntry(ByVal IcdList As List(Of String), ByVal drslno As String, ByVal HoCode As String, ByVal ptno As String, ByVal uscode As String, ByVal slno As String) As Boolean
        Return _IPAdmissionDAL.DeleteDeathEntry(IcdList, drslno, HoCode, ptno, uscode, slno)
    End Function
#End Region
    ''' <summary>
    ''' The latest visit date for Ptno comes back as a String, so callers parse it themselves.
    ''' </summary>
    Public Function GetMaxVisitDate(ByVal Ptno As String) As String
        Return _IPAdmissionDAL.GetMaxVisitDate(Ptno)
    End Function

    ''' <summary>
    ''' From here through GetIPList, each function builds a new IPAdmissionDAL for the call instead
    ''' of using the shared field, so no data-layer object carries over from one of these calls to
    ''' the next.
    ''' </summary>
    Public Function GRWAIPparam(ByVal mhcode As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GRWAIPparam(mhcode)
    End Function
    ''' <summary>
    ''' Same per-call pattern as GRWAIPparam, again keyed only by mhcode.
    ''' </summary>
    Public Function RoomAllotSlipIPparam(ByVal mhcode As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.RoomAllotSlipIPparam(mhcode)
    End Function

    ''' <summary>
    ''' Needs both Ptno and Mhcode; the DataTable comes from a fresh DAL.
    ''' </summary>
    Public Function PatientData(ByVal Ptno As String, ByVal Mhcode As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.PatientData(Ptno, Mhcode)
    End Function
    ''' <summary>
    ''' Looks up by BdCode and returns a String; see RoomAllotRCCODE, which takes an RtCode.
    ''' </summary>
    Public Function RoomAllotRtCode(ByVal BdCode As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.RoomAllotRtCode(BdCode)

    End Function
    ''' <summary>
    ''' Keyed by BdCode like RoomAllotRtCode, but returns rows rather than a single value.
    ''' </summary>
    Public Function GetBdNo(ByVal BdCode As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetBdNo(BdCode)
    End Function

    ''' <summary>
    ''' Takes an RtCode and returns a single String from a fresh DAL.
    ''' </summary>
    Public Function RoomAllotRCCODE(ByVal RtCode As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.RoomAllotRCCODE(RtCode)
    End Function
    ''' <summary>
    ''' Four keys in, one String out; the result is not converted to a number here.
    ''' </summary>
    Public Function RoomAllotRdnAmnt(ByVal Slno As String, ByVal Ipno As String, ByVal Occup As String, ByVal Hocode As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.RoomAllotRdnAmnt(Slno, Ipno, Occup, Hocode)
    End Function
    ''' <summary>
    ''' Bed rows for bdcode, returned from a fresh DAL.
    ''' </summary>
    Public Function GetBedGender(ByVal bdcode As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetBedGender(bdcode)
    End Function
    ''' <summary>
    ''' The only input check in the class: an empty PatientId raises a plain Exception with the
    ''' message below before any DAL is created. Because VB treats Nothing as equal to an empty
    ''' string, a Nothing PatientId is rejected the same way. Any other value, even a single space,
    ''' is forwarded with the five optional strings, which all default to empty.
    ''' </summary>
    Public Function GetPatientById(ByVal PatientId As String, Optional ByVal type As String = "", Optional ByVal IPNO As String = "", Optional ByVal VRQSLNO As String = "", Optional ByVal DocCode As String = "", Optional ByVal ReqDocCode As String = "") As DataTable
        If PatientId <> "" Then
            Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
            Return _DAL.GetPatientById(PatientId, type, IPNO, VRQSLNO, DocCode, ReqDocCode)
        Else
            Throw New Exception("Patient Id cannot be blank.")
        End If
    End Function
    ''' <summary>
    ''' PatientCode and mhcode go through in order; the number comes back as a String.
    ''' </summary>
    Public Function FindInPatientNo(ByVal PatientCode As String, ByVal mhcode As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.FindInPatientNo(PatientCode, mhcode)
    End Function
    ''' <summary>
    ''' The public name keeps the spelling VaildateIpNumberDuplication, matching the DAL, and
    ''' returns a String rather than a Boolean.
    ''' </summary>
    Public Function VaildateIpNumberDuplication(ByVal Pt_No As String, ByVal MhCode As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.VaildateIpNumberDuplication(Pt_No, MhCode)
    End Function
    ''' <summary>
    ''' A String result for PatientCode, compared by callers against whatever value the DAL returns.
    ''' </summary>
    Public Function CheckBlockRoomByPatient(ByVal PatientCode As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.CheckBlockRoomByPatient(PatientCode)
    End Function
    ''' <summary>
    ''' States for one nationalitycode, as rows from a fresh DAL.
    ''' </summary>
    Public Function GetAllStateByNationality(ByVal nationalitycode As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetAllStateByNationality(nationalitycode)
    End Function
    ''' <summary>
    ''' The name keeps the DAL's spelling ForienerDetails; one ptno in, one DataTable out.
    ''' </summary>
    Public Function ForienerDetails(ByVal ptno As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.ForienerDetails(ptno)
    End Function
    ''' <summary>
    ''' Unlike its neighbours, this asks RegistrationDAL, not IPAdmissionDAL, so its result follows
    ''' that class's rules.
    ''' </summary>
    Public Function CheckPharmacyDuePatient(ByVal Pt_No As String, ByVal mhcode As String) As String
        Dim _DAL As RegistrationDAL = New RegistrationDAL()
        Return _DAL.CheckPharmacyDuePatient(Pt_No, mhcode)
    End Function
    ''' <summary>
    ''' Rows for ptno from a fresh DAL.
    ''' </summary>
    Public Function GetPatientDetails(ByVal ptno As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetPatientDetails(ptno)
    End Function
    ''' <summary>
    ''' Returns a String for Pt_No and mhcode; callers compare it against the DAL's marker values.
    ''' </summary>
    Public Function CheckIpApplicable(ByVal Pt_No As String, ByVal mhcode As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.CheckIpApplicable(Pt_No, mhcode)
    End Function
    ''' <summary>
    ''' Rows for ptno; compare CheckBlockRoomByPatient, which answers with a String instead.
    ''' </summary>
    Public Function GetBlockedBed(ByVal ptno As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetBlockedBed(ptno)
    End Function
    ''' <summary>
    ''' An Integer for one mhcode, taken as is from the DAL.
    ''' </summary>
    Public Function checkbedoccupancy(ByVal mhcode As String) As Integer
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.checkbedoccupancy(mhcode)
    End Function
    ''' <summary>
    ''' Keyed by bedcode alone, whereas GettingAssessmentBedDetails also needs mhcode.
    ''' </summary>
    Public Function GetBlockedBedDetails(ByVal bedcode As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetBlockedBedDetails(bedcode)
    End Function
    ''' <summary>
    ''' The Integer count comes from a fresh DAL, and a caller can test it before asking for
    ''' GettingAssessmentDetails.
    ''' </summary>
    Public Function CheckIsAssessment(ByVal PatientNo As String) As Integer
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.CheckIsAssessment(PatientNo)
    End Function
    ''' <summary>
    ''' Assessment rows for ptno.
    ''' </summary>
    Public Function GettingAssessmentDetails(ByVal ptno As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GettingAssessmentDetails(ptno)
    End Function
    ''' <summary>
    ''' Needs mhcode as well as bedcode, unlike GetBlockedBedDetails.
    ''' </summary>
    Public Function GettingAssessmentBedDetails(ByVal bedcode As String, ByVal mhcode As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GettingAssessmentBedDetails(bedcode, mhcode)
    End Function
    ''' <summary>
    ''' Integer result, mirroring CheckIsAssessment.
    ''' </summary>
    Public Function CheckFinalAssessment(ByVal PatientNo As String) As Integer
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.CheckFinalAssessment(PatientNo)
    End Function
    ''' <summary>
    ''' Rows for ptno, mirroring GettingAssessmentDetails.
    ''' </summary>
    Public Function GettingFinalAssessmentDetails(ByVal ptno As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GettingFinalAssessmentDetails(ptno)
    End Function
    ''' <summary>
    ''' admissionDate is a typed Date and goes through with Pt_No and mhcode in order.
    ''' </summary>
    Public Function CheckAdvanceBookingOfPatient(ByVal Pt_No As String, ByVal mhcode As String, ByVal admissionDate As Date) As Integer
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.CheckAdvanceBookingOfPatient(Pt_No, mhcode, admissionDate)
    End Function
    ''' <summary>
    ''' Returns the DAL's Integer for Pt_No and mhcode.
    ''' </summary>
    Public Function PatientPaymentStatus(ByVal Pt_No As String, ByVal mhcode As String) As Integer
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.PatientPaymentStatus(Pt_No, mhcode)
    End Function
    ''' <summary>
    ''' sSearch is optional; omitting it forwards an empty string.
    ''' </summary>
    Public Function GetAdmissionCategory(Optional ByVal sSearch As String = "") As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetAdmissionCategory(sSearch)
    End Function
    ''' <summary>
    ''' Both arguments are optional, so GettingNursingStation() with no arguments is a valid call
    ''' and sends two empty strings.
    ''' </summary>
    Public Function GettingNursingStation(Optional ByVal mhcode As String = "", Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GettingNursingStation(mhcode, sFilterConditions)
    End Function
    ''' <summary>
    ''' The widest of the three GetRoomType overloads: rccode and mhcode are required and six
    ''' strings are optional. A call such as GetRoomType(code) with one String resolves to the
    ''' single-parameter overload below, because this one needs at least two arguments;
    ''' GetRoomType() resolves to the parameterless one.
    ''' </summary>
    Public Function GetRoomType(ByVal rccode As String, ByVal mhcode As String, Optional ByVal Ptn As String = "", Optional ByVal bookedroomtype As String = "", Optional ByVal blockedstatus As String = "", Optional ByVal nscode As String = "", Optional ByVal SearchVal As String = "", Optional ByVal SharedRoomType As String = "") As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetRoomType(rccode, mhcode, Ptn, bookedroomtype, blockedstatus, nscode, SearchVal, SharedRoomType)
    End Function
    ''' <summary>
    ''' rcCode, nscode, mhcode and searchval are required; selectionstatus and roomcatcode default
    ''' to empty strings.
    ''' </summary>
    Public Function GettingBedDetails(ByVal rcCode As String, ByVal nscode As String, ByVal mhcode As String, ByVal searchval As String, Optional ByVal selectionstatus As String = "", Optional ByVal roomcatcode As String = "", Optional ByVal blockedstatus As String = "") As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GettingBedDetails(rcCode, nscode, mhcode, searchval, selectionstatus, roomcatcode)
    End Function
    ''' <summary>
    ''' Takes mhcode first and bdcode second, the reverse of GetOccupiedBedDetails below, so
    ''' argument order must be checked when switching between them.
    ''' </summary>
    Public Function GettingsingleBedDetails(ByVal mhcode As String, ByVal bdcode As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GettingsingleBedDetails(mhcode, bdcode)
    End Function
    ''' <summary>
    ''' Returns rows rather than a Boolean, so a caller decides from the table's content.
    ''' </summary>
    Public Function checkvip(ByVal ptno As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.checkvip(ptno)
    End Function
    ''' <summary>
    ''' Both mhcode and searchval are required here.
    ''' </summary>
    Public Function GetMultiDoctor(ByVal mhcode As String, ByVal searchval As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetMultiDoctor(mhcode, searchval)
    End Function
    ''' <summary>
    ''' No arguments; the table comes straight from a fresh DAL.
    ''' </summary>
    Public Function GetAdmissionType() As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetAdmissionType()
    End Function
    ''' <summary>
    ''' filter is passed as given, and any composition of it happens in the DAL.
    ''' </summary>
    Public Function GetReasonForAdmissionType(ByVal filter As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetReasonForAdmissionType(filter)
    End Function
    ''' <summary>
    ''' Parameter rows for one mhcode, as a DataTable rather than a single String like GRWAIPparam.
    ''' </summary>
    Public Function GetIPParamVariable(ByVal mhcode As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetIPParamVariable(mhcode)
    End Function
    ''' <summary>
    ''' No arguments; compare GetIPCommonProcedureforScheme, which narrows by sccode.
    ''' </summary>
    Public Function GetIPCommonProcedures() As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetIPCommonProcedures()
    End Function
    ''' <summary>
    ''' The main admission save: the header DTO and detail list are required, while _insuranceDto
    ''' and _patientDto default to Nothing and mode, page and permntipnumber to empty strings, all
    ''' forwarded in order to one DAL call whose String result is returned.
    ''' </summary>
    Public Function SaveAdmission(ByVal _ipAdmissionDTO As IpAdmissionDTO, ByVal _ListAdmission As List(Of Core.IPAdmissionDetailsDTO), Optional ByVal _insuranceDto As InsuranceDto = Nothing, Optional mode As String = "", Optional page As String = "", Optional ByVal permntipnumber As String = "", Optional ByVal _patientDto As PatientDto = Nothing) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.SaveAdmission(_ipAdmissionDTO, _ListAdmission, _insuranceDto, mode, page, permntipnumber, _patientDto)
    End Function
    ''' <summary>
    ''' Counts with admissiondate taken into account; ValidPatientCountByPatientStatus below omits
    ''' the date.
    ''' </summary>
    Public Function ValidPatientCount(ByVal Pt_No As String, ByVal mhcode As String, ByVal admissiondate As Date) As Integer
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.ValidPatientCount(Pt_No, mhcode, admissiondate)
    End Function
    ''' <summary>
    ''' Same Integer shape as ValidPatientCount, without a date.
    ''' </summary>
    Public Function ValidPatientCountByPatientStatus(ByVal Pt_No As String, ByVal mhcode As String) As Integer
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.ValidPatientCountByPatientStatus(Pt_No, mhcode)
    End Function
    ''' <summary>
    ''' Payment rows for Ptn and mhcode from a fresh DAL.
    ''' </summary>
    Public Function GetPatientPaymentDetails(ByVal Ptn As String, ByVal mhcode As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetPatientPaymentDetails(Ptn, mhcode)
    End Function
    ''' <summary>
    ''' One String for Ptcode.
    ''' </summary>
    Public Function GetPatientType(ByVal Ptcode As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetPatientType(Ptcode)
    End Function
    ''' <summary>
    ''' The name keeps the spelling CheckBilledStausOfLastAdmission; it returns rows, not a flag.
    ''' </summary>
    Public Function CheckBilledStausOfLastAdmission(ByVal Ptn As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.CheckBilledStausOfLastAdmission(Ptn)
    End Function
    ''' <summary>
    ''' A single ipno comes back as a String for ptno.
    ''' </summary>
    Public Function GetIndividualIPNo(ByVal ptno As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetIndividualIPNo(ptno)
    End Function
    ''' <summary>
    ''' Despite the name, this returns a DataTable, and ptname is forwarded alongside Pt_No.
    ''' </summary>
    Public Function GetBedBookingCount(ByVal Pt_No As String, ByVal ptname As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetBedBookingCount(Pt_No, ptname)
    End Function

    ''' <summary>
    ''' Same two keys as GetBedBookingCount but for the booked bed rows.
    ''' </summary>
    Public Function GetBookedBedDetails(ByVal Ptn As String, ByVal ptname As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetBookedBedDetails(Ptn, ptname)
    End Function
    ''' <summary>
    ''' Rows for ipno; GetAdmittedPatientDetailsforprnt below takes the same key through a separate
    ''' DAL method.
    ''' </summary>
    Public Function GetAdmittedPatientDetails(ByVal ipno As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetAdmittedPatientDetails(ipno)
    End Function

    ''' <summary>
    ''' Same key as GetAdmittedPatientDetails, forwarded to the DAL's print variant.
    ''' </summary>
    Public Function GetAdmittedPatientDetailsforprnt(ByVal ipno As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetAdmittedPatientDetailsforprnt(ipno)
    End Function
    ''' <summary>
    ''' This and the three checks below all take one ipno; this one and checkAdmissionLabbill return
    ''' Integers.
    ''' </summary>
    Public Function CheckAdmissionPharmacybill(ByVal ipno As String) As Integer
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.CheckAdmissionPharmacybill(ipno)
    End Function
    ''' <summary>
    ''' Integer result for ipno, like CheckAdmissionPharmacybill.
    ''' </summary>
    Public Function checkAdmissionLabbill(ByVal ipno As String) As Integer
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.checkAdmissionLabbill(ipno)
    End Function
    ''' <summary>
    ''' Unlike the neighbouring checks, this returns a DataTable.
    ''' </summary>
    Public Function checkAdmissionReleseType(ByVal ipno As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.checkAdmissionReleseType(ipno)
    End Function
    ''' <summary>
    ''' Integer result for ipno.
    ''' </summary>
    Public Function checkAdmissionAdvance(ByVal ipno As String) As Integer
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.checkAdmissionAdvance(ipno)
    End Function
    ''' <summary>
    ''' _delreason defaults to an empty string; the DTO and detail list are forwarded with it to one
    ''' DAL call.
    ''' </summary>
    Public Function DeletePatientAdmissionDetails(ByVal _ipadmissionDto As IpAdmissionDTO, ByVal _ListAdmission As List(Of Core.IPAdmissionDetailsDTO), Optional ByVal _delreason As String = "") As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.DeletePatientAdmissionDetails(_ipadmissionDto, _ListAdmission, _delreason)
    End Function
    ''' <summary>
    ''' Service rows for ipno.
    ''' </summary>
    Public Function GetPatServiceDetails(ByVal ipno As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetPatServiceDetails(ipno)
    End Function
    ''' <summary>
    ''' Rows for one bdcode.
    ''' </summary>
    Public Function GetCategoryByBed(ByVal bdcode As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetCategoryByBed(bdcode)
    End Function
    ''' <summary>
    ''' Takes a bed description and returns a code as a String; the match rule belongs to the DAL.
    ''' </summary>
    Public Function GetBedCode(ByVal beddesc As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetBedCode(beddesc)
    End Function
    ''' <summary>
    ''' dob goes to the DAL as a typed Date; this layer does no age arithmetic of its own.
    ''' </summary>
    Public Function GetAgeDetails(ByVal dob As Date) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetAgeDetails(dob)
    End Function
    ''' <summary>
    ''' sFilterConditions is required while pkCode, rcCode, rtCode and scCode default to empty
    ''' strings.
    ''' </summary>
    Public Function GetDatatableForPackage(ByVal sFilterConditions As String, Optional ByVal pkCode As String = "", Optional ByVal rcCode As String = "", Optional ByVal rtCode As String = "", Optional ByVal scCode As String = "") As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetDatatableForPackage(sFilterConditions, pkCode, rcCode, rtCode, scCode)
    End Function
    ''' <summary>
    ''' filter is passed through as given.
    ''' </summary>
    Public Function GetAllScheme(ByVal filter As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetAllScheme(filter)
    End Function
    ''' <summary>
    ''' Same shape as GetAllScheme: one filter String in, rows out.
    ''' </summary>
    Public Function GetID(ByVal filter As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetID(filter)
    End Function
    ''' <summary>
    ''' Integer for the pkcode and bdcode pair.
    ''' </summary>
    Public Function GetCountPackageByBedStatus(ByVal pkcode As String, ByVal bdcode As String) As Integer
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetCountPackageByBedStatus(pkcode, bdcode)
    End Function
    ''' <summary>
    ''' Rows for ptno from a fresh DAL.
    ''' </summary>
    Public Function GetIpNoForPermntIpNo(ByVal ptno As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetIpNoForPermntIpNo(ptno)
    End Function
    ''' <summary>
    ''' bedcode comes first and mhcode second, the reverse of GettingsingleBedDetails.
    ''' </summary>
    Public Function GetOccupiedBedDetails(ByVal bedcode As String, ByVal mhcode As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetOccupiedBedDetails(bedcode, mhcode)
    End Function
    ''' <summary>
    ''' The three-argument GetInsurances overload, which also takes insslno; the two-argument one
    ''' further down omits it and uses the shared DAL.
    ''' </summary>
    Public Function GetInsurances(ByVal PatientNo As String, ByVal insslno As String, ByVal ValidOnly As Boolean) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetInsurances(PatientNo, insslno, ValidOnly)
    End Function
    ''' <summary>
    ''' Rows for mhcode and pdcode.
    ''' </summary>
    Public Function GetProcedureRates(ByVal mhcode As String, ByVal pdcode As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetProcedureRates(mhcode, pdcode)
    End Function
    ''' <summary>
    ''' Four keys in, one String out, taken unchanged from the DAL.
    ''' </summary>
    Public Function checkscheme(ByVal sccode As String, ByVal pdcode As String, ByVal rccode As String, ByVal mhcode As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.checkscheme(sccode, pdcode, rccode, mhcode)
    End Function
    ''' <summary>
    ''' Shares its exact parameter list with GetSchemeDiscount, so the two calls can be swapped by
    ''' mistake without any compile error.
    ''' </summary>
    Public Function GetSchemeRate(ByVal sccode As String, ByVal billtype As String, ByVal rccode As String, ByVal pdcode As String, ByVal mhcode As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetSchemeRate(sccode, billtype, rccode, pdcode, mhcode)
    End Function
    ''' <summary>
    ''' Same five arguments in the same order as GetSchemeRate, forwarded to the discount lookup.
    ''' </summary>
    Public Function GetSchemeDiscount(ByVal sccode As String, ByVal billtype As String, ByVal rccode As String, ByVal pdcode As String, ByVal mhcode As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetSchemeDiscount(sccode, billtype, rccode, pdcode, mhcode)
    End Function
    ''' <summary>
    ''' Three keys; note pdcode comes before rccode here, as in checkscheme.
    ''' </summary>
    Public Function getProcServiceRate(ByVal pdcode As String, ByVal rccode As String, ByVal mhcode As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.getProcServiceRate(pdcode, rccode, mhcode)
    End Function
    ''' <summary>
    ''' Procedures narrowed by sccode; GetIPCommonProcedures returns the unnarrowed set.
    ''' </summary>
    Public Function GetIPCommonProcedureforScheme(ByVal sccode As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetIPCommonProcedureforScheme(sccode)
    End Function
    ''' <summary>
    ''' Emergency is optional and defaults to "N", so omitting it forwards "N" rather than an empty
    ''' string.
    ''' </summary>
    Public Function GetEncounterType(ByVal Type As String, ByVal searchval As String, Optional ByVal Emergency As String = "N") As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetEncounterType(Type, searchval, Emergency)
    End Function
    ''' <summary>
    ''' Rows for Type and EC_CODE.
    ''' </summary>
    Public Function GetEncounterStartType(ByVal Type As String, ByVal EC_CODE As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetEncounterStartType(Type, EC_CODE)
    End Function
    ''' <summary>
    ''' currdate is a typed Date; the String result is the DAL's.
    ''' </summary>
    Public Function CheckForEmergency(ByVal ptNo As String, ByVal currdate As Date) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.CheckForEmergency(ptNo, currdate)
    End Function
    ''' <summary>
    ''' All ten arguments go to the DAL in the same order, with admfrom and admto as typed Dates.
    ''' </summary>
    Public Function GetIPListSearch(ByVal ptno As String, ByVal ChkPList As String, ByVal dcname As String, ByVal cusname As String, ByVal insname As String, ByVal ptname As String, ByVal phn As String, ByVal admfrom As Date, ByVal admto As Date, ByVal mhcode As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetIPListSearch(ptno, ChkPList, dcname, cusname, insname, ptname, phn, admfrom, admto, mhcode)
    End Function
    ''' <summary>
    ''' Only Gddate is required; the five optional strings default to empty.
    ''' </summary>
    Public Function GetIPList(ByVal Gddate As Date, Optional ByVal nsCode As String = "", Optional ByVal PatientType As String = "", Optional ByVal Dishours As String = "", Optional ByVal sFilter As String = "", Optional ByVal sFrom As String = "") As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetIPList(Gddate, nsCode, PatientType, Dishours, sFilter, sFrom)
    End Function
    ''' <summary>
    ''' From here onward most functions return to the shared field, so these calls reuse the
    ''' IPAdmissionDAL made when this object was constructed.
    ''' </summary>
    Public Function GetOuCode(Optional ByVal mhcode As String = "") As String
        Return _IPAdmissionDAL.GetOuCode(mhcode)
    End Function
    ''' <summary>
    ''' IPNo is optional; ptno and mhcode are required.
    ''' </summary>
    Public Function IPStickerPrint(ByVal ptno As String, ByVal mhcode As String, Optional ByVal IPNo As String = "") As DataTable
        Return _IPAdmissionDAL.IPStickerPrint(ptno, mhcode, IPNo)
    End Function
    ''' <summary>
    ''' Same keys as IPStickerPrint but with no IPNo parameter.
    ''' </summary>
    Public Function IPAdmissionStickerPrint(ByVal ptno As String, ByVal mhcode As String) As DataTable
        Return _IPAdmissionDAL.IPAdmissionStickerPrint(ptno, mhcode)
    End Function
    ''' <summary>
    ''' All four arguments are optional, so a bare call forwards four empty strings.
    ''' </summary>
    Public Function GetNursingStations(Optional ByVal usCode As String = "", Optional ByVal oucode As String = "", Optional ByVal frompage As String = "", Optional ByVal sWord As String = "") As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetNursingStations(usCode, oucode, frompage, sWord)
    End Function
    ''' <summary>
    ''' Single-parameter GetRoomType overload, taken whenever exactly one argument is given.
    ''' </summary>
    Public Function GetRoomType(ByVal mhCOde As String) As DataTable
        Return _IPAdmissionDAL.GetRoomType(mhCOde)
    End Function
    ''' <summary>
    ''' Doctor rows for HoCode from the shared DAL.
    ''' </summary>
    Public Function GetDoctorList(ByVal HoCode As String) As DataTable
        Return _IPAdmissionDAL.GetDoctorList(HoCode)
    End Function
    ''' <summary>
    ''' Parameterless overload; GetAdmissionReason(reqNo) further down narrows by a requisition
    ''' number.
    ''' </summary>
    Public Function GetAdmissionReason() As DataTable
        Return _IPAdmissionDAL.GetAdmissionReason()
    End Function
    ''' <summary>
    ''' Integer count for patno.
    ''' </summary>
    Public Function GetPatientCount(ByVal patno As String) As Integer
        Return _IPAdmissionDAL.GetPatientCount(patno)
    End Function
    ''' <summary>
    ''' Name as a String for patno.
    ''' </summary>
    Public Function GetPatientName(ByVal patno As String) As String
        Return _IPAdmissionDAL.GetPatientName(patno)
    End Function
    ''' <summary>
    ''' BkSlNo is optional with an empty default, while Mode is required; all ten values go through
    ''' in order and the DAL's Boolean comes back.
    ''' </summary>
    Public Function SaveRoomBooking(ByVal ptno As String, ByVal patName As String, ByVal roomType As String, ByVal docCode As String, ByVal reasonCode As String, ByVal RSdate As Date, ByVal mhCode As String, ByVal bkDate As Date, ByVal Mode As String, Optional ByVal BkSlNo As String = "") As Boolean
        Return _IPAdmissionDAL.SaveRoomBooking(ptno, patName, roomType, docCode, reasonCode, RSdate, mhCode, bkDate, Mode, BkSlNo)
    End Function

    ''' <summary>
    ''' Integer for ptno on RSdate.
    ''' </summary>
    Public Function checkRoomBooking(ByVal ptno As String, ByVal RSdate As Date) As Integer
        Return _IPAdmissionDAL.checkRoomBooking(ptno, RSdate)
    End Function
    ''' <summary>
    ''' sql is passed to the DAL as given; composing and running it is the DAL's work.
    ''' </summary>
    Public Function GetRoomBookingDetails(ByVal sql As String) As DataTable
        Return _IPAdmissionDAL.GetRoomBookingDetails(sql)
    End Function

    ''' <summary>
    ''' sFilterConditions is optional; the date range is typed.
    ''' </summary>
    Public Function GetRoomBookingSearchData(ByVal MhCode As String, ByVal frmDate As Date, ByVal toDate As Date, Optional ByVal sFilterConditions As String = "") As DataTable
        Return _IPAdmissionDAL.GetRoomBookingSearchData(MhCode, frmDate, toDate, sFilterConditions)
    End Function
    ''' <summary>
    ''' Rows for one Slno.
    ''' </summary>
    Public Function GetRoomBookingData(ByVal Slno As String) As DataTable
        Return _IPAdmissionDAL.GetRoomBookingData(Slno)
    End Function
    ''' <summary>
    ''' Returns the ipno as a String for patno and mhcode.
    ''' </summary>
    Public Function getipno(ByVal patno As String, ByVal mhcode As String) As String
        Return _IPAdmissionDAL.getipno(patno, mhcode)
    End Function
    ''' <summary>
    ''' getdat and getdates both take mhcode but reach different DAL methods, so the two are not
    ''' interchangeable.
    ''' </summary>
    Public Function getdat(ByVal mhcode As String) As String
        Return _IPAdmissionDAL.getdat(mhcode)
    End Function
    ''' <summary>
    ''' Rows for one ipno.
    ''' </summary>
    Public Function getpatdetails(ByVal ipno As String) As DataTable
        Return _IPAdmissionDAL.getpatdetails(ipno)
    End Function
    ''' <summary>
    ''' String for patnum alone; getippat below also needs mhcode.
    ''' </summary>
    Public Function getpat(ByVal patnum As String) As String
        Return _IPAdmissionDAL.getpat(patnum)
    End Function
    ''' <summary>
    ''' Same as getpat plus mhcode, forwarded to its own DAL method.
    ''' </summary>
    Public Function getippat(ByVal patnum As String, ByVal mhcode As String) As String
        Return _IPAdmissionDAL.getippat(patnum, mhcode)
    End Function
    ''' <summary>
    ''' Both bounds are converted with CDate before the call, so an unparseable string raises
    ''' InvalidCastException here and the DAL is never reached; because CDate follows the current
    ''' culture, the same text can give different Dates under different cultures. Callfrom is
    ''' optional.
    ''' </summary>
    Public Function GetDischargeDetail(ByVal frmVal As String, ByVal toVal As String, ByVal mhcode As String, Optional Callfrom As String = "") As DataTable
        Return _IPAdmissionDAL.GetDischargeDetail(CDate(frmVal), CDate(toVal), mhcode, Callfrom)
    End Function
    ''' <summary>
    ''' Returns a DataTable for ipno, not a single name.
    ''' </summary>
    Public Function Getname(ByVal ipno As String) As DataTable
        Return _IPAdmissionDAL.Getname(ipno)
    End Function
    ''' <summary>
    ''' String result for ptno.
    ''' </summary>
    Public Function findValidPtno(ByVal ptno As String) As String
        Return _IPAdmissionDAL.findValidPtno(ptno)
    End Function
    ''' <summary>
    ''' String result for ptNo and Hocode.
    ''' </summary>
    Public Function findIpno(ByVal ptNo As String, ByVal Hocode As String) As String
        Return _IPAdmissionDAL.findIpno(ptNo, Hocode)
    End Function
    ''' <summary>
    ''' Rows for PtNo and Mhcode.
    ''' </summary>
    Public Function GetPatientInfo(ByVal PtNo As String, ByVal Mhcode As String) As DataTable
        Return _IPAdmissionDAL.GetPatientInfo(PtNo, Mhcode)
    End Function
    ''' <summary>
    ''' No arguments; GetBankDetails and GetBankPaymentDetails further down reach other DAL methods.
    ''' </summary>
    Public Function GetBank() As DataTable
        Return _IPAdmissionDAL.GetBank()
    End Function
    ''' <summary>
    ''' mode is optional; the advance DTO and the ApplogDto go to one DAL call together, and its
    ''' String is returned.
    ''' </summary>
    Public Function SaveAdvanceEntry(ByVal _advacnedto As IPAdvanceDTO, ByVal _ApplogDTO As ApplogDto, Optional mode As String = "") As String
        Return _IPAdmissionDAL.SaveAdvanceEntry(_advacnedto, _ApplogDTO, mode)
    End Function
    ''' <summary>
    ''' String result for IpNo and HoCode.
    ''' </summary>
    Public Function CheckDischargeStatus(ByVal IpNo As String, ByVal HoCode As String) As String
        Return _IPAdmissionDAL.CheckDischargeStatus(IpNo, HoCode)
    End Function
    ''' <summary>
    ''' The result comes from the shared IPAdmissionDAL, keyed by Finyear and HoCode.
    ''' </summary>
    Public Function GetAdvSlNo(ByVal Finyear As String, ByVal HoCode As String) As String
        Dim _DAL As OPAdvanceDAL = New OPAdvanceDAL()
        Return _IPAdmissionDAL.GetAdvSlNo(Finyear, HoCode)
    End Function
    ''' <summary>
    ''' String for one CntrCode.
    ''' </summary>
    Public Function GetAdvNo(ByVal CntrCode As String) As String
        Return _IPAdmissionDAL.GetAdvNo(CntrCode)
    End Function
    ''' <summary>
    ''' The Y variant takes a user code, serial number and date.
    ''' </summary>
    Public Function ChkcashclosedoneY(ByVal USCODE As String, ByVal ARSLNO As String, ByVal arddate As Date) As String
        Return _IPAdmissionDAL.ChkcashclosedoneY(USCODE, ARSLNO, arddate)
    End Function
    ''' <summary>
    ''' The N variant takes cncode and a serial number, without a date.
    ''' </summary>
    Public Function ChkcashclosedoneN(ByVal cncode As String, ByVal ARSLNO As String) As String
        Return _IPAdmissionDAL.ChkcashclosedoneN(cncode, ARSLNO)
    End Function
    ''' <summary>
    ''' No arguments; the value comes back as a String.
    ''' </summary>
    Public Function GetAdvDate() As String
        Return _IPAdmissionDAL.GetAdvDate()
    End Function
    ''' <summary>
    ''' _Filter is passed through as given.
    ''' </summary>
    Public Function GetAdvanceSearchData(ByVal _Filter As String) As DataTable
        Return _IPAdmissionDAL.GetAdvanceSearchData(_Filter)
    End Function
    ''' <summary>
    ''' Rows for one ArSlNo.
    ''' </summary>
    Public Function AdvanceDetails(ByVal ArSlNo As String) As DataTable
        Return _IPAdmissionDAL.AdvanceDetails(ArSlNo)
    End Function
    ''' <summary>
    ''' String result for Slno and CntrCode.
    ''' </summary>
    Public Function GetIpDayClose(ByVal Slno As String, ByVal CntrCode As String) As String
        Return _IPAdmissionDAL.GetIpDayClose(Slno, CntrCode)
    End Function
    ''' <summary>
    ''' Rows for one arSlno.
    ''' </summary>
    Public Function PrintAdvance(ByVal arSlno As String) As DataTable
        Return _IPAdmissionDAL.PrintAdvance(arSlno)
    End Function
    ''' <summary>
    ''' History rows for one IpNo.
    ''' </summary>
    Public Function GetAdvanceHistory(ByVal IpNo As String) As DataTable
        Return _IPAdmissionDAL.GetAdvanceHistory(IpNo)
    End Function

    ''' <summary>
    ''' Uses a fresh DAL; sFilterConditions is optional.
    ''' </summary>
    Public Function GetPatientListFD(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetPatientListFD(sFilterConditions)
    End Function
    ''' <summary>
    ''' Rows for one IpNo from a fresh DAL.
    ''' </summary>
    Public Function GetAdvanceAmountLimit(ByVal IpNo As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetAdvanceAmountLimit(IpNo)
    End Function
    ''' <summary>
    ''' No arguments, fresh DAL.
    ''' </summary>
    Public Function GetBankDetails() As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetBankDetails()
    End Function
    ''' <summary>
    ''' No arguments, fresh DAL.
    ''' </summary>
    Public Function GetBankPaymentDetails() As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetBankPaymentDetails()
    End Function
    ''' <summary>
    ''' The machine list; GetSwipemachinesdefault below returns one value for a given swcode.
    ''' </summary>
    Public Function GetSwipemachines() As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetSwipemachines()
    End Function
    ''' <summary>
    ''' One String for swcode.
    ''' </summary>
    Public Function GetSwipemachinesdefault(ByVal swcode As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetSwipemachinesdefault(swcode)
    End Function

    ''' <summary>
    ''' Returns a Decimal from the shared DAL, unlike the String-returning GetSwipemachinesdefault.
    ''' </summary>
    Public Function GetDefaultSwipemachine() As Decimal
        Return _IPAdmissionDAL.GetDefaultSwipemachine()
    End Function
    ''' <summary>
    ''' The list; GetPOSPaymentSystemDefault below returns one value per pgSlNo.
    ''' </summary>
    Public Function GetPOSPaymentSystem() As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetPOSPaymentSystem()
    End Function
    ''' <summary>
    ''' One String for pgSlNo.
    ''' </summary>
    Public Function GetPOSPaymentSystemDefault(ByVal pgSlNo As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetPOSPaymentSystemDefault(pgSlNo)
    End Function
    ''' <summary>
    ''' N and counter are forwarded in that order; the result is a String.
    ''' </summary>
    Public Function getreceipt(ByVal N As String, ByVal counter As String) As String
        Return _IPAdmissionDAL.getreceipt(N, counter)
    End Function
    ''' <summary>
    ''' Keyed by mhcode like getdat, but a separate DAL method.
    ''' </summary>
    Public Function getdates(ByVal mhcode As String) As String
        Return _IPAdmissionDAL.getdates(mhcode)
    End Function
    ''' <summary>
    ''' sMode is optional; billno, bmddate and Type are required.
    ''' </summary>
    Public Function getbillno(ByVal billno As String, ByVal bmddate As Date, ByVal Type As String, Optional ByVal sMode As String = "") As DataTable
        Return _IPAdmissionDAL.getbillno(billno, bmddate, Type, sMode)
    End Function
    ''' <summary>
    ''' Same three keys as getbillno, without sMode.
    ''' </summary>
    Public Function billpaid(ByVal billno As String, ByVal bmddate As Date, ByVal Type As String) As DataTable
        Return _IPAdmissionDAL.billpaid(billno, bmddate, Type)
    End Function
    ''' <summary>
    ''' No arguments; rows from the shared DAL.
    ''' </summary>
    Public Function getconauth() As DataTable
        Return _IPAdmissionDAL.getconauth()
    End Function
    ''' <summary>
    ''' No arguments; rows from the shared DAL.
    ''' </summary>
    Public Function getconcategory() As DataTable
        Return _IPAdmissionDAL.getconcategory()
    End Function
    ''' <summary>
    ''' Rows for one dmcslno.
    ''' </summary>
    Public Function getdiscount(ByVal dmcslno As String) As DataTable
        Return _IPAdmissionDAL.getdiscount(dmcslno)
    End Function
    ''' <summary>
    ''' year and mhcode go through in that order.
    ''' </summary>
    Public Function getrepslno(ByVal year As String, ByVal mhcode As String) As String
        Return _IPAdmissionDAL.getrepslno(year, mhcode)
    End Function

    ''' <summary>
    ''' SerialNo and IrNumber are ByRef and forwarded as such, so values the DAL assigns to them
    ''' reach the caller's variables once the call returns.
    ''' </summary>
    Public Function savediscount(ByVal discountdetail As DiscountVoucherDto, Optional ByRef SerialNo As String = "", Optional ByRef IrNumber As String = "", Optional ByVal sMode As String = "") As Boolean
        Return _IPAdmissionDAL.savediscount(discountdetail, SerialNo, IrNumber, sMode)
    End Function
    ''' <summary>
    ''' _sfilter is passed through as given.
    ''' </summary>
    Public Function getadvsearch(ByVal _sfilter As String) As DataTable
        Return _IPAdmissionDAL.getadvsearch(_sfilter)
    End Function
    ''' <summary>
    ''' Rows for one slno.
    ''' </summary>
    Public Function getirno(ByVal slno As String) As DataTable
        Return _IPAdmissionDAL.getirno(slno)
    End Function
    ''' <summary>
    ''' Rows for one dmslno.
    ''' </summary>
    Public Function getbillnumber(ByVal dmslno As String) As DataTable
        Return _IPAdmissionDAL.getbillnumber(dmslno)
    End Function
    ''' <summary>
    ''' String result for patno and MhCode.
    ''' </summary>
    Public Function getdueamt(ByVal patno As String, ByVal MhCode As String) As String
        Return _IPAdmissionDAL.getdueamt(patno, MhCode)
    End Function
    ''' <summary>
    ''' The ApplogDto goes with both serial numbers; the Boolean is the DAL's.
    ''' </summary>
    Public Function deletedis(ByVal applog As ApplogDto, ByVal ircslno As String, ByVal dmcslno As String) As Boolean
        Return _IPAdmissionDAL.deletedis(applog, ircslno, dmcslno)
    End Function
    ''' <summary>
    ''' No arguments; rows from the shared DAL.
    ''' </summary>
    Public Function GetSalutation() As DataTable
        Return _IPAdmissionDAL.GetSalutation()
    End Function

    ''' <summary>
    ''' This and the next three lookups take no arguments and each return a DataTable from the
    ''' shared DAL.
    ''' </summary>
    Public Function GetDeliveryForBirth() As DataTable
        Return _IPAdmissionDAL.GetDeliveryForBirth()
    End Function

    ''' <summary>
    ''' Same pattern as GetDeliveryForBirth.
    ''' </summary>
    Public Function GetDeliveryTypeForBirth() As DataTable
        Return _IPAdmissionDAL.GetDeliveryTypeForBirth()
    End Function

    ''' <summary>
    ''' Same pattern as GetDeliveryForBirth.
    ''' </summary>
    Public Function GetGravidaForBirth() As DataTable
        Return _IPAdmissionDAL.GetGravidaForBirth()
    End Function

    ''' <summary>
    ''' Same pattern as GetDeliveryForBirth.
    ''' </summary>
    Public Function GetParaForBirth() As DataTable
        Return _IPAdmissionDAL.GetParaForBirth()
    End Function

    ''' <summary>
    ''' Returns a Double rather than an Integer.
    ''' </summary>
    Public Function GetPrimaryBirthCount(ByVal ptno As String) As Double
        Return _IPAdmissionDAL.GetPrimaryBirthCount(ptno)
    End Function
    ''' <summary>
    ''' Same Double result as GetPrimaryBirthCount, additionally keyed by brSlno.
    ''' </summary>
    Public Function GetPrimaryBirthCountSearch(ByVal ptno As String, ByVal brSlno As String) As Double
        Return _IPAdmissionDAL.GetPrimaryBirthCountSearch(ptno, brSlno)
    End Function
    ''' <summary>
    ''' No arguments; rows from the shared DAL.
    ''' </summary>
    Public Function GetVitalNormValue() As DataTable
        Return _IPAdmissionDAL.GetVitalNormValue()
    End Function

    ''' <summary>
    ''' Rows for HoCode.
    ''' </summary>
    Public Function GetBabySalutation(ByVal HoCode As String) As DataTable
        Return _IPAdmissionDAL.GetBabySalutation(HoCode)
    End Function

    ''' <summary>
    ''' Uses a fresh DAL, and AdmDate is a String rather than a Date.
    ''' </summary>
    Public Function GetValidIpNo(ByVal ptno As String, ByVal AdmDate As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetValidIpNo(ptno, AdmDate)
    End Function
    ''' <summary>
    ''' Rows for ptno from the shared DAL.
    ''' </summary>
    Public Function GetPatient(ByVal ptno As String) As DataTable
        Return _IPAdmissionDAL.GetPatient(ptno)
    End Function
    ''' <summary>
    ''' Rows for ptno.
    ''' </summary>
    Public Function GetChildPatient(ByVal ptno As String) As DataTable
        Return _IPAdmissionDAL.GetChildPatient(ptno)
    End Function
    ''' <summary>
    ''' Integer for the regno and ptno pair.
    ''' </summary>
    Public Function CheckMultipleRegNo(ByVal regno As String, ByVal ptno As String) As Integer
        Return _IPAdmissionDAL.CheckMultipleRegNo(regno, ptno)
    End Function
    ''' <summary>
    ''' Rows for one ipno.
    ''' </summary>
    Public Function GetPatientDetail(ByVal ipno As String) As DataTable
        Return _IPAdmissionDAL.GetPatientDetail(ipno)
    End Function
    ''' <summary>
    ''' Rows for ptno.
    ''' </summary>
    Public Function GetPatientOPDetails(ByVal ptno As String) As DataTable
        Return _IPAdmissionDAL.GetPatientOPDetails(ptno)
    End Function
    ''' <summary>
    ''' Parameterless GetRoomType overload, chosen when no arguments are given.
    ''' </summary>
    Public Function GetRoomType() As DataTable
        Return _IPAdmissionDAL.GetRoomType()
    End Function
    ''' <summary>
    ''' Sql is forwarded with the two codes as given.
    ''' </summary>
    Public Function GetBedDetails(ByVal roomTypeCode As String, ByVal MhCode As String, ByVal Sql As String) As DataTable
        Return _IPAdmissionDAL.GetBedDetails(roomTypeCode, MhCode, Sql)
    End Function
    ''' <summary>
    ''' Still births and live births arrive as separate lists of the same DTO type, together with a
    ''' doctor list; mode is optional and all go to one DAL call.
    ''' </summary>
    Public Function SaveBirthEntry(ByVal _birthregDto As BirthRegDto, ByVal _ListStillBirthRegDto As List(Of Core.BirthRegDto), ByVal _ListLiveBirthRegDto As List(Of Core.BirthRegDto), ByVal _ListDoctor As List(Of String), Optional mode As String = "") As Boolean
        Return _IPAdmissionDAL.SaveBirthEntry(_birthregDto, _ListStillBirthRegDto, _ListLiveBirthRegDto, _ListDoctor, mode)
    End Function
    ''' <summary>
    ''' HoCode and filter, in that order.
    ''' </summary>
    Public Function SearchBirthEntry(ByVal HoCode As String, ByVal filter As String) As DataTable
        Return _IPAdmissionDAL.SearchBirthEntry(HoCode, filter)
    End Function
    ''' <summary>
    ''' No return type is declared, so this returns Object and callers must cast the result.
    ''' </summary>
    Public Function CancelBirthEntry(ByVal slNo As String)
        Return _IPAdmissionDAL.CancelBirthEntry(slNo)
    End Function
    ''' <summary>
    ''' Returns Object; both slNo and IPNO are required.
    ''' </summary>
    Public Function loadBirthPatientDetails(ByVal slNo As String, ByVal IPNO As String)
        Return _IPAdmissionDAL.loadBirthPatientDetails(slNo, IPNO)
    End Function
    ''' <summary>
    ''' Returns Object.
    ''' </summary>
    Public Function loadBirthPatientOPDetails(ByVal slNo As String)
        Return _IPAdmissionDAL.loadBirthPatientOPDetails(slNo)
    End Function
    ''' <summary>
    ''' Unlike the functions around it, this one declares DataTable.
    ''' </summary>
    Public Function loadChildDetails(ByVal slNo As String) As DataTable
        Return _IPAdmissionDAL.loadChildDetails(slNo)
    End Function
    ''' <summary>
    ''' Rows for Slno and ipno.
    ''' </summary>
    Public Function loadChildAdmDetails(ByVal Slno As String, ByVal ipno As String) As DataTable
        Return _IPAdmissionDAL.loadChildAdmDetails(Slno, ipno)
    End Function
    ''' <summary>
    ''' Returns Object.
    ''' </summary>
    Public Function loadBirthDoctor(ByVal slNo As String)
        Return _IPAdmissionDAL.loadBirthDoctor(slNo)
    End Function
    ''' <summary>
    ''' Returns Object.
    ''' </summary>
    Public Function loadStillBirth(ByVal slNo As String)
        Return _IPAdmissionDAL.loadStillBirth(slNo)
    End Function
    ''' <summary>
    ''' mhcode is optional; the String comes from the shared DAL.
    ''' </summary>
    Public Function GetIpParamoutlet(Optional ByVal mhcode As String = "") As String
        Return _IPAdmissionDAL.GetIpParamoutlet(mhcode)
    End Function
    ''' <summary>
    ''' field is optional with an empty default.
    ''' </summary>
    Public Function GetdetailsforMANDTBirthEntry(Optional ByVal field As String = "") As String
        Return _IPAdmissionDAL.GetdetailsforMANDTBirthEntry(field)
    End Function
    ''' <summary>
    ''' No arguments; rows from the shared DAL.
    ''' </summary>
    Public Function GetMandatoryDetailsBirthEntry() As DataTable
        Return _IPAdmissionDAL.GetMandatoryDetailsBirthEntry()

    End Function
    ''' <summary>
    ''' Uses a fresh DAL for ptno.
    ''' </summary>
    Public Function gatePassPatientFetch(ByVal ptno As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.gatePassPatientFetch(ptno)
    End Function
#Region "IPMain Screen"

#Region "IP Credit Block"
    ''' <summary>
    ''' Rows for ipno and HoCode.
    ''' </summary>
    Public Function IPCreditBlockPatientSearch(ByVal ipno As String, ByVal HoCode As String) As DataTable
        Return _IPAdmissionDAL.IPCreditBlockPatientSearch(ipno, HoCode)
    End Function
    ''' <summary>
    ''' Takes one IpAdmissionDTO despite the parameter's list-like name, and returns Object.
    ''' </summary>
    Public Function saveIpCreditBlock(ByVal _ListIpCreditBlock As IpAdmissionDTO)
        Return _IPAdmissionDAL.saveIpCreditBlock(_ListIpCreditBlock)
    End Function
#End Region
#Region "Ip Room Booking"

    ''' <summary>
    ''' Rows for one ipno.
    ''' </summary>
    Public Function IPBookingGetPatientDetails(ByVal ipno As String) As DataTable
        Return _IPAdmissionDAL.IPBookingGetPatientDetails(ipno)
    End Function
    ''' <summary>
    ''' Integer for ipno and Mode.
    ''' </summary>
    Public Function IPRoomBookingWaitList(ByVal ipno As String, ByVal Mode As String) As Integer
        Return _IPAdmissionDAL.IPRoomBookingWaitList(ipno, Mode)
    End Function
    ''' <summary>
    ''' String for ipno and Mode.
    ''' </summary>
    Public Function IPRoomBookingCheck(ByVal ipno As String, ByVal Mode As String) As String
        Return _IPAdmissionDAL.IPRoomBookingCheck(ipno, Mode)
    End Function
    ''' <summary>
    ''' Eleven values go through in order; IpSlNo is an Integer while the other keys are Strings or
    ''' Dates.
    ''' </summary>
    Public Function SaveIPRoomBooking(ByVal BookedDate As Date, ByVal DoCode As String, ByVal IpNo As String, ByVal IpSlNo As Integer, ByVal IpcStatus As String, ByVal usCode As String, ByVal HoCode As String, ByVal Bookingdate As Date, ByVal Rtcode As String, ByVal Occupied As String, ByVal Priority As String) As Boolean
        Return _IPAdmissionDAL.SaveIPRoomBooking(BookedDate, DoCode, IpNo, IpSlNo, IpcStatus, usCode, HoCode, Bookingdate, Rtcode, Occupied, Priority)
    End Function
    ''' <summary>
    ''' Three keys in, rows out.
    ''' </summary>
    Public Function IPBookingPatientSearch(ByVal ipno As String, ByVal slNo As String, ByVal HoCode As String) As DataTable
        Return _IPAdmissionDAL.IPBookingPatientSearch(ipno, slNo, HoCode)
    End Function
    ''' <summary>
    ''' No declared return type, so this returns Object; sFilterConditions is optional.
    ''' </summary>
    Public Function IPSearchRoomBooking(ByVal HoCode As String, ByVal frmDate As Date, ByVal toDate As Date, Optional ByVal sFilterConditions As String = "")
        Return _IPAdmissionDAL.IPSearchRoomBooking(HoCode, frmDate, toDate, sFilterConditions)
    End Function
    ''' <summary>
    ''' Returns Object; the list is handed over by reference.
    ''' </summary>
    Public Function IPRoomBookingUpdate(ByVal _ListRoomBook As List(Of RoomBlockDto))
        Return _IPAdmissionDAL.IPRoomBookingUpdate(_ListRoomBook)
    End Function
#End Region
#End Region

#Region "Room Block"
    ''' <summary>
    ''' searchval is optional.
    ''' </summary>
    Public Function RMBlockGetBedDetails(ByVal mhcode As String, Optional ByVal searchval As String = "") As DataTable
        Return _IPAdmissionDAL.RMBlockGetBedDetails(mhcode, searchval)
    End Function
    ''' <summary>
    ''' rtcode is optional; searchval comes first.
    ''' </summary>
    Public Function RMBlockGetBed(ByVal searchval As String, Optional ByVal rtcode As String = "") As DataTable
        Return _IPAdmissionDAL.RMBlockGetBed(searchval, rtcode)
    End Function
    ''' <summary>
    ''' Integer for ptno.
    ''' </summary>
    Public Function RmBlockCheckDeath(ByVal ptno As String) As Integer
        Return _IPAdmissionDAL.RmBlockCheckDeath(ptno)
    End Function
    ''' <summary>
    ''' Integer for ptno.
    ''' </summary>
    Public Function CheckRoomBlocked(ByVal ptno As String) As Integer
        Return _IPAdmissionDAL.CheckRoomBlocked(ptno)
    End Function
    ''' <summary>
    ''' Seven values forwarded in order; editRoomBlocking below adds slno at the front.
    ''' </summary>
    Public Function saveRoomBlocking(ByVal ptno As String, ByVal bdcode As String, ByVal blkdHr As String, ByVal blkDate As Date, ByVal blkPurpose As String, ByVal uscode As String, ByVal HoCode As String) As Boolean
        Return _IPAdmissionDAL.saveRoomBlocking(ptno, bdcode, blkdHr, blkDate, blkPurpose, uscode, HoCode)
    End Function
    ''' <summary>
    ''' Same arguments as saveRoomBlocking, with slno first.
    ''' </summary>
    Public Function editRoomBlocking(ByVal slno As String, ByVal ptno As String, ByVal bdcode As String, ByVal blkdHr As String, ByVal blkDate As Date, ByVal blkPurpose As String, ByVal uscode As String, ByVal HoCode As String) As Boolean
        Return _IPAdmissionDAL.editRoomBlocking(slno, ptno, bdcode, blkdHr, blkDate, blkPurpose, uscode, HoCode)
    End Function
    ''' <summary>
    ''' Rows for HoCode.
    ''' </summary>
    Public Function GetRoomBlock(ByVal HoCode As String) As DataTable
        Return _IPAdmissionDAL.GetRoomBlock(HoCode)
    End Function
    ''' <summary>
    ''' Rows for one slno.
    ''' </summary>
    Public Function GetRoomBlockSearchData(ByVal slno As String) As DataTable
        Return _IPAdmissionDAL.GetRoomBlockSearchData(slno)
    End Function
    ''' <summary>
    ''' slno, bdcode and the ApplogDto go through in that order.
    ''' </summary>
    Public Function CancelRoomBlock(ByVal slno As String, ByVal bdcode As String, ByVal _applogDto As ApplogDto) As Boolean
        Return _IPAdmissionDAL.CancelRoomBlock(slno, bdcode, _applogDto)
    End Function

#End Region
#Region "Room Shifting"
    ''' <summary>
    ''' No arguments.
    ''' </summary>
    Public Function GetRoomReleaseData() As DataTable
        Return _IPAdmissionDAL.GetRoomReleaseData()
    End Function
#End Region
#Region "Room Release"
    ''' <summary>
    ''' The list is handed over by reference, and the DAL's Boolean is returned.
    ''' </summary>
    Public Function RoomRelease(ByVal _ListRoomBlock As List(Of RoomBlockDto)) As Boolean
        Return _IPAdmissionDAL.RoomRelease(_ListRoomBlock)
    End Function
#End Region
#Region "Operation Transfer"

    ''' <summary>
    ''' Rows for one ipno.
    ''' </summary>
    Public Function GetOPTransferData(ByVal ipno As String) As DataTable
        Return _IPAdmissionDAL.GetOPTransferData(ipno)
    End Function
    ''' <summary>
    ''' ptno has no declared type, so it is an Object parameter and any value compiles here.
    ''' </summary>
    Public Function CheckBlockedPatient(ByVal ptno) As DataTable
        Return _IPAdmissionDAL.CheckBlockedPatient(ptno)
    End Function
    ''' <summary>
    ''' Rows for ptno.
    ''' </summary>
    Public Function GetPatientDataOpTransfer(ByVal ptno As String) As DataTable
        Return _IPAdmissionDAL.GetPatientDataOpTransfer(ptno)
    End Function
    ''' <summary>
    ''' String result for ptno.
    ''' </summary>
    Public Function GetVisitSlno(ByVal ptno As String) As String
        Return _IPAdmissionDAL.GetVisitSlno(ptno)
    End Function
    ''' <summary>
    ''' Rows for ptno up to admDate.
    ''' </summary>
    Public Function GetVisitNumbers(ByVal ptno As String, ByVal admDate As Date) As DataTable
        Return _IPAdmissionDAL.GetVisitNumbers(ptno, admDate)
    End Function
    ''' <summary>
    ''' Rows for ptno.
    ''' </summary>
    Public Function GetAdvanceDataOpTransfer(ByVal ptno As String) As DataTable
        Return _IPAdmissionDAL.GetAdvanceDataOpTransfer(ptno)
    End Function
    ''' <summary>
    ''' visitNumbers is a single String, so a caller with several visits combines them into the form
    ''' the DAL expects.
    ''' </summary>
    Public Function GetLabDataOpTransfer(ByVal ptno As String, ByVal ipno As String, ByVal visitNumbers As String) As DataTable
        Return _IPAdmissionDAL.GetLabDataOpTransfer(ptno, ipno, visitNumbers)
    End Function
    ''' <summary>
    ''' Detail rows for one bmSlno.
    ''' </summary>
    Public Function GetLabBillDetlOpTransfer(ByVal bmSlno As String) As DataTable
        Return _IPAdmissionDAL.GetLabBillDetlOpTransfer(bmSlno)
    End Function
    ''' <summary>
    ''' Same three keys as GetLabDataOpTransfer.
    ''' </summary>
    Public Function GetPharmacyDataOpTransfer(ByVal ptno As String, ByVal ipno As String, ByVal visitNumbers As String) As DataTable
        Return _IPAdmissionDAL.GetPharmacyDataOpTransfer(ptno, ipno, visitNumbers)
    End Function
    ''' <summary>
    ''' Detail rows for one BMC_SLNO.
    ''' </summary>
    Public Function GetPharmacyBillDetlOpTransfer(ByVal BMC_SLNO As String) As DataTable
        Return _IPAdmissionDAL.GetPharmacyBillDetlOpTransfer(BMC_SLNO)
    End Function
    ''' <summary>
    ''' This run of functions down to GetURINEMICROData all take one BmcSlNo and each return a
    ''' DataTable from its own DAL method; none combines results, so a caller wanting several of
    ''' them calls each in turn.
    ''' </summary>
    Public Function GetGTTREPORTData(ByVal BmcSlNo As String) As DataTable
        Return _IPAdmissionDAL.GetGTTREPORTData(BmcSlNo)
    End Function
    Public Function GetTESTRESULTData(ByVal BmcSlNo As String) As DataTable
        Return _IPAdmissionDAL.GetTESTRESULTData(BmcSlNo)
    End Function
    Public Function GetmicromastData(ByVal BmcSlNo As String) As DataTable
        Return _IPAdmissionDAL.GetmicromastData(BmcSlNo)
    End Function
    Public Function GetnormrepomastData(ByVal BmcSlNo As String) As DataTable
        Return _IPAdmissionDAL.GetnormrepomastData(BmcSlNo)
    End Function
    Public Function GetpackagebillingdetailsData(ByVal BmcSlNo As String) As DataTable
        Return _IPAdmissionDAL.GetpackagebillingdetailsData(BmcSlNo)
    End Function
    Public Function GetpatientgroupData(ByVal BmcSlNo As String) As DataTable
        Return _IPAdmissionDAL.GetpatientgroupData(BmcSlNo)
    End Function
    Public Function GetreportdefData(ByVal BmcSlNo As String) As DataTable
        Return _IPAdmissionDAL.GetreportdefData(BmcSlNo)
    End Function
    Public Function GetsemenanalysisData(ByVal BmcSlNo As String) As DataTable
        Return _IPAdmissionDAL.GetsemenanalysisData(BmcSlNo)
    End Function
    Public Function GetsendtestresultData(ByVal BmcSlNo As String) As DataTable
        Return _IPAdmissionDAL.GetsendtestresultData(BmcSlNo)
    End Function
    Public Function GetDCRESULTData(ByVal BmcSlNo As String) As DataTable
        Return _IPAdmissionDAL.GetDCRESULTData(BmcSlNo)
    End Function
    Public Function GetlabresultinterfaceData(ByVal BmcSlNo As String) As DataTable
        Return _IPAdmissionDAL.GetlabresultinterfaceData(BmcSlNo)
    End Function
    Public Function GetsamplecollectionData(ByVal BmcSlNo As String) As DataTable
        Return _IPAdmissionDAL.GetsamplecollectionData(BmcSlNo)
    End Function
    Public Function GetSAMPLECOLLECTIONLOGData(ByVal BmcSlNo As String) As DataTable
        Return _IPAdmissionDAL.GetSAMPLECOLLECTIONLOGData(BmcSlNo)
    End Function
    Public Function GetSCANRESULTData(ByVal BmcSlNo As String) As DataTable
        Return _IPAdmissionDAL.GetSCANRESULTData(BmcSlNo)
    End Function
    Public Function GetSTOOLRData(ByVal BmcSlNo As String) As DataTable
        Return _IPAdmissionDAL.GetSTOOLRData(BmcSlNo)
    End Function
    Public Function GetURINEMICROData(ByVal BmcSlNo As String) As DataTable
        Return _IPAdmissionDAL.GetURINEMICROData(BmcSlNo)
    End Function
    ''' <summary>
    ''' Four lists and ipNo are required; _TaxRqd defaults to "N" and visitSlno to empty, and
    ''' everything is saved through one DAL call whose Boolean is returned.
    ''' </summary>
    Public Function SaveOpBillTransfer(ByVal billMastList As List(Of billMastDto), ByVal PhBillMastList As List(Of OPBillTransferDto), ByVal IpAdvanceList As List(Of IPAdvanceDTO), ByVal ReceiptmastDtoList As List(Of ReceiptDTO), ByVal ipNo As String, Optional ByVal _TaxRqd As String = "N", Optional ByVal visitSlno As String = "") As Boolean
        Return _IPAdmissionDAL.SaveOpBillTransfer(billMastList, PhBillMastList, IpAdvanceList, ReceiptmastDtoList, ipNo, _TaxRqd, visitSlno)
    End Function
#End Region
    ''' <summary>
    ''' ptNo sits between the two dates in the argument list, an order easy to misplace.
    ''' </summary>
    Public Function AdmissionSummary(ByVal frmVal As Date, ByVal ptNo As String, ByVal toVal As Date) As DataTable
        Return _IPAdmissionDAL.AdmissionSummary(frmVal, ptNo, toVal)
    End Function
    ''' <summary>
    ''' Rows for one dmcslno.
    ''' </summary>
    Public Function ipreceiptcollection(ByVal dmcslno As String) As DataTable
        Return _IPAdmissionDAL.ipreceiptcollection(dmcslno)
    End Function
    ''' <summary>
    ''' String result for patno.
    ''' </summary>
    Public Function getdmcslno(ByVal patno As String) As String
        Return _IPAdmissionDAL.getdmcslno(patno)
    End Function
#Region "IP Billing Pending Report"
    ''' <summary>
    ''' Same argument order as AdmissionSummary: from, patient, to.
    ''' </summary>
    Public Function pendingbills(ByVal frmVal As Date, ByVal patNo As String, ByVal toVal As Date) As DataTable
        Return _IPAdmissionDAL.pendingbills(frmVal, patNo, toVal)
    End Function
#End Region
#Region "Admission transfer doctor multi"

    ''' <summary>
    ''' Rows for one Ipno.
    ''' </summary>
    Public Function ipCanteenBillDetails(ByVal Ipno As String) As DataTable
        Return _IPAdmissionDAL.ipCanteenBillDetails(Ipno)
    End Function

    ''' <summary>
    ''' Five strings in order; returns Object.
    ''' </summary>
    Public Function SaveTransferDoctorSingle(ByVal sCurDoCode As String, ByVal sNewDoCode As String, ByVal sIpNo As String, ByVal sHoCode As String, ByVal sUsCode As String)
        Return _IPAdmissionDAL.SaveTransferDoctorSingle(sCurDoCode, sNewDoCode, sIpNo, sHoCode, sUsCode)
    End Function
#End Region

    ''' <summary>
    ''' Rows for one sCrCode.
    ''' </summary>
    Public Function GetCurrencyDetails(ByVal sCrCode As String) As DataTable
        Return _IPAdmissionDAL.GetCurrencyDetails(sCrCode)
    End Function
    ''' <summary>
    ''' String for sHoCode.
    ''' </summary>
    Public Function GetCurrencyConversionDetails(ByVal sHoCode As String) As String
        Return _IPAdmissionDAL.GetCurrencyConversionDetails(sHoCode)
    End Function
    ''' <summary>
    ''' Same key as GetCurrencyDetails but a separate DAL method.
    ''' </summary>
    Public Function GetExchangeRate(ByVal sCrCode As String) As DataTable
        Return _IPAdmissionDAL.GetExchangeRate(sCrCode)
    End Function
    ''' <summary>
    ''' Returns a Decimal for sHoCode.
    ''' </summary>
    Public Function GetPanLimit(ByVal sHoCode As String) As Decimal
        Return _IPAdmissionDAL.GetPanLimit(sHoCode)
    End Function

    ''' <summary>
    ''' Both arguments are optional.
    ''' </summary>
    Public Function GetCustomermulti(Optional ByVal sFilterConditions As String = "", Optional ByVal mhcode As String = "") As DataTable
        Return _IPAdmissionDAL.GetCustomermulti(sFilterConditions, mhcode)
    End Function
    ''' <summary>
    ''' vsddate first, then ptno and mhcode.
    ''' </summary>
    Public Function GetInsuranceSelection(ByVal vsddate As Date, ByVal ptno As String, ByVal mhcode As String) As DataTable
        Return _IPAdmissionDAL.GetInsuranceSelection(vsddate, ptno, mhcode)
    End Function
    ''' <summary>
    ''' Overload keyed by reqNo; the parameterless one appears earlier.
    ''' </summary>
    Public Function GetAdmissionReason(ByVal reqNo As String) As DataTable
        Return _IPAdmissionDAL.GetAdmissionReason(reqNo)
    End Function
    ''' <summary>
    ''' Two-argument overload on the shared DAL, without insslno.
    ''' </summary>
    Public Function GetInsurances(ByVal PatientNo As String, ByVal ValidOnly As Boolean) As DataTable
        Return _IPAdmissionDAL.GetInsurances(PatientNo, ValidOnly)
    End Function
    ''' <summary>
    ''' Same keys as the two-argument GetInsurances plus Ins_slno.
    ''' </summary>
    Public Function GetInsurancesDetails(ByVal PatientNo As String, ByVal ValidOnly As Boolean, ByVal Ins_slno As String) As DataTable
        Return _IPAdmissionDAL.GetInsurancesDetails(PatientNo, ValidOnly, Ins_slno)
    End Function
    ''' <summary>
    ''' String for one arslno.
    ''' </summary>
    Public Function CheckAdvanceRefund(ByVal arslno As String) As String
        Return _IPAdmissionDAL.CheckAdvanceRefund(arslno)
    End Function
    ''' <summary>
    ''' No arguments; String result.
    ''' </summary>
    Public Function CheckCreditcardExpdt() As String
        Return _IPAdmissionDAL.CheckCreditcardExpdt()
    End Function

    ''' <summary>
    ''' Same three keys as the lab and pharmacy transfer fetches.
    ''' </summary>
    Public Function GetConsultationDataOpTransfer(ByVal ptno As String, ByVal ipno As String, ByVal visitNumbers As String) As DataTable
        Return _IPAdmissionDAL.GetConsultationDataOpTransfer(ptno, ipno, visitNumbers)
    End Function
    ''' <summary>
    ''' Rows for one rpcSlno.
    ''' </summary>
    Public Function GetConsultationDetlOpTransfer(ByVal rpcSlno As String) As DataTable
        Return _IPAdmissionDAL.GetConsultationDetlOpTransfer(rpcSlno)
    End Function
    ''' <summary>
    ''' Rows for one vscSlno.
    ''' </summary>
    Public Function GetInsuranceDetailsForVisit(ByVal vscSlno As String) As DataTable
        Return _IPAdmissionDAL.GetInsuranceDetailsForVisit(vscSlno)
    End Function
    ''' <summary>
    ''' Uses a fresh DAL for _Pt_No.
    ''' </summary>
    Public Function CheckAdmission(ByVal _Pt_No As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.CheckAdmission(_Pt_No)
    End Function
    ''' <summary>
    ''' Boolean for the patient, date and doctor code.
    ''' </summary>
    Public Function CheckVisit(ByVal PatientNo As String, ByVal VisitDate As Date, ByVal DoCode As String) As Boolean
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.CheckVisit(PatientNo, VisitDate, DoCode)
    End Function
    ''' <summary>
    ''' Rows for one IpNo.
    ''' </summary>
    Public Function GetPatientDetlBarcode(ByVal IpNo As String) As DataTable
        Return _IPAdmissionDAL.GetPatientDetlBarcode(IpNo)
    End Function
    ''' <summary>
    ''' dCash and prvCash are Decimals; sMode, ipNo and mhCode go through as Strings in the order
    ''' shown.
    ''' </summary>
    Public Function CheckCashLimit(ByVal dCash As Decimal, ByVal sMode As String, ByVal ipNo As String, ByVal mhCode As String, ByVal prvCash As Decimal) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.CheckCashLimit(dCash, sMode, ipNo, mhCode, prvCash)
    End Function
    ''' <summary>
    ''' Uses a fresh DAL; the name keeps no typed parameters, so ptNo and mhCode are Strings by
    ''' default.
    ''' </summary>
    Public Function GetDischargedIpNumber(ptNo As String, mhCode As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetDischargedIpNumber(ptNo, mhCode)
    End Function
    ''' <summary>
    ''' The DTO goes through to a fresh DAL, and the Boolean comes back.
    ''' </summary>
    Public Function SaveReApprovalRequest(ByVal _ReIPApprovaldto As ReIPApprovalDTO) As Boolean
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.SaveReApprovalRequest(_ReIPApprovaldto)
    End Function
    ''' <summary>
    ''' All arguments are optional; an omitted date becomes Date's default value (MinValue), which
    ''' is what the DAL receives.
    ''' </summary>
    Public Function GetReapprovalDetails(Optional ByVal PatientNo As String = "", Optional ByVal IPNo As String = "", Optional ByVal status As String = "", Optional ByVal FromDate As Date = Nothing, Optional ByVal Todate As Date = Nothing) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetReapprovalDetails(PatientNo, IPNo, status, FromDate, Todate)
    End Function
    ''' <summary>
    ''' RI_SLNO is an Integer; IPNo is optional.
    ''' </summary>
    Public Function SaveReAdmissionApproval(ByVal RI_SLNO As Integer, ByVal Reason As String, ByVal Status As String, Optional ByVal IPNo As String = "") As Boolean
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.SaveReAdmissionApproval(RI_SLNO, Reason, Status, IPNo)
    End Function
    ''' <summary>
    ''' ReqSlno and the DTO go to a fresh DAL; a String comes back.
    ''' </summary>
    Public Function SavePaymentRequest(ByVal _Payreq As PaymentRequestDto, ByVal ReqSlno As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.SavePaymentRequest(_Payreq, ReqSlno)
    End Function
    ''' <summary>
    ''' nBkSlno is a Long and defaults to 0 when omitted.
    ''' </summary>
    Public Function LoadPaymentRequest(ByVal ReqSlno As String, ByVal _sptno As String, ByVal dFromdate As Date, ByVal dTodate As Date, Optional ByVal nBkSlno As Long = 0) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.LoadPaymentRequest(ReqSlno, _sptno, dFromdate, dTodate, nBkSlno)
    End Function
    ''' <summary>
    ''' ReqSlno and sReason in that order.
    ''' </summary>
    Public Function CancelPaymentRequest(ByVal ReqSlno As String, ByVal sReason As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.CancelPaymentRequest(ReqSlno, sReason)
    End Function
    ''' <summary>
    ''' String for one ReqSlno.
    ''' </summary>
    Public Function PaymentRequestmailSend(ByVal ReqSlno As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.PaymentRequestmailSend(ReqSlno)
    End Function
    ''' <summary>
    ''' String for one ircSlno.
    ''' </summary>
    Public Function CheckPostingOfIP(ByVal ircSlno As String) As String
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.CheckPostingOfIP(ircSlno)
    End Function
    ''' <summary>
    ''' ipNo and sFrom are optional; the Integer is the DAL's.
    ''' </summary>
    Public Function GetPendingRequestCount(ByVal ptNo As String, Optional ByVal ipNo As String = "", Optional sFrom As String = "") As Integer
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetPendingRequestCount(ptNo, ipNo, sFrom)
    End Function

    ''' <summary>
    ''' Rows for one screen.
    ''' </summary>
    Public Function GetMandatoryFieldList(ByVal screen As String) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetMandatoryFieldList(screen)
    End Function
    ''' <summary>
    ''' Date range in, rows out.
    ''' </summary>
    Public Function GetOPCreditBillTransfer(ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetOPCreditBillTransfer(FromDate, ToDate)
    End Function
    ''' <summary>
    ''' ptNo first, then the date range.
    ''' </summary>
    Public Function GetDoctorVisitDetails(ByVal ptNo As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim _DAL As IPAdmissionDAL = New IPAdmissionDAL()
        Return _DAL.GetDoctorVisitDetails(ptNo, FromDate, ToDate)
    End Function
End Class
