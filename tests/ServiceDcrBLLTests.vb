' Checks the service day-close register: GetServiceDcrList picks the day closes of a date range,
' and GetServiceDcrDet lists the bills and refunds one close covers through its serial ranges.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' ServiceDcrBLL: the daily collection registers of service billing. GetServiceDcrList lists the
''' hospital's day closes (BLDAYCLOSE) of the dates asked, newest first; GetServiceDcrDet shows the
''' bills and refunds one day close covers: its outlet and counter's documents within its serial
''' ranges, refunds negative, cancelled ones left out.
''' </summary>
Public Class ServiceDcrBLLTests

    <Fact>
    Public Sub DayClosesAreListedAndShowTheDocumentsTheyCover()
        TestDb.StartPage()
        TestDb.Empty("bldayclose", "billcounter", "billmast", "refundbillmast")
        TestDb.Exec("INSERT INTO billcounter (ou_code, bcc_desc) VALUES ('OU1', 'LAB COUNTER')")
        ' Close 13 falls on 5 March but carries mh code 02 and close 10 is before the range, so
        ' only 12 and 11 are expected, newest first.
        TestDb.Exec("INSERT INTO bldayclose (da_no, dad_date, ou_code, cn_code, us_code, dac_mhcode, dac_from_bl, dac_to_bl, dac_from_refund, dac_to_refund) VALUES " &
                    "('12', '2024-03-05 21:00', 'OU1', 'C1', 'ADMN', '01', '0124000010', '0124000012', '0124000003', '0124000003'), " &
                    "('11', '2024-03-04 21:00', 'OU1', 'C1', 'ADMN', '01', '0124000001', '0124000009', NULL, NULL), " &
                    "('13', '2024-03-05 22:00', 'OU1', 'C1', 'ADMN', '02', '0224000001', '0224000002', NULL, NULL), " &
                    "('10', '2024-03-01 21:00', 'OU1', 'C1', 'ADMN', '01', '0124000000', '0124000000', NULL, NULL)")
        ' Close 12 covers bill serials 0124000010 to 0124000012; of these, bill 000043 is
        ' cancelled and left out, and serials 13 and 14 lie outside the range.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, bmd_date, pt_no, ptc_name, bmc_cacr, ou_code, cn_code, bmn_netamt, bmn_cash, bmn_credit, bmc_cancel) VALUES " &
                    "('0124000010', '000042', '2024-03-05 09:00', 'P1', 'JOHN MATHEW', 'C', 'OU1', 'C1', 500, 500, 0, NULL), " &
                    "('0124000011', '000043', '2024-03-05 10:00', 'P2', 'RAVI VARMA', 'C', 'OU1', 'C1', 300, 300, 0, 'Y'), " &
                    "('0124000012', '000044', '2024-03-05 11:00', 'P3', 'ANU THOMAS', 'R', 'OU1', 'C1', 200, 0, 200, NULL), " &
                    "('0124000013', '000045', '2024-03-05 22:30', 'P4', 'LATE BILL', 'C', 'OU1', 'C1', 100, 100, 0, NULL), " &
                    "('0124000014', '000046', '2024-03-05 12:00', 'P5', 'OTHER COUNTER', 'C', 'OU1', 'C2', 100, 100, 0, NULL)")
        ' The refund's serial is the single one in close 12's refund range, and it refunds bill
        ' 0124000010.
        TestDb.Exec("INSERT INTO refundbillmast (rfc_slno, rf_no, rfd_date, bmc_slno, rfc_cacr, ou_code, cn_code, rfn_netamt, rfn_cash) VALUES " &
                    "('0124000003', '000006', '2024-03-05 15:00', '0124000010', 'C', 'OU1', 'C1', 120, 120)")

        ' Dates are passed as day/month/year strings.
        Dim closes As DataTable = New ServiceDcrBLL().GetServiceDcrList("04/03/2024", "05/03/2024")
        Dim covered As DataTable = New ServiceDcrBLL().GetServiceDcrDet("12")

        Assert.Equal({"12", "11"}, closes.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DA_NO"))).ToArray())
        Assert.Equal("LAB COUNTER", closes.Rows(0)("BCC_DESC"))
        Assert.Equal("0124000012", closes.Rows(0)("DAC_TO_BL"))
        Assert.Equal({"BILL|000042", "BILL|000044", "REFUND|000006"}, covered.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DOCTYPE")) & "|" & CStr(r("DOCNO"))).ToArray())
        ' Bill 000044 was on credit, so its 200 appears under CREDIT.
        Assert.Equal(200D, CDec(covered.Rows(1)("CREDIT")))
        ' Refund amounts are expected negative: the 120 refunded shows as -120.
        Assert.Equal(-120D, CDec(covered.Rows(2)("NETAMT")))
        ' The refund row carries no patient name, so the name shown must come from the refunded
        ' bill 0124000010.
        Assert.Equal("JOHN MATHEW", covered.Rows(2)("PTC_NAME"))
    End Sub

End Class
