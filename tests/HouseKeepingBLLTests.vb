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
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code, bdc_occup) VALUES ('B1', '101', 'NS1', 'D')")
        TestDb.Exec("INSERT INTO department (dp_code, dpc_desc) VALUES ('HK', 'HOUSE KEEPING')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO employees (empid, firstname) VALUES ('E1', 'RAVI')")
        Dim housekeeping As New HouseKeepingBLL
        Dim request As New CleaningRequestDto With {.sbedcode = "B1", .sCleanedLocation = "", .sReason = "DISCHARGED", .sReqDep = "HK", .MH_CODE = "01",
            .ipno = "IP1", .sRemarks = "SHIFTED OUT", .cPriority = "F"c}

        Assert.True(housekeeping.InsertNewRequest(request))
        Dim pending As DataTable = housekeeping.RetriveCleaningRequest(" AND HK_CLEANING.REQ_STATUS = 'P'")

        Assert.Equal("01" & Date.Today.ToString("yy") & "000001", request.cReqNo)
        Assert.Equal(1, pending.Rows.Count)
        Assert.Equal(request.cReqNo, pending.Rows(0)("REQ_NO"))
        Assert.Equal("WARD A - 101", pending.Rows(0)("LOCATIONTOCLEAN"))
        Assert.Equal("Pending", pending.Rows(0)("Status"))
        Assert.Equal("High", pending.Rows(0)("PRIORITY"))
        Assert.Equal("Admin", pending.Rows(0)("USC_NAME"))

        Dim cleaned As New CleaningRequestDto With {.cReqNo = request.cReqNo, .sbedcode = "B1", .sCleanedLocation = "", .sEmpId = "E1",
            .sRemarks = "RAVI", .cStatus = "C"c, .dtCleanedDate = Date.Today.AddHours(11)}
        Assert.True(housekeeping.updateCompleteClRequest(cleaned))

        Dim closed = TestDb.Rows("SELECT req_status, cleaned_by_name, cleaned_date, cleaned_empid FROM hk_cleaning WHERE req_no = $1", request.cReqNo)
        Assert.Equal("C", closed.Rows(0)("req_status"))
        Assert.Equal("RAVI", closed.Rows(0)("cleaned_by_name"))
        Assert.Equal(Date.Today.AddHours(11), closed.Rows(0)("cleaned_date"))
        Dim status = TestDb.Rows("SELECT stat_no, cl_status, bd_code, em_code FROM hk_cleaningstatus WHERE req_no = $1", request.cReqNo)
        Assert.Equal(1, status.Rows.Count)
        Assert.Equal("C", status.Rows(0)("cl_status"))
        Assert.Equal("A", TestDb.Rows("SELECT bdc_occup FROM bed WHERE bd_code = 'B1'").Rows(0)(0))
    End Sub

End Class
