Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DynamicTemplateBLL: the EMR template designer. CreateNewTemplate starts a template (a new
''' ECN_TYPE with its root row in EMRCOMMONTEMPLATE), AddControl adds controls under a parent,
''' numbered in order among their siblings, and GetControlProperty / GetTemplateList read them
''' back. (The tree views are CONNECT BY queries the PostgreSQL stand-in does not translate.)
''' </summary>
Public Class DynamicTemplateBLLTests

    <Fact>
    Public Sub NewTemplateGetsItsControlsInOrderAndIsListed()
        TestDb.StartPage()
        TestDb.Empty("emrcommontemplate")
        TestDb.Exec("INSERT INTO emrcommontemplate (ecn_slno, ecc_desc, ecn_type, ecn_active, ecc_templatedesc) VALUES (3, 'PageStartFor_2', 2, 1, 'DISCHARGE NOTE')")
        Dim templates As New DynamicTemplateBLL

        Dim page = templates.CreateNewTemplate(New DynamicTemplateDto With {.EccUserCode = "ADMN", .EccTemplateDesc = "ADMISSION NOTE"})
        Dim first As New DynamicTemplateDto With {.EcnType = page.EcnType, .EcnParentSlno = page.EcnSlno, .EccDesc = "COMPLAINTS", .EccControlType = "TEXTBOX",
                                                  .EccControlData = "<input/>", .EccUserCode = "ADMN", .EccTemplateDesc = "ADMISSION NOTE"}
        Dim second As New DynamicTemplateDto With {.EcnType = page.EcnType, .EcnParentSlno = page.EcnSlno, .EccDesc = "HISTORY", .EccControlType = "TEXTAREA",
                                                   .EccControlData = "<textarea/>", .EccUserCode = "ADMN", .EccTemplateDesc = "ADMISSION NOTE"}
        Assert.True(templates.AddControl(first))
        Assert.True(templates.AddControl(second))
        Dim read = templates.GetControlProperty(New DynamicTemplateDto With {.EcnSlno = second.EcnSlno, .EcnType = page.EcnType})
        Dim listed As DataTable = templates.GetTemplateList()

        Assert.Equal(4, page.EcnSlno)
        Assert.Equal(3, page.EcnType)
        Assert.Equal("PageStartFor_3", page.EccDesc)
        Assert.Equal({5, 6}, {first.EcnSlno, second.EcnSlno})
        Assert.Equal("HISTORY", read.EccDesc)
        Assert.Equal("TEXTAREA", read.EccControlType)
        Assert.Equal("<textarea/>", read.EccControlData)
        Assert.Equal("2", read.EcnOrder)
        Assert.Equal(4, read.EcnParentSlno)
        Assert.Equal(1D, TestDb.Rows("SELECT ecn_order FROM emrcommontemplate WHERE ecn_slno = 5").Rows(0)(0))
        Assert.Equal(2, listed.Rows.Count)
        Assert.Equal("ADMISSION NOTE", listed.Rows(0)("ECCTEMPDESC"))
        Assert.Equal(3D, listed.Rows(0)("ECNTYPE"))
    End Sub

End Class
