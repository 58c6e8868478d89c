' Seeds one stocked batch of an item in outlet PH1 and writes a damage entry against it through
' InsertDamageEntryForOutLet. The first test takes the damage number from GetDamageSlno before
' saving, then reads the entry back by outlet and by serial. The second test asks for more than
' the batch holds and checks that neither the entry nor its line is written.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DamageBLL.InsertDamageEntryForOutLet writes off damaged stock of an outlet: each line is filled
''' from its batch (PHAMEDSTOCK) and must not exceed the batch's stock; the entry (PHADAMAST) and
''' its lines (PHADADETL) are written under the next serial and the outlet's damage number.
''' GetDamageHistoryList and GetDamageEntryDetails read it back.
''' </summary>
Public Class DamageBLLTests

    Private Sub PutStock()
        ' Every table the entry reads from or writes to is emptied, so the serial and the damage
        ' number start from their first values.
        TestDb.Empty("phadamast", "phadadetl", "phadareqmast", "phamedstock", "tax", "meddesc", "medcategory", "phameddetl", "hospital")
        TestDb.Exec("INSERT INTO hospital (hoc_name, hoc_centralhospital, hon_fmonth) VALUES ('GENERAL HOSPITAL', 'N', 4)")
        TestDb.Exec("INSERT INTO tax (tx_code, txn_salper) VALUES ('T5', 5)")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_stockable, mcc_batchrqd) VALUES ('TAB', 'Y', 'Y')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, itc_status, tx_code, mc_code) VALUES ('M001', 'PARACETAMOL 500', 'Y', 'T5', 'TAB')")
        TestDb.Exec("INSERT INTO phameddetl (it_code, ou_code, itn_qoh) VALUES ('M001', 'PH1', 50)")
        ' Batch B10 holds 50 at a purchase rate of 1.8 under document GRN77; these are the values
        ' the damage line reports.
        TestDb.Exec("INSERT INTO phamedstock (it_code, ou_code, itc_batchno, itn_qty, itd_expdate, tx_code, itn_mrp, itn_prate, itc_docno, itd_docdt, itc_doctype, su_code, itn_pack, itn_strip) " &
                    "VALUES ('M001', 'PH1', 'B10', 50, $1, 'T5', 2.5, 1.8, 'GRN77', $2, 'GRN', 'S01', 10, 1)", Date.Today.AddYears(1), New Date(2024, 1, 10))
    End Sub

    ''' <summary>
    ''' Builds an entry with one line against batch B10; only the quantity changes between tests.
    ''' </summary>
    Private Function Damage(ByVal qty As String) As DamageDto
        Return New DamageDto With {.DMC_DESCRIPTION = "WATER DAMAGE", .OU_CODE = "PH1", .DMD_DATE = Date.Today, .DMN_AMOUNT = 12.5, .DMC_CANCEL = "N",
            .US_CODE = "ADMN", .MH_CODE = "01", .DamageItem = New List(Of DamageItemDto) From {
                New DamageItemDto With {.IT_CODE = "M001", .ITC_BATCHNO = "B10", .DAN_QTY = qty, .DAN_AMOUNT = "12.5"}}}
    End Function

    <Fact>
    Public Sub DamageOfStockIsWrittenAndReadBack()
        TestDb.StartPage()
        PutStock()
        Dim entry = Damage("5")
        ' On an empty table the outlet's next damage number is "1".
        entry.DM_NO = New DamageBLL().GetDamageSlno("PH1")

        Assert.True(New DamageBLL().InsertDamageEntryForOutLet(entry))

        Assert.Equal("1", entry.DM_NO)
        Assert.Equal(Date.Today.Year & "01000001", entry.DMC_SLNO)
        Dim history As DataTable = New DamageBLL().GetDamageHistoryList(New DamageDto With {.OU_CODE = "PH1"})
        Assert.Equal(1, history.Rows.Count)
        Assert.Equal("WATER DAMAGE", history.Rows(0)("DMC_DESCRIPTION"))
        Assert.Equal(12.5D, history.Rows(0)("DMN_AMOUNT"))
        Dim lines As DataTable = New DamageBLL().GetDamageEntryDetails(New DamageDto With {.DMC_SLNO = entry.DMC_SLNO})
        Assert.Equal(1, lines.Rows.Count)
        Assert.Equal("PARACETAMOL 500", lines.Rows(0)("ITC_DESC"))
        Assert.Equal(5D, lines.Rows(0)("DAN_QTY"))
        ' DAN_QOH is the batch stock of 50, not the damaged quantity of 5.
        Assert.Equal(50D, lines.Rows(0)("DAN_QOH"))
        Assert.Equal("GRN77", lines.Rows(0)("ITC_DOCNO"))
        Assert.Equal(1.8D, lines.Rows(0)("ITN_PRATE"))
        Assert.Equal("Y", lines.Rows(0)("MCC_STOCKABLE"))
        ' The tax percentage comes from the batch's tax code, T5.
        Assert.Equal(5D, lines.Rows(0)("TXN_SALPER"))
    End Sub

    <Fact>
    Public Sub DamageAboveTheBatchStockIsNotWritten()
        TestDb.StartPage()
        PutStock()
        Dim entry = Damage("60")
        entry.DM_NO = "1"

        ' 60 is more than the batch's 50, so the save returns False and both counts below stay at
        ' zero.
        Assert.False(New DamageBLL().InsertDamageEntryForOutLet(entry))

        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM phadamast").Rows(0)(0))
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM phadadetl").Rows(0)(0))
    End Sub

End Class
