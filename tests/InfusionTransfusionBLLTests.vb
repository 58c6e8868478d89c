' Checks InfusionTransfusionBLL's insert, cancel and update of inpatient infusions against seeded
' tables. A helper resets the tables, seeds infusion 4 of another patient together with items, a
' doctor and two nurses, and inserts one two-item infusion for IP1. That seeded row puts the new
' serial at 5. Each test starts from that state and either reads the chart and history or changes
' the infusion and queries infusiontransfusiondet directly.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' InfusionTransfusionBLL.Insert_InTrans_Fusion: an inpatient's infusion (serial MAX+1, items
''' numbered in list order) is written; GetInfusionTransfusionReport reads it back as the chart
''' shows it: one line per infusion with its items and quantities, a double-verified item naming
''' who verified it. A cancelled infusion leaves the chart.
''' </summary>
Public Class InfusionTransfusionBLLTests

    ''' <summary>
    ''' Starting at 14:30 with a two-hour end gives a known end time of 16:30 to check on the chart.
    ''' </summary>
    Private ReadOnly Start As New Date(2026, 3, 4, 14, 30, 0)

    Private Function Infusion() As InfusionTransfusionDto
        TestDb.StartPage()
        TestDb.Empty("infusiontransfusion", "infusiontransfusiondet", "inoutitem", "doctor", "users")
        ' Infusion 4 has no detail rows; it sets the serial base and is the empty infusion the
        ' update test adds to.
        TestDb.Exec("INSERT INTO infusiontransfusion (itn_slno, pt_no, ip_no, itn_cancel) VALUES (4, 'P0', 'IP0', 'N')")
        TestDb.Exec("INSERT INTO inoutitem (it_no, item) VALUES ('I1', 'NORMAL SALINE'), ('I2', 'PACKED RBC')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('DR1', 'MEERA NAIR')")
        ' N1 has a real name and N2 does not, so the chart shows which name field each column
        ' uses.
        TestDb.Exec("INSERT INTO users (us_code, usc_name, usc_realname) VALUES ('N1', 'NURSE1', 'ANNA'), ('N2', 'NURSE2', NULL)")
        Dim dto As New InfusionTransfusionDto With {.PT_NO = "P1", .IP_NO = "IP1", .ITC_DOCODE = "DR1", .US_CODE = "N1", .ITD_STARTTIME = Start, .ITD_ENDTIME = Start.AddHours(2)}
        dto.InTransItem.Add(New InfusionTransfusionItem With {.IT_NO = "I1", .ITN_QTY = 500, .ITC_REMARKS = "SLOW"})
        dto.InTransItem.Add(New InfusionTransfusionItem With {.IT_NO = "I2", .ITN_QTY = 250, .ITC_DOUBLEVERIFIED = "Y", .ITC_DOUBLEVERIFYUSCODE = "N2", .ITD_DOUBLEVERIFYTIME = Start})
        Assert.True(New InfusionTransfusionBLL().Insert_InTrans_Fusion(dto))
        Return dto
    End Function

    <Fact>
    Public Sub InfusionIsWrittenAndShownOnTheChart()
        Dim dto = Infusion()

        Dim chart As DataTable = New InfusionTransfusionBLL().GetInfusionTransfusionReport(New InfusionTransfusionDto With {.IP_NO = "IP1"})

        ' The insert writes the new serial back into the dto as text.
        Assert.Equal("5", dto.ITN_SLNO)
        Dim line = chart.Rows.Cast(Of DataRow).Single()
        Assert.Equal("5", line("DbSlno"))
        Assert.Equal("MEERA NAIR", line("DocName"))
        ' The nurse's real name ANNA is shown, not the login name NURSE1.
        Assert.Equal("ANNA", line("UserName"))
        Assert.Equal("04/03/2026", line("Date"))
        ' The end time of 16:30 prints as 04:30:00 PM; ToUpper makes the check independent of the
        ' marker's case.
        Assert.Equal("04/03/2026 04:30:00 PM", CStr(line("enddate")).ToUpper())
        ' Items are joined with ", " as name, quantity and "ml". The double-verified item adds a
        ' red span naming its verifier by login name, since N2 has no real name.
        Assert.Equal(" NORMAL SALINE 500 ml, PACKED RBC 250 ml  <span style='color:red;font-size: 10px;'>(Verified by NURSE2)</span>", line("ItemList"))
        Assert.Equal("NORMAL SALINE,PACKED RBC", line("ItemName"))
        ' itn_order numbers the items 1 and 2 in the order they were added to InTransItem.
        Assert.Equal({1D, 2D}, TestDb.Rows("SELECT itn_order FROM infusiontransfusiondet WHERE itn_slno = 5 ORDER BY it_no").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub CancelledInfusionLeavesTheChart()
        Dim dto = Infusion()

        ' Cancel is given the same dto, whose serial was filled by the insert.
        Assert.True(New InfusionTransfusionBLL().Cancel_InTrans_Fusion(dto))

        Assert.Equal(0, New InfusionTransfusionBLL().GetInfusionTransfusionReport(New InfusionTransfusionDto With {.IP_NO = "IP1"}).Rows.Count)
        ' The history read drops the cancelled infusion as well as the chart.
        Assert.Equal(0, New InfusionTransfusionBLL().GetInfusionTransfusionHistory(New InfusionTransfusionDto With {.IP_NO = "IP1"}).Rows.Count)
    End Sub

    <Fact>
    Public Sub UpdateChangesAnItemFoundByNumberAndAddsTheFirstItemOfAnEmptyInfusion()
        Dim dto = Infusion()
        ' Only I1 is sent, with a new quantity and remark; the update finds the existing row by
        ' item number and changes it.
        dto.InTransItem.Clear()
        dto.InTransItem.Add(New InfusionTransfusionItem With {.IT_NO = "I1", .ITN_QTY = 750, .ITC_REMARKS = "FAST"})
        ' Infusion 4 has no items yet, so I2 becomes its first item.
        Dim empty As New InfusionTransfusionDto With {.ITN_SLNO = "4", .IP_NO = "IP0", .ITC_DOCODE = "DR1", .ITD_STARTTIME = Start, .ITD_ENDTIME = Start.AddHours(1)}
        empty.InTransItem.Add(New InfusionTransfusionItem With {.IT_NO = "I2", .ITN_QTY = 100, .EDT_DATE = Start})

        Assert.True(New InfusionTransfusionBLL().Update_InTrans_Fusion(dto))
        Assert.True(New InfusionTransfusionBLL().Update_InTrans_Fusion(empty))

        ' Casting to text lets the numeric quantity be compared as a string alongside the remark.
        Assert.Equal({"750", "FAST"}, TestDb.Rows("SELECT itn_qty::text, itc_remarks FROM infusiontransfusiondet WHERE itn_slno = 5 AND it_no = 'I1'").Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
        ' The single row shows that I2 was added to infusion 4 with order 1.
        Assert.Equal({"I2", "1"}, TestDb.Rows("SELECT it_no, itn_order::text FROM infusiontransfusiondet WHERE itn_slno = 4").Rows.Cast(Of DataRow).Single().ItemArray.Select(Function(v) CStr(v)).ToArray())
    End Sub

End Class
