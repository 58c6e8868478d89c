Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PatientBLL.SavePatientRegistration rewrites a registered patient's details (the PATIENT row of
''' its PT_NO); GetPatientById reads the patient back with salutation, age text and gender.
''' </summary>
Public Class PatientBLLTests

    <Fact>
    Public Sub EditedPatientDetailsAreReadBack()
        TestDb.StartPage()
        TestDb.Empty("patient", "salutation", "region", "religion", "hospital", "users", "mstatus", "introductionsource", "occupation", "doctor",
                     "schememast", "relation", "bloodgroup", "organisation", "state", "insurancemaster", "oprack", "pattype", "district", "cform")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name) VALUES ('01', 'GENERAL HOSPITAL')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.'), ('MS', 'MS.')")
        TestDb.Exec("INSERT INTO region (rg_code, rgc_desc) VALUES ('R1', 'ERNAKULAM')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, firstname, sa_code, ptc_sex, ptc_mobile) VALUES " &
                    "('P0001', 'JOHN MATHEW', 'JOHN', 'MR', 'M', '9847000001'), ('P0002', 'RAVI NAIR', 'RAVI', 'MR', 'M', '9847000002')")
        Dim edited As New PatientDto With {
            .PtNo = "P0001", .PtFullName = "ANNA MATHEW", .PtFirstName = "ANNA", .PtMiddleName = "", .PtGender = "F", .SalutationCode = "MS",
            .PtDOB = New Date(1990, 6, 15), .YearAge = 33, .MonthAge = 8, .DayAge = 0, .PtMobile = " 9847000009 ", .PtEmail = "anna@mail.example",
            .PtAddress1 = "ROSE VILLA", .PtAddress3 = "KAKKANAD", .PtAddress4 = "KOCHI", .PtCity = "ERNAKULAM", .PtRegionCode = "R1", .PtNationality = "INDIAN"}

        Dim saved = New PatientBLL().SavePatientRegistration(edited)
        Dim found As DataTable = New PatientBLL().GetPatientById("P0001")

        Assert.True(saved)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("ANNA MATHEW", found.Rows(0)("PATIENTNAME"))
        Assert.Equal("Ms. Anna Mathew", found.Rows(0)("PTC_PTNAME"))
        Assert.Equal("Female", found.Rows(0)("GENDER"))
        Assert.Equal("33Y 8M ", found.Rows(0)("PTAGE"))
        Assert.Equal(New Date(1990, 6, 15), found.Rows(0)("PTD_DOB"))
        Assert.Equal("9847000009", found.Rows(0)("PTC_MOBILE"))
        Assert.Equal("ROSE VILLA", found.Rows(0)("PTC_LOADD1"))
        Assert.Equal("ERNAKULAM", found.Rows(0)("REGION"))
        Assert.Equal("RAVI NAIR", TestDb.Rows("SELECT ptc_ptname FROM patient WHERE pt_no = 'P0002'").Rows(0)(0))
    End Sub

End Class
