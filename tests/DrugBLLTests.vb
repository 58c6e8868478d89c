' Tests DrugBLL by scheduling one drug for an inpatient and reading it back with direct SQL and
' GetDrugScheduledToday. The schedule uses today's date, so the expected dose times are built from
' Date.Today and not from fixed dates. The frequency and dosage masters are seeded first, because
' the BLL reads the dose times from FREQDETL.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DrugBLL.InsertDrugScheduling: a doctor schedules a drug for an inpatient. The schedule goes to
''' PATDRUGSCHMAST (serial 0001, 0002 ... per admission), the frequency's dose times (FREQDETL,
''' filled in by the BLL when the page gives none) to PATDRUGSCHDETL and one dose to give per time
''' and day to PATDRUGIVEN; GetDrugScheduledToday lists today's schedules back.
''' </summary>
Public Class DrugBLLTests

    <Fact>
    Public Sub ScheduledDrugIsWrittenWithItsDosesAndListedForToday()
        TestDb.StartPage()
        TestDb.Empty("patdrugschmast", "patdrugschdetl", "patdrugiven", "patdrgreqmst", "patdrgreqdet", "freqdetl", "dosagemast", "meddesc", "medgencomb", "extmedicine", "users", "pharmacysettings")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, cm_code) VALUES ('I01', 'PARACETAMOL 500MG', 'G1')")
        TestDb.Exec("INSERT INTO medgencomb (cm_code, cmc_desc) VALUES ('G1', 'PARACETAMOL')")
        ' Frequency F2 has two times, 08:00 and 20:00. Only the time of day is used, because the
        ' doses are expected on today's date and not on 2000-01-01.
        TestDb.Exec("INSERT INTO freqdetl (fm_code, fmc_desc, fmn_time) VALUES ('F2', 'MORNING', '2000-01-01 08:00'), ('F2', 'NIGHT', '2000-01-01 20:00')")
        TestDb.Exec("INSERT INTO dosagemast (ds_code, dsc_desc, qty, duration, durtype) VALUES ('3', '1-0-1', 2, 1, 'D')")
        ' GetDrugScheduledToday works from the current date, so the schedule must start today.
        Dim today = Date.Today
        ' The schedule starts at 07:00, before the first 08:00 time, so the first dose falls on
        ' today at 08:00.
        Dim schedule As New DrugScheduleMasterDto With {.IP_NO = "IP1", .PT_NO = "P001", .DO_CODE = "D001", .US_CODE = "ADMN", .MultiHospitalCode = "01", .ScheduleDate = today.AddHours(7)}
        ' 2 days × 2 times a day gives TotalToGive 4, the quantity stored on the master and the
        ' number of dose rows expected.
        schedule.DrugItem.Add(New DrugScheduleItem With {.ItemCode = "I01", .FreqCode = "F2", .DosageMastDSCode = "3", .DosageDesc = "1-0-1", .Qty = 1, .DoseQty = 1,
                                                         .DaysToGive = 2, .TotalToGive = 4, .PeriodType = "D", .MR_CODE = 1, .ScheduleTime = today.AddHours(7)})

        Dim saved = New DrugBLL().InsertDrugScheduling(schedule)
        Dim listed As DataTable = New DrugBLL().GetDrugScheduledToday("IP1")

        Assert.True(saved)
        Dim master = TestDb.Rows("SELECT pdc_slno, it_code, fm_code, pdn_qty, pdn_days, do_code, pdc_mhcode FROM patdrugschmast WHERE ip_no = 'IP1'")
        Assert.Equal(1, master.Rows.Count)
        ' The first schedule of the admission gets the four-digit serial "0001".
        Assert.Equal("0001", master.Rows(0)("pdc_slno"))
        Assert.Equal("F2", master.Rows(0)("fm_code"))
        Assert.Equal(4D, master.Rows(0)("pdn_qty"))
        ' One detail row is stored for each F2 time, so there are 2.
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM patdrugschdetl WHERE ip_no = 'IP1' AND pdc_slno = '0001'").Rows(0)(0))
        Dim doses = TestDb.Rows("SELECT ptd_date FROM patdrugiven WHERE ip_no = 'IP1' AND pdc_slno = '0001' AND it_code = 'I01' ORDER BY ptd_date")
        ' The four doses are today 08:00, today 20:00, tomorrow 08:00 and tomorrow 20:00.
        Assert.Equal({today.AddHours(8), today.AddHours(20), today.AddDays(1).AddHours(8), today.AddDays(1).AddHours(20)},
                     {doses.Rows(0)(0), doses.Rows(1)(0), doses.Rows(2)(0), doses.Rows(3)(0)})
        Assert.Equal(1, listed.Rows.Count)
        Assert.Equal("PARACETAMOL 500MG", listed.Rows(0)("ITC_DESC"))
        Assert.Equal("PARACETAMOL", listed.Rows(0)("CMC_DESC"))
        ' SCHEDULEDBY shows the user's name, ADMIN, not the code ADMN.
        Assert.Equal("ADMIN", listed.Rows(0)("SCHEDULEDBY"))
        ' The start date is the first dose time in the form dd/MM/yyyy HH:mm:ss.
        Assert.Equal(today.ToString("dd/MM/yyyy") & " 08:00:00", listed.Rows(0)("SCHEDULESTARTDATE"))
    End Sub

End Class
