Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PortalUserBLL.RegisterUser opens a patient-portal account (PORTALUSER, inactive, with the
''' patient linked in PORTALPATIENTS) and hands back its activation id; ActivateUser switches it on,
''' after which ValidateUser logs the user in and GetLinkedPatients lists the linked patient.
''' </summary>
Public Class PortalUserBLLTests

    Private Function Account() As PortalUserDto
        Return New PortalUserDto With {.UserName = "anna.joseph", .Password = "Secret12", .DisplayName = "ANNA JOSEPH", .Mobile = "9847000002",
                                       .EMail = "anna@example.com", .PatientNo = "P0001", .civilcardno = "", .IsNewPatient = False}
    End Function

    Private Sub PutTables()
        TestDb.Empty("portaluser", "portalpatients", "patient", "salutation", "relation", "portalinsurance")
        TestDb.Exec("INSERT INTO portaluser (pun_slno, puc_name, puc_email, pun_active) VALUES (3, 'OLDUSER', 'old@example.com', 1)")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code, ptc_mobile) VALUES ('P0001', 'ANNA JOSEPH', 'MS', '9847000002')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MS', 'MS.')")
    End Sub

    <Fact>
    Public Sub RegisteredUserActivatesLogsInAndSeesTheLinkedPatient()
        TestDb.StartPage()
        PutTables()

        Dim registered As PortalUserDto = New PortalUserBLL().RegisterUser(Account())
        Dim activated = New PortalUserBLL().ActivateUser(registered.ActivationId)
        Dim user As PortalUserDto = New PortalUserBLL().ValidateUser("Anna.Joseph", "secret12")
        Dim linked As DataTable = New PortalUserBLL().GetLinkedPatients(user.PunCode)

        Assert.Equal(4L, registered.PunCode)
        Assert.True(activated)
        Assert.Equal(4L, user.PunCode)
        Assert.Equal("ANNA.JOSEPH", user.UserName)
        Assert.Equal("ANNA JOSEPH", user.DisplayName)
        Assert.Equal("P0001", user.PatientNo)
        Assert.Equal(1, linked.Rows.Count)
        Assert.Equal("Ms. Anna Joseph", linked.Rows(0)("PATIENTNAME"))
        Assert.Equal("9847000002", linked.Rows(0)("PTC_MOBILE"))
    End Sub

    <Fact>
    Public Sub AccountIsRefusedForATakenEmailAndLoginWaitsForActivation()
        TestDb.StartPage()
        PutTables()
        Dim taken = Account()
        taken.EMail = "old@example.com"

        Assert.Equal("Email Id already Exists.", New PortalUserBLL().RegisterUser(taken))
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM portaluser").Rows(0)(0))

        Call New PortalUserBLL().RegisterUser(Account())
        Dim refused = Assert.Throws(Of Exception)(Function() New PortalUserBLL().ValidateUser("anna.joseph", "Secret12"))
        Assert.Equal("Invalid User Name / Mobile Number", refused.Message)
    End Sub

End Class
