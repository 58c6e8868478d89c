' Checks operation notes against a fixture built by PutMasters. PutMasters empties the note,
' master and staff tables, then seeds one note with code 41 plus theatre, position and doctor
' rows, so the first save is expected to get code 42. Note builds a full OperationNotesDto for
' patient P0001 with one surgeon, one assistant and empty lists for every other staff kind. The
' cases save such a note, read it back with its staff, save it again under its own code, and
' attach post-operative orders to the seeded note.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' OperationNotesBLL.SaveOperationNotes writes a surgeon's operation note (OPERATIONNOTES under the
''' next OTNOTE_CODE, its surgeons and assistants in OPERA_ASST); GetOperationNotes reads the
''' patient's latest note of this hospital with its master descriptions, GetOperationNotesSubdatas its staff.
''' Saving under an existing code edits that note and replaces its staff.
''' </summary>
Public Class OperationNotesBLLTests

    ''' <summary>
    ''' A fixed day lets OTSTARTTIME be compared exactly. The note's start is this day plus 14 h 30
    ''' min.
    ''' </summary>
    Private ReadOnly OtDay As Date = New Date(2024, 3, 5)

    Private Sub PutMasters()
        TestDb.Empty("operationnotes", "ottable", "intraoperative", "position", "dressmast", "draintypemast", "specimenmast",
                     "postoprecover", "roomtype", "doctor", "opera_asst", "opera_scrubnurse", "opera_circulatingnurse",
                     "opera_anesthesia", "opera_anaesthesiatype", "opera_woundclosure", "opera_implants", "opera_procedure",
                     "patientfiles", "phycategorymast", "patient")
        ' The seeded note belongs to patient P0009. GetOperationNotes("P0001") can therefore
        ' return only the note saved in the case, and code 41 makes 42 the expected next code.
        TestDb.Exec("INSERT INTO operationnotes (otnote_code, pt_no, do_code, onc_mhcode) VALUES (41, 'P0009', 'D001', '01')")
        TestDb.Exec("INSERT INTO ottable (ot_code, ot_desc) VALUES (2, 'MAIN THEATRE')")
        TestDb.Exec("INSERT INTO position (pos_code, pos_desc) VALUES ('SU', 'SUPINE')")
        ' D002 is the PREP_BY of every Note. DOC_NAME on the read-back note is asserted as D002's
        ' name, not that of DO_CODE D001.
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR'), ('D002', 'MEERA NAIR')")
    End Sub

    ''' <summary>
    ''' findings and surgeon change between saves so the edit case can tell the old note from the
    ''' new one. The surgeon goes in with SURGASST 2 and the fixed assistant D009 with SURGASST 3.
    ''' Every other staff list is empty rather than Nothing.
    ''' </summary>
    Private Function Note(ByVal findings As String, ByVal surgeon As String) As OperationNotesDto
        Return New OperationNotesDto With {
            .PT_NO = "P0001", .IP_NO = "", .DEPT_CODE = "01", .OT_DATE = OtDay, .OPIP = "OP", .DO_CODE = "D001", .US_CODE = "ADMN",
            .OTSTARTTIME = OtDay.AddHours(14).AddMinutes(30), .OtTableCode = 2, .POS_CODE = "SU", .PREP_BY = "D002",
            .DESC_PROC = "LAPAROSCOPIC APPENDICECTOMY", .OPER_FINDINGS = findings, .STARTTOUNIQUET = Date.MinValue,
            .OPNotesSurgeonList = New List(Of OPNotesSurgeonDto) From {
                New OPNotesSurgeonDto With {.slno = 1, .asst_code = surgeon, .asst_name = "SURGEON " & surgeon, .SURGASST = 2, .us_code = "ADMN"}},
            .OPNotesAssistList = New List(Of OPNotesAssistDto) From {
                New OPNotesAssistDto With {.asst_code = "D009", .asst_name = "ASSISTANT", .SURGASST = 3, .us_code = "ADMN"}},
            .OPNotesCircList = New List(Of OPNotesCircDto), .OPNotesScrubList = New List(Of OPNotesScrubDto),
            .OPNotesanasthList = New List(Of OPNotesAnasthDto), .OPNotesAnasthTypeList = New List(Of OPNotesAnasthTypeDto),
            .OPNotesWoundList = New List(Of OPNotesWoundDto), .OPNotesImplantsList = New List(Of OPNotesImplantsDto),
            .OPProcedureList = New List(Of OPProceduresDto), .OpImageList = New List(Of OPImageDto)}
    End Function

    <Fact>
    Public Sub PostOperativeOrdersKeepTheNoteCodeAndTextWithApostrophes()
        TestDb.StartPage()
        PutMasters()
        ' These two tables are emptied here because PutMasters does not touch them.
        TestDb.Empty("otpostorders", "ipadmiss")
        ' The remark and the advice below both contain an apostrophe. The assertions read each one
        ' back unchanged, so the quote must survive into the stored text.
        Dim orders As New IPPrescriptionDto With {
            .VisitNo = "IP0001", .PatientNo = "P0009", .Docode = "D001", .MhCode = "01", .RequestToPharmacy = False,
            .MedicineList = New List(Of IPPrescMedDto) From {
                New IPPrescMedDto With {.MedicineCode = "M001", .MedicineName = "PARACETAMOL", .TotalQty = 6, .Period = 3, .Dosage = 1,
                                        .Remarks = "after food, don't crush", .UserCode = "ADMN"}}}
        Dim consult As New IPConsultDto With {.PatientNo = "P0009", .VisitSlNo = "IP0001", .IPOthrAdvice = "Patient's wound dressing daily"}
        ' The code is held in a variable so the assertion after the call can confirm it is still
        ' 41. That is the seeded note, whose otheradv is then checked.
        Dim otCode As Long = 41

        Dim saved = New OperationNotesBLL().SavePostOperativeOrders(orders, consult, otCode)

        ' The result is compared with the string "True", not a Boolean.
        Assert.Equal("True", saved)
        Assert.Equal(41L, otCode)
        Dim order = TestDb.Rows("SELECT remarks FROM otpostorders WHERE otnote_code = 41")
        Assert.Equal(1, order.Rows.Count)
        Assert.Equal("after food, don't crush", order.Rows(0)(0))
        Assert.Equal("Patient's wound dressing daily", TestDb.Rows("SELECT otheradv FROM operationnotes WHERE otnote_code = 41").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub SavedNoteIsReadBackWithItsStaff()
        TestDb.StartPage()
        PutMasters()

        Dim code = New OperationNotesBLL().SaveOperationNotes(Note("INFLAMED APPENDIX", "D001"))
        Dim found As DataTable = New OperationNotesBLL().GetOperationNotes("P0001")
        ' The first argument selects the staff kind: "SU" lists the surgeon rows and "AS" the
        ' assistant rows, both with DO_CODE and DOC_NAME.
        Dim surgeons As DataTable = New OperationNotesBLL().GetOperationNotesSubdatas("SU", code)
        Dim assistants As DataTable = New OperationNotesBLL().GetOperationNotesSubdatas("AS", code)

        Assert.Equal(42L, code)
        Assert.Equal(1, found.Rows.Count)
        ' CDec makes the comparison with 42 independent of the numeric type the column comes back
        ' as.
        Assert.Equal(42D, CDec(found.Rows(0)("OTNOTE_CODE")))
        Assert.Equal("INFLAMED APPENDIX", found.Rows(0)("OPER_FINDINGS"))
        Assert.Equal(OtDay.AddHours(14).AddMinutes(30), found.Rows(0)("OTSTARTTIME"))
        Assert.Equal("MAIN THEATRE", found.Rows(0)("OT_DESC"))
        Assert.Equal("SUPINE", found.Rows(0)("POS_DESC"))
        Assert.Equal("MEERA NAIR", found.Rows(0)("DOC_NAME"))
        Assert.Equal("D001", surgeons.Rows(0)("DO_CODE"))
        Assert.Equal(1, surgeons.Rows.Count)
        ' No doctor row exists for D009. The name "ASSISTANT" is therefore the asst_name given in
        ' the DTO.
        Assert.Equal("ASSISTANT", assistants.Rows(0)("DOC_NAME"))
    End Sub

    <Fact>
    Public Sub SavingUnderItsCodeEditsTheNoteAndReplacesItsStaff()
        TestDb.StartPage()
        PutMasters()
        Dim code = New OperationNotesBLL().SaveOperationNotes(Note("INFLAMED APPENDIX", "D001"))

        ' Passing the returned code as the second argument makes the save edit note 42. It is
        ' expected to return that same code.
        Dim again = New OperationNotesBLL().SaveOperationNotes(Note("PERFORATED APPENDIX", "D002"), code)

        Assert.Equal(code, again)
        Dim notes = TestDb.Rows("SELECT oper_findings FROM operationnotes WHERE pt_no = 'P0001'")
        ' A single row for P0001 shows that no second note was inserted. The findings show the
        ' text was overwritten.
        Assert.Equal(1, notes.Rows.Count)
        Assert.Equal("PERFORATED APPENDIX", notes.Rows(0)(0))
        ' surgasst = 2 picks out the surgeon rows. Exactly one row, holding D002, means D001's row
        ' was removed and not kept beside the new one.
        Dim staff = TestDb.Rows("SELECT asst_code FROM opera_asst WHERE otnote_code = 42 AND surgasst = 2")
        Assert.Equal(1, staff.Rows.Count)
        Assert.Equal("D002", staff.Rows(0)(0))
    End Sub

End Class
