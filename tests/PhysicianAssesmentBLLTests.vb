' Exercises the write and read paths of PhysicianAssesmentBLL against the assessment master and
' checklist tables: an insert followed by a read-back, and an update that must replace the
' checklist of one consultation only. The read returns one row per checklist item joined to its
' master row. Master fields therefore repeat on every row, and the row count equals the checklist
' length.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PhysicianAssesmentBLL.InsertPhysicianAssessmentDetails writes the physician's assessment of a
''' consultation (ER_PHYASSMAST) with its checklist (ER_PHYASSDETL); GetPhysicianAssessment reads
''' both back for the consultation key.
''' </summary>
Public Class PhysicianAssesmentBLLTests

    <Fact>
    Public Sub AssessmentIsWrittenWithItsChecklistAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("er_phyassmast", "er_phyassdetl")
        ' The two checklist items differ in EDCChecked and Remarks so the read-back can show how
        ' each is stored; the second item has no remarks at all.
        Dim assessment As New PhysicianAssesmentDto With {
            .OpnKey = 5501, .PatientNo = "P0001", .DocCode = "D001", .ExamTime = 1030, .OtherCADRisk = "SMOKER",
            .ECG = True, .ECGInterpret = "SINUS RHYTHM", .XRAY = False, .LabOther = "TROP I NEG",
            .PhysicianAssesmentList = New List(Of PhysicianAssesmentDetlDto) From {
                New PhysicianAssesmentDetlDto With {.EDNSlNo = 1, .EDCDesc = "CHEST PAIN", .EDNType = 1, .EDCChecked = True, .Remarks = "SINCE 2 HRS"},
                New PhysicianAssesmentDetlDto With {.EDNSlNo = 2, .EDCDesc = "DYSPNOEA", .EDNType = 1, .EDCChecked = False}}}

        Dim saved = New PhysicianAssesmentBLL().InsertPhysicianAssessmentDetails(assessment)
        ' The filter is passed as a raw SQL condition on the master table's alias PM.
        Dim found As DataTable = New PhysicianAssesmentBLL().GetPhysicianAssessment("PM.OPN_KEY = 5501")

        Assert.True(saved)
        Assert.Equal(2, found.Rows.Count)
        Assert.Equal("P0001", found.Rows(0)("PT_NO"))
        ' Boolean flags on the master are stored as Y or N text: ECG set True reads back Y, and
        ' XRAY set False reads back N.
        Assert.Equal("Y", found.Rows(0)("ERC_ECG"))
        Assert.Equal("N", found.Rows(0)("ERC_XRAY"))
        Assert.Equal("SINUS RHYTHM", found.Rows(0)("ERC_ECGINTERPRETATION"))
        Assert.Equal("CHEST PAIN", found.Rows(0)("EDC_DESC"))
        ' EDCChecked comes back in the NORMAL column as the text true or false, not as Y or N.
        Assert.Equal("true", found.Rows(0)("NORMAL"))
        Assert.Equal("SINCE 2 HRS", found.Rows(0)("ERC_REMARKS"))
        Assert.Equal("false", found.Rows(1)("NORMAL"))
        ' The checklist row carries the user code ADMN although the DTO sets no user.
        Assert.Equal("ADMN", found.Rows(1)("ERC_USCODE"))
    End Sub

    <Fact>
    Public Sub UpdatedAssessmentReplacesItsChecklist()
        TestDb.StartPage()
        TestDb.Empty("er_phyassmast", "er_phyassdetl")
        ' Two consultations are seeded so the test can show that the update touches key 5501 only.
        TestDb.Exec("INSERT INTO er_phyassmast (opn_key, pt_no, do_code, erc_ecg, erc_xray) VALUES (5501, 'P0001', 'D001', 'N', 'N'), (5502, 'P0002', 'D001', 'N', 'N')")
        TestDb.Exec("INSERT INTO er_phyassdetl (opn_key, edn_slno, edc_desc, edn_type, edc_checked) VALUES (5501, 1, 'CHEST PAIN', 1, 'Y'), (5501, 2, 'DYSPNOEA', 1, 'N'), (5502, 1, 'FEVER', 1, 'Y')")
        Dim assessment As New PhysicianAssesmentDto With {
            .OpnKey = 5501, .PatientNo = "P0001", .DocCode = "D002", .ExamTime = 1115, .ECG = True, .ECGInterpret = "ST ELEVATION", .XRAY = True, .XRayInterpret = "CLEAR",
            .PhysicianAssesmentList = New List(Of PhysicianAssesmentDetlDto) From {
                New PhysicianAssesmentDetlDto With {.EDNSlNo = 2, .EDCDesc = "DYSPNOEA", .EDNType = 1, .EDCChecked = True, .Remarks = "ON EXERTION"}}}

        ' The update sends one checklist item where two were stored; the read-back must show just
        ' that item, along with the new doctor code and ECG interpretation.
        Assert.True(New PhysicianAssesmentBLL().UpdatePhysicianAssessment(assessment))

        Dim found As DataTable = New PhysicianAssesmentBLL().GetPhysicianAssessment("PM.OPN_KEY = 5501")
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("D002", found.Rows(0)("DO_CODE"))
        Assert.Equal("Y", found.Rows(0)("ERC_ECG"))
        Assert.Equal("ST ELEVATION", found.Rows(0)("ERC_ECGINTERPRETATION"))
        Assert.Equal("DYSPNOEA", found.Rows(0)("EDC_DESC"))
        Assert.Equal("true", found.Rows(0)("NORMAL"))
        Assert.Equal("ON EXERTION", found.Rows(0)("ERC_REMARKS"))
        ' Consultation 5502 keeps its single checklist row and the master table still holds two
        ' rows, so the update neither removed another key's rows nor added a master row.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM er_phyassdetl WHERE opn_key = 5502").Rows(0)(0))
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM er_phyassmast").Rows(0)(0))
    End Sub

End Class
