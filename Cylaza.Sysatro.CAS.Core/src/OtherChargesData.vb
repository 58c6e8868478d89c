''' <summary>
''' One item-level charge of a purchase order (POITEMCHARGES). Saved and Removed are 0 or 1, as
''' in POCommonOtherChrges.
''' </summary>
Public Class OtherChargesData
    Property IT_CODE As String = ""
    Property CH_CODE As String = ""
    Property CHC_DESC As String = ""
    Property CHN_PER As Double = 0.0
    Property CALCAMOUNT As Double = 0.0
    Property TAXAMOUNT As Double = 0.0
    Property SL As Integer = 0
    Property Saved As Integer = 0
    Property Removed As Integer = 0
End Class
