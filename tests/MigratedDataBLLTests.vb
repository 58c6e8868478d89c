Imports System.Data
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MigratedDataBLL.GetTreatmentSummary: a visit's consultation notes migrated from the old system
''' (OPPATIENTCONSULTOUTSIDE) for the patient, visit and doctor, with the doctor's name behind his
''' salutation ('Dr' when he has none) and the user who wrote them.
''' </summary>
Public Class MigratedDataBLLTests

    <Fact>
    Public Sub MigratedConsultationIsShown()
        TestDb.StartPage()
        TestDb.Empty("oppatientconsultoutside", "users", "doctor", "salutation")
        TestDb.Exec("INSERT INTO users (us_code, usc_name, usc_realname) VALUES ('U1', 'NURSE', NULL)")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sa_code) VALUES ('D001', 'MEERA NAIR', NULL)")
        TestDb.Exec("INSERT INTO oppatientconsultoutside (opn_key, pt_no, vsc_slno, do_code, us_code, opc_chiefcomp, opc_diagnosis) VALUES " &
                    "(1, 'P0001', 'V1', 'D001', 'U1', 'FEVER 3 DAYS', 'VIRAL FEVER'), (2, 'P0001', 'V2', 'D001', 'U1', 'COUGH', 'URTI'), (3, 'P0001', 'V1', 'D002', NULL, 'RASH', 'ALLERGY')")

        Dim summary As DataTable = New MigratedDataBLL().GetTreatmentSummary("P0001", "V1", "D001")

        Assert.Equal(1, summary.Rows.Count)
        Assert.Equal("FEVER 3 DAYS", summary.Rows(0)("OPC_CHIEFCOMP"))
        Assert.Equal("VIRAL FEVER", summary.Rows(0)("OPC_DIAGNOSIS"))
        Assert.Equal("Dr.Meera Nair", summary.Rows(0)("DOCNAME"))
        Assert.Equal("NURSE", summary.Rows(0)("USERNAME"))
    End Sub

End Class
