''' <summary>
''' Holds one record's values as plain get/set properties over private backing fields and extends
''' DTO. No property computes, validates or cross-checks anything: each getter returns its field and
''' each setter overwrites it. The String fields start as empty strings, the Double fields start at
''' 0 and VisitDate starts at the DateTime default, so a freshly created instance reads as blank
''' rather than Nothing. Callers can fill it by setting properties in any order, because no property
''' depends on another.
''' </summary>
Public Class AdmissionhistoryDto
    Inherits DTO
    ''' <summary>
    ''' The field is declared as DateTime but exposed through a Date property. In Visual Basic, Date
    ''' is the same type as DateTime, so no conversion takes place. Until it is set, the field holds
    ''' DateTime.MinValue (1/1/0001 00:00:00), which is the value to compare against when deciding
    ''' whether a visit date was ever assigned.
    ''' </summary>
    Private _VisitDate As DateTime
    ''' <summary>
    ''' Every String field in this class is initialized to "", so reading an untouched property
    ''' gives an empty string. The setters store whatever they receive, so assigning Nothing puts
    ''' Nothing back and the empty-string guarantee is lost.
    ''' </summary>
    Private _VSC_SLNO As String = ""
    Private _PT_NO As String = ""
    Private _DO_CODE As String = ""
    Private _AHC_PTYPE As String = ""
    Private _AHC_COMPLAINTS As String = ""
    Private _AHC_HISTORY As String = ""
    ''' <summary>
    ''' Every field with the AHN_ prefix is a Double that defaults to 0.0. The class alone cannot
    ''' tell a value that was never set from a real 0.
    ''' </summary>
    Private _AHN_RESPIRATION As Double
    Private _AHN_PULSE As Double
    Private _AHN_SBP As Double
    Private _AHN_DBP As Double
    Private _AHN_TEMPRATURE As Double
    Private _AHN_WEIGHT As Double
    Private _AHC_EXAM As String = ""
    Private _AHC_DIAGNOSIS As String = ""
    Private _AHC_ISOLATION As String = ""
    Private _AHC_VITALSIGN As String = ""
    Private _AHC_DIET As String = ""
    Private _AHC_ACTIVITY As String = ""
    ''' <summary>
    ''' This field is also a Double starting at 0.0. It is stored as binary floating point, so
    ''' decimal amounts may not be held exactly: for example, 0.1 + 0.2 does not equal 0.3 exactly.
    ''' </summary>
    Private _AHN_COST As Double
    Private _AHC_PLAN As String = ""
    Private _AHC_PDOCODE As String = ""
    Private _BDC_NO As String = ""

    ''' <summary>
    ''' The setter passes the value straight through with no range or validity check, and the same
    ''' holds for every property below it.
    ''' </summary>
    Public Property VisitDate() As Date
        Get
            Return _VisitDate
        End Get
        Set(ByVal value As Date)
            _VisitDate = value
        End Set
    End Property
    Public Property VSC_SLNO() As String
        Get
            Return _VSC_SLNO
        End Get
        Set(ByVal value As String)
            _VSC_SLNO = value
        End Set
    End Property
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal value As String)
            _PT_NO = value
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
    Public Property AHC_PTYPE() As String
        Get
            Return _AHC_PTYPE
        End Get
        Set(ByVal value As String)
            _AHC_PTYPE = value
        End Set
    End Property
    Public Property AHC_COMPLAINTS() As String
        Get
            Return _AHC_COMPLAINTS
        End Get
        Set(ByVal value As String)
            _AHC_COMPLAINTS = value
        End Set
    End Property
    Public Property AHC_HISTORY() As String
        Get
            Return _AHC_HISTORY
        End Get
        Set(ByVal value As String)
            _AHC_HISTORY = value
        End Set
    End Property
    ''' <summary>
    ''' This property accepts any Double, including negatives, NaN or infinity, because nothing here
    ''' limits the range. Any bounds must be enforced by the code that fills the object.
    ''' </summary>
    Public Property AHN_RESPIRATION() As Double
        Get
            Return _AHN_RESPIRATION
        End Get
        Set(ByVal value As Double)
            _AHN_RESPIRATION = value
        End Set
    End Property
    Public Property AHN_PULSE() As Double
        Get
            Return _AHN_PULSE
        End Get
        Set(ByVal value As Double)
            _AHN_PULSE = value
        End Set
    End Property
    Public Property AHN_SBP() As Double
        Get
            Return _AHN_SBP
        End Get
        Set(ByVal value As Double)
            _AHN_SBP = value
        End Set
    End Property
    Public Property AHN_DBP() As Double
        Get
            Return _AHN_DBP
        End Get
        Set(ByVal value As Double)
            _AHN_DBP = value
        End Set
    End Property
    Public Property AHN_TEMPRATURE() As Double
        Get
            Return _AHN_TEMPRATURE
        End Get
        Set(ByVal value As Double)
            _AHN_TEMPRATURE = value
        End Set
    End Property
    Public Property AHN_WEIGHT() As Double
        Get
            Return _AHN_WEIGHT
        End Get
        Set(ByVal value As Double)
            _AHN_WEIGHT = value
        End Set
    End Property
    ''' <summary>
    ''' The setter stores the string unchanged, with no trimming, length limit or null check, and
    ''' the other String properties behave the same way.
    ''' </summary>
    Public Property AHC_EXAM() As String
        Get
            Return _AHC_EXAM
        End Get
        Set(ByVal value As String)
            _AHC_EXAM = value
        End Set
    End Property
    Public Property AHC_DIAGNOSIS() As String
        Get
            Return _AHC_DIAGNOSIS
        End Get
        Set(ByVal value As String)
            _AHC_DIAGNOSIS = value
        End Set
    End Property
    Public Property AHC_ISOLATION() As String
        Get
            Return _AHC_ISOLATION
        End Get
        Set(ByVal value As String)
            _AHC_ISOLATION = value
        End Set
    End Property
    Public Property AHC_VITALSIGN() As String
        Get
            Return _AHC_VITALSIGN
        End Get
        Set(ByVal value As String)
            _AHC_VITALSIGN = value
        End Set
    End Property
    Public Property AHC_DIET() As String
        Get
            Return _AHC_DIET
        End Get
        Set(ByVal value As String)
            _AHC_DIET = value
        End Set
    End Property
    Public Property AHC_ACTIVITY() As String
        Get
            Return _AHC_ACTIVITY
        End Get
        Set(ByVal value As String)
            _AHC_ACTIVITY = value
        End Set
    End Property
    Public Property AHN_COST() As Double
        Get
            Return _AHN_COST
        End Get
        Set(ByVal value As Double)
            _AHN_COST = value
        End Set
    End Property
    Public Property AHC_PLAN() As String
        Get
            Return _AHC_PLAN
        End Get
        Set(ByVal value As String)
            _AHC_PLAN = value
        End Set
    End Property
    Public Property AHC_PDOCODE() As String
        Get
            Return _AHC_PDOCODE
        End Get
        Set(ByVal value As String)
            _AHC_PDOCODE = value
        End Set
    End Property
    ''' <summary>
    ''' Like the others, this property keeps no link to PT_NO or VSC_SLNO. Keeping these identifiers
    ''' consistent with one another is left entirely to the caller.
    ''' </summary>
    Public Property BDC_NO() As String
        Get
            Return _BDC_NO
        End Get
        Set(ByVal value As String)
            _BDC_NO = value
        End Set
    End Property
End Class
