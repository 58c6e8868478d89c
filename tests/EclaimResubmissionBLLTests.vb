' Runs EclaimResubmissionBLL against the test database. Each fact empties the tables it reads
' through TestDb, seeds denial, remittance, bill, receipt or pharmacy rows, and calls one or more
' BLL methods. It then asserts on the returned DataTable or on rows read back with TestDb.Rows.
' Several facts read one line through many methods at once and compare the Net column of each,
' which holds the netting of refunds and returns the same across every read path. Facts share
' nothing but the database.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' EclaimResubmissionBLL: working on a remittance's denials before resubmission. SaveDenialDetails
''' writes the comment, corrections and save status onto the denied activity (ECLAIMDENIAL, by bill,
''' CPT code, remittance and serial) and marks it done; GetDenialDetails lists the saved denials of
''' the bill in the date range, leaving out those not saved. UpdateEclaimremitance stamps the
''' remittance with the resubmitting user, time and file. OPRNetAmountCalculation gives a receipt's
''' claimed net amount and patient share per item, the tax included. GetHundredPerDiscount adds an
''' inpatient bill's fully discounted pharmacy lines to the claim.
''' </summary>
Public Class EclaimResubmissionBLLTests

    ''' <summary>
    ''' The fact saves a correction for one of two denials of the same bill and remittance, then
    ''' lists them back. Only the saved row (serial 1, CPT 82947) is listed, and the untouched
    ''' serial 2 keeps a null status.
    ''' </summary>
    <Fact>
    Public Sub CorrectedDenialIsSavedAndListedForResubmission()
        TestDb.StartPage()
        TestDb.Empty("eclaimdenial", "eclaimdenialcode")
        TestDb.Exec("INSERT INTO eclaimdenialcode (denial_code, denial_descr) VALUES ('MNEC-004', 'SERVICE NOT CLINICALLY INDICATED'), ('CODE-010', 'ACTIVITY CODE INCONSISTENT')")
        TestDb.Exec("INSERT INTO eclaimdenial (serialno, rem_no, module, billno, billdate, cpt_code, denialcode, netamount, copay) VALUES " &
                    "('1', 4, 'BIL', '01015', '2024-03-05 09:00', '82947', 'MNEC-004', 200, 0), ('2', 4, 'BIL', '01015', '2024-03-05 09:00', '80061', 'CODE-010', 150, 0)")
        Dim corrected As New EclaimResubmissionDto
        ' billSlno holds the stored bill number 01015, while the Billno of 5 used in the listing
        ' below is a separate key; the count and hold facts use the same pairing.
        corrected.DiganocisList.Add(New Diganocis With {.billNo = "5", .billSlno = "01015", .cptCode = "82947", .REMNO = "4", .serialno = "1", .eClaimComment = "fasting sugar ordered for diabetes follow up",
                                                        .eClaimtype = "1", .correctionAmt = "200", .correctionCopay = "0", .SaveStatus = "Y", .pdCode = "L02", .UsCode = "ADMN", .eclaimwriteoff = "0"})

        Dim saved = New EclaimResubmissionBLL().SaveDenialDetails(corrected)
        Dim listed As DataTable = New EclaimResubmissionBLL().GetDenialDetails(New EclaimResubmissionDto With {
            .Modules = "BIL", .Billno = "5", .Slno = "01015", .Fdate = New Date(2024, 3, 1), .Tdate = New Date(2024, 3, 31), .stdcon1 = ""}).Tables(0)

        Assert.True(saved)
        Assert.Equal(1, listed.Rows.Count)
        Dim row = listed.Rows(0)
        Assert.Equal("82947", row("CPTCODE"))
        ' The comment was saved in lower case and the denial description is stored in upper case,
        ' yet both are expected back in title case.
        Assert.Equal("Fasting Sugar Ordered For Diabetes Follow Up", row("ECLAIMCOMMENT"))
        Assert.Equal(200D, row("CORRECTIONAMT"))
        Assert.Equal("L02", row("PD_CODE"))
        Assert.Equal("Service Not Clinically Indicated", row("DENIAL_DESCR"))
        ' status and savestatus both become Y from SaveStatus Y, and us_code takes the DTO's
        ' UsCode.
        Dim written = TestDb.Rows("SELECT status, savestatus, us_code FROM eclaimdenial WHERE serialno = '1'").Rows(0)
        Assert.Equal({"Y", "Y", "ADMN"}, {written("status"), written("savestatus"), written("us_code")})
        ' Serial 2 shares the bill and remittance but not the CPT code or serial, so the save
        ' leaves its status null.
        Assert.Equal(DBNull.Value, TestDb.Rows("SELECT status FROM eclaimdenial WHERE serialno = '2'").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' Codes are grouped by the text before the hyphen. eType MNEC selects the two MNEC codes
    ''' ordered by code, and with no eType all three come back, with CODE-010's category CODE sorted
    ''' ahead of MNEC.
    ''' </summary>
    <Fact>
    Public Sub DenialCodesAreListedByCategory()
        TestDb.StartPage()
        TestDb.Empty("eclaimdenialcode")
        TestDb.Exec("INSERT INTO eclaimdenialcode (denial_code, denial_descr) VALUES ('MNEC-004', 'SERVICE NOT CLINICALLY INDICATED'), ('CODE-010', 'ACTIVITY CODE INCONSISTENT'), " &
                    "('MNEC-001', 'NOT MEDICALLY NECESSARY')")

        Dim mnec As DataTable = New EclaimResubmissionBLL().GetDenialTypeDetails(New EclaimResubmissionDto With {.eType = "MNEC"}).Tables(0)
        Dim all As DataTable = New EclaimResubmissionBLL().GetDenialTypeDetails(New EclaimResubmissionDto).Tables(0)

        Assert.Equal({"MNEC-001", "MNEC-004"}, mnec.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Denial_Code"))).ToArray())
        ' The upper-case description is expected back in title case.
        Assert.Equal("Not Medically Necessary", mnec.Rows(0)("Denial_Descr"))
        Assert.Equal(3, all.Rows.Count)
        Assert.Equal("CODE", all.Rows(0)("Category"))
    End Sub

    ''' <summary>
    ''' An OPR receipt's lines are read for the invoice. Itemdesc carries each procedure's CPT code,
    ''' and the description appears as Servdesc; an empty PdCode is expected to give every line of
    ''' the receipt.
    ''' </summary>
    <Fact>
    Public Sub InvoiceLinesOfAReceiptAreReadForResubmission()
        TestDb.StartPage()
        TestDb.Empty("receiptmast", "receiptdetl", "refundreceiptmast", "refundreceiptdetl", "prodescription", "doctor")
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, rp_no, rpc_cacr) VALUES ('0124000007', '17', 'R')")
        TestDb.Exec("INSERT INTO receiptdetl (rpc_slno, rpc_cnt, pd_code, do_code, rpn_netamt, rpd_date) VALUES ('0124000007', '1', 'CONS', 'D001', 250, '2024-02-02'), ('0124000007', '2', 'ECG', 'D001', 80, '2024-02-02')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, cpt_code) VALUES ('CONS', 'CONSULTATION', '99213'), ('ECG', 'ECG', '93000')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_regno) VALUES ('D001', 'ANIL KUMAR', 'MOH123')")

        Dim lines As DataTable = New EclaimResubmissionBLL().GetInvoiceDetails(New EclaimResubmissionDto With {.BillType = "OPR", .sBillno = "0124000007", .PdCode = ""})

        ' Row order is not asserted, so the codes are sorted before comparing.
        Assert.Equal({"93000", "99213"}, lines.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Itemdesc"))).OrderBy(Function(c) c).ToArray())
        ' Net is the line's rpn_netamt of 250, since no refund rows are seeded.
        Assert.Equal(250D, CDec(lines.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("Itemcode")) = "CONS")("Net")))
        Assert.Equal("Consultation", lines.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("Itemcode")) = "CONS")("Servdesc"))
    End Sub

    ''' <summary>
    ''' Three saved denials share the bill and remittance. The one whose genstatus is already Y is
    ''' left out, so strcount is 2.
    ''' </summary>
    <Fact>
    Public Sub DenialsOfABillStillToGenerateAreCounted()
        TestDb.StartPage()
        TestDb.Empty("eclaimdenial", "eclaimdenialcode")
        TestDb.Exec("INSERT INTO eclaimdenialcode (denial_code, denial_descr) VALUES ('MNEC-004', 'SERVICE NOT CLINICALLY INDICATED')")
        TestDb.Exec("INSERT INTO eclaimdenial (serialno, rem_no, billno, billdate, denialcode, status, savestatus, genstatus) VALUES " &
                    "('1', 4, '01015', '2024-03-05 09:00', 'MNEC-004', 'Y', 'Y', NULL), ('2', 4, '01015', '2024-03-05 09:00', 'MNEC-004', 'Y', 'Y', NULL), " &
                    "('3', 4, '01015', '2024-03-05 09:00', 'MNEC-004', 'Y', 'Y', 'Y')")

        ' Remno, Billno and the date window select the denials, and the seeded billdate falls
        ' inside the window.
        Dim found As DataTable = New EclaimResubmissionBLL().GetEclaimdenialCount(New EclaimResubmissionDto With {
            .Remno = "4", .Billno = "5", .Fdate = New Date(2024, 3, 1), .Tdate = New Date(2024, 3, 31)})

        Assert.Equal(2D, CDec(found.Rows(0)("strcount")))
    End Sub

    ''' <summary>
    ''' The row with rem_no 4 is stamped. The file name is expected upper-cased and the user code
    ''' ADMN, although the DTO names no user.
    ''' </summary>
    <Fact>
    Public Sub ResubmissionIsStampedOnTheRemittance()
        TestDb.StartPage()
        TestDb.Empty("eclaimremitance")
        TestDb.Exec("INSERT INTO eclaimremitance (rem_no, filename) VALUES (4, 'rem4.xml')")

        Assert.True(New EclaimResubmissionBLL().UpdateEclaimremitance(New EclaimResubmissionDto With {.Remno = "4", .Genfile = "resub4.xml"}))

        Dim row = TestDb.Rows("SELECT erc_resubuscode, erc_resubdt, erc_resubfilename FROM eclaimremitance").Rows(0)
        Assert.Equal({"ADMN", "RESUB4.XML"}, {row("erc_resubuscode"), row("erc_resubfilename")})
        ' Only the date part is compared, which keeps the check stable across the seconds between
        ' the call and the read.
        Assert.Equal(Date.Today, DirectCast(row("erc_resubdt"), Date).Date)
    End Sub

    ''' <summary>
    ''' One receipt line of 200 net carries rpn_tottaxcr 8 and rpn_tottaxch 2. The expected Net of 8
    ''' and Ptpay of 2 equal the two tax columns, not the 200 line amount.
    ''' </summary>
    <Fact>
    Public Sub OpCreditReceiptLineGivesTheInsurerAndPatientTax()
        TestDb.StartPage()
        TestDb.Empty("receiptmast", "receiptdetl", "refundreceiptmast", "refundreceiptdetl", "prodescription", "doctor", "doctype")
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, rp_no, rpc_cacr) VALUES ('0124000009', '19', 'O')")
        TestDb.Exec("INSERT INTO receiptdetl (rpc_slno, rpc_cnt, pd_code, do_code, rpn_netamt, rpn_tottaxcr, rpn_tottaxch, rpd_date) VALUES ('0124000009', '1', 'CONS', 'D001', 200, 8, 2, '2024-02-02')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, cpt_code) VALUES ('CONS', 'CONSULTATION', '99213')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_regno, dt_code) VALUES ('D001', 'ANIL KUMAR', 'MOH123', 'GP')")
        ' The doctor's type row is seeded with the doctor, as the other receipt reads below also
        ' do.
        TestDb.Exec("INSERT INTO doctype (dt_code, dtc_desc, cpt_code) VALUES ('GP', 'GENERAL PRACTITIONER', '99213')")

        Dim lines As DataTable = New EclaimResubmissionBLL().OPRNetAmountCalculation(New EclaimResubmissionDto With {.Slno = "0124000009"}).Tables(0)

        Assert.Equal(1, lines.Rows.Count)
        Assert.Equal({8D, 2D}, {CDec(lines.Rows(0)("Net")), CDec(lines.Rows(0)("Ptpay"))})
    End Sub

    ''' <summary>
    ''' Both denials are held (savestatus H) and one is already generated, yet GetHoldedBills still
    ''' reports the bill held.
    ''' </summary>
    <Fact>
    Public Sub BillWhoseDenialsAreAllHeldIsHeldThoughOneWasGenerated()
        TestDb.StartPage()
        TestDb.Empty("eclaimdenial")
        TestDb.Exec("INSERT INTO eclaimdenial (serialno, rem_no, billno, billdate, denialcode, status, savestatus, genstatus) VALUES " &
                    "('1', 4, '01015', '2024-03-05 09:00', 'MNEC-004', 'Y', 'H', NULL), ('2', 4, '01015', '2024-03-05 09:00', 'MNEC-004', 'Y', 'H', 'Y')")

        Assert.True(New EclaimResubmissionBLL().GetHoldedBills(New EclaimResubmissionDto With {
            .Remno = "4", .Billno = "5", .Fdate = New Date(2024, 3, 1), .Tdate = New Date(2024, 3, 31)}))
    End Sub

    ''' <summary>
    ''' PdCode AMX is given with its drug code as CptCode, so only that item of the two-line
    ''' pharmacy bill comes back.
    ''' </summary>
    <Fact>
    Public Sub PharmacyInvoiceForOneProcedureCodeGivesOnlyThatItem()
        TestDb.StartPage()
        TestDb.Empty("pbillmast", "pbilldetl", "mretmast", "mretdetl", "meddesc", "doctor")
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, bmc_cacr, do_code) VALUES ('0124000040', 'R', 'D001')")
        TestDb.Exec("INSERT INTO pbilldetl (bmc_slno, it_code, bdn_qty, bdn_amount) VALUES ('0124000040', 'PCM', 2, 40), ('0124000040', 'AMX', 1, 90)")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_drgcode, itc_desc) VALUES ('PCM', '0001-1111-01', 'PARACETAMOL'), ('AMX', '0002-2222-01', 'AMOXICILLIN')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_regno) VALUES ('D001', 'ANIL KUMAR', 'MOH123')")

        Dim lines As DataTable = New EclaimResubmissionBLL().GetInvoiceDetails(New EclaimResubmissionDto With {.BillType = "PBL", .sBillno = "0124000040", .PdCode = "AMX", .CptCode = "0002-2222-01"})

        Assert.Equal({"AMX"}, lines.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Itemcode"))).ToArray())
    End Sub

    ''' <summary>
    ''' With Hosmulti Y the read is limited to the OP bill's own mh_code. Asking for hospital 01
    ''' returns nothing, while 02 gives the single charge, Net 300 from quantity 1 at rate 300.
    ''' </summary>
    <Fact>
    Public Sub OpBillChargesAreReadOnlyForTheBillsOwnHospital()
        TestDb.StartPage()
        TestDb.Empty("opbillmast", "billmast", "billdetl", "prodescription", "doctor")
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, opc_cacr, mh_code) VALUES ('0124000050', 'R', '02')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bmc_cacr, do_code) VALUES ('0124000051', 'O', 'D001')")
        ' The charge reaches the OP bill through billdetl.opc_slno, and the billmast row carries
        ' the doctor.
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, opc_slno, pd_code, pdn_qty, pdn_rate, bmd_date) VALUES ('0124000051', '1', '0124000050', 'XRAY', 1, 300, '2024-02-02')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, cpt_code) VALUES ('XRAY', 'CHEST X-RAY', '71045')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_regno) VALUES ('D001', 'ANIL KUMAR', 'MOH123')")

        Dim other As DataTable = New EclaimResubmissionBLL().OpcNetAmountCalculation(New EclaimResubmissionDto With {.Slno = "0124000050", .Hosmulti = "Y", .MHcode = "01"}).Tables(0)
        Dim own As DataTable = New EclaimResubmissionBLL().OpcNetAmountCalculation(New EclaimResubmissionDto With {.Slno = "0124000050", .Hosmulti = "Y", .MHcode = "02"}).Tables(0)

        Assert.Equal(0, other.Rows.Count)
        Assert.Equal(300D, CDec(own.Rows.Cast(Of DataRow).Single()("Net")))
    End Sub

    ''' <summary>
    ''' For module IPC, the claim number goes onto the discharge bill's dmc_insclaim. The approval
    ''' goes onto the admission whose ip_no is VscSlno.
    ''' </summary>
    <Fact>
    Public Sub ClaimNumberAndApprovalOfAnInpatientBillAreSaved()
        TestDb.StartPage()
        TestDb.Empty("disbillmast", "ipadmiss")
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno) VALUES ('0124000060')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, dmc_slno, do_code) VALUES ('IP0007', '0124000060', 'D001')")

        Assert.True(New EclaimResubmissionBLL().AddInsuranceAndDiaganosisDetails(New EclaimResubmissionDto With {
            .Modules = "IPC", .Slno = "0124000060", .VscSlno = "IP0007", .Calimno = "CLM-77", .Approv = "APR-9"}))

        Assert.Equal("CLM-77", TestDb.Rows("SELECT dmc_insclaim FROM disbillmast").Rows(0)(0))
        Assert.Equal("APR-9", TestDb.Rows("SELECT ipc_inspprovalcode FROM ipadmiss").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' A receipt line of 300 with one refund of 100 must read 200 on all five paths, including
    ''' EClaimBLL.GetOPRdetails. The receipt header and its line carry different timestamps, and the
    ''' refund is still expected to be netted on every path.
    ''' </summary>
    <Fact>
    Public Sub RefundOfAReceiptLineDatedApartFromItsReceiptIsNettedInEveryReceiptRead()
        TestDb.StartPage()
        TestDb.Empty("receiptmast", "receiptdetl", "refundreceiptmast", "refundreceiptdetl", "prodescription", "doctor", "doctype")
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, rpc_cacr, rpd_date) VALUES ('0124000020', 'R', '2024-02-01 09:00')")
        TestDb.Exec("INSERT INTO receiptdetl (rpc_slno, rpc_cnt, pd_code, do_code, rpn_netamt, rpc_activityid, rpd_date) VALUES ('0124000020', '1', 'PD2', 'D001', 300, 'A1', '2024-02-02 11:00')")
        TestDb.Exec("INSERT INTO refundreceiptmast (rfc_slno, rfc_cacr) VALUES ('RR1', 'R')")
        TestDb.Exec("INSERT INTO refundreceiptdetl (rfc_slno, rpc_slno, rpc_cnt, pd_code, rpn_groamt) VALUES ('RR1', '0124000020', '1', 'PD2', 100)")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, cpt_code) VALUES ('PD2', 'LIPID PROFILE', '80061')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_regno, dt_code) VALUES ('D001', 'ANIL KUMAR', 'MOH123', 'GP')")
        TestDb.Exec("INSERT INTO doctype (dt_code, dtc_desc, cpt_code) VALUES ('GP', 'GENERAL PRACTITIONER', '99213')")
        Dim bll As New EclaimResubmissionBLL

        ' Single makes each read prove that it returns exactly one row for the line, with no
        ' repeat per refund.
        Dim reads As DataTable() = {bll.OPRNetAmountCalculation(New EclaimResubmissionDto With {.Slno = "0124000020"}).Tables(0),
            bll.GetItemActivityOPR(New EclaimResubmissionDto With {.BillSlno = "0124000020", .ActivityId = "A1"}),
            bll.GetActivityOPR(New EclaimResubmissionDto With {.BillSlno = "0124000020", .ActivityId = "A1"}),
            bll.GetInvoiceDetails(New EclaimResubmissionDto With {.BillType = "OPR", .sBillno = "0124000020", .PdCode = ""}),
            New EClaimBLL().GetOPRdetails("0124000020", "N", "01")}

        ' 300 minus the 100 refund gives 200 on every path.
        Assert.Equal({200D, 200D, 200D, 200D, 200D}, reads.Select(Function(t) CDec(t.Rows.Cast(Of DataRow).Single()("Net"))).ToArray())
    End Sub

    ''' <summary>
    ''' Two equal refunds of 100 on the bill line and on the receipt line must each be subtracted,
    ''' and so must two equal returns of 100 on the pharmacy line. That gives 300 − 100 − 100 = 100
    ''' on all ten reads, so equal amounts are not collapsed into one.
    ''' </summary>
    <Fact>
    Public Sub EqualRefundsAndReturnsOfALineAreBothNetted()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "refundbillmast", "refundbilldetl", "receiptmast", "receiptdetl", "refundreceiptmast", "refundreceiptdetl",
                     "pbillmast", "pbilldetl", "mretmast", "mretdetl", "meddesc", "prodescription", "doctor", "doctype")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bmc_cacr, do_code) VALUES ('0124000030', 'R', 'D001')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, pdn_qty, bmn_netamt, bmd_date, bdc_activityid) VALUES ('0124000030', '1', 'XRAY', 1, 300, '2024-02-02', 'A1')")
        TestDb.Exec("INSERT INTO refundbillmast (rfc_slno, rfc_cacr) VALUES ('R1', 'R'), ('R2', 'R')")
        TestDb.Exec("INSERT INTO refundbilldetl (rfc_slno, bmc_slno, bmc_cnt, pd_code, rfn_netamt) VALUES ('R1', '0124000030', '1', 'XRAY', 100), ('R2', '0124000030', '1', 'XRAY', 100)")
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, rpc_cacr, rpd_date) VALUES ('0124000020', 'R', '2024-02-02')")
        TestDb.Exec("INSERT INTO receiptdetl (rpc_slno, rpc_cnt, pd_code, do_code, rpn_netamt, rpc_activityid, rpd_date) VALUES ('0124000020', '1', 'XRAY', 'D001', 300, 'A1', '2024-02-02')")
        TestDb.Exec("INSERT INTO refundreceiptmast (rfc_slno, rfc_cacr) VALUES ('RR1', 'R'), ('RR2', 'R')")
        TestDb.Exec("INSERT INTO refundreceiptdetl (rfc_slno, rpc_slno, rpc_cnt, pd_code, rpn_groamt) VALUES ('RR1', '0124000020', '1', 'XRAY', 100), ('RR2', '0124000020', '1', 'XRAY', 100)")
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, bmc_cacr, do_code) VALUES ('0124000040', 'R', 'D001')")
        TestDb.Exec("INSERT INTO pbilldetl (bmc_slno, it_code, itc_docno, itc_doctype, itc_slno, bdn_qty, bdn_amount, bdc_activityid, bmd_date) VALUES ('0124000040', 'PCM', 'G1', 'G', '1', 3, 300, 'A1', '2024-02-02')")
        TestDb.Exec("INSERT INTO mretmast (mrc_slno, mrc_cacr) VALUES ('M1', 'R'), ('M2', 'R')")
        ' Both returns match the pharmacy line on item, document number, type and serial, at one
        ' unit and 100 each, against 3 units worth 300.
        TestDb.Exec("INSERT INTO mretdetl (mrc_slno, bmc_slno, it_code, itc_docno, itc_doctype, itc_slno, mrn_qty, mrn_amount) VALUES ('M1', '0124000040', 'PCM', 'G1', 'G', '1', 1, 100), ('M2', '0124000040', 'PCM', 'G1', 'G', '1', 1, 100)")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_drgcode, itc_desc) VALUES ('PCM', '0001-1111-01', 'PARACETAMOL')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, cpt_code) VALUES ('XRAY', 'CHEST X-RAY', '71045')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_regno, dt_code) VALUES ('D001', 'ANIL KUMAR', 'MOH123', 'GP')")
        TestDb.Exec("INSERT INTO doctype (dt_code, dtc_desc, cpt_code) VALUES ('GP', 'GENERAL PRACTITIONER', '99213')")
        Dim bll As New EclaimResubmissionBLL

        ' The reads cover the BIL and OPR net calculations, the BIL and OPR invoice reads, and the
        ' activity reads of all three modules keyed by activity A1.
        Dim reads As DataTable() = {bll.BILNetAmountCalculation(New EclaimResubmissionDto With {.Slno = "0124000030"}).Tables(0),
            bll.GetInvoiceDetails(New EclaimResubmissionDto With {.BillType = "BIL", .sBillno = "0124000030", .PdCode = ""}),
            bll.OPRNetAmountCalculation(New EclaimResubmissionDto With {.Slno = "0124000020"}).Tables(0),
            bll.GetInvoiceDetails(New EclaimResubmissionDto With {.BillType = "OPR", .sBillno = "0124000020", .PdCode = ""}),
            bll.GetItemActivityOPR(New EclaimResubmissionDto With {.BillSlno = "0124000020", .ActivityId = "A1"}),
            bll.GetActivityOPR(New EclaimResubmissionDto With {.BillSlno = "0124000020", .ActivityId = "A1"}),
            bll.GetItemActivityPBL(New EclaimResubmissionDto With {.BillSlno = "0124000040", .ActivityId = "A1"}),
            bll.GetActivityBIL(New EclaimResubmissionDto With {.BillSlno = "0124000030", .ActivityId = "A1"}),
            bll.GetItemActivityBIL(New EclaimResubmissionDto With {.BillSlno = "0124000030", .ActivityId = "A1"}),
            bll.GetActivityPBL(New EclaimResubmissionDto With {.BillSlno = "0124000040", .ActivityId = "A1"})}

        Assert.Equal({100D, 100D, 100D, 100D, 100D, 100D, 100D, 100D, 100D, 100D}, reads.Select(Function(t) CDec(t.Rows.Cast(Of DataRow).Single()("Net"))).ToArray())
    End Sub

    ''' <summary>
    ''' The bill and the receipt both belong to hospital 02. With Hosmulti Y, a request for 01
    ''' yields no rows from either method and a request for 02 yields one each.
    ''' </summary>
    <Fact>
    Public Sub BillAndReceiptLinesAreReadOnlyForTheirOwnHospital()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "refundbillmast", "refundbilldetl", "receiptmast", "receiptdetl", "refundreceiptmast", "refundreceiptdetl", "prodescription", "doctor", "doctype")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bmc_cacr, do_code, mh_code) VALUES ('0124000030', 'R', 'D001', '02')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, pdn_qty, bmn_netamt, bmd_date) VALUES ('0124000030', '1', 'XRAY', 1, 300, '2024-02-02')")
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, rpc_cacr, mh_code) VALUES ('0124000020', 'R', '02')")
        TestDb.Exec("INSERT INTO receiptdetl (rpc_slno, rpc_cnt, pd_code, do_code, rpn_netamt, rpd_date) VALUES ('0124000020', '1', 'XRAY', 'D001', 300, '2024-02-02')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, cpt_code) VALUES ('XRAY', 'CHEST X-RAY', '71045')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_regno, dt_code) VALUES ('D001', 'ANIL KUMAR', 'MOH123', 'GP')")
        TestDb.Exec("INSERT INTO doctype (dt_code, dtc_desc, cpt_code) VALUES ('GP', 'GENERAL PRACTITIONER', '99213')")
        Dim bll As New EclaimResubmissionBLL
        ' counts gives the row counts of the BIL read and then the OPR read for one hospital code.
        Dim counts = Function(mh As String) {bll.BILNetAmountCalculation(New EclaimResubmissionDto With {.Slno = "0124000030", .Hosmulti = "Y", .MHcode = mh}).Tables(0).Rows.Count,
                                             bll.OPRNetAmountCalculation(New EclaimResubmissionDto With {.Slno = "0124000020", .Hosmulti = "Y", .MHcode = mh}).Tables(0).Rows.Count}

        Assert.Equal({0, 0}, counts("01"))
        Assert.Equal({1, 1}, counts("02"))
    End Sub

    ''' <summary>
    ''' Two discharge bills of the same inpatient each have a pharmacy bill with a scheme line.
    ''' Asked for the first discharge bill, only its own pharmacy bill 0124000080 is added to the
    ''' claim.
    ''' </summary>
    <Fact>
    Public Sub FullyDiscountedPharmacyLinesOfAnInpatientBillAreAddedToTheClaim()
        TestDb.StartPage()
        TestDb.Empty("disbillmast", "pbillmast", "pbilldetl", "ipadmiss", "doctor", "meddesc", "speciality", "users")
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno, ip_no, us_code, dmc_cacr) VALUES ('0124000070', 'IP0007', 'ADMN', 'C'), ('0124000071', 'IP0007', 'ADMN', 'C')")
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, dmc_slno, do_code, bmc_cacr) VALUES ('0124000080', '0124000070', 'D001', 'I'), ('0124000081', '0124000071', 'D001', 'I')")
        TestDb.Exec("INSERT INTO pbilldetl (bmc_slno, it_code, bdn_qty, rpc_scheme) VALUES ('0124000080', 'PCM', 2, 'Y'), ('0124000081', 'PCM', 3, 'Y')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, do_code) VALUES ('IP0007', 'D001')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'ANIL KUMAR', 'SP1')")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc) VALUES ('SP1', 'GENERAL MEDICINE')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'SUPERVISOR')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('PCM', 'PARACETAMOL')")

        ' An empty DataSet is passed in, and the added rows are expected in its first table.
        Dim claim As DataSet = New EclaimResubmissionBLL().GetHundredPerDiscount(New DataSet(), "0124000070")

        Assert.Equal("0124000080", claim.Tables(0).Rows.Cast(Of DataRow).Single()("Slno"))
    End Sub

End Class
