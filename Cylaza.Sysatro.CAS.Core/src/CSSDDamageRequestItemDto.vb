''' <summary>
''' Holds one line of a damage request: the same DRC_SLNO, DRD_DATE and OU_CODE values as its
''' header, an item with ITC document fields, batch fields, quantity, rate and amount, and cancel,
''' approved and rejected flags with DRD_APPREJDATE and DRC_APREJUSCODE. Every member is a get/set
''' pair over a private field, so no value is derived from another.
''' CSSDDamageRequestDto.DamageRequestItem is typed as a list of this class, and that is how lines
''' attach to a header.
''' </summary>
Public Class CSSDDamageRequestItemDto
    Private _DRC_SLNO As String = ""
    Public Property DRC_SLNO() As String
        Set(ByVal value As String)
            _DRC_SLNO = value
        End Set
        Get
            ' These are the same escaped-identifier brackets as in the header class, and they have
            ' no effect on the value returned.
            Return [_DRC_SLNO]
        End Get
    End Property

    Private _DRD_DATE As Date
    Public Property DRD_DATE() As Date
        Set(ByVal value As Date)
            _DRD_DATE = value
        End Set
        Get
            Return _DRD_DATE
        End Get
    End Property

    Private _OU_CODE As String = ""
    Public Property OU_CODE() As String
        Set(ByVal value As String)
            _OU_CODE = value
        End Set
        Get
            Return _OU_CODE
        End Get
    End Property

    Private _IT_CODE As String = ""
    Public Property IT_CODE() As String
        Set(ByVal value As String)
            _IT_CODE = value
        End Set
        Get
            Return _IT_CODE
        End Get
    End Property

    ''' <summary>
    ''' This is a single Char, while CSSDRecallItems holds a field of the same name as a String, so
    ''' copying that value into this one is a String-to-Char narrowing.
    ''' </summary>
    Private _ITC_DOCTYPE As Char
    Public Property ITC_DOCTYPE() As Char
        Set(ByVal value As Char)
            _ITC_DOCTYPE = value
        End Set
        Get
            Return _ITC_DOCTYPE
        End Get
    End Property


    Private _ITC_DOCNO As String = ""
    Public Property ITC_DOCNO() As String
        Set(ByVal value As String)
            _ITC_DOCNO = value
        End Set
        Get
            Return _ITC_DOCNO
        End Get
    End Property


    Private _ITC_SLNO As String = ""
    Public Property ITC_SLNO() As String
        Set(ByVal value As String)
            _ITC_SLNO = value
        End Set
        Get
            Return _ITC_SLNO
        End Get
    End Property


    ''' <summary>
    ''' With no initializer this starts as ChrW(0), not as any letter. DRC_BATCHNO and DRD_EXPDATE
    ''' are stored whatever this flag holds, because nothing here links them.
    ''' </summary>
    Private _DRC_BATCHRQD As Char
    Public Property DRC_BATCHRQD() As Char
        Set(ByVal value As Char)
            _DRC_BATCHRQD = value
        End Set
        Get
            Return _DRC_BATCHRQD
        End Get
    End Property


    Private _DRC_BATCHNO As String = ""
    Public Property DRC_BATCHNO() As String
        Set(ByVal value As String)
            _DRC_BATCHNO = value
        End Set
        Get
            Return _DRC_BATCHNO
        End Get
    End Property

    Private _DRD_EXPDATE As Date
    Public Property DRD_EXPDATE() As Date
        Set(ByVal value As Date)
            _DRD_EXPDATE = value
        End Set
        Get
            Return _DRD_EXPDATE
        End Get
    End Property

    ''' <summary>
    ''' Quantity, rate and amount are independent Doubles. For example, setting DRN_QTY to 2 and
    ''' DRN_PRATE to 15.5 leaves DRN_AMOUNT at 0 until a caller stores 31, and a binary Double
    ''' cannot hold every decimal fraction exactly.
    ''' </summary>
    Private _DRN_QTY As Double = 0
    Public Property DRN_QTY() As Double
        Set(ByVal value As Double)
            _DRN_QTY = value
        End Set
        Get
            Return _DRN_QTY
        End Get
    End Property

    Private _DRN_PRATE As Double = 0
    Public Property DRN_PRATE() As Double
        Set(ByVal value As Double)
            _DRN_PRATE = value
        End Set
        Get
            Return _DRN_PRATE
        End Get
    End Property

    Private _DRN_AMOUNT As Double = 0
    Public Property DRN_AMOUNT() As Double
        Set(ByVal value As Double)
            _DRN_AMOUNT = value
        End Set
        Get
            Return _DRN_AMOUNT
        End Get
    End Property


    ''' <summary>
    ''' This is the only Char field in the class given a default. A new line reads "N" for
    ''' DRC_CANCEL, while DRC_APPROVED and DRC_REJECTED start as ChrW(0).
    ''' </summary>
    Private _DRC_CANCEL As Char = "N"
    Public Property DRC_CANCEL() As Char
        Set(ByVal value As Char)
            _DRC_CANCEL = value
        End Set
        Get
            Return _DRC_CANCEL
        End Get
    End Property


    Private _DRC_MHCODE As String = ""
    Public Property DRC_MHCODE() As String
        Set(ByVal value As String)
            _DRC_MHCODE = value
        End Set
        Get
            Return _DRC_MHCODE
        End Get
    End Property


    Private _DRC_APPROVED As Char
    Public Property DRC_APPROVED() As Char
        Set(ByVal value As Char)
            _DRC_APPROVED = value
        End Set
        Get
            Return _DRC_APPROVED
        End Get
    End Property

    ''' <summary>
    ''' DRC_APPROVED and DRC_REJECTED are separate flags, so nothing here stops both being set at
    ''' once. Only the single DRD_APPREJDATE field follows them.
    ''' </summary>
    Private _DRC_REJECTED As Char
    Public Property DRC_REJECTED() As Char
        Set(ByVal value As Char)
            _DRC_REJECTED = value
        End Set
        Get
            Return _DRC_REJECTED
        End Get
    End Property

    Private _DRD_APPREJDATE As Date
    Public Property DRD_APPREJDATE() As Date
        Set(ByVal value As Date)
            _DRD_APPREJDATE = value
        End Set
        Get
            Return _DRD_APPREJDATE
        End Get
    End Property


    Private _DRC_APREJUSCODE As String = ""
    Public Property DRC_APREJUSCODE() As String
        Set(ByVal value As String)
            _DRC_APREJUSCODE = value
        End Set
        Get
            Return _DRC_APREJUSCODE
        End Get
    End Property
End Class
