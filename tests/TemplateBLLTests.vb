' Checks that two certificate templates saved for a doctor get ids 1 and 2 and the department of
' the doctor's speciality. The doctor's active templates are listed by name, and the log of a
' template is read back with the user's name. Inactivating a template drops it from the list and
' adds a third log row. Both tests build their data through PutTemplates after StartPage.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' TemplateBLL.SaveTemplate writes a doctor's certificate template (CERT_TEMPLATES, next CTID,
''' the doctor's department) with its log row (CERT_TEMPLATES_LOG); FillTemplates lists the
''' doctor's active templates by name and GetTemplateLog shows the log with the user's name; an
''' inactivated template leaves the list.
''' </summary>
Public Class TemplateBLLTests

    ''' <summary>
    ''' Resets the tables, then saves SICK LEAVE and FITNESS in that order; each save writes its new
    ''' id back to the DTO.
    ''' </summary>
    Private Function PutTemplates() As TemplateDto()
        TestDb.Empty("cert_templates", "cert_templates_log", "doctor", "speciality", "users")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'ANIL KUMAR', 'S1')")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc, dp_code) VALUES ('S1', 'GENERAL MEDICINE', 'DP1')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        Dim templates = {
            New TemplateDto With {.TemplateName = "SICK LEAVE", .Template = "<p>Unfit for duty</p>", .Active = "Y", .docode = "D001", .UserCode = "ADMN"},
            New TemplateDto With {.TemplateName = "FITNESS", .Template = "<p>Fit to resume</p>", .Active = "Y", .docode = "D001", .UserCode = "ADMN"}}
        For Each t In templates
            Call New TemplateBLL().SaveTemplate(t)
        Next
        Return templates
    End Function

    <Fact>
    Public Sub TemplatesAreWrittenWithTheirLogAndListed()
        TestDb.StartPage()

        Dim templates = PutTemplates()
        ' FITNESS is listed before SICK LEAVE, so the list follows the name and not the id.
        Dim found As DataTable = New TemplateBLL().FillTemplates("", "D001")
        Dim log As DataTable = New TemplateBLL().GetTemplateLog("2")

        Assert.Equal({1, 2}, templates.Select(Function(t) t.TemplateId).ToArray())
        Assert.Equal({"FITNESS", "SICK LEAVE"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TemplateName"))).ToArray())
        ' The id comes back as text.
        Assert.Equal("2", found.Rows(0)("TemplateId"))
        Assert.Equal("<p>Fit to resume</p>", found.Rows(0)("Template"))
        ' CTID is quoted because PostgreSQL folds unquoted names to lower case; DP1 comes from the
        ' doctor's speciality, since the DTO sets no department.
        Assert.Equal("DP1", TestDb.Rows("SELECT dp_code FROM cert_templates WHERE ""CTID"" = 2").Rows(0)(0))
        Assert.Equal("FITNESS", log.Rows.Cast(Of DataRow).Single()("TemplateName"))
        Assert.Equal("ADMIN", log.Rows(0)("UserName"))
    End Sub

    <Fact>
    Public Sub InactivatedTemplateLeavesTheList()
        TestDb.StartPage()
        Dim templates = PutTemplates()
        ' The flag is set on the DTO before the call that stores the change.
        templates(0).Active = "N"

        Assert.Equal(1, New TemplateBLL().InactivateTemplate(templates(0)))

        Dim found As DataTable = New TemplateBLL().FillTemplates("", "D001")
        Assert.Equal({"FITNESS"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TemplateName"))).ToArray())
        ' Three log rows: one for each save and one for the inactivation.
        Assert.Equal(3L, TestDb.Rows("SELECT count(*) FROM cert_templates_log").Rows(0)(0))
    End Sub

End Class
