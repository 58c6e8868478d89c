''' <summary>
''' Carries one procedure record's receipt and bill data: codes and serial numbers as strings, six
''' dates, and amounts as Doubles. It inherits DTO and adds only plain get/set pairs, with no
''' validation or derived values. Any relation among the amounts, such as a balance that follows
''' from net, discount and write-off figures, must be computed and kept by the caller. Value fields
''' start at their type defaults rather than at chosen values.
''' </summary>
Public NotInheritable Class ProcedureDetailsDto
    Inherits DTO
    ''' <summary>
    ''' This is kept as text even when it holds a number, so comparisons are string comparisons:
    ''' "10" sorts before "9".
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
    ''' Order is a Visual Basic keyword, which is why the property name is bracketed; callers can
    ''' write obj.Order without brackets after the dot.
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
    ''' <summary>
    ''' ReciepNo sits beside RecieptSlno with no link enforced between them; setting one leaves the
    ''' other unchanged.
    ''' </summary>
    Dim _ReciepNo As String
    Public Property ReciepNo() As String
        Get
            Return _ReciepNo
        End Get
        Set(ByVal value As String)
            _ReciepNo = value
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
    Dim _BMCSLNO As String
    Public Property BMCSLNO() As String
        Get
            Return _BMCSLNO
        End Get
        Set(ByVal value As String)
            _BMCSLNO = value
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
    Dim _rcnSlno As String
    Public Property rcnSlno() As String
        Get
            Return _rcnSlno
        End Get
        Set(ByVal value As String)
            _rcnSlno = value
        End Set
    End Property
    ''' <summary>
    ''' ptno and the other string fields default to Nothing, not an empty string; test with
    ''' String.IsNullOrEmpty to cover both unset and blank values.
    ''' </summary>
    Dim _ptno As String
    Public Property ptno() As String
        Get
            Return _ptno
        End Get
        Set(ByVal value As String)
            _ptno = value
        End Set
    End Property
    Dim _indCode As String
    Public Property indCode() As String
        Get
            Return _indCode
        End Get
        Set(ByVal value As String)
            _indCode = value
        End Set
    End Property
    Dim _indSlno As String
    Public Property indSlno() As String
        Get
            Return _indSlno
        End Get
        Set(ByVal value As String)
            _indSlno = value
        End Set
    End Property
    ''' <summary>
    ''' Unset Date fields hold Date.MinValue rather than Nothing, so a caller cannot tell an unset
    ''' date from that value and should check for it before saving or showing it.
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
    Dim _bmddate As Date
    Public Property bmddate() As Date
        Get
            Return _bmddate
        End Get
        Set(ByVal value As Date)
            _bmddate = value
        End Set
    End Property
    Dim _billDate As Date
    Public Property billDate() As Date
        Get
            Return _billDate
        End Get
        Set(ByVal value As Date)
            _billDate = value
        End Set
    End Property
    ''' <summary>
    ''' billDate1 and billDate2 are separate fields with no rule tying them to billDate or to each
    ''' other, so any ordering among the three is the caller's job.
    ''' </summary>
    Dim _billDate1 As Date
    Public Property billDate1() As Date
        Get
            Return _billDate1
        End Get
        Set(ByVal value As Date)
            _billDate1 = value
        End Set
    End Property
    Dim _billDate2 As Date
    Public Property billDate2() As Date
        Get
            Return _billDate2
        End Get
        Set(ByVal value As Date)
            _billDate2 = value
        End Set
    End Property
    Dim _rcdDate As Date
    Public Property rcdDate() As Date
        Get
            Return _rcdDate
        End Get
        Set(ByVal value As Date)
            _rcdDate = value
        End Set
    End Property
    Dim _pdCode As String
    Public Property pdCode() As String
        Get
            Return _pdCode
        End Get
        Set(ByVal value As String)
            _pdCode = value
        End Set
    End Property

    Dim _rpnSl As String
    Public Property rpnSl() As String
        Get
            Return _rpnSl
        End Get
        Set(ByVal value As String)
            _rpnSl = value
        End Set
    End Property
    Dim _ptcName As String
    Public Property ptcName() As String
        Get
            Return _ptcName
        End Get
        Set(ByVal value As String)
            _ptcName = value
        End Set
    End Property
    Dim _pcCode As String
    Public Property pcCode() As String
        Get
            Return _pcCode
        End Get
        Set(ByVal value As String)
            _pcCode = value
        End Set
    End Property
    Dim _modulSlno As String
    Public Property modulSlno() As String
        Get
            Return _modulSlno
        End Get
        Set(ByVal value As String)
            _modulSlno = value
        End Set
    End Property
    Dim _billNo As String
    Public Property billNo() As String
        Get
            Return _billNo
        End Get
        Set(ByVal value As String)
            _billNo = value
        End Set
    End Property
    Dim _bmNo As String
    Public Property bmNo() As String
        Get
            Return _bmNo
        End Get
        Set(ByVal value As String)
            _bmNo = value
        End Set
    End Property
    ''' <summary>
    ''' Amounts are Double, so decimal sums can drift: 0.1 + 0.2 gives 0.30000000000000004, so
    ''' equality tests on money should round first.
    ''' </summary>
    Dim _recAmount As Double
    Public Property recAmount() As Double
        Get
            Return _recAmount
        End Get
        Set(ByVal value As Double)
            _recAmount = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing here derives dueAmount from the other amounts; it keeps whatever the caller last
    ''' set, or 0 if it was never set.
    ''' </summary>
    Dim _dueAmount As Double
    Public Property dueAmount() As Double
        Get
            Return _dueAmount
        End Get
        Set(ByVal value As Double)
            _dueAmount = value
        End Set
    End Property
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
    Dim _WriteOff As Double
    Public Property WriteOff() As Double
        Get
            Return _WriteOff
        End Get
        Set(ByVal value As Double)
            _WriteOff = value
        End Set
    End Property
    ''' <summary>
    ''' RejectedAmount and ExtraAmount start at 0, which reads the same as an explicit zero.
    ''' </summary>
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
    ''' invBalanamt is stored, not computed, so it does not change when NetAmount, Discount or
    ''' WriteOff change after it is set.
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
End Class
