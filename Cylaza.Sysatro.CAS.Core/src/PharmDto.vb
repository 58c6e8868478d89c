''' <summary>
''' Carries a group of setting-like values on an inheritable class derived from DTO. They are
''' several text flags, a text rounding type and two integers, plus one text field with an
''' empty-string default. Only phc_add4 has an initialiser; the other strings read Nothing and the
''' integers read 0 until assigned. No property validates or derives anything, so the code that
''' reads each value decides what it means.
''' </summary>
Public Class PharmDto
    Inherits DTO
    Private _Phc_Acceptauthority As String
    Public Property Phc_Acceptauthority() As String
        Get
            Return _Phc_Acceptauthority
        End Get
        Set(ByVal value As String)
            _Phc_Acceptauthority = value
        End Set
    End Property

    Private _Phc_Acceptdiscountcategory As String
    Public Property Phc_Acceptdiscountcategory() As String
        Get
            Return _Phc_Acceptdiscountcategory
        End Get
        Set(ByVal value As String)
            _Phc_Acceptdiscountcategory = value
        End Set
    End Property

    ''' <summary>
    ''' An integer with no bound enforced here: zero and negative values are stored as given.
    ''' </summary>
    Private _Phn_Mretnlimitdays As Integer
    Public Property Phn_Mretnlimitdays() As Integer
        Get
            Return _Phn_Mretnlimitdays
        End Get
        Set(ByVal value As Integer)
            _Phn_Mretnlimitdays = value
        End Set
    End Property

    Private _Phc_Listinindent As String
    Public Property Phc_Listinindent() As String
        Get
            Return _Phc_Listinindent
        End Get
        Set(ByVal value As String)
            _Phc_Listinindent = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other Phc_ text values, this one is a String rather than a Boolean. Any text,
    ''' including Nothing, is accepted.
    ''' </summary>
    Private _Phc_Preprint As String
    Public Property Phc_Preprint() As String
        Get
            Return _Phc_Preprint
        End Get
        Set(ByVal value As String)
            _Phc_Preprint = value
        End Set
    End Property

    Private _Phc_Batchselect As String
    Public Property Phc_Batchselect() As String
        Get
            Return _Phc_Batchselect
        End Get
        Set(ByVal value As String)
            _Phc_Batchselect = value
        End Set
    End Property

    Private _Phc_Samepttypebill As String
    Public Property Phc_Samepttypebill() As String
        Get
            Return _Phc_Samepttypebill
        End Get
        Set(ByVal value As String)
            _Phc_Samepttypebill = value
        End Set
    End Property

    ''' <summary>
    ''' Phc_Rndtype and Phn_Round are separate values. The class applies no rounding itself; it only
    ''' carries the type text and the integer.
    ''' </summary>
    Private _Phc_Rndtype As String
    Public Property Phc_Rndtype() As String
        Get
            Return _Phc_Rndtype
        End Get
        Set(ByVal value As String)
            _Phc_Rndtype = value
        End Set
    End Property

    Private _Phn_Round As Integer
    Public Property Phn_Round() As Integer
        Get
            Return _Phn_Round
        End Get
        Set(ByVal value As Integer)
            _Phn_Round = value
        End Set
    End Property

    ''' <summary>
    ''' The only field in this class that starts as an empty string rather than Nothing. Reading it
    ''' on a new instance therefore never returns Nothing.
    ''' </summary>
    Private _phc_add4 As String = ""
    Public Property phc_add4() As String
        Get
            Return _phc_add4
        End Get
        Set(ByVal value As String)
            _phc_add4 = value
        End Set
    End Property
End Class
