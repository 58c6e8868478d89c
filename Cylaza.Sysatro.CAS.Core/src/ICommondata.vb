''' <summary>
''' Lab-report flags are held as strings; no allowed values are defined here.
''' </summary>
Public Interface ICommondata

    'HideResult' property added for Lab Report
    Property HideResult As String

    'ProvisionalResult' property added for Lab Report
    Property ProvisionalResult As String

End Interface
