''' <summary>
''' Property bag with twelve String fields starting empty, three Dates left at Date's default, and
''' eight Double fields starting at 0. Amount fields, split into COL_CASH, COL_CARD, COL_CREDIT,
''' COL_CHEQUE and COL_BANK alongside COL_AMT and COL_ACTAMT, have no link to one another here. Any
''' total or cross-check between them has to be done by the code that fills or reads the object.
''' COL_BILLCNT is also a Double even though it holds a count.
''' </summary>
Public Class UserCollectionDto

    Public Property COL_DOCNO() As String = ""
    Public Property COL_DUCSLNO() As String = ""
    Public Property COL_USER() As String = ""
    Public Property COL_DATE() As Date
    Public Property COL_AMT() As Double = 0
    Public Property COL_REMARKS() As String = ""
    Public Property COL_FINYEAR() As String = ""
    Public Property COL_MHCODE() As String = ""
    Public Property COL_USCODE() As String = ""
    Public Property COL_YEAR() As String = ""
    Public Property COL_FDATE() As Date
    Public Property COL_TDATE() As Date
    Public Property COL_CANCEL() As String = ""
    Public Property COL_BEFORE() As String = ""
    Public Property COL_AFTER() As String = ""
    Public Property COL_CASH() As Double = 0
    Public Property COL_CARD() As Double = 0
    Public Property COL_CREDIT() As Double = 0
    Public Property COL_CHEQUE() As Double = 0
    Public Property COL_BANK() As Double = 0
    Public Property COL_BILLCNT() As Double = 0
    Public Property COL_ACTAMT() As Double = 0

    Public Property CMC_SLNO() As String = ""
End Class
