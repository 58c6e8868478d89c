Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DiataryBLL: the dietitian's note on an admitted patient is saved (DIETNOTE) under the next
''' serial (getslno); LoadPreviousDietaryList lists the notes of the patient's current admission
''' with the admitting doctor and the user's own dietitian.
''' </summary>
Public Class DiataryBLLTests

    <Fact>
    Public Sub DietNoteIsSavedAndListedForTheAdmission()
        TestDb.StartPage()
        TestDb.Empty("dietnote", "ipadmiss", "doctor", "salutation", "defaultuser_clinic")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, do_code, ipd_date) VALUES ('IP001', 'P001', 'JOHN MATHEW', 'D001', $1)", New Date(2024, 3, 1))
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sa_code, doc_status) VALUES ('D001', 'ANIL KUMAR', 'DR', 'Y'), ('D009', 'REKHA', 'MS', 'Y')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('DR', 'Dr. '), ('MS', 'Ms. ')")
        TestDb.Exec("INSERT INTO defaultuser_clinic (us_code, mh_code, do_code) VALUES ('ADMN', '01', 'D009')")

        Dim slno = CStr(New DiataryBLL().getslno().Rows(0)("slno"))
        Assert.True(New DiataryBLL().Save(New Dietarydto With {.DT_SLNO = slno, .PATNO = "P001", .IP_NO = "IP001", .DTC_DESC = "DIABETIC DIET, 1800 KCAL",
            .US_CODE = "ADMN", .DTC_MHCODE = "01"}))
        Dim notes As DataTable = New DiataryBLL().LoadPreviousDietaryList(" AND PT_NO = 'P001'", "01", "ADMN")

        Assert.Equal(Date.Today.Year & "01000001", slno)
        Assert.Equal(1, notes.Rows.Count)
        Assert.Equal(slno, notes.Rows(0)("DT_SLNO"))
        Assert.Equal("DIABETIC DIET, 1800 KCAL", notes.Rows(0)("DTC_DESC"))
        Assert.Equal("JOHN MATHEW", notes.Rows(0)("PTC_PTNAME"))
        Assert.Equal("Dr. Anil Kumar", notes.Rows(0)("DOC_NAME"))
        Assert.Equal("Ms. REKHA", notes.Rows(0)("dietician"))
    End Sub

End Class
