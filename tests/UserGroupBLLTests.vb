' Checks group creation, editing, refusal of a blank name and criteria searches against an emptied
' USER_GROUP table. Each test seeds its own rows, so keys are predictable. Searches use Criteria
' entries that name a DTO property (GroupName, GroupCode, Active) with an operator and a value.
' Results are checked through the returned DTOs and also by reading the stored Y/N flag directly,
' so the Boolean-to-flag conversion is covered both ways.
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' UserGroupBLL.Create adds a user group (USER_GROUP) under the next GRP_KEY with its active flag
''' as Y/N and Update rewrites a group's name and flag, each after IsValid; Retrieve finds the
''' groups matching the page's criteria. A blank name is refused.
''' </summary>
Public Class UserGroupBLLTests

    <Fact>
    Public Sub NewGroupTakesTheNextKeyAndIsRetrieved()
        TestDb.StartPage()
        TestDb.Empty("user_group")
        ' Only key 4 is stored, so the next key is 4 + 1 = 5. This is asserted on the returned DTO
        ' and on the searched row.
        TestDb.Exec("INSERT INTO user_group (grp_key, user_group, active) VALUES (4, 'BILLING', 'Y')")

        Dim created = New UserGroupBLL().Create(New UserGroupDto With {.GroupName = "PHARMACISTS", .Active = True})
        Dim criteria As New Criteria
        ' LIKE with PHARM matches the new PHARMACISTS group and not BILLING, so Single below sees
        ' exactly one group.
        criteria.Add("GroupName", "LIKE", "PHARM", "")
        Dim found = New UserGroupBLL().Retrieve(criteria).ToList()

        Assert.Equal(5L, created.GroupCode)
        Assert.Equal(5L, found.Single().GroupCode)
        Assert.True(found(0).Active)
        Assert.Equal("Y", TestDb.Rows("SELECT active FROM user_group WHERE grp_key = 5").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub EditedGroupIsWrittenAndRetrieved()
        TestDb.StartPage()
        TestDb.Empty("user_group")
        TestDb.Exec("INSERT INTO user_group (grp_key, user_group, active) VALUES (4, 'BILLING', 'Y'), (5, 'NURSES', 'Y')")

        ' Active False must be stored as N. The untouched key 4 row is checked afterwards to show
        ' that only key 5 was rewritten.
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

        ' A name of spaces only counts as blank. The exception is caught as the base Exception
        ' type and its message is compared exactly.
        Dim refused = Assert.Throws(Of Exception)(Function() New UserGroupBLL().Create(New UserGroupDto With {.GroupName = "   ", .Active = True}))

        Assert.Equal("Group Name cannot be blank.", refused.Message)
        ' A count of zero shows that validation ran before any row was inserted.
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM user_group").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub GroupsAreFoundByAnIntegerKeyAndABooleanActiveFlag()
        TestDb.StartPage()
        TestDb.Empty("user_group")
        TestDb.Exec("INSERT INTO user_group (grp_key, user_group, active) VALUES (4, 'BILLING', 'Y'), (5, 'NURSES', 'N'), (6, 'DOCTORS', 'Y')")
        Dim byKey As New Criteria
        ' An Integer is compared against the Long key and a Boolean against the Y/N column. Both
        ' must be converted for the expected matches: NURSES by key, and keys 4 and 6 by flag.
        byKey.Add("GroupCode", "=", 5, "")
        Dim active As New Criteria
        active.Add("Active", "=", True, "")

        Assert.Equal("NURSES", New UserGroupBLL().Retrieve(byKey).Single().GroupName)
        ' Keys are sorted before comparing because the retrieval order is not part of what is
        ' asserted.
        Assert.Equal({4L, 6L}, New UserGroupBLL().Retrieve(active).Select(Function(g) g.GroupCode).OrderBy(Function(k) k).ToArray())
    End Sub

End Class
