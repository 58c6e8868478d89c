' Tests the save paths of IPMedicineRequestBLL on the test database. The first test takes a number
' from GetMedRequestNumber, saves with it, then lists the request and reads its lines back by that
' number. Two others pre-insert a head under the number they will submit, to show how a collision
' is handled. The last sends a line whose pharmacy differs from the head's. Each request is a head
' DTO plus a list of line DTOs of the same type, and every save path returns the number it
' actually used.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IPMedicineRequestBLL: a ward nurse requests medicines for an admitted patient from the pharmacy:
''' the request takes the next number (GEN_MED_REQ_SLNO), is saved as PATDRGREQMST/DET from the
''' nursing station, listed for the admission (GetMedReqMasterDetailsByIpNo) and its lines read
''' back with names, generics and amounts (GetAllDataFromDetails); a number already taken
''' (PR_PATDRGREQMAST) makes the save take the next one.
''' </summary>
Public Class IPMedicineRequestBLLTests

    <Fact>
    Public Sub WardRequestIsSavedListedAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("patdrgreqmst", "patdrgreqdet", "doctor", "pharmacy", "users", "meddesc", "medgencomb")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO pharmacy (ph_code, phc_name) VALUES ('PH1', 'MAIN PHARMACY')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO medgencomb (cm_code, cmc_desc) VALUES ('G1', 'PARACETAMOL')")
        ' The item is linked to generic G1, which is how the Generic column gets PARACETAMOL.
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, cm_code, itn_strip, itn_pack, itc_mrptype, itn_breakqty) VALUES ('IT1', 'DOLO 650', 'G1', 1, 1, 'N', 1)")
        Dim requests As New IPMedicineRequestBLL

        ' The number is drawn for hospital code "01", the same value that the head and the lines
        ' carry as MultiHospitalCode.
        Dim requestNo = requests.GetMedRequestNumber("01")
        Dim request As New IPMedicineRequestDto With {.ReqNo = requestNo, .PatientNo = "P1", .IPNo = "IP1", .DoCode = "D001", .PhCode = "PH1", .OUCode = "OU1",
            .PriorityStat = "H", .DisReqStat = "N", .UserCode = "ADMN", .MultiHospitalCode = "01", .paymentMode = "CR"}
        ' With Loose at 0 and a unit amount of 2.5, the 10 units give the expected line amount of
        ' 10 × 2.5 = 25.
        Dim line As New IPMedicineRequestDto With {.MedicineCode = "IT1", .Qty = 10, .Loose = 0, .UnitAmount = 2.5, .SaveOrder = 1, .MultiHospitalCode = "01"}
        Dim saved = requests.SaveMedicineRequest(request, New List(Of IPMedicineRequestDto) From {line})
        Dim listed As DataTable = requests.GetMedReqMasterDetailsByIpNo("IP1")
        Dim lines As DataTable = requests.GetAllDataFromDetails(requestNo)

        ' Here the first number is the current year, followed by 01, then 000001.
        Assert.Equal(Date.Today.Year & "01000001", requestNo)
        Assert.Equal(requestNo, saved)
        Assert.Equal(1, listed.Rows.Count)
        Assert.Equal(requestNo, listed.Rows(0)("ReqNo"))
        Assert.Equal("ANIL KUMAR", listed.Rows(0)("DoctorName"))
        Assert.Equal("MAIN PHARMACY", listed.Rows(0)("PharmacyName"))
        ' This save path sets Drc_Module to NS; the common-package path stores whatever module it
        ' is given instead.
        Assert.Equal("NS", listed.Rows(0)("Drc_Module"))
        ' A newly saved request is not yet billed.
        Assert.Equal("N", listed.Rows(0)("billed"))
        Assert.Equal(1, lines.Rows.Count)
        Assert.Equal("DOLO 650", lines.Rows(0)("Medicine"))
        Assert.Equal("PARACETAMOL", lines.Rows(0)("Generic"))
        Assert.Equal(10D, lines.Rows(0)("Qty"))
        Assert.Equal(25D, CDec(lines.Rows(0)("Amount")))
    End Sub

    <Fact>
    Public Sub RequestUnderATakenNumberIsSavedUnderTheNext()
        TestDb.StartPage()
        TestDb.Empty("patdrgreqmst", "patdrgreqdet")
        Dim taken = Date.Today.Year & "01000001"
        ' A head with the same number already exists for another admission, IP9.
        TestDb.Exec("INSERT INTO patdrgreqmst (dr_slno, ip_no) VALUES ($1, 'IP9')", taken)
        Dim request As New IPMedicineRequestDto With {.ReqNo = taken, .PatientNo = "P1", .IPNo = "IP1", .DoCode = "D001", .PhCode = "PH1", .OUCode = "OU1",
            .PriorityStat = "H", .DisReqStat = "N", .UserCode = "ADMN", .MultiHospitalCode = "01", .paymentMode = "CR"}
        Dim line As New IPMedicineRequestDto With {.MedicineCode = "IT1", .Qty = 10, .Loose = 0, .UnitAmount = 2.5, .SaveOrder = 1, .MultiHospitalCode = "01"}

        ' The save does not fail on the collision. It moves on to the number ending 000002 and
        ' returns it, so callers must use the returned value rather than ReqNo.
        Dim saved = New IPMedicineRequestBLL().SaveMedicineRequest(request, New List(Of IPMedicineRequestDto) From {line})

        Dim nextNo = Date.Today.Year & "01000002"
        Assert.Equal(nextNo, saved)
        Dim heads = TestDb.Rows("SELECT dr_slno, ip_no FROM patdrgreqmst ORDER BY dr_slno")
        ' The existing head for IP9 is left unchanged, and the new head for IP1 follows it.
        Assert.Equal({taken, "IP9", nextNo, "IP1"}, {heads.Rows(0)(0), heads.Rows(0)(1), heads.Rows(1)(0), heads.Rows(1)(1)})
        ' The detail row is written under the new number, so the head and its lines stay joined.
        Assert.Equal(nextNo, TestDb.Rows("SELECT dr_slno FROM patdrgreqdet").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub CasualtyRequestUnderATakenNumberKeepsItsVisitAndModule()
        TestDb.StartPage()
        TestDb.Empty("patdrgreqmst", "patdrgreqdet")
        Dim taken = Date.Today.Year & "01000001"
        TestDb.Exec("INSERT INTO patdrgreqmst (dr_slno, ip_no) VALUES ($1, 'IP9')", taken)
        Dim request As New IPMedicineRequestDto With {.ReqNo = taken, .PatientNo = "P1", .IPNo = "IP1", .DoCode = "D001", .PhCode = "PH1", .OUCode = "OU1",
            .PriorityStat = "H", .DisReqStat = "N", .UserCode = "ADMN", .MultiHospitalCode = "01", .paymentMode = "CR", .VSC_SLNO = "V1"}
        Dim line As New IPMedicineRequestDto With {.MedicineCode = "IT1", .Qty = 10, .Loose = 0, .UnitAmount = 2.5, .SaveOrder = 1, .MultiHospitalCode = "01"}

        ' CA is written to the head as its module in place of the nursing-station value.
        Dim saved = New IPMedicineRequestBLL().SaveMedicineRequestForCommonPackage(request, New List(Of IPMedicineRequestDto) From {line}, "CA")

        Assert.Equal(Date.Today.Year & "01000002", saved)
        Dim head = TestDb.Rows("SELECT vsc_slno, drc_module FROM patdrgreqmst WHERE dr_slno = $1", saved)
        Assert.Equal({"V1", "CA"}, {head.Rows(0)(0), head.Rows(0)(1)})
    End Sub

    <Fact>
    Public Sub LineMovedToAnotherPharmacyKeepsItsLooseQuantity()
        TestDb.StartPage()
        TestDb.Empty("patdrgreqmst", "patdrgreqdet", "applog")
        Dim request As New IPMedicineRequestDto With {.ReqNo = "R1", .PatientNo = "P1", .IPNo = "IP1", .DoCode = "D001", .PhCode = "PH1", .OUCode = "OU1",
            .PriorityStat = "H", .DisReqStat = "N", .UserCode = "ADMN", .MultiHospitalCode = "01", .paymentMode = "CR"}
        ' The line asks for pharmacy PH2 while the head names PH1, and it carries 10 units plus 5
        ' loose.
        Dim line As New IPMedicineRequestDto With {.PhCode = "PH2", .MedicineCode = "IT2", .Qty = 10, .Loose = 5, .UnitAmount = 2.5, .SaveOrder = 1, .MultiHospitalCode = "01"}

        Assert.Equal("R1", New IPMedicineRequestBLL().SaveMedicineRequestPMR(request, New List(Of IPMedicineRequestDto) From {line}))

        Dim moved = TestDb.Rows("SELECT m.ph_code, d.drn_qty, d.drn_loose FROM patdrgreqdet d JOIN patdrgreqmst m ON m.dr_slno = d.dr_slno WHERE d.it_code = 'IT2'")
        Assert.Equal(1, moved.Rows.Count)
        ' The line is found under a head with ph_code PH2, with both its quantity and its loose
        ' quantity intact.
        Assert.Equal({"PH2", 10D, 5D}, {moved.Rows(0)(0), moved.Rows(0)(1), moved.Rows(0)(2)})
    End Sub

End Class
