' Tests designing an EMR page in EMR_DATAMAST. Controls are added under a page row, then read back
' as a list, as one control's properties and as a tree. A whole form is also imported as a new
' page type with fresh item numbers. Each test empties EMR_DATAMAST and seeds page rows first.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' EMRIPDynamicPageGenerationMasterBLL: designing an EMR page (EMR_DATAMAST). AddControl gives a
''' control the next EDN_SLNO and places it last under its parent, or - with a selected control -
''' in that control's place, moving the later siblings down; GetAllControl and GetControlProperty
''' read the design back, GenerateTreeForType as the page's tree (CONNECT BY).
''' </summary>
Public Class EMRIPDynamicPageGenerationMasterBLLTests

    ''' <summary>
    ''' Builds a control of page type 9 under parent item 50; a non-empty before is the item number
    ''' of the selected control whose place the new one takes.
    ''' </summary>
    Private Function Control(ByVal label As String, ByVal type As String, Optional ByVal before As String = "") As EMRIPDynamicPageGenerationMasterDto
        Return New EMRIPDynamicPageGenerationMasterDto With {.EdnType = "9", .EdnParentTSlno = "50", .EdcDesc = label, .EdcControlType = type,
                                                            .EdcControlData = "", .EdcMandatory = "N", .EmcPageSetType = "I", .UserCode = "ADMN", .SelId = before}
    End Function

    <Fact>
    Public Sub ControlsAreAddedInOrderAndInsertedBeforeASelectedOne()
        TestDb.StartPage()
        TestDb.Empty("emr_datamast")
        TestDb.Exec("INSERT INTO emr_datamast (edn_slno, edn_type, edc_desc, edc_repkey, emc_type, edn_active) VALUES (50, '9', 'PageStartFor_9', 'DIABETIC FOLLOW UP', 'I', 1)")
        Dim design As New EMRIPDynamicPageGenerationMasterBLL

        ' BLOOD SUGAR gets item 51 and order 1; FOOT EXAM then gets item 52 and order 2.
        Assert.True(design.AddControl(Control("BLOOD SUGAR", "TEXTBOX")))
        Assert.True(design.AddControl(Control("FOOT EXAM", "CHECKBOX")))
        ' HBA1C gets the next item number, 53, and takes FOOT EXAM's order 2, which pushes FOOT
        ' EXAM to 3.
        Assert.True(design.AddControl(Control("HBA1C", "TEXTBOX", before:="52")))
        Dim controls As DataTable = design.GetAllControl(New EMRIPDynamicPageGenerationMasterDto With {.EdnType = "9", .EdnParentTSlno = "50"})
        Dim foot = design.GetControlProperty(New EMRIPDynamicPageGenerationMasterDto With {.EdnType = "9", .EdnSlno = "52"})
        Dim tree As DataTable = design.GenerateTreeForType("9")

        Dim byOrder = controls.Rows.Cast(Of DataRow).OrderBy(Function(r) CDec(r("EDN_ORDER"))).Select(Function(r) CStr(r("CNTRLLABEL"))).ToArray()
        Assert.Equal({"BLOOD SUGAR", "HBA1C", "FOOT EXAM"}, byOrder)
        ' The tree lists HBA1C even though it is stored with EDN_ACTIVE 0.
        Assert.Equal({"PageStartFor_9", "BLOOD SUGAR", "HBA1C", "FOOT EXAM"}, tree.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("EDC_DESC"))).ToArray())
        Assert.Equal("FOOT EXAM", foot.EdcDesc)
        Assert.Equal("3", foot.EdnOrder)
        Assert.Equal("CHECKBOX", foot.EdcControlType)
        Assert.Equal("50", foot.EdnParentTSlno)
        Dim added = TestDb.Rows("SELECT edn_slno, edn_active, edc_usercode, emc_type FROM emr_datamast WHERE edc_desc = 'HBA1C'").Rows(0)
        Assert.Equal(53D, added("edn_slno"))
        ' A newly added control is stored inactive, with the user's code and the page-set type.
        Assert.Equal(0D, added("edn_active"))
        Assert.Equal("ADMN", added("edc_usercode"))
        Assert.Equal("I", added("emc_type"))
    End Sub

    <Fact>
    Public Sub ImportedFormKeepsItsControlNumbersInScriptsAndItsTitleInTheMenuLink()
        TestDb.StartPage()
        TestDb.Empty("emr_datamast", "webmenu", "submenu")
        ' Item 50 is the highest existing item number and 7 the highest page type.
        TestDb.Exec("INSERT INTO emr_datamast (edn_slno, edn_type, edc_desc, edc_repkey, emc_type) VALUES (5, 7, 'PageStartFor_7', 'PAIN & COMFORT', 'I'), (50, 7, 'PAIN SCORE', 'PAIN & COMFORT', 'I')")
        Dim form As New List(Of EMRIPDynamicPageGenerationMasterDto) From {
            New EMRIPDynamicPageGenerationMasterDto With {.EdnSlno = "5", .EdcDesc = "PageStartFor_7", .EdcRepKey = "PAIN & COMFORT", .EmcPageSetType = "I", .EdcControlScript = ""},
            New EMRIPDynamicPageGenerationMasterDto With {.EdnSlno = "50", .EdnParentTSlno = "5", .EdcDesc = "PAIN SCORE", .EdcRepKey = "PAIN & COMFORT", .EmcPageSetType = "I",
                .EdcControlScript = "$('#5').show(); $('#50').val(''); $('#divLabel50').hide();"}}

        ' ImportForm returns the new page type, 8, one above the existing 7.
        Dim newType = New EMRIPDynamicPageGenerationMasterBLL().ImportForm("I", form, SubMenuId:="3", _ModuleName:="IP")

        Assert.Equal(8L, newType)
        ' Items 5 and 50 become 51 and 52, and each #id and divLabel reference in the script is
        ' renumbered to match.
        Assert.Equal("$('#51').show(); $('#52').val(''); $('#divLabel52').hide();", TestDb.Rows("SELECT edc_controlscript FROM emr_datamast WHERE edn_slno = 52").Rows(0)(0))
        Dim link = CStr(TestDb.Rows("SELECT cmenu_url FROM webmenu").Rows(0)(0))
        ' The menu link's Title query value decodes back to the report key with its ampersand
        ' intact.
        Assert.Equal("PAIN & COMFORT", System.Web.HttpUtility.ParseQueryString(link.Substring(link.IndexOf("?"c) + 1))("Title"))
    End Sub

End Class
