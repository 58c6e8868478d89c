' Tests editing an admission's lab bill from the discharge screen, and the admission header query.
' PutBill seeds lab bill B1 of 1500 with one CBC line, plus the outlet, counter, user and
' description rows the displays join to. Edited builds the single master DTO for a new net amount.
' Its discount is 1500 minus the net, the same discount sits on the one detail line with a fixed
' percentage of 20, and APC_BEFORE is 1500 so a change can be logged against it.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' billEditBLL.SaveBillEditLabBill: from the discharge screen an admission's lab bill is edited
''' (BILLMAST totals marked 'From Dischage Bill', the first BILLDETL line) and, as its net amount
''' changed, logged in APPLOG with the amounts before and after; GetBillEditLabTopData and
''' GetBillEditLabDetlData show the edited bill. A bill saved at its old net amount is not logged.
''' </summary>
Public Class billEditBLLTests

    Private Sub PutBill()
        TestDb.Empty("billmast", "billdetl", "billcounter", "outlet", "users", "prodescription", "applog")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('LAB', 'LABORATORY')")
        TestDb.Exec("INSERT INTO billcounter (ou_code, bcc_desc) VALUES ('LAB', 'LAB COUNTER')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('CBC', 'COMPLETE BLOOD COUNT')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, ip_no, pt_no, bmc_cacr, ou_code, us_code, bmd_date, bmn_groamt, bmn_netamt, bmn_disamt) " &
                    "VALUES ('B1', 'LB0001', 'IP1', 'P1', 'I', 'LAB', 'ADMN', $1, 1500, 1500, 0)", Date.Today.AddHours(9))
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, pdn_qty, pdn_rate, bmn_disper, bmn_disamt, bmn_netamt) VALUES ('B1', '001', 'CBC', 1, 1500, 0, 0, 1500)")
    End Sub

    Private Function Edited(ByVal net As String) As BillEditDto
        ' For net 1200, BMN_DISAMT = 1500 - 1200 = 300, and the payable and collected amounts are
        ' 1200. For net 1500 the discount is 0.
        Return New BillEditDto With {.BMC_SLNO = "B1", .BMN_GROAMT = "1500", .BMN_NETAMT = net, .BMN_DISAMT = CStr(1500 - CDec(net)), .RPN_PTPAYABLE = net,
            .RPN_TOTCOPAYMENT = "0", .BMN_CREDIT = "0", .BMN_COLLECTED = net, .Pt_no = "P1", .UserCode = "ADMN", .MH_CODE = "01", .APC_BEFORE = "1500",
            .billEditDtoList = New List(Of BillEditDto) From {New BillEditDto With {.BMC_SLNO = "B1", .BMN_DISPER = "20", .BMN_DISAMT = CStr(1500 - CDec(net)), .BMN_NETAMT = net, .RPN_COPAYMENT = "0", .MH_CODE = "01"}}}
    End Function

    <Fact>
    Public Sub EditedLabBillIsWrittenLoggedAndShown()
        TestDb.StartPage()
        PutBill()

        ' An empty ApplogDto is passed. The log row is still expected with document B1 and the
        ' amounts before and after, taken from the bill DTO.
        Dim saved = New billEditBLL().SaveBillEditLabBill(New ApplogDto, New List(Of BillEditDto) From {Edited("1200")})
        Dim bills As DataTable = New billEditBLL().GetBillEditLabTopData("IP1", " ")
        Dim lines As DataTable = New billEditBLL().GetBillEditLabDetlData("B1")

        Assert.True(saved)
        ' 1200 net and 300 discount show the master totals were rewritten. The user name comes
        ' through the join to users.
        Assert.Equal(1200D, CDec(bills.Rows.Cast(Of DataRow).Single()("BMN_NETAMT")))
        Assert.Equal(300D, CDec(bills.Rows(0)("BMN_DISAMT")))
        Assert.Equal("From Dischage Bill", bills.Rows(0)("bmc_recedited"))
        Assert.Equal("ADMIN", bills.Rows(0)("UserName"))
        Assert.Equal(1200D, CDec(lines.Rows.Cast(Of DataRow).Single()("BMN_NETAMT")))
        Assert.Equal(20D, CDec(lines.Rows(0)("BMN_DISPER")))
        Assert.Equal("COMPLETE BLOOD COUNT", lines.Rows(0)("pdc_desc"))
        Dim log = TestDb.Rows("SELECT apc_docno, apc_before, apc_after, apc_mhcode FROM applog").Rows.Cast(Of DataRow).Single()
        Assert.Equal("B1", log("apc_docno"))
        ' Only the endings are compared. The before text ends with is1500, without a space, and
        ' the after text ends with is 1200.
        Assert.EndsWith("is1500", CStr(log("apc_before")))
        Assert.EndsWith("is 1200", CStr(log("apc_after")))
    End Sub

    <Fact>
    Public Sub BillSavedAtItsOldNetAmountIsNotLogged()
        TestDb.StartPage()
        PutBill()

        ' Net 1500 equals APC_BEFORE, so no log row is written, yet the bill is still marked as
        ' edited from the discharge bill.
        Assert.True(New billEditBLL().SaveBillEditLabBill(New ApplogDto, New List(Of BillEditDto) From {Edited("1500")}))

        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM applog").Rows(0)(0))
        Assert.Equal("From Dischage Bill", TestDb.Rows("SELECT bmc_recedited FROM billmast").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub AdmissionWithoutDoctorStillGivesItsHeader()
        TestDb.StartPage()
        ' The doctor, customer, package and insurance tables are emptied. The header must still
        ' come back from the admission, salutation, bed and room rows alone.
        TestDb.Empty("ipadmiss", "salutation", "doctor", "bed", "roomcategory", "customer", "packagemaster", "patinsurance", "policymaster")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no) VALUES ('B01', '101-A')")
        TestDb.Exec("INSERT INTO roomcategory (rc_code, rcc_desc) VALUES ('GEN', 'GENERAL WARD')")
        ' The admission has no doctor code. Bed B01 is expected to show its number, 101-A.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, sa_code, ptc_ptname, bd_code, rc_code, ipd_date) VALUES ('IP1', 'P1', 'MR', 'JOHN MATHEW', 'B01', 'GEN', $1)", Date.Today)

        Dim header As DataTable = New billEditBLL().GetBillEditPatientData("IP1")

        Assert.Equal("JOHN MATHEW", header.Rows.Cast(Of DataRow).Single()("ptc_ptname"))
        Assert.Equal("101-A", header.Rows(0)("BDC_NO"))
    End Sub

End Class
