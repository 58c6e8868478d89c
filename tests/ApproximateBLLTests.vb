' Checks ApproximateBLL's readers and writers for an inpatient's approximate bill against data
' seeded per test. PutAdmissions links admission, bed, ward, doctor, customers, insurance, policy
' and TPA so that the bill head can be checked. The room tests seed rmall allotments, rate tables
' and rent lines and check the day counts, rent lines and amounts derived from them. Pharmacy,
' surgery and item-wise tests each seed their own bills. Several results come back as formatted
' strings, such as "4" or "5400.00", so those tests assert on text.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' ApproximateBLL.GetPatientwiseApproximateBillingDetails: the head of an inpatient's approximate
''' bill: the admission with bed, ward, doctor, the billing customer (the TPA's when the policy has
''' one, else the admission's own) and the advances paid less refunds, leaving out cancelled ones.
''' GetProcedureRoomrent writes the daily room-rent lines that GetRoomRentAmount reads.
''' GetPatientRommRentAmount: the rent of a bed allotment, its days times its day's rent lines.
''' </summary>
Public Class ApproximateBLLTests

    ''' <summary>
    ''' IP1 is insured through INS1, IP2 has no insurance, and IP3 has status 'D'. All three are
    ''' billed to C1 on the admission.
    ''' </summary>
    Private Sub PutAdmissions()
        TestDb.Empty("hospital", "ipadmiss", "salutation", "bed", "nurstation", "doctor", "customer", "ipadvance",
                     "patinsurance", "policymaster", "insurancemaster", "schememast", "tpamaster")
        TestDb.Exec("INSERT INTO hospital (hoc_name, hoc_centralhospital) VALUES ('GENERAL HOSPITAL', 'N')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('N1', 'WARD A')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'N1'), ('B2', '102', 'N1')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO customer (cu_code, cuc_name) VALUES ('C1', 'CASH PATIENTS'), ('C2', 'STAR INSURANCE'), ('C3', 'MEDI ASSIST TPA')")
        TestDb.Exec("INSERT INTO insurancemaster (in_code, cu_code) VALUES ('I1', 'C2')")
        TestDb.Exec("INSERT INTO tpamaster (tp_code, cu_code) VALUES ('T1', 'C3')")
        TestDb.Exec("INSERT INTO schememast (sc_code, scc_desc) VALUES ('S1', 'GENERAL')")
        TestDb.Exec("INSERT INTO policymaster (in_code, po_code, sc_code, mh_code) VALUES ('I1', 'P1', 'S1', '01')")
        ' The patient insurance row names both insurer I1, whose customer is C2, and TPA T1, whose
        ' customer is C3, so the test can tell which customer wins.
        TestDb.Exec("INSERT INTO patinsurance (ins_slno, in_code, po_code, tp_code, pt_no, ptc_mhcode) VALUES ('INS1', 'I1', 'P1', 'T1', '4567', '01')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, sa_code, bd_code, do_code, cu_code, ins_slno, ipc_mhcode, ipd_date, ipc_status) VALUES " &
                    "('IP1', '4567', 'JOHN MATHEW', 'MR', 'B1', 'D001', 'C1', 'INS1', '01', '2024-05-02 10:00', NULL), " &
                    "('IP2', '4568', 'RAVI VARMA', 'MR', 'B2', 'D001', 'C1', NULL, '01', '2024-05-03 09:00', NULL), " &
                    "('IP3', '4569', 'SUNIL DAS', 'MR', 'B2', 'D001', 'C1', NULL, '01', '2024-04-01 09:00', 'D')")
        ' IP1 has advances A1 of 5000, A2 of 3000 with 1000 refunded, and A3 of 9000, which is
        ' cancelled ('Y'). IP2 has 700.
        TestDb.Exec("INSERT INTO ipadvance (ip_no, ar_no, arn_amount, arn_refund, arc_cancel, dmc_slno) VALUES " &
                    "('IP1', 'A1', 5000, 0, NULL, NULL), ('IP1', 'A2', 3000, 1000, NULL, '0'), ('IP1', 'A3', 9000, 0, 'Y', NULL), ('IP2', 'A4', 700, 0, NULL, NULL)")
    End Sub

    <Fact>
    Public Sub BillHeadCarriesTheTpaAsCustomerAndTheNetAdvance()
        TestDb.StartPage()
        PutAdmissions()

        Dim head As DataTable = New ApproximateBLL().GetPatientwiseApproximateBillingDetails("IP1", Date.Today, "01")

        Assert.Equal(1, head.Rows.Count)
        ' pt_no '4567' comes back zero-padded to ten characters.
        Assert.Equal("0000004567", head.Rows(0)("pt_no"))
        Assert.Equal("JOHN MATHEW", head.Rows(0)("PTC_PTNAME"))
        Assert.Equal("101", head.Rows(0)("BDC_NO"))
        Assert.Equal("WARD A", head.Rows(0)("Nurstation"))
        ' C3 is the TPA's customer, chosen over insurer I1's C2 and the admission's own C1.
        Assert.Equal("C3", head.Rows(0)("Cu_Code"))
        Assert.Equal("MEDI ASSIST TPA", head.Rows(0)("CUC_NAME"))
        Assert.Equal("Y", head.Rows(0)("insured"))
        ' 5000 + (3000 − 1000) = 7000. A3's 9000 is dropped as cancelled, and A2 still counts
        ' although its dmc_slno is set.
        Assert.Equal(7000D, CDec(head.Rows(0)("AdvanceAmount")))
        ' The admission timestamp 2024-05-02 10:00 comes back as date-only text.
        Assert.Equal("02/05/2024", head.Rows(0)("Ipd_Date"))
    End Sub

    <Fact>
    Public Sub UninsuredPatientIsBilledToItsOwnCustomerAndDischargedOnesAreLeftOut()
        TestDb.StartPage()
        PutAdmissions()

        Dim uninsured As DataTable = New ApproximateBLL().GetPatientwiseApproximateBillingDetails("IP2", Date.Today, "01")
        Dim discharged As DataTable = New ApproximateBLL().GetPatientwiseApproximateBillingDetails("IP3", Date.Today, "01")

        Assert.Equal("CASH PATIENTS", uninsured.Rows(0)("CUC_NAME"))
        Assert.Equal("N", uninsured.Rows(0)("insured"))
        Assert.Equal(700D, CDec(uninsured.Rows(0)("AdvanceAmount")))
        ' IP3's status 'D' leaves it out entirely, not even a head row.
        Assert.Equal(0, discharged.Rows.Count)
    End Sub

    <Fact>
    Public Sub RoomDaysCountTheStayWithinTheDatesAsked()
        TestDb.StartPage()
        TestDb.Empty("rmall")
        ' R1 runs from 1 March 14:00 to 5 March 09:00. R2 starts at R1's release and has no
        ' release date.
        TestDb.Exec("INSERT INTO rmall (rm_slno, ip_no, rmc_occupby, rmc_mhcode, rmd_occupdate, rmd_relesedate) VALUES ('R1', 'IP1', 'P', '01', $1, $2), ('R2', 'IP1', 'P', '01', $2, NULL)",
                    New Date(2024, 3, 1, 14, 0, 0), New Date(2024, 3, 5, 9, 0, 0))
        Dim bll As New ApproximateBLL()

        ' Four days, counted from 1 to 5 March by date, although the stay is under four full days.
        Assert.Equal("4", bll.GetPatientRommRentDays("R1", "P", "IP1", "01"))
        ' A start date of 3 March leaves 3 to 5 March, which is 2 days.
        Assert.Equal("2", bll.GetPatientRommRentDays("R1", "P", "IP1", "01", New Date(2024, 3, 3)))
        ' A range that starts and ends on the same day still counts as 1 day.
        Assert.Equal("1", bll.GetPatientRommRentDays("R1", "P", "IP1", "01", New Date(2024, 3, 2), New Date(2024, 3, 2)))
        ' R2 is unreleased, so the given end date bounds it: 5 to 11 March is 6 days.
        Assert.Equal("6", bll.GetPatientRommRentDays("R2", "P", "IP1", "01", Nothing, New Date(2024, 3, 11)))
        ' An end date three days ahead still gives only the days from 5 March to today, so an open
        ' stay is not counted past today.
        Assert.Equal(CStr((Today - New Date(2024, 3, 5)).Days), bll.GetPatientRommRentDays("R2", "P", "IP1", "01", Nothing, Today.AddDays(3)))
        ' No allotment R1 exists with occupied-by 'B', so the count is "0".
        Assert.Equal("0", bll.GetPatientRommRentDays("R1", "B", "IP1", "01"))
    End Sub

    <Fact>
    Public Sub DailyRoomRentIsWrittenAtTheSchemesRateAndBilledRentKept()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "rmall", "rmrentdetl", "roomdetl", "schemermdetl")
        ' The admission carries scheme S1 and rate class RC1.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, sc_code, rc_code) VALUES ('IP1', '4567', 'S1', 'RC1')")
        ' Allotment 1 (RT1, class RC1) is released. Allotment 2 (RT2) is still open and has no
        ' rate class of its own.
        TestDb.Exec("INSERT INTO rmall (ip_no, rm_slno, bd_code, rmc_rtcode, rmc_rccode, rmc_occupby, rmc_mhcode, rmd_occupdate, rmd_relesedate) VALUES " &
                    "('IP1', '1', 'B1', 'RT1', 'RC1', 'P', '01', '2024-05-01 10:00', '2024-05-03 10:00'), ('IP1', '2', 'B2', 'RT2', NULL, 'P', '01', '2024-05-03 10:00', NULL)")
        ' The room rates are RT1 RM 1500, RT2 RM 2500, and RT2 NC 300 with a 5% discount.
        TestDb.Exec("INSERT INTO roomdetl (rt_code, rc_code, pc_code, rdn_amount, rdn_disper) VALUES ('RT1', 'RC1', 'RM', 1500, 0), ('RT2', 'RC1', 'RM', 2500, 0), ('RT2', 'RC1', 'NC', 300, 5)")
        ' Scheme S1 overrides only RT2's RM charge, setting 2000 with a 10% discount.
        TestDb.Exec("INSERT INTO schemermdetl (sc_code, mh_code, rt_code, rc_code, pc_code, rdn_amount, rdn_discountper) VALUES ('S1', '01', 'RT2', 'RC1', 'RM', 2000, 10)")
        ' Allotment 1 already has an RM line of 1400 tied to dmc_slno D1.
        TestDb.Exec("INSERT INTO rmrentdetl (ip_no, rm_slno, rmc_occupby, rmc_mhcode, pc_code, rdn_amount, dmc_slno) VALUES ('IP1', '1', 'P', '01', 'RM', 1400, 'D1')")

        ' The result is the string "True", not a Boolean.
        Assert.Equal("True", New ApproximateBLL().GetProcedureRoomrent("01", "IP1", "4567"))

        Dim rent = New ApproximateBLL().GetRoomRentAmount("IP1").Rows.Cast(Of DataRow).OrderBy(Function(r) CStr(r("RM_SLNO")) & CStr(r("PC_CODE"))).ToList()
        ' The existing 1400 line is kept instead of RT1's 1500. Allotment 2 gets NC at the room
        ' rate with scheme flag N and RM at the scheme's 2000 with flag Y. Both use class RC1,
        ' which only the admission carries.
        Assert.Equal({"1 RM 1400 N", "2 NC 300 N", "2 RM 2000 Y"}, rent.Select(Function(r) r("RM_SLNO") & " " & r("PC_CODE") & " " & CDec(r("RDN_AMOUNT")).ToString("0") & " " & r("RPC_SCHEME")).ToArray())
        ' Discounts: 0 on the kept line, 5% of 300 = 15, and 10% of 2000 = 200.
        Assert.Equal({0D, 15D, 200D}, rent.Select(Function(r) CDec(r("disamt"))).ToArray())
    End Sub

    <Fact>
    Public Sub RoomRentIsTheDaysOfTheBedTimesItsDayRent()
        TestDb.StartPage()
        TestDb.Empty("rmall", "rmrentdetl")
        TestDb.Exec("INSERT INTO rmall (rm_slno, ip_no, rmc_occupby, rmc_mhcode, rmd_occupdate, rmd_relesedate) VALUES ('R1', 'IP1', 'P', '01', '2024-05-02 10:00', '2024-05-05 09:00')")
        ' R1 has day rent lines RM 1500 and NC 300 under occupied-by 'P', plus a 500 line under
        ' 'B' that must not be added in.
        TestDb.Exec("INSERT INTO rmrentdetl (rm_slno, ip_no, rmc_occupby, rmc_mhcode, pc_code, rdn_amount) VALUES ('R1', 'IP1', 'P', '01', 'RM', 1500), ('R1', 'IP1', 'P', '01', 'NC', 300), ('R1', 'IP1', 'B', '01', 'RM', 500)")

        ' 2 to 5 May counts 3 days, at 1500 + 300 = 1800 a day, giving 5400.00.
        Assert.Equal("5400.00", New ApproximateBLL().GetPatientRommRentAmount("R1", "P", "IP1", "01"))
        ' The range 3 to 4 May gives 1800.00, one day's 1800.
        Assert.Equal("1800.00", New ApproximateBLL().GetPatientRommRentAmount("R1", "P", "IP1", "01", 2, New Date(2024, 5, 3), New Date(2024, 5, 4)))
        ' No allotment has occupied-by 'B', so the result is 0.00 even though a 'B' rent line
        ' exists.
        Assert.Equal("0.00", New ApproximateBLL().GetPatientRommRentAmount("R1", "B", "IP1", "01"))
    End Sub

    <Fact>
    Public Sub PharmacyBillsOfTheStayAreListedByDateAndSummedPerBill()
        TestDb.StartPage()
        TestDb.Empty("pbillmast", "pbilldetl", "mretdetl", "doctor", "ipparam")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' B2's outcoll of 100 is what the per-bill summary subtracts.
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, bm_no, bmd_date, do_code, bmc_cancel, bmc_cacr, ip_no, bmn_netamt, bmn_outcoll) VALUES " &
                    "('B1', '11', '2024-05-02 10:00', 'D001', 'N', 'I', 'IP1', 500, 0), ('B2', '12', '2024-06-01 10:00', 'D001', 'N', 'I', 'IP1', 300, 100)")
        TestDb.Exec("INSERT INTO pbilldetl (bmc_slno, bdn_amount) VALUES ('B1', 500), ('B2', 300)")

        Dim byDate As DataTable = New ApproximateBLL().GetPharmacyDetails("IP1", "01", New Date(2024, 6, 30))
        ' The last argument is a quoted, comma-separated list of bill serials, written the way an
        ' SQL IN list is.
        Dim summary As DataTable = New ApproximateBLL().GetSummaryPharmacyBillDetails("IP1", New Date(2024, 6, 30), "'B1','B2'")

        ' Both bills fall before 30 June and come out in date order with their full amounts: 500
        ' and 300.
        Assert.Equal({"02/05/2024 500", "01/06/2024 300"}, byDate.Rows.Cast(Of DataRow).Select(Function(r) r("Bmd_Date") & " " & CDec(r("Amount")).ToString("0")).ToArray())
        ' B2's net is 300 − 100 outcoll = 200, while B1 keeps 500.
        Assert.Equal({"B1 500", "B2 200"}, summary.Rows.Cast(Of DataRow).Select(Function(r) r("bmc_slno") & " " & CDec(r("net")).ToString("0")).OrderBy(Function(x) x).ToArray())
    End Sub

    <Fact>
    Public Sub EachSurgeryCarriesItsOwnOperationAndTheatreCharges()
        TestDb.StartPage()
        TestDb.Empty("patsurgery", "surmast", "ipparam")
        TestDb.Exec("INSERT INTO surmast (sr_code, src_desc) VALUES ('S1', 'APPENDICECTOMY'), ('S2', 'HERNIA REPAIR')")
        ' Two surgeries on one admission, each with its own operation and theatre amounts, which
        ' must not be summed or swapped.
        TestDb.Exec("INSERT INTO patsurgery (sr_slno, sr_code, ip_no, srd_date, ptc_mhcode, srn_operation, srn_theater) VALUES " &
                    "('SR1', 'S1', 'IP1', '2024-05-03 10:00', '01', 8000, 2000), ('SR2', 'S2', 'IP1', '2024-05-04 10:00', '01', 6000, 1500)")

        Dim surgeries As DataTable = New ApproximateBLL().GetMainSurgeryDetails("IP1", "01", New Date(2024, 6, 30))

        Assert.Equal({"APPENDICECTOMY 8000 2000", "HERNIA REPAIR 6000 1500"},
                     surgeries.Rows.Cast(Of DataRow).Select(Function(r) r("SRC_DESC") & " " & CDec(r("operamount")).ToString("0") & " " & CDec(r("theateramount")).ToString("0")).ToArray())
    End Sub

    <Fact>
    Public Sub ItemWiseBillShowsAPharmacyReturnWithItsSchemeAndTax()
        TestDb.StartPage()
        TestDb.Empty("pbillmast", "pbilldetl", "mretdetl", "pharmacy", "meddesc", "ipparam")
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, ip_no, bmc_cacr, ou_code) VALUES ('B1', 'IP9', 'I', 'OU1')")
        ' The sale line carries scheme 'Y' and 12% tax, so seeing N and 5 below proves the return
        ' line's own values are used.
        TestDb.Exec("INSERT INTO pbilldetl (bmc_slno, it_code, itc_docno, itc_doctype, itc_slno, rpc_scheme, txn_salper) VALUES ('B1', 'IT1', 'G1', 'G', '1', 'Y', 12)")
        ' Two units returned for 120 with a 20 discount.
        TestDb.Exec("INSERT INTO mretdetl (bmc_slno, it_code, itc_docno, itc_doctype, itc_slno, mrd_date, mrc_cacr, mrn_qty, mrn_amount, mrn_disamt, rpc_scheme, txn_salper) VALUES " &
                    "('B1', 'IT1', 'G1', 'G', '1', '2024-05-03 10:00', 'I', 2, 120, 20, 'N', 5)")
        TestDb.Exec("INSERT INTO pharmacy (ou_code, phc_name) VALUES ('OU1', 'MAIN PHARMACY')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('IT1', 'PARACETAMOL 500')")

        Dim lines As DataTable = New ApproximateBLL().ItemWiseDetailPrint(New Date(2024, 6, 30), "IP9", "", "N", "I")

        Dim back = lines.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("Bfrom")) = "Refund")
        ' The net is 120 − 20 = 100, all of it payable by the patient. The description comes back
        ' as "Paracetamol 500", recased from the stored upper-case text.
        Assert.Equal({"Paracetamol 500", "N", "100", "100", "5"}, {back("Pdc_Desc"), back("Rpc_Scheme"), CDec(back("Netamount")).ToString("0"), CDec(back("Ptpay")).ToString("0"), CDec(back("Taxper")).ToString("0")})
    End Sub

End Class
