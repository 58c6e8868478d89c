''' <summary>
''' Plain settings holder. Every property reads and writes only its own private field, with no
''' checks, conversion, events or cross-property effects. Values can therefore be assigned in any
''' order, and no setting is recalculated when another changes. Until assigned, Strings are Nothing,
''' Integers 0, Doubles 0.0 and Dates 1/1/0001 00:00:00. An unset numeric setting is
''' indistinguishable from one deliberately stored as zero.
''' </summary>
Public Class ParameterSettingsDto
    Inherits DTO

#Region "Properties"

    ''' <summary>
    ''' No uniqueness or format is enforced here. Any string, including Nothing, is accepted.
    ''' </summary>
    Private _IP_KEY As String
    ''' <summary>
    ''' The getter and setter touch only _IP_KEY, so assigning it before, after or between any other
    ''' settings gives the same result. If IP_KEY is compared with the = operator, the default
    ''' Option Compare Binary treats "a" and "A" as different, so letter case matters wherever it is
    ''' matched.
    ''' </summary>
    Public Property IP_KEY() As String
        Get
            ' The stored string reference is returned as it is. .NET strings are immutable, so
            ' nothing a caller does with the returned value can change this setting. Only a new
            ' assignment replaces it.
            Return _IP_KEY
        End Get
        Set(ByVal Value As String)
            ' Stored exactly as given: no trimming, no upper-casing and no default for Nothing. In
            ' VB, Nothing = "" is True with the = operator. Calling .Length or .Trim on a Nothing
            ' value throws NullReferenceException, so code reading these String settings must
            ' allow for Nothing.
            _IP_KEY = Value
        End Set
    End Property

    ''' <summary>
    ''' Like every String setting here, OU_CODE starts as Nothing rather than "".
    ''' String.IsNullOrEmpty treats the two alike. An Is Nothing test is True only while the
    ''' property is unassigned or was last set to Nothing.
    ''' </summary>
    Private _OU_CODE As String
    Public Property OU_CODE() As String
        Get
            Return _OU_CODE
        End Get
        Set(ByVal Value As String)
            _OU_CODE = Value
        End Set
    End Property

    ''' <summary>
    ''' Because code settings are held as String, leading zeros and letters survive. "007" reads
    ''' back as "007", whereas the same input stored in an Integer property would read back as 7.
    ''' </summary>
    Private _IPC_VSCODE As String
    Public Property IPC_VSCODE() As String
        Get
            Return _IPC_VSCODE
        End Get
        Set(ByVal Value As String)
            ' No length limit is applied here. Text of any size is held in full, so any limit has
            ' to be enforced by the code that saves or prints this value.
            _IPC_VSCODE = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_NUCODE and IPC_VSCODE have separate fields. Giving both the same text is accepted, and
    ''' no duplicate is detected.
    ''' </summary>
    Private _IPC_NUCODE As String
    Public Property IPC_NUCODE() As String
        Get
            Return _IPC_NUCODE
        End Get
        Set(ByVal Value As String)
            _IPC_NUCODE = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_CHIEF, IPC_1STASST, IPC_2NDASST, IPC_3RDASST and IPC_GUEST are five separate String
    ''' fields. Nothing requires them to differ, and setting one of them to Nothing leaves the other
    ''' four as they were.
    ''' </summary>
    Private _IPC_CHIEF As String
    Public Property IPC_CHIEF() As String
        Get
            Return _IPC_CHIEF
        End Get
        Set(ByVal Value As String)
            _IPC_CHIEF = Value
        End Set
    End Property

    Private _IPC_1STASST As String
    Public Property IPC_1STASST() As String
        Get
            Return _IPC_1STASST
        End Get
        Set(ByVal Value As String)
            ' Whitespace is kept as given. " A1" and "A1" are stored as different values, and an =
            ' comparison sees them as unequal unless the reader trims first.
            _IPC_1STASST = Value
        End Set
    End Property

    Private _IPC_2NDASST As String
    Public Property IPC_2NDASST() As String
        Get
            Return _IPC_2NDASST
        End Get
        Set(ByVal Value As String)
            _IPC_2NDASST = Value
        End Set
    End Property

    Private _IPC_3RDASST As String
    Public Property IPC_3RDASST() As String
        Get
            Return _IPC_3RDASST
        End Get
        Set(ByVal Value As String)
            _IPC_3RDASST = Value
        End Set
    End Property

    Private _IPC_GUEST As String
    Public Property IPC_GUEST() As String
        Get
            Return _IPC_GUEST
        End Get
        Set(ByVal Value As String)
            _IPC_GUEST = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_ANEST has no link to IPC_ANEST2 or IPC_ANAES_FINAL further down. Setting any one of the
    ''' three never fills, clears or checks the others.
    ''' </summary>
    Private _IPC_ANEST As String
    Public Property IPC_ANEST() As String
        Get
            Return _IPC_ANEST
        End Get
        Set(ByVal Value As String)
            _IPC_ANEST = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_ANSPCODE is kept apart from IPC_ANEST. Changing either leaves the other holding its last
    ''' assigned value, which may be Nothing.
    ''' </summary>
    Private _IPC_ANSPCODE As String
    Public Property IPC_ANSPCODE() As String
        Get
            Return _IPC_ANSPCODE
        End Get
        Set(ByVal Value As String)
            _IPC_ANSPCODE = Value
        End Set
    End Property

    Private _IPC_MEDCCODE As String
    Public Property IPC_MEDCCODE() As String
        Get
            Return _IPC_MEDCCODE
        End Get
        Set(ByVal Value As String)
            _IPC_MEDCCODE = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_MEDICINE and IPC_MEDCCODE are unrelated fields here, and neither is derived from the
    ''' other.
    ''' </summary>
    Private _IPC_MEDICINE As String
    Public Property IPC_MEDICINE() As String
        Get
            Return _IPC_MEDICINE
        End Get
        Set(ByVal Value As String)
            _IPC_MEDICINE = Value
        End Set
    End Property

    Private _IPC_BILLSEP As String
    Public Property IPC_BILLSEP() As String
        Get
            Return _IPC_BILLSEP
        End Get
        Set(ByVal Value As String)
            ' Any text is accepted, including a multi-character string or Nothing. A reader that
            ' indexes the first character of this value must first make sure it is neither Nothing
            ' nor empty.
            _IPC_BILLSEP = Value
        End Set
    End Property

    ''' <summary>
    ''' Date is a value type, so assigning Nothing stores 1/1/0001 00:00:00 rather than an empty
    ''' value. An unset date and that minimum date read the same. The same holds for IPD_BEDDATE and
    ''' IPD_REDDATE.
    ''' </summary>
    Private _IPD_WDATE As Date
    ''' <summary>
    ''' Date is an immutable structure. Calling AddDays or similar on the returned value produces a
    ''' new Date and leaves this setting unchanged until the result is assigned back.
    ''' </summary>
    Public Property IPD_WDATE() As Date
        Get
            Return _IPD_WDATE
        End Get
        Set(ByVal Value As Date)
            ' The assigned Date keeps its time of day and its Kind. A value carrying 10:30 reads
            ' back as 10:30 and is not trimmed to midnight.
            _IPD_WDATE = Value
        End Set
    End Property

    ''' <summary>
    ''' 32-bit Integer counter holding values up to 2,147,483,647. This property only stores the
    ''' number; nothing in this class advances it. Setting one of the IPN_ number properties never
    ''' changes any of the others.
    ''' </summary>
    Private _IPN_CASH As Integer
    ''' <summary>
    ''' With VB's default integer overflow checking, an expression such as IPN_CASH + 1 evaluated
    ''' when the value is 2,147,483,647 throws OverflowException instead of wrapping to a negative
    ''' number.
    ''' </summary>
    Public Property IPN_CASH() As Integer
        Get
            Return _IPN_CASH
        End Get
        Set(ByVal Value As Integer)
            _IPN_CASH = Value
        End Set
    End Property

    Private _IPN_CREDIT As Integer
    ''' <summary>
    ''' IPN_CREDIT, IPN_CASH and IPN_COMPLI each have their own field. Two of them holding the same
    ''' number is allowed and goes unnoticed here.
    ''' </summary>
    Public Property IPN_CREDIT() As Integer
        Get
            Return _IPN_CREDIT
        End Get
        Set(ByVal Value As Integer)
            _IPN_CREDIT = Value
        End Set
    End Property

    Private _IPN_COMPLI As Integer
    Public Property IPN_COMPLI() As Integer
        Get
            Return _IPN_COMPLI
        End Get
        Set(ByVal Value As Integer)
            _IPN_COMPLI = Value
        End Set
    End Property

    Private _IPN_BILLNO As Integer
    ''' <summary>
    ''' A lower value than the current one is accepted. For example, setting 90 after 100 stores 90,
    ''' because nothing here keeps the number from moving backwards.
    ''' </summary>
    Public Property IPN_BILLNO() As Integer
        Get
            Return _IPN_BILLNO
        End Get
        Set(ByVal Value As Integer)
            _IPN_BILLNO = Value
        End Set
    End Property

    Private _IPN_RECP As Integer
    ''' <summary>
    ''' IPN_RECP, IPN_REC and IPN_OLDRECP are three distinct Integers. Assigning IPN_RECP never
    ''' copies its earlier value into IPN_OLDRECP or IPN_REC.
    ''' </summary>
    Public Property IPN_RECP() As Integer
        Get
            Return _IPN_RECP
        End Get
        Set(ByVal Value As Integer)
            _IPN_RECP = Value
        End Set
    End Property

    Private _IPN_REC As Integer
    Public Property IPN_REC() As Integer
        Get
            Return _IPN_REC
        End Get
        Set(ByVal Value As Integer)
            _IPN_REC = Value
        End Set
    End Property

    Private _IPN_REFU As Integer
    ''' <summary>
    ''' Negative numbers are stored unchanged: -5 reads back as -5.
    ''' </summary>
    Public Property IPN_REFU() As Integer
        Get
            Return _IPN_REFU
        End Get
        Set(ByVal Value As Integer)
            _IPN_REFU = Value
        End Set
    End Property

    Private _IPN_IPNO As Integer
    ''' <summary>
    ''' IPN_IPNO is the Integer one of three similarly named settings. IPC_IPNO holds text and
    ''' IPD_LASTIPNUMBER holds a Double, and writing any of the three leaves the others untouched.
    ''' </summary>
    Public Property IPN_IPNO() As Integer
        Get
            Return _IPN_IPNO
        End Get
        Set(ByVal Value As Integer)
            ' A caller holding text must convert it first. CInt("00125") gives 125, so the leading
            ' zeros are lost here and can be kept only in a String property.
            _IPN_IPNO = Value
        End Set
    End Property

    Private _IPN_PETTYNO As Integer
    ''' <summary>
    ''' Because an unloaded value is 0, adding 1 to it gives 1, which cannot be told apart from a
    ''' genuinely stored first number.
    ''' </summary>
    Public Property IPN_PETTYNO() As Integer
        Get
            Return _IPN_PETTYNO
        End Get
        Set(ByVal Value As Integer)
            _IPN_PETTYNO = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_BED is text with no link to IPD_BEDDATE, IPN_BEDSKFW or IPN_BEDSKBK.
    ''' </summary>
    Private _IPC_BED As String
    Public Property IPC_BED() As String
        Get
            Return _IPC_BED
        End Get
        Set(ByVal Value As String)
            _IPC_BED = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_PHARMACY, IPC_PHCODE, IPC_PARTPH and IPC_PART_PHARMACY are four separate Strings.
    ''' Setting any one never updates the other three.
    ''' </summary>
    Private _IPC_PHARMACY As String
    Public Property IPC_PHARMACY() As String
        Get
            Return _IPC_PHARMACY
        End Get
        Set(ByVal Value As String)
            _IPC_PHARMACY = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_BILL, IPC_BLCODE, IPC_BILLCODE and IPC_BILLSEP each keep their own text, and none is
    ''' built from the others.
    ''' </summary>
    Private _IPC_BILL As String
    Public Property IPC_BILL() As String
        Get
            Return _IPC_BILL
        End Get
        Set(ByVal Value As String)
            _IPC_BILL = Value
        End Set
    End Property

    Private _IPC_PHCODE As String
    Public Property IPC_PHCODE() As String
        Get
            Return _IPC_PHCODE
        End Get
        Set(ByVal Value As String)
            _IPC_PHCODE = Value
        End Set
    End Property

    Private _IPC_BLCODE As String
    Public Property IPC_BLCODE() As String
        Get
            Return _IPC_BLCODE
        End Get
        Set(ByVal Value As String)
            _IPC_BLCODE = Value
        End Set
    End Property

    ''' <summary>
    ''' Held as text, so a leading zero or a separator character in the stored number is kept
    ''' exactly as assigned.
    ''' </summary>
    Private _IPC_TELEPHONE As String
    Public Property IPC_TELEPHONE() As String
        Get
            Return _IPC_TELEPHONE
        End Get
        Set(ByVal Value As String)
            _IPC_TELEPHONE = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_TLCODE is stored apart from IPC_TELEPHONE and IPC_TELEENABLE, and no consistency between
    ''' them is checked.
    ''' </summary>
    Private _IPC_TLCODE As String
    Public Property IPC_TLCODE() As String
        Get
            Return _IPC_TLCODE
        End Get
        Set(ByVal Value As String)
            _IPC_TLCODE = Value
        End Set
    End Property

    Private _IPC_SURGERY As String
    Public Property IPC_SURGERY() As String
        Get
            Return _IPC_SURGERY
        End Get
        Set(ByVal Value As String)
            _IPC_SURGERY = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept as text, so any arithmetic on IPC_BRNO needs an explicit conversion by the reader.
    ''' </summary>
    Private _IPC_BRNO As String
    Public Property IPC_BRNO() As String
        Get
            Return _IPC_BRNO
        End Get
        Set(ByVal Value As String)
            _IPC_BRNO = Value
        End Set
    End Property

    ''' <summary>
    ''' IPN_PART (Integer) and IPC_PART (String) are unrelated fields here. Neither is derived from
    ''' the other.
    ''' </summary>
    Private _IPN_PART As Integer
    Public Property IPN_PART() As Integer
        Get
            Return _IPN_PART
        End Get
        Set(ByVal Value As Integer)
            ' A caller filling IPN_PART from IPC_PART with CInt gets 0 from Nothing. Text such as
            ' "A" makes CInt throw InvalidCastException.
            _IPN_PART = Value
        End Set
    End Property

    Private _IPC_CODENTRY As String
    Public Property IPC_CODENTRY() As String
        Get
            Return _IPC_CODENTRY
        End Get
        Set(ByVal Value As String)
            _IPC_CODENTRY = Value
        End Set
    End Property

    Private _IPC_THER As String
    Public Property IPC_THER() As String
        Get
            Return _IPC_THER
        End Get
        Set(ByVal Value As String)
            _IPC_THER = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_OPER and IPC_OPER_FINAL are independent. Either one can be Nothing while the other holds
    ''' text.
    ''' </summary>
    Private _IPC_OPER As String
    Public Property IPC_OPER() As String
        Get
            Return _IPC_OPER
        End Get
        Set(ByVal Value As String)
            _IPC_OPER = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_ITEMCODE is separate from IPC_ITEMDETAILS and IPC_AVOIDITEM.
    ''' </summary>
    Private _IPC_ITEMCODE As String
    Public Property IPC_ITEMCODE() As String
        Get
            Return _IPC_ITEMCODE
        End Get
        Set(ByVal Value As String)
            _IPC_ITEMCODE = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored separately from BLN_ARNO. Assigning this property does not change BLN_ARNO.
    ''' </summary>
    Private _IPN_ARNO As Integer
    Public Property IPN_ARNO() As Integer
        Get
            Return _IPN_ARNO
        End Get
        Set(ByVal Value As Integer)
            _IPN_ARNO = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer with no range check, and not compared with IPN_FORWARD.
    ''' </summary>
    Private _IPN_BACKWARD As Integer
    Public Property IPN_BACKWARD() As Integer
        Get
            Return _IPN_BACKWARD
        End Get
        Set(ByVal Value As Integer)
            _IPN_BACKWARD = Value
        End Set
    End Property

    ''' <summary>
    ''' For example, IPN_BACKWARD 30 and IPN_FORWARD -5 are both accepted and read back unchanged.
    ''' </summary>
    Private _IPN_FORWARD As Integer
    Public Property IPN_FORWARD() As Integer
        Get
            Return _IPN_FORWARD
        End Get
        Set(ByVal Value As Integer)
            _IPN_FORWARD = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_PREPRBILL, PREPRINT and IPC_PREPRINTRECPT are three separate settings. A reader must
    ''' pick the one it means, because setting one never sets the others.
    ''' </summary>
    Private _IPC_PREPRBILL As String
    Public Property IPC_PREPRBILL() As String
        Get
            Return _IPC_PREPRBILL
        End Get
        Set(ByVal Value As String)
            _IPC_PREPRBILL = Value
        End Set
    End Property

    Private _IPC_RECORDPR As String
    Public Property IPC_RECORDPR() As String
        Get
            Return _IPC_RECORDPR
        End Get
        Set(ByVal Value As String)
            _IPC_RECORDPR = Value
        End Set
    End Property

    Private _IPC_ADVINC As String
    Public Property IPC_ADVINC() As String
        Get
            Return _IPC_ADVINC
        End Get
        Set(ByVal Value As String)
            _IPC_ADVINC = Value
        End Set
    End Property

    Private _IPC_SERMULT As String
    Public Property IPC_SERMULT() As String
        Get
            Return _IPC_SERMULT
        End Get
        Set(ByVal Value As String)
            _IPC_SERMULT = Value
        End Set
    End Property

    ''' <summary>
    ''' IPN_RECPORT (Integer) and IPC_RECPORT (String) have separate backing fields. Writing one
    ''' never updates the other, so the two can disagree.
    ''' </summary>
    Private _IPN_RECPORT As Integer
    ''' <summary>
    ''' A value of 0 is both the default and a storable setting, so a reader cannot tell whether
    ''' this port number was ever assigned.
    ''' </summary>
    Public Property IPN_RECPORT() As Integer
        Get
            Return _IPN_RECPORT
        End Get
        Set(ByVal Value As Integer)
            _IPN_RECPORT = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_DISBILL is kept apart from IPC_DISBILL_FIRSTRMCATG. Neither value is checked against the
    ''' other.
    ''' </summary>
    Private _IPC_DISBILL As String
    Public Property IPC_DISBILL() As String
        Get
            Return _IPC_DISBILL
        End Get
        Set(ByVal Value As String)
            _IPC_DISBILL = Value
        End Set
    End Property

    Private _IPC_ADVREC As String
    Public Property IPC_ADVREC() As String
        Get
            Return _IPC_ADVREC
        End Get
        Set(ByVal Value As String)
            _IPC_ADVREC = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_ANSHOUR is a String, while IPN_GRACEHOUR and IPN_REIPHOURS are Integers. Arithmetic on
    ''' it needs conversion: CInt("2.5") gives 2 and CInt("3.5") gives 4, because halves go to the
    ''' even number.
    ''' </summary>
    Private _IPC_ANSHOUR As String
    Public Property IPC_ANSHOUR() As String
        Get
            Return _IPC_ANSHOUR
        End Get
        Set(ByVal Value As String)
            _IPC_ANSHOUR = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_FIXHEAD, DISFIXHEAD, IPC_ALLHEAD and IPC_CATHEAD each hold their own text with no shared
    ''' storage.
    ''' </summary>
    Private _IPC_FIXHEAD As String
    Public Property IPC_FIXHEAD() As String
        Get
            Return _IPC_FIXHEAD
        End Get
        Set(ByVal Value As String)
            _IPC_FIXHEAD = Value
        End Set
    End Property

    ''' <summary>
    ''' IPN_ADVFORM, IPN_BILLFORM, IPN_RECFORM, IPC_RECFORM and APPROXIMATE_FORM are five unrelated
    ''' Integers. Setting one to, for example, 2 leaves each of the others at its own value.
    ''' </summary>
    Private _IPN_ADVFORM As Integer
    Public Property IPN_ADVFORM() As Integer
        Get
            Return _IPN_ADVFORM
        End Get
        Set(ByVal Value As Integer)
            _IPN_ADVFORM = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given. IPN_ADVBACK and IPN_ADVFOR are not related by any check here.
    ''' </summary>
    Private _IPN_ADVBACK As Integer
    Public Property IPN_ADVBACK() As Integer
        Get
            Return _IPN_ADVBACK
        End Get
        Set(ByVal Value As Integer)
            _IPN_ADVBACK = Value
        End Set
    End Property

    ''' <summary>
    ''' For example, IPN_ADVBACK 7 and IPN_ADVFOR 0 are stored exactly so. No rule requires a
    ''' nonzero value or any order between them.
    ''' </summary>
    Private _IPN_ADVFOR As Integer
    Public Property IPN_ADVFOR() As Integer
        Get
            Return _IPN_ADVFOR
        End Get
        Set(ByVal Value As Integer)
            _IPN_ADVFOR = Value
        End Set
    End Property

    ''' <summary>
    ''' Free text of any length. An empty string and Nothing are both accepted and stored as given.
    ''' </summary>
    Private _IPC_ADVDESC As String
    Public Property IPC_ADVDESC() As String
        Get
            Return _IPC_ADVDESC
        End Get
        Set(ByVal Value As String)
            _IPC_ADVDESC = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer despite the IPC_ prefix, like IPC_BlockLimt, IPC_ROUND and IPC_RECFORM. This class
    ''' never compares IPC_AlertLimt with IPC_BlockLimt. Any ordering between the two, such as alert
    ''' below block, is kept only by whoever sets them.
    ''' </summary>
    Private _IPC_AlertLimt As Integer
    Public Property IPC_AlertLimt() As Integer
        Get
            Return _IPC_AlertLimt
        End Get
        Set(ByVal Value As Integer)
            _IPC_AlertLimt = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting IPC_BlockLimt to 100 while IPC_AlertLimt holds 500 leaves both numbers exactly as
    ''' written.
    ''' </summary>
    Private _IPC_BlockLimt As Integer
    Public Property IPC_BlockLimt() As Integer
        Get
            Return _IPC_BlockLimt
        End Get
        Set(ByVal Value As Integer)
            _IPC_BlockLimt = Value
        End Set
    End Property

    Private _IPN_BILLFORM As Integer
    Public Property IPN_BILLFORM() As Integer
        Get
            Return _IPN_BILLFORM
        End Get
        Set(ByVal Value As Integer)
            _IPN_BILLFORM = Value
        End Set
    End Property

    ''' <summary>
    ''' A switch-like String, like IPC_AVOIDITEM. "Y" and "y" are different values under the default
    ''' binary string comparison.
    ''' </summary>
    Private _IPC_NAMEEDIT As String
    Public Property IPC_NAMEEDIT() As String
        Get
            Return _IPC_NAMEEDIT
        End Get
        Set(ByVal Value As String)
            _IPC_NAMEEDIT = Value
        End Set
    End Property

    Private _IPC_AVOIDITEM As String
    Public Property IPC_AVOIDITEM() As String
        Get
            Return _IPC_AVOIDITEM
        End Get
        Set(ByVal Value As String)
            _IPC_AVOIDITEM = Value
        End Set
    End Property

    ''' <summary>
    ''' IPN_RECFORM and IPC_RECFORM are both Integer but are stored apart. Setting one leaves the
    ''' other at its previous value, or 0 if never set.
    ''' </summary>
    Private _IPN_RECFORM As Integer
    Public Property IPN_RECFORM() As Integer
        Get
            Return _IPN_RECFORM
        End Get
        Set(ByVal Value As Integer)
            _IPN_RECFORM = Value
        End Set
    End Property

    Private _IPC_ALLHEAD As String
    Public Property IPC_ALLHEAD() As String
        Get
            Return _IPC_ALLHEAD
        End Get
        Set(ByVal Value As String)
            _IPC_ALLHEAD = Value
        End Set
    End Property

    ''' <summary>
    ''' Whole days only. If passed to Date.AddDays, which takes a Double, the value needs no
    ''' conversion, and a negative number moves the date backwards.
    ''' </summary>
    Private _IPN_DAYS As Integer
    Public Property IPN_DAYS() As Integer
        Get
            Return _IPN_DAYS
        End Get
        Set(ByVal Value As Integer)
            _IPN_DAYS = Value
        End Set
    End Property

    Private _IPC_TMPADV As String
    Public Property IPC_TMPADV() As String
        Get
            Return _IPC_TMPADV
        End Get
        Set(ByVal Value As String)
            _IPC_TMPADV = Value
        End Set
    End Property

    ''' <summary>
    ''' Text, not a Date, unlike the IPD_ properties. Nothing here parses or checks the format, so
    ''' readers get exactly the string that was written.
    ''' </summary>
    Private _IPC_MODIDATE As String
    Public Property IPC_MODIDATE() As String
        Get
            Return _IPC_MODIDATE
        End Get
        Set(ByVal Value As String)
            ' If a reader converts this text with CDate, the result follows the current culture's
            ' date format, and text that does not parse makes CDate throw InvalidCastException.
            _IPC_MODIDATE = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_PARTBILLADV, IPC_PARTRECEIPT, IPC_PARTBL and IPC_PARTPH are four separate Strings with
    ''' no link between them.
    ''' </summary>
    Private _IPC_PARTBILLADV As String
    Public Property IPC_PARTBILLADV() As String
        Get
            Return _IPC_PARTBILLADV
        End Get
        Set(ByVal Value As String)
            _IPC_PARTBILLADV = Value
        End Set
    End Property

    ''' <summary>
    ''' Independent of IPC_ASSTREQD. The two names differ only by the underscore and keep separate
    ''' values.
    ''' </summary>
    Private _IPC_ASST_REQD As String
    Public Property IPC_ASST_REQD() As String
        Get
            Return _IPC_ASST_REQD
        End Get
        Set(ByVal Value As String)
            _IPC_ASST_REQD = Value
        End Set
    End Property

    Private _IPC_PARTRECEIPT As String
    Public Property IPC_PARTRECEIPT() As String
        Get
            Return _IPC_PARTRECEIPT
        End Get
        Set(ByVal Value As String)
            _IPC_PARTRECEIPT = Value
        End Set
    End Property

    ''' <summary>
    ''' Comparing two Dates with = compares them down to the tick, so two values on the same day
    ''' with different times are unequal. Comparing their .Date parts ignores the time.
    ''' </summary>
    Private _IPD_BEDDATE As Date
    Public Property IPD_BEDDATE() As Date
        Get
            Return _IPD_BEDDATE
        End Get
        Set(ByVal Value As Date)
            _IPD_BEDDATE = Value
        End Set
    End Property

    Private _IPC_BILLCODE As String
    Public Property IPC_BILLCODE() As String
        Get
            Return _IPC_BILLCODE
        End Get
        Set(ByVal Value As String)
            _IPC_BILLCODE = Value
        End Set
    End Property

    ''' <summary>
    ''' IPN_BILLHO is an Integer stored as given. Zero and negative numbers are accepted.
    ''' </summary>
    Private _IPN_BILLHO As Integer
    Public Property IPN_BILLHO() As Integer
        Get
            Return _IPN_BILLHO
        End Get
        Set(ByVal Value As Integer)
            _IPN_BILLHO = Value
        End Set
    End Property

    Private _IPC_ITEMDETAILS As String
    Public Property IPC_ITEMDETAILS() As String
        Get
            Return _IPC_ITEMDETAILS
        End Get
        Set(ByVal Value As String)
            _IPC_ITEMDETAILS = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigning IPN_RECP leaves this value untouched. Any copy between the two has to be made by
    ''' the caller.
    ''' </summary>
    Private _IPN_OLDRECP As Integer
    Public Property IPN_OLDRECP() As Integer
        Get
            Return _IPN_OLDRECP
        End Get
        Set(ByVal Value As Integer)
            _IPN_OLDRECP = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer hours with no range check. Negative values and 0 are stored as given, like
    ''' IPN_REIPHOURS and IPN_IDLETIME.
    ''' </summary>
    Private _IPN_GRACEHOUR As Integer
    Public Property IPN_GRACEHOUR() As Integer
        Get
            Return _IPN_GRACEHOUR
        End Get
        Set(ByVal Value As Integer)
            ' For example, assigning -2 stores -2. No clamping to zero takes place.
            _IPN_GRACEHOUR = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_SURGERY_FEE_IN_BILL is independent of IPC_SURGERY and of IPC_DOCVISIT_FEE_IN_BILL.
    ''' </summary>
    Private _IPC_SURGERY_FEE_IN_BILL As String
    Public Property IPC_SURGERY_FEE_IN_BILL() As String
        Get
            Return _IPC_SURGERY_FEE_IN_BILL
        End Get
        Set(ByVal Value As String)
            _IPC_SURGERY_FEE_IN_BILL = Value
        End Set
    End Property

    Private _IPC_BIRTHDET As String
    Public Property IPC_BIRTHDET() As String
        Get
            Return _IPC_BIRTHDET
        End Get
        Set(ByVal Value As String)
            _IPC_BIRTHDET = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_ANAES_FINAL and IPC_OPER_FINAL are separate Strings, each unrelated to the matching
    ''' non-_FINAL property.
    ''' </summary>
    Private _IPC_ANAES_FINAL As String
    Public Property IPC_ANAES_FINAL() As String
        Get
            Return _IPC_ANAES_FINAL
        End Get
        Set(ByVal Value As String)
            _IPC_ANAES_FINAL = Value
        End Set
    End Property

    Private _IPC_OPER_FINAL As String
    Public Property IPC_OPER_FINAL() As String
        Get
            Return _IPC_OPER_FINAL
        End Get
        Set(ByVal Value As String)
            _IPC_OPER_FINAL = Value
        End Set
    End Property

    Private _IPC_ACCEPTAUTHORITY As String
    Public Property IPC_ACCEPTAUTHORITY() As String
        Get
            Return _IPC_ACCEPTAUTHORITY
        End Get
        Set(ByVal Value As String)
            _IPC_ACCEPTAUTHORITY = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_MODIFYRATE_SERVICE, IPC_MODIFYRATE_SURGERY and IPC_MODIFYRATE_VISIT are three
    ''' independent values. Setting one never sets a default for the other two.
    ''' </summary>
    Private _IPC_MODIFYRATE_SERVICE As String
    Public Property IPC_MODIFYRATE_SERVICE() As String
        Get
            Return _IPC_MODIFYRATE_SERVICE
        End Get
        Set(ByVal Value As String)
            _IPC_MODIFYRATE_SERVICE = Value
        End Set
    End Property

    Private _IPC_MODIFYRATE_SURGERY As String
    Public Property IPC_MODIFYRATE_SURGERY() As String
        Get
            Return _IPC_MODIFYRATE_SURGERY
        End Get
        Set(ByVal Value As String)
            _IPC_MODIFYRATE_SURGERY = Value
        End Set
    End Property

    Private _IPC_MODIFYRATE_VISIT As String
    Public Property IPC_MODIFYRATE_VISIT() As String
        Get
            Return _IPC_MODIFYRATE_VISIT
        End Get
        Set(ByVal Value As String)
            _IPC_MODIFYRATE_VISIT = Value
        End Set
    End Property

    ''' <summary>
    ''' Separate storage from IPC_ASST_REQD. Both can hold different values at once.
    ''' </summary>
    Private _IPC_ASSTREQD As String
    Public Property IPC_ASSTREQD() As String
        Get
            Return _IPC_ASSTREQD
        End Get
        Set(ByVal Value As String)
            _IPC_ASSTREQD = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored independently of IPN_ARNO.
    ''' </summary>
    Private _BLN_ARNO As Integer
    Public Property BLN_ARNO() As Integer
        Get
            Return _BLN_ARNO
        End Get
        Set(ByVal Value As Integer)
            _BLN_ARNO = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given. IPN_STKFORW and IPN_STKBACK are not checked against each other.
    ''' </summary>
    Private _IPN_STKFORW As Integer
    Public Property IPN_STKFORW() As Integer
        Get
            Return _IPN_STKFORW
        End Get
        Set(ByVal Value As Integer)
            _IPN_STKFORW = Value
        End Set
    End Property

    ''' <summary>
    ''' For example, IPN_STKFORW 10 and IPN_STKBACK 10 are both accepted. So are -1 and 0.
    ''' </summary>
    Private _IPN_STKBACK As Integer
    Public Property IPN_STKBACK() As Integer
        Get
            Return _IPN_STKBACK
        End Get
        Set(ByVal Value As Integer)
            _IPN_STKBACK = Value
        End Set
    End Property

    Private _PREPRINT As String
    Public Property PREPRINT() As String
        Get
            Return _PREPRINT
        End Get
        Set(ByVal Value As String)
            _PREPRINT = Value
        End Set
    End Property

    ''' <summary>
    ''' Like IPD_BEDDATE, the unset value is the earliest Date. Subtracting it from a current Date
    ''' yields a span of hundreds of thousands of days, so a reader doing date arithmetic must first
    ''' test for Date.MinValue.
    ''' </summary>
    Private _IPD_REDDATE As Date
    Public Property IPD_REDDATE() As Date
        Get
            Return _IPD_REDDATE
        End Get
        Set(ByVal Value As Date)
            _IPD_REDDATE = Value
        End Set
    End Property

    Private _PTN_SELECTION As String
    Public Property PTN_SELECTION() As String
        Get
            Return _PTN_SELECTION
        End Get
        Set(ByVal Value As String)
            _PTN_SELECTION = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_BARCODEPORT is a String, like IPN_ADVPORT and IPN_BILLPORT, while IPN_RECPORT is an
    ''' Integer. Comparing port settings of different types needs an explicit conversion.
    ''' </summary>
    Private _IPC_BARCODEPORT As String
    Public Property IPC_BARCODEPORT() As String
        Get
            Return _IPC_BARCODEPORT
        End Get
        Set(ByVal Value As String)
            _IPC_BARCODEPORT = Value
        End Set
    End Property

    Private _IPC_BARCODEPRINT As String
    Public Property IPC_BARCODEPRINT() As String
        Get
            Return _IPC_BARCODEPRINT
        End Get
        Set(ByVal Value As String)
            _IPC_BARCODEPRINT = Value
        End Set
    End Property

    Private _IPC_COLLBILL As String
    Public Property IPC_COLLBILL() As String
        Get
            Return _IPC_COLLBILL
        End Get
        Set(ByVal Value As String)
            _IPC_COLLBILL = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_CANTEEN and IPC_CANTEENCODE are stored separately. A value in one implies nothing about
    ''' the other.
    ''' </summary>
    Private _IPC_CANTEEN As String
    Public Property IPC_CANTEEN() As String
        Get
            Return _IPC_CANTEEN
        End Get
        Set(ByVal Value As String)
            _IPC_CANTEEN = Value
        End Set
    End Property

    Private _IPC_CANTEENCODE As String
    Public Property IPC_CANTEENCODE() As String
        Get
            Return _IPC_CANTEENCODE
        End Get
        Set(ByVal Value As String)
            _IPC_CANTEENCODE = Value
        End Set
    End Property

    Private _IPC_CATHEAD As String
    Public Property IPC_CATHEAD() As String
        Get
            Return _IPC_CATHEAD
        End Get
        Set(ByVal Value As String)
            _IPC_CATHEAD = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_RNDTYPE accepts any text, and nothing here checks it against IPC_ROUND or any list of
    ''' allowed values.
    ''' </summary>
    Private _IPC_RNDTYPE As String
    Public Property IPC_RNDTYPE() As String
        Get
            Return _IPC_RNDTYPE
        End Get
        Set(ByVal Value As String)
            _IPC_RNDTYPE = Value
        End Set
    End Property

    ''' <summary>
    ''' Separate from IPC_RNDTYPE, which is a String. Changing one does not reset or validate the
    ''' other.
    ''' </summary>
    Private _IPC_ROUND As Integer
    Public Property IPC_ROUND() As Integer
        Get
            Return _IPC_ROUND
        End Get
        Set(ByVal Value As Integer)
            _IPC_ROUND = Value
        End Set
    End Property

    ''' <summary>
    ''' String, while IPN_PART is an Integer. Neither is copied into the other.
    ''' </summary>
    Private _IPC_PART As String
    Public Property IPC_PART() As String
        Get
            Return _IPC_PART
        End Get
        Set(ByVal Value As String)
            _IPC_PART = Value
        End Set
    End Property

    ''' <summary>
    ''' Declared as Double, while IPN_IPNO is an Integer. A Double holds whole numbers exactly only
    ''' up to 2^53 = 9,007,199,254,740,992. Above that, neighbouring values merge:
    ''' 9,007,199,254,740,993 is stored as 9,007,199,254,740,992. Any value within Integer range (up
    ''' to 2,147,483,647) round-trips without loss, so copying IPN_IPNO here and back keeps the
    ''' number.
    ''' </summary>
    Private _IPD_LASTIPNUMBER As Double
    Public Property IPD_LASTIPNUMBER() As Double
        Get
            Return _IPD_LASTIPNUMBER
        End Get
        Set(ByVal Value As Double)
            ' Double.NaN and the infinities are accepted. NaN = NaN is False, so a stored NaN
            ' never matches itself in an equality test. Converting back with CInt rounds half to
            ' even, turning 12.5 into 12, and throws OverflowException above 2,147,483,647.
            _IPD_LASTIPNUMBER = Value
        End Set
    End Property

    Private _DISFIXHEAD As String
    Public Property DISFIXHEAD() As String
        Get
            Return _DISFIXHEAD
        End Get
        Set(ByVal Value As String)
            _DISFIXHEAD = Value
        End Set
    End Property

    ''' <summary>
    ''' Text form of the number, so "0042" is kept as written. Matching it with IPN_IPNO needs a
    ''' conversion, and CStr(42) gives "42", which does not equal "0042".
    ''' </summary>
    Private _IPC_IPNO As String
    Public Property IPC_IPNO() As String
        Get
            Return _IPC_IPNO
        End Get
        Set(ByVal Value As String)
            _IPC_IPNO = Value
        End Set
    End Property

    Private _IPC_SPLIBILL As String
    Public Property IPC_SPLIBILL() As String
        Get
            Return _IPC_SPLIBILL
        End Get
        Set(ByVal Value As String)
            _IPC_SPLIBILL = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_ANEST2 is independent of IPC_ANEST. Either can be Nothing while the other is set.
    ''' </summary>
    Private _IPC_ANEST2 As String
    Public Property IPC_ANEST2() As String
        Get
            Return _IPC_ANEST2
        End Get
        Set(ByVal Value As String)
            _IPC_ANEST2 = Value
        End Set
    End Property

    Private _IPC_DOCVISIT_FEE_IN_BILL As String
    Public Property IPC_DOCVISIT_FEE_IN_BILL() As String
        Get
            Return _IPC_DOCVISIT_FEE_IN_BILL
        End Get
        Set(ByVal Value As String)
            _IPC_DOCVISIT_FEE_IN_BILL = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_DOC_VS_CODE, IPC_VSCODE and IPC_CROSSVSCODE are three separate Strings. Matching or
    ''' differing values are not checked.
    ''' </summary>
    Private _IPC_DOC_VS_CODE As String
    Public Property IPC_DOC_VS_CODE() As String
        Get
            Return _IPC_DOC_VS_CODE
        End Get
        Set(ByVal Value As String)
            _IPC_DOC_VS_CODE = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer with no range check. 0 is both the unset value and a storable setting.
    ''' </summary>
    Private _APPROXIMATE_FORM As Integer
    Public Property APPROXIMATE_FORM() As Integer
        Get
            Return _APPROXIMATE_FORM
        End Get
        Set(ByVal Value As Integer)
            _APPROXIMATE_FORM = Value
        End Set
    End Property

    ''' <summary>
    ''' The path is stored as text without checking that it exists or is well formed. File APIs
    ''' resolve a relative path against the process's current directory when it is used.
    ''' </summary>
    Private _IPC_CHECKOUTPATH As String
    Public Property IPC_CHECKOUTPATH() As String
        Get
            Return _IPC_CHECKOUTPATH
        End Get
        Set(ByVal Value As String)
            _IPC_CHECKOUTPATH = Value
        End Set
    End Property

    Private _IPC_TELEENABLE As String
    Public Property IPC_TELEENABLE() As String
        Get
            Return _IPC_TELEENABLE
        End Get
        Set(ByVal Value As String)
            _IPC_TELEENABLE = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer, not checked against APPROXIMATE_BW. Either can be negative or zero.
    ''' </summary>
    Private _APPROXIMATE_FW As Integer
    Public Property APPROXIMATE_FW() As Integer
        Get
            Return _APPROXIMATE_FW
        End Get
        Set(ByVal Value As Integer)
            _APPROXIMATE_FW = Value
        End Set
    End Property

    ''' <summary>
    ''' For example, APPROXIMATE_FW 0 with APPROXIMATE_BW -3 is stored unchanged.
    ''' </summary>
    Private _APPROXIMATE_BW As Integer
    Public Property APPROXIMATE_BW() As Integer
        Get
            Return _APPROXIMATE_BW
        End Get
        Set(ByVal Value As Integer)
            _APPROXIMATE_BW = Value
        End Set
    End Property

    Private _SRV_DATEEDIT As String
    Public Property SRV_DATEEDIT() As String
        Get
            Return _SRV_DATEEDIT
        End Get
        Set(ByVal Value As String)
            _SRV_DATEEDIT = Value
        End Set
    End Property

    ''' <summary>
    ''' SHARESC_CODE is plain text with no format or uniqueness check.
    ''' </summary>
    Private _SHARESC_CODE As String
    Public Property SHARESC_CODE() As String
        Get
            Return _SHARESC_CODE
        End Get
        Set(ByVal Value As String)
            _SHARESC_CODE = Value
        End Set
    End Property

    Private _IPC_HOUSEKEEPING As String
    Public Property IPC_HOUSEKEEPING() As String
        Get
            Return _IPC_HOUSEKEEPING
        End Get
        Set(ByVal Value As String)
            _IPC_HOUSEKEEPING = Value
        End Set
    End Property

    Private _IPC_PARTPH As String
    Public Property IPC_PARTPH() As String
        Get
            Return _IPC_PARTPH
        End Get
        Set(ByVal Value As String)
            _IPC_PARTPH = Value
        End Set
    End Property

    Private _IPC_PARTBL As String
    Public Property IPC_PARTBL() As String
        Get
            Return _IPC_PARTBL
        End Get
        Set(ByVal Value As String)
            _IPC_PARTBL = Value
        End Set
    End Property

    ''' <summary>
    ''' A switch-like String. Any text, Nothing or "" is accepted, and readers decide which values
    ''' count.
    ''' </summary>
    Private _IPC_IPMEDRET_AFT_DISCHARGE As String
    Public Property IPC_IPMEDRET_AFT_DISCHARGE() As String
        Get
            Return _IPC_IPMEDRET_AFT_DISCHARGE
        End Get
        Set(ByVal Value As String)
            _IPC_IPMEDRET_AFT_DISCHARGE = Value
        End Set
    End Property

    Private _IPC_DOCBILL As String
    Public Property IPC_DOCBILL() As String
        Get
            Return _IPC_DOCBILL
        End Get
        Set(ByVal Value As String)
            _IPC_DOCBILL = Value
        End Set
    End Property

    Private _IPC_CROSSVSCODE As String
    Public Property IPC_CROSSVSCODE() As String
        Get
            Return _IPC_CROSSVSCODE
        End Get
        Set(ByVal Value As String)
            _IPC_CROSSVSCODE = Value
        End Set
    End Property

    ''' <summary>
    ''' 32-bit Integer with no range check. A negative or zero value is stored unchanged.
    ''' </summary>
    Private _IPN_LUXURYTAXNO As Integer
    Public Property IPN_LUXURYTAXNO() As Integer
        Get
            Return _IPN_LUXURYTAXNO
        End Get
        Set(ByVal Value As Integer)
            ' For example, -1 is stored as -1. Under default overflow checking, adding 1 at
            ' 2,147,483,647 in calling code throws OverflowException.
            _IPN_LUXURYTAXNO = Value
        End Set
    End Property

    ''' <summary>
    ''' String despite the IPN_ prefix, like IPN_BILLPORT and IPN_IPREFNO. The prefix does not
    ''' decide the type here, so check the declared type before assigning. A numeric port value has
    ''' to be turned into text by the caller.
    ''' </summary>
    Private _IPN_ADVPORT As String
    Public Property IPN_ADVPORT() As String
        Get
            Return _IPN_ADVPORT
        End Get
        Set(ByVal Value As String)
            ' With Option Strict Off, assigning the Integer 3 converts it to "3". With Option
            ' Strict On the same assignment does not compile without CStr or ToString.
            _IPN_ADVPORT = Value
        End Set
    End Property

    ''' <summary>
    ''' String port value, independent of the Integer IPN_RECPORT.
    ''' </summary>
    Private _IPC_RECPORT As String
    Public Property IPC_RECPORT() As String
        Get
            Return _IPC_RECPORT
        End Get
        Set(ByVal Value As String)
            _IPC_RECPORT = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer under an IPC_ name. Its value is kept apart from IPN_RECFORM.
    ''' </summary>
    Private _IPC_RECFORM As Integer
    Public Property IPC_RECFORM() As Integer
        Get
            Return _IPC_RECFORM
        End Get
        Set(ByVal Value As Integer)
            _IPC_RECFORM = Value
        End Set
    End Property

    ''' <summary>
    ''' IPN_BILLPORT is text. Comparing it with the Integer IPN_RECPORT requires converting one side
    ''' first.
    ''' </summary>
    Private _IPN_BILLPORT As String
    Public Property IPN_BILLPORT() As String
        Get
            Return _IPN_BILLPORT
        End Get
        Set(ByVal Value As String)
            _IPN_BILLPORT = Value
        End Set
    End Property

    Private _IPC_PART_PHARMACY As String
    Public Property IPC_PART_PHARMACY() As String
        Get
            Return _IPC_PART_PHARMACY
        End Get
        Set(ByVal Value As String)
            _IPC_PART_PHARMACY = Value
        End Set
    End Property

    ''' <summary>
    ''' Held as text under an IPN_ name, so leading zeros are kept. Numeric ordering needs
    ''' conversion, because as strings "10" sorts before "9".
    ''' </summary>
    Private _IPN_IPREFNO As String
    Public Property IPN_IPREFNO() As String
        Get
            Return _IPN_IPREFNO
        End Get
        Set(ByVal Value As String)
            _IPN_IPREFNO = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer counter with the same 2,147,483,647 ceiling as IPN_CASH. It is kept apart from the
    ''' cash bill number.
    ''' </summary>
    Private _IPN_REFCASHBILLNO As Integer
    Public Property IPN_REFCASHBILLNO() As Integer
        Get
            Return _IPN_REFCASHBILLNO
        End Get
        Set(ByVal Value As Integer)
            _IPN_REFCASHBILLNO = Value
        End Set
    End Property

    ''' <summary>
    ''' IPN_REFCRBILLNO and IPN_REFCMBILLNO are distinct from IPN_CREDIT and IPN_COMPLI. Assigning
    ''' one pair member never changes its counterpart.
    ''' </summary>
    Private _IPN_REFCRBILLNO As Integer
    Public Property IPN_REFCRBILLNO() As Integer
        Get
            Return _IPN_REFCRBILLNO
        End Get
        Set(ByVal Value As Integer)
            _IPN_REFCRBILLNO = Value
        End Set
    End Property

    Private _IPN_REFCMBILLNO As Integer
    Public Property IPN_REFCMBILLNO() As Integer
        Get
            Return _IPN_REFCMBILLNO
        End Get
        Set(ByVal Value As Integer)
            _IPN_REFCMBILLNO = Value
        End Set
    End Property

    Private _IP_PASSREQ As String
    Public Property IP_PASSREQ() As String
        Get
            Return _IP_PASSREQ
        End Get
        Set(ByVal Value As String)
            _IP_PASSREQ = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept as free text. Nothing here checks the value against any list of names.
    ''' </summary>
    Private _IPSCHEME_PROCEDURENAME As String
    Public Property IPSCHEME_PROCEDURENAME() As String
        Get
            Return _IPSCHEME_PROCEDURENAME
        End Get
        Set(ByVal Value As String)
            _IPSCHEME_PROCEDURENAME = Value
        End Set
    End Property

    Private _IPC_PASTRY As String
    Public Property IPC_PASTRY() As String
        Get
            Return _IPC_PASTRY
        End Get
        Set(ByVal Value As String)
            _IPC_PASTRY = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given. IPN_BEDSKFW and IPN_BEDSKBK are independent Integers.
    ''' </summary>
    Private _IPN_BEDSKFW As Integer
    Public Property IPN_BEDSKFW() As Integer
        Get
            Return _IPN_BEDSKFW
        End Get
        Set(ByVal Value As Integer)
            _IPN_BEDSKFW = Value
        End Set
    End Property

    ''' <summary>
    ''' For example, IPN_BEDSKFW 5 with IPN_BEDSKBK 0 is accepted. So are two negative values.
    ''' </summary>
    Private _IPN_BEDSKBK As Integer
    Public Property IPN_BEDSKBK() As Integer
        Get
            Return _IPN_BEDSKBK
        End Get
        Set(ByVal Value As Integer)
            _IPN_BEDSKBK = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_STAFFSCHEME is unrelated to IPSCHEME_PROCEDURENAME.
    ''' </summary>
    Private _IPC_STAFFSCHEME As String
    Public Property IPC_STAFFSCHEME() As String
        Get
            Return _IPC_STAFFSCHEME
        End Get
        Set(ByVal Value As String)
            _IPC_STAFFSCHEME = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer with no range check, like IPN_CRDECROUND and the hon_*decrnd properties. If such a
    ''' value is passed as the digits argument of Math.Round, Double rounding accepts only 0 to 15
    ''' and Decimal rounding only 0 to 28. Anything outside those ranges throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Private _IPN_NETDECROUND As Integer
    Public Property IPN_NETDECROUND() As Integer
        Get
            Return _IPN_NETDECROUND
        End Get
        Set(ByVal Value As Integer)
            ' Worked example with 2 as the digits argument: Math.Round(12.345D, 2) gives 12.34
            ' under the default to-even rule, while MidpointRounding.AwayFromZero gives 12.35.
            _IPN_NETDECROUND = Value
        End Set
    End Property

    Private _IPC_SERTAXVISIBLE As String
    Public Property IPC_SERTAXVISIBLE() As String
        Get
            Return _IPC_SERTAXVISIBLE
        End Get
        Set(ByVal Value As String)
            _IPC_SERTAXVISIBLE = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_SVRTAXFORMEDICINE and IPC_SERTAXVISIBLE are separate Strings. Neither constrains the
    ''' other.
    ''' </summary>
    Private _IPC_SVRTAXFORMEDICINE As String
    Public Property IPC_SVRTAXFORMEDICINE() As String
        Get
            Return _IPC_SVRTAXFORMEDICINE
        End Get
        Set(ByVal Value As String)
            _IPC_SVRTAXFORMEDICINE = Value
        End Set
    End Property

    Private _IPN_CRDECROUND As Integer
    ''' <summary>
    ''' Independent of IPN_NETDECROUND. Values such as 2 and 0 can be held at the same time.
    ''' </summary>
    Public Property IPN_CRDECROUND() As Integer
        Get
            Return _IPN_CRDECROUND
        End Get
        Set(ByVal Value As Integer)
            _IPN_CRDECROUND = Value
        End Set
    End Property

    ''' <summary>
    ''' IPC_CASHTYPE, IPC_CREDITTYPE and IPC_COMPLITYPE are Strings with their own fields. They are
    ''' not linked to the Integer IPN_CASH, IPN_CREDIT or IPN_COMPLI.
    ''' </summary>
    Private _IPC_CASHTYPE As String
    Public Property IPC_CASHTYPE() As String
        Get
            Return _IPC_CASHTYPE
        End Get
        Set(ByVal Value As String)
            _IPC_CASHTYPE = Value
        End Set
    End Property

    Private _IPC_CREDITTYPE As String
    Public Property IPC_CREDITTYPE() As String
        Get
            Return _IPC_CREDITTYPE
        End Get
        Set(ByVal Value As String)
            _IPC_CREDITTYPE = Value
        End Set
    End Property

    Private _IPC_COMPLITYPE As String
    Public Property IPC_COMPLITYPE() As String
        Get
            Return _IPC_COMPLITYPE
        End Get
        Set(ByVal Value As String)
            _IPC_COMPLITYPE = Value
        End Set
    End Property

    Private _IPC_NEXTDAYRENT_INAPPROX As String
    Public Property IPC_NEXTDAYRENT_INAPPROX() As String
        Get
            Return _IPC_NEXTDAYRENT_INAPPROX
        End Get
        Set(ByVal Value As String)
            _IPC_NEXTDAYRENT_INAPPROX = Value
        End Set
    End Property

    Private _IPC_IPRECORD As String
    Public Property IPC_IPRECORD() As String
        Get
            Return _IPC_IPRECORD
        End Get
        Set(ByVal Value As String)
            _IPC_IPRECORD = Value
        End Set
    End Property

    Private _IPN_IDLETIME As Integer
    ''' <summary>
    ''' Stored as given. Zero is both the unset value and a storable one, and negative numbers are
    ''' accepted.
    ''' </summary>
    Public Property IPN_IDLETIME() As Integer
        Get
            Return _IPN_IDLETIME
        End Get
        Set(ByVal Value As Integer)
            _IPN_IDLETIME = Value
        End Set
    End Property

    ''' <summary>
    ''' Switch-like settings here, such as IPC_VATENABLED, IPC_TELEENABLE and IPC_HALFDAYROOMRENT,
    ''' are Strings, not Booleans. This class accepts any text, including Nothing and the empty
    ''' string. The allowed values are whatever readers of the setting compare against.
    ''' </summary>
    Private _IPC_VATENABLED As String
    Public Property IPC_VATENABLED() As String
        Get
            Return _IPC_VATENABLED
        End Get
        Set(ByVal Value As String)
            _IPC_VATENABLED = Value
        End Set
    End Property

    Private _IPC_PREPRINTRECPT As String
    Public Property IPC_PREPRINTRECPT() As String
        Get
            Return _IPC_PREPRINTRECPT
        End Get
        Set(ByVal Value As String)
            _IPC_PREPRINTRECPT = Value
        End Set
    End Property

    ''' <summary>
    ''' A switch-like String. Values differing only in case or surrounding spaces are different
    ''' under an = comparison.
    ''' </summary>
    Private _IPC_CURRENCYCONVERSION As String
    Public Property IPC_CURRENCYCONVERSION() As String
        Get
            Return _IPC_CURRENCYCONVERSION
        End Get
        Set(ByVal Value As String)
            _IPC_CURRENCYCONVERSION = Value
        End Set
    End Property

    Private _IPC_ACCEPTDISCOUNTCATEGORY As String
    Public Property IPC_ACCEPTDISCOUNTCATEGORY() As String
        Get
            Return _IPC_ACCEPTDISCOUNTCATEGORY
        End Get
        Set(ByVal Value As String)
            _IPC_ACCEPTDISCOUNTCATEGORY = Value
        End Set
    End Property

    ''' <summary>
    ''' MH_CODE is plain text. No format, length or uniqueness rule is applied.
    ''' </summary>
    Private _MH_CODE As String
    Public Property MH_CODE() As String
        Get
            Return _MH_CODE
        End Get
        Set(ByVal Value As String)
            _MH_CODE = Value
        End Set
    End Property

    Private _IPC_GENDERWISEROOMALLOCATION As String
    Public Property IPC_GENDERWISEROOMALLOCATION() As String
        Get
            Return _IPC_GENDERWISEROOMALLOCATION
        End Get
        Set(ByVal Value As String)
            _IPC_GENDERWISEROOMALLOCATION = Value
        End Set
    End Property

    Private _IPC_HALFDAYROOMRENT As String
    Public Property IPC_HALFDAYROOMRENT() As String
        Get
            Return _IPC_HALFDAYROOMRENT
        End Get
        Set(ByVal Value As String)
            _IPC_HALFDAYROOMRENT = Value
        End Set
    End Property

    ''' <summary>
    ''' Whole hours, stored as given, including negative values. The half-day and full-day minimums
    ''' are not compared with each other here. For example, half-day 12 with full-day 6 is accepted
    ''' unchanged.
    ''' </summary>
    Private _IPN_MINHRFORHALFDAYRENT As Integer
    Public Property IPN_MINHRFORHALFDAYRENT() As Integer
        Get
            Return _IPN_MINHRFORHALFDAYRENT
        End Get
        Set(ByVal Value As Integer)
            _IPN_MINHRFORHALFDAYRENT = Value
        End Set
    End Property

    Private _IPN_MINHRFORFULLDAYRENT As Integer
    Public Property IPN_MINHRFORFULLDAYRENT() As Integer
        Get
            Return _IPN_MINHRFORFULLDAYRENT
        End Get
        Set(ByVal Value As Integer)
            _IPN_MINHRFORFULLDAYRENT = Value
        End Set
    End Property

    ''' <summary>
    ''' Independent of IPC_DISBILL. Either can hold any text.
    ''' </summary>
    Private _IPC_DISBILL_FIRSTRMCATG As String
    Public Property IPC_DISBILL_FIRSTRMCATG() As String
        Get
            Return _IPC_DISBILL_FIRSTRMCATG
        End Get
        Set(ByVal Value As String)
            _IPC_DISBILL_FIRSTRMCATG = Value
        End Set
    End Property

    Private _IPC_ENABLE_PATASSESSMENT As String
    Public Property IPC_ENABLE_PATASSESSMENT() As String
        Get
            Return _IPC_ENABLE_PATASSESSMENT
        End Get
        Set(ByVal Value As String)
            _IPC_ENABLE_PATASSESSMENT = Value
        End Set
    End Property

    Private _IPC_NEWBORN_SACODE As String
    Public Property IPC_NEWBORN_SACODE() As String
        Get
            Return _IPC_NEWBORN_SACODE
        End Get
        Set(ByVal Value As String)
            _IPC_NEWBORN_SACODE = Value
        End Set
    End Property

    Private _IPC_DEATHDETLS_DISCENTRY As String
    Public Property IPC_DEATHDETLS_DISCENTRY() As String
        Get
            Return _IPC_DEATHDETLS_DISCENTRY
        End Get
        Set(ByVal Value As String)
            _IPC_DEATHDETLS_DISCENTRY = Value
        End Set
    End Property

    Private _IPC_DISPASSISSUEREQ As String
    Public Property IPC_DISPASSISSUEREQ() As String
        Get
            Return _IPC_DISPASSISSUEREQ
        End Get
        Set(ByVal Value As String)
            _IPC_DISPASSISSUEREQ = Value
        End Set
    End Property

    ''' <summary>
    ''' A switch-like String, like IPC_DISPASSISSUEREQ above. Each holds its own value.
    ''' </summary>
    Private _IPC_REFUNDWITHREQ As String
    Public Property IPC_REFUNDWITHREQ() As String
        Get
            Return _IPC_REFUNDWITHREQ
        End Get
        Set(ByVal Value As String)
            _IPC_REFUNDWITHREQ = Value
        End Set
    End Property

    Private _hoc_serviceregno As String
    Public Property hoc_serviceregno() As String
        Get
            Return _hoc_serviceregno
        End Get
        Set(ByVal Value As String)
            _hoc_serviceregno = Value
        End Set
    End Property

    ''' <summary>
    ''' Whole-number percentage only, as are HOD_EDCESSAXPER and HOD_SHEDCESSAXPER. A fractional
    ''' rate is rounded when converted into this Integer, and VB rounds halves to the even
    ''' neighbour: 12.36 becomes 12, 12.5 becomes 12, 13.5 becomes 14. The fraction is lost before
    ''' any tax is worked out from it.
    ''' </summary>
    Private _HOD_SERVICETAXPER As Integer
    Public Property HOD_SERVICETAXPER() As Integer
        Get
            Return _HOD_SERVICETAXPER
        End Get
        Set(ByVal Value As Integer)
            _HOD_SERVICETAXPER = Value
        End Set
    End Property

    ''' <summary>
    ''' Whole percent only. Fractions are rounded to the nearest integer on conversion, with halves
    ''' going to the even number.
    ''' </summary>
    Private _HOD_EDCESSAXPER As Integer
    Public Property HOD_EDCESSAXPER() As Integer
        Get
            Return _HOD_EDCESSAXPER
        End Get
        Set(ByVal Value As Integer)
            _HOD_EDCESSAXPER = Value
        End Set
    End Property

    ''' <summary>
    ''' Whole percent only. A value such as 0.5 converts to 0 under VB's round-half-to-even rule.
    ''' </summary>
    Private _HOD_SHEDCESSAXPER As Integer
    Public Property HOD_SHEDCESSAXPER() As Integer
        Get
            Return _HOD_SHEDCESSAXPER
        End Get
        Set(ByVal Value As Integer)
            _HOD_SHEDCESSAXPER = Value
        End Set
    End Property

    Private _hon_servicetaxdecrnd As Integer
    ''' <summary>
    ''' hon_servicetaxdecrnd, hon_edcesstaxdecrnd and hon_shedcesstaxdecrnd are independent. For
    ''' example, 2, 3 and 0 can be held together.
    ''' </summary>
    Public Property hon_servicetaxdecrnd() As Integer
        Get
            Return _hon_servicetaxdecrnd
        End Get
        Set(ByVal Value As Integer)
            _hon_servicetaxdecrnd = Value
        End Set
    End Property

    Private _hon_edcesstaxdecrnd As Integer
    Public Property hon_edcesstaxdecrnd() As Integer
        Get
            Return _hon_edcesstaxdecrnd
        End Get
        Set(ByVal Value As Integer)
            _hon_edcesstaxdecrnd = Value
        End Set
    End Property

    Private _hon_shedcesstaxdecrnd As Integer
    Public Property hon_shedcesstaxdecrnd() As Integer
        Get
            Return _hon_shedcesstaxdecrnd
        End Get
        Set(ByVal Value As Integer)
            _hon_shedcesstaxdecrnd = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept as text. No date or expiry check is applied when it is set.
    ''' </summary>
    Private _hoc_creditcardexpdt As String
    Public Property hoc_creditcardexpdt() As String
        Get
            Return _hoc_creditcardexpdt
        End Get
        Set(ByVal Value As String)
            _hoc_creditcardexpdt = Value
        End Set
    End Property

    Private _idproofreq As String
    ''' <summary>
    ''' A switch-like String. Any text or Nothing is accepted, and its meaning is left to readers.
    ''' </summary>
    Public Property idproofreq() As String
        Get
            Return _idproofreq
        End Get
        Set(ByVal Value As String)
            _idproofreq = Value
        End Set
    End Property

    Private _doc_visitduradmission As String
    Public Property doc_visitduradmission() As String
        Get
            Return _doc_visitduradmission
        End Get
        Set(ByVal Value As String)
            _doc_visitduradmission = Value
        End Set
    End Property

    Private _IPC_ALLOCSETTLEMENTPOPUP As String
    Public Property IPC_ALLOCSETTLEMENTPOPUP() As String
        Get
            Return _IPC_ALLOCSETTLEMENTPOPUP
        End Get
        Set(ByVal Value As String)
            _IPC_ALLOCSETTLEMENTPOPUP = Value
        End Set
    End Property

    Private _IPC_ALLOC_DEFADVSEL As String
    Public Property IPC_ALLOC_DEFADVSEL() As String
        Get
            Return _IPC_ALLOC_DEFADVSEL
        End Get
        Set(ByVal Value As String)
            _IPC_ALLOC_DEFADVSEL = Value
        End Set
    End Property

    Private _IPC_REIPAPPROVAL As String
    Public Property IPC_REIPAPPROVAL() As String
        Get
            Return _IPC_REIPAPPROVAL
        End Get
        Set(ByVal Value As String)
            _IPC_REIPAPPROVAL = Value
        End Set
    End Property

    Private _IPN_REIPHOURS As Integer
    ''' <summary>
    ''' IPN_REIPHOURS has no link to the String IPC_REIPAPPROVAL. Setting one never affects the
    ''' other.
    ''' </summary>
    Public Property IPN_REIPHOURS() As Integer
        Get
            Return _IPN_REIPHOURS
        End Get
        Set(ByVal Value As Integer)
            _IPN_REIPHOURS = Value
        End Set
    End Property

    ''' <summary>
    ''' VB identifiers are case-insensitive. A new member that differs from Ipn_Backdays,
    ''' IPN_BACKWARD's neighbours or the lower-case hoc_/hon_/idproofreq names only in letter case
    ''' clashes with them and will not compile. The casing written here is the casing that
    ''' case-sensitive callers and reflection see.
    ''' </summary>
    Private _Ipn_Backdays As Integer
    Public Property Ipn_Backdays() As Integer
        Get
            Return _Ipn_Backdays
        End Get
        Set(ByVal Value As Integer)
            _Ipn_Backdays = Value
        End Set
    End Property

    Private _Ipc_Taxwithslab As String
    ''' <summary>
    ''' A String setting, separate from the Integer HOD_ percentages. Nothing here checks it against
    ''' them.
    ''' </summary>
    Public Property Ipc_Taxwithslab() As String
        Get
            Return _Ipc_Taxwithslab
        End Get
        Set(ByVal Value As String)
            _Ipc_Taxwithslab = Value
        End Set
    End Property

#End Region

End Class
