' Tests doctor marking and hospital settings saves against a scratch database. Each test empties
' and seeds its tables, calls a fresh SettingsBLL, and checks both the returned value and the raw
' rows. The marking tests save first and then list, since the listing reads what the save wrote.
' The settings test starts with no CLINICALPARAM row, to cover the first save for a hospital.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' SettingsBLL.SaveUsersDoctorMarking sets the doctors a user works for in a hospital (USERDRLINK,
''' replacing the earlier marking) and the user's default doctor (USERS.DO_CODE, DEFAULTUSER_CLINIC);
''' GetMarkedDoctors lists the user's active marked doctors with the default one flagged.
''' SaveHospitalSettings writes the hospital's clinical settings (CLINICALPARAM, HOSPITAL), also on its first save.
''' </summary>
Public Class SettingsBLLTests

    <Fact>
    Public Sub MarkedDoctorsReplaceTheEarlierOnesAndAreListedWithTheDefault()
        TestDb.StartPage()
        TestDb.Empty("userdrlink", "users", "defaultuser_clinic", "doctor", "salutation", "hospital", "doctor_multi")
        TestDb.Exec("INSERT INTO hospital (hoc_name, hoc_centralhospital) VALUES ('GENERAL HOSPITAL', 'N')")
        ' NUR1's earlier default doctor is D003, so the listing's "Y" on D001 shows that the save
        ' changed it.
        TestDb.Exec("INSERT INTO users (us_code, usc_name, do_code) VALUES ('NUR1', 'MARY THOMAS', 'D003')")
        ' D004 is inactive (doc_status 'N'): it is in the marking but missing from the listing.
        ' Only D002 has a salutation.
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_status, sa_code) VALUES ('D001', 'ANIL KUMAR', 'Y', NULL), ('D002', 'MEERA NAIR', 'Y', 'PR'), ('D003', 'BINU JOSE', 'Y', NULL), ('D004', 'RETIRED DOC', 'N', NULL)")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('PR', 'Prof.')")
        ' Earlier links exist for hospitals 01 and 02. The save for 01 replaces only the 01 links,
        ' so the 02 row is still there (checked below).
        TestDb.Exec("INSERT INTO userdrlink (us_code, do_code, dept_name, us_type, ud_mhcode, udc_opip) VALUES ('NUR1', 'D003', 'GE', 'D', '01', 'O'), ('NUR1', 'D003', 'GE', 'D', '02', 'O')")
        Dim marking As New List(Of DoctorMarkingDto) From {
            New DoctorMarkingDto With {.DoCode = "D001", .usType = "O"}, New DoctorMarkingDto With {.DoCode = "D002", .usType = "I"},
            New DoctorMarkingDto With {.DoCode = "D004", .usType = "O"}}

        ' Codes arrive both as a comma list and as DTOs carrying each doctor's OP/IP type. "D001"
        ' is the default and "01" the hospital.
        Dim saved = New SettingsBLL().SaveUsersDoctorMarking("NUR1", "D001,D002,D004", "D001", "01", "", marking)
        Dim marked As DataTable = New SettingsBLL().GetMarkedDoctors("NUR1", "01")

        Assert.True(saved)
        Assert.Equal({"D001", "D002"}, marked.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DO_CODE"))).OrderBy(Function(s) s).ToArray())
        Dim anil = marked.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("DO_CODE")) = "D001")
        Dim meera = marked.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("DO_CODE")) = "D002")
        ' A doctor with no salutation is shown as "Dr."; D002 takes "Prof." from its salutation
        ' row.
        Assert.Equal({"Y", "O", "Dr."}, {CStr(anil("DEFADOCTOR")), CStr(anil("UserOpIp")), CStr(anil("DocSalutAlias"))})
        Assert.Equal({"N", "I", "Prof."}, {CStr(meera("DEFADOCTOR")), CStr(meera("UserOpIp")), CStr(meera("DocSalutAlias"))})
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM userdrlink WHERE us_code = 'NUR1' AND ud_mhcode = '02'").Rows(0)(0))
        ' The default doctor is also recorded per hospital in DEFAULTUSER_CLINIC.
        Assert.Equal("D001", TestDb.Rows("SELECT do_code FROM defaultuser_clinic WHERE us_code = 'NUR1' AND mh_code = '01'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DoctorsGivenOnlyAsCodesAreMarked()
        TestDb.StartPage()
        TestDb.Empty("userdrlink", "users", "defaultuser_clinic", "doctor", "salutation", "hospital", "doctor_multi")
        TestDb.Exec("INSERT INTO hospital (hoc_name, hoc_centralhospital) VALUES ('GENERAL HOSPITAL', 'N')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('NUR1', 'MARY THOMAS')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_status) VALUES ('D001', 'ANIL KUMAR', 'Y'), ('D002', 'MEERA NAIR', 'Y')")

        ' No DTO list is passed, only the comma list and type "O". The codes alone are enough to
        ' mark both doctors.
        Assert.True(New SettingsBLL().SaveUsersDoctorMarking("NUR1", "D001,D002", "", "01", "O"))

        ' The listing is filtered by the same type "O" that was saved.
        Dim marked As DataTable = New SettingsBLL().GetMarkedDoctors("NUR1", "01", "O")
        Assert.Equal({"D001", "D002"}, marked.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DO_CODE"))).OrderBy(Function(s) s).ToArray())
    End Sub

    <Fact>
    Public Sub FirstSaveOfHospitalSettingsKeepsTheChosenSettings()
        TestDb.StartPage()
        TestDb.Empty("clinicalparam", "hospital")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name) VALUES ('01', 'GENERAL HOSPITAL')")
        ' ConsultReqToMRD and Docwisepatremarks are passed as the strings "False".
        Dim settings As New HospitalSettingsDto With {.EnableInvgstRequest = True, .DefaultUnitOfTemp = "F", .IdleTimoutMinutesCareDesk = 15, .PacsUserName = "PACSUSER",
                                                     .ConsultReqToMRD = "False", .Docwisepatremarks = "False"}

        Assert.True(New SettingsBLL().SaveHospitalSettings(settings))

        ' A single row for hospital 01 shows the first save inserted it. True is stored as "Y" and
        ' 15 is stored as the care desk idle minutes.
        Dim saved = TestDb.Rows("SELECT invgst_request, unit_temp, cpn_caredeskidle FROM clinicalparam WHERE mh_code = '01'").Rows
        Assert.Equal(1, saved.Count)
        Assert.Equal({"Y", "F", "15"}, {saved(0)(0).ToString(), saved(0)(1).ToString(), saved(0)(2).ToString()})
        ' The PACS user name is written to HOSPITAL, not CLINICALPARAM.
        Assert.Equal("PACSUSER", TestDb.Rows("SELECT pacs_usname FROM hospital WHERE ho_code = '01'").Rows(0)(0))
    End Sub

End Class
