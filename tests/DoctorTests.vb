' Tests CADoctorBLL.GetDoctors with one seeded hospital, two departments and three doctors.
' PutDoctors puts the same masters in place each time and changes only the hospital's central
' flag. Tests then add DOCTOR_MULTI rows when they need them and compare the doctor codes
' returned.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CADoctorBLL.GetDoctors: the doctors of consulting departments, by name, with speciality and
''' salutation; in a central hospital only those listed for the session's hospital in DOCTOR_MULTI.
''' </summary>
Public Class DoctorTests

    ''' <summary>
    ''' Empties and reseeds every table that GetDoctors reads. The central hospital flag can be "Y",
    ''' "N" or Nothing.
    ''' </summary>
    Private Sub PutDoctors(ByVal central As String)
        TestDb.Empty("hospital", "department", "speciality", "salutation", "users", "doctor", "doctor_multi")
        TestDb.Exec("INSERT INTO hospital (hoc_name, hoc_centralhospital) VALUES ('GENERAL HOSPITAL', $1)", central)
        ' Department 01 has type 'C' and 02 has type 'N'. D003, whose speciality belongs to 02,
        ' must never be listed.
        TestDb.Exec("INSERT INTO department (dp_code, dpc_desc, dpc_dptype) VALUES ('01', 'MEDICINE', 'C'), ('02', 'PHARMACY', 'N')")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc, spc_alias, dp_code) VALUES ('01', 'GENERAL MEDICINE', 'GM', '01'), ('02', 'DISPENSING', 'DS', '02')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('PR', 'Prof.')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        ' D002 is inserted before D001, so the expected order ANIL, MEERA comes from sorting by
        ' name, not from insertion order.
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code, us_code, sa_code, doc_status) VALUES " &
                    "('D002', 'MEERA NAIR', '01', 'ADMN', 'PR', 'Y'), ('D001', 'ANIL KUMAR', '01', 'ADMN', NULL, 'Y'), ('D003', 'BINU JOSE', '02', 'ADMN', NULL, 'Y')")
    End Sub

    <Fact>
    Public Sub ListsConsultingDoctorsByName()
        TestDb.StartPage()
        PutDoctors("N")

        Dim doctors As DataTable = New CADoctorBLL().GetDoctors()

        Assert.Equal({"D001", "D002"}, doctors.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DoCode"))).ToArray())
        ' A doctor with no salutation reads "Dr".
        Assert.Equal("Dr", doctors.Rows(0)("SalutAlias"))
        Assert.Equal("Prof.", doctors.Rows(1)("SalutAlias"))
        Assert.Equal("GENERAL MEDICINE", doctors.Rows(1)("DocSpeciality"))
        ' A status of 'Y' reads "Yes".
        Assert.Equal("Yes", doctors.Rows(1)("Active"))
    End Sub

    <Fact>
    Public Sub CentralHospitalLeavesOutDoctorsNotListedForIt()
        ' The page starts for hospital 02, the hospital DOCTOR_MULTI is checked against here.
        TestDb.StartPage("02")
        PutDoctors("Y")
        ' D001's row for 02 has status 'N', so D001 is left out even though its 01 row is active.
        ' D002's row for 02 has a NULL status and it is kept.
        TestDb.Exec("INSERT INTO doctor_multi (do_code, mh_code, doc_status) VALUES ('D001', '01', 'Y'), ('D002', '02', NULL), ('D001', '02', 'N')")

        Dim doctors As DataTable = New CADoctorBLL().GetDoctors()

        Assert.Equal({"D002"}, doctors.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DoCode"))).ToArray())
    End Sub

    <Fact>
    Public Sub ListsTheDoctorsWhenTheCentralHospitalFlagIsNotSet()
        TestDb.StartPage()
        ' A NULL central flag lists the doctors as a non-central hospital does.
        PutDoctors(Nothing)

        Dim doctors As DataTable = New CADoctorBLL().GetDoctors()

        Assert.Equal({"D001", "D002"}, doctors.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DoCode"))).ToArray())
    End Sub

End Class
