' Tests DynamicTemplateBLL's template designer on EMRCOMMONTEMPLATE and its staging table. The
' facts create templates, add and remove controls, and move them, then read them back as a list,
' as single properties, and as CONNECT BY trees. Each fact uses one BLL instance for all its
' calls, and checks the numbers the BLL writes back into the DTOs.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DynamicTemplateBLL: the EMR template designer. CreateNewTemplate starts a template (a new
''' ECN_TYPE with its root row in EMRCOMMONTEMPLATE), AddControl adds controls under a parent,
''' numbered in order among their siblings, and GetControlProperty / GetTemplateList read them
''' back; GenerateTreeForTemplateType shows the template as a tree (CONNECT BY), and a template
''' staged by SaveTemplateData is read back as its tree.
''' </summary>
Public Class DynamicTemplateBLLTests

    ''' <summary>
    ''' The seeded row (slno 3, type 2) makes the new template's root take slno 4 and type 3. Its
    ''' two controls then take 5 and 6, with orders 1 and 2 under the root.
    ''' </summary>
    <Fact>
    Public Sub NewTemplateGetsItsControlsInOrderAndIsListed()
        TestDb.StartPage()
        TestDb.Empty("emrcommontemplate")
        TestDb.Exec("INSERT INTO emrcommontemplate (ecn_slno, ecc_desc, ecn_type, ecn_active, ecc_templatedesc) VALUES (3, 'PageStartFor_2', 2, 1, 'DISCHARGE NOTE')")
        Dim templates As New DynamicTemplateBLL

        Dim page = templates.CreateNewTemplate(New DynamicTemplateDto With {.EccUserCode = "ADMN", .EccTemplateDesc = "ADMISSION NOTE"})
        ' EcnParentSlno is the root's slno, which CreateNewTemplate wrote back into page.
        ' AddControl in turn writes each control's new EcnSlno into its DTO.
        Dim first As New DynamicTemplateDto With {.EcnType = page.EcnType, .EcnParentSlno = page.EcnSlno, .EccDesc = "COMPLAINTS", .EccControlType = "TEXTBOX",
                                                  .EccControlData = "<input/>", .EccUserCode = "ADMN", .EccTemplateDesc = "ADMISSION NOTE"}
        Dim second As New DynamicTemplateDto With {.EcnType = page.EcnType, .EcnParentSlno = page.EcnSlno, .EccDesc = "HISTORY", .EccControlType = "TEXTAREA",
                                                   .EccControlData = "<textarea/>", .EccUserCode = "ADMN", .EccTemplateDesc = "ADMISSION NOTE"}
        Assert.True(templates.AddControl(first))
        Assert.True(templates.AddControl(second))
        ' The control is looked up by the slno and type alone.
        Dim read = templates.GetControlProperty(New DynamicTemplateDto With {.EcnSlno = second.EcnSlno, .EcnType = page.EcnType})
        Dim listed As DataTable = templates.GetTemplateList()
        Dim tree As DataTable = templates.GenerateTreeForTemplateType(page.EcnType)

        Assert.Equal(4, page.EcnSlno)
        Assert.Equal(3, page.EcnType)
        ' The root's description joins "PageStartFor_" with the new type, so type 3 gives
        ' "PageStartFor_3".
        Assert.Equal("PageStartFor_3", page.EccDesc)
        Assert.Equal({5, 6}, {first.EcnSlno, second.EcnSlno})
        Assert.Equal("HISTORY", read.EccDesc)
        Assert.Equal("TEXTAREA", read.EccControlType)
        Assert.Equal("<textarea/>", read.EccControlData)
        ' EcnOrder comes back as text, while the ecn_order column itself reads as the decimal 1
        ' for slno 5.
        Assert.Equal("2", read.EcnOrder)
        Assert.Equal(4, read.EcnParentSlno)
        Assert.Equal(1D, TestDb.Rows("SELECT ecn_order FROM emrcommontemplate WHERE ecn_slno = 5").Rows(0)(0))
        ' Both the seeded type-2 template and the new one are listed, and the first row is the new
        ' one.
        Assert.Equal(2, listed.Rows.Count)
        Assert.Equal("ADMISSION NOTE", listed.Rows(0)("ECCTEMPDESC"))
        Assert.Equal(3D, listed.Rows(0)("ECNTYPE"))
        Assert.Equal({"PageStartFor_3", "COMPLAINTS", "HISTORY"}, tree.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ECC_DESC"))).ToArray())
        ' The root row is level 1 and its controls are level 2, in their sibling order.
        Assert.Equal({1, 2, 2}, tree.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("LEVEL"))).ToArray())
    End Sub

    ''' <summary>
    ''' Three controls get orders 1, 2 and 3. Removing the second does not renumber the others, so
    ''' the third keeps order 3, is still last, and cannot move down.
    ''' </summary>
    <Fact>
    Public Sub LastControlStaysLastAfterASiblingIsRemoved()
        TestDb.StartPage()
        TestDb.Empty("emrcommontemplate")
        Dim templates As New DynamicTemplateBLL
        Dim page = templates.CreateNewTemplate(New DynamicTemplateDto With {.EccUserCode = "ADMN", .EccTemplateDesc = "ADMISSION NOTE"})
        Dim controls As New List(Of DynamicTemplateDto)
        For Each d In {"COMPLAINTS", "HISTORY", "EXAMINATION"}
            controls.Add(New DynamicTemplateDto With {.EcnType = page.EcnType, .EcnParentSlno = page.EcnSlno, .EccDesc = d, .EccControlType = "TEXTBOX",
                                                      .EccControlData = "<input/>", .EccUserCode = "ADMN", .EccTemplateDesc = "ADMISSION NOTE"})
            Assert.True(templates.AddControl(controls.Last()))
        Next
        Assert.True(templates.RemoveControl(controls(1)))

        ' Only EcnSlno is set, so MoveControlDown must find the parent and order itself. False
        ' means no move was made.
        Dim moved = templates.MoveControlDown(New DynamicTemplateDto With {.EcnSlno = controls(2).EcnSlno})

        Assert.False(moved)
        Assert.Equal(3D, TestDb.Rows("SELECT ecn_order FROM emrcommontemplate WHERE ecn_slno = " & controls(2).EcnSlno).Rows(0)(0))
    End Sub

    ''' <summary>
    ''' Staged controls are read back from TEMP_EMRCOMMONTEMPLATE by the RandomTempId that
    ''' SaveTemplateData returns. REMARKS has no EcnOrder and a lower slno than COMPLAINTS.
    ''' </summary>
    <Fact>
    Public Sub StagedTemplateIsReadBackAsItsTree()
        TestDb.StartPage()
        TestDb.Empty("temp_emrcommontemplate")
        Dim staged As New DynamicTemplateList
        For Each c In {New DynamicTemplateDto With {.EcnSlno = 1, .EcnType = 3, .EccDesc = "ADMISSION NOTE", .EcnOrder = "1"},
                       New DynamicTemplateDto With {.EcnSlno = 2, .EcnType = 3, .EccDesc = "REMARKS", .EcnParentSlno = 1},
                       New DynamicTemplateDto With {.EcnSlno = 3, .EcnType = 3, .EccDesc = "COMPLAINTS", .EcnParentSlno = 1, .EcnOrder = "1"},
                       New DynamicTemplateDto With {.EcnSlno = 4, .EcnType = 3, .EccDesc = "DURATION", .EcnParentSlno = 3, .EcnOrder = "1"}}
            ' Each staged control gets a control type before it is added to the list.
            c.EccControlType = "TEXTBOX"
            staged.DynTempDtoList.Add(c)
        Next
        Dim templates As New DynamicTemplateBLL

        ' The tree is read under the id from this save alone.
        Dim tree As DataTable = templates.GenerateTreeFromDynTemplateSavedDataTable(templates.SaveTemplateData(staged).RandomTempId)

        ' COMPLAINTS (order 1) comes before REMARKS (no order), even though REMARKS has the lower
        ' slno. DURATION follows directly under its parent COMPLAINTS.
        Assert.Equal({"ADMISSION NOTE", "COMPLAINTS", "DURATION", "REMARKS"}, tree.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ECC_DESC"))).ToArray())
        ' DURATION is a child of COMPLAINTS, two steps below the root, so its level is 3.
        Assert.Equal({1, 2, 3, 2}, tree.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("LEVEL"))).ToArray())
    End Sub

End Class
