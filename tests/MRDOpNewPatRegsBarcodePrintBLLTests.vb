' Checks the new-registration list at hospital 01 for one day, and the barcode flag update. Three
' patients are registered that day, one of them at another hospital, and only one has a visit. The
' list therefore shows both a visit row and a registration-only row. The list is read again after
' UpdateBarcodeFlag to show that the flag comes from the patient row.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MRDOpNewPatRegsBarcodePrintBLL: the desk lists the day's unentered visits and the registrations
''' without a visit at the session hospital; printing a barcode sets the patient's BARCODE_PRINTED.
''' </summary>
Public Class MRDOpNewPatRegsBarcodePrintBLLTests

    Private ReadOnly Day As New DateTime(2024, 3, 5)

    <Fact>
    Public Sub NewRegistrationsAreListedAndBarcodeFlagged()
        TestDb.StartPage()
        TestDb.Empty("patient", "salutation", "visitdetl", "visitmast", "doctor", "csession", "opcounter")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO csession (cs_code, csc_alias, csc_desc) VALUES ('MOR', 'M', 'MORNING')")
        TestDb.Exec("INSERT INTO opcounter (cn_code, cnc_desc) VALUES ('C1', 'MAIN COUNTER')")
        ' P0003 is registered at hospital 02, so it is left out of the list for 01.
        TestDb.Exec("INSERT INTO patient (pt_no, sa_code, ptc_ptname, ptc_sex, ptn_yearage, ptn_monthage, ptd_date, ptc_mhcode) VALUES " &
                    "('P0001', 'MR', 'ANIL KUMAR', 'M', 5, 3, $1, '01'), ('P0002', 'MR', 'BINU JOSE', 'M', 30, 0, $1, '01'), ('P0003', 'MR', 'CYRIL PAUL', 'M', 30, 0, $1, '02')", Day.AddHours(9))
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, pt_no, cn_code) VALUES ('V1', 'P0001', 'C1')")
        ' Only P0001 has a visit on the day at 01, and its entered flag is 'N'.
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, cs_code, vsc_ent, vsd_date, mh_code, vsn_token, vsn_order) VALUES ('V1', 'P0001', 'D001', 'MOR', 'N', $1, '01', 7, 1)", Day)

        Dim listed As DataTable = New MRDOpNewPatRegsBarcodePrintBLL().GetNewRegisteredPatientList("01", Day, Day)

        ' Both patients of hospital 01 are listed.
        Assert.Equal({"P0001", "P0002"}, listed.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PT_NO"))).ToArray())
        Assert.Equal("Mr.Anil Kumar", listed.Rows(0)("PTNAME"))
        ' Five years and three months give '5Y 3M ' with a trailing space.
        Assert.Equal("5Y 3M ", listed.Rows(0)("PTAGE"))
        Assert.Equal("Meera Nair", listed.Rows(0)("DOC_NAME"))
        ' The counter and session descriptions are title-cased, like the doctor's name.
        Assert.Equal("Main Counter", listed.Rows(0)("COUNTERDESC"))
        Assert.Equal("Morning", listed.Rows(0)("SESSIONDESC"))
        ' A registration with no visit shows 'Old Registration' in place of a counter.
        Assert.Equal("Old Registration", listed.Rows(1)("COUNTERDESC"))
        ' The flag reads 'N' while the column is still null, as it is for P0001 before the update.
        Assert.Equal("N", listed.Rows(0)("BARCODE_PRINTED"))

        Assert.True(New MRDOpNewPatRegsBarcodePrintBLL().UpdateBarcodeFlag("P0001"))

        Assert.Equal("Y", New MRDOpNewPatRegsBarcodePrintBLL().GetNewRegisteredPatientList("01", Day, Day).Rows(0)("BARCODE_PRINTED"))
        Assert.Equal("Y", TestDb.Rows("SELECT barcode_printed FROM patient WHERE pt_no = 'P0001'").Rows(0)(0))
        ' The update touches only the patient it names.
        Assert.True(IsDBNull(TestDb.Rows("SELECT barcode_printed FROM patient WHERE pt_no = 'P0002'").Rows(0)(0)))
    End Sub

End Class
