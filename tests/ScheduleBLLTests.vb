' Checks that GetScheduleForDoctor keeps only the uncancelled days of uncancelled schedules for
' the requested doctors inside the date range, and shows their names and titles in title case.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' ScheduleBLL.GetScheduleForDoctor lists the consultation days of the given doctors' appointment
''' schedules in a period (DOCAPPSCHEDULEMAST/DETL) with their times, slot length and OPD, leaving
''' out cancelled days and other doctors; GetScheduleDuration gives a schedule's slot length.
''' </summary>
Public Class ScheduleBLLTests

    <Fact>
    Public Sub DoctorsScheduleDaysAreListedWithTheirTimes()
        TestDb.StartPage()
        TestDb.Empty("docappschedulemast", "docappscheduledetl", "opdmaster", "doctor", "speciality")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'ANIL KUMAR', '01'), ('D002', 'MEERA NAIR', '01'), ('D003', 'BINU JOSE', '01')")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc) VALUES ('01', 'GENERAL MEDICINE')")
        TestDb.Exec("INSERT INTO opdmaster (opdc_code, opdc_desc, opdc_alias, opc_tokenbased) VALUES ('OPD1', 'MAIN OPD', 'MOPD', 'N')")
        TestDb.Exec("INSERT INTO docappschedulemast (doc_slno, doc_cancel, mh_code, opdc_code, don_duration, doc_schtitle, dod_con_from, dod_con_to) VALUES " &
                    "('S1', 'N', '01', 'OPD1', 15, 'MORNING CLINIC', '2024-06-03 09:00', '2024-06-03 13:00'), " &
                    "('S2', 'Y', '01', 'OPD1', 10, 'CANCELLED CLINIC', '2024-06-03 14:00', '2024-06-03 16:00')")
        ' Only two rows should survive: D001 on 3 June under S1 and D002 on 4 June. D001's 4 June
        ' is cancelled, its 20 June is past the range, its S2 day belongs to a cancelled schedule
        ' and D003 was not asked for.
        TestDb.Exec("INSERT INTO docappscheduledetl (doc_slno, do_code, dod_date, doc_cancel) VALUES " &
                    "('S1', 'D002', '2024-06-04', 'N'), ('S1', 'D001', '2024-06-03', 'N'), ('S1', 'D001', '2024-06-04', 'Y'), ('S1', 'D001', '2024-06-20', 'N'), " &
                    "('S2', 'D001', '2024-06-03', 'N'), ('S1', 'D003', '2024-06-03', 'N')")

        ' Doctor codes go in as one comma-separated string; the last argument matches mh_code of
        ' the schedules.
        Dim days As DataTable = New ScheduleBLL().GetScheduleForDoctor("D001,D002", New Date(2024, 6, 1), New Date(2024, 6, 10), "01")
        Dim duration = New ScheduleBLL().GetScheduleDuration("S1")

        ' Dates come back as text in day/month/year form.
        Assert.Equal({"D001 03/06/2024", "D002 04/06/2024"}, days.Rows.Cast(Of DataRow).Select(Function(r) r("DocCode") & " " & r("datestring")).ToArray())
        Assert.Equal("ANIL KUMAR", days.Rows(0)("DocName"))
        Assert.Equal("General Medicine", days.Rows(0)("Speciality"))
        Assert.Equal("Main Opd", days.Rows(0)("OPDescription"))
        Assert.Equal("Morning Clinic", days.Rows(0)("ScheduleTitle"))
        Assert.Equal(New Date(2024, 6, 3, 9, 0, 0), days.Rows(0)("FromTime"))
        ' The slot length is don_duration of the schedule, 15 for S1, also returned as a Long by
        ' GetScheduleDuration.
        Assert.Equal(15D, CDec(days.Rows(0)("SlotDuation")))
        Assert.Equal(15L, duration)
    End Sub

End Class
