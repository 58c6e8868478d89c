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
        TestDb.Exec("INSERT INTO dosagemast (ds_code, dsc_alias, qty) VALUES ('3', '1-0-1', 2)")
        TestDb.Exec("INSERT INTO uom (un_code, unc_alias) VALUES ('TAB', 'Tab')")
        TestDb.Exec("INSERT INTO medroute (mr_code, mr_desc) VALUES ('OR', 'ORAL')")
        TestDb.Exec("INSERT INTO pharmacy (ph_code, phc_name, ou_code) VALUES ('PH1', 'MAIN PHARMACY', 'OU1')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO drmedicine (do_code, it_code, consult_type) VALUES ('D001', 'IT10', 'O')")
        Dim consult As New OpConsultDto With {.OpnKey = 9001, .VisitSlNo = "V100", .PatientNo = "P0001", .DoctorCode = "D001"}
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
        Assert.Equal("Days", med("PeriodTypeDesc"))
        Assert.Equal(25.0, med("TotalValue"))
        Assert.Equal("MAIN PHARMACY", med("PharmacyName"))
        Assert.Equal("Y", med("SendRequest"))
        Assert.Equal("N", med("RequestPriority"))
        Assert.Equal("Y", med("Favourite"))
        Assert.Equal("0", med("Billed"))
        Dim request = TestDb.Rows("SELECT m.dr_slno, m.ou_code, d.it_code, d.drn_qty FROM patdrgreqmst m JOIN patdrgreqdet d ON d.dr_slno = m.dr_slno WHERE m.vsc_slno = 'V100' AND m.drc_module = 'PO'").Rows
        Assert.Equal(1, request.Count)
        Assert.Equal(Date.Today.Year & "01000001", request(0)("dr_slno"))
        Assert.Equal("OU1", request(0)("ou_code"))
        Assert.Equal(10D, CDec(request(0)("drn_qty")))
    End Sub

End Class
