' Checks the CLABSI form save in both modes. "S" numbers a new form one above the table's highest
' and writes its lab and antibiotic rows. "E" rewrites the header and reconciles the lab rows by
' their flags. The lab and history lists reuse the form DTO, each entry filling only its own row's
' fields, while the header's hospital and user come from the session and overwrite stored values
' on edit.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' NSClabseFormBLL.SaveCLABSEFormDetails (mode "S") writes a CLABSI form (CLABSIFORM) numbered one
''' above the table's highest, its dated lab rows (CLABSIFORMDETL) and antibiotic history
''' (CLABSIABHISTORY); the Load methods read them back.
''' </summary>
Public Class NSClabseFormBLLTests

    <Fact>
    Public Sub SavedFormIsNumberedAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("clabsiform", "clabsiformdetl", "clabsiabhistory")
        ' Form 41 belongs to another patient and is the highest, so the new form becomes 41 + 1 =
        ' 42.
        TestDb.Exec("INSERT INTO clabsiform (cfn_slno, pt_no, ip_no) VALUES (41, 'P0099', 'IP0099')")
        Dim form As New NSClabseFormDto With {
            .PT_NO = "P0001", .IP_NO = "IP0001", .DoCode = "D001", .Diagnosis = "SEPSIS",
            .DeviceInsertionDate = New Date(2024, 3, 1, 14, 30, 0), .DeviceInsertionPlace = "RIGHT SUBCLAVIAN",
            .CentralLineDays = "4", .HistoryofPatient = "FEVER SINCE 2 DAYS"}
        ' The middle entry has no ClabsiDate and is not stored. Only the two dated rows come back,
        ' counted 1 and 2.
        Dim labs As New List(Of NSClabseFormDto) From {
            New NSClabseFormDto With {.ClabsiDate = New Date(2024, 3, 2, 9, 0, 0), .TLC = "12000", .Fever = "Y", .Specimen = "BLOOD", .CulutreReport = "STAPH AUREUS"},
            New NSClabseFormDto With {.TLC = "9000", .Fever = "N"},
            New NSClabseFormDto With {.ClabsiDate = New Date(2024, 3, 4, 9, 0, 0), .TLC = "8000", .Fever = "N", .Specimen = "BLOOD", .CulutreReport = "NO GROWTH"}}
        Dim history As New List(Of NSClabseFormDto) From {
            New NSClabseFormDto With {.AHDate = New Date(2024, 3, 2), .AHStartedon = New Date(2024, 3, 2), .noofdays = "5"}}

        Assert.True(New NSClabseFormBLL().SaveCLABSEFormDetails(form, labs, history, "S"))

        Dim forms As DataTable = New NSClabseFormBLL().LoadCLABSEFormDetails("P0001", "IP0001")
        Assert.Equal(1, forms.Rows.Count)
        Assert.Equal(42D, forms.Rows(0)("CFN_SLNO"))
        Assert.Equal("SEPSIS", forms.Rows(0)("CFC_DIAGNOSIS"))
        ' The device date comes back as day/month/year text with a 12-hour clock: 14:30 on 1 March
        ' 2024 reads 01/03/2024 02:30:00 PM.
        Assert.Equal("01/03/2024 02:30:00 PM", forms.Rows(0)("DEVICEDATE"))
        Assert.Equal("RIGHT SUBCLAVIAN", forms.Rows(0)("CFC_DEVICEPLACE"))
        Dim lab As DataTable = New NSClabseFormBLL().LoadClabsiDetails("42")
        Assert.Equal(2, lab.Rows.Count)
        Assert.Equal({1D, 2D}, {lab.Rows(0)("Count"), lab.Rows(1)("Count")})
        Assert.Equal({"STAPH AUREUS", "NO GROWTH"}, {lab.Rows(0)("CultureReport"), lab.Rows(1)("CultureReport")})
        ' TLC is given as text and stored as a number: 8000 for the second dated row.
        Assert.Equal(8000D, lab.Rows(1)("TLC"))
        Dim antibiotics As DataTable = New NSClabseFormBLL().LoadAntibioticDetails("42")
        Assert.Equal(1, antibiotics.Rows.Count)
        Assert.Equal(5D, antibiotics.Rows(0)("Noofdays"))
        ' No stop date was given, so the column is null.
        Assert.IsType(Of DBNull)(antibiotics.Rows(0)("ABStoppedon"))
        Dim saved = TestDb.Rows("SELECT mh_code, us_code, do_code FROM clabsiform WHERE cfn_slno = 42")
        Assert.Equal({"01", "ADMN", "D001"}, {saved.Rows(0)(0), saved.Rows(0)(1), saved.Rows(0)(2)})
    End Sub

    <Fact>
    Public Sub EditUpdatesFlaggedRowsAddsNewOnesAndRemovesRemovedOnes()
        TestDb.StartPage()
        TestDb.Empty("clabsiform", "clabsiformdetl", "clabsiabhistory")
        ' The form starts with hospital 02 and user OLD, so the edit's overwrite to the session's
        ' 01 and ADMN is visible.
        TestDb.Exec("INSERT INTO clabsiform (cfn_slno, pt_no, ip_no, cfc_diagnosis, mh_code, us_code) VALUES (7, 'P0001', 'IP0001', 'FEVER', '02', 'OLD')")
        TestDb.Exec("INSERT INTO clabsiformdetl (cfn_slno, cdn_cnt, cdn_tlc, cdc_fever) VALUES (7, 1, 11000, 'Y'), (7, 2, 9000, 'N'), (7, 3, 7000, 'N')")
        Dim form As New NSClabseFormDto With {.CFNSLNO = "7", .DoCode = "D002", .Diagnosis = "CLABSI",
            .DeviceInsertionDate = New Date(2024, 3, 1, 8, 0, 0), .CentralLineDays = "6"}
        ' Serial 1 is saved and edited, so it is updated. Serial 2 is flagged removed, so it is
        ' deleted. Serial 3 is saved but not edited, so its TLC of 1 is ignored and 7000 stays.
        ' Serial 4 is not saved, so it is inserted.
        Dim labs As New List(Of NSClabseFormDto) From {
            New NSClabseFormDto With {.SerialNo = "1", .IsSaved = True, .IsEdited = True, .TLC = "15000", .Fever = "Y", .Specimen = "BLOOD"},
            New NSClabseFormDto With {.SerialNo = "2", .IsSaved = True, .IsRemoved = True},
            New NSClabseFormDto With {.SerialNo = "3", .IsSaved = True, .TLC = "1"},
            New NSClabseFormDto With {.SerialNo = "4", .ClabsiDate = New Date(2024, 3, 5, 10, 0, 0), .TLC = "6000", .Fever = "N"}}

        ' An empty antibiotic list is accepted in edit mode.
        Assert.True(New NSClabseFormBLL().SaveCLABSEFormDetails(form, labs, New List(Of NSClabseFormDto), "E"))

        Dim header = TestDb.Rows("SELECT cfc_diagnosis, do_code, mh_code, us_code, cfn_centrallinedays FROM clabsiform WHERE cfn_slno = 7")
        Assert.Equal({"CLABSI", "D002", "01", "ADMN"}, {header.Rows(0)(0), header.Rows(0)(1), header.Rows(0)(2), header.Rows(0)(3)})
        ' Central line days arrive as the text 6 and are stored as the number 6.
        Assert.Equal(6D, header.Rows(0)(4))
        Dim lab As DataTable = TestDb.Rows("SELECT cdn_cnt, cdn_tlc, cdc_specimen FROM clabsiformdetl WHERE cfn_slno = 7 ORDER BY cdn_cnt")
        Assert.Equal(3, lab.Rows.Count)
        Assert.Equal({1D, 15000D, "BLOOD"}, {lab.Rows(0)(0), lab.Rows(0)(1), lab.Rows(0)(2)})
        Assert.Equal({3D, 7000D}, {lab.Rows(1)(0), lab.Rows(1)(1)})
        Assert.Equal({4D, 6000D}, {lab.Rows(2)(0), lab.Rows(2)(1)})
    End Sub

End Class
