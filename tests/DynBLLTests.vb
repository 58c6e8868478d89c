' Tests DynBLL's stored patient forms against seeded checklist tables. The first fact saves a form
' twice and checks the master, item and log rows, the per-form count and the save points. The
' second fact shows the same saved form three ways: as its bare design tree, with the current
' values, and with the values of a save point. All three must come out in the same group and item
' order.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DynBLL.SaveDynamicForm1: a filled-in dynamic form (checklist) of a patient is saved as
''' IPCHECKLISTMST (next ICN_SLNO) with one IPCHECKLISTDET row per item, and logged with a save
''' point (IPCHECKLISTMST_LOG / IPCHECKLISTDET_LOG, one per save time); saving it again replaces the items and adds a
''' save point. GetDynFormCount and GetIpCheckListLogSavePoints read it back. LoadDyn, LoadForm and
''' LoadFormFromIpCheckListLog show the form: its groups as a tree (CONNECT BY), each with its items
''' and, for LoadForm, the saved values (or those of a save point).
''' </summary>
Public Class DynBLLTests

    ''' <summary>
    ''' Every test item is a text control ("T") with FormDetOther "N". Only the item code,
    ''' description and entered value change between items.
    ''' </summary>
    Private Function Item(ByVal code As String, ByVal desc As String, ByVal value As String) As DynDto
        Return New DynDto With {.FormDetCode = code, .FormDetDesc = desc, .FormControlType = "T", .IccValue = value, .FormDetOther = "N"}
    End Function

    ''' <summary>
    ''' Serial 6 belongs to another patient, so the new form must take 7 as the next serial over all
    ''' rows. Saving the same DTO again must reuse 7, replace the items, and add a second save
    ''' point.
    ''' </summary>
    <Fact>
    Public Sub FilledFormIsSavedLoggedAndCountedForThePatient()
        TestDb.StartPage()
        TestDb.Empty("ipchecklistmst", "ipchecklistdet", "ipchecklistmst_log", "ipchecklistdet_log", "checklistmaster", "users")
        TestDb.Exec("INSERT INTO checklistmaster (ck_code, ckl_name, ckc_type) VALUES ('C1', 'FALL RISK ASSESSMENT', 'I')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO ipchecklistmst (icn_slno, ck_code, pt_no) VALUES (6, 'C1', 'P002')")
        Dim form As New DynDto With {.FormCode = "C1", .UserCode = "ADMN", .PatientNo = "P001", .IpNo = "IP1", .EntryDate = New Date(2024, 3, 1, 10, 30, 0)}

        Dim slno = New DynBLL().SaveDynamicForm1(form, New List(Of DynDto) From {Item("0001", "HISTORY OF FALL", "YES"), Item("0002", "SCORE", "45")})
        ' This is read between the two saves, so it can hold only the first save point.
        Dim savePoints As DataTable = New DynBLL().GetIpCheckListLogSavePoints(New DynDto With {.IncSlno = slno})
        ' This list holds only item 0001, so item 0002 must disappear from IPCHECKLISTDET.
        Dim again = New DynBLL().SaveDynamicForm1(form, New List(Of DynDto) From {Item("0001", "HISTORY OF FALL", "NO")})
        Dim counted As DataTable = New DynBLL().GetDynFormCount("P001", "I")

        Assert.Equal(7, slno)
        Assert.Equal(7, again)
        Dim items = TestDb.Rows("SELECT cd_code, icc_value, ckd_desc FROM ipchecklistdet WHERE icn_slno = 7")
        Assert.Equal(1, items.Rows.Count)
        Assert.Equal("NO", items.Rows(0)("icc_value"))
        ' The log statuses come back in log_slno order: N for the first save and E for the resave.
        Assert.Equal({"N", "E"}, TestDb.Rows("SELECT log_status FROM ipchecklistmst_log WHERE icn_slno = 7 ORDER BY log_slno").Rows.Cast(Of DataRow)().Select(Function(r) r(0)).ToArray())
        ' The detail log keeps every save's items: 2 from the first save plus 1 from the second
        ' gives 3.
        Assert.Equal(3L, TestDb.Rows("SELECT count(*) FROM ipchecklistdet_log WHERE icn_slno = 7").Rows(0)(0))
        ' Two saves of the same form still make one counted row, with CNT 1.
        Assert.Equal(1, counted.Rows.Count)
        Assert.Equal("FALL RISK ASSESSMENT", counted.Rows(0)("CKL_NAME"))
        Assert.Equal(1D, counted.Rows(0)("CNT"))
        Assert.Equal(1, savePoints.Rows.Count)
        ' USERNAME is the name from USERS for the saving user code ADMN.
        Assert.Equal("ADMIN", savePoints.Rows(0)("USERNAME"))
    End Sub

    ''' <summary>
    ''' In form C1, root groups G3 (order 1) and G1 (order 2) exist, and G2 sits under G1. G9
    ''' belongs to form C2 and must not show. Items in G2 have orders 2 and 1, so the expected
    ''' sequence checks both group order and item order.
    ''' </summary>
    <Fact>
    Public Sub SavedFormIsShownAsItsTreeOfGroupsWithTheValues()
        TestDb.StartPage()
        TestDb.Empty("ipchecklistmst", "ipchecklistdet", "ipchecklistmst_log", "ipchecklistdet_log", "checklistmaster", "checklistgroup", "checklistdetl")
        TestDb.Exec("INSERT INTO checklistmaster (ck_code, ckl_name, ckc_type) VALUES ('C1', 'FALL RISK ASSESSMENT', 'I'), ('C2', 'PAIN SCORE', 'I')")
        TestDb.Exec("INSERT INTO checklistgroup (ckg_code, ck_code, ckg_name, cparent_group, ckg_order, ckg_status, npageno) VALUES " &
                    "('G1', 'C1', 'HISTORY', NULL, '2', 'Y', 1), ('G2', 'C1', 'PAST FALLS', 'G1', '1', 'Y', 1), ('G3', 'C1', 'SCORE', NULL, '1', 'Y', 1), ('G9', 'C2', 'PAIN', NULL, '1', 'Y', 1)")
        TestDb.Exec("INSERT INTO checklistdetl (cd_code, ckg_code, ck_code, ckd_desc, ckd_order, ckd_control_type) VALUES " &
                    "('0001', 'G2', 'C1', 'HISTORY OF FALL', 2, 'T'), ('0002', 'G2', 'C1', 'WALKING AID', 1, 'T'), ('0003', 'G3', 'C1', 'MORSE SCORE', 1, 'T'), ('0009', 'G9', 'C2', 'PAIN', 1, 'T')")
        Dim form As New DynDto With {.FormCode = "C1", .UserCode = "ADMN", .PatientNo = "P001", .IpNo = "IP1", .EntryDate = New Date(2024, 3, 1, 10, 30, 0)}
        Dim slno = New DynBLL().SaveDynamicForm1(form, New List(Of DynDto) From {Item("0001", "HISTORY OF FALL", "YES"), Item("0003", "MORSE SCORE", "45")})
        ' The latest detail-log time picks the save point that LoadFormFromIpCheckListLog reads
        ' through EntryDate.
        Dim logged = CDate(TestDb.Rows("SELECT max(ckd_logdate) FROM ipchecklistdet_log").Rows(0)(0))
        Dim shown As New DynDto With {.FormCode = "C1", .PatientNo = "P001", .IncSlno = slno, .PageNo = "1", .EntryDate = logged}

        Dim design As DataTable = New DynBLL().LoadDyn("1", "C1")
        Dim filled As DataTable = New DynBLL().LoadForm(shown)
        Dim savePoint As DataTable = New DynBLL().LoadFormFromIpCheckListLog(shown)

        ' CD_CODE is trimmed because it may come back padded. A group row with no item has a null
        ' CD_CODE and shows as "G1/".
        Dim codes = Function(t As DataTable) t.Rows.Cast(Of DataRow).Select(Function(r) r("CKG_CODE") & "/" & If(IsDBNull(r("CD_CODE")), "", CStr(r("CD_CODE")).Trim())).ToArray()
        Dim values = Function(t As DataTable) t.Rows.Cast(Of DataRow).Select(Function(r) If(IsDBNull(r("ICC_VALUE")), "", CStr(r("ICC_VALUE")))).ToArray()
        ' The roots come in ckg_order, G3 then G1. Each group is followed by its items in
        ' ckd_order (0002 before 0001), and then by its child groups. G1 has no items of its own.
        Assert.Equal({"G3/0003", "G1/", "G2/0002", "G2/0001"}, codes(design))
        Assert.Equal({"G3/0003", "G1/", "G2/0002", "G2/0001"}, codes(filled))
        ' LEVEL comes from the CONNECT BY depth: the roots G3 and G1 are 1, and G2 under G1 is 2.
        Assert.Equal({1, 1, 2, 2}, filled.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("LEVEL"))).ToArray())
        ' 0003 and 0001 carry the saved values. The G1 group row and the unsaved 0002 come back
        ' empty.
        Assert.Equal({"45", "", "", "YES"}, values(filled))
        ' The stored upper-case name comes back in title case.
        Assert.Equal("Fall Risk Assessment", filled.Rows(0)("CKL_NAME"))
        Assert.Equal({"45", "", "", "YES"}, values(savePoint))
    End Sub

End Class
