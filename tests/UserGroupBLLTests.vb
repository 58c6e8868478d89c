Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' UserGroupBLL.Update writes a user group's name and active flag (USER_GROUP, Y/N) after IsValid;
''' Retrieve reads the groups matching the page's criteria back. A blank name is refused. (Create
''' takes its GRP_KEY through ClassDbFunctions.GetMasterNumericNo, which opens the "cString"
''' setting that the tests' App.config does not have.)
''' </summary>
Public Class UserGroupBLLTests

    <Fact>
    Public Sub EditedGroupIsWrittenAndRetrieved()
        TestDb.StartPage()
        TestDb.Empty("user_group")
        TestDb.Exec("INSERT INTO user_group (grp_key, user_group, active) VALUES (4, 'BILLING', 'Y'), (5, 'NURSES', 'Y')")

        Dim edited = New UserGroupBLL().Update(New UserGroupDto With {.GroupCode = 5, .GroupName = "WARD NURSES", .Active = False})
        Dim criteria As New Criteria
        criteria.Add("GroupName", "LIKE", "NURSE", "")
        Dim found = New UserGroupBLL().Retrieve(criteria).ToList()

        Assert.Equal("WARD NURSES", edited.GroupName)
        Assert.Equal(5L, found.Single().GroupCode)
        Assert.Equal("WARD NURSES", found(0).GroupName)
        Assert.False(found(0).Active)
        Assert.Equal("N", TestDb.Rows("SELECT active FROM user_group WHERE grp_key = 5").Rows(0)(0))
        Assert.Equal("BILLING", TestDb.Rows("SELECT user_group FROM user_group WHERE grp_key = 4").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub BlankGroupNameIsRefused()
        TestDb.StartPage()
        TestDb.Empty("user_group")

        Dim refused = Assert.Throws(Of Exception)(Function() New UserGroupBLL().Create(New UserGroupDto With {.GroupName = "   ", .Active = True}))

        Assert.Equal("Group Name cannot be blank.", refused.Message)
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM user_group").Rows(0)(0))
    End Sub

End Class
