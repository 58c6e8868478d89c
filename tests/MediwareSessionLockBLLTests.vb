' Checks the session-lock class against admissions seeded with and without a database session id.
' The listing is read before and after KillSession with case 7, showing that a release only clears
' a lock whose session id matches. The second fact reads the caller's own session through
' getVSesion and uses its id and serial as the lock to release.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MediwareSessionLockBLL: the hospital's IP admissions held by a database session (IPC_ORASID above
''' 0) are listed with the doctor and user; releasing one (case 7) clears the lock held by that same
''' session, so it leaves the list.
''' getVSesion reads the caller's own database session, whose lock case 7 releases.
''' </summary>
Public Class MediwareSessionLockBLLTests

    <Fact>
    Public Sub HeldAdmissionIsListedAndReleased()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "doctor", "users")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_alias) VALUES ('D001', 'DR MEERA')")
        TestDb.Exec("INSERT INTO users (us_code, usc_alias) VALUES ('BILL1', 'BILLER')")
        ' IP1 is locked in hospital 01, IP2 is locked in hospital 02, and IP3 has no session, so
        ' only IP1 can appear for 01.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, us_code, ipc_mhcode, ipc_orasid, ipc_oraserial, ipc_disbillpros_usrterminal, ipc_disbillprocess_uscode) VALUES " &
                    "('IP1', 'P0001', 'D001', 'BILL1', '01', 123, 45, 'PC7', 'BILL1'), ('IP2', 'P0002', 'D001', 'BILL1', '02', 124, 46, 'PC8', 'BILL1'), ('IP3', 'P0003', 'D001', 'BILL1', '01', NULL, NULL, NULL, NULL)")

        Dim held As DataTable = New MediwareSessionLockBLL().case1fetchdata("01")

        Assert.Equal({"IP1"}, held.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VSC_SLNOUNIQ"))).ToArray())
        Assert.Equal("DR MEERA", held.Rows(0)("DOCALIAS"))
        Assert.Equal("BILLER", held.Rows(0)("USCALIAS"))
        Assert.Equal("PC7", held.Rows(0)("OPC_MACHINE"))

        ' A session id of 999 does not match the 123 held on IP1; the call still returns True, but
        ' the lock stays, as the following count shows.
        Assert.True(New MediwareSessionLockBLL().KillSession("7", "", "IP1", "999", "45", "D001"))
        Assert.Equal(1, New MediwareSessionLockBLL().case1fetchdata("01").Rows.Count)
        ' With the matching id of 123, the lock is released.
        Assert.True(New MediwareSessionLockBLL().KillSession("7", "", "IP1", "123", "45", "D001"))

        Assert.Equal(0, New MediwareSessionLockBLL().case1fetchdata("01").Rows.Count)
        ' The release also clears the terminal that was processing the discharge bill.
        Assert.True(IsDBNull(TestDb.Rows("SELECT ipc_disbillpros_usrterminal FROM ipadmiss WHERE ip_no = 'IP1'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub OwnSessionIsReadAndItsLockReleased()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss")

        Dim session As DataTable = New MediwareSessionLockBLL().getVSesion()

        Assert.Equal(1, session.Rows.Count)
        Assert.True(CDec(session.Rows(0)("SID")) > 0 AndAlso CDec(session.Rows(0)("SERIAL#")) > 0)
        Assert.NotEmpty(CStr(session.Rows(0)("TERMINAL")))
        ' The test expects the database session to run under the OS user sysatro.
        Assert.Equal("sysatro", session.Rows(0)("OSUSER"))
        ' Locks the admission with the test's own session id and serial.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, ipc_mhcode, ipc_orasid, ipc_oraserial) VALUES ('IP1', 'P0001', 'D001', '01', $1, $2)", session.Rows(0)("SID"), session.Rows(0)("SERIAL#"))
        Assert.True(New MediwareSessionLockBLL().KillSession("7", "", "IP1", CStr(session.Rows(0)("SID")), CStr(session.Rows(0)("SERIAL#")), "D001"))
        Assert.True(IsDBNull(TestDb.Rows("SELECT ipc_orasid FROM ipadmiss WHERE ip_no = 'IP1'").Rows(0)(0)))
    End Sub

End Class
