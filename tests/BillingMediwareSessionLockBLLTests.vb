Imports System.Data
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' BillingMediwareSessionLockBLL: the bills of the hospital held open on the bill edit screen
''' (TRANSBLCKLOG, module BL, screen BLED) are listed by case5fetchdata; KillSession releases one
''' lock by deleting just its row, so the bill can be edited again.
''' </summary>
Public Class BillingMediwareSessionLockBLLTests

    <Fact>
    Public Sub HeldBillIsListedAndItsLockReleased()
        TestDb.StartPage()
        TestDb.Empty("transblcklog", "billmast", "doctor", "users")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_alias) VALUES ('ADMN', 'ADM')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, pt_no, do_code, us_code, mh_code) VALUES ('B1', '000041', 'P1', 'D001', 'ADMN', '01'), ('B2', '000042', 'P2', 'D001', 'ADMN', '02')")
        TestDb.Exec("INSERT INTO transblcklog (trc_module, trc_screen, trc_pkslno, trn_orasid, trn_oraserial, trc_machine, trc_eduscode, trd_date) VALUES " &
                    "('BL', 'BLED', 'B1', 41, 9001, 'PC-07', 'ADMN', '2024-06-05 10:00'), ('BL', 'RFGN', 'B1', 42, 9002, 'PC-08', 'ADMN', '2024-06-05 10:05'), " &
                    "('BL', 'BLED', 'B2', 43, 9003, 'PC-09', 'ADMN', '2024-06-05 10:10')")

        Dim held As DataTable = New BillingMediwareSessionLockBLL().case5fetchdata("01")
        Dim released = New BillingMediwareSessionLockBLL().KillSession("5", "B1", "D001", "41", "9001", "BLED")

        Assert.Equal(1, held.Rows.Count)
        Assert.Equal("B1", held.Rows(0)("VSC_SLNOUNIQ"))
        Assert.Equal("000041", held.Rows(0)("OP_NO"))
        Assert.Equal("ANIL KUMAR", held.Rows(0)("docalias"))
        Assert.Equal("PC-07", held.Rows(0)("OPC_MACHINE"))
        Assert.True(released)
        Assert.Equal(0, New BillingMediwareSessionLockBLL().case5fetchdata("01").Rows.Count)
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM transblcklog").Rows(0)(0))
        Assert.Equal(1, New BillingMediwareSessionLockBLL().case6fetchdata("01").Rows.Count)
    End Sub

End Class
