' One test checks, creates and reads back a group; the other expects IsValid to throw on a blank
' name. Group builds a DTO with every field except the name fixed, so only the name differs
' between cases.
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' HospitalGroupBLL: a hospital group is checked by IsValid, saved into HOSPITALGROUP with the
''' key the database gives it (handed back in GroupCode) and read back by that key.
''' </summary>
Public Class HospitalGroupBLLTests

    Private Function Group(ByVal name As String) As HospitalGroupDto
        Return New HospitalGroupDto With {.GroupName = name, .GroupAlias = "CHG", .GroupAddress1 = "MG ROAD", .GroupAddress2 = "KOCHI",
            .GroupAddress3 = "KERALA", .GroupPhone = "0484-222", .GroupEmail = "info@chg.in", .GroupWebsite = "www.chg.in"}
    End Function

    <Fact>
    Public Sub SavedGroupGetsItsKeyAndIsReadBack()
        TestDb.StartPage()
        TestDb.Empty("hospitalgroup")
        Dim groups As New HospitalGroupBLL

        Assert.True(groups.IsValid(Group("CITY HOSPITALS GROUP")))
        Dim saved = groups.Create(Group("CITY HOSPITALS GROUP"))
        Dim other = groups.Create(Group("RURAL CLINICS"))
        Dim byKey As New Criteria
        byKey.Add("GroupCode", "=", saved.GroupCode, "")
        Dim found = groups.Retrieve(byKey).ToList()

        ' The second Create is expected to get the next key, one above the first.
        Assert.Equal(saved.GroupCode + 1, other.GroupCode)
        Assert.Equal(1, found.Count)
        Assert.Equal("CITY HOSPITALS GROUP", found(0).GroupName)
        Assert.Equal("www.chg.in", found(0).GroupWebsite)
        ' The alias is checked directly in the table, by the key that Create handed back.
        Assert.Equal("CHG", TestDb.Rows("SELECT hgc_alias FROM hospitalgroup WHERE hg_code = $1", saved.GroupCode).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub GroupWithoutANameIsRefused()
        TestDb.StartPage()

        ' A name of three spaces counts as blank, and IsValid throws instead of returning False.
        Dim refused = Assert.Throws(Of Exception)(Function() New HospitalGroupBLL().IsValid(Group("   ")))

        Assert.Equal("Group Name cannot be blank.", refused.Message)
    End Sub

End Class
