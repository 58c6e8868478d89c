''' <summary>
''' What a list line carries back to the data layer in its ListDbState: None (the 0 a new line
''' starts with) leaves the stored row alone; Deleted asks for it to be removed.
''' </summary>
Public Enum ListDbStateEnum
    None = 0
    Deleted = 1
End Enum
