''' <summary>
''' Holds the values of one collection as independent properties: Double amounts, Date fields and
''' string codes. By name prefix they fall into CASH, CHEQUE and CARD sets, plus reference fields
''' such as BM_NO, RECEIPTNO, INVOICENO and OnlinePayementKey. All fields are declared first, and
''' the properties follow in the same order, each a plain get and set with no validation, so
''' negative or mismatched amounts are stored as given. The class inherits DTO. String fields start
''' empty, amounts start at zero, and the three Date fields start at the Date default.
''' </summary>
Public Class BillCollectionDto : Inherits DTO
    Private _BMC_SLNO As String = ""
    Private _BM_NO As String = ""
    ''' <summary>
    ''' CASHAMT, CASHSETTLED and CASHRET are separate fields, and nothing here derives one from
    ''' another: with CASHAMT at 500 and CASHSETTLED at 450, CASHRET stays 0 until a caller sets it
    ''' to 50.
    ''' </summary>
    Private _CASHAMT As Double = 0
    Private _CASHSETTLED As Double = 0
    Private _CASHRET As Double = 0
    Private _CN_CODE As String = ""
    Private _US_CODE As String = ""
    ''' <summary>
    ''' Amounts are Double, a binary floating-point type, so a sum such as 0.1 + 0.2 does not equal
    ''' 0.3 exactly; round before comparing totals built from these fields.
    ''' </summary>
    Private _CHEQUEAMT As Double = 0
    ''' <summary>
    ''' CHEQUENO, CARDNO, RECEIPTNO and the other reference numbers are strings, so leading zeros
    ''' and separators are kept exactly as supplied and no numeric range applies.
    ''' </summary>
    Private _CHEQUENO As String = ""
    ''' <summary>
    ''' CHEQUEDATE, CARDEXPDATE and INVOICEDATE have no initializer, so an unassigned one reads as
    ''' Date.MinValue; compare with Date.MinValue to tell whether it was set.
    ''' </summary>
    Private _CHEQUEDATE As Date
    Private _CHEQUEBANK As String = ""
    Private _CHEQUEBANKACNO As String = ""
    Private _BMC_BANKTRANSTYPE As String = "" 'just for payretcollection
    Private _BP_CODE As String = ""
    Private _CARDAMT As Double = 0
    Private _CARDEXPDATE As Date
    Private _NAMEONCARD As String = ""
    Private _CARDNO As String = ""
    Private _RECEIPTNO As String = ""
    Private _AUTHORITYCODE As String = ""
    Private _SW_CODE As String = ""
    Private _BKC_CODE As String = ""
    Private _BMC_SWBKCODE As String = ""
    Private _MACHINEID As String = ""
    Private _BATCHNO As String = ""
    Private _INVOICENO As String = ""
    Private _INVOICEDATE As Date
    Private _IPNO As String = ""
    Private _OnlinePayementKey As String = ""
    Public Property BMC_SLNO() As String
        Get
            Return _BMC_SLNO
        End Get
        Set(ByVal value As String)
            _BMC_SLNO = value
        End Set
    End Property
    Public Property BM_NO() As String
        Get
            Return _BM_NO
        End Get
        Set(ByVal value As String)
            _BM_NO = value
        End Set
    End Property
    ''' <summary>
    ''' Setting CASHAMT changes only _CASHAMT and leaves the cheque and card amounts as they were,
    ''' so one object can carry cash, cheque and card amounts at once, and the caller decides how
    ''' they combine.
    ''' </summary>
    Public Property CASHAMT() As Double
        Get
            Return _CASHAMT
        End Get
        Set(ByVal value As Double)
            _CASHAMT = value
        End Set
    End Property
    Public Property CASHSETTLED() As Double
        Get
            Return _CASHSETTLED
        End Get
        Set(ByVal value As Double)
            _CASHSETTLED = value
        End Set
    End Property
    Public Property CASHRET() As Double
        Get
            Return _CASHRET
        End Get
        Set(ByVal value As Double)
            _CASHRET = value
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
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property
    Public Property CHEQUEAMT() As Double
        Get
            Return _CHEQUEAMT
        End Get
        Set(ByVal value As Double)
            _CHEQUEAMT = value
        End Set
    End Property
    Public Property CHEQUENO() As String
        Get
            Return _CHEQUENO
        End Get
        Set(ByVal value As String)
            _CHEQUENO = value
        End Set
    End Property
    Public Property CHEQUEDATE() As Date
        Get
            Return _CHEQUEDATE
        End Get
        Set(ByVal value As Date)
            _CHEQUEDATE = value
        End Set
    End Property
    Public Property CHEQUEBANK() As String
        Get
            Return _CHEQUEBANK
        End Get
        Set(ByVal value As String)
            _CHEQUEBANK = value
        End Set
    End Property
    Public Property CHEQUEBANKACNO() As String
        Get
            Return _CHEQUEBANKACNO
        End Get
        Set(ByVal value As String)
            _CHEQUEBANKACNO = value
        End Set
    End Property
    Public Property BMC_BANKTRANSTYPE() As String
        Get
            Return _BMC_BANKTRANSTYPE
        End Get
        Set(ByVal value As String)
            _BMC_BANKTRANSTYPE = value
        End Set
    End Property
    Public Property BP_CODE() As String
        Get
            Return _BP_CODE
        End Get
        Set(ByVal value As String)
            _BP_CODE = value
        End Set
    End Property
    Public Property CARDAMT() As Double
        Get
            Return _CARDAMT
        End Get
        Set(ByVal value As Double)
            _CARDAMT = value
        End Set
    End Property
    Public Property CARDEXPDATE() As Date
        Get
            Return _CARDEXPDATE
        End Get
        Set(ByVal value As Date)
            _CARDEXPDATE = value
        End Set
    End Property
    Public Property NAMEONCARD() As String
        Get
            Return _NAMEONCARD
        End Get
        Set(ByVal value As String)
            _NAMEONCARD = value
        End Set
    End Property
    Public Property CARDNO() As String
        Get
            Return _CARDNO
        End Get
        Set(ByVal value As String)
            _CARDNO = value
        End Set
    End Property
    Public Property RECEIPTNO() As String
        Get
            Return _RECEIPTNO
        End Get
        Set(ByVal value As String)
            _RECEIPTNO = value
        End Set
    End Property
    Public Property AUTHORITYCODE() As String
        Get
            Return _AUTHORITYCODE
        End Get
        Set(ByVal value As String)
            _AUTHORITYCODE = value
        End Set
    End Property
    Public Property SW_CODE() As String
        Get
            Return _SW_CODE
        End Get
        Set(ByVal value As String)
            _SW_CODE = value
        End Set
    End Property
    Public Property BKC_CODE() As String
        Get
            Return _BKC_CODE
        End Get
        Set(ByVal value As String)
            _BKC_CODE = value
        End Set
    End Property
    ''' <summary>
    ''' BMC_SWBKCODE is its own field and is not built from SW_CODE and BKC_CODE, so changing either
    ''' of those leaves it unchanged.
    ''' </summary>
    Public Property BMC_SWBKCODE() As String
        Get
            Return _BMC_SWBKCODE
        End Get
        Set(ByVal value As String)
            _BMC_SWBKCODE = value
        End Set
    End Property
    Public Property MACHINEID() As String
        Get
            Return _MACHINEID
        End Get
        Set(ByVal value As String)
            _MACHINEID = value
        End Set
    End Property
    Public Property BATCHNO() As String
        Get
            Return _BATCHNO
        End Get
        Set(ByVal value As String)
            _BATCHNO = value
        End Set
    End Property
    Public Property INVOICENO() As String
        Get
            Return _INVOICENO
        End Get
        Set(ByVal value As String)
            _INVOICENO = value
        End Set
    End Property
    Public Property INVOICEDATE() As Date
        Get
            Return _INVOICEDATE
        End Get
        Set(ByVal value As Date)
            _INVOICEDATE = value
        End Set
    End Property
    ''' <summary>
    ''' IPNO starts as an empty string, so an unassigned value reads as empty text, never as
    ''' Nothing.
    ''' </summary>
    Public Property IPNO() As String
        Get
            Return _IPNO
        End Get
        Set(ByVal value As String)
            _IPNO = value
        End Set
    End Property
    ''' <summary>
    ''' The property keeps the spelling OnlinePayementKey; callers and any code that looks members
    ''' up by name must use it as written, and renaming it changes the public interface.
    ''' </summary>
    Public Property OnlinePayementKey() As String
        Get
            Return _OnlinePayementKey
        End Get
        Set(ByVal value As String)
            _OnlinePayementKey = value
        End Set
    End Property
End Class
