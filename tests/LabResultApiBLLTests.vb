Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' LabResultApiBLL.GetProcedureList: an analyzer asks for its work list, the samples of the
''' facility collected since a time (or the one sample named) whose tests are mapped to its
''' equipment, with the patient and referring doctor; ValidateUser counts the API user by name
''' (any case) and token.
''' </summary>
Public Class LabResultApiBLLTests

    <Fact>
    Public Sub AnalyzerGetsTheMappedSamplesOfItsFacility()
        TestDb.StartPage()
        TestDb.Empty("samplecollection", "equipment_proceduremapping", "equipments", "billmast", "patient", "doctor", "apiusers")
        Dim since As New Date(2026, 3, 4, 8, 0, 0)
        TestDb.Exec("INSERT INTO equipments (eq_slno, eq_code) VALUES ('AN-1', 'EQ1'), ('AN-2', 'EQ2')")
        TestDb.Exec("INSERT INTO equipment_proceduremapping (eq_code, pd_code, epc_pdcode, epc_smcode) VALUES ('EQ1', 'HB', 'HGB', 'BLD'), ('EQ2', 'GLU', 'GLU', 'SER')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('DR1', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptd_dob) VALUES ('P1', $1)", New Date(1990, 5, 17))
        TestDb.Exec("INSERT INTO billmast (bmc_slno, pt_no, ptc_name, ptc_sex, ptn_yearage, do_code) VALUES ('B1', 'P1', 'JOHN MATHEW', 'M', 35, 'DR1')")
        TestDb.Exec("INSERT INTO samplecollection (smc_slno, bmc_slno, bmc_cnt, smc_tscpdcode, smc_date, smc_mhcode) VALUES " &
                    "('S1', 'B1', '1', 'HB', $1, '01'), ('S2', 'B1', '2', 'GLU', $1, '01'), ('S3', 'B1', '3', 'HB', $2, '01'), ('S4', 'B1', '4', 'HB', $1, '02')",
                    since.AddHours(1), since.AddHours(-1))
        TestDb.Exec("INSERT INTO apiusers (auc_username, auc_authid) VALUES ('Analyzer', 'TK-9')")

        Dim list As DataTable = New LabResultApiBLL().GetProcedureList("AN-1", "", "01", since)
        Dim one As DataTable = New LabResultApiBLL().GetProcedureList("AN-1", "S3", "01", since)

        Dim sample = list.Rows.Cast(Of DataRow).Single()
        Assert.Equal("S1", sample("SMC_SLNO"))
        Assert.Equal("HGB", sample("EPC_PDCODE"))
        Assert.Equal("JOHN MATHEW", sample("PTC_NAME"))
        Assert.Equal("17-05-1990", sample("DOB"))
        Assert.Equal("MEERA NAIR", sample("DOC_NAME"))
        Assert.Equal({"S3"}, one.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SMC_SLNO"))).ToArray())
        Assert.Equal(1L, CLng(New LabResultApiBLL().ValidateUser(" analyzer", "TK-9")))
        Assert.Equal(0L, CLng(New LabResultApiBLL().ValidateUser("analyzer", "TK-8")))
    End Sub

End Class
