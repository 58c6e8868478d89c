Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DrugSchedulesBLL: the dosage frequency master. SaveSchedule writes a new FREQMAST row under the
''' next FM_CODE with its dose times in FREQDETL (or, for a saved one, replaces them);
''' LoadSchedule reads it back, one row per dose time in time order.
''' </summary>
Public Class DrugSchedulesBLLTests

    Private Function Schedule(ByVal code As Double, ByVal desc As String, ParamArray hours() As Integer) As DrugSchedulesDto
        Dim dto As New DrugSchedulesDto With {.ScheduleCode = code, .ScheduleDesc = desc, .Status = "Y"}
        For Each h In hours
            dto.ScheduleTimes.Add(New IPFreqDetl With {.FMNTime = Date.Today.AddHours(h), .FMCDesc = If(h < 12, "MORNING", "NIGHT")})
        Next
        Return dto
    End Function

    <Fact>
    Public Sub FrequencyIsSavedUnderNextCodeAndReadBackWithItsTimes()
        TestDb.StartPage()
        TestDb.Empty("freqmast", "freqdetl")
        TestDb.Exec("INSERT INTO freqmast (fm_code, fmc_desc, fmc_status) VALUES ('4', 'ONCE DAILY', 'Y')")
        TestDb.Exec("INSERT INTO freqdetl (fm_code, fmn_time, fmc_desc) VALUES ('4', '2000-01-01 09:00', 'MORNING')")

        Dim code = New DrugSchedulesBLL().SaveSchedule(Schedule(0, "TWICE DAILY", 20, 8))
        Dim loaded As DataTable = New DrugSchedulesBLL().LoadSchedule(CStr(code))
        Dim changed = New DrugSchedulesBLL().SaveSchedule(Schedule(4, "ONCE AT NIGHT", 21))

        Assert.Equal(5.0, code)
        Assert.Equal(2, loaded.Rows.Count)
        Assert.Equal("TWICE DAILY", loaded.Rows(0)("SCHEDULEDESC"))
        Assert.Equal({"08:00 AM", "08:00 PM"}, {loaded.Rows(0)("FMN_TIME"), loaded.Rows(1)("FMN_TIME")})
        Assert.Equal("NIGHT", loaded.Rows(1)("FMC_DESC"))
        Assert.Equal("ADMN", TestDb.Rows("SELECT us_code FROM freqmast WHERE fm_code = '5'").Rows(0)(0))
        Assert.Equal(4.0, changed)
        Dim four = New DrugSchedulesBLL().LoadSchedule("4")
        Assert.Equal(1, four.Rows.Count)
        Assert.Equal("ONCE AT NIGHT", four.Rows(0)("SCHEDULEDESC"))
        Assert.Equal("09:00 PM", four.Rows(0)("FMN_TIME"))
    End Sub

End Class
