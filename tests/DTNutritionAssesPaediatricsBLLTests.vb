' Saves a paediatric nutrition assessment built by Assessment and reads it through
' GetNutritionaAssessments for admission IP001. It then updates the same record by its code and
' checks that setting its status to 'N' removes it from that list while the row itself stays in
' the table.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DTNutritionAssesPaediatricsBLL: a child's nutrition assessment is saved
''' (DTASSESSNUTRITIONPAEDIA) under a new code and listed for the admission while active ('Y');
''' an update rewrites it, and one made inactive is no longer listed.
''' </summary>
Public Class DTNutritionAssesPaediatricsBLLTests

    Private Function Assessment() As DTNutritionAssesPaediatricsDto
        Return New DTNutritionAssesPaediatricsDto With {.PT_NO = "P001", .IP_NO = "IP001", .DO_CODE = "D001", .US_CODE = "ADMN",
            .NutritionDATETIME = New Date(2024, 3, 5, 10, 0, 0), .HEADCIRC = 46, .WEIGHT = 11, .HEIGHT = 82, .MALNUTRITION = "Y",
            .DIETPRESCRIBED = "HIGH PROTEIN", .DNC_STATUS = "Y"}
    End Function

    <Fact>
    Public Sub AssessmentIsSavedAndListedForTheAdmission()
        TestDb.StartPage()
        TestDb.Empty("dtassessnutritionpaedia")

        Assert.True(New DTNutritionAssesPaediatricsBLL().SaveNutritionAssessmentPaediatrics(Assessment()))
        Dim listed As DataTable = New DTNutritionAssesPaediatricsBLL().GetNutritionaAssessments("IP001", "P001")

        Assert.Equal(1, listed.Rows.Count)
        ' The code is Date.Today.Year followed by "01000001" for the first assessment on an empty
        ' table.
        Assert.Equal(Date.Today.Year & "01000001", listed.Rows(0)("DNC_CODE"))
        Assert.Equal(46D, listed.Rows(0)("DNN_HEADCIRC"))
        Assert.Equal(11D, listed.Rows(0)("DNN_WEIGHT"))
        Assert.Equal("HIGH PROTEIN", listed.Rows(0)("DNC_DIETPRESCRIBED"))
        ' Only the date of the assessment is returned; the 10:00 time is not.
        Assert.Equal(New Date(2024, 3, 5), listed.Rows(0)("DND_DATETIME"))
        ' MH_CODE is "01" even though Assessment never sets it.
        Assert.Equal("01", listed.Rows(0)("MH_CODE"))
    End Sub

    <Fact>
    Public Sub UpdatedAssessmentMadeInactiveIsNoLongerListed()
        TestDb.StartPage()
        TestDb.Empty("dtassessnutritionpaedia")
        Assert.True(New DTNutritionAssesPaediatricsBLL().SaveNutritionAssessmentPaediatrics(Assessment()))
        Dim changed = Assessment()
        ' UpdateNutritionAssessmentPaediatrics finds the record by the code the first save
        ' produced.
        changed.DNN_CODE = Date.Today.Year & "01000001"
        changed.WEIGHT = 12
        changed.DNC_STATUS = "N"

        Assert.True(New DTNutritionAssesPaediatricsBLL().UpdateNutritionAssessmentPaediatrics(changed))

        ' Inactive rows are left out of the list, but the row is still in the table, as the next
        ' query shows.
        Assert.Equal(0, New DTNutritionAssesPaediatricsBLL().GetNutritionaAssessments("IP001", "P001").Rows.Count)
        Dim row = TestDb.Rows("SELECT dnn_weight, dnc_status, dnd_editdate FROM dtassessnutritionpaedia").Rows(0)
        Assert.Equal(12D, row("dnn_weight"))
        Assert.Equal("N", row("dnc_status"))
        ' The update fills dnd_editdate with a date value.
        Assert.IsType(Of Date)(row("dnd_editdate"))
    End Sub

End Class
