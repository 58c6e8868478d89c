' Checks user creation, refusal of a missing short name and criteria searches on seeded USERS and
' DESIGNATION rows. PutUsers stores codes J004 and A009, so a new user whose name starts with J is
' expected to take the next J code. The User helper fixes every field except the short name, so
' the two creation tests differ only in that field.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' UserProfileBLL.Create writes a user (USERS) under the next code of the name's initial letter
''' after IsValid; GetUserProfile reads the active user back with the designation's name. A user
''' without a short name is refused.
''' </summary>
Public Class UserProfileBLLTests

    Private Function User(ByVal shortName As String) As UserProfileDto
        Return New UserProfileDto With {.UserName = "JOHN MATHEW", .UserShortName = shortName, .UserDesigCode = "NRS", .UserEmail = "john@example.org",
            .UserMobileNo = "9847000001", .UserPassword = "SECRET1", .Active = True, .GroupCode = 3}
    End Function

    Private Sub PutUsers()
        TestDb.Empty("users", "designation")
        TestDb.Exec("INSERT INTO designation (ds_code, dsg_name) VALUES ('NRS', 'STAFF NURSE')")
        ' J004 is the highest J code, so the new J user should get J005. A009 shows that codes of
        ' other letters do not affect the J sequence.
        TestDb.Exec("INSERT INTO users (us_code, usc_name, usc_alias, usc_status) VALUES ('J004', 'JAMES', 'JAMES', 'Y'), ('A009', 'ANIL', 'ANIL', 'Y')")
    End Sub

    <Fact>
    Public Sub UserIsWrittenAndReadBack()
        TestDb.StartPage()
        PutUsers()

        Dim created = New UserProfileBLL().Create(User("JOHNM"))
        ' The code is given in lower case yet must still find J005.
        Dim found = New UserProfileBLL().GetUserProfile("j005")

        Assert.Equal("J005", created.UserCode)
        Assert.Equal("JOHN MATHEW", found.UserName)
        Assert.Equal("JOHNM", found.UserShortName)
        Assert.Equal("STAFF NURSE", found.UserDesignation)
        Assert.Equal("john@example.org", found.UserEmail)
        Assert.Equal(3L, found.GroupCode)
        Assert.True(found.Active)
    End Sub

    <Fact>
    Public Sub UserWithoutShortNameIsRefused()
        TestDb.StartPage()
        PutUsers()

        ' A single space counts as a blank short name.
        Dim refused = Assert.Throws(Of Exception)(Function() New UserProfileBLL().Create(User(" ")))

        Assert.Equal("Short Name cannot be blank.", refused.Message)
        ' Still only the two seeded users, so nothing was written before the refusal.
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM users").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub UsersAreFoundByAnIntegerGroupKeyAndABooleanActiveFlag()
        TestDb.StartPage()
        TestDb.Empty("users", "designation")
        ' Two users are in group 3 with mixed status and one is in group 4, so the group search
        ' and the active search return different pairs: A009 and J004 for group 3, J004 and M002
        ' for active.
        TestDb.Exec("INSERT INTO users (us_code, usc_name, usc_alias, usc_status, grp_key, last_eddate) VALUES " &
                    "('J004', 'JAMES', 'JAMES', 'Y', 3, now()), ('A009', 'ANIL', 'ANIL', 'N', 3, now()), ('M002', 'MEERA', 'MEERA', 'Y', 4, now())")
        Dim inGroup As New Criteria
        inGroup.Add("GroupCode", "=", 3, "")
        Dim active As New Criteria
        active.Add("Active", "=", True, "")

        Assert.Equal({"A009", "J004"}, New UserProfileBLL().Retrieve(inGroup).Select(Function(u) u.UserCode).OrderBy(Function(c) c).ToArray())
        Assert.Equal({"J004", "M002"}, New UserProfileBLL().Retrieve(active).Select(Function(u) u.UserCode).OrderBy(Function(c) c).ToArray())
    End Sub

End Class
