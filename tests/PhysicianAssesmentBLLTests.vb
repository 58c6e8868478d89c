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
        Dim assessment As New PhysicianAssesmentDto With {
            .OpnKey = 5501, .PatientNo = "P0001", .DocCode = "D001", .ExamTime = 1030, .OtherCADRisk = "SMOKER",
            .ECG = True, .ECGInterpret = "SINUS RHYTHM", .XRAY = False, .LabOther = "TROP I NEG",
            .PhysicianAssesmentList = New List(Of PhysicianAssesmentDetlDto) From {
                New PhysicianAssesmentDetlDto With {.EDNSlNo = 1, .EDCDesc = "CHEST PAIN", .EDNType = 1, .EDCChecked = True, .Remarks = "SINCE 2 HRS"},
                New PhysicianAssesmentDetlDto With {.EDNSlNo = 2, .EDCDesc = "DYSPNOEA", .EDNType = 1, .EDCChecked = False}}}

        Dim saved = New PhysicianAssesmentBLL().InsertPhysicianAssessmentDetails(assessment)
        Dim found As DataTable = New PhysicianAssesmentBLL().GetPhysicianAssessment("PM.OPN_KEY = 5501")

        Assert.True(saved)
        Assert.Equal(2, found.Rows.Count)
        Assert.Equal("P0001", found.Rows(0)("PT_NO"))
        Assert.Equal("Y", found.Rows(0)("ERC_ECG"))
        Assert.Equal("N", found.Rows(0)("ERC_XRAY"))
        Assert.Equal("SINUS RHYTHM", found.Rows(0)("ERC_ECGINTERPRETATION"))
        Assert.Equal("CHEST PAIN", found.Rows(0)("EDC_DESC"))
        Assert.Equal("true", found.Rows(0)("NORMAL"))
        Assert.Equal("SINCE 2 HRS", found.Rows(0)("ERC_REMARKS"))
        Assert.Equal("false", found.Rows(1)("NORMAL"))
        Assert.Equal("ADMN", found.Rows(1)("ERC_USCODE"))
    End Sub

End Class
