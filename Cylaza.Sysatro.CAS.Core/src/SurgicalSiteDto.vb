''' <summary>
''' Gathers one surgical site record: patient and staff codes, procedure details, clinical signs,
''' lab findings, risk factors, care teams and outcome. All of these are loose strings with no
''' validation. Unlike the other DTOs here, its text properties start as Nothing, so callers must
''' check for Nothing before calling string methods on them.
''' </summary>
Public Class SurgicalSiteDto
    Inherits DTO

    Public Property SISlno As String
    Public Property Ptno As String
    Public Property Ipno As String
    Public Property Docode As String
    Public Property Mhcode As String
    Public Property Uscode As String
    Public Property SurPdCode As String
    ''' <summary>
    ''' ProcDate and OnsetDate default to DateTime.MinValue when not assigned, so an unset date
    ''' cannot be told apart from that value.
    ''' </summary>
    Public Property ProcDate As DateTime
    Public Property EventDet As String
    Public Property SpecDrainage As String
    Public Property SpecPain As String
    Public Property SpecLocalized As String
    Public Property SpecRedness As String
    Public Property SpecFever As String
    Public Property SpecIncision As String
    Public Property SpecWound As String
    Public Property SpecAbscess As String
    Public Property SpecHepothermia As String
    Public Property LabPositive As String
    Public Property LabPosBlood As String
    Public Property LabBlood As String
    Public Property LabOrganisms As String
    Public Property DetectDet As String
    Public Property SurType As String
    Public Property SurDuration As String
    Public Property Redo As String
    Public Property Prosthetic As String
    Public Property MultiProcedures As String
    Public Property RiskDM As String
    Public Property RiskGlycos As String
    Public Property Obesity As String
    Public Property Anemia As String
    Public Property ConInfect As String
    Public Property Longstay As String
    Public Property HairRemoval As String
    Public Property SurgeryRoutine As String
    Public Property Obstetrics As String
    Public Property AntibioticGiven As String
    Public Property Prophylaxis As String
    Public Property SurgicalDocTeam As String
    Public Property SurgicalNurseTeam As String
    Public Property AnaesTeam As String
    Public Property OnsetDate As DateTime
    Public Property PatHistory As String
    Public Property Antibiogram As String
    Public Property Readmission As String
    Public Property PatientOutcome As String

    ''' <summary>
    ''' PageMode and NewPageMode are the only members with initial values, 0 and an empty string,
    ''' and nothing in this class ties one to the other.
    ''' </summary>
    Public Property PageMode As Integer = 0
    Public Property NewPageMode As String = ""
End Class
