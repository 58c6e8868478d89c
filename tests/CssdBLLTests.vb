Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CssdBLL.SaveCSSDprocessStart starts a sterilisation run on a booked machine: the run
''' (CSSDSTERILIZATIONMAST) under the next document number, its kits (CSSDSTERILIZATIONDETL), the
''' booking marked as loaded and the kits' batches as sent ('S'); the run's header and kits and
''' the process-start grid read it back.
''' </summary>
Public Class CssdBLLTests

    <Fact>
    Public Sub SterilisationRunIsStartedAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("cssdsterilizationmast", "cssdsterilizationdetl", "equipments", "empmaster", "cssdbooking", "productionmast", "meddesc")
        TestDb.Exec("INSERT INTO equipments (eq_code, eq_name, eq_status) VALUES ('EQ01', 'AUTOCLAVE ONE', 'Y')")
        TestDb.Exec("INSERT INTO empmaster (em_code, emc_name) VALUES ('E01', 'RAVI KUMAR')")
        TestDb.Exec("INSERT INTO cssdbooking (csn_slno, eq_code, csc_itemadded) VALUES (5, 'EQ01', 'N')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('K01', 'DRESSING KIT'), ('K02', 'SUTURE KIT')")
        TestDb.Exec("INSERT INTO productionmast (it_code, pmc_batchno, pmc_cssdstatus, pmn_qty) VALUES ('K01', 'B1', 'N', 20), ('K02', 'B7', 'N', 5)")
        Dim start As New Date(2024, 3, 5, 9, 5, 0)

        Dim serial = CInt(New CssdBLL().NextDocNo(6))
        Dim run = New CSSDstartEndProcessDto With {.MachineCode = "EQ01", .StartTime = start, .EndTime = start.AddMinutes(90), .ProcessedBy = "E01",
            .User = "ADMN", .serialHdr = serial, .AppointMentNo = 5, .Strtemp = 134, .Strtime = 18, .prevaccum = 0.8, .pressure = "2.1",
            .sterilizationbatch = "", .ItemList = New List(Of CSSDstartEndProcessDtoDetails) From {
                New CSSDstartEndProcessDtoDetails With {.serialDtl = serial, .Item = "K01", .Batch = "B1", .Quantity = 10},
                New CSSDstartEndProcessDtoDetails With {.serialDtl = serial, .Item = "K02", .Batch = "B7", .Quantity = 4}}}
        Assert.True(New CssdBLL().SaveCSSDprocessStart(run))

        Assert.Equal(1, serial)
        Dim header As DataTable = New CssdBLL().GetHeaderSearchResult(serial, "CSSDprocessStartHDR")
        Assert.Equal("AUTOCLAVE ONE", header.Rows(0)("Machine"))
        Assert.Equal("9:05AM", header.Rows(0)("TimeSlot"))
        Assert.Equal(90D, header.Rows(0)("Duration"))
        Assert.Equal("RAVI KUMAR", header.Rows(0)("ProcessedBy"))
        Assert.Equal(134D, header.Rows(0)("STN_STERILTEMP"))
        Assert.Equal("2.1", header.Rows(0)("STC_STERILPRESSURE"))
        Dim kits As DataTable = New CssdBLL().GetHeaderSearchResult(serial, "CSSDprocessStartDTL")
        Assert.Equal(2, kits.Rows.Count)
        Assert.Equal("DRESSING KIT", kits.Rows(0)("ItemName"))
        Assert.Equal(10D, kits.Rows(0)("Qty"))
        Assert.Equal(20D, kits.Rows(0)("BQTY"))
        Dim grid As DataTable = New CssdBLL().GetSearchGrid(0, "", Nothing, "", 0, "", "ProcessStart")
        Assert.Equal(1, grid.Rows.Count)
        Assert.Equal(14D, grid.Rows(0)("TotalItems"))
        Assert.Equal("Y", TestDb.Rows("SELECT csc_itemadded FROM cssdbooking WHERE csn_slno = 5").Rows(0)(0))
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM productionmast WHERE pmc_cssdstatus = 'S'").Rows(0)(0))
    End Sub

End Class
