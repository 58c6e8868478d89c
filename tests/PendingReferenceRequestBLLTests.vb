' Checks PendingReferenceRequestBLL against seeded reference requests by listing them, closing one
' and converting requests to cross visits. The listing test closes a request through the BLL and
' lists again, so closing is checked both in the list and in the table. The Requests helper
' reduces a result to its REQSLNO values in row order, so each assertion on it also checks the
' order.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PendingReferenceRequestBLL.GetPendingRequest lists the open doctor-to-doctor reference requests
''' (VISITREQMAST, neither closed nor cancelled) by visit date, of both or one visit type;
''' CloseRequest closes them, which takes them off the list; ConvertCrossVisit closes one under a new
''' cross-visit number (GEN_CROSSVISIT_SLNO) and opens the PATCROSSVISIT row.
''' </summary>
Public Class PendingReferenceRequestBLLTests

    Private Shared Function Requests(ByVal table As DataTable) As String()
        Return table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("REQSLNO"))).ToArray()
    End Function

    <Fact>
    Public Sub OpenRequestsAreListedUntilClosed()
        TestDb.StartPage()
        TestDb.Empty("visitreqmast", "doctor", "patient", "salutation", "ipadmiss", "nurstation", "bed")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P0001', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR'), ('D002', 'MEERA NAIR')")
        ' R1 (outpatient, visit on 6 March, type U) and R2 (inpatient, visit on 4 March, no type)
        ' are open. R3 is closed and R4 is cancelled, so only R2 then R1 are pending.
        TestDb.Exec("INSERT INTO visitreqmast (vrq_slno, pt_no, do_code, vrc_reqby, vsc_type, vrd_visitdate, vrd_date, vrc_close, vrc_cancel, vrc_reqtype) VALUES " &
                    "('R1', 'P0001', 'D002', 'D001', 'O', '2024-03-06', '2024-03-05', NULL, NULL, 'U'), ('R2', 'P0001', 'D002', 'D001', 'I', '2024-03-04', '2024-03-04', NULL, NULL, NULL), " &
                    "('R3', 'P0001', 'D002', 'D001', 'O', '2024-03-02', '2024-03-01', 'Y', NULL, NULL), ('R4', 'P0001', 'D002', 'D001', 'O', '2024-03-02', '2024-03-01', NULL, 'Y', NULL)")

        Dim pending As DataTable = New PendingReferenceRequestBLL().GetPendingRequest()
        Dim toOp As DataTable = New PendingReferenceRequestBLL().GetPendingRequest("O")
        ' CloseRequest takes a list of requests and records each one's UserCode as the closer.
        Dim closed = New PendingReferenceRequestBLL().CloseRequest(New List(Of PendingReferenceRequestDto) From {New PendingReferenceRequestDto With {.VrqSlNo = "R2", .UserCode = "ADMN"}})
        Dim afterClose As DataTable = New PendingReferenceRequestBLL().GetPendingRequest()

        Assert.Equal({"R2", "R1"}, Requests(pending))
        ' PTNAME joins the salutation alias and the name with a space. REQTODOC is the do_code
        ' doctor and REQBYDOC is the vrc_reqby doctor.
        Assert.Equal("Mr. JOHN MATHEW", pending.Rows(1)("PTNAME"))
        Assert.Equal("MEERA NAIR", pending.Rows(1)("REQTODOC"))
        Assert.Equal("ANIL KUMAR", pending.Rows(1)("REQBYDOC"))
        ' Request type U reads as Urgent, and a NULL type reads as Routine.
        Assert.Equal("Urgent", pending.Rows(1)("REQUESTTYPE"))
        Assert.Equal("Routine", pending.Rows(0)("REQUESTTYPE"))
        Assert.Equal({"R1"}, Requests(toOp))
        Assert.True(closed)
        Assert.Equal({"R1"}, Requests(afterClose))
        Dim row = TestDb.Rows("SELECT vrc_close, vrc_closeduscode FROM visitreqmast WHERE vrq_slno = 'R2'").Rows(0)
        Assert.Equal("Y", row("vrc_close"))
        Assert.Equal("ADMN", row("vrc_closeduscode"))
    End Sub

    <Fact>
    Public Sub RequestIsConvertedToACrossVisit()
        TestDb.StartPage()
        TestDb.Empty("visitreqmast", "patcrossvisit")
        TestDb.Exec("INSERT INTO visitreqmast (vrq_slno, pt_no, do_code, vsc_type) VALUES ('R1', 'P0001', 'D002', 'I'), ('R2', 'P0002', 'D002', 'I')")
        ' One BLL instance converts both requests in turn, and their serials come out consecutive.
        Dim requests As New PendingReferenceRequestBLL

        For Each request In {"R1", "R2"}
            Assert.True(requests.ConvertCrossVisit(New PendingReferenceRequestDto With {.VrqSlNo = request, .CvcVrqSlNo = request, .DoCode = "D002", .CvDate = Date.Today,
                .CvCode = "WWW", .IpNo = "IP" & request, .CvStatus = "P", .CvcIPOP = "I", .UserCode = "ADMN", .MultiHospitalCode = "01"}))
        Next

        ' The expected serials are the current year followed by 000001 and 000002. The same number
        ' goes to the request's vsc_slno, read as text, and to patcrossvisit's cv_slno, read as a
        ' number.
        Dim first = Date.Today.Year & "000001", second = Date.Today.Year & "000002"
        Dim closed = TestDb.Rows("SELECT vrc_close, vsc_slno FROM visitreqmast ORDER BY vrq_slno")
        Assert.Equal({"Y", "Y"}, closed.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("vrc_close"))).ToArray())
        Assert.Equal({first, second}, closed.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("vsc_slno"))).ToArray())
        Dim visits = TestDb.Rows("SELECT cv_slno, ip_no, cvc_vrqslno, cv_date FROM patcrossvisit ORDER BY cv_slno")
        Assert.Equal({CDec(first), CDec(second)}, visits.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("cv_slno"))).ToArray())
        ' ip_no, cvc_vrqslno and cv_date are taken from the DTO's IpNo, CvcVrqSlNo and CvDate.
        Assert.Equal("IPR2", visits.Rows(1)("ip_no"))
        Assert.Equal("R2", visits.Rows(1)("cvc_vrqslno"))
        Assert.Equal(Date.Today, visits.Rows(1)("cv_date"))
    End Sub

End Class
