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
''' save point. GetDynFormCount and GetIpCheckListLogSavePoints read it back. (The form display,
''' LoadForm, is a CONNECT BY query the PostgreSQL stand-in does not translate.)
''' </summary>
Public Class DynBLLTests

    Private Function Item(ByVal code As String, ByVal desc As String, ByVal value As String) As DynDto
        Return New DynDto With {.FormDetCode = code, .FormDetDesc = desc, .FormControlType = "T", .IccValue = value, .FormDetOther = "N"}
    End Function

    <Fact>
    Public Sub FilledFormIsSavedLoggedAndCountedForThePatient()
        TestDb.StartPage()
        TestDb.Empty("ipchecklistmst", "ipchecklistdet", "ipchecklistmst_log", "ipchecklistdet_log", "checklistmaster", "users")
        TestDb.Exec("INSERT INTO checklistmaster (ck_code, ckl_name, ckc_type) VALUES ('C1', 'FALL RISK ASSESSMENT', 'I')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO ipchecklistmst (icn_slno, ck_code, pt_no) VALUES (6, 'C1', 'P002')")
        Dim form As New DynDto With {.FormCode = "C1", .UserCode = "ADMN", .PatientNo = "P001", .IpNo = "IP1", .EntryDate = New Date(2024, 3, 1, 10, 30, 0)}

        Dim slno = New DynBLL().SaveDynamicForm1(form, New List(Of DynDto) From {Item("0001", "HISTORY OF FALL", "YES"), Item("0002", "SCORE", "45")})
        Dim savePoints As DataTable = New DynBLL().GetIpCheckListLogSavePoints(New DynDto With {.IncSlno = slno})
        Dim again = New DynBLL().SaveDynamicForm1(form, New List(Of DynDto) From {Item("0001", "HISTORY OF FALL", "NO")})
        Dim counted As DataTable = New DynBLL().GetDynFormCount("P001", "I")

        Assert.Equal(7, slno)
        Assert.Equal(7, again)
        Dim items = TestDb.Rows("SELECT cd_code, icc_value, ckd_desc FROM ipchecklistdet WHERE icn_slno = 7")
        Assert.Equal(1, items.Rows.Count)
        Assert.Equal("NO", items.Rows(0)("icc_value"))
        Assert.Equal({"N", "E"}, TestDb.Rows("SELECT log_status FROM ipchecklistmst_log WHERE icn_slno = 7 ORDER BY log_slno").Rows.Cast(Of DataRow)().Select(Function(r) r(0)).ToArray())
        Assert.Equal(3L, TestDb.Rows("SELECT count(*) FROM ipchecklistdet_log WHERE icn_slno = 7").Rows(0)(0))
        Assert.Equal(1, counted.Rows.Count)
        Assert.Equal("FALL RISK ASSESSMENT", counted.Rows(0)("CKL_NAME"))
        Assert.Equal(1D, counted.Rows(0)("CNT"))
        Assert.Equal(1, savePoints.Rows.Count)
        Assert.Equal("ADMIN", savePoints.Rows(0)("USERNAME"))
    End Sub

End Class
