' Drives the transfusion-monitoring save in its three modes ("S" records, "E" edits, "D" deletes)
' and reads the result back through the detail and print queries. The first test checks two
' things: an edit rewrites the vitals so their counts stay 1 and 2, and a patient's latest
' transfusion is picked even when another patient's is newer. The second checks the joined fields
' of one bag and that deleting clears both tables. Vitals travel as a separate list of the same
' DTO, each carrying only a time and readings.
Imports System.Data
Imports System.Linq
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' NSBloodTransfusionMonitoringBLL: a transfusion of a blood bag is recorded (BLOODCOMPTRANSFMONITOR,
''' next serial, with its reactions) with the vitals taken during it (BLOODCOMPTRANSFMONITORVITAL,
''' numbered from 1) and read back for the bag with component and blood groups; deleting removes both.
''' </summary>
Public Class NSBloodTransfusionMonitoringBLLTests

    <Fact>
    Public Sub EditKeepsAddedVitalsAndThePatientsLatestTransfusionIsRead()
        TestDb.StartPage()
        TestDb.Empty("bloodcomptransfmonitor", "bloodcomptransfmonitorvital", "bloodcomponent", "bloodgroup", "doctor")
        TestDb.Exec("INSERT INTO bloodcomponent (bc_code, bcc_componentname) VALUES ('PRBC', 'PACKED RED CELLS')")
        TestDb.Exec("INSERT INTO bloodgroup (bg_code, bgc_alias) VALUES ('1', 'A+')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' Builds a header that varies only by patient and bag. The admission number is IP plus the
        ' patient number, so P0001 gives IPP0001, as the loads below use.
        Dim transfusion = Function(ptNo As String, bagNo As String) New NSBloodTransfusionMonitoringDto With {.PTNO = ptNo, .IPNO = "IP" & ptNo, .DOCODE = "D001",
            .BLDCOMPONENT = "PRBC", .BAGNO = bagNo, .BGCODE = "1", .BAGBGCODE = "1", .BAGDATEOFCOLLECTION = New DateTime(2024, 3, 1), .BAGDATEOFEXPIRY = New DateTime(2024, 4, 5)}
        Dim vital = Function(time As String, pulse As String) New NSBloodTransfusionMonitoringDto With {.TIME = time, .PULSE = pulse, .BP = "120/80", .TEMP = "98.4", .RESP = "18"}
        Dim bll As New NSBloodTransfusionMonitoringBLL()

        Assert.True(bll.SaveBloodTransfusion(transfusion("P0001", "BAG1"), New List(Of NSBloodTransfusionMonitoringDto) From {vital("10:00 AM", "82")}, "S"))
        ' The edit resends 10:00 with pulse 84 and adds 10:30. Exactly two vital rows remain
        ' afterwards, so the earlier 82 reading is replaced rather than kept beside the new ones.
        Assert.True(bll.SaveBloodTransfusion(transfusion("P0001", "BAG1"), New List(Of NSBloodTransfusionMonitoringDto) From {vital("10:00 AM", "84"), vital("10:30 AM", "96")}, "E"))
        Dim vitals = TestDb.Rows("SELECT bmn_cnt, bmn_pulse, bmd_time FROM bloodcomptransfmonitorvital ORDER BY bmn_cnt")
        Assert.Equal({1D, 2D}, vitals.Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray())
        Assert.Equal({84D, 96D}, vitals.Rows.Cast(Of DataRow).Select(Function(r) CDec(r(1))).ToArray())
        Assert.Equal("10:30 AM", vitals.Rows(1)(2))

        ' Another patient's transfusion is recorded an hour later.
        Assert.True(bll.SaveBloodTransfusion(transfusion("P0002", "BAG2"), New List(Of NSBloodTransfusionMonitoringDto) From {vital("11:00 AM", "90")}, "S"))
        ' Moving P0001's record an hour back makes P0002's the newest in the table. The load must
        ' still return P0001's own transfusion.
        TestDb.Exec("UPDATE bloodcomptransfmonitor SET bmd_eddate = bmd_eddate - interval '1 hour' WHERE pt_no = 'P0001'")
        Dim latest As DataTable = bll.LoadBloodTransfusionDetails("P0001", "IPP0001")
        ' One row comes back per vital, both of them for BAG1.
        Assert.Equal({"BAG1", "BAG1"}, latest.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("BMC_BAGNO"))).ToArray())
        Dim print As DataTable = bll.LoadBloodTMDetailsForPrint("P0001", "IPP0001")
        ' The rows are sorted before comparing, so their order is not part of the check. The
        ' doctor name comes from joining D001 to doctor.
        Assert.Equal({1D, 2D}, print.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("BMN_CNT"))).OrderBy(Function(n) n).ToArray())
        Assert.Equal("ANIL KUMAR", print.Rows(0)("DOC_NAME"))
    End Sub

    <Fact>
    Public Sub TransfusionIsRecordedReadBackAndDeleted()
        TestDb.StartPage()
        TestDb.Empty("bloodcomptransfmonitor", "bloodcomptransfmonitorvital", "bloodcomponent", "bloodgroup")
        TestDb.Exec("INSERT INTO bloodcomponent (bc_code, bcc_componentname) VALUES ('PRBC', 'PACKED RED CELLS')")
        TestDb.Exec("INSERT INTO bloodgroup (bg_code, bgc_alias) VALUES ('1', 'A+'), ('2', 'O+')")
        ' Patient group 1 and bag group 2 differ, so the two lookups into bloodgroup can be told
        ' apart: BLODGRUP reads A+ and BAGBLDGRP reads O+.
        Dim transfusion As New NSBloodTransfusionMonitoringDto With {.PTNO = "P0001", .IPNO = "IP1", .DOCODE = "D001", .BLDCOMPONENT = "PRBC", .BAGNO = "BAG1",
            .BGCODE = "1", .BAGBGCODE = "2", .CONTRANTAKEN = "Y", .FOLLOWINSTRUCT = "Y", .CHILLS = "N", .FEVER = "Y",
            .BAGDATEOFCOLLECTION = New DateTime(2024, 3, 1), .BAGDATEOFEXPIRY = New DateTime(2024, 4, 5)}
        Dim vitals As New List(Of NSBloodTransfusionMonitoringDto) From {
            New NSBloodTransfusionMonitoringDto With {.TIME = "10:00 AM", .PULSE = "82", .BP = "120/80", .TEMP = "98.4", .RESP = "18"},
            New NSBloodTransfusionMonitoringDto With {.TIME = "10:30 AM", .PULSE = "96", .BP = "110/70", .TEMP = "100.2", .RESP = "22"}}

        Assert.True(New NSBloodTransfusionMonitoringBLL().SaveBloodTransfusion(transfusion, vitals, "S"))
        ' An empty third argument with BAG1 as the fourth finds the transfusion by its bag.
        Dim found As DataTable = New NSBloodTransfusionMonitoringBLL().LoadBloodTransfusionDetails("P0001", "IP1", "", "BAG1")

        Assert.Equal({1D, 2D}, found.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("BMN_CNT"))).OrderBy(Function(n) n).ToArray())
        Dim first = found.Rows.Cast(Of DataRow).First(Function(r) CDec(r("BMN_CNT")) = 1D)
        ' The first save into an empty table gets serial 1.
        Assert.Equal(1D, first("BMN_SLNO"))
        Assert.Equal("PACKED RED CELLS", first("BCC_COMPONENTNAME"))
        Assert.Equal("O+", first("BAGBLDGRP"))
        Assert.Equal("A+", first("BLODGRUP"))
        ' Expiry comes back as day/month/year text: 5 April 2024 reads 05/04/2024.
        Assert.Equal("05/04/2024", first("BMD_BAGDATEOFEXPIRY"))
        Assert.Equal("Y", first("BMC_FEVER"))
        Assert.Equal("120/80", first("BMN_BP"))
        Assert.Equal(82D, first("BMN_PULSE"))

        ' Delete needs only patient, admission and bag on the DTO, and passes Nothing for the
        ' vitals.
        Assert.True(New NSBloodTransfusionMonitoringBLL().SaveBloodTransfusion(New NSBloodTransfusionMonitoringDto With {.PTNO = "P0001", .IPNO = "IP1", .BAGNO = "BAG1"}, Nothing, "D"))
        ' count(*) comes back as a 64-bit integer, hence 0L.
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM bloodcomptransfmonitor").Rows(0)(0))
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM bloodcomptransfmonitorvital").Rows(0)(0))
    End Sub

End Class
