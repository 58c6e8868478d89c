Imports System.Data
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' OpeningCashBLL.SaveOpeningCash records a cashier's IP opening cash (IPOPENCASH) under the next
''' serial of the year and hospital; FetchLastIPCash shows the latest entry. validateFullIPCash
''' finds the user's active entry of a day (the page refuses a second one); a cancelled one no longer counts.
''' </summary>
Public Class OpeningCashBLLTests

    ''' <summary>
    ''' Serials start with the four-digit current year. Year &amp; "01000004" is therefore the seed
    ''' serial, and Year &amp; "01000005" is the one the assertions expect from the next save.
    ''' </summary>
    Private ReadOnly Year As String = Date.Today.Year.ToString()

    Private Sub PutEarlierEntry()
        ' The table is emptied first so that the seed is the only, and so the highest, existing
        ' serial. The expected next serial depends on that.
        TestDb.Empty("ipopencash")
        ' The seed is dated yesterday, so it is not the user's entry of today. validateFullIPCash
        ' in the cancel case can then find only the new row.
        TestDb.Exec("INSERT INTO ipopencash (op_slno, opd_date, opn_amount, us_code, opc_mhcode) VALUES ($1, $2, 2000, 'ADMN', '01')",
                    Year & "01000004", Date.Today.AddDays(-1))
    End Sub

    <Fact>
    Public Sub AmountKeepsItsFractionOnAServerWritingDecimalCommas()
        TestDb.StartPage()
        PutEarlierEntry()
        ' The thread culture is saved so that Finally can put it back. Otherwise de-DE would stay
        ' on this thread for whatever runs next.
        Dim serverCulture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' In de-DE the number 5000.75 is written as 5000,75. The stored amount is read back
            ' and must still equal 5000.75, fraction included.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")

            Dim saved = New OpeningCashBLL().SaveOpeningCash(5000.75, "ADMN", "", Date.Today, "C01", "01")
            Assert.True(saved)
            Assert.Equal(5000.75D, CDec(TestDb.Rows("SELECT opn_amount FROM ipopencash WHERE op_slno = $1", Year & "01000005").Rows(0)(0)))

            ' The update targets the row just saved, by its serial. This checks the same fraction
            ' rule on the update path.
            Dim updated = New OpeningCashBLL().UpdateOpeningCash(6200.5, Year & "01000005", Date.Today)
            Assert.True(updated)
            Assert.Equal(6200.5D, CDec(TestDb.Rows("SELECT opn_amount FROM ipopencash WHERE op_slno = $1", Year & "01000005").Rows(0)(0)))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = serverCulture
        End Try
    End Sub

    <Fact>
    Public Sub SavedOpeningCashIsTheLastEntry()
        TestDb.StartPage()
        PutEarlierEntry()

        Dim saved = New OpeningCashBLL().SaveOpeningCash(5000.75, "ADMN", "", Date.Today, "C01", "01")
        ' A separate BLL instance reads the row, so the result must come from the database and not
        ' from the instance that saved it.
        Dim last As DataTable = New OpeningCashBLL().FetchLastIPCash()

        Assert.True(saved)
        Assert.Equal(1, last.Rows.Count)
        Assert.Equal(Year & "01000005", last.Rows(0)("OP_SLNO"))
        Assert.Equal(5000.75D, CDec(last.Rows(0)("OPN_AMOUNT")))
        Assert.Equal(Date.Today, last.Rows(0)("OPD_DATE"))
        Assert.Equal("C01", last.Rows(0)("CN_CODE"))
        ' A fresh entry carries no cancel mark, so OPC_CANCEL comes back as DBNull and not as an
        ' empty string.
        Assert.Equal(DBNull.Value, last.Rows(0)("OPC_CANCEL"))
    End Sub

    <Fact>
    Public Sub ActiveEntryOfTheDayIsFoundUntilCancelled()
        TestDb.StartPage()
        PutEarlierEntry()
        Call New OpeningCashBLL().SaveOpeningCash(5000, "ADMN", "", Date.Today, "C01", "01")

        Dim before As DataTable = New OpeningCashBLL().validateFullIPCash(Date.Today, "ADMN")
        ' Cancelling is done by serial. The last assertion confirms that the row is kept and
        ' marked 'C', not deleted.
        Dim cancelled = New OpeningCashBLL().CancelOpeningCash(Year & "01000005")
        Dim after As DataTable = New OpeningCashBLL().validateFullIPCash(Date.Today, "ADMN")

        Assert.Equal(Year & "01000005", before.Rows(0)("OP_SLNO"))
        Assert.Equal(1, before.Rows.Count)
        Assert.True(cancelled)
        Assert.Equal(0, after.Rows.Count)
        Assert.Equal("C", TestDb.Rows("SELECT opc_cancel FROM ipopencash WHERE op_slno = $1", Year & "01000005").Rows(0)(0))
    End Sub

End Class
