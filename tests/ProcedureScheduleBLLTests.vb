' Seeds a twice-daily frequency, one procedure, an admission and its salutation, then schedules
' that procedure for two days through ProcedureScheduleBLL. It reads the schedule back twice: once
' as today's summary row and once as the list of individual doses. The asserts check that the
' serial, the dose count, the start and end times, the dose times and the patient name all agree.
' Both reads depend on the insert having already run within the same test.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' ProcedureScheduleBLL.InsertProcedureScheduling schedules a nursing procedure for an admitted
''' patient at the times of its frequency (FREQDETL) for PNN_DAYS days: PATNURSCHMAST with
''' PATNURSCHDETL and one pending PATNURPROGIVEN dose per day and time. GetProcedureScheduledToday
''' and GetProcedureScheduledList read the schedule and its doses back.
''' </summary>
Public Class ProcedureScheduleBLLTests

    <Fact>
    Public Sub ProcedureIsScheduledAtItsFrequencyTimesAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("patnurschmast", "patnurschdetl", "patnurprogiven", "freqmast", "freqdetl", "prodescription", "patprocdreqmst", "ipadmiss", "salutation")
        TestDb.Exec("INSERT INTO freqmast (fm_code, fmc_desc) VALUES ('BD', 'TWICE DAILY')")
        ' The two BD times are inserted with 20:00 first and both carry an arbitrary date. The
        ' asserts below expect the doses in clock order, 08:00 then 20:00, taken from the time
        ' part only and laid onto today and tomorrow.
        TestDb.Exec("INSERT INTO freqdetl (fm_code, fmc_desc, fmn_time) VALUES ('BD', 'TWICE DAILY', '2000-01-01 20:00'), ('BD', 'TWICE DAILY', '2000-01-01 08:00')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('N01', 'WOUND DRESSING')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, sa_code) VALUES ('IP100', 'P0001', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.')")
        Dim schedule As New ProcedureScheduleDto With {.IP_NO = "IP100", .PD_CODE = "N01", .FM_CODE = "BD", .PNN_DAYS = "2", .DO_CODE = "D001", .OU_CODE = "W1"}

        Dim saved = New ProcedureScheduleBLL().InsertProcedureScheduling(New List(Of ProcedureScheduleDto) From {schedule})
        Dim today As DataTable = New ProcedureScheduleBLL().GetProcedureScheduledToday("IP100")
        Dim doses As DataTable = New ProcedureScheduleBLL().GetProcedureScheduledList("IP100", "ALLREQUEST")

        Dim day = Date.Today.ToString("dd/MM/yyyy")
        Dim nextDay = Date.Today.AddDays(1).ToString("dd/MM/yyyy")
        Assert.True(saved)
        ' The schedule tables were emptied first, so this first schedule gets serial 1, and the
        ' serial is written back into the DTO that was passed in.
        Assert.Equal("1", schedule.PNC_SLNO)
        Assert.Equal(1, today.Rows.Count)
        Assert.Equal("WOUND DRESSING", today.Rows(0)("PDC_DESC"))
        Assert.Equal("TWICE DAILY", today.Rows(0)("FMC_DESC"))
        ' Four doses come from the two days of PNN_DAYS times the two BD times (2 × 2).
        Assert.Equal(4D, CDec(today.Rows(0)("PNN_GIVEDAYS")))
        Assert.Equal("N", today.Rows(0)("Billed"))
        ' The start is the earliest dose (today 08:00) and the end is the latest (tomorrow 20:00).
        ' Both are shown on a 12-hour clock and lower-cased here so the AM/PM casing doesn't
        ' matter.
        Assert.Equal(day & " 08:00:00 am", today.Rows(0)("ScheduleStartDate").ToString().ToLower())
        Assert.Equal(nextDay & " 08:00:00 pm", today.Rows(0)("ScheduleEndDate").ToString().ToLower())
        Assert.Equal({day & " 08:00:00", day & " 20:00:00", nextDay & " 08:00:00", nextDay & " 20:00:00"},
                     doses.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PTD_DATE24HRS"))).ToArray())
        ' The name combines the salutation alias 'MR.' with 'JOHN MATHEW', both title-cased.
        Assert.Equal("Mr. John Mathew", doses.Rows(0)("PTC_PTNAME"))
        Assert.Equal("N", doses.Rows(3)("PNC_GIVEN"))
    End Sub

End Class
