' Exercises DrugSchedulesBLL against the test database. Each fact starts with TestDb.StartPage and
' TestDb.Empty on the tables it touches, then seeds rows with raw SQL, so the numbering it expects
' follows only from those rows. Facts call the BLL through fresh instances and check both the
' returned DataTables and the stored rows, read back with TestDb.Rows. They cover frequency
' masters, a patient's medicine schedule spread from frequency times over days, and the dosage
' list.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DrugSchedulesBLL: the dosage frequency master. SaveSchedule writes a new FREQMAST row under the
''' next FM_CODE with its dose times in FREQDETL (or, for a saved one, replaces them);
''' LoadSchedule reads it back, one row per dose time in time order.
''' </summary>
Public Class DrugSchedulesBLLTests

    ''' <summary>
    ''' Builds a frequency DTO with status Y and one IPFreqDetl per hour, each at today's date plus
    ''' that many hours. Hours below 12 are labelled MORNING and the rest NIGHT, so Schedule(0,
    ''' "TWICE DAILY", 20, 8) gives 20:00 NIGHT and then 08:00 MORNING, in that order. The first
    ''' fact passes code 0 for a frequency that has no code yet.
    ''' </summary>
    Private Function Schedule(ByVal code As Double, ByVal desc As String, ParamArray hours() As Integer) As DrugSchedulesDto
        Dim dto As New DrugSchedulesDto With {.ScheduleCode = code, .ScheduleDesc = desc, .Status = "Y"}
        For Each h In hours
            ' The date part is only today's date; the assertions compare only the formatted time
            ' of day.
            dto.ScheduleTimes.Add(New IPFreqDetl With {.FMNTime = Date.Today.AddHours(h), .FMCDesc = If(h < 12, "MORNING", "NIGHT")})
        Next
        Return dto
    End Function

    ''' <summary>
    ''' The seeded frequency 4 is the highest code, so the new one must come back as 5. Saving code
    ''' 4 again then checks that its times are replaced, not added to.
    ''' </summary>
    <Fact>
    Public Sub FrequencyIsSavedUnderNextCodeAndReadBackWithItsTimes()
        TestDb.StartPage()
        TestDb.Empty("freqmast", "freqdetl")
        TestDb.Exec("INSERT INTO freqmast (fm_code, fmc_desc, fmc_status) VALUES ('4', 'ONCE DAILY', 'Y')")
        TestDb.Exec("INSERT INTO freqdetl (fm_code, fmn_time, fmc_desc) VALUES ('4', '2000-01-01 09:00', 'MORNING')")

        ' The times are passed evening first, so the ordered result on load must come from
        ' LoadSchedule itself.
        Dim code = New DrugSchedulesBLL().SaveSchedule(Schedule(0, "TWICE DAILY", 20, 8))
        ' LoadSchedule takes the code as text, and CStr(5.0) gives "5".
        Dim loaded As DataTable = New DrugSchedulesBLL().LoadSchedule(CStr(code))
        Dim changed = New DrugSchedulesBLL().SaveSchedule(Schedule(4, "ONCE AT NIGHT", 21))

        Assert.Equal(5.0, code)
        Assert.Equal(2, loaded.Rows.Count)
        Assert.Equal("TWICE DAILY", loaded.Rows(0)("SCHEDULEDESC"))
        ' The two rows come back as 08:00 AM then 08:00 PM, in time order, even though they were
        ' saved as 20 then 8. The times are returned as hh:mm AM/PM strings, not as dates.
        Assert.Equal({"08:00 AM", "08:00 PM"}, {loaded.Rows(0)("FMN_TIME"), loaded.Rows(1)("FMN_TIME")})
        Assert.Equal("NIGHT", loaded.Rows(1)("FMC_DESC"))
        ' The DTO carries no user, yet FREQMAST gets ADMN, so the user code reaches the row from
        ' outside the DTO.
        Assert.Equal("ADMN", TestDb.Rows("SELECT us_code FROM freqmast WHERE fm_code = '5'").Rows(0)(0))
        ' Saving under an existing code returns that same code rather than taking a new one.
        Assert.Equal(4.0, changed)
        Dim four = New DrugSchedulesBLL().LoadSchedule("4")
        ' One row remains: the seeded 09:00 MORNING time is gone and only the new 21:00 time is
        ' left.
        Assert.Equal(1, four.Rows.Count)
        Assert.Equal("ONCE AT NIGHT", four.Rows(0)("SCHEDULEDESC"))
        Assert.Equal("09:00 PM", four.Rows(0)("FMN_TIME"))
    End Sub

    ''' <summary>
    ''' Three masters are seeded, one with status N, with one time for code 1 and two for code 2.
    ''' The fact checks the name filter, the TIMES count, and that deleting code 2 removes its
    ''' times.
    ''' </summary>
    <Fact>
    Public Sub FrequenciesAreListedByNameAndOneIsDeletedWithItsTimes()
        TestDb.StartPage()
        TestDb.Empty("freqmast", "freqdetl")
        TestDb.Exec("INSERT INTO freqmast (fm_code, fmc_desc, fmc_status) VALUES ('1', 'ONCE DAILY', 'Y'), ('2', 'TWICE DAILY', 'Y'), ('3', 'AT NIGHT', 'N')")
        TestDb.Exec("INSERT INTO freqdetl (fm_code, fmn_time) VALUES ('1', '2000-01-01 09:00'), ('2', '2000-01-01 08:00'), ('2', '2000-01-01 20:00')")

        ' The filter "daily" is lower case while the stored names are upper case, yet both DAILY
        ' names match.
        Dim daily As DataTable = New DrugSchedulesBLL().GetScheduleList("daily")
        Dim deleted = New DrugSchedulesBLL().DeleteSchedule("2")

        ' The matches come back in name order.
        Assert.Equal({"ONCE DAILY", "TWICE DAILY"}, {daily.Rows(0)("FMC_DESC"), daily.Rows(1)("FMC_DESC")})
        Assert.Equal(2, daily.Rows.Count)
        ' TIMES counts the FREQDETL rows of a frequency: code 2 has the 08:00 and 20:00 rows, so
        ' it reads 2. It is read before the delete.
        Assert.Equal(2D, CDec(daily.Rows(1)("TIMES")))
        Assert.True(deleted)
        ' After DeleteSchedule("2") returns True, no FREQDETL row of code 2 is left.
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM freqdetl WHERE fm_code = '2'").Rows(0)(0))
        ' An empty filter is passed, and two rows are listed after the delete.
        Assert.Equal(2, New DrugSchedulesBLL().GetScheduleList("").Rows.Count)
    End Sub

    ''' <summary>
    ''' Frequency 2 doses at 08:00 and 20:00. The medicine starts on 5 March at 09:00 for 2 days, so
    ''' the fact checks the dated doses, the master row, the doctor's patient list and the removal.
    ''' </summary>
    <Fact>
    Public Sub MedicineIsScheduledAtItsFrequencyTimesForTheDaysAndRemoved()
        TestDb.StartPage()
        TestDb.Empty("freqmast", "freqdetl", "patdrugschmast", "patdrugschdetl", "patdrugiven", "meddesc", "extmedicine", "ipadmiss", "bed", "nurstation")
        TestDb.Exec("INSERT INTO freqdetl (fm_code, fmn_time) VALUES ('2', '2000-01-01 08:00'), ('2', '2000-01-01 20:00')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('IT1', 'AMOXYCILLIN 500')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, do_code, bd_code, ipd_date) VALUES ('IP1', 'P1', 'JOHN MATHEW', 'D001', 'B1', '2024-03-04'), ('IP2', 'P2', 'RAVI VARMA', 'D002', 'B1', '2024-03-04')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'N1')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('N1', 'WARD A')")
        ' IP1 already has serial 3, and IP2 has 7. The new schedule becomes "4", so the serial is
        ' counted per admission, not over all patients.
        TestDb.Exec("INSERT INTO patdrugschmast (ip_no, pdc_slno, it_code, pdc_completed) VALUES ('IP1', '3', 'IT9', 'Y'), ('IP2', '7', 'IT9', NULL)")
        ' OpnKey and the other fields set here are not checked later. PdcSlno is left empty, and
        ' SaveDrugSchedule fills it in.
        Dim medicine As New STA_ScheduleDto With {.ItemCode = "IT1", .FreqCode = "2", .Dose = 1, .DosageDesc = "1 CAP", .RouteCode = "PO", .DoCode = "D001", .OpnKey = 55}

        ' Arguments after the DTO: admission, start date, number of days, start time of day, and
        ' the nurse code that lands in pdc_nurslno.
        Dim saved = New DrugSchedulesBLL().SaveDrugSchedule(medicine, "IP1", New Date(2024, 3, 5), 2, "09:00", "N5")
        Dim doses As DataTable = New DrugSchedulesBLL().GetSchedules(New STA_ScheduleDto With {.IpNo = "IP1", .PdcSlno = medicine.PdcSlno})
        Dim patients As DataTable = New DrugSchedulesBLL().GetSchedulingList("D001", "")

        Assert.True(saved)
        Assert.Equal("4", medicine.PdcSlno)
        ' The 08:00 dose on 5 March falls before the 09:00 start and is skipped. The doses then
        ' run on to the 08:00 of 7 March, which gives 2 days × 2 times = 4 doses. These match the
        ' pdn_qty of 4.
        Assert.Equal({New Date(2024, 3, 5, 20, 0, 0), New Date(2024, 3, 6, 8, 0, 0), New Date(2024, 3, 6, 20, 0, 0), New Date(2024, 3, 7, 8, 0, 0)},
                     doses.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("PTD_DATE"))).ToArray())
        ' ITC_DESC is joined in from MEDDESC through the item code IT1. New doses start as not
        ' given ("N").
        Assert.Equal("AMOXYCILLIN 500", doses.Rows(0)("ITC_DESC"))
        Assert.Equal("N", doses.Rows(0)("PTC_GIVEN"))
        ' The master row is read straight from the table because the BLL returns only True.
        Dim mast = TestDb.Rows("SELECT pdn_qty, fm_code, pdc_nurslno, pdc_mhcode, us_code FROM patdrugschmast WHERE ip_no = 'IP1' AND pdc_slno = '4'").Rows(0)
        Assert.Equal(4D, CDec(mast("pdn_qty")))
        ' pdc_mhcode "01" and us_code ADMN are not in the DTO or the arguments, so they come from
        ' outside the call.
        Assert.Equal({"2", "N5", "01", "ADMN"}, {mast("fm_code"), mast("pdc_nurslno"), mast("pdc_mhcode"), mast("us_code")})
        ' PATDRUGSCHDETL holds two rows for this schedule, while GetSchedules lists four dated
        ' doses.
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM patdrugschdetl WHERE ip_no = 'IP1' AND pdc_slno = '4'").Rows(0)(0))
        ' Only IP1 is listed: IP2 belongs to doctor D002, not D001.
        Assert.Equal({"IP1"}, patients.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IP_NO"))).ToArray())
        ' SCHEDULED is 1 although IP1 has two PATDRUGSCHMAST rows; the seeded one is marked
        ' completed ('Y').
        Assert.Equal(1D, CDec(patients.Rows(0)("SCHEDULED")))
        ' The ward name is reached through the admission's bed B1 and that bed's station N1.
        Assert.Equal("WARD A", patients.Rows(0)("NSC_DESC"))

        ' DelDrugSchedule uses the PdcSlno that SaveDrugSchedule wrote back into the DTO.
        Assert.True(New DrugSchedulesBLL().DelDrugSchedule(medicine))
        ' Without a serial, GetSchedules finds nothing for IP1, not even the completed serial 3,
        ' which has no dose rows.
        Assert.Equal(0, New DrugSchedulesBLL().GetSchedules(New STA_ScheduleDto With {.IpNo = "IP1"}).Rows.Count)
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM patdrugschmast WHERE ip_no = 'IP1' AND pdc_slno = '4'").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' All three aliases contain "-1", including 0-0-1. Only the two with status Y are listed, so
    ''' the alias match and the status filter are both in play.
    ''' </summary>
    <Fact>
    Public Sub ActiveDosagesMatchingTheAliasAreListed()
        TestDb.StartPage()
        TestDb.Empty("dosagemast", "freqdetl")
        TestDb.Exec("INSERT INTO dosagemast (ds_code, fm_code, dsc_alias, dsc_desc, qty, dsc_status) VALUES ('1', '2', '1-0-1', 'TWICE', 2, 'Y'), ('2', '3', '1-1-1', 'THRICE', 3, 'Y'), " &
                    "('3', '2', '0-0-1', 'NIGHT', 1, 'N')")

        Dim dosages As DataTable = New DrugSchedulesBLL().GetDosageList("-1")

        Assert.Equal({"1-0-1", "1-1-1"}, dosages.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DSC_ALIAS"))).ToArray())
        ' The second row is the 1-1-1 dosage, whose stored qty is 3.
        Assert.Equal(3D, CDec(dosages.Rows(1)("QTY")))
    End Sub

End Class
