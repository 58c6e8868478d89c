''' <summary>
''' A plain property bag derived from DTO, with no methods of its own. Text properties start as
''' empty strings rather than Nothing, the two Date properties start at Date's default value, and
''' the tax figures are Doubles that start at zero.
''' </summary>
Public Class OPBillingsDetailsDto
    Inherits DTO
    Public Property PT_NO As String = ""
    Public Property PD_CODE As String = ""
    Public Property DO_CODE As String = ""
    ''' <summary>
    ''' Quantities and amounts from here on are stored as String, so callers must parse them before
    ''' doing arithmetic. An unset value is "" rather than "0".
    ''' </summary>
    Public Property RPN_QTY As String = ""
    Public Property RPN_RATE As String = ""
    Public Property RPN_DISPER As String = ""
    Public Property RPN_DISAMT As String = ""
    Public Property DA_CODE As String = ""
    Public Property RPN_NETAMT As String = ""
    Public Property RPN_GROAMT As String = ""
    Public Property RP_NO As String = ""
    ''' <summary>
    ''' If never assigned, this holds VB's default Date, midnight on 1 January of year 1, not
    ''' Nothing.
    ''' </summary>
    Public Property RPD_DATE As Date
    Public Property RPC_SLNO As String = ""
    Public Property RPC_CNT As String = ""
    Public Property RPC_CACR As String = ""
    Public Property RPC_CODE As String = ""
    Public Property RPN_REFUND As String = ""
    Public Property RPC_CANCEL As String = ""
    Public Property US_CODE As String = ""
    Public Property BL_CODE As String = ""
    Public Property RPC_PATIENT As String = ""
    Public Property RPN_DEDUCT As String = ""
    Public Property OPN_DEDUCTPER As String = ""
    Public Property RPC_SCHEME As String = ""
    Public Property RPN_COPAYMENT As String = ""
    Public Property RPN_COPAYMENTPER As String = ""
    Public Property RPN_COST As String = ""
    Public Property RPN_ACTUAL As String = ""
    Public Property MH_CODE As String = ""
    Public Property DC_CODE As String = ""
    Public Property DetailsType As String = ""
    ''' <summary>
    ''' If never assigned, this has the same year-1 default as RPD_DATE.
    ''' </summary>
    Public Property BMD_CANDATE As Date
    ''' <summary>
    ''' This is the only text property that starts non-empty, with "N".
    ''' </summary>
    Public Property RPC_ZERORATE As String = "N"
    Public Property RPC_TAXCODE As String = ""
    ''' <summary>
    ''' From here down, the tax values are Doubles starting at 0.0, unlike the string amounts above.
    ''' </summary>
    Public Property RPN_TAXPER As Double = 0.0
    Public Property RPN_TOTTAX As Double = 0.0
    Public Property RPN_TOTTAXCH As Double = 0.0
    Public Property RPN_TOTTAXCR As Double = 0.0
    Public Property RPN_TAXSPLITPER As Double = 0.0
    Public Property RPN_TAXSPLIT1 As Double = 0.0
    Public Property RPN_TAXSPLIT2 As Double = 0.0
    Public Property RPN_TAXSPLIT1CH As Double = 0.0
    Public Property RPN_TAXSPLIT2CH As Double = 0.0
    Public Property RPN_TAXSPLIT1CR As Double = 0.0
    Public Property RPN_TAXSPLIT2CR As Double = 0.0
End Class
