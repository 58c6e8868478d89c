Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CANewRegistrationBLL.SaveVisit with a new registration: the patient is written to PATIENT and
''' the visit to the doctor under the next visit serial, visit key and visit number (VISITKEY,
''' VISIT_DOCTORS, VISITMAST, VISITDETL); GetVisitDetailsForRevisit shows the visit back.
''' </summary>
Public Class CANewRegistrationBLLTests

    <Fact>
    Public Sub NewPatientsVisitIsRegisteredAndShown()
        TestDb.StartPage()
        TestDb.Empty("patient", "cform", "visitkey", "visit_doctors", "visitmast", "visitdetl", "hospital", "clinicalparam", "vw_opparam", "outlet",
                     "doctor", "opcounter", "users", "csession", "consultingroommaster", "schememast")
        TestDb.Exec("INSERT INTO hospital (hoc_name, hon_fmonth) VALUES ('GENERAL HOSPITAL', 4)")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO opcounter (cn_code, cnc_desc) VALUES ('CN1', 'OP COUNTER 1')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO csession (cs_code, csc_desc) VALUES ('MOR', 'MORNING')")
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, vs_no, mh_code, pt_no) VALUES ($1, '000041', '01', 'P0000')", "01" & Date.Today.ToString("yy") & "000006")
        Dim patient As New CANewRegPatientDto With {.PtNo = "P0001", .PtFullName = "anu thomas", .PtFirstName = "anu", .PtGender = "F", .PtDOB = New Date(1995, 2, 20),
            .YearAge = 29, .SalutationCode = "MS", .PtMobile = "9847000004", .UserCode = "ADMN", .mhcode = "01", .Ptc_Patient = "N", .ptmlc = "N"}
        Dim visit As New CANewRegVisitDto With {.HospitalCode = "01", .DoctorCode = "D001", .cs_Code = "MOR", .vsn_Token = 5, .cn_Code = "CN1", .us_Code = "ADMN",
            .VisitDate = Date.Today.AddHours(9.5)}

        Dim saved = New CANewRegistrationBLL().SaveVisit(visit, True, patient, Nothing, Nothing, Nothing)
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
        Assert.Equal(visit.VisitSlNoUnique, shown.Rows(0)("VSC_SLNOUNIQ"))
        Assert.Equal("P0001", TestDb.Rows("SELECT pt_no FROM visitkey WHERE vsc_slno = $1", visit.VisitSlNoUnique).Rows(0)(0))
        Assert.Equal("D001", TestDb.Rows("SELECT do_code FROM visit_doctors WHERE vsc_slnouniq = $1", visit.VisitSlNoUnique).Rows(0)(0))
    End Sub

End Class
