' Tests the pre-catheterization checklist by saving one checklist for patient P0001 on admission
' IP100 into emptied tables and reading it back through all three read methods. The checklist has
' three items. Items 1 and 2 fall in the 1-12 range that GetSavedProcValues returns, and item 14
' falls in the 13-20 range that GetChildDataValues returns. The asserts cover the checklist
' number, the entry-date format, the item values and the stored weight.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PreCatherizationBLL.SavePreCathInvestigation writes an admitted patient's pre-catheterization
''' checklist (PRECATHINVGSTCHECKLIST, first number of the year 'yyyy000001') with its items
''' (PRECATHINVGSTCHECKLIST_INVGST); GetMasterDataForPatient lists the checklists and
''' GetSavedProcValues / GetChildDataValues read its items 1-12 and 13-20 back.
''' </summary>
Public Class PreCatherizationBLLTests

    <Fact>
    Public Sub ChecklistIsWrittenWithItsItemsAndReadBack()
        TestDb.StartPage()
        ' Emptying both tables makes this checklist the first of the year, so it is numbered
        ' year-000001.
        TestDb.Empty("precathinvgstchecklist", "precathinvgstchecklist_invgst")
        Dim entered As New Date(2024, 6, 3, 15, 20, 10)
        Dim checklist As New PreCatherizationDto With {.PatientNo = "P0001", .IpNo = "IP100", .DoCode = "D001", .PWeight = "72.5", .PHeight = "168",
                                                       .piddate = entered, .pideditdate = entered, .UserCode = "ADMN"}
        Dim items As New List(Of PreCatherizationDto) From {
            New PreCatherizationDto With {.PC_SLNO = "1", .PD_Code = "L045", .PN_Verify = "Y"c, .Pdn_values = "13.2"},
            New PreCatherizationDto With {.PC_SLNO = "2", .PD_Code = "L101", .PN_Verify = "N"c, .Pdn_values = "NEGATIVE"},
            New PreCatherizationDto With {.PC_SLNO = "14", .PN_Verify = "Y"c, .NpoRemark = "NPO FROM MIDNIGHT"}}

        Dim saved = New PreCatherizationBLL().SavePreCathInvestigation(checklist, items, "S")
        Dim listed As DataTable = New PreCatherizationBLL().GetMasterDataForPatient("P0001", "IP100")
        Dim tests As DataTable = New PreCatherizationBLL().GetSavedProcValues("P0001", "IP100")
        ' Only the entry date is passed to find the 13-20 items; the third argument is left empty.
        Dim others As DataTable = New PreCatherizationBLL().GetChildDataValues("P0001", "IP100", "", entered)

        ' The number is built from the current year, while the entry date is in 2024, so the two
        ' years can differ.
        Dim number = Date.Now.Year & "000001"
        Assert.True(saved)
        Assert.Equal(1, listed.Rows.Count)
        Assert.Equal(number, listed.Rows(0)("ReqNo").ToString())
        ' The entry date comes back day-first with a 12-hour clock: 15:20:10 is shown as 03:20:10
        ' PM.
        Assert.Equal("03/06/2024 03:20:10 PM", listed.Rows(0)("ENTRYDATE"))
        Assert.Equal(2, tests.Rows.Count)
        ' The first test item returns its code, value and verify flag as entered: L045, 13.2 and
        ' Y.
        Assert.Equal({"L045", "13.2", "Y"}, {tests.Rows(0)("PIN_PDCODE").ToString(), tests.Rows(0)("PIN_VALUES").ToString(), tests.Rows(0)("PIN_VERIFY").ToString()})
        Assert.Equal("NEGATIVE", tests.Rows(1)("PIN_VALUES").ToString())
        Assert.Equal(1, others.Rows.Count)
        Assert.Equal("NPO FROM MIDNIGHT", others.Rows(0)("PIC_NPOREMARK"))
        ' The weight is given as the string 72.5 and is read back as the number 72.5.
        Assert.Equal(72.5D, CDec(TestDb.Rows("SELECT pin_weight FROM precathinvgstchecklist").Rows(0)(0)))
    End Sub

End Class
