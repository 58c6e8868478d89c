' Runs ward service charging against a scratch database. Each test calls TestDb.StartPage, empties
' the tables it touches and seeds only the rows the call under test reads. It then calls a fresh
' ServiceEntryBLL and checks both the value returned and the rows written. Service builds one line
' for admission IP100 at outlet W1, hospital 01, room category GEN, and each test overrides only
' the fields its case turns on. Results come back as text ("True", "Y"/"N", prices or a message),
' so the assertions compare strings.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' ServiceEntryBLL.InsertMultiServiceEntry charges services to an admitted patient at a ward
''' (PATSERVICE, one line per service under the next serial, all under one service number, the
''' discount worked out from its percentage and the procedure's own hospital rate kept beside the
''' entered one); ListAllServiceEntry lists the admission's services at that outlet.
''' GetPackageItemAvail tells whether the admission's package still covers an item (GET_PACKAGEITEM).
''' getProcServiceRate prices a service for a room category; CreditLimit checks the insured amount
''' against the admission's credit limit.
''' InsertEquipServiceEntry adds only the scheme services of a batch to the admission's credit given;
''' GetEquipProListByProDesc lists a scheme's equipment once each, insured where the scheme covers it.
''' </summary>
Public Class ServiceEntryBLLTests

    ''' <summary>
    ''' Every field not passed in is fixed, so all lines of a batch share one admission, outlet,
    ''' doctor, user and hospital. ServiceSlno starts as "NIL" and ServiceNo as empty; the first
    ''' test reads both from these same objects after the insert, so the insert writes them back
    ''' onto the passed DTOs.
    ''' </summary>
    Private Function Service(ByVal pdCode As String, ByVal qty As Double, ByVal rate As Double, ByVal discPer As Double) As ServiceEntryDto
        ' RPC_Scheme and Service_Equip default to "N"; the equipment tests set them to "Y" to
        ' reach the scheme and equipment paths.
        Return New ServiceEntryDto With {.ProcedureCode = pdCode, .DoctorCode = "D001", .ServiceQty = qty, .ServiceRate = rate, .ServiceDiscPersnt = discPer,
                                         .ServiceCancel = "I", .ServiceSlno = "NIL", .IP_No = "IP100", .OU_Code = "W1", .RC_Code = "GEN", .BD_Code = "B12",
                                         .US_Code = "ADMN", .MultiHospitalCode = "01", .RPC_Scheme = "N", .DA_Code = "", .DC_Code = "", .INS_Slno = "", .svc_pkcode = "",
                                         .ServiceNo = "", .Service_Equip = "N"}
    End Function

    <Fact>
    Public Sub ServicesAreChargedUnderOneNumberAndListed()
        TestDb.StartPage()
        ' Emptying every table the insert and listing use keeps rows from earlier tests out, so
        ' the serials asserted below start from counter 000001.
        TestDb.Empty("patservice", "disbillmast", "ipcreditlimit", "ipadmiss", "prodescription", "prodescription_multi", "doctor", "outlet", "salutation", "users", "schemedetl",
                     "hospital", "clinicalparam", "opparam", "opparam_multi")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, sa_code) VALUES ('IP100', 'P0001', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('N10', 'NEBULISATION'), ('N11', 'CATHETERISATION')")
        ' N11 has a NULL hospital rate, so its saved line keeps the entered 450. N10 has 120,
        ' which is kept beside the entered 100 (see the last asserts).
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code, pdn_rate) VALUES ('N10', '01', 120), ('N11', '01', NULL)")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sa_code) VALUES ('D001', 'ANIL KUMAR', 'PR')")
        ' The PR alias is what turns the doctor's name into "Prof. ANIL KUMAR" in the listing.
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('PR', 'Prof.')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('W1', 'WARD 1')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        ' N10 is 3 at 100 less 10%, giving gross 300, discount 30 and net 270. N11 is 1 at 450
        ' with no discount.
        Dim services As New List(Of ServiceEntryDto) From {Service("N10", 3, 100, 10), Service("N11", 1, 450, 0)}

        Dim result = New ServiceEntryBLL().InsertMultiServiceEntry(services)
        ' The filter names only the admission and the outlet, with ServiceNo empty, and both
        ' inserted lines are expected back.
        Dim listed As DataTable = New ServiceEntryBLL().ListAllServiceEntry(New ServiceEntryDto With {.IP_No = "IP100", .OU_Code = "W1", .ServiceNo = "", .Service_Equip = "N"}, sHideCancel:="Y")

        ' Expected serials join the hospital code "01", the two-digit current year and a six-digit
        ' counter, taken one per line in list order.
        Dim year = Date.Today.ToString("yy")
        Assert.Equal("True", result)
        Assert.Equal("01" & year & "000001", services(0).ServiceSlno)
        Assert.Equal("01" & year & "000002", services(1).ServiceSlno)
        ' Both lines share one service number; only its ending "01000001" is checked.
        Assert.Equal(services(0).ServiceNo, services(1).ServiceNo)
        Assert.EndsWith("01000001", services(0).ServiceNo)
        Assert.Equal(2, listed.Rows.Count)
        Dim nebulisation = listed.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("ProcCode")) = "N10")
        Assert.Equal("NEBULISATION", nebulisation("ProDesc"))
        Assert.Equal("Prof. ANIL KUMAR", nebulisation("DocName"))
        Assert.Equal("WARD 1", nebulisation("OutletName"))
        ' The discount is 10% of 3 × 100 = 30, so ServAmt is 300 − 30 = 270.
        Assert.Equal(30D, CDec(nebulisation("SVN_DISAMT")))
        Assert.Equal(270D, CDec(nebulisation("ServAmt")))
        Assert.Equal("JOHN MATHEW", nebulisation("patientName"))
        ' Ordering by pd_code puts N10 first. N10 keeps its own rate 120 marked "IP Rate". N11,
        ' whose hospital rate is NULL, falls back to the entered 450 marked "Entered Rate".
        Dim rates = TestDb.Rows("SELECT pd_code, svn_hospitalrate, svc_rateinfo FROM patservice ORDER BY pd_code").Rows
        Assert.Equal({"120", "IP Rate"}, {CDec(rates(0)(1)).ToString(), CStr(rates(0)(2))})
        Assert.Equal({"450", "Entered Rate"}, {CDec(rates(1)(1)).ToString(), CStr(rates(1)(2))})
    End Sub

    <Fact>
    Public Sub PackageItemIsAvailableUpToItsQuantity()
        TestDb.StartPage()
        TestDb.Empty("packagedetail_service", "patservice")
        ' Package PK1 covers 2 XRAY.
        TestDb.Exec("INSERT INTO packagedetail_service (pk_code, pd_code, pkn_qty) VALUES ('PK1', 'XRAY', 2)")
        ' S1 uses 1 XRAY. S2 is cancelled ('Y') and is not counted: otherwise the first request
        ' below, of 1, would already exceed the 2.
        TestDb.Exec("INSERT INTO patservice (sv_slno, ip_no, pd_code, svc_pkcode, svn_qty, svc_cancel) VALUES ('S1', 'IP1', 'XRAY', 'PK1', 1, NULL), ('S2', 'IP1', 'XRAY', 'PK1', 1, 'Y')")
        Dim services As New ServiceEntryBLL

        ' 1 used + 1 asked = 2, which is within the 2 covered, so "Y".
        Assert.Equal("Y", services.GetPackageItemAvail("I", "PK1", "IP1", "XRAY", "1", "0"))
        ' 1 used + 2 asked = 3, which exceeds 2, so "N".
        Assert.Equal("N", services.GetPackageItemAvail("I", "PK1", "IP1", "XRAY", "2", "0"))
        ' With the last argument "1", the same request of 2 is accepted, so that argument lowers
        ' the quantity counted against the package.
        Assert.Equal("Y", services.GetPackageItemAvail("I", "PK1", "IP1", "XRAY", "2", "1"))
        ' ECG has no packagedetail_service row under PK1, so it is not covered.
        Assert.Equal("N", services.GetPackageItemAvail("I", "PK1", "IP1", "ECG", "1", "0"))
    End Sub

    <Fact>
    Public Sub ServiceIsPricedByRoomCategoryAndCheckedAgainstTheCreditLimit()
        TestDb.StartPage()
        TestDb.Empty("prodescription", "prodescription_multi", "prdescdetl", "ipcreditlimit")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('N10', 'NEBULISATION')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code, pdn_rate) VALUES ('N10', '01', 120)")
        ' Only the PVT room category has its own amount; GEN has no row here.
        TestDb.Exec("INSERT INTO prdescdetl (pd_code, rc_code, pdc_mhcode, pdn_amount) VALUES ('N10', 'PVT', '01', 180)")
        ' A limit of 1000 with 900 already given leaves 100 available, which the message below
        ' quotes.
        TestDb.Exec("INSERT INTO ipcreditlimit (ip_no, credit_limit, credit_given) VALUES ('IP100', 1000, 900)")
        Dim bll As New ServiceEntryBLL

        ' PVT takes its prdescdetl amount 180. GEN falls back to the prodescription_multi rate
        ' 120. The unknown N12 gives "0".
        Assert.Equal({"180", "120", "0"}, {bll.getProcServiceRate("N10", "PVT", "01"), bll.getProcServiceRate("N10", "GEN", "01"), bll.getProcServiceRate("N12", "GEN", "01")})
        ' An empty string means no objection. The same amount of 150 passes when the last argument
        ' is "100" and fails when it is "0", against the 100 left.
        Assert.Equal("", bll.CreditLimit("S", "IP100", "", "01", "150", "100"))
        Assert.Equal("Credit limit exceeded: limit Rs. 1000, given Rs. 900, available Rs. 100", bll.CreditLimit("S", "IP100", "", "01", "150", "0"))
    End Sub

    <Fact>
    Public Sub InsuredPatientsEquipmentServiceCarriesTheCoPaymentOfThePolicy()
        TestDb.StartPage()
        TestDb.Empty("patservice", "disbillmast", "ipcreditlimit", "ipadmiss", "schememast", "patinsurance", "schemeip")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, sc_code, ins_slno) VALUES ('IP100', 'P0001', 'SC1', 'INS1')")
        TestDb.Exec("INSERT INTO schememast (sc_code, scc_desc) VALUES ('SC1', 'STAR HEALTH')")
        ' The policy carries a 20% co-payment based on 'N'.
        TestDb.Exec("INSERT INTO patinsurance (ins_slno, ip_copaymentper, ip_coperbasedon) VALUES ('INS1', 20, 'N')")
        ' The scheme prices X1 in GEN at hospital 01 at 500 with a 10% discount.
        TestDb.Exec("INSERT INTO schemeip (sc_code, pd_code, rc_code, scc_mhcode, scn_iprate, scn_discountper) VALUES ('SC1', 'X1', 'GEN', '01', 500, 10)")
        ' The entered rate is 0, so the saved 500 can only come from the scheme row.
        Dim service = Me.Service("X1", 2, 0, 0)
        service.IsInsured = True : service.svc_package = "N" : service.ScCode = "SC1" : service.RPC_Scheme = "Y" : service.Service_Equip = "Y"

        Assert.Equal("True", New ServiceEntryBLL().InsertEquipServiceEntry(New List(Of ServiceEntryDto) From {service}))

        Dim saved = TestDb.Rows("SELECT svn_rate, svn_disamt, ip_copaymentper, ip_copayment, ins_slno FROM patservice").Rows(0)
        ' Gross 2 × 500 = 1000, discount 10% = 100, co-payment 20% of the net 900 = 180. The
        ' policy's INS1 is copied from the admission onto the line.
        Assert.Equal({500D, 100D, 20D, 180D}, {CDec(saved(0)), CDec(saved(1)), CDec(saved(2)), CDec(saved(3))})
        Assert.Equal("INS1", saved(4))
    End Sub

    <Fact>
    Public Sub OnlySchemeServicesOfABatchAddToTheCreditGiven()
        TestDb.StartPage()
        TestDb.Empty("patservice", "disbillmast", "ipcreditlimit", "hospital", "prodescription", "prodescription_multi", "prdescdetl")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_decimal) VALUES ('01', 2)")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('X1', 'VENTILATOR'), ('X2', 'MONITOR')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code, pdn_rate) VALUES ('X1', '01', 120), ('X2', '01', 80)")
        ' Credit given starts at 100, so any growth below comes from this batch.
        TestDb.Exec("INSERT INTO ipcreditlimit (ip_no, credit_limit, credit_given) VALUES ('IP100', 1000, 100)")
        ' X1 is made a scheme service and X2 is not. Both enter rate 0, and X1 is charged its
        ' prodescription_multi rate of 120.
        Dim scheme = Service("X1", 1, 0, 0), own = Service("X2", 1, 0, 0)
        scheme.RPC_Scheme = "Y"
        For Each item In {scheme, own}
            item.svc_package = "N" : item.Service_Equip = "Y"
        Next

        Assert.Equal("True", New ServiceEntryBLL().InsertEquipServiceEntry(New List(Of ServiceEntryDto) From {scheme, own}))

        ' Both lines are written even though only one counts toward the credit.
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM patservice").Rows(0)(0))
        ' 100 + 120 for X1 gives 220. Adding X2's 80 as well would give 300.
        Assert.Equal(220D, CDec(TestDb.Rows("SELECT credit_given FROM ipcreditlimit WHERE ip_no = 'IP100'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub SchemeEquipmentIsListedOnceWithItsOwnInsuredFlag()
        TestDb.StartPage()
        TestDb.Empty("prodescription", "prodescription_multi", "procategory", "progroup", "schemedetl", "schemeip")
        TestDb.Exec("INSERT INTO procategory (pc_code) VALUES ('EQ')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('EQG', 'EQ')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code, equipment, pdc_status) VALUES ('X1', 'MONITOR', 'EQG', 'Y', 'Y'), ('X2', 'VENTILATOR', 'EQG', 'Y', 'Y')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code, pdn_rate) VALUES ('X1', '01', 120), ('X2', '01', 80)")
        TestDb.Exec("INSERT INTO schemedetl (sc_code, pd_code) VALUES ('SC1', 'X1'), ('SC1', 'X2')")
        ' Both X1 and X9 are active in schemeip for GEN at hospital 01. X9 has no prodescription
        ' row, and X2 appears only in schemedetl.
        TestDb.Exec("INSERT INTO schemeip (sc_code, pd_code, rc_code, scc_mhcode, sc_status) VALUES ('SC1', 'X1', 'GEN', '01', 'Y'), ('SC1', 'X9', 'GEN', '01', 'Y')")

        Dim listed As DataTable = New ServiceEntryBLL().GetEquipProListByProDesc("", "SC1", "GEN", "01")

        ' Each item appears once, in this order, although X1 is in both scheme tables. X1 is
        ' insured "Y" through its schemeip row, X2 is "N", and X9 is not listed.
        Assert.Equal({"MONITOR Y", "VENTILATOR N"}, listed.Rows.Cast(Of DataRow).Select(Function(r) r("ProDesc") & " " & r("insured")).ToArray())
    End Sub

End Class
