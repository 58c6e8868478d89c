' Drives PatientFeedBackBLL against seeded tables and checks what each call leaves behind. Each
' test calls TestDb.StartPage, empties the tables it reads and seeds them with TestDb.Exec. It
' then reads results through the BLL's own query methods, or straight from the tables with
' TestDb.Rows. Forms and their questions are saved by two calls on separate BLL instances, and the
' DTO returned by the first carries the new serial into the second. The rights tests show that
' each Assign call replaces one employee's marking and leaves other employees' rows alone.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PatientFeedBackBLL builds the feedback forms: InsertFeedBackForms saves a form (FEEDBACKMASTER
''' under the next FB_SLNO), InsertFeedBackFormDetails its questions (FEEDBACKDETL); GetFeedBackFormMaster
''' reads the form back with its questions in their order, with group, sub-group and option text.
''' </summary>
Public Class PatientFeedBackBLLTests

    ''' <summary>
    ''' One form is seeded under serial 2, so the next FB_SLNO must come out as 3. The group,
    ''' sub-group and option rows exist only so the read-back can supply their descriptions.
    ''' </summary>
    <Fact>
    Public Sub FormIsReadBackWithItsQuestionsInOrder()
        TestDb.StartPage()
        TestDb.Empty("feedbackmaster", "feedbackdetl", "fbgroup", "fbsubgroup", "pfoptions")
        TestDb.Exec("INSERT INTO feedbackmaster (fb_slno, fbc_formname) VALUES (2, 'IP FEEDBACK')")
        TestDb.Exec("INSERT INTO fbgroup (gr_code, grc_desc) VALUES ('1', 'DOCTOR'), ('2', 'NURSING')")
        TestDb.Exec("INSERT INTO fbsubgroup (gr_code, sg_code, sgc_desc) VALUES ('1', '1', 'CONSULTATION'), ('2', '2', 'CARE')")
        TestDb.Exec("INSERT INTO pfoptions (pfop_slno, pfc_option, pfc_opshname) VALUES (7, 'WAITING TIME', 'WAIT'), (8, 'COURTESY', 'CRT'), (9, 'CLEANLINESS', 'CLN')")

        ' The same DTO is reused below: InsertFeedBackForms fills its FormSlNo, and
        ' InsertFeedBackFormDetails saves the questions under that serial, so these two calls
        ' cannot be swapped.
        Dim form = New PatientFeedBackBLL().InsertFeedBackForms(New FeedBackFormDto With {.FormName = "OP FEEDBACK", .FormShortName = "OPF", .FormStatus = True})
        ' The orders 10, 2 and 5 are given out of sequence to show that the read-back sorts by
        ' order, not by insertion: option 8 (order 2), then 9 (order 5), then 7 (order 10).
        form.OptionsList = New List(Of FeedBackFormDetlDto) From {
            New FeedBackFormDetlDto With {.GroupID = 1, .SubGroupID = 1, .OptionSlNo = 7, .Order = 10},
            New FeedBackFormDetlDto With {.GroupID = 1, .SubGroupID = 1, .OptionSlNo = 8, .Order = 2},
            New FeedBackFormDetlDto With {.GroupID = 2, .SubGroupID = 2, .OptionSlNo = 9, .Order = 5}}
        Call New PatientFeedBackBLL().InsertFeedBackFormDetails(form)
        ' The filter is a SQL condition fragment in which A stands for the form master row.
        Dim found As DataTable = New PatientFeedBackBLL().GetFeedBackFormMaster("A.FB_SLNO = " & form.FormSlNo)

        Assert.Equal(3L, form.FormSlNo)
        Assert.Equal({"COURTESY", "CLEANLINESS", "WAITING TIME"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PFC_OPTION"))).ToArray())
        Assert.Equal("OP FEEDBACK", found.Rows(0)("FBC_FORMNAME"))
        Assert.Equal("NURSING", found.Rows(1)("GRC_DESC"))
        Assert.Equal("CARE", found.Rows(1)("SGC_DESC"))
        ' No user code is set on any DTO here, yet the saved row carries ADMN.
        Assert.Equal("ADMN", found.Rows(0)("US_CODE"))
        ' FormStatus True is stored as the character Y.
        Assert.Equal("Y", TestDb.Rows("SELECT fbc_status FROM feedbackmaster WHERE fb_slno = 3").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' E001 and E002 both start with bed B1. After B2 and B3 are assigned to E001, E001 holds only
    ''' those two while E002 keeps B1, so the replacement is limited to the one employee.
    ''' </summary>
    <Fact>
    Public Sub EmployeesRightsAreReplacedByTheNewMarking()
        TestDb.StartPage()
        TestDb.Empty("pfroomrights", "pfopdtyperights", "pfgrouprights", "bed", "nurstation", "opdmaster", "fbgroup")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('N1', 'WARD ONE')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'N1'), ('B2', '102', 'N1'), ('B3', '103', 'N1')")
        TestDb.Exec("INSERT INTO opdmaster (opdc_code, opdc_desc, opdc_status) VALUES ('G', 'GENERAL', 'Y'), ('C', 'CORPORATE', 'Y')")
        TestDb.Exec("INSERT INTO fbgroup (gr_code, grc_desc) VALUES ('1', 'DOCTOR'), ('2', 'NURSING')")
        TestDb.Exec("INSERT INTO pfroomrights (em_code, bd_code) VALUES ('E001', 'B1')")
        TestDb.Exec("INSERT INTO pfroomrights (em_code, bd_code) VALUES ('E002', 'B1')")
        Dim bll As New PatientFeedBackBLL

        Assert.True(bll.AssignBedToEmployee("E001", New ArrayList From {"B2", "B3"}))
        Assert.True(bll.AssignOPDToEmployee("E001", New ArrayList From {"C"}))
        Assert.True(bll.AssignGroupToEmployee("E001", New ArrayList From {"2"}))

        ' The bed numbers are sorted here because GetAssignedBeds is not asserted to return them
        ' in any order.
        Assert.Equal({"102", "103"}, bll.GetAssignedBeds("E001").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("BDC_NO"))).OrderBy(Function(n) n).ToArray())
        Assert.Equal("B1", TestDb.Rows("SELECT bd_code FROM pfroomrights WHERE em_code = 'E002'").Rows(0)(0))
        ' GetOPDTypes and GetAssignedGroups list every OPD type or group, with a status column
        ' holding the text true or false, so the unassigned G and group 1 still appear, marked
        ' false.
        Dim opds = bll.GetOPDTypes("E001").Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r("OPDC_CODE")), Function(r) CStr(r("status")))
        Assert.Equal("true", opds("C"))
        Assert.Equal("false", opds("G"))
        Dim groups = bll.GetAssignedGroups("E001").Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r("GR_CODE")), Function(r) CStr(r("status")))
        Assert.Equal("true", groups("2"))
        Assert.Equal("false", groups("1"))
    End Sub

    <Fact>
    Public Sub AttachedFileIsWrittenAndTheFeedBackHandedBack()
        TestDb.StartPage()
        TestDb.Empty("pfbmaster")
        ' The Finally empties pfbmaster even when an assertion fails, so the seeded row never
        ' reaches another test.
        Try
            TestDb.Exec("INSERT INTO pfbmaster (pfb_slno, pt_no) VALUES (5, 'P0009')")
            Dim feedBack As New PFeedBackDto With {.FeedBackSlNo = 5, .FileName = "FB5.PDF", .FileDate = New Date(2024, 3, 5), .FileUpLoadUser = "ADMN", .FileRemarks = "SIGNED"}

            Dim saved = New PatientFeedBackBLL().AttachFeedBackFile(feedBack)

            ' AttachFeedBackFile hands back the very object it was given, after writing its file
            ' name to ftp_fbfilename of that feedback's row.
            Assert.Same(feedBack, saved)
            Assert.Equal("FB5.PDF", TestDb.Rows("SELECT ftp_fbfilename FROM pfbmaster WHERE pfb_slno = 5").Rows(0)(0))
        Finally
            TestDb.Empty("pfbmaster")
        End Try
    End Sub

    <Fact>
    Public Sub ClearingEveryEmployeeLeavesTheUserWithNoLink()
        TestDb.StartPage()
        TestDb.Empty("useremplink")
        Try
            TestDb.Exec("INSERT INTO useremplink (us_code, em_code, cmodule, urc_verify, urc_action) VALUES ('U1', 'E001', 'PF', 'Y', 'Y')")

            ' Empty strings for the three remaining arguments clear the user's marking, and the
            ' call still reports True.
            Assert.True(New PatientFeedBackBLL().SaveUsersEmployeeMarking("U1", "", "", ""))

            ' count(*) comes back as a Long, hence 0L.
            Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM useremplink WHERE us_code = 'U1'").Rows(0)(0))
        Finally
            TestDb.Empty("useremplink")
        End Try
    End Sub

    ''' <summary>
    ''' Option 7 moves from order 1 to order 3 and is switched on, so it now follows option 8 (order
    ''' 2), which keeps its stored N.
    ''' </summary>
    <Fact>
    Public Sub QuestionIsReorderedAndGroupRemarkReplaced()
        TestDb.StartPage()
        TestDb.Empty("feedbackmaster", "feedbackdetl", "fbgroup", "fbsubgroup", "pfoptions", "pf_groupremarks")
        TestDb.Exec("INSERT INTO feedbackmaster (fb_slno, fbc_formname) VALUES (1, 'OP FEEDBACK')")
        TestDb.Exec("INSERT INTO fbgroup (gr_code, grc_desc) VALUES ('1', 'DOCTOR')")
        TestDb.Exec("INSERT INTO fbsubgroup (gr_code, sg_code, sgc_desc) VALUES ('1', '1', 'CONSULTATION')")
        TestDb.Exec("INSERT INTO pfoptions (pfop_slno, pfc_option) VALUES (7, 'WAITING TIME'), (8, 'COURTESY')")
        TestDb.Exec("INSERT INTO feedbackdetl (fb_slno, gr_code, sg_code, pfop_slno, fborder, fbc_status) VALUES (1, '1', '1', 7, 1, 'N'), (1, '1', '1', 8, 2, 'N')")
        TestDb.Exec("INSERT INTO pf_groupremarks (pfb_slno, gr_code, remarks) VALUES (4, '1', 'FIRST CALL')")
        Dim bll As New PatientFeedBackBLL

        bll.UpdateFeedBackFormDetails(New FeedBackFormDetlDto With {.FormSlNo = 1, .GroupID = 1, .SubGroupID = 1, .OptionSlNo = 7, .Order = 3, .OptionStatus = True})
        ' Feedback 4 already has a remark for group 1. InsertGroupRemarks replaces it instead of
        ' adding a second row, as the count of 1 below shows.
        Assert.True(bll.InsertGroupRemarks(New PFGroupRemarksDto With {.FeedBackSlNo = 4, .GroupId = 1, .Remarks = "DOCTOR SPOKE TO PATIENT"}))

        Dim found As DataTable = bll.GetFeedBackFormMaster("A.FB_SLNO = 1")
        Assert.Equal({"COURTESY", "WAITING TIME"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PFC_OPTION"))).ToArray())
        ' FBC_STATUS is read back as Yes or No, not as the stored Y or N.
        Assert.Equal("Yes", found.Rows(1)("FBC_STATUS"))
        Assert.Equal("No", found.Rows(0)("FBC_STATUS"))
        Assert.Equal("DOCTOR SPOKE TO PATIENT", bll.GetRemarks(New PFGroupRemarksDto With {.FeedBackSlNo = 4, .GroupId = 1}))
        Assert.Equal(1, TestDb.Rows("SELECT * FROM pf_groupremarks").Rows.Count)
    End Sub

End Class
