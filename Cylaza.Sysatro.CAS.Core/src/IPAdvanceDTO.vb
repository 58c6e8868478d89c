''' <summary>
''' Holds one record as a flat set of auto-implemented properties, with no logic of its own beyond
''' whatever it inherits from DTO. Most string properties start as an empty string and the Double
''' ones as 0, so a new instance reads as blank rather than Nothing. Dates such as AdvDate, CheqDate
''' and EDDATE are kept as text. Some amount-like fields are Double and others are String, so
''' callers convert between text and numbers themselves.
''' </summary>
Public Class IPAdvanceDTO
    Inherits DTO

    Public Property SLNO() As String = ""
    Public Property AdvDate() As String = ""
    Public Property AdvNO() As String = ""
    Public Property PT_NO() As String = ""
    Public Property AdvDescription() As String = ""
    Public Property TotAdvAmount() As Double = 0
    Public Property AdvRefund() As String = ""
    Public Property AdvType() As String = ""

    Public Property CheqNo() As String = ""
    Public Property CheqDate() As String = ""
    Public Property Bank() As String = ""
    Public Property Cancel() As String = ""

    Public Property US_CODE() As String = ""
    Public Property ARC_ENT() As String = ""
    Public Property FinYear() As String = ""
    Public Property CN_CODE() As String = ""
    Public Property ARD_SETTLED() As Double = 0
    Public Property Chqref() As String = ""
    Public Property ARC_TRANSFER() As String = ""
    Public Property BL_CODE() As String = ""
    Public Property MH_CODE() As String = ""
    Public Property EDDATE() As String = ""
    Public Property Printed() As String = ""
    Public Property PrintCopy() As String = ""
    Public Property CardNo() As String = ""
    Public Property CardName() As String = ""
    Public Property CardExpDate() As String = ""
    Public Property AdvReciept() As String = ""
    ''' <summary>
    ''' CashAmount, CheqAmount and CardAmount are Double and default to 0, whereas the similarly
    ''' named Arn_cash, Arn_cheque and Arn_card below are strings defaulting to empty, so moving
    ''' values between the two groups needs explicit conversion.
    ''' </summary>
    Public Property CashAmount() As Double = 0
    Public Property CheqAmount() As Double = 0
    Public Property CardAmount() As Double = 0
    Public Property CCAuthCode() As String = ""
    '( NEFT Details )
    Public Property ARN_NEFT() As Double = 0
    Public Property ARC_NEFTREFNO() As String = ""
    Public Property ARD_NEFTDATE() As String = ""
    Public Property ARC_HOSBKCCODE() As String = ""
    Public Property ARC_NEFTBANK() As String = ""
    Public Property IPNO() As String = ""
    Public Property Arn_cash() As String = ""
    Public Property Arn_cheque() As String = ""
    Public Property Arc_ref() As String = ""
    Public Property Arn_card() As String = ""
    Public Property Opc_cardno() As String = ""
    Public Property opc_cardname() As String = ""
    Public Property opc_cardappcode() As String = ""
    Public Property opd_expdate() As String = ""
    ''' <summary>
    ''' An empty default is not a number: Double.Parse("") throws, while Val("") gives 0.
    ''' </summary>
    Public Property ARN_AMOUNT() As String = ""
    Public Property ARC_CRCODE() As String = ""
    Public Property ARC_CANCEL() As String = ""
    Public Property ARC_DESCRIPTION() As String = ""
    Public Property ARC_DISBILLONLY() As String = ""
    Public Property ARN_EXRATE() As String = ""
    Public Property ARC_CARDAPPCODE() As String = ""
    Public Property Balance() As String = ""
    ''' <summary>
    ''' From here on there is no initialiser, so these five properties start as Nothing and must be
    ''' checked before string members are called on them.
    ''' </summary>
    Public Property Arc_Pan() As String
    Public Property Ipc_Banktranstype() As String
    Public Property sw_code() As String
    Public Property bp_code() As String
    Public Property BKC_code() As String
End Class
