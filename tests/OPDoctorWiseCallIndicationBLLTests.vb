' The range is three days starting 12 May 2025. FillDate and loaddata must both give one row per
' day, both ends included, labelled dd/MM/yyyy. The save between them must replace only the
' on-call rows inside the range.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' OPDoctorWiseCallIndicationBLL: the on-call doctor of each day. FillDate gives the days of the range,
''' SaveDoctorWiseCallIndication replaces the range's on-call rows (DOCTORONCALL) with the days that
''' name a doctor, and loaddata gives each day of the range with its doctor.
''' </summary>
Public Class OPDoctorWiseCallIndicationBLLTests

    Private ReadOnly Day As Date = New Date(2025, 5, 12)

    <Fact>
    Public Sub OnCallDoctorsReplaceTheRangeAndAreShownPerDay()
        TestDb.StartPage()
        TestDb.Empty("doctoroncall", "doctor")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR'), ('D002', 'MEERA NAIR'), ('D009', 'OLD DOCTOR')")
        ' Seeded D009 rows: 13 May lies inside the range and must be replaced, while 17 May lies
        ' outside it and must survive.
        TestDb.Exec("INSERT INTO doctoroncall (doc_slno, dod_date, do_code) VALUES ('X1', $1, 'D009'), ('X2', $2, 'D009')", Day.AddDays(1), Day.AddDays(5))
        Dim bll As New OPDoctorWiseCallIndicationBLL()
        Assert.Equal({"12/05/2025", "13/05/2025", "14/05/2025"}, bll.FillDate(Day, Day.AddDays(2)).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("LBLDATE"))).ToArray())
        Dim onCall As New List(Of OPDoctorWiseCallIndicationDto) From {
            New OPDoctorWiseCallIndicationDto With {.DOD_DATE = Day, .DO_CODE = "D001"},
            New OPDoctorWiseCallIndicationDto With {.DOD_DATE = Day.AddDays(1), .DO_CODE = "D002"},
            New OPDoctorWiseCallIndicationDto With {.DOD_DATE = Day.AddDays(2), .DO_CODE = ""}}

        Assert.True(bll.SaveDoctorWiseCallIndication(onCall, Day, Day.AddDays(2)))

        Dim days As DataTable = bll.loaddata(Day, Day.AddDays(2))
        Assert.Equal({"12/05/2025", "13/05/2025", "14/05/2025"}, days.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("LBLDATE"))).ToArray())
        Assert.Equal({"D001", "D002", Nothing}, days.Rows.Cast(Of DataRow).Select(Function(r) If(IsDBNull(r("DOCODE")), Nothing, CStr(r("DOCODE")))).ToArray())
        Assert.Equal({"ANIL KUMAR", "MEERA NAIR"}, {days.Rows(0)("DOCNAME"), days.Rows(1)("DOCNAME")})
        ' DOC_CANCEL is "N" on every day, the day without a doctor included.
        Assert.Equal({"N", "N", "N"}, days.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DOC_CANCEL"))).ToArray())
        ' Ordered by date, 12 and 13 May now hold D001 and D002. The 17 May D009 row is the only
        ' old row left.
        Assert.Equal({"D001", "D002", "D009"}, TestDb.Rows("SELECT do_code FROM doctoroncall ORDER BY dod_date").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' mh_code '01' and us_code 'ADMN' are not set on the DTOs, yet the saved row carries them.
        Assert.Equal({"01", "ADMN"}, TestDb.Rows("SELECT mh_code, us_code FROM doctoroncall WHERE do_code = 'D001'").Rows(0).ItemArray)
    End Sub

End Class
