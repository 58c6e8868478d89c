' Checks that ticking templates of one template type maps them to the doctor, and that the mapping
' query marks exactly those. The loader lists the same templates, and the stored rows get serials
' and the session's hospital and user. Saving again with another choice replaces the earlier rows,
' leaving one row for the single template ticked.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' TemplateMappingBLL.Save maps the templates a doctor ticked (SelectedFav "Y") of one template type
''' to the doctor (DRTEMPLATES, replacing the doctor's earlier single-template mappings of the type);
''' Get_templatetforMapping marks them and LoadTemplate lists the doctor's templates.
''' </summary>
Public Class TemplateMappingBLLTests

    ''' <summary>
    ''' Type 5 has the unique id COMPLAINT, and all three templates use that id as their type.
    ''' </summary>
    Private Sub PutTemplates()
        TestDb.Empty("drtemplates", "templatemast", "templatetype", "templategroupmast", "templategroupdetl")
        TestDb.Exec("INSERT INTO templatetype (ttn_code, ttc_uniqueid, ttc_desc, ttc_module) VALUES (5, 'COMPLAINT', 'CHIEF COMPLAINTS', 'OP')")
        TestDb.Exec("INSERT INTO templatemast (tmn_slno, tmc_desc, tmc_type, tmc_status) VALUES " &
                    "(1, 'FEVER', 'COMPLAINT', 'Y'), (2, 'COUGH', 'COMPLAINT', 'Y'), (3, 'HEADACHE', 'COMPLAINT', 'Y')")
    End Sub

    ''' <summary>
    ''' Sends all three templates on every save, marking SelectedFav Y only for the serials given;
    ''' the group codes are empty, and the mode is S.
    ''' </summary>
    Private Function Save(ParamArray ticked() As String) As Boolean
        Dim list = {"1", "2", "3"}.Select(Function(n) New TemplateListDto With {.TMN_SLNO = n, .TGN_CODE = "", .SelectedFav = If(ticked.Contains(n), "Y", "N")}).ToList()
        Return New TemplateMappingBLL().Save(list, New TemplateMapingDto With {.Do_Code = "D001", .US_Code = "ADMN", .TTN_CODE = "5", .mode = "S"}, "")
    End Function

    ''' <summary>
    ''' Keeps the descriptions whose MARK is above zero, which are the templates mapped to D001.
    ''' </summary>
    Private Function Marked() As String()
        Dim found As DataTable = New TemplateMappingBLL().Get_templatetforMapping("COMPLAINT", "S", "D001")
        Return found.Rows.Cast(Of DataRow).Where(Function(r) CLng(r("MARK")) > 0).Select(Function(r) CStr(r("DESCRIPTION"))).ToArray()
    End Function

    <Fact>
    Public Sub TickedTemplatesAreMappedToTheDoctor()
        TestDb.StartPage()
        PutTemplates()

        Assert.True(Save("1", "3"))

        Assert.Equal({"FEVER", "HEADACHE"}, Marked())
        Dim loaded As DataTable = New TemplateMappingBLL().LoadTemplate("COMPLAINT", "D001")
        Assert.Equal({"FEVER", "HEADACHE"}, loaded.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DESCRIPTION"))).OrderBy(Function(s) s).ToArray())
        Dim written = TestDb.Rows("SELECT dtn_slno, mh_code, us_code FROM drtemplates ORDER BY dtn_slno")
        ' Two ticked templates give two rows with serials 1 and 2.
        Assert.Equal({1D, 2D}, written.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("dtn_slno"))).ToArray())
        ' The save is not given a hospital; 01 matches the session set by StartPage.
        Assert.Equal("01", written.Rows(0)("mh_code"))
        Assert.Equal("ADMN", written.Rows(0)("us_code"))
    End Sub

    <Fact>
    Public Sub SavingAgainReplacesTheEarlierMapping()
        TestDb.StartPage()
        PutTemplates()
        Save("1", "3")

        ' Only template 2 is ticked this time.
        Assert.True(Save("2"))

        Assert.Equal({"COUGH"}, Marked())
        ' The two earlier rows are gone and one remains.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM drtemplates").Rows(0)(0))
    End Sub

End Class
