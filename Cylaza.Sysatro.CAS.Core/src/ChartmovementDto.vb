''' <summary>
''' Carries one record's fields between layers as explicit backing fields with pass-through
''' properties. Getters return the stored value and setters store the incoming one with no
''' validation, trimming or cross-field checks, so any rules about these values live in the callers.
''' The class inherits DTO and adds no methods of its own.
''' </summary>
Public Class ChartmovementDto
    Inherits DTO
    ''' <summary>
    ''' Unlike every other string field here, _cmcslno has no initializer, so it stays Nothing until
    ''' set; code that concatenates it or calls methods on it must allow for null.
    ''' </summary>
    Private _cmcslno As String
    Public Property cmcslno() As String
        Get
            Return _cmcslno
        End Get
        Set(value As String)
            _cmcslno = value
        End Set
    End Property
    Private _Ptno As String = ""
    Public Property Ptno() As String
        Get
            Return _Ptno
        End Get
        Set(value As String)
            _Ptno = value
        End Set
    End Property
    Private _vscslno As String = ""
    Public Property vscslno() As String
        Get
            Return _vscslno
        End Get
        Set(value As String)
            _vscslno = value
        End Set
    End Property
    Private _ipno As String = ""
    Public Property ipno() As String
        Get
            Return _ipno
        End Get
        Set(value As String)
            _ipno = value
        End Set
    End Property
    ''' <summary>
    ''' The DateTime fields have no initializer, so each reads as DateTime.MinValue until assigned,
    ''' and callers cannot tell an unset date from a deliberate MinValue.
    ''' </summary>
    Private _cmddate As DateTime
    Public Property cmddate() As DateTime
        Get
            Return _cmddate
        End Get
        Set(value As DateTime)
            _cmddate = value
        End Set
    End Property
    ''' <summary>
    ''' No order is enforced among cmddate, cmdoutdate and cmdindate; the setters accept an out date
    ''' later than, earlier than or equal to an in date.
    ''' </summary>
    Private _cmdoutdate As DateTime
    Public Property cmdoutdate() As DateTime
        Get
            Return _cmdoutdate
        End Get
        Set(value As DateTime)
            _cmdoutdate = value
        End Set
    End Property
    Private _cmdindate As DateTime
    Public Property cmdindate() As DateTime
        Get
            Return _cmdindate
        End Get
        Set(value As DateTime)
            _cmdindate = value
        End Set
    End Property
    ''' <summary>
    ''' cmctype, inorout and chartouttype are free strings; the setter takes any text, so the
    ''' allowed codes must be kept by whoever writes them.
    ''' </summary>
    Private _cmctype As String = ""
    Public Property cmctype() As String
        Get
            Return _cmctype
        End Get
        Set(value As String)
            _cmctype = value
        End Set
    End Property
    Private _reqoucode As String = ""
    Public Property reqoucode() As String
        Get
            Return _reqoucode
        End Get
        Set(value As String)
            _reqoucode = value
        End Set
    End Property
    Private _currentoucode As String = ""
    Public Property currentoucode() As String
        Get
            Return _currentoucode
        End Get
        Set(value As String)
            _currentoucode = value
        End Set
    End Property
    Private _docode As String = ""
    Public Property docode() As String
        Get
            Return _docode
        End Get
        Set(value As String)
            _docode = value
        End Set
    End Property
    Private _cmcremark As String = ""
    Public Property cmcremark() As String
        Get
            Return _cmcremark
        End Get
        Set(value As String)
            _cmcremark = value
        End Set
    End Property
    ''' <summary>
    ''' uscode and eddate are stored as given; nothing here stamps the current user or time.
    ''' </summary>
    Private _uscode As String = ""
    Public Property uscode() As String
        Get
            Return _uscode
        End Get
        Set(value As String)
            _uscode = value
        End Set
    End Property
    Private _eddate As DateTime
    Public Property eddate() As DateTime
        Get
            Return _eddate
        End Get
        Set(value As DateTime)
            _eddate = value
        End Set
    End Property
    Private _mhcode As String = ""
    Public Property mhcode() As String
        Get
            Return _mhcode
        End Get
        Set(value As String)
            _mhcode = value
        End Set
    End Property
    ''' <summary>
    ''' checkinslno starts empty, not Nothing, so an empty string here means it was never set or was
    ''' set to empty.
    ''' </summary>
    Private _checkinslno As String = ""
    Public Property checkinslno() As String
        Get
            Return _checkinslno
        End Get
        Set(value As String)
            _checkinslno = value
        End Set
    End Property
    ''' <summary>
    ''' chdoutdate is independent of cmdoutdate; setting one does not update the other.
    ''' </summary>
    Private _chdoutdate As DateTime
    Public Property chdoutdate() As DateTime
        Get
            Return _chdoutdate
        End Get
        Set(value As DateTime)
            _chdoutdate = value
        End Set
    End Property
    Private _chartouttype As String = ""
    Public Property chartouttype() As String
        Get
            Return _chartouttype
        End Get
        Set(value As String)
            _chartouttype = value
        End Set
    End Property
    Private _inorout As String = ""
    Public Property inorout() As String
        Get
            Return _inorout
        End Get
        Set(value As String)
            _inorout = value
        End Set
    End Property
    Private _chartoutdoc As String = ""
    Public Property chartoutdoc() As String
        Get
            Return _chartoutdoc
        End Get
        Set(value As String)
            _chartoutdoc = value
        End Set
    End Property
    ''' <summary>
    ''' Movetooucode is separate from reqoucode and currentoucode; setting it changes neither of the
    ''' others.
    ''' </summary>
    Private _Movetooucode As String = ""
    Public Property Movetooucode() As String
        Get
            Return _Movetooucode
        End Get
        Set(value As String)
            _Movetooucode = value
        End Set
    End Property
End Class
