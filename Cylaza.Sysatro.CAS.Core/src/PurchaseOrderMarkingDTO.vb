''' <summary>
''' Groups purchase-order data as plain sealed records with no behaviour. PurchaseOrderMarkingDTO
''' holds two lists: one of EditEntrylistDTO items and one of AddPordMastList records.
''' AddPordMastList is a flat record of text, whole-number and date fields, and it also inherits
''' DTO.
''' </summary>
Public NotInheritable Class PurchaseOrderMarkingDTO
    Inherits DTO

    ''' <summary>
    ''' Neither list has an initializer, so both are Nothing until a caller assigns them, and
    ''' enumerating either before then throws.
    ''' </summary>
    Public Property ItemList() As List(Of EditEntrylistDTO)
    Public Property ItemListPordmast() As List(Of AddPordMastList)


End Class
Public NotInheritable Class AddPordMastList
    Inherits DTO
    ''' <summary>
    ''' Every String property here starts as an empty string, so an untouched instance yields empty
    ''' text rather than Nothing.
    ''' </summary>
    Public Property POC_DELIVERY() As String = ""
    Public Property POC_PAYMENT() As String = ""
    Public Property POC_REMARK() As String = ""
    Public Property POC_DISPATCH() As String = ""
    ''' <summary>
    ''' This date and POD_DATE have no initializer, so they read as Date.MinValue until set. That is
    ''' the same value the explicit Nothing gives POD_ENQUIRY_DATE and POD_VALIDUPTO.
    ''' </summary>
    Public Property POD_EDD() As Date
    Public Property POD_DATE() As Date
    Public Property SU_CODE() As String = ""
    Public Property POC_TYPE() As String = ""
    Public Property POC_REPNAME() As String = ""
    Public Property POC_CANCEL() As String = ""
    ''' <summary>
    ''' The amount, rate, cess and tax fields are Integer, so they hold whole numbers only.
    ''' </summary>
    Public Property PON_AMOUNT() As Integer = 0
    Public Property POC_CLOSE() As String = ""
    Public Property POC_SLNO() As String = ""
    Public Property PO_NO() As String = ""
    Public Property US_CODE() As String = ""
    Public Property POC_FINYEAR() As String = ""
    Public Property MH_CODE() As String = ""
    Public Property ST_CODE() As String = ""
    Public Property POC_QUOTNODT() As String = ""
    Public Property POC_PRNO_DEPT() As String = ""
    Public Property POC_BUDGET() As String = ""
    Public Property PUR_PATH() As String = ""
    Public Property MF_CODE() As String = ""
    Public Property POC_REFNO() As String = ""
    Public Property POC_QUOTNO() As String = ""
    Public Property POC_ENQUIRYNO() As String = ""
    ''' <summary>
    ''' Unlike the neighbouring dates, this one is text, so it keeps whatever format the caller
    ''' writes and defaults to empty rather than Date.MinValue.
    ''' </summary>
    Public Property POD_QUOT_DATE() As String = ""
    Public Property POD_ENQUIRY_DATE() As Date = Nothing
    Public Property PDN_EXRATE() As Integer = 0
    Public Property PON_CESS() As Integer = 0
    Public Property PON_TAXAMT() As Integer = 0
    Public Property PON_OTHRAMT() As Integer = 0
    Public Property POD_VALIDUPTO() As Date = Nothing

End Class
