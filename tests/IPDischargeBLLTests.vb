' Drives IPDischargeBLL through saves and reads against seeded admissions, beds, wards and lookup
' tables, then checks the stored rows. Prescription and Consult build the inputs: one IT1 medicine
' for the given quantity, plus the ward advice. Several tests add a second medicine or pharmacy
' flags on top of them. The pharmacy cases compare request details across two saves, or against
' bills already recorded, so the order of the calls inside each test matters.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IPDischargeBLL.SaveDischargePrescription: the discharge summary of the admission
''' (DISCHARGESUMMARY, with the next DS_SLNO, the ward's bed and the advice) and its medicines
''' (DISCHARGEMEDICINE); GetDischargeMedicines reads them back with dosage, route and price.
''' Saving again rewrites the same summary's medicines.
''' </summary>
Public Class IPDischargeBLLTests

    ''' <summary>
    ''' Only the quantity varies, so two saves with different quantities show whether the second
    ''' save replaced the medicine or added another.
    ''' </summary>
    Private Function Prescription(ByVal qty As Double) As IPPrescriptionDto
        Dim medicine As New IPPrescMedDto With {.MedicineCode = "IT1", .MedicineName = "DOLO 650", .GenericCode = "G1", .GenericName = "PARACETAMOL",
            .TotalQty = qty, .Period = 5, .PeriodType = "D", .Frequency = 3, .FrequencyDesc = "1-1-1", .Dosage = 1, .Route = "OR", .RouteDesc = "ORAL",
            .Remarks = "AFTER FOOD", .Strength = "650MG", .UOM = "TAB", .Mrp = 2, .MhCode = "01", .PrescDate = Date.Today.AddHours(9), .UserCode = "ADMN"}
        ' RequestToPharmacy is False here, so the plain saves create no drug request. The pharmacy
        ' tests switch it on themselves.
        Return New IPPrescriptionDto With {.VisitNo = "IP1", .PatientNo = "P1", .Docode = "D001", .UserCode = "ADMN", .MhCode = "01",
            .RequestToPharmacy = False, .MedicineList = New List(Of IPPrescMedDto) From {medicine}}
    End Function

    ''' <summary>
    ''' The advice text is expected to reach dischargesummary.dsc_advice.
    ''' </summary>
    Private Function Consult() As IPConsultDto
        Return New IPConsultDto With {.VisitSlNo = "IP1", .PatientNo = "P1", .DoctorCode = "D001", .VisitDate = Date.Today.AddHours(9),
            .IPOthrAdvice = "REST FOR A WEEK", .CVSlno = "", .TRSlno = ""}
    End Function

    <Fact>
    Public Sub DischargeMedicinesAreSavedUnderTheSummaryAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "bed", "nurstation", "dischargesummary", "dischargemedicine", "dischargemultidosage", "dsotheradvice", "dosagemast",
                     "medroute", "meddesc", "uom", "patdrgreqmst", "patdrgreqdet")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, bd_code, ipc_curstatus) VALUES ('IP1', 'P1', 'B1', 'ADM')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'NS1')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_alias, ou_code) VALUES ('NS1', 'WA', 'OU1')")
        ' ds_code 3 matches the medicine's Frequency of 3, so the read-back shows "THRICE DAILY".
        ' Route 'OR' likewise resolves to ORAL.
        TestDb.Exec("INSERT INTO dosagemast (ds_code, dsc_desc, qty, duration) VALUES (3, 'THRICE DAILY', 3, 1)")
        TestDb.Exec("INSERT INTO medroute (mr_code, mr_desc) VALUES ('OR', 'ORAL')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itn_mrp, itn_qty) VALUES ('IT1', 2, 10)")
        TestDb.Exec("INSERT INTO uom (un_code, unc_alias) VALUES ('TAB', 'Tab')")
        ' summaryNo is filled by the first save and passed back unchanged to the second, so both
        ' saves target the same summary.
        Dim summaryNo As Long

        Assert.True(New IPDischargeBLL().SaveDischargePrescription(Prescription(15), Consult(), Nothing, summaryNo))
        Assert.True(New IPDischargeBLL().SaveDischargePrescription(Prescription(10), Consult(), Nothing, summaryNo))
        Dim medicines As DataTable = New IPDischargeBLL().GetDischargeMedicines("IP1", "P1")

        ' On an empty dischargesummary table the first DS_SLNO is 1. The single medicine row with
        ' quantity 10 shows that the second save replaced the 15, not added to it.
        Assert.Equal(1L, summaryNo)
        Assert.Equal(1, medicines.Rows.Count)
        Assert.Equal("DOLO 650", medicines.Rows(0)("MedicineName"))
        Assert.Equal(10D, medicines.Rows(0)("Total_Qty"))
        Assert.Equal("THRICE DAILY", medicines.Rows(0)("Frequency"))
        Assert.Equal("ORAL", medicines.Rows(0)("Route"))
        ' PeriodType "D" is read back as "Days", and an unbilled medicine shows Billed as "0".
        Assert.Equal("Days", medicines.Rows(0)("PeriodTypeDesc"))
        Assert.Equal("0", medicines.Rows(0)("Billed"))
        Dim summary = TestDb.Rows("SELECT bdc_no, nsc_alias, dsc_advice, do_code FROM dischargesummary")
        Assert.Equal(1, summary.Rows.Count)
        Assert.Equal("101", summary.Rows(0)("bdc_no"))
        Assert.Equal("WA", summary.Rows(0)("nsc_alias"))
        Assert.Equal("REST FOR A WEEK", summary.Rows(0)("dsc_advice"))
        ' Saving the summary moves the admission's status from ADM to DSP.
        Assert.Equal("DSP", TestDb.Rows("SELECT ipc_curstatus FROM ipadmiss").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub StoppedMedicineIsLeftOutOfTheNewPharmacyRequest()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "bed", "nurstation", "dischargesummary", "dischargemedicine", "dischargemultidosage", "dsotheradvice", "patdrgreqmst", "patdrgreqdet", "pharmacy")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, bd_code, ipc_curstatus) VALUES ('IP1', 'P1', 'B1', 'ADM')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'NS1')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_alias, ou_code) VALUES ('NS1', 'WA', 'OU1')")
        ' Each call builds IT1 for 10 and IT2 for 20, with IT2 marked Removed when stopped is
        ' True. Both medicines carry the given request number and are sent to pharmacy PH1.
        Dim toPharmacy = Function(reqNo As String, stopped As Boolean)
                             Dim presc = Prescription(10)
                             Dim second = Prescription(20).MedicineList(0)
                             second.MedicineCode = "IT2"
                             second.Removed = stopped
                             presc.MedicineList.Add(second)
                             For Each m In presc.MedicineList
                                 m.RequestToPharmacy = True
                                 m.DrgReqNo = reqNo
                             Next
                             presc.RequestToPharmacy = True
                             presc.PharmacyCode = "PH1"
                             presc.RequestPriority = "ROUTINE"
                             Return presc
                         End Function
        ' The first save passes no request number and is expected to be given this one. The next
        ' save's request ends in 000002.
        Dim firstReq = Date.Today.Year & "01000001"

        Assert.True(New IPDischargeBLL().SaveDischargePrescription(toPharmacy("", False), Consult()))
        ' The second save refers to the first request and stops IT2.
        Assert.True(New IPDischargeBLL().SaveDischargePrescription(toPharmacy(firstReq, True), Consult()))

        ' The new request holds only IT1. IT2 also appears in no request row at all, so its row
        ' from the first request is gone as well.
        Assert.Equal({"IT1"}, TestDb.Rows("SELECT it_code FROM patdrgreqdet WHERE dr_slno = $1", Date.Today.Year & "01000002").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM patdrgreqdet WHERE it_code = 'IT2'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub LabInvestigationWithoutSubCodeIsReadBackAndAnotherTypeIsNotSaved()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "dischargesummary", "dischargeinvgst", "dischargeinvgst_rad")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ipc_curstatus) VALUES ('IP1', 'P1', 'ADM')")
        Dim summary As New DischargeDiagnosisMastDto With {.IPNO = "IP1", .PT_NO = "P1", .DO_CODE = "D001", .US_CODE = "ADMN", .IPD_date = Date.Today, .IPD_disc = Date.Today}
        ' Only the LAB row is expected to be stored. The row with an empty TestType is not saved,
        ' which the count of 1 in dischargeinvgst confirms.
        Dim lab As New IPDischargeInvgstDto With {.TestType = "LAB", .BMC_SLNO = "B1", .BMC_CNT = "1", .PD_CODE = "CBC", .PGC_DESC = "HAEMOGRAM", .PG_CODE = "HA",
            .BMD_COLL = Date.Today.AddHours(8), .PDN_ORDER = 1, .ImpIvstgn = "N"}
        Dim other As New IPDischargeInvgstDto With {.TestType = "", .BMC_SLNO = "B2", .PD_CODE = "ECG", .BMD_COLL = Date.Today.AddHours(9), .PDN_ORDER = 2}

        Assert.True(New IPDischargeBLL().SaveDischargeInvgst(New List(Of IPDischargeInvgstDto) From {lab, other}, summary))
        Dim converted As DataTable = New IPDischargeBLL().GetConvertedDischargeInvestigation(1, "LAB")

        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM dischargeinvgst").Rows(0)(0))
        Assert.Equal(1, converted.Rows.Count)
        ' A lab test saved without a sub code reads back with TSC_PDCODESUB as an empty string.
        Assert.Equal({"B1", "1", "CBC", ""}, {converted.Rows(0)("bmc_slno"), converted.Rows(0)("bmc_cnt"), converted.Rows(0)("pd_code"), converted.Rows(0)("TSC_PDCODESUB")})
    End Sub

    <Fact>
    Public Sub ScheduleQuantityCheckRequestsOnlyTheMedicineItsBillsDoNotCover()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "bed", "nurstation", "dischargesummary", "dischargemedicine", "dischargemultidosage", "dsotheradvice", "patdrgreqmst", "patdrgreqdet",
                     "pharmacy", "hospital", "clinicalparam", "opparam_multi", "outlet", "pbillmast", "pbilldetl", "patdrugiven")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, bd_code, ipc_curstatus) VALUES ('IP1', 'P1', 'B1', 'ADM')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'NS1')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_alias, ou_code) VALUES ('NS1', 'WA', 'OU1')")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name) VALUES ('01', 'GENERAL HOSPITAL')")
        ' The 'Y' flag turns on the quantity check for hospital 01 during this save only.
        TestDb.Exec("INSERT INTO clinicalparam (mh_code, cpc_medreqqtycheck) VALUES ('01', 'Y')")
        TestDb.Exec("INSERT INTO opparam_multi (mh_code) VALUES ('01')")
        ' IT1 was requested before and 30 were billed, none given yet: that covers the 10 asked now
        TestDb.Exec("INSERT INTO patdrgreqmst (dr_slno, ip_no) VALUES ('R0', 'IP1')")
        TestDb.Exec("INSERT INTO patdrgreqdet (dr_slno, it_code, drn_qty) VALUES ('R0', 'IT1', 30)")
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, ip_no) VALUES ('PB1', 'IP1')")
        TestDb.Exec("INSERT INTO pbilldetl (bmc_slno, it_code, bdn_qty) VALUES ('PB1', 'IT1', 30)")
        ' IT2 for 20 is put first and has no bills. IT1 for 10 is already covered by the 30 billed
        ' against request R0.
        Dim presc = Prescription(10)
        Dim notBilled = Prescription(20).MedicineList(0)
        notBilled.MedicineCode = "IT2"
        presc.MedicineList.Insert(0, notBilled)
        For Each m In presc.MedicineList
            m.RequestToPharmacy = True
        Next
        presc.RequestToPharmacy = True
        presc.PharmacyCode = "PH1"
        presc.RequestPriority = "ROUTINE"

        Try
            Assert.True(New IPDischargeBLL().SaveDischargePrescription(presc, Consult()))

            ' Only IT2 reaches a new request. The new request is told apart from R0 by its number.
            Assert.Equal({"IT2"}, TestDb.Rows("SELECT it_code FROM patdrgreqdet WHERE dr_slno <> 'R0'").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Finally
            ' Because the clean-up sits in Finally, it also runs when an assert above fails.
            TestDb.Empty("clinicalparam", "opparam_multi")   ' the other saves here run without the check
        End Try
    End Sub

    <Fact>
    Public Sub DoctorsWithoutASalutationAreShownAsDrOnTheSummary()
        TestDb.StartPage()
        ' The salutation table is emptied, so the doctor has no salutation and the names fall back
        ' to "Dr. ".
        TestDb.Empty("dischargesummary", "patient", "deathregmast", "doctor", "salutation")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO dischargesummary (ds_slno, ip_no, pt_no, preparedcode, signedcode, approvedcode) VALUES (1, 'IP1', 'P1', 'D001', 'D001', 'D001')")

        ' All three codes point to D001, so the preparing, signing and approving names must each
        ' come out as "Dr. ANIL KUMAR".
        Dim summary As DataTable = New IPDischargeBLL().GetDischargeSummary("P1", "IP1", 1)

        Assert.Equal({"Dr. ANIL KUMAR", "Dr. ANIL KUMAR", "Dr. ANIL KUMAR"}, {summary.Rows(0)("prepareddrname"), summary.Rows(0)("signeddrname"), summary.Rows(0)("approveddrname")})
    End Sub

End Class
