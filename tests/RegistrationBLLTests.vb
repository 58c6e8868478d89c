' Each test starts with TestDb.StartPage, empties and seeds the tables it reads, then calls
' RegistrationBLL. It checks return values, the numbers that SaveVisit and SaveRevisit write back
' into the VisitDto and ReceiptDTO, and rows read back with TestDb.Rows. PutTables empties the
' visit, receipt and master tables and seeds one earlier morning visit today, for another patient
' with doctor D001, so that numbering and tokens continue from it. NewVisit, Fee and NewReceipt
' build a 10:00 visit, a 300 consultation line and a receipt whose net is passed in. Several tests
' pass text containing apostrophes and check it is stored as typed.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' RegistrationBLL.SaveVisit registers a registered patient's OP visit to a doctor with its
''' consultation-fee receipt, after checking the receipt's totals against its lines: VISITKEY,
''' RECEIPTMAST/RECEIPTDETL, VISITMAST, VISIT_DOCTORS and VISITDETL (with the session's next token);
''' OPReceiptDetail and GetVisitDoctors read the visit back. A receipt whose totals do not match its
''' lines is refused before anything is written. GetMRDSerialno offers the next yearly medical-record
''' serial of the session's hospital (GEN_MRDSERIALNO).
''' GetMLCNo gives the number a new MLC entry is saved under; RegistrationRenewalFee is due once the
''' registration (or the doctor's renewal) has lapsed; GetReceiptDetailsForDeletion finds the
''' patient's receipt of a day and kind.
''' SaveParamData saves the OP settings (OPPARAM, the hospital's OPPARAM_MULTI row, ...) and logs the
''' change (APPLOG).
''' SaveRevisitList turns booked appointments into visits (VISITKEY, VISIT_DOCTORS, VISITMAST and
''' VISITDETL with the booking's session and token), logs it and marks the booking arrived.
''' </summary>
Public Class RegistrationBLLTests

    ''' <summary>
    ''' Ten o'clock today, so the visit falls on the same day as the seeded visit and its token.
    ''' </summary>
    Private ReadOnly Today As Date = Date.Today.AddHours(10)
    Private ReadOnly Yy As String = (Date.Today.Year Mod 100).ToString("00")

    Private Sub PutTables()
        TestDb.StartPage()
        TestDb.Empty("visitmast", "visitdetl", "visitkey", "visit_doctors", "receiptmast", "receiptdetl", "insurancedetl", "advbookblck", "opbilladv",
                     "opcreditlimit", "patregistration", "csession", "docsession", "doctor", "doctor_multi", "hospital", "clinicalparam", "opparam",
                     "opparam_multi", "outlet", "opcounter", "users", "consultingroommaster", "department", "speciality", "complimentarytype",
                     "customer", "schememast", "mlctype", "tax")
        ' The seeded visit '01' + yy + '000007' holds token 4 in session MOR today, so the next
        ' visit takes serial '...000008' and token 5.
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, cs_code, vsn_token, vsd_date, mh_code) VALUES ('01' || $1 || '000007', 'P0009', 'D001', 'MOR', 4, $2, '01')", Yy, Date.Today)
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, pt_no, vsd_date, mh_code) VALUES ('01' || $1 || '000007', 'P0009', $2, '01')", Yy, Date.Today)
        TestDb.Exec("INSERT INTO csession (cs_code, csc_desc) VALUES ('MOR', 'MORNING')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code, doc_contype) VALUES ('D001', 'ANIL KUMAR', '01', 'C')")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc, dp_code) VALUES ('01', 'GENERAL MEDICINE', '01')")
        TestDb.Exec("INSERT INTO department (dp_code, dpc_desc) VALUES ('01', 'MEDICINE')")
    End Sub

    Private Function Fee() As ReceiptDTO
        Return New ReceiptDTO With {.Do_Code = "D001", .Pd_Code = "CONS", .Rpc_Code = "C", .RPN_QTY = "1", .Rpn_Rate = 300, .Rpn_GroAmt = 300, .Rpn_NetAmt = 300, .Rpn_Deduct = "0", .Rpn_Copayment = "0"}
    End Function

    ''' <summary>
    ''' Gross stays at 300 while net and cash follow the argument; only a net of 300 matches the
    ''' single fee line of 300.
    ''' </summary>
    Private Function NewReceipt(ByVal net As Decimal) As ReceiptDTO
        Return New ReceiptDTO With {.Bl_Code = "RG", .Rpc_Cacr = "C", .Rpc_Patient = "N", .Rpc_Type = "V", .Rpc_Ent = "V", .Ptc_Name = "JOHN MATHEW", .Sa_Code = "MR",
                                    .Do_Code = "D001", .Rpn_GroAmt = 300, .Rpn_NetAmt = net, .Rpn_Cash = net}
    End Function

    Private Function NewVisit() As VisitDto
        Return New VisitDto With {.PatientNo = "P0001", .DoctorCode = "D001", .cs_Code = "MOR", .HospitalCode = "01", .VisitDate = Today, .cn_Code = "OPC1", .UserCode = "ADMN"}
    End Function

    <Fact>
    Public Sub VisitIsRegisteredWithItsReceiptAndReadBack()
        PutTables()
        Dim visit = NewVisit()
        Dim receipt = NewReceipt(300)

        ' SaveVisit fills VisitSlNo, VisitSlNoUnique, vsn_Token, Rpc_SlNo and rp_no on the objects
        ' passed in. The reads below use those fields, so they must come after the save.
        Dim saved = New RegistrationBLL().SaveVisit(visit, False, New PatientDto With {.PtNo = "P0001"}, New List(Of ReceiptDTO) From {Fee()}, receipt, New List(Of ReceiptDTO))
        Dim detail As DataTable = New RegistrationBLL().OPReceiptDetail(receipt.Rpc_SlNo, "", "")
        Dim doctors As DataTable = New RegistrationBLL().GetVisitDoctors(visit.VisitSlNoUnique, "01")

        Assert.True(saved)
        Assert.Equal("01" & Yy & "000008", visit.VisitSlNo)
        ' receiptmast is empty, so the first receipt takes counter 000001 and number 1.
        Assert.Equal("01" & Yy & "000001", receipt.Rpc_SlNo)
        Assert.Equal("1", receipt.rp_no)
        Assert.Equal(5, visit.vsn_Token)
        Assert.Equal(1, detail.Rows.Count)
        Assert.Equal("P0001", detail.Rows(0)("PT_NO"))
        Assert.Equal("ANIL KUMAR", detail.Rows(0)("DOC_NAME"))
        Assert.Equal("MORNING", detail.Rows(0)("CSC_DESC"))
        Assert.Equal("MEDICINE", detail.Rows(0)("DPC_DESC"))
        Assert.Equal(300D, CDec(detail.Rows(0)("totnetamount")))
        Assert.Equal(300D, CDec(detail.Rows(0)("RPN_CASH")))
        Assert.Equal(5D, CDec(detail.Rows(0)("VSN_TOKEN")))
        Assert.Equal(visit.VisitSlNoUnique, detail.Rows(0)("VSC_SLNOUNIQ"))
        Assert.Equal(1, doctors.Rows.Count)
        Assert.Equal("D001", doctors.Rows(0)("DO_CODE"))
        ' P0001 has no earlier visit row, and the new row is written with vsc_first 'F'.
        Assert.Equal("F", TestDb.Rows("SELECT vsc_first FROM visitdetl WHERE pt_no = 'P0001'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub HomePhoneChangedOnAnUpdateIsKept()
        TestDb.StartPage()
        TestDb.Empty("patient")
        ' The stored home phone ends in 1 and the work phone in 9; the update changes only the
        ' home phone.
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_lophone, ptc_prphone) VALUES ('P0001', 'JOHN MATHEW', '0484000001', '0484000009')")
        Dim patient As New PatientDto With {.PtNo = "P0001", .PtFullName = "JOHN MATHEW", .PtDOB = New Date(1980, 5, 1), .PtHomePhone = "0484000002", .PtWorkPhone = "0484000009"}

        Assert.True(New RegistrationBLL().SavePatientRegistration(patient))

        Dim saved = TestDb.Rows("SELECT ptc_lophone, ptc_prphone FROM patient WHERE pt_no = 'P0001'").Rows(0)
        Assert.Equal("0484000002", saved("ptc_lophone"))
        Assert.Equal("0484000009", saved("ptc_prphone"))
    End Sub

    <Fact>
    Public Sub ReceiptWhoseTotalDoesNotMatchItsLinesIsRefused()
        PutTables()

        Dim refused = Assert.Throws(Of Exception)(Function() New RegistrationBLL().SaveVisit(NewVisit(), False, New PatientDto With {.PtNo = "P0001"}, New List(Of ReceiptDTO) From {Fee()}, NewReceipt(250), New List(Of ReceiptDTO)))

        ' The check runs before any write: a net of 250 against a fee line of 300 leaves no visit
        ' row and no receipt row.
        Assert.Equal("Mismatch in net amount", refused.Message)
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM visitmast WHERE pt_no = 'P0001'").Rows(0)(0))
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM receiptmast").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub NewPatientNumberStepsPastAdjoiningBlockedRanges()
        TestDb.StartPage()
        TestDb.Empty("hospital", "opparam", "opparam_multi", "blockpatientno", "patient")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name) VALUES ('01', 'GENERAL HOSPITAL')")
        TestDb.Exec("INSERT INTO opparam (opc_char, opc_chartroomwise) VALUES ('N', 'N')")
        TestDb.Exec("INSERT INTO opparam_multi (mh_code, opn_laopno) VALUES ('01', 4)")
        ' The last OP number, 4, gives 5, which lies in the blocked range 5–10. The next
        ' candidate, 11, lies in the adjoining range 11–12, so the number offered is 13, padded to
        ' ten digits.
        TestDb.Exec("INSERT INTO blockpatientno (bpc_from, bpc_to) VALUES ('0000000005', '0000000010'), ('0000000011', '0000000012')")

        Assert.Equal("0000000013", New RegistrationBLL().GeneratePatientNo())
    End Sub

    <Fact>
    Public Sub RevisitJoinsTheDaysVisitKeyAndTakesTheAdvance()
        PutTables()
        ' Today's visit key for P0001 already holds doctor D002; setting it on the visit makes the
        ' revisit join that key.
        Dim key = "01" & Yy & "000003"
        TestDb.Exec("INSERT INTO visitkey (vsc_slno, pt_no, vsd_date, vsc_mhcode) VALUES ($1, 'P0001', $2, '01')", key, Date.Today)
        TestDb.Exec("INSERT INTO visit_doctors (vsc_slnouniq, do_code, vsc_billstatus, doc_mhcode) VALUES ($1, 'D002', 'N', '01')", key)
        Dim visit = NewVisit()
        visit.VisitSlNoUnique = key
        Dim receipt = NewReceipt(300)
        ' Advance AR7 of 100 is to be applied against the new receipt.
        Dim advances As New List(Of BillingDto) From {New BillingDto With {.Ar_Slno = "AR7", .Oac_Amount = "100"}}

        Assert.True(New RegistrationBLL().SaveRevisit(visit, False, New PatientDto With {.PtNo = "P0001"}, New List(Of ReceiptDTO) From {Fee()}, receipt, New List(Of ReceiptDTO), "", "N", Nothing, False, Nothing, advances))

        Assert.Equal(key, visit.VisitSlNoUnique)
        ' The key now lists both doctors, and no second key is made.
        Assert.Equal({"D001", "D002"}, New RegistrationBLL().GetVisitDoctors(key, "01").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DO_CODE"))).OrderBy(Function(c) c).ToArray())
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM visitkey").Rows(0)(0))
        Assert.Equal(key, TestDb.Rows("SELECT vsc_slnouniq FROM visitmast WHERE vsc_slno = $1", visit.VisitSlNo).Rows(0)(0))
        ' One opbilladv row ties the advance to the new receipt serial, with amount 100 and module
        ' OPR.
        Dim adjusted = TestDb.Rows("SELECT opc_slno, oac_amount, oac_module FROM opbilladv WHERE ar_slno = 'AR7'").Rows.Cast(Of DataRow).Single()
        Assert.Equal(receipt.Rpc_SlNo, adjusted("opc_slno"))
        Assert.Equal(100D, CDec(adjusted("oac_amount")))
        Assert.Equal("OPR", adjusted("oac_module"))
    End Sub

    <Fact>
    Public Sub VisitKeyOfAnotherDayPassedInGivesWayToANewKey()
        PutTables()
        Dim key = "01" & Yy & "000002"
        ' The working date of hospital 01 is today, while the key passed in was made yesterday.
        TestDb.Exec("INSERT INTO opparam_multi (mh_code, opd_wdate) VALUES ('01', $1)", Date.Today)
        TestDb.Exec("INSERT INTO visitkey (vsc_slno, pt_no, vsd_date, vsc_mhcode) VALUES ($1, 'P0001', $2, '01')", key, Date.Today.AddDays(-1))
        TestDb.Exec("INSERT INTO visit_doctors (vsc_slnouniq, do_code, vsc_billstatus, doc_mhcode) VALUES ($1, 'D001', 'N', '01')", key)

        ' Returns 'G' and clears the ByRef key to an empty string, so the old key is not reused.
        Assert.Equal("G", New RegistrationBLL().VisitkeyGeneration("D001", "P0001", "MOR", key, "PC1"))
        Assert.Equal("", key)
    End Sub

    <Fact>
    Public Sub KioskRegistrationIsListedUnderTheNextNumber()
        PutTables()
        TestDb.Empty("salutation", "mstatus", "relation", "religion", "region", "occupation", "nationality", "refhosp", "refdoctor")
        ' Kiosk registration 4 already exists, so the new registration is numbered 5.
        TestDb.Exec("INSERT INTO patregistration (pr_no, prc_ptname, prd_date) VALUES (4, 'OLD ENTRY', $1)", Date.Today)
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.')")
        Dim kiosk As New KIOSkRegistrationDTO With {.SalutationCode = "MR", .PatientName = "JOHN MATHEW", .DOB = New Date(1980, 5, 1), .YearAge = 44, .Gender = "M",
                                                   .DoctorCode = "D001", .MobileNo = "9847000001", .LOAddress1 = "MG ROAD", .PRAddress1 = "KOCHI"}

        Dim saved = New RegistrationBLL().SaveKioskRegistartion(kiosk)

        Assert.Equal(5, saved.PRNo)
        Dim found As DataTable = New RegistrationBLL().GetKIOSKRegPatients("5")
        Assert.Equal("JOHN MATHEW", found.Rows.Cast(Of DataRow).Single()("PRC_PTNAME"))
        Assert.Equal("ANIL KUMAR", found.Rows(0)("DOC_NAME"))
        Assert.Equal("MEDICINE", found.Rows(0)("DPC_DESC"))
        ' The age text joins the year age 44, 'Y/' and the gender word for M.
        Assert.Equal("44Y/Male", found.Rows(0)("Age"))
        Assert.Equal("N", found.Rows(0)("SIGNED"))
        ' For registration 5 the call returns an empty string.
        Assert.Equal("", New RegistrationBLL().GetKioskRegPatientNumber(5))
    End Sub

    <Fact>
    Public Sub InvoicesOfTheKindAndDaysAskedAreListed()
        PutTables()
        TestDb.Empty("patient", "customer")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P0001', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO customer (cu_code, cuc_name) VALUES ('CU1', 'STAR HEALTH')")
        ' R1 falls in the range at 18:00 on 5 March. R2 is cancelled, R3 is dated 7 March, and R4
        ' belongs to hospital 02, so only R1 is expected.
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, rp_no, rpd_date, pt_no, cu_code, rpc_cacr, rpn_netamt, rpn_credit, rpc_cancel, mh_code) VALUES " &
                    "('R1', '11', $1, 'P0001', 'CU1', 'R', 300, 250, 'N', '01'), ('R2', '12', $1, 'P0001', NULL, 'C', 200, 0, 'Y', '01'), " &
                    "('R3', '13', $2, 'P0001', NULL, 'C', 100, 0, 'N', '01'), ('R4', '14', $1, 'P0001', NULL, 'C', 100, 0, 'N', '02')", New Date(2024, 3, 5, 18, 0, 0), New Date(2024, 3, 7))

        Dim found As DataTable = New RegistrationBLL().GetInvoiceDetails("OPR", New Date(2024, 3, 5), New Date(2024, 3, 6))

        Dim invoice = found.Rows.Cast(Of DataRow).Single()
        Assert.Equal("R1", invoice("BILLSLNO"))
        Assert.Equal("JOHN MATHEW", invoice("PTC_PTNAME"))
        Assert.Equal("STAR HEALTH", invoice("CUC_NAME"))
        ' CREDITAMT is rpn_credit, 250, not the net of 300.
        Assert.Equal(250D, CDec(invoice("CREDITAMT")))
    End Sub

    <Fact>
    Public Sub MedicalRecordSerialRunsPerHospitalAndYear()
        TestDb.StartPage()
        TestDb.Empty("visitmast")
        ' Serials are year + hospital code + a six-digit counter. Hospital 01's last counter is
        ' 000003, giving 000004, and hospital 02's higher 000009 is ignored.
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, ptc_mrdserno) VALUES ('V1', $1), ('V2', $2)", Date.Today.Year & "01000003", Date.Today.Year & "02000009")

        Assert.Equal(Date.Today.Year & "01000004", New RegistrationBLL().GetMRDSerialno())
    End Sub

    <Fact>
    Public Sub RenewalDueAndAdvanceBookingsAreFound()
        TestDb.StartPage()
        TestDb.Empty("advbookblck")
        TestDb.Exec("INSERT INTO advbookblck (pt_no, do_code, ptd_date, mh_code, adc_cancel) VALUES ('P0001', 'D001', $1, '01', NULL), ('P0001', 'D002', $1, '01', 'Y')", New Date(2024, 3, 5))
        Dim bll As New RegistrationBLL()

        ' 180 days from 1 March 2024 is 28 August 2024, so renewal is not yet due on 27 August and
        ' is due from 28 August. 12 months from 1 March 2024 is 1 March 2025.
        Assert.Equal("False", bll.GettingRenewalDate(New Date(2024, 3, 1), New Date(2024, 8, 27), 180, "D"))
        Assert.Equal("True", bll.GettingRenewalDate(New Date(2024, 3, 1), New Date(2024, 8, 28), 180, "D"))
        Assert.Equal("True", bll.GettingRenewalDate(New Date(2024, 3, 1), New Date(2025, 3, 1), 12, "M"))
        ' Two bookings fall on 5 March, but the second has adc_cancel 'Y', so the count is 1. The
        ' 9:00 time on the date passed does not stop the match.
        Assert.Equal("1", bll.CheckAdvanceBook(New Date(2024, 3, 5, 9, 0, 0), "P0001", "01"))
        ' D001's booking is live and D002's is cancelled.
        Assert.Equal("Y", bll.CheckAdvanceBookBlock(New Date(2024, 3, 5), "P0001", "I1", "D001", "01"))
        Assert.Equal("N", bll.CheckAdvanceBookBlock(New Date(2024, 3, 5), "P0001", "I1", "D002", "01"))
    End Sub

    <Fact>
    Public Sub VisitsCrossConsultationTransferDeletionAndTokenAreChecked()
        TestDb.StartPage()
        TestDb.Empty("visitdetl", "crossconsultation")
        ' Visit V1 has D001 cancelled and D002 live, both with token 3; V2 holds token 4 of D001
        ' for P0002.
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, cs_code, vsn_token, vsd_date, mh_code, vsc_cancel) VALUES " &
                    "('V1', 'P0001', 'D001', 'MOR', 3, $1, '01', 'Y'), ('V1', 'P0001', 'D002', 'MOR', 3, $1, '01', NULL), ('V2', 'P0002', 'D001', 'MOR', 4, $1, '01', NULL)", New Date(2024, 3, 5, 10, 0, 0))
        TestDb.Exec("INSERT INTO crossconsultation (cc_slno, vsc_slno, pt_no, do_code, ccc_docode) VALUES ('C1', 'V2', 'P0002', 'D001', 'D002')")
        Dim bll As New RegistrationBLL()
        Dim token = Function(no As Integer, ptNo As String) CStr(bll.CheckTokenDuplicate(New Date(2024, 3, 5), "D001", "MOR", no, ptNo, "01").Rows(0)("TokenStatus"))

        ' Only V2 has a cross-consultation row.
        Assert.Equal("Y", bll.GetCrossConsultation("V2"))
        Assert.Equal("N", bll.GetCrossConsultation("V1"))
        ' V1, which has a cancelled doctor row, gives 'Y'; V2 gives 'N'.
        Assert.Equal("Y", bll.GetTransDoctorDetails("V1"))
        Assert.Equal("N", bll.GetTransDoctorDetails("V2"))
        ' D002's live row on V1 counts 1, and D001's cancelled row counts 0.
        Assert.Equal("1", bll.GetVisitDetailsForDeletion("V1", "P0001", "D002"))
        Assert.Equal("0", bll.GetVisitDetailsForDeletion("V1", "P0001", "D001"))
        ' Token 4 is a duplicate for P0001 because P0002 holds it, but not for P0002 itself. Token
        ' 3 is held only by a cancelled row, so it is free.
        Assert.Equal("Y", token(4, "P0001"))
        Assert.Equal("N", token(4, "P0002"))
        Assert.Equal("N", token(3, "P0002"))
    End Sub

    <Fact>
    Public Sub DoctorsSessionIsFoundByWeekdayOrSeparateSchedule()
        TestDb.StartPage()
        TestDb.Empty("docsession", "docsessiondaywise", "docappschedulemast", "docappscheduledetl")
        ' D001 has a plain session, D002 a session limited to Monday, and D003 no session but a
        ' separate schedule on 5 March.
        TestDb.Exec("INSERT INTO docsession (do_code, cs_code, ssc_mhcode) VALUES ('D001', 'MOR', '01'), ('D002', 'MOR', '01')")
        TestDb.Exec("INSERT INTO docsessiondaywise (do_code, cs_code, ssc_mhcode, ddc_day) VALUES ('D002', 'MOR', '01', 'MON')")
        TestDb.Exec("INSERT INTO docappschedulemast (doc_slno, mh_code, doc_cancel) VALUES ('S1', '01', 'N')")
        TestDb.Exec("INSERT INTO docappscheduledetl (doc_slno, do_code, dod_date, doc_cancel) VALUES ('S1', 'D003', $1, 'N')", New Date(2024, 3, 5))
        Dim bll As New RegistrationBLL()
        Dim session = Function(doCode As String, day As Date) CStr(bll.GetDoctorSessionDetails(doCode, "MOR", day, "01", "").Rows(0)("DocSessionValue"))

        ' 4 March 2024 is a Monday and 5 March a Tuesday. D001 is found on any day, D002 only on
        ' the Monday, and D003 only on the scheduled 5 March.
        Assert.Equal("Y", session("D001", New Date(2024, 3, 5)))
        Assert.Equal("Y", session("D002", New Date(2024, 3, 4)))
        Assert.Equal("N", session("D002", New Date(2024, 3, 5)))
        Assert.Equal("Y", session("D003", New Date(2024, 3, 5)))
        Assert.Equal("N", session("D003", New Date(2024, 3, 6)))
    End Sub

    <Fact>
    Public Sub MlcEntryTakesTheNumberShownAndTheNextOneFollows()
        TestDb.StartPage()
        TestDb.Empty("mlcentry", "applog")
        ' Hospital 01's last MLC is 01000004 and hospital 02's is 02000009, so 01000005 is
        ' offered. Once an entry is saved under it, 01000006 follows.
        TestDb.Exec("INSERT INTO mlcentry (ml_slno, mlc_mhcode) VALUES ('01000004', '01'), ('02000009', '02')")
        Dim bll As New RegistrationBLL()

        Dim shown = bll.GetMLCNo()
        bll.SaveMlcEntry(New MLCEntryDto With {.ML_SLNO = shown, .PtNo = "4567", .MLD_ARRIVAL = New Date(2024, 5, 2, 10, 0, 0), .MLC_PLACE = "MG ROAD",
            .mhcode = "01", .MLC_BROUGHT = "POLICE", .DO_CODE = "D001", .ML_CODE = "RTA", .US_CODE = "ADMN"}, "N")

        Assert.Equal("01000005", shown)
        Assert.Equal("4567", TestDb.Rows("SELECT pt_no FROM mlcentry WHERE ml_slno = '01000005'").Rows(0)(0))
        Assert.Equal("01000006", bll.GetMLCNo())
    End Sub

    <Fact>
    Public Sub RenewalFeeIsDueOnceTheRegistrationOrTheDoctorsRenewalHasLapsed()
        TestDb.StartPage()
        TestDb.Empty("multihospital", "opparam", "opparam_multi", "patient", "actrenfeedetails", "doctor", "doctor_multi")
        ' Hospital 01 has mhc_docwiseregren 'N' and hospital 02 has 'Y'; only hospital 02's case
        ' reads actrenfeedetails and the doctor's own fee.
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_docwiseregren) VALUES ('01', 'N'), ('02', 'Y')")
        TestDb.Exec("INSERT INTO opparam (opc_rentype) VALUES ('M')")
        TestDb.Exec("INSERT INTO opparam_multi (mh_code, opn_renfee, opn_renprd) VALUES ('01', 150, 6), ('02', 150, 6)")
        ' P1 renewed on 10 January 2024 and P2 on 1 June 2023, under opc_rentype 'M' with
        ' opn_renprd 6 and fee 150.
        TestDb.Exec("INSERT INTO patient (pt_no, ptd_renw) VALUES ('P1', '2024-01-10'), ('P2', '2023-06-01')")
        TestDb.Exec("INSERT INTO doctor (do_code) VALUES ('D001')")
        TestDb.Exec("INSERT INTO doctor_multi (do_code, mh_code, don_renfee) VALUES ('D001', '02', 80)")
        TestDb.Exec("INSERT INTO actrenfeedetails (pt_no, do_code, vsc_mhcode, atd_validupto) VALUES ('P1', 'D001', '02', '2024-05-31')")
        Dim bll As New RegistrationBLL()
        Dim visit As New Date(2024, 5, 2)

        ' On 2 May 2024, six months from P1's renewal have not passed, while six months from P2's
        ' have, so only P2 owes 150.
        Assert.Equal(0.0, bll.RegistrationRenewalFee("P1", "D001", visit, "", "GEN", "01"))
        Assert.Equal(150.0, bll.RegistrationRenewalFee("P2", "D001", visit, "", "GEN", "01"))
        ' Under hospital 02, P1's renewal for D001 is valid until 31 May 2024. Nothing is due on 2
        ' May, and on 3 June the doctor's fee of 80 is due rather than the hospital's 150.
        Assert.Equal(0.0, bll.RegistrationRenewalFee("P1", "D001", visit, "", "GEN", "02"))
        Assert.Equal(80.0, bll.RegistrationRenewalFee("P1", "D001", New Date(2024, 6, 3), "", "GEN", "02"))
    End Sub

    <Fact>
    Public Sub ReceiptToCancelIsFoundByPatientDayAndKind()
        TestDb.StartPage()
        TestDb.Empty("receiptmast")
        ' R1 is P1's live receipt of kind N on 2 May, while P2's R2 is cancelled ('C').
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, pt_no, rpc_ent, rpd_date, rpc_cancel) VALUES ('R1', 'P1', 'N', '2024-05-02 10:15', NULL), ('R2', 'P2', 'N', '2024-05-02 11:00', 'C')")
        Dim bll As New RegistrationBLL()

        ' A receipt is found only for the matching patient and day, and a cancelled receipt is not
        ' found.
        Assert.Equal("Y", bll.GetReceiptDetailsForDeletion("P1", New Date(2024, 5, 2), "N"))
        Assert.Equal("N", bll.GetReceiptDetailsForDeletion("P1", New Date(2024, 5, 3), "N"))
        Assert.Equal("N", bll.GetReceiptDetailsForDeletion("P2", New Date(2024, 5, 2), "N"))
    End Sub

    <Fact>
    Public Sub PatientEditWithAnApostropheInTheGuardiansNameIsSavedAndLogged()
        TestDb.StartPage()
        TestDb.Empty("patient", "editlogmast", "editlogdetl", "applog", "cform")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, firstname, ptc_guardian) VALUES ('P0001', 'JOHN', 'JOHN', 'MATHEW')")
        Dim edits As New patienteditlog()
        ' Both the edit log line and the application log carry apostrophes, and both must be
        ' stored as typed.
        edits.pateditdetlist.Add(New patienteditdetllog With {.EDC_COLUMN = "PTC_GUARDIAN", .EDC_VALUEOLD = "MATHEW", .EDC_VALUENEW = "D'SOUZA", .EDC_COLUMNDESC = "Guardian"})
        Dim log As New ApplogDto With {.APC_MODULE = "OP", .APC_DOCNO = "P0001", .APD_DOCDATE = New Date(2024, 5, 2, 10, 0, 0), .APC_TYPE = "PATIENT EDIT", .APC_BEFORE = "MATHEW",
                                       .APC_ACTION = "E", .APC_AFTER = "D'SOUZA", .PT_NO = "P0001", .US_CODE = "ADMN", .APC_REASON = "GUARDIAN'S NAME CORRECTED", .CREATED_US_CODE = "ADMN", .apc_mhcode = "01"}

        Assert.True(New RegistrationBLL().Editpatient(New PatientDto With {.PtNo = "P0001", .PtFirstName = "John", .Ptc_Guardian = "D'SOUZA", .UserCode = "ADMN"}, edits, log))

        Assert.Equal("D'SOUZA", TestDb.Rows("SELECT ptc_guardian FROM patient WHERE pt_no = 'P0001'").Rows(0)(0))
        Assert.Equal({"D'SOUZA", "GUARDIAN'S NAME CORRECTED"}, TestDb.Rows("SELECT apc_after, apc_reason FROM applog WHERE pt_no = 'P0001'").Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub PendingVisitRequisitionWithoutADoctorIsFound()
        TestDb.StartPage()
        TestDb.Empty("visitreqmast", "patient", "doctor", "speciality", "department")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P0001', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' The request has no doctor (do_code NULL) and must still be found.
        TestDb.Exec("INSERT INTO visitreqmast (vrq_slno, pt_no, vsc_type, vrc_reqtomhcode, do_code) VALUES ('VR1', 'P0001', 'N', '01', NULL)")

        Dim found As DataTable = New RegistrationBLL().GetPendingvistRequisition("VR1")

        ' The stored upper-case name comes back in title case.
        Assert.Equal("John Mathew", found.Rows.Cast(Of DataRow).Single()("PTC_PTNAME"))
    End Sub

    <Fact>
    Public Sub PatientUpdatedThroughTheApiKeepsItsReligionCodeAndHomePhone()
        TestDb.StartPage()
        TestDb.Empty("patient", "religion", "salutation", "mstatus", "region", "bloodgroup", "introductionsource", "occupation", "organisation", "pattype")
        TestDb.Exec("INSERT INTO religion (rl_code, rlc_desc) VALUES ('HIN', 'HINDU')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MS', 'MS.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_lophone, ptc_prphone) VALUES ('P0001', 'ANNA MATHEW', '0484-2400001', '0484-2800001')")
        ' Religion is given by its description 'Hindu' and must be stored as code HIN. The home
        ' phone equals the stored one, while the work phone changes.
        Dim updated As New PatientDto With {.PtNo = "P0001", .SalutationCode = "Ms.", .PtFullName = "ANNA MATHEW", .PtFirstName = "ANNA", .PtGender = "F", .PtDOB = New Date(1990, 6, 15), .YearAge = 33,
                                            .PtReligion = "Hindu", .PtHomePhone = "0484-2400001", .PtWorkPhone = "0484-2800002", .HospitalCode = "01"}

        ' For an existing patient number, the call updates that patient and returns its number.
        Assert.Equal("P0001", New RegistrationBLL().CreatePatientAPI(updated))

        Assert.Equal({"HIN", "0484-2400001", "0484-2800002"}, TestDb.Rows("SELECT rl_code, ptc_lophone, ptc_prphone FROM patient WHERE pt_no = 'P0001'").Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub AppointmentTurnedIntoAVisitKeepsTheReferringDoctorsNameWithAnApostrophe()
        PutTables()
        TestDb.Empty("appblock", "applog")
        ' Booking 21 is for session MOR with token 6 today, and the visit takes both values from
        ' it.
        TestDb.Exec("INSERT INTO advbookblck (bk_slno, lh_code, mh_code, do_code, cs_code, don_token, pt_no, ptd_date) VALUES (21, '01', '01', 'D001', 'MOR', 6, 'P0001', $1)", Date.Today)
        Dim visit As New VisitDto With {.PatientNo = "P0001", .pt_No = "P0001", .DoctorCode = "D001", .HospitalCode = "01", .VisitDate = Today, .cn_Code = "OPC1", .UserCode = "ADMN",
                                        .App_BkSlno = 21, .VisitKeyGeneration = "Y", .DO_NAME = "D'SOUZA", .userRemarks = "PATIENT'S REQUEST"}

        Assert.True(New RegistrationBLL().SaveRevisitList(visit, New List(Of VisitDto) From {visit}))

        Assert.Equal(New Object() {"D'SOUZA", "MOR", 6D}, TestDb.Rows("SELECT vsc_refdoctor, cs_code, vsn_token FROM visitdetl WHERE pt_no = 'P0001'").Rows(0).ItemArray)
        Assert.Equal("PATIENT'S REQUEST", TestDb.Rows("SELECT vsc_userremarks FROM visitmast WHERE pt_no = 'P0001'").Rows(0)(0))
        ' The booking is marked with ptc_mark 'Y'.
        Assert.Equal("Y", TestDb.Rows("SELECT ptc_mark FROM advbookblck WHERE bk_slno = 21").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub OPSettingsWithAnApostropheInTheImagePathAreSavedAndLogged()
        TestDb.StartPage()
        TestDb.Empty("opparam", "opparam_multi", "multihospital", "hospital", "opcounter", "applog")
        TestDb.Exec("INSERT INTO opparam (opc_char) VALUES ('N')")
        ' There are rows for two hospitals: only hospital 01's row takes the new values, and
        ' hospital 02's keeps 9.
        TestDb.Exec("INSERT INTO opparam_multi (mh_code, opn_laopno) VALUES ('01', 4), ('02', 9)")
        Dim settings As New OpParamDto With {.OPC_CHAR = "Y", .OPD_MINDOB = New Date(1900, 1, 1), .OPN_LAOPNO = "5", .opvisitclosedays = "3", .OPC_PATIENTIMAGEPATH = "D:\PATIENT'S IMAGES"}
        Dim log As New ApplogDto With {.APC_MODULE = "OP", .APD_DOCDATE = New Date(2024, 5, 2, 15, 30, 0), .APC_TYPE = "OP PARAMETER", .APC_ACTION = "M",
                                       .APC_AFTER = "D:\PATIENT'S IMAGES", .US_CODE = "ADMN", .CREATED_US_CODE = "ADMN", .apc_mhcode = "01"}

        Assert.True(New RegistrationBLL().SaveParamData(settings, log))

        Assert.Equal({"Y", "D:\PATIENT'S IMAGES"}, TestDb.Rows("SELECT opc_char, opc_patientimagepath FROM opparam").Rows(0).ItemArray)
        Assert.Equal(New Object() {5D, 3D}, TestDb.Rows("SELECT opn_laopno, opn_visitclosedays FROM opparam_multi WHERE mh_code = '01'").Rows(0).ItemArray)
        Assert.Equal(9D, TestDb.Rows("SELECT opn_laopno FROM opparam_multi WHERE mh_code = '02'").Rows(0)(0))
        ' The log keeps the text with its apostrophe and the APD_DOCDATE given on the log, not the
        ' time of saving.
        Assert.Equal(New Object() {"D:\PATIENT'S IMAGES", New Date(2024, 5, 2, 15, 30, 0)}, TestDb.Rows("SELECT apc_after, apd_docdate FROM applog").Rows(0).ItemArray)
    End Sub

End Class
