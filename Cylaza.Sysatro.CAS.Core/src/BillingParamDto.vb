''' <summary>
''' Holds a flat set of values as auto-implemented properties and has no logic of its own. A caller
''' fills the properties and reads them back, and no property reads from or depends on another.
''' </summary>
Public Class BillingParamDto
    Inherits DTO
    ''' <summary>
    ''' The parameterless constructor sets nothing, so each property keeps its type default: Nothing
    ''' for strings, 0 for integers and Date.MinValue for the date. The one exception is
    ''' CreditBillForRegPat.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Property Bc_Code() As String
    Public Property Mh_Code() As String
    Public Property Cn_Code() As String
    Public Property Bcc_Desc() As String
    Public Property Bcc_Alias() As String
    Public Property Bcc_Add1() As String
    Public Property Bcc_Add2() As String
    Public Property Bcc_Add3() As String
    Public Property Bcc_Add4() As String
    Public Property Ou_Code() As String
    Public Property Mc_Code() As String
    Public Property Bcc_Billform() As String
    ''' <summary>
    ''' The Integer properties start at 0 rather than Nothing, so an unassigned value cannot be told
    ''' apart from an explicit zero.
    ''' </summary>
    Public Property Bcn_For() As Integer
    Public Property Bcn_Back() As Integer
    Public Property Bcn_Advform() As Integer
    Public Property Bcn_Advbak() As Integer
    Public Property Bcn_Advfor() As Integer
    ''' <summary>
    ''' This property is typed String even though it carries the Bcn_ prefix that the integer
    ''' properties around it share.
    ''' </summary>
    Public Property Bcn_Preprint() As String
    Public Property Bcc_Colorprint() As String
    Public Property Bcc_Status() As String
    Public Property Bcc_Refundrequest_Req() As String
    Public Property Bcc_Cashtype() As String
    Public Property Bcc_Complitype() As String
    Public Property Bcc_Credittype() As String
    Public Property Bcc_Ipcredittype() As String
    Public Property Bcc_Opcredittype() As String
    Public Property Blc_Billno() As String
    Public Property Bcc_Bilsep() As String
    Public Property Bcn_Cash() As Integer
    Public Property Bcn_Credit() As Integer
    Public Property Bcn_Compli() As Integer
    Public Property Bcn_Inpat() As Integer
    Public Property Bcn_Oppat() As Integer
    Public Property Bcn_Refcash() As Integer
    Public Property Bcn_Refcredit() As Integer
    Public Property Bcn_Refcompli() As Integer
    Public Property Bcn_Refinpat() As Integer
    ''' <summary>
    ''' Because the Date type is non-nullable, this property holds Date.MinValue (1 January 0001)
    ''' until it is assigned, never Nothing.
    ''' </summary>
    Public Property Bcd_Stockdate() As Date
    Public Property Bcn_Netdecround() As Integer
    Public Property Bcc_Inpat_Defpaymode() As String
    Public Property Bcc_Partpend() As String
    Public Property Bcc_Iprate() As String
    Public Property Bcc_Samepttypebill() As String
    Public Property Bcc_Sep_Cashcollection() As String
    Public Property Bcc_Nameedit() As String
    Public Property Bcc_Diableallratefield() As String
    ''' <summary>
    ''' This is another String that carries the Bcn_ prefix, so it is not interchangeable with the
    ''' Integer Bcn_ properties.
    ''' </summary>
    Public Property Bcn_Item_Catg_Selection() As String
    Public Property Outletwise_Items() As String
    Public Property Scheme_Itemsonly() As String
    Public Property Scheme_Procedurename() As String
    Public Property Bcc_Acceptauthority() As String
    Public Property Bcc_Reqselection() As String
    Public Property Bcc_Outletwiseadvsettlement() As String
    Public Property Bcc_Acceptcategory() As String
    Public Property Bcc_Aliasentryinbilling() As String
    Public Property Bcc_Ptnomust() As String
    Public Property Bcc_Validinsurance_Check() As String
    Public Property Bcc_Tokengen_Bill() As String
    Public Property BlockRefund() As String
    Public Property Bcc_Modifyrate_Billing() As String
    ''' <summary>
    ''' This is the only property here with an initializer, so it reads as an empty string on a
    ''' fresh instance unless Nothing is assigned explicitly.
    ''' </summary>
    Public Property CreditBillForRegPat() As String = ""
    Public Property Bcn_Creditdecround() As Integer

End Class
