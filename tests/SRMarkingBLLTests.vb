' Checks that SaveSRMarkingData marks exactly the store-issue lines it is given, matched on item,
' document and serial together, and marks the issue header only when called with "Y".
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' SRMarkingBLL.SaveSRMarkingData marks the received lines of a store issue (SISMEDDETL.SIC_MARK)
''' and, when the whole issue has come ("Y"), the issue itself (SISMEDMAST); other lines stay
''' unmarked.
''' </summary>
Public Class SRMarkingBLLTests

    Private Sub PutIssue()
        TestDb.StartPage()
        TestDb.Empty("sismeddetl", "sismedmast")
        TestDb.Exec("INSERT INTO sismedmast (sic_slno, si_no) VALUES ('SI100', '100')")
        TestDb.Exec("INSERT INTO sismeddetl (sic_slno, it_code, itc_doctype, itc_docno, itc_slno, sin_qty) VALUES " &
                    "('SI100', 'IT10', 'P', 'GRN5', '1', 20), ('SI100', 'IT10', 'P', 'GRN6', '2', 5), ('SI100', 'IT20', 'P', 'GRN5', '3', 10)")
    End Sub

    Private Function Line(ByVal itCode As String, ByVal docNo As String, ByVal slno As String) As SRMarkingDto
        Return New SRMarkingDto With {.SicSlno = "SI100", .IT_Code = itCode, .ITC_Doc_Type = "P", .ITC_Doc_No = docNo, .ITC_SlNo = slno}
    End Function

    Private Function Marks() As String()
        ' Unmarked lines read as '-', ordered by line serial.
        Return TestDb.Rows("SELECT coalesce(sic_mark, '-') FROM sismeddetl ORDER BY itc_slno").Rows.Cast(Of System.Data.DataRow).Select(Function(r) CStr(r(0))).ToArray()
    End Function

    <Fact>
    Public Sub ReceivedLinesAreMarkedAndTheIssueOnlyWhenComplete()
        PutIssue()

        Assert.True(New SRMarkingBLL().SaveSRMarkingData(New List(Of SRMarkingDto) From {Line("IT10", "GRN5", "1")}))
        Assert.Equal({"Y", "-", "-"}, Marks())
        Assert.True(IsDBNull(TestDb.Rows("SELECT sic_mark FROM sismedmast").Rows(0)(0)))

        ' The remaining two lines sent with "Y" complete the issue, so the header is marked too.
        Assert.True(New SRMarkingBLL().SaveSRMarkingData(New List(Of SRMarkingDto) From {Line("IT10", "GRN6", "2"), Line("IT20", "GRN5", "3")}, "Y"))
        Assert.Equal({"Y", "Y", "Y"}, Marks())
        Assert.Equal("Y", TestDb.Rows("SELECT sic_mark FROM sismedmast").Rows(0)(0))
    End Sub

End Class
