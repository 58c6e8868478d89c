' Covers recording and reading vitals, the doctor check, range settings and the BMI lookup.
' PutPatient seeds a male patient aged 45, a user, a Fahrenheit unit and two age groups bounded in
' days. The patient therefore falls in AD, and Retrieve should return AD's pulse limits. Reading
' builds a complete VitalsDto that differs only in doctor, pulse and time, so two readings on one
' day can be told apart by their pulse.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' VitalsBLL.Add records a patient's vital signs at a visit (NURSE_ASSESSMENT, next NA_SLNO) after
''' IsValid; Retrieve reads the patient's latest readings back, newest first, with the user's name
''' and the normal and panic limits of the patient's age group. Vitals without a doctor are refused.
''' </summary>
Public Class VitalsBLLTests

    Private Function Reading(ByVal doCode As String, ByVal pulse As Integer, ByVal taken As Date) As VitalsDto
        ' haveDate is True and VitalDate is set, so the stored entry time is the given hour.
        ' ENT_DATE is compared to 18:00 below.
        Return New VitalsDto With {.PatientNo = "P1", .VisitNo = "V0001", .DoCode = doCode, .UserCode = "ADMN", .Temperatue = 99.4, .Pulse = pulse,
            .SBP = 130, .DBP = 85, .SPO2 = 97, .Weight = 72.5, .haveDate = True, .VitalDate = taken, .VisitDate = taken.Date}
    End Function

    Private Sub PutPatient()
        TestDb.Empty("nurse_assessment", "users", "clinicalparam", "hospital", "patient", "pat_agegroup", "vital_normvalue")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO clinicalparam (mh_code, unit_temp) VALUES ('01', 'F')")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name) VALUES ('01', 'GENERAL HOSPITAL')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptn_yearage) VALUES ('P1', 'JOHN MATHEW', 'M', 45)")
        ' Bounds are in days: CH runs from 0 to 4380 (12 × 365) and AD starts at 4381. Age 45
        ' gives 45 × 365 = 16425 days, which lies in AD.
        TestDb.Exec("INSERT INTO pat_agegroup (ag_code, agn_llimit, agn_ulimit) VALUES ('CH', 0, 4380), ('AD', 4381, 50000)")
        ' Gender B rows. AD's pulse maximum of 100 and panic maximum of 140 are the values
        ' expected for the male patient.
        TestDb.Exec("INSERT INTO vital_normvalue (ag_code, vnc_gender, pulse_norm_min, pulse_norm_max, pulse_panic_max) VALUES ('CH', 'B', 80, 120, 160), ('AD', 'B', 60, 100, 140)")
    End Sub

    <Fact>
    Public Sub VitalsAreRecordedAndReadBackNewestFirst()
        TestDb.StartPage()
        PutPatient()
        Dim morning = Reading("D001", 88, Date.Today.AddHours(9))
        Dim evening = Reading("D001", 112, Date.Today.AddHours(18))

        Assert.True(New VitalsBLL().Add(morning))
        ' The second insert takes serial 2, which is read back through evening.SerialNo.
        Assert.True(New VitalsBLL().Add(evening))
        Dim found As DataTable = New VitalsBLL().Retrieve("P1")

        Assert.Equal("2", evening.SerialNo)
        ' Pulse 112 from the evening comes before 88 from the morning, which confirms the
        ' newest-first order.
        Assert.Equal({112D, 88D}, found.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Pulse"))).ToArray())
        Assert.Equal(99.4D, CDec(found.Rows(0)("Temperature")))
        Assert.Equal(130D, CDec(found.Rows(0)("SBP")))
        Assert.Equal(Date.Today.AddHours(18), found.Rows(0)("ENT_DATE"))
        Assert.Equal("ADMIN", found.Rows(0)("UserName"))
        Assert.Equal(100D, CDec(found.Rows(0)("PULSE_NORM_MAX")))
        Assert.Equal(140D, CDec(found.Rows(0)("PULSE_PANIC_MAX")))
        ' Stored as 01, the code seeded in both hospital and clinicalparam.
        Assert.Equal("01", TestDb.Rows("SELECT nac_mhcode FROM nurse_assessment WHERE na_slno = 2").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub VitalsWithoutDoctorAreRefused()
        TestDb.StartPage()
        PutPatient()

        ' A doctor code of one space is refused with the exact message, and no row is written.
        Dim refused = Assert.Throws(Of Exception)(Function() New VitalsBLL().Add(Reading(" ", 88, Date.Today.AddHours(9))))

        Assert.Equal("Vitals Cannot be Saved. Invalid Doctor Code.", refused.Message)
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM nurse_assessment").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub MaleLimitsWithoutAgeGroupKeepTheDefaultRange()
        TestDb.StartPage()
        PutPatient()
        ' Adds a range with no age group next to the two age group ranges from PutPatient.
        TestDb.Exec("INSERT INTO vital_normvalue (ag_code, vnc_gender, pulse_norm_min, pulse_norm_max) VALUES (NULL, 'B', 60, 100)")

        ' Saving male limits of 55 to 95 with an empty age group must leave the gender B row
        ' unchanged. The plain lookup still gives 100, and the Settings lookup for M gives 95.
        Assert.True(New VitalsBLL().UpdateVitalsRange(New VitalSettingsDto With {.AgrGroupCode = "", .Gender = "M", .PulseNormalValMin = 55, .PulseNormalValMax = 95, .UserCode = "ADMN"}))

        Assert.Equal(100D, CDec(New VitalsBLL().GetVitalsRange("").Rows.Cast(Of DataRow).Single()("PULSE_NORM_MAX")))
        Assert.Equal(95D, CDec(New VitalsBLL().GetVitalsRange("", "", "M", "Settings").Rows.Cast(Of DataRow).Single()("PULSE_NORM_MAX")))
    End Sub

    <Fact>
    Public Sub FollowUpBmiComesFromTheDoctorsEarlierVisit()
        TestDb.StartPage()
        PutPatient()
        ' An earlier assessment by D001 for visit V0001, with BMI 24.5.
        TestDb.Exec("INSERT INTO nurse_assessment (na_slno, pt_no, do_code, vsc_slno, bmi) VALUES (1, 'P1', 'D001', 'V0001', 24.5)")

        ' The request is for visit V0002 with Y, yet the BMI is expected from the doctor's earlier
        ' visit V0001.
        Dim bmi As DataTable = New VitalsBLL().GetBMIDetails("P1", "V0002", "D001", "Y")

        Assert.Equal(24.5D, CDec(bmi.Rows.Cast(Of DataRow).Single()("BMI")))
    End Sub

End Class
