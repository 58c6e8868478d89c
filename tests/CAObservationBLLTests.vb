' Sets up one visit kept on observation bed 7, discharges it through SaveDischarge and cancels
' that discharge through CancelDischarge, checking the entry, the visit's observation flag and
' which observation beds are free after each step. The same Discharge DTO goes to both calls, so
' the cancel finds the entry by the same patient, visit and doctor.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CAObservationBLL.SaveDischarge discharges a patient kept in observation: an OPDISENTRY row
''' (shown by GetDischarge), the visit marked 'D' and its observation bed freed for
''' GetObservationBedDetails. CancelDischarge undoes it: the entry is cancelled, the visit is back
''' in observation and the bed occupied again.
''' </summary>
Public Class CAObservationBLLTests

    ''' <summary>
    ''' A fixed visit day; adding 17.5 hours puts the discharge at 17:30 on it.
    ''' </summary>
    Private ReadOnly Day As Date = New Date(2024, 6, 5)

    Private Sub PutObservation()
        TestDb.Empty("visitdetl", "opdisentry", "bedop", "consultingroommaster", "roomblocking", "bed")
        TestDb.Exec("INSERT INTO consultingroommaster (crc_code, crc_desc) VALUES ('CR1', 'OBSERVATION ROOM')")
        ' Bed 7 starts occupied and bed 8 free; both are active in hospital '01'.
        TestDb.Exec("INSERT INTO bedop (bd_code, bdc_desc, crc_code, bdc_status, bdc_occupied, bdc_mhcode) VALUES ('7', 'OBS 1', 'CR1', 'Y', 'Y', '01'), ('8', 'OBS 2', 'CR1', 'Y', 'N', '01')")
        ' The visit is in observation on bed 7 of CR1 with no ward bed, bd_code being NULL.
        TestDb.Exec("INSERT INTO visitdetl (pt_no, vsc_slno, do_code, vsd_date, vsc_observation, vsc_bdcode, vsc_roomcode, bd_code, mh_code) VALUES ('P1', 'V1', 'D001', $1, 'Y', '7', 'CR1', NULL, '01')", Day)
    End Sub

    Private Function Discharge() As CADisEntryDto
        Return New CADisEntryDto With {.PT_NO = "P1", .VSC_SLNO = "V1", .Do_Code = "D001", .VSD_DATE = Day, .UserCode = "ADMN", .US_CODE = "ADMN", .ODC_DOCODE = "D001",
                                       .ODC_DISDATE = Day.AddHours(17.5), .ODC_DISTYPE = "N", .ODC_MHCODE = "01", .ODC_REMARKS = "STABLE, SENT HOME"}
    End Function

    <Fact>
    Public Sub DischargeIsWrittenAndFreesTheObservationBed()
        TestDb.StartPage()
        PutObservation()

        Dim result = New CAObservationBLL().SaveDischarge(Discharge())
        Dim entry As DataTable = New CAObservationBLL().GetDischarge("P1", "V1", "D001")
        Dim freeBeds As DataTable = New CAObservationBLL().GetObservationBedDetails("01", "OP")

        Assert.Equal("Success", result)
        Assert.Equal(1, entry.Rows.Count)
        Assert.Equal("STABLE, SENT HOME", entry.Rows(0)("odc_remarks"))
        Assert.Equal("7", entry.Rows(0)("vsc_bdcode"))
        Assert.Equal("D", TestDb.Rows("SELECT vsc_observation FROM visitdetl WHERE vsc_slno = 'V1'").Rows(0)(0))
        ' After discharge, bed 7 is freed and listed with bed 8.
        Assert.Equal({"OBS 1", "OBS 2"}, freeBeds.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Bed_Number"))).ToArray())
    End Sub

    <Fact>
    Public Sub CancelledDischargePutsThePatientBackInObservation()
        TestDb.StartPage()
        PutObservation()
        Call New CAObservationBLL().SaveDischarge(Discharge())

        Dim result = New CAObservationBLL().CancelDischarge(Discharge())

        Assert.Equal("Success", result)
        Assert.Equal(0, New CAObservationBLL().GetDischarge("P1", "V1", "D001").Rows.Count)
        ' The entry row stays, flagged cancelled, and GetDischarge returns nothing for it.
        Assert.Equal("Y", TestDb.Rows("SELECT odc_cancel FROM opdisentry WHERE vsc_slno = 'V1'").Rows(0)(0))
        Assert.Equal("Y", TestDb.Rows("SELECT vsc_observation FROM visitdetl WHERE vsc_slno = 'V1'").Rows(0)(0))
        ' Bed 7 is occupied again, leaving only bed 8 free.
        Assert.Equal({"OBS 2"}, New CAObservationBLL().GetObservationBedDetails("01", "OP").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Bed_Number"))).ToArray())
    End Sub

    <Fact>
    Public Sub CancelledDischargeOfAPatientWithAWardBedTakesTheObservationBedBackToo()
        TestDb.StartPage()
        PutObservation()
        ' A ward bed W1 in state 'B' is set on the visit to check that a cancel still takes bed 7
        ' back.
        TestDb.Exec("UPDATE visitdetl SET bd_code = 'W1' WHERE vsc_slno = 'V1'")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_occup, bdc_mhcode) VALUES ('W1', 'B', '01')")
        Call New CAObservationBLL().SaveDischarge(Discharge())

        Dim result = New CAObservationBLL().CancelDischarge(Discharge())

        Assert.Equal("Success", result)
        Assert.Equal({"OBS 2"}, New CAObservationBLL().GetObservationBedDetails("01", "OP").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Bed_Number"))).ToArray())
        ' The ward bed keeps its 'B' state through both discharge and cancel.
        Assert.Equal("B", TestDb.Rows("SELECT bdc_occup FROM bed WHERE bd_code = 'W1'").Rows(0)(0))
    End Sub

End Class
