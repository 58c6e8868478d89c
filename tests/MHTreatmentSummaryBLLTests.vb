' Checks GetOpVisits against rows seeded into the hospital, speciality, salutation, doctor and
' consultation tables. Each test empties those tables and inserts a small fixed set of rows. It
' then calls the method with a patient and optional hospital and doctor codes, and reads the
' DataTable back by its column aliases. The second test also pins the formatting the summary
' relies on: a text date, title-cased doctor names and a default salutation.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MHTreatmentSummaryBLL.GetOpVisits: a patient's consultations in every hospital of the group,
''' newest first, with the doctor, the hospital and its address for the summary's links; a
''' hospital code narrows it to that hospital.
''' </summary>
Public Class MHTreatmentSummaryBLLTests

    <Fact>
    Public Sub DoctorCodeNarrowsTheVisitsToThatDoctor()
        TestDb.StartPage()
        TestDb.Empty("oppatientconsult", "doctor", "speciality", "multihospital", "salutation")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc) VALUES ('01', 'CITY HOSPITAL')")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc) VALUES ('S1', 'MEDICINE')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('DR1', 'MEERA NAIR', 'S1'), ('DR2', 'ANIL KUMAR', 'S1')")
        ' Both visits share one patient, one hospital and one date, so only the doctor code can
        ' separate V1 from V2.
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, do_code, pt_no, vsd_date, opc_mhcode) VALUES (1, 'V1', 'DR1', 'P1', $1, '01'), (2, 'V2', 'DR2', 'P1', $1, '01')", New Date(2026, 1, 10))

        ' The empty second argument leaves the hospital open, while the third argument picks the
        ' doctor.
        Dim visits As DataTable = New MHTreatmentSummaryBLL().GetOpVisits("P1", "", "DR2")

        Assert.Equal({"V2"}, visits.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VisitSlNo"))).ToArray())
    End Sub

    <Fact>
    Public Sub ListsThePatientsVisitsAcrossHospitalsNewestFirst()
        TestDb.StartPage()
        TestDb.Empty("oppatientconsult", "doctor", "speciality", "multihospital", "salutation")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc, mhc_exturl) VALUES ('01', 'CITY HOSPITAL', 'http://city'), ('02', 'TOWN HOSPITAL', 'http://town')")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc) VALUES ('S1', 'MEDICINE')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('PR', 'Prof.')")
        ' DR2 has no salutation code; the SalutAlieas assertions below show that such a doctor
        ' falls back to "Dr" while DR1 keeps its own alias.
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code, sa_code) VALUES ('DR1', 'MEERA NAIR', 'S1', 'PR'), ('DR2', 'ANIL KUMAR', 'S1', NULL)")
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, do_code, pt_no, vsd_date, opc_mhcode) VALUES " &
                    "(1, 'V1', 'DR1', 'P1', $1, '01'), (2, 'V2', 'DR2', 'P1', $2, '02'), (3, 'V3', 'DR1', 'P2', $2, '01')", New Date(2026, 1, 10), New Date(2026, 2, 20))

        ' Patient P2's visit V3 is also at hospital 01, so both calls also show that rows are
        ' filtered by patient before any hospital filter.
        Dim visits As DataTable = New MHTreatmentSummaryBLL().GetOpVisits("P1")
        Dim inCity As DataTable = New MHTreatmentSummaryBLL().GetOpVisits("P1", "01")

        Assert.Equal({"V2", "V1"}, visits.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VisitSlNo"))).ToArray())
        ' VisitDate comes back as dd/MM/yyyy text rather than a Date, so it is compared with a
        ' string.
        Assert.Equal("20/02/2026", visits.Rows(0)("VisitDate"))
        Assert.Equal("TOWN HOSPITAL", visits.Rows(0)("HospName"))
        Assert.Equal("http://town", visits.Rows(0)("HospIp"))
        ' Doctor names are stored in capitals but come back in title case.
        Assert.Equal("Anil Kumar", visits.Rows(0)("Doctor"))
        Assert.Equal("Dr", visits.Rows(0)("SalutAlieas"))
        Assert.Equal("Prof.", visits.Rows(1)("SalutAlieas"))
        ' With hospital 01 the later visit at hospital 02 drops out, which leaves only V1.
        Assert.Equal({"V1"}, inCity.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VisitSlNo"))).ToArray())
    End Sub

End Class
