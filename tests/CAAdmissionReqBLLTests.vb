' Seeds four admission requests, lists the open ones for '01', closes one through
' UpdateAdmissionRequisition and lists again, so the second listing depends on the update running
' between the two reads. Every table read is emptied first, so expected rows come only from these
' inserts.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CAAdmissionReqBLL: the unit's open admission requests (VISITREQMAST type 'A', neither closed nor
''' cancelled), oldest first, with both doctors and whether the final admission assessment is done;
''' UpdateAdmissionRequisition closes the ones handled, which then leave the list.
''' </summary>
Public Class CAAdmissionReqBLLTests

    <Fact>
    Public Sub OpenRequestsAreListedAndClosedOnesLeaveTheList()
        TestDb.StartPage()
        TestDb.Empty("visitreqmast", "patient", "doctor", "salutation", "patientassessment", "obregistration")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P1', 'JOHN MATHEW', 'MR'), ('P2', 'RAVI VARMA', 'MR')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR'), ('D002', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO patientassessment (pt_no, pan_code, pac_finalassessment, pac_assreasoncode) VALUES ('P2', 17, 'Y', 'AD')")
        ' R3 is already closed and R4 belongs to '02', so only R1 and R2 may be listed; R2's
        ' request time, 09:00, is earlier than R1's 11:00 on the same day.
        TestDb.Exec("INSERT INTO visitreqmast (vrq_slno, vrd_date, pt_no, do_code, vrc_reqby, vsc_type, vrc_mhcode, vrd_visitdate, vrc_close, vrc_cancel) VALUES " &
                    "('R1', '2024-06-05 11:00', 'P1', 'D001', 'D002', 'A', '01', '2024-06-06', NULL, NULL), " &
                    "('R2', '2024-06-05 09:00', 'P2', 'D001', 'D002', 'A', '01', '2024-06-05', NULL, NULL), " &
                    "('R3', '2024-06-04 09:00', 'P1', 'D001', 'D002', 'A', '01', '2024-06-04', 'Y', NULL), " &
                    "('R4', '2024-06-04 10:00', 'P1', 'D001', 'D002', 'A', '02', '2024-06-04', NULL, NULL)")

        Dim open As DataTable = New CAAdmissionReqBLL().GetAdmissionRequisition("01")
        ' The DTO carries only the serial and closing user; the close flag and closing date are
        ' expected to be filled by the update.
        Dim closed = New CAAdmissionReqBLL().UpdateAdmissionRequisition(New List(Of AdmissionRequisitionDto) From {New AdmissionRequisitionDto With {.VRQ_SLNO = "R2", .VRC_CLOSEDUSCODE = "ADMN"}})
        Dim stillOpen As DataTable = New CAAdmissionReqBLL().GetAdmissionRequisition("01")

        ' R2 comes first as the older request, though inserted after R1.
        Assert.Equal({"R2", "R1"}, open.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VRQ_SLNO"))).ToArray())
        Assert.Equal("Ravi Varma", open.Rows(0)("PTC_PTNAME"))
        ' R2's patient has a final assessment 'Y' row, giving 'Y'; R1's patient has none, giving
        ' 'N'.
        Assert.Equal("Y", open.Rows(0)("Assessmnt"))
        Assert.Equal("N", open.Rows(1)("Assessmnt"))
        ' do_code is shown as the referring doctor and vrc_reqby as the doctor referred to.
        Assert.Equal("ANIL KUMAR", open.Rows(1)("RefferedBy"))
        Assert.Equal("MEERA NAIR", open.Rows(1)("RefferedTo"))
        ' The visit date comes back as day/month/year text.
        Assert.Equal("06/06/2024", open.Rows(1)("VRD_VISITDATE"))
        Assert.True(closed)
        Assert.Equal({"R1"}, stillOpen.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VRQ_SLNO"))).ToArray())
        Dim row = TestDb.Rows("SELECT vrc_close, vrc_closeduscode, vrd_closeddate FROM visitreqmast WHERE vrq_slno = 'R2'").Rows(0)
        Assert.Equal("Y", row("vrc_close"))
        Assert.Equal("ADMN", row("vrc_closeduscode"))
        ' Only the date part is compared, as the closing time is whenever the update ran.
        Assert.Equal(Date.Today, CDate(row("vrd_closeddate")).Date)
    End Sub

End Class
