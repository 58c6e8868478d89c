' Seeds two existing heads and three categories, asks IPHeadBLL for a new code, saves a head with
' two of the categories, and reads it back by that code. The same IPHeadBLL instance serves all
' three calls.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IPHeadBLL: a discharge bill head takes the next code of its prefix (gethdcode), is saved with
''' the procedure categories it groups (DISBILLHEADMAST, DISBILLHEADDETL) and read back with the
''' categories' names (getdetl).
''' </summary>
Public Class IPHeadBLLTests

    <Fact>
    Public Sub BillHeadIsSavedWithItsCategoriesAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("disbillheadmast", "disbillheaddetl", "procategory")
        ' H007 is the highest code beginning with H. X012 has a higher number but a different
        ' prefix, so the next code is expected to be H008, not H013.
        TestDb.Exec("INSERT INTO disbillheadmast (hd_code, hd_name, hd_order, hd_status) VALUES ('H007', 'ROOM RENT', 1, 'Y'), ('X012', 'OTHERS', 9, 'Y')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc, pcc_status) VALUES ('PC1', 'LABORATORY', 'Y'), ('PC2', 'RADIOLOGY', 'Y'), ('PC3', 'PHARMACY', 'Y')")
        Dim heads As New IPHeadBLL

        Dim code = heads.gethdcode("HEAD")
        ' HD_ORDER is given as the string "2" but reads back as the decimal 2.
        Dim head As New ProcategoryheadDto With {.HD_CODE = code, .HD_NAME = "INVESTIGATIONS", .HD_ORDER = "2", .HD_STATUS = "Y"}
        Dim categories As New List(Of ProcategoryheadDto) From {New ProcategoryheadDto With {.HD_CODE = code, .PC_CODE = "PC1"},
                                                                New ProcategoryheadDto With {.HD_CODE = code, .PC_CODE = "PC2"}}
        Assert.True(heads.saveprocategoryhead(head, categories))
        Dim found As DataTable = heads.getdetl(code)

        Assert.Equal("H008", code)
        ' Row order is not fixed, so the names are sorted before comparing. PC3 was not linked, so
        ' only two names return.
        Assert.Equal({"LABORATORY", "RADIOLOGY"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PCC_DESC"))).OrderBy(Function(s) s).ToArray())
        Assert.Equal("INVESTIGATIONS", found.Rows(0)("HD_NAME"))
        Assert.Equal(2D, found.Rows(0)("HD_ORDER"))
    End Sub

End Class
