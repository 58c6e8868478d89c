' Seeds six death registrations, each differing from the others in one property. It checks which
' of them GetpendingDeathList returns, and in what order. The rows cover an ICD already coded, an
' OP death, another hospital and a future date, so each exclusion is shown by its own row. The
' last call drops the hospital to show which rows the hospital filter alone removes.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MRDPendingDeathICDBLL: in-patient deaths registered up to now that have no ICD code yet
''' (no DEATHICDS row), for the hospital asked, oldest first.
''' </summary>
Public Class MRDPendingDeathICDBLLTests

    <Fact>
    Public Sub ListsInPatientDeathsStillWithoutIcd()
        TestDb.StartPage()
        TestDb.Empty("deathregmast", "deathicds", "salutation", "doctor")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'MEERA NAIR'), ('D002', 'ANIL KUMAR')")
        Dim day As New DateTime(2024, 3, 5)
        ' DR2 is five hours after DR1 on the same day. DR4 is an OP death, DR5 is at hospital 02
        ' and DR6 is two days in the future.
        TestDb.Exec("INSERT INTO deathregmast (dr_slno, pt_no, ip_no, sa_code, ptc_ptname, drc_sex, ptn_yearage, ptn_dayage, drc_addocode, drc_decdocode, drd_date, ipop, drc_mhcode) VALUES " &
                    "('DR2', 'P0002', 'IP2', 'MR', 'JOSE', 'M', 70, 0, 'D001', NULL, $2, 'I', '01'), " &
                    "('DR1', 'P0001', 'IP1', 'MR', 'JOHN', 'M', 2, 5, 'D001', 'D002', $1, 'I', '01'), " &
                    "('DR3', 'P0003', 'IP3', 'MR', 'JACOB', 'M', 60, 0, 'D001', NULL, $1, 'I', '01'), " &
                    "('DR4', 'P0004', NULL, 'MR', 'JAMES', 'M', 50, 0, 'D001', NULL, $1, 'O', '01'), " &
                    "('DR5', 'P0005', 'IP5', 'MR', 'JOEL', 'M', 50, 0, 'D001', NULL, $1, 'I', '02'), " &
                    "('DR6', 'P0006', 'IP6', 'MR', 'JUSTIN', 'M', 50, 0, 'D001', NULL, $3, 'I', '01')",
                    day, day.AddHours(5), Date.Now.AddDays(2))
        ' DR3 already has an ICD code, which removes it from the pending list.
        TestDb.Exec("INSERT INTO deathicds (dr_slno, ic_code) VALUES ('DR3', 'I21')")

        Dim pending As DataTable = New MRDPendingDeathICDBLL().GetpendingDeathList("01")

        ' Oldest first puts DR1 before DR2, and the other four registrations are left out.
        Assert.Equal({"DR1", "DR2"}, pending.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DR_SLNO"))).ToArray())
        Assert.Equal("Mr.John", pending.Rows(0)("PTNAME"))
        ' Two years and five days give '2Y 5D ', with the zero month part dropped and a trailing
        ' space kept.
        Assert.Equal("2Y 5D ", pending.Rows(0)("PTAGE"))
        Assert.Equal("Meera Nair", pending.Rows(0)("DOC_NAME"))
        Assert.Equal("Anil Kumar", pending.Rows(0)("DECDOC_NAME"))
        ' DR2 has no declaring doctor, so the column is null rather than empty text.
        Assert.True(IsDBNull(pending.Rows(1)("DECDOC_NAME")))
        ' Without a hospital, DR5 at 02 joins DR1 and DR2 to make three, while the OP, coded and
        ' future deaths stay out.
        Assert.Equal(3, New MRDPendingDeathICDBLL().GetpendingDeathList().Rows.Count)
    End Sub

End Class
