' Exercises the diet request flow against the database through TestDb. Each test calls
' TestDb.StartPage, empties the tables it reads, saves one request with DietRequestBLL.Save, then
' reads it back through a listing method. The first test then stops the request using the serial
' it took from the listing, so Save must come before StopRequest. It checks the stored stop
' columns directly with SQL.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DietRequestBLL: a doctor asks the dietitian for a diet plan for an in-patient (DIETREQUEST, new
''' serial); GetRequestbtPatient lists it as Pending, and once the doctor asks to stop it
''' (StopRequest) as Stop Requested with the stop date and remarks; GetRequestList("Req") lists a new
''' request as pending for the dietitian.
''' </summary>
Public Class DietRequestBLLTests

    <Fact>
    Public Sub RequestIsPendingUntilTheDoctorAsksToStopIt()
        TestDb.StartPage()
        ' Only dietrequest is emptied, so the listing by admission, patient and doctor sees just
        ' the one request saved below.
        TestDb.Empty("dietrequest")
        Dim request = New DietRequestDto With {.Pt_NO = "P001", .IP_NO = "IP001", .DO_CODE = "D001", .DRD_REQDATE = New Date(2024, 3, 5),
            .DRD_STARTDATE = New Date(2024, 3, 6), .DRC_REQREMARK = "POST CABG, LOW FAT", .REQ_USCODE = "ADMN"}

        Assert.True(New DietRequestBLL().Save(request))
        Dim listed As DataTable = New DietRequestBLL().GetRequestbtPatient("IP001", "P001", "D001")

        Assert.Equal(1, listed.Rows.Count)
        Dim slno = CStr(listed.Rows(0)("DRC_SLNO"))
        ' The expected serial is built from today's year, not from the request's own dates, so the
        ' assertion holds in any year the test runs.
        Assert.Equal(Date.Today.Year & "01000001", slno)
        ' Dates come back as day-first text, so they are compared as strings rather than Date
        ' values.
        Assert.Equal("05/03/2024", listed.Rows(0)("REQDATE"))
        Assert.Equal("06/03/2024", listed.Rows(0)("STARTDATE"))
        Assert.Equal("POST CABG, LOW FAT", listed.Rows(0)("DRC_REQREMARKS"))
        Assert.Equal("Pending", listed.Rows(0)("Status"))

        ' StopRequest gets only the serial, doctor, stop date and remark; it finds the request by
        ' the serial read from the listing.
        Assert.True(New DietRequestBLL().StopRequest(New DietRequestDto With {.DRC_SLNO = slno, .DO_CODE = "D001", .STOP_DATE = New Date(2024, 3, 9), .STOP_REMARK = "DISCHARGE PLANNED"}))

        Assert.Equal("Stop Requested", New DietRequestBLL().GetRequestbtPatient("IP001", "P001", "D001").Rows(0)("Status"))
        Dim stopped = TestDb.Rows("SELECT drd_stopdate, drc_stopremarks, drc_mhcode FROM dietrequest").Rows(0)
        Assert.Equal(New Date(2024, 3, 9), stopped("drd_stopdate"))
        Assert.Equal("DISCHARGE PLANNED", stopped("drc_stopremarks"))
        ' Neither DTO sets drc_mhcode, yet the stored row carries '01'.
        Assert.Equal("01", stopped("drc_mhcode"))
    End Sub

    <Fact>
    Public Sub SavedRequestIsListedAsPendingForTheDietitian()
        TestDb.StartPage()
        ' Doctor, salutation and patient rows are seeded so the dietitian's list can build the
        ' patient's display name.
        TestDb.Empty("dietrequest", "doctor", "patient", "salutation")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code, ptc_sex) VALUES ('P001', 'JOHN MATHEW', 'MR', 'M')")
        Assert.True(New DietRequestBLL().Save(New DietRequestDto With {.Pt_NO = "P001", .IP_NO = "IP001", .DO_CODE = "D001", .DRD_REQDATE = New Date(2024, 3, 5),
            .DRD_STARTDATE = New Date(2024, 3, 6), .DRC_REQREMARK = "DIABETIC", .REQ_USCODE = "ADMN"}))

        Dim pending As DataTable = New DietRequestBLL().GetRequestList("Req", New Date(2024, 3, 1), New Date(2024, 3, 31))

        Assert.Equal(1, pending.Rows.Count)
        ' PTNAME joins the salutation alias 'Mr.' for code 'MR' to the stored upper-case 'JOHN
        ' MATHEW' in title case, giving 'Mr. John Mathew'.
        Assert.Equal({"IP001", "Mr. John Mathew", "DIABETIC"}, {pending.Rows(0)("IP_NO"), pending.Rows(0)("PTNAME"), pending.Rows(0)("DRC_REQREMARKS")})
        ' A freshly saved request is stored with status 'N', and with that status it appears in
        ' the 'Req' list above.
        Assert.Equal("N", TestDb.Rows("SELECT drc_reqstatus FROM dietrequest").Rows(0)(0))
    End Sub

End Class
