''' <summary>
''' Holds personal-history values for one PtNo: counts as Integers starting at 0, text fields
''' starting empty, and an EntryDate that reads as Date.MinValue until set.
''' </summary>
Public NotInheritable Class PersonalHistoryDto
    Inherits DTO
    ''' <summary>
    ''' The only String here without an initializer, so it is Nothing, not "", until assigned.
    ''' </summary>
    Public Property PtNo As String
    Public Property OccupationCode As String = ""
    Public Property MaritalStatusCode As String = ""
    Public Property NumberOfSons As Integer = 0
    Public Property NumberOfDaughters As Integer = 0
    Public Property HighestEducation As String = ""
    Public Property PhysicalStrength As String = ""
    Public Property PsycologicalStrength As String = ""
    Public Property NoOfPregnancy As Integer = 0
    Public Property SexualActivity As String = ""
    Public Property NotesOnPersonalHistory As String = ""
    Public Property EntryDate As Date
    ''' <summary>
    ''' Stored separately from OccupationCode, and nothing here keeps the two consistent.
    ''' </summary>
    Public Property Occupation As String = ""
End Class
