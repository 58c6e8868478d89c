''' <summary>
''' A sealed flat record of bill detail fields with no behaviour of its own; unlike BillPettyCashDto
''' it does not derive from DTO, and every String member starts as an empty string, so reading one
''' before it is assigned never yields Nothing.
''' </summary>
Public NotInheritable Class billdetlDto

    Public Property PD_CODE As String = ""
    Public Property PDN_QTY As String = ""
    Public Property PDN_RATE As String = ""
    Public Property BMN_NETAMT As String = ""
    Public Property RPC_SCHEME As String = ""
    Public Property BDN_REFUNDOP As String = ""
    Public Property BMC_SLNO As String = ""
    Public Property BMC_CNT As String = ""
    Public Property BMN_DISAMT As String = ""
    Public Property BDN_REFUND As String = ""
    Public Property RPN_COPAYMENTPER As String = ""
    Public Property LB_CODE As String = ""
    Public Property DA_CODE As String = ""
    Public Property BDN_ACTUAL As String = ""
    Public Property BMC_COLL As String = ""
    Public Property BDN_REFUNDAMT As String = ""
    ''' <summary>
    ''' This is the only member without an initializer, so as a Date it starts at Date.MinValue
    ''' (1/1/0001) rather than an empty value.
    ''' </summary>
    Public Property BMD_COLL As Date
    Public Property BMC_DO_CODE As String = ""
    Public Property BMN_DISPER As String = ""
    Public Property BMC_PATIENT As String = ""
    Public Property BMC_CANCEL As String = ""
    Public Property RPN_TOTCOPAYMENT As String = ""
    Public Property BMC_CACR As String = ""
    Public Property PK_CODE As String = ""
    Public Property BDC_TAXCODE As String = ""
    ''' <summary>
    ''' The three tax members are Decimal and start at 0D, so they read as zero when not set.
    ''' </summary>
    Public Property BDN_TAXPER As Decimal = 0.0D
    Public Property BDN_TOTTAX As Decimal = 0.0D
    Public Property BDN_TAXSPLITPER As Decimal = 0.0D
    Public Property DC_CODE As String = ""
    Public Property BMC_SCOLL As String = ""

End Class
