' Two tests drive the lead workflow against seeded lookup tables. The first saves a new lead,
' finds it through the search with a filter clause, checks the generated numbers and the formatted
' columns, then reads it back by serial number. The second seeds two leads and one existing
' communication, saves two follow-ups on one lead, and checks their numbering, the count, and the
' lead's updated status and date.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' LeadManagementBLL.SaveLeadStatus records a marketing lead (MKLEAD, numbered by
''' GEN_LEADMGMT_NO within the financial year and GEN_LEADMGMT_SLNO); LeadeSearch lists it as
''' pending with its type and preferred communication, LeadDetails reads it back in full.
''' SaveLeadCommunication records a follow-up (MKLEADCOMMU: GEN_LEADCOMM_SLNO, numbered within the
''' lead by GEN_LEADCOMM_NO, which GetFollowUpCnt shows) and moves the lead's status and follow-up date.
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
        ' The financial year is two two-digit years. On 15 March 2026 it is "2526"; on 15 April
        ' 2026 it is "2627". The first lead of that year is therefore expected as "2526000001".
        Dim finYear = If(Date.Today.Month >= 4, Date.Today.ToString("yy") & Date.Today.AddYears(1).ToString("yy"), Date.Today.AddYears(-1).ToString("yy") & Date.Today.ToString("yy"))
        Assert.Equal(finYear & "000001", found("LDC_NO"))
        ' The serial is the calendar year, then "01", then a six-digit counter; in 2026 the first
        ' lead is "202601000001".
        Assert.Equal(Date.Today.Year & "01000001", found("LDC_SLNO"))
        ' The search returns the name and the descriptions in title case, and shows the lead-for
        ' code "P" as "Self".
        Assert.Equal("John Mathew", found("LDC_PTNAME"))
        Assert.Equal("Self", found("LeadFor"))
        Assert.Equal("Health Check", found("LTC_DESC"))
        Assert.Equal("Phone Call", found("CTC_DESC"))
        Assert.Equal("Pending", found("Status"))
        Assert.Equal(Date.Today.AddDays(3).ToString("dd/MM/yyyy"), found("LDD_FDATE"))
        Dim details = New LeadManagementBLL().LeadDetails(CStr(found("LDC_SLNO"))).Rows.Cast(Of DataRow).Single()
        ' Details give the date of birth as dd/MM/yyyy text, while the source description stays in
        ' the case it was stored in.
        Assert.Equal("01/02/1980", details("LDD_DOB"))
        Assert.Equal("NEWSPAPER", details("IS_DESC"))
        Assert.Equal("9847000001", details("LDC_LOPHONE"))
    End Sub

    <Fact>
    Public Sub CommunicationsAreNumberedWithinTheLead()
        TestDb.StartPage()
        TestDb.Empty("mklead", "mkleadcommu")
        ' Two leads are seeded so the test can show that numbering is per lead.
        TestDb.Exec("INSERT INTO mklead (ldc_slno, ldc_mhcode, lsc_code) VALUES ('L1', '01', 'P'), ('L2', '01', 'P')")
        ' L2 already has communication number 1 and a serial of X, yet L1's communications still
        ' start at 1 and at a counter of 000001.
        TestDb.Exec("INSERT INTO mkleadcommu (lcc_slno, lcc_no, ldc_slno, lcc_mhcode) VALUES ('X', '1', 'L2', '01')")
        Dim leads As New LeadManagementBLL

        For Each remark In {"CALLED", "VISITED"}
            Assert.True(leads.SaveLeadCommunication(New LeadCommunicationDto With {.LDC_SLNO = "L1", .LSC_CODE = "F", .CTC_CODE = "PH", .EntDate = Date.Today,
                .FollowUpDt = Date.Today.AddDays(2), .LCC_REMARK = remark, .LCC_MHCODE = "01", .UserCode = "ADMN"}))
        Next

        Dim saved = TestDb.Rows("SELECT lcc_slno, lcc_no, lcc_remark FROM mkleadcommu WHERE ldc_slno = 'L1' ORDER BY lcc_slno")
        Assert.Equal({Date.Today.Year & "01000001", Date.Today.Year & "01000002"}, saved.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("lcc_slno"))).ToArray())
        Assert.Equal({"1", "2"}, saved.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("lcc_no"))).ToArray())
        Assert.Equal("VISITED", saved.Rows(1)("lcc_remark"))
        ' Two communications are saved on L1 and "3" is expected, so the value is the number the
        ' next follow-up would get; L2's row does not count.
        Assert.Equal("3", leads.GetFollowUpCnt("L1", "01"))
        Dim lead = TestDb.Rows("SELECT lsc_code, ldd_fdate FROM mklead WHERE ldc_slno = 'L1'").Rows(0)
        ' Each save moves the lead's status and follow-up date to those of the communication, so
        ' the lead holds the last one's F and today plus two days.
        Assert.Equal("F", lead("lsc_code"))
        Assert.Equal(Date.Today.AddDays(2), lead("ldd_fdate"))
    End Sub

End Class
