''' <summary>
''' Holds one header record and its lines in DetailList, with no logic of its own. QUN_AMOUNT,
''' QUN_TAX and QUN_DISCOUNT hold whatever a caller stores, because nothing here sums them from the
''' lines.
''' </summary>
Public Class QtnConvrtMast
    Public Property QUC_SLNO As String = ""
    Public Property MANUF_QU_NO As String = "" 'MANUFACTURER QUOTATION NO.
    Public Property QU_NO As String = ""
    ''' <summary>
    ''' The Date properties have no initializer, so an unset date reads as Date.MinValue rather than
    ''' Nothing.
    ''' </summary>
    Public Property QUD_DATE As Date
    Public Property SU_CODE As String = ""
    Public Property QUC_TYPE As String = ""
    Public Property QUC_DESC As String = ""
    Public Property QUC_CANCEL As String = ""
    Public Property QUD_EXPIRY As Date
    Public Property US_CODE As String = ""
    Public Property QUC_FINYEAR As String = ""
    Public Property QUD_EDDATE As Date
    Public Property MF_CODE As String = ""
    Public Property QUC_MHCODE As String = ""
    Public Property QUC_STCODE As String = ""
    Public Property QUN_AMOUNT As Double = 0
    Public Property QUN_TAX As Double = 0
    Public Property QUN_DISCOUNT As Double = 0
    Public Property QUC_MFCODE As String = ""
    ''' <summary>
    ''' The list is created for each instance, so every header starts with its own empty list.
    ''' </summary>
    Public Property DetailList As List(Of QtnConvrtDetail) = New List(Of QtnConvrtDetail)
End Class
