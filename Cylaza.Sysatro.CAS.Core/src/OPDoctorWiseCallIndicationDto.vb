''' <summary>
''' Carries a small set of values through get/set properties over private fields, with no
''' validation. Unlike the DTO classes alongside it, it inherits from no base class. Its String
''' fields start as empty strings and its three DateTime fields start at DateTime.MinValue until
''' they are set.
''' </summary>
Public Class OPDoctorWiseCallIndicationDto

    Private _DOC_SLNO As String = ""
    ''' <summary>
    ''' DOD_ENTEREDDT, DOD_DATE and DOD_EDDATE are independent fields, and setting one never fills
    ''' the others. A caller that wants two of them equal must set each one explicitly.
    ''' </summary>
    Private _DOD_ENTEREDDT As DateTime
    Private _DOD_DATE As DateTime
    Private _DO_CODE As String = ""
    Private _MH_CODE As String = ""
    Private _US_CODE As String = ""
    Private _DOD_EDDATE As DateTime
    ''' <summary>
    ''' This field starts as an empty string, and the class attaches no meaning to any particular
    ''' text stored here.
    ''' </summary>
    Private _DOC_CANCEL As String = ""

    Public Property DOC_SLNO() As String
        Get
            Return _DOC_SLNO
        End Get
        Set(ByVal value As String)
            _DOC_SLNO = value
        End Set
    End Property

    Public Property DOD_ENTEREDDT() As Date
        Get
            Return _DOD_ENTEREDDT
        End Get
        Set(ByVal value As Date)
            _DOD_ENTEREDDT = value
        End Set
    End Property

    Public Property DOD_DATE() As Date
        Get
            Return _DOD_DATE
        End Get
        Set(ByVal value As Date)
            _DOD_DATE = value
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

    Public Property MH_CODE() As String
        Get
            Return _MH_CODE
        End Get
        Set(ByVal value As String)
            _MH_CODE = value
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

    Public Property DOD_EDDATE() As Date
        Get
            Return _DOD_EDDATE
        End Get
        Set(ByVal value As Date)
            _DOD_EDDATE = value
        End Set
    End Property

    Public Property DOC_CANCEL() As String
        Get
            Return _DOC_CANCEL
        End Get
        Set(ByVal value As String)
            _DOC_CANCEL = value
        End Set
    End Property

End Class
