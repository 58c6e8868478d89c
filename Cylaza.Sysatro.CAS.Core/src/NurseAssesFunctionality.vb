''' <summary>
''' Plain holder of three Integer properties and one description string, with no logic.
''' </summary>
Public Class NurseAssesFunctionality
    Property NFSlno As Integer
    Property NCCode As Integer
    Property NFScore As Integer
    Property NFDesc As String
End Class
