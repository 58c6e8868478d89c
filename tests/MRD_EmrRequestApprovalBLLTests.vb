' Follows an EMR access request from the waiting list to the approved list. The test seeds two
' waiting requests three days apart, lists the waiting ones for a single day, approves one through
' SaveEmrRequest, and then checks both lists and the stored columns. Only the request passed in is
' changed.
Imports System.Data
Imports System.Linq
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MRD_EmrRequestApprovalBLL: EMR access requests waiting (ERC_APPROVE 'N') in the date range are
''' listed; approving one stamps the approver and date and moves it to the approved list.
''' </summary>
Public Class MRD_EmrRequestApprovalBLLTests

    <Fact>
    Public Sub PendingRequestIsApproved()
        TestDb.StartPage()
        TestDb.Empty("emrrequisition", "patient", "doctor", "salutation")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO patient (pt_no, sa_code, ptc_ptname, ptc_sex, ptn_yearage) VALUES ('P0001', 'MR', 'ANIL KUMAR', 'M', 40)")
        Dim day As New DateTime(2024, 3, 5, 11, 0, 0)
        ' Request 1 is dated 5 March 2024 at 11:00 and request 2 three days earlier; both are
        ' waiting ('N') for hospital '01'.
        TestDb.Exec("INSERT INTO emrrequisition (ern_slno, pt_no, do_code, erd_reqdate, erc_approve, erc_mhcode, ern_duration, ern_durationtype, erc_reqreason) VALUES " &
                    "(1, 'P0001', 'D001', $1, 'N', '01', 2, 'H', 'REVIEW'), (2, 'P0001', 'D001', $2, 'N', '01', 1, 'D', 'OLD')", day, day.AddDays(-3))

        ' day.Date is passed as both bounds and the 11:00 request is still returned, so the upper
        ' bound covers the whole day.
        Dim pending As DataTable = New MRD_EmrRequestApprovalBLL().GetEmrRequestList(day.Date, day.Date, "N", "01")

        Assert.Equal({1D}, pending.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("ERN_SLNO"))).ToArray())
        Assert.Equal("Mr.Anil Kumar", pending.Rows(0)("PTNAME"))
        ' DURATION joins ern_duration with a word for its type, so 2 and 'H' give '2 Hours'. The
        ' doctor's name is title-cased.
        Assert.Equal("2 Hours", pending.Rows(0)("DURATION"))
        Assert.Equal("Meera Nair", pending.Rows(0)("DOC_NAME"))

        ' The DTO list names the requests to act on; the 'Y' status, the approver 'ADMN' and the
        ' hospital '01' are passed as separate arguments for all of them.
        Dim saved = New MRD_EmrRequestApprovalBLL().SaveEmrRequest(New List(Of MRD_EmrRequestApprovalDto) From {
            New MRD_EmrRequestApprovalDto With {.ErnSlno = 1, .PatientNo = "P0001"}}, "Y", "ADMN", "01")

        Assert.True(saved)
        Assert.Equal(0, New MRD_EmrRequestApprovalBLL().GetEmrRequestList(day.Date, day.Date, "N", "01").Rows.Count)
        ' The approved list is queried for today rather than 5 March, so it matches the approval
        ' date stamped on save, not the request date.
        Assert.Equal({1D}, New MRD_EmrRequestApprovalBLL().GetEmrRequestList(Date.Today, Date.Today, "Y", "01").Rows.Cast(Of DataRow).Select(Function(r) CDec(r("ERN_SLNO"))).ToArray())
        Assert.Equal("ADMN", TestDb.Rows("SELECT erc_approveuscode FROM emrrequisition WHERE ern_slno = 1").Rows(0)(0))
        ' Request 2 was not in the list passed to SaveEmrRequest, so it stays waiting.
        Assert.Equal("N", TestDb.Rows("SELECT erc_approve FROM emrrequisition WHERE ern_slno = 2").Rows(0)(0))
    End Sub

End Class
