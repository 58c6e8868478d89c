' One test seeds a visit with consultation key 5 and a patient with marital status S, creates the
' CAH history from a GynecologyDto, changes two fields and updates it under key 5, then reads it
' back. The same DTO instance is used for the update, so every field not changed is written again
' with its first value.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' GynecologyBLL: the gynecology page of an outpatient consultation. Create writes the obstetric
''' and menstrual history (page CAH) to GYNICCONSULT under the visit's consultation, puts the
''' complaint on the consultation and the marital status on the patient; Update rewrites it;
''' GetGynacData reads it back with the consultation.
''' </summary>
Public Class GynecologyBLLTests

    <Fact>
    Public Sub GynecologyHistoryIsSavedUpdatedAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("gynicconsult", "oppatientconsult", "visitmast", "visitdetl", "doctor", "users", "salutation", "patient")
        Dim day As New Date(2024, 3, 5, 10, 30, 0)
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, pt_no, vsd_date) VALUES ('V0001', 'P0001', $1)", day)
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, vsd_date, mh_code, vsc_status) VALUES ('V0001', 'P0001', 'D001', $1, '01', 'C')", day)
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, pt_no, do_code, vsd_date, opc_mhcode, us_code) VALUES (5, 'V0001', 'P0001', 'D001', $1, '01', 'ADMN')", day)
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'LEELA MENON')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ms_code) VALUES ('P0001', 'ANNA JOSEPH', 'S')")
        Dim consult As New OpConsultDto With {.VisitSlNo = "V0001", .PatientNo = "P0001", .DoctorCode = "D001"}
        Dim history As New GynecologyDto With {.VisitSlno = "V0001", .PtNo = "P0001", .DoCode = "D001", .VSD_DATE = day, .G_VALUE = "2", .A_VALUE = "0", .P_VALUE = "1",
            .ALIVE = "1", .MS_CODE = "M", .MENSUS = "REGULAR", .LMP = New Date(2024, 2, 20), .CONTACEPTION = "NIL", .FINDINGS = "UTERUS BULKY",
            .OPC_COMPLAINT = "LOWER ABDOMINAL PAIN", .SPECIAL_COMMENTS = "USG PELVIS"}

        Dim created = New GynecologyBLL().Create(history, consult, "CAH")
        history.G_VALUE = "3"
        ' Setting LMP to Date.MinValue is expected to clear it: the read-back below gives DBNull.
        history.LMP = Date.MinValue
        ' Update gets a consultation DTO with only OpnKey 5 set, unlike Create, which got visit,
        ' patient and doctor.
        Dim updated = New GynecologyBLL().Update(history, New OpConsultDto With {.OpnKey = 5}, "CAH")
        Dim read As DataTable = New GynecologyBLL().GetGynacData("P0001", "V0001", "5", "D001")

        Assert.True(created)
        Assert.True(updated)
        ' One row after a create and an update shows that Update rewrites the row instead of
        ' adding another.
        Assert.Equal(1, read.Rows.Count)
        Dim row = read.Rows(0)
        Assert.Equal("3", row("G_VALUE"))
        Assert.Equal(DBNull.Value, row("LMP"))
        Assert.Equal("UTERUS BULKY", row("GYC_FINDINGS"))
        Assert.Equal("LOWER ABDOMINAL PAIN", row("OPC_COMPLAINT"))
        ' The visit's 10:30 time is dropped; only the date is expected back.
        Assert.Equal(day.Date, row("VSD_DATE"))
        ' ADMN matches the seeded consultation's us_code; none of the DTOs carries a user.
        Assert.Equal("ADMN", TestDb.Rows("SELECT us_code FROM gynicconsult").Rows(0)(0))
        ' Marital status moves from the seeded S to the DTO's M.
        Assert.Equal("M", TestDb.Rows("SELECT ms_code FROM patient WHERE pt_no = 'P0001'").Rows(0)(0))
    End Sub

End Class
