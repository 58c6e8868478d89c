' Checks against a test database that saving a patient's family diseases replaces only that
' patient's earlier rows, and that the two load methods read back the saved diseases and
' relatives.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' FamilyHistoryBLL.SaveDisease: the diseases in a patient's family, recorded in a consultation,
''' replace the patient's earlier list in FAMILYDISEASEHISTORY (numbered on from the last FDN_SLNO);
''' LoadFamilyDiseaseHistory lists each disease once and LoadFamilyDiseaseHistoryDetl the relatives
''' who had it.
''' </summary>
Public Class FamilyHistoryBLLTests

    <Fact>
    Public Sub FamilyDiseasesReplaceEarlierOnesAndAreListedPerDisease()
        TestDb.StartPage()
        ' Both tables start empty, so serial numbering and disease names come only from the rows
        ' inserted below.
        TestDb.Empty("familydiseasehistory", "emr_datamast")
        TestDb.Exec("INSERT INTO emr_datamast (edn_slno, edn_type, edc_desc) VALUES (41, 3, 'DIABETES MELLITUS'), (42, 3, 'HYPERTENSION'), (43, 3, 'ASTHMA')")
        ' P0001's serial 7 should be replaced, while P0002's serial 8 is the highest existing
        ' serial and must survive.
        TestDb.Exec("INSERT INTO familydiseasehistory (fdn_slno, pt_no, edn_slno, re_code) VALUES (7, 'P0001', 43, 'SIS'), (8, 'P0002', 42, 'FAT')")
        Dim consult As New OpConsultDto With {.PatientNo = "P0001", .UserCode = "ADMN"}

        Dim saved = New FamilyHistoryBLL().SaveDisease(New List(Of FamilyDiseaseHistoryDto) From {
            New FamilyDiseaseHistoryDto With {.DiseaseSlNo = 41, .RelationCode = "FAT", .DiagnosisAge = 45, .Remarks = "ON INSULIN"},
            New FamilyDiseaseHistoryDto With {.DiseaseSlNo = 41, .RelationCode = "MOT", .DiagnosisAge = 50, .DeathAge = 72},
            New FamilyDiseaseHistoryDto With {.DiseaseSlNo = 42, .RelationCode = "FAT", .DiagnosisAge = 40}}, consult)
        ' The three saved rows cover diseases 41 and 42, so the list should hold two names, with
        ' ASTHMA gone alongside the replaced row.
        Dim diseases As DataTable = New FamilyHistoryBLL().LoadFamilyDiseaseHistory("P0001")
        Dim diabetes As DataTable = New FamilyHistoryBLL().LoadFamilyDiseaseHistoryDetl("P0001", "41")

        Assert.True(saved)
        Assert.Equal({"DIABETES MELLITUS", "HYPERTENSION"}, diseases.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("EDC_DESC"))).ToArray())
        Assert.Equal(2, diabetes.Rows.Count)
        Dim mother = diabetes.Select("RE_CODE = 'MOT'")(0)
        ' Ages come back as Decimal, so the expected values are Decimal literals.
        Assert.Equal(50D, mother("DIAGONOSIS"))
        Assert.Equal(72D, mother("DEATH"))
        Assert.Equal("ON INSULIN", diabetes.Select("RE_CODE = 'FAT'")(0)("REMARKS"))
        ' Numbering continues from the highest serial, 8, so the three new rows get 9, 10 and 11.
        Assert.Equal({9D, 10D, 11D}, TestDb.Rows("SELECT fdn_slno FROM familydiseasehistory WHERE pt_no = 'P0001' ORDER BY fdn_slno").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray())
        Assert.Equal("ADMN", TestDb.Rows("SELECT us_code FROM familydiseasehistory WHERE fdn_slno = 9").Rows(0)(0))
        ' The count comes back as Long.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM familydiseasehistory WHERE pt_no = 'P0002'").Rows(0)(0))
    End Sub

End Class
