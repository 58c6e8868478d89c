' Tests for ContactsManagementBLL run against the test database. One Fact saves a group and a
' contact through the BLL and reads the list back. The other seeds groups and contacts directly,
' to check which contacts are left out and in what order.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' ContactsManagementBLL: a contact group and its contacts are saved under the next codes;
''' GetContacts lists the contacts of active groups only, by name.
''' </summary>
Public Class ContactsManagementBLLTests

    <Fact>
    Public Sub ContactSavedInAGroupIsListed()
        TestDb.StartPage()
        TestDb.Empty("contactgroup", "contacts")
        Dim group = New ContactsGroupDto With {.ContactGroupName = "SUPPLIERS", .ContactGroupStatus = "Y"}

        ' ContactsGroupSave writes the new code, 1 in an emptied table, into the DTO's
        ' ContactGroupId. The contact then uses it as its group code.
        Assert.True(New ContactsManagementBLL().ContactsGroupSave(group))
        Dim contact = New ContactsDto With {.ContactGroupCode = group.ContactGroupId, .ContactName = "MEDI SUPPLIES", .ContacatPerson = "SURESH",
            .ContactPhone = "0484 2345678", .ContactMobile = "9847012345", .ContactEmail = "sales@medi.in", .ContactLocation = "KOCHI", .ContactStatus = "Y"}
        Assert.True(New ContactsManagementBLL().ContactsSave(contact))
        Dim listed As DataTable = New ContactsManagementBLL().GetContacts()

        Assert.Equal(1, group.ContactGroupId)
        Assert.Equal("SUPPLIERS", TestDb.Rows("SELECT cgc_desc FROM contactgroup WHERE cgn_code = 1").Rows(0)(0))
        Assert.Equal(1, listed.Rows.Count)
        Assert.Equal(1D, listed.Rows(0)("CON_CODE"))
        ' Names, person and location come back in title case. The mobile number comes back
        ' unchanged.
        Assert.Equal("Medi Supplies", listed.Rows(0)("COC_NAME"))
        Assert.Equal("Suresh", listed.Rows(0)("COC_CONTACTPERSON"))
        Assert.Equal("9847012345", listed.Rows(0)("COC_MOBILE"))
        Assert.Equal("Kochi", listed.Rows(0)("COC_LOCATION"))
    End Sub

    <Fact>
    Public Sub ContactsOfAnInactiveGroupAreLeftOut()
        TestDb.StartPage()
        TestDb.Empty("contactgroup", "contacts")
        ' Group 2 is inactive, with status N.
        TestDb.Exec("INSERT INTO contactgroup (cgn_code, cgc_desc, cgc_status) VALUES (1, 'SUPPLIERS', 'Y'), (2, 'OLD VENDORS', 'N')")
        ' ALPHA TRADERS would sort first, but it is in the inactive group. The rest are ordered by
        ' name, so BETA LABS (code 3) comes before ZETA PHARMA (code 2).
        TestDb.Exec("INSERT INTO contacts (con_code, cgn_code, coc_name) VALUES (1, 2, 'ALPHA TRADERS'), (2, 1, 'ZETA PHARMA'), (3, 1, 'BETA LABS')")

        Dim listed As DataTable = New ContactsManagementBLL().GetContacts()

        Assert.Equal({"Beta Labs", "Zeta Pharma"}, listed.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("COC_NAME"))).ToArray())
    End Sub

End Class
