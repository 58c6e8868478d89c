' Tests DoctorIncentiveBLL with seeded bills and masters. The first test writes a doctor's share
' per lab bill line and reads the lines back through GetBillDetailsForIncentiveEdit. The second
' test lists bills through GetBillsForIncentiveEdit, using a dictionary of SQL filter fragments
' keyed by bill kind. The third test runs DoctorIncentiveUpdation over a date range and checks the
' fixed commission written to a visit.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DoctorIncentiveBLL: the incentive edit of a lab bill. The doctor's share typed per bill line is
''' written to BILLDETL (keyed by bill serial, procedure and line count) and shows again in the
''' bill's line items.
''' </summary>
Public Class DoctorIncentiveBLLTests

    <Fact>
    Public Sub DoctorShareOfLabBillLineIsSavedAndShownAgain()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "salutation", "doctor", "prodescription", "prodescription_multi", "pattype")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO pattype (pt_code, ptc_desc) VALUES ('GEN', 'GENERAL')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('L01', 'SERUM CREATININE'), ('L02', 'BLOOD SUGAR')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('L01', '01'), ('L02', '01')")
        ' The master carries the patient, salutation and patient type that the line listing shows
        ' next to each procedure.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, bmd_date, bmc_ipop, pt_no, ptc_name, sa_code, bmc_ptcode, bmn_netamt) VALUES ('B100', 'LB/100', '2024-03-05', 'O', 'P001', 'JOHN MATHEW', 'MR', 'GEN', 500)")
        ' The two lines are told apart by bmc_cnt '1' and '2'. The shares below are keyed on that
        ' count together with bill serial and procedure.
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, mh_code, bmc_do_code, pdn_qty, pdn_rate, bmn_netamt) VALUES " &
                    "('B100', '1', 'L01', '01', 'D001', 1, 300, 300), ('B100', '2', 'L02', '01', 'D001', 1, 200, 200)")

        Dim saved = New DoctorIncentiveBLL().UpdateDoctorShareAmount(New List(Of DoctorShareDto) From {
            New DoctorShareDto With {.Type = "L", .Billslno = "B100", .Pdcode = "L01", .Bmccnt = "1", .Shareamt = 45.5},
            New DoctorShareDto With {.Type = "L", .Billslno = "B100", .Pdcode = "L02", .Bmccnt = "2", .Shareamt = 20}})
        Dim lines As DataTable = New DoctorIncentiveBLL().GetBillDetailsForIncentiveEdit("B100", "L")

        Assert.True(saved)
        Assert.Equal(2, lines.Rows.Count)
        Assert.Equal("SERUM CREATININE", lines.Rows(0)("PROCEDURE"))
        Assert.Equal(45.5D, lines.Rows(0)("BMN_DOCSHAMT"))
        Assert.Equal(20D, lines.Rows(1)("BMN_DOCSHAMT"))
        ' The bill date 2024-03-05 is returned as text in the form dd/MM/yyyy.
        Assert.Equal("05/03/2024", lines.Rows(0)("BMD_DATE"))
        Assert.Equal("ANIL KUMAR", lines.Rows(0)("DOC_NAME"))
        ' A direct read confirms that the value was stored in billdetl itself.
        Assert.Equal(45.5D, TestDb.Rows("SELECT bmn_docshamt FROM billdetl WHERE bmc_cnt = '1'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub AllBillsListKeepsTheLabFilterToTheLabBills()
        TestDb.StartPage()
        TestDb.Empty("billmast", "doctor", "users", "patient", "salutation", "scanresult", "receiptmast", "refundbillmast", "refundreceiptmast", "patservice", "ipadmiss")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO patient (pt_no, sa_code) VALUES ('P001', 'MR')")
        ' Both bills share the same date, doctor and user. Only the bill-number filter can tell
        ' them apart.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, bmd_date, bmc_ipop, bmc_cacr, pt_no, ptc_name, do_code, us_code, mh_code, bmn_netamt) VALUES " &
                    "('B100', 'LB/100', '2024-03-05', 'O', 'C', 'P001', 'JOHN MATHEW', 'D001', 'ADMN', '01', 500), ('B101', 'LB/101', '2024-03-05', 'O', 'C', 'P001', 'JOHN MATHEW', 'D001', 'ADMN', '01', 200)")
        ' Each kind gets a SQL fragment that is spliced into the query. The "L" fragment opens and
        ' closes with AND, so it sits between other conditions, and every other kind is left
        ' empty.
        Dim filters As New Dictionary(Of String, String) From {
            {"L", " And Billmast.Bm_No = 'LB/100' AND"}, {"R", ""}, {"O", ""}, {"LR", ""}, {"OR", ""}, {"S", ""}}

        ' Mode "A" asks for all bills. The lab filter must still cut the result down to LB/100.
        Dim bills As DataTable = New DoctorIncentiveBLL().GetBillsForIncentiveEdit(filters, "A")

        Assert.Equal(1, bills.Rows.Count)
        Assert.Equal("LB/100", bills.Rows(0)("BILLNO"))
    End Sub

    <Fact>
    Public Sub FixedVisitCommissionIsWrittenForPackageInpatientVisits()
        TestDb.StartPage()
        TestDb.Empty("misdoccom_mast", "misdocsurcom_mast", "patvisit", "visitype", "disbillmast")
        ' Both commission percentages are 0, and a fixed amount of 150 is set for procedure V01 at
        ' hospital 01.
        TestDb.Exec("INSERT INTO misdoccom_mast (doc_code, pd_code, commission, ipcommission, commission_amt, mh_code, doc_inc_nreq) VALUES ('D001', 'V01', '0', '0', '150', '01', 'N')")
        ' Visit type V maps to procedure V01, which links the visit to the commission row.
        TestDb.Exec("INSERT INTO visitype (vs_code, pd_code) VALUES ('V', 'V01')")
        ' The discharge bill has admit type 'P', the package inpatient case named by the test.
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno, dmc_admittype, do_code, mh_code) VALUES ('DM1', 'P', 'D001', '01')")
        TestDb.Exec("INSERT INTO patvisit (do_code, vs_code, ivc_mhcode, vsd_date, dmc_slno) VALUES ('D001', 'V', '01', '2024-03-05', 'DM1')")

        ' The doctor code carries its own quotes, as the BLL expects it. The March range covers
        ' the visit of 5 March.
        Dim saved = New DoctorIncentiveBLL().DoctorIncentiveUpdation(New List(Of DoctorShareDto) From {New DoctorShareDto With {.Docode = "'D001'"}},
                                                                    New Date(2024, 3, 1), New Date(2024, 3, 31), "N")

        Assert.True(saved)
        ' The fixed 150 is written to the visit as the doctor's share.
        Assert.Equal(150D, TestDb.Rows("SELECT vsn_docshamt FROM patvisit").Rows(0)(0))
    End Sub

End Class
