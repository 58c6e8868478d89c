''' <summary>
''' Holds one group inheriting DTO; its strings start as Nothing.
''' </summary>
Public Class ContactsGroupDto
    Inherits DTO
    Public Property ContactGroupId As Integer
    Public Property ContactGroupName As String
    Public Property ContactGroupStatus As String ''Y--Active,N--Inactive
End Class
