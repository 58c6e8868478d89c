''' <summary>
''' Groups the values passed when saving. Only SterlisationEnd has a default, "M"; the other
''' properties start as Nothing.
''' </summary>
Public Class SaveCSSD
    Public Property NsKey As String
    Public Property OutletCode As String
    Public Property PharmacyCode As String
    Public Property SterlisationEnd As String = "M"
    Public Property mhcode As String
    Public Property DamageEntryApprovalandReject As String
    Public Property MasterRemarks As String


End Class
