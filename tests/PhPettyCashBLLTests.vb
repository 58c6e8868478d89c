' Saves a new petty cash receipt and edits an existing payment through SavePettyCashPharmacy,
' whose third argument chooses the mode, then reads both back. Serials are built from the current
' year, so OldSerial and the expected new serial hold whatever year the tests run in.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PhPettyCashBLL.SavePettyCashPharmacy ("S") writes a pharmacy counter's petty cash entry into
''' PHPETTYCASH under the outlet's next number and the year's next serial; PettyCashDetailsPharmacy
''' and SearchPettyCashPharmacy read it back. Editing ("E") rewrites it and logs to APPLOG.
''' </summary>
Public Class PhPettyCashBLLTests

    Private ReadOnly OldSerial As String = Date.Now.Year & "01000002"

    Private Function Entry() As PhPettyCashDto
        Return New PhPettyCashDto With {
            .Ou_Code = "PH1", .Cn_Code = "C2", .Pcd_Date = New Date(2024, 6, 3, 11, 0, 0), .Pcc_Type = "R", .Pcc_Desc = "SCRAP SALE",
            .Pcn_Amount = "420.75", .Us_Code = "ADMN", .Pcc_Mhcode = "01"}
    End Function

    Private Sub PutTables()
        TestDb.Empty("phpettycash", "users", "applog")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        ' The seeded entry for outlet PH1 has number 3 and a serial ending 000002, so a new entry
        ' for PH1 gets number 4 and a serial ending 000003.
        TestDb.Exec("INSERT INTO phpettycash (pc_no, pcc_slno, ou_code, pcd_date, pcc_type, pcn_amount, pcc_desc, us_code) VALUES ('3', $1, 'PH1', '2024-06-01', 'P', 60, 'TEA', 'ADMN')", OldSerial)
    End Sub

    <Fact>
    Public Sub ReceiptIsSavedUnderTheNextNumbersAndReadBack()
        TestDb.StartPage()
        PutTables()
        Dim receipt = Entry()

        ' The save is given an empty ApplogDto; APPLOG is checked only after an edit.
        Dim saved = New PhPettyCashBLL().SavePettyCashPharmacy(receipt, New ApplogDto, "S")
        Dim details As DataTable = New PhPettyCashBLL().PettyCashDetailsPharmacy(receipt.Pcc_Slno)
        Dim found As DataTable = New PhPettyCashBLL().SearchPettyCashPharmacy("Phpettycash.Ou_Code = 'PH1'")

        Assert.True(saved)
        Assert.Equal("4", receipt.Pc_No)
        Assert.Equal(Date.Now.Year & "01000003", receipt.Pcc_Slno)
        ' The amount travels as the string 420.75 and is stored as a number.
        Assert.Equal(420.75D, CDec(details.Rows(0)("Pcn_Amount")))
        ' The date comes back as day/month/year text, and a new entry is marked not cancelled, N.
        Assert.Equal("03/06/2024", details.Rows(0)("Pcd_Date"))
        Assert.Equal("SCRAP SALE", details.Rows(0)("Pcc_Desc"))
        Assert.Equal("N", details.Rows(0)("Pcc_Cancel"))
        Assert.Equal(2, found.Rows.Count)
        ' The new receipt comes first, its type R shown as the text Reciept, with the user name in
        ' title case.
        Assert.Equal("Reciept", found.Rows(0)("Pcc_Type"))
        Assert.Equal("Admin", found.Rows(0)("Usc_Name"))
    End Sub

    <Fact>
    Public Sub EditedEntryIsRewrittenAndLogged()
        TestDb.StartPage()
        PutTables()
        Dim edit = Entry()
        ' Entry sets no Pc_No, so the edit keeps the stored number 3, while the description and
        ' amount are overwritten with the DTO's values.
        edit.Pcc_Slno = OldSerial
        edit.Pcc_Type = "P"
        edit.Pcn_Amount = "75"
        Dim log As New ApplogDto With {.APC_MODULE = "PH", .APC_DOCNO = OldSerial, .APD_DOCDATE = New Date(2024, 6, 1), .APC_TYPE = "Petty Cash Edit",
                                       .APC_BEFORE = "60", .APC_AFTER = "75", .US_CODE = "ADMN", .apc_mhcode = "01"}

        Assert.True(New PhPettyCashBLL().SavePettyCashPharmacy(edit, log, "E"))

        Dim details As DataTable = New PhPettyCashBLL().PettyCashDetailsPharmacy(OldSerial)
        Assert.Equal(75D, CDec(details.Rows(0)("Pcn_Amount")))
        Assert.Equal("SCRAP SALE", details.Rows(0)("Pcc_Desc"))
        Assert.Equal("3", details.Rows(0)("Pc_No"))
        Dim logged = TestDb.Rows("SELECT apc_docno, apc_before, apc_after FROM applog").Rows
        ' The edit writes exactly one APPLOG row, carrying the after value given in the log DTO.
        Assert.Equal(1, logged.Count)
        Assert.Equal("75", logged(0)("apc_after"))
    End Sub

End Class
