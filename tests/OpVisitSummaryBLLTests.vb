Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' OpVisitSummaryBLL.SaveEditOpVisitSummary writes a visit's summary (OPVISITSUMMARY, one row per
''' patient, visit and doctor, a column per department template field); GetOpvisitSummary reads it
''' back. Saving again for the same visit edits that row.
''' </summary>
Public Class OpVisitSummaryBLLTests

    Private Sub PutSummaryFields()
        TestDb.Exec("ALTER TABLE opvisitsummary ADD COLUMN IF NOT EXISTS chief_complaint varchar(4000), ADD COLUMN IF NOT EXISTS review_on date")
        TestDb.Empty("opvisitsummary")
        TestDb.Exec("INSERT INTO opvisitsummary (osn_slno, pt_no, vsc_slno, do_code) VALUES (7, 'P0009', 'V0009', 'D001')")
    End Sub

    Private Function Fields(ByVal complaint As String) As List(Of OpVisitSummaryDTO)
        Return New List(Of OpVisitSummaryDTO) From {
            New OpVisitSummaryDTO With {.ColumnName = "CHIEF_COMPLAINT", .textmode = "T", .OpVstSummText = complaint},
            New OpVisitSummaryDTO With {.ColumnName = "REVIEW_ON", .textmode = "D", .OpVstSummDate = New Date(2024, 3, 12)}}
    End Function

    <Fact>
    Public Sub SummaryIsWrittenAndReadBackForTheVisit()
        TestDb.StartPage()
        PutSummaryFields()

        Dim saved = New OpVisitSummaryBLL().SaveEditOpVisitSummary(Fields("FEVER 3 DAYS"), "P0001", "V0001", "D001")
        Dim found As DataTable = New OpVisitSummaryBLL().GetOpvisitSummary("P0001", "V0001", "D001")

        Assert.True(saved)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal(8D, CDec(found.Rows(0)("OSN_SLNO")))
        Assert.Equal("FEVER 3 DAYS", found.Rows(0)("CHIEF_COMPLAINT"))
        Assert.Equal(New Date(2024, 3, 12), found.Rows(0)("REVIEW_ON"))
        Assert.Equal("ADMN", found.Rows(0)("US_CODE"))
    End Sub

    <Fact>
    Public Sub SavingAgainForTheVisitEditsItsRow()
        TestDb.StartPage()
        PutSummaryFields()
        Call New OpVisitSummaryBLL().SaveEditOpVisitSummary(Fields("FEVER 3 DAYS"), "P0001", "V0001", "D001")

        Dim saved = New OpVisitSummaryBLL().SaveEditOpVisitSummary(Fields("FEVER AND COUGH"), "P0001", "V0001", "D001")

        Assert.True(saved)
        Dim rows = TestDb.Rows("SELECT osn_slno, chief_complaint FROM opvisitsummary WHERE vsc_slno = 'V0001'")
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal("FEVER AND COUGH", rows.Rows(0)("chief_complaint"))
    End Sub

End Class
