' Tests run IntakeOutputBLL against the test database, and each one calls TestDb.StartPage and
' empties inoutsum and intakeouttake before using the BLL. The Entry helper builds a one-line
' chart whose totals match its line. Tests then insert, save or correct it through the BLL and
' read it back with GetInOutSummary, GetInoutEntryDetails or raw SQL through TestDb.Rows. Every
' time is an offset from the fixed Day, so the cutoff for that chart day is always 05/03/2026
' 06:00.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IntakeOutputBLL: InsertInOutputEntry charts an inpatient's intake and output, each entry on the
''' chart day its time falls in (the day runs to 06:00 the next morning), adding the entry's totals
''' to the day's INOUTSUM row (serial from INOTTAKE_REQ_SLNO) and its lines to INTAKEOUTTAKE;
''' GetInOutSummary and GetInoutEntryDetails read the day back. InsertIntakeOutputEntry and
''' InsertInOutputEntry refuse an entry timed after 06:00 of the day after the chart day.
''' </summary>
Public Class IntakeOutputBLLTests

    ''' <summary>
    ''' Times are built from midnight of this day: AddDays(1).AddHours(5) is 05/03 05:00, inside the
    ''' window, while AddDays(1).AddHours(7) is an hour past it.
    ''' </summary>
    Private ReadOnly Day As New Date(2026, 3, 4)

    ''' <summary>
    ''' Sets INDATE to the date part of time, so an entry timed after midnight gets the next day's
    ''' date unless a test resets it.
    ''' </summary>
    Private Function Entry(ByVal time As Date, ByVal oral As Double, ByVal iv As Double, ByVal urine As Double) As IntakeOutputDto
        ' BALANCE is intake minus urine; for example, oral 200, iv 0 and urine 150 give 50.
        Dim dto As New IntakeOutputDto With {.IPNO = "IP1", .US_CODE = "N1", .INDATE = time.Date, .ORA_SUM = oral, .PAR_SUM = iv, .URI_SUM = urine, .BALANCE = oral + iv - urine}
        ' An item name is filled only when its volume is above zero, and urine is stored on the
        ' line as text through CStr.
        dto.InOutItem.Add(New IntakeOuttakeItemsClass With {.INTIME = time, .ITEM_OR = If(oral > 0, "WATER", ""), .VALUE_ORA = oral,
                                                            .ITEM_PAR = If(iv > 0, "NS", ""), .VALUE_PAR = iv, .OUT_URINE = CStr(urine)})
        Return dto
    End Function

    <Fact>
    Public Sub EntriesUpToSixInTheMorningGoToTheDaysChart()
        TestDb.StartPage()
        TestDb.Empty("inoutsum", "intakeouttake")

        ' Both entries come before the 06:00 cutoff, so both land on Day even though Entry gives
        ' the second an INDATE of 05/03.
        Assert.True(New IntakeOutputBLL().InsertInOutputEntry(Entry(Day.AddHours(10), 200, 0, 150)))
        Assert.True(New IntakeOutputBLL().InsertInOutputEntry(Entry(Day.AddDays(1).AddHours(5), 0, 100, 0)))

        ' One summary row covers both entries: intake is 200 oral plus 100 iv, giving 300; output
        ' is 150 urine; the balance is 300 minus 150, giving 150.
        Dim summary = New IntakeOutputBLL().GetInOutSummary(New IntakeOutputDto With {.IPNO = "IP1", .INDATE = Day}, True).Rows.Cast(Of DataRow).Single()
        Assert.Equal("04/03/2026", summary("INDATE"))
        Assert.Equal(300D, CDec(summary("INTAKE_SUM")))
        Assert.Equal(150D, CDec(summary("OUTPUT_SUM")))
        Assert.Equal(150D, CDec(summary("BALANCE")))
        Dim lines As DataTable = New IntakeOutputBLL().GetInoutEntryDetails(New IntakeOutputDto With {.IPNO = "IP1", .SLNO = CStr(summary("SLNO")), .INDATE = Day})
        ' The two lines are numbered 1 and 2 within the chart; they are sorted because the query's
        ' row order is not asserted.
        Assert.Equal({"1", "2"}, lines.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("INSLNO"))).OrderBy(Function(s) s).ToArray())
        Dim iv = lines.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("INSLNO")) = "2")
        ' INTIME comes back as day/month/year with a 12-hour clock; ToLower keeps the am/pm check
        ' independent of letter case.
        Assert.Equal("05/03/2026 05:00 am", CStr(iv("INTIME")).ToLower())
        Assert.Equal("NS", iv("ITEM_PAR"))
        Assert.Equal("100", CStr(iv("VALUE_PAR")))
    End Sub

    <Fact>
    Public Sub ChartSavedWithATimeOfDayIsReadBackForItsDay()
        TestDb.StartPage()
        TestDb.Empty("inoutsum", "intakeouttake")
        Dim chart = Entry(Day.AddHours(10), 200, 0, 150)
        ' INDATE here carries 10:00, but the read below passes the bare Day, so the saved chart
        ' must be found by its date alone.
        chart.INDATE = Day.AddHours(10)

        Dim saved As IntakeOutputDto = New IntakeOutputBLL().SaveNewInoutEntry(chart)

        Dim lines As DataTable = New IntakeOutputBLL().GetInoutEntryDetails(New IntakeOutputDto With {.IPNO = "IP1", .SLNO = saved.SLNO, .INDATE = Day})
        Assert.Equal("WATER", lines.Rows.Cast(Of DataRow).Single()("ITEM_OR"))
    End Sub

    <Fact>
    Public Sub EntryTimedAfterTheChartDayIsRefused()
        TestDb.StartPage()
        TestDb.Empty("inoutsum", "intakeouttake")
        ' The entry is at 07:00 on 05/03, one hour past the cutoff; INDATE is put back to Day
        ' because Entry would have set it to 05/03.
        Dim late = Entry(Day.AddDays(1).AddHours(7), 200, 0, 0)
        late.INDATE = Day

        ' InsertIntakeOutputEntry refuses by throwing, and the message gives the cutoff time.
        Dim refused = Assert.Throws(Of Exception)(Function() New IntakeOutputBLL().InsertIntakeOutputEntry(late))

        Assert.Equal("Invalid date time selection.Maxium allowed time is 05/03/2026 06:00 AM", refused.Message)
        ' The refused entry leaves no line row behind.
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM intakeouttake").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub NgtEntryTimedDaysAfterTheChartDayIsRefused()
        TestDb.StartPage()
        TestDb.Empty("inoutsum", "intakeouttake")
        Dim late = Entry(Day.AddDays(2).AddHours(7), 200, 0, 0)
        late.INDATE = Day

        ' InsertInOutputEntry refuses by returning False rather than throwing.
        Assert.False(New IntakeOutputBLL().InsertInOutputEntry(late))

        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM intakeouttake").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub EntryIsCorrectedAndALineAddedToTheSameChart()
        TestDb.StartPage()
        TestDb.Empty("inoutsum", "intakeouttake")
        Call New IntakeOutputBLL().InsertInOutputEntry(Entry(Day.AddHours(10), 200, 0, 150))
        Dim slno As String = CStr(TestDb.Rows("SELECT slno FROM inoutsum").Rows(0)(0))
        Dim corrected = Entry(Day.AddHours(10), 250, 100, 150)
        corrected.SLNO = slno
        corrected.InOutItem(0).INSLNO = "1"
        corrected.InOutItem(0).VALUE_PAR = 0
        corrected.InOutItem(0).ITEM_PAR = ""
        corrected.InOutItem.Add(New IntakeOuttakeItemsClass With {.INTIME = Day.AddHours(14), .ITEM_PAR = "RL", .VALUE_PAR = 100})

        Assert.True(New IntakeOutputBLL().UpdateIntakeOutputEntry(corrected))

        Dim summary = New IntakeOutputBLL().GetInOutSummary(New IntakeOutputDto With {.IPNO = "IP1", .INDATE = Day}, True).Rows.Cast(Of DataRow).Single()
        ' The corrected totals replace the first entry's totals rather than adding to them: 250
        ' plus 100 gives 350, not 200 plus 350.
        Assert.Equal(350D, CDec(summary("INTAKE_SUM")))
        Assert.Equal(150D, CDec(summary("OUTPUT_SUM")))
        Dim lines As DataTable = New IntakeOutputBLL().GetInoutEntryDetails(New IntakeOutputDto With {.IPNO = "IP1", .SLNO = slno, .INDATE = Day})
        Assert.Equal(2, lines.Rows.Count)
        Assert.Equal("250", CStr(lines.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("INSLNO")) = "1")("VALUE_ORA")))
        Assert.Equal("RL", lines.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("INSLNO")) = "2")("ITEM_PAR"))
    End Sub

    <Fact>
    Public Sub CorrectionTimedAfterTheChartDayIsRefused()
        TestDb.StartPage()
        TestDb.Empty("inoutsum", "intakeouttake")
        Call New IntakeOutputBLL().InsertInOutputEntry(Entry(Day.AddHours(10), 200, 0, 150))
        Dim late = Entry(Day.AddHours(10), 200, 0, 150)
        late.SLNO = CStr(TestDb.Rows("SELECT slno FROM inoutsum").Rows(0)(0))
        late.InOutItem(0).INSLNO = "1"
        ' Moving the existing line to 07:00 on 05/03 puts it past the cutoff of the chart it
        ' belongs to.
        late.InOutItem(0).INTIME = Day.AddDays(1).AddHours(7)

        Dim refused = Assert.Throws(Of Exception)(Function() New IntakeOutputBLL().UpdateIntakeOutputEntry(late))

        Assert.Equal("Invalid date time selection.Maxium allowed time is 05/03/2026 06:00 AM", refused.Message)
    End Sub

End Class
