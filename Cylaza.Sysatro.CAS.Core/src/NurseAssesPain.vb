''' <summary>
''' Plain holder of Integer keys and text properties with no initialisers, so its strings start as
''' Nothing and its integers at zero.
''' </summary>
Public Class NurseAssesPain

    Property NCHCode As Integer
    Property NpSlno As Integer
    Property NpIntensity As String
    Property NpFrequency As String
    Property NpLocation As String
    Property NpDuration As String
    Property NPRadiation As String
    Property NACode As Integer
    Property NASlno As Integer
End Class
