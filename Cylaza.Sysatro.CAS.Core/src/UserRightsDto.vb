''' <summary>
''' Inherits DTO and adds seven Boolean permission flags. Every flag is False on a new instance
''' until a caller sets it.
''' </summary>
Public Class UserRightsDto
    Inherits DTO

    Public Property View As Boolean
    Public Property Add As Boolean
    Public Property Edit As Boolean
    Public Property Delete As Boolean
    Public Property Process As Boolean
    Public Property Mail As Boolean
    Public Property Print As Boolean

End Class
