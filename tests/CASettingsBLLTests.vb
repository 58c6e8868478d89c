' Two tests cover the settings. One saves a counter's settings, reads them back with names joined
' in, changes the pending-procedure minutes and saves again. The other marks casualty pharmacies
' for one hospital and checks that another hospital's flags are untouched. Lookup tables are
' seeded so every code in the settings resolves to a name.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CASettingsBLL: the casualty settings of an OP counter (CASUALTYPARAM, one row per counter and
''' hospital) are saved by SaveParameters and shown by LoadParameters with the pharmacy, ward and
''' outlet names; saving again updates that row. SaveDefaultPharmacy marks the casualty
''' pharmacies of the session's hospital.
''' </summary>
Public Class CASettingsBLLTests

    <Fact>
    Public Sub CounterSettingsAreSavedShownAndUpdatedInPlace()
        TestDb.StartPage()
        TestDb.Empty("casualtyparam", "pharmacy", "phcounter", "nurstation", "outlet", "blcounter")
        TestDb.Exec("INSERT INTO pharmacy (ou_code, ph_code, phc_name) VALUES ('PH1', 'P1', 'CASUALTY PHARMACY'), ('PH2', 'P2', 'MAIN PHARMACY')")
        TestDb.Exec("INSERT INTO phcounter (pc_cntrcode, pcc_desc) VALUES ('PC1', 'PH COUNTER 1')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('N1', 'CASUALTY WARD')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('OU1', 'LAB'), ('OU2', 'BILLING'), ('OU3', 'ADMISSION')")
        TestDb.Exec("INSERT INTO blcounter (cn_code, cnc_desc) VALUES ('BC1', 'BILL COUNTER 1')")
        ' Codes map to the seeded rows: PH1 and PH2 are pharmacy outlets, OU1 to OU3 outlets, N1 a
        ' ward and BC1 a bill counter; ProcPendMin is the value changed later.
        Dim settings As New CASettingsDto With {.PhOuCode = "PH1", .PhCnCode = "PC1", .NsCode = "N1", .OuCode = "OU1", .BOuCode = "OU2", .BCnCode = "BC1", .AOuCode = "OU3",
                                                .ProcPendMin = 30, .MedReqToPhOuCode = "PH2", .QUCKRSLTAUTOVERIFCATION = "Y", .SHOWPROCEDURERATE = "N"}

        Dim saved = New CASettingsBLL().SaveParameters(settings, "CN1")
        Dim shown As DataTable = New CASettingsBLL().LoadParameters("CN1")
        ' Same DTO and same counter, so the second save must change the existing row rather than
        ' add one.
        settings.ProcPendMin = 45
        Dim updated = New CASettingsBLL().SaveParameters(settings, "CN1")
        Dim after As DataTable = New CASettingsBLL().LoadParameters("CN1")

        Assert.True(saved)
        Assert.Equal(1, shown.Rows.Count)
        Assert.Equal("CASUALTY PHARMACY", shown.Rows(0)("PHC_NAME"))
        Assert.Equal("PH COUNTER 1", shown.Rows(0)("PCC_DESC"))
        Assert.Equal("CASUALTY WARD", shown.Rows(0)("nsc_desc"))
        Assert.Equal("MAIN PHARMACY", shown.Rows(0)("MedReqPhName"))
        Assert.Equal("BILLING", shown.Rows(0)("boucdesc"))
        Assert.Equal("ADMISSION", shown.Rows(0)("aoucdesc"))
        Assert.Equal("BILL COUNTER 1", shown.Rows(0)("CNC_DESC"))
        ' Never set in the DTO, yet read back as N.
        Assert.Equal("N", shown.Rows(0)("CAC_REQUIREDMULTIPHARMREQ"))
        Assert.True(updated)
        Assert.Equal(1, after.Rows.Count)
        ' ProcPendMin is stored in CSN_PENDPROCDGRACEMINTS; a single row holding 45 shows the
        ' update was made in place.
        Assert.Equal(45D, CDec(after.Rows(0)("CSN_PENDPROCDGRACEMINTS")))
    End Sub

    <Fact>
    Public Sub CasualtyPharmaciesSavedForOneHospitalLeaveTheOthersMarked()
        TestDb.StartPage("01")
        TestDb.Empty("pharmacy")
        ' P1 and P3 start marked, P3 at hospital 02; the session is opened for hospital 01.
        TestDb.Exec("INSERT INTO pharmacy (ou_code, ph_code, phc_name, prc_mhcode, phc_status, phc_casualtypharmacy) VALUES ('PH1', 'P1', 'CASUALTY PHARMACY', '01', 'Y', 'Y'), ('PH2', 'P2', 'MAIN PHARMACY', '01', 'Y', 'N'), ('PH3', 'P3', 'SECOND CASUALTY', '02', 'Y', 'Y')")

        Assert.True(New CASettingsBLL().SaveDefaultPharmacy(New List(Of CASettingsDto) From {New CASettingsDto With {.PharmacyCode = "P2"}}))

        ' P1 of hospital 01 loses its mark because only P2 was sent, while P3 of hospital 02 keeps
        ' its own.
        Assert.Equal({"P2", "P3"}, TestDb.Rows("SELECT ph_code FROM pharmacy WHERE phc_casualtypharmacy = 'Y' ORDER BY ph_code").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

End Class
