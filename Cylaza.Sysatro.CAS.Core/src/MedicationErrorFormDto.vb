''' <summary>
''' Carries one record's values as private fields behind read/write properties that store and return
''' them unchanged. Every String field is initialized to "", so a new object never returns Nothing
''' from a string getter unless a caller assigns Nothing. MED_INCIDATE is the only Date field and
''' starts at Date.MinValue, while MED_EDDATE is held as text, so the two date-like values differ in
''' type and default. No property checks, trims or converts its input.
''' </summary>
Public Class MedicationErrorFormDto
    Private _MEN_SLNO As String = ""
    Private _PT_NO As String = ""
    Private _IP_NO As String = ""
    ''' <summary>
    ''' Has no initializer; as a Date value type it starts at Date.MinValue, and assigning Nothing
    ''' through the property stores Date.MinValue again.
    ''' </summary>
    Private _MED_INCIDATE As Date
    Private _IT_CODE As String = ""
    Private _MEC_DOSE As String = ""
    Private _DS_CODE As String = ""
    Private _MEC_ROUTE As String = ""
    Private _MEC_ROUTEOTHER As String = ""
    ''' <summary>
    ''' These indicator-style fields start at "", not "N", so an unset indicator here reads as an
    ''' empty string.
    ''' </summary>
    Private _MEC_AEWRONGPAT As String = ""
    Private _MEC_AEWRONGMED As String = ""
    Private _MEC_AEWRONGDOSE As String = ""
    Private _MEC_AEWRONGTIME As String = ""
    Private _MEC_AEWRONGROUTE As String = ""
    Private _MEC_TRANSVERROR As String = ""
    Private _MEC_TEPRESCERROR As String = ""
    Private _MEC_TEDISPENERROR As String = ""
    Private _MEC_TEOTHERS As String = ""
    Private _MEC_OCNEARMISS As String = ""
    Private _MEC_OUADVEVENT As String = ""
    Private _MEC_OUSENTEVENT As String = ""
    ''' <summary>
    ''' The free-text fields from here through _MEC_PRVENTACTION also start at "" and have no length
    ''' limit in this class.
    ''' </summary>
    Private _MEC_DESCRINCIDENT As String = ""
    Private _MEC_IMMEDACTION As String = ""
    Private _MEC_ROUTECASANAL As String = ""
    Private _MEC_PRVENTACTION As String = ""
    Private _US_CODE As String = ""
    ''' <summary>
    ''' Stored as a String, not a Date, so its format depends entirely on whoever assigns it, and it
    ''' starts empty rather than at Date.MinValue.
    ''' </summary>
    Private _MED_EDDATE As String = ""

    ''' <summary>
    ''' Returns "" on a new object, because the field initializer runs before any caller can read
    ''' it.
    ''' </summary>
    Public Property MEN_SLNO() As String
        Get
            Return _MEN_SLNO
        End Get
        Set(ByVal value As String)
            _MEN_SLNO = value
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

    Public Property IP_NO() As String
        Get
            Return _IP_NO
        End Get
        Set(ByVal value As String)
            _IP_NO = value
        End Set
    End Property

    ''' <summary>
    ''' Reading this before assigning it yields Date.MinValue, so a caller checking for "no date"
    ''' must compare against that value rather than Nothing.
    ''' </summary>
    Public Property MED_INCIDATE() As Date
        Get
            Return _MED_INCIDATE
        End Get
        Set(ByVal value As Date)
            _MED_INCIDATE = value
        End Set
    End Property
    Public Property IT_CODE() As String
        Get
            Return _IT_CODE
        End Get
        Set(ByVal value As String)
            _IT_CODE = value
        End Set
    End Property
    Public Property MEC_DOSE() As String
        Get
            Return _MEC_DOSE
        End Get
        Set(ByVal value As String)
            _MEC_DOSE = value
        End Set
    End Property


    Public Property DS_CODE() As String
        Get
            Return _DS_CODE
        End Get
        Set(ByVal value As String)
            _DS_CODE = value
        End Set
    End Property

    Public Property MEC_ROUTE() As String
        Get
            Return _MEC_ROUTE
        End Get
        Set(ByVal value As String)
            _MEC_ROUTE = value
        End Set
    End Property

    ''' <summary>
    ''' Kept separately from MEC_ROUTE; setting one leaves the other unchanged.
    ''' </summary>
    Public Property MEC_ROUTEOTHER() As String
        Get
            Return _MEC_ROUTEOTHER
        End Get
        Set(ByVal value As String)
            _MEC_ROUTEOTHER = value
        End Set
    End Property
    ''' <summary>
    ''' Each of the MEC_AE properties writes only its own field, so several can hold values at the
    ''' same time.
    ''' </summary>
    Public Property MEC_AEWRONGPAT() As String
        Get
            Return _MEC_AEWRONGPAT
        End Get
        Set(ByVal value As String)
            _MEC_AEWRONGPAT = value
        End Set
    End Property

    Public Property MEC_AEWRONGMED() As String
        Get
            Return _MEC_AEWRONGMED
        End Get
        Set(ByVal value As String)
            _MEC_AEWRONGMED = value
        End Set
    End Property

    Public Property MEC_AEWRONGDOSE() As String
        Get
            Return _MEC_AEWRONGDOSE
        End Get
        Set(ByVal value As String)
            _MEC_AEWRONGDOSE = value
        End Set
    End Property

    Public Property MEC_AEWRONGTIME() As String
        Get
            Return _MEC_AEWRONGTIME
        End Get
        Set(ByVal value As String)
            _MEC_AEWRONGTIME = value
        End Set
    End Property

    Public Property MEC_AEWRONGROUTE() As String
        Get
            Return _MEC_AEWRONGROUTE
        End Get
        Set(ByVal value As String)
            _MEC_AEWRONGROUTE = value
        End Set
    End Property

    Public Property MEC_TRANSVERROR() As String
        Get
            Return _MEC_TRANSVERROR
        End Get
        Set(ByVal value As String)
            _MEC_TRANSVERROR = value
        End Set
    End Property

    Public Property MEC_TEPRESCERROR() As String
        Get
            Return _MEC_TEPRESCERROR
        End Get
        Set(ByVal value As String)
            _MEC_TEPRESCERROR = value
        End Set
    End Property

    Public Property MEC_TEDISPENERROR() As String
        Get
            Return _MEC_TEDISPENERROR
        End Get
        Set(ByVal value As String)
            _MEC_TEDISPENERROR = value
        End Set
    End Property
    Public Property MEC_TEOTHERS() As String
        Get
            Return _MEC_TEOTHERS
        End Get
        Set(ByVal value As String)
            _MEC_TEOTHERS = value
        End Set
    End Property


    ''' <summary>
    ''' MEC_OCNEARMISS, MEC_OUADVEVENT and MEC_OUSENTEVENT are independent fields; nothing here
    ''' stops more than one of them being set.
    ''' </summary>
    Public Property MEC_OCNEARMISS() As String
        Get
            Return _MEC_OCNEARMISS
        End Get
        Set(ByVal value As String)
            _MEC_OCNEARMISS = value
        End Set
    End Property

    Public Property MEC_OUADVEVENT() As String
        Get
            Return _MEC_OUADVEVENT
        End Get
        Set(ByVal value As String)
            _MEC_OUADVEVENT = value
        End Set
    End Property

    Public Property MEC_OUSENTEVENT() As String
        Get
            Return _MEC_OUSENTEVENT
        End Get
        Set(ByVal value As String)
            _MEC_OUSENTEVENT = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts text of any length, including "", unchanged.
    ''' </summary>
    Public Property MEC_DESCRINCIDENT() As String
        Get
            Return _MEC_DESCRINCIDENT
        End Get
        Set(ByVal value As String)
            _MEC_DESCRINCIDENT = value
        End Set
    End Property
    Public Property MEC_IMMEDACTION() As String
        Get
            Return _MEC_IMMEDACTION
        End Get
        Set(ByVal value As String)
            _MEC_IMMEDACTION = value
        End Set
    End Property


    Public Property MEC_ROUTECASANAL() As String
        Get
            Return _MEC_ROUTECASANAL
        End Get
        Set(ByVal value As String)
            _MEC_ROUTECASANAL = value
        End Set
    End Property

    Public Property MEC_PRVENTACTION() As String
        Get
            Return _MEC_PRVENTACTION
        End Get
        Set(ByVal value As String)
            _MEC_PRVENTACTION = value
        End Set
    End Property


    ''' <summary>
    ''' Shares its name with the US_CODE property of MandatoryfieldDTO, but the two classes keep
    ''' separate fields.
    ''' </summary>
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored text as given; no conversion to or from MED_INCIDATE takes place here.
    ''' </summary>
    Public Property MED_EDDATE() As String
        Get
            Return _MED_EDDATE
        End Get
        Set(ByVal value As String)
            _MED_EDDATE = value
        End Set
    End Property

End Class
