' Seeds an existing exam C007, two organs (L002 LIVER, K001 KIDNEY), a radiology type and two
' procedures, then saves one exam with two organ lines through RadiologyResultBLL. The exam is
' then read back by type and description. Codes are assigned per first letter: the exam "CHEST…"
' follows C007, a new organ reuses an existing organ's code or follows the highest code of its own
' letter, and procedures are matched by their description.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' RadiologyResultBLL.InsertRadiologyOrders sets up a radiology exam (PROEXAMMAST under the next
''' code of its first letter, its image position) with the organs it views and the procedure billed
''' for each (PROORGANSMAST, PROEXAMORGANPROCDETL); GetRadiologyDetailsById lists them back.
''' </summary>
Public Class RadiologyResultBLLTests

    <Fact>
    Public Sub ExamIsSetUpWithItsOrgansAndProceduresAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("proexammast", "proexammastimgpos", "proorgansmast", "proexamorganprocdetl", "proradiologytype", "prodescription")
        TestDb.Exec("INSERT INTO proexammast (pe_code, pec_desc) VALUES ('C007', 'CT HEAD')")
        TestDb.Exec("INSERT INTO proorgansmast (po_code, poc_desc, poc_status) VALUES ('L002', 'LIVER', 'Y'), ('K001', 'KIDNEY', 'Y')")
        TestDb.Exec("INSERT INTO proradiologytype (prc_code, prc_desc) VALUES ('XR', 'X-RAY')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('X01', 'X-RAY CHEST PA'), ('X02', 'X-RAY KUB')")
        Dim exam As New RadiologyOrderingDto With {.Description = "CHEST AND ABDOMEN", .Shortname = "CHAB", .Status = "Y", .RadType = "XR", .RadTypeDesc = "X-RAY",
                                                   .User = "ADMN", .Coords = "10,20", .FileName = "chest.png", .ClearPos = "N"}
        Dim organs As New List(Of RadiologyItem) From {
            New RadiologyItem With {.OrganCode = "LUNGS", .PositionCode = "B", .ProcedureDesc = "X-RAY CHEST PA", .TotalViews = 2, .DuplicateAllow = "N"},
            New RadiologyItem With {.OrganCode = "KIDNEY", .PositionCode = "O", .ProcedureDesc = "X-RAY KUB", .TotalViews = 1, .DuplicateAllow = "Y"}}

        Dim saved = New RadiologyResultBLL().InsertRadiologyOrders(exam, organs)
        ' The description is passed in lower case yet finds the upper-case exam, so the lookup
        ' ignores case.
        Dim details As DataTable = New RadiologyResultBLL().GetRadiologyDetailsById("XR", "", "chest and abdomen")

        Assert.True(saved)
        ' The description starts with 'C' and C007 is the highest C code, so the exam becomes
        ' C008.
        Assert.Equal("C008", exam.PECode)
        Assert.Equal(2, details.Rows.Count)
        ' KIDNEY already exists as K001 and is reused. LUNGS is new, and L002 is the highest L
        ' code, so it becomes L003. Rows come back in code order, so row 0 is KIDNEY and row 1 is
        ' LUNGS.
        Assert.Equal({"K001", "L003"}, details.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PO_CODE"))).ToArray())
        Assert.Equal("LUNGS", details.Rows(1)("Organ"))
        Assert.Equal("X-RAY CHEST PA", details.Rows(1)("ProDescript"))
        Assert.Equal("B", details.Rows(1)("Position"))
        Assert.Equal(2D, CDec(details.Rows(1)("PON_TotalViews")))
        ' Allow-duplicate, "Y" here, follows the KIDNEY line's DuplicateAllow flag. The alias is
        ' the exam's short name.
        Assert.Equal("Y", details.Rows(0)("PEC_Allowduplicate"))
        Assert.Equal("CHAB", details.Rows(0)("PEC_ALIAS"))
        ' The exam's image file name is stored on the radiology type row, not on the exam.
        Assert.Equal("chest.png", TestDb.Rows("SELECT prc_imagename FROM proradiologytype WHERE prc_code = 'XR'").Rows(0)(0))
    End Sub

End Class
