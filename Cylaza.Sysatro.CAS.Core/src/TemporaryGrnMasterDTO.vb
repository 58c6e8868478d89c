''' <summary>
''' Holds one temporary goods-receipt header and its detail rows on top of BarCodeDTO, with no
''' behaviour of its own. Dates start at DateTime.MinValue, amounts at zero, the cancel, closed and
''' return flags at "N", and strings at empty text.
''' </summary>
Public Class TemporaryGrnMasterDTO : Inherits BarCodeDTO
    Public Property GrcSLNO As String = ""
    Public Property GR_NO As String = ""
    Public Property GRD_DATE As DateTime = DateTime.MinValue
    Public Property SupplierCode As String = ""
    Public Property GRC_DELNO As String = ""
    Public Property GRD_DELDATE As DateTime = DateTime.MinValue
    Public Property GrnAmount As Double = Nothing
    Public Property GRC_CANCEL As Char = "N"
    Public Property GRC_CLOSED As Char = "N"
    Public Property UesrCode As String = ""
    Public Property GRC_FINYEAR As String = ""
    Public Property StoreCode As String = ""
    Public Property HoCode As String = ""
    Public Property GRC_MFCODE As String = ""    'Manufacturer Code
    Public Property SupplierName As String = ""
    Public Property ManufacturerName As String = ""
    Public Property EditReason As String = ""
    ''' <summary>
    ''' As New gives every instance its own empty list, so detail rows can be added at once and are
    ''' never shared between masters.
    ''' </summary>
    Public Property ListDetailDTO As New List(Of TemporaryGrnDetailsDTO)
    Public Property RetBatch As String = ""
    Public Property Itc_desc As String = ""
    Public Property RetFlag As Char = "N"
    Public Property GRC_IGSTBILL As String = ""
    Public Property GRN_SGSTAMT As Double = Nothing
    Public Property GRN_CGSTAMT As Double = Nothing
    Public Property GRN_IGSTAMT As Double = Nothing
    Public Property GRC_GSTSUPPLIER As String = ""
    Public Property UserName As String = ""
    Public Property RealName As String = ""
End Class
