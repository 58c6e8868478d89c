' Saves a diet follow-up built by FollowUp into an empty DTFOLLOWUPFORM and checks the stored
' values through GetDietAssessmentFollowUp. It then saves the follow-up again with its serial set,
' to show that the second save changes the row instead of adding one.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DTAssesmentFollowupBLL.SaveDietFollowUp writes a dietitian's follow-up (DTFOLLOWUPFORM) under a
''' new serial, or updates the one whose serial it is given; GetDietAssessmentFollowUp reads the
''' patient's follow-ups for the doctor and the admission back.
''' </summary>
Public Class DTAssesmentFollowupBLLTests

    ''' <summary>
    ''' Numeric fields are given as strings; the assertions read them back as decimals, for example
    ''' "72.5" as 72.5.
    ''' </summary>
    Private Function FollowUp() As DTAssessmentFollowupDto
        Return New DTAssessmentFollowupDto With {.PTNo = "P001", .DoCode = "D001", .IPNO = "IP001", .USCode = "ADMN", .DFNHEIGHT = "165",
            .DFNWEIGHT = "72.5", .DFNBMI = "26.6", .DFNPROTREQ = "60", .DFNTEE = "1800", .DFDDATETIME = New Date(2024, 3, 5, 14, 5, 9),
            .DFCDIETPRESC = "LOW SALT DIET", .DFCDIETINTAKE = "HALF PORTIONS"}
    End Function

    <Fact>
    Public Sub FollowUpIsWrittenAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("dtfollowupform")

        Assert.True(New DTAssesmentFollowupBLL().SaveDietFollowUp(FollowUp()))
        Dim found As DataTable = New DTAssesmentFollowupBLL().GetDietAssessmentFollowUp("P001", "IP001", "D001", "IP")

        Assert.Equal(1, found.Rows.Count)
        ' The first save on an empty table gets the current year followed by "01000001".
        Assert.Equal(Date.Now.Year & "01000001", found.Rows(0)("DFC_SLNO"))
        Assert.Equal(New Date(2024, 3, 5, 14, 5, 9), found.Rows(0)("DFD_DATETIME"))
        Assert.Equal(72.5D, found.Rows(0)("DFN_WEIGHT"))
        Assert.Equal(1800D, found.Rows(0)("DFN_TEE"))
        Assert.Equal("LOW SALT DIET", found.Rows(0)("DFC_DIETPRESC"))
        Assert.Equal("01", TestDb.Rows("SELECT dfc_mhcode FROM dtfollowupform").Rows(0)(0))
        ' The same patient and doctor under another admission, IP002, find nothing.
        Assert.Equal(0, New DTAssesmentFollowupBLL().GetDietAssessmentFollowUp("P001", "IP002", "D001", "IP").Rows.Count)
    End Sub

    <Fact>
    Public Sub FollowUpWithItsSerialIsUpdated()
        TestDb.StartPage()
        TestDb.Empty("dtfollowupform")
        Assert.True(New DTAssesmentFollowupBLL().SaveDietFollowUp(FollowUp()))
        Dim changed = FollowUp()
        ' Setting the serial that the first save produced turns the next save into an update of
        ' that row.
        changed.DfcSLNO = Date.Now.Year & "01000001"
        changed.DFNWEIGHT = "70"
        changed.DFCDIETINTAKE = "FULL PORTIONS"

        Assert.True(New DTAssesmentFollowupBLL().SaveDietFollowUp(changed))

        Dim rows = TestDb.Rows("SELECT dfn_weight, dfc_dietintake FROM dtfollowupform")
        ' There is still one row, and it holds the changed weight and intake.
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal(70D, rows.Rows(0)("dfn_weight"))
        Assert.Equal("FULL PORTIONS", rows.Rows(0)("dfc_dietintake"))
    End Sub

End Class
