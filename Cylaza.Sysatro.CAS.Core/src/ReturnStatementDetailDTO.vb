''' <summary>
''' Flat record for one detail row, holding quantities, rates, tax figures, batch keys and document
''' keys as settable properties with no behaviour. Decimals start at zero, strings start empty, and
''' both DateTime fields start at DateTime.MinValue.
''' </summary>
Public Class ReturnStatementDetailDTO
    Public Property CrnQuantity As Decimal = 0.0

    Public Property RPN_QTY As Decimal = 0.0
    Public Property RJN_QTY As Decimal = 0.0
    Public Property CR_SLNO As String = ""
    Public Property CRC_DOCSLNO As String = ""
    ''' <summary>
    ''' Chr(0) is the default for the Char code fields here, so an unset value is the null character
    ''' rather than a letter.
    ''' </summary>
    Public Property CRC_TYPE As Char = Chr(0)
    Public Property CRC_DOCNO As String = ""
    Public Property CRC_DOCTYPE As String = ""
    Public Property CRC_ITCSLNO As String = ""
    Public Property CRC_ITCDOCNO As String = ""
    Public Property IT_CODE As String = ""
    Public Property ITN_STRIP As Decimal = 0.0
    Public Property ITN_PACK As Decimal = 0.0
    Public Property ITC_BATCHNO As String = ""
    Public Property ITC_SLNO As String = ""
    Public Property ITD_EXPDATE As DateTime
    Public Property PDN_QTY As Decimal = 0.0
    Public Property PDN_FREE As Decimal = 0.0
    Public Property PDN_RATE As Decimal = 0.0
    Public Property PDN_TAXPER As Decimal = 0.0
    Public Property PDN_TAXAMT As Decimal = 0.0
    Public Property TX_CODE As String = ""
    Public Property ITN_MRP As Decimal = 0.0
    Public Property ITC_MRPTYPE As Char = Chr(0)
    Public Property ITC_PURTYPE As Char = Chr(0)
    ''' <summary>
    ''' Unlike the other Char fields, this one starts as N.
    ''' </summary>
    Public Property CRC_CANCEL As Char = "N"
    Public Property SU_CODE As String = ""
    Public Property CRD_DATE As DateTime
    Public Property ST_CODE As String = ""
    Public Property PDN_BARCODE As Integer = 0
    Public Property ITN_ORIGINALMRP As Decimal = 0.0
    Public Property PRC_RETTYPE As Char = Chr(0)
    Public Property CRC_MHCODE As String = ""

    ''' <summary>
    ''' The three tax percentages are kept apart, and each is zero until assigned.
    ''' </summary>
    Public Property IGSTPER As Decimal = 0.0
    Public Property CGSTPER As Decimal = 0.0
    Public Property SGSTPER As Decimal = 0.0

End Class
