' Checks one petty cash voucher against the database from saving to cancelling. A seeded voucher
' fixes the last serial and number, so SavePettyCash in mode "S" must continue both.
' PettyCashDetails and PettyCashPrint then read the voucher back by the serial the save wrote into
' the DTO. Mode "D" with a log DTO must set the cancel mark and add the log row.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' OPPettyCashBLL: the OP cashier's petty cash voucher. SavePettyCash (mode "S") numbers it after
''' the hospital's last (PC_NO, PCC_SLNO) and writes it to OPPETTYCASH, open (no cancel mark);
''' PettyCashDetails and PettyCashPrint read it back. Mode "D" marks it cancelled and logs it in APPLOG.
''' </summary>
Public Class OPPettyCashBLLTests

    ''' <summary>
    ''' The serial prefix is the hospital code followed by the two-digit year; in 2025 it is "0125",
    ''' so the seeded serial is "0125000006".
    ''' </summary>
    Private ReadOnly Prefix As String = "01" & (Date.Now.Year Mod 100).ToString("00")

    <Fact>
    Public Sub VoucherIsNumberedSavedReadBackAndCancelled()
        TestDb.StartPage()
        TestDb.Empty("oppettycash", "doctor", "applog")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' This seeded voucher of hospital '01' holds the last serial and PC_NO 17 that the save
        ' continues from.
        TestDb.Exec("INSERT INTO oppettycash (pcc_slno, pc_no, pcc_mhcode) VALUES ($1, '17', '01')", Prefix & "000006")
        Dim voucher As New OPPettyCashDto With {
            .PCC_TYPE = "P", .DoCode = "D001", .PCN_AMOUNT = 250, .PCC_DESC = "TAXI FARE FOR SAMPLE", .PCD_DATE = New Date(2025, 7, 1),
            .US_CODE = "ADMN", .CN_CODE = "C1", .PCC_MHCODE = "01"}

        Assert.True(New OPPettyCashBLL().SavePettyCash(voucher, Nothing, "S"))

        ' The save writes the new serial into the DTO, one past the seeded one: "…000006" becomes
        ' "…000007".
        Assert.Equal(Prefix & "000007", voucher.PCC_SLNO)
        Dim saved As DataTable = New OPPettyCashBLL().PettyCashDetails(voucher.PCC_SLNO)
        Assert.Equal(1, saved.Rows.Count)
        ' PC_NO goes from 17 to 18, type 'P' reads back as "1", the doctor's name is joined in by
        ' DoCode, and the date comes back as day/month/year text.
        Assert.Equal({"18", "1", "ANIL KUMAR", "TAXI FARE FOR SAMPLE", "01/07/2025"},
                     {saved.Rows(0)("PC_NO"), saved.Rows(0)("PCC_TYPE"), saved.Rows(0)("DOC_NAME"), saved.Rows(0)("PCC_DESC"), saved.Rows(0)("PCD_DATE")})
        Assert.Equal(250D, saved.Rows(0)("PCN_AMOUNT"))
        ' A newly saved voucher has no cancel mark.
        Assert.IsType(Of DBNull)(saved.Rows(0)("PCC_CANCEL"))
        ' The print query spells out type 'P' as "Payment".
        Assert.Equal("Payment", New OPPettyCashBLL().PettyCashPrint(voucher.PCC_SLNO).Rows(0)("CASHTYPE"))

        Dim cancel As New OPPettyCashDto With {.PCC_SLNO = voucher.PCC_SLNO, .PCC_CANCEL = "C"}
        Dim log As New ApplogDto With {.APC_MODULE = "OP", .APC_DOCNO = voucher.PCC_SLNO, .APC_TYPE = "PETTY CASH", .APC_ACTION = "C", .US_CODE = "ADMN", .APC_REASON = "WRONG ENTRY"}
        ' Cancelling needs only the serial and the mark, with the log DTO passed alongside.
        Assert.True(New OPPettyCashBLL().SavePettyCash(cancel, log, "D"))
        Assert.Equal("C", TestDb.Rows("SELECT pcc_cancel FROM oppettycash WHERE pcc_slno = $1", voucher.PCC_SLNO).Rows(0)(0))
        Assert.Equal({"PETTY CASH", "WRONG ENTRY"}, TestDb.Rows("SELECT apc_type, apc_reason FROM applog WHERE apc_docno = $1", voucher.PCC_SLNO).Rows(0).ItemArray)
    End Sub

End Class
