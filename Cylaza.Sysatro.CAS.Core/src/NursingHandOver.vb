''' <summary>
''' Holds two property bags. NursingHandoverPntDtls holds string fields plus a HandOverList of its
''' own type, created with each instance. NursingHandover holds header fields, and dutydate is its
''' only non-string field.
''' </summary>
Public Class NursingHandoverPntDtls
    Public Property HandOverSlno As String = ""
    Public Property PtNO As String = ""
    Public Property nsCode As String = ""
    Public Property nsApprove As String = ""

    Public Property HandOverList As New List(Of NursingHandoverPntDtls)
End Class
Public Class NursingHandover
    Public Property SlNo As String = ""
    Public Property Fromnursecode As String = ""
    Public Property Tonursecode As String = ""
    Public Property dutydate As Date
    Public Property remarks As String = ""
    Public Property usCode As String = ""
    Public Property MhCode As String = ""
    Public Property CancelReason As String = ""

End Class
