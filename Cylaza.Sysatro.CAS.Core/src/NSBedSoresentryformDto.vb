''' <summary>
''' Carries one bed sores entry form record as string properties over private backing fields,
''' inheriting from DTO. Every field starts as an empty string, so reading a property that was never
''' assigned gives "" instead of Nothing. A setter still stores Nothing if passed it, and the getter
''' then returns Nothing. Body sites come in right and left pairs, and two observations have a chk
''' field beside a free-text field, but the class only holds these values and never checks that they
''' agree. Every value, scores and measurements included, is text, so any numeric parsing happens
''' outside this class.
''' </summary>
Public Class NSBedSoresentryformDto
    Inherits DTO

#Region "Properties Declaration"
    ''' <summary>
    ''' Nothing here requires _PT_NO, _IP_NO or _DoCode to be non-empty before the object is passed
    ''' on; an unfilled instance still carries "" in each.
    ''' </summary>
    Private _PT_NO As String = ""
    Private _IP_NO As String = ""
    Private _DoCode As String = ""
    Private _Diagnosis As String = ""
    Private _HistoryofPatient As String = ""
    ''' <summary>
    ''' _BradenScore is stored as text, so no range check or numeric conversion happens when it is
    ''' set.
    ''' </summary>
    Private _BradenScore As String = ""
    Private _DailySkinInspect As String = ""
    ''' <summary>
    ''' Each body site from here through the elbow has a separate RT and LT field; setting one side
    ''' leaves the other at its empty default.
    ''' </summary>
    Private _SacrumRT As String = ""
    Private _SacrumLT As String = ""
    Private _TrochanterRT As String = ""
    Private _TrochanterLT As String = ""
    Private _LateralMalleolusRT As String = ""
    Private _LateralMalleolusLT As String = ""
    Private _IschiumRT As String = ""
    Private _IschiumLT As String = ""
    Private _ElbowRT As String = ""
    Private _ElbowLT As String = ""
    ''' <summary>
    ''' _Length and _Width are text, so units and decimal format are left to whatever fills and
    ''' reads them.
    ''' </summary>
    Private _Length As String = ""
    Private _Width As String = ""
    Private _Pressureulcer As String = ""

    ''' <summary>
    ''' The four stage fields are independent strings, so this class allows more than one stage, or
    ''' none, to be filled at the same time.
    ''' </summary>
    Private _Stage1 As String = ""
    Private _Stage2 As String = ""
    Private _Stage3 As String = ""
    Private _Stage4 As String = ""

    ''' <summary>
    ''' The skin-appearance fields below each hold their own value; setting one never clears
    ''' another.
    ''' </summary>
    Private _Dark As String = ""
    Private _Discolored As String = ""
    Private _Erythematous As String = ""
    Private _Intact As String = ""
    Private _Swollen As String = ""
    ''' <summary>
    ''' _chkskinother sits beside _skinother, but setting one never changes the other, so the two
    ''' can disagree, for example an empty check value with text still present.
    ''' </summary>
    Private _chkskinother As String = ""
    Private _skinother As String = ""
    Private _Bedridden As String = ""
    Private _MovmentRestriced As String = ""
    Private _UrinaryIncontinence As String = ""
    Private _Nutrition As String = ""
    Private _PronounceBony As String = ""
    ''' <summary>
    ''' _ChkContFactOther and _ContFactOther are likewise independent; clearing the first does not
    ''' empty the second.
    ''' </summary>
    Private _ChkContFactOther As String = ""
    Private _ContFactOther As String = ""
    Private _PositionChanging As String = ""
    Private _PRD As String = ""
    Private _anyother As String = ""
    Private _PatientOutcome As String = ""
    ''' <summary>
    ''' _slno is text as well, so any sequence numbering is assigned outside this class.
    ''' </summary>
    Private _slno As String = ""

#End Region

#Region "Properties Definition"

    ''' <summary>
    ''' PT_NO hands back exactly the stored string; assigning Nothing replaces the empty default,
    ''' and the getter then returns Nothing.
    ''' </summary>
    Public Property PT_NO() As String
        Get
            Return Me._PT_NO
        End Get
        Set(ByVal value As String)
            Me._PT_NO = value
        End Set
    End Property

    Public Property IP_NO() As String
        Get
            Return Me._IP_NO
        End Get
        Set(ByVal value As String)
            Me._IP_NO = value
        End Set
    End Property

    Public Property DoCode() As String
        Get
            Return Me._DoCode
        End Get
        Set(ByVal value As String)
            Me._DoCode = value
        End Set
    End Property

    Public Property Diagnosis() As String
        Get
            Return Me._Diagnosis
        End Get
        Set(ByVal value As String)
            Me._Diagnosis = value
        End Set
    End Property
    Public Property HistoryofPatient() As String
        Get
            Return Me._HistoryofPatient
        End Get
        Set(ByVal value As String)
            Me._HistoryofPatient = value
        End Set
    End Property
    ''' <summary>
    ''' Example: assigning "12" or "abc" both succeed and read back unchanged, since BradenScore
    ''' does no parsing.
    ''' </summary>
    Public Property BradenScore() As String
        Get
            Return Me._BradenScore
        End Get
        Set(ByVal value As String)
            Me._BradenScore = value
        End Set
    End Property

    Public Property DailySkinInspect() As String
        Get
            Return Me._DailySkinInspect
        End Get
        Set(ByVal value As String)
            Me._DailySkinInspect = value
        End Set
    End Property

    ''' <summary>
    ''' SacrumRT and SacrumLT are set separately; recording both sides takes two assignments.
    ''' </summary>
    Public Property SacrumRT() As String
        Get
            Return Me._SacrumRT
        End Get
        Set(ByVal value As String)
            Me._SacrumRT = value
        End Set
    End Property

    Public Property SacrumLT() As String
        Get
            Return Me._SacrumLT
        End Get
        Set(ByVal value As String)
            Me._SacrumLT = value
        End Set
    End Property

    Public Property TrochanterRT() As String
        Get
            Return Me._TrochanterRT
        End Get
        Set(ByVal value As String)
            Me._TrochanterRT = value
        End Set
    End Property

    Public Property TrochanterLT() As String
        Get
            Return Me._TrochanterLT
        End Get
        Set(ByVal value As String)
            Me._TrochanterLT = value
        End Set
    End Property

    Public Property LateralMalleolusRT() As String
        Get
            Return Me._LateralMalleolusRT
        End Get
        Set(ByVal value As String)
            Me._LateralMalleolusRT = value
        End Set
    End Property

    Public Property LateralMalleolusLT() As String
        Get
            Return Me._LateralMalleolusLT
        End Get
        Set(ByVal value As String)
            Me._LateralMalleolusLT = value
        End Set
    End Property

    Public Property IschiumRT() As String
        Get
            Return Me._IschiumRT
        End Get
        Set(ByVal value As String)
            Me._IschiumRT = value
        End Set
    End Property

    Public Property IschiumLT() As String
        Get
            Return Me._IschiumLT
        End Get
        Set(ByVal value As String)
            Me._IschiumLT = value
        End Set
    End Property

    Public Property ElbowRT() As String
        Get
            Return Me._ElbowRT
        End Get
        Set(ByVal value As String)
            Me._ElbowRT = value
        End Set
    End Property

    Public Property ElbowLT() As String
        Get
            Return Me._ElbowLT
        End Get
        Set(ByVal value As String)
            Me._ElbowLT = value
        End Set
    End Property

    ''' <summary>
    ''' Length returns raw text, so a value such as "2.5" has to be converted by the caller before
    ''' any arithmetic, and an unassigned Length reads as "", which Double.Parse rejects with a
    ''' FormatException.
    ''' </summary>
    Public Property Length() As String
        Get
            Return Me._Length
        End Get
        Set(ByVal value As String)
            Me._Length = value
        End Set
    End Property

    Public Property Width() As String
        Get
            Return Me._Width
        End Get
        Set(ByVal value As String)
            Me._Width = value
        End Set
    End Property

    Public Property Pressureulcer() As String
        Get
            Return Me._Pressureulcer
        End Get
        Set(ByVal value As String)
            Me._Pressureulcer = value
        End Set
    End Property

    ''' <summary>
    ''' Setting Stage1 does not reset Stage2 to Stage4; a caller that wants only one stage marked
    ''' must clear the others itself.
    ''' </summary>
    Public Property Stage1() As String
        Get
            Return Me._Stage1
        End Get
        Set(ByVal value As String)
            Me._Stage1 = value
        End Set
    End Property

    Public Property Stage2() As String
        Get
            Return Me._Stage2
        End Get
        Set(ByVal value As String)
            Me._Stage2 = value
        End Set
    End Property

    Public Property Stage3() As String
        Get
            Return Me._Stage3
        End Get
        Set(ByVal value As String)
            Me._Stage3 = value
        End Set
    End Property

    Public Property Stage4() As String
        Get
            Return Me._Stage4
        End Get
        Set(ByVal value As String)
            Me._Stage4 = value
        End Set
    End Property

    Public Property Dark() As String
        Get
            Return Me._Dark
        End Get
        Set(ByVal value As String)
            Me._Dark = value
        End Set
    End Property

    Public Property Discolored() As String
        Get
            Return Me._Discolored
        End Get
        Set(ByVal value As String)
            Me._Discolored = value
        End Set
    End Property

    Public Property Erythematous() As String
        Get
            Return Me._Erythematous
        End Get
        Set(ByVal value As String)
            Me._Erythematous = value
        End Set
    End Property

    Public Property Intact() As String
        Get
            Return Me._Intact
        End Get
        Set(ByVal value As String)
            Me._Intact = value
        End Set
    End Property

    Public Property Swollen() As String
        Get
            Return Me._Swollen
        End Get
        Set(ByVal value As String)
            Me._Swollen = value
        End Set
    End Property
    ''' <summary>
    ''' chkskinother stores its value without touching skinother, so keeping the pair consistent is
    ''' up to the caller.
    ''' </summary>
    Public Property chkskinother() As String
        Get
            Return Me._chkskinother
        End Get
        Set(ByVal value As String)
            Me._chkskinother = value
        End Set
    End Property
    Public Property skinother() As String
        Get
            Return Me._skinother
        End Get
        Set(ByVal value As String)
            Me._skinother = value
        End Set
    End Property

    Public Property Bedridden() As String
        Get
            Return Me._Bedridden
        End Get
        Set(ByVal value As String)
            Me._Bedridden = value
        End Set
    End Property
    Public Property MovmentRestriced() As String
        Get
            Return Me._MovmentRestriced
        End Get
        Set(ByVal value As String)
            Me._MovmentRestriced = value
        End Set
    End Property
    Public Property UrinaryIncontinence() As String
        Get
            Return Me._UrinaryIncontinence
        End Get
        Set(ByVal value As String)
            Me._UrinaryIncontinence = value
        End Set
    End Property

    Public Property Nutrition() As String
        Get
            Return Me._Nutrition
        End Get
        Set(ByVal value As String)
            Me._Nutrition = value
        End Set
    End Property

    Public Property PronounceBony() As String
        Get
            Return Me._PronounceBony
        End Get
        Set(ByVal value As String)
            Me._PronounceBony = value
        End Set
    End Property

    ''' <summary>
    ''' ChkContFactOther behaves the same way towards ContFactOther: each setter writes only its own
    ''' field.
    ''' </summary>
    Public Property ChkContFactOther() As String
        Get
            Return Me._ChkContFactOther
        End Get
        Set(ByVal value As String)
            Me._ChkContFactOther = value
        End Set
    End Property

    Public Property ContFactOther() As String
        Get
            Return Me._ContFactOther
        End Get
        Set(ByVal value As String)
            Me._ContFactOther = value
        End Set
    End Property

    ''' <summary>
    ''' PositionChanging, like the rest, applies no length limit, so any limit must be enforced
    ''' elsewhere.
    ''' </summary>
    Public Property PositionChanging() As String
        Get
            Return Me._PositionChanging
        End Get
        Set(ByVal value As String)
            Me._PositionChanging = value
        End Set
    End Property
    ''' <summary>
    ''' PRD holds whatever string is assigned, with the same empty default as the other fields.
    ''' </summary>
    Public Property PRD() As String
        Get
            Return Me._PRD
        End Get
        Set(ByVal value As String)
            Me._PRD = value
        End Set
    End Property

    Public Property anyother() As String
        Get
            Return Me._anyother
        End Get
        Set(ByVal value As String)
            Me._anyother = value
        End Set
    End Property

    Public Property PatientOutcome() As String
        Get
            Return Me._PatientOutcome
        End Get
        Set(ByVal value As String)
            Me._PatientOutcome = value
        End Set
    End Property

    ''' <summary>
    ''' slno is a String, so ordering by it compares text: "10" sorts before "9" unless the values
    ''' are converted to numbers first.
    ''' </summary>
    Public Property slno() As String
        Get
            Return Me._slno
        End Get
        Set(ByVal value As String)
            Me._slno = value
        End Set
    End Property

#End Region

End Class
