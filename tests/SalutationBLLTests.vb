Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' SalutationBLL.RetrieveAsDt lists the active salutations (SALUTATION) by name for the pages'
''' pick lists, optionally narrowed by criteria; Create refuses a salutation IsValid rejects.
''' (Create/Update themselves write with GETDATE() and @@IDENTITY, SQL Server calls the Oracle
''' database of this code has not either, so they are not run here.)
''' </summary>
Public Class SalutationBLLTests

    <Fact>
    Public Sub ActiveSalutationsAreListedByName()
        TestDb.StartPage()
        TestDb.Empty("salutation")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_desc, sac_alias, sac_sex, sac_status) VALUES " &
                    "('MS', 'MISS', 'Ms.', 'F', 'Y'), ('DR', 'DOCTOR', 'Dr.', NULL, 'Y'), ('MR', 'MISTER', 'Mr.', 'M', 'Y'), ('RV', 'REVEREND', 'Rev.', 'M', 'N')")

        Dim all As DataTable = New SalutationBLL().RetrieveAsDt()
        Dim byAlias As New Criteria
        byAlias.Add("SaAlias", "LIKE", "M", "")
        Dim narrowed As DataTable = New SalutationBLL().RetrieveAsDt(byAlias)

        Assert.Equal({"DR", "MS", "MR"}, all.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SaCode"))).ToArray())
        Assert.Equal("MISS", all.Rows(1)("SaName"))
        Assert.Equal("F", all.Rows(1)("SAC_SEX"))
        Assert.Equal("Yes", all.Rows(1)("Active"))
        Assert.Equal({"MS", "MR"}, narrowed.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SaCode"))).ToArray())
    End Sub

    <Fact>
    Public Sub SalutationWithoutAShortNameOrWithALongOneIsRefused()
        TestDb.StartPage()

        Dim blank = Assert.Throws(Of Exception)(Function() New SalutationBLL().Create(New SalutationDto With {.SaName = "MISTER", .SaAlias = "  "}))
        Dim tooLong = Assert.Throws(Of Exception)(Function() New SalutationBLL().Create(New SalutationDto With {.SaName = "MISTER", .SaAlias = "HONOURABLE"}))

        Assert.Equal("Salutation Short Name cannot be blank.", blank.Message)
        Assert.Equal("Short Name length exceeds [10] the limit of 8 characters.", tooLong.Message)
    End Sub

End Class
