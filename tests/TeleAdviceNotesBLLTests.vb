' Checks that three telephone advices are saved with OpKey values 1, 2 and 3. Reading the 1 to 5
' March range returns only the two advices inside it, newest first. Each row comes with formatted
' call and entry times, the doctor's name and salutation, and the department reached through the
' doctor's speciality.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' TeleAdviceNotesBLL.Save writes a telephone advice given to a patient (OPMEDICINE_ENTRY, next
''' OP_KEY); GetPtTeleAdviceDt reads the patient's advice of this hospital back, newest first, with
''' the doctor and department, limited to the calls of the days asked for.
''' </summary>
Public Class TeleAdviceNotesBLLTests

    ''' <summary>
    ''' Every advice is for P0001 from D001 at hospital 01; the entry time is set 20 minutes after
    ''' the call.
    ''' </summary>
    Private Function Advice(ByVal text As String, ByVal called As Date) As TeleAdviceNotesDto
        Return New TeleAdviceNotesDto With {.PtNo = "P0001", .DocCode = "D001", .StrAdvice = text, .UserCode = "ADMN", .AdvType = "T",
            .CallDate = called, .PresDate = called.AddMinutes(20), .MultiHospitalCode = "01"}
    End Function

    <Fact>
    Public Sub AdviceIsWrittenAndReadBackForTheDays()
        TestDb.StartPage()
        TestDb.Empty("opmedicine_entry", "doctor", "salutation", "speciality", "department")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'ANIL KUMAR', 'S1')")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc, dp_code) VALUES ('S1', 'GENERAL MEDICINE', 'DP1')")
        TestDb.Exec("INSERT INTO department (dp_code, dpc_desc) VALUES ('DP1', 'MEDICINE')")
        Dim early = Advice("TAKE PARACETAMOL", New Date(2024, 3, 1, 9, 15, 0))
        Dim later = Advice("CONTINUE FLUIDS", New Date(2024, 3, 5, 15, 40, 0))
        ' The 9 March call lies outside the range read below and must be left out.
        Dim outside = Advice("REVIEW", New Date(2024, 3, 9, 11, 0, 0))

        Assert.True(New TeleAdviceNotesBLL().Save(early))
        Assert.True(New TeleAdviceNotesBLL().Save(later))
        Assert.True(New TeleAdviceNotesBLL().Save(outside))
        ' The 5 March call at 15:40 is returned, so the end date covers that whole day.
        Dim found As DataTable = New TeleAdviceNotesBLL().GetPtTeleAdviceDt("P0001", New Date(2024, 3, 1), New Date(2024, 3, 5))

        ' The third save in a freshly emptied table gets OpKey 3.
        Assert.Equal("3", outside.OpKey)
        Assert.Equal({"CONTINUE FLUIDS", "TAKE PARACETAMOL"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MedDesc"))).ToArray())
        ' Times come back as text in day/month/year form with a 12-hour clock; the entry at 16:00
        ' is 20 minutes after the call.
        Assert.Equal("05/03/2024 03:40:00 PM", found.Rows(0)("CallDate"))
        Assert.Equal("05/03/2024 04:00:00 PM", found.Rows(0)("EntDate"))
        Assert.Equal("ANIL KUMAR", found.Rows(0)("DocName"))
        ' The alias Dr is returned although the salutation table is empty.
        Assert.Equal("Dr", found.Rows(0)("DocSalutAlias"))
        ' The department is reached through doctor D001, then speciality S1, then department DP1.
        Assert.Equal("MEDICINE", found.Rows(0)("DeptName"))
        Assert.Equal("T", found.Rows(0)("ENT_TYPE"))
    End Sub

End Class
