' Exercises PharmacyBLL, and once InsuranceBLL, against a shared test database through billing,
' returns, requisitions, department returns, day close, tokens, diagnoses, insurance and parameter
' settings. Each fact opens with TestDb.StartPage, empties and seeds only the tables its calls
' read, then checks either the DataTable or value a call returns or rows read back through
' TestDb.Rows with positional $n parameters. PutMasters, Line and Bill build a one-line cash bill
' whose header adds up to its line (gross 100, discount 10, net 90); several facts reuse it or
' vary it. Many facts that seed extra tables empty them again in a Finally block, so the next fact
' starts from a known state.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PharmacyBLL.SaveBilling checks the bill header against its lines, then writes the pharmacy bill
''' (PBILLMAST under the next BMC_SLNO, a PBILLDETL row per line); PB_BilledDetails reads the bill back
''' line by line. A header that does not add up to its lines is refused before anything is written.
''' SaveInsurance records a policy under the year's next serial (GEN_PAREQUEST_SLNO).
''' </summary>
Public Class PharmacyBLLTests

    Private Sub PutMasters()
        ' Empties every table that saving a bill or reading it back may touch, so rows left by
        ' earlier facts cannot shift serials, lookups or row counts.
        TestDb.Empty("pbillmast", "pbilldetl", "meddesc", "uom", "doctor", "salutation", "pattype", "customer", "refdoctor", "bed", "discountauthority",
                     "discountcategory", "creditauthauthority", "department", "phaparam", "speciality", "schememast", "nationality", "medmanuf", "outlet",
                     "phcounter", "tax", "users", "nurstation", "phameddetl", "psrackmast", "medgencomb", "opparam", "opparam_multi", "patdrgbilldet", "patdrgreqdet",
                     "patdrgreqmst", "opbilladv", "applog", "recpcollectionmast", "recpcollectiondetl", "insurancemaster", "patinsurance", "policymaster",
                     "ipadvance", "opadvance", "commonmedicinemast", "medcategory", "complimentarytype")
        ' The one existing bill carries serial '41', so the next bill SaveBilling writes takes
        ' '42'.
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, bm_no, ou_code) VALUES ('41', 'PB0000', 'PH1')")
        ' Item IT01 points at unit TAB, whose alias 'Tab' is what the read-back reports as
        ' Unc_Alias.
        TestDb.Exec("INSERT INTO uom (un_code, unc_alias) VALUES ('TAB', 'Tab')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, un_code) VALUES ('IT01', 'PARACETAMOL 500', 'TAB')")
        TestDb.Exec("INSERT INTO department (dp_code, dpc_desc) VALUES ('01', 'MEDICINE')")
        ' The department, speciality and doctor rows chain together, so doctor D001 resolves to a
        ' name in the read-back.
        TestDb.Exec("INSERT INTO speciality (sp_code, dp_code) VALUES ('S1', '01')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'ANIL KUMAR', 'S1')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        ' Outlet PH1 has both a pharmacy parameter row and an outlet description; Bill uses PH1 as
        ' its outlet code.
        TestDb.Exec("INSERT INTO phaparam (ou_code) VALUES ('PH1')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('PH1', 'MAIN PHARMACY')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
    End Sub

    ''' <summary>
    ''' One sale line of 10 units of IT01 from batch B12 of goods receipt GRN1, serial 1, at MRP 10:
    ''' 10 × 10 = 100 less a line discount of 10 gives amount 90, with no sales tax or cess.
    ''' </summary>
    Private Function Line() As PharmacyDTO
        Return New PharmacyDTO With {.medicineCode = "IT01", .batchNo = "B12", .expiryDate = New Date(2026, 1, 31), .docno = "GRN1", .docType = "GR", .itcslno = "1",
                                     .quantity = 10, .loose = 0, .mrp = 10, .amount = 90, .DiscAmount = 10, .salestax = "0", .cess = "0"}
    End Function

    ''' <summary>
    ''' Cash OP bill header for outlet PH1 and hospital 01: gross 100 less discount 10 leaves 90, so
    ''' only net = 90 agrees with a single Line(). Cash, collected amount and patient payable are
    ''' all 90; the net is a parameter so a fact can pass an amount that does not add up.
    ''' </summary>
    Private Function Bill(ByVal net As Decimal) As PharmacyDTO
        Return New PharmacyDTO With {.BillNo = "PB0001", .BillDate = New Date(2024, 3, 5, 11, 30, 0), .OuCode = "PH1", .billType = "C", .billMode = "OP",
                                     .PatientNo = "P0001", .PatientName = "JOHN MATHEW", .sa_Code = "MR", .Doctor = "D001", .UserCode = "ADMN", .MH_Code = "01",
                                     .GrossAmount = 100, .DiscAmount = 10, .NetAmount = net, .bmcCah = 90, .CollectedAmt = 90, .finalptpayable = "90"}
    End Function

    ''' <summary>
    ''' Saves a one-line bill and reads it back by the serial SaveBilling returns; the row must
    ''' carry the bill's own figures together with the item description, unit alias, batch and
    ''' doctor name from the masters.
    ''' </summary>
    <Fact>
    Public Sub BillIsWrittenAndReadBackLineByLine()
        TestDb.StartPage()
        PutMasters()

        ' An empty BillingDto list is passed; the returned serial is the key for the read-back.
        Dim slno = New PharmacyBLL().SaveBilling(Bill(90), New List(Of PharmacyDTO) From {Line()}, New List(Of BillingDto))
        Dim billed As DataTable = New PharmacyBLL().PB_BilledDetails(slno)

        ' '42' is the seeded serial 41 plus one.
        Assert.Equal("42", slno)
        Assert.Equal(1, billed.Rows.Count)
        Assert.Equal("PB0001", billed.Rows(0)("Bm_No"))
        Assert.Equal("PARACETAMOL 500", billed.Rows(0)("Itc_Desc"))
        ' Quantities and amounts come back as numeric values, so they are converted with CDec
        ' before comparison.
        Assert.Equal(10D, CDec(billed.Rows(0)("Bdn_Qty")))
        Assert.Equal(90D, CDec(billed.Rows(0)("Bdn_Amount")))
        Assert.Equal(90D, CDec(billed.Rows(0)("Bmn_Netamt")))
        Assert.Equal(90D, CDec(billed.Rows(0)("Bmn_Cash")))
        ' The bill date comes back as text in day/month/year form, with the time of day dropped.
        Assert.Equal("05/03/2024", billed.Rows(0)("Bmd_Date"))
        Assert.Equal("ANIL KUMAR", billed.Rows(0)("Doc_Name"))
        Assert.Equal("Tab", billed.Rows(0)("Unc_Alias"))
        Assert.Equal("B12", billed.Rows(0)("Itc_Batchno"))
    End Sub

    ''' <summary>
    ''' Bill(95) claims a net of 95 while its single line adds to 90, so SaveBilling throws a plain
    ''' Exception with the mismatch message before writing anything.
    ''' </summary>
    <Fact>
    Public Sub BillWhoseNetDoesNotMatchItsLinesIsRefused()
        TestDb.StartPage()
        PutMasters()

        Dim refused = Assert.Throws(Of Exception)(Function() New PharmacyBLL().SaveBilling(Bill(95), New List(Of PharmacyDTO) From {Line()}, New List(Of BillingDto)))

        Assert.Equal("Mismatch in net amount", refused.Message)
        ' count(*) comes back as a 64-bit integer, hence the Long expectations; one pbillmast row
        ' is the seeded one, and no pbilldetl row means no line was written either.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM pbillmast").Rows(0)(0))
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM pbilldetl").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' Reading with the third argument True returns each line net of its returns; a line that was
    ''' never returned gets a credit amount (Cramt) of 0.
    ''' </summary>
    <Fact>
    Public Sub NetOfReturnsReadGivesAnUnreturnedLineItsCreditAndMarksAControlledDrug()
        TestDb.StartPage()
        PutMasters()
        ' Flagging IT01 as a controlled drug is what makes the line's Medtype read 'C'.
        TestDb.Exec("UPDATE meddesc SET itc_controlleddrug = 'Y' WHERE it_code = 'IT01'")

        Dim slno = New PharmacyBLL().SaveBilling(Bill(90), New List(Of PharmacyDTO) From {Line()}, New List(Of BillingDto))
        Dim billed As DataTable = New PharmacyBLL().PB_BilledDetails(slno, False, True)

        Assert.Equal(1, billed.Rows.Count)
        Assert.Equal(0D, CDec(billed.Rows(0)("Cramt")))
        Assert.Equal("C", Convert.ToString(billed.Rows(0)("Medtype")))
    End Sub

    ''' <summary>
    ''' Two lines of 90, for IT01 and IT02, make a bill of 180; three returns of one unit worth 9
    ''' each follow, two against IT01's line and one against IT02's.
    ''' </summary>
    <Fact>
    Public Sub NetOfReturnsReadShowsEachLineOnceLessEveryReturn()
        TestDb.StartPage()
        PutMasters()
        ' The return tables are emptied before and after, since PutMasters leaves them alone.
        TestDb.Empty("mretmast", "mretdetl")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, un_code) VALUES ('IT02', 'IBUPROFEN 400', 'TAB')")
        ' The second line copies Line() and differs only in item and stock serial, so it is also
        ' worth 90 after its discount of 10.
        Dim second = Line()
        second.medicineCode = "IT02"
        second.itcslno = "2"
        Dim header = Bill(180)
        ' The header is doubled to match two lines: gross 200, discount 20, and net, cash,
        ' collected and payable 180.
        header.GrossAmount = 200 : header.DiscAmount = 20 : header.bmcCah = 180 : header.CollectedAmt = 180 : header.finalptpayable = "180"
        Try
            Dim slno = New PharmacyBLL().SaveBilling(header, New List(Of PharmacyDTO) From {Line(), second}, New List(Of BillingDto))
            ' Each anonymous record gives a return serial, the item and its stock serial; R1 and
            ' R3 both return from IT01's line.
            For Each r In {New With {.No = "R1", .It = "IT01", .Slno = "1"}, New With {.No = "R2", .It = "IT02", .Slno = "2"}, New With {.No = "R3", .It = "IT01", .Slno = "1"}}
                ' Each return master records 9 net and 9 cash against the bill serial returned by
                ' SaveBilling.
                TestDb.Exec("INSERT INTO mretmast (mrc_slno, bmc_slno, mrn_netamt, mrn_cash) VALUES ($1, $2, 9, 9)", r.No, slno)
                ' Each return line is credit type 'C', one unit worth 9, matched to the bill line
                ' through item, GRN1, GR, stock serial, batch B12 and outlet PH1.
                TestDb.Exec("INSERT INTO mretdetl (mrc_slno, bmc_slno, it_code, itc_docno, itc_doctype, itc_slno, itc_batchno, ou_code, mrc_cacr, mrn_qty, mrn_amount) " &
                            "VALUES ($1, $2, $3, 'GRN1', 'GR', $4, 'B12', 'PH1', 'C', 1, 9)", r.No, slno, r.It, r.Slno)
            Next

            Dim billed As DataTable = New PharmacyBLL().PB_BilledDetails(slno, False, True)

            ' Still two rows, so IT01's two return rows do not duplicate its line. Net and cash:
            ' 180 − 3 × 9 = 153. IT01's amount: 90 − 2 × 9 = 72.
            Assert.Equal(2, billed.Rows.Count)
            Assert.Equal(153D, CDec(billed.Rows(0)("Bmn_Netamt")))
            Assert.Equal(153D, CDec(billed.Rows(0)("Bmn_Cash")))
            ' DataTable.Select finds the IT01 row by column value, whatever order the rows come
            ' back in.
            Assert.Equal(72D, CDec(billed.Select("It_Code = 'IT01'")(0)("Bdn_Amount")))
        Finally
            TestDb.Empty("mretmast", "mretdetl")
        End Try
    End Sub

    ''' <summary>
    ''' The requisition line asks for 10, of which 4 were sold and 2 already cancelled; cancelling
    ''' the pending part adds the remaining 10 − 4 − 2 = 4 to the earlier 2, giving 6, and marks the
    ''' line 'Y' and the requisition 'C'.
    ''' </summary>
    <Fact>
    Public Sub CancellingAPendingRequisitionKeepsTheQuantityCancelledBefore()
        TestDb.StartPage()
        TestDb.Empty("patdrgreqmst", "patdrgreqdet")
        Try
            TestDb.Exec("INSERT INTO patdrgreqmst (dr_slno, pt_no) VALUES ('7', 'P0001')")
            TestDb.Exec("INSERT INTO patdrgreqdet (dr_slno, it_code, drn_qty, drn_saleqty, drn_cancelqty, drn_loose) VALUES ('7', 'IT01', 10, 4, 2, 0)")

            ' Call lets the statement begin with New, which Visual Basic does not allow otherwise.
            Call New PharmacyBLL().PB_PendRequisitionCancel("7")

            Dim line = TestDb.Rows("SELECT drc_mark, drn_cancelqty FROM patdrgreqdet WHERE dr_slno = '7'").Rows(0)
            Assert.Equal("Y", line("drc_mark"))
            Assert.Equal(6D, CDec(line("drn_cancelqty")))
            Assert.Equal("C", TestDb.Rows("SELECT drc_cancel FROM patdrgreqmst WHERE dr_slno = '7'").Rows(0)(0))
        Finally
            TestDb.Empty("patdrgreqmst", "patdrgreqdet")
        End Try
    End Sub

    ''' <summary>
    ''' One insurance row holds separate OP and IP copayment settings: OP 10 % based on 'G' with pay
    ''' type 'C', IP 20 % based on 'N' with pay type 'R'.
    ''' </summary>
    <Fact>
    Public Sub CopaymentIsTheInPatientsOrTheOutPatientsAsAsked()
        TestDb.StartPage()
        TestDb.Empty("patinsurance")
        Try
            TestDb.Exec("INSERT INTO patinsurance (ins_slno, ph_copaymentper, op_coperbasedon, ptc_phop_paytype, phip_copaymentper, ip_coperbasedon, ptc_phip_paytype) " &
                        "VALUES ('INS1', 10, 'G', 'C', 20, 'N', 'R')")

            ' Asked for IP, the row carries the IP values under the same column names used for OP
            ' (PH_COPAYMENTPER, OP_COPERBASEDON, Paytype), so callers read one set of names either
            ' way.
            Dim ip = New PharmacyBLL().PB_GetCopayment("INS1", "IP").Rows(0)
            Dim op = New PharmacyBLL().PB_GetCopayment("INS1", "OP").Rows(0)

            Assert.Equal(20D, CDec(ip("PH_COPAYMENTPER")))
            Assert.Equal("N", ip("OP_COPERBASEDON"))
            Assert.Equal("R", ip("Paytype"))
            Assert.Equal(10D, CDec(op("PH_COPAYMENTPER")))
            Assert.Equal("G", op("OP_COPERBASEDON"))
            Assert.Equal("C", op("Paytype"))
        Finally
            TestDb.Empty("patinsurance")
        End Try
    End Sub

    ''' <summary>
    ''' Store ST1 issued 10 units of IT01 to ward WD1 under issue 5; the ward returns 4 of them.
    ''' </summary>
    <Fact>
    Public Sub DepartmentReturnIsWrittenAndTakenOffTheIssue()
        TestDb.StartPage()
        ' Masters are emptied and reseeded here without PutMasters, because the return needs a
        ' supplier, a tax code and two outlets rather than a bill's masters.
        TestDb.Empty("deptretmast", "deptretdetl", "deptissuedetl", "phamedstock", "meddesc", "supplier", "tax", "outlet", "users")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('IT01', 'PARACETAMOL 500')")
        TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('S1', 'MEDIPLUS')")
        TestDb.Exec("INSERT INTO tax (tx_code, txc_alias) VALUES ('T0', 'NIL')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('ST1', 'MAIN STORE'), ('WD1', 'WARD ONE')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO phamedstock (ou_code, it_code, itc_docno, itc_doctype, itc_slno) VALUES ('ST1', 'IT01', 'GRN1', 'GR', '1')")
        TestDb.Exec("INSERT INTO deptissuedetl (imc_slno, ou_code, imc_oucode, it_code, su_code, tx_code, itc_batchno, itc_docno, itc_doctype, itc_slno, idn_qty) " &
                    "VALUES ('5', 'ST1', 'WD1', 'IT01', 'S1', 'T0', 'B12', 'GRN1', 'GR', '1', 10)")
        ' Quantity, MRP and amount are strings on this DTO: 4 units at 2 make 8, the same amount
        ' as the return header.
        Dim line As New DeptReturnDetl With {.IT_CODE = "IT01", .SU_CODE = "S1", .DRC_BATCHNO = "B12", .DRN_QTY = "4", .DRN_MRP = "2", .DRN_AMOUNT = "8", .TX_CODE = "T0",
                                              .OU_CODE = "ST1", .DRC_OUCODE = "WD1", .ITC_DOCNO = "GRN1", .ITC_DOCTYPE = "GR", .ITC_SLNO = "1", .IMC_SLNO = "5", .US_CODE = "ADMN"}
        Dim ret As New DeptReturnDto With {.DRN_AMOUNT = "8", .DRC_TYPE = "R", .pbilldetlDtoList = New List(Of DeptReturnDetl) From {line}}

        ' The second argument is Nothing; SaveDepartmentReturn returns True once the return is
        ' written.
        Assert.True(New PharmacyBLL().SaveDepartmentReturn(New List(Of DeptReturnDto) From {ret}, Nothing))

        ' Searching store ST1 over today alone finds the new return numbered '1', with the ward's
        ' description, the user's name and its amount 8.
        Dim found = CType(New PharmacyBLL().SearchDepartmentReturn("ST1", Today, Today), DataTable)
        Assert.Equal("1", found.Rows(0)("DR_NO"))
        Assert.Equal("WARD ONE", found.Rows(0)("OUC_DESC"))
        Assert.Equal("ADMIN", found.Rows(0)("USC_NAME"))
        Assert.Equal(8D, CDec(found.Rows(0)("DRN_AMOUNT")))
        ' The return's own line shows the 4 returned as its balance and keeps the stock serial
        ' '1'.
        Dim lines As DataTable = New PharmacyBLL().LoadSearchData(CStr(found.Rows(0)("DRC_SLNO")))
        Assert.Equal(4D, CDec(lines.Rows(0)("bal_qty")))
        Assert.Equal("1", lines.Rows(0)("itc_slno"))
        ' The issue line's balance drops from 10 to 10 − 4 = 6.
        Assert.Equal(6D, CDec(New PharmacyBLL().GetIssueDetails("5").Rows(0)("bal_qty")))
    End Sub

    ''' <summary>
    ''' The day-close row covers bill numbers 100 to 200 and receipt numbers 10 to 20 for counter C1
    ''' at outlet PH1.
    ''' </summary>
    <Fact>
    Public Sub DayCloseWithNoDocumentTypeCountsABillInAClosedRange()
        TestDb.StartPage()
        TestDb.Empty("multihospital", "phdayclose")
        ' Hospital 01 has user-wise cash close turned off ('N').
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_userwisecashclose) VALUES ('01', 'N')")
        TestDb.Exec("INSERT INTO phdayclose (dac_from_bl, dac_to_bl, dac_from_mr, dac_to_mr, pc_cntrcode, ou_code) VALUES ('100', '200', '10', '20', 'C1', 'PH1')")
        Try
            ' With no document type passed, a number inside either closed range counts: 150 lies
            ' in the bill range and 15 in the receipt range, so both give 1.
            Assert.Equal(1, New PharmacyBLL().GetUserWiseDayclose("150", "ADMN", "C1", "PH1", Today))
            Assert.Equal(1, New PharmacyBLL().GetUserWiseDayclose("15", "ADMN", "C1", "PH1", Today))
            ' The same number at outlet PH2 gives 0, so the outlet must match as well as the
            ' range.
            Assert.Equal(0, New PharmacyBLL().GetUserWiseDayclose("150", "ADMN", "C1", "PH2", Today))
        Finally
            TestDb.Empty("multihospital", "phdayclose")
        End Try
    End Sub

    ''' <summary>
    ''' No diagnosis row exists for this request serial, yet the DTO is flagged IsSaved; the call
    ''' must still write diagnosis J06.9 and return True.
    ''' </summary>
    <Fact>
    Public Sub FirstPreAuthDiagnosisIsSavedWhenNoneIsStoredYet()
        TestDb.StartPage()
        TestDb.Empty("erxpreauthdiagnosis")
        Dim diagnosis As New ERXDTO With {.drslno = "0100001", .DIA_TYPE = "1", .DIA_CODE = "J06.9", .IsSaved = True}
        Try
            ' The second list, of medicines, is empty.
            Assert.True(New PharmacyBLL().UpdateERXMedicineDetails(New List(Of ERXDTO) From {diagnosis}, New List(Of ERXDTO)))
            Assert.Equal("J06.9", TestDb.Rows("SELECT dia_code FROM erxpreauthdiagnosis WHERE dr_slno = '0100001'").Rows(0)(0))
        Finally
            TestDb.Empty("erxpreauthdiagnosis")
        End Try
    End Sub

    ''' <summary>
    ''' Two bills, one in each of two months; the later-dated one has the lower serial and the
    ''' higher bill number, so neither serial nor bill number gives date order.
    ''' </summary>
    <Fact>
    Public Sub DailyStatementOverTwoMonthsIsInDateOrder()
        TestDb.StartPage()
        TestDb.Empty("pbillmast", "mretmast", "salutation", "users")
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, bm_no, bmd_date, pc_cntrcode, ou_code, bmc_patient, bmn_netamt) VALUES " &
                    "('1', 'PB0002', TIMESTAMP '2024-02-01 10:00:00', 'C1', 'PH1', 'N', 50), ('2', 'PB0001', TIMESTAMP '2024-01-15 10:00:00', 'C1', 'PH1', 'N', 40)")
        Try
            Dim statement As DataTable = New PharmacyBLL().getdailystatementdetailed(New Date(2024, 1, 1), New Date(2024, 2, 29), "C1", "PH1")
            ' The statement's Date column is day/month/year text, and the earlier bill must come
            ' first.
            Assert.Equal({"15/01/2024", "01/02/2024"}, statement.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Date"))).ToArray())
        Finally
            TestDb.Empty("pbillmast")
        End Try
    End Sub

    ''' <summary>
    ''' Token 13 of hospital 01 has been called at slot 3; token 14 of hospital 01 was skipped after
    ''' one call; a token 14 of hospital 02 waits uncalled.
    ''' </summary>
    <Fact>
    Public Sub CalledTokenTakesTheRoomFromTheOneCalledBefore()
        TestDb.StartPage()
        TestDb.Empty("tvautotokens")
        TestDb.Exec("INSERT INTO tvautotokens (ttd_date, ou_code, mh_code, ttc_type, ttn_token, ttc_called, ttc_skipped, ttc_arrived, ttc_noofcalls, ttn_trnslno) VALUES " &
                    "($1, 'PH1', '01', 'PB', 13, 'Y', 'N', 'N', 1, 3), ($1, 'PH1', '01', 'PB', 14, 'N', 'Y', 'N', 1, NULL), ($1, 'PH1', '02', 'PB', 14, 'N', 'N', 'N', 0, NULL)", Today)

        ' Counter C2 calls token 14 with an empty fourth argument and '3' last; the result must be
        ' '14,2'.
        Dim called = New PharmacyBLL().UpdateCallTokenDetails("PH1", "C2", "14", "", "3")

        Assert.Equal("14,2", called)
        Dim list As DataTable = New PharmacyBLL().GetTokenListDetails("PH1")
        ' The list for PH1 now holds only token 14, whose skipped flag shows as 'No'.
        Assert.Equal(1, list.Rows.Count)
        Assert.Equal(14D, CDec(list.Rows(0)("Ttn_Token")))
        Assert.Equal("No", list.Rows(0)("Ttc_Skipped"))
        ' Hospital 02's token with the same number is untouched, so the call is limited to its own
        ' hospital's tokens.
        Dim other = TestDb.Rows("SELECT ttc_called, ttc_noofcalls FROM tvautotokens WHERE mh_code = '02'").Rows(0)
        Assert.Equal("N", other("ttc_called"))
        ' The calling counter C2 is recorded on the called token.
        Assert.Equal("C2", TestDb.Rows("SELECT cn_code FROM tvautotokens WHERE mh_code = '01' AND ttn_token = 14").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' Patient P001's bill carries two diagnoses; the doctor favourites keep R50.9 for D001 and
    ''' J06.9 for D002.
    ''' </summary>
    <Fact>
    Public Sub BillDiagnosisIsFavouriteOnlyForTheDoctorWhoKeepsIt()
        TestDb.StartPage()
        TestDb.Empty("opbilldiagnosis", "icdscodes", "dricd", "opdiagnosis")
        TestDb.Exec("INSERT INTO icdscodes (ic_code, icc_version, icc_desc) VALUES ('J06.9', '10', 'ACUTE UPPER RESPIRATORY INFECTION'), ('R50.9', '10', 'FEVER, UNSPECIFIED')")
        TestDb.Exec("INSERT INTO opbilldiagnosis (pt_no, icd_code, odn_principal, odc_mhcode) VALUES ('P001', 'J06.9', 1, '01'), ('P001', 'R50.9', 2, '01')")
        TestDb.Exec("INSERT INTO dricd (do_code, icc_version, ic_code) VALUES ('D001', '10', 'R50.9'), ('D002', '10', 'J06.9')")

        ' Loaded for doctor D001, both diagnoses come back, and favourite is 'Y' only for the code
        ' D001 keeps; J06.9 reads 'N' because only another doctor keeps it.
        Dim found As DataTable = New PharmacyBLL().LoadDirectICD("P001", "D001", "OPC", "1", "B1")

        Assert.Equal(2, found.Rows.Count)
        Assert.Equal("N", found.Select("ICD_CODE = 'J06.9'")(0)("favourite"))
        Assert.Equal("Y", found.Select("ICD_CODE = 'R50.9'")(0)("favourite"))
    End Sub

    ''' <summary>
    ''' The year's highest policy serial is the year followed by '000006', so the new policy must
    ''' take the year followed by '000007'.
    ''' </summary>
    <Fact>
    Public Sub InsurancePolicyIsNumberedInTheYear()
        TestDb.StartPage()
        TestDb.Empty("patinsurance")
        ' The serial is built from Date.Today so the fact holds in any year.
        TestDb.Exec("INSERT INTO patinsurance (ins_slno) VALUES ($1)", Date.Today.Year & "000006")

        Assert.True(New PharmacyBLL().SaveInsurance(New InsuranceDto With {.TPACode = "T1", .InsuranceCode = "IN1", .PolicyNumber = "POL-77", .FromDate = Date.Today,
            .ToDate = Date.Today.AddYears(1), .UserCode = "ADMN"}))

        Dim policy = TestDb.Rows("SELECT ins_slno, ind_pto FROM patinsurance WHERE ins_policyno = 'POL-77'").Rows(0)
        Assert.Equal(Date.Today.Year & "000007", policy("ins_slno"))
        ' The policy's ToDate is stored in ind_pto.
        Assert.Equal(Date.Today.AddYears(1), policy("ind_pto"))
    End Sub

    ''' <summary>
    ''' Both items are stockable and in status 'Y'; IT01 holds 120 and IT02 40, each in a single
    ''' batch matching its on-hand figure.
    ''' </summary>
    <Fact>
    Public Sub SaleAndDepartmentReturnMoveTheOutletsStock()
        TestDb.StartPage()
        PutMasters()
        TestDb.Empty("phamedstock", "deptretmast", "deptretdetl", "deptissuedetl")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_stockable) VALUES ('TB', 'Y')")
        TestDb.Exec("UPDATE meddesc SET mc_code = 'TB', itc_status = 'Y'")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, un_code, mc_code, itc_status) VALUES ('IT02', 'PARACETAMOL SYRUP', 'TAB', 'TB', 'Y')")
        TestDb.Exec("INSERT INTO phameddetl (ou_code, it_code, itn_qoh) VALUES ('PH1', 'IT01', 120), ('PH1', 'IT02', 40)")
        TestDb.Exec("INSERT INTO phamedstock (ou_code, it_code, itc_docno, itc_doctype, itc_slno, itn_qty) VALUES ('PH1', 'IT01', 'GRN1', 'GR', '1', 120), ('PH1', 'IT02', 'GRN1', 'GR', '2', 40)")
        Dim syrup = Line()
        ' The syrup line sells 5 units at amount 0, so Bill(90) still adds up with two lines.
        syrup.medicineCode = "IT02" : syrup.itcslno = "2" : syrup.quantity = 5 : syrup.amount = 0 : syrup.DiscAmount = 0
        ' Each call of the lambda runs GetMedicineList again, so the same expression shows stock
        ' before and after each step; rows come out as item code and whole units.
        Dim stock = Function() New PharmacyBLL().GetMedicineList("01", "PH1", "Y").Rows.Cast(Of DataRow).Select(Function(r) r("It_Code") & " " & CInt(r("Stock"))).ToArray()
        ' itn_qty::int is a PostgreSQL cast to integer; ordering by item puts IT01 first.
        Dim batches = Function() TestDb.Rows("SELECT itn_qty::int FROM phamedstock ORDER BY it_code").Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray()

        Dim slno = New PharmacyBLL().SaveBilling(Bill(90), New List(Of PharmacyDTO) From {Line(), syrup}, New List(Of BillingDto))
        ' The sale takes 10 and 5: 120 − 10 = 110 and 40 − 5 = 35, both in the list and in the
        ' batch rows.
        Assert.Equal({"IT01 110", "IT02 35"}, stock())
        Assert.Equal({110, 35}, batches())

        ' Each string holds item, quantity and stock serial split on spaces; the department return
        ' brings 5 of IT01 and 4 of IT02 back to outlet PH1.
        Dim ret As New DeptReturnDto With {.DRN_AMOUNT = "0", .DRC_TYPE = "R", .pbilldetlDtoList = {"IT01 5 1", "IT02 4 2"}.Select(Function(l) New DeptReturnDetl With {
            .IT_CODE = l.Split(" "c)(0), .DRN_QTY = l.Split(" "c)(1), .ITC_SLNO = l.Split(" "c)(2), .ITC_DOCNO = "GRN1", .ITC_DOCTYPE = "GR", .DRC_BATCHNO = "B12",
            .OU_CODE = "PH1", .DRC_OUCODE = "WD1", .IMC_SLNO = "5", .US_CODE = "ADMN"}).ToList()}
        Assert.True(New PharmacyBLL().SaveDepartmentReturn(New List(Of DeptReturnDto) From {ret}, Nothing))
        ' 110 + 5 = 115 and 35 + 4 = 39, again in the list and in the batches.
        Assert.Equal({"IT01 115", "IT02 39"}, stock())
        Assert.Equal({115, 39}, batches())
    End Sub

    ''' <summary>
    ''' Bill PB1 of 1000 is of type 'R': 800 on credit to customer CU1 and 200 paid by the patient
    ''' in cash.
    ''' </summary>
    <Fact>
    Public Sub InsurersCollectionIsAddedToWhatWasPaidAtTheBill()
        TestDb.StartPage()
        TestDb.Empty("pbillmast", "recpcollectionmast", "recpcollectiondetl", "ins_claimstatus")
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, bm_no, bmd_date, ou_code, mh_code, cu_code, bmc_cacr, bmc_cancel, bmn_netamt, bmn_credit, rpn_ptpayable, bmn_cash) " &
                    "VALUES ('PB1', 'PB/1', now(), 'PH1', '01', 'CU1', 'R', 'N', 1000, 800, 200, 200)")
        ' Receipt RC1 of 500 from the same customer is waiting to be allocated.
        TestDb.Exec("INSERT INTO recpcollectionmast (rcc_slno, rc_no, cu_code, rcn_chk, rcn_balamt) VALUES ('RC1', '1', 'CU1', 500, 500)")
        Dim collection As New ReceiptBillDetailsDto With {.RecieptSlno = "RC1", .Modules = "PBL", .ReciepNo = "1", .RecieptDate = Date.Today, .BillSLNO = "PB1", .NetAmount = 500,
            .paidamt = "500", .PatientNo = "P0001", .PatientName = "JOHN MATHEW", .CancelStatus = "N", .BillNo = "PB/1", .BillDate = Date.Today, .EnterDate = Date.Now,
            .Remarks = "", .ClaimNo = "", .UserCode = "CU1"}

        ' The receipt allocation goes through InsuranceBLL and returns a Double.
        Assert.IsType(Of Double)(New InsuranceBLL().InsertRecieptBillDetails(collection))

        Dim bill = New PharmacyBLL().GetCashCollectedStatusForRefund("PB1", "01", "PH1").Rows(0)
        ' BMN_OUTCOLL adds the 500 collected to the 200 paid at the bill: 700.
        Assert.Equal(700D, CDec(bill("BMN_OUTCOLL")))
    End Sub

    ''' <summary>
    ''' Issue 5 moved 10 units from stock-keeping store ST1 to WD1; ST1 now has 20 and WD1 10 of
    ''' that batch.
    ''' </summary>
    <Fact>
    Public Sub CancelledDepartmentReturnGoesBackToTheWardAndToItsIssueLine()
        TestDb.StartPage()
        TestDb.Empty("deptretmast", "deptretdetl", "deptissuedetl", "phamedstock", "phameddetl", "meddesc", "tax")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('IT01', 'PARACETAMOL 500')")
        TestDb.Exec("INSERT INTO tax (tx_code) VALUES ('T0')")
        TestDb.Exec("INSERT INTO deptissuedetl (imc_slno, ou_code, imc_oucode, ouc_stock, it_code, tx_code, itc_batchno, itc_docno, itc_doctype, itc_slno, idn_qty) " &
                    "VALUES ('5', 'ST1', 'WD1', 'Y', 'IT01', 'T0', 'B12', 'GRN1', 'GR', '1', 10)")
        TestDb.Exec("INSERT INTO phamedstock (ou_code, it_code, itc_docno, itc_doctype, itc_slno, itn_qty) VALUES ('ST1', 'IT01', 'GRN1', 'GR', '1', 20), ('WD1', 'IT01', 'GRN1', 'GR', '1', 10)")
        Dim ret As New DeptReturnDto With {.DRN_AMOUNT = "0", .DRC_TYPE = "R", .pbilldetlDtoList = New List(Of DeptReturnDetl) From {New DeptReturnDetl With {.IT_CODE = "IT01",
            .DRN_QTY = "4", .TX_CODE = "T0", .OU_CODE = "ST1", .OUC_STOCK = "Y", .DRC_OUCODE = "WD1", .ITC_DOCNO = "GRN1", .ITC_DOCTYPE = "GR", .ITC_SLNO = "1", .IMC_SLNO = "5"}}}
        ' One PharmacyBLL serves the whole fact, and the lambdas re-read the issue balance and
        ' both stock rows each time they are called.
        Dim pharmacy As New PharmacyBLL
        Dim balance = Function() CDec(pharmacy.GetIssueDetails("5").Rows(0)("bal_qty"))
        ' Ordered by outlet, so ST1 comes before WD1.
        Dim stock = Function() TestDb.Rows("SELECT itn_qty::int FROM phamedstock ORDER BY ou_code").Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray()

        ' Returning 4: the issue balance becomes 10 − 4 = 6, ST1 rises to 24 and WD1 falls to 6.
        Assert.True(pharmacy.SaveDepartmentReturn(New List(Of DeptReturnDto) From {ret}, Nothing))
        Assert.Equal(6D, balance())
        Assert.Equal({24, 6}, stock())

        ' SaveDepartmentReturn filled ret.DRC_SLNO; deleting return line '1' under it restores the
        ' balance to 10 and the stock to 20 and 10.
        Assert.True(pharmacy.DeleteDeptReturn(ret.DRC_SLNO, New List(Of String) From {"1"}, "0"))
        Assert.Equal(10D, balance())
        Assert.Equal({20, 10}, stock())
    End Sub

    ''' <summary>
    ''' A freshly saved bill is cancelled by user ADMN, with a reason and patient P0001.
    ''' </summary>
    <Fact>
    Public Sub CancelledBillAndItsLinesAreMarkedCancelled()
        TestDb.StartPage()
        PutMasters()
        Dim slno = New PharmacyBLL().SaveBilling(Bill(90), New List(Of PharmacyDTO) From {Line()}, New List(Of BillingDto))

        ' '1' is the result reported for the successful cancel.
        Assert.Equal("1", New PharmacyBLL().PB_BillCancel(slno, "ADMN", "WRONG PATIENT", "P0001"))

        ' ItemArray lists the two selected columns in order: the cancel flag and the cancelling
        ' user.
        Assert.Equal({"Y", "ADMN"}, TestDb.Rows("SELECT bmc_cancel, bmc_canuscode FROM pbillmast WHERE bmc_slno = $1", slno).Rows(0).ItemArray)
        Assert.Equal("Y", TestDb.Rows("SELECT bdc_cancel FROM pbilldetl WHERE bmc_slno = $1", slno).Rows(0)(0))
    End Sub

    ''' <summary>
    ''' IT01's on-hand is 5.2 with 3 loose units, both in phameddetl and in its only batch, which
    ''' expires in six months.
    ''' </summary>
    <Fact>
    Public Sub MedicineWithAFractionAndLooseUnitsKeepsItsWholeUnitsInTheListAndItsBatch()
        TestDb.StartPage()
        PutMasters()
        TestDb.Empty("phamedstock")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_stockable) VALUES ('TB', 'Y')")
        TestDb.Exec("UPDATE meddesc SET mc_code = 'TB', itc_status = 'Y'")
        TestDb.Exec("INSERT INTO phameddetl (ou_code, it_code, itn_qoh, itn_losse) VALUES ('PH1', 'IT01', 5.2, 3)")
        TestDb.Exec("INSERT INTO phamedstock (ou_code, it_code, itc_batchno, itd_expdate, itc_docno, itc_doctype, itc_slno, itn_qty, itn_loose) VALUES ('PH1', 'IT01', 'B12', $1, 'GRN1', 'GR', '1', 5.2, 3)",
                    Date.Today.AddMonths(6))

        ' The medicine list reports 5.5 for the item while the batch lookup reports Qty 5; Single
        ' also checks that each returns exactly one row.
        Assert.Equal(5.5D, CDec(New PharmacyBLL().GetMedicineList("01", "PH1", "N").Rows.Cast(Of DataRow).Single()("Stock")))
        Assert.Equal(5D, CDec(New PharmacyBLL().GetMedicineByBatch("PH1", "IT01").Rows.Cast(Of DataRow).Single()("Qty")))
    End Sub

    ''' <summary>
    ''' The batch's barcode is stored as the number 12.
    ''' </summary>
    <Fact>
    Public Sub BatchScanWithLettersFindsNoBatch()
        TestDb.StartPage()
        PutMasters()
        TestDb.Empty("phamedstock")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_stockable) VALUES ('TB', 'Y')")
        TestDb.Exec("UPDATE meddesc SET mc_code = 'TB'")
        Try
            TestDb.Exec("INSERT INTO phamedstock (ou_code, it_code, itc_batchno, itd_expdate, itc_docno, itc_doctype, itc_slno, itn_qty, pdn_barcode) VALUES ('PH1', 'IT01', 'B12', $1, 'GRN1', 'GR', '1', 5, 12)",
                        Date.Today.AddMonths(6))

            ' A scan of '0012' finds the batch, so leading zeros do not stop the match.
            Assert.Equal(1, New PharmacyBLL().GetMedicineByBatch("PH1", "", barCode:="0012").Rows.Count)
            ' A scan containing letters must give an empty table, not Nothing and not an error.
            Dim found As DataTable = New PharmacyBLL().GetMedicineByBatch("PH1", "", barCode:="12AB")
            Assert.NotNull(found)
            Assert.Equal(0, found.Rows.Count)
        Finally
            TestDb.Empty("phamedstock")
        End Try
    End Sub

    ''' <summary>
    ''' Each settings DTO carries a text with an apostrophe; all must be saved and read back
    ''' unchanged.
    ''' </summary>
    <Fact>
    Public Sub ParameterSettingsWithApostrophesAreSavedAndReadBack()
        TestDb.StartPage()
        ' applog is emptied so the single log entry read at the end is the one this save writes.
        TestDb.Empty("phaparam", "multihospital", "hospital", "pharmacy", "phcounter", "outlet", "applog")
        TestDb.Exec("INSERT INTO phaparam (ou_code) VALUES ('PH1')")
        TestDb.Exec("INSERT INTO pharmacy (ou_code) VALUES ('PH1')")
        TestDb.Exec("INSERT INTO multihospital (mh_code) VALUES ('01')")
        TestDb.Exec("INSERT INTO hospital (ho_code) VALUES ('01')")
        TestDb.Exec("INSERT INTO phcounter (pc_cntrcode, pcc_mhcode) VALUES ('C1', '01')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_mhcode) VALUES ('PH1', '01')")

        Assert.True(New PharmacyBLL().SavePharmacyParameter(New PharmacyParamDto With {.Ou_Code = "PH1", .Mh_Code = "01", .Phc_Footer = "Get well soon from St. Mary's"},
            New MultiHospitalDto With {.MH_Code = "01", .tinNumber = "32AAB'C"}, New HospitalDto With {.Hoc_Erxurl = "https://erx.example/st-mary's"},
            New PharmDto With {.phc_add4 = "O'Brien Road"}, New OutletDto With {.Oun_Strereqdays = 3}, New PhCounterDto With {.Pc_Cntrcode = "C1"}))

        ' One concatenated read covers the footer, pharmacy address, GSTIN, eRx URL and the
        ' store-request days of 3, from five tables.
        Assert.Equal("Get well soon from St. Mary's O'Brien Road 32AAB'C https://erx.example/st-mary's 3",
                     TestDb.Rows("SELECT p.phc_footer || ' ' || h.phc_add4 || ' ' || m.mhc_gstin || ' ' || o.hoc_erxurl || ' ' || u.oun_strereqdays FROM phaparam p, pharmacy h, multihospital m, hospital o, outlet u").Rows(0)(0))
        ' The save logs the outlet and counter it changed as its after-image.
        Assert.Equal("Outlet PH1 Counter C1", TestDb.Rows("SELECT apc_after FROM applog").Rows(0)(0))
    End Sub

End Class
