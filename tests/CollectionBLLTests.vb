' Tests for CollectionBLL run against the test database. PutUsers empties the hospital, users,
' daily collection and app log tables, and seeds a central hospital plus users ADMN and C001.
' Collection builds a handover for cashier C001 at the fixed Handover time, with the amount and
' actual amount equal. The Facts cover handover insert, edit and details mode, collection of an
' in-patient bill, and cash shifts.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CollectionBLL.InsertUserCollectionDetails records a cashier's daily handover (DAILYUSERCOLLECTION,
''' with its APPLOG entry) under a new serial and document number, or edits the one whose serial it
''' is given; GetUserDailyCollectionDetails lists it back. UserCashCloseShift_Open opens a cashier's
''' cash shift (USERCASHSHIFT) under a new serial; Get_UserCashCloseShift lists the open ones.
''' SaveCollectionEntry of an in-patient's bill adds the cash to the admission's cash given.
''' </summary>
Public Class CollectionBLLTests

    ''' <summary>
    ''' This time is shown back as "05/03/2024 06:30:00 PM", in day-first order.
    ''' </summary>
    Private ReadOnly Handover As New Date(2024, 3, 5, 18, 30, 0)

    Private Sub PutUsers()
        TestDb.Empty("hospital", "users", "dailyusercollection", "applog")
        TestDb.Exec("INSERT INTO hospital (hoc_name, hoc_centralhospital) VALUES ('GENERAL HOSPITAL', 'Y')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN'), ('C001', 'RAJAN PILLAI')")
    End Sub

    <Fact>
    Public Sub HandoverWithDetailsKeepsTheCashOfItsBillsAsTheActualAmount()
        TestDb.StartPage()
        PutUsers()
        TestDb.Empty("billmast", "dailyusercollectiondetl")
        ' C001 has one bill on the handover day in hospital 01, with 600 in cash.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, us_code, mh_code, bmd_date, bmn_cash) VALUES ('B1', 'C001', '01', '2024-03-05 11:00', 600)")

        ' With "true" as the second argument, the actual amount becomes the 600 cash of the day's
        ' bills, not the 1500 handed over, and the bill count becomes 1.
        Dim slno = New CollectionBLL().InsertUserCollectionDetails(Collection(1500), "true")

        Dim row = TestDb.Rows("SELECT dun_actamount, dun_actbillcount FROM dailyusercollection WHERE duc_slno = $1", slno).Rows(0)
        Assert.Equal(600D, row("dun_actamount"))
        Assert.Equal(1D, row("dun_actbillcount"))
    End Sub

    Private Function Collection(ByVal amount As Double) As UserCollectionDto
        Return New UserCollectionDto With {.COL_USER = "C001", .COL_DATE = Handover, .COL_AMT = amount, .COL_ACTAMT = amount,
            .COL_REMARKS = "EVENING SHIFT", .COL_FINYEAR = "2024", .COL_MHCODE = "01", .COL_USCODE = "ADMN", .COL_YEAR = "2024"}
    End Function

    <Fact>
    Public Sub HandoverIsWrittenAndListedBack()
        TestDb.StartPage()
        PutUsers()

        Dim slno = New CollectionBLL().InsertUserCollectionDetails(Collection(1500))
        Dim listed As DataTable = New CollectionBLL().GetUserDailyCollectionDetails(New UserCollectionDto With {.COL_DUCSLNO = slno})

        ' The expected serial starts with 2024, the year of the DTO, not the current year as in
        ' the shift test. The document number is 1.
        Assert.Equal("202401000001", slno)
        Assert.Equal(1, listed.Rows.Count)
        Assert.Equal("1", listed.Rows(0)("DU_NO"))
        ' Names and remarks come back in title case. USER is the cashier C001 and ENTEREDUSER is
        ' ADMN.
        Assert.Equal("Rajan Pillai", listed.Rows(0)("USER"))
        Assert.Equal("Admin", listed.Rows(0)("ENTEREDUSER"))
        Assert.Equal(1500D, listed.Rows(0)("AMOUNT"))
        Assert.Equal("05/03/2024 06:30:00 PM", listed.Rows(0)("DATE"))
        Assert.Equal("Evening Shift", listed.Rows(0)("REMARKS"))
        Dim log = TestDb.Rows("SELECT apc_docno, apc_action, apc_mhcode FROM applog")
        ' The APPLOG entry carries document number 1 and action "I" for an insert.
        Assert.Equal("1", log.Rows(0)("apc_docno"))
        Assert.Equal("I", log.Rows(0)("apc_action"))
    End Sub

    <Fact>
    Public Sub HandoverWithASerialIsEditedInPlace()
        TestDb.StartPage()
        PutUsers()
        Dim slno = New CollectionBLL().InsertUserCollectionDetails(Collection(1500))
        Dim edit = Collection(1750)
        ' Giving the existing serial and document number turns the call into an edit. It returns
        ' the same serial and leaves one row, with amount and cash now 1750, plus an APPLOG "E"
        ' entry for document 1.
        edit.COL_DUCSLNO = slno
        edit.COL_DOCNO = "1"

        Assert.Equal(slno, New CollectionBLL().InsertUserCollectionDetails(edit))

        Dim rows = TestDb.Rows("SELECT dun_amount, dun_cash FROM dailyusercollection")
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal(1750D, rows.Rows(0)("dun_amount"))
        Assert.Equal(1750D, rows.Rows(0)("dun_cash"))
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM applog WHERE apc_action = 'E' AND apc_docno = '1'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub InpatientBillCollectedInCashCountsTowardsTheAdmissionsCash()
        TestDb.StartPage()
        TestDb.Empty("pbillmast", "ipadmiss")
        ' The bill starts out cancelled. IP2 is a second admission that must not change.
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, ip_no, bmc_cancel) VALUES ('PB1', 'IP1', 'Y')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, ipn_collcash) VALUES ('IP1', 200), ('IP2', 300)")
        Dim paid As New BillCollectionDto With {.BMC_SLNO = "PB1", .IPNO = "IP1", .CASHAMT = 500, .CASHSETTLED = 450, .CASHRET = 50, .CN_CODE = "CN1", .US_CODE = "ADMN"}

        ' IP1's cash goes from 200 to 700, adding CASHAMT 500 rather than the settled 450. The
        ' bill becomes not cancelled and its cash becomes 450.
        Assert.True(New CollectionBLL().SaveCollectionEntry("Pharmacy Billing", paid))

        Assert.Equal({"IP1:700", "IP2:300"}, TestDb.Rows("SELECT ip_no || ':' || ipn_collcash::float8 FROM ipadmiss ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal({"N", "450"}, TestDb.Rows("SELECT bmc_cancel, bmn_cash::float8::text FROM pbillmast").Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
    End Sub

    <Fact>
    Public Sub OpenedCashShiftsAreNumberedAndListedOpen()
        TestDb.StartPage()
        TestDb.Empty("usercashshift")
        ' Opening the same shift twice gives two open shifts, serials year&"01000001" and
        ' year&"01000002". They are sorted here because the list order is not asserted.
        Dim shift As New UserCashCloseShift With {.CashClose_us_code = "C001", .CashClose_ucd_stdate = Date.Today.AddHours(8)}

        Assert.True(New CollectionBLL().UserCashCloseShift_Open(shift))
        Assert.True(New CollectionBLL().UserCashCloseShift_Open(shift))

        Dim open As DataTable = New CollectionBLL().Get_UserCashCloseShift("C001")
        Assert.Equal({Date.Today.Year & "01000001", Date.Today.Year & "01000002"}, open.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ucc_slno"))).OrderBy(Function(x) x).ToArray())
        Assert.Equal("O", open.Rows(0)("ucc_status"))
        ' StartDate comes back as dd/MM/yyyy text.
        Assert.Equal(Date.Today.ToString("dd/MM/yyyy"), open.Rows(0)("StartDate"))
    End Sub

End Class
