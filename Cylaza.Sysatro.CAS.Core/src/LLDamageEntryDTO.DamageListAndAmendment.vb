''' <summary>
''' Plain data holders with no behavior: one row of a damage list, carrying edit and remove flags
''' and serial numbers, and a separate amendment header.
''' </summary>
Public Class LLDamageEntrylist
    Public Property LLDDate As Date
    Public Property Itemcode As String
    Public Property Qty As Integer
    Public Property Remark As String
    Public Property LDCCancel As String
    Public Property MHCode As String
    Public Property UserCode As String
    Public Property EditMode As Boolean
    Public Property RemoveMode As Boolean
    Public Property oldslno As Integer
    Public Property IAN_SLNO As Integer
    Public Property SlNo As Integer = 0
    Public Property ItemSlNo As Integer = 0
    Public Property Type As Char = ""
End Class

''' <summary>
''' This class is NotInheritable, unlike the list class above, and IAN_SLNO is the only property
''' name it shares with LLDamageEntrylist.
''' </summary>
Public NotInheritable Class LLAmendment
    Public Property IAN_SLNO As Integer
    Public Property IAD_ADATE As Date
    Public Property US_CODE As String
    Public Property MH_CODE As String
End Class
