' Checks that saving an analyser's procedure codes replaces what that analyser had, leaving other
' analysers' rows alone. The mapping is read back in test-name order with the code, send flag and
' sample code. A second test lists antibiotics for mapping, in name order with the analyser's code
' echoed back.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' TestMappingBLL.InsertEquipmentProcedureData replaces a lab analyser's procedure mapping
''' (EQUIPMENT_PROCEDUREMAPPING: the analyser's own code of each test); GetEquipmentProcedureMapping
''' reads it back by test name. Another analyser's mapping stays.
''' </summary>
Public Class TestMappingBLLTests

    ''' <summary>
    ''' Every mapping built here uses type T1, group G1 and sample code SER.
    ''' </summary>
    Private Function Mapping(ByVal eq As String, ByVal pd As String, ByVal code As String, ByVal send As String) As TestMappingDto
        Return New TestMappingDto With {.EqCode = eq, .EqTypeCode = "T1", .PgCode = "G1", .PdCode = pd, .EpcPdCode = code, .EpcSmCode = "SER", .EpcSend = send}
    End Function

    <Fact>
    Public Sub AnalyserMappingIsReplacedAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("equipment_proceduremapping", "prodescription", "prodescription_multi")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('P1', 'HAEMOGLOBIN', 'G1'), ('P2', 'BLOOD SUGAR', 'G1'), ('P3', 'UREA', 'G1')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('P1', '01'), ('P2', '01'), ('P3', '01')")
        ' Both analysers already map P3, E1 as UR and E2 as BUN.
        TestDb.Exec("INSERT INTO equipment_proceduremapping (eq_code, pd_code, epc_pdcode) VALUES ('E1', 'P3', 'UR'), ('E2', 'P3', 'BUN')")

        ' Sends P1 and P2 for E1 with no P3 entry; P2's send flag is Nothing.
        Call New TestMappingBLL().InsertEquipmentProcedureData("E1", New List(Of TestMappingDto) From {Mapping("E1", "P1", "HGB", "Y"), Mapping("E1", "P2", "GLU", Nothing)})
        Dim found As DataTable = New TestMappingBLL().GetEquipmentProcedureMapping("E1")

        ' Only two rows remain for E1, so its earlier P3 row was removed; BLOOD SUGAR sorts before
        ' HAEMOGLOBIN.
        Assert.Equal({"BLOOD SUGAR", "HAEMOGLOBIN"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PDC_DESC"))).ToArray())
        Assert.Equal({"GLU", "HGB"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("EPC_PDCODE"))).ToArray())
        ' The Nothing send flag comes back as N.
        Assert.Equal({"N", "Y"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("EPC_SEND"))).ToArray())
        Assert.Equal("SER", found.Rows(0)("EPC_SMCODE"))
        ' E2's mapping of P3 is unchanged by the save for E1.
        Assert.Equal("BUN", New TestMappingBLL().GetEquipmentProcedureMapping("E2").Rows.Cast(Of DataRow).Single()("EPC_PDCODE"))
    End Sub

    <Fact>
    Public Sub AntibioticsAreListedForMapping()
        TestDb.StartPage()
        TestDb.Empty("antibiotics")
        ' The antibiotics are inserted out of name order to show the sort.
        TestDb.Exec("INSERT INTO antibiotics (an_code, anc_desc) VALUES ('A2', 'VANCOMYCIN'), ('A1', 'AMIKACIN')")

        Dim found As DataTable = New TestMappingBLL().LoadAllOrganismsForItemMapping("E1")

        Assert.Equal({"AMIKACIN", "VANCOMYCIN"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ITEM_DESC"))).ToArray())
        Assert.Equal({"A1", "A2"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ITEM_CODE"))).ToArray())
        ' The analyser code passed in is returned on each row.
        Assert.Equal("E1", found.Rows(0)("EQ_CODE"))
    End Sub

End Class
