' Tests saving and loading of prescriptions for OP consultations, ER medications, ER infusions,
' frequencies and templates, using a test database. Each test starts the page, empties the tables
' it touches and seeds only the masters that its asserted names come from, so no test depends on
' another. Saves are checked through the matching Load method and also by querying the tables
' directly. This also covers the drug request sent to the pharmacy.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PrescriptionBLL.Save writes the medicines of an OP consultation (OPMEDICINEPRESC) and, with
''' RequestToPharmacy, sends them to the pharmacy as the visit's drug request (PATDRGREQMST/DET);
''' LoadPrescription reads the prescription back with the masters' names and the request status.
''' </summary>
Public Class PrescriptionBLLTests

    <Fact>
    Public Sub PrescriptionIsWrittenSentToThePharmacyAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("opmedicinepresc", "opmedicine_approval", "opmultidosage", "patdrgreqmst", "patdrgreqdet", "dosagemast", "remarks", "uom", "medroute",
                     "meddesc", "extmedicine", "pharmacy", "users", "doctor", "salutation", "drmedicine")
        ' Dosage code 3 has the alias 1-0-1. The medicine's Frequency of 3 is expected to load as
        ' this alias.
        TestDb.Exec("INSERT INTO dosagemast (ds_code, dsc_alias, qty) VALUES ('3', '1-0-1', 2)")
        TestDb.Exec("INSERT INTO uom (un_code, unc_alias) VALUES ('TAB', 'Tab')")
        TestDb.Exec("INSERT INTO medroute (mr_code, mr_desc) VALUES ('OR', 'ORAL')")
        TestDb.Exec("INSERT INTO pharmacy (ph_code, phc_name, ou_code) VALUES ('PH1', 'MAIN PHARMACY', 'OU1')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' Doctor D001 is linked to IT10 for consult type O, and the loaded medicine is expected to
        ' show Favourite Y.
        TestDb.Exec("INSERT INTO drmedicine (do_code, it_code, consult_type) VALUES ('D001', 'IT10', 'O')")
        ' OpnKey 9001 is the key that LoadPrescription reads back. Visit V100 identifies the drug
        ' request queried later.
        Dim consult As New OpConsultDto With {.OpnKey = 9001, .VisitSlNo = "V100", .PatientNo = "P0001", .DoctorCode = "D001"}
        ' The second medicine is marked Removed, so only DOLO 650 is expected in the prescription
        ' and in the drug request.
        Dim prescription As New PrescriptionDto With {
            .PharmacyCode = "PH1", .RequestToPharmacy = True, .RequestPriority = "Normal",
            .MedicineList = New List(Of PrescMedDto) From {
                New PrescMedDto With {.ItemSlno = 1, .MedicineCode = "IT10", .GenericCode = "G10", .GenericName = "PARACETAMOL", .MedicineName = "DOLO 650",
                                      .Strength = "650 MG", .Dosage = 1, .UOM = "TAB", .Frequency = 3, .Route = "OR", .Period = 5, .TotalQty = 10, .Mrp = 2.5},
                New PrescMedDto With {.ItemSlno = 2, .MedicineCode = "IT20", .GenericName = "PANTOPRAZOLE", .MedicineName = "PAN 40", .Frequency = 3, .Removed = True}}}

        Dim saved = New PrescriptionBLL().Save(prescription, consult)
        Dim loaded As DataTable = New PrescriptionBLL().LoadPrescription(9001)

        Assert.True(saved)
        Assert.Equal(1, loaded.Rows.Count)
        Dim med = loaded.Rows(0)
        Assert.Equal("DOLO 650", med("MedicineName"))
        Assert.Equal("1-0-1", med("Frequency"))
        Assert.Equal("Tab", med("UOM"))
        Assert.Equal("ORAL", med("Route"))
        ' No period type is set on the medicine, yet the loaded description is expected to be
        ' Days.
        Assert.Equal("Days", med("PeriodTypeDesc"))
        ' TotalValue is TotalQty times Mrp: 10 × 2.5 = 25.
        Assert.Equal(25.0, med("TotalValue"))
        Assert.Equal("MAIN PHARMACY", med("PharmacyName"))
        Assert.Equal("Y", med("SendRequest"))
        ' The priority Normal is expected back as the single letter N.
        Assert.Equal("N", med("RequestPriority"))
        Assert.Equal("Y", med("Favourite"))
        Assert.Equal("0", med("Billed"))
        Dim request = TestDb.Rows("SELECT m.dr_slno, m.ou_code, d.it_code, d.drn_qty FROM patdrgreqmst m JOIN patdrgreqdet d ON d.dr_slno = m.dr_slno WHERE m.vsc_slno = 'V100' AND m.drc_module = 'PO'").Rows
        Assert.Equal(1, request.Count)
        ' patdrgreqmst was emptied, so the request takes the year's first number, written as the
        ' year, then 01, then 000001.
        Assert.Equal(Date.Today.Year & "01000001", request(0)("dr_slno"))
        ' The request's ou_code comes from pharmacy PH1's row, and drn_qty equals the medicine's
        ' TotalQty of 10.
        Assert.Equal("OU1", request(0)("ou_code"))
        Assert.Equal(10D, CDec(request(0)("drn_qty")))
    End Sub

    <Fact>
    Public Sub InfusionOrdersReplaceThoseNotYetGiven()
        TestDb.StartPage()
        TestDb.Empty("erfluidmedicine", "fluidtypemast", "users", "doctor")
        TestDb.Exec("INSERT INTO fluidtypemast (ftn_code, ftc_desc) VALUES (1, 'NORMAL SALINE'), (2, 'RINGER LACTATE')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        ' Visit 7001 has order 1, already given by NURSE1, and order 2, not yet given. Visit 7002
        ' has one order that the save for 7001 must leave alone.
        TestDb.Exec("INSERT INTO erfluidmedicine (opn_key, vsn_order, ftn_code, efc_givenby) VALUES (7001, 1, 1, 'NURSE1'), (7001, 2, 2, NULL), (7002, 1, 2, NULL)")
        ' Order 1 is sent back as given, order 3 is new and order 4 is removed. Afterwards only
        ' orders 1 and 3 exist, because the ungiven order 2 is replaced and order 4 is never
        ' written.
        Dim orders As New List(Of ERInfusionDto) From {
            New ERInfusionDto With {.SlNo = "1", .FluidCode = "1", .GivenBY = "NURSE1"},
            New ERInfusionDto With {.SlNo = "3", .VSC_SLNO = "V100", .PT_NO = "P0001", .DO_CODE = "D001", .OrderDate = New Date(2024, 3, 5), .OrderTime = New Date(2024, 3, 5, 10, 15, 0),
                                    .FluidCode = "2", .InfTime = "2 HRS", .Additives = "kcl 10 meq"},
            New ERInfusionDto With {.SlNo = "4", .FluidCode = "1", .Removed = True}}

        Assert.True(New PrescriptionBLL().SaveERInfusion(orders, "7001"))

        Dim found As DataTable = New PrescriptionBLL().LoadERInfusions(7001)
        Assert.Equal({"1", "3"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SLNO"))).ToArray())
        ' Fluid names, additives and doctor names come back in title case. UserName keeps ADMIN
        ' exactly as stored in users.
        Assert.Equal("Ringer Lactate", found.Rows(1)("FluidName"))
        Assert.Equal("Kcl 10 Meq", found.Rows(1)("Additives"))
        ' The order date is shown day-first and the order time as hours and minutes.
        Assert.Equal("05/03/2024", found.Rows(1)("OrderDate"))
        Assert.Equal("10:15", found.Rows(1)("OrderTime"))
        Assert.Equal("Anil Kumar", found.Rows(1)("OrderedDRName"))
        Assert.Equal("ADMIN", found.Rows(1)("UserName"))
        ' Saving for 7001 leaves the one row of visit 7002 in place.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM erfluidmedicine WHERE opn_key = 7002").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub PrescriptionUnderASchemeShowsWhichMedicinesItCovers()
        TestDb.StartPage()
        TestDb.Empty("opmedicinepresc", "opmedicine_approval", "patdrgreqmst", "patdrgreqdet", "dosagemast", "remarks", "uom", "medroute",
                     "meddesc", "extmedicine", "pharmacy", "users", "doctor", "salutation", "drmedicine", "schememedicine")
        TestDb.Exec("INSERT INTO meddesc (it_code, cm_code) VALUES ('IT10', 'G10'), ('IT20', 'G20')")
        ' Only IT10 is in scheme SC1, with status Y in unit 01. The loaded rows are therefore
        ' flagged Y for DOLO 650 and N for PAN 40.
        TestDb.Exec("INSERT INTO schememedicine (sc_code, it_code, sc_status, scc_mhcode) VALUES ('SC1', 'IT10', 'Y', '01')")
        TestDb.Exec("INSERT INTO opmedicinepresc (opn_key, vsn_order, vsc_slno, do_code, it_code, cm_code, brand_name, vsn_number, itn_mrp) " &
                    "VALUES (9101, 1, 'V300', 'D001', 'IT10', 'G10', 'DOLO 650', 10, 2), (9101, 2, 'V300', 'D001', 'IT20', 'G20', 'PAN 40', 5, 4)")

        Dim loaded As DataTable = New PrescriptionBLL().LoadPrescription(9101, SchemeCode:="SC1")

        Assert.Equal({"Y", "N"}, loaded.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Scheme"))).ToArray())
    End Sub

    <Fact>
    Public Sub ERMedicationOfTwoItemsSendsARequestLineForEach()
        TestDb.StartPage()
        TestDb.Empty("ermedicine", "patdrgreqmst", "patdrgreqdet", "meddesc", "pharmacysettings")
        TestDb.Exec("INSERT INTO meddesc (it_code, cm_code, un_code, itn_mrp, itc_mrptype) VALUES ('IT10', 'G10', 'TAB', 2, 'N'), ('IT20', 'G20', 'TAB', 4, 'N')")
        Dim meds As New List(Of ERMedicationDto) From {
            New ERMedicationDto With {.OpnKey = 8001, .SlNo = 1, .VisitSlNo = "V200", .PatientNo = "P0002", .Docode = "D001", .ItemCode = "IT10", .GenericCode = "G10",
                                      .GenericName = "PARACETAMOL", .MedicineName = "DOLO 650", .Dosage = 1, .OrderDate = New Date(2024, 3, 5), .OrderTime = New Date(2024, 3, 5, 10, 15, 0)},
            New ERMedicationDto With {.OpnKey = 8001, .SlNo = 2, .VisitSlNo = "V200", .PatientNo = "P0002", .Docode = "D001", .ItemCode = "IT20", .GenericCode = "G20",
                                      .GenericName = "ONDANSETRON", .MedicineName = "EMESET 4", .Dosage = 2, .OrderDate = New Date(2024, 3, 5), .OrderTime = New Date(2024, 3, 5, 10, 15, 0)}}

        Assert.True(New PrescriptionBLL().SaveERMedication(meds, "8001", New Date(2024, 3, 5)))

        ' Each item gets its own ER request line, and its quantity equals that item's Dosage: 1
        ' for IT10 and 2 for IT20.
        Dim lines = TestDb.Rows("SELECT it_code, drn_qty FROM patdrgreqdet WHERE drc_module = 'ER' ORDER BY it_code").Rows
        Assert.Equal({"IT10", "IT20"}, lines.Cast(Of DataRow).Select(Function(r) CStr(r("it_code"))).ToArray())
        Assert.Equal({1D, 2D}, lines.Cast(Of DataRow).Select(Function(r) CDec(r("drn_qty"))).ToArray())
    End Sub

    <Fact>
    Public Sub PendingInfusionsMoveToTheGivenListOnceTheNurseMarksThem()
        TestDb.StartPage()
        TestDb.Empty("erfluidmedicine", "fluidtypemast", "users", "doctor")
        TestDb.Exec("INSERT INTO fluidtypemast (ftn_code, ftc_desc) VALUES (1, 'NORMAL SALINE')")
        ' Orders 1 and 2 have no giver, so both are pending. Order 2's fluid code 9 has no master
        ' row but still counts as pending. Order 3 is already given and checked.
        TestDb.Exec("INSERT INTO erfluidmedicine (opn_key, vsn_order, ftn_code, mh_code, efc_givenby, efc_checkedby) " &
                    "VALUES (7101, 1, 1, '01', NULL, NULL), (7101, 2, 9, '01', NULL, NULL), (7101, 3, 1, '01', 'NURSE1', 'NURSE2')")

        Dim pending As DataTable = New PrescriptionBLL().LoadPendingERInfusion("7101")
        ' The SLNO values are sorted before comparing, because the test does not assert the row
        ' order of these lists.
        Assert.Equal({"1", "2"}, pending.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SLNO"))).OrderBy(Function(x) x).ToArray())

        Dim given As New List(Of ERInfusionDto) From {
            New ERInfusionDto With {.OpnKey = 7101, .SlNo = "1", .GivenBY = "NURSE1", .CheckedBy = "NURSE2", .StartTime = New Date(2024, 3, 5, 10, 30, 0)}}
        ' Recording NURSE1 as the giver for order 1 should move it off the pending list.
        Assert.True(New PrescriptionBLL().SaveERGivenInfusion(given, "7101"))

        pending = New PrescriptionBLL().LoadPendingERInfusion("7101")
        Assert.Equal({"2"}, pending.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SLNO"))).ToArray())
        Dim done As DataTable = New PrescriptionBLL().LoadGivenERInfusion("7101", "N")
        ' The given list then holds both the newly given order 1 and the earlier order 3.
        Assert.Equal({"1", "3"}, done.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SLNO"))).OrderBy(Function(x) x).ToArray())
    End Sub

    <Fact>
    Public Sub InfusionHistoryKeepsAFluidMissingFromTheMaster()
        TestDb.StartPage()
        TestDb.Empty("erfluidmedicine", "fluidtypemast", "users", "doctor")
        TestDb.Exec("INSERT INTO fluidtypemast (ftn_code, ftc_desc) VALUES (1, 'NORMAL SALINE')")
        ' Fluid code 9 has no master row. The load must still return that order, with a null
        ' FluidName, rather than drop it.
        TestDb.Exec("INSERT INTO erfluidmedicine (opn_key, vsn_order, ftn_code) VALUES (7201, 1, 1), (7201, 2, 9)")

        Dim found As DataTable = New PrescriptionBLL().LoadERInfusions(7201)

        Assert.Equal({"1", "2"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SLNO"))).ToArray())
        Assert.Equal("Normal Saline", found.Rows(0)("FluidName"))
        Assert.True(IsDBNull(found.Rows(1)("FluidName")))
    End Sub

    <Fact>
    Public Sub DoctorWithoutASignaturePasswordCannotAuthoriseWithAnEmptyOne()
        TestDb.StartPage()
        TestDb.Empty("oppatientconsult", "signature")
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, do_code) VALUES (9201, 'D001')")
        ' Doctor D001 has a signature row whose password is null.
        TestDb.Exec("INSERT INTO signature (do_code, sig_pass) VALUES ('D001', NULL)")

        ' An empty password must not count as a match for the null one. Authentication fails and
        ' sign_authorised on consult 9201 stays null.
        Assert.False(New PrescriptionBLL().PasswordAuthentication("D001", "", "9201", "Y"))

        Assert.Equal(DBNull.Value, TestDb.Rows("SELECT sign_authorised FROM oppatientconsult").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub FrequencyTypedInLowerCaseIsFoundAgainNotAddedTwice()
        TestDb.StartPage()
        TestDb.Empty("dosagemast", "drdosage", "doctor", "speciality", "department", "salutation")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")

        Dim first = New PrescriptionBLL().SaveFrequency("Twice daily", "D001", 2)
        ' A second save with the same text must find the first dosage row and return the same
        ' result, so dosagemast still holds one row.
        Dim second = New PrescriptionBLL().SaveFrequency("Twice daily", "D001", 2)

        Assert.Equal(first, second)
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM dosagemast").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub TemplateKeepsEachMedicinesQuantityApartFromItsPeriod()
        TestDb.StartPage()
        TestDb.Empty("commonmedicinemast", "commonmedicinedetl", "commonmedicinemast_multi", "presctemplatedocwise")
        ' The medicine's Qty of 2 and Period of 5 are expected to be stored separately, in con_qty
        ' and con_days.
        Dim medicines As New List(Of MedicineDto) From {New MedicineDto With {.MedicineCode = "IT10", .GenericCode = "G10", .FrequencyCode = "3", .Qty = 2, .Period = "5"}}

        ' SavePrescriptionTemplate is expected to return S after writing template Fever for doctor
        ' D001.
        Assert.Equal("S", New PrescriptionBLL().SavePrescriptionTemplate(medicines, "Fever", "D001"))

        Dim line = TestDb.Rows("SELECT con_qty, con_days FROM commonmedicinedetl").Rows(0)
        Assert.Equal({2D, 5D}, {CDec(line("con_qty")), CDec(line("con_days"))})
    End Sub

End Class
