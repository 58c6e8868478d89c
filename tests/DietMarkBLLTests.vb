' Tests DietMarkBLL on one approved breakfast booking, DB1, for patient P001 in bed B12.
' PutBooking builds the chain that the rate follows: the admission's room category RC1 maps to SC1
' in canroomcategory, and diet D1 at BRK maps through dietcomp DC1 to two of item F1. Each test
' then adds its own fooditemdetl or fooditem rates. Served builds the DTO that SaveDietMarkList
' takes, and the tests then check the bill's serial, lines, rates and gross.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DietMarkBLL: the day's approved bookings of a meal time for patients in their beds are listed
''' (GetDietMarkList); SaveDietMarkList marks a booking served (DIETMARKING) and bills the food
''' items of its diet at the patient's room-category rate, or the item's general rate where the
''' category has none (CANBILLMAST, CANBILLDETL), each line at its own item's rate, after which the
''' booking is billed and off the list.
''' </summary>
Public Class DietMarkBLLTests

    Private ReadOnly Day As Date = Date.Today

    Private Sub PutBooking()
        TestDb.Empty("dietbookingmast", "dietbookingdetl", "ipadmiss", "bed", "diettype", "nurstation", "rmall", "canroomcategory", "dietcomp", "dietcompdetl",
                     "fooditemdetl", "fooditem", "dietmarking", "canbillmast", "canbilldetl", "hospital")
        ' With hon_fmonth set to 1, cmc_finyear is expected to equal the calendar year of Day.
        TestDb.Exec("INSERT INTO hospital (hoc_name, hon_fmonth) VALUES ('GENERAL HOSPITAL', 1)")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('N1', 'WARD ONE')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B12', '12', 'N1')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, bd_code, rc_code) VALUES ('IP001', 'P001', 'JOHN MATHEW', 'B12', 'RC1')")
        ' Puts IP001 in bed B12, so the booking belongs to a patient in bed.
        TestDb.Exec("INSERT INTO rmall (ip_no, bd_code, rmc_occupby) VALUES ('IP001', 'B12', 'P')")
        TestDb.Exec("INSERT INTO diettype (dt_code, dtc_desc) VALUES ('D1', 'DIABETIC')")
        TestDb.Exec("INSERT INTO canroomcategory (rc_code, sc_code) VALUES ('RC1', 'SC1')")
        TestDb.Exec("INSERT INTO dietcomp (dc_code, dt_code, cs_code, dcc_status) VALUES ('DC1', 'D1', 'BRK', 'Y')")
        ' The diet component supplies quantity 2 of F1; the booking line itself carries no
        ' quantity.
        TestDb.Exec("INSERT INTO dietcompdetl (dc_code, fi_code, dcn_qty) VALUES ('DC1', 'F1', 2)")
        TestDb.Exec("INSERT INTO dietbookingmast (db_slno, pt_no, ip_no, dbd_date, dbc_cancel, dbc_approval, dmc_mhcode) VALUES ('DB1', 'P001', 'IP001', $1, 'N', 'Y', '01')", Day)
        TestDb.Exec("INSERT INTO dietbookingdetl (db_slno, dbn_order, dbc_type, dt_code, cs_code, dbc_cancel, dbc_billed) VALUES ('DB1', 1, 'P', 'D1', 'BRK', 'N', 'N')")
    End Sub

    Private Function Served() As DietMarkDto
        Return New DietMarkDto With {.DM_SLNO = "DB1", .DMD_DATE = Day, .IP_NO = "IP001", .Pt_NO = "P001", .Pt_Name = "JOHN MATHEW", .BD_CODE = "B12",
            .RC_CODE = "RC1", .CS_CODE = "BRK", .DMC_CONSUMETYPE = "P", .DT_CODE = "D1", .OU_CODE = "CAN1", .MultiHospitalCode = "01", .UserCode = "ADMN"}
    End Function

    <Fact>
    Public Sub ServedDietIsBilledAndLeavesTheList()
        TestDb.StartPage()
        PutBooking()
        ' Only the SC1 rate of 40 applies, because 55 belongs to SC2, a category this patient does
        ' not have.
        TestDb.Exec("INSERT INTO fooditemdetl (fi_code, sc_code, fi_rate) VALUES ('F1', 'SC1', 40), ('F1', 'SC2', 55)")

        Dim toServe As DataTable = New DietMarkBLL().GetDietMarkList(Day, "All", "BRK")
        Assert.Equal(1, toServe.Rows.Count)
        Assert.Equal("DIABETIC", toServe.Rows(0)("DTC_DESC"))
        Assert.Equal("WARD ONE", toServe.Rows(0)("NSC_DESC"))

        Assert.True(New DietMarkBLL().SaveDietMarkList(New List(Of DietMarkDto) From {Served()}))

        Assert.Equal(0, New DietMarkBLL().GetDietMarkList(Day, "All", "BRK").Rows.Count)
        ' The bill serial is "01", then the two-digit year, then "000001"; cm_no is expected to be
        ' its last six digits.
        Dim canSlno = "01" & Day.ToString("yy") & "000001"
        Dim bill = TestDb.Rows("SELECT cm_no, cmn_gross, cmn_netamt, sc_code, cmc_finyear, pt_no FROM canbillmast WHERE cmc_slno = $1", canSlno)
        Assert.Equal(1, bill.Rows.Count)
        Assert.Equal("000001", bill.Rows(0)("cm_no"))
        ' Gross is quantity 2 times rate 40, which is 80.
        Assert.Equal(80D, bill.Rows(0)("cmn_gross"))
        Assert.Equal("SC1", bill.Rows(0)("sc_code"))
        Assert.Equal(CStr(Day.Year), bill.Rows(0)("cmc_finyear"))
        Dim line = TestDb.Rows("SELECT fi_code, cdn_qty, cdn_rate FROM canbilldetl WHERE cmc_slno = $1", canSlno).Rows(0)
        Assert.Equal("F1", line("fi_code"))
        Assert.Equal(2D, line("cdn_qty"))
        Assert.Equal(40D, line("cdn_rate"))
        ' The booking line now holds the bill serial, which is why it has dropped off the list.
        Assert.Equal(canSlno, TestDb.Rows("SELECT cmc_slno FROM dietbookingdetl WHERE db_slno = 'DB1'").Rows(0)(0))
        Assert.Equal("BRK", TestDb.Rows("SELECT dmc_suptime FROM dietmarking WHERE ip_no = 'IP001'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ItemWithoutARoomCategoryRateIsBilledAtItsGeneralRate()
        TestDb.StartPage()
        PutBooking()
        ' F1 has a rate for SC2 only, so the general rate in fooditem applies: 2 × 35 = 70.
        TestDb.Exec("INSERT INTO fooditemdetl (fi_code, sc_code, fi_rate) VALUES ('F1', 'SC2', 55)")
        TestDb.Exec("INSERT INTO fooditem (fi_code, fic_genrate) VALUES ('F1', 35)")

        Assert.True(New DietMarkBLL().SaveDietMarkList(New List(Of DietMarkDto) From {Served()}))

        Dim canSlno = "01" & Day.ToString("yy") & "000001"
        Assert.Equal(35D, TestDb.Rows("SELECT cdn_rate FROM canbilldetl WHERE cmc_slno = $1", canSlno).Rows(0)(0))
        Assert.Equal(70D, TestDb.Rows("SELECT cmn_gross FROM canbillmast WHERE cmc_slno = $1", canSlno).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub EachItemOfTheBillIsChargedAtItsOwnRate()
        TestDb.StartPage()
        PutBooking()
        TestDb.Exec("INSERT INTO dietbookingdetl (db_slno, dbn_order, dbc_type, cs_code, db_ficode, dbn_qty, dbc_cancel, dbc_billed) VALUES ('DB1', 2, 'P', 'BRK', 'F2', 1, 'N', 'N')")
        TestDb.Exec("INSERT INTO fooditemdetl (fi_code, sc_code, fi_rate) VALUES ('F1', 'SC1', 12), ('F2', 'SC1', 20)")

        Assert.True(New DietMarkBLL().SaveDietMarkList(New List(Of DietMarkDto) From {Served()}))

        Dim canSlno = "01" & Day.ToString("yy") & "000001"
        Dim lines = TestDb.Rows("SELECT cdn_qty, cdn_rate FROM canbilldetl WHERE cmc_slno = $1 ORDER BY fi_code", canSlno)
        ' Ordered by fi_code: F1 is billed at 2 × 12 and F2 at 1 × 20, each at its own rate, so
        ' the gross is 24 + 20 = 44.
        Assert.Equal({2D, 12D, 1D, 20D}, {CDec(lines.Rows(0)(0)), CDec(lines.Rows(0)(1)), CDec(lines.Rows(1)(0)), CDec(lines.Rows(1)(1))})
        Assert.Equal(44D, TestDb.Rows("SELECT cmn_gross FROM canbillmast WHERE cmc_slno = $1", canSlno).Rows(0)(0))
    End Sub

End Class
