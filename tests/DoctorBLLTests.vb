' Tests DoctorBLL against seeded master tables. The tests cover reading doctors by Criteria,
' validation before Create, leave and fee lookup, blocked doctors, session counts and laser
' hair-removal visits. Each test calls TestDb.StartPage and empties the tables it seeds, because
' the database is shared across tests. Most tests use one BLL instance for several calls, and
' results are checked through the returned DTOs, DataTables or direct SQL.
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DoctorBLL.Retrieve: the doctor master read by criteria, with speciality, department and
''' salutation joined in (outer joins: a doctor without salutation reads "Dr.").
''' IsValid refuses a record before anything is written, one message at a time.
''' </summary>
Public Class DoctorBLLTests

    <Fact>
    Public Sub DoctorsAreReadByCriteriaWithSpecialityAndDepartment()
        TestDb.StartPage()
        TestDb.Empty("doctor", "speciality", "department", "salutation")
        TestDb.Exec("INSERT INTO department (dp_code, dpc_desc, dpc_dptype) VALUES ('01', 'MEDICINE', 'C')")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc, dp_code) VALUES ('05', 'CARDIOLOGY', '01')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('PR', 'Prof.')")
        ' D001 has no salutation and an active status. D002 has salutation PR, an inactive status
        ' and no qualification, so the outer joins and the defaults are each exercised.
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_alias, sp_code, sa_code, doc_qual, doc_mobile, doc_status, us_code) VALUES " &
                    "('D001', 'ANIL KUMAR', 'AK', '05', NULL, 'MD', '9847000001', 'Y', 'ADMN'), ('D002', 'MEERA NAIR', 'MN', '05', 'PR', NULL, NULL, 'N', 'ADMN')")
        Dim byCode As New Criteria
        ' The criterion is a field name, an operator and a value. Both doctors share speciality
        ' 05, so the second criterion must return both of them.
        byCode.Add("DoCode", "=", "D001", "")
        Dim inSpeciality As New Criteria
        inSpeciality.Add("SpCode", "=", "05", "")

        Dim anil = New DoctorBLL().Retrieve(byCode).Single()
        Dim both = New DoctorBLL().Retrieve(inSpeciality).ToList()

        Assert.Equal("ANIL KUMAR", anil.DocName)
        Assert.Equal("AK", anil.DocShortName)
        Assert.Equal("CARDIOLOGY", anil.Speciality)
        Assert.Equal("MEDICINE", anil.DepartmentName)
        Assert.Equal("MD", anil.DocQualification)
        Assert.Equal("9847000001", anil.DocMobile)
        Assert.Equal("Dr.", anil.Salutation)
        Assert.True(anil.Active)
        ' The doctors come back in code order, D001 and then D002.
        Assert.Equal({"D001", "D002"}, both.Select(Function(d) d.DoCode).ToArray())
        Assert.Equal("Prof.", both(1).Salutation)
        Assert.False(both(1).Active)
        ' A NULL qualification reads back as an empty string.
        Assert.Equal("", both(1).DocQualification)
    End Sub

    <Fact>
    Public Sub InvalidDoctorIsRefusedBeforeSaving()
        TestDb.StartPage()
        ' The short name "ANILKUMAR01" is 11 characters long, one over the limit of 10 that the
        ' message quotes.
        Dim doctor As New DoctorDto With {.DocName = "ANIL KUMAR", .DocShortName = "ANILKUMAR01", .SpCode = "05", .DocQualification = "", .DocAddress1 = "",
                                          .DocAddress2 = "", .DocAddress3 = "", .DocAddress4 = "", .DocPhone = "", .DocMobile = "", .DocRegNo = ""}

        ' Assert.Throws(Of Exception) matches only the exact Exception type, so a derived
        ' exception type would fail this test.
        Dim tooLong = Assert.Throws(Of Exception)(Function() New DoctorBLL().Create(doctor))
        doctor.DocShortName = "AK"
        ' The short name is now valid, so the next message is about the speciality. An SpCode of
        ' "0" counts as a blank speciality.
        doctor.SpCode = "0"
        Dim noSpeciality = Assert.Throws(Of Exception)(Function() New DoctorBLL().Create(doctor))

        Assert.Equal("Short Name length exceeds [11] the limit of 10 characters.", tooLong.Message)
        Assert.Equal("Speciality cannot be blank.", noSpeciality.Message)
    End Sub

    <Fact>
    Public Sub LeaveAndConsultationFeeOfTheDayAreFound()
        TestDb.StartPage()
        TestDb.Empty("docleave", "doctor", "doctor_multi", "actfeedetails")
        ' D001 is on leave on 5 March in the MOR session at hospital 01. The next day must read
        ' "N".
        TestDb.Exec("INSERT INTO docleave (do_code, do_date, cs_code, doc_mhcode) VALUES ('D001', $1, 'MOR', '01')", New Date(2024, 3, 5))
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' The first consultation costs 500, a follow-up within 7 days ('D') costs 200, and a
        ' teleconsultation costs 300.
        TestDb.Exec("INSERT INTO doctor_multi (do_code, mh_code, don_confirst, don_consecond, don_period, doc_prdtype, doc_rentype, don_teleconsultfee) VALUES ('D001', '01', 500, 200, 7, 'D', 'P', 300)")
        ' The patient's last visit to D001 was on 1 March, and it sets the start of the follow-up
        ' period.
        TestDb.Exec("INSERT INTO actfeedetails (pt_no, do_code, vsc_mhcode, vsd_date, atn_visits) VALUES ('P0001', 'D001', '01', $1, 1)", New Date(2024, 3, 1))
        Dim bll As New DoctorBLL()
        ' Only the date and the visit type change between calls. The fee reads back as text in the
        ' form "200,0".
        Dim fee = Function(day As Date, visitType As String) CStr(bll.GetDoctorFee("P0001", "D001", "", day, "", "", "01", visitType).Rows(0)("ConsultFee"))

        Assert.Equal("Y", bll.CheckDoctorLeave(New Date(2024, 3, 5), "D001", "MOR", "01").Rows(0)("LeaveStatus"))
        Assert.Equal("N", bll.CheckDoctorLeave(New Date(2024, 3, 6), "D001", "MOR", "01").Rows(0)("LeaveStatus"))
        ' 1 March to 8 March is 7 days, still inside the period, so the follow-up fee of 200
        ' applies.
        Assert.Equal("200,0", fee(New Date(2024, 3, 8), "D"))
        ' 9 March is 8 days after the last visit, so the full first-consultation fee of 500
        ' applies again.
        Assert.Equal("500,0", fee(New Date(2024, 3, 9), "D"))
        ' Visit type "V" takes the teleconsultation fee, 300, on a day that would otherwise be a
        ' follow-up.
        Assert.Equal("300,0", fee(New Date(2024, 3, 8), "V"))
    End Sub

    <Fact>
    Public Sub NoOtherHiddenDoctorReadsAsNoBlockedDoctors()
        TestDb.StartPage()
        TestDb.Empty("doctorhidesettings")
        ' The only hide setting belongs to D001 itself. Asking for D001's blocked doctors must
        ' give an empty string.
        TestDb.Exec("INSERT INTO doctorhidesettings (do_code, dp_code, dhc_mhcode) VALUES ('D001', '01', '01')")

        Assert.Equal("", New DoctorBLL().GetBlockedDoctors("D001"))
    End Sub

    <Fact>
    Public Sub SessionCountIsOfTheRequestedDoctorOnly()
        TestDb.StartPage()
        TestDb.Empty("csession", "docsession")
        TestDb.Exec("INSERT INTO csession (cs_code, csc_desc, csc_status) VALUES ('MOR', 'MORNING', 'Y'), ('EVE', 'EVENING', 'Y'), ('NGT', 'NIGHT', 'N')")
        ' D001 has MOR, which is active, and NGT, whose session is inactive. EVE belongs to D002,
        ' so D001's count must be 1.
        TestDb.Exec("INSERT INTO docsession (do_code, cs_code, ssc_mhcode) VALUES ('D001', 'MOR', '01'), ('D001', 'NGT', '01'), ('D002', 'EVE', '01')")

        Assert.Equal(1, New DoctorBLL().DoctorSessionCount("D001"))
    End Sub

    <Fact>
    Public Sub FirstLaserVisitIsSavedAndAVisitWithoutOneReadsEmpty()
        TestDb.StartPage()
        TestDb.Empty("oppatientconsult", "laserhremv", "laserhremv_takenmed", "laserhremv_treatment")
        Dim bll As New DoctorBLL()
        Dim visit As New LaserHairRemovalDto With {.ptno = "P0001", .docode = "D001", .visitno = "V1", .mhcode = "01", .visitdate = New Date(2024, 3, 5), .usercode = "ADMN"}

        Assert.True(bll.SaveLaserHairRemoval(visit))
        ' The first consultation written into an empty table gets key 1.
        Assert.Equal(1D, TestDb.Rows("SELECT opn_key FROM oppatientconsult WHERE vsc_slno = 'V1'").Rows(0)(0))
        Assert.Equal(1, bll.GetLaserTreatmentDetails("D001", "P0001", "V1", "01").Rows.Count)
        ' A visit number with no saved visit must return no rows from any of the three readers.
        Assert.Equal(0, bll.GetLaserTreatmentDetails("D001", "P0001", "V2", "01").Rows.Count)
        Assert.Equal(0, bll.GetTreatmentDetails("D001", "P0001", "V2", "01").Rows.Count)
        Assert.Equal(0, bll.GetMedicineTaken("D001", "P0001", "V2", "01").Rows.Count)
    End Sub

    <Fact>
    Public Sub LaserVisitWithAMedicationLineIsSavedAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("oppatientconsult", "laserhremv", "laserhremv_takenmed", "laserhremv_treatment")
        Dim bll As New DoctorBLL()
        Dim visit As New LaserHairRemovalDto With {.ptno = "P0001", .docode = "D001", .visitno = "V1", .mhcode = "01", .visitdate = New Date(2024, 3, 5), .usercode = "ADMN"}
        ' ListMedication can take items on a new DTO, so the page adds lines without creating the
        ' list first.
        visit.ListMedication.Add(New MedicationDetails With {.itcode = "IT01", .meddesc = "ISOTRETINOIN 20MG", .medmark = "Y"})

        Assert.True(bll.SaveLaserHairRemoval(visit))
        Dim meds = bll.GetMedicineTaken("D001", "P0001", "V1", "01")
        Assert.Equal(1, meds.Rows.Count)
        Assert.Equal("ISOTRETINOIN 20MG", meds.Rows(0)("MED_DESC"))
        ' The medicine's mark "Y" is read back as MED_TAKEN.
        Assert.Equal("Y", meds.Rows(0)("MED_TAKEN"))
    End Sub

End Class
