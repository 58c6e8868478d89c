''' <summary>
''' Carries one bill line for a receipt: receipt and bill keys, patient and claim fields, cancel and
''' claim status text, and amounts including TDS figures. Beyond what ProcedureDetailsDto holds, it
''' pairs several main amounts with a hid-prefixed Double, such as hidDiscount beside Discount and
''' hidWriteOff beside WriteOff. The class keeps no link between the members of each pair, so
''' whatever relation they should hold is kept by callers. It inherits DTO and adds only get/set
''' pairs that start at their type defaults.
''' </summary>
Public NotInheritable Class ReceiptBillDetailsDto
    Inherits DTO

    ''' <summary>
    ''' Receipt and bill keys are text, so a key of "007" and one of "7" are different values.
    ''' </summary>
    Dim _RecieptSlno As String
    Public Property RecieptSlno() As String
        Get
            Return _RecieptSlno
        End Get
        Set(ByVal value As String)
            _RecieptSlno = value
        End Set
    End Property

    Dim _Modules As String
    Public Property Modules() As String
        Get
            Return _Modules
        End Get
        Set(ByVal value As String)
            _Modules = value
        End Set
    End Property

    ''' <summary>
    ''' The name is bracketed because Order is a Visual Basic keyword; member access such as
    ''' row.Order needs no brackets.
    ''' </summary>
    Dim _Order As Long
    Public Property [Order]() As Long
        Get
            Return _Order
        End Get
        Set(ByVal value As Long)
            _Order = value
        End Set
    End Property

    Dim _ReciepNo As String
    Public Property ReciepNo() As String
        Get
            Return _ReciepNo
        End Get
        Set(ByVal value As String)
            _ReciepNo = value
        End Set
    End Property

    ''' <summary>
    ''' When unset, RecieptDate, BillDate, EnterDate and Editdate hold Date.MinValue, not Nothing,
    ''' so a check for Nothing never detects a missing date.
    ''' </summary>
    Dim _RecieptDate As Date
    Public Property RecieptDate() As Date
        Get
            Return _RecieptDate
        End Get
        Set(ByVal value As Date)
            _RecieptDate = value
        End Set
    End Property

    Dim _BillSLNO As String
    Public Property BillSLNO() As String
        Get
            Return _BillSLNO
        End Get
        Set(ByVal value As String)
            _BillSLNO = value
        End Set
    End Property

    Dim _CounterCode As String
    Public Property CounterCode() As String
        Get
            Return _CounterCode
        End Get
        Set(ByVal value As String)
            _CounterCode = value
        End Set
    End Property

    ''' <summary>
    ''' NetAmount, Discount, Disput, WriteOff, RejectedAmount and ExtraAmount are Double, so totals
    ''' such as 0.1 + 0.2 come out as 0.30000000000000004; round before comparing money.
    ''' </summary>
    Dim _NetAmount As Double
    Public Property NetAmount() As Double
        Get
            Return _NetAmount
        End Get
        Set(ByVal value As Double)
            _NetAmount = value
        End Set
    End Property

    Dim _Discount As Double
    Public Property Discount() As Double
        Get
            Return _Discount
        End Get
        Set(ByVal value As Double)
            _Discount = value
        End Set
    End Property
    Dim _Disput As Double
    Public Property Disput() As Double
        Get
            Return _Disput
        End Get
        Set(ByVal value As Double)
            _Disput = value
        End Set
    End Property
    Dim _WriteOff As Double
    Public Property WriteOff() As Double
        Get
            Return _WriteOff
        End Get
        Set(ByVal value As Double)
            _WriteOff = value
        End Set
    End Property

    Dim _RejectedAmount As Double
    Public Property RejectedAmount() As Double
        Get
            Return _RejectedAmount
        End Get
        Set(ByVal value As Double)
            _RejectedAmount = value
        End Set
    End Property

    Dim _ExtraAmount As Double
    Public Property ExtraAmount() As Double
        Get
            Return _ExtraAmount
        End Get
        Set(ByVal value As Double)
            _ExtraAmount = value
        End Set
    End Property

    ''' <summary>
    ''' TDSAmount and TDSPerc are stored independently and nothing recomputes one from the other, so
    ''' after setting TDSPerc alone, TDSAmount still reads 0.
    ''' </summary>
    Dim _TDSAmount As Double
    Public Property TDSAmount() As Double
        Get
            Return _TDSAmount
        End Get
        Set(ByVal value As Double)
            _TDSAmount = value
        End Set
    End Property
    Dim _TDSPerc As Double
    Public Property TDSPerc() As Double
        Get
            Return _TDSPerc
        End Get
        Set(ByVal value As Double)
            _TDSPerc = value
        End Set
    End Property
    ''' <summary>
    ''' invBalanamt is a stored value; changing NetAmount, Discount, Disput, WriteOff or
    ''' RejectedAmount afterwards does not update it.
    ''' </summary>
    Dim _invBalanamt As Double
    Public Property invBalanamt() As Double
        Get
            Return _invBalanamt
        End Get
        Set(ByVal value As Double)
            _invBalanamt = value
        End Set
    End Property
    ''' <summary>
    ''' PatientNo, IPNo and PatientName are independent strings with no lookup behind them; setting
    ''' PatientNo does not fill PatientName.
    ''' </summary>
    Dim _PatientNo As String
    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal value As String)
            _PatientNo = value
        End Set
    End Property
    Dim _IPNo As String
    Public Property IPNo() As String
        Get
            Return _IPNo
        End Get
        Set(ByVal value As String)
            _IPNo = value
        End Set
    End Property
    Dim _PatientName As String
    Public Property PatientName() As String
        Get
            Return _PatientName
        End Get
        Set(ByVal value As String)
            _PatientName = value
        End Set
    End Property
    ''' <summary>
    ''' CancelStatus is free text; the class accepts any value and defaults to Nothing, so callers
    ''' must agree on the values they write and treat Nothing as unset.
    ''' </summary>
    Dim _CancelStatus As String
    Public Property CancelStatus() As String
        Get
            Return _CancelStatus
        End Get
        Set(ByVal value As String)
            _CancelStatus = value
        End Set
    End Property
    Dim _BillNo As String
    Public Property BillNo() As String
        Get
            Return _BillNo
        End Get
        Set(ByVal value As String)
            _BillNo = value
        End Set
    End Property
    Dim _BillDate As Date
    Public Property BillDate() As Date
        Get
            Return _BillDate
        End Get
        Set(ByVal value As Date)
            _BillDate = value
        End Set
    End Property
    Dim _EnterDate As Date
    Public Property EnterDate() As Date
        Get
            Return _EnterDate
        End Get
        Set(ByVal value As Date)
            _EnterDate = value
        End Set
    End Property
    Dim _Remarks As String
    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property

    Dim _ClaimNo As String
    Public Property ClaimNo() As String
        Get
            Return _ClaimNo
        End Get
        Set(ByVal value As String)
            _ClaimNo = value
        End Set
    End Property
    ''' <summary>
    ''' Editdate and EnterDate are plain values; editing other fields does not stamp Editdate.
    ''' </summary>
    Dim _Editdate As Date
    Public Property Editdate() As Date
        Get
            Return _Editdate
        End Get
        Set(ByVal value As Date)
            _Editdate = value
        End Set
    End Property
    Dim _Oucode As String
    Public Property Oucode() As String
        Get
            Return _Oucode
        End Get
        Set(ByVal value As String)
            _Oucode = value
        End Set
    End Property
    Dim _Rcn_Sl As String
    Public Property Rcn_Sl() As String
        Get
            Return _Rcn_Sl
        End Get
        Set(ByVal value As String)
            _Rcn_Sl = value
        End Set
    End Property

    ''' <summary>
    ''' claimstatus, rejreason and rejcatCode are unconstrained strings; a rejection reason can be
    ''' set while claimstatus holds anything, since nothing checks them together.
    ''' </summary>
    Dim _claimstatus As String
    Public Property claimstatus() As String
        Get
            Return _claimstatus
        End Get
        Set(ByVal value As String)
            _claimstatus = value
        End Set
    End Property
    Dim _rejreason As String
    Public Property rejreason() As String
        Get
            Return _rejreason
        End Get
        Set(ByVal value As String)
            _rejreason = value
        End Set
    End Property
    Dim _rejcatCode As String
    Public Property rejcatCode() As String
        Get
            Return _rejcatCode
        End Get
        Set(ByVal value As String)
            _rejcatCode = value
        End Set
    End Property
    ''' <summary>
    ''' modeFrom accepts any string; no list of allowed values is checked here.
    ''' </summary>
    Dim _modeFrom As String
    Public Property modeFrom() As String
        Get
            Return _modeFrom
        End Get
        Set(ByVal value As String)
            _modeFrom = value
        End Set
    End Property

    ''' <summary>
    ''' paidamt is a String, unlike the Double amounts, so it must be parsed before arithmetic; an
    ''' unset value is Nothing, which Double.Parse rejects with an exception.
    ''' </summary>
    Dim _paidamt As String
    Public Property paidamt() As String
        Get
            Return _paidamt
        End Get
        Set(ByVal value As String)
            _paidamt = value
        End Set
    End Property

    Dim _strmarking As String
    Public Property strmarking() As String
        Get
            Return _strmarking
        End Get
        Set(ByVal value As String)
            _strmarking = value
        End Set
    End Property
    ''' <summary>
    ''' Each hid-prefixed amount is a separate field from its unprefixed namesake: setting Discount
    ''' to 50 leaves hidDiscount at 0 until it is set as well.
    ''' </summary>
    Dim _hidDiscount As Double
    Public Property hidDiscount() As Double
        Get
            Return _hidDiscount
        End Get
        Set(ByVal value As Double)
            _hidDiscount = value
        End Set
    End Property
    Dim _hidPaidamt As Double
    Public Property hidPaidamt() As Double
        Get
            Return _hidPaidamt
        End Get
        Set(ByVal value As Double)
            _hidPaidamt = value
        End Set
    End Property
    Dim _hidWriteOff As Double
    Public Property hidWriteOff() As Double
        Get
            Return _hidWriteOff
        End Get
        Set(ByVal value As Double)
            _hidWriteOff = value
        End Set
    End Property
    Dim _hidExtraAmt As Double
    Public Property hidExtraAmt() As Double
        Get
            Return _hidExtraAmt
        End Get
        Set(ByVal value As Double)
            _hidExtraAmt = value
        End Set
    End Property
    Dim _hidRejAmt As Double
    Public Property hidRejAmt() As Double
        Get
            Return _hidRejAmt
        End Get
        Set(ByVal value As Double)
            _hidRejAmt = value
        End Set
    End Property
    ''' <summary>
    ''' hidRcnAmt has no unprefixed counterpart in this class, so it is not paired the way
    ''' hidDiscount is.
    ''' </summary>
    Dim _hidRcnAmt As Double
    Public Property hidRcnAmt() As Double
        Get
            Return _hidRcnAmt
        End Get
        Set(ByVal value As Double)
            _hidRcnAmt = value
        End Set
    End Property
    ''' <summary>
    ''' hidModSlNo is text while its neighbours are Double, so it cannot be summed with them.
    ''' </summary>
    Dim _hidModSlNo As String
    Public Property hidModSlNo() As String
        Get
            Return _hidModSlNo
        End Get
        Set(ByVal value As String)
            _hidModSlNo = value
        End Set
    End Property

End Class
