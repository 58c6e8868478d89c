' Tests the doctor on-call schedule: which rows a day's read returns for the session's hospital,
' how a save replaces a department's days, and how a single call log is stored and found. All
' tests share one fixed date, so seeded and saved rows fall on the same day.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' NSDoctorCallSheduleBLL.SaveDoctorsCallShedule replaces a department's on-call doctors
''' (DOCTORCALLSCHEDULE) for the date and the RepeatDays after it; GetDoctorShedule reads a day back
''' by rank, with the doctor's name and contact numbers.
''' </summary>
Public Class NSDoctorCallSheduleBLLTests

    ''' <summary>
    ''' Every seeded and saved row in these tests is dated on or relative to this day, passed as the
    ''' $1 parameter.
    ''' </summary>
    Private ReadOnly Day As Date = New Date(2024, 5, 10)

    <Fact>
    Public Sub DaysScheduleIsTheSessionHospitals()
        TestDb.StartPage()
        TestDb.Empty("doctorcallschedule", "doctor")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR'), ('D002', 'MEERA NAIR')")
        ' Both rows are for department 01 on the same day and differ only in hospital.
        TestDb.Exec("INSERT INTO doctorcallschedule (dcn_no, dcd_date, dcc_docode, dcc_dpcode, dcc_rank, dcc_mhcode) VALUES " &
                    "(1, $1, 'D001', '01', '1', '01'), (2, $1, 'D002', '01', '1', '02')", Day)

        Assert.Equal({"D001"}, New NSDoctorCallSheduleBLL().GetDoctorShedule(Day, "01").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DO_CODE"))).ToArray())
        ' Switching the session to hospital 02 changes the result for the same date and
        ' department, so the hospital comes from the session, not from an argument.
        TestDb.StartPage("02")
        Assert.Equal({"D002"}, New NSDoctorCallSheduleBLL().GetDoctorShedule(Day, "01").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DO_CODE"))).ToArray())
    End Sub

    <Fact>
    Public Sub ScheduleReplacesTheDaysAndIsReadBackByRank()
        TestDb.StartPage()
        TestDb.Empty("doctorcallschedule", "doctor")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_phone, doc_mobile) VALUES ('D001', 'ANIL KUMAR', '0484 22', '98470'), ('D002', 'MEERA NAIR', NULL, '98471')")
        ' Row 1 (department 01, the day itself), row 2 (department 02) and row 3 (department 01,
        ' two days later) show what a save with one repeat day removes.
        TestDb.Exec("INSERT INTO doctorcallschedule (dcn_no, dcd_date, dcc_docode, dcc_dpcode, dcc_rank, dcc_mhcode) VALUES " &
                    "(1, $1, 'D009', '01', '1', '01'), (2, $1, 'D009', '02', '1', '01'), (3, $2, 'D009', '01', '1', '01')", Day, Day.AddDays(2))
        Dim doctors As New List(Of NSDoctorCallSheduleDto) From {
            New NSDoctorCallSheduleDto With {.DoCode = "D002", .DocRank = 2}, New NSDoctorCallSheduleDto With {.DoCode = "D001", .DocRank = 1}}

        ' The day plus RepeatDays 1 covers 10 and 11 May, so two doctors over two days give four
        ' rows.
        Assert.True(New NSDoctorCallSheduleBLL().SaveDoctorsCallShedule(doctors, Day, "01", 1))

        Dim firstDay As DataTable = New NSDoctorCallSheduleBLL().GetDoctorShedule(Day, "01")
        ' Rank 1 comes first although D002 was listed first.
        Assert.Equal({"D001", "D002"}, firstDay.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DO_CODE"))).ToArray())
        Assert.Equal({"ANIL KUMAR", "MEERA NAIR"}, firstDay.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DOC_NAME"))).ToArray())
        ' Contact joins phone and mobile with a comma and a space, and is the mobile alone when
        ' the phone is null.
        Assert.Equal({"0484 22, 98470", "98471"}, firstDay.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Contact"))).ToArray())
        Assert.Equal(2, New NSDoctorCallSheduleBLL().GetDoctorShedule(Day.AddDays(1), "01").Rows.Count)
        ' Row 1 is gone. Row 2 of another department and row 3, outside the two-day range, are
        ' kept.
        Dim kept = TestDb.Rows("SELECT dcn_no FROM doctorcallschedule WHERE dcc_docode = 'D009' ORDER BY dcn_no")
        Assert.Equal({2D, 3D}, kept.Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray())
        Dim written = TestDb.Rows("SELECT dcn_no, dcc_uscode, dcc_mhcode FROM doctorcallschedule WHERE dcc_docode <> 'D009' ORDER BY dcn_no")
        ' New rows continue after the highest number 3, giving 4 to 7, and carry the session's
        ' user and hospital.
        Assert.Equal({4D, 5D, 6D, 7D}, written.Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray())
        Assert.Equal({"ADMN", "01"}, {written.Rows(0)(1), written.Rows(0)(2)})
    End Sub

    <Fact>
    Public Sub CallLoggedFromTheWardIsFoundByAdmissionNotByVisit()
        TestDb.StartPage()
        TestDb.Empty("doctorcallscheduledet")
        ' Row 4 has the same doctor, patient and visit serial 1, but another admission.
        TestDb.Exec("INSERT INTO doctorcallscheduledet (dsn_no, dsd_date, dsc_docode, dsc_dpcode, pt_no, ip_no, vsc_slno, dsc_mhcode, dsc_callstatus) " &
                    "VALUES (4, $1, 'D001', '01', 'P0001', 'IP0002', '1', '01', 'OLD')", Day)
        Dim callLog As New NSDoctorCallDetailsDto With {
            .DoCode = "D001", .DepCode = "01", .CallDate = Day, .CallTime = Day.AddHours(14).AddMinutes(5),
            .CallStatus = " answered ", .CallPurpose = "HIGH FEVER", .PatientNo = "P0001", .IPNo = "IP0001", .VisitNo = "1"}

        ' The overload that takes one call DTO logs a single call, numbered 4 + 1 = 5.
        Assert.True(New NSDoctorCallSheduleBLL().SaveDoctorsCallShedule(callLog))

        Dim ward As DataTable = New NSDoctorCallSheduleBLL().GetDoctorCalldetails(Day, "01", "D001", "P0001", "IP0001", "", "NS")
        Assert.Equal(1, ward.Rows.Count)
        Assert.Equal(5D, ward.Rows(0)("DSN_NO"))
        ' The status is trimmed and upper-cased: " answered " becomes ANSWERED.
        Assert.Equal("ANSWERED", ward.Rows(0)("DSC_CALLSTATUS"))
        Assert.Equal(Day.AddHours(14).AddMinutes(5), ward.Rows(0)("DSD_CALLTIME"))
        ' A newly logged call is stored as not attended, N.
        Assert.Equal("N", ward.Rows(0)("DSC_CALLATTENDED"))
        ' With no admission and visit 1 given, both calls match. The ward lookup with IP0001 and
        ' NS above found only the new call.
        Assert.Equal(2, New NSDoctorCallSheduleBLL().GetDoctorCalldetails(Day, "01", "D001", "P0001", "", "1").Rows.Count)
        ' The lowercase text an matches the stored ANSWERED and leaves OLD out.
        Assert.Equal({"ANSWERED"}, New NSDoctorCallSheduleBLL().GetDoctorCallStatus("an").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

End Class
