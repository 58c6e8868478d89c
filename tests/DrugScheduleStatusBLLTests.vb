' Tests DrugScheduleStatusBLL against seeded PATDRUGIVEN rows and masters. Two tests read doses
' through LoadSchedules with a status code and an optional dd/MM/yyyy date range. The third test
' calls GetSearchPatients for a nursing-station ward. Each test empties its tables first, because
' the database is shared.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DrugScheduleStatusBLL.LoadSchedules: the doses of an inpatient's drug schedules (PATDRUGIVEN)
''' by medicine and time, with their status (Completed / Rejected / Pending) and who gave them;
''' a status other than "A" and a date range leave the other doses out.
''' </summary>
Public Class DrugScheduleStatusBLLTests

    <Fact>
    Public Sub DosesOfPatientAreListedWithStatusAndFiltered()
        TestDb.StartPage()
        TestDb.Empty("patdrugiven", "meddesc", "users", "doctor", "medgencomb", "extmedicine")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('N01', 'NURSE ANNA')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' Double verification is set on the generic G1. The medicine reaches it through
        ' meddesc.cm_code, and the flag shows as DOUBLEVERIFY "Y".
        TestDb.Exec("INSERT INTO medgencomb (cm_code, cmc_doubleverification) VALUES ('G1', 'Y')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, cm_code) VALUES ('I01', 'PARACETAMOL 500MG', 'G1')")
        ' IP1 has three doses: 'Y', given at 08:10 by N01 (Completed); 'R' (Rejected); and NULL on
        ' 2 March (Pending). IP2's dose must never be listed.
        TestDb.Exec("INSERT INTO patdrugiven (ip_no, pdc_slno, it_code, do_code, ptd_date, ptc_given, ptd_givtime, ptc_givenuscode) VALUES " &
                    "('IP1', '0001', 'I01', 'D001', '2024-03-01 08:00', 'Y', '2024-03-01 08:10', 'N01'), ('IP1', '0001', 'I01', 'D001', '2024-03-01 20:00', 'R', NULL, NULL), " &
                    "('IP1', '0001', 'I01', 'D001', '2024-03-02 08:00', NULL, NULL, NULL), ('IP2', '0001', 'I01', 'D001', '2024-03-01 08:00', NULL, NULL, NULL)")

        ' "A" with empty dates returns every dose of IP1.
        Dim all As DataTable = New DrugScheduleStatusBLL().LoadSchedules("IP1", "A", "", "")
        ' Given doses on 1 March: only the 08:00 dose.
        Dim givenOnFirst As DataTable = New DrugScheduleStatusBLL().LoadSchedules("IP1", "Y", "01/03/2024", "01/03/2024")
        ' Pending doses on 1 March: none. The one pending dose is on 2 March, and the 20:00 dose
        ' on 1 March was refused.
        Dim pendingOnFirst As DataTable = New DrugScheduleStatusBLL().LoadSchedules("IP1", "N", "01/03/2024", "01/03/2024")

        Assert.Equal(3, all.Rows.Count)
        Assert.Equal({"Completed", "Rejected", "Pending"}, {all.Rows(0)("STATUS"), all.Rows(1)("STATUS"), all.Rows(2)("STATUS")})
        ' Both times are formatted dd/MM/yyyy hh:mm with AM/PM.
        Assert.Equal("01/03/2024 08:00 AM", all.Rows(0)("SCHTIME"))
        Assert.Equal("01/03/2024 08:10 AM", all.Rows(0)("GIVENTIME"))
        Assert.Equal("NURSE ANNA", all.Rows(0)("USC_NAME"))
        Assert.Equal("PARACETAMOL 500MG", all.Rows(0)("ITC_DESC"))
        Assert.Equal("Y", all.Rows(0)("DOUBLEVERIFY"))
        Assert.Equal(1, givenOnFirst.Rows.Count)
        Assert.Equal(0, pendingOnFirst.Rows.Count)
    End Sub

    <Fact>
    Public Sub DoseOfExternalMedicineIsListedUnderItsOwnDescription()
        TestDb.StartPage()
        TestDb.Empty("patdrugiven", "meddesc", "users", "doctor", "medgencomb", "extmedicine")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' Here emn_code is seeded as text.
        TestDb.Exec("INSERT INTO extmedicine (emn_code, emc_med_desc, emc_packingsize) VALUES ('7', 'VITAMIN D DROPS', '10')")
        ' The dose has an external medicine code and no item code.
        TestDb.Exec("INSERT INTO patdrugiven (ip_no, pdc_slno, emn_code, do_code, ptd_date) VALUES ('IP1', '0001', '7', 'D001', '2024-03-01 08:00')")

        Dim all As DataTable = New DrugScheduleStatusBLL().LoadSchedules("IP1", "A", "", "")

        Assert.Equal(1, all.Rows.Count)
        ' The description is the external medicine's name joined to its packing size.
        Assert.Equal("VITAMIN D DROPS - 10", all.Rows(0)("ITC_DESC"))
        ' With no generic to read the flag from, DOUBLEVERIFY reads "N".
        Assert.Equal("N", all.Rows(0)("DOUBLEVERIFY"))
    End Sub

    <Fact>
    Public Sub NursingStationSearchListsPatientOnceWithGender()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "bed", "salutation", "roommaster", "patdrugiven", "doctor", "userdrlink", "nurstation", "rmall")
        ' The salutation, bed and nursing-station rows complete the joins the search needs. Ward
        ' W1 is the nursing station's ou_code.
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('S1', 'MX.')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, ou_code) VALUES ('NS1', 'W1')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'NS1')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' Links user ADMN to D001, the admitting doctor.
        TestDb.Exec("INSERT INTO userdrlink (us_code, do_code) VALUES ('ADMN', 'D001')")
        ' Sex 'T' must read as "Transgender".
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, ptc_sex, bd_code, sa_code, do_code, ipc_mhcode) VALUES ('IP1', 'P001', 'ALEX', 'T', 'B1', 'S1', 'D001', '01')")
        ' The patient has a bed-release row and one dose, yet must still appear exactly once.
        TestDb.Exec("INSERT INTO rmall (ip_no, bd_code, rmd_relesedate) VALUES ('IP1', 'B1', '2024-03-01 10:00')")
        TestDb.Exec("INSERT INTO patdrugiven (ip_no, pdc_slno, it_code, do_code, ptd_date) VALUES ('IP1', '0001', 'I01', 'D001', '2024-03-01 08:00')")

        ' Status "A" with no dates searches by nursing station "NS" for ward W1.
        Dim found As DataTable = New DrugScheduleStatusBLL().GetSearchPatients("", "", "", "A", Nothing, Nothing, "NS", "W1")

        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("Transgender", found.Rows(0)("GENDER"))
    End Sub

End Class
