''' <summary>
''' Plain holder of NProc_-prefixed properties. Nothing initialises them, so the three Integers
''' start at zero and the five Strings start as Nothing.
''' </summary>
Public Class NurseProcedures

    Property NProc_PTNO As String
    Property NProc_NACode As Integer
    Property NProc_NPSLNO As Integer
    Property NProc_SLNO As Integer
    Property NProc_UserCode As String
    Property NProc_PDCode As String
    Property NProc_DocCode As String
    Property NProc_MHCODE As String

End Class
