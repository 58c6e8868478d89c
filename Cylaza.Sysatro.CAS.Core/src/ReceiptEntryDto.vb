''' <summary>
''' Every field is a String, including amounts, dates and serials, and none is initialized. Each
''' property therefore returns Nothing until it is set, and the empty constructor below does not
''' change that. The class does no parsing, rounding, summing or cross-checking: values are stored
''' and returned exactly as given. Any relation among them has to be kept by the code that fills or
''' reads the object.
''' </summary>
Public Class ReceiptEntryDto


    Private _DMC_TYPE As String
    ''' <summary>
    ''' This is text like IRN_AMOUNT. Nothing here ties it to IRN_AMOUNT or limits its range.
    ''' </summary>
    Private _IRN_DISCOUNT As String
    Private _DA_CODE As String
    Private _IRC_DESC As String
    ''' <summary>
    ''' Amounts are held as text. Adding two of these properties with + joins the strings instead of
    ''' summing them, because both operands are Strings: "100" + "50" gives "10050". Convert each
    ''' value to a numeric type first. Decide what Nothing or "" should mean before converting,
    ''' since neither becomes a number without that handling.
    ''' </summary>
    Private _IRN_AMOUNT As String
    ''' <summary>
    ''' IRN_CHEQUE, IRN_CARD and IRN_NEFT are separate strings. No total across them is computed
    ''' here, and none is compared with IRN_AMOUNT.
    ''' </summary>
    Private _IRN_CHEQUE As String
    Private _IRC_CHQNO As String
    ''' <summary>
    ''' Dates in this class are plain text with no fixed format. Comparing two of them compares
    ''' characters, not dates: "10/01" sorts before "9/30" because "1" is less than "9". Parse them
    ''' with a known format before ordering them or doing date arithmetic.
    ''' </summary>
    Private _IRD_CHQDATE As String
    ''' <summary>
    ''' Account numbers stay text, so leading zeros are kept: "0012" stays "0012", whereas
    ''' converting it to a number would give 12.
    ''' </summary>
    Private _IRC_ACCNO As String
    Private _IRC_BANK As String
    Private _IRN_CARD As String
    ''' <summary>
    ''' The card fields and the REF card fields (IRC_REFCARDNO, IRC_REFCARDNAME, IRD_REFCARDEXPDT,
    ''' IRC_REFCCAUTHCODE) are separate sets. Filling one set leaves the other as it was.
    ''' </summary>
    Private _IRC_CARDNO As String
    Private _IRC_CARDNAME As String
    ''' <summary>
    ''' IRN_BALANCE, IRN_COLLECTED, IRN_OUTSTAND and IRN_TOTAL are stored independently. Setting one
    ''' never updates the others, so any balance arithmetic must be done, and kept consistent, by
    ''' the caller.
    ''' </summary>
    Private _IRN_BALANCE As String
    ''' <summary>
    ''' The REF cheque fields are kept apart from the cheque fields above. Setting one group never
    ''' copies anything into the other.
    ''' </summary>
    Private _IRN_REFCHEQ As String
    Private _IRC_REFCHQNO As String
    Private _IRD_REFCHQDT As String
    Private _IRC_REFACCNO As String
    Private _IRC_REFBANK As String
    Private _IRN_COLLECTED As String
    Private _IRN_OUTSTAND As String
    ''' <summary>
    ''' IR_NO and PT_NO are text, so prefixes and leading zeros survive. Converting them to numbers
    ''' would make "007" and "7" equal, so compare them as strings unless that merging is intended.
    ''' </summary>
    Private _IR_NO As String
    Private _PT_NO As String
    ''' <summary>
    ''' Serial values are text as well. Sorting them as strings puts "10" before "9", so convert
    ''' them before any numeric ordering.
    ''' </summary>
    Private _IRC_SLNO As String
    Private _IRD_DATE As String
    ''' <summary>
    ''' IRN_ADJPAID and IRN_ADJRECV are separate strings, and no netting between them is done here.
    ''' </summary>
    Private _IRN_ADJPAID As String
    Private _IRN_ADJRECV As String
    Private _US_CODE As String
    Private _IRC_PATIENT As String
    Private _IRN_TOTAL As String
    Private _CN_CODE As String
    Private _IPC_ENT As String
    Private _DMC_SLNO As String
    ''' <summary>
    ''' IRC_CLOSE and IRC_CANCEL accept any string, and no allowed set of values is enforced here.
    ''' Under the default Option Compare Binary, "Y" and "y" are unequal. Visual Basic's = operator
    ''' treats Nothing and "" as equal, but String.Equals does not, so the chosen comparison decides
    ''' whether an unset flag matches an empty one.
    ''' </summary>
    Private _IRC_CLOSE As String
    ''' <summary>
    ''' IRC_FINYEAR is not derived from IRD_DATE here; both are set separately and may disagree.
    ''' </summary>
    Private _IRC_FINYEAR As String
    Private _IRN_REFCARD As String
    Private _IRC_REFCARDNO As String
    Private _IRC_REFCARDNAME As String
    Private _IRD_REFCARDEXPDT As String
    Private _IRC_CCAUTHCODE As String
    ''' <summary>
    ''' Expiry dates are text in whatever form the caller supplies. No month or year range is
    ''' checked, so a malformed value is accepted.
    ''' </summary>
    Private _IRD_CARDEXPDT As String
    Private _IRC_REFCCAUTHCODE As String
    ''' <summary>
    ''' The tax and cess values and their COLL counterparts are four separate strings. Nothing here
    ''' computes one from another.
    ''' </summary>
    Private _IRN_SALETAX As String
    Private _IRN_CESS As String
    Private _IRN_SALETAXCOLL As String
    Private _IRN_CESSCOLL As String
    Private _IPC_MHCODE As String
    Private _DC_CODE As String
    ''' <summary>
    ''' IRN_NEFT, IRC_NEFTREFNO, IRD_NEFTDATE and IRC_NEFTBANK are set independently. An amount can
    ''' be stored without the matching reference or date, so readers must check each field.
    ''' </summary>
    Private _IRN_NEFT As String
    Private _IRC_NEFTREFNO As String
    Private _IRD_NEFTDATE As String
    Private _IRC_NEFTBANK As String
    Private _IRC_HOSBKCCODE As String
    Private _IRC_CARDAPPCODE As String
    Private _IRC_CANCEL As String
    Private _IRC_PAN As String
    Private _IRC_BANKTRANSTYPE As String
    Private _SW_CODE As String
    Private _BP_CODE As String
    ''' <summary>
    ''' The trc_ and trn_ names mix cases. Visual Basic identifiers are case-insensitive, so a new
    ''' member that differs from one of these only in case, such as TRC_MACHINE, would clash at
    ''' compile time.
    ''' </summary>
    Private _trc_pkslno As String
    Private _trc_MACHINE As String
    Private _trc_OSUSER As String
    Private _trc_EDUSCODE As String
    ''' <summary>
    ''' This is stored as text, like the other trn_ values, and no numeric range is checked.
    ''' </summary>
    Private _trn_orasid As String
    Private _trn_oraserial As String
    Private _trn_type As String
    Private _trc_websessionid As String
    Private _Ip_No As String
    ''' <summary>
    ''' The name is used as spelled. Renaming it changes the public member that callers compile
    ''' against.
    ''' </summary>
    Private _OnlinePayementKey As String
    ''' <summary>
    ''' These REFPAT fields and IRC_REFIFSCNO are stored independently of IRC_REFACCNO and
    ''' IRC_REFBANK. Nothing here keeps the two account records in agreement.
    ''' </summary>
    Private _IRC_REFPATHOLDERNAME As String
    Private _IRC_REFPATACCNO As String
    Private _IRC_REFPATBANK As String
    Private _IRC_REFIFSCNO As String
    Private _IRC_SWBKCCODE As String


    ''' <summary>
    ''' Standard constructor
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Gets or sets the DMC_TYPE
    ''' </summary>
    ''' <value>The DMC_TYPE.</value>
    ''' <returns>The DMC_TYPE.</returns>
    Public Property DMC_TYPE() As String
        Get
            Return _DMC_TYPE
        End Get
        Set(ByVal value As String)
            _DMC_TYPE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRN_DISCOUNT
    ''' </summary>
    ''' <value>The IRN_DISCOUNT.</value>
    ''' <returns>The IRN_DISCOUNT.</returns>
    Public Property IRN_DISCOUNT() As String
        Get
            Return _IRN_DISCOUNT
        End Get
        Set(ByVal value As String)
            _IRN_DISCOUNT = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the DA_CODE
    ''' </summary>
    ''' <value>The DA_CODE.</value>
    ''' <returns>The DA_CODE.</returns>
    Public Property DA_CODE() As String
        Get
            Return _DA_CODE
        End Get
        Set(ByVal value As String)
            _DA_CODE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_DESC
    ''' </summary>
    ''' <value>The IRC_DESC.</value>
    ''' <returns>The IRC_DESC.</returns>
    Public Property IRC_DESC() As String
        Get
            Return _IRC_DESC
        End Get
        Set(ByVal value As String)
            _IRC_DESC = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRN_AMOUNT
    ''' </summary>
    ''' <value>The IRN_AMOUNT.</value>
    ''' <returns>The IRN_AMOUNT.</returns>
    Public Property IRN_AMOUNT() As String
        Get
            Return _IRN_AMOUNT
        End Get
        Set(ByVal value As String)
            _IRN_AMOUNT = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRN_CHEQUE
    ''' </summary>
    ''' <value>The IRN_CHEQUE.</value>
    ''' <returns>The IRN_CHEQUE.</returns>
    Public Property IRN_CHEQUE() As String
        Get
            Return _IRN_CHEQUE
        End Get
        Set(ByVal value As String)
            _IRN_CHEQUE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_CHQNO
    ''' </summary>
    ''' <value>The IRC_CHQNO.</value>
    ''' <returns>The IRC_CHQNO.</returns>
    Public Property IRC_CHQNO() As String
        Get
            Return _IRC_CHQNO
        End Get
        Set(ByVal value As String)
            _IRC_CHQNO = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRD_CHQDATE
    ''' </summary>
    ''' <value>The IRD_CHQDATE.</value>
    ''' <returns>The IRD_CHQDATE.</returns>
    Public Property IRD_CHQDATE() As String
        Get
            Return _IRD_CHQDATE
        End Get
        Set(ByVal value As String)
            _IRD_CHQDATE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_ACCNO
    ''' </summary>
    ''' <value>The IRC_ACCNO.</value>
    ''' <returns>The IRC_ACCNO.</returns>
    Public Property IRC_ACCNO() As String
        Get
            Return _IRC_ACCNO
        End Get
        Set(ByVal value As String)
            _IRC_ACCNO = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_BANK
    ''' </summary>
    ''' <value>The IRC_BANK.</value>
    ''' <returns>The IRC_BANK.</returns>
    Public Property IRC_BANK() As String
        Get
            Return _IRC_BANK
        End Get
        Set(ByVal value As String)
            _IRC_BANK = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRN_CARD
    ''' </summary>
    ''' <value>The IRN_CARD.</value>
    ''' <returns>The IRN_CARD.</returns>
    Public Property IRN_CARD() As String
        Get
            Return _IRN_CARD
        End Get
        Set(ByVal value As String)
            _IRN_CARD = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_CARDNO
    ''' </summary>
    ''' <value>The IRC_CARDNO.</value>
    ''' <returns>The IRC_CARDNO.</returns>
    Public Property IRC_CARDNO() As String
        Get
            Return _IRC_CARDNO
        End Get
        Set(ByVal value As String)
            _IRC_CARDNO = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_CARDNAME
    ''' </summary>
    ''' <value>The IRC_CARDNAME.</value>
    ''' <returns>The IRC_CARDNAME.</returns>
    Public Property IRC_CARDNAME() As String
        Get
            Return _IRC_CARDNAME
        End Get
        Set(ByVal value As String)
            _IRC_CARDNAME = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRN_BALANCE
    ''' </summary>
    ''' <value>The IRN_BALANCE.</value>
    ''' <returns>The IRN_BALANCE.</returns>
    Public Property IRN_BALANCE() As String
        Get
            Return _IRN_BALANCE
        End Get
        Set(ByVal value As String)
            _IRN_BALANCE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRN_REFCHEQ
    ''' </summary>
    ''' <value>The IRN_REFCHEQ.</value>
    ''' <returns>The IRN_REFCHEQ.</returns>
    Public Property IRN_REFCHEQ() As String
        Get
            Return _IRN_REFCHEQ
        End Get
        Set(ByVal value As String)
            _IRN_REFCHEQ = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_REFCHQNO
    ''' </summary>
    ''' <value>The IRC_REFCHQNO.</value>
    ''' <returns>The IRC_REFCHQNO.</returns>
    Public Property IRC_REFCHQNO() As String
        Get
            Return _IRC_REFCHQNO
        End Get
        Set(ByVal value As String)
            _IRC_REFCHQNO = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRD_REFCHQDT
    ''' </summary>
    ''' <value>The IRD_REFCHQDT.</value>
    ''' <returns>The IRD_REFCHQDT.</returns>
    Public Property IRD_REFCHQDT() As String
        Get
            Return _IRD_REFCHQDT
        End Get
        Set(ByVal value As String)
            _IRD_REFCHQDT = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_REFACCNO
    ''' </summary>
    ''' <value>The IRC_REFACCNO.</value>
    ''' <returns>The IRC_REFACCNO.</returns>
    Public Property IRC_REFACCNO() As String
        Get
            Return _IRC_REFACCNO
        End Get
        Set(ByVal value As String)
            _IRC_REFACCNO = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_REFBANK
    ''' </summary>
    ''' <value>The IRC_REFBANK.</value>
    ''' <returns>The IRC_REFBANK.</returns>
    Public Property IRC_REFBANK() As String
        Get
            Return _IRC_REFBANK
        End Get
        Set(ByVal value As String)
            _IRC_REFBANK = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRN_COLLECTED
    ''' </summary>
    ''' <value>The IRN_COLLECTED.</value>
    ''' <returns>The IRN_COLLECTED.</returns>
    Public Property IRN_COLLECTED() As String
        Get
            Return _IRN_COLLECTED
        End Get
        Set(ByVal value As String)
            _IRN_COLLECTED = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRN_OUTSTAND
    ''' </summary>
    ''' <value>The IRN_OUTSTAND.</value>
    ''' <returns>The IRN_OUTSTAND.</returns>
    Public Property IRN_OUTSTAND() As String
        Get
            Return _IRN_OUTSTAND
        End Get
        Set(ByVal value As String)
            _IRN_OUTSTAND = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IR_NO
    ''' </summary>
    ''' <value>The IR_NO.</value>
    ''' <returns>The IR_NO.</returns>
    Public Property IR_NO() As String
        Get
            Return _IR_NO
        End Get
        Set(ByVal value As String)
            _IR_NO = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the PT_NO
    ''' </summary>
    ''' <value>The PT_NO.</value>
    ''' <returns>The PT_NO.</returns>
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal value As String)
            _PT_NO = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_SLNO
    ''' </summary>
    ''' <value>The IRC_SLNO.</value>
    ''' <returns>The IRC_SLNO.</returns>
    Public Property IRC_SLNO() As String
        Get
            Return _IRC_SLNO
        End Get
        Set(ByVal value As String)
            _IRC_SLNO = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRD_DATE
    ''' </summary>
    ''' <value>The IRD_DATE.</value>
    ''' <returns>The IRD_DATE.</returns>
    Public Property IRD_DATE() As String
        Get
            Return _IRD_DATE
        End Get
        Set(ByVal value As String)
            _IRD_DATE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRN_ADJPAID
    ''' </summary>
    ''' <value>The IRN_ADJPAID.</value>
    ''' <returns>The IRN_ADJPAID.</returns>
    Public Property IRN_ADJPAID() As String
        Get
            Return _IRN_ADJPAID
        End Get
        Set(ByVal value As String)
            _IRN_ADJPAID = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRN_ADJRECV
    ''' </summary>
    ''' <value>The IRN_ADJRECV.</value>
    ''' <returns>The IRN_ADJRECV.</returns>
    Public Property IRN_ADJRECV() As String
        Get
            Return _IRN_ADJRECV
        End Get
        Set(ByVal value As String)
            _IRN_ADJRECV = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the US_CODE
    ''' </summary>
    ''' <value>The US_CODE.</value>
    ''' <returns>The US_CODE.</returns>
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_PATIENT
    ''' </summary>
    ''' <value>The IRC_PATIENT.</value>
    ''' <returns>The IRC_PATIENT.</returns>
    Public Property IRC_PATIENT() As String
        Get
            Return _IRC_PATIENT
        End Get
        Set(ByVal value As String)
            _IRC_PATIENT = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRN_TOTAL
    ''' </summary>
    ''' <value>The IRN_TOTAL.</value>
    ''' <returns>The IRN_TOTAL.</returns>
    Public Property IRN_TOTAL() As String
        Get
            Return _IRN_TOTAL
        End Get
        Set(ByVal value As String)
            _IRN_TOTAL = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the CN_CODE
    ''' </summary>
    ''' <value>The CN_CODE.</value>
    ''' <returns>The CN_CODE.</returns>
    Public Property CN_CODE() As String
        Get
            Return _CN_CODE
        End Get
        Set(ByVal value As String)
            _CN_CODE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IPC_ENT
    ''' </summary>
    ''' <value>The IPC_ENT.</value>
    ''' <returns>The IPC_ENT.</returns>
    Public Property IPC_ENT() As String
        Get
            Return _IPC_ENT
        End Get
        Set(ByVal value As String)
            _IPC_ENT = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the DMC_SLNO
    ''' </summary>
    ''' <value>The DMC_SLNO.</value>
    ''' <returns>The DMC_SLNO.</returns>
    Public Property DMC_SLNO() As String
        Get
            Return _DMC_SLNO
        End Get
        Set(ByVal value As String)
            _DMC_SLNO = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_CLOSE
    ''' </summary>
    ''' <value>The IRC_CLOSE.</value>
    ''' <returns>The IRC_CLOSE.</returns>
    Public Property IRC_CLOSE() As String
        Get
            Return _IRC_CLOSE
        End Get
        Set(ByVal value As String)
            _IRC_CLOSE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_FINYEAR
    ''' </summary>
    ''' <value>The IRC_FINYEAR.</value>
    ''' <returns>The IRC_FINYEAR.</returns>
    Public Property IRC_FINYEAR() As String
        Get
            Return _IRC_FINYEAR
        End Get
        Set(ByVal value As String)
            _IRC_FINYEAR = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRN_REFCARD
    ''' </summary>
    ''' <value>The IRN_REFCARD.</value>
    ''' <returns>The IRN_REFCARD.</returns>
    Public Property IRN_REFCARD() As String
        Get
            Return _IRN_REFCARD
        End Get
        Set(ByVal value As String)
            _IRN_REFCARD = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_REFCARDNO
    ''' </summary>
    ''' <value>The IRC_REFCARDNO.</value>
    ''' <returns>The IRC_REFCARDNO.</returns>
    Public Property IRC_REFCARDNO() As String
        Get
            Return _IRC_REFCARDNO
        End Get
        Set(ByVal value As String)
            _IRC_REFCARDNO = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_REFCARDNAME
    ''' </summary>
    ''' <value>The IRC_REFCARDNAME.</value>
    ''' <returns>The IRC_REFCARDNAME.</returns>
    Public Property IRC_REFCARDNAME() As String
        Get
            Return _IRC_REFCARDNAME
        End Get
        Set(ByVal value As String)
            _IRC_REFCARDNAME = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRD_REFCARDEXPDT
    ''' </summary>
    ''' <value>The IRD_REFCARDEXPDT.</value>
    ''' <returns>The IRD_REFCARDEXPDT.</returns>
    Public Property IRD_REFCARDEXPDT() As String
        Get
            Return _IRD_REFCARDEXPDT
        End Get
        Set(ByVal value As String)
            _IRD_REFCARDEXPDT = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_CCAUTHCODE
    ''' </summary>
    ''' <value>The IRC_CCAUTHCODE.</value>
    ''' <returns>The IRC_CCAUTHCODE.</returns>
    Public Property IRC_CCAUTHCODE() As String
        Get
            Return _IRC_CCAUTHCODE
        End Get
        Set(ByVal value As String)
            _IRC_CCAUTHCODE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRD_CARDEXPDT
    ''' </summary>
    ''' <value>The IRD_CARDEXPDT.</value>
    ''' <returns>The IRD_CARDEXPDT.</returns>
    Public Property IRD_CARDEXPDT() As String
        Get
            Return _IRD_CARDEXPDT
        End Get
        Set(ByVal value As String)
            _IRD_CARDEXPDT = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_REFCCAUTHCODE
    ''' </summary>
    ''' <value>The IRC_REFCCAUTHCODE.</value>
    ''' <returns>The IRC_REFCCAUTHCODE.</returns>
    Public Property IRC_REFCCAUTHCODE() As String
        Get
            Return _IRC_REFCCAUTHCODE
        End Get
        Set(ByVal value As String)
            _IRC_REFCCAUTHCODE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRN_SALETAX
    ''' </summary>
    ''' <value>The IRN_SALETAX.</value>
    ''' <returns>The IRN_SALETAX.</returns>
    Public Property IRN_SALETAX() As String
        Get
            Return _IRN_SALETAX
        End Get
        Set(ByVal value As String)
            _IRN_SALETAX = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRN_CESS
    ''' </summary>
    ''' <value>The IRN_CESS.</value>
    ''' <returns>The IRN_CESS.</returns>
    Public Property IRN_CESS() As String
        Get
            Return _IRN_CESS
        End Get
        Set(ByVal value As String)
            _IRN_CESS = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRN_SALETAXCOLL
    ''' </summary>
    ''' <value>The IRN_SALETAXCOLL.</value>
    ''' <returns>The IRN_SALETAXCOLL.</returns>
    Public Property IRN_SALETAXCOLL() As String
        Get
            Return _IRN_SALETAXCOLL
        End Get
        Set(ByVal value As String)
            _IRN_SALETAXCOLL = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRN_CESSCOLL
    ''' </summary>
    ''' <value>The IRN_CESSCOLL.</value>
    ''' <returns>The IRN_CESSCOLL.</returns>
    Public Property IRN_CESSCOLL() As String
        Get
            Return _IRN_CESSCOLL
        End Get
        Set(ByVal value As String)
            _IRN_CESSCOLL = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IPC_MHCODE
    ''' </summary>
    ''' <value>The IPC_MHCODE.</value>
    ''' <returns>The IPC_MHCODE.</returns>
    Public Property IPC_MHCODE() As String
        Get
            Return _IPC_MHCODE
        End Get
        Set(ByVal value As String)
            _IPC_MHCODE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the DC_CODE
    ''' </summary>
    ''' <value>The DC_CODE.</value>
    ''' <returns>The DC_CODE.</returns>
    Public Property DC_CODE() As String
        Get
            Return _DC_CODE
        End Get
        Set(ByVal value As String)
            _DC_CODE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRN_NEFT
    ''' </summary>
    ''' <value>The IRN_NEFT.</value>
    ''' <returns>The IRN_NEFT.</returns>
    Public Property IRN_NEFT() As String
        Get
            Return _IRN_NEFT
        End Get
        Set(ByVal value As String)
            _IRN_NEFT = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_NEFTREFNO
    ''' </summary>
    ''' <value>The IRC_NEFTREFNO.</value>
    ''' <returns>The IRC_NEFTREFNO.</returns>
    Public Property IRC_NEFTREFNO() As String
        Get
            Return _IRC_NEFTREFNO
        End Get
        Set(ByVal value As String)
            _IRC_NEFTREFNO = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRD_NEFTDATE
    ''' </summary>
    ''' <value>The IRD_NEFTDATE.</value>
    ''' <returns>The IRD_NEFTDATE.</returns>
    Public Property IRD_NEFTDATE() As String
        Get
            Return _IRD_NEFTDATE
        End Get
        Set(ByVal value As String)
            _IRD_NEFTDATE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_NEFTBANK
    ''' </summary>
    ''' <value>The IRC_NEFTBANK.</value>
    ''' <returns>The IRC_NEFTBANK.</returns>
    Public Property IRC_NEFTBANK() As String
        Get
            Return _IRC_NEFTBANK
        End Get
        Set(ByVal value As String)
            _IRC_NEFTBANK = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_HOSBKCCODE
    ''' </summary>
    ''' <value>The IRC_HOSBKCCODE.</value>
    ''' <returns>The IRC_HOSBKCCODE.</returns>
    Public Property IRC_HOSBKCCODE() As String
        Get
            Return _IRC_HOSBKCCODE
        End Get
        Set(ByVal value As String)
            _IRC_HOSBKCCODE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_CARDAPPCODE
    ''' </summary>
    ''' <value>The IRC_CARDAPPCODE.</value>
    ''' <returns>The IRC_CARDAPPCODE.</returns>
    Public Property IRC_CARDAPPCODE() As String
        Get
            Return _IRC_CARDAPPCODE
        End Get
        Set(ByVal value As String)
            _IRC_CARDAPPCODE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_CANCEL
    ''' </summary>
    ''' <value>The IRC_CANCEL.</value>
    ''' <returns>The IRC_CANCEL.</returns>
    Public Property IRC_CANCEL() As String
        Get
            Return _IRC_CANCEL
        End Get
        Set(ByVal value As String)
            _IRC_CANCEL = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_PAN
    ''' </summary>
    ''' <value>The IRC_PAN.</value>
    ''' <returns>The IRC_PAN.</returns>
    Public Property IRC_PAN() As String
        Get
            Return _IRC_PAN
        End Get
        Set(ByVal value As String)
            _IRC_PAN = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_BANKTRANSTYPE
    ''' </summary>
    ''' <value>The IRC_BANKTRANSTYPE.</value>
    ''' <returns>The IRC_BANKTRANSTYPE.</returns>
    Public Property IRC_BANKTRANSTYPE() As String
        Get
            Return _IRC_BANKTRANSTYPE
        End Get
        Set(ByVal value As String)
            _IRC_BANKTRANSTYPE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the SW_CODE
    ''' </summary>
    ''' <value>The SW_CODE.</value>
    ''' <returns>The SW_CODE.</returns>
    Public Property SW_CODE() As String
        Get
            Return _SW_CODE
        End Get
        Set(ByVal value As String)
            _SW_CODE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the BP_CODE
    ''' </summary>
    ''' <value>The BP_CODE.</value>
    ''' <returns>The BP_CODE.</returns>
    Public Property BP_CODE() As String
        Get
            Return _BP_CODE
        End Get
        Set(ByVal value As String)
            _BP_CODE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the trc_pkslno
    ''' </summary>
    ''' <value>The trc_pkslno.</value>
    ''' <returns>The trc_pkslno.</returns>
    Public Property trc_pkslno() As String
        Get
            Return _trc_pkslno
        End Get
        Set(ByVal value As String)
            _trc_pkslno = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the trc_MACHINE
    ''' </summary>
    ''' <value>The trc_MACHINE.</value>
    ''' <returns>The trc_MACHINE.</returns>
    Public Property trc_MACHINE() As String
        Get
            Return _trc_MACHINE
        End Get
        Set(ByVal value As String)
            _trc_MACHINE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the trc_OSUSER
    ''' </summary>
    ''' <value>The trc_OSUSER.</value>
    ''' <returns>The trc_OSUSER.</returns>
    Public Property trc_OSUSER() As String
        Get
            Return _trc_OSUSER
        End Get
        Set(ByVal value As String)
            _trc_OSUSER = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the trc_EDUSCODE
    ''' </summary>
    ''' <value>The trc_EDUSCODE.</value>
    ''' <returns>The trc_EDUSCODE.</returns>
    Public Property trc_EDUSCODE() As String
        Get
            Return _trc_EDUSCODE
        End Get
        Set(ByVal value As String)
            _trc_EDUSCODE = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the trn_orasid
    ''' </summary>
    ''' <value>The trn_orasid.</value>
    ''' <returns>The trn_orasid.</returns>
    Public Property trn_orasid() As String
        Get
            Return _trn_orasid
        End Get
        Set(ByVal value As String)
            _trn_orasid = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the trn_oraserial
    ''' </summary>
    ''' <value>The trn_oraserial.</value>
    ''' <returns>The trn_oraserial.</returns>
    Public Property trn_oraserial() As String
        Get
            Return _trn_oraserial
        End Get
        Set(ByVal value As String)
            _trn_oraserial = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the trn_type
    ''' </summary>
    ''' <value>The trn_type.</value>
    ''' <returns>The trn_type.</returns>
    Public Property trn_type() As String
        Get
            Return _trn_type
        End Get
        Set(ByVal value As String)
            _trn_type = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the trc_websessionid
    ''' </summary>
    ''' <value>The trc_websessionid.</value>
    ''' <returns>The trc_websessionid.</returns>
    Public Property trc_websessionid() As String
        Get
            Return _trc_websessionid
        End Get
        Set(ByVal value As String)
            _trc_websessionid = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the Ip_No
    ''' </summary>
    ''' <value>The Ip_No.</value>
    ''' <returns>The Ip_No.</returns>
    Public Property Ip_No() As String
        Get
            Return _Ip_No
        End Get
        Set(ByVal value As String)
            _Ip_No = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the OnlinePayementKey
    ''' </summary>
    ''' <value>The OnlinePayementKey.</value>
    ''' <returns>The OnlinePayementKey.</returns>
    Public Property OnlinePayementKey() As String
        Get
            Return _OnlinePayementKey
        End Get
        Set(ByVal value As String)
            _OnlinePayementKey = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_REFPATHOLDERNAME
    ''' </summary>
    ''' <value>The IRC_REFPATHOLDERNAME.</value>
    ''' <returns>The IRC_REFPATHOLDERNAME.</returns>
    Public Property IRC_REFPATHOLDERNAME() As String
        Get
            Return _IRC_REFPATHOLDERNAME
        End Get
        Set(ByVal value As String)
            _IRC_REFPATHOLDERNAME = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_REFPATACCNO
    ''' </summary>
    ''' <value>The IRC_REFPATACCNO.</value>
    ''' <returns>The IRC_REFPATACCNO.</returns>
    Public Property IRC_REFPATACCNO() As String
        Get
            Return _IRC_REFPATACCNO
        End Get
        Set(ByVal value As String)
            _IRC_REFPATACCNO = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_REFPATBANK
    ''' </summary>
    ''' <value>The IRC_REFPATBANK.</value>
    ''' <returns>The IRC_REFPATBANK.</returns>
    Public Property IRC_REFPATBANK() As String
        Get
            Return _IRC_REFPATBANK
        End Get
        Set(ByVal value As String)
            _IRC_REFPATBANK = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_REFIFSCNO
    ''' </summary>
    ''' <value>The IRC_REFIFSCNO.</value>
    ''' <returns>The IRC_REFIFSCNO.</returns>
    Public Property IRC_REFIFSCNO() As String
        Get
            Return _IRC_REFIFSCNO
        End Get
        Set(ByVal value As String)
            _IRC_REFIFSCNO = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the IRC_SWBKCCODE
    ''' </summary>
    ''' <value>The IRC_SWBKCCODE.</value>
    ''' <returns>The IRC_SWBKCCODE.</returns>
    Public Property IRC_SWBKCCODE() As String
        Get
            Return _IRC_SWBKCCODE
        End Get
        Set(ByVal value As String)
            _IRC_SWBKCCODE = value
        End Set
    End Property

End Class
