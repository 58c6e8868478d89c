' Passes reaction note saves and transfusion lookups to ReactionNotesDAL, with a fresh data-layer
' instance for each call. Every method takes an optional MHCODE that defaults to an empty string
' and is forwarded as is.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class ReactionNotesBLL
    ''' <summary>
    ''' The function has no As clause, so its return type is Object and whatever SaveReactionNote
    ''' returns is passed back without conversion.
    ''' </summary>
    Public Function SaveReactionNote(reactionDto As ReactionNotesDto, Optional MHCODE As String = "")
        Dim _ReactionDal As New ReactionNotesDAL
        Return _ReactionDal.SaveReactionNote(reactionDto, MHCODE)
    End Function

    Public Function GetNotesDetails(BagNo As String, Optional MHCODE As String = "") As DataTable
        Dim _ReactionDal As New ReactionNotesDAL
        Return _ReactionDal.GetNotesDetails(BagNo, MHCODE)
    End Function

    Public Function GetMultiTransVitals(Slno As String, Optional MHCODE As String = "") As DataTable
        Dim _ReactionDal As New ReactionNotesDAL
        Return _ReactionDal.GetMultiTransVitals(Slno, MHCODE)
    End Function

    Public Function GetTransfusionSignsSymptoms(Optional MHCODE As String = "") As DataTable
        Dim _ReactionDal As New ReactionNotesDAL
        Return _ReactionDal.GetTransfusionSignsSymptoms(MHCODE)
    End Function

    Public Function ConfirmDetailedTransfuseInfo(Optional MHCODE As String = "") As DataTable
        Dim _ReactionDal As New ReactionNotesDAL
        Return _ReactionDal.ConfirmDetailedTransfuseInfo(MHCODE)
    End Function
End Class
