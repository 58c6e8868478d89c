''' <summary>
''' Plain data holders with no behaviour: TransBlockLoc carries four string keys, and
''' OpeningStockDTO carries one opening-stock batch line for an item and store, with every String
''' property starting as empty text rather than Nothing.
''' </summary>
Public Class TransBlockLoc
    Public Property ModuleCode As String = ""
    Public Property ScreenCode As String = ""
    Public Property UserCode As String = ""
    Public Property SerialNo As String = ""
End Class
Public Class OpeningStockDTO
    Public Property SupplierCode As String = ""
    Public Property BatchNo As String = ""
    ''' <summary>
    ''' Assigning Nothing to a DateTime gives DateTime.MinValue, so an unset expiry date reads as
    ''' that minimum value, not as missing.
    ''' </summary>
    Public Property ExpDate As DateTime = Nothing
    ''' <summary>
    ''' Nothing on a Double yields 0, so an unset quantity cannot be told apart from a real zero.
    ''' </summary>
    Public Property Qty As Double = Nothing
    Public Property PurType As Char = ""
    Public Property PurRate As Double = Nothing
    Public Property MrpType As Char = ""
    Public Property Mrp As Double = Nothing
    Public Property TaxCode As String = ""
    Public Property ITN_STRIP As Int32 = Nothing
    Public Property ITC_DOCNO As String = ""
    Public Property ITN_PACK As Int32 = Nothing
    Public Property ItemCode As String = ""
    Public Property DocDate As DateTime = Nothing
    Public Property DocType As Char = ""
    Public Property SlNo As String = ""
    Public Property Flag As Char = ""
    Public Property BatchReqd As Char = ""
    Public Property StoreCode As String = ""
    Public Property HoCode As String = ""
    Public Property Saved As Boolean
    Public Property Removed As Boolean
    Public Property OriginalMrp As Double = Nothing
End Class
