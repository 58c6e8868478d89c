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
        TestDb.Exec("INSERT INTO medgencomb (cm_code, cmc_doubleverification) VALUES ('G1', 'Y')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, cm_code) VALUES ('I01', 'PARACETAMOL 500MG', 'G1')")
        TestDb.Exec("INSERT INTO patdrugiven (ip_no, pdc_slno, it_code, do_code, ptd_date, ptc_given, ptd_givtime, ptc_givenuscode) VALUES " &
                    "('IP1', '0001', 'I01', 'D001', '2024-03-01 08:00', 'Y', '2024-03-01 08:10', 'N01'), ('IP1', '0001', 'I01', 'D001', '2024-03-01 20:00', 'R', NULL, NULL), " &
                    "('IP1', '0001', 'I01', 'D001', '2024-03-02 08:00', NULL, NULL, NULL), ('IP2', '0001', 'I01', 'D001', '2024-03-01 08:00', NULL, NULL, NULL)")

        Dim all As DataTable = New DrugScheduleStatusBLL().LoadSchedules("IP1", "A", "", "")
        Dim givenOnFirst As DataTable = New DrugScheduleStatusBLL().LoadSchedules("IP1", "Y", "01/03/2024", "01/03/2024")
        Dim pendingOnFirst As DataTable = New DrugScheduleStatusBLL().LoadSchedules("IP1", "N", "01/03/2024", "01/03/2024")

        Assert.Equal(3, all.Rows.Count)
        Assert.Equal({"Completed", "Rejected", "Pending"}, {all.Rows(0)("STATUS"), all.Rows(1)("STATUS"), all.Rows(2)("STATUS")})
        Assert.Equal("01/03/2024 08:00 AM", all.Rows(0)("SCHTIME"))
        Assert.Equal("01/03/2024 08:10 AM", all.Rows(0)("GIVENTIME"))
        Assert.Equal("NURSE ANNA", all.Rows(0)("USC_NAME"))
        Assert.Equal("PARACETAMOL 500MG", all.Rows(0)("ITC_DESC"))
        Assert.Equal("Y", all.Rows(0)("DOUBLEVERIFY"))
        Assert.Equal(1, givenOnFirst.Rows.Count)
        Assert.Equal(0, pendingOnFirst.Rows.Count)
    End Sub

End Class
