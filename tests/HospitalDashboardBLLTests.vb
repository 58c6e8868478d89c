' Both tests seed four visits at fixed minutes before now, two of them with started consultations,
' and call GetConsultationTAT for hospital 01. The times use localtimestamp(0), so each wait comes
' out as a whole number of minutes.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' HospitalDashboardBLL.GetConsultationTAT: the dashboard's list of the hospital's patients still
''' waiting (OP visits without a started consultation, and the lab, sample, pharmacy and dispensing
''' steps), with the minutes waited so far; nPeriod keeps only those waiting longer.
''' </summary>
Public Class HospitalDashboardBLLTests

    Private Sub PutVisits()
        TestDb.Empty("visitmast", "oppatientconsult", "patient", "patprocdreqmst", "billmast", "testresult", "samplecollection", "patdrgreqmst", "pbillmast")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptn_yearage, ptn_monthage) VALUES " &
                    "('P1', 'JOHN MATHEW', 'M', 45, 0), ('P2', 'MARY JOSE', 'F', 0, 3), ('P3', 'ANIL KUMAR', 'M', 30, 0), ('P4', 'OTHER BRANCH', 'M', 50, 0)")
        ' V4 belongs to hospital 02 and is expected in neither of hospital 01's lists.
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, pt_no, mh_code, vsd_date) VALUES " &
                    "('V1', 'P1', '01', localtimestamp(0) - interval '30 minutes'), ('V2', 'P2', '01', localtimestamp(0) - interval '60 minutes'), " &
                    "('V3', 'P3', '01', localtimestamp(0) - interval '90 minutes'), ('V4', 'P4', '02', localtimestamp(0) - interval '30 minutes')")
        ' V2 waited 60 - 45 = 15 minutes before its consultation began; V3 waited 90 - 50 = 40.
        TestDb.Exec("INSERT INTO oppatientconsult (vsc_slno, pt_no, consult_start_date) VALUES " &
                    "('V2', 'P2', localtimestamp(0) - interval '45 minutes'), ('V3', 'P3', localtimestamp(0) - interval '50 minutes')")
    End Sub

    <Fact>
    Public Sub ListsTheHospitalsPatientsStillWaitingForConsultation()
        TestDb.StartPage()
        PutVisits()

        Dim waiting As DataTable = New HospitalDashboardBLL().GetConsultationTAT("01")

        ' Without a period, only V1, which has no started consultation, is listed, with 30
        ' minutes.
        Assert.Equal(1, waiting.Rows.Count)
        Assert.Equal("OP", waiting.Rows(0)("Type"))
        Assert.Equal("P1", waiting.Rows(0)("PT_NO"))
        Assert.Equal(30D, waiting.Rows(0)("Duration"))
        Assert.Equal("JOHN MATHEW", waiting.Rows(0)("PTC_PTNAME"))
        Assert.Equal("Male", waiting.Rows(0)("Sex"))
        ' Sex M is expected as Male, and a year age of 45 as 45 Years.
        Assert.Equal("45 Years", waiting.Rows(0)("Age"))
    End Sub

    <Fact>
    Public Sub PeriodKeepsOnlyThoseWhoWaitedLongerIncludingSeen()
        TestDb.StartPage()
        PutVisits()

        ' With period 20, P1 (30) and P3 (40) stay; P2's 15 minutes is not longer than 20, so it
        ' drops out.
        Dim slow As DataTable = New HospitalDashboardBLL().GetConsultationTAT("01", 20, Nothing, "N")

        ' The rows are sorted here so that the test does not depend on the order
        ' GetConsultationTAT returns.
        Dim found = slow.Rows.Cast(Of DataRow).OrderBy(Function(r) CStr(r("PT_NO"))).Select(Function(r) CStr(r("PT_NO")) & ":" & CDec(r("Duration"))).ToArray()
        Assert.Equal({"P1:30", "P3:40"}, found)
    End Sub

End Class
