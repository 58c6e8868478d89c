''' <summary>
''' The master holds header values and totals, and ListDetail holds one
''' QuotationSupplierAndManufTypeDetailDTO per line. Neither class computes or checks anything, so
''' totals and flags carry only what callers set.
''' </summary>
Public Class QuotationSupplierAndManufTypeMasterDTO
    Public Property QUD_DATE As DateTime
    Public Property SU_CODE As String = ""
    Public Property QUC_MFCODE As String = ""
    Public Property QUD_EXPIRY As DateTime
    Public Property QUC_DESC As String = ""
    ''' <summary>
    ''' Assigning the literal "N" to a Char keeps its single character, so a new record starts with
    ''' "N".
    ''' </summary>
    Public Property QUC_CANCEL As Char = "N"
    ''' <summary>
    ''' These Strings have no initializer, unlike those above, so they start as Nothing and string
    ''' method calls on them throw until they are assigned.
    ''' </summary>
    Public Property QUC_SLNO As String
    Public Property QU_NO As String
    Public Property US_CODE As String
    Public Property QUC_FINYEAR As String
    Public Property QUC_MHCODE As String
    Public Property QUC_STCODE As String
    Public Property QUN_AMOUNT As Double = 0
    Public Property QUN_TAX As Double = 0
    Public Property QUN_DISCOUNT As Double = 0
    Public Property EditReason As String = ""
    ''' <summary>
    ''' The list is created for each instance, so adding lines to one master never touches another
    ''' master's lines.
    ''' </summary>
    Public Property ListDetail As List(Of QuotationSupplierAndManufTypeDetailDTO) = New List(Of QuotationSupplierAndManufTypeDetailDTO)
End Class

''' <summary>
''' QUC_SLNO and QUC_MHCODE repeat header fields here, and nothing keeps them equal to the master's
''' values.
''' </summary>
Public Class QuotationSupplierAndManufTypeDetailDTO
    Public Property IT_CODE As String
    Public Property MF_CODE As String
    Public Property QUN_ACCEPTQTY As Double = 0
    Public Property QUN_FREEQTY As Double = 0
    Public Property QUN_RATE As Double = 0
    Public Property TX_CODE As String = ""
    Public Property QUN_DISPER As Double = 0
    Public Property QUN_DISAMT As Double = 0
    Public Property QUC_SLNO As String = ""
    Public Property QUC_CANCEL As Char = "N"
    Public Property ITC_SLNO As String
    ''' <summary>
    ''' A Date with no initializer, so it reads as Date.MinValue until set.
    ''' </summary>
    Public Property OLDITCD As Date
    Public Property QUC_MHCODE As String
    Public Property QUN_QTY As Double = 0
    Public Property QUN_NETAMT As Double = 0
    Public Property QUC_TAXONMRP As String = ""
    Public Property QUN_NETUNITRATE As Double = 0
    Public Property QUN_MRP As Double = 0
    Public Property QUN_TAXPER As Double = 0
    Public Property QUN_TAXAMT As Double = 0
    ''' <summary>
    ''' SAVED and REMOVED start False, and this class never changes them.
    ''' </summary>
    Public Property SAVED As Boolean = False
    Public Property REMOVED As Boolean = False
End Class
