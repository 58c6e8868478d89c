' Covers PatientBLL's reads, registration saves, foreigner documents and block checks. The reads
' are a patient by id, a filtered list, a page, and a doctor's patients. The saves cover editing
' an existing patient and inserting a new one. Each test empties the tables its call draws on and
' seeds only what it checks. Most reads are taken with LINQ Single(), which fails if a patient
' comes back more than once. The two tests that add rows other tests don't clear remove them again
' in a Finally block.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PatientBLL.SavePatientRegistration rewrites a registered patient's details (the PATIENT row of
''' its PT_NO), or inserts a new one when no PT_NO is given; GetPatientById reads the patient back
''' with salutation, age text and gender.
''' </summary>
Public Class PatientBLLTests

    <Fact>
    Public Sub PatientIsReadOnceWithItsOwnHospitalWhenThereAreSeveral()
        TestDb.StartPage()
        ' Every table the patient read draws on is emptied, so rows left by earlier tests can't
        ' add matches.
        TestDb.Empty("patient", "salutation", "region", "religion", "hospital", "users", "mstatus", "introductionsource", "occupation", "doctor",
                     "schememast", "relation", "bloodgroup", "organisation", "state", "insurancemaster", "oprack", "pattype", "district", "cform")
        ' The patient belongs to hospital '02' while two hospitals exist. Single() then shows the
        ' read yields one row, tied to the patient's own hospital.
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_mhcode) VALUES ('P0001', 'JOHN MATHEW', '02')")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name) VALUES ('01', 'GENERAL HOSPITAL'), ('02', 'CITY CLINIC')")
        ' Finally removes hospital '02' even when an assertion fails. Some later tests don't empty
        ' HOSPITAL and would otherwise find a second hospital.
        Try
            Dim bll As New PatientBLL()

            Assert.Equal("02", bll.GetPatientById("P0001").Rows.Cast(Of DataRow).Single()("PT_MH_CODE"))
            ' GetPatientList takes a raw SQL condition, with A as the patient table's alias.
            Assert.Equal("02", bll.GetPatientList("A.PT_NO = 'P0001'").Rows.Cast(Of DataRow).Single()("PT_MH_CODE"))
        Finally
            TestDb.Exec("DELETE FROM hospital WHERE ho_code = '02'")
        End Try
    End Sub

    <Fact>
    Public Sub PatientIsReadWithAVisitWhenNoDoctorIsGiven()
        TestDb.StartPage()
        TestDb.Empty("patient", "salutation", "region", "religion", "users", "mstatus", "introductionsource", "occupation", "doctor",
                     "schememast", "relation", "bloodgroup", "organisation", "state", "insurancemaster", "oprack", "pattype", "district", "cform", "visitdetl")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P0001', 'JOHN MATHEW')")
        ' Visit V1 carries booking serial 7 for doctor D001.
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, bk_slno) VALUES ('V1', 'P0001', 'D001', 7)")

        ' Both the doctor and the next argument are empty and visit V1 is given. The booking
        ' serial must therefore come from that visit row.
        Dim found As DataTable = New PatientBLL().GetPatientById("P0001", "", "", "V1")

        Assert.Equal(7D, CDec(found.Rows.Cast(Of DataRow).Single()("BK_SLNO")))
    End Sub

    <Fact>
    Public Sub PatientPageWithNoFilterListsEachPatientOnceWithItsSalutation()
        TestDb.StartPage()
        TestDb.Empty("patient", "salutation", "hospital")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name) VALUES ('01', 'GENERAL HOSPITAL')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.'), ('MS', 'MS.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P0001', 'JOHN MATHEW', 'MR'), ('P0002', 'ANNA MATHEW', 'MS')")

        ' An empty Criteria and an empty filter, page 1 with 25 rows, list both patients. The
        ' stored aliases 'MR.' and 'MS.' are read as "Mr." and "Ms.".
        Dim page As DataTable = New PatientBLL().RetrieveAsPaginationDt(New Criteria(), "", 1, 25)

        Assert.Equal({"P0001 Mr.", "P0002 Ms."}, page.Rows.Cast(Of DataRow).Select(Function(r) r("PTNO") & " " & r("SALUTATION")).ToArray())
    End Sub

    <Fact>
    Public Sub DoctorsPatientIsListedOnceWithItsMedicoLegalFlag()
        TestDb.StartPage()
        TestDb.Empty("patient", "salutation", "hospital", "visitdetl", "doctorhidesettings", "ipadmiss")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name) VALUES ('01', 'GENERAL HOSPITAL')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code, ptc_mlc) VALUES ('P0001', 'JOHN MATHEW', 'MR', 'Y')")
        ' Two visits with the same doctor give a case in which a per-visit join would repeat the
        ' patient. Single() rules that out.
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code) VALUES ('V1', 'P0001', 'D001'), ('V2', 'P0001', 'D001')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no) VALUES ('IP1', 'P0001')")

        Dim found = New PatientBLL().GetDatatable("", "D001").Rows.Cast(Of DataRow).Single()
        ' With mode "A", the doctor's row carries the patient's admission number from IPADMISS.
        Dim admitted = New PatientBLL().RetrieveAsDt(New Criteria(), "D001", "A").Rows.Cast(Of DataRow).Single()

        Assert.Equal("Y", found("MLCPATIENT"))
        Assert.Equal("IP1", admitted("IP_NO"))
    End Sub

    <Fact>
    Public Sub EditedPatientDetailsAreReadBack()
        TestDb.StartPage()
        TestDb.Empty("patient", "salutation", "region", "religion", "hospital", "users", "mstatus", "introductionsource", "occupation", "doctor",
                     "schememast", "relation", "bloodgroup", "organisation", "state", "insurancemaster", "oprack", "pattype", "district", "cform")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name) VALUES ('01', 'GENERAL HOSPITAL')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.'), ('MS', 'MS.')")
        TestDb.Exec("INSERT INTO region (rg_code, rgc_desc) VALUES ('R1', 'ERNAKULAM')")
        ' P0002 is seeded so the final assertion can show that the edit rewrites only P0001's row.
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, firstname, sa_code, ptc_sex, ptc_mobile) VALUES " &
                    "('P0001', 'JOHN MATHEW', 'JOHN', 'MR', 'M', '9847000001'), ('P0002', 'RAVI NAIR', 'RAVI', 'MR', 'M', '9847000002')")
        ' A given PtNo makes this an edit. The ages 33, 8 and 0 are read back as "33Y 8M ": the
        ' zero day part is dropped but the trailing space stays.
        Dim edited As New PatientDto With {
            .PtNo = "P0001", .PtFullName = "ANNA MATHEW", .PtFirstName = "ANNA", .PtMiddleName = "", .PtGender = "F", .SalutationCode = "MS",
            .PtDOB = New Date(1990, 6, 15), .YearAge = 33, .MonthAge = 8, .DayAge = 0, .PtMobile = " 9847000009 ", .PtEmail = "anna@mail.example",
            .PtAddress1 = "ROSE VILLA", .PtAddress3 = "KAKKANAD", .PtAddress4 = "KOCHI", .PtCity = "ERNAKULAM", .PtRegionCode = "R1", .PtNationality = "INDIAN"}

        Dim saved = New PatientBLL().SavePatientRegistration(edited)
        Dim found As DataTable = New PatientBLL().GetPatientById("P0001")

        Assert.True(saved)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("ANNA MATHEW", found.Rows(0)("PATIENTNAME"))
        ' PTC_PTNAME on read is the salutation alias plus the title-cased name, while PATIENTNAME
        ' is the stored name as saved.
        Assert.Equal("Ms. Anna Mathew", found.Rows(0)("PTC_PTNAME"))
        Assert.Equal("Female", found.Rows(0)("GENDER"))
        Assert.Equal("33Y 8M ", found.Rows(0)("PTAGE"))
        Assert.Equal(New Date(1990, 6, 15), found.Rows(0)("PTD_DOB"))
        ' The mobile number is saved trimmed of its surrounding spaces.
        Assert.Equal("9847000009", found.Rows(0)("PTC_MOBILE"))
        Assert.Equal("ROSE VILLA", found.Rows(0)("PTC_LOADD1"))
        ' REGION is looked up from region code R1.
        Assert.Equal("ERNAKULAM", found.Rows(0)("REGION"))
        Assert.Equal("RAVI NAIR", TestDb.Rows("SELECT ptc_ptname FROM patient WHERE pt_no = 'P0002'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub NewPatientWithoutNumberIsInserted()
        TestDb.StartPage()
        TestDb.Empty("patient")
        ' An empty PtNo makes SavePatientRegistration insert, so the row is then found by name.
        Dim registered As New PatientDto With {
            .PtNo = "", .PtServiceNo = "S42", .PtDate = New Date(2024, 3, 5), .PtFullName = "ANNA MATHEW", .PtFirstName = "ANNA", .PtMiddleName = "", .PtGender = "F",
            .SalutationCode = "MS", .PtDOB = New Date(1990, 6, 15), .YearAge = 33, .MonthAge = 8, .DayAge = 0, .PtMobile = "9847000009", .PtAddress1 = "ROSE VILLA",
            .PtNationality = "INDIAN", .PtReligionCode = "HIN", .PatientType = "GEN", .BloodGorup = "B+", .CivilCardNo = "784-1990-1234567-1"}

        Assert.True(New PatientBLL().SavePatientRegistration(registered))

        Dim row = TestDb.Rows("SELECT ptc_servno, ptd_date, ptc_type, ptc_sex, ptn_yearage, sa_code, ptc_loadd1, ptc_nationality, rl_code, pt_code, bg_code, ptc_ent, ptc_civilcardno " &
                              "FROM patient WHERE ptc_ptname = 'ANNA MATHEW'").Rows(0)
        ' The dto sets neither ptc_type nor ptc_ent, yet the insert writes "O" and "N". BloodGorup
        ' goes to bg_code and PatientType to pt_code.
        Assert.Equal({"S42", "O", "F", "MS", "ROSE VILLA", "INDIAN", "HIN", "GEN", "B+", "N", "784-1990-1234567-1"},
                     {row("ptc_servno"), row("ptc_type"), row("ptc_sex"), row("sa_code"), row("ptc_loadd1"), row("ptc_nationality"), row("rl_code"), row("pt_code"), row("bg_code"), row("ptc_ent"), row("ptc_civilcardno")})
        Assert.Equal(New Date(2024, 3, 5), row("ptd_date"))
        ' The age column comes back as a Decimal, hence 33D.
        Assert.Equal(33D, row("ptn_yearage"))
    End Sub

    <Fact>
    Public Sub NewPatientKeepsItsSecondAddressLineAndHomePhone()
        TestDb.StartPage()
        TestDb.Empty("patient")
        Dim registered As New PatientDto With {
            .PtNo = "", .PtFullName = "ANNA MATHEW", .PtDOB = New Date(1990, 6, 15), .PtAddress2 = "MG ROAD", .PtAddress4 = "KOCHI",
            .PtHomePhone = "0484000002", .PtPhone = "0484000009"}

        Assert.True(New PatientBLL().SavePatientRegistration(registered))

        ' PtAddress2 lands in ptc_loadd2, PtHomePhone in ptc_lophone and PtPhone in ptc_prphone.
        Dim row = TestDb.Rows("SELECT ptc_loadd2, ptc_loadd4, ptc_lophone, ptc_prphone FROM patient WHERE ptc_ptname = 'ANNA MATHEW'").Rows(0)
        Assert.Equal({"MG ROAD", "KOCHI", "0484000002", "0484000009"}, {row("ptc_loadd2"), row("ptc_loadd4"), row("ptc_lophone"), row("ptc_prphone")})
    End Sub

    <Fact>
    Public Sub ForeignerKeepsItsPassportIssueDateAndDocumentExpiry()
        TestDb.StartPage()
        TestDb.Empty("cform")
        Dim foreigner As New PatientDto With {.PtNo = "P0001", .PassportNo = "K1234567", .PassIssueDate = New Date(2020, 1, 15), .PassExpiryDate = New Date(2030, 1, 14),
            .DocIssuedDate = New Date(2023, 6, 1), .DocExpiryDate = New Date(2025, 5, 31)}

        ' The first save creates the CFORM row for P0001. Its cfd_issueddate holds the passport
        ' issue date, not DocIssuedDate.
        Assert.True(New PatientBLL().SaveForeigner(foreigner))
        Dim issued = TestDb.Rows("SELECT cfd_issueddate FROM cform WHERE pt_no = 'P0001'").Rows(0)(0)
        foreigner.DocExpiryDate = New Date(2026, 5, 31)
        ' A second save with only the document expiry changed rewrites that value on the patient's
        ' row.
        Assert.True(New PatientBLL().SaveForeigner(foreigner))

        Assert.Equal(New Date(2020, 1, 15), issued)
        Assert.Equal(New Date(2026, 5, 31), TestDb.Rows("SELECT cfd_docexpiry FROM cform WHERE pt_no = 'P0001'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub BlockedPatientWithNoBlockMessageOrMergeFlagIsReportedBlocked()
        TestDb.StartPage()
        TestDb.Empty("blockpatient")
        ' The block row has a NULL message and a NULL merge flag, with only the stop flag set to
        ' 'Y'.
        TestDb.Exec("INSERT INTO blockpatient (pt_no, ptc_desc, ptc_stop, ptc_ptmerge) VALUES ('P0001', NULL, 'Y', NULL)")
        Try
            Dim patient As New MRDBlockPatientDto With {.BPC_Ending = "P0001"}

            ' Both checks still return a non-empty message for P0001. An unblocked number gets
            ' Nothing from CheckBlockedPatient.
            Assert.False(String.IsNullOrEmpty(New PatientBLL().CheckBlockedPatient(patient)))
            Assert.False(String.IsNullOrEmpty(New PatientBLL().CheckBlockedAndMergedPatient(patient)))
            Assert.Null(New PatientBLL().CheckBlockedPatient(New MRDBlockPatientDto With {.BPC_Ending = "P0002"}))
        Finally
            ' The block row is cleared even if an assertion fails.
            TestDb.Empty("blockpatient")
        End Try
    End Sub

End Class
