' Checks the visit summary and its department templates. Every summary field is a real column of
' OPVISITSUMMARY, so the tests add or drop columns with DDL and check information_schema. Each
' test drops what it adds before it starts, so a rerun begins from a known schema.
' PutSummaryFields and Fields prepare two columns and the values for them, while the template
' tests add, copy and delete fields and watch the columns appear and disappear.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' OpVisitSummaryBLL.SaveEditOpVisitSummary writes a visit's summary (OPVISITSUMMARY, one row per
''' patient, visit and doctor, a column per department template field); GetOpvisitSummary reads it
''' back. Saving again for the same visit edits that row. A department's template field
''' (SaveEditVisitSummTemp) adds its column to OPVISITSUMMARY; deleting the field drops it.
''' A field added by its template is saved and read back.
''' </summary>
Public Class OpVisitSummaryBLLTests

    ''' <summary>
    ''' Adds the two columns only when missing, so repeated runs still work, then seeds row 7 of
    ''' another visit so the next serial is 8.
    ''' </summary>
    Private Sub PutSummaryFields()
        TestDb.Exec("ALTER TABLE opvisitsummary ADD COLUMN IF NOT EXISTS chief_complaint varchar(4000), ADD COLUMN IF NOT EXISTS review_on date")
        TestDb.Empty("opvisitsummary")
        TestDb.Exec("INSERT INTO opvisitsummary (osn_slno, pt_no, vsc_slno, do_code) VALUES (7, 'P0009', 'V0009', 'D001')")
    End Sub

    ''' <summary>
    ''' Text mode 'T' carries its value in OpVstSummText and 'D' carries it in OpVstSummDate.
    ''' </summary>
    Private Function Fields(ByVal complaint As String) As List(Of OpVisitSummaryDTO)
        Return New List(Of OpVisitSummaryDTO) From {
            New OpVisitSummaryDTO With {.ColumnName = "CHIEF_COMPLAINT", .textmode = "T", .OpVstSummText = complaint},
            New OpVisitSummaryDTO With {.ColumnName = "REVIEW_ON", .textmode = "D", .OpVstSummDate = New Date(2024, 3, 12)}}
    End Function

    <Fact>
    Public Sub FieldDeletedFromOneDepartmentKeepsTheColumnOfTheDepartmentItWasCopiedTo()
        TestDb.StartPage()
        ' Clears a column left by an earlier run that stopped partway.
        TestDb.Exec("ALTER TABLE opvisitsummary DROP COLUMN IF EXISTS bp_reading")
        TestDb.Empty("opvisitsumtemplate")
        Dim bll As New OpVisitSummaryBLL()
        ' Counts bp_reading in information_schema: 1 while any department's field still names it.
        Dim hasColumn = Function() CLng(TestDb.Rows("SELECT count(*) FROM information_schema.columns WHERE table_name = 'opvisitsummary' AND column_name = 'bp_reading'").Rows(0)(0))
        Try
            Assert.True(bll.SaveEditVisitSummTemp(New OpVisitSummTempDto With {.DpCode = "GM", .Description = "BP", .ClmnName = "BP_READING", .DisplayDesc = "Blood pressure", .SortOrder = 1, .CntrlType = "NT", .TextType = "T"}))
            ' Copies GM's fields to CA, so both departments name BP_READING.
            Assert.True(bll.CopyDepTemplate("GM", "CA"))

            ' Deleting GM's field keeps the column, because CA's copy still uses it.
            Assert.True(bll.DeleteVisitSumTemp(CStr(bll.GetOpSumTemp("GM").Rows(0)("SLNO")), "GM"))
            Assert.Equal(1L, hasColumn())
            Assert.Equal("BP_READING", bll.GetOpSumTemp("CA").Rows(0)("OTC_DBCOLUMNNAME"))

            ' Deleting the last field that names the column drops it.
            Assert.True(bll.DeleteVisitSumTemp(CStr(bll.GetOpSumTemp("CA").Rows(0)("SLNO")), "CA"))
            Assert.Equal(0L, hasColumn())
        Finally
            ' Drops the column again in case an assertion failed before the delete.
            TestDb.Exec("ALTER TABLE opvisitsummary DROP COLUMN IF EXISTS bp_reading")
        End Try
    End Sub

    <Fact>
    Public Sub SummaryIsWrittenAndReadBackForTheVisit()
        TestDb.StartPage()
        PutSummaryFields()

        Dim saved = New OpVisitSummaryBLL().SaveEditOpVisitSummary(Fields("FEVER 3 DAYS"), "P0001", "V0001", "D001")
        Dim found As DataTable = New OpVisitSummaryBLL().GetOpvisitSummary("P0001", "V0001", "D001")

        Assert.True(saved)
        Assert.Equal(1, found.Rows.Count)
        ' Seeded serial 7 + 1 = 8.
        Assert.Equal(8D, CDec(found.Rows(0)("OSN_SLNO")))
        Assert.Equal("FEVER 3 DAYS", found.Rows(0)("CHIEF_COMPLAINT"))
        Assert.Equal(New Date(2024, 3, 12), found.Rows(0)("REVIEW_ON"))
        ' US_CODE is not passed in, yet the save writes "ADMN".
        Assert.Equal("ADMN", found.Rows(0)("US_CODE"))
    End Sub

    <Fact>
    Public Sub SavingAgainForTheVisitEditsItsRow()
        TestDb.StartPage()
        PutSummaryFields()
        Call New OpVisitSummaryBLL().SaveEditOpVisitSummary(Fields("FEVER 3 DAYS"), "P0001", "V0001", "D001")

        ' A second save for the same patient, visit and doctor edits the row: there is still one
        ' row, now holding the new text.
        Dim saved = New OpVisitSummaryBLL().SaveEditOpVisitSummary(Fields("FEVER AND COUGH"), "P0001", "V0001", "D001")

        Assert.True(saved)
        Dim rows = TestDb.Rows("SELECT osn_slno, chief_complaint FROM opvisitsummary WHERE vsc_slno = 'V0001'")
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal("FEVER AND COUGH", rows.Rows(0)("chief_complaint"))
    End Sub

    <Fact>
    Public Sub NewTemplateFieldAddsItsColumnAndDeletingDropsIt()
        TestDb.StartPage()
        ' Drops both columns first so their creation can be observed.
        TestDb.Exec("ALTER TABLE opvisitsummary DROP COLUMN IF EXISTS bp_reading, DROP COLUMN IF EXISTS next_review")
        TestDb.Empty("opvisitsumtemplate")
        Dim bll As New OpVisitSummaryBLL()
        Dim columns = Function() TestDb.Rows("SELECT column_name FROM information_schema.columns WHERE table_name = 'opvisitsummary' AND column_name IN ('bp_reading', 'next_review') ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray()

        Assert.True(bll.SaveEditVisitSummTemp(New OpVisitSummTempDto With {.DpCode = "GM", .Description = "BP", .ClmnName = "BP_READING", .DisplayDesc = "Blood pressure", .SortOrder = 1, .CntrlType = "NT", .TextType = "T"}))
        Assert.True(bll.SaveEditVisitSummTemp(New OpVisitSummTempDto With {.DpCode = "GM", .Description = "REVIEW", .ClmnName = "NEXT_REVIEW", .DisplayDesc = "Next review", .SortOrder = 2, .CntrlType = "DT", .TextType = "D"}))

        ' Both fields add their columns, named in lower case.
        Assert.Equal({"bp_reading", "next_review"}, columns())
        Dim fields As DataTable = bll.GetOpSumTemp("GM")
        ' The fields come back in sort order 1, 2.
        Assert.Equal({"BP_READING", "NEXT_REVIEW"}, fields.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("OTC_DBCOLUMNNAME"))).ToArray())
        ' Control type "NT" is described as "Normal Text".
        Assert.Equal("Normal Text", fields.Rows(0)("CNTRLDESC"))
        Assert.True(bll.DeleteVisitSumTemp(CStr(fields.Rows(0)("SLNO")), "GM"))
        Assert.Equal({"next_review"}, columns())
        ' Deletes the second field so that next_review does not carry over into later runs; its
        ' result is not checked.
        bll.DeleteVisitSumTemp(CStr(fields.Rows(1)("SLNO")), "GM")
    End Sub

    <Fact>
    Public Sub FieldAddedByItsTemplateIsSavedAndReadBack()
        TestDb.StartPage()
        ' Removes a column left by a run that stopped before its final drop.
        TestDb.Exec("ALTER TABLE opvisitsummary DROP COLUMN IF EXISTS pulse_rate")
        TestDb.Empty("opvisitsumtemplate", "opvisitsummary")
        Dim bll As New OpVisitSummaryBLL()
        Assert.True(bll.SaveEditVisitSummTemp(New OpVisitSummTempDto With {.DpCode = "GM", .Description = "PULSE", .ClmnName = "PULSE_RATE", .DisplayDesc = "Pulse", .SortOrder = 1, .CntrlType = "NT", .TextType = "T"}))

        ' The new column takes a value straight after the template adds it.
        Assert.True(bll.SaveEditOpVisitSummary(New List(Of OpVisitSummaryDTO) From {New OpVisitSummaryDTO With {.ColumnName = "PULSE_RATE", .textmode = "T", .OpVstSummText = "72"}}, "P0001", "V0001", "D001"))
        Dim found As DataTable = bll.GetOpvisitSummary("P0001", "V0001", "D001")

        Assert.Equal("72", found.Rows(0)("PULSE_RATE"))
        ' Removes the column; the drop at the start of the test covers runs that fail before
        ' reaching this line.
        TestDb.Exec("ALTER TABLE opvisitsummary DROP COLUMN pulse_rate")
    End Sub

End Class
