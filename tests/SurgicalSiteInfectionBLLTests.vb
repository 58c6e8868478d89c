' Checks that two infection entries for the same patient, admission and doctor get serials 1 and
' 2. They are read back newest procedure first, joined to the procedure names in vw_surmast. A
' second test saves an entry again with its serial copied in, and checks that this updates the one
' row rather than adding another.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' SurgicalSiteInfectionBLL.SaveSurgicalSiteInfections writes an in-patient's surgical site
''' infection entry (SURGSITEINFECTION) under the next SIN_SLNO of patient, admission and doctor,
''' or, given its SIN_SLNO, updates it; LoadPrevSurgicalSiteInfections reads the entries back,
''' newest procedure first, with the procedure's name.
''' </summary>
Public Class SurgicalSiteInfectionBLLTests

    ''' <summary>
    ''' Builds an entry whose onset is three days after the procedure; day 10 gives onset 13 March,
    ''' as asserted below.
    ''' </summary>
    Private Function Entry(ByVal procedure As String, ByVal day As Integer, ByVal outcome As String) As SurgicalSiteDto
        Return New SurgicalSiteDto With {.Ptno = "P0001", .Ipno = "IP0001", .Docode = "D001", .SurPdCode = procedure,
            .ProcDate = New Date(2024, 3, day), .OnsetDate = New Date(2024, 3, day + 3), .SpecFever = "Y", .SpecRedness = "N", .PatientOutcome = outcome}
    End Function

    <Fact>
    Public Sub EntriesAreWrittenAndReadBackNewestFirst()
        TestDb.StartPage()
        TestDb.Empty("surgsiteinfection", "vw_surmast")
        ' vw_surmast is filled directly here so that each procedure code has a name to join.
        TestDb.Exec("INSERT INTO vw_surmast (sr_code, src_desc) VALUES ('S1', 'APPENDICECTOMY'), ('S2', 'HERNIORRHAPHY')")
        Dim first = Entry("S1", 1, "RECOVERED")
        Dim second = Entry("S2", 10, "UNDER TREATMENT")

        ' Each save writes the new serial back into SISlno of the DTO it was given.
        Assert.True(New SurgicalSiteInfectionBLL().SaveSurgicalSiteInfections(first))
        Assert.True(New SurgicalSiteInfectionBLL().SaveSurgicalSiteInfections(second))
        Dim found As DataTable = New SurgicalSiteInfectionBLL().LoadPrevSurgicalSiteInfections("P0001", "IP0001", "D001")

        Assert.Equal("1", first.SISlno)
        Assert.Equal("2", second.SISlno)
        ' HERNIORRHAPHY comes first because its procedure date, 10 March, is later than the 1
        ' March of APPENDICECTOMY.
        Assert.Equal({"HERNIORRHAPHY", "APPENDICECTOMY"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SRC_DESC"))).ToArray())
        Assert.Equal("UNDER TREATMENT", found.Rows(0)("SIC_PATIENTOUTCOME"))
        Assert.Equal(New Date(2024, 3, 13), found.Rows(0)("SID_ONSETDATE"))
        Assert.Equal("Y", found.Rows(0)("SIC_SPECFEVER"))
        ' Neither user nor hospital is set on the DTO; ADMN and 01 match the session values set by
        ' StartPage.
        Assert.Equal("ADMN", found.Rows(0)("US_CODE"))
        Assert.Equal("01", found.Rows(0)("SIC_MHCODE"))
    End Sub

    <Fact>
    Public Sub EntryWithItsSerialIsUpdatedNotAdded()
        TestDb.StartPage()
        TestDb.Empty("surgsiteinfection", "vw_surmast")
        Dim entered = Entry("S1", 1, "UNDER TREATMENT")
        ' The first save stores serial 1 on entered.
        Call New SurgicalSiteInfectionBLL().SaveSurgicalSiteInfections(entered)
        Dim edited = Entry("S1", 1, "RECOVERED")
        ' Carrying the stored serial over is what makes the next save an update.
        edited.SISlno = entered.SISlno

        Assert.True(New SurgicalSiteInfectionBLL().SaveSurgicalSiteInfections(edited))

        ' The extra argument narrows the read to serial 1.
        Dim found As DataTable = New SurgicalSiteInfectionBLL().LoadPrevSurgicalSiteInfections("P0001", "IP0001", "D001", "1")
        Assert.Equal("RECOVERED", found.Rows.Cast(Of DataRow).Single()("SIC_PATIENTOUTCOME"))
        ' PostgreSQL count(*) is bigint, hence the Long literal; one row means no second entry was
        ' added.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM surgsiteinfection").Rows(0)(0))
    End Sub

End Class
