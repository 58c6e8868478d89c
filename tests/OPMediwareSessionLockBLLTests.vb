' Seeds two completed doctor visits and two bill locks. Each listing must return only the locked
' entry. KillSession, given the key columns read from that listing, must release the entry so it
' drops out. Case "1" passes visit and doctor with an empty screen, and case "2" passes bill
' serial and screen with an empty doctor.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' OPMediwareSessionLockBLL: the administrator releases outpatient records left locked by a session.
''' case1fetchdata lists the hospital's completed, unbilled doctor visits still holding a session and
''' KillSession "1" reopens one; case2fetchdata lists the bill locks of screen CBED and KillSession "2"
''' removes one.
''' </summary>
Public Class OPMediwareSessionLockBLLTests

    <Fact>
    Public Sub LockedVisitsAndBillsAreListedAndReleased()
        TestDb.StartPage()
        TestDb.Empty("visit_doctors", "visitkey", "doctor", "users", "transblcklog", "opbillmast")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_alias) VALUES ('NRS1', 'ANU')")
        TestDb.Exec("INSERT INTO visitkey (vsc_slno, pt_no) VALUES ('VK1', 'P0001'), ('VK2', 'P0002')")
        ' VK1 is unbilled ('N') and VK2 is billed ('Y'), so only VK1 may appear in case1fetchdata.
        TestDb.Exec("INSERT INTO visit_doctors (vsc_slnouniq, do_code, doc_mhcode, opc_visitcompletion, vsc_billstatus, opn_orasid, opn_oraserial, opc_machine, closed_us_code) VALUES " &
                    "('VK1', 'D001', '01', 'Y', 'N', 135, 4021, 'PC-7', 'NRS1'), ('VK2', 'D001', '01', 'Y', 'Y', 136, 1, 'PC-8', 'NRS1')")
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, op_no, pt_no, do_code, mh_code) VALUES ('OPC1', '55', 'P0001', 'D001', '01')")
        ' Both locks are on OPC1, on screens CBED and CRGN, but only the CBED lock is listed and
        ' removed.
        TestDb.Exec("INSERT INTO transblcklog (trc_module, trc_screen, trc_pkslno, trn_orasid, trn_oraserial) VALUES ('OP', 'CBED', 'OPC1', 140, 77), ('OP', 'CRGN', 'OPC1', 141, 78)")
        Dim bll As New OPMediwareSessionLockBLL()

        Dim visits As DataTable = bll.case1fetchdata("01")
        Assert.Equal({"VK1"}, visits.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VSC_SLNOUNIQ"))).ToArray())
        Assert.Equal({"ANIL KUMAR", "ANU", "PC-7", "P0001"}, {visits.Rows(0)("DOCALIAS"), visits.Rows(0)("USCALIAS"), visits.Rows(0)("OPC_MACHINE"), visits.Rows(0)("PT_NO")})
        Assert.True(bll.KillSession("1", "VK1", "D001", "135", "4021", ""))
        Assert.Equal(0, bll.case1fetchdata("01").Rows.Count)
        ' Releasing sets visit completion back to 'N' and clears opn_orasid and opc_machine.
        Assert.Equal({"N", DBNull.Value, DBNull.Value}, TestDb.Rows("SELECT opc_visitcompletion, opn_orasid, opc_machine FROM visit_doctors WHERE vsc_slnouniq = 'VK1'").Rows(0).ItemArray)

        Dim bills As DataTable = bll.case2fetchdata("01")
        Assert.Equal(1, bills.Rows.Count)
        ' In case 2 the VSC_SLNOUNIQ column carries the bill serial, and OP_NO comes from
        ' opbillmast.
        Assert.Equal({"OPC1", "55", "CBED", CObj(140D)}, {bills.Rows(0)("VSC_SLNOUNIQ"), bills.Rows(0)("OP_NO"), bills.Rows(0)("TRC_SCREEN"), bills.Rows(0)("OPN_ORASID")})
        Assert.True(bll.KillSession("2", "OPC1", "", "140", "77", "CBED"))
        ' The CRGN lock on the same bill stays, so the removal is keyed by screen as well as bill.
        Assert.Equal({"CRGN"}, TestDb.Rows("SELECT trc_screen FROM transblcklog").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

End Class
