' A single Fact seeds a patient, salutation, outlet, user and a CHARTOUT row. It saves one
' outgoing movement with check-in serial "0" through SaveCheckIn. It then checks the serial
' written back to CHARTOUT, the new CHARTMOVEMENT row, and the chain shown by TrackChartDiagram.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' ChartmovementBLL.SaveCheckIn moves a chart that was taken out (CHARTOUT) and, for a new chain
''' (check-in serial "0"), links the CHARTOUT row to the new movement; TrackChartDiagram shows the chain.
''' </summary>
Public Class ChartmovementBLLTests

    <Fact>
    Public Sub ChartMovedToAnOutletStartsAChainThatIsTracked()
        TestDb.StartPage()
        ' The same timestamp goes into the CHARTOUT row and into the DTO's chdoutdate.
        Dim chartOut As New Date(2024, 3, 5, 14, 7, 9)
        TestDb.Empty("chartmovement", "chartout", "patient", "salutation", "doctor", "outlet", "users")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P001', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc, ouc_mhcode) VALUES ('O01', 'MEDICAL RECORDS', '01')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name, usc_realname) VALUES ('ADMN', 'ADMIN', 'ADMINISTRATOR')")
        TestDb.Exec("INSERT INTO chartout (pt_no, chc_type, chc_mhcode, chd_out, do_code) VALUES ('P001', 'D', '01', $1, 'D001')", chartOut)

        ' checkinslno "0" marks a new chain, so the CHARTOUT row should receive the new movement's
        ' serial.
        Dim moved = New ChartmovementDto With {.Ptno = "P001", .vscslno = "V001", .cmctype = "G", .reqoucode = "O01", .cmcremark = "TO MRD",
            .checkinslno = "0", .inorout = "OUT", .chdoutdate = chartOut, .chartouttype = "D", .mhcode = "01"}
        Assert.True(New ChartmovementBLL().SaveCheckIn(New List(Of ChartmovementDto) From {moved}, "ADMN", "01"))

        Dim slno As String = CStr(TestDb.Rows("SELECT cmc_checkinslno FROM chartout WHERE pt_no = 'P001'").Rows(0)(0))
        Dim written = TestDb.Rows("SELECT cmc_slno, cmc_type, cmc_reqoucode, us_code, mh_code, cmd_out, cmd_in FROM chartmovement")
        Assert.Equal(1, written.Rows.Count)
        Assert.Equal(slno, written.Rows(0)("cmc_slno"))
        ' This is the first serial after emptying the table: the current year followed by
        ' "01000001".
        Assert.Equal(Date.Now.Year & "01000001", slno)
        Assert.Equal("O01", written.Rows(0)("cmc_reqoucode"))
        Assert.IsType(Of Date)(written.Rows(0)("cmd_out"))
        ' The movement records only the out time, because the chart has not come back.
        Assert.Equal(DBNull.Value, written.Rows(0)("cmd_in"))

        Dim track As DataTable = New ChartmovementBLL().TrackChartDiagram("P001", slno)
        Assert.Equal(1, track.Rows.Count)
        ' Type "G" is shown as "General". Upper-case descriptions come back in title case, and the
        ' salutation alias is put before the patient name. username comes from the user's real
        ' name, not usc_name.
        Assert.Equal("General", track.Rows(0)("CHECKOUTTYPE"))
        Assert.Equal("Medical Records", track.Rows(0)("docoutlet"))
        Assert.Equal("Mr. John Mathew", track.Rows(0)("PatientName"))
        Assert.Equal("ADMINISTRATOR", track.Rows(0)("username"))
        Assert.Equal("TO MRD", track.Rows(0)("CMC_REMARKS"))
    End Sub

End Class
