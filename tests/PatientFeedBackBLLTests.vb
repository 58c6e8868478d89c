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

    <Fact>
    Public Sub FormIsReadBackWithItsQuestionsInOrder()
        TestDb.StartPage()
        TestDb.Empty("feedbackmaster", "feedbackdetl", "fbgroup", "fbsubgroup", "pfoptions")
        TestDb.Exec("INSERT INTO feedbackmaster (fb_slno, fbc_formname) VALUES (2, 'IP FEEDBACK')")
        TestDb.Exec("INSERT INTO fbgroup (gr_code, grc_desc) VALUES ('1', 'DOCTOR'), ('2', 'NURSING')")
        TestDb.Exec("INSERT INTO fbsubgroup (gr_code, sg_code, sgc_desc) VALUES ('1', '1', 'CONSULTATION'), ('2', '2', 'CARE')")
        TestDb.Exec("INSERT INTO pfoptions (pfop_slno, pfc_option, pfc_opshname) VALUES (7, 'WAITING TIME', 'WAIT'), (8, 'COURTESY', 'CRT'), (9, 'CLEANLINESS', 'CLN')")

        Dim form = New PatientFeedBackBLL().InsertFeedBackForms(New FeedBackFormDto With {.FormName = "OP FEEDBACK", .FormShortName = "OPF", .FormStatus = True})
        form.OptionsList = New List(Of FeedBackFormDetlDto) From {
            New FeedBackFormDetlDto With {.GroupID = 1, .SubGroupID = 1, .OptionSlNo = 7, .Order = 10},
            New FeedBackFormDetlDto With {.GroupID = 1, .SubGroupID = 1, .OptionSlNo = 8, .Order = 2},
            New FeedBackFormDetlDto With {.GroupID = 2, .SubGroupID = 2, .OptionSlNo = 9, .Order = 5}}
        Call New PatientFeedBackBLL().InsertFeedBackFormDetails(form)
        Dim found As DataTable = New PatientFeedBackBLL().GetFeedBackFormMaster("A.FB_SLNO = " & form.FormSlNo)

        Assert.Equal(3L, form.FormSlNo)
        Assert.Equal({"COURTESY", "CLEANLINESS", "WAITING TIME"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PFC_OPTION"))).ToArray())
        Assert.Equal("OP FEEDBACK", found.Rows(0)("FBC_FORMNAME"))
        Assert.Equal("NURSING", found.Rows(1)("GRC_DESC"))
        Assert.Equal("CARE", found.Rows(1)("SGC_DESC"))
        Assert.Equal("ADMN", found.Rows(0)("US_CODE"))
        Assert.Equal("Y", TestDb.Rows("SELECT fbc_status FROM feedbackmaster WHERE fb_slno = 3").Rows(0)(0))
    End Sub

End Class
