''' <summary>
''' Sealed holder of four string properties with no initialisers, so each is Nothing until set.
''' </summary>
Public NotInheritable Class InsDepartmentDto

    Public Property Insslno As String
    Public Property DeptCode As String
    Public Property Maxlimit As String
    Public Property Visitcnt As String
End Class
