' Saves a child's consultation history through PaediatricConsultBLL and reads it back, first in
' insert mode and then in edit mode. Each test starts from an emptied PEDIATRICCONSULT. History
' builds the same consultation every time, so two saves differ only in the development text.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PaediatricConsultBLL.SavePediatricConsultation writes a child's developmental and contact history
''' for a consultation (PEDIATRICCONSULT, keyed by OPN_KEY; mode "N" inserts, any other updates);
''' GetPediatricConsultation reads the patient's latest one in this hospital.
''' </summary>
Public Class PaediatricConsultBLLTests

    ''' <summary>
    ''' Every dto built here carries OpenKey 12, visit V0002 and patient P0001. Only DevpHistory
    ''' varies, which lets the edit test tell a rewrite apart from a second insert.
    ''' </summary>
    Private Function History(ByVal development As String) As PaediatricConsultDto
        Return New PaediatricConsultDto With {
            .OpenKey = 12, .VscSlno = "V0002", .PtNo = "P0001", .DocCode = "D001", .VsdDate = New Date(2024, 3, 5), .UserCode = "admn",
            .EntDate = New Date(2024, 3, 5), .DevpNormalYN = "N"c, .DevpHistory = development, .ImunUptDtYN = "Y"c, .ImunHistry = "bcg, opv",
            .ContNoneYN = "N", .ContactInfo = "sibling with measles", .Informant = "mother", .FatherName = "mathew",
            .ChkPoxYN = "Y"c, .ChkPoxDate = New Date(2023, 1, 10), .TBDate = New Date(2024, 3, 5), .PertussisDate = New Date(2024, 3, 5)}
    End Function

    <Fact>
    Public Sub SavedHistoryIsTheLatestReadBack()
        TestDb.StartPage()
        TestDb.Empty("pediatricconsult")
        ' An older consultation, key 5, for the same patient and hospital is already present.
        ' Getting exactly one row with key 12 back therefore shows that the read picks the latest
        ' one rather than all of them.
        TestDb.Exec("INSERT INTO pediatricconsult (opn_key, vsc_slno, pt_no, do_code, vsd_date, pec_mhcode, dh_develophistory) " &
                    "VALUES (5, 'V0001', 'P0001', 'D001', '2024-01-10', '01', 'OLDER VISIT')")

        ' No mode is passed here, and the read that follows finds key 12, so the default mode
        ' inserts.
        Dim saved = New PaediatricConsultBLL().SavePediatricConsultation(History("delayed walking"))
        Dim found As DataTable = New PaediatricConsultBLL().GetPediatricConsultation("P0001")

        Assert.True(saved)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal(12D, CDec(found.Rows(0)("OPENKEY")))
        ' Text is stored upper case, as the raw select in the edit test shows, and read back in
        ' title case: "delayed walking" becomes "Delayed Walking" and "mother" becomes "Mother".
        Assert.Equal("Delayed Walking", found.Rows(0)("DVPHISTORY"))
        Assert.Equal("N", found.Rows(0)("DVPNORMALYN"))
        Assert.Equal("Mother", found.Rows(0)("INFORMANT"))
        Assert.Equal("Y", found.Rows(0)("CHKYN"))
        Assert.Equal(New Date(2023, 1, 10), found.Rows(0)("CHKDATE"))
        ' The dto's user code "admn" is saved upper case.
        Assert.Equal("ADMN", found.Rows(0)("USERCODE"))
    End Sub

    <Fact>
    Public Sub SavingInEditModeRewritesTheConsultationsHistory()
        TestDb.StartPage()
        TestDb.Empty("pediatricconsult")
        ' This first save inserts key 12; Call discards its Boolean result.
        Call New PaediatricConsultBLL().SavePediatricConsultation(History("delayed walking"))

        ' Mode "E" rewrites the existing row for OpenKey 12, so a raw count of rows with that key
        ' stays at one.
        Dim saved = New PaediatricConsultBLL().SavePediatricConsultation(History("walks with support"), "E")

        Assert.True(saved)
        Dim rows = TestDb.Rows("SELECT dh_develophistory, vsc_slno FROM pediatricconsult WHERE opn_key = 12")
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal("WALKS WITH SUPPORT", rows.Rows(0)("dh_develophistory"))
        Assert.Equal("V0002", rows.Rows(0)("vsc_slno"))
    End Sub

End Class
