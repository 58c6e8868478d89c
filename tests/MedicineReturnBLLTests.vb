Imports System.Data
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MedicineReturnBLL: a pharmacy return against a bill is saved (MRETMAST under the hospital/year
''' serial and the outlet's GEN_PHA_MRETNO number, MRETDETL lines, returned quantity added to the
''' bill line) and read back by its serial; a return of two bills gets two numbers; a collection that
''' does not match the payable is refused.
''' </summary>
Public Class MedicineReturnBLLTests

    ''' <summary>
    ''' Cash and payable are the only inputs; the refusal test passes them unequal, and the others
    ''' pass them equal.
    ''' </summary>
    Private Function ReturnOf(ByVal cash As Decimal, ByVal payable As Decimal) As MedReturnMastDto
        Return New MedReturnMastDto With {.ptno = "P0001", .cacr = "C", .sacode = "MR", .patientName = "ANIL KUMAR", .oucode = "01", .bmcslno = "B0001",
            .mrddate = New DateTime(2024, 3, 5, 11, 0, 0), .grossamt = 40, .netamt = 40, .mrcpatient = "Y", .uscode = "ADMN", .ipop = "O", .mhcode = "01",
            .bmc_cash = cash, .finalrtptpayable = payable, .remarks = "EXCESS"}
    End Function

    ''' <summary>
    ''' One detail line returning two units of M001 from batch BT1 of GRN1 at an MRP of 20, so its
    ''' amount of 40 equals the master's gross and net.
    ''' </summary>
    Private Function Line() As MedicineReturnDetlDto
        Return New MedicineReturnDetlDto With {.IT_CODE = "M001", .ITC_DOCTYPE = "G", .ITC_SLNO = "1", .ITC_DOCNO = "GRN1", .ITC_DOCDT = New DateTime(2024, 1, 2),
            .DRC_BATCHNO = "BT1", .DRD_EXPDATE = New DateTime(2026, 1, 31), .DRN_MRP = 20, .Qty = 2, .DRN_AMOUNT = 40, .TX_CODE = "T5", .BMCSLNO = "B0001"}
    End Function

    ''' <summary>
    ''' Empties every table the return touches, including mretreqmast, so serials restart at 000001
    ''' and no earlier bill or request leaks in; the seeded bill line already has 1 unit returned.
    ''' </summary>
    Private Sub PutBill()
        TestDb.Empty("mretmast", "mretdetl", "pbillmast", "pbilldetl", "meddesc", "medcategory", "customer", "salutation", "tax", "mretreqmast")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code) VALUES ('M001', 'DOLO 650', 'C1')")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_alias) VALUES ('C1', 'TABLET')")
        TestDb.Exec("INSERT INTO tax (tx_code, txc_desc) VALUES ('T5', 'GST 5')")
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, bm_no, bmd_date, bmc_cacr) VALUES ('B0001', '000123', $1, 'C')", New DateTime(2024, 3, 1))
        TestDb.Exec("INSERT INTO pbilldetl (bmc_slno, it_code, itc_doctype, itc_slno, itc_docno, bdn_qty, bdn_retqty) VALUES ('B0001', 'M001', 'G', '1', 'GRN1', 10, 1)")
    End Sub

    <Fact>
    Public Sub ReturnIsSavedAndReadBack()
        TestDb.StartPage()
        PutBill()
        Dim back = ReturnOf(40, 40)

        ' Passing Nothing for the list of masters saves the single master given, and the call also
        ' writes the new serial back into that master.
        Dim serials As String = New MedicineReturnBLL().SaveMedReturnDetails(back, Nothing, New List(Of MedicineReturnDetlDto) From {Line()})

        ' This is the first return after PutBill emptied mretmast, so the serial ends in 000001
        ' and the search shows return number 000001.
        Dim serial = "0124000001"
        Assert.Equal(serial, serials)
        Assert.Equal(serial, back.mrcslno)
        Dim found As DataTable = New MedicineReturnBLL().GetSearchMedicineReturnDetails(serial)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("000001", found.Rows(0)("MR_NO"))
        ' The stored cash/credit flag C comes back spelled out as Cash, and the item name and bill
        ' number are joined in from meddesc and pbillmast.
        Assert.Equal("Cash", found.Rows(0)("CACR"))
        Assert.Equal("DOLO 650", found.Rows(0)("ITC_DESC"))
        Assert.Equal(2D, found.Rows(0)("MRN_QTY"))
        Assert.Equal("000123", found.Rows(0)("BM_NO"))
        ' The return date of 5 March 2024 11:00 is read back as day/month/year text without the
        ' time.
        Assert.Equal("05/03/2024", found.Rows(0)("MRDDATE"))
        Assert.Equal("EXCESS", found.Rows(0)("MRC_REMARKS"))
        ' The bill line held 1 returned unit; adding this return's 2 gives 3.
        Assert.Equal(3D, TestDb.Rows("SELECT bdn_retqty FROM pbilldetl WHERE bmc_slno = 'B0001'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub CollectionNotMatchingThePayableIsRefused()
        TestDb.StartPage()
        PutBill()

        ' Cash of 30 against a payable of 40 is refused with a plain Exception before anything is
        ' written, which the count on mretmast then confirms.
        Dim refused = Assert.Throws(Of Exception)(Function() New MedicineReturnBLL().SaveMedReturnDetails(ReturnOf(30, 40), Nothing, New List(Of MedicineReturnDetlDto) From {Line()}))

        Assert.Equal("Mismatch in collected amount and patient payable amount", refused.Message)
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM mretmast").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ReturnOfTwoBillsGetsTwoReturnNumbers()
        TestDb.StartPage()
        PutBill()
        ' Both masters carry zero cash and zero payable, so the amount check passes; each detail
        ' line is tied to its master by BMCSLNO.
        Dim second = ReturnOf(0, 0)
        second.bmcslno = "B0002"
        Dim secondLine = Line()
        secondLine.BMCSLNO = "B0002"

        ' When a list of masters is given, one return is saved per master and the serials are
        ' joined with a comma in list order.
        Dim serials As String = New MedicineReturnBLL().SaveMedReturnDetails(ReturnOf(0, 0), New List(Of MedReturnMastDto) From {ReturnOf(0, 0), second},
                                                                             New List(Of MedicineReturnDetlDto) From {Line(), secondLine})

        Assert.Equal("0124000001,0124000002", serials)
        Dim saved = TestDb.Rows("SELECT bmc_slno, mr_no FROM mretmast ORDER BY mrc_slno")
        ' Ordered by serial, each bill keeps its own return, and the return numbers run on from
        ' 000001 to 000002.
        Assert.Equal({"B0001", "000001", "B0002", "000002"}, {saved.Rows(0)(0), saved.Rows(0)(1), saved.Rows(1)(0), saved.Rows(1)(1)})
    End Sub

    <Fact>
    Public Sub ReturnAndCancelledIssueLinesComeBackIntoTheBatch()
        TestDb.StartPage()
        TestDb.Empty("mretmast", "mretdetl", "pbillmast", "pbilldetl", "phamedstock", "meddesc", "tax", "outlet", "applog", "ipcreditlimit", "ipadmiss", "phaparam")
        TestDb.Exec("INSERT INTO outlet (ou_code, oud_stedit) VALUES ('PH1', $1)", Date.Today)
        TestDb.Exec("INSERT INTO tax (tx_code, txc_desc) VALUES ('T5', 'GST 5')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, itc_status) VALUES ('M001', 'DOLO 650', 'Y'), ('M002', 'CROCIN', 'Y')")
        TestDb.Exec("INSERT INTO phamedstock (ou_code, it_code, itc_doctype, itc_docno, itc_slno, itc_batchno, itn_qty, itn_loose, tx_code, itd_expdate) VALUES " &
                    "('PH1', 'M001', 'G', 'GRN1', '1', 'BT1', 40, 0, 'T5', $1), ('PH1', 'M002', 'G', 'GRN1', '2', 'BT1', 20, 0, 'T5', $1)", Date.Today.AddYears(2))
        ' Re-reads the BT1 batch quantity of M001 and M002 on every call, so each assertion sees
        ' the stock at that moment.
        Dim stock = Function() {"M001", "M002"}.Select(Function(item) CInt(New GeneralStoreBLL().GetBatchDetailsForMedicine(item, "PH1", "BT1").Rows(0)("ITN_QTY"))).ToArray()
        Dim issue As New IPIssuetoPatientsDto With {.IP_NO = "IP1", .PT_NO = "P0001", .OU_CODE = "PH1", .BMC_CACR = "R", .BMC_IPOP = "I", .BMN_GRAMT = 30, .BMN_NETAMT = 30}
        ' Issuing 10 of M001 and 5 of M002 takes the batches from 40 and 20 down to 30 and 15.
        Assert.Equal("True", New IPIssuetoPatientsBLL().SaveIssueToPatient(issue, New List(Of IPIssuetoPatientsDto) From {
            New IPIssuetoPatientsDto With {.IT_CODE = "M001", .ITC_DOCTYPE = "G", .ITC_DOCNO = "GRN1", .ITC_SLNO = "1", .ITC_BATCHNO = "BT1", .BDN_QTY = 10, .BDN_AMOUNT = 20},
            New IPIssuetoPatientsDto With {.IT_CODE = "M002", .ITC_DOCTYPE = "G", .ITC_DOCNO = "GRN1", .ITC_SLNO = "2", .ITC_BATCHNO = "BT1", .BDN_QTY = 5, .BDN_AMOUNT = 10}}))
        ' SaveIssueToPatient fills in the issue's bill serial, which the return then points at.
        Dim bill = CStr(issue.BMC_SLNO)
        Dim back = ReturnOf(0, 0)
        back.bmcslno = bill
        back.oucode = "PH1"
        Dim line = Me.Line()
        line.BMCSLNO = bill
        ' Returns 4 of the 10 units issued.
        line.Qty = 4

        Call New MedicineReturnBLL().SaveMedReturnDetails(back, Nothing, New List(Of MedicineReturnDetlDto) From {line})

        ' 30 + 4 = 34 for M001, while M002 stays at 15.
        Assert.Equal({34, 15}, stock())
        ' Deleting needs the serial that the save wrote into back and the line's outlet, so the
        ' stock is taken back out of PH1.
        line.MRCSLNO = back.mrcslno
        line.OU_CODE = "PH1"
        Assert.True(New MedicineReturnBLL().DeleteMedicineReturn(New MedicineReturnDetlDto With {.MRCSLNO = back.mrcslno, .BMCSLNO = bill, .DRD_DATE = Date.Now},
                                                                 New List(Of MedicineReturnDetlDto) From {line}))
        ' Deleting the return takes the 4 units back out: 34 - 4 = 30.
        Assert.Equal({30, 15}, stock())
        ' Marking the M002 line Deleted in the update cancels it and puts its 5 units back: 15 + 5
        ' = 20.
        Assert.Equal("True", New IPIssuetoPatientsBLL().UpdateIssueToPatient(New List(Of IPIssuetoPatientsDto) From {
            New IPIssuetoPatientsDto With {.BMC_SLNO = bill, .IT_CODE = "M002", .ListDbState = ListDbStateEnum.Deleted}}, bill, issue.BM_NO, "PH1", "ADMN"))
        Assert.Equal({30, 20}, stock())
        ' Deleting the whole issue returns the remaining 10 units of M001: 30 + 10 = 40.
        Assert.Equal("True", New IPIssuetoPatientsBLL().DeleteIssueToPatient(bill, issue.BM_NO, "PH1", "ADMN"))
        Assert.Equal({40, 20}, stock())
    End Sub

    <Fact>
    Public Sub BillReturnedInFullHasNothingLeftAndClosesTheWardsRequestUntilTheReturnIsDeleted()
        TestDb.StartPage()
        PutBill()
        TestDb.Empty("mretreqdetl", "applog")
        ' A bill net amount of 40 equals the return's 40, so the return covers the whole bill.
        TestDb.Exec("UPDATE pbillmast SET bmn_netamt = 40, mh_code = '01'")
        TestDb.Exec("INSERT INTO mretreqmast (mrq_slno, ip_no) VALUES ('RQ1', 'IP1')")
        TestDb.Exec("INSERT INTO mretreqdetl (mrq_slno, it_code) VALUES ('RQ1', 'M001')")
        Dim returns As New MedicineReturnBLL

        ' Passing RQ1 ties the return to the ward's return request seeded for IP1.
        Dim serial = returns.SaveMedReturnDetails(ReturnOf(40, 40), Nothing, New List(Of MedicineReturnDetlDto) From {Line()}, "RQ1")

        ' False here means nothing is left to pay or return on B0001 after the full return.
        Assert.False(returns.CalculateBalanceAmount("B0001", "01"))
        ' With the return saved, RQ1 is listed as a completed refund request for IP1.
        Assert.Equal("RQ1", New DischargeEntryBLL().GetCompletedPharmacyRefundRequisitionDetails("IP1").Rows(0)("DR_SLNO"))
        Dim cancelled = Line()
        cancelled.MRCSLNO = serial
        Assert.True(returns.DeleteMedicineReturn(New MedicineReturnDetlDto With {.MRCSLNO = serial, .BMCSLNO = "B0001", .DRD_DATE = Date.Now}, New List(Of MedicineReturnDetlDto) From {cancelled}))
        ' Once the return is deleted, the bill has a balance again.
        Assert.True(returns.CalculateBalanceAmount("B0001", "01"))
    End Sub

End Class
