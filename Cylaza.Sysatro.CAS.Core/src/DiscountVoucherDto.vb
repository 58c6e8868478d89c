''' <summary>
''' Carries one record's worth of values as a flat set of public String properties, with no methods,
''' validation or base class, unlike the DTO-derived classes beside it. Each property starts as an
''' empty string instead of Nothing, so a new instance can be read, concatenated or serialized
''' without null checks. Amounts, cheque details and date-named values are all held only as text, so
''' any code that needs numbers or dates must parse them itself and handle an empty value.
''' </summary>
Public Class DiscountVoucherDto
    Public Property DMC_TYPE As String = ""
    Public Property IRN_DISCOUNT As String = ""
    Public Property DA_CODE As String = ""
    Public Property IRN_AMOUNT As String = ""
    Public Property IRN_CHEQUE As String = ""
    Public Property IRC_CHQNO As String = ""
    Public Property IRD_CHQDATE As String = ""
    Public Property IRC_ACCNO As String = ""
    Public Property IRC_BANK As String = ""
    Public Property IRN_CARD As String = ""
    Public Property IRC_CARDNO As String = ""
    Public Property IRC_CARDNAME As String = ""
    Public Property IRN_BALANCE As String = ""
    Public Property IRN_REFCHEQ As String = ""
    Public Property IRC_REFCHQNO As String = ""
    Public Property IRD_REFCHQDT As String = ""
    Public Property IRC_REFACCNO As String = ""
    Public Property IRC_REFBANK As String = ""
    Public Property IRN_COLLECTED As String = ""
    Public Property IRN_OUTSTAND As String = ""
    Public Property IR_NO As String = ""
    Public Property PT_NO As String = ""
    Public Property IRC_CANCEL As String = ""
    Public Property IRC_SLNO As String = ""
    Public Property IRC_DESC As String = ""
    Public Property IRD_DATE As String = ""
    Public Property IRN_ADJPAID As String = ""
    Public Property IRN_ADJRECV As String = ""
    Public Property US_CODE As String = ""
    Public Property IRC_PATIENT As String = ""
    Public Property IRN_TOTAL As String = ""
    Public Property CN_CODE As String = ""
    Public Property IPC_ENT As String = ""
    Public Property DMC_SLNO As String = ""
    Public Property IRC_CLOSE As String = ""
    Public Property IRC_FINYEAR As String = ""
    Public Property IRN_SALETAX As String = ""

    ''' <summary>
    ''' The blank-line spacing from here on is only layout; these properties follow the same
    ''' empty-string default as the ones above.
    ''' </summary>
    Public Property IRN_CESS As String = ""

    Public Property IRN_SALETAXCOLL As String = ""

    Public Property IRN_CESSCOLL As String = ""

    Public Property IPC_MHCODE As String = ""

    Public Property DC_CODE As String = ""

    Public Property IRN_NEFT As String = ""

End Class
