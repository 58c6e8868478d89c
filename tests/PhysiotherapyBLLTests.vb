' Tests the request, update, session-save and procedure-offer paths of PhysiotherapyBLL on tables
' seeded per test. Insert and update take an OP or IP flag as their second argument, and an OP
' request is read back with PAT_TYPE O. The reads return joined rows, so doctor name, sex and
' salutation come back formatted from DOCTOR, PATIENT and SALUTATION.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PhysiotherapyBLL.PhysiotherapyInsert writes a doctor's physiotherapy request for an OP visit into
''' PHYSIOTHERAPY under the next PHYSIOCODE; Physiotherapy(code) reads it back with doctor and patient,
''' Physiotherapy(patient, doctor, visit) lists the open requests. PhysiotherapyUpdate rewrites it.
''' SavePhysioTherapyResult saves a session's procedures (PHYSIOTHERAPYRESULTDETL) and, for an
''' in-patient, charges each as a PATSERVICE line numbered hospital || yy || 6 digits.
''' GetPhysioTherapyProcedures offers an out-patient the visit's treatments when the day has no procedures.
''' </summary>
Public Class PhysiotherapyBLLTests

    ''' <summary>
    ''' Builds a fresh request on each call, so a test can change fields on one copy without
    ''' affecting another.
    ''' </summary>
    Private Function NewRequest() As PhysiotherapyDto
        Return New PhysiotherapyDto With {
            .PtNo = "P0001", .VisitSlno = "V100", .VisitDate = New Date(2024, 6, 3, 9, 30, 0), .DocCode = "D001", .DeptCode = "01",
            .Diagnosis = "FROZEN SHOULDER ", .Treatment = "IFT, SHOULDER EXERCISES", .ReqStatus = "Y", .PhysioDoCode = "D009",
            .PhysiogStartDate = New Date(2024, 6, 4), .PhysioEndDate = New Date(2024, 6, 10), .UserCode = "ADMN"}
    End Function

    Private Sub PutTables()
        TestDb.Empty("physiotherapy", "doctor", "patient", "salutation")
        ' Seeds code 4 for another patient and visit, so the next code is 5 and the open-request
        ' list for this patient and visit sees only the new row.
        TestDb.Exec("INSERT INTO physiotherapy (physiocode, pt_no, vsc_slno, do_code, phy_mhcode) VALUES (4, 'P0002', 'V050', 'D001', '01')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptn_yearage, sa_code) VALUES ('P0001', 'ANNA JOSEPH', 'F', 44, 'MS')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MS', 'MS.')")
    End Sub

    <Fact>
    Public Sub RequestIsWrittenUnderTheNextCodeAndReadBack()
        TestDb.StartPage()
        PutTables()
        Dim request = NewRequest()

        ' On success the new code is written back into request.PhysioTherapyCode.
        Dim saved = New PhysiotherapyBLL().PhysiotherapyInsert(request, "OP")
        Dim found As DataTable = New PhysiotherapyBLL().Physiotherapy("5")
        Dim open As DataTable = New PhysiotherapyBLL().Physiotherapy("P0001", "D001", "V100")

        Assert.True(saved)
        Assert.Equal(5, request.PhysioTherapyCode)
        Assert.Equal(1, found.Rows.Count)
        ' The trailing space in the diagnosis is trimmed on save.
        Assert.Equal("FROZEN SHOULDER", found.Rows(0)("DIAGNOSIS"))
        Assert.Equal("ANIL KUMAR", found.Rows(0)("DOC_NAME"))
        ' Sex F comes back as Female, and the salutation alias MS. comes back as Ms.
        Assert.Equal("Female", found.Rows(0)("SEX"))
        Assert.Equal("Ms.", found.Rows(0)("SAC_ALIAS"))
        Assert.Equal(New Date(2024, 6, 4), found.Rows(0)("STARTDATE"))
        Assert.Equal("O", found.Rows(0)("PAT_TYPE"))
        Assert.Equal(1, open.Rows.Count)
        Assert.Equal("D009", open.Rows(0)("PHYSIO_DOCODE"))
    End Sub

    <Fact>
    Public Sub RequestMarkedNotNeededLosesItsDatesOnUpdate()
        TestDb.StartPage()
        PutTables()
        Call New PhysiotherapyBLL().PhysiotherapyInsert(NewRequest(), "OP")
        Dim edit = NewRequest()
        ' Code 5 selects the row just inserted, and ReqStatus N is the change that clears the
        ' dates.
        edit.PhysioTherapyCode = 5
        edit.ReqStatus = "N"
        edit.Treatment = "REVIEW LATER"

        Assert.True(New PhysiotherapyBLL().PhysiotherapyUpdate(edit, "OP"))

        Dim row = TestDb.Rows("SELECT treatment, req_status, phy_startdate, phy_enddate FROM physiotherapy WHERE physiocode = 5").Rows(0)
        Assert.Equal("REVIEW LATER", row("treatment"))
        Assert.Equal("N", row("req_status"))
        ' Both physiotherapy dates are written as NULL, although the DTO still carries start and
        ' end dates.
        Assert.True(IsDBNull(row("phy_startdate")))
        Assert.True(IsDBNull(row("phy_enddate")))
    End Sub

    <Fact>
    Public Sub InpatientSessionIsSavedWithItsChargeLines()
        TestDb.StartPage()
        TestDb.Empty("physiotherapyresult", "physiotherapyresultdetl", "physiotherapyequipdetl", "patservice", "ipadmiss", "patinsurance", "prdescdetl")
        ' The admission supplies room class GEN and insurance INS1, which lead the session to the
        ' GEN rates in PRDESCDETL and to the 10 percent co-payment.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, bd_code, rc_code, ins_slno) VALUES ('IP1', 'P0001', 'B12', 'GEN', 'INS1')")
        TestDb.Exec("INSERT INTO patinsurance (ins_slno, ip_copaymentper) VALUES ('INS1', 10)")
        TestDb.Exec("INSERT INTO prdescdetl (pd_code, rc_code, pdc_mhcode, pdn_amount) VALUES ('PH01', 'GEN', '01', 300), ('PH02', 'GEN', '01', 500)")
        Dim session As New PhysioResultDTO With {.PhysioCode = 5, .PhyCnt = 1, .OPIP = "IP", .ResultDate = New Date(2024, 6, 5), .IPNo = "IP1"}
        ' Two procedures give two result lines for the same doctor, so two charge lines with
        ' consecutive serials are expected.
        For Each pdCode In {"PH01", "PH02"}
            Dim line As New PhysiotherapyDto With {.PhysioTherapyCode = 5, .Phycnt = 1, .OPIP = "IP", .IpNo = "IP1", .DocCode = "D009", .Procedure = pdCode,
                                                   .PhysioResultDate = New Date(2024, 6, 5), .PhysioResult = "TOLERATED WELL"}
            line.lstDoctor.Add(New PhysioDoctorDTO With {.Docode = "D009"})
            session.lstPhysioresult.Add(line)
        Next

        Assert.True(New PhysiotherapyBLL().SavePhysioTherapyResult(session))

        ' Rates are the GEN prices 300 and 500, and co-payment is 10 percent of each: 30 and 50.
        ' Each serial is 01, then 24, then a six-digit counter from 000001; the fixed 24 matches
        ' the year of ResultDate, not the run date.
        Assert.Equal("0124000001:PH01:300:30 0124000002:PH02:500:50",
                     TestDb.Rows("SELECT string_agg(sv_slno || ':' || pd_code || ':' || svn_rate || ':' || ip_copayment, ' ' ORDER BY sv_slno) FROM patservice").Rows(0)(0))
        ' Each result detail row stores the serial of its charge line beside its procedure code,
        ' which ties the two tables together.
        Assert.Equal("0124000001:PH01 0124000002:PH02",
                     TestDb.Rows("SELECT string_agg(prc_svslno || ':' || prc_pdcode, ' ' ORDER BY prc_svslno) FROM physiotherapyresultdetl").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub OutpatientSessionWithoutProceduresOffersTheVisitsTreatments()
        TestDb.StartPage()
        ' The day has no PHYSIOTHERAPY_PROCEDURE rows, so whatever is offered has to come from the
        ' visit's investigations.
        TestDb.Empty("physiobooking", "physiotherapy_procedure", "oppatientinvgst", "physiotherapyresult", "prodescription")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, clinicalproccode) VALUES ('PH01', 'IFT', 'TREATMENT')")
        TestDb.Exec("INSERT INTO oppatientinvgst (pt_no, vsc_slno, vsd_date, pd_code, opc_mhcode) VALUES ('P0001', 'V100', '2024-06-05', 'PH01', '01')")
        TestDb.Exec("INSERT INTO physiotherapyresult (physiocode, pt_no, vsc_slno, phy_resultstatus) VALUES (5, 'P0001', 'V100', 'N')")

        ' The arguments are the code as text, the session date, session number 1, an empty value,
        ' the patient and OP; the visit's PH01 line is offered, and PRODESCRIPTION marks it as a
        ' treatment.
        Dim offered As DataTable = New PhysiotherapyBLL().GetPhysioTherapyProcedures("5", New Date(2024, 6, 5), 1, "", "P0001", "OP")

        Assert.Equal("PH01", offered.Rows(0)("PD_CODE"))
    End Sub

End Class
