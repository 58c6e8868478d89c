' Each test drives HouseKeepingBLL against seeded tables. They cover cleaning requests through
' creation, hold, completion and SMS; the building, floor and location masters; per-user rights
' over locations and beds; and duty plans with completion, leave, list filters and exchange.
' Several list methods take a raw SQL fragment as text; most of these begin with AND, but the
' duty-detail filter does not. Results are checked through later BLL calls or directly in the
' tables.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' HouseKeepingBLL cleaning requests: a ward raises one for a bed (InsertNewRequest, numbered by
''' GEN_HKCLEANING_SLNO), housekeeping lists it (RetriveCleaningRequest) and marks it cleaned
''' (updateCompleteClRequest), which logs the status, closes the request and frees the bed.
''' </summary>
Public Class HouseKeepingBLLTests

    <Fact>
    Public Sub BedCleaningRequestIsListedAndClosedWhenCleaned()
        TestDb.StartPage()
        TestDb.Empty("hk_cleaning", "hk_cleaningstatus", "hk_locations", "hkparameter", "bed", "nurstation", "department", "users", "employees",
                     "serviceparam", "modules", "buildingmstr", "floormstr", "smscommon")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('NS1', 'WARD A')")
        ' Bed B1 starts with occupancy D; completing its cleaning is expected to turn it to A.
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code, bdc_occup) VALUES ('B1', '101', 'NS1', 'D')")
        TestDb.Exec("INSERT INTO department (dp_code, dpc_desc) VALUES ('HK', 'HOUSE KEEPING')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO employees (empid, firstname) VALUES ('E1', 'RAVI')")
        Dim housekeeping As New HouseKeepingBLL
        ' The request has a bed and no location; priority F is expected to show as High.
        Dim request As New CleaningRequestDto With {.sbedcode = "B1", .sCleanedLocation = "", .sReason = "DISCHARGED", .sReqDep = "HK", .MH_CODE = "01",
            .ipno = "IP1", .sRemarks = "SHIFTED OUT", .cPriority = "F"c}

        ' InsertNewRequest fills cReqNo on the DTO passed in, and the asserts below read it from
        ' there.
        Assert.True(housekeeping.InsertNewRequest(request))
        Dim pending As DataTable = housekeeping.RetriveCleaningRequest(" AND HK_CLEANING.REQ_STATUS = 'P'")

        ' The expected number is MH_CODE 01, today's two-digit year and 000001 for the first
        ' request.
        Assert.Equal("01" & Date.Today.ToString("yy") & "000001", request.cReqNo)
        Assert.Equal(1, pending.Rows.Count)
        Assert.Equal(request.cReqNo, pending.Rows(0)("REQ_NO"))
        ' The location joins the station description and the bed number, as WARD A - 101.
        Assert.Equal("WARD A - 101", pending.Rows(0)("LOCATIONTOCLEAN"))
        Assert.Equal("Pending", pending.Rows(0)("Status"))
        Assert.Equal("High", pending.Rows(0)("PRIORITY"))
        ' The stored user name ADMIN is expected as Admin.
        Assert.Equal("Admin", pending.Rows(0)("USC_NAME"))

        ' The completion names the same request and bed; cleaned_by_name below is expected to
        ' equal this sRemarks value.
        Dim cleaned As New CleaningRequestDto With {.cReqNo = request.cReqNo, .sbedcode = "B1", .sCleanedLocation = "", .sEmpId = "E1",
            .sRemarks = "RAVI", .cStatus = "C"c, .dtCleanedDate = Date.Today.AddHours(11)}
        Assert.True(housekeeping.updateCompleteClRequest(cleaned))

        Dim closed = TestDb.Rows("SELECT req_status, cleaned_by_name, cleaned_date, cleaned_empid FROM hk_cleaning WHERE req_no = $1", request.cReqNo)
        Assert.Equal("C", closed.Rows(0)("req_status"))
        Assert.Equal("RAVI", closed.Rows(0)("cleaned_by_name"))
        Assert.Equal(Date.Today.AddHours(11), closed.Rows(0)("cleaned_date"))
        ' Completion is expected to write exactly one status row, with status C.
        Dim status = TestDb.Rows("SELECT stat_no, cl_status, bd_code, em_code FROM hk_cleaningstatus WHERE req_no = $1", request.cReqNo)
        Assert.Equal(1, status.Rows.Count)
        Assert.Equal("C", status.Rows(0)("cl_status"))
        Assert.Equal("A", TestDb.Rows("SELECT bdc_occup FROM bed WHERE bd_code = 'B1'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub BuildingFloorAndLocationAreAddedRenamedAndListed()
        TestDb.StartPage()
        TestDb.Empty("hk_locations", "buildingmstr", "floormstr", "hkparameter", "hk_usergrouprights")
        Dim housekeeping As New HouseKeepingBLL

        ' Mode N adds; the first building and floor get code 1, which the floor edit and the
        ' location below refer to.
        Assert.True(housekeeping.saveEditBuilding(New BuildingMasterDto With {.sBuildName = "MAIN BLOCK"}, "N"))
        Assert.True(housekeeping.saveEditFloor(New FlorrMasterDto With {.sFloorName = "GROUND"}, "N"))
        ' Mode E with code 1 renames the floor added above.
        Assert.True(housekeeping.saveEditFloor(New FlorrMasterDto With {.sFlorCode = "1", .sFloorName = "GROUND FLOOR"}, "E"))
        Dim location As New HK_LocationMasterDto With {.LocDesc = "LOBBY", .LocShortName = "LB", .LocStatus = "Y"c, .BuildingCode = "1", .FloorCode = "1"}
        Assert.Equal("Location Saved Successfully-S", housekeeping.SaveEditLocation(location, "N"c))
        location.LocDesc = "MAIN LOBBY"
        ' The same DTO with mode E updates the location instead of adding one, so the list still
        ' has a single row.
        Assert.Equal("Location Updated Successfully-S", housekeeping.SaveEditLocation(location, "E"c))

        Dim listed As DataTable = housekeeping.RetriveHKLocation()
        Assert.Equal(1, listed.Rows.Count)
        Assert.Equal("1", listed.Rows(0)("HL_CODE").ToString())
        Assert.Equal("MAIN LOBBY", listed.Rows(0)("HLC_LOCATION"))
        Assert.Equal("MAIN BLOCK", listed.Rows(0)("BUILD_NAME"))
        Assert.Equal("GROUND FLOOR", listed.Rows(0)("FLOOR_DESC"))
        ' Status Y is expected as Active.
        Assert.Equal("Active", listed.Rows(0)("STATUS"))
        Assert.Equal("MAIN LOBBY", housekeeping.Getlocation().Rows(0)("HLC_LOCATION"))
    End Sub

    <Fact>
    Public Sub UserRightsLimitTheNursingStationsShown()
        TestDb.StartPage()
        TestDb.Empty("hk_usergrouprights", "hkparameter", "hospital", "bed", "nurstation", "multihospital")
        ' User-group rights are switched on for hospital 01, and the station list below is
        ' expected to shrink to what the user was granted.
        TestDb.Exec("INSERT INTO hkparameter (hkc_defaultoutlet, mh_code, hkc_enableusergroupwiserights) VALUES ('01', '01', 'Y')")
        TestDb.Exec("INSERT INTO hospital (hoc_centralhospital) VALUES ('N')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc, nsc_status) VALUES ('NS1', 'WARD A', 'Y'), ('NS2', 'WARD B', 'Y')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code, bdc_status) VALUES ('B1', '101', 'NS1', 'Y'), ('B2', '201', 'NS2', 'Y')")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc) VALUES ('01', 'CITY HOSPITAL')")
        Dim housekeeping As New HouseKeepingBLL
        ' ADMN is granted one location (3) and one bed (B1).
        Dim rights As New HouseKeepingDto With {.usercode = "ADMN", .location = New List(Of LocationDto) From {New LocationDto With {.hlcode = 3}},
            .beds = New List(Of BedsDto) From {New BedsDto With {.bdcode = "B1"}}}

        Assert.True(housekeeping.SaveUserSettings(rights))
        Dim granted As DataTable = housekeeping.GetUserGroupSettings("ADMN")
        Dim stations As DataTable = housekeeping.GetNursingStationHK()

        ' Two rights rows are expected, one for the location and one for the bed.
        Assert.Equal(2, granted.Rows.Count)
        ' The location right is the row with no bed code; its HL_CODE is 3.
        Assert.Equal("3", granted.Select("BD_CODE IS NULL")(0)("HL_CODE").ToString())
        Assert.Equal(1, granted.Select("BD_CODE = 'B1'").Length)
        ' Only WARD A, the station of the granted bed B1, is listed, while GetBeds still gives
        ' both beds.
        Assert.Equal(1, stations.Rows.Count)
        Assert.Equal("WARD A", stations.Rows(0)("NSC_DESC"))
        Assert.Equal(2, housekeeping.GetBeds().Rows.Count)
        ' The hospital list reads the MULTIHOSPITAL description.
        Assert.Equal("CITY HOSPITAL", housekeeping.GetHospitals().Rows(0)("MHC_DESC"))
    End Sub

    <Fact>
    Public Sub DutyPlanIsSavedCompletedAndLeaveMarked()
        TestDb.StartPage()
        TestDb.Empty("hk_dutyplanmast", "hk_dutyplandetl", "empmaster", "shiftmast")
        TestDb.Exec("INSERT INTO empmaster (em_code, emc_name) VALUES ('E1', 'RAVI'), ('E2', 'SUNIL')")
        TestDb.Exec("INSERT INTO shiftmast (sh_code, shc_name) VALUES ('S1', 'MORNING')")
        Dim day As Date = Date.Today
        ' Weekly schedule from today for six more days: E1 works at location 3 with Sunday off, E2
        ' at bed B1 in station NS1.
        Dim plan As New HK_DutyPlanDto With {.FromDate = day, .ToDate = day.AddDays(6), .Remarks = "WEEK PLAN", .userCode = "ADMN", .SheduleType = "W"c,
            .DPDetailsList = New List(Of HK_DutyPlanDetailDto) From {
                New HK_DutyPlanDetailDto With {.ScheduleDate = day, .EmployeeCode = "E1", .HospLocationCode = 3, .ShiftCode = "S1", .sWeakelyOff = "SUN"},
                New HK_DutyPlanDetailDto With {.ScheduleDate = day, .EmployeeCode = "E2", .BedCode = "B1", .NSCode = "NS1", .ShiftCode = "S1"}}}
        Dim housekeeping As New HouseKeepingBLL

        ' Saving the new plan sets SerialNo on the DTO; as the first plan it is 1.
        Assert.True(housekeeping.SaveDutyPlan(plan, "N"))
        Dim saved As HK_DutyPlanDto = housekeeping.GetDutyPlan(plan.SerialNo)
        Assert.Equal(1L, plan.SerialNo)
        Assert.Equal("WEEK PLAN", saved.Remarks)
        Assert.Equal(day.AddDays(6), saved.ToDate)
        Assert.Equal(2, saved.DPDetailsList.Count)
        ' E1's duty is read back at location 3, and E2's at bed B1.
        Assert.Equal(3L, saved.DPDetailsList.Single(Function(d) d.EmployeeCode = "E1").HospLocationCode)
        Assert.Equal("B1", saved.DPDetailsList.Single(Function(d) d.EmployeeCode = "E2").BedCode)

        ' The completion names the plan, employee, shift and date of E1's duty.
        Assert.True(housekeeping.SaveDutyPlanComplete(New List(Of HK_DutyPlanDetailDto) From {
            New HK_DutyPlanDetailDto With {.SerialNo = 1, .EmployeeCode = "E1", .ShiftCode = "S1", .ScheduleDate = day, .sCompleted = "Y"}}))
        ' E2 is marked on full-day sick leave under plan 1, shift S1, today.
        Assert.True(housekeeping.SaveLeaveMarkingForEmployee("1", "S1", "E2", "FULL_DAY", "SICK", day))

        ' This filter has no leading AND, unlike the fragments passed to the other list methods.
        Dim duties As DataTable = housekeeping.GetDateEmpDistinctDtailTbl(" A.DP_SLNO = 1 ")
        Assert.Equal("Y", duties.Select("EM_CODE = 'E1'")(0)("HDC_COMPLETED"))
        Assert.Equal("Y", duties.Select("EM_CODE = 'E2'")(0)("HDC_ONLEAVE"))
        ' The leave reason SICK is expected back as Sick.
        Assert.Equal("Sick", duties.Select("EM_CODE = 'E2'")(0)("Remarks"))
        ' With N, E2, who is on leave, drops out and only E1 remains.
        Dim working As DataTable = housekeeping.GetDateEmpDistinctDtailTbl(" A.DP_SLNO = 1 ", "N"c)
        Assert.Equal(1, working.Rows.Count)
        Assert.Equal("E1", working.Rows(0)("EM_CODE"))
    End Sub

    <Fact>
    Public Sub PendingRequestIsPutOnHold()
        TestDb.StartPage()
        TestDb.Empty("hk_cleaning")
        TestDb.Exec("INSERT INTO hk_cleaning (req_no, bd_code, req_status, req_remarks) VALUES ('0125000001', 'B1', 'P', 'DISCHARGED'), ('0125000002', 'B2', 'P', 'SHIFTED')")

        ' Only the bed code is given: B1's request is put on hold with the new remarks, and B2's
        ' stays pending.
        Assert.True(New HouseKeepingBLL().updateHoldRequest(New CleaningRequestDto With {.sbedcode = "B1", .sRemarks = "PATIENT STILL IN ROOM"}))

        Dim rows = TestDb.Rows("SELECT req_no, req_status, req_remarks FROM hk_cleaning ORDER BY req_no")
        Assert.Equal("H", rows.Rows(0)("req_status"))
        Assert.Equal("PATIENT STILL IN ROOM", rows.Rows(0)("req_remarks"))
        Assert.Equal("P", rows.Rows(1)("req_status"))
    End Sub

    <Fact>
    Public Sub DutyListsAnswerTheirDefaultAndNarrowFilters()
        TestDb.StartPage()
        TestDb.Empty("hk_dutyplanmast", "hk_dutyplandetl", "empmaster", "shiftmast", "hkparameter")
        TestDb.Exec("INSERT INTO empmaster (em_code, emc_name) VALUES ('E1', 'RAVI'), ('E2', 'SUNIL')")
        TestDb.Exec("INSERT INTO shiftmast (sh_code, shc_name) VALUES ('S1', 'MORNING'), ('S2', 'NIGHT')")
        ' One plan and one E1 morning duty, both dated today, for the calls without a filter to
        ' find.
        TestDb.Exec("INSERT INTO hk_dutyplanmast (dp_slno, dpd_fdate, dpd_tdate) VALUES (1, $1, $1)", Date.Today)
        TestDb.Exec("INSERT INTO hk_dutyplandetl (dp_slno, dpd_sdate, em_code, sh_code) VALUES (1, $1, 'E1', 'S1')", Date.Today)
        Dim housekeeping As New HouseKeepingBLL

        ' Called with no filter, the list still finds today's single duty.
        Assert.Equal(1, housekeeping.GetDateEmpDistinctDtailTbl().Rows.Count)
        ' E1 has a duty today, so one row with the shift name MORNING is expected.
        Dim onDuty As DataTable = housekeeping.RetriveEmployeExistsDate()
        Assert.Equal(1, onDuty.Rows.Count)
        Assert.Equal("MORNING", onDuty.Rows(0)("SHC_NAME"))
        Assert.Equal(1, housekeeping.GetDetailList(" AND A.SH_CODE = F.SH_CODE").Rows.Count)
        ' No duty belongs to E2, so the plan list is expected to be empty.
        Assert.Equal(0, housekeeping.GetDutyPlanList("", " AND HK_DUTYPLANDETL.EM_CODE = 'E2'").Rows.Count)
    End Sub

    <Fact>
    Public Sub ExchangeWithoutTheGivenDutyIsNotHalfDone()
        TestDb.StartPage()
        TestDb.Empty("hk_dutyplandetl", "shiftmast")
        TestDb.Exec("INSERT INTO shiftmast (sh_code, shc_name, mh_code) VALUES ('S1', 'MORNING', '01'), ('S2', 'NIGHT', '01')")
        TestDb.Exec("INSERT INTO hk_dutyplandetl (dp_slno, dpd_sdate, em_code, sh_code) VALUES (1, $1, 'E2', 'S2')", Date.Today)

        ' E1 has no morning duty today to give E2 for E2's night duty.
        Dim answer As String = New HouseKeepingBLL().ExchangeDuty("E1", Date.Today, "MORNING", "E2", "1", "S2", Date.Today, "EX", "", "")

        ' Failure is reported as a message ending in -E rather than an exception, and E2's row
        ' still names E2.
        Assert.Equal("Failed To Exchange Duty-E", answer)
        Assert.Equal("E2", TestDb.Rows("SELECT em_code FROM hk_dutyplandetl").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub LocationWithoutABuildingStillGetsItsSms()
        TestDb.StartPage()
        TestDb.Empty("hk_cleaning", "hk_locations", "buildingmstr", "floormstr", "hkparameter", "serviceparam", "modules", "smscommon")
        ' Location 3 exists, but no building or floor rows do.
        TestDb.Exec("INSERT INTO hk_locations (hl_code, hlc_location) VALUES ('3', 'MAIN LOBBY')")
        ' hkc_smstomobiles gives hospital 01 a mobile number to notify.
        TestDb.Exec("INSERT INTO hkparameter (mh_code, hkc_smstomobiles) VALUES ('01', '9847000001')")
        Dim request As New CleaningRequestDto With {.sbedcode = "", .sCleanedLocation = "3", .sReason = "SPILL", .sReqDep = "HK", .MH_CODE = "01", .cPriority = "F"c}

        Assert.True(New HouseKeepingBLL().InsertNewRequest(request))

        Dim sms = TestDb.Rows("SELECT mobileno, message FROM smscommon")
        Assert.Equal(1, sms.Rows.Count)
        ' The location name is in title case, and the missing building and floor leave blanks
        ' after their labels.
        Assert.Equal("Cleaning Request for Location : Main Lobby,Bldg: , Floor:", sms.Rows(0)("message"))
    End Sub

End Class
