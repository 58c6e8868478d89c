' Gathers housekeeping operations behind one class: locations, cleaning requests, beds, nursing
' stations, buildings, floors, duty plans, duty transfers and exchanges, shifts, parameters and
' user settings. Every method builds a new data-access object, passes its arguments on unchanged
' and returns that object's result. Because of this, no state is shared between calls and no call
' order is required. All methods use HouseKeepingDAL except GetHospitals, which uses TheaterDAL.
' Filter and condition strings default to empty and go straight to the DAL, which decides how they
' are applied.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class HouseKeepingBLL

    ''' <summary>
    ''' Mode is optional and is forwarded as given together with the DTO. The returned string comes
    ''' straight from HouseKeepingDAL.SaveEditLocation.
    ''' </summary>
    Public Function SaveEditLocation(ByVal _LocDto As HK_LocationMasterDto, Optional ByVal Mode As Char = "") As String
        Dim _housekeepDal As New HouseKeepingDAL
        Return _housekeepDal.SaveEditLocation(_LocDto, Mode)
    End Function

    ''' <summary>
    ''' Both filter arguments default to empty strings and are passed as two separate values, so
    ''' callers can supply either one without the other.
    ''' </summary>
    Public Function RetriveHKLocation(Optional ByVal _FltrCondition As String = "", Optional ByVal _Condition As String = "") As DataTable
        Dim _housekeepDal As New HouseKeepingDAL
        Return _housekeepDal.RetriveHKLocation(_FltrCondition, _Condition)
    End Function

    Public Function RetriveCleaningRequest(Optional ByVal _filter As String = "") As DataTable
        Dim _housekeepDal As New HouseKeepingDAL
        Return _housekeepDal.RetriveCleaningRequest(_filter)
    End Function

    ''' <summary>
    ''' Returns the DAL's Boolean as is. No checks on the request DTO happen at this layer.
    ''' </summary>
    Public Function updateCompleteClRequest(ByVal _cleaningReqDTO As CleaningRequestDto) As Boolean
        Dim _housekeepingDal As New HouseKeepingDAL
        Return _housekeepingDal.updateCompleteClRequest(_cleaningReqDTO)
    End Function

    ''' <summary>
    ''' All three lookup arguments are optional and keep their positions when forwarded: bed number,
    ''' then nursing station code, then a free filter.
    ''' </summary>
    Public Function GetBedDet(Optional ByVal BdNo As String = "", Optional ByVal sNsCode As String = "", Optional ByVal _filetr As String = "") As DataTable
        Dim _housekeepingDal As New HouseKeepingDAL
        Return _housekeepingDal.GetBedDet(BdNo, sNsCode, _filetr)
    End Function

    Public Function InsertNewRequest(ByVal CleaningRequestDto As CleaningRequestDto) As Boolean
        Dim _housekeepingDal As New HouseKeepingDAL
        Return _housekeepingDal.InsertNewRequest(CleaningRequestDto)
    End Function

    ''' <summary>
    ''' Takes the same CleaningRequestDto type as InsertNewRequest but returns a string from the
    ''' DAL. Neither method calls the other, so any ordering between them is left to the caller.
    ''' </summary>
    Public Function SearchPreviousRequest(ByVal CleaningRequestDto As CleaningRequestDto) As String
        Dim _housekeepingDal As New HouseKeepingDAL
        Return _housekeepingDal.SearchPreviousRequest(CleaningRequestDto)
    End Function

    Public Function GetNursingStation(Optional ByVal _FILTER As String = "") As DataTable
        Dim _housekeepingDal As New HouseKeepingDAL
        Return _housekeepingDal.GetNursingStation(_FILTER)
    End Function

    ''' <summary>
    ''' Same single-filter signature as GetNursingStation, but it forwards to a separate DAL method.
    ''' GetNursingStationHK below also routes here.
    ''' </summary>
    Public Function GetNursingStationOnBed(Optional ByVal _FILTER As String = "") As DataTable
        Dim _housekeepingDal As New HouseKeepingDAL
        Return _housekeepingDal.GetNursingStationOnBed(_FILTER)
    End Function

    Public Function GetBuilding(Optional ByVal _FltrCondition As String = "") As DataTable
        Dim _housekeepingDal As New HouseKeepingDAL
        Return _housekeepingDal.GetBuilding(_FltrCondition)
    End Function

    Public Function GetFloor(Optional ByVal _FltrCondition As String = "") As DataTable
        Dim _housekeepingDal As New HouseKeepingDAL
        Return _housekeepingDal.GetFloor(_FltrCondition)
    End Function

    Public Function insertNsMapping(ByVal hkDTO As HouseKeepingDto) As Boolean
        Dim _housekeepDAL As New HouseKeepingDAL
        Return _housekeepDAL.insertNsMapping(hkDTO)
    End Function

    Public Function GetLocationMapping(Optional ByVal LocCode As String = "") As DataTable
        Dim _housekeepingDal As New HouseKeepingDAL
        Return _housekeepingDal.GetLocationMapping(LocCode)
    End Function

    ''' <summary>
    ''' Like GetFloor, this takes one filter string, but it forwards to a different DAL method,
    ''' GetFloorBsdBld.
    ''' </summary>
    Public Function GetFloorBsdBld(Optional ByVal _FltrCondition As String = "") As DataTable
        Dim _housekeepDal As New HouseKeepingDAL
        Return _housekeepDal.GetFloorBsdBld(_FltrCondition)
    End Function

    ''' <summary>
    ''' ModuleCode is the one required argument. The two filters default to empty and are forwarded
    ''' after it in the same order.
    ''' </summary>
    Public Function GetEmployee(ByVal ModuleCode As String, Optional ByVal _HKFltrCondition As String = "", Optional ByVal ComnFilter As String = "") As DataTable
        Dim _housekeepDal As New HouseKeepingDAL
        Return _housekeepDal.GetEmployee(ModuleCode, _HKFltrCondition, ComnFilter)
    End Function

    Public Function GetHkShift(Optional ByVal _FILTER As String = "") As DataTable
        Dim _housekeepingDal As New HouseKeepingDAL
        Return _housekeepingDal.GetHkShift(_FILTER)
    End Function

    Public Function GetHkroomsBasedOnFloor(Optional ByVal _FILTER As String = "") As DataTable
        Dim _housekeepingDal As New HouseKeepingDAL
        Return _housekeepingDal.GetHkroomsBasedOnFloor(_FILTER)
    End Function

    Public Function RetriveBuildingFloor(Optional ByVal _FILTER As String = "") As DataTable
        Dim _housekeepingDal As New HouseKeepingDAL
        Return _housekeepingDal.RetriveBuildingFloor(_FILTER)
    End Function

    ''' <summary>
    ''' Mode defaults to "N" when omitted. Any other value is passed through unchanged for the DAL
    ''' to interpret.
    ''' </summary>
    Public Function SaveDutyPlan(ByVal _DPDto As HK_DutyPlanDto, Optional ByVal Mode As String = "N") As Boolean
        Dim _housekeepDal As New HouseKeepingDAL
        Return _housekeepDal.SaveDutyPlan(_DPDto, Mode)
    End Function

    ''' <summary>
    ''' Takes two independent filters, one for the list and one for the detail part, and forwards
    ''' them in that order. Either can be left empty.
    ''' </summary>
    Public Function GetDutyPlanList(Optional ByVal _Filter As String = "", Optional ByVal _filterDetail As String = "") As DataTable
        Dim _DutyPlanDal As New HouseKeepingDAL
        Return _DutyPlanDal.GetDutyPlanList(_Filter, _filterDetail)
    End Function

    Public Function GetEmployePlanDetail(Optional ByVal _Filter As String = "") As DataTable
        Dim _DutyPlanDal As New HouseKeepingDAL
        Return _DutyPlanDal.GetEmployePlanDetail(_Filter)
    End Function

    ''' <summary>
    ''' Here status has no default, unlike the Mode arguments of the location and duty plan saves,
    ''' so callers must always pass it. saveEditBuilding below follows the same rule.
    ''' </summary>
    Public Function saveEditFloor(ByVal florDto As FlorrMasterDto, ByVal status As String) As Boolean
        Dim _FlMasterDal As New HouseKeepingDAL
        Return _FlMasterDal.saveEditFloor(florDto, status)
    End Function

    Public Function saveEditBuilding(ByVal BuildDto As BuildingMasterDto, ByVal status As String) As Boolean
        Dim _FlMasterDal As New HouseKeepingDAL
        Return _FlMasterDal.saveEditBuilding(BuildDto, status)
    End Function

    ''' <summary>
    ''' Loads one duty plan into an HK_DutyPlanDto by its serial. CancelDutyPlan below takes the
    ''' same Int64 serial, declared there as Long.
    ''' </summary>
    Public Function GetDutyPlan(ByVal DPSerialNo As Int64) As HK_DutyPlanDto
        Dim _DutyPlanDal As New HouseKeepingDAL
        Return _DutyPlanDal.GetDutyPlan(DPSerialNo)
    End Function

    Public Function CancelDutyPlan(ByVal nDPSerial As Long) As Boolean
        Dim _DutyPlanDal As New HouseKeepingDAL
        Return _DutyPlanDal.CancelDutyPlan(nDPSerial)
    End Function

    Public Function GetEmployeBasedLocPlanDetail(p1 As String) As DataTable
        Dim _DutyPlanDal As New HouseKeepingDAL
        Return _DutyPlanDal.GetEmployeBasedLocPlanDetail(p1)
    End Function

    Public Function RetriveEmployeExistsDate(Optional ByVal _Filter As String = "") As DataTable
        Dim _EmpExistDateDAL As New HouseKeepingDAL
        Return _EmpExistDateDAL.RetriveEmployeExistsDate(_Filter)
    End Function

    Public Function GetBedClStatus(Optional ByVal _Filter As String = "") As DataTable
        Dim _CLRequestDAL As New HouseKeepingDAL
        Return _CLRequestDAL.GetBedClStatus(_Filter)
    End Function

    Public Function RetriveEmployePayroll(Optional ByVal _Filter As String = "") As DataTable
        Dim _EmpExistDateDAL As New HouseKeepingDAL
        Return _EmpExistDateDAL.RetriveEmployePayroll(_Filter)
    End Function

    ''' <summary>
    ''' Withleave defaults to the character Y. The filter and the flag are forwarded in that order.
    ''' </summary>
    Public Function GetDateEmpDistinctDtailTbl(Optional ByVal _filter As String = "", Optional ByVal Withleave As Char = "Y"c) As DataTable
        Dim _DutyPlanDal As New HouseKeepingDAL
        Return _DutyPlanDal.GetDateEmpDistinctDtailTbl(_filter, Withleave)
    End Function
    Public Function GetDetailList(Optional ByVal _filter As String = "") As DataTable
        Dim _TransEmpDAL As New HouseKeepingDAL
        Return _TransEmpDAL.GetDetailList(_filter)
    End Function

    ''' <summary>
    ''' Every argument is optional. An omitted _TRANSFERDATE becomes Nothing, which for a VB Date is
    ''' Date.MinValue, and that value reaches the DAL as is. Arguments are forwarded in declared
    ''' order, with the duty plan serial passed as a string rather than a number.
    ''' </summary>
    Public Function TransferDuty(Optional ByVal _FROMEMP As String = "", _
                                 Optional ByVal _TRANSFERDATE As Date = Nothing, _
                                 Optional ByVal _TRNSFERSHIFT As String = "", _
                                 Optional ByVal _TOEMP As String = "", _
                                 Optional ByVal _DPSLNO As String = "", _
                                 Optional ByVal DuType As String = "", _
                                 Optional ByVal Remarks As String = "") As String

        Dim _TransEmpDAL As New HouseKeepingDAL
        Return _TransEmpDAL.TransferDuty(_FROMEMP, _TRANSFERDATE, _TRNSFERSHIFT, _TOEMP, _DPSLNO, DuType, Remarks)
    End Function

    ''' <summary>
    ''' Unlike TransferDuty, all ten arguments here are required. The first five follow
    ''' TransferDuty's order; they are followed by the target shift and target date of the exchange,
    ''' the duty type, and two separate remarks values.
    ''' </summary>
    Public Function ExchangeDuty(ByVal _FROMEMP As String, _
                                 ByVal _TRANSFERDATE As Date, _
                                 ByVal _TRNSFERSHIFT As String, _
                                 ByVal _TOEMP As String, _
                                 ByVal _DPSLNO As String, _
                                 ByVal _EXTOSHIFT As String, _
                                 ByVal _EXTODATE As Date, _
                                 ByVal DuType As String, _
                                 ByVal Remarks1 As String, _
                                 ByVal Remarks2 As String) As String

        Dim _TransEmpDAL As New HouseKeepingDAL
        Return _TransEmpDAL.ExchangeDuty(_FROMEMP, _TRANSFERDATE, _TRNSFERSHIFT, _TOEMP, _DPSLNO, _EXTOSHIFT, _EXTODATE, DuType, Remarks1, Remarks2)
    End Function

    ''' <summary>
    ''' Returns the DAL's string for the given shift description. An omitted description is sent as
    ''' an empty string rather than Nothing.
    ''' </summary>
    Public Function GETShiftCode(Optional ByVal ShiftDesc As String = "") As String
        Dim _HKMasterDAL As New HouseKeepingDAL
        Return _HKMasterDAL.GETShiftCode(ShiftDesc)
    End Function

    Public Function GetDepartment(Optional ByVal sfilter As String = "") As DataTable
        Dim _TransEmpDAL As New HouseKeepingDAL
        Return _TransEmpDAL.GetDepartment(sfilter)
    End Function

    Public Function GetScheduleBasedEmp(ByVal _dpslno As String) As DataTable
        Dim _DutyPlanDal As New HouseKeepingDAL
        Return _DutyPlanDal.GetScheduleBasedEmp(_dpslno)
    End Function

    Public Function GetEmpShiftWoff(Optional ByVal _filter As String = "") As DataTable
        Dim _DutyPlanDal As New HouseKeepingDAL
        Return _DutyPlanDal.GetEmpShiftWoff(_filter)
    End Function

    Public Function GetHKoutlets(Optional ByVal _filter As String = "", Optional ByVal MHCode As String = "") As DataTable
        Dim _DutyPlanDal As New HouseKeepingDAL
        Return _DutyPlanDal.GetHKoutlets(_filter, MHCode)
    End Function

    ''' <summary>
    ''' Declared without an access modifier, which in a VB class makes it Public. The DTO and MHCode
    ''' go to the DAL together, and GetParamInfo reads back using the same MHCode argument.
    ''' </summary>
    Function SaveParameter(ByVal _hklocationdto As HK_ParamterDto, Optional ByVal MHCode As String = "") As Boolean
        Dim _HKMasterDAL As New HouseKeepingDAL
        Return _HKMasterDAL.SaveParameter(_hklocationdto, MHCode)
    End Function

    Public Function GetParamInfo(Optional ByVal MHCode As String = "") As DataTable
        Dim _HKMasterDAL As New HouseKeepingDAL
        Return _HKMasterDAL.GetParamInfo(MHCode)
    End Function

    ''' <summary>
    ''' The only method that uses TheaterDAL instead of HouseKeepingDAL. It takes no filter.
    ''' </summary>
    Public Function GetHospitals() As DataTable
        Dim _HKMasterDAL As New TheaterDAL
        Return _HKMasterDAL.GetHospitals()
    End Function

    ''' <summary>
    ''' All six arguments are required and forwarded in the same order. The schedule date is typed
    ''' as Date, while the duty plan serial, shift, employee and leave values stay strings.
    ''' </summary>
    Public Function SaveLeaveMarkingForEmployee(DpSlno As String, ShCode As String, EmpCode As String, LeaveType As String, LeaveRemark As String, SheduleDate As Date) As Boolean
        Dim _housekeepDal As New HouseKeepingDAL
        Return _housekeepDal.SaveLeaveMarkingForEmployee(DpSlno, ShCode, EmpCode, LeaveType, LeaveRemark, SheduleDate)
    End Function

    Public Function Getlocation() As DataTable
        Dim _CommanDAL As New HouseKeepingDAL
        Return _CommanDAL.Getlocation()
    End Function

    Public Function GetBeds() As DataTable
        Dim _HKMasterDAL As New HouseKeepingDAL
        Return _HKMasterDAL.GetBeds()
    End Function
    ''' <summary>
    ''' Writes a HouseKeepingDto through the DAL. GetUserGroupSettings below reads settings back by
    ''' passing a user group string.
    ''' </summary>
    Public Function SaveUserSettings(ByVal UserSettings As HouseKeepingDto) As Boolean
        Dim _BedMgtDAL As New HouseKeepingDAL
        Return _BedMgtDAL.SaveUserSettings(UserSettings)
    End Function
    Public Function GetUserGroupSettings(ByVal UserGrp As String) As DataTable
        Dim _BedMgtDAL As New HouseKeepingDAL
        Return _BedMgtDAL.GetUserGroupSettings(UserGrp)
    End Function
    ''' <summary>
    ''' Forwards only _filter to HouseKeepingDAL.GetNursingStationOnBed, so for a given filter it
    ''' returns the same result as GetNursingStationOnBed above.
    ''' </summary>
    Public Function GetNursingStationHK(Optional ByVal _filter As String = "", Optional ByVal fromHK As String = "") As System.Data.DataTable
        Dim _CleaningReqDAL As New HouseKeepingDAL
        Return _CleaningReqDAL.GetNursingStationOnBed(_filter)
    End Function

    ''' <summary>
    ''' Same shape as updateCompleteClRequest: a CleaningRequestDto goes in and the DAL's Boolean
    ''' comes out, with nothing checked here.
    ''' </summary>
    Public Function updateHoldRequest(ByVal _cleaningReqDTO As CleaningRequestDto) As Boolean
        Dim _housekeepingDal As New HouseKeepingDAL
        Return _housekeepingDal.updateHoldRequest(_cleaningReqDTO)
    End Function
    ''' <summary>
    ''' Passes the whole list of detail DTOs in a single call. Handling an empty list or a failing
    ''' entry is left to HouseKeepingDAL.SaveDutyPlanComplete.
    ''' </summary>
    Public Function SaveDutyPlanComplete(ByVal _DPListDto As List(Of HK_DutyPlanDetailDto)) As Boolean
        Dim _housekeepDal As New HouseKeepingDAL
        Return _housekeepDal.SaveDutyPlanComplete(_DPListDto)
    End Function

End Class
