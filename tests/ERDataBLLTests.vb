' Tests the emergency (ER) note. Save writes the SOAP entry and its allergy vitals, and a second
' save of the same visit updates that entry. GetERData and GetERAllergyData then read them back,
' by visit or by entry number. Each test empties and seeds the visit, consultation and ER tables
' first.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' ERDataBLL.Save: the emergency note (SOAP) of a visit is written to ERENTRY under the next
''' ERN_ERSLNO with the visit's consultation key and its allergy vitals to ERALLERGYVITALS; saving
''' the same visit again updates that entry and replaces its vitals. GetERData and
''' GetERAllergyData read them back.
''' </summary>
Public Class ERDataBLLTests

    ''' <summary>
    ''' Builds an allergic chest-pain note for visit V0001, patient P0001 and doctor D001; only the
    ''' treatment and the vitals differ between saves.
    ''' </summary>
    Private Function Note(ByVal treatment As String, ParamArray vitals() As ERAllergySymptomsDTO) As ERSOAPDTO
        Dim soap As New ERSOAPDTO With {.VisitSlno = "V0001", .PtNo = "P0001", .DoCode = "D001", .Complaint = "CHEST PAIN", .PresentIll = "SINCE 2 HOURS",
            .Impression = "ANGINA", .Treatment = treatment, .IsAllergic = "Y"}
        soap.lstAllergySymptoms.AddRange(vitals)
        Return soap
    End Function

    <Fact>
    Public Sub EmergencyNoteIsSavedThenUpdatedAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("erentry", "erallergyvitals", "oppatientconsult", "visitmast", "visitdetl", "doctor", "users", "salutation")
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, pt_no, vsd_date) VALUES ('V0001', 'P0001', localtimestamp)")
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, vsd_date, mh_code, vsc_status) VALUES ('V0001', 'P0001', 'D001', localtimestamp, '01', 'C')")
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, pt_no, do_code, vsd_date, opc_mhcode, us_code) VALUES (5, 'V0001', 'P0001', 'D001', localtimestamp, '01', 'ADMN')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' Entry 8 belongs to another visit and is the highest number so far, so the new entry is
        ' expected to get 9.
        TestDb.Exec("INSERT INTO erentry (ern_erslno, vsc_slno, pt_no, do_code) VALUES (8, 'V0000', 'P0009', 'D001')")

        ' The first save carries two vitals, PULSE and SPO2. An empty OpConsultDto is passed, yet
        ' OPN_KEY 5 is expected, the seeded consultation of V0001.
        Dim first = New ERDataBLL().Save(Note("ASPIRIN", New ERAllergySymptomsDTO With {.ERDescription = "PULSE", .Triage = "110", .byDoctor = "96"},
                                              New ERAllergySymptomsDTO With {.ERDescription = "SPO2", .Triage = "0", .byDoctor = "0"}), New OpConsultDto, "WE")
        Dim afterFirst As DataTable = New ERDataBLL().GetERData("V0001", "P0001", "D001")
        ' The second save of the same visit has only PULSE, with a blank triage value and 88 by
        ' the doctor.
        Dim second = New ERDataBLL().Save(Note("ASPIRIN, NITRATES", New ERAllergySymptomsDTO With {.ERDescription = "PULSE", .Triage = "", .byDoctor = "88"}), New OpConsultDto, "WE")
        Dim entry As DataTable = New ERDataBLL().GetERData("V0001", "P0001", "D001")
        Dim vitals As DataTable = New ERDataBLL().GetERAllergyData(9)

        Assert.True(first)
        Assert.Equal(1, afterFirst.Rows.Count)
        ' 9 is one more than the highest existing entry number, 8.
        Assert.Equal(9D, afterFirst.Rows(0)("ERN_ERSLNO"))
        Assert.Equal(5D, afterFirst.Rows(0)("OPN_KEY"))
        Assert.Equal("ASPIRIN", afterFirst.Rows(0)("ERC_TREATMENT"))
        Assert.True(second)
        ' There is still one entry, because the second save updated entry 9 instead of adding
        ' another.
        Assert.Equal(1, entry.Rows.Count)
        Assert.Equal("ASPIRIN, NITRATES", entry.Rows(0)("ERC_TREATMENT"))
        Assert.Equal("ANGINA", entry.Rows(0)("ERC_IMPRESSION"))
        Assert.Equal("ADMN", entry.Rows(0)("US_CODE"))
        ' The vitals were replaced, not merged, so SPO2 from the first save is gone.
        Assert.Equal(1, vitals.Rows.Count)
        Assert.Equal("PULSE", vitals.Rows(0)("ERC_DESC"))
        Assert.Equal(88D, vitals.Rows(0)("ERN_BYDOCTOR"))
        ' The blank triage is stored as null, and the doctor's 88 has replaced 96.
        Assert.Equal(DBNull.Value, vitals.Rows(0)("ERN_TRIAGE"))
    End Sub

    <Fact>
    Public Sub NewNoteWithABlankVitalValueIsSaved()
        TestDb.StartPage()
        TestDb.Empty("erentry", "erallergyvitals", "oppatientconsult", "visitmast", "visitdetl", "doctor", "users", "salutation")
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, pt_no, vsd_date) VALUES ('V0001', 'P0001', localtimestamp)")
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, vsd_date, mh_code, vsc_status) VALUES ('V0001', 'P0001', 'D001', localtimestamp, '01', 'C')")
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, pt_no, do_code, vsd_date, opc_mhcode, us_code) VALUES (5, 'V0001', 'P0001', 'D001', localtimestamp, '01', 'ADMN')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")

        ' No entry exists yet, so this note becomes entry 1; its PULSE vital has a blank triage.
        Dim saved = New ERDataBLL().Save(Note("ASPIRIN", New ERAllergySymptomsDTO With {.ERDescription = "PULSE", .Triage = "", .byDoctor = "96"}), New OpConsultDto, "WE")
        Dim vitals As DataTable = New ERDataBLL().GetERAllergyData(1)

        Assert.True(saved)
        Assert.Equal(1, vitals.Rows.Count)
        Assert.Equal(96D, vitals.Rows(0)("ERN_BYDOCTOR"))
        ' The blank triage is stored as null while the doctor's 96 is kept.
        Assert.Equal(DBNull.Value, vitals.Rows(0)("ERN_TRIAGE"))
    End Sub

    <Fact>
    Public Sub VisitNoteIsReadByItsNumber()
        TestDb.StartPage()
        TestDb.Empty("erentry")
        ' Two entries belong to the same visit: 8 and 9.
        TestDb.Exec("INSERT INTO erentry (ern_erslno, vsc_slno, pt_no, do_code, erc_treatment, erd_createdate) VALUES (8, 'V0001', 'P0001', 'D001', 'ORS', localtimestamp), (9, 'V0001', 'P0001', 'D001', 'ASPIRIN', localtimestamp)")

        ' The fourth argument picks one entry of the visit by its number.
        Dim entry As DataTable = New ERDataBLL().GetERData("V0001", "P0001", "D001", 8)

        Assert.Equal(1, entry.Rows.Count)
        Assert.Equal("ORS", entry.Rows(0)("ERC_TREATMENT"))
    End Sub

End Class
