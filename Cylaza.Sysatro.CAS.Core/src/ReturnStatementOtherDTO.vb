''' <summary>
''' Record for one amount line keyed by CH_CODE, with the amount held as a Double. CHC_TYPE starts
''' as Chr(0) and CRC_CANCEL starts as N.
''' </summary>
Public Class ReturnStatementOtherDTO
    Public Property CH_CODE As String = ""
    Public Property CRN_AMOUNT As Double = 0.0
    Public Property CHC_TYPE As Char
    Public Property CRC_CANCEL As Char = "N"
    Public Property CR_SLNO As String = ""
    Public Property ST_CODE As String = ""
    Public Property CRC_MHCODE As String = ""
End Class
