' Checks GetPhyFileCategory in its three call forms against two seeded tables, PHYCATEGORYMAST and
' PATIENTFILES. The forms are no arguments, an empty status, and a status with a patient number
' and a category number. Each test empties both tables first, so the order and counts it asserts
' come only from its own inserts.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PhyFileBLL.GetPhyFileCategory: the categories of scanned patient files (PHYCATEGORYMAST), active
''' ones by rank, or for a patient with the number of the patient's files in each, most used first.
''' </summary>
Public Class PhyFileBLLTests

    ''' <summary>
    ''' Reads the Name column of each row in the table's own order, so the array assertions check
    ''' ordering as well as content.
    ''' </summary>
    Private Shared Function Names(ByVal table As DataTable) As String()
        Return table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray()
    End Function

    <Fact>
    Public Sub ListsActiveCategoriesByRankOrByThePatientsFileCount()
        TestDb.StartPage()
        TestDb.Empty("phycategorymast", "patientfiles")
        ' Rank, not serial, sets the listing order, and category 3 is inactive, so it can only
        ' appear when the status filter is empty.
        TestDb.Exec("INSERT INTO phycategorymast (phy_slno, phy_desc, phy_status, rank) VALUES (1, 'LAB REPORTS', 'Y', 2), (2, 'DISCHARGE SUMMARY', 'Y', 1), (3, 'OLD RECORDS', 'N', 3)")
        TestDb.Exec("INSERT INTO patientfiles (pfid, pt_no, phy_slno) VALUES (1, 'P0001', 1), (2, 'P0001', 1), (3, 'P0001', 1), (4, 'P0001', 2), (5, 'P0002', 2), (6, 'P0002', 2)")

        Dim active As DataTable = New PhyFileBLL().GetPhyFileCategory()
        ' An empty status also returns the inactive category, still by rank, so it comes last at
        ' rank 3.
        Dim all As DataTable = New PhyFileBLL().GetPhyFileCategory("")
        ' Category 0 brings every category with this patient's files: three files in category 1
        ' against one in category 2 put LAB REPORTS first, and the other patient's two files are
        ' not counted.
        Dim forPatient As DataTable = New PhyFileBLL().GetPhyFileCategory("Y", "P0001", 0, True)

        Assert.Equal({"DISCHARGE SUMMARY", "LAB REPORTS"}, Names(active))
        Assert.Equal({"DISCHARGE SUMMARY", "LAB REPORTS", "OLD RECORDS"}, Names(all))
        Assert.Equal({"LAB REPORTS", "DISCHARGE SUMMARY"}, Names(forPatient))
        Assert.Equal(3D, CDec(forPatient.Rows(0)("COUNT")))
        Assert.Equal(1D, CDec(forPatient.Rows(1)("COUNT")))
    End Sub

    <Fact>
    Public Sub ListsOneCategoryWithThePatientsFileCount()
        TestDb.StartPage()
        TestDb.Empty("phycategorymast", "patientfiles")
        TestDb.Exec("INSERT INTO phycategorymast (phy_slno, phy_desc, phy_status, rank) VALUES (1, 'LAB REPORTS', 'Y', 2), (2, 'DISCHARGE SUMMARY', 'Y', 1)")
        TestDb.Exec("INSERT INTO patientfiles (pfid, pt_no, phy_slno) VALUES (1, 'P0001', 1), (2, 'P0001', 1), (3, 'P0001', 2)")

        ' Category 1 narrows the result to that category alone, and its count is the patient's two
        ' files there, not the three the patient has in all.
        Dim one As DataTable = New PhyFileBLL().GetPhyFileCategory("Y", "P0001", 1)

        Assert.Equal({"LAB REPORTS"}, Names(one))
        Assert.Equal(2D, CDec(one.Rows(0)("COUNT")))
    End Sub

End Class
