' Tests DoctorsDrugScheduleStatusBLL with seeded schedules and doses. The test reads patient IP1's
' schedules twice, once with completed ones hidden and once with them included. It then checks the
' per-schedule dose counts, the medicine description, the last given time and the doctor's name.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DoctorsDrugScheduleStatusBLL.GetDrugScheduledStatusForPatient: the doctor's view of an
''' inpatient's drug schedules (PATDRUGSCHMAST), newest first, with the doses given, refused, still
''' to give and omitted counted from PATDRUGIVEN; completed schedules only when asked for.
''' </summary>
Public Class DoctorsDrugScheduleStatusBLLTests

    <Fact>
    Public Sub SchedulesOfPatientAreListedWithTheirDoseCounts()
        TestDb.StartPage()
        TestDb.Empty("patdrugschmast", "patdrugiven", "doctor", "meddesc", "freqmast", "uom", "extmedicine", "users")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('I01', 'PARACETAMOL 500MG')")
        ' An external medicine shows its description joined to its packing size: "VITAMIN D3 -
        ' 10".
        TestDb.Exec("INSERT INTO extmedicine (emn_code, emc_med_desc, emc_packingsize) VALUES (7, 'VITAMIN D3', '10')")
        ' S2 (2 March) is newer than S1 (1 March), so it comes first. S3 is completed and shows
        ' only when asked for, and S4 belongs to IP2.
        TestDb.Exec("INSERT INTO patdrugschmast (ip_no, pdc_slno, pdd_date, it_code, emn_code, do_code, pdn_dosage, pdc_completed) VALUES " &
                    "('IP1', 'S1', '2024-03-01 08:00', 'I01', NULL, 'D001', 2.5, NULL), ('IP1', 'S2', '2024-03-02 08:00', NULL, 7, 'D001', 1, NULL), " &
                    "('IP1', 'S3', '2024-02-20 08:00', 'I01', NULL, 'D001', 1, 'Y'), ('IP2', 'S4', '2024-03-02 08:00', 'I01', NULL, 'D001', 1, NULL)")
        ' S1 has two doses with 'Y' (given), one with 'R' (refused), one with NULL (to give) and
        ' one with 'N' plus an omit flag of 'Y' (omitted). This gives the counts 2, 1, 1, 1.
        TestDb.Exec("INSERT INTO patdrugiven (ip_no, pdc_slno, ptd_date, ptc_given, ptc_omit) VALUES " &
                    "('IP1', 'S1', '2024-03-01 08:00', 'Y', NULL), ('IP1', 'S1', '2024-03-01 20:00', 'Y', NULL), ('IP1', 'S1', '2024-03-02 08:00', 'R', NULL), " &
                    "('IP1', 'S1', '2024-03-02 20:00', NULL, NULL), ('IP1', 'S1', '2024-03-03 08:00', 'N', 'Y')")

        Dim pending As DataTable = New DoctorsDrugScheduleStatusBLL().GetDrugScheduledStatusForPatient("IP1")
        Dim all As DataTable = New DoctorsDrugScheduleStatusBLL().GetDrugScheduledStatusForPatient("IP1", "Y")

        Assert.Equal({"S2", "S1"}, {pending.Rows(0)("PDCSLNO"), pending.Rows(1)("PDCSLNO")})
        Assert.Equal("VITAMIN D3 - 10", pending.Rows(0)("ITMDESC"))
        Dim s1 = pending.Rows(1)
        Assert.Equal("PARACETAMOL 500MG", s1("ITMDESC"))
        Assert.Equal({2D, 1D, 1D, 1D}, {CDec(s1("GIVENCOUNT")), CDec(s1("REJECTEDCOUNT")), CDec(s1("TOGIVECOUNT")), CDec(s1("OMITCOUNT"))})
        ' The last given dose is 1 March at 20:00. The refused dose on 2 March comes later, yet it
        ' is not taken as the completed date.
        Assert.Equal("01/03/2024 08:00:00 PM", s1("COMPLETEDDATE"))
        Assert.Equal(3D, s1("DOSAGEQTY"))
        Assert.Equal("ANIL KUMAR", s1("DOCNAME"))
        ' "Y" adds the completed S3 and gives three rows. IP2's S4 is still left out.
        Assert.Equal(3, all.Rows.Count)
    End Sub

End Class
