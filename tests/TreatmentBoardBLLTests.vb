Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' TreatmentBoardBLL.GetVisits: a patient's latest out-patient visits and admissions for the
''' treatment board, newest first, with the doctor, speciality and consultation key; cancelled
''' visits and doctors hidden in DOCTORHIDESETTINGS are left out, and only the asked number of rows
''' comes back.
''' </summary>
Public Class TreatmentBoardBLLTests

    <Fact>
    Public Sub LatestVisitsAndAdmissionsAreListedNewestFirst()
        TestDb.StartPage()
        TestDb.Empty("visitdetl", "visitmast", "ipadmiss", "doctor", "speciality", "oppatientconsult", "ippatientconsult", "doctorhidesettings")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'ANIL KUMAR', 'S1'), ('D002', 'MEERA NAIR', 'S2'), ('D003', 'BINU JOSE', 'S1')")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc) VALUES ('S1', 'GENERAL MEDICINE'), ('S2', 'SURGERY')")
        TestDb.Exec("INSERT INTO doctorhidesettings (do_code) VALUES ('D003')")
        For Each v In {New With {.No = "V1", .Doc = "D001", .Day = 1, .Cancel = "N"}, New With {.No = "V2", .Doc = "D001", .Day = 3, .Cancel = "Y"},
                       New With {.No = "V3", .Doc = "D003", .Day = 4, .Cancel = "N"}, New With {.No = "V4", .Doc = "D002", .Day = 5, .Cancel = "N"},
                       New With {.No = "V5", .Doc = "D001", .Day = 7, .Cancel = "N"}}
            TestDb.Exec("INSERT INTO visitmast (vsc_slno, pt_no, vsd_date) VALUES ($1, 'P1', $2)", v.No, New Date(2024, 3, v.Day, 10, 0, 0))
            TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, vsd_date, vsc_cancel) VALUES ($1, 'P1', $2, $3, $4)", v.No, v.Doc, New Date(2024, 3, v.Day, 10, 0, 0), v.Cancel)
        Next
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, pt_no, do_code) VALUES (11, 'V5', 'P1', 'D001')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, ipd_date) VALUES ('IP1', 'P1', 'D002', $1)", New Date(2024, 3, 6, 18, 0, 0))
        TestDb.Exec("INSERT INTO ippatientconsult (opn_key, vsc_slno, pt_no, do_code) VALUES (21, 'IP1', 'P1', 'D002'), (22, 'IP1', 'P1', 'D002')")

        Dim found As DataTable = New TreatmentBoardBLL().GetVisits("P1", rowCount:=3)

        Assert.Equal({"V5", "IP1", "V4"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("visitno"))).ToArray())
        Assert.Equal({"OP", "IP", "OP"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("OPIP"))).ToArray())
        Assert.Equal({"11", "22", ""}, found.Rows.Cast(Of DataRow).Select(Function(r) r("opnkey").ToString()).ToArray())
        Assert.Equal("ANIL KUMAR", found.Rows(0)("DocName"))
        Assert.Equal("SURGERY", found.Rows(1)("speciality"))
    End Sub

End Class
