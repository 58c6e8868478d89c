' Tests discharge entry. The PutAdmission helper empties the admission, patient, doctor, bed,
' allocation, death and log tables and seeds one admission in 'DSP' status on bed B12 with an open
' allocation. The discharge tests call SaveDischargeEntry with 'D' or 'E' as the second argument,
' then read the result through GetAdmissionDetails, GetRmallDetails or direct SQL. A separate test
' checks GetBilledStatus and GettingBilledStatus against outpatient visits, without the helper.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DischargeEntryBLL.SaveDischargeEntry discharges an admission: the admission gets its discharge
''' date, status and user ('DIS'), its bed allocation (RMALL) is released on that date ('D'), and a
''' discharge on death registers the death (DEATHREGMAST); GetAdmissionDetails and GetRmallDetails
''' read the discharge back.
''' </summary>
Public Class DischargeEntryBLLTests

    ''' <summary>
    ''' The same discharge time is shared by the tests; the death test places the death one hour
    ''' before it.
    ''' </summary>
    Private ReadOnly Discharged As New Date(2024, 3, 6, 14, 5, 0)

    Private Sub PutAdmission(ByVal name As String)
        TestDb.Empty("ipadmiss", "patient", "salutation", "doctor", "doctor_multi", "bed", "nurstation", "roomcategory", "admnreason", "occupation", "region", "rmall", "deathregmast", "applog")
        ' The name is passed as a parameter, so a name with an apostrophe seeds without breaking
        ' the SQL.
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P001', $1)", name)
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('N1', 'WARD ONE')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B12', '12', 'N1')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO doctor_multi (do_code, mh_code, doc_status) VALUES ('D001', '01', 'Y')")
        ' The admission starts in 'DSP', the status the summary tests leave it in, and discharge
        ' moves it to 'DIS'.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, do_code, bd_code, ipd_date, ipc_curstatus) VALUES ('IP001', 'P001', $1, 'D001', 'B12', $2, 'DSP')", name, New Date(2024, 3, 1, 9, 30, 0))
        ' The allocation has no release date or type yet, so there is one open bed row for the
        ' discharge to release.
        TestDb.Exec("INSERT INTO rmall (rm_slno, ip_no, bd_code, rmc_occupby, rmd_occupdate) VALUES ('R1', 'IP001', 'B12', 'P', $1)", New Date(2024, 3, 1, 9, 30, 0))
    End Sub

    <Fact>
    Public Sub DischargeIsRecordedAndTheBedReleased()
        TestDb.StartPage()
        PutAdmission("JOHN MATHEW")

        ' On success SaveDischargeEntry returns the admission number rather than a Boolean. An
        ' empty DeathEntryDto is passed when no death is recorded.
        Assert.Equal("IP001", New DischargeEntryBLL().SaveDischargeEntry(New DeathEntryDto, "D", "ADMN", "IP001", "", Discharged, "D001", "B12", "01"))

        Dim admission As DataTable = New DischargeEntryBLL().GetAdmissionDetails("IP001")
        ' The discharge time comes back as text, day first with a 12-hour clock and AM/PM, not as
        ' a Date.
        Assert.Equal("06/03/2024 02:05:00 PM", admission.Rows(0)("IPD_DISC"))
        Assert.Equal("D", admission.Rows(0)("IPC_STATUS"))
        Assert.Equal("ADMN", admission.Rows(0)("DIS_USCODE"))
        Assert.Equal("ANIL KUMAR", admission.Rows(0)("DOC_NAME"))
        Assert.Equal("DIS", TestDb.Rows("SELECT ipc_curstatus FROM ipadmiss").Rows(0)(0))
        Dim beds As DataTable = New DischargeEntryBLL().GetRmallDetails("IP001")
        Assert.Equal("06/03/2024 02:05:00 PM", beds.Rows(0)("RMD_RELESEDATE"))
        Assert.Equal("D", beds.Rows(0)("RMC_RELESETYPE"))
        ' count(*) comes back as a Long; zero shows a 'D' discharge writes no death register row.
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM deathregmast").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DischargeOnDeathRegistersTheDeathUnderTheNamesAsGiven()
        TestDb.StartPage()
        PutAdmission("JOSEPH D'SOUZA")
        Dim death = New DeathEntryDto With {.PT_NO = "P001", .PTC_PTNAME = "JOSEPH D'SOUZA", .DRC_SEX = "M", .PTN_YEARAGE = "71", .DRD_DEATH = Discharged.AddHours(-1),
            .DRC_DECDOCODE = "D001", .DRC_TYPE = "N", .DR_NO = "1"}

        ' 'E' with a filled DeathEntryDto makes the discharge also write a deathregmast row.
        Assert.Equal("IP001", New DischargeEntryBLL().SaveDischargeEntry(death, "E", "ADMN", "IP001", "", Discharged, "D001", "B12", "01"))

        Dim registered = TestDb.Rows("SELECT dr_slno, ptc_ptname, ptn_yearage, drd_death, bd_code, ip_no, drc_mhcode FROM deathregmast").Rows(0)
        ' The death serial is built from today's year, like the diet request serial, so the
        ' assertion holds in any year.
        Assert.Equal(Date.Today.Year & "01000001", registered("dr_slno"))
        Assert.Equal("JOSEPH D'SOUZA", registered("ptc_ptname"))
        ' The age passed as the text '71' is stored as a number.
        Assert.Equal(71D, registered("ptn_yearage"))
        Assert.Equal(Discharged.AddHours(-1), registered("drd_death"))
        ' The death DTO sets no bed, so B12 comes from the discharge's bed argument or the
        ' admission.
        Assert.Equal("B12", registered("bd_code"))
        Assert.Equal("01", registered("drc_mhcode"))
    End Sub

    <Fact>
    Public Sub DischargeWaitsForTheOutpatientVisitsToBeBilled()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "visitkey")
        ' This admission has no bed or allocation; only the admission's date and the patient's
        ' visits bear on the billed status.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ipc_mhcode, ipd_date) VALUES ('IP1', 'P001', '01', $1)", New Date(2024, 3, 1, 10, 0, 0))
        TestDb.Exec("INSERT INTO visitkey (vsc_slno, pt_no, vsc_mhcode, vsd_date, vsd_billgenerated) VALUES ('V1', 'P001', '01', $1, 'N'), ('V2', 'P001', '01', $2, 'Y')",
                    New Date(2024, 2, 20), New Date(2024, 3, 3))
        Dim bll As New DischargeEntryBLL()

        ' V1 is unbilled but dated before the admission, and V2 after it is billed, so the
        ' admission counts as billed, 'Y'.
        Assert.Equal("Y", bll.GetBilledStatus("IP1"))
        TestDb.Exec("INSERT INTO visitkey (vsc_slno, pt_no, vsc_mhcode, vsd_date, vsd_billgenerated) VALUES ('V3', 'P001', '01', $1, 'N')", New Date(2024, 3, 4, 11, 0, 0))
        ' V3, unbilled and dated after the admission, turns the status to 'N'.
        Assert.Equal("N", bll.GetBilledStatus("IP1"))
        ' By patient and day, the day of V3 gives 'N' and the next day gives 'Y'; V1, unbilled but
        ' earlier, affects neither.
        Assert.Equal("N", bll.GettingBilledStatus("P001", New Date(2024, 3, 4)))
        Assert.Equal("Y", bll.GettingBilledStatus("P001", New Date(2024, 3, 5)))
    End Sub

    <Fact>
    Public Sub DischargeReleasesABedThatHasAReleaseNumberButNoReleaseType()
        TestDb.StartPage()
        PutAdmission("JOHN MATHEW")
        ' The allocation gets a release number but still no release type or date.
        TestDb.Exec("UPDATE rmall SET rmc_rlno = 'RL1'")

        Assert.Equal("IP001", New DischargeEntryBLL().SaveDischargeEntry(New DeathEntryDto, "D", "ADMN", "IP001", "", Discharged, "D001", "B12", "01"))

        Dim bed = TestDb.Rows("SELECT rmd_relesedate, rmc_relesetype FROM rmall").Rows(0)
        ' The release number alone does not mark the bed released, so discharge still writes type
        ' 'D' and the discharge time.
        Assert.Equal("D", bed("rmc_relesetype"))
        Assert.Equal(Discharged, bed("rmd_relesedate"))
    End Sub

End Class
