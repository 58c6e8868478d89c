''' <summary>
''' Plain holder whose only initialised property is FromER, set to the Char "N". All other
''' properties keep their type defaults.
''' </summary>
Public Class NursingReportsDto
    Property NACode As Integer
    Property NASlno As Integer
    Property opn_key As Integer
    Property NRN_SLNO As Integer
    Property NRC_DESC As String
    Property NRD_DATE As Date
    Property us_code As String
    Property FromER As Char = "N"
    Property NRC_MHCODE As String
End Class
