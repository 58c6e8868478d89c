' Tests for the list of rescheduled surgery bookings and for following a chain of reschedules,
' against a test database. The first test seeds bookings so that one case fits each condition, and
' exactly one booking passes. It then checks how the output columns are formatted. The second test
' follows chains from different starting points and checks a chain of another hospital code.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' NSSurgeryRescheduleListBLL.GetSurReSchPendList: the hospital's rescheduled surgery bookings
''' (THEATBOOK marked TBC_RESCHEDULE, the first of their chain) booked within the days, left out
''' once the newest booking of the chain is cancelled. GetReSchDetl follows a booking's chain of
''' reschedules (CONNECT BY), the booking first.
''' </summary>
Public Class NSSurgeryRescheduleListBLLTests

    Private ReadOnly Day As Date = New Date(2024, 12, 2, 9, 0, 0)

    <Fact>
    Public Sub ListsReschedulesWhoseNewestBookingStands()
        TestDb.StartPage()
        TestDb.Empty("theatbook", "patient", "salutation", "surmast", "doctor")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code, ptc_sex, ptn_yearage, ptn_dayage) VALUES ('P0001', 'JOHN MATHEW', 'MR', 'M', 2, 5), ('P0002', 'BINU', 'MR', 'M', 40, 0)")
        TestDb.Exec("INSERT INTO surmast (sr_code, src_desc) VALUES ('S1', 'APPENDICECTOMY')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' TB1→TB2 is a chain whose newest booking stands. In TB3→TB4 the newest booking is
        ' cancelled. TB5 is not marked as a reschedule, and TB6 is marked but dated ten days on.
        TestDb.Exec("INSERT INTO theatbook (tb_slno, tbc_resch_tbslno, pt_no, sr_code, do_code, tbc_mhcode, tbc_reschedule, tb_cancel, tbd_date) VALUES " &
                    "('TB1', NULL, 'P0001', 'S1', 'D001', '01', 'Y', 'N', $1), ('TB2', 'TB1', 'P0001', 'S1', 'D001', '01', 'Y', 'N', $2), " &
                    "('TB3', NULL, 'P0002', 'S1', 'D001', '01', 'Y', NULL, $1), ('TB4', 'TB3', 'P0002', 'S1', 'D001', '01', NULL, 'Y', $2), " &
                    "('TB5', NULL, 'P0002', 'S1', 'D001', '01', NULL, NULL, $1), ('TB6', NULL, 'P0001', 'S1', 'D001', '01', 'Y', NULL, $3)",
                    Day, Day.AddDays(3), Day.AddDays(10))

        Dim pending As DataTable = New NSSurgeryRescheduleListBLL().GetSurReSchPendList(Day.Date, Day.Date.AddDays(3))

        ' TB2 is marked and dated in range but is not listed, because it is not the head of its
        ' chain. TB3 drops out because TB4 is cancelled, and TB6 because it is out of range.
        Assert.Equal({"TB1"}, pending.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TB_SLNO"))).ToArray())
        Assert.Equal("Mr.John Mathew", pending.Rows(0)("PTNAME"))
        ' 2 years and 5 days is shown as "2Y 5D ", with a trailing space.
        Assert.Equal("2Y 5D ", pending.Rows(0)("PTAGE"))
        Assert.Equal("Appendicectomy", pending.Rows(0)("SRC_DESC"))
        ' The doctor's name is title-cased with a "Dr." prefix, and the surgery name is
        ' title-cased.
        Assert.Equal("Dr.Anil Kumar", pending.Rows(0)("DOC_NAME"))
        ' TB_CANCEL shows the listed head booking's own flag, not the flag of the newest booking.
        Assert.Equal("N", pending.Rows(0)("TB_CANCEL"))
    End Sub

    <Fact>
    Public Sub ChainOfReschedulesIsFollowedFromTheBookingOfTheHospital()
        TestDb.StartPage()
        TestDb.Empty("theatbook")
        ' TB1→TB2→TB3 is a chain in hospital 01. TB4 stands alone, and TB5→TB6 is a chain in
        ' hospital 02.
        TestDb.Exec("INSERT INTO theatbook (tb_slno, tbc_resch_tbslno, pt_no, tbc_mhcode, tbc_canremarks) VALUES " &
                    "('TB1', NULL, 'P0001', '01', 'SURGEON ON LEAVE'), ('TB2', 'TB1', 'P0001', '01', 'THEATRE BUSY'), ('TB3', 'TB2', 'P0001', '01', NULL), " &
                    "('TB4', NULL, 'P0002', '01', NULL), ('TB5', NULL, 'P0003', '02', NULL), ('TB6', 'TB5', 'P0003', '02', NULL)")
        Dim list As New NSSurgeryRescheduleListBLL

        Dim chain As DataTable = list.GetReSchDetl("TB1")

        Assert.Equal({"TB1", "TB2", "TB3"}, chain.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TB_SLNO"))).ToArray())
        ' LEVEL is the depth in the chain, counting from 1 at the starting booking.
        Assert.Equal({1, 2, 3}, chain.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("LEVEL"))).ToArray())
        Assert.Equal("THEATRE BUSY", chain.Rows(1)("TBC_CANREMARKS"))
        ' Starting at TB2 gives only TB2 and its later reschedules, so the chain is followed
        ' forward and never back to TB1.
        Assert.Equal({"TB2", "TB3"}, list.GetReSchDetl("TB2").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TB_SLNO"))).ToArray())
        ' TB5 heads a chain, but under code 02 it returns no rows. The call takes no hospital
        ' argument, so the hospital code that limits it comes from state set up outside the call.
        Assert.Equal(0, list.GetReSchDetl("TB5").Rows.Count)
    End Sub

End Class
