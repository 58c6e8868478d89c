' Tests MRDPatientLinkingBLL.Save and LoadRelationPatients on patient links. The first test starts
' with a stale link and saves a new list, then reads the links and the stored row back. The second
' saves a same-file link for a patient with credit bills and checks the two BLOCKPATIENT rows
' written, one on each ID.
Imports System.Data
Imports System.Linq
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MRDPatientLinkingBLL: Save replaces a main patient's links in PATIENTMERGEDETL (a link marked
''' removed is not written back) and LoadRelationPatients shows them with relation names. A same-file
''' ('SF') link blocks the old ID and puts its due (F_CHK_DUE) as a note on the main patient.
''' </summary>
Public Class MRDPatientLinkingBLLTests

    <Fact>
    Public Sub LinksAreReplacedAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("patientmergedetl", "blockpatient", "patient", "salutation")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.'), ('MS', 'MRS.')")
        TestDb.Exec("INSERT INTO patient (pt_no, sa_code, ptc_ptname, ptc_sex, ptn_yearage, ptc_loadd1, ptc_loadd2, ptc_mobile) VALUES " &
                    "('P0001', 'MR', 'ANIL KUMAR', 'M', 12, 'ROSE VILLA', NULL, NULL), ('P0002', 'MR', 'JOSE KUMAR', 'M', 45, 'ROSE VILLA', 'KOCHI', '9847000002'), ('P0003', 'MS', 'MARY KUMAR', 'F', 40, 'ROSE VILLA', NULL, NULL)")
        ' An earlier link to P0009 exists, and the single-row count below shows that Save drops
        ' it.
        TestDb.Exec("INSERT INTO patientmergedetl (ptc_mainptno, ptc_subptno, ptc_relation) VALUES ('P0001', 'P0009', 'UL')")
        Dim edited As New DateTime(2024, 3, 5, 10, 30, 0)

        ' The 'MT' link to P0003 is passed but marked removed, so only the 'FT' link is stored.
        Dim saved = New MRDPatientLinkingBLL().Save("P0001", New List(Of MRDPatientLInkingDTO) From {
            New MRDPatientLInkingDTO With {.RelativePatNo = "P0002", .Relation = "FT", .DataFrom = "M", .EditDate = edited},
            New MRDPatientLInkingDTO With {.RelativePatNo = "P0003", .Relation = "MT", .DataFrom = "M", .EditDate = edited, .IsRemoved = True}})
        Dim links As DataTable = New MRDPatientLinkingBLL().LoadRelationPatients("P0001")

        Assert.True(saved)
        Assert.Equal({"P0002"}, links.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PatientNo"))).ToArray())
        ' The relation code 'FT' is shown by name.
        Assert.Equal("Father", links.Rows(0)("Relation"))
        Assert.Equal("Mr. Jose Kumar", links.Rows(0)("PatientName"))
        ' Age is built from years, months and days, and each part is shown even when it is zero.
        Assert.Equal("45Y 0M 0D", links.Rows(0)("Age"))
        ' The two address lines are title-cased and joined with ' , '.
        Assert.Equal("Rose Villa , Kochi", links.Rows(0)("Address"))
        Assert.Equal("05/03/2024", links.Rows(0)("EntryDate"))
        Dim row = TestDb.Rows("SELECT mh_code, us_code, ptd_editdate FROM patientmergedetl WHERE ptc_mainptno = 'P0001'")
        Assert.Equal(1, row.Rows.Count)
        ' mh_code and us_code are not on the DTO, yet they are stored as 01 and ADMN.
        Assert.Equal("01", row.Rows(0)("mh_code"))
        Assert.Equal("ADMN", row.Rows(0)("us_code"))
        Assert.Equal(edited, row.Rows(0)("ptd_editdate"))
    End Sub

    <Fact>
    Public Sub SameFileLinkBlocksTheOldIdAndCarriesItsDueToTheMain()
        TestDb.StartPage()
        ' The bill and receipt tables are emptied so that the due is worked out from the two bills
        ' below alone.
        TestDb.Empty("patientmergedetl", "blockpatient", "pbillmast", "customer", "mretdetl", "opbillmast", "opbillrefundmast", "receiptmast", "billmast", "canbillmast", "disbillmast")
        TestDb.Exec("INSERT INTO customer (cu_code, cuc_name, cuc_insurance) VALUES ('C1', 'PATIENT CREDIT', 'H')")
        ' P0005 has credit bills at 01 (1500, with 300 collected) and at 02 (800, with nothing
        ' collected).
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, bm_no, bmd_date, pt_no, mh_code, cu_code, bmc_cacr, bmn_credit, bmn_outcoll) VALUES " &
                    "('PB1', 'PH/1', $1, 'P0005', '01', 'C1', 'R', 1500, 300), ('PB2', 'PH/2', $1, 'P0005', '02', 'C1', 'R', 800, 0)", New Date(2024, 2, 1))
        Dim edited As New DateTime(2024, 3, 5, 10, 30, 0)

        Dim saved = New MRDPatientLinkingBLL().Save("P0001", New List(Of MRDPatientLInkingDTO) From {
            New MRDPatientLInkingDTO With {.RelativePatNo = "P0005", .Relation = "SF", .DataFrom = "M", .EditDate = edited}})

        Assert.True(saved)
        Dim due = TestDb.Rows("SELECT ptc_desc, ptc_stop, ptc_mhcode FROM blockpatient WHERE pt_no = 'P0001'").Rows(0)
        ' The due is 1500 − 300 = 1200 from the hospital 01 bill only, with the 02 bill left out.
        ' It goes on P0001 as a note with stop 'N', so the main patient stays usable.
        Assert.Equal({"The patient already have a due of Rs. 1200", "N", "01"}, {due("ptc_desc"), due("ptc_stop"), due("ptc_mhcode")})
        Dim merged = TestDb.Rows("SELECT ptc_desc, ptc_stop, ptc_ptmerge FROM blockpatient WHERE pt_no = 'P0005'").Rows(0)
        ' The old ID gets stop 'Y' and merge 'Y', and its note points to the main ID.
        Assert.Equal({"This Patient ID P0005 is presently blocked.Use the Patient ID P0001.", "Y", "Y"}, {merged("ptc_desc"), merged("ptc_stop"), merged("ptc_ptmerge")})
    End Sub

End Class
