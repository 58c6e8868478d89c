Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MewsChartBLL: the configured vitals (MEWSCHART) and an in-patient's readings in a period
''' (PATVITALSIGNS, Fahrenheit turned to Celsius, missing readings 'NIL'); each reading scores the
''' band it falls in, a reading beyond the outer band scores that band, and the entry's MEWS total
''' is their sum.
''' </summary>
Public Class MewsChartBLLTests

    <Fact>
    Public Sub ReadingsAreScoredByTheirBands()
        TestDb.StartPage()
        TestDb.Empty("mewschart", "patvitalsigns")
        TestDb.Exec("INSERT INTO mewschart (mwc_vitaltype, mwc_vitaltypedispdesc, mwc_vitaltypedbcolname, mwn_order, mwn_suborder, mwc_range, mwn_minrange, mwn_maxrange, mwn_mewsscore) VALUES " &
                    "('PR', 'Pulse', 'vtn_pulse', 1, 1, '51-100', 51, 100, 0), ('PR', 'Pulse', 'vtn_pulse', 1, 2, '101-110', 101, 110, 1), ('PR', 'Pulse', 'vtn_pulse', 1, 3, '111-130', 111, 130, 2), " &
                    "('TP', 'Temperature', 'VTN_TEMPRATURE', 2, 1, '35-38', 35, 38, 0), ('TP', 'Temperature', 'VTN_TEMPRATURE', 2, 2, '38.1-39', 38.1, 39, 2)")
        Dim day As New DateTime(2024, 3, 5)
        TestDb.Exec("INSERT INTO patvitalsigns (ip_no, vt_slno, vtd_date, vtn_pulse, vtn_temprature, vtc_tempunit) VALUES " &
                    "('IP1', 'V2', $2, 140, 101.3, 'F'), ('IP1', 'V1', $1, 105, 37, 'C'), ('IP1', 'V3', $3, NULL, NULL, 'C'), ('IP2', 'V4', $1, 120, 39, 'C')",
                    day.AddHours(8), day.AddHours(14), day.AddHours(20))

        Dim both As DataSet = New MewsChartBLL().GetVitalTypes("IP1", day, day.AddDays(1))
        Dim vitals = both.Tables(0)
        Dim entries = both.Tables(1)

        Assert.Equal({"PR", "TP"}, vitals.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MWC_VITALTYPE"))).ToArray())
        Assert.Equal({"V1", "V2"}, entries.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VT_SLNO"))).ToArray())
        Assert.Equal(38.5D, CDec(entries.Rows(1)("VTN_TEMPRATURE")))
        Assert.Equal("08:00", entries.Rows(0)("ENT_TIMEVAL"))
        Dim scores(entries.Rows.Count) As Integer
        Call New MewsChartBLL().Getmewsscorelist(vitals, entries, scores)
        Assert.Equal(1, scores(0))
        Assert.Equal(4, scores(1))
    End Sub

End Class
