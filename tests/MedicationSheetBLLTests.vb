' Checks MedicationSheetBLL's schedule status queries and the medication sheet. The status tests
' seed two schedules for one patient and medicine, and check that each query sees only the
' schedule it names. The sheet test mixes a pharmacy medicine, a brought-in medicine, two doctors
' and a second patient, then checks the order of the rows, the medicine names and the filter by
' doctor.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MedicationSheetBLL: an in-patient's drug schedule (DRUG_SCHEDULE) with the medicine's name, from
''' the pharmacy master or, for a brought-in medicine, EXTMEDICINE with its packing size; by
''' medicine then time; a doctor asked for leaves out the others' schedules.
''' </summary>
Public Class MedicationSheetBLLTests

    <Fact>
    Public Sub StatusAndPendingDosesAreThoseOfTheScheduleAskedFor()
        TestDb.StartPage()
        TestDb.Empty("patdrugschmast", "patdrugiven")
        ' Schedule S1 is completed and S2 is not; S1 has two doses with ptc_given 'N' and S2 has
        ' one.
        TestDb.Exec("INSERT INTO patdrugschmast (ip_no, it_code, pdc_slno, pdc_completed) VALUES ('IP1', 'M001', 'S1', 'Y'), ('IP1', 'M001', 'S2', NULL)")
        TestDb.Exec("INSERT INTO patdrugiven (ip_no, it_code, pdc_slno, ptd_date, ptc_given) VALUES " &
                    "('IP1', 'M001', 'S1', '2024-03-01 08:00', 'N'), ('IP1', 'M001', 'S1', '2024-03-01 20:00', 'N'), ('IP1', 'M001', 'S2', '2024-03-02 08:00', 'N')")

        ' Only schedule S1's row comes back, so its completed flag is 'Y'.
        Dim status As DataTable = New MedicationSheetBLL().GetDrugschedulestatus("IP1", "S1", "M001")

        Assert.Equal({"Y"}, status.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PDC_COMPLETED"))).ToArray())
        ' The pending count for S2 is 1.0, a Double, because S1's two ungiven doses are not
        ' counted.
        Assert.Equal(1.0, New MedicationSheetBLL().GetDrugscheduleCompletedstatus("IP1", "S2", "M001"))
    End Sub

    <Fact>
    Public Sub ScheduleIsListedWithMedicineNames()
        TestDb.StartPage()
        TestDb.Empty("drug_schedule", "meddesc", "doctor", "medgencomb", "extmedicine")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'MEERA NAIR'), ('D002', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO medgencomb (cm_code, cmc_doubleverification) VALUES ('G1', 'Y')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, cm_code) VALUES ('M001', 'PARACETAMOL 500', 'G1')")
        TestDb.Exec("INSERT INTO extmedicine (emn_code, emc_med_desc, emc_packingsize) VALUES ('E01', 'HOME INSULIN', '10ML')")
        Dim at As New DateTime(2024, 3, 5, 8, 0, 0)
        ' $1 is 08:00 and $2 is 20:00 on 5 March 2024. The first IP1 row is inserted with the
        ' later time, so the ordering by time is really tested, and IP2's row must not appear.
        TestDb.Exec("INSERT INTO drug_schedule (ip_no, it_code, emn_code, do_code, ptd_datetime, pdc_dosage) VALUES " &
                    "('IP1', 'M001', NULL, 'D001', $2, '1-0-1'), ('IP1', 'M001', NULL, 'D001', $1, '1-0-1'), ('IP1', NULL, 'E01', 'D002', $1, '10U'), ('IP2', 'M001', NULL, 'D001', $1, '1')",
                    at, at.AddHours(12))

        Dim sheet As DataTable = New MedicationSheetBLL().LoadMedicationSheet("IP1", "")

        ' The external medicine's code E01 fills IT_CODE and sorts ahead of M001.
        Assert.Equal({"E01", "M001", "M001"}, sheet.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IT_CODE"))).ToArray())
        ' A brought-in medicine is named by its description, ' - ' and its packing size, and with
        ' no generic its double-verification flag is 'N'.
        Assert.Equal("HOME INSULIN - 10ML", sheet.Rows(0)("ITC_DESC"))
        Assert.Equal("N", sheet.Rows(0)("CMC_DOUBLEVERIFICATION"))
        Assert.Equal("PARACETAMOL 500", sheet.Rows(1)("ITC_DESC"))
        Assert.Equal("Y", sheet.Rows(1)("CMC_DOUBLEVERIFICATION"))
        ' The 08:00 dose comes before the 20:00 one, against the order of insertion.
        Assert.Equal(at, sheet.Rows(1)("PTD_DATETIME"))
        Assert.Equal("MEERA NAIR", sheet.Rows(1)("DOC_NAME"))
        ' Naming D001 drops D002's insulin row, leaving the two paracetamol doses.
        Assert.Equal(2, New MedicationSheetBLL().LoadMedicationSheet("IP1", "D001").Rows.Count)
    End Sub

End Class
