' Runs DialysisBLL against the test database across its workflow: new and rewritten prescriptions,
' visit scheduling, flow-sheet readings, post-assessment medicines, medicine requests, treatment
' plans with comorbidities, patient details and machine bookings. Each test empties its tables,
' seeds rows with fixed serials and calls one or more methods. It then checks what each method
' returns or writes back onto its DTOs, and the rows left in the database. Seeded serials such as
' 9 and 10, or 4, are followed by expected new serials 11 and 5. This shows the next serial
' following the highest stored one, not the row count.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DialysisBLL.SaveDialysisPresc writes a new dialysis prescription of a consultation
''' (DIALYSIS_PRESCRIPTION, pending) under the next serial; GetPrescriptions reads it back for the
''' consultation with its dialysate, anticoagulant, frequency and doctor.
''' </summary>
Public Class DialysisBLLTests

    <Fact>
    Public Sub PrescriptionOfAConsultationIsWrittenAndReadBack()
        TestDb.StartPage()
        ' The lookup tables are emptied and seeded with one row each, so every join in the read
        ' finds its name or description.
        TestDb.Empty("dialysis_prescription", "patientcommorbidities", "dialysatetype", "anticoagulation", "anticoagulationtype", "dialfrequency",
                     "patient", "salutation", "doctor", "oppatientconsult")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P001', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO dialysatetype (dt_code, dtc_desc) VALUES ('BIC', 'BICARBONATE')")
        TestDb.Exec("INSERT INTO anticoagulation (ac_code, acc_desc) VALUES ('HEP', 'HEPARIN')")
        TestDb.Exec("INSERT INTO anticoagulationtype (ac_code, ac_tycode, acc_type) VALUES ('HEP', 'UF', 'UNFRACTIONATED')")
        TestDb.Exec("INSERT INTO dialfrequency (df_code, dfc_desc) VALUES ('W3', 'THRICE WEEKLY')")
        ' Consultation key 3 is shared by the consult DTO and the prescription.
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, pt_no, do_code, vsd_date) VALUES (3, 'V001', 'P001', 'D001', $1)", New Date(2024, 3, 5))

        ' Codes W3, HEP/UF and BIC match the seeded lookups, and the dry weight has a fraction.
        Dim presc = New Dialysis With {.PatientNo = "P001", .DocCode = "D001", .StartDate = New Date(2024, 3, 6), .DryWeight = 62.5, .DialFrequency = "W3",
            .DialDuration = 4, .AntiCoag = "HEP", .AntiCoagType = "UF", .Dosage = "5000 IU", .PumpSpeed = 300, .DialysateFlow = 500, .DialysateType = "BIC",
            .HepatitisB = "N", .UserCode = "ADMN", .OPNKey = 3, .VisitSlNo = "V001"}
        ' With the prescription table empty, this save should produce serial 1.
        Assert.True(New DialysisBLL().SaveDialysisPresc(New OpConsultDto With {.OpnKey = 3, .PatientNo = "P001", .VisitSlNo = "V001"}, presc, "N"))
        Dim found As DataTable = New DialysisBLL().GetPrescriptions(3)

        ' The save writes the new serial back onto the DTO.
        Assert.Equal(1, presc.DPslno)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal(1D, found.Rows(0)("DP_SLNO"))
        ' The dry weight keeps its fraction, as Decimal 62.5.
        Assert.Equal(62.5D, found.Rows(0)("DPN_DRYWEIGHT"))
        Assert.Equal(New Date(2024, 3, 6), found.Rows(0)("DPD_STARTDATE"))
        Assert.Equal("BICARBONATE", found.Rows(0)("DTC_DESC"))
        Assert.Equal("HEPARIN", found.Rows(0)("ACC_DESC"))
        Assert.Equal("UNFRACTIONATED", found.Rows(0)("ACC_TYPE"))
        Assert.Equal("THRICE WEEKLY", found.Rows(0)("DFC_DESC"))
        Assert.Equal("ANIL KUMAR", found.Rows(0)("DOC_NAME"))
        Assert.Equal("JOHN MATHEW", found.Rows(0)("PTC_PTNAME"))
        ' A newly saved prescription reads as pending.
        Assert.Equal("Y", found.Rows(0)("DPC_PENDING"))
    End Sub

    <Fact>
    Public Sub PrescriptionIsScheduledOnTheChosenDatesAndLeavesThePendingList()
        TestDb.StartPage()
        TestDb.Empty("dialysis_prescription", "dialysisvisit", "patient", "salutation", "doctor", "dialysissession", "equipments", "dialyzerbrand", "dialysatetype", "dialysisplan")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code, ptc_sex) VALUES ('P001', 'JOHN MATHEW', 'MR', 'M')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO dialysissession (ds_code, dsc_desc) VALUES ('S1', 'MORNING SHIFT')")
        ' Prescription 7 starts out pending.
        TestDb.Exec("INSERT INTO dialysis_prescription (dp_slno, pt_no, do_code, dpc_pending, dpd_reqdate) VALUES (7, 'P001', 'D001', 'Y', '2024-03-05')")
        ' Visits 9 and 10 belong to another patient and prescription. They only set the highest
        ' existing visit serial.
        TestDb.Exec("INSERT INTO dialysisvisit (dv_slno, dv_no, pt_no, dp_slno, ds_code, dvd_date) VALUES (9, '9', 'P009', 3, 'S1', '2024-01-02'), (10, '10', 'P009', 3, 'S1', '2024-01-04')")
        ' The first visit is at 07:00 on 11 March, and the second is two days later.
        Dim first As New Date(2024, 3, 11, 7, 0, 0)
        Dim visits As New List(Of DialysisVisit) From {New DialysisVisit With {.DialVisitDate = first}, New DialysisVisit With {.DialVisitDate = first.AddDays(2)}}

        ' DialPrescSLNO ties the visits to prescription 7, and the remarks go onto each visit.
        Dim saved = New DialysisBLL().SaveSchedule(New DialysisVisit With {.DialPrescSLNO = 7, .PatientNo = "P001", .DSCode = "S1", .FinYear = "2324",
                                                                           .ScheduleReamrks = "MON WED", .UserCode = "ADMN"}, visits)
        ' The second argument is raw SQL appended to the filter, so it starts with " AND ".
        Dim scheduled As DataTable = New DialysisBLL().GetDialysisVisits("", " AND DV.DP_SLNO = 7")

        Assert.True(saved)
        ' After the stored 10, the new visits get 11 and 12, written back onto the DTOs as
        ' strings.
        Assert.Equal({"11", "12"}, {visits(0).DvSlno, visits(1).DvSlno})
        Assert.Equal(2, scheduled.Rows.Count)
        ' The first visit keeps its 07:00 time.
        Assert.Equal(first, CDate(scheduled.Rows(0)("DVD_DATE")))
        Assert.Equal("MORNING SHIFT", scheduled.Rows(0)("DSC_DESC"))
        Assert.Equal("ANIL KUMAR", scheduled.Rows(1)("DOC_NAME"))
        ' New visits are not yet confirmed, have status N and carry the schedule remarks.
        Assert.Equal({"N", "N", "MON WED"}, {scheduled.Rows(1)("DVC_STATUS"), scheduled.Rows(1)("DVC_CONFIRM"), scheduled.Rows(1)("DVC_SCHREMARKS")})
        ' Scheduling takes prescription 7 off the pending list, so the "Y" list is empty.
        Assert.Equal(0, CType(New DialysisBLL().LoadPendingrequests("Y"), DataTable).Rows.Count)
        ' Under "N" the same prescription is listed as Scheduled.
        Assert.Equal("Scheduled", CType(New DialysisBLL().LoadPendingrequests("N"), DataTable).Rows(0)("status"))
    End Sub

    <Fact>
    Public Sub FlowSheetReadingsAreAddedChangedAndRemoved()
        TestDb.StartPage()
        TestDb.Empty("hdflowsheet", "dialysisvisit")
        ' Readings 9 and 10 on another visit put the highest reading serial at 10.
        TestDb.Exec("INSERT INTO hdflowsheet (ds_no, dv_slno, dsn_sbp) VALUES (9, 5, 110), (10, 5, 115)")
        Dim start As New Date(2024, 3, 11, 8, 0, 0)
        ' AP is negative, and the temperature has a fraction.
        Dim reading As New HDFlowSheetDTO With {.DvSlno = "11", .TakeTime = start, .SBP = 140, .DBP = 90, .Pulse = 82, .BlodFlow = 300, .VP = 120, .AP = -150,
                                                .TmpDp = 36.6D, .Complication = "CRAMPS", .Medication = "SALINE", .MediRoute = "IV", .UFRate = 500}
        Dim second As New HDFlowSheetDTO With {.DvSlno = "11", .TakeTime = start.AddHours(1), .SBP = 120}

        Assert.True(New DialysisBLL().SaveHemoDialysisFlowSheet(reading))
        Assert.True(New DialysisBLL().SaveHemoDialysisFlowSheet(second))
        reading.SBP = 135
        ' The reading now carries FlowSlNo 11, so this save changes its SBP to 135 instead of
        ' adding a third reading.
        Assert.True(New DialysisBLL().SaveHemoDialysisFlowSheet(reading))
        ' "D" removes the second reading.
        Assert.True(New DialysisBLL().SaveHemoDialysisFlowSheet(second, "D"c))
        Dim sheet = New DialysisBLL().GetHemoDialysisFlowSheet("11")

        Assert.Equal(11, reading.FlowSlNo)
        Assert.Equal(12, second.FlowSlNo)
        ' Only the first reading remains for visit 11.
        Assert.Equal(1, sheet.Count)
        Assert.Equal(11, sheet(0).FlowSlNo)
        Assert.Equal(135, sheet(0).SBP)
        Assert.Equal(-150, sheet(0).AP)
        Assert.Equal(start, sheet(0).TakeTime)
        ' Text comes back in title case: CRAMPS becomes Cramps and IV becomes Iv.
        Assert.Equal("Cramps", sheet(0).Complication)
        Assert.Equal("Iv", sheet(0).MediRoute)
    End Sub

    <Fact>
    Public Sub PostAssessmentMedicineIsAddedToTheVisit()
        TestDb.StartPage()
        TestDb.Empty("dialysis_medication", "meddesc")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('IT1', 'EPOETIN 4000 IU')")
        ' The existing medicine serial 4, on visit 3, makes the new one 5.
        TestDb.Exec("INSERT INTO dialysis_medication (dmn_slno, dv_slno, it_code) VALUES (4, 3, 'IT1')")
        Dim medicine As New DialysisMedication With {.DialSLNo = "11", .ItemCode = "IT1", .MediRemarks = "AFTER SESSION", .Medgiven = "Y"c, .UserCode = "ADMN",
                                                     .MedGivenTime = New Date(2024, 3, 11, 12, 0, 0)}

        Assert.True(New DialysisBLL().SavePostAssessmentMedication(medicine))
        Dim given As DataTable = New DialysisBLL().getDialMedication("11")

        ' The serial written back is 4 + 1 = 5.
        Assert.Equal(5, medicine.MediSlNo)
        ' Only visit 11's medicine is read, not the row on visit 3.
        Assert.Equal(1, given.Rows.Count)
        Assert.Equal("EPOETIN 4000 IU", given.Rows(0)("ITC_DESC"))
        Assert.Equal({"AFTER SESSION", "Y", "ADMN"}, {given.Rows(0)("DMC_REMARKS"), given.Rows(0)("DMC_MEDGIVEN"), given.Rows(0)("DMC_USERCODE")})
        Assert.Equal(New Date(2024, 3, 11, 12, 0, 0), CDate(given.Rows(0)("DMD_MEDGIVENTIME")))
    End Sub

    <Fact>
    Public Sub MedicineRequestOfTheDialysisUnitIsListedForThePatient()
        TestDb.StartPage()
        TestDb.Empty("patdrgreqmst", "patdrgreqdet", "doctor", "pharmacy", "outlet")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO pharmacy (ph_code, phc_name) VALUES ('PH1', 'MAIN PHARMACY')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc, ouc_type, ouc_status) VALUES ('OU1', 'DIALYSIS STORE', 'I', 'Y')")
        ' The caller supplies ReqNo, and the same number is expected back.
        Dim request As New IPMedicineRequestDto With {.ReqNo = "2024010009", .PatientNo = "P001", .DoCode = "D001", .PhCode = "PH1", .OUCode = "OU1",
            .PriorityStat = "N", .DisReqStat = "N", .UserCode = "ADMN", .MultiHospitalCode = "01"}
        ' One line of 2 units at 450.
        Dim line As New IPMedicineRequestDto With {.MedicineCode = "IT1", .Qty = 2, .Loose = 0, .UnitAmount = 450, .SaveOrder = 1, .MultiHospitalCode = "01"}

        Dim saved = New DialysisBLL().SaveMedicineRequest(request, New List(Of IPMedicineRequestDto) From {line})
        Dim listed As DataTable = New DialysisBLL().GetMedReqMasterDetailsFromDialysis("P001", "01")

        Assert.True(saved)
        Assert.Equal(1, listed.Rows.Count)
        Assert.Equal("2024010009", listed.Rows(0)("ReqNo"))
        Assert.Equal("ANIL KUMAR", listed.Rows(0)("DoctorName"))
        Assert.Equal("DIALYSIS STORE", listed.Rows(0)("OUC_DESC"))
        ' The quantity is stored on the line for IT1 under the caller's request number.
        Assert.Equal(2D, CDec(TestDb.Rows("SELECT drn_qty FROM patdrgreqdet WHERE dr_slno = '2024010009' AND it_code = 'IT1'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub IndependentPrescriptionIsRewrittenUnderItsSerial()
        TestDb.StartPage()
        TestDb.Empty("dialysis_prescription", "patientcommorbidities")
        ' Prescription 7 is not pending and has key 3; prescription 8 belongs to another patient.
        TestDb.Exec("INSERT INTO dialysis_prescription (dp_slno, pt_no, do_code, dpn_dryweight, dpc_pending, opn_key) VALUES (7, 'P001', 'D001', 60, 'N', 3), (8, 'P002', 'D001', 70, 'Y', 4)")
        ' DPslno 7 picks the row to rewrite. The doctor, start date and dry weight change, and one
        ' comorbidity, DM, is given.
        Dim presc = New Dialysis With {.DPslno = 7, .PatientNo = "P001", .DocCode = "D002", .StartDate = New Date(2024, 4, 1), .DryWeight = 61.5, .DialDuration = 4,
            .UserCode = "ADMN", .LstCommorbidities = New List(Of PatientCommorbidities) From {New PatientCommorbidities With {.CommorbidityCode = "DM"}}}

        ' No consult is passed, and the mode is "E".
        Assert.True(New DialysisBLL().SaveIndependentDialysisPresc(Nothing, presc, "E"))

        Dim rows = TestDb.Rows("SELECT dp_slno, do_code, dpn_dryweight, dpc_pending, opn_key FROM dialysis_prescription ORDER BY dp_slno").Rows
        Assert.Equal(2, rows.Count)
        ' The doctor changes to D002, while pending stays N.
        Assert.Equal({"D002", "N"}, {rows(0)("do_code"), rows(0)("dpc_pending")})
        ' The dry weight becomes 61.5, and opn_key stays 3 although the DTO set none.
        Assert.Equal({61.5D, 3D}, {CDec(rows(0)("dpn_dryweight")), CDec(rows(0)("opn_key"))})
        ' Row 8 is left unchanged.
        Assert.Equal(70D, CDec(rows(1)("dpn_dryweight")))
        ' DM is stored for P001.
        Assert.Equal("DM", TestDb.Rows("SELECT cbc_code FROM patientcommorbidities WHERE pt_no = 'P001'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub NewPlanSavesTheComorbiditiesOfAPatientWhoHasSomeAlready()
        TestDb.StartPage()
        TestDb.Empty("dialysisplan", "dialysisvisit", "dialysis_prescription", "patientcommorbidities")
        ' Visit 11 belongs to prescription 7 of P001.
        TestDb.Exec("INSERT INTO dialysisvisit (dv_slno, dp_slno, pt_no) VALUES (11, 7, 'P001')")
        TestDb.Exec("INSERT INTO dialysis_prescription (dp_slno, pt_no) VALUES (7, 'P001')")
        ' DM is already stored for P001, with status N.
        TestDb.Exec("INSERT INTO patientcommorbidities (cbc_code, pt_no, pcc_status) VALUES ('DM', 'P001', 'N')")
        Dim plan As New HDialysisPlanDTO With {.DvSlno = "11", .LstCommorbidities = New List(Of PatientCommorbidities) From {
            New PatientCommorbidities With {.CommorbidityCode = "DM", .PatientNo = "P001", .UserCode = "ADMN", .CommStat = "Y"},
            New PatientCommorbidities With {.CommorbidityCode = "HTN", .PatientNo = "P001", .UserCode = "ADMN", .CommStat = "Y"}}}

        Assert.True(New DialysisBLL().SaveUpdateHDPlan(plan, New Dialysis(), "N"c))

        ' The existing DM row ends with status Y.
        Assert.Equal("Y", TestDb.Rows("SELECT pcc_status FROM patientcommorbidities WHERE pt_no = 'P001' AND cbc_code = 'DM'").Rows(0)(0))
        ' HTN, which was not stored before, is added with Y.
        Assert.Equal("Y", TestDb.Rows("SELECT pcc_status FROM patientcommorbidities WHERE pt_no = 'P001' AND cbc_code = 'HTN'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub EditedPlanAddsAComorbidityNotYetStoredForThePatient()
        TestDb.StartPage()
        TestDb.Empty("dialysisplan", "dialysisvisit", "dialysis_prescription", "patientcommorbidities")
        TestDb.Exec("INSERT INTO dialysisvisit (dv_slno, dp_slno, pt_no) VALUES (11, 7, 'P001')")
        TestDb.Exec("INSERT INTO dialysis_prescription (dp_slno, pt_no) VALUES (7, 'P001')")
        ' DM is already stored with Y.
        TestDb.Exec("INSERT INTO patientcommorbidities (cbc_code, pt_no, pcc_status) VALUES ('DM', 'P001', 'Y')")
        Dim plan As New HDialysisPlanDTO With {.DvSlno = "11", .LstCommorbidities = New List(Of PatientCommorbidities) From {
            New PatientCommorbidities With {.CommorbidityCode = "HTN", .PatientNo = "P001", .UserCode = "ADMN", .CommStat = "Y"}}}

        ' Mode "E" with only HTN in the list.
        Assert.True(New DialysisBLL().SaveUpdateHDPlan(plan, New Dialysis(), "E"c))

        ' DM is kept and HTN is added, giving two rows.
        Assert.Equal(2, CType(New DialysisBLL().GetPatientCommorbidities("P001"), DataTable).Rows.Count)
    End Sub

    <Fact>
    Public Sub FlowSheetReadingWithoutTakeTimeIsListed()
        TestDb.StartPage()
        TestDb.Empty("hdflowsheet")
        ' This reading has no take time.
        TestDb.Exec("INSERT INTO hdflowsheet (ds_no, dv_slno, dsn_sbp) VALUES (4, 11, 130)")

        Dim sheet = New DialysisBLL().GetHemoDialysisFlowSheet("11")

        Assert.Equal(1, sheet.Count)
        Assert.Equal(130, sheet(0).SBP)
        ' A missing take time reads as Date.MinValue.
        Assert.Equal(Date.MinValue, sheet(0).TakeTime)
    End Sub

    <Fact>
    Public Sub VisitWithoutPrescriptionStillShowsThePatient()
        TestDb.StartPage()
        TestDb.Empty("patient", "salutation", "dialysisvisit", "dialysis_prescription", "doctor", "oppatientconsult")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P001', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' The visit has no prescription and no consultation.
        TestDb.Exec("INSERT INTO dialysisvisit (dv_slno, dv_no, pt_no, dvd_date) VALUES (11, '11', 'P001', '2024-03-11')")

        Dim details As DataTable = New DialysisBLL().GetPatientDetails("P001", "11")

        Assert.Equal(1, details.Rows.Count)
        Assert.Equal("JOHN MATHEW", details.Rows(0)("PTC_PTNAME"))
        ' The patient row is returned even though the doctor name is null.
        Assert.Equal(DBNull.Value, details.Rows(0)("DOC_NAME"))
    End Sub

    <Fact>
    Public Sub BookingMovedOverAnotherOnTheMachineIsRefused()
        TestDb.StartPage()
        TestDb.Empty("dialysisbooking", "equipmentblock", "equipments", "dialysisvisit")
        Dim day As New Date(2024, 3, 11)
        ' EQ1 is booked 10:00–12:00 for P001 and 08:00–09:00 for P002, which is booking 2.
        TestDb.Exec("INSERT INTO dialysisbooking (dbn_slno, eq_code, pt_no, dbd_bookfrmtime, dbd_booktotime, dbc_bookcancel) VALUES (1, 'EQ1', 'P001', $1, $2, 'N'), (2, 'EQ1', 'P002', $3, $4, 'N')",
                    day.AddHours(10), day.AddHours(12), day.AddHours(8), day.AddHours(9))
        ' Booking 2 is edited to 08:00–11:00, with OldToTime 09:00. The new span overlaps
        ' 10:00–12:00.
        Dim moved As New DialAppoinment With {.DBN_SLNO = 2, .EQ_CODE = "EQ1", .PT_NO = "P002", .EditMode = "E", .DBD_BOOKFRMTIME = day.AddHours(8), .DBD_BOOKTOTIME = day.AddHours(11),
            .OldToTime = day.AddHours(9), .DBC_REFDOCODE = "D001", .DBC_PTMOBILE = "", .DBC_PTEMAIL = "", .DBC_REMARKS = "", .RH_CODE = "", .DBC_CONFIRMREMARKS = "", .DBC_CONFIRM = "N"c}

        Dim result = New DialysisBLL().SaveDialBooking(moved)

        ' Refused with this exact message, including its trailing space.
        Assert.Equal("Overlapped Appoinment Exists For The Time Slot ", result)
        ' The stored end time stays at 09:00.
        Assert.Equal(day.AddHours(9), TestDb.Rows("SELECT dbd_booktotime FROM dialysisbooking WHERE dbn_slno = 2").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub NewBookingIsRefusedOverAnotherAndSavedInAFreeSlot()
        TestDb.StartPage()
        TestDb.Empty("dialysisbooking", "equipmentblock", "equipments", "dialysisvisit")
        Dim day As New Date(2024, 3, 11)
        ' A single booking, 10:00–12:00.
        TestDb.Exec("INSERT INTO dialysisbooking (dbn_slno, eq_code, pt_no, dbd_bookfrmtime, dbd_booktotime, dbc_bookcancel) VALUES (1, 'EQ1', 'P001', $1, $2, 'N')", day.AddHours(10), day.AddHours(12))
        ' Builds a two-hour booking for P002 that starts at the given hour.
        Dim booking = Function(fromHour As Integer) New DialAppoinment With {.EQ_CODE = "EQ1", .EQ_TYPE_CODE = "", .PT_NO = "P002", .DBC_PTSEX = "M"c, .DBC_CONFIRM = "N"c,
            .DBD_BOOKDATE = day, .DBD_BOOKFRMTIME = day.AddHours(fromHour), .DBD_BOOKTOTIME = day.AddHours(fromHour + 2), .UserCode = "ADMN"}

        ' 11:00–13:00 overlaps 10:00–12:00.
        Assert.Equal("Overlapped Appoinment Exists For The Time Slot ", New DialysisBLL().SaveDialBooking(booking(11)))
        ' 12:00–14:00 starts exactly where the existing booking ends, which does not count as an
        ' overlap.
        Assert.Equal("Success", New DialysisBLL().SaveDialBooking(booking(12)))

        ' Single() shows that only the accepted booking for P002 was stored.
        Assert.Equal(day.AddHours(12), TestDb.Rows("SELECT dbd_bookfrmtime FROM dialysisbooking WHERE pt_no = 'P002'").Rows.Cast(Of DataRow).Single()(0))
    End Sub

    <Fact>
    Public Sub NewBookingOverAShorterBookingOnTheMachineIsRefused()
        TestDb.StartPage()
        TestDb.Empty("dialysisbooking", "equipmentblock", "equipments", "dialysisvisit")
        Dim day As New Date(2024, 3, 11)
        ' The existing booking is 10:00–11:00.
        TestDb.Exec("INSERT INTO dialysisbooking (dbn_slno, eq_code, pt_no, dbd_bookfrmtime, dbd_booktotime, dbc_bookcancel) VALUES (1, 'EQ1', 'P001', $1, $2, 'N')", day.AddHours(10), day.AddHours(11))
        ' 09:00–12:00 wholly contains the existing booking.
        Dim booking As New DialAppoinment With {.EQ_CODE = "EQ1", .EQ_TYPE_CODE = "", .PT_NO = "P002", .DBC_PTSEX = "M"c, .DBC_CONFIRM = "N"c,
            .DBD_BOOKDATE = day, .DBD_BOOKFRMTIME = day.AddHours(9), .DBD_BOOKTOTIME = day.AddHours(12), .UserCode = "ADMN"}

        ' The booking is refused, so the check also catches a booking lying entirely inside the
        ' new one, not only one that crosses an end.
        Assert.Equal("Overlapped Appoinment Exists For The Time Slot ", New DialysisBLL().SaveDialBooking(booking))
    End Sub

End Class
