Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DiataryBLL: the dietitian's note on an admitted patient is saved (DIETNOTE) under the next
''' serial (getslno); LoadPreviousDietaryList lists the notes of the patient's current admission
''' with the admitting doctor and the user's own dietitian. A diet booking (DIETBOOKINGMAST, numbered by
''' GEN_CANDIETBOOK_SLNO for the current year) is saved and then its items; checkdiatebookimg finds it again
''' by any of its items. UpdateParameters changes the DIETPARAM row of the session's hospital.
''' </summary>
Public Class DiataryBLLTests

    <Fact>
    Public Sub DietNoteIsSavedAndListedForTheAdmission()
        TestDb.StartPage()
        ' Emptying dietnote makes this note the only one, so getslno returns the first serial.
        TestDb.Empty("dietnote", "ipadmiss", "doctor", "salutation", "defaultuser_clinic")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, do_code, ipd_date) VALUES ('IP001', 'P001', 'JOHN MATHEW', 'D001', $1)", New Date(2024, 3, 1))
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sa_code, doc_status) VALUES ('D001', 'ANIL KUMAR', 'DR', 'Y'), ('D009', 'REKHA', 'MS', 'Y')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('DR', 'Dr. '), ('MS', 'Ms. ')")
        ' Names D009 as the dietitian of user ADMN in hospital "01", the last two arguments given
        ' to LoadPreviousDietaryList.
        TestDb.Exec("INSERT INTO defaultuser_clinic (us_code, mh_code, do_code) VALUES ('ADMN', '01', 'D009')")

        ' The serial is read before the note is built and passed to Save in DT_SLNO; the listing
        ' must return the same value.
        Dim slno = CStr(New DiataryBLL().getslno().Rows(0)("slno"))
        Assert.True(New DiataryBLL().Save(New Dietarydto With {.DT_SLNO = slno, .PATNO = "P001", .IP_NO = "IP001", .DTC_DESC = "DIABETIC DIET, 1800 KCAL",
            .US_CODE = "ADMN", .DTC_MHCODE = "01"}))
        ' The first argument is a condition fragment beginning with AND that narrows the listing
        ' to patient P001.
        Dim notes As DataTable = New DiataryBLL().LoadPreviousDietaryList(" AND PT_NO = 'P001'", "01", "ADMN")

        ' The first serial is the four-digit current year followed by "01000001", twelve
        ' characters in all.
        Assert.Equal(Date.Today.Year & "01000001", slno)
        Assert.Equal(1, notes.Rows.Count)
        Assert.Equal(slno, notes.Rows(0)("DT_SLNO"))
        Assert.Equal("DIABETIC DIET, 1800 KCAL", notes.Rows(0)("DTC_DESC"))
        Assert.Equal("JOHN MATHEW", notes.Rows(0)("PTC_PTNAME"))
        ' The doctor's stored "ANIL KUMAR" comes back with the salutation alias and in title case,
        ' while the dietitian's name keeps its stored case.
        Assert.Equal("Dr. Anil Kumar", notes.Rows(0)("DOC_NAME"))
        Assert.Equal("Ms. REKHA", notes.Rows(0)("dietician"))
    End Sub

    <Fact>
    Public Sub DietBookingIsSavedWithItsItems()
        TestDb.StartPage()
        TestDb.Empty("dietbookingmast", "dietbookingdetl")
        Dim diet As New DiataryBLL
        Dim booking As New Dietarydto With {.PT_NO = "P001", .IP_NO = "IP001", .DBD_DATE = Date.Today, .DBD_TODATE = Date.Today.AddDays(2), .US_CODE = "ADMN",
            .OU_CODE = "01", .DBC_CANCEL = "N", .MHCode = "01", .DBC_DIETTYPE = "S", .DBC_REMARKS = "LOW SALT"}

        ' The master is saved without DB_SLNO, so the generated serial is read back from the
        ' table's only row.
        Assert.True(diet.saveorupdatedietbookmast(booking))
        booking.DB_SLNO = CStr(TestDb.Rows("SELECT db_slno FROM dietbookingmast").Rows(0)(0))
        ' Quantity and order are passed as strings, and each item carries the master's serial.
        booking.dietbookingdt = New List(Of dietbookingdetail) From {New dietbookingdetail With {.DBC_TYPE = "P", .DT_CODE = "BF", .CS_CODE = "IDLY", .DBN_QTY = "2",
            .DBN_ORDER = "1", .DB_SLNO = booking.DB_SLNO, .DBC_CANCEL = "N", .DDC_MHCODE = "01", .DBC_CHARGEABLE = "Y"}}
        Assert.True(diet.saveorupdatedietdetl(booking))

        Assert.Equal(Date.Today.Year & "01000001", booking.DB_SLNO)
        Dim mast = TestDb.Rows("SELECT ip_no, dbd_todate, dbc_remarks FROM dietbookingmast").Rows(0)
        Assert.Equal(Date.Today.AddDays(2), mast("dbd_todate"))
        Assert.Equal("LOW SALT", mast("dbc_remarks"))
        Dim item = TestDb.Rows("SELECT db_slno, cs_code, dbn_qty FROM dietbookingdetl").Rows.Cast(Of DataRow).Single()
        Assert.Equal(Date.Today.Year & "01000001", item("db_slno"))
        Assert.Equal("IDLY", item("cs_code"))
        ' The quantity given as the string "2" is stored as the number 2.
        Assert.Equal(2D, item("dbn_qty"))
    End Sub

    <Fact>
    Public Sub DietBookingOfTwoItemsIsFoundAgainAndKeepsItsPatientWhenUpdated()
        TestDb.StartPage()
        TestDb.Empty("dietbookingmast", "dietbookingdetl")
        Dim diet As New DiataryBLL
        Dim booking As New Dietarydto With {.PT_NO = "P001", .IP_NO = "IP001", .DBD_DATE = Date.Today, .DBD_TODATE = Date.Today, .US_CODE = "ADMN",
            .OU_CODE = "01", .DBC_CANCEL = "N", .MHCode = "01", .DBC_DIETTYPE = "S", .DBC_REMARKS = "LOW SALT"}
        Assert.True(diet.saveorupdatedietbookmast(booking))
        booking.DB_SLNO = CStr(TestDb.Rows("SELECT db_slno FROM dietbookingmast").Rows(0)(0))
        booking.dietbookingdt = New List(Of dietbookingdetail) From {
            New dietbookingdetail With {.DBC_TYPE = "P", .DT_CODE = "BF", .CS_CODE = "BRKF", .DBN_QTY = "1", .DBN_ORDER = "1", .DB_SLNO = booking.DB_SLNO, .DBC_CANCEL = "N", .DDC_MHCODE = "01", .DBC_CHARGEABLE = "Y"},
            New dietbookingdetail With {.DBC_TYPE = "B", .DT_CODE = "LN", .CS_CODE = "LNCH", .DBN_QTY = "1", .DBN_ORDER = "2", .DB_SLNO = booking.DB_SLNO, .DBC_CANCEL = "N", .DDC_MHCODE = "01", .DBC_CHARGEABLE = "Y"}}
        Assert.True(diet.saveorupdatedietdetl(booking))
        booking.DBC_REMARKS = "NO SUGAR"
        ' The second argument "Y" saves over the existing master, so only the remarks should
        ' change.
        Assert.True(diet.saveorupdatedietbookmast(booking, "Y"))

        ' The first cell holds a count; 2 matches the two items saved for this booking.
        Dim found As DataTable = diet.checkdiatebookimg(booking)
        Assert.Equal(2, CInt(found.Rows(0)(0)))
        ' Single fails if the update added a second master instead of changing the first.
        Dim mast = TestDb.Rows("SELECT pt_no, ip_no, dbc_remarks FROM dietbookingmast").Rows.Cast(Of DataRow).Single()
        Assert.Equal("P001", mast("pt_no"))
        Assert.Equal("IP001", mast("ip_no"))
        Assert.Equal("NO SUGAR", mast("dbc_remarks"))
    End Sub

    <Fact>
    Public Sub DietParametersAreUpdatedForTheSessionHospitalOnly()
        ' StartPage's argument sets the session hospital, which picks the DIETPARAM row that
        ' UpdateParameters and LoadParameters use.
        TestDb.StartPage("02")
        TestDb.Empty("dietparam", "hospital", "multihospital")
        ' Both hospitals start with "Y" flags, so a change to the wrong row would show.
        TestDb.Exec("INSERT INTO dietparam (dpc_mhcode, dpc_autoapproval, dpc_autodietschedule) VALUES ('01', 'Y', 'Y'), ('02', 'Y', 'Y')")

        Assert.True(New DiataryBLL().UpdateParameters(New Dietarydto With {.DPC_AUTOAPPROVAL = "N", .DPC_AUTODIETSCHEDULE = "N", .DPC_PTDIETCHARGEWITHROOM = "N",
            .DPC_DIETARYLINK_PASTRY = "N", .DPC_BYSTANDERDIETNPO = "N", .DPC_APPROVALWITHOUTDIETGROUP = "N", .DPC_ExtraFoodWithoutMap = "N"}))

        Assert.Equal("N", New DiataryBLL().LoadParameters().Rows(0)("DPC_AUTOAPPROVAL"))
        ' Switching the session to hospital "01" shows that its row kept both "Y" values.
        TestDb.StartPage("01")
        Dim other As DataTable = New DiataryBLL().LoadParameters()
        Assert.Equal(1, other.Rows.Count)
        Assert.Equal("Y", other.Rows(0)("DPC_AUTOAPPROVAL"))
        Assert.Equal("Y", other.Rows(0)("DPC_AUTODIETSCHEDULE"))
    End Sub

End Class
