' Checks the nursing station's vital sign chart. The first test seeds the hospital, ward, bed,
' user, temperature unit, patient and admission, plus two age groups with their pulse ranges. It
' then saves two readings and reads the chart back. The second test writes a reading straight into
' patvitalsigns and asks for chosen columns only. Reading varies only the hour and the pulse, so
' each chart row can be told apart by its pulse.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IPVitalSignsBLL: the nursing station records a patient's vital signs (PATVITALSIGNS, serial from
''' GEN_VITAL_SLNO) and reads the admission's latest readings back, newest first, each with the
''' normal and panic ranges of the patient's age group (GetDataForNursingStationVitals).
''' </summary>
Public Class IPVitalSignsBLLTests

    ''' <summary>
    ''' Both readings are dated today at the given hour; 8 and 14 give a morning and an afternoon
    ''' reading whose order the test checks.
    ''' </summary>
    Private Function Reading(ByVal hour As Integer, ByVal pulse As Integer) As VitalsDto
        Return New VitalsDto With {.IpNo = "IP1", .DoCode = "D001", .UserCode = "N01", .MultiHospitalCode = "01", .DataFrom = "N", .haveDate = True,
            .VitalDate = Date.Today.AddHours(hour), .Temperatue = 99.2, .Pulse = pulse, .Respiration = 18, .SBP = 130, .DBP = 85, .SPO2 = 96}
    End Function

    <Fact>
    Public Sub ReadingsAreSavedAndShownNewestFirstWithTheAgeGroupsRanges()
        TestDb.StartPage()
        TestDb.Empty("patvitalsigns", "users", "clinicalparam", "patient", "ipadmiss", "pat_agegroup", "vital_normvalue", "hospital", "bed", "nurstation")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name) VALUES ('01', 'GENERAL HOSPITAL')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('NS1', 'WARD A')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'NS1')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('N01', 'SISTER ANNIE')")
        TestDb.Exec("INSERT INTO clinicalparam (mh_code, unit_temp) VALUES ('01', 'F')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptn_yearage) VALUES ('P1', 'JOHN MATHEW', 'M', 45)")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, ptc_sex, ptn_yearage, ipc_mhcode, bd_code) VALUES ('IP1', 'P1', 'JOHN MATHEW', 'M', 45, '01', 'B1')")
        ' The patient's age is 45 and the expected ranges, 100 and 140, are those of the AD row,
        ' so the age must fall within AD's limits rather than CH's.
        TestDb.Exec("INSERT INTO pat_agegroup (ag_code, agn_llimit, agn_ulimit) VALUES ('CH', 0, 4380), ('AD', 4381, 50000)")
        TestDb.Exec("INSERT INTO vital_normvalue (ag_code, vnc_gender, pulse_norm_min, pulse_norm_max, pulse_panic_max) VALUES ('CH', 'B', 80, 120, 160), ('AD', 'B', 60, 100, 140)")
        Dim vitals As New IPVitalSignsBLL

        Assert.True(vitals.SaveNSVitalSigns(Reading(8, 72)))
        Assert.True(vitals.SaveNSVitalSigns(Reading(14, 104)))
        Dim chart As DataTable = vitals.GetDataForNursingStationVitals("IP1")

        ' The 14:00 reading with pulse 104 comes before the 08:00 reading with pulse 72.
        Assert.Equal({104D, 72D}, chart.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Pulse"))).ToArray())
        Assert.Equal(Date.Today.AddHours(14), chart.Rows(0)("VTD_DATE"))
        Assert.Equal(99.2D, chart.Rows(0)("Temperature"))
        Assert.Equal("SISTER ANNIE", chart.Rows(0)("UserName"))
        Assert.Equal(100D, chart.Rows(0)("PULSE_NORM_MAX"))
        Assert.Equal(140D, chart.Rows(0)("PULSE_PANIC_MAX"))
    End Sub

    <Fact>
    Public Sub LatestReadingsOfAColumnListWithSpacesAreShown()
        TestDb.StartPage()
        TestDb.Empty("patvitalsigns", "users")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('N01', 'SISTER ANNIE')")
        TestDb.Exec("INSERT INTO patvitalsigns (vt_slno, ip_no, vtd_date, us_code, vtc_vitalfrom, vtn_pulse, vtc_bowelwash) VALUES ('1', 'IP1', now(), 'N01', 'N', 72, 'Y')")

        ' The column list has a space after the comma; the result has one row per named column, in
        ' the list's order, with each column name beside its value.
        Dim found As DataTable = New IPVitalSignsBLL().RetrieveTopNRowsOfNSVitals("IP1", "VTN_PULSE, VTC_BOWELWASH")

        Assert.Equal({"VTN_PULSE|72", "VTC_BOWELWASH|Y"}, found.Rows.Cast(Of DataRow).Select(Function(r) r("VITALNAME") & "|" & r("VITALVALUE")).ToArray())
    End Sub

End Class
