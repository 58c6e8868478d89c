''' <summary>
''' Holds one line of a credit note. Many names match IPCreditNoteroomdetlDto, but there is no
''' shared base and no copy between the two. A field added or renamed in one is not reflected in the
''' other. Equality is by reference, so duplicate lines in a list are not detected by Contains or
''' Distinct.
''' </summary>
Public Class IPCreditNoteroomitemdetlDto
    ''' <summary>
    ''' The class declares no constructor, so Visual Basic supplies a public parameterless one. A
    ''' new instance starts with every String field set to Nothing and the date field at its
    ''' default, and each field stays that way until a caller sets its property.
    ''' </summary>
    Private _RIC_SLNO As String
    Private _RIN_SL As String
    Private _RI_NO As String
    Private _RIC_CACR As String
    ''' <summary>
    ''' DMC_SLNO, IP_NO and the other code and number fields are plain text with no length or format
    ''' check. A value with trailing spaces is kept as given, and under the default Option Compare
    ''' Binary the = operator treats "A " and "A" as different.
    ''' </summary>
    Private _DMC_SLNO As String
    Private _IP_NO As String
    Private _RIC_TYPE As String
    ''' <summary>
    ''' Unset, RID_DATE reads DateTime.MinValue rather than Nothing.
    ''' </summary>
    Private _RID_DATE As DateTime
    Private _OU_CODE As String
    Private _CN_CODE As String
    Private _PC_CODE As String
    Private _RIN_MODULESLNO As String
    ''' <summary>
    ''' RIN_UNIT is stored separately from RIN_QTY, and nothing here ties the two together. Changing
    ''' the unit leaves the quantity text as it was, so a caller that converts between units must
    ''' rewrite both.
    ''' </summary>
    Private _RIN_UNIT As String
    ''' <summary>
    ''' Quantity, rate and amounts are all text, and nothing derives one from another. A quantity of
    ''' "2" and a rate of "150" with a gross of "250" is accepted as is. Numeric sorting or
    ''' comparison needs parsing first, because "10" sorts before "9" as text.
    ''' </summary>
    Private _RIN_QTY As String
    ''' <summary>
    ''' RID_ACTUALRATE and RIN_RATE are separate fields. Setting one never changes the other.
    ''' </summary>
    Private _RID_ACTUALRATE As String
    Private _RIN_RATE As String
    ''' <summary>
    ''' Parsing these amount strings with CDec or Decimal.Parse follows the current culture. "1,500"
    ''' reads as one thousand five hundred where the comma groups digits, but as one and a half
    ''' where the comma is the decimal separator, so the same stored text can give different numbers
    ''' on different machines.
    ''' </summary>
    Private _RIN_GROSS As String
    ''' <summary>
    ''' RIN_DISPER and RIN_DISAMT are both stored and neither is derived from the other. A caller
    ''' that changes one must set the other itself.
    ''' </summary>
    Private _RIN_DISPER As String
    Private _RIN_DISAMT As String
    ''' <summary>
    ''' RIN_NETAMT is kept apart from RIN_GROSS and RIN_DISAMT. A gross of "300" with a discount
    ''' amount of "30" and a net of "300" is stored as is, so any total built from these lines
    ''' should say which of the three it reads.
    ''' </summary>
    Private _RIN_NETAMT As String
    ''' <summary>
    ''' RIC_HOUR takes any text, so "1.5" and "01:30" are both accepted. A caller that parses this
    ''' field has to agree with whoever set it on a single form.
    ''' </summary>
    Private _RIC_HOUR As String
    Private _RMC_OCCUPBY As String
    Private _RT_CODE As String
    Private _DO_CODE As String
    ''' <summary>
    ''' The same holds for RIN_COPAYMENTPER and RIN_COPAYMENT, and for RIN_PTPAYABLE and RIN_CREDIT
    ''' below.
    ''' </summary>
    Private _RIN_COPAYMENTPER As String
    Private _RIN_COPAYMENT As String
    Private _RIN_PTPAYABLE As String
    Private _RIN_CREDIT As String
    Private _RIC_SCHEME As String
    Private _INS_SLNO As String
    ''' <summary>
    ''' RIC_CANCEL is text rather than Boolean. A test against a literal uses Option Compare Binary
    ''' by default, so "y" and "Y" differ unless the caller normalises case first, and Nothing and
    ''' "" are two distinct unset states.
    ''' </summary>
    Private _RIC_CANCEL As String
    Private _US_CODE As String
    Private _PD_CODE As String
    ''' <summary>
    ''' SR_FEE is a String like the amounts above, and no member here adds it to or compares it with
    ''' RIN_GROSS or RIN_NETAMT.
    ''' </summary>
    Private _SR_FEE As String
    Private _MH_CODE As String
    ''' <summary>
    ''' surdocode and sr_code are lower case, but Visual Basic names are case-insensitive. A new
    ''' member called SR_CODE would clash with sr_code instead of adding a new one.
    ''' </summary>
    Private _surdocode As String
    Private _sr_code As String
    ''' <summary>
    ''' BMC_CNT is String here and in IPDischargeInvgstDto, so values pass between the two without
    ''' conversion.
    ''' </summary>
    Private _BMC_CNT As String
    ''' <summary>
    ''' ITC_DOCNO and ITC_DOCTYPE are independent fields. Setting one neither clears nor checks the
    ''' other, so a line can hold a number with no type, or a type with no number.
    ''' </summary>
    Private _ITC_DOCNO As String
    Private _ITC_DOCTYPE As String
    Private _VS_CODE As String
    Private _RIN_TAXCODE As String
    ''' <summary>
    ''' RIN_TAXPER, RIN_GSTSPLITER and RIN_TAXSPLITPER take any text. There is no range check, so
    ''' "-5" or "250" are kept as given.
    ''' </summary>
    Private _RIN_TAXPER As String
    ''' <summary>
    ''' RIN_TOTTAX is not derived from the split fields below. RIN_CGST "9" and RIN_SGST "9" with
    ''' RIN_TOTTAX "20" are kept unchanged, so a total shown to a user can disagree with its parts
    ''' unless the caller recomputes it.
    ''' </summary>
    Private _RIN_TOTTAX As String
    Private _RIN_TOTTAXCH As String
    Private _RIN_TOTTAXCR As String
    ''' <summary>
    ''' RIN_CGST, RIN_CGSTCH and RIN_CGSTCR are three separate strings. Writing RIN_CGST does not
    ''' split it into the other two, and writing those two does not sum them back into RIN_CGST.
    ''' </summary>
    Private _RIN_CGST As String
    Private _RIN_CGSTCH As String
    Private _RIN_CGSTCR As String
    ''' <summary>
    ''' The RIN_SGST group behaves in the same way as the RIN_CGST group above. Nothing here checks
    ''' that the two groups match each other or match RIN_TAXPER.
    ''' </summary>
    Private _RIN_SGST As String
    Private _RIN_SGSTCH As String
    Private _RIN_SGSTCR As String
    Private _RIN_GSTSPLITER As String
    Private _RIN_TAXSPLITPER As String
    ''' <summary>
    ''' Setters store the value as given, Nothing included. Unset String fields read Nothing.
    ''' </summary>
    Public Property RIC_SLNO() As String
        Get
            ' .NET strings are immutable, so handing back the stored reference gives the caller
            ' nothing through which to change this field. Only the setter can replace the value.
            Return _RIC_SLNO
        End Get
        Set(ByVal value As String)
            ' The setter raises no change event and the class does not implement
            ' INotifyPropertyChanged. A data-bound control showing this object will not refresh by
            ' itself after a property is written in code.
            _RIC_SLNO = value
        End Set
    End Property
    ''' <summary>
    ''' Each property name is its field name without the leading underscore. Renaming one without
    ''' the other still compiles, so a search for a name has to cover both forms.
    ''' </summary>
    Public Property RIN_SL() As String
        Get
            Return _RIN_SL
        End Get
        Set(ByVal value As String)
            _RIN_SL = value
        End Set
    End Property
    Public Property RI_NO() As String
        Get
            Return _RI_NO
        End Get
        Set(ByVal value As String)
            _RI_NO = value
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
    Public Property DMC_SLNO() As String
        Get
            Return _DMC_SLNO
        End Get
        Set(ByVal value As String)
            _DMC_SLNO = value
        End Set
    End Property
    Public Property IP_NO() As String
        Get
            Return _IP_NO
        End Get
        Set(ByVal value As String)
            _IP_NO = value
        End Set
    End Property
    Public Property RIC_TYPE() As String
        Get
            Return _RIC_TYPE
        End Get
        Set(ByVal value As String)
            _RIC_TYPE = value
        End Set
    End Property
    ''' <summary>
    ''' The getter and setter keep the DateTime exactly as given, including its Kind, with no
    ''' conversion to local or universal time. DateTime equality compares ticks only, so two values
    ''' with equal ticks but different Kind compare equal.
    ''' </summary>
    Public Property RID_DATE() As DateTime
        Get
            Return _RID_DATE
        End Get
        Set(ByVal value As DateTime)
            _RID_DATE = value
        End Set
    End Property
    Public Property OU_CODE() As String
        Get
            Return _OU_CODE
        End Get
        Set(ByVal value As String)
            _OU_CODE = value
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
    Public Property PC_CODE() As String
        Get
            Return _PC_CODE
        End Get
        Set(ByVal value As String)
            _PC_CODE = value
        End Set
    End Property
    Public Property RIN_MODULESLNO() As String
        Get
            Return _RIN_MODULESLNO
        End Get
        Set(ByVal value As String)
            _RIN_MODULESLNO = value
        End Set
    End Property
    Public Property RIN_UNIT() As String
        Get
            Return _RIN_UNIT
        End Get
        Set(ByVal value As String)
            _RIN_UNIT = value
        End Set
    End Property
    ''' <summary>
    ''' Because the quantity is text, "2", "2.0" and " 2" are three different stored values. Code
    ''' that groups or matches lines by quantity sees them as distinct unless it parses them first.
    ''' </summary>
    Public Property RIN_QTY() As String
        Get
            Return _RIN_QTY
        End Get
        Set(ByVal value As String)
            _RIN_QTY = value
        End Set
    End Property
    Public Property RID_ACTUALRATE() As String
        Get
            Return _RID_ACTUALRATE
        End Get
        Set(ByVal value As String)
            _RID_ACTUALRATE = value
        End Set
    End Property
    Public Property RIN_RATE() As String
        Get
            Return _RIN_RATE
        End Get
        Set(ByVal value As String)
            _RIN_RATE = value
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
    Public Property RIN_DISPER() As String
        Get
            Return _RIN_DISPER
        End Get
        Set(ByVal value As String)
            _RIN_DISPER = value
        End Set
    End Property
    Public Property RIN_DISAMT() As String
        Get
            Return _RIN_DISAMT
        End Get
        Set(ByVal value As String)
            _RIN_DISAMT = value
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
    Public Property RIC_HOUR() As String
        Get
            Return _RIC_HOUR
        End Get
        Set(ByVal value As String)
            _RIC_HOUR = value
        End Set
    End Property
    Public Property RMC_OCCUPBY() As String
        Get
            Return _RMC_OCCUPBY
        End Get
        Set(ByVal value As String)
            _RMC_OCCUPBY = value
        End Set
    End Property
    Public Property RT_CODE() As String
        Get
            Return _RT_CODE
        End Get
        Set(ByVal value As String)
            _RT_CODE = value
        End Set
    End Property
    Public Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(ByVal value As String)
            _DO_CODE = value
        End Set
    End Property
    Public Property RIN_COPAYMENTPER() As String
        Get
            Return _RIN_COPAYMENTPER
        End Get
        Set(ByVal value As String)
            _RIN_COPAYMENTPER = value
        End Set
    End Property
    Public Property RIN_COPAYMENT() As String
        Get
            Return _RIN_COPAYMENT
        End Get
        Set(ByVal value As String)
            _RIN_COPAYMENT = value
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
    Public Property RIC_SCHEME() As String
        Get
            Return _RIC_SCHEME
        End Get
        Set(ByVal value As String)
            _RIC_SCHEME = value
        End Set
    End Property
    Public Property INS_SLNO() As String
        Get
            Return _INS_SLNO
        End Get
        Set(ByVal value As String)
            _INS_SLNO = value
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
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property
    Public Property PD_CODE() As String
        Get
            Return _PD_CODE
        End Get
        Set(ByVal value As String)
            _PD_CODE = value
        End Set
    End Property
    Public Property SR_FEE() As String
        Get
            Return _SR_FEE
        End Get
        Set(ByVal value As String)
            _SR_FEE = value
        End Set
    End Property
    Public Property MH_CODE() As String
        Get
            Return _MH_CODE
        End Get
        Set(ByVal value As String)
            _MH_CODE = value
        End Set
    End Property
    ''' <summary>
    ''' Visual Basic callers can write SURDOCODE or Surdocode and reach this same property.
    ''' Reflection lookups such as Type.GetProperty are case-sensitive by default, however, so a
    ''' lookup by "SURDOCODE" finds nothing.
    ''' </summary>
    Public Property surdocode() As String
        Get
            Return _surdocode
        End Get
        Set(ByVal value As String)
            _surdocode = value
        End Set
    End Property
    Public Property sr_code() As String
        Get
            Return _sr_code
        End Get
        Set(ByVal value As String)
            _sr_code = value
        End Set
    End Property
    Public Property BMC_CNT() As String
        Get
            Return _BMC_CNT
        End Get
        Set(ByVal value As String)
            _BMC_CNT = value
        End Set
    End Property
    Public Property ITC_DOCNO() As String
        Get
            Return _ITC_DOCNO
        End Get
        Set(ByVal value As String)
            _ITC_DOCNO = value
        End Set
    End Property
    Public Property ITC_DOCTYPE() As String
        Get
            Return _ITC_DOCTYPE
        End Get
        Set(ByVal value As String)
            _ITC_DOCTYPE = value
        End Set
    End Property
    Public Property VS_CODE() As String
        Get
            Return _VS_CODE
        End Get
        Set(ByVal value As String)
            _VS_CODE = value
        End Set
    End Property
    Public Property RIN_TAXCODE() As String
        Get
            Return _RIN_TAXCODE
        End Get
        Set(ByVal value As String)
            _RIN_TAXCODE = value
        End Set
    End Property
    ''' <summary>
    ''' RIN_TAXPER is held apart from the amount fields. A rate of "18" on a gross of "100" with
    ''' RIN_TOTTAX "5" is accepted, because no member multiplies one by the other.
    ''' </summary>
    Public Property RIN_TAXPER() As String
        Get
            Return _RIN_TAXPER
        End Get
        Set(ByVal value As String)
            _RIN_TAXPER = value
        End Set
    End Property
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
    Public Property RIN_SGSTCR() As String
        Get
            Return _RIN_SGSTCR
        End Get
        Set(ByVal value As String)
            _RIN_SGSTCR = value
        End Set
    End Property
    ''' <summary>
    ''' RIN_GSTSPLITER and RIN_TAXSPLITPER are stored without reference to RIN_CGST or RIN_SGST.
    ''' Changing either split field leaves the stored tax amounts as they were.
    ''' </summary>
    Public Property RIN_GSTSPLITER() As String
        Get
            Return _RIN_GSTSPLITER
        End Get
        Set(ByVal value As String)
            _RIN_GSTSPLITER = value
        End Set
    End Property
    ''' <summary>
    ''' The class overrides neither Equals, GetHashCode nor ToString. ToString returns the full type
    ''' name rather than any field value, so logging an instance directly shows none of its
    ''' contents.
    ''' </summary>
    Public Property RIN_TAXSPLITPER() As String
        Get
            Return _RIN_TAXSPLITPER
        End Get
        Set(ByVal value As String)
            _RIN_TAXSPLITPER = value
        End Set
    End Property
End Class
