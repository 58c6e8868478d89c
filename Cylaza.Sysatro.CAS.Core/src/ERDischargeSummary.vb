''' <summary>
''' Plain class, not derived from DTO, holding text, Date and Integer properties with no behaviour.
''' Only SignAuth is initialised, to "N". The other String properties start as Nothing, the three
''' Date properties start at Date's default, and NACode and NASlno start at zero, so callers must
''' set or null-check them.
''' </summary>
Public Class ERDischargeSummary
    Property Vistno As String
    Property Ptno As String
    Property Docode As String
    Property mhcode As String
    Property ARRIVALTIME As Date
    Property DischargeTime As Date
    Property VisitDate As Date
    Property ReasonOfAdmission As String
    Property CoMorbid As String
    Property SignificantFindings As String
    Property SummaryProcedures As String
    Property ConditionOndischarge As String
    Property FollowUp As String
    Property InstOnmedication As String
    Property InstOnDiet As String
    Property HomeCareInst As String
    Property ModeOfTrans As String
    Property OtherInstructions As String
    Property ModeOfTransreason As String
    Property NACode As Integer
    Property NASlno As Integer
    Property SignAuth As String = "N"
End Class
