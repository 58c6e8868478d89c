''' <summary>
''' Nests the SaveTimePath enumeration, whose nine members take the values 0 to 8 in declaration
''' order.
''' </summary>
Public Class TheatreEnum
    Public Enum SaveTimePath
        Arrival
        PreOpEntry
        StartSurgery
        CompleteSurgery
        AnaesStarted
        FullyAneas
        AwakedAneas
        PostOPEntry
        PostOpExit
    End Enum
End Class
