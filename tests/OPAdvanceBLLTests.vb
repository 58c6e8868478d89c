' Xunit facts for OPAdvanceBLL. PutPatient resets the tables and seeds one patient and one earlier
' advance, so numbering always starts after serial 000003 and receipt number 41. The save fact and
' the cancel fact both create their advance through SaveAdvanceEntry. The cancel fact then calls
' the same method again in mode "C" with a log entry. The last fact adds a second hospital and
' checks that the patient, print and detail reads still return a single row each.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' OPAdvanceBLL: the cashier takes an advance from an outpatient. SaveAdvanceEntry writes it to
''' OPADVANCE numbered after the hospital's last (serial and receipt number) and returns its serial;
''' AdvanceDetails reads it back with the patient. Cancelling it (mode "C") marks it cancelled and
''' logs the cancel in APPLOG.
''' </summary>
Public Class OPAdvanceBLLTests

    ''' <summary>
    ''' The serial prefix is the four-digit year followed by hospital "01", for example "202501". A
    ''' six-digit counter follows it.
    ''' </summary>
    Private ReadOnly Prefix As String = Date.Now.Year & "01"

    Private Function Advance() As OPAdvanceDto
        ' The total of 5000 splits into 3000 cash and 2000 card. The cheque amount is not set and
        ' reads back as 0.
        Return New OPAdvanceDto With {
            .PT_NO = "P0001", .AdvDescription = "ADVANCE FOR SURGERY", .TotAdvAmount = 5000, .CashAmount = 3000, .CardAmount = 2000,
            .CardNo = "4111", .CardName = "VISA", .AdvType = "A", .US_CODE = "ADMN", .CN_CODE = "C1", .FinYear = "2425", .ARC_ENT = "O"}
    End Function

    Private Sub PutPatient()
        TestDb.StartPage()
        TestDb.Empty("opadvance", "patient", "salutation", "applog")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P0001', 'JOHN MATHEW', 'MR')")
        ' The earlier advance is numbered 000003 with receipt number 41 for hospital '01'.
        TestDb.Exec("INSERT INTO opadvance (ar_slno, ar_no, pt_no, mh_code, arn_amount) VALUES ($1, '41', 'P0001', '01', 100)", Prefix & "000003")
    End Sub

    <Fact>
    Public Sub AdvanceIsNumberedSavedAndReadBack()
        PutPatient()

        ' A new advance is saved without a log entry, and the serial it took is returned.
        Dim serial = New OPAdvanceBLL().SaveAdvanceEntry(Advance(), Nothing)

        Assert.Equal(Prefix & "000004", serial)
        Dim saved As DataTable = New OPAdvanceBLL().AdvanceDetails(serial)
        Assert.Equal(1, saved.Rows.Count)
        Assert.Equal("42", saved.Rows(0)("AR_NO"))
        Assert.Equal({5000D, 3000D, 2000D, 0D}, {saved.Rows(0)("ARN_AMOUNT"), saved.Rows(0)("ARN_CASH"), saved.Rows(0)("ARN_CARD"), saved.Rows(0)("ARN_CHEQUE")})
        ' The advance is read back with the patient's name and salutation alias. It is not
        ' cancelled and carries hospital "01", which the DTO did not set.
        Assert.Equal({"JOHN MATHEW", "Mr.", "N", "01", "VISA"}, {saved.Rows(0)("PTC_PTNAME"), saved.Rows(0)("SAC_ALIAS"), saved.Rows(0)("ARC_CANCEL"), saved.Rows(0)("MH_CODE"), saved.Rows(0)("OPC_CARDNAME")})
    End Sub

    <Fact>
    Public Sub CancelledAdvanceIsMarkedAndLogged()
        PutPatient()
        Dim serial = New OPAdvanceBLL().SaveAdvanceEntry(Advance(), Nothing)
        ' The cancel DTO carries only the serial and the remark. The amount stays 5000 afterwards,
        ' so the cancel updates the row instead of rewriting it.
        Dim cancel As New OPAdvanceDto With {.SLNO = serial, .ARC_CANREMARKS = "PATIENT WENT HOME"}
        Dim log As New ApplogDto With {.APC_MODULE = "OP", .APC_DOCNO = serial, .APC_TYPE = "ADVANCE", .APC_ACTION = "C", .PT_NO = "P0001", .APC_REASON = "PATIENT WENT HOME"}

        Assert.Equal(serial, New OPAdvanceBLL().SaveAdvanceEntry(cancel, log, "C"))

        ' The cancelling user is ADMN, although neither DTO sets it on the cancel.
        Assert.Equal({"Y", "PATIENT WENT HOME", "ADMN", CObj(5000D)}, TestDb.Rows("SELECT arc_cancel, arc_canremarks, arc_canuscode, arn_amount FROM opadvance WHERE ar_slno = $1", serial).Rows(0).ItemArray)
        ' The log row also gets user ADMN without the ApplogDto setting it.
        Assert.Equal({"ADVANCE", "C", "ADMN"}, TestDb.Rows("SELECT apc_type, apc_action, us_code FROM applog WHERE apc_docno = $1", serial).Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub PatientAndAdvanceAreReadOnceWhateverTheNumberOfHospitals()
        PutPatient()
        TestDb.Empty("users", "hospital", "opcounter")
        TestDb.Exec("INSERT INTO users (us_code, usc_alias, usc_name) VALUES ('ADMN', 'ADMIN', 'ADMIN')")
        ' Two hospitals exist, yet each read below must still give exactly one row, as Single
        ' requires. The values come from hospital '01'.
        TestDb.Exec("INSERT INTO hospital (ho_code, currancy, hoc_web_imagepath, hoc_creditcardexpdt) VALUES ('01', 'RUPEES', '/img01', 'Y'), ('02', 'DIRHAMS', '/img02', 'N')")
        Try
            TestDb.Exec("UPDATE opadvance SET us_code = 'ADMN', arn_cash = 100")
            Dim bll As New OPAdvanceBLL

            Assert.Equal("/img01", bll.GetPatientInfo("P0001", "01").Rows.Cast(Of DataRow).Single()("PATH"))
            ' The currency is returned in title case.
            Assert.Equal("Rupees", bll.PrintAdvance(Prefix & "000003").Rows.Cast(Of DataRow).Single()("CURRANCY"))
            Assert.Equal("Y", bll.AdvanceDetails(Prefix & "000003").Rows.Cast(Of DataRow).Single()("HOC_CREDITCARDEXPDT"))
        Finally
            ' Hospital '02' is removed even when an assertion fails, so it does not stay in the
            ' shared table.
            TestDb.Exec("DELETE FROM hospital WHERE ho_code = '02'")
        End Try
    End Sub

End Class
