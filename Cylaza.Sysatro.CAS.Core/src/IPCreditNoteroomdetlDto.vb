''' <summary>
''' Holds one record's values as a plain property bag. Each private field is exposed by one
''' read-write property that returns it and stores it unchanged, with no validation, conversion or
''' derived members. All fields except RID_DATE are String, so any numeric meaning given to these
''' values is worked out by the code that fills or reads the object. No member depends on another or
''' on the order of calls, and a String property that was never set reads back as Nothing.
''' </summary>
Public Class IPCreditNoteroomdetlDto
    ''' <summary>
    ''' _RIC_SLNO, _PC_CODE and _RIC_CACR are plain strings, like most fields here. The class never
    ''' trims, pads or checks them, so a value set with trailing spaces reads back with those
    ''' spaces.
    ''' </summary>
    Private _RIC_SLNO As String
    Private _PC_CODE As String
    Private _RIC_CACR As String
    ''' <summary>
    ''' _RID_DATE is a value type, so unlike the String fields around it, it can never be Nothing.
    ''' When unset it equals DateTime.MinValue, so a caller that needs an "empty" date must choose
    ''' and check its own marker.
    ''' </summary>
    Private _RID_DATE As DateTime
    ''' <summary>
    ''' _RIC_CANCEL is stored exactly as given, and this class gives no meaning to any value of it.
    ''' Any test of it happens in the caller, which must match the exact text.
    ''' </summary>
    Private _RIC_CANCEL As String
    ''' <summary>
    ''' _RIN_ROOM through _RIN_PHARMACY and the matching ...DIS fields below are independent
    ''' strings. Nothing here ties a DIS field to its base field, so setting one never changes the
    ''' other.
    ''' </summary>
    Private _RIN_ROOM As String
    Private _RIN_NURSING As String
    Private _RIN_SERVICE As String
    Private _RIN_VISIT As String
    Private _RIN_SURGERY As String
    Private _RIN_BILL As String
    Private _RIN_PHARMACY As String
    Private _RIN_ROOMDIS As String
    Private _RIN_NURSINGDIS As String
    Private _RIN_SERVICEDIS As String
    Private _RIN_VISITDIS As String
    Private _RIN_SURGERYDIS As String
    Private _RIN_BILLDIS As String
    Private _RIN_PHARMACYDIS As String
    ''' <summary>
    ''' _RIN_GROSS, _RIN_DISCOUNT and _RIN_NETAMT are not computed from the fields above. A caller
    ''' that changes a component must update them itself: for example, changing RIN_ROOM from "100"
    ''' to "150" leaves RIN_GROSS holding whatever was last assigned to it.
    ''' </summary>
    Private _RIN_GROSS As String
    Private _RIN_DISCOUNT As String
    Private _RIN_NETAMT As String
    Private _RIN_NONINSURED As String
    Private _RIN_TOTCOPAYMENT As String
    Private _RIN_PTPAYABLE As String
    Private _RIN_CREDIT As String
    Private _MH_CODE As String
    ''' <summary>
    ''' The tax fields come in threes: _RIN_TOTTAX with its CH and CR variants, and the same for
    ''' CGST and SGST. None is summed from the others, so RIN_TOTTAX does not follow later changes
    ''' to RIN_CGST or RIN_SGST.
    ''' </summary>
    Private _RIN_TOTTAX As String
    Private _RIN_TOTTAXCH As String
    Private _RIN_TOTTAXCR As String
    Private _RIN_CGST As String
    Private _RIN_CGSTCH As String
    Private _RIN_CGSTCR As String
    Private _RIN_SGST As String
    Private _RIN_SGSTCH As String
    Private _RIN_SGSTCR As String
    ''' <summary>
    ''' Each property below is a direct pass-through. The getter returns the backing field and the
    ''' setter overwrites it, accepting Nothing or an empty string without complaint.
    ''' </summary>
    Public Property RIC_SLNO() As String
        Get
            Return _RIC_SLNO
        End Get
        Set(ByVal value As String)
            _RIC_SLNO = value
        End Set
    End Property
    Public Property PC_CODE() As String
        Get
            Return _PC_CODE
        End Get
        Set(ByVal value As String)
            _PC_CODE = value
        End Set
    End Property
    Public Property RIC_CACR() As String
        Get
            Return _RIC_CACR
        End Get
        Set(ByVal value As String)
            _RIC_CACR = value
        End Set
    End Property
    ''' <summary>
    ''' The setter keeps the DateTime exactly as passed, including its Kind. No conversion between
    ''' local time and UTC happens here.
    ''' </summary>
    Public Property RID_DATE() As DateTime
        Get
            Return _RID_DATE
        End Get
        Set(ByVal value As DateTime)
            _RID_DATE = value
        End Set
    End Property
    Public Property RIC_CANCEL() As String
        Get
            Return _RIC_CANCEL
        End Get
        Set(ByVal value As String)
            _RIC_CANCEL = value
        End Set
    End Property
    Public Property RIN_ROOM() As String
        Get
            Return _RIN_ROOM
        End Get
        Set(ByVal value As String)
            _RIN_ROOM = value
        End Set
    End Property
    Public Property RIN_NURSING() As String
        Get
            Return _RIN_NURSING
        End Get
        Set(ByVal value As String)
            _RIN_NURSING = value
        End Set
    End Property
    Public Property RIN_SERVICE() As String
        Get
            Return _RIN_SERVICE
        End Get
        Set(ByVal value As String)
            _RIN_SERVICE = value
        End Set
    End Property
    Public Property RIN_VISIT() As String
        Get
            Return _RIN_VISIT
        End Get
        Set(ByVal value As String)
            _RIN_VISIT = value
        End Set
    End Property
    Public Property RIN_SURGERY() As String
        Get
            Return _RIN_SURGERY
        End Get
        Set(ByVal value As String)
            _RIN_SURGERY = value
        End Set
    End Property

    Public Property RIN_BILL() As String
        Get
            Return _RIN_BILL
        End Get
        Set(ByVal value As String)
            _RIN_BILL = value
        End Set
    End Property
    Public Property RIN_PHARMACY() As String
        Get
            Return _RIN_PHARMACY
        End Get
        Set(ByVal value As String)
            _RIN_PHARMACY = value
        End Set
    End Property
    ''' <summary>
    ''' RIN_ROOMDIS, like each ...DIS property, can be set before or after its base property with
    ''' the same result, because neither setter touches the other field.
    ''' </summary>
    Public Property RIN_ROOMDIS() As String
        Get
            Return _RIN_ROOMDIS
        End Get
        Set(ByVal value As String)
            _RIN_ROOMDIS = value
        End Set
    End Property
    Public Property RIN_NURSINGDIS() As String
        Get
            Return _RIN_NURSINGDIS
        End Get
        Set(ByVal value As String)
            _RIN_NURSINGDIS = value
        End Set
    End Property
    Public Property RIN_SERVICEDIS() As String
        Get
            Return _RIN_SERVICEDIS
        End Get
        Set(ByVal value As String)
            _RIN_SERVICEDIS = value
        End Set
    End Property
    Public Property RIN_VISITDIS() As String
        Get
            Return _RIN_VISITDIS
        End Get
        Set(ByVal value As String)
            _RIN_VISITDIS = value
        End Set
    End Property
    Public Property RIN_SURGERYDIS() As String
        Get
            Return _RIN_SURGERYDIS
        End Get
        Set(ByVal value As String)
            _RIN_SURGERYDIS = value
        End Set
    End Property
    Public Property RIN_BILLDIS() As String
        Get
            Return _RIN_BILLDIS
        End Get
        Set(ByVal value As String)
            _RIN_BILLDIS = value
        End Set
    End Property
    Public Property RIN_PHARMACYDIS() As String
        Get
            Return _RIN_PHARMACYDIS
        End Get
        Set(ByVal value As String)
            _RIN_PHARMACYDIS = value
        End Set
    End Property
    Public Property RIN_GROSS() As String
        Get
            Return _RIN_GROSS
        End Get
        Set(ByVal value As String)
            _RIN_GROSS = value
        End Set
    End Property
    Public Property RIN_DISCOUNT() As String
        Get
            Return _RIN_DISCOUNT
        End Get
        Set(ByVal value As String)
            _RIN_DISCOUNT = value
        End Set
    End Property
    Public Property RIN_NETAMT() As String
        Get
            Return _RIN_NETAMT
        End Get
        Set(ByVal value As String)
            _RIN_NETAMT = value
        End Set
    End Property
    Public Property RIN_NONINSURED() As String
        Get
            Return _RIN_NONINSURED
        End Get
        Set(ByVal value As String)
            _RIN_NONINSURED = value
        End Set
    End Property
    Public Property RIN_TOTCOPAYMENT() As String
        Get
            Return _RIN_TOTCOPAYMENT
        End Get
        Set(ByVal value As String)
            _RIN_TOTCOPAYMENT = value
        End Set
    End Property
    Public Property RIN_PTPAYABLE() As String
        Get
            Return _RIN_PTPAYABLE
        End Get
        Set(ByVal value As String)
            _RIN_PTPAYABLE = value
        End Set
    End Property
    Public Property RIN_CREDIT() As String
        Get
            Return _RIN_CREDIT
        End Get
        Set(ByVal value As String)
            _RIN_CREDIT = value
        End Set
    End Property
    ''' <summary>
    ''' MH_CODE follows the same pass-through pattern as the RIN_ properties around it. Its position
    ''' among them has no effect on behaviour.
    ''' </summary>
    Public Property MH_CODE() As String
        Get
            Return _MH_CODE
        End Get
        Set(ByVal value As String)
            _MH_CODE = value
        End Set
    End Property
    ''' <summary>
    ''' Reading RIN_TOTTAX returns only what was last assigned to it. It is not recomputed from the
    ''' CGST or SGST properties when read.
    ''' </summary>
    Public Property RIN_TOTTAX() As String
        Get
            Return _RIN_TOTTAX
        End Get
        Set(ByVal value As String)
            _RIN_TOTTAX = value
        End Set
    End Property
    Public Property RIN_TOTTAXCH() As String
        Get
            Return _RIN_TOTTAXCH
        End Get
        Set(ByVal value As String)
            _RIN_TOTTAXCH = value
        End Set
    End Property
    Public Property RIN_TOTTAXCR() As String
        Get
            Return _RIN_TOTTAXCR
        End Get
        Set(ByVal value As String)
            _RIN_TOTTAXCR = value
        End Set
    End Property
    Public Property RIN_CGST() As String
        Get
            Return _RIN_CGST
        End Get
        Set(ByVal value As String)
            _RIN_CGST = value
        End Set
    End Property
    Public Property RIN_CGSTCH() As String
        Get
            Return _RIN_CGSTCH
        End Get
        Set(ByVal value As String)
            _RIN_CGSTCH = value
        End Set
    End Property
    Public Property RIN_CGSTCR() As String
        Get
            Return _RIN_CGSTCR
        End Get
        Set(ByVal value As String)
            _RIN_CGSTCR = value
        End Set
    End Property
    Public Property RIN_SGST() As String
        Get
            Return _RIN_SGST
        End Get
        Set(ByVal value As String)
            _RIN_SGST = value
        End Set
    End Property
    Public Property RIN_SGSTCH() As String
        Get
            Return _RIN_SGSTCH
        End Get
        Set(ByVal value As String)
            _RIN_SGSTCH = value
        End Set
    End Property
    ''' <summary>
    ''' This is the last property. Adding a value to this class means adding both a private field
    ''' above and a matching hand-written property in the same pattern.
    ''' </summary>
    Public Property RIN_SGSTCR() As String
        Get
            Return _RIN_SGSTCR
        End Get
        Set(ByVal value As String)
            _RIN_SGSTCR = value
        End Set
    End Property
End Class
