' Checks the list of the session hospital's visits that are waiting for diagnosis verification.
' The visits span two days and two hospitals, and each has one or more OPDIAGNOSIS rows. The test
' asserts the order of the rows, the patient fields the list derives, and the narrowing to a
' single patient.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MRDVerifyPendListBLL: the session hospital's OP visits whose diagnosis (OPDIAGNOSIS) is not yet
''' verified, newest first; verified ones and other hospitals' visits are left out.
''' </summary>
Public Class MRDVerifyPendListBLLTests

    <Fact>
    Public Sub ListsVisitsWithUnverifiedDiagnosis()
        TestDb.StartPage()
        TestDb.Empty("visitdetl", "doctor", "patient", "speciality", "salutation", "opdiagnosis")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO speciality (sp_code, dp_code) VALUES ('01', 'MED')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'MEERA NAIR', '01')")
        TestDb.Exec("INSERT INTO patient (pt_no, sa_code, ptc_ptname, ptc_sex, ptn_yearage) VALUES ('P0001', 'MR', 'ANIL KUMAR', 'M', 40), ('P0002', NULL, 'BINU JOSE', 'F', 30)")
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, mh_code, vsd_date) VALUES " &
                    "('V1', 'P0001', 'D001', '01', $1), ('V2', 'P0002', 'D001', '01', $2), ('V3', 'P0001', 'D001', '01', $2), ('V4', 'P0001', 'D001', '02', $2)",
                    New DateTime(2024, 3, 4), New DateTime(2024, 3, 5))
        ' V1 has two diagnosis rows (NULL and 'N') yet must appear once. V3 is verified with 'Y'
        ' and V4 belongs to hospital '02', so only V1 and V2 remain.
        TestDb.Exec("INSERT INTO opdiagnosis (vsc_slno, opc_verify) VALUES ('V1', NULL), ('V1', 'N'), ('V2', 'N'), ('V3', 'Y'), ('V4', 'N')")

        Dim pending As DataTable = New MRDVerifyPendListBLL().GetVerifyPendList("OP")

        ' V2 is dated 5 March and V1 4 March, so newest first puts V2 ahead.
        Assert.Equal({"V2", "V1"}, pending.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VSC_SLNO"))).ToArray())
        Assert.Equal("Binu Jose", pending.Rows(0)("PTC_PTNAME"))
        ' ptc_sex 'F' is spelled out as 'Female', and P0002's NULL salutation stays DBNull rather
        ' than becoming an empty string.
        Assert.Equal("Female", pending.Rows(0)("PTGENDER"))
        Assert.True(IsDBNull(pending.Rows(0)("SALUTATION")))
        ' PTAGE is ptn_yearage followed by 'Y' and a trailing space, so 40 gives '40Y '. DP_CODE
        ' comes through the doctor's speciality '01'.
        Assert.Equal("40Y ", pending.Rows(1)("PTAGE"))
        Assert.Equal("MED", pending.Rows(1)("DP_CODE"))
        ' The optional second argument narrows the list to patient P0001, whose other visits are
        ' either verified (V3) or of another hospital (V4).
        Assert.Equal({"V1"}, New MRDVerifyPendListBLL().GetVerifyPendList("OP", "P0001").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VSC_SLNO"))).ToArray())
    End Sub

End Class
