' Checks patient feedback against seeded pfbmaster, pfbdetl, group and patient rows. The cases
' cover opening a feedback and then adding its answers, listing feedback by type, status and date
' range, filtering the feedback outpatient list, and rewriting answers before closing one feedback
' and cancelling another. The DTO returned by InsertFeedBack is changed and passed to
' InsertFeedBackDetails, so the details save works on the serial the first call put on it.
' GetFeedBack and GetOutPatientList take their filters as raw SQL text beginning with AND.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PFeedBackBLL: InsertFeedBack opens a patient's feedback (PFBMASTER under the next PFB_SLNO),
''' InsertFeedBackDetails writes the answered options (PFBDETL) and the score (PSI); GetFeedBack reads
''' the answers back in form order with their group and sub-group.
''' </summary>
Public Class PFeedBackBLLTests

    <Fact>
    Public Sub AnsweredFeedBackIsReadBackInFormOrder()
        TestDb.StartPage()
        TestDb.Empty("pfbmaster", "pfbdetl", "fbgroup", "fbsubgroup", "pfgrouprights", "useremplink")
        ' The existing feedback 3 makes 4 the expected serial. The GetFeedBack filter and the
        ' pfbmaster check both use 4 directly.
        TestDb.Exec("INSERT INTO pfbmaster (pfb_slno, pt_no) VALUES (3, 'P0009')")
        TestDb.Exec("INSERT INTO fbgroup (gr_code, grc_desc) VALUES ('1', 'DOCTOR')")
        TestDb.Exec("INSERT INTO fbsubgroup (gr_code, sg_code, sgc_desc) VALUES ('1', '1', 'CONSULTATION')")
        Dim feedBack As New PFeedBackDto With {
            .FeedBackType = "O", .PatientNo = "P0001", .VisitSlNo = "V0001", .DoctorCode = "D001", .ConsultingDate = New Date(2024, 3, 5),
            .FeedBackFormSlNo = 1, .FeedBackFormName = "OP FEEDBACK", .EntryUser = "ADMN", .HoCode = "01", .PendingStatus = True}

        ' The returned DTO carries the new serial and is the object updated and saved below.
        Dim opened = New PFeedBackBLL().InsertFeedBack(feedBack)
        opened.PSI = 4.5
        opened.Comments = "GOOD SERVICE"
        opened.PendingStatus = False
        ' The options are given with FeedBackOrder 2 before 1. The result lists COURTESY first, so
        ' rows come back by form order rather than insert order.
        opened.FeedBackList = New List(Of PFeedBackDetlDto) From {
            New PFeedBackDetlDto With {.OptionSlNo = 7, .OptionName = "WAITING TIME", .GroupId = 1, .SubGroupId = 1, .FeedBackOrder = 2, .AnswerValue = 4},
            New PFeedBackDetlDto With {.OptionSlNo = 8, .OptionName = "COURTESY", .GroupId = 1, .SubGroupId = 1, .FeedBackOrder = 1, .AnswerValue = 5}}
        Dim answered = New PFeedBackBLL().InsertFeedBackDetails(opened)
        ' The filter is raw SQL that refers to the query's alias A.
        Dim found As DataTable = New PFeedBackBLL().GetFeedBack(" AND A.PFB_SLNO = 4")

        Assert.Equal(4L, answered.FeedBackSlNo)
        Assert.Equal(2, found.Rows.Count)
        Assert.Equal("COURTESY", found.Rows(0)("PFC_OPTION"))
        ' Each answer is spread over columns named A plus a value. The column matching the answer
        ' holds the text "true": A5 for COURTESY's 5 and A4 for WAITING TIME's 4.
        Assert.Equal("true", found.Rows(0)("A5"))
        Assert.Equal("WAITING TIME", found.Rows(1)("PFC_OPTION"))
        Assert.Equal("true", found.Rows(1)("A4"))
        Assert.Equal("DOCTOR", found.Rows(1)("GRC_DESC"))
        Assert.Equal("CONSULTATION", found.Rows(1)("SGC_DESC"))
        Assert.Equal("GOOD SERVICE", found.Rows(0)("FBC_COMMENT"))
        ' The score 4.5, set on the DTO before the details save, is read back unchanged.
        Assert.Equal(4.5D, CDec(found.Rows(0)("PSI")))
        Dim header = TestDb.Rows("SELECT pt_no, pfb_pending, cons_date FROM pfbmaster WHERE pfb_slno = 4").Rows(0)
        Assert.Equal("P0001", header("pt_no"))
        ' PendingStatus, set to False before the details save, leaves pfb_pending at N. cons_date
        ' is the DTO's ConsultingDate.
        Assert.Equal("N", header("pfb_pending"))
        Assert.Equal(New Date(2024, 3, 5), header("cons_date"))
    End Sub

    <Fact>
    Public Sub FeedBackListKeepsTheTypeStatusAndDatesAsked()
        TestDb.StartPage()
        TestDb.Empty("pfbmaster", "pfbdetl", "patient", "salutation", "pfopdtyperights", "opdmaster", "useremplink", "pfgrouprights")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P0001', 'JOHN MATHEW', 'MR'), ('P0002', 'BINU', 'MR')")
        TestDb.Exec("INSERT INTO pfbmaster (pfb_slno, pfbtype, pt_no, cons_date, pfb_verified, pfb_closed, pfb_canceled, pfb_pending) VALUES " &
                    "(1, 'O', 'P0001', $1, 'Y', 'N', 'N', 'N'), (2, 'O', 'P0002', $1, 'N', 'N', 'N', 'Y'), (3, 'O', 'P0001', $2, 'Y', 'N', 'N', 'N'), " &
                    "(4, 'I', 'P0002', NULL, 'Y', 'N', 'N', 'N')", New Date(2024, 3, 5), New Date(2024, 4, 20))

        Dim verified As DataTable = New PFeedBackBLL().GetFeedBackList(New Date(2024, 3, 1), New Date(2024, 3, 31), "O", "Verified")

        Assert.Equal(1, verified.Rows.Count)
        ' The serial comes back as a decimal, hence the comparison with 1D.
        Assert.Equal(1D, verified.Rows(0)("FB_PFBSLNO"))
        Assert.Equal("JOHN MATHEW", verified.Rows(0)("FB_PTNAME"))
        ' The type code O is shown as OP.
        Assert.Equal("OP", verified.Rows(0)("FB_TYPE"))
        ' The consultation date comes back as dd/MM/yyyy text.
        Assert.Equal("05/03/2024", verified.Rows(0)("CONSULTORDISCHDATE"))
    End Sub

    <Fact>
    Public Sub OutPatientListTakesThePagesFilter()
        TestDb.StartPage()
        TestDb.Empty("visitdetl", "visitmast", "visitkey", "patient", "salutation", "doctor", "csession", "consultingroommaster", "oppatientconsult", "visitreqmast", "pfbmaster")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P0001', 'JOHN MATHEW', 'MR'), ('P0002', 'BINU', 'MR')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR'), ('D002', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO csession (cs_code, csc_alias) VALUES ('M', 'MORNING')")
        ' Both visits share the same day and session, and only the doctor differs. The filter
        ' alone therefore decides which one is returned.
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, pt_no, vsd_date) VALUES ('V1', 'P0001', $1), ('V2', 'P0002', $1)", New Date(2024, 3, 5, 9, 30, 0))
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, cs_code, vsd_date) VALUES ('V1', 'P0001', 'D001', 'M', $1), ('V2', 'P0002', 'D002', 'M', $1)", New Date(2024, 3, 5, 9, 30, 0))

        ' The filter names the visitdetl table directly, so it depends on the query using that
        ' table name.
        Dim seen As DataTable = New PFeedBackBLL().GetOutPatientList(" AND visitdetl.do_code = 'D002'")

        Assert.Equal(1, seen.Rows.Count)
        Assert.Equal("P0002", seen.Rows(0)("PT_NO"))
        ' The doctor's name is title-cased. The patient name is the stored salutation alias MR,
        ' without a full stop, followed by the name in title case.
        Assert.Equal("Meera Nair", seen.Rows(0)("DOCTORNAME"))
        Assert.Equal("MR.Binu", seen.Rows(0)("PATIENTNAME"))
    End Sub

    <Fact>
    Public Sub ReviewedFeedBackIsRewrittenThenClosedOrCancelled()
        TestDb.StartPage()
        TestDb.Empty("pfbmaster", "pfbdetl", "fbgroup", "fbsubgroup", "pfgrouprights", "useremplink", "patient", "salutation")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P0001', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO fbgroup (gr_code, grc_desc) VALUES ('1', 'DOCTOR')")
        TestDb.Exec("INSERT INTO fbsubgroup (gr_code, sg_code, sgc_desc) VALUES ('1', '1', 'CONSULTATION')")
        ' Both feedbacks start unverified and pending, in March. The list calls below are
        ' therefore decided by the closed and cancelled states alone.
        TestDb.Exec("INSERT INTO pfbmaster (pfb_slno, pfbtype, pt_no, cons_date, pfb_verified, pfb_closed, pfb_canceled, pfb_pending) VALUES " &
                    "(1, 'O', 'P0001', $1, 'N', 'N', 'N', 'Y'), (2, 'O', 'P0001', $1, 'N', 'N', 'N', 'Y')", New Date(2024, 3, 5))
        ' Feedback 1 already has option 7 answered with 2. The update below gives it answer 1
        ' together with remarks and an action.
        TestDb.Exec("INSERT INTO pfbdetl (pfb_slno, pfop_slno, pfc_option, gr_code, sg_code, fborder, pfb_ansvalue) VALUES (1, 7, 'WAITING TIME', '1', '1', 1, 2)")
        Dim reviewed As New PFeedBackDto With {.FeedBackSlNo = 1, .PSI = 2, .Comments = "CALLED BACK", .VerifyStatus = True,
            .FeedBackList = New List(Of PFeedBackDetlDto) From {
                New PFeedBackDetlDto With {.OptionSlNo = 7, .GroupId = 1, .SubGroupId = 1, .AnswerValue = 1, .Remarks = "LONG QUEUE", .Action = "EXTRA COUNTER", .ActionReq = "Y"}}}

        ' The calls run in this order: rewrite the answers, close feedback 1, then cancel feedback
        ' 2.
        Call New PFeedBackBLL().UpdateFeedBackDetails(reviewed)
        Call New PFeedBackBLL().CloseFeedBack(New PFeedBackDto With {.FeedBackSlNo = 1, .ClosedUser = "ADMN"})
        Call New PFeedBackBLL().CancelFeedBack(New PFeedBackDto With {.FeedBackSlNo = 2, .CancelledUser = "NURSE1"})
        Dim answers As DataTable = New PFeedBackBLL().GetFeedBack(" AND A.PFB_SLNO = 1")
        Dim closed As DataTable = New PFeedBackBLL().GetFeedBackList(New Date(2024, 3, 1), New Date(2024, 3, 31), "O", "Closed")
        Dim cancelled As DataTable = New PFeedBackBLL().GetFeedBackList(New Date(2024, 3, 1), New Date(2024, 3, 31), "O", "Cancelled")

        Assert.Equal("LONG QUEUE", answers.Rows(0)("PFB_REMARKS"))
        Assert.Equal("EXTRA COUNTER", answers.Rows(0)("PFB_ACTIONS"))
        ' A1 is true because the new answer value is 1, not the earlier 2.
        Assert.Equal("true", answers.Rows(0)("A1"))
        ' The option's ActionReq of Y comes back as "true" in the answers. In the closed list
        ' below it comes back as 1.
        Assert.Equal("true", answers.Rows(0)("ActionReq"))
        Assert.Equal("CALLED BACK", answers.Rows(0)("FBC_COMMENT"))
        ' VerifyStatus True on the DTO is stored as PFB_VERIFIED Y.
        Assert.Equal("Y", answers.Rows(0)("PFB_VERIFIED"))
        ' The Closed list holds only feedback 1 and the Cancelled list only feedback 2, so neither
        ' status filter picks up the other.
        Assert.Equal(1D, closed.Rows.Cast(Of DataRow).Single()("FB_PFBSLNO"))
        Assert.Equal(1D, CDec(closed.Rows(0)("ActionReq")))
        Assert.Equal(2D, cancelled.Rows.Cast(Of DataRow).Single()("FB_PFBSLNO"))
        ' The users who closed and cancelled are kept on the header rows, one per feedback.
        Dim states = TestDb.Rows("SELECT pfb_closeduser, pfb_canceleduser FROM pfbmaster ORDER BY pfb_slno")
        Assert.Equal("ADMN", states.Rows(0)("pfb_closeduser"))
        Assert.Equal("NURSE1", states.Rows(1)("pfb_canceleduser"))
    End Sub

End Class
