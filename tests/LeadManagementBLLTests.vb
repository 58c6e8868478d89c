Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' LeadManagementBLL.SaveLeadStatus records a marketing lead (MKLEAD, numbered by
''' GEN_LEADMGMT_NO within the financial year and GEN_LEADMGMT_SLNO); LeadeSearch lists it as
''' pending with its type and preferred communication, LeadDetails reads it back in full.
''' </summary>
Public Class LeadManagementBLLTests

    <Fact>
    Public Sub NewLeadIsRecordedAndFoundPending()
        TestDb.StartPage()
        TestDb.Empty("hospital", "mklead", "users", "salutation", "mkcommtype", "mkleadtype", "mkleadstatus", "state", "nationality", "region", "relation", "introductionsource")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth) VALUES ('01', 4)")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO mkcommtype (ctc_code, ctc_desc) VALUES ('PH', 'PHONE CALL')")
        TestDb.Exec("INSERT INTO mkleadtype (ltc_code, ltc_desc) VALUES ('HC', 'HEALTH CHECK')")
        TestDb.Exec("INSERT INTO introductionsource (is_code, is_desc) VALUES ('NP', 'NEWSPAPER')")
        Dim lead As New LeadManagementDto With {.LDC_FOR = "P", .SalutationCode = "MR", .PtFullName = "JOHN MATHEW", .PtGender = "M", .PtDOB = New Date(1980, 2, 1),
            .YearAge = 46, .PtMobile = "9847000001", .Leadtype = "HC", .LeadTitle = "EXECUTIVE CHECKUP", .LeadDesc = "ASKED FOR PACKAGE RATES", .PrefComm = "PH",
            .SourceofInf = "NP", .LDate = Date.Today, .FollowUpDt = Date.Today.AddDays(3), .mhcode = "01", .UserCode = "ADMN"}

        Assert.True(New LeadManagementBLL().SaveLeadStatus(lead))

        Dim found = New LeadManagementBLL().LeadeSearch(" MKLEAD.LDC_MHCODE = '01' ").Rows.Cast(Of DataRow).Single()
        Dim finYear = If(Date.Today.Month >= 4, Date.Today.ToString("yy") & Date.Today.AddYears(1).ToString("yy"), Date.Today.AddYears(-1).ToString("yy") & Date.Today.ToString("yy"))
        Assert.Equal(finYear & "000001", found("LDC_NO"))
        Assert.Equal(Date.Today.Year & "01000001", found("LDC_SLNO"))
        Assert.Equal("John Mathew", found("LDC_PTNAME"))
        Assert.Equal("Self", found("LeadFor"))
        Assert.Equal("Health Check", found("LTC_DESC"))
        Assert.Equal("Phone Call", found("CTC_DESC"))
        Assert.Equal("Pending", found("Status"))
        Assert.Equal(Date.Today.AddDays(3).ToString("dd/MM/yyyy"), found("LDD_FDATE"))
        Dim details = New LeadManagementBLL().LeadDetails(CStr(found("LDC_SLNO"))).Rows.Cast(Of DataRow).Single()
        Assert.Equal("01/02/1980", details("LDD_DOB"))
        Assert.Equal("NEWSPAPER", details("IS_DESC"))
        Assert.Equal("9847000001", details("LDC_LOPHONE"))
    End Sub

End Class
