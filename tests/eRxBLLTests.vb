' Tests the electronic prescription flow. It covers saving an upload from a consultation, reading
' it back, downloading uploads and external prescriptions into pharmacy request rows, generating
' the prescription XML and searching the log. Each test seeds the diagnosis, medicine, dosage and
' route rows the upload joins, then checks stored rows directly. Several cases put an apostrophe
' into stored text or search input (an instruction, a generic name, an email, a patient name) and
' expect it back unchanged. GivenTwoDrugConsult is the shared two-drug setup. The download test
' saves the upload first under reference 90018, then downloads with that same reference.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' eRxBLL.SaveERxUpload records a consultation's electronic prescription sent to the health
''' authority (ERXUPLOADMAST with the patient, doctor's licence, payer and last weight; one
''' ERXUPLOADDETL activity per prescribed drug with its drug code; the primary diagnosis in
''' ERXDIAGNOSIS) and marks the prescription with the eRx reference; GetERxUploadedData reads the
''' header and the activities back by that reference.
''' </summary>
Public Class eRxBLLTests

    <Fact>
    Public Sub SelfPayPrescriptionUploadIsRecordedAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("erxuploadmast", "erxuploaddetl", "erxdiagnosis", "eclaimdenialcode", "hospital", "patient", "doctor", "speciality", "department", "salutation",
                     "opdiagnosis", "icdscodes", "visitdetl", "users", "poamaster", "opmedicinepresc", "meddesc", "dosagemast", "medroute", "uom", "remarks",
                     "extmedicine", "pharmacy", "nurse_assessment")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name) VALUES ('01', 'GENERAL HOSPITAL')")
        ' A birth date and an email are stored. The DOB is read back in the header.
        TestDb.Exec("INSERT INTO patient (pt_no, ptd_date, sa_code, ptc_ptname, ptd_dob, ptc_email) VALUES ('P1', $1, 'MR', 'JOHN MATHEW', $2, 'john@example.org')", New Date(2020, 1, 1), New Date(1980, 5, 17))
        ' doc_regno is the licence expected as CLINICIAN in the header.
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_alias, sp_code, doc_regno) VALUES ('D001', 'ANIL KUMAR', 'ANIL', 'S1', 'DHA-P-0012345')")
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, vsd_date) VALUES ('V1', 'P1', 'D001', $1)", Date.Today)
        TestDb.Exec("INSERT INTO icdscodes (ic_code, icc_version, icc_desc) VALUES ('J06.9', 'ICD10', 'ACUTE UPPER RESPIRATORY INFECTION')")
        ' primary is quoted because it is an SQL reserved word. Value 1 marks the principal
        ' diagnosis, the one later found in ERXDIAGNOSIS.
        TestDb.Exec("INSERT INTO opdiagnosis (opn_key, vsc_slno, pt_no, do_code, icd_code, icc_version, ""primary"") VALUES (5, 'V1', 'P1', 'D001', 'J06.9', 'ICD10', 1)")
        ' itc_drgcode DRG-0001 is the code the activity is expected to carry as ACT_CODE.
        TestDb.Exec("INSERT INTO meddesc (it_code, cm_code, itc_desc, itc_drgcode) VALUES ('M1', 'C1', 'CALPOL 500', 'DRG-0001')")
        TestDb.Exec("INSERT INTO dosagemast (ds_code, qty) VALUES ('BD', 2)")
        ' roa_code PO is the value expected as ACT_ROUTOFADMIN.
        TestDb.Exec("INSERT INTO medroute (mr_code, mr_desc, roa_code) VALUES ('OR', 'ORAL', 'PO')")
        TestDb.Exec("INSERT INTO pharmacy (ph_code, phc_name) VALUES ('PH1', 'MAIN PHARMACY')")
        ' One drug. vsn_number 10 and vsn_days 5 are expected as activity quantity 10 and duration
        ' 5, and ph_code PH1 as ERC_PHCODE.
        TestDb.Exec("INSERT INTO opmedicinepresc (opn_key, vsn_order, do_code, vsc_slno, vsc_medicine, cm_code, brand_name, it_code, vsn_qty, ds_code, mr_code, vsn_days, vsn_number, period_type, remarks, ph_code) " &
                    "VALUES (5, 1, 'D001', 'V1', 'PARACETAMOL', 'C1', 'CALPOL 500', 'M1', 1, 'BD', 'OR', 5, 10, 'D', 'AFTER FOOD', 'PH1')")
        ' Two weights thirty days apart. The latest, 72.5, is the one expected as WEIGHT.
        TestDb.Exec("INSERT INTO nurse_assessment (na_slno, pt_no, opn_weight, ent_date) VALUES (1, 'P1', 70, $1), (2, 'P1', 72.5, $2)", Date.Today.AddDays(-30), Date.Today)
        ' The insurance serial is blank, and the header payer is expected as SelfPay.
        Dim consult As New OpConsultDto With {.OpnKey = 5, .PatientNo = "P1", .DoctorCode = "D001", .VisitSlNo = "V1", .InsuranceSlNo = ""}

        ' 90017 is the reference both queries below use, and the one expected in
        ' opmedicinepresc.erxrefno. The sender comes from HospitalSenderID.
        Dim saved = New eRxBLL().SaveERxUpload(New PatientDto, consult, New HospitalDto With {.HospitalSenderID = "MF1234"}, "T", 90017, "ERX-0001", "ERX-0001.xml")
        ' HEADER and ACTION select which part of the stored upload GetERxUploadedData returns.
        Dim header As DataTable = New eRxBLL().GetERxUploadedData("90017", "HEADER")
        Dim actions As DataTable = New eRxBLL().GetERxUploadedData("90017", "ACTION")

        Assert.True(saved)
        Dim h = header.Rows.Cast(Of DataRow).Single()
        ' ERXUPID is 1 because erxuploadmast was emptied. The ERXDIAGNOSIS row checked below is
        ' keyed by it.
        Assert.Equal(1D, CDec(h("ERXUPID")))
        ' Pairs expected values with column names so one assertion checks sender, receiver, payer,
        ' licence, patient, doctor, visit, pharmacy and file name together.
        Assert.Equal({"MF1234", "DHA", "SelfPay", "DHA-P-0012345", "P1", "D001", "V1", "PH1", "ERX-0001.xml"},
                     {"SENDERID", "RECEIVERID", "PAYERID", "CLINICIAN", "PT_NO", "DO_CODE", "VSC_SLNO", "ERC_PHCODE", "ERXUP_FILENAME"}.Select(Function(c) CStr(h(c))).ToArray())
        Assert.Equal(72.5D, CDec(h("WEIGHT")))
        Assert.Equal(New Date(1980, 5, 17), h("DOB"))
        Dim a = actions.Rows.Cast(Of DataRow).Single()
        ' Activity id 1ACT1 for the single prescribed drug.
        Assert.Equal("1ACT1", a("ACT_ID"))
        Assert.Equal("DRG-0001", a("ACT_CODE"))
        Assert.Equal("PO", a("ACT_ROUTOFADMIN"))
        Assert.Equal(10D, CDec(a("ACT_QTY")))
        Assert.Equal(5D, CDec(a("ACT_DURATION")))
        ' euc_mhcode 01 matches the only hospital row seeded.
        Assert.Equal("01", TestDb.Rows("SELECT euc_mhcode FROM erxuploadmast").Rows(0)(0))
        Assert.Equal("J06.9", TestDb.Rows("SELECT dia_code FROM erxdiagnosis WHERE erxupid = 1").Rows(0)(0))
        Assert.Equal("90017", TestDb.Rows("SELECT erxrefno FROM opmedicinepresc WHERE opn_key = 5").Rows(0)(0))
    End Sub

    ' A consultation with a secondary diagnosis stored before the principal one, a drug for 5 days
    ' with an instruction holding an apostrophe and a drug of period type 'T' (to be continued).
    Private Function GivenTwoDrugConsult() As OpConsultDto
        ' Starts its own page and empties every table it seeds, so each caller begins from the
        ' same state.
        TestDb.StartPage()
        TestDb.Empty("erxuploadmast", "erxuploaddetl", "erxdiagnosis", "eclaimdenialcode", "patient", "doctor", "opdiagnosis", "icdscodes", "visitdetl", "users",
                     "poamaster", "opmedicinepresc", "meddesc", "dosagemast", "medroute", "pharmacy", "nurse_assessment")
        TestDb.Exec("INSERT INTO patient (pt_no, ptd_date, sa_code, ptc_ptname, ptd_dob) VALUES ('P1', $1, 'MR', 'JOHN MATHEW', $2)", New Date(2020, 1, 1), New Date(1980, 5, 17))
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_alias, sp_code, doc_regno) VALUES ('D001', 'ANIL KUMAR', 'ANIL', 'S1', 'DHA-P-0012345')")
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, vsd_date) VALUES ('V1', 'P1', 'D001', $1)", Date.Today)
        TestDb.Exec("INSERT INTO icdscodes (ic_code, icc_version, icc_desc) VALUES ('J06.9', 'ICD10', 'ACUTE UPPER RESPIRATORY INFECTION'), ('E11.9', 'ICD10', 'TYPE 2 DIABETES')")
        ' The secondary diagnosis (2) is inserted before the principal (1), so the upload must
        ' choose by the flag and not by row order.
        TestDb.Exec("INSERT INTO opdiagnosis (opn_key, vsc_slno, pt_no, do_code, icd_code, icc_version, ""primary"") VALUES (5, 'V1', 'P1', 'D001', 'E11.9', 'ICD10', 2), (5, 'V1', 'P1', 'D001', 'J06.9', 'ICD10', 1)")
        TestDb.Exec("INSERT INTO meddesc (it_code, cm_code, itc_desc, itc_drgcode) VALUES ('M1', 'C1', 'CALPOL 500', 'DRG-0001'), ('M2', 'C2', 'GLUCOPHAGE 500', 'DRG-0002')")
        TestDb.Exec("INSERT INTO dosagemast (ds_code, qty) VALUES ('OD', 1)")
        ' In SQL, 'DON''T CRUSH' stores DON'T CRUSH. The second drug has period type T, 30 days
        ' and 30 units, and no remarks.
        TestDb.Exec("INSERT INTO opmedicinepresc (opn_key, vsn_order, do_code, vsc_slno, vsc_medicine, cm_code, brand_name, it_code, vsn_qty, ds_code, vsn_days, vsn_number, period_type, remarks) " &
                    "VALUES (5, 1, 'D001', 'V1', 'PARACETAMOL', 'C1', 'CALPOL 500', 'M1', 1, 'OD', 5, 5, 'D', 'DON''T CRUSH'), (5, 2, 'D001', 'V1', 'METFORMIN', 'C2', 'GLUCOPHAGE 500', 'M2', 1, 'OD', 30, 30, 'T', NULL)")
        Return New OpConsultDto With {.OpnKey = 5, .PatientNo = "P1", .DoctorCode = "D001", .VisitSlNo = "V1", .InsuranceSlNo = ""}
    End Function

    <Fact>
    Public Sub UploadKeepsThePrincipalDiagnosisAndAnInstructionWithAnApostrophe()
        Dim consult = GivenTwoDrugConsult()

        ' Saves under reference 90018, the same reference the download test uses.
        Assert.True(New eRxBLL().SaveERxUpload(New PatientDto, consult, New HospitalDto With {.HospitalSenderID = "MF1234"}, "T", 90018, "ERX-0002", "ERX-0002.xml"))

        ' A single row of type 1 with code J06.9: only the principal diagnosis is uploaded.
        Assert.Equal("1 J06.9", TestDb.Rows("SELECT dia_type || ' ' || dia_code FROM erxdiagnosis").Rows.Cast(Of DataRow).Single()(0))
        ' The instruction is stored with its apostrophe as typed.
        Assert.Equal("DON'T CRUSH", TestDb.Rows("SELECT act_instructions FROM erxuploaddetl WHERE act_code = 'DRG-0001'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub UploadWithApostrophesIsDownloadedToThePharmacy()
        Dim consult = GivenTwoDrugConsult()
        ' Pharmacy request and preauthorisation diagnosis tables are emptied, and a consultation
        ' row for key 5 is given.
        TestDb.Empty("oppatientconsult", "patdrgreqmst", "patdrgreqdet", "erxpreauthdiagnosis")
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key) VALUES (5)")
        ' An email with an apostrophe, set before the upload is saved.
        TestDb.Exec("UPDATE patient SET ptc_email = 'sean.o''neill@example.ie'")
        Assert.True(New eRxBLL().SaveERxUpload(New PatientDto, consult, New HospitalDto With {.HospitalSenderID = "MF1234"}, "T", 90018, "ERX-0002", "ERX-0002.xml"))
        ' Each prescription line gets an MRP of 2.5 after the upload and before the download.
        TestDb.Exec("UPDATE opmedicinepresc SET itn_mrp = 2.5")
        ' A minimal request whose activity 1ACT1 with code DRG-0001 matches the first uploaded
        ' drug. Its remarks are expected on the one pharmacy request line.
        Dim sXml = "<eRx.Request><Header><ReceiverID>MF1234</ReceiverID></Header><Prescription><PayerID>SelfPay</PayerID><Clinician>DHA-P-0012345</Clinician>" &
                   "<Patient><MemberID>SelfPay</MemberID><EmiratesIDNumber>784-1980-1234567-1</EmiratesIDNumber><DateOfBirth>17/05/1980</DateOfBirth><Weight>72</Weight></Patient>" &
                   "<Encounter><FacilityID>MF1234</FacilityID><Type>1</Type></Encounter><Activity><ID>1ACT1</ID><Type>5</Type><Code>DRG-0001</Code><Duration>5</Duration></Activity></Prescription></eRx.Request>"

        ' Downloads reference 90018 under payer SelfPay.
        Call New eRxBLL().Save_eRx_pharmacy("SelfPay", "90018", sXml, "ERX-0002.xml")

        ' The email with the apostrophe is found unchanged in erxuploadmast.
        Assert.Equal("sean.o'neill@example.ie", TestDb.Rows("SELECT emailid FROM erxuploadmast").Rows(0)(0))
        Assert.Equal("DON'T CRUSH", TestDb.Rows("SELECT remarks FROM patdrgreqdet").Rows.Cast(Of DataRow).Single()(0))
    End Sub

    <Fact>
    Public Sub ExternalPrescriptionWithAnApostropheIsDownloadedToThePharmacy()
        TestDb.StartPage()
        ' External case: there are no upload or patient rows, only the doctor found by licence and
        ' the medicine found by drug code.
        TestDb.Empty("erxuploadmast", "erxuploaddetl", "erxdiagnosis", "doctor", "meddesc", "medgencomb", "patdrgreqmst", "patdrgreqdet", "erxpreauthdiagnosis")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_regno) VALUES ('D001', 'ANIL KUMAR', 'DHA-P-0012345')")
        ' itc_status Y and cm_code C1 link drug code DRG-0001 to the generic name seeded next.
        TestDb.Exec("INSERT INTO meddesc (it_code, cm_code, itc_desc, itc_drgcode, itc_status) VALUES ('M1', 'C1', 'HARTMANN 500ML', 'DRG-0001', 'Y')")
        ' A generic name holding an apostrophe, expected in erxuploaddetl.cmc_desc.
        TestDb.Exec("INSERT INTO medgencomb (cm_code, cmc_desc) VALUES ('C1', 'HARTMANN''S SOLUTION')")
        ' A request from another sender with one IV activity of code DRG-0001, an instruction with
        ' an apostrophe, and a daily frequency.
        Dim sXml = "<eRx.Request><Header><SenderID>MF9999</SenderID><ReceiverID>MF1234</ReceiverID><TransactionDate>05/03/2024 10:30</TransactionDate></Header>" &
                   "<Prescription><ID>EXT-1</ID><Type>eRxRequest</Type><PayerID>SelfPay</PayerID><Clinician>DHA-P-0012345</Clinician>" &
                   "<Patient><MemberID>SelfPay</MemberID><EmiratesIDNumber>784-1980-1234567-1</EmiratesIDNumber><DateOfBirth>17/05/1980</DateOfBirth><Weight>72</Weight></Patient>" &
                   "<Encounter><FacilityID>MF9999</FacilityID><Type>1</Type></Encounter><Activity><ID>1</ID><Type>5</Type><Code>DRG-0001</Code><Quantity>10</Quantity><Duration>5</Duration>" &
                   "<Refills>0</Refills><RoutOfAdmin>IV</RoutOfAdmin><Instructions>DON'T MIX</Instructions><Frequency><UnitPerFrequency>1</UnitPerFrequency><FrequencyValue>2</FrequencyValue>" &
                   "<FrequencyType>Day</FrequencyType></Frequency></Activity></Prescription></eRx.Request>"

        ' The returned id goes to UpdateExternalErx. The request line is checked only after both
        ' calls.
        Dim upId = New eRxBLL().Save_ExternaleRx_pharmacy("SelfPay", "90019", sXml, "EXT-1.xml")
        Call New eRxBLL().UpdateExternalErx(upId)

        Assert.Equal("HARTMANN'S SOLUTION", TestDb.Rows("SELECT cmc_desc FROM erxuploaddetl").Rows(0)(0))
        Assert.Equal("DON'T MIX", TestDb.Rows("SELECT remarks FROM patdrgreqdet").Rows.Cast(Of DataRow).Single()(0))
    End Sub

    <Fact>
    Public Sub PrescriptionXmlGivesAToBeContinuedDrugItsOwnDuration()
        Dim consult = GivenTwoDrugConsult()
        ' Output path in the temp folder, passed to the generator.
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "erx-duration.xml")
        Dim uploadId As String = ""

        Dim xml = New Xml.XmlDocument()
        ' The returned XML string is parsed so that activities can be selected by code with XPath.
        xml.LoadXml(New eRxBLL().GenDHAEPrescriptionXML(New PatientDto, consult, New HospitalDto With {.HospitalSenderID = "MF1234"}, file, "T", uploadId))

        ' DRG-0002 is the period type T drug with 30 days, so its Duration must be 30.
        Assert.Equal("30", xml.SelectSingleNode("//Activity[Code='DRG-0002']/Duration").InnerText)
    End Sub

    <Fact>
    Public Sub ExternalPrescriptionKeepsThePatientEmailAndEachActivityFrequency()
        TestDb.StartPage()
        TestDb.Empty("erxuploadmast", "erxuploaddetl", "erxdiagnosis", "doctor", "meddesc")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_regno) VALUES ('D001', 'ANIL KUMAR', 'DHA-P-0012345')")
        ' Activity template: {0} fills the ID and the code suffix, and {1} the frequency type.
        Dim activity = "<Activity><ID>{0}</ID><Type>5</Type><Code>DRG-000{0}</Code><Quantity>10</Quantity><Duration>5</Duration><Refills>0</Refills><RoutOfAdmin>PO</RoutOfAdmin>" &
                       "<Instructions></Instructions><Frequency><UnitPerFrequency>1</UnitPerFrequency><FrequencyValue>2</FrequencyValue><FrequencyType>{1}</FrequencyType></Frequency></Activity>"
        ' Two activities, with frequency types Day and Once, and a patient Email element.
        Dim sXml = "<eRx.Request><Header><SenderID>MF9999</SenderID><ReceiverID>MF1234</ReceiverID><TransactionDate>05/03/2024 10:30</TransactionDate></Header>" &
                   "<Prescription><ID>EXT-1</ID><Type>eRxRequest</Type><PayerID>SelfPay</PayerID><Clinician>DHA-P-0012345</Clinician>" &
                   "<Patient><MemberID>SelfPay</MemberID><EmiratesIDNumber>784-1980-1234567-1</EmiratesIDNumber><DateOfBirth>17/05/1980</DateOfBirth><Weight>72</Weight><Email>john@example.org</Email></Patient>" &
                   "<Encounter><FacilityID>MF9999</FacilityID><Type>1</Type></Encounter>" & String.Format(activity, 1, "Day") & String.Format(activity, 2, "Once") & "</Prescription></eRx.Request>"

        Dim upId = New eRxBLL().Save_ExternaleRx_pharmacy("SelfPay", "90019", sXml, "EXT-1.xml")

        ' Upload id 1 because erxuploadmast was emptied.
        Assert.Equal("1", upId)
        Assert.Equal("john@example.org", TestDb.Rows("SELECT emailid FROM erxuploadmast").Rows(0)(0))
        ' coalesce shows a NULL frequency type as a dash. The expected pair means Day is stored as
        ' D and Once is stored as nothing.
        Dim freq = TestDb.Rows("SELECT coalesce(freq_frequencytype, '-') FROM erxuploaddetl ORDER BY act_id")
        Assert.Equal({"D", "-"}, freq.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub LogIsFoundByAPatientNameWithAnApostrophe()
        TestDb.StartPage()
        TestDb.Empty("dhpo_log", "patient", "doctor", "salutation")
        ' In SQL, 'O''BRIEN' stores the name with its apostrophe.
        TestDb.Exec("INSERT INTO patient (pt_no, sa_code, ptc_ptname) VALUES ('P2', 'MR', 'O''BRIEN')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        ' Logs a failed upload for P2 by D001 today.
        Call New eRxBLL().SaveERxLog(New OpConsultDto With {.PatientNo = "P2", .DoctorCode = "D001", .VisitSlNo = "V2", .VisitDate = Date.Today}, "UPLOAD FAILED")

        ' A lower-case part of the name, apostrophe included, must still match P2.
        Dim found = New eRxBLL().GetERxLog(PtName:="o'bri")

        Assert.Equal("P2", found.Rows.Cast(Of DataRow).Single()("DLC_PTNO"))
    End Sub

End Class
