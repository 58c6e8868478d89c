' Runs DiagnoLinkBLL against the test database for out-patient service bills, pharmacy bills and
' in-patient discharge bills. Each test seeds a bill with its lines and item master rows and may
' save remarks on one line. It then reads the bill's lines and checks descriptions, codes, remarks
' and claim amounts. The type string passed to both calls, "BIL" or "PBL", is the only argument
' that differs between the service and pharmacy cases.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DiagnoLinkBLL.SaveOPRemarks: the claim reviewer's remarks, modifier and approval code go on a
''' service line of an insured out-patient bill (BILLDETL); GetRemarksEntry lists the bill's lines
''' with them and the amount claimed from the insurer.
''' </summary>
Public Class DiagnoLinkBLLTests

    <Fact>
    Public Sub RemarksOnABillLineAreSavedAndListedWithTheClaim()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "prodescription", "testresult", "scanresult", "doctor", "refundbilldetl", "refundbillmast")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, cpt_code, pdc_alias) VALUES ('P01', 'COMPLETE BLOOD COUNT', '85025', 'CBC')")
        ' The claim figures checked below come from the single line of this bill.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, bmd_date, bmc_cacr, sc_code) VALUES ('B001', '15', $1, 'R', 'SC1')", New Date(2024, 3, 5))
        ' Line A1 has net amount 400, scheme Y and a co-payment of 40.
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, bm_no, bmd_date, pd_code, bdc_activityid, bmn_netamt, rpc_scheme, rpn_copayment) " &
                    "VALUES ('B001', '1', '15', $1, 'P01', 'A1', 400, 'Y', 40)", New Date(2024, 3, 5))

        ' The line is picked by activity A1, and the remarks FASTING SAMPLE, modifier 25 and
        ' approval code APR-778 go onto it.
        Assert.True(New DiagnoLinkBLL().SaveOPRemarks("BIL", "B001", "FASTING SAMPLE", "25", "A1", "B001", "APR-778", "", "P01"))
        Dim lines As DataTable = New DiagnoLinkBLL().GetRemarksEntry("B001", "BIL", "N")

        Assert.Equal(1, lines.Rows.Count)
        Assert.Equal("COMPLETE BLOOD COUNT", lines.Rows(0)("Itemdesc"))
        Assert.Equal("FASTING SAMPLE", lines.Rows(0)("Remarks"))
        Assert.Equal("25", lines.Rows(0)("Modifier"))
        Assert.Equal("APR-778", lines.Rows(0)("ApprovalCode"))
        ' The claim is the net amount less the co-payment: 400 − 40 = 360.
        Assert.Equal(360D, lines.Rows(0)("Claim"))
        ' The co-payment of 40 is shown as the top-up.
        Assert.Equal(40D, lines.Rows(0)("ClaimTopup"))
    End Sub

    <Fact>
    Public Sub AnApprovalCodeGoesOnThePharmacyLineItIsSavedFor()
        TestDb.StartPage()
        TestDb.Empty("pbillmast", "pbilldetl", "meddesc", "mretdetl")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, itc_drgcode) VALUES ('M01', 'PARACETAMOL 500MG', 'D-01'), ('M02', 'AMOXICILLIN 250MG', 'D-02')")
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, bm_no, bmc_cacr) VALUES ('PB01', '21', 'R')")
        TestDb.Exec("INSERT INTO pbilldetl (bmc_slno, bm_no, bmd_date, it_code, bdc_activityid, bdn_qty, bdn_amount) " &
                    "VALUES ('PB01', '21', $1, 'M01', 'A1', 10, 50), ('PB01', '21', $1, 'M02', 'A2', 15, 90)", New Date(2024, 3, 5))

        ' Called without the two trailing arguments used in the service-bill test.
        Assert.True(New DiagnoLinkBLL().SaveOPRemarks("PBL", "PB01", "AS PRESCRIBED", "", "A1", "PB01", "APR-901"))
        Dim lines As DataTable = New DiagnoLinkBLL().GetRemarksEntry("PB01", "PBL", "N")

        ' Lines are picked by ActivityID. Only A1, the activity the remarks were saved for, gets
        ' APR-901.
        Assert.Equal("APR-901", lines.Select("ActivityID = 'A1'")(0)("ApprovalCode"))
        ' Line A2 keeps a null approval code.
        Assert.Equal(DBNull.Value, lines.Select("ActivityID = 'A2'")(0)("ApprovalCode"))
    End Sub

    <Fact>
    Public Sub DischargeBillLinesOfAnAdmissionWithoutEncounterTypeAreListedWithTheirCodes()
        TestDb.StartPage()
        ' encountertype is emptied and not seeded, so the admission has no encounter type.
        TestDb.Empty("disbillmast", "disbilldetl", "ipadmiss", "patservice", "prodescription", "encountertype", "disrmrentdetl", "procategory")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no) VALUES ('IP01', 'P001')")
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno, ip_no, dmd_date, dmc_cacr) VALUES ('DB01', 'IP01', $1, 'R')", New Date(2024, 3, 5))
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, cpt_code, pdc_alias) VALUES ('P01', 'COMPLETE BLOOD COUNT', '85025', 'CBC')")
        ' The service line has quantity 2 at rate 150 and activity A1 on discharge bill DB01.
        TestDb.Exec("INSERT INTO patservice (sv_slno, dmc_slno, svd_date, pd_code, svn_qty, svn_rate, svc_activityid) VALUES ('SV01', 'DB01', $1, 'P01', 2, 150, 'A1')", New Date(2024, 3, 4))
        ' ROOM RENT carries e-claim code 17-01.
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc, pcc_alias, pcc_eclaimcode) VALUES ('RM', 'ROOM RENT', 'RR', '17-01')")
        TestDb.Exec("INSERT INTO disrmrentdetl (rm_slno, dmc_slno, pc_code, rdc_activityid) VALUES ('RM01', 'DB01', 'RM', 'A2')")
        TestDb.Exec("INSERT INTO disbilldetl (dmc_slno, pc_code) VALUES ('DB01', 'RM')")

        ' Takes only the discharge bill serial.
        Dim lines As DataTable = New DiagnoLinkBLL().GetIPRemarksEntry("DB01")

        Dim service As DataRow = lines.Select("Type = 'SVR'")(0)
        ' The service line's Cptcode is the procedure's CPT code.
        Assert.Equal("85025", service("Cptcode"))
        ' Claim = quantity × rate = 2 × 150 = 300.
        Assert.Equal(300D, service("Claim"))
        Dim room As DataRow = lines.Select("Type = 'RMR'")(0)
        ' For the room-rent line, Cptcode comes from the category's e-claim code and the
        ' description from the category.
        Assert.Equal("17-01", room("Cptcode"))
        Assert.Equal("ROOM RENT", room("Itemdesc"))
    End Sub

End Class
