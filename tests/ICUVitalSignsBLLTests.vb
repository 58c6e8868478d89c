' Exercises ICUVitalSignsBLL against the test database. Each fact empties PATVITALSIGNS and saves
' readings through SaveNSVitalSigns. It then reads them back through GetVitalSigns or by direct
' SQL through TestDb. Reading builds every DTO for the same admission, doctor and hospital on the
' current day, so the facts differ only in hour, pulse and serial.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' ICUVitalSignsBLL: the ICU chart's vital signs are saved into PATVITALSIGNS (new readings
''' numbered by GEN_VITAL_SLNO, a reading with its VTSLNO corrected in place) and read back for the
''' admission over a time span.
''' </summary>
Public Class ICUVitalSignsBLLTests

    ''' <summary>
    ''' Midnight today, the base for every reading time and the start of the span read back.
    ''' </summary>
    Private ReadOnly Day As Date = Date.Today

    ''' <summary>
    ''' A fractional hour is kept, so 14.5 gives 14:30, and the first fact checks that this time
    ''' comes back unchanged.
    ''' </summary>
    Private Function Reading(ByVal hour As Double, ByVal pulse As Integer) As ICUVitalSignsDto
        Return New ICUVitalSignsDto With {.IpNo = "IP1", .DoCode = "D001", .UserCode = "ADMN", .MultiHospitalCode = "01", .DataFrom = "I",
            .haveDate = True, .VitalDate = Day.AddHours(hour), .SBP = 120, .DBP = 80, .Pulse = pulse, .Respiration = 18, .Temperatue = 98.6, .SPO2 = 97}
    End Function

    <Fact>
    Public Sub ReadingsAreSavedAndReadBackForTheAdmission()
        TestDb.StartPage()
        TestDb.Empty("patvitalsigns")

        Assert.True(New ICUVitalSignsBLL().SaveNSVitalSigns(New List(Of ICUVitalSignsDto) From {Reading(8, 72), Reading(14.5, 88)}, "I"))
        ' The span from midnight to 23:00 covers both the 08:00 and the 14:30 reading.
        Dim chart As DataTable = New ICUVitalSignsBLL().GetVitalSigns("IP1", Day, Day.AddHours(23))

        ' Rows are sorted by time because the order GetVitalSigns returns them in is not part of
        ' what is checked.
        Dim rows = chart.Rows.Cast(Of DataRow).OrderBy(Function(r) CDate(r("VTD_DATE"))).ToList()
        Assert.Equal(2, rows.Count)
        Assert.Equal(Day.AddHours(8), rows(0)("VTD_DATE"))
        ' Numeric columns come back boxed as Decimal, so the expected values carry the D suffix;
        ' an Integer 72 would not be equal to a boxed Decimal 72.
        Assert.Equal(72D, rows(0)("VTN_PULSE"))
        Assert.Equal(Day.AddHours(14.5), rows(1)("VTD_DATE"))
        Assert.Equal(88D, rows(1)("VTN_PULSE"))
        Assert.Equal(98.6D, rows(1)("VTN_TEMPRATURE"))
        ' The serial is hospital 01, the two-digit year, then a six-digit counter, so two readings
        ' saved into an empty table get 000001 and 000002.
        Assert.Equal({"01" & Day.ToString("yy") & "000001", "01" & Day.ToString("yy") & "000002"},
                     rows.Select(Function(r) CStr(r("VT_SLNO"))).OrderBy(Function(s) s).ToArray())
    End Sub

    <Fact>
    Public Sub ReadingWithItsSerialIsCorrectedNotAdded()
        TestDb.StartPage()
        TestDb.Empty("patvitalsigns")
        Call New ICUVitalSignsBLL().SaveNSVitalSigns(New List(Of ICUVitalSignsDto) From {Reading(8, 72)}, "I")
        Dim corrected = Reading(8, 76)
        ' Giving the DTO the stored serial makes the next save correct that row instead of
        ' numbering a new one.
        corrected.VTSLNO = CStr(TestDb.Rows("SELECT vt_slno FROM patvitalsigns").Rows(0)(0))

        Assert.True(New ICUVitalSignsBLL().SaveNSVitalSigns(New List(Of ICUVitalSignsDto) From {corrected}, "I"))

        Dim saved = TestDb.Rows("SELECT vtn_pulse, vtd_date FROM patvitalsigns")
        ' A single row shows the second save replaced the reading rather than adding one, while
        ' its time stayed 08:00.
        Assert.Equal(1, saved.Rows.Count)
        Assert.Equal(76D, saved.Rows(0)("vtn_pulse"))
        Assert.Equal(Day.AddHours(8), saved.Rows(0)("vtd_date"))
    End Sub

End Class
