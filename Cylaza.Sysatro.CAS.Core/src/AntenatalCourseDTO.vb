''' <summary>
''' Carries one antenatal course entry as a plain property bag, where every property reads and
''' writes its own private backing field with no validation, conversion or change notification, so
''' whatever a caller assigns comes back unchanged. Unlike ApacheIIDto and ApplogDto it inherits
''' nothing and gives its fields no initial values. Unset strings are therefore Nothing rather than
''' empty, Weight starts at 0, the two dates start at DateTime.MinValue and Removed starts at False.
''' Most readings are kept as free text, so any parsing or range check belongs to the code that
''' fills or reads the object.
''' </summary>
Public Class AntenatalCourseDTO

    ''' <summary>
    ''' Weight is the only numeric reading, and 0 is both its default and a value a caller can set,
    ''' so the field alone cannot show that no weight was recorded.
    ''' </summary>
    Private _Weight As Double

    Public Property Weight() As Double
        Get
            Return _Weight
        End Get
        Set(ByVal value As Double)
            _Weight = value
        End Set
    End Property
    Private _UrineSugar As String
    Public Property UrineSugar() As String
        Get
            Return _UrineSugar
        End Get
        Set(ByVal value As String)
            _UrineSugar = value
        End Set
    End Property
    Private _Signature As String
    Public Property Signature() As String
        Get
            Return _Signature
        End Get
        Set(ByVal value As String)
            _Signature = value
        End Set
    End Property
    ''' <summary>
    ''' DateTime is a value type, so ReturnVisit can never be Nothing; an unset return visit reads
    ''' as DateTime.MinValue, and callers must test for that value explicitly when a missing date
    ''' matters.
    ''' </summary>
    Private _ReturnVisit As DateTime
    Public Property ReturnVisit() As DateTime
        Get
            Return _ReturnVisit
        End Get
        Set(ByVal value As DateTime)
            _ReturnVisit = value
        End Set
    End Property
    Private _Presentation As String
    Public Property Presentation() As String
        Get
            Return _Presentation
        End Get
        Set(ByVal value As String)
            _Presentation = value
        End Set
    End Property
    Private _OdemaFT As String
    Public Property OdemaFT() As String
        Get
            Return _OdemaFT
        End Get
        Set(ByVal value As String)
            _OdemaFT = value
        End Set
    End Property
    Private _HighRisk As String
    Public Property HighRisk() As String
        Get
            Return _HighRisk
        End Get
        Set(ByVal value As String)
            _HighRisk = value
        End Set
    End Property
    Private _HB As String
    Public Property HB() As String
        Get
            Return _HB
        End Get
        Set(ByVal value As String)
            _HB = value
        End Set
    End Property
    ''' <summary>
    ''' GestAgeU and GestageD are independent text fields; nothing here combines them, cross-checks
    ''' them or requires both to be filled.
    ''' </summary>
    Private _GestAgeU As String
    Public Property GestAgeU() As String
        Get
            Return _GestAgeU
        End Get
        Set(ByVal value As String)
            _GestAgeU = value
        End Set
    End Property
    Private _GestageD As String
    Public Property GestageD() As String
        Get
            Return _GestageD
        End Get
        Set(ByVal value As String)
            _GestageD = value
        End Set
    End Property
    Private _fundalht As String
    Public Property fundalht() As String
        Get
            Return _fundalht
        End Get
        Set(ByVal value As String)
            _fundalht = value
        End Set
    End Property
    Private _FH As String
    Public Property FH() As String
        Get
            Return _FH
        End Get
        Set(ByVal value As String)
            _FH = value
        End Set
    End Property
    ''' <summary>
    ''' Coursedate shares the DateTime.MinValue default, and no check ties it to ReturnVisit, so a
    ''' ReturnVisit earlier than Coursedate is stored as given.
    ''' </summary>
    Private _Coursedate As DateTime
    Public Property Coursedate() As DateTime
        Get
            Return _Coursedate
        End Get
        Set(ByVal value As DateTime)
            _Coursedate = value
        End Set
    End Property
    Private _Comments As String
    Public Property Comments() As String
        Get
            Return _Comments
        End Get
        Set(ByVal value As String)
            _Comments = value
        End Set
    End Property
    Private _BP As String
    Public Property BP() As String
        Get
            Return _BP
        End Get
        Set(ByVal value As String)
            _BP = value
        End Set
    End Property
    Private _Liquorstate As String
    Public Property Liquorstate() As String
        Get
            Return _Liquorstate
        End Get
        Set(ByVal value As String)
            _Liquorstate = value
        End Set
    End Property
    ''' <summary>
    ''' Removed is a plain flag; nothing in this class filters or hides an entry when it is True, so
    ''' honouring it is up to the code that consumes the object.
    ''' </summary>
    Private _Removed As Boolean
    Public Property Removed() As Boolean
        Get
            Return _Removed
        End Get
        Set(ByVal value As Boolean)
            _Removed = value
        End Set
    End Property
    ''' <summary>
    ''' Complaints, Comments, OnExamination and Advice are unbounded free text, and no length limit
    ''' is enforced here.
    ''' </summary>
    Private _Complaints As String
    Public Property Complaints() As String
        Get
            Return _Complaints
        End Get
        Set(ByVal value As String)
            _Complaints = value
        End Set
    End Property

    Private _UT As String
    Public Property UT() As String
        Get
            Return _UT
        End Get
        Set(ByVal value As String)
            _UT = value
        End Set
    End Property
    Private _OnExamination As String
    Public Property OnExamination() As String
        Get
            Return _OnExamination
        End Get
        Set(ByVal value As String)
            _OnExamination = value
        End Set
    End Property
    Private _Advice As String
    Public Property Advice() As String
        Get
            Return _Advice
        End Get
        Set(ByVal value As String)
            _Advice = value
        End Set
    End Property
End Class
