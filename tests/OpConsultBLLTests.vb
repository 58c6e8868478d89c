' Checks consultations and the other per-visit actions of OpConsultBLL. PutVisit seeds visit V0001
' of patient P0001 with doctor D001, along with consultation key 4 of another visit so the next
' key is known, and Consult builds the DTO saved against that visit. The other tests cover
' references, signing, stop requests and room assignment, each seeding the last serial its method
' continues from.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' OpConsultBLL.Save opens the doctor's consultation (OPPATIENTCONSULT) for a visit under the
''' next OPN_KEY; GetOpConsultation reads it back for the visit, patient and doctor of this hospital.
''' </summary>
Public Class OpConsultBLLTests

    Private ReadOnly VisitDay As Date = New Date(2024, 3, 5, 10, 30, 0)

    Private Sub PutVisit()
        TestDb.Empty("oppatientconsult", "visitmast", "visitdetl", "doctor", "users", "salutation")
        ' Consultation key 4 belongs to another visit; Save must take 5, and the refusal test's
        ' count check relies on this being the only row.
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, pt_no, do_code, opc_mhcode) VALUES (4, 'V0000', 'P0009', 'D001', '01')")
        ' INS_SLNO on the visit master is what comes back as InsuranceSlNo.
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, pt_no, vsd_date, ins_slno) VALUES ('V0001', 'P0001', $1, 'INS1')", VisitDay)
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, vsd_date, mh_code, vsc_status) VALUES ('V0001', 'P0001', 'D001', $1, '01', 'C')", VisitDay)
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sa_code) VALUES ('D001', 'ANIL KUMAR', 'PR')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('PR', 'Prof.')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
    End Sub

    Private Function Consult() As OpConsultDto
        Return New OpConsultDto With {.VisitSlNo = "V0001", .PatientNo = "P0001", .DoctorCode = "D001", .VisitDate = VisitDay,
            .OtherDiagnosis = "VIRAL FEVER", .SpecialComments = "REVIEW IN 3 DAYS", .FoodEnvironOtherAllergies = "PEANUTS"}
    End Function

    <Fact>
    Public Sub ReferenceOfAVisitSeenByTwoDoctorsIsListedOnce()
        TestDb.StartPage()
        PutVisit()
        TestDb.Empty("visitreqmast", "speciality", "multihospital")
        TestDb.Exec("UPDATE visitmast SET vsc_ent = 'C'")
        ' Adds a second doctor D002 to the same visit, so the visit has two detail rows while
        ' having only one reference.
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, vsd_date, mh_code) VALUES ('V0001', 'P0001', 'D002', $1, '01')", VisitDay)
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D003', 'MEERA NAIR', '01')")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc) VALUES ('01', 'CARDIOLOGY')")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc) VALUES ('01', 'GENERAL HOSPITAL')")
        ' The single reference, requested by D003, whose speciality '01' is cardiology.
        TestDb.Exec("INSERT INTO visitreqmast (vrq_slno, pt_no, vsc_slno, do_code, vrc_reqby, vrc_mhcode, vrd_date) VALUES ('0124000005', 'P0001', 'V0001', 'D001', 'D003', '01', $1)", VisitDay)

        Dim references = New OpConsultBLL().GetReferenceDetails("P0001", "V0001")

        Assert.Equal(1, references.Rows.Count)
        Assert.Equal("MEERA NAIR", references.Rows(0)("Doctor"))
        Assert.Equal("CARDIOLOGY", references.Rows(0)("SpecialityName"))
        ' Without the visit argument the patient's references still number one.
        Assert.Equal(1, New OpConsultBLL().GetReferenceDetails("P0001").Rows.Count)
    End Sub

    <Fact>
    Public Sub SavedConsultationIsReadBackForTheVisit()
        TestDb.StartPage()
        PutVisit()

        Dim saved = New OpConsultBLL().Save(Consult())
        Dim found = New OpConsultBLL().GetOpConsultation("V0001", "P0001", "D001")

        ' Key 4 + 1 = 5, in both the returned and the read-back DTO.
        Assert.Equal(5L, saved.OpnKey)
        Assert.Equal(5L, found.OpnKey)
        Assert.Equal("VIRAL FEVER", found.OtherDiagnosis)
        Assert.Equal("REVIEW IN 3 DAYS", found.SpecialComments)
        Assert.Equal("PEANUTS", found.FoodEnvironOtherAllergies)
        Assert.Equal(VisitDay, found.VisitDate)
        Assert.Equal("ANIL KUMAR", found.DoctorName)
        ' The alias comes from the salutation row named by the doctor's sa_code.
        Assert.Equal("Prof.", found.DoctorSalutAlias)
        Assert.Equal("ADMIN", found.UserName)
        Assert.Equal("INS1", found.InsuranceSlNo)
        ' The DTO sets neither user nor hospital code, so Save fills them in itself.
        Dim row = TestDb.Rows("SELECT us_code, opc_mhcode FROM oppatientconsult WHERE opn_key = 5").Rows(0)
        Assert.Equal("ADMN", row("us_code"))
        Assert.Equal("01", row("opc_mhcode"))
    End Sub

    <Fact>
    Public Sub ConsultationWithoutADoctorIsRefused()
        TestDb.StartPage()
        PutVisit()
        Dim noDoctor = Consult()
        noDoctor.DoctorCode = ""

        ' Save raises a plain Exception and carries the reason in its InnerException.
        Dim refused = Assert.Throws(Of Exception)(Function() New OpConsultBLL().Save(noDoctor))

        Assert.Equal("Cannot Save Consultation. Invalid Doctor Code.", refused.InnerException.Message)
        ' Only the seeded row remains, so nothing was written.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM oppatientconsult").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DoctorWithoutASignatureCannotSignWithAnEmptyPassword()
        TestDb.StartPage()
        PutVisit()
        TestDb.Empty("signature")

        ' With no signature row and an empty password, SaveSign returns "P" and leaves the visit
        ' unsigned.
        Assert.Equal("P", New OpConsultBLL().SaveSign("P0001", "V0001", "D001", "", ""))

        Assert.Equal(DBNull.Value, TestDb.Rows("SELECT vsc_signed FROM visitdetl").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub StopRequestAndRoomOccupancyTakeTheYearsNextSerials()
        TestDb.StartPage()
        TestDb.Empty("appointmentstoprequest", "consultingroommaster", "visitdetl", "oproomoccupancy")
        Dim y = Date.Today.Year.ToString()
        ' The last stop request, y & "000004", is cancelled and belongs to another doctor, yet
        ' numbering continues after it.
        TestDb.Exec("INSERT INTO appointmentstoprequest (asc_slno, do_code, asc_cancel, mh_code) VALUES ($1, 'D002', 'Y', '01')", y & "000004")
        ' The room occupancy serial is the year, '01' and six digits; in 2025 the seeded
        ' "202501000002" is followed by "202501000003".
        TestDb.Exec("INSERT INTO oproomoccupancy (orc_slno, mh_code) VALUES ($1, '01')", y & "01000002")
        Dim bll As New OpConsultBLL()

        Assert.Equal(y & "000005", bll.StopConsultation("N", "D001", "IN THEATRE", Date.Now, Date.Now.AddHours(2)))
        Assert.True(bll.Assignroom(New AssignroomDto With {.rcode = "R1", .pcode = "P0001", .vscode = "V1", .dcode = "D001", .uscode = "ADMN", .mhcode = "01"}))
        Assert.Equal(y & "01000003", TestDb.Rows("SELECT orc_slno FROM oproomoccupancy WHERE pt_no = 'P0001'").Rows(0)(0))
    End Sub

End Class
