''' <summary>
''' Holds one set of readings and text entries as plain get/set properties, each backed by a private
''' field and storing its value unchanged. Nothing here computes one value from another. Figures
''' such as a weight difference, or a ratio from the two urea values, must be worked out by callers
''' and stored separately. Initial values are mixed: numeric fields start at zero, FinalStatus
''' starts at NON, and some strings start empty while others, having no initializer, start as
''' Nothing.
''' </summary>
Public Class HDPostAssessment
    Private _DvSlno As String = ""
    ''' <summary>
    ''' Both weights are Doubles that start at 0.0 with no range check, so a zero may mean either
    ''' unset or an entered zero.
    ''' </summary>
    Private _PreWeight As Double = 0.0
    Private _PostWeight As Double = 0.0
    ''' <summary>
    ''' SBP/DBP, SiSBP/SiDBP and StSBP/StDBP are three Integer pairs, all starting at 0; no setter
    ''' compares the two members of a pair or limits their range.
    ''' </summary>
    Private _SBP As Integer = 0
    Private _DBP As Integer = 0
    Private _SiSBP As Integer = 0
    Private _SiDBP As Integer = 0
    Private _StSBP As Integer = 0
    Private _StDBP As Integer = 0
    ''' <summary>
    ''' Stored as a Double starting at 0.0, while Pulse and Respiration are Integers, so a
    ''' fractional reading is kept only here.
    ''' </summary>
    Private _Temprature As Double = 0.0
    Private _Pulse As Integer = 0
    Private _Respiration As Integer = 0
    ''' <summary>
    ''' Starts as the text NON rather than empty; the setter accepts any string, so no fixed list of
    ''' statuses is enforced here.
    ''' </summary>
    Private _FinalStatus As String = "NON"
    ''' <summary>
    ''' This field and the next four Strings have no initializer, so they start as Nothing, unlike
    ''' the Strings from _AVFRemovedBy onward, which start empty; code that reads them before they
    ''' are set must allow for Nothing.
    ''' </summary>
    Private _NurseNotes As String
    ''' <summary>
    ''' Held as a String rather than a number, so any arithmetic on it requires the caller to parse
    ''' it and handle empty or non-numeric text.
    ''' </summary>
    Private _UFtaken As String
    Private _AVCannulatedby As String
    Private _DialProcessedBy As String
    Private _BleedFluidLosss As String
    ''' <summary>
    ''' _HeparinQty, _Epo and _Iron are Doubles with no initializer; they still start at 0 because
    ''' numeric fields default to zero.
    ''' </summary>
    Private _HeparinQty As Double
    Private _Epo As Double
    Private _Iron As Double
    Private _AVFRemovedBy As String = ""
    Private _CatheterDoneBy As String = ""
    Private _BloodTransfusionDetails As String = ""
    Private _UrineOutputDetails As String = ""
    Private _ProcedureDoneByDOCode As String = ""
    ''' <summary>
    ''' PreUrea, PostUrea and UrrPer are Strings that start empty; UrrPer is stored as given and is
    ''' not computed from the other two, so if the three must agree, a caller that changes a urea
    ''' value has to update UrrPer itself.
    ''' </summary>
    Private _PreUrea As String = ""
    Private _PostUrea As String = ""
    Private _UrrPer As String = ""
    Public Property DvSlno() As String
        Get
            Return _DvSlno
        End Get
        Set(ByVal value As String)
            _DvSlno = value
        End Set
    End Property
    Public Property PreWeight() As Double
        Get
            Return _PreWeight
        End Get
        Set(ByVal value As Double)
            _PreWeight = value
        End Set
    End Property
    Public Property PostWeight() As Double
        Get
            Return _PostWeight
        End Get
        Set(ByVal value As Double)
            _PostWeight = value
        End Set
    End Property
    Public Property SBP() As Integer
        Get
            Return _SBP
        End Get
        Set(ByVal value As Integer)
            _SBP = value
        End Set
    End Property
    Public Property DBP() As Integer
        Get
            Return _DBP
        End Get
        Set(ByVal value As Integer)
            _DBP = value
        End Set
    End Property
    Public Property SiSBP() As Integer
        Get
            Return _SiSBP
        End Get
        Set(ByVal value As Integer)
            _SiSBP = value
        End Set
    End Property
    Public Property SiDBP() As Integer
        Get
            Return _SiDBP
        End Get
        Set(ByVal value As Integer)
            _SiDBP = value
        End Set
    End Property
    Public Property StSBP() As Integer
        Get
            Return _StSBP
        End Get
        Set(ByVal value As Integer)
            _StSBP = value
        End Set
    End Property
    Public Property StDBP() As Integer
        Get
            Return _StDBP
        End Get
        Set(ByVal value As Integer)
            _StDBP = value
        End Set
    End Property
    Public Property Temprature() As Double
        Get
            Return _Temprature
        End Get
        Set(ByVal value As Double)
            _Temprature = value
        End Set
    End Property
    Public Property Pulse() As Integer
        Get
            Return _Pulse
        End Get
        Set(ByVal value As Integer)
            _Pulse = value
        End Set
    End Property
    Public Property Respiration() As Integer
        Get
            Return _Respiration
        End Get
        Set(ByVal value As Integer)
            _Respiration = value
        End Set
    End Property
    Public Property FinalStatus() As String
        Get
            Return _FinalStatus
        End Get
        Set(ByVal value As String)
            _FinalStatus = value
        End Set
    End Property

    ''' <summary>
    ''' This setter and the ones through Iron omit ByVal on their parameter, which is the Visual
    ''' Basic default, so they behave like the setters that state it.
    ''' </summary>
    Public Property NurseNotes As String
        Get
            Return _NurseNotes
        End Get
        Set(value As String)
            _NurseNotes = value
        End Set
    End Property

    Public Property UFtaken As String
        Get
            Return _UFtaken
        End Get
        Set(value As String)
            _UFtaken = value
        End Set
    End Property

    Public Property AVCannulatedby As String
        Get
            Return _AVCannulatedby
        End Get
        Set(value As String)
            _AVCannulatedby = value
        End Set
    End Property

    Public Property DialProcessedBy As String
        Get
            Return _DialProcessedBy
        End Get
        Set(value As String)
            _DialProcessedBy = value
        End Set
    End Property

    Public Property BleedFluidLosss As String
        Get
            Return _BleedFluidLosss
        End Get
        Set(value As String)
            _BleedFluidLosss = value
        End Set
    End Property

    Public Property HeparinQty As Double
        Get
            Return _HeparinQty
        End Get
        Set(value As Double)
            _HeparinQty = value
        End Set
    End Property

    Public Property Epo As Double
        Get
            Return _Epo
        End Get
        Set(value As Double)
            _Epo = value
        End Set
    End Property

    Public Property Iron As Double
        Get
            Return _Iron
        End Get
        Set(value As Double)
            _Iron = value
        End Set
    End Property

    Public Property AVFRemovedBy() As String
        Get
            Return _AVFRemovedBy
        End Get
        Set(ByVal value As String)
            _AVFRemovedBy = value
        End Set
    End Property
    Public Property CatheterDoneBy() As String
        Get
            Return _CatheterDoneBy
        End Get
        Set(ByVal value As String)
            _CatheterDoneBy = value
        End Set
    End Property
    Public Property BloodTransfusionDetails() As String
        Get
            Return _BloodTransfusionDetails
        End Get
        Set(ByVal value As String)
            _BloodTransfusionDetails = value
        End Set
    End Property
    Public Property UrineOutputDetails() As String
        Get
            Return _UrineOutputDetails
        End Get
        Set(ByVal value As String)
            _UrineOutputDetails = value
        End Set
    End Property

    Public Property ProcedureDoneByDOCode() As String
        Get
            Return _ProcedureDoneByDOCode
        End Get
        Set(ByVal value As String)
            _ProcedureDoneByDOCode = value
        End Set
    End Property
    Public Property PreUrea() As String
        Get
            Return _PreUrea
        End Get
        Set(ByVal value As String)
            _PreUrea = value
        End Set
    End Property
    Public Property PostUrea() As String
        Get
            Return _PostUrea
        End Get
        Set(ByVal value As String)
            _PostUrea = value
        End Set
    End Property
    Public Property UrrPer() As String
        Get
            Return _UrrPer
        End Get
        Set(ByVal value As String)
            _UrrPer = value
        End Set
    End Property
End Class
