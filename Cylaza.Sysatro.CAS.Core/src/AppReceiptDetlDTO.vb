''' <summary>
''' One receipt line. Gross and net are Double while the discount fields are Decimal, so expressions
''' mixing them convert between the two types.
''' </summary>
Public NotInheritable Class AppReceiptDetlDTO
    Inherits DTO


    '-- Column Name : RPC_CNT
    Public Property RPC_CNT As String

    '-- Column Name : RPC_CACR
    Public Property RPC_CACR As String

    '-- Column Name : RPC_CODE
    Public Property RPC_CODE As String

    '-- Column Name : DO_CODE
    Public Property DO_CODE As String

    '-- Column Name : PD_CODE
    Public Property PD_CODE As String

    '-- Column Name : RPN_GROAMT
    Public Property RPN_GROAMT As Double

    '-- Column Name : RPN_NETAMT
    Public Property RPN_NETAMT As Double

    ''' <summary>
    ''' Starts at zero when no discount is applied.
    ''' </summary>
    Public Property Rpn_DisAmt As Decimal = 0.0D

    ''' <summary>
    ''' Nothing here keeps this percentage consistent with Rpn_DisAmt.
    ''' </summary>
    Public Property Rpn_DisPerc As Decimal = 0.0D

End Class
