''' <summary>
''' Holds one record of string, Decimal and Date values as plain read/write properties, each backed
''' by a private field that the getter returns and the setter replaces unchanged. Nothing here
''' validates input, enforces a relation between fields, or calculates one value from others.
''' Callers fill an instance by setting properties one at a time and read them back later. Strings
''' default to "", Decimals to zero and Dates to Date.MinValue, so an unfilled instance returns
''' those values and never Nothing. Several property names repeat those of
''' CAProcedureRefundDetailsDto, but the two classes share no state, and nothing here copies values
''' between them.
''' </summary>
Public Class CAProcedureRefundDto

#Region "Properties"
    ''' <summary>
    ''' Each String field starts as "" so reading an unset property gives an empty string; after a
    ''' caller assigns Nothing, the getter returns Nothing, because the setters do not normalise it.
    ''' </summary>
    Private _BL_CODE As String = ""
    Private _RFC_CACR As String = ""
    Private _RFC_SLNO As String = ""
    Private _RPC_SLNO As String = ""
    Private _CN_CODE As String = ""
    ''' <summary>
    ''' Decimal fields carry no initializer and start at zero, so zero also stands for an amount
    ''' that was never set.
    ''' </summary>
    Private _RFN_GROAMT As Decimal
    Private _RFN_DISAMT As Decimal
    ''' <summary>
    ''' _RFN_NETAMT is stored independently of _RFN_GROAMT and _RFN_DISAMT; this class never
    ''' subtracts one from the other, so a stale value stays until a caller overwrites it.
    ''' </summary>
    Private _RFN_NETAMT As Decimal
    Private _RFC_FINYEAR As String = ""
    Private _RFC_PATIENT As String = ""
    Private _RFC_CANCEL As String = ""
    Private _US_CODE As String = ""
    Private _RF_NO As String = ""
    ''' <summary>
    ''' Date fields without an initializer hold Date.MinValue until set, and that value is what an
    ''' unset date reads as.
    ''' </summary>
    Private _RFD_DATE As Date
    Private _RFC_COLLPRINT As String = ""
    ''' <summary>
    ''' These four Decimals are kept separately from the _RFN_ amounts; nothing here totals them or
    ''' checks them against _RFN_NETAMT.
    ''' </summary>
    Private _RPN_RTTOTDEDUCT As Decimal
    Private _RPN_RTTOTCOPAYMENT As Decimal
    Private _RPN_RTPTPAYABLE As Decimal
    Private _RPN_RTCREDIT As Decimal
    ''' <summary>
    ''' _RFN_CASH, _RFN_CHEQUE and _RFN_CARD are not summed or reconciled with _RFN_NETAMT. For
    ''' example, setting 100 cash and 50 card beside a net amount of 120 is stored as given.
    ''' </summary>
    Private _RFN_CASH As Decimal
    Private _RFN_CHEQUE As Decimal
    ''' <summary>
    ''' The cheque text fields start as "" and the cheque date as Date.MinValue even when
    ''' _RFN_CHEQUE is zero; no field here depends on another being set.
    ''' </summary>
    Private _RFC_CHQNO As String = ""
    Private _RFD_CHQDATE As Date
    Private _RFC_ACCNO As String = ""
    Private _RFC_BANKNAME As String = ""
    Private _RFN_CARD As Decimal
    Private _RFC_CARDNO As String = ""
    Private _RFC_CARDNAME As String = ""
    ''' <summary>
    ''' _RFD_EXPDATE also starts at Date.MinValue, so an unset expiry date reads as that value
    ''' rather than Nothing.
    ''' </summary>
    Private _RFD_EXPDATE As Date
    Private _RFC_CU_CODE As String = ""
    Private _RFC_PATPAYONLY As String = ""
    Private _MH_CODE As String = ""
#End Region

#Region "Get/Set Properties"
    ''' <summary>
    ''' Every setter in this class stores its argument as-is, with no trimming, case change, length
    ''' limit or range check, so " x " stays " x " and a negative amount stays negative.
    ''' </summary>
    Public Property BL_CODE() As String
        Get
            Return _BL_CODE
        End Get
        Set(ByVal value As String)
            _BL_CODE = value
        End Set
    End Property
    Public Property RFC_CACR() As String
        Get
            Return _RFC_CACR
        End Get
        Set(ByVal value As String)
            _RFC_CACR = value
        End Set
    End Property
    Public Property RFC_SLNO() As String
        Get
            Return _RFC_SLNO
        End Get
        Set(ByVal value As String)
            _RFC_SLNO = value
        End Set
    End Property
    Public Property RPC_SLNO() As String
        Get
            Return _RPC_SLNO
        End Get
        Set(ByVal value As String)
            _RPC_SLNO = value
        End Set
    End Property
    Public Property CN_CODE() As String
        Get
            Return _CN_CODE
        End Get
        Set(ByVal value As String)
            _CN_CODE = value
        End Set
    End Property
    Public Property RFN_GROAMT() As Decimal
        Get
            Return _RFN_GROAMT
        End Get
        Set(ByVal value As Decimal)
            _RFN_GROAMT = value
        End Set
    End Property
    Public Property RFN_DISAMT() As Decimal
        Get
            Return _RFN_DISAMT
        End Get
        Set(ByVal value As Decimal)
            _RFN_DISAMT = value
        End Set
    End Property
    ''' <summary>
    ''' Reading RFN_NETAMT returns only what was last assigned; it is not recalculated when
    ''' RFN_GROAMT or RFN_DISAMT change.
    ''' </summary>
    Public Property RFN_NETAMT() As Decimal
        Get
            Return _RFN_NETAMT
        End Get
        Set(ByVal value As Decimal)
            _RFN_NETAMT = value
        End Set
    End Property
    Public Property RFC_FINYEAR() As String
        Get
            Return _RFC_FINYEAR
        End Get
        Set(ByVal value As String)
            _RFC_FINYEAR = value
        End Set
    End Property
    Public Property RFC_PATIENT() As String
        Get
            Return _RFC_PATIENT
        End Get
        Set(ByVal value As String)
            _RFC_PATIENT = value
        End Set
    End Property
    Public Property RFC_CANCEL() As String
        Get
            Return _RFC_CANCEL
        End Get
        Set(ByVal value As String)
            _RFC_CANCEL = value
        End Set
    End Property
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property
    Public Property RF_NO() As String
        Get
            Return _RF_NO
        End Get
        Set(ByVal value As String)
            _RF_NO = value
        End Set
    End Property
    ''' <summary>
    ''' The setter keeps the full Date, time of day included, so two values from the same day can
    ''' still differ.
    ''' </summary>
    Public Property RFD_DATE() As Date
        Get
            Return _RFD_DATE
        End Get
        Set(ByVal value As Date)
            _RFD_DATE = value
        End Set
    End Property
    Public Property RFC_COLLPRINT() As String
        Get
            Return _RFC_COLLPRINT
        End Get
        Set(ByVal value As String)
            _RFC_COLLPRINT = value
        End Set
    End Property
    Public Property RPN_RTTOTDEDUCT() As Decimal
        Get
            Return _RPN_RTTOTDEDUCT
        End Get
        Set(ByVal value As Decimal)
            _RPN_RTTOTDEDUCT = value
        End Set
    End Property
    Public Property RPN_RTTOTCOPAYMENT() As Decimal
        Get
            Return _RPN_RTTOTCOPAYMENT
        End Get
        Set(ByVal value As Decimal)
            _RPN_RTTOTCOPAYMENT = value
        End Set
    End Property
    Public Property RPN_RTPTPAYABLE() As Decimal
        Get
            Return _RPN_RTPTPAYABLE
        End Get
        Set(ByVal value As Decimal)
            _RPN_RTPTPAYABLE = value
        End Set
    End Property
    Public Property RPN_RTCREDIT() As Decimal
        Get
            Return _RPN_RTCREDIT
        End Get
        Set(ByVal value As Decimal)
            _RPN_RTCREDIT = value
        End Set
    End Property
    Public Property RFN_CASH() As Decimal
        Get
            Return _RFN_CASH
        End Get
        Set(ByVal value As Decimal)
            _RFN_CASH = value
        End Set
    End Property
    ''' <summary>
    ''' RFN_CHEQUE may be set without RFC_CHQNO, RFD_CHQDATE, RFC_ACCNO or RFC_BANKNAME, since this
    ''' class does not check that they are filled together.
    ''' </summary>
    Public Property RFN_CHEQUE() As Decimal
        Get
            Return _RFN_CHEQUE
        End Get
        Set(ByVal value As Decimal)
            _RFN_CHEQUE = value
        End Set
    End Property
    Public Property RFC_CHQNO() As String
        Get
            Return _RFC_CHQNO
        End Get
        Set(ByVal value As String)
            _RFC_CHQNO = value
        End Set
    End Property
    Public Property RFD_CHQDATE() As Date
        Get
            Return _RFD_CHQDATE
        End Get
        Set(ByVal value As Date)
            _RFD_CHQDATE = value
        End Set
    End Property
    Public Property RFC_ACCNO() As String
        Get
            Return _RFC_ACCNO
        End Get
        Set(ByVal value As String)
            _RFC_ACCNO = value
        End Set
    End Property
    Public Property RFC_BANKNAME() As String
        Get
            Return _RFC_BANKNAME
        End Get
        Set(ByVal value As String)
            _RFC_BANKNAME = value
        End Set
    End Property
    ''' <summary>
    ''' RFN_CARD, like the cheque amount, is independent of its card fields; a non-zero card amount
    ''' with an empty RFC_CARDNO is stored unchanged.
    ''' </summary>
    Public Property RFN_CARD() As Decimal
        Get
            Return _RFN_CARD
        End Get
        Set(ByVal value As Decimal)
            _RFN_CARD = value
        End Set
    End Property
    Public Property RFC_CARDNO() As String
        Get
            Return _RFC_CARDNO
        End Get
        Set(ByVal value As String)
            _RFC_CARDNO = value
        End Set
    End Property
    Public Property RFC_CARDNAME() As String
        Get
            Return _RFC_CARDNAME
        End Get
        Set(ByVal value As String)
            _RFC_CARDNAME = value
        End Set
    End Property
    ''' <summary>
    ''' The class stores whatever Date it receives, so a past expiry date is kept without complaint.
    ''' </summary>
    Public Property RFD_EXPDATE() As Date
        Get
            Return _RFD_EXPDATE
        End Get
        Set(ByVal value As Date)
            _RFD_EXPDATE = value
        End Set
    End Property
    Public Property RFC_CU_CODE() As String
        Get
            Return _RFC_CU_CODE
        End Get
        Set(ByVal value As String)
            _RFC_CU_CODE = value
        End Set
    End Property
    Public Property RFC_PATPAYONLY() As String
        Get
            Return _RFC_PATPAYONLY
        End Get
        Set(ByVal value As String)
            _RFC_PATPAYONLY = value
        End Set
    End Property
    ''' <summary>
    ''' This MH_CODE is a separate field from the MH_CODE of CAProcedureRefundDetailsDto, and
    ''' nothing here keeps the two in step.
    ''' </summary>
    Public Property MH_CODE() As String
        Get
            Return _MH_CODE
        End Get
        Set(ByVal value As String)
            _MH_CODE = value
        End Set
    End Property
#End Region
End Class
