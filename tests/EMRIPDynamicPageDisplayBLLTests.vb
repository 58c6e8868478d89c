' Tests reading an inpatient's saved EMR pages: the save points of a page type, the items of the
' last save, the page design as a tree and the rendered HTML. Each test empties and seeds
' IPCOMPLAINTEXAM, EMR_DATAMAST and the lookup tables. It then calls one BLL method and checks the
' rows or markup it returns.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' EMRIPDynamicPageDisplayBLL: showing an inpatient's saved EMR pages (IPCOMPLAINTEXAM). The save
''' points of a page type on a day are listed with doctor and user (that day and page only, one
''' row per saved item), and GetSavedPageData reads the items of the last save. GetPageDesign gives
''' the page's items as a tree (CONNECT BY), each under its parent in EDN_ORDER.
''' </summary>
Public Class EMRIPDynamicPageDisplayBLLTests

    <Fact>
    Public Sub SavePointsOfTheDayAndTheLastSavedItemsAreShown()
        TestDb.StartPage()
        TestDb.Empty("ipcomplaintexam", "doctor", "users", "salutation")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        ' Save points are key 11 on 4 March, keys 12 (two items) and 13 on 5 March for page 7, and
        ' key 14 on 5 March for page 8.
        TestDb.Exec("INSERT INTO ipcomplaintexam (ip_no, edn_type, opn_key, icn_slno, edn_slno, icc_data, do_code, us_code, icd_entdate) VALUES " &
                    "('IP1', '7', 11, 1, 101, 'FEVER 3 DAYS', 'D001', 'ADMN', '2024-03-04 09:15'), " &
                    "('IP1', '7', 12, 1, 101, 'FEVER SUBSIDED', 'D001', 'ADMN', '2024-03-05 08:00'), ('IP1', '7', 12, 2, 102, 'NO VOMITING', 'D001', 'ADMN', '2024-03-05 08:00'), " &
                    "('IP1', '7', 13, 1, 101, 'AFEBRILE', 'D001', 'ADMN', '2024-03-05 18:30'), ('IP1', '8', 14, 1, 201, 'OTHER PAGE', 'D001', 'ADMN', '2024-03-05 10:00')")

        Dim points As DataTable = New EMRIPDynamicPageDisplayBLL().GetListOfSavePointForPageType("IP1", "7", New Date(2024, 3, 5), "IP")
        Dim last As DataTable = New EMRIPDynamicPageDisplayBLL().GetSavedPageData(New EMRIPDynamicPageDisplayDto With {.OPIP = "IP", .IpNo = "IP1", .EdnType = "7"}, True)

        ' Distinct is needed because key 12 comes back once per saved item; keys 11 (other day)
        ' and 14 (other page) must be absent.
        Assert.Equal({12D, 13D}, points.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("OPNKEY"))).Distinct().OrderBy(Function(k) k).ToArray())
        Dim evening = points.Select("OPNKEY = 13")(0)
        ' The entry time is shown as dd/MM/yyyy hh:mm:ss with AM/PM; lower-casing keeps the check
        ' independent of the designator's case.
        Assert.Equal("05/03/2024 06:30:00 pm", CStr(evening("ICDENTDATE")).ToLower())
        ' The doctor's name gets a "Dr. " prefix even though the doctor has no salutation row.
        Assert.Equal("Dr. ANIL KUMAR", evening("DOC_NAME"))
        Assert.Equal("ADMIN", evening("USERNAME"))
        ' With the last-save flag, only key 13, the evening save, is read: one item, AFEBRILE.
        Assert.Equal(1, last.Rows.Count)
        Assert.Equal("AFEBRILE", last.Rows(0)("ICC_DATA"))
    End Sub

    <Fact>
    Public Sub PageDesignIsTheTreeOfActiveItemsOfTheType()
        TestDb.StartPage()
        TestDb.Empty("emr_datamast")
        ' Item 5 is inactive and has child 6 under it. Item 7 belongs to page 8 yet has child 8 of
        ' page 7. Item 9 is another page's root.
        TestDb.Exec("INSERT INTO emr_datamast (edn_slno, edn_type, edc_desc, edn_parentslno, edn_order, edn_active) VALUES " &
                    "(1, 7, 'FEVER CHART', NULL, 1, 1), (2, 7, 'VITALS', 1, 2, 1), (3, 7, 'HISTORY', 1, 1, 1), (4, 7, 'TEMPERATURE', 2, 1, 1), " &
                    "(5, 7, 'OLD SECTION', 1, 3, 0), (6, 7, 'UNDER OLD', 5, 1, 1), (7, 8, 'SHARED BLOCK', 1, 4, 1), (8, 7, 'CHILL', 7, 1, 1), (9, 8, 'OTHER PAGE', NULL, 1, 1)")

        Dim design As DataTable = New EMRIPDynamicPageDisplayBLL().GetPageDesign("7")

        ' The walk starts at root 1 and takes children in EDN_ORDER: 3 (order 1), then 2 (order
        ' 2), then 4 under 2. The inactive item 5 drops out with its whole subtree. Item 7 of page
        ' 8 is left out only by itself, so its child 8 still follows at level 3.
        Assert.Equal({1D, 3D, 2D, 4D, 8D}, design.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("EDN_SLNO"))).ToArray())
        Assert.Equal({1, 2, 2, 3, 3}, design.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("LEVEL"))).ToArray())
        ' ROWNUM runs 1 to 5 over the returned rows only, with no gaps where items 5, 6 and 7 were
        ' left out.
        Assert.Equal({1L, 2L, 3L, 4L, 5L}, design.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("ROWNUM"))).ToArray())
        ' A level-2 label is indented with six spaces.
        Assert.Equal("      HISTORY", design.Rows(1)("LABELED"))
    End Sub

    <Fact>
    Public Sub SavedListValueIsShownBesideAnEmptyCheckbox()
        TestDb.StartPage()
        TestDb.Empty("ipcomplaintexam", "doctor", "users", "salutation", "emr_datamast", "webmenu")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO webmenu (nsubmenu_name, cmodule, nmenu_order) VALUES ('Progress Notes', 'WI', 1)")
        ' Item 1 is a section whose report key matches the webmenu name; under it sit a dropdown
        ' (2) and a checkbox (3).
        TestDb.Exec("INSERT INTO emr_datamast (edn_slno, edn_type, edc_desc, edn_parentslno, edn_order, edn_active, edc_controltype, edc_repkey, edc_displaytype, emc_type) VALUES " &
                    "(1, 7, 'PROGRESS', NULL, 1, 1, NULL, 'Progress Notes', 'O', 'I'), (2, 7, 'PAIN', 1, 1, 1, 'DROPDOWNLISTS', NULL, NULL, 'I'), (3, 7, 'FEVER', 1, 2, 1, 'NORMALCHECKBOX', NULL, NULL, 'I')")
        ' Both items are saved under key 11 on 5 March; the checkbox's value is null.
        TestDb.Exec("INSERT INTO ipcomplaintexam (ip_no, edn_type, opn_key, icn_slno, edn_slno, icc_data, do_code, us_code, icd_entdate) VALUES " &
                    "('IP1', '7', 11, 1, 2, 'MILD_PAIN', 'D001', 'ADMN', '2024-03-05 09:15'), ('IP1', '7', 11, 1, 3, NULL, 'D001', 'ADMN', '2024-03-05 09:15')")

        Dim html As New IO.StringWriter()
        Call New EMRIPDynamicPageDisplayBLL().GetHTMLDataForDynamicDisplay("IP1", "IP", New Date(2024, 3, 5)).RenderControl(New System.Web.UI.HtmlTextWriter(html))

        ' The saved list value MILD_PAIN is displayed with its underscore turned into a space.
        Assert.Contains(">MILD PAIN<", html.ToString())
        ' The checkbox saved with no value is shown as "No".
        Assert.Contains(">No<", html.ToString())
    End Sub

    <Fact>
    Public Sub SavePointsOfAllDaysAreListedNewestFirst()
        TestDb.StartPage()
        TestDb.Empty("ipcomplaintexam", "opcomplaintexam", "doctor", "users", "salutation")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO ipcomplaintexam (ip_no, edn_type, opn_key, icn_slno, edn_slno, icc_data, do_code, us_code, icd_entdate) VALUES " &
                    "('IP1', '7', 11, 1, 101, 'FEVER', 'D001', 'ADMN', '2024-02-10 10:00'), ('IP1', '7', 12, 1, 101, 'FEVER', 'D001', 'ADMN', '2024-03-05 08:00'), " &
                    "('IP1', '7', 13, 1, 101, 'AFEBRILE', 'D001', 'ADMN', '2024-03-05 18:30')")
        TestDb.Exec("INSERT INTO opcomplaintexam (vsc_slno, edn_type, opn_key, icn_slno, edn_slno, icc_data, do_code, us_code, icd_entdate) VALUES " &
                    "('V1', 7, 21, 1, 101, 'COUGH', 'D001', 'ADMN', '2024-02-10 10:00'), ('V1', 7, 22, 1, 101, 'COUGH', 'D001', 'ADMN', '2024-03-05 08:00'), " &
                    "('V1', 7, 23, 1, 101, 'NO COUGH', 'D001', 'ADMN', '2024-03-05 18:30')")
        Dim bll As New EMRIPDynamicPageDisplayBLL()

        ' With an empty fifth argument and True, save points of every day are listed, not just
        ' those of the given date, newest key first.
        Dim ip As DataTable = bll.GetListOfSavePointForPageType("IP1", "7", New Date(2024, 3, 5), "IP", "", True)
        ' The OP call reads OPCOMPLAINTEXAM by visit number instead of IPCOMPLAINTEXAM by
        ' inpatient number, with the same ordering.
        Dim op As DataTable = bll.GetListOfSavePointForPageType("V1", "7", New Date(2024, 3, 5), "OP", "", True)

        Assert.Equal({13D, 12D, 11D}, ip.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("OPNKEY"))).ToArray())
        Assert.Equal({23D, 22D, 21D}, op.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("OPNKEY"))).ToArray())
    End Sub

End Class
