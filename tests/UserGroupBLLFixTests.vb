Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' UserGroupBLL.Create adds a user group (USER_GROUP) under the next GRP_KEY with its active flag
''' as Y/N, and Retrieve finds it by name.
''' </summary>
Public Class UserGroupBLLFixTests

    <Fact>
    Public Sub NewGroupTakesTheNextKeyAndIsRetrieved()
        TestDb.StartPage()
        TestDb.Empty("user_group")
        TestDb.Exec("INSERT INTO user_group (grp_key, user_group, active) VALUES (4, 'BILLING', 'Y')")

        Dim created = New UserGroupBLL().Create(New UserGroupDto With {.GroupName = "PHARMACISTS", .Active = True})
        Dim criteria As New Criteria
        criteria.Add("GroupName", "LIKE", "PHARM", "")
        Dim found = New UserGroupBLL().Retrieve(criteria).ToList()

        Assert.Equal(5L, created.GroupCode)
        Assert.Equal(5L, found.Single().GroupCode)
        Assert.True(found(0).Active)
        Assert.Equal("Y", TestDb.Rows("SELECT active FROM user_group WHERE grp_key = 5").Rows(0)(0))
    End Sub

End Class
