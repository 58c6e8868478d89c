' Registers visits through CANewRegistrationBLL against emptied master tables and reads them back.
' SaveVisit and SaveRevisit fill serials and numbers into the visit DTO passed in, so assertions
' read them from that same object. In one test the patient number comes from GeneratePatientNo
' before SaveVisit. Serial expectations are built from '01' and the current two-digit year, so
' they hold in any year.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CANewRegistrationBLL.SaveVisit with a new registration: the patient is written to PATIENT and
''' the visit to the doctor under the next visit serial, visit key and visit number (VISITKEY,
''' VISIT_DOCTORS, VISITMAST, VISITDETL); GetVisitDetailsForRevisit shows the visit back. SaveRevisit
''' registers a known patient's visit with its fee receipt (RECEIPTMAST, RECEIPTDETL).
''' </summary>
Public Class CANewRegistrationBLLTests

    ''' <summary>
    ''' Empties every table the registration paths read or write, then seeds the doctor, counter,
    ''' user and session codes the DTOs refer to.
    ''' </summary>
    Private Sub PutMasters()
        TestDb.Empty("patient", "cform", "visitkey", "visit_doctors", "visitmast", "visitdetl", "receiptmast", "receiptdetl", "hospital", "clinicalparam", "opparam",
                     "opparam_multi", "outlet", "doctor", "opcounter", "users", "csession", "consultingroommaster", "schememast")
        TestDb.Exec("INSERT INTO hospital (hoc_name, hon_fmonth) VALUES ('GENERAL HOSPITAL', 4)")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO opcounter (cn_code, cnc_desc) VALUES ('CN1', 'OP COUNTER 1')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO csession (cs_code, csc_desc) VALUES ('MOR', 'MORNING')")
    End Sub

    <Fact>
    Public Sub NewPatientsVisitIsRegisteredAndShown()
        TestDb.StartPage()
        PutMasters()
        ' An earlier visit with counter 000006 and number 000041 makes the next visit serial end
        ' in 000007 and the next visit number 000042.
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, vs_no, mh_code, pt_no) VALUES ($1, '000041', '01', 'P0000')", "01" & Date.Today.ToString("yy") & "000006")
        ' The name is given in lower case and expected to be stored in upper case.
        Dim patient As New CANewRegPatientDto With {.PtNo = "P0001", .PtFullName = "anu thomas", .PtFirstName = "anu", .PtGender = "F", .PtDOB = New Date(1995, 2, 20),
            .YearAge = 29, .SalutationCode = "MS", .PtMobile = "9847000004", .UserCode = "ADMN", .mhcode = "01", .Ptc_Patient = "N", .ptmlc = "N"}
        Dim visit As New CANewRegVisitDto With {.HospitalCode = "01", .DoctorCode = "D001", .cs_Code = "MOR", .vsn_Token = 5, .cn_Code = "CN1", .us_Code = "ADMN",
            .VisitDate = Date.Today.AddHours(9.5)}

        ' True selects a new registration, so the patient row is written too.
        Dim saved = New CANewRegistrationBLL().SaveVisit(visit, True, patient, Nothing, Nothing, Nothing)
        ' VisitSlNo was filled into the DTO by SaveVisit.
        Dim shown As DataTable = New CANewRegistrationBLL().GetVisitDetailsForRevisit(visit.VisitSlNo)

        Assert.True(saved)
        Assert.Equal("01" & Date.Today.ToString("yy") & "000007", visit.VisitSlNo)
        Assert.Equal("000042", visit.VisitNo)
        Assert.Equal("ANU THOMAS", TestDb.Rows("SELECT trim(ptc_ptname) FROM patient WHERE pt_no = 'P0001'").Rows(0)(0))
        Assert.Equal(1, shown.Rows.Count)
        Assert.Equal("P0001", shown.Rows(0)("patientno"))
        Assert.Equal("ANIL KUMAR", shown.Rows(0)("DOC_NAME"))
        Assert.Equal("MORNING", shown.Rows(0)("CSC_DESC"))
        Assert.Equal(5D, CDec(shown.Rows(0)("VSN_TOKEN")))
        ' VisitSlNoUnique is a separate key, also filled by SaveVisit, under which the VISITKEY
        ' and VISIT_DOCTORS rows are found.
        Assert.Equal(visit.VisitSlNoUnique, shown.Rows(0)("VSC_SLNOUNIQ"))
        Assert.Equal("P0001", TestDb.Rows("SELECT pt_no FROM visitkey WHERE vsc_slno = $1", visit.VisitSlNoUnique).Rows(0)(0))
        Assert.Equal("D001", TestDb.Rows("SELECT do_code FROM visit_doctors WHERE vsc_slnouniq = $1", visit.VisitSlNoUnique).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub RevisitOfAKnownPatientIsRegisteredWithItsReceipt()
        TestDb.StartPage()
        PutMasters()
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptn_yearage) VALUES ('P0001', 'ANU THOMAS', 28)")
        ' The patient's earlier visit, number 000041, leads to number 000042 for the revisit.
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, vs_no, mh_code, pt_no, cn_code, vsd_date) VALUES ('OLD1', '000041', '01', 'P0001', 'CN1', '2024-01-10')")
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, do_code, pt_no, mh_code) VALUES ('OLD1', 'D001', 'P0001', '01')")
        ' Receipt number 17 in series B1 makes the new receipt 18; this row's serial 'X' is not in
        ' the year's form, and the new serial counter is expected to start at 000001.
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, rp_no, bl_code, rpc_cacr, mh_code) VALUES ('X', '17', 'B1', 'C', '01')")
        Dim patient As New CANewRegPatientDto With {.PtNo = "P0001", .YearAge = 29, .UserCode = "ADMN", .mhcode = "01"}
        Dim visit As New CANewRegVisitDto With {.HospitalCode = "01", .PatientNo = "P0001", .DoctorCode = "D001", .cs_Code = "MOR", .vsn_Token = 3, .cn_Code = "CN1",
            .us_Code = "ADMN", .VisitDate = Date.Today.AddHours(10)}
        Dim receipt As New CANewRegReceiptDto With {.Bl_Code = "B1", .Rpc_Cacr = "C", .Rpc_Patient = "N", .Rpc_Type = "V", .Cn_Code = "CN1", .Ptc_Name = "ANU THOMAS",
            .Do_Code = "D001", .Rpn_GroAmt = 300, .Rpn_NetAmt = 300, .Rpn_Cash = 300, .Us_Code = "ADMN"}
        ' The FILE fee is flagged as removed and is expected to leave no detail line.
        Dim fees As New List(Of CANewRegReceiptDto) From {New CANewRegReceiptDto With {.Pd_Code = "CONS", .Rpn_GroAmt = 300, .Rpn_NetAmt = 300},
                                                          New CANewRegReceiptDto With {.Pd_Code = "FILE", .Rpn_GroAmt = 50, .Rpn_NetAmt = 50, .IsRemoved = True}}
        ' Passed in as 'N' and expected back as 'Y', so SaveRevisit sets it through the parameter.
        Dim status As String = "N"

        Dim saved = New CANewRegistrationBLL().SaveRevisit(visit, patient, fees, receipt, Nothing, status)
        Dim shown As DataTable = New CANewRegistrationBLL().GetVisitDetailsForRevisit(visit.VisitSlNo)
        Dim receipts As DataTable = New CANewRegistrationBLL().GetReceiptNoFromMastForRenewal("P0001", "01", "CN1")

        Assert.True(saved)
        Assert.Equal("Y", status)
        Assert.Equal("01" & Date.Today.ToString("yy") & "000001", visit.rpc_sLno)
        Assert.Equal("000042", visit.VisitNo)
        ' 'R' marks the visit as a revisit.
        Assert.Equal("R", shown.Rows(0)("VSC_FIRST"))
        Assert.Equal("ANIL KUMAR", shown.Rows(0)("DOC_NAME"))
        Assert.Equal(visit.rpc_sLno, receipts.Rows(0)("RPC_SLNO"))
        ' The stored age 28 is replaced by the DTO's 29.
        Assert.Equal(29D, CDec(TestDb.Rows("SELECT ptn_yearage FROM patient WHERE pt_no = 'P0001'").Rows(0)(0)))
        Dim mast = TestDb.Rows("SELECT rp_no, rpn_netamt, vsc_slno, pt_no FROM receiptmast WHERE rpc_slno = $1", visit.rpc_sLno).Rows(0)
        ' The receipt master is linked to the new visit serial and the patient.
        Assert.Equal({"18", visit.VisitSlNo, "P0001"}, {mast("rp_no"), mast("vsc_slno"), mast("pt_no")})
        Assert.Equal(300D, CDec(mast("rpn_netamt")))
        Dim detl = TestDb.Rows("SELECT pd_code, rpc_cacr, do_code, rpn_netamt FROM receiptdetl WHERE rpc_slno = $1", visit.rpc_sLno).Rows
        Assert.Equal(1, detl.Count)
        ' The detail line carries the master's cash/credit flag and doctor, which the fee DTO does
        ' not set.
        Assert.Equal({"CONS", "C", "D001"}, {detl(0)("pd_code"), detl(0)("rpc_cacr"), detl(0)("do_code")})
    End Sub

    <Fact>
    Public Sub SalutationMatchesOnlyTheSexItIsFor()
        TestDb.StartPage()
        TestDb.Empty("salutation")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias, sac_sex, sac_status) VALUES ('MS', 'Ms.', 'F', 'Y')")

        ' 'MS' is defined for sex 'F', so 'F' matches and 'M' does not.
        Assert.Equal({"Y", "N"}, {New CANewRegistrationBLL().ChekSalutaionGenderMatch("MS", "F"), New CANewRegistrationBLL().ChekSalutaionGenderMatch("MS", "M")})
    End Sub

    <Fact>
    Public Sub NewPatientsNumberStepsPastBlockedRangesAndItsPassportIssueDateIsKept()
        TestDb.StartPage()
        PutMasters()
        TestDb.Empty("chartroom", "blockpatientno")
        TestDb.Exec("UPDATE opcounter SET ct_code = 'CR1'")
        TestDb.Exec("INSERT INTO chartroom (ct_code) VALUES ('CR1')")
        TestDb.Exec("INSERT INTO opparam (opc_char, opc_chartroomwise) VALUES ('N', 'N')")
        ' The last patient number is 4, so the next candidate is 5.
        TestDb.Exec("INSERT INTO opparam_multi (mh_code, opn_laopno) VALUES ('01', 4)")
        ' 5 to 10 and 11 to 12 are blocked back to back, so numbering steps past both ranges to
        ' 13, padded to ten digits.
        TestDb.Exec("INSERT INTO blockpatientno (bpc_from, bpc_to) VALUES ('0000000005', '0000000010'), ('0000000011', '0000000012')")
        ' Both a passport issue date and a document issue date are set; the CFORM row is expected
        ' to keep the passport's.
        Dim patient As New CANewRegPatientDto With {.PtFullName = "ravi varma", .PtFirstName = "ravi", .PtGender = "M", .PtDOB = New Date(1980, 1, 5), .YearAge = 44,
            .UserCode = "ADMN", .mhcode = "01", .Ptc_Patient = "N", .ptmlc = "N", .PassportNo = "K1234567", .PassIssueDate = New Date(2020, 1, 15), .DocIssuedDate = New Date(2023, 6, 1)}
        Dim visit As New CANewRegVisitDto With {.HospitalCode = "01", .DoctorCode = "D001", .cs_Code = "MOR", .vsn_Token = 7, .cn_Code = "CN1", .us_Code = "ADMN",
            .VisitDate = Date.Today.AddHours(11)}

        ' GeneratePatientNo runs before SaveVisit and its result is placed on the patient DTO.
        patient.PtNo = New CANewRegistrationBLL().GeneratePatientNo("CN1")
        Assert.True(New CANewRegistrationBLL().SaveVisit(visit, True, patient, Nothing, Nothing, Nothing))

        Assert.Equal("0000000013", patient.PtNo)
        Assert.Equal(New Date(2020, 1, 15), TestDb.Rows("SELECT cfd_issueddate FROM cform WHERE pt_no = '0000000013'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub NewPatientsCityIsSavedAndAnEditClearsTheInsurer()
        TestDb.StartPage()
        PutMasters()
        Dim patient As New CANewRegPatientDto With {.PtNo = "P0002", .PtFullName = "ravi varma", .PtFirstName = "ravi", .PtGender = "M", .PtDOB = New Date(1980, 1, 5),
            .YearAge = 44, .SalutationCode = "MR", .PtAddress1 = "ROSE VILLA", .PtAddress3 = "MG ROAD", .PtAddress4 = "ERNAKULAM", .PtCity = "KOCHI", .UserCode = "ADMN",
            .mhcode = "01", .Ptc_Patient = "N", .ptmlc = "N"}
        Dim visit As New CANewRegVisitDto With {.HospitalCode = "01", .DoctorCode = "D001", .cs_Code = "MOR", .vsn_Token = 6, .cn_Code = "CN1", .us_Code = "ADMN",
            .VisitDate = Date.Today.AddHours(10)}

        Assert.True(New CANewRegistrationBLL().SaveVisit(visit, True, patient, Nothing, Nothing, Nothing))
        ' An insurer is set directly in the table after the save, outside the DTO.
        TestDb.Exec("UPDATE patient SET in_code = 'I1' WHERE pt_no = 'P0002'")
        ' The DTO carries no insurer, and the edit is expected to clear in_code to NULL.
        Assert.True(New CANewRegistrationBLL().UpdatePatDemography(patient))

        Dim saved = TestDb.Rows("SELECT ptc_loadd2, ptc_loadd4, in_code FROM patient WHERE pt_no = 'P0002'").Rows(0)
        ' The city goes into ptc_loadd2 and the fourth address line into ptc_loadd4.
        Assert.Equal({"KOCHI", "ERNAKULAM"}, {saved("ptc_loadd2"), saved("ptc_loadd4")})
        Assert.Equal(DBNull.Value, saved("in_code"))
    End Sub

End Class
