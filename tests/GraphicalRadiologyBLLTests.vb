' Two tests build one outpatient visit (visit, visit detail and consultation key 5 for doctor D001
' in hospital 01) and save one chest X-ray order through GraphicalRadiologyBLL.Save. The first
' checks each table the order reaches and reads it back with GetSavedData. The second only checks
' that text containing apostrophes is stored as typed. The visit date goes in as a $1 parameter,
' so every seeded row that keys on it carries the same value.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' GraphicalRadiologyBLL.Save: a doctor orders radiology examinations from the body chart in an
''' outpatient consultation. The procedure goes to the consultation's investigations
''' (OPPATIENTINVGST, 'GRAPHICAL'), a request (PATPROCDREQMST / PATPROCDREQDET, numbered by
''' GEN_PROCD_REQ_SLNO) for the lab and the examination itself (PATPROCDREQEXAMDETL);
''' GetSavedData shows the ordered examination back with its organ and procedure.
''' </summary>
Public Class GraphicalRadiologyBLLTests

    <Fact>
    Public Sub OrderedExaminationIsRequestedAndShownBack()
        TestDb.StartPage()
        TestDb.Empty("visitmast", "visitdetl", "visitreqmast", "oppatientconsult", "doctor", "users", "salutation", "clinicalparam", "outlet", "oppatientinvgst",
                     "patprocdreqmst", "patprocdreqdet", "patprocdreqexamdetl", "proexamorganprocdetl", "proexammast", "proradiologytype", "proorgansmast",
                     "prodescription", "prodescription_multi", "drproorgans", "insprocreqmst", "insprocreqdetl")
        Dim day As New Date(2024, 3, 5, 10, 30, 0)
        TestDb.Exec("INSERT INTO visitmast (vs_no, vsc_slno, pt_no, vsd_date) VALUES ('12', 'V0001', 'P0001', $1)", day)
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, vsd_date, mh_code, vsc_status) VALUES ('V0001', 'P0001', 'D001', $1, '01', 'C')", day)
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, pt_no, do_code, vsd_date, opc_mhcode, us_code) VALUES (5, 'V0001', 'P0001', 'D001', $1, '01', 'ADMN')", day)
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' Clinic outlet CL1 is tied to hospital 01, the hospital of the visit detail, and is
        ' expected as the investigation's ou_code.
        TestDb.Exec("INSERT INTO clinicalparam (mh_code, cpc_oucode) VALUES ('01', 'CL1')")
        TestDb.Exec("INSERT INTO proradiologytype (prc_code, prc_desc) VALUES ('XR', 'X-RAY')")
        TestDb.Exec("INSERT INTO proexammast (pe_code, pec_desc) VALUES ('E1', 'AP VIEW')")
        TestDb.Exec("INSERT INTO proorgansmast (po_code, poc_desc, pon_totalviews) VALUES ('O1', 'CHEST', 1)")
        ' Links radiology type XR, exam E1 and organ O1 to procedure R01, the same codes the DTO
        ' below carries.
        TestDb.Exec("INSERT INTO proexamorganprocdetl (prc_code, pe_code, po_code, pd_code) VALUES ('XR', 'E1', 'O1', 'R01')")
        ' CPT code 71045 is expected back unchanged from GetSavedData.
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, ou_code, cpt_code) VALUES ('R01', 'X-RAY CHEST AP', 'RAD', '71045')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('R01', '01')")
        Dim consult As New OpConsultDto With {.VisitSlNo = "V0001", .PatientNo = "P0001", .DoctorCode = "D001", .VisitDate = day}
        ' Quantity 1 at rate 350 with both approval flags N; the remarks given here are expected
        ' back as ClinicalInfo.
        Dim chest As New GraphicalRadiologyDto With {.PT_NO = "P0001", .VSC_SLNO = "V0001", .DO_CODE = "D001", .PRC_CODE = "XR", .PE_CODE = "E1", .PO_CODE = "O1",
            .PD_CODE = "R01", .lb_CODE = "RAD", .ApprovalRequired = "N", .AppReqrequest = "N", .Quantity = 1, .pRN_QTY = 1, .Rate = 350, .ItemSlno = 1, .Order = 1,
            .PRD_DATE = day, .PE_REMARKS = "COUGH 3 WEEKS", .Instructions = "", .PecDesc = "", .direction = "", .PRC_DISTINCTPDCODE = "", .UserCode = "ADMN"}

        Dim saved = New GraphicalRadiologyBLL().Save(New List(Of GraphicalRadiologyDto) From {chest}, consult, False, "")
        Dim shown As DataTable = New GraphicalRadiologyBLL().GetSavedData("P0001", "V0001", "D001")

        Assert.True(saved)
        Dim investigation = TestDb.Rows("SELECT opn_key, pd_code, procname, rate, ou_code, oucode1 FROM oppatientinvgst").Rows(0)
        ' opn_key 5 is the seeded consultation's key, although neither DTO passed to Save carries
        ' a key.
        Assert.Equal({5D, 350D}, {investigation("opn_key"), investigation("rate")})
        ' The investigation is tagged GRAPHICAL; CL1 is the clinic outlet of hospital 01, and RAD
        ' is both the lab code given and the procedure's outlet.
        Assert.Equal({"R01", "GRAPHICAL", "CL1", "RAD"}, {investigation("pd_code"), investigation("procname"), investigation("ou_code"), investigation("oucode1")})
        Dim request = TestDb.Rows("SELECT m.pr_slno, m.lb_code, d.pd_code, d.prn_qty FROM patprocdreqmst m, patprocdreqdet d WHERE m.pr_slno = d.pr_slno").Rows(0)
        ' The first request number is expected to be 2024000001, and GetSavedData must show the
        ' same number.
        Assert.Equal("2024000001", request("pr_slno"))
        Assert.Equal({"RAD", "R01"}, {request("lb_code"), request("pd_code")})
        Assert.Equal(1, shown.Rows.Count)
        ' Organs joins the type, exam and organ descriptions in that order: X-RAY, AP VIEW, CHEST.
        Assert.Equal("X-RAY AP VIEW CHEST", shown.Rows(0)("Organs"))
        Assert.Equal("COUGH 3 WEEKS", shown.Rows(0)("ClinicalInfo"))
        Assert.Equal("2024000001", shown.Rows(0)("pr_slno"))
        Assert.Equal("71045", shown.Rows(0)("CPT_CODE"))
    End Sub

    <Fact>
    Public Sub RemarksAndInstructionsWithAnApostropheAreSaved()
        TestDb.StartPage()
        ' The radiology type, exam and organ masters are neither emptied nor seeded here, and Save
        ' is still expected to return True.
        TestDb.Empty("visitmast", "visitdetl", "visitreqmast", "oppatientconsult", "doctor", "clinicalparam", "outlet", "oppatientinvgst",
                     "patprocdreqmst", "patprocdreqdet", "patprocdreqexamdetl", "prodescription", "prodescription_multi", "insprocreqmst", "insprocreqdetl")
        Dim day As New Date(2024, 3, 5, 10, 30, 0)
        TestDb.Exec("INSERT INTO visitmast (vs_no, vsc_slno, pt_no, vsd_date) VALUES ('12', 'V0001', 'P0001', $1)", day)
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, vsd_date, mh_code, vsc_status) VALUES ('V0001', 'P0001', 'D001', $1, '01', 'C')", day)
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, pt_no, do_code, vsd_date, opc_mhcode, us_code) VALUES (5, 'V0001', 'P0001', 'D001', $1, '01', 'ADMN')", day)
        TestDb.Exec("INSERT INTO clinicalparam (mh_code, cpc_oucode) VALUES ('01', 'CL1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, ou_code) VALUES ('R01', 'X-RAY CHEST AP', 'RAD')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('R01', '01')")
        Dim consult As New OpConsultDto With {.VisitSlNo = "V0001", .PatientNo = "P0001", .DoctorCode = "D001", .VisitDate = day}
        ' Both free-text fields hold one apostrophe, the character that ends a string literal in
        ' SQL.
        Dim chest As New GraphicalRadiologyDto With {.PT_NO = "P0001", .VSC_SLNO = "V0001", .DO_CODE = "D001", .PRC_CODE = "XR", .PE_CODE = "E1", .PO_CODE = "O1",
            .PD_CODE = "R01", .lb_CODE = "RAD", .ApprovalRequired = "N", .AppReqrequest = "N", .Quantity = 1, .pRN_QTY = 1, .Rate = 350, .ItemSlno = 1, .Order = 1,
            .PRD_DATE = day, .PE_REMARKS = "FELL ON HIS CHILD'S TOY", .Instructions = "PATIENT'S LEFT SIDE", .PecDesc = "", .direction = "", .PRC_DISTINCTPDCODE = "", .UserCode = "ADMN"}

        Dim saved = New GraphicalRadiologyBLL().Save(New List(Of GraphicalRadiologyDto) From {chest}, consult, False, "")

        Assert.True(saved)
        ' Each value must come back exactly as given, with the apostrophe neither doubled nor cut
        ' off.
        Assert.Equal({"FELL ON HIS CHILD'S TOY", "PATIENT'S LEFT SIDE"}, TestDb.Rows("SELECT pe_remarks, pec_instructions FROM patprocdreqexamdetl").Rows(0).ItemArray)
    End Sub

End Class
