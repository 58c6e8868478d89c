''' <summary>
''' Gathers identifiers, amounts, tax totals, payment details and user and machine codes into one
''' DTO-derived object, with each private field exposed by one property that stores whatever is
''' assigned, without validation, rounding or derivation. No property reads or updates another, so
''' totals, balances and tax figures stay exactly as a caller set them and must be computed and kept
''' consistent outside this type. Most strings start as empty text, amounts as 0 and dates as
''' DateTime.MinValue, and that is what a caller sees for anything it never assigns.
''' </summary>
Public Class MedReturnMastDto
    Inherits DTO
    ''' <summary>
    ''' String fields given "" make their properties return empty text on a new instance, so callers
    ''' can concatenate or compare them without a Nothing check; assigning Nothing through a setter
    ''' replaces that default, because setters pass values through unchanged.
    ''' </summary>
    Private _ptno As String = ""
    Private _ProSlNo As String = ""
    Private _cacr As String = ""
    Private _sacode As String = ""
    Private _patientName As String = ""
    Private _receivedBy As String = ""
    Private _cucode As String = ""
    ''' <summary>
    ''' disperc is text while disamt beside it is Decimal, so a caller deriving disamt from disperc
    ''' must parse it first, and the empty default makes Decimal.Parse throw FormatException.
    ''' </summary>
    Private _disperc As String = ""
    ''' <summary>
    ''' An explicit = 0 on a Decimal field gives the value the runtime would assign anyway.
    ''' </summary>
    Private _disamt As Decimal = 0
    Private _oucode As String = ""
    Private _mrno As String = ""
    Private _mrcslno As String = ""
    Private _bmcslno As String = ""
    Private _pccentercode As String = ""
    ''' <summary>
    ''' _mrddate and the other DateTime fields have no initializer and start as DateTime.MinValue
    ''' (1/1/0001 00:00:00); as none is Nullable, an unassigned date is recognised only by comparing
    ''' with DateTime.MinValue.
    ''' </summary>
    Private _mrddate As DateTime
    ''' <summary>
    ''' grossamt, disamt and netamt are stored separately with nothing linking them: setting
    ''' grossamt to 1000 and disamt to 100 leaves netamt at 0 until a caller assigns 900 or whatever
    ''' figure it computes.
    ''' </summary>
    Private _grossamt As Decimal = 0
    Private _netamt As Decimal = 0
    Private _mrccancel As String = ""
    Private _mrcclose As String = ""
    ''' <summary>
    ''' _mrncollected is a String, unlike the neighbouring Decimal balance and adjustment amounts,
    ''' so it cannot be added to them without conversion.
    ''' </summary>
    Private _mrncollected As String = ""
    Private _mrnbalance As Decimal = 0
    Private _mrnadjpaid As Decimal = 0
    Private _mrnadjreceived As Decimal = 0
    Private _mrnoutstand As Decimal = 0
    ''' <summary>
    ''' The six CGST and SGST totals are strings defaulting to "0", not Decimals; Decimal.Parse on
    ''' the default yields 0, but any non-numeric text a caller stores, including "", fails when
    ''' parsed for arithmetic.
    ''' </summary>
    Private _totCGSTAmt As String = "0"
    Private _totCGSTCHAmt As String = "0"
    Private _totCGSTCRAmt As String = "0"
    Private _totSGSTAmt As String = "0"
    Private _totSGSTCHAmt As String = "0"
    Private _totSGSTCRAmt As String = "0"
    Private _mrcpatient As String = ""
    Private _uscode As String = ""
    Private _finyear As String = ""
    Private _ipop As String = ""
    ''' <summary>
    ''' Stored apart from _mrddate, so writing one date never changes the other.
    ''' </summary>
    Private _mrdcandate As DateTime
    ''' <summary>
    ''' The rt amount fields are kept apart from the mr amounts above and from _finalrtptpayable; a
    ''' caller that changes rtptpayable has to update finalrtptpayable itself if the two are meant
    ''' to agree.
    ''' </summary>
    Private _rtptpayable As Decimal = 0
    Private _rttotcopayment As Decimal = 0
    Private _rtcredit As Decimal = 0
    Private _mrncash As Decimal = 0
    ''' <summary>
    ''' Cheque details exist in three separate sets: chkno, mrncheque and mrdchequedate here; cheque
    ''' further down; and ChequeNo, ChequeDate and the bmc cheque fields near the end. Each property
    ''' touches only its own field.
    ''' </summary>
    Private _chkno As String = ""
    Private _mrncheque As Decimal = 0
    Private _mrdchequedate As DateTime
    Private _accno As String = ""
    ''' <summary>
    ''' Card details likewise appear as mrncard, mrncardno, mrccardName and expirydate here and
    ''' again as card, bmc_card, bmcCardNo, bmcCardName, bmdexpirydate and cardexpirydate below, all
    ''' independent of one another.
    ''' </summary>
    Private _mrcname As String = ""
    Private _mrncard As Decimal = 0
    Private _mrncardno As String = ""
    Private _mrccardName As String = ""
    Private _expirydate As DateTime
    ''' <summary>
    ''' The sales tax and cess amounts carry separate ch and cr variants as Decimals; nothing here
    ''' sums them into any total, so such totals must be worked out outside this type.
    ''' </summary>
    Private _salestaxch As Decimal = 0
    Private _cessch As Decimal = 0
    Private _salestaxcr As Decimal = 0
    Private _cesscr As Decimal = 0
    Private _finalrtptpayable As Decimal = 0
    Private _mhcode As String = ""
    ''' <summary>
    ''' _machine and _osuser start empty and are not filled from the environment by this type; a
    ''' caller must assign them, for example from Environment.MachineName and Environment.UserName,
    ''' if they are wanted.
    ''' </summary>
    Private _machine As String = ""
    Private _osuser As String = ""
    Private _mrcmodule As String = ""
    Private _rtdate As DateTime
    Private _rtuscode As String = ""
    Private _remarks As String = ""
    Private _countercode As String = ""
    Private _is_billno As String = ""
    Private _CENTRECODE As String = ""
    ''' <summary>
    ''' _finalptpayable is a String while _finalrtptpayable above is Decimal, so moving a value
    ''' between them needs an explicit conversion; with Option Strict On the compiler rejects a
    ''' direct assignment.
    ''' </summary>
    Private _finalptpayable As String = ""
    Private _bank As String = ""
    ''' <summary>
    ''' These three amounts, like _CollectedAmt and the bmc amounts below, have no initializer and
    ''' start at 0 as all Decimal fields do.
    ''' </summary>
    Private _cheque As Decimal
    Private _card As Decimal
    Private _pcollectedcash As Decimal
    Private _ccauthcode As String = ""
    ''' <summary>
    ''' _BalanceCashReturn is a stored value, not computed from the cash collected or payable
    ''' fields, and stays 0 until a caller sets it.
    ''' </summary>
    Private _BalanceCashReturn As Decimal = 0
    Private _bmcName As String = ""
    Private _bmc_canceluser As String = ""
    Private _collectiondate As DateTime
    Private _collectedusercode As String = ""
    Private _collectedcountercode As String = ""
    ''' <summary>
    ''' Unlike most strings in this class, _ChequeNo, _bmcCardNo, _bmcCheckNo, _bmcAccountNo and
    ''' _bmcCardName have no "" initializer, so their properties return Nothing on a new instance
    ''' and string methods called on them throw NullReferenceException.
    ''' </summary>
    Private _ChequeNo As String
    Private _ChequeDate As DateTime
    Private _CollectedAmt As Decimal
    Private _bmcCardNo As String
    Private _bmcCheckDate As DateTime
    Private _bmcCheckNo As String
    Private _bmcAccountNo As String
    Private _bmcCardName As String
    Private _bmc_cheque As Decimal
    Private _bmc_card As Decimal
    Private _bmdexpirydate As DateTime
    Private _cardexpirydate As DateTime
    Private _bmc_cash As Decimal
    Private _Bp_Code As String = ""
    Private _Bkc_Code As String = ""
    Private _Bmc_Banktranstype As String = ""
    Private _Sw_Code As String = ""
    Private _IGSTPer As Decimal = 0
    Private _IGSTAmt As Decimal = 0
    ''' <summary>
    ''' _IGSTBill defaults to "N" and is not tied to IGSTPer or IGSTAmt: setting IGSTAmt to 50
    ''' leaves IGSTBill at "N" until a caller changes it.
    ''' </summary>
    Private _IGSTBill As String = "N"
    ''' <summary>
    ''' Every property below is a plain pass-through: the getter returns the backing field and the
    ''' setter stores the value as given, with no trimming, range check, null check or change
    ''' notification.
    ''' </summary>
    Public Property ptno As String
        Get
            Return _ptno
        End Get
        Set(ByVal value As String)
            _ptno = value
        End Set
    End Property

    Public Property ProSlNo As String
        Get
            Return _ProSlNo
        End Get
        Set(ByVal value As String)
            _ProSlNo = value
        End Set
    End Property

    Public Property cacr As String
        Get
            Return _cacr
        End Get
        Set(ByVal value As String)
            _cacr = value
        End Set
    End Property

    Public Property sacode As String
        Get
            Return _sacode
        End Get
        Set(ByVal value As String)
            _sacode = value
        End Set
    End Property

    ''' <summary>
    ''' patientName and receivedBy begin as empty strings, so a display built from them shows blank
    ''' text rather than failing when they were never filled.
    ''' </summary>
    Public Property patientName As String
        Get
            Return _patientName
        End Get
        Set(ByVal value As String)
            _patientName = value
        End Set
    End Property

    Public Property receivedBy As String
        Get
            Return _receivedBy
        End Get
        Set(ByVal value As String)
            _receivedBy = value
        End Set
    End Property

    Public Property cucode As String
        Get
            Return _cucode
        End Get
        Set(ByVal value As String)
            _cucode = value
        End Set
    End Property

    Public Property disperc As String
        Get
            Return _disperc
        End Get
        Set(ByVal value As String)
            _disperc = value
        End Set
    End Property

    Public Property disamt As Decimal
        Get
            Return _disamt
        End Get
        Set(ByVal value As Decimal)
            _disamt = value
        End Set
    End Property

    Public Property oucode As String
        Get
            Return _oucode
        End Get
        Set(ByVal value As String)
            _oucode = value
        End Set
    End Property

    Public Property mrno As String
        Get
            Return _mrno
        End Get
        Set(ByVal value As String)
            _mrno = value
        End Set
    End Property

    Public Property mrcslno As String
        Get
            Return _mrcslno
        End Get
        Set(ByVal value As String)
            _mrcslno = value
        End Set
    End Property

    Public Property bmcslno As String
        Get
            Return _bmcslno
        End Get
        Set(ByVal value As String)
            _bmcslno = value
        End Set
    End Property

    Public Property pccentercode As String
        Get
            Return _pccentercode
        End Get
        Set(ByVal value As String)
            _pccentercode = value
        End Set
    End Property

    ''' <summary>
    ''' Returns DateTime.MinValue for an instance whose date was never set, so formatting it without
    ''' a check shows the year 0001.
    ''' </summary>
    Public Property mrddate As DateTime
        Get
            Return _mrddate
        End Get
        Set(ByVal value As DateTime)
            _mrddate = value
        End Set
    End Property

    Public Property grossamt As Decimal
        Get
            Return _grossamt
        End Get
        Set(ByVal value As Decimal)
            _grossamt = value
        End Set
    End Property

    Public Property netamt As Decimal
        Get
            Return _netamt
        End Get
        Set(ByVal value As Decimal)
            _netamt = value
        End Set
    End Property

    ''' <summary>
    ''' mrccancel and mrcclose are strings, not Booleans; the class puts no limit on their values,
    ''' so any flag convention is up to the code that sets and reads them.
    ''' </summary>
    Public Property mrccancel As String
        Get
            Return _mrccancel
        End Get
        Set(ByVal value As String)
            _mrccancel = value
        End Set
    End Property

    Public Property mrcclose As String
        Get
            Return _mrcclose
        End Get
        Set(ByVal value As String)
            _mrcclose = value
        End Set
    End Property

    Public Property mrncollected As String
        Get
            Return _mrncollected
        End Get
        Set(ByVal value As String)
            _mrncollected = value
        End Set
    End Property

    Public Property mrnbalance As Decimal
        Get
            Return _mrnbalance
        End Get
        Set(ByVal value As Decimal)
            _mrnbalance = value
        End Set
    End Property

    Public Property mrnadjpaid As Decimal
        Get
            Return _mrnadjpaid
        End Get
        Set(ByVal value As Decimal)
            _mrnadjpaid = value
        End Set
    End Property

    Public Property mrnadjreceived As Decimal
        Get
            Return _mrnadjreceived
        End Get
        Set(ByVal value As Decimal)
            _mrnadjreceived = value
        End Set
    End Property

    Public Property mrnoutstand As Decimal
        Get
            Return _mrnoutstand
        End Get
        Set(ByVal value As Decimal)
            _mrnoutstand = value
        End Set
    End Property

    ''' <summary>
    ''' Getter and setter pass the text through unchanged; a value such as "12.50" stays a string
    ''' here and is converted only by whoever reads it.
    ''' </summary>
    Public Property totCGSTAmt As String
        Get
            Return _totCGSTAmt
        End Get
        Set(ByVal value As String)
            _totCGSTAmt = value
        End Set
    End Property

    Public Property totCGSTCHAmt As String
        Get
            Return _totCGSTCHAmt
        End Get
        Set(ByVal value As String)
            _totCGSTCHAmt = value
        End Set
    End Property

    Public Property totCGSTCRAmt As String
        Get
            Return _totCGSTCRAmt
        End Get
        Set(ByVal value As String)
            _totCGSTCRAmt = value
        End Set
    End Property

    Public Property totSGSTAmt As String
        Get
            Return _totSGSTAmt
        End Get
        Set(ByVal value As String)
            _totSGSTAmt = value
        End Set
    End Property

    Public Property totSGSTCHAmt As String
        Get
            Return _totSGSTCHAmt
        End Get
        Set(ByVal value As String)
            _totSGSTCHAmt = value
        End Set
    End Property

    Public Property totSGSTCRAmt As String
        Get
            Return _totSGSTCRAmt
        End Get
        Set(ByVal value As String)
            _totSGSTCRAmt = value
        End Set
    End Property

    Public Property mrcpatient As String
        Get
            Return _mrcpatient
        End Get
        Set(ByVal value As String)
            _mrcpatient = value
        End Set
    End Property

    Public Property uscode As String
        Get
            Return _uscode
        End Get
        Set(ByVal value As String)
            _uscode = value
        End Set
    End Property

    ''' <summary>
    ''' finyear is free text with an empty default; nothing here checks its format or relates it to
    ''' mrddate.
    ''' </summary>
    Public Property finyear As String
        Get
            Return _finyear
        End Get
        Set(ByVal value As String)
            _finyear = value
        End Set
    End Property

    Public Property ipop As String
        Get
            Return _ipop
        End Get
        Set(ByVal value As String)
            _ipop = value
        End Set
    End Property

    Public Property mrdcandate As DateTime
        Get
            Return _mrdcandate
        End Get
        Set(ByVal value As DateTime)
            _mrdcandate = value
        End Set
    End Property

    Public Property rtptpayable As Decimal
        Get
            Return _rtptpayable
        End Get
        Set(ByVal value As Decimal)
            _rtptpayable = value
        End Set
    End Property

    Public Property rttotcopayment As Decimal
        Get
            Return _rttotcopayment
        End Get
        Set(ByVal value As Decimal)
            _rttotcopayment = value
        End Set
    End Property

    Public Property rtcredit As Decimal
        Get
            Return _rtcredit
        End Get
        Set(ByVal value As Decimal)
            _rtcredit = value
        End Set
    End Property

    ''' <summary>
    ''' mrncash, mrncheque and mrncard are separate Decimals; this class does not compare their sum
    ''' with netamt or any other total.
    ''' </summary>
    Public Property mrncash As Decimal
        Get
            Return _mrncash
        End Get
        Set(ByVal value As Decimal)
            _mrncash = value
        End Set
    End Property

    Public Property chkno As String
        Get
            Return _chkno
        End Get
        Set(ByVal value As String)
            _chkno = value
        End Set
    End Property

    Public Property mrncheque As Decimal
        Get
            Return _mrncheque
        End Get
        Set(ByVal value As Decimal)
            _mrncheque = value
        End Set
    End Property

    Public Property mrdchequedate As DateTime
        Get
            Return _mrdchequedate
        End Get
        Set(ByVal value As DateTime)
            _mrdchequedate = value
        End Set
    End Property

    Public Property accno As String
        Get
            Return _accno
        End Get
        Set(ByVal value As String)
            _accno = value
        End Set
    End Property

    Public Property mrcname As String
        Get
            Return _mrcname
        End Get
        Set(ByVal value As String)
            _mrcname = value
        End Set
    End Property

    Public Property mrncard As Decimal
        Get
            Return _mrncard
        End Get
        Set(ByVal value As Decimal)
            _mrncard = value
        End Set
    End Property

    Public Property mrncardno As String
        Get
            Return _mrncardno
        End Get
        Set(ByVal value As String)
            _mrncardno = value
        End Set
    End Property

    Public Property mrccardName As String
        Get
            Return _mrccardName
        End Get
        Set(ByVal value As String)
            _mrccardName = value
        End Set
    End Property

    Public Property expirydate As DateTime
        Get
            Return _expirydate
        End Get
        Set(ByVal value As DateTime)
            _expirydate = value
        End Set
    End Property

    Public Property salestaxch As Decimal
        Get
            Return _salestaxch
        End Get
        Set(ByVal value As Decimal)
            _salestaxch = value
        End Set
    End Property

    Public Property cessch As Decimal
        Get
            Return _cessch
        End Get
        Set(ByVal value As Decimal)
            _cessch = value
        End Set
    End Property

    Public Property salestaxcr As Decimal
        Get
            Return _salestaxcr
        End Get
        Set(ByVal value As Decimal)
            _salestaxcr = value
        End Set
    End Property

    Public Property cesscr As Decimal
        Get
            Return _cesscr
        End Get
        Set(ByVal value As Decimal)
            _cesscr = value
        End Set
    End Property

    ''' <summary>
    ''' Reads back only what was last assigned; it does not combine rtptpayable, rttotcopayment or
    ''' rtcredit.
    ''' </summary>
    Public Property finalrtptpayable As Decimal
        Get
            Return _finalrtptpayable
        End Get
        Set(ByVal value As Decimal)
            _finalrtptpayable = value
        End Set
    End Property

    Public Property mhcode As String
        Get
            Return _mhcode
        End Get
        Set(ByVal value As String)
            _mhcode = value
        End Set
    End Property

    Public Property machine As String
        Get
            Return _machine
        End Get
        Set(ByVal value As String)
            _machine = value
        End Set
    End Property

    Public Property osuser As String
        Get
            Return _osuser
        End Get
        Set(ByVal value As String)
            _osuser = value
        End Set
    End Property

    Public Property mrcmodule As String
        Get
            Return _mrcmodule
        End Get
        Set(ByVal value As String)
            _mrcmodule = value
        End Set
    End Property

    Public Property rtdate As DateTime
        Get
            Return _rtdate
        End Get
        Set(ByVal value As DateTime)
            _rtdate = value
        End Set
    End Property

    Public Property rtuscode As String
        Get
            Return _rtuscode
        End Get
        Set(ByVal value As String)
            _rtuscode = value
        End Set
    End Property

    Public Property remarks As String
        Get
            Return _remarks
        End Get
        Set(ByVal value As String)
            _remarks = value
        End Set
    End Property

    Public Property countercode As String
        Get
            Return _countercode
        End Get
        Set(ByVal value As String)
            _countercode = value
        End Set
    End Property

    Public Property is_billno As String
        Get
            Return _is_billno
        End Get
        Set(ByVal value As String)
            _is_billno = value
        End Set
    End Property

    ''' <summary>
    ''' Visual Basic identifiers are case-insensitive, so a new member named CentreCode, Cheque or
    ''' Card would clash with CENTRECODE, cheque or card here rather than add a separate property.
    ''' </summary>
    Public Property CENTRECODE As String
        Get
            Return _CENTRECODE
        End Get
        Set(ByVal value As String)
            _CENTRECODE = value
        End Set
    End Property

    Public Property finalptpayable As String
        Get
            Return _finalptpayable
        End Get
        Set(ByVal value As String)
            _finalptpayable = value
        End Set
    End Property

    Public Property bank As String
        Get
            Return _bank
        End Get
        Set(ByVal value As String)
            _bank = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of mrncheque and bmc_cheque; an amount written here is not reflected in either.
    ''' </summary>
    Public Property cheque As Decimal
        Get
            Return _cheque
        End Get
        Set(ByVal value As Decimal)
            _cheque = value
        End Set
    End Property

    Public Property card As Decimal
        Get
            Return _card
        End Get
        Set(ByVal value As Decimal)
            _card = value
        End Set
    End Property

    Public Property pcollectedcash As Decimal
        Get
            Return _pcollectedcash
        End Get
        Set(ByVal value As Decimal)
            _pcollectedcash = value
        End Set
    End Property

    Public Property ccauthcode As String
        Get
            Return _ccauthcode
        End Get
        Set(ByVal value As String)
            _ccauthcode = value
        End Set
    End Property

    Public Property BalanceCashReturn As Decimal
        Get
            Return _BalanceCashReturn
        End Get
        Set(ByVal value As Decimal)
            _BalanceCashReturn = value
        End Set
    End Property

    Public Property bmcName As String
        Get
            Return _bmcName
        End Get
        Set(ByVal value As String)
            _bmcName = value
        End Set
    End Property

    ''' <summary>
    ''' bmc_canceluser is a plain string independent of mrccancel and mrdcandate; recording a
    ''' cancellation in one leaves the others as they were.
    ''' </summary>
    Public Property bmc_canceluser As String
        Get
            Return _bmc_canceluser
        End Get
        Set(ByVal value As String)
            _bmc_canceluser = value
        End Set
    End Property

    Public Property collectiondate As DateTime
        Get
            Return _collectiondate
        End Get
        Set(ByVal value As DateTime)
            _collectiondate = value
        End Set
    End Property

    Public Property collectedusercode As String
        Get
            Return _collectedusercode
        End Get
        Set(ByVal value As String)
            _collectedusercode = value
        End Set
    End Property

    Public Property collectedcountercode As String
        Get
            Return _collectedcountercode
        End Get
        Set(ByVal value As String)
            _collectedcountercode = value
        End Set
    End Property

    ''' <summary>
    ''' May return Nothing until assigned, because its backing field has no initializer.
    ''' </summary>
    Public Property ChequeNo As String
        Get
            Return _ChequeNo
        End Get
        Set(ByVal value As String)
            _ChequeNo = value
        End Set
    End Property

    Public Property ChequeDate As DateTime
        Get
            Return _ChequeDate
        End Get
        Set(ByVal value As DateTime)
            _ChequeDate = value
        End Set
    End Property

    Public Property CollectedAmt As Decimal
        Get
            Return _CollectedAmt
        End Get
        Set(ByVal value As Decimal)
            _CollectedAmt = value
        End Set
    End Property

    Public Property bmcCardNo As String
        Get
            Return _bmcCardNo
        End Get
        Set(ByVal value As String)
            _bmcCardNo = value
        End Set
    End Property

    Public Property bmcCheckDate As DateTime
        Get
            Return _bmcCheckDate
        End Get
        Set(ByVal value As DateTime)
            _bmcCheckDate = value
        End Set
    End Property

    Public Property bmcCheckNo As String
        Get
            Return _bmcCheckNo
        End Get
        Set(ByVal value As String)
            _bmcCheckNo = value
        End Set
    End Property

    Public Property bmcAccountNo As String
        Get
            Return _bmcAccountNo
        End Get
        Set(ByVal value As String)
            _bmcAccountNo = value
        End Set
    End Property

    Public Property bmcCardName As String
        Get
            Return _bmcCardName
        End Get
        Set(ByVal value As String)
            _bmcCardName = value
        End Set
    End Property

    Public Property bmc_cheque As Decimal
        Get
            Return _bmc_cheque
        End Get
        Set(ByVal value As Decimal)
            _bmc_cheque = value
        End Set
    End Property

    Public Property bmc_card As Decimal
        Get
            Return _bmc_card
        End Get
        Set(ByVal value As Decimal)
            _bmc_card = value
        End Set
    End Property

    Public Property bmdexpirydate As DateTime
        Get
            Return _bmdexpirydate
        End Get
        Set(ByVal value As DateTime)
            _bmdexpirydate = value
        End Set
    End Property

    ''' <summary>
    ''' cardexpirydate, bmdexpirydate and expirydate are three separate dates; each reads as
    ''' DateTime.MinValue until its own setter is called.
    ''' </summary>
    Public Property cardexpirydate As DateTime
        Get
            Return _cardexpirydate
        End Get
        Set(ByVal value As DateTime)
            _cardexpirydate = value
        End Set
    End Property

    Public Property bmc_cash As Decimal
        Get
            Return _bmc_cash
        End Get
        Set(ByVal value As Decimal)
            _bmc_cash = value
        End Set
    End Property

    ''' <summary>
    ''' These code properties start as empty strings and store whatever is given; nothing checks
    ''' them against any list.
    ''' </summary>
    Public Property Bp_Code As String
        Get
            Return _Bp_Code
        End Get
        Set(ByVal value As String)
            _Bp_Code = value
        End Set
    End Property

    Public Property Bkc_Code As String
        Get
            Return _Bkc_Code
        End Get
        Set(ByVal value As String)
            _Bkc_Code = value
        End Set
    End Property

    Public Property Bmc_Banktranstype As String
        Get
            Return _Bmc_Banktranstype
        End Get
        Set(ByVal value As String)
            _Bmc_Banktranstype = value
        End Set
    End Property

    Public Property Sw_Code As String
        Get
            Return _Sw_Code
        End Get
        Set(ByVal value As String)
            _Sw_Code = value
        End Set
    End Property

    ''' <summary>
    ''' IGSTPer is not applied to any amount here; with IGSTPer 18 and grossamt 1000, IGSTAmt stays
    ''' 0 until assigned.
    ''' </summary>
    Public Property IGSTPer As Decimal
        Get
            Return _IGSTPer
        End Get
        Set(ByVal value As Decimal)
            _IGSTPer = value
        End Set
    End Property

    Public Property IGSTAmt As Decimal
        Get
            Return _IGSTAmt
        End Get
        Set(ByVal value As Decimal)
            _IGSTAmt = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts any string; values other than the default "N" are stored as given, with no
    ''' restriction to a fixed set.
    ''' </summary>
    Public Property IGSTBill As String
        Get
            Return _IGSTBill
        End Get
        Set(ByVal value As String)
            _IGSTBill = value
        End Set
    End Property

End Class
