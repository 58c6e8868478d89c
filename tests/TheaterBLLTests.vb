' Drives TheaterBLL against the test database. Each fact calls TestDb.StartPage, empties the
' tables it uses, seeds rows with TestDb.Exec, calls one or two TheaterBLL methods and checks the
' return value or reads tables back with TestDb.Rows. The Request and Surgeon helpers build
' surgery requests. PutAssessmentSetting prepares the tables and sets the ipparam flag for
' hospital 01 before several of the saves. Expected serials are built from a year, the hospital
' code "01" and a six-digit counter, so they hold only because the tables start empty. Every time
' hangs off SurgeryDay, so the expectations move with the current day.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' TheaterBLL.SaveSurgeryRequest: a doctor requests a surgery for an out-patient's visit
''' (PATSURREQMAST under a GEN_SUR_REQ_SLNO number, status R, with its surgeons in
''' PATSURREQRESOURCEDETL and diagnoses in SURGDIAGNOSIS); GetLastSavedSurgReqMast reads the
''' patient's requests by that doctor back. A theatre block (BLOCKTHEATRE), a rescheduled booking
''' (THEATBOOK copied under a new number) and a surgery entry (PATSURGERY) take the next serials of the
''' hospital's year (GEN_BLOCKTHEATRE_SLNO, GEN_THEATSLNO, GEN_SUR_SLNO).
''' </summary>
Public Class TheaterBLLTests

    ''' <summary>
    ''' Date.Today is midnight, so adding three days and 9.5 hours gives 09:30 three days ahead. The
    ''' first fact relies on that time when it expects SurgDate to end in " 09:30:00 AM".
    ''' </summary>
    Private ReadOnly SurgeryDay As Date = Date.Today.AddDays(3).AddHours(9.5)

    <Fact>
    Public Sub OutPatientSurgeryRequestIsSavedAndReadBack()
        TestDb.StartPage()
        ' Every table the save writes or the read joins is emptied, so the counter starts at
        ' 000001 and Single() finds exactly one request.
        TestDb.Empty("patsurreqmast", "patsurreqresourcedetl", "surgdiagnosis", "ipparam", "patient", "doctor", "salutation", "surmast", "anestype")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P1', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR'), ('D002', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO surmast (sr_code, src_desc) VALUES ('SR1', 'HERNIORRHAPHY')")
        TestDb.Exec("INSERT INTO anestype (an_code, anc_desc) VALUES ('AN1', 'SPINAL')")
        ' An out-patient request (PatType "O", empty IpNo) with an empty ReqNo, which gets a fresh
        ' number on save. D001 requests it, D002 is the chief surgeon and one primary diagnosis is
        ' attached.
        Dim request As New SurgeryRequestDto With {
            .PatientNo = "P1", .IpNo = "", .Vsc_Slno = "V0001", .PatType = "O", .SurTypeCode = "ST1", .SurgeryCode = "SR1", .SurPriority = "N",
            .AnsTypeCode = "AN1", .ReqDocCode = "D001", .SurDate = SurgeryDay, .OuCode = "OT1", .Remarks = "FASTING FROM MIDNIGHT", .ReqNo = "",
            .UserCode = "ADMN", .MultiHospitalCode = "01", .SurDuration = 2, .PrioritySlno = 1,
            .SurDoctorCode = New List(Of ResourceDetailDTO) From {New ResourceDetailDTO With {.DoCode = "D002", .DocType = "S", .Order = 1, .DoctorType = "CHEIFSURG", .UserCode = "ADMN"}},
            .AnaesDoctorCode = New List(Of ResourceDetailDTO), .EquipmentList = New List(Of ResourceDetailDTO),
            .SurDiagnosis = New List(Of SurgeryDignosisDTO) From {New SurgeryDignosisDTO With {.Ptno = "P1", .SrCode = "SR1", .ICCode = "K40.9", .UserCode = "ADMN", .SdnPrimary = 1}}}

        Dim saved = New TheaterBLL().SaveSurgeryRequest(New List(Of SurgeryRequestDto) From {request})
        ' The read-back is keyed by the patient and the requesting doctor D001, not by the surgeon
        ' D002.
        Dim found As DataTable = New TheaterBLL().GetLastSavedSurgReqMast("P1", "D001")

        ' The expected number is the current year, then "01" (the same code as MultiHospitalCode),
        ' then counter 000001; a year YYYY gives "YYYY01000001".
        Dim reqNo = Date.Today.Year & "01000001"
        Assert.Equal(True, saved)
        Assert.Equal(reqNo, found.Rows.Cast(Of DataRow).Single()("SrSlno"))
        ' PtName puts the salutation alias in front of the name, going from patient.sa_code 'MR'
        ' to salutation 'Mr.'.
        Assert.Equal("Mr. JOHN MATHEW", found.Rows(0)("PtName"))
        Assert.Equal("HERNIORRHAPHY", found.Rows(0)("SurgDesc"))
        Assert.Equal("SPINAL", found.Rows(0)("AncDesc"))
        Assert.Equal("R", found.Rows(0)("Status"))
        ' SurgDate comes back as text in day/month/year order with a 12-hour clock, not as a Date.
        Assert.Equal(SurgeryDay.ToString("dd/MM/yyyy") & " 09:30:00 AM", found.Rows(0)("SurgDate"))
        Dim master = TestDb.Rows("SELECT ou_code, src_remarks, src_vsc_slnouniq, mh_code FROM patsurreqmast").Rows(0)
        ' OuCode, Remarks, Vsc_Slno and MultiHospitalCode land in ou_code, src_remarks,
        ' src_vsc_slnouniq and mh_code. Each value is turned to text so the arrays compare as
        ' strings.
        Assert.Equal({"OT1", "FASTING FROM MIDNIGHT", "V0001", "01"}, master.ItemArray.Select(Function(v) CStr(v)).ToArray())
        ' The surgeon line is stored under the request's number, with its DoctorType as
        ' src_resourcetype.
        Assert.Equal("D002", TestDb.Rows("SELECT do_code FROM patsurreqresourcedetl WHERE sr_slno = $1 AND src_resourcetype = 'CHEIFSURG'", reqNo).Rows(0)(0))
        Assert.Equal("K40.9", TestDb.Rows("SELECT ic_code FROM surgdiagnosis WHERE sr_slno = $1", reqNo).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ACancelledRequestWithoutAdmissionIsReportedAsOneWithAdmission()
        TestDb.StartPage()
        TestDb.Empty("patsurreqmast", "patient")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")
        ' A single request with rq_status 'C' for patient P1.
        TestDb.Exec("INSERT INTO patsurreqmast (sr_slno, pt_no, mh_code, rq_status, rq_surdate) VALUES ('Q1', 'P1', '01', 'C', $1)", SurgeryDay)

        ' The pending report still lists it, exactly once, with the text 'Cancelled' in the column
        ' named Staus.
        Assert.Equal("Cancelled", New TheaterBLL().GetSurgeryPendingReportData().Rows.Cast(Of DataRow).Single()("Staus"))
    End Sub

    <Fact>
    Public Sub OutPatientRequestKeepsAQuoteInItsText()
        TestDb.StartPage()
        PutAssessmentSetting("N")
        ' The apostrophe in Prc_Medicines has to reach the column exactly as typed.
        Dim visit = Request("O") : visit.Prc_Medicines = "ST JOHN'S WORT"

        Assert.Equal(True, New TheaterBLL().SaveSurgeryRequest(New List(Of SurgeryRequestDto) From {visit}))
        Assert.Equal("ST JOHN'S WORT", TestDb.Rows("SELECT prc_medicines FROM patsurreqmast").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' Builds a request for patient P1 with the given type and surgeons, an empty ReqNo, and no
    ''' anaesthetists, equipment or diagnoses. Callers then change single fields such as ReqNo,
    ''' OuCode or Prc_Medicines.
    ''' </summary>
    Private Function Request(ByVal patType As String, ParamArray surgeons() As ResourceDetailDTO) As SurgeryRequestDto
        Return New SurgeryRequestDto With {.PatientNo = "P1", .IpNo = "", .PatType = patType, .SurTypeCode = "ST1", .SurgeryCode = "SR1", .SurPriority = "N", .AnsTypeCode = "AN1",
            .ReqDocCode = "D001", .SurDate = SurgeryDay, .OuCode = "OT1", .ReqNo = "", .UserCode = "ADMN", .MultiHospitalCode = "01", .SurDuration = 2, .PrioritySlno = 1,
            .SurDoctorCode = surgeons.ToList(), .AnaesDoctorCode = New List(Of ResourceDetailDTO), .EquipmentList = New List(Of ResourceDetailDTO),
            .SurDiagnosis = New List(Of SurgeryDignosisDTO)}
    End Function

    ''' <summary>
    ''' One surgeon line with order 1. doctorType is the role text, such as CHEIFSURG, that the
    ''' assessment fact uses to single out the chief surgeon.
    ''' </summary>
    Private Function Surgeon(ByVal doCode As String, ByVal doctorType As String) As ResourceDetailDTO
        Return New ResourceDetailDTO With {.DoCode = doCode, .DocType = "S", .Order = 1, .DoctorType = doctorType, .UserCode = "ADMN"}
    End Function

    ''' <summary>
    ''' Clears the request and assessment tables and seeds hospital 01: ipc_enable_patassessment set
    ''' to the given Y or N, RC1 as the default assessment room category, and patient P1.
    ''' </summary>
    Private Sub PutAssessmentSetting(ByVal enabled As String)
        TestDb.Empty("patsurreqmast", "patsurreqresourcedetl", "surgdiagnosis", "ipparam", "multihospital", "patient", "ipadmiss", "visitkey", "patientassessment", "ass_surgery")
        TestDb.Exec("INSERT INTO ipparam (mh_code, ipc_enable_patassessment) VALUES ('01', $1)", enabled)
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_defassessmentroomcategory) VALUES ('01', 'RC1')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")
    End Sub

    <Fact>
    Public Sub OutPatientRequestWithoutOutletTakesTheClinicalOutlet()
        TestDb.StartPage()
        PutAssessmentSetting("N")
        TestDb.Empty("clinicalparam", "outlet")
        ' clinicalparam is emptied and CL1 is the only outlet.
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('CL1', 'CLINICAL')")
        ' The request leaves OuCode empty.
        Dim noOutlet = Request("O") : noOutlet.OuCode = ""

        Assert.Equal(True, New TheaterBLL().SaveSurgeryRequest(New List(Of SurgeryRequestDto) From {noOutlet}))
        ' The stored request takes the outlet CL1 in place of the empty code.
        Assert.Equal("CL1", TestDb.Rows("SELECT ou_code FROM patsurreqmast").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub InPatientRequestKeepsItsTextAndAssessesUnderTheChiefSurgeon()
        TestDb.StartPage()
        PutAssessmentSetting("Y")
        ' The assistant is listed first and the chief surgeon second. The ass_surgery check shows
        ' that the assessment takes the CHEIFSURG line, D002, not the first line.
        Dim admitted = Request("I", Surgeon("D003", "ASTSURG01"), Surgeon("D002", "CHEIFSURG")) : admitted.Prc_Medicines = "ST JOHN'S WORT"

        Assert.Equal(True, New TheaterBLL().SaveSurgeryRequest(New List(Of SurgeryRequestDto) From {admitted}))
        Assert.Equal("ST JOHN'S WORT", TestDb.Rows("SELECT prc_medicines FROM patsurreqmast").Rows(0)(0))
        ' With the flag at Y, the in-patient save also writes an assessment surgery row, and it
        ' names D002.
        Assert.Equal("D002", TestDb.Rows("SELECT do_code FROM ass_surgery").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub EditedRequestKeepsItsTextAndAnotherHospitalsAssessment()
        TestDb.StartPage()
        PutAssessmentSetting("Y")
        ' Request R1 already exists for P1 in hospital 01.
        TestDb.Exec("INSERT INTO patsurreqmast (sr_slno, mh_code, pt_no) VALUES ('R1', '01', 'P1')")
        ' Assessment 1 belongs to hospital 02 and patient P9, and has its own ass_surgery row for
        ' SR9.
        TestDb.Exec("INSERT INTO patientassessment (pan_code, mh_code, pt_no) VALUES (1, '02', 'P9')")
        TestDb.Exec("INSERT INTO ass_surgery (as_slno, pan_code, sr_code) VALUES (1, 1, 'SR9')")
        Dim edited = Request("O", Surgeon("D002", "CHEIFSURG")) : edited.ReqNo = "R1" : edited.Prc_Medicines = "ST JOHN'S WORT"

        Assert.Equal(True, New TheaterBLL().SaveSurgeryRequest(New List(Of SurgeryRequestDto) From {edited}))
        ' The edited R1 keeps the quoted text and gets pan_code 2, the number after the existing
        ' 1.
        Assert.Equal({"ST JOHN'S WORT", "2"}, TestDb.Rows("SELECT prc_medicines, pan_code FROM patsurreqmast").Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
        ' The other hospital's row "1 SR9" stays as it was, and "2 SR1" is added beside it.
        Assert.Equal({"1 SR9", "2 SR1"}, TestDb.Rows("SELECT pan_code || ' ' || sr_code FROM ass_surgery ORDER BY pan_code").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub NewRequestSavedWithAnEditedOneTakesItsNumber()
        TestDb.StartPage()
        PutAssessmentSetting("N")
        ' A new request (ReqNo Nothing) saved in the same call as the edited request R1.
        Dim added = Request("O") : added.ReqNo = Nothing
        Dim edited = Request("O") : edited.ReqNo = "R1"

        Assert.Equal(True, New TheaterBLL().SaveSurgeryRequest(New List(Of SurgeryRequestDto) From {added, edited}))
        ' The stored row carries sr_slnouq R1, so the new request takes the edited request's
        ' unique number.
        Assert.Equal("R1", TestDb.Rows("SELECT sr_slnouq FROM patsurreqmast").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub PackageAnaesthesiaShareIsSplitAmongTheAnaesthetists()
        TestDb.StartPage()
        TestDb.Empty("trns_pksurcharge", "surmast_multi", "tax", "doctor", "speciality")
        ' The package for SR1 and IP1 gives anaesthesia 20 % of the operation amount 20000, i.e.
        ' 4000, with pk_anesthesiaamt 0.
        TestDb.Exec("INSERT INTO trns_pksurcharge (sr_code, pkc_ipop, pk_opukslnooripno, pk_code, pk_operationamt, pk_anesthesiaper, pk_anesthesiaamt) VALUES ('SR1', 'I', 'IP1', 'PK1', 20000, 20, 0)")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR'), ('D002', 'MEERA NAIR')")
        ' The grid the method fills in: text columns for each fee and tax figure, plus typed
        ' Removed, DicPercent and DiscAmount columns.
        Dim anaesthetists As New DataTable
        For Each name In {"AnesthType", "AnesthTypeName", "do_code", "Doc_Name", "SRN_OPPER", "SRN_GROSS", "SRN_NETAMOUNT", "SRN_INCENTPER", "insured", "Saved",
                          "TAXDESC", "TAXCODE", "TAXPER", "TOTTAX", "TOTTAXCH", "TOTTAXCR", "SRN_TAXSPLITPER"}
            anaesthetists.Columns.Add(name)
        Next
        anaesthetists.Columns.Add("Removed", GetType(Integer))
        anaesthetists.Columns.Add("DicPercent", GetType(Decimal))
        anaesthetists.Columns.Add("DiscAmount", GetType(Decimal))
        ' Two anaesthetists, first and second, with nothing removed and no discount.
        For Each doctor In {({"FIRSTANAS", "First Anaesthesiologist", "D001", "ANIL KUMAR"}), ({"SECONDANAS", "Second Anaesthesiologist", "D002", "MEERA NAIR"})}
            Dim row = anaesthetists.NewRow()
            row("AnesthType") = doctor(0) : row("AnesthTypeName") = doctor(1) : row("do_code") = doctor(2) : row("Doc_Name") = doctor(3)
            row("Removed") = 0 : row("DicPercent") = 0D : row("DiscAmount") = 0D
            anaesthetists.Rows.Add(row)
        Next

        ' pkCode PK1 is the package whose percentage the shares come from.
        Dim fees As DataTable = New TheaterBLL().GetAnesthetiologistIPFeeDetailsEdit(anaesthetists, "SR1", "IP1", "01", "AN1", "RC1", "", pkCode:="PK1")

        ' The 20 % is split evenly between the two rows: 10 % and 2000 each. With no discount, the
        ' net equals the gross.
        Assert.Equal({10D, 10D}, fees.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("SRN_OPPER"))).ToArray())
        Assert.Equal({2000D, 2000D}, fees.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("SRN_GROSS"))).ToArray())
        Assert.Equal({2000D, 2000D}, fees.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("SRN_NETAMOUNT"))).ToArray())
    End Sub

    <Fact>
    Public Sub ACancelledRequestWithoutAdmissionReadsAsOneWithAdmission()
        TestDb.StartPage()
        TestDb.Empty("patsurreqmast", "patsurreqresourcedetl", "ipadmiss", "patient", "ipparam")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO patsurreqmast (sr_slno, pt_no, mh_code, rq_status, rq_surdate) VALUES ('Q1', 'P1', '01', 'C', $1)", SurgeryDay)

        ' The same kind of cancelled request, read through GetSurgeryPendingRequesition instead of
        ' the report.
        Dim request = New TheaterBLL().GetSurgeryPendingRequesition().Rows.Cast(Of DataRow).Single()

        Assert.Equal("Cancelled", request("Staus"))
        ' A request that was never rescheduled reads 'N' in SRC_RESCHEDULE.
        Assert.Equal("N", request("SRC_RESCHEDULE"))
    End Sub

    <Fact>
    Public Sub EquipmentIsFoundByLowerCaseTextWithOrWithoutOneSelected()
        TestDb.StartPage()
        TestDb.Empty("equipments", "equipment_types")
        TestDb.Exec("INSERT INTO equipment_types (eq_type_code, eq_type, category) VALUES ('T1', 'MONITORS', 'OT')")
        ' Two monitors of type T1, category OT, in hospital 01, both named in upper case.
        TestDb.Exec("INSERT INTO equipments (eq_code, eq_name, eq_type_code, eqc_mhcode) VALUES ('E1', 'CARDIAC MONITOR', 'T1', '01'), ('E2', 'PATIENT MONITOR', 'T1', '01')")
        Dim theatre As New TheaterBLL

        Assert.Equal(2, theatre.GetEquipmentsByType("OT", "01").Rows.Count)
        ' With E1 already selected and the lower-case text 'monitor', the search still matches the
        ' upper-case names and leaves E1 out, returning only E2.
        Assert.Equal({"E2"}, theatre.GetEquipmentsByType("OT", "01", "E1", "monitor").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("EQ_CODE"))).ToArray())
    End Sub

    <Fact>
    Public Sub BlockRescheduleAndSurgeryTakeTheYearsNextSerials()
        TestDb.StartPage()
        TestDb.Empty("blocktheatre", "theatbook", "theatbookresourcesdetl", "patsurgpostreq", "applog", "patsurgery")
        ' Prefix of every expected serial here: the current year followed by the hospital code 01.
        Dim year = Date.Today.Year & "01"
        ' Booking 000005 is the only theatbook row, so the next booking number is 000006.
        TestDb.Exec("INSERT INTO theatbook (tb_slno, sr_code, ip_no, pt_no, th_code, ot_code, tbc_mhcode, tbd_date, tbd_enddate) VALUES ($1, 'SR1', 'IP1', 'P1', 'TH1', 'OT1', '01', $2, $3)",
                    year & "000005", SurgeryDay, SurgeryDay.AddHours(2))
        Dim theatre As New TheaterBLL

        ' Mode "N" creates a new block on TH2/OT2, where there are no bookings, so it returns
        ' True.
        Assert.Equal(True, theatre.BlockUnblockTable(New TheatreBlockDTO With {.Mode = "N", .ThCode = "TH2", .TabCode = "OT2", .BkFrom = SurgeryDay, .BkTo = SurgeryDay.AddHours(3),
            .BkRemarks = "MAINTENANCE", .UserCode = "ADMN", .MultiHospitalCode = "01"}))
        ' Moves booking 000005 to OT3, four hours later. The checks below show that the booking is
        ' copied, not edited in place.
        Assert.Equal(True, theatre.RescheduleAppointment(New TheatreBlockDTO With {.ThCode = "TH1", .TabCode = "OT3", .BkFrom = SurgeryDay.AddHours(4), .BkTo = SurgeryDay.AddHours(6),
            .Remark = "SURGEON DELAYED", .UserCode = "ADMN"}, SurgeryDay.AddHours(4), year & "000005"))
        Dim entry = theatre.SaveSurgeryEntry(New SurgeryEntryDTO With {.IpNo = "IP1", .PatientNo = "P1", .SurgeryCode = "SR1", .SurgeryDate = SurgeryDay, .IPOP = "I"c, .SurgeryPlanType = "E"c, .RoomCatCode = "RC1",
            .AnesthesiaType = "AN1", .TheatreCode = "TH1", .OuCode = "OT1", .ChiefSurgeon = "D001", .UserCode = "ADMN", .MultiHospitalCode = "01"})

        ' blocktheatre was emptied, so the block takes counter 000001.
        Assert.Equal(year & "000001", TestDb.Rows("SELECT blk_slno FROM blocktheatre").Rows(0)(0))
        ' The copy gets the next booking number and points back to 000005 through
        ' tbc_resch_tbslno.
        Dim moved = TestDb.Rows("SELECT ot_code, tbc_resch_tbslno FROM theatbook WHERE tb_slno = $1", year & "000006").Rows.Cast(Of DataRow).Single()
        Assert.Equal("OT3", moved("ot_code"))
        Assert.Equal(year & "000005", moved("tbc_resch_tbslno"))
        ' The original booking is marked cancelled with 'Y'.
        Assert.Equal("Y", TestDb.Rows("SELECT tb_cancel FROM theatbook WHERE tb_slno = $1", year & "000005").Rows(0)(0))
        ' The surgery entry number uses SurgeryDay's year, not today's, then 01 and 000001,
        ' because patsurgery was emptied.
        Assert.Equal(SurgeryDay.Year & "01000001", entry.SR_SLNO)
        Assert.Equal("SR1", TestDb.Rows("SELECT sr_code FROM patsurgery WHERE sr_slno = $1", entry.SR_SLNO).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ABlockOverTwoWholeBookingsIsRefused()
        TestDb.StartPage()
        TestDb.Empty("blocktheatre", "theatbook")
        ' Two bookings on TH1/OT1: 09:30 to 10:30 and 11:00 to 12:00.
        TestDb.Exec("INSERT INTO theatbook (tb_slno, th_code, ot_code, tbc_mhcode, tbd_date, tbd_enddate) VALUES ('T1', 'TH1', 'OT1', '01', $1, $2), ('T2', 'TH1', 'OT1', '01', $3, $4)",
                    SurgeryDay, SurgeryDay.AddHours(1), SurgeryDay.AddHours(1.5), SurgeryDay.AddHours(2.5))

        ' The block runs from 09:00 to 12:30 and wholly contains both bookings.
        Dim result = New TheaterBLL().BlockUnblockTable(New TheatreBlockDTO With {.Mode = "N", .ThCode = "TH1", .TabCode = "OT1", .BkFrom = SurgeryDay.AddHours(-0.5), .BkTo = SurgeryDay.AddHours(3),
            .BkRemarks = "MAINTENANCE", .UserCode = "ADMN", .MultiHospitalCode = "01"})

        ' BlockUnblockTable returns a message text instead of True, and writes no block row.
        Assert.Equal("Appointment already exists for the time slot", result)
        Assert.Equal(0, TestDb.Rows("SELECT blk_slno FROM blocktheatre").Rows.Count)
    End Sub

    <Fact>
    Public Sub ABookingOfTwoSurgeriesIsCancelledByItsUniqueSerial()
        TestDb.StartPage()
        TestDb.Empty("theatbook", "applog")
        ' Rows T1 and T2, for two different surgeries, share the unique serial TB1.
        TestDb.Exec("INSERT INTO theatbook (tb_slno, tb_slnouq, sr_code, pt_no, th_code, ot_code, tbc_mhcode, tbd_date) VALUES ('T1', 'TB1', 'SR1', 'P1', 'TH1', 'OT1', '01', $1), ('T2', 'TB1', 'SR2', 'P1', 'TH1', 'OT1', '01', $1)",
                    SurgeryDay)

        ' Cancelling by TB1 marks both rows but writes a single applog line, which holds TB1 and
        ' patient P1.
        Dim cancelled = New TheaterBLL().CancelBooking("TB1", "PATIENT UNFIT", "ADMN")

        Assert.Equal(True, cancelled)
        Assert.Equal({"Y", "Y"}, TestDb.Rows("SELECT tb_cancel FROM theatbook ORDER BY tb_slno").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Dim log = TestDb.Rows("SELECT apc_docno, pt_no FROM applog").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"TB1", "P1"}, log.ItemArray.Select(Function(v) CStr(v)).ToArray())
    End Sub

    <Fact>
    Public Sub OtherStaffAreListedWhenNoneIsSelected()
        TestDb.StartPage()
        TestDb.Empty("users", "userclinics", "salutation")
        TestDb.Exec("INSERT INTO users (us_code, usc_name, usc_realname, usc_status, sa_code) VALUES ('U1', 'ANITHA', 'ANITHA JOSE', 'Y', 'MS'), ('U2', 'BINDU', 'BINDU RAJ', 'Y', 'MS')")
        TestDb.Exec("INSERT INTO userclinics (us_code, mh_code, grp_key) VALUES ('U1', '01', 3), ('U2', '01', 3)")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MS', 'Ms.')")

        ' With no arguments, both active users of hospital 01 are listed, U1 then U2.
        Dim all = New TheaterBLL().GetOtherStaffs()
        ' Passing U1 as the second argument leaves U1 out.
        Dim others = New TheaterBLL().GetOtherStaffs("", "U1")

        Assert.Equal({"U1", "U2"}, all.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("US_CODE"))).ToArray())
        ' REALNAME puts the salutation alias first and title-cases the name, so 'BINDU RAJ'
        ' becomes 'Bindu Raj'.
        Assert.Equal("Ms. Bindu Raj", others.Rows.Cast(Of DataRow).Single()("REALNAME"))
    End Sub

    <Fact>
    Public Sub SchemeProceduresOfASurgeryArePricedFromTheSchemesOperationFee()
        TestDb.StartPage()
        TestDb.Empty("ipsurothr", "prodescription", "prodescription_multi", "prdescdetl", "schemeip", "suroperationscheme")
        ' Procedure PD1 under SR1 and RC1 carries srn_operper 10.
        TestDb.Exec("INSERT INTO ipsurothr (sr_code, pd_code, rc_code, src_mhcode, srn_qty, srn_operper) VALUES ('SR1', 'PD1', 'RC1', '01', 1, 10)")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('PD1', 'ASSISTANT SURGEON')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('PD1', '01')")
        ' Scheme SC1 sets the operation fee for SR1 in RC1 at 20000.
        TestDb.Exec("INSERT INTO suroperationscheme (sr_code, src_mhcode, sc_code, rc_code, srn_amount) VALUES ('SR1', '01', 'SC1', 'RC1', 20000)")

        Dim procedures = New TheaterBLL().GetOtherProceduresDetailsIP("SR1", "RC1", "01", "SC1", "", "")

        Dim line = procedures.Rows.Cast(Of DataRow).Single()
        Assert.Equal("ASSISTANT SURGEON", line("PROCEDURENAME"))
        ' 10 % of the scheme fee 20000 gives the Amount of 2000.
        Assert.Equal(2000D, CDec(line("Amount")))
    End Sub

    <Fact>
    Public Sub SurgeryNamesOfABookingAndOfARequestAreJoined()
        TestDb.StartPage()
        TestDb.Empty("theatbook", "patsurreqmast", "surmast")
        TestDb.Exec("INSERT INTO surmast (sr_code, src_desc) VALUES ('SR1', 'HERNIA REPAIR'), ('SR2', 'APPENDICECTOMY')")
        ' Booking TB1 holds SR1 as primary and SR2 as secondary.
        TestDb.Exec("INSERT INTO theatbook (tb_slno, tb_slnouq, sr_code, tbc_primary) VALUES ('T1', 'TB1', 'SR1', 'Y'), ('T2', 'TB1', 'SR2', 'N')")
        ' Q2's code SRX has no surmast row, so its name can only come from prc_surgeryname. Q1's
        ' name is NULL there, so it takes SR1's surmast description.
        TestDb.Exec("INSERT INTO patsurreqmast (sr_slno, sr_slnouq, sr_code, prc_surgeryname, prc_primary) VALUES ('Q1', 'SQ1', 'SR1', NULL, 'Y'), ('Q2', 'SQ1', 'SRX', 'SKIN BIOPSY', 'N')")

        Dim booked = New TheaterBLL().GetMultipleSurName("TB1")
        Dim requested = New TheaterBLL().GetMultipleSurNameRequest("SQ1")

        ' Booking names are joined by a comma with no space, in exactly this order.
        Assert.Equal("APPENDICECTOMY,HERNIA REPAIR", booked)
        ' Request names come back title-cased and in no fixed order, so they are sorted before the
        ' check.
        Assert.Equal({"Hernia Repair", "Skin Biopsy"}, requested.Split(","c).OrderBy(Function(n) n).ToArray())
    End Sub

    <Fact>
    Public Sub ADoctorsBookingThatOverlapsOnlyPartOfAnotherIsFoundAsAClash()
        TestDb.StartPage()
        TestDb.Empty("theatbook", "theatbookresourcesdetl", "patient", "salutation", "surmast", "doctor")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW'), ('P2', 'ANNA JOSEPH')")
        TestDb.Exec("INSERT INTO surmast (sr_code, src_desc) VALUES ('SR1', 'HERNIA REPAIR')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' T1 runs from 09:30 to 11:30 and T2 from 10:30 to 12:30, so they overlap by one hour.
        TestDb.Exec("INSERT INTO theatbook (tb_slno, pt_no, sr_code, tbd_date, tbd_enddate) VALUES ('T1', 'P1', 'SR1', $1, $2), ('T2', 'P2', 'SR1', $3, $4)",
                    SurgeryDay, SurgeryDay.AddHours(2), SurgeryDay.AddHours(1), SurgeryDay.AddHours(3))
        ' D001 is on both bookings as type 'SR'.
        TestDb.Exec("INSERT INTO theatbookresourcesdetl (tb_slno, tbc_type, do_code, mh_code) VALUES ('T1', 'SR', 'D001', '01'), ('T2', 'SR', 'D001', '01')")

        Dim bookings = New TheaterBLL().GetDocAvailability("T2", "D001")

        ' Asking about T2 returns both bookings, T2 itself among them. The order is not fixed, so
        ' the patient numbers are sorted.
        Assert.Equal({"P1", "P2"}, bookings.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PT_NO"))).OrderBy(Function(n) n).ToArray())
    End Sub

    <Fact>
    Public Sub AnInPatientWithoutATheatreBookingIsListedWhenAllAreShown()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "patient", "salutation", "admnreason", "bed", "nurstation", "doctor", "theatbook", "surmast", "visitmast", "visitdetl", "pat_dis_status", "thdisplaystatus")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P1', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO admnreason (rs_code, rsc_desc) VALUES ('R1', 'SURGERY')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'N1')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('N1', 'WARD ONE')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' P1 is admitted today in hospital 01, and theatbook has no row for the admission.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, sa_code, rs_code, bd_code, do_code, ipd_date, ipc_mhcode) VALUES ('IP1', 'P1', 'JOHN MATHEW', 'MR', 'R1', 'B1', 'D001', $1, '01')",
                    Date.Today)

        ' Passing True as the third argument lists admissions that have no booking as well.
        Dim patients = New TheaterBLL().GetPatientList("", "01", True)

        Dim row = patients.Rows.Cast(Of DataRow).Single()
        Assert.Equal("IP1", row("IP_NO"))
        ' With no booking to join, TB_SLNO is DBNull.
        Assert.True(IsDBNull(row("TB_SLNO")))
    End Sub

End Class
