' Runs special care instructions through their whole life: two are ordered, the first is marked by
' a nurse, the second is cancelled, and the rest are listed. The marking and the cancel find their
' instruction by the SccSlNo that the insert wrote back onto the ordered DTOs. The calls must
' therefore run in this order.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' SpecialCareInstructionsBLL.InsertSpecialCareRequest records the special care instructions a
''' doctor orders for an admitted patient (SPECIALCAREDETL under the year's next serial);
''' UpdateSpecialCareMarking records the nurse's marking and UpdateSpecialCareRequest cancels one;
''' GetSpecialCareRequest lists the admission's instructions that are not cancelled.
''' </summary>
Public Class SpecialCareInstructionsBLLTests

    ''' <summary>
    ''' All instructions share admission IP100, doctor D001, user ADMN and hospital 01; only the
    ''' code and remark vary.
    ''' </summary>
    Private Function Instruction(ByVal code As String, ByVal remark As String) As SpecialCareInstructionsDto
        Return New SpecialCareInstructionsDto With {.ScnCode = code, .IpNo = "IP100", .SccRemark = remark, .DoCode = "D001", .UserCode = "ADMN", .MultiHospitalCode = "01"}
    End Function

    <Fact>
    Public Sub InstructionsAreOrderedMarkedCancelledAndListed()
        TestDb.StartPage()
        TestDb.Empty("specialcaredetl", "specialcareinstruction", "doctor")
        TestDb.Exec("INSERT INTO specialcareinstruction (scn_code, scc_desc, scc_status) VALUES ('1', 'STRICT INTAKE OUTPUT CHART', 'Y'), ('2', 'FALL PRECAUTIONS', 'Y')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' Serials are the four-digit year followed by a six-digit counter, taken one per
        ' instruction in list order.
        Dim year = Date.Now.Year.ToString()
        Dim ordered As New List(Of SpecialCareInstructionsDto) From {Instruction("1", "HOURLY"), Instruction("2", "BED RAILS UP")}

        Dim saved = New SpecialCareInstructionsBLL().InsertSpecialCareRequest(ordered)
        Dim marked = New SpecialCareInstructionsBLL().UpdateSpecialCareMarking(New List(Of SpecialCareInstructionsDto) From {
            New SpecialCareInstructionsDto With {.SccSlNo = ordered(0).SccSlNo, .nmark = "Y", .nurremark = "CHART STARTED", .Markuscode = "NUR1"}})
        ' IsSaved together with Cancel cancels the second instruction. It is stored with
        ' scc_cancel "C" (checked last) and drops out of the listing.
        Dim cancelled = New SpecialCareInstructionsBLL().UpdateSpecialCareRequest(New List(Of SpecialCareInstructionsDto) From {
            New SpecialCareInstructionsDto With {.SccSlNo = ordered(1).SccSlNo, .IsSaved = True, .Cancel = True}})
        ' The listing takes the admission and today's date.
        Dim listed As DataTable = New SpecialCareInstructionsBLL().GetSpecialCareRequest(New SpecialCareInstructionsDto With {.IpNo = "IP100", .ScdDate = Date.Now})

        Assert.True(saved)
        Assert.True(marked)
        Assert.True(cancelled)
        Assert.Equal({year & "000001", year & "000002"}, ordered.Select(Function(i) i.SccSlNo).ToArray())
        ' Only the uncancelled first instruction remains, with its doctor's name and the nurse's
        ' marking joined in.
        Assert.Equal(1, listed.Rows.Count)
        Assert.Equal("STRICT INTAKE OUTPUT CHART", listed.Rows(0)("SccDesc"))
        Assert.Equal("HOURLY", listed.Rows(0)("SccRemark"))
        Assert.Equal("ANIL KUMAR", listed.Rows(0)("DocName"))
        Assert.Equal("Y", listed.Rows(0)("NMARK"))
        Assert.Equal("CHART STARTED", listed.Rows(0)("NURREMARK"))
        Assert.Equal("C", TestDb.Rows("SELECT scc_cancel FROM specialcaredetl WHERE scn_code = '2'").Rows(0)(0))
    End Sub

End Class
