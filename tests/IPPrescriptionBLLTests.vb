' Tests IPPrescriptionBLL against the test database. The helpers Medicine and Visit build a
' prescription line and a new inpatient visit. PutMasters seeds the lookup tables whose codes the
' line uses (dosage 3, unit TAB, route OR, pharmacy PH1), so LoadPrescription can turn those codes
' into display text. Save fills OpnKey on the visit, and the read-back then uses it. The later
' tests seed ipmedicinepresc, patdrugiven or outpatient tables directly to check the helper
' queries on their own.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IPPrescriptionBLL.Save: a doctor prescribes for an admitted patient: the visit is saved when
''' new, the medicines go to IPMEDICINEPRESC and, sent to the pharmacy, to one drug request
''' (PATDRGREQMST/DET, GEN_MED_REQ_SLNO); LoadPrescription reads the visit's medicines back. A
''' removed medicine is discontinued and no longer listed.
''' </summary>
Public Class IPPrescriptionBLLTests

    Private Function Medicine(ByVal code As String, ByVal name As String) As IPPrescMedDto
        ' Frequency 3 matches dosagemast code 3, while Route OR and UOM TAB match the seeded
        ' masters. TotalQty 15 is 1 per dose × 3 a day × 5 days.
        Return New IPPrescMedDto With {.MedicineCode = code, .MedicineName = name, .GenericCode = "G1", .GenericName = "PARACETAMOL", .ItemSlno = 1,
            .Strength = "650MG", .Dosage = 1, .UOM = "TAB", .Frequency = 3, .Route = "OR", .Remarks = "AFTER FOOD", .Period = 5, .PeriodType = "D", .TotalQty = 15, .Mrp = 2}
    End Function

    Private Function Visit() As IPConsultDto
        Return New IPConsultDto With {.VisitSlNo = "IP1", .PatientNo = "P1", .DoctorCode = "D001", .VisitDate = Date.Now, .CVSlno = "", .TRSlno = ""}
    End Function

    Private Sub PutMasters()
        TestDb.Empty("ipmedicinepresc", "ippatientconsult", "patdrgreqmst", "patdrgreqdet", "dosagemast", "uom", "medroute", "meddesc", "extmedicine",
                     "doctor", "medgencomb", "users", "pharmacy")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' ds_code 3 has the alias 1-1-1, which LoadPrescription shows in place of the numeric
        ' frequency.
        TestDb.Exec("INSERT INTO dosagemast (ds_code, dsc_alias, qty) VALUES ('3', '1-1-1', 3)")
        TestDb.Exec("INSERT INTO uom (un_code, unc_alias) VALUES ('TAB', 'Tab')")
        TestDb.Exec("INSERT INTO medroute (mr_code, mr_desc) VALUES ('OR', 'ORAL')")
        ' Pharmacy PH1 belongs to outlet OU1, which becomes the drug request's ou_code.
        TestDb.Exec("INSERT INTO pharmacy (ph_code, ou_code) VALUES ('PH1', 'OU1')")
    End Sub

    <Fact>
    Public Sub PrescriptionIsSavedRequestedAndReadBack()
        TestDb.StartPage()
        PutMasters()
        Dim visit = Me.Visit()
        ' RequestToPharmacy is True, which produces the drug request checked below;
        ' RequestPriority is given as the word High.
        Dim prescription As New IPPrescriptionDto With {.VisitNo = "IP1", .PatientNo = "P1", .Docode = "D001", .PharmacyCode = "PH1", .RequestToPharmacy = True,
            .RequestPriority = "High", .MhCode = "01", .MedicineList = New List(Of IPPrescMedDto) From {Medicine("IT1", "DOLO 650")}}

        Assert.True(New IPPrescriptionBLL().Save(prescription, visit))
        Dim found As DataTable = New IPPrescriptionBLL().LoadPrescription(visit.OpnKey)

        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("DOLO 650", found.Rows(0)("MedicineName"))
        ' Frequency, route and unit come back as the master aliases rather than the stored codes.
        Assert.Equal("1-1-1", found.Rows(0)("Frequency"))
        Assert.Equal("ORAL", found.Rows(0)("Route"))
        Assert.Equal("Tab", found.Rows(0)("UOM"))
        Assert.Equal("ANIL KUMAR", found.Rows(0)("doctorname"))
        Assert.Equal("True", found.Rows(0)("SendRequest"))
        Assert.Equal(Date.Today.Year & "01000001", prescription.DrgReqNo)
        Dim request = TestDb.Rows("SELECT m.ip_no, m.ou_code, m.drc_priority, d.it_code, d.drn_qty FROM patdrgreqmst m JOIN patdrgreqdet d ON d.dr_slno = m.dr_slno")
        Assert.Equal(1, request.Rows.Count)
        Assert.Equal("OU1", request.Rows(0)("ou_code"))
        ' The priority word High is stored on the request head as H.
        Assert.Equal("H", request.Rows(0)("drc_priority"))
        ' drn_qty carries the line's TotalQty of 15.
        Assert.Equal(15D, request.Rows(0)("drn_qty"))
    End Sub

    <Fact>
    Public Sub RemovedMedicineIsDiscontinuedAndNoLongerListed()
        TestDb.StartPage()
        PutMasters()
        Dim visit = Me.Visit()
        Dim dolo = Medicine("IT1", "DOLO 650"), pantop = Medicine("IT2", "PANTOP 40")
        Dim prescription As New IPPrescriptionDto With {.VisitNo = "IP1", .PatientNo = "P1", .Docode = "D001", .MhCode = "01",
            .MedicineList = New List(Of IPPrescMedDto) From {dolo, pantop}}
        ' The first save stores both medicines; the second save of the same DTO carries the
        ' removal of PANTOP.
        Call New IPPrescriptionBLL().Save(prescription, visit)
        pantop.Removed = True
        pantop.RemoveRemarks = "GASTRITIS SETTLED"

        Assert.True(New IPPrescriptionBLL().Save(prescription, visit))

        Assert.Equal({"DOLO 650"}, New IPPrescriptionBLL().LoadPrescription(visit.OpnKey).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MedicineName"))).ToArray())
        Dim stopped = TestDb.Rows("SELECT imc_status, imc_removerem, imc_discontuscode FROM ipmedicinepresc WHERE it_code = 'IT2'")
        Assert.Equal("N", stopped.Rows(0)("imc_status"))
        Assert.Equal("GASTRITIS SETTLED", stopped.Rows(0)("imc_removerem"))
        Assert.Equal("ADMN", stopped.Rows(0)("imc_discontuscode"))
    End Sub

    <Fact>
    Public Sub NextOrderFollowsTheLargerOfRegularAndVerbalOrders()
        TestDb.StartPage()
        TestDb.Empty("ipmedicinepresc", "ipmedicinepresc_verbalorder")
        ' IP1 has regular order 4, while IP2 has a larger 9 that must be ignored.
        TestDb.Exec("INSERT INTO ipmedicinepresc (vsc_slno, vsn_order) VALUES ('IP1', 4), ('IP2', 9)")
        TestDb.Exec("INSERT INTO ipmedicinepresc_verbalorder (ip_no, vsn_order) VALUES ('IP1', 7)")

        ' The verbal order 7 is larger than the regular 4, so the result is 7; IP2's 9 plays no
        ' part.
        Assert.Equal(7, New IPPrescriptionBLL().GetMax_VsnOrder("IP1"))
    End Sub

    <Fact>
    Public Sub ScheduleIsFreeUntilADoseIsRecordedAtOrAfterIt()
        TestDb.StartPage()
        TestDb.Empty("patdrugiven")
        Dim due = Date.Now.AddHours(-1)

        ' No dose has been recorded yet, so the slot due an hour ago counts as free (True).
        Assert.True(New IPPrescriptionBLL().GetSchedulecount("IP1", "IT1", due))
        TestDb.Exec("INSERT INTO patdrugiven (ip_no, it_code, ptd_date) VALUES ('IP1', 'IT1', now())")
        ' A dose recorded now, after the due time, makes the slot taken (False).
        Assert.False(New IPPrescriptionBLL().GetSchedulecount("IP1", "IT1", due))
    End Sub

    <Fact>
    Public Sub CourseDayCountsFromTheLatestPrescriptionsStart()
        TestDb.StartPage()
        TestDb.Empty("ipmedicinepresc")
        TestDb.Exec("INSERT INTO ipmedicinepresc (vsc_slno, it_code, opn_key, adv_status, imd_prescstartdate) VALUES ('IP1', 'IT1', 5, 0, current_date - 2)")

        ' The start day itself is counted: two days ago, yesterday and today give 3.
        Assert.Equal(3.0, New IPPrescriptionBLL().GetMedicienStatuscount("IP1", "IT1"))
    End Sub

    <Fact>
    Public Sub MedicineWithoutTotalQuantityOrEndDateIsStillListed()
        TestDb.StartPage()
        PutMasters()
        TestDb.Empty("patdrugiven", "drmedicine")
        ' This row sets no total quantity and no end date.
        TestDb.Exec("INSERT INTO ipmedicinepresc (vsc_slno, opn_key, vsn_order, it_code, brand_name, do_code, pdc_slno, itn_mrp, vsd_date) VALUES ('IP1', 5, 1, 'IT1', 'DOLO 650', 'D001', 'PD1', 2, now())")
        TestDb.Exec("INSERT INTO patdrugiven (ip_no, it_code, pdc_slno, ptc_given) VALUES ('IP1', 'IT1', 'PD1', 'Y')")

        ' An opn key of 0 together with the admission number lists by admission, which finds the
        ' row stored under opn_key 5.
        Dim found As DataTable = New IPPrescriptionBLL().LoadPrescription(0, "IP1")

        Assert.Equal(1, found.Rows.Count)
        ' With no total quantity, the total value is 0 and the row is still listed.
        Assert.Equal(0.0, found.Rows(0)("TotalValue"))
    End Sub

    <Fact>
    Public Sub OutpatientMedicineOfTodaysVisitCarriesTheVisitsDate()
        TestDb.StartPage()
        PutMasters()
        TestDb.Empty("opmedicinepresc", "oppatientconsult", "visitmast", "drmedicine")
        ' The visit was an hour ago, which near midnight falls on the previous day; that is why
        ' the expected date below is computed the same way.
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, pt_no, vsd_date) VALUES ('V1', 'P1', now() - interval '1 hour')")
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, pt_no, do_code) VALUES (8, 'V1', 'P1', 'D001')")
        TestDb.Exec("INSERT INTO opmedicinepresc (opn_key, vsc_slno, pt_no, do_code, vsn_order, it_code, brand_name, vsn_number) VALUES (8, 'V1', 'P1', 'D001', 1, 'IT1', 'DOLO 650', 15)")

        Dim found As DataTable = New IPPrescriptionBLL().LoadOPPrescriptions("P1", "D001")

        Assert.Equal(1, found.Rows.Count)
        ' PrescDate is the visit's date from visitmast, since the opmedicinepresc row carries no
        ' date of its own.
        Assert.Equal(Date.Now.AddHours(-1).Date, CDate(found.Rows(0)("PrescDate")))
    End Sub

End Class
