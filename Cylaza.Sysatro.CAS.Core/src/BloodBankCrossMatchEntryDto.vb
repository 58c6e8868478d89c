''' <summary>
''' Records one cross-match result for a bag against a request, linked through RequestCode,
''' ComponentCode and BagNo. Saline, bovine and Combs results each come as a major and minor string
''' pair. An unset ProcessedDate reads as DateTime.MinValue, and PintNo defaults to zero.
''' </summary>
Public NotInheritable Class BloodBankCrossMatchEntryDto
    Public Property CrossMatchCode() As String
    Public Property RequestCode() As String
    Public Property ComponentCode() As String
    Public Property ComponentType() As String
    Public Property BagNo() As String
    Public Property PintNo() As Integer
    Public Property SalineMajor() As String
    Public Property SalineMinor() As String
    Public Property BovineMajor() As String
    Public Property BovineMinor() As String
    Public Property CombsMajor() As String
    Public Property CombsMinor() As String
    Public Property ProcessedDate() As DateTime
    Public Property ProcessedBy() As String
    Public Property User() As String
    Public Property Pathologist() As String
    Public Property Doctor() As String
    Public Property CrossMatchRemarks() As String
    Public Property IgGAntibodies() As String
    Public Property NonCrossMatchBag() As String

End Class
