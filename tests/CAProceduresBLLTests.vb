' Seeds five procedures for hospital 01, only three of them both active and in its OP outlet OU1.
' It then reads the billable list three ways: plain, under scheme S1 and with a search text.
' PutProcedures clears the related tables first, so each run sees exactly these rows.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CAProceduresBLL.CA_GetProcedure: the procedures the care desk can bill, the hospital's active
''' procedures of its OP outlet matching the search, by name; under a scheme they carry the
''' scheme's name for the procedure and whether the scheme covers it.
''' </summary>
Public Class CAProceduresBLLTests

    Private Sub PutProcedures()
        TestDb.Empty("opparam", "opparam_multi", "prodescription", "prodescription_multi", "procategory", "progroup", "schemedetl", "schemeop")
        TestDb.Exec("INSERT INTO opparam_multi (mh_code, opc_oucode) VALUES ('01', 'OU1')")
        TestDb.Exec("INSERT INTO procategory (pc_code, bl_code) VALUES ('C1', 'PB')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('G1', 'C1')")
        ' PD3 is inactive and PD4 belongs to outlet OU2, so neither may appear in any of the lists
        ' below.
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code, pdc_status, ou_code) VALUES " &
                    "('PD1', 'ECG', 'G1', 'Y', 'OU1'), ('PD2', 'XRAY CHEST', 'G1', 'Y', 'OU1'), ('PD3', 'ECHO', 'G1', 'N', 'OU1'), ('PD4', 'EEG', 'G1', 'Y', 'OU2'), ('PD5', 'DRESSING', 'G1', 'Y', 'OU1')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code, pdn_rate) VALUES ('PD1', '01', 250), ('PD2', '01', 400), ('PD3', '01', 1500), ('PD4', '01', 900), ('PD5', '01', 100)")
        ' Scheme S1 renames PD2 and, through the schemeop row for hospital 01, marks it covered
        ' with approval required.
        TestDb.Exec("INSERT INTO schemedetl (sc_code, pd_code, scheme_desc) VALUES ('S1', 'PD2', 'ARK CHEST RADIOGRAPH')")
        TestDb.Exec("INSERT INTO schemeop (sc_code, pd_code, scc_mhcode, sc_status, sc_approvalreq) VALUES ('S1', 'PD2', '01', 'Y', 'Y')")
    End Sub

    <Fact>
    Public Sub ListsTheOutletsActiveProceduresWithTheSchemesNames()
        TestDb.StartPage()
        PutProcedures()

        Dim plain As DataTable = New CAProceduresBLL().CA_GetProcedure("01", "")
        Dim underScheme As DataTable = New CAProceduresBLL().CA_GetProcedure("01", "S1")
        Dim searched As DataTable = New CAProceduresBLL().CA_GetProcedure("01", "", "RAY")

        Assert.Equal({"DRESSING", "ECG", "XRAY CHEST"}, plain.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PDC_DESC"))).ToArray())
        Assert.True(plain.Rows.Cast(Of DataRow).All(Function(r) CStr(r("insured")) = "N"))
        ' Row 1 is ECG in name order; its bill code comes from category C1 through group G1, and
        ' its rate from the hospital 01 row.
        Assert.Equal("PB", plain.Rows(1)("BL_CODE"))
        Assert.Equal(250D, CDec(plain.Rows(1)("PDN_RATE")))
        ' The scheme's name replaces XRAY CHEST, so PD2 now sorts first.
        Assert.Equal({"ARK CHEST RADIOGRAPH", "DRESSING", "ECG"}, underScheme.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PDC_DESC"))).ToArray())
        Assert.Equal("Y", underScheme.Rows(0)("insured"))
        Assert.Equal("Y", underScheme.Rows(0)("SC_APPROVALREQ"))
        ' The search text matches inside a name: RAY finds only XRAY CHEST.
        Assert.Equal({"PD2"}, searched.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PD_CODE"))).ToArray())
    End Sub

End Class
