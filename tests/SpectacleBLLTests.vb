' Tests spectacle prescriptions and eye examinations for one out-patient visit. PutVisit seeds
' visit V0001 of patient P0001 with doctor D001 at hospital 01, and leaves OPPATIENTCONSULT empty.
' Prescription and Consult build the pair of DTOs that each save takes. The tests check that the
' save opened one consultation row and that the stored record carries its opn_key. A blank patient
' number throws before anything is written. The care-desk test saves over a prescription written
' earlier in the same test.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' SpectacleBLL.Create writes a spectacle prescription (EYE_EXAMINATION, status 'P') for an
''' out-patient visit, opening the doctor's consultation first when there is none;
''' GetSpectaclePrescription reads it back for this hospital. A blank patient number is refused.
''' Save writes a changed prescription, also when it comes from the care desk (page CD).
''' </summary>
Public Class SpectacleBLLTests

    ''' <summary>
    ''' A fixed timestamp is shared by the visit rows and the consultation DTO so that they match.
    ''' </summary>
    Private ReadOnly VisitDay As Date = New Date(2024, 3, 5, 10, 30, 0)

    Private Sub PutVisit()
        TestDb.Empty("eye_examination", "oppatientconsult", "visitmast", "visitdetl", "doctor", "users", "salutation")
        ' $1 is bound to VisitDay, so the date is passed as a parameter rather than as text.
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, pt_no, vsd_date) VALUES ('V0001', 'P0001', $1)", VisitDay)
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, vsd_date, mh_code, vsc_status) VALUES ('V0001', 'P0001', 'D001', $1, '01', 'C')", VisitDay)
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
    End Sub

    Private Function Prescription(ByVal ptNo As String) As SpectacleDto
        ' R and L are the right and left eyes. The read-back checks the right sphere -1.25 and the
        ' left axis 180 and vision 6/9.
        Return New SpectacleDto With {.ptno = ptNo, .VisitSlNo = "V0001", .docode = "D001", .Pat_type = "O", .us_code = "ADMN",
            .sphdvR_value = "-1.25", .cyldvR_value = "-0.50", .AxisDVR = "90", .visionDVR = "6/6",
            .sphdvL_value = "-1.00", .cyldvL_value = "-0.25", .AxisDVL = "180", .visionDVL = "6/9", .Advice = "CONSTANT WEAR", .Bifical = "N"}
    End Function

    Private Function Consult() As OpConsultDto
        Return New OpConsultDto With {.VisitSlNo = "V0001", .PatientNo = "P0001", .DoctorCode = "D001", .VisitDate = VisitDay}
    End Function

    <Fact>
    Public Sub PrescriptionIsWrittenWithItsConsultationAndReadBack()
        TestDb.StartPage()
        PutVisit()

        Dim saved = New SpectacleBLL().Create(Prescription("P0001"), Consult())
        ' The filter is passed as a SQL condition string.
        Dim found As DataTable = New SpectacleBLL().GetSpectaclePrescription("pt_no = 'P0001'")

        Assert.True(saved)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("-1.25", found.Rows(0)("eec_dvrsph"))
        Assert.Equal("180", found.Rows(0)("een_dvlaxis").ToString())
        Assert.Equal("6/9", found.Rows(0)("eec_dvlvision"))
        Assert.Equal("CONSTANT WEAR", found.Rows(0)("eec_advice"))
        Assert.Equal("P", found.Rows(0)("eec_status"))
        Dim opened = TestDb.Rows("SELECT opn_key FROM oppatientconsult WHERE vsc_slno = 'V0001' AND do_code = 'D001'")
        Assert.Equal(1, opened.Rows.Count)
        ' The prescription carries the opn_key of the one consultation that the save opened.
        Assert.Equal(opened.Rows(0)("opn_key").ToString(), found.Rows(0)("opn_key").ToString())
        Assert.Equal("V0001", found.Rows(0)("vsc_slno"))
    End Sub

    <Fact>
    Public Sub PrescriptionWithoutPatientIsRefused()
        TestDb.StartPage()
        PutVisit()

        ' A single space counts as blank.
        Dim refused = Assert.Throws(Of Exception)(Function() New SpectacleBLL().Create(Prescription(" "), Consult()))

        Assert.Equal("Patient Number cannot be blank.", refused.Message)
        ' The refusal leaves no eye_examination row behind.
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM eye_examination").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub EyeExaminationIsWrittenWithItsConsultationAndReadBack()
        TestDb.StartPage()
        PutVisit()
        ' An existing row with eye_code 6, for another patient, makes the new code 7, which is
        ' written back onto the DTO (asserted below).
        TestDb.Exec("INSERT INTO eye_examination (eye_code, pt_no, eyc_mhcode) VALUES (6, 'P0009', '01')")
        Dim exam As New EyeExamination With {.PAT_TYPE = "O", .PtNo = "P0001", .VSC_Slno = "V0001", .DoCode = "D001", .UserCode = "ADMN", .MultiHospitalCode = "01",
            .PL_RIGHT = "Y", .VA_RIGHT_WOG = "6/12", .SPHRIGHT_PLUS = "-", .SP_RIGHT_VAL = 1.25, .IOP_RIGHT = 16, .MACULARIGHT = True, .RETINA_DIAG_RIGHT = "NORMAL",
            .VA_LEFT_WOG = "6/9", .SPHLEFT_PLUS = "-", .SP_LEFT_VAL = 1, .IOP_LEFT = 18, .MACULALEFT = False}

        Assert.True(New SpectacleBLL().SaveEyeExam(exam, Consult()))

        Dim found As DataTable = New SpectacleBLL().GetEyeExamination("eye_examination.pt_no = 'P0001'")
        Dim row = found.Rows.Cast(Of DataRow).Single()
        Assert.Equal("7", exam.eye_code)
        Assert.Equal("Y", row("pl_right"))
        Assert.Equal("6/12", row("va_right_wog"))
        Assert.Equal(1.25D, CDec(row("sp_right_val")))
        Assert.Equal(18D, CDec(row("iop_left")))
        ' The boolean macula flags are stored as "Y" and "N".
        Assert.Equal("Y", row("mak_right"))
        Assert.Equal("N", row("mak_left"))
        ' The name is compared after leading dots are trimmed off.
        Assert.Equal("ANIL KUMAR", CStr(row("doc_name")).TrimStart("."c))
        Dim opened = TestDb.Rows("SELECT opn_key FROM oppatientconsult WHERE vsc_slno = 'V0001' AND do_code = 'D001'")
        Assert.Equal(opened.Rows(0)("opn_key").ToString(), row("opn_key").ToString())
    End Sub

    <Fact>
    Public Sub PrescriptionChangedFromTheCareDeskIsSaved()
        TestDb.StartPage()
        PutVisit()
        Dim written = Prescription("P0001")
        Assert.True(New SpectacleBLL().Create(written, Consult()))
        written.Advice = "READING ONLY"

        ' Save with page "CD" updates the advice on the prescription that Create wrote.
        Dim saved = New SpectacleBLL().Save(written, Consult(), "", "CD")

        Assert.True(saved)
        Assert.Equal("READING ONLY", New SpectacleBLL().GetSpectaclePrescription("pt_no = 'P0001'").Rows(0)("eec_advice"))
    End Sub

End Class
