''' <summary>
''' Holds settings values as auto-implemented properties and has no behaviour of its own. Every
''' String property starts with a value, so none begins as Nothing: the code properties start empty,
''' and four flag-like properties start as "Y" or "N". ProcPendMin is an Integer and starts at zero.
''' </summary>
Public Class CASettingsDto
    Property PhOuCode As String = ""
    Property PhCnCode As String = ""
    Property NsCode As String = ""
    Property OuCode As String = ""
    Property BCnCode As String = ""
    Property BOuCode As String = ""
    Property AOuCode As String = ""
    Property ProcPendMin As Integer
    Property TriageDefault As String = ""
    Property TriageName As String = ""
    Property LegendName As String = ""
    Property Priority As String = ""
    Property triageColour As String = ""
    Property PharmacyCode As String = ""
    Property MedReqToPhOuCode As String = "" '02-07-2018
    Property QUCKRSLTAUTOVERIFCATION As String = "N"
    Property SHOWPROCEDURERATE As String = "Y"
    Property RequiredMultiPharmReq As String = "N"
    Property HideColumsInAssesment As String = "N"
End Class
