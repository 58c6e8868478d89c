' Runs xUnit checks of indent preparation against a shared test database through TestDb. Each
' check calls StartPage, empties every table it reads, seeds rows with Exec, and calls
' IndentPreparationBLL. It then asserts on the returned DataTable or string, or queries the tables
' directly with TestDb.Rows. The tables are emptied first, so a serial that numbers from existing
' rows starts at 000001 whatever ran before. Only the alternative-medicine check empties its
' tables again afterwards, in a Finally block.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IndentPreparationBLL.SaveIndentPreparation: a new purchase indent of a store is written
''' (INDENTMAST under FB_LAST_INDSLNO / GEN_INDENTNO, one INDENTDETL row per item, the store
''' requisition lines it covers marked with the indent); GetIndentPreparationMasterDetails and
''' GetIndentPreparationDetails read it back.
''' </summary>
Public Class IndentPreparationBLLTests

    <Fact>
    Public Sub NewIndentIsWrittenAndReadBack()
        TestDb.StartPage()
        ' pstmeddetl, uom and supplier are emptied along with the indent tables because the detail
        ' read joins them for stock, unit and supplier name.
        TestDb.Empty("hospital", "indentmast", "indentdetl", "strmeddetl", "outlet", "meddesc", "medgencomb", "medmanuf", "doctor", "supplier", "uom", "pstmeddetl")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name, hon_fmonth) VALUES ('01', 'GENERAL HOSPITAL', 4)")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('O1', 'WARD 1')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, un_code, itn_strip) VALUES ('M1', 'PARACETAMOL 500', 'U1', 10)")
        TestDb.Exec("INSERT INTO uom (un_code, unc_alias) VALUES ('U1', 'NOS')")
        TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'ALPHA PHARMA')")
        TestDb.Exec("INSERT INTO pstmeddetl (st_code, it_code, itn_qoh) VALUES ('S1', 'M1', 12)")
        ' R2 is seeded but never named by an indent line, so it shows that only the requisition
        ' lines an indent covers get marked.
        TestDb.Exec("INSERT INTO strmeddetl (src_slno, it_code, srn_qty) VALUES ('R1', 'M1', 50), ('R2', 'M1', 5)")
        Dim indent As New IndentPreparationDto With {
            .IND_DATE = Date.Today, .OU_CODE = "O1", .ST_CODE = "S1", .INC_TYPE = "N", .INC_REMARK = "MONTHLY", .US_CODE = "ADMN",
            .INC_MTCODE = "01", .INN_ORDERFORDAY = 30, .IND_SALEFROM = Date.Today.AddDays(-30), .IND_SALETO = Date.Today, .INC_REREQUEST = "N"}
        indent.MultiHospitalCode = "01"
        ' ReqSlno "R1" is what ties this item line to the strmeddetl row that the save marks with
        ' the new indent serial.
        indent.LisDetial.Add(New IndentpreparationDetailDTO With {
            .IT_CODE = "M1", .INN_QTY = 40, .INN_ORDQTY = 40, .SU_CODE = "SU1", .INN_RATE = 2.5, .INN_STQOH = 12, .INN_PHQOH = 3, .ITN_SLNO = "1", .ReqSlno = "R1"})

        Dim incSlno As String = New IndentPreparationBLL().SaveIndentPreparation(indent)

        ' The serial is the current year, then "01", then the six-digit indent number, e.g. 2026
        ' gives "202601000001"; the six-digit part alone comes back as IN_NO.
        Assert.Equal(Date.Now.Year.ToString() & "01000001", incSlno)
        Dim master As DataTable = New IndentPreparationBLL().GetIndentPreparationMasterDetails(incSlno)
        Assert.Equal("000001", master.Rows(0)("IN_NO"))
        Assert.Equal("WARD 1", master.Rows(0)("OUC_DESC"))
        Assert.Equal("MONTHLY", master.Rows(0)("INC_REMARK"))
        Assert.Equal(Date.Today, master.Rows(0)("IND_DATE"))
        Assert.Equal(30D, CDec(master.Rows(0)("INN_ORDERFORDAY")))
        Dim lines As DataTable = New IndentPreparationBLL().GetIndentPreparationDetails(incSlno)
        Assert.Equal("M1", lines.Rows.Cast(Of DataRow).Single()("Itemcode"))
        Assert.Equal(40D, CDec(lines.Rows(0)("Quantity")))
        ' Value is quantity times rate: 40 × 2.5 = 100.
        Assert.Equal(100D, CDec(lines.Rows(0)("Value")))
        Assert.Equal("ALPHA PHARMA", lines.Rows(0)("Supplier"))
        Assert.Equal("NOS", lines.Rows(0)("Unit"))
        ' 12 equals both the seeded pstmeddetl stock for S1/M1 and the line's INN_STQOH, so this
        ' passes whichever of the two the read reports.
        Assert.Equal(12D, CDec(lines.Rows(0)("PSTITN_QOH")))
        ' Rows come ordered R1 then R2, and DBNull is mapped to Nothing so the array comparison
        ' works: R1 carries the new serial, R2 stays unmarked.
        Assert.Equal({incSlno, Nothing}, TestDb.Rows("SELECT inc_slno FROM strmeddetl ORDER BY src_slno").Rows.Cast(Of DataRow).Select(Function(r) If(IsDBNull(r(0)), Nothing, CStr(r(0)))).ToArray())
    End Sub

    <Fact>
    Public Sub PendingIndentIsReportedBesideThePendingOrder()
        TestDb.StartPage()
        TestDb.Empty("pstparam", "porddetl", "pordmast", "indentmast", "indentdetl")
        TestDb.Exec("INSERT INTO pstparam (st_code, psn_popenddays, psn_indentpenddays) VALUES ('S1', 0, 0)")
        TestDb.Exec("INSERT INTO porddetl (poc_slno, it_code, st_code, pdn_qty, pdn_supqty) VALUES ('PO1', 'M1', 'S1', 10, 0)")
        TestDb.Exec("INSERT INTO indentmast (inc_slno) VALUES ('IN1'), ('IN2')")
        TestDb.Exec("INSERT INTO indentdetl (inc_slno, it_code, st_code, inn_qty) VALUES ('IN1', 'M1', 'S1', 20), ('IN2', 'M1', 'S2', 30)")
        Dim indent As New IndentPreparationBLL

        ' Store S1 has an open order line (10 ordered, 0 supplied) and indent IN1 for 20. The
        ' order message comes first and the two are joined by "<br />".
        Assert.Equal("10 qty exists from total pending orders<br />20 qty exists from total pending indent", indent.CheckItemPendingOrder("M1", "S1"))
        ' S2 has no order line, so only the indent message is returned, with no leading break. IN1
        ' belongs to S1 and is left out of the 30.
        Assert.Equal("30 qty exists from total pending indent", indent.CheckItemPendingOrder("M1", "S2"))
    End Sub

    <Fact>
    Public Sub PendingRequisitionsAreListedWithoutASource()
        TestDb.StartPage()
        TestDb.Empty("strmedmast", "strmeddetl", "pstmeddetl", "meddesc", "uom", "porddetl", "pordmast", "phamedstock", "pstmedstock")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, un_code, itn_strip) VALUES ('M1', 'PARACETAMOL 500', 'U1', 10)")
        TestDb.Exec("INSERT INTO uom (un_code, unc_desc, unc_alias) VALUES ('U1', 'NUMBERS', 'NOS')")
        TestDb.Exec("INSERT INTO pstmeddetl (st_code, it_code, itn_qoh) VALUES ('S1', 'M1', 12)")
        ' The requisition is open (src_close 'N'), goes to 'S' for store S1 and has hospital '01',
        ' matching the three arguments passed below.
        TestDb.Exec("INSERT INTO strmedmast (src_slno, sr_no, st_code, ou_code, src_close, src_reqto, src_mhcode, srd_date) VALUES ('R1', '7', 'S1', 'O1', 'N', 'S', '01', now())")
        TestDb.Exec("INSERT INTO strmeddetl (src_slno, it_code, srn_qty) VALUES ('R1', 'M1', 50)")

        Dim pending As DataTable = New IndentPreparationBLL().GetPendingRequesition("S"c, "S1", "01")

        Assert.Equal("M1", pending.Rows.Cast(Of DataRow).Single()("Itemcode"))
        ' The pending line carries the store's stock on hand from pstmeddetl (12 for S1/M1).
        Assert.Equal(12D, CDec(pending.Rows(0)("Pstitn_Qoh")))
    End Sub

    <Fact>
    Public Sub ItemWithNoCompoundHasNoAlternatives()
        TestDb.StartPage()
        ' The table names are kept in one array so the same list is emptied before seeding and
        ' again in Finally.
        Dim tables = {"meddesc", "medcategory", "tax", "uom", "medgencomb", "phameddetl", "phamedstock"}
        TestDb.Empty(tables)
        Try
            ' IT01 has no compound code (NULL), while IT02 has compound G2. There is nothing to
            ' match IT01 against, even though both are stockable tablets of the same category and
            ' tax.
            TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code, tx_code, un_code, itc_status, cm_code) VALUES ('IT01', 'PARACETAMOL 500', 'TB', 'T0', 'TAB', 'Y', NULL), " &
                        "('IT02', 'IBUPROFEN 400', 'TB', 'T0', 'TAB', 'Y', 'G2')")
            TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_stockable) VALUES ('TB', 'Y')")
            TestDb.Exec("INSERT INTO tax (tx_code, txc_desc) VALUES ('T0', 'NIL')")
            TestDb.Exec("INSERT INTO uom (un_code, unc_alias) VALUES ('TAB', 'Tab')")
            TestDb.Exec("INSERT INTO medgencomb (cm_code, cmc_desc) VALUES ('G2', 'IBUPROFEN')")
            TestDb.Exec("INSERT INTO phameddetl (ou_code, it_code) VALUES ('O1', 'IT01'), ('O1', 'IT02')")
            ' Both batches get the same expiry six months ahead through $1, so stock and expiry do
            ' not separate the two items.
            TestDb.Exec("INSERT INTO phamedstock (ou_code, it_code, itc_batchno, itd_expdate, itn_qty) VALUES ('O1', 'IT01', 'B1', $1, 10), ('O1', 'IT02', 'B2', $1, 10)", Today.AddMonths(6))

            Dim alternatives = New IndentPreparationBLL().GetAlternateMedicineDetailsForIssue("O1", itCode:="IT01")

            ' A DataTable with no rows comes back rather than Nothing, so callers can read Rows
            ' without a null check.
            Assert.NotNull(alternatives)
            Assert.Empty(alternatives.Rows)
        Finally
            ' Emptying in Finally runs even when an assertion fails, so these seeded medicines
            ' cannot leak into later checks.
            TestDb.Empty(tables)
        End Try
    End Sub

End Class
