' Nests allocation input as plain data: an AutoAllocationDto holds RecpcollectionDto entries, and
' each entry carries its own list of RecpcollectionDetlDto components.
Imports System.Collections.Generic

Public NotInheritable Class AutoAllocationDto

    Public Property Recpcollection() As List(Of RecpcollectionDto)
End Class

Public NotInheritable Class RecpcollectionDto
    Public Property RequestedComponents() As List(Of RecpcollectionDetlDto)
End Class
