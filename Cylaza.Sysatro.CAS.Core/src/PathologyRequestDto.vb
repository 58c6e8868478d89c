''' <summary>
''' Pathology request details. It does not inherit DTO. Every string starts as Nothing and
''' OperationDate as Date.MinValue until set.
''' </summary>
Public Class PathologyRequestDto
    ''' <summary>
    ''' These backing fields hold the request's codes and text, and each property below reads or
    ''' writes its field directly with no trimming, length check or format check, so whatever a
    ''' caller assigns, Nothing or an empty string included, is exactly what later readers get.
    ''' </summary>
    Private _Ipno As String
    Private _PatientNo As String
    Private _DoctorCode As String
    Private _Pdcode As String
    Private _PrSlno As String
    Private _History As String
    Private _RadioFindngs As String
    Private _Endoscopy As String
    Private _ClinicalDiagnsis As String
    Private _Specimen As String
    Private _Comments As String
    ''' <summary>
    ''' A request without an operation date still carries a Date value here, Date.MinValue, so
    ''' compare against that to see whether one was given.
    ''' </summary>
    Private _OperationDate As Date
    ''' <summary>
    ''' Nine separate specimen slots rather than a list, plus Specimen above. Code that reads all of
    ''' them must name each one, and a tenth slot needs a new field and property.
    ''' </summary>
    Private _SpecimenOne As String
    ''' <summary>
    ''' SpecimenTwo through SpecimenNine are independent of each other and of SpecimenOne, and
    ''' nothing requires them to be filled in order, so a later slot can hold text while an earlier
    ''' one is still Nothing.
    ''' </summary>
    Private _SpecimenTwo As String
    Private _SpecimenThree As String
    Private _SpecimenFour As String
    Private _SpecimenFive As String
    Private _SpecimenSix As String
    Private _SpecimenSeven As String
    Private _SpecimenEight As String
    Private _SpecimenNine As String

    ''' <summary>
    ''' Ipno, like every String property here, returns Nothing until it is assigned, so callers that
    ''' concatenate or compare values should treat Nothing and an empty string as two separate empty
    ''' states.
    ''' </summary>
    Public Property Ipno() As String
        Get
            Return _Ipno
        End Get
        Set(ByVal value As String)
            _Ipno = value
        End Set
    End Property


    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal value As String)
            _PatientNo = value
        End Set
    End Property

    Public Property DoctorCode() As String
        Get
            Return _DoctorCode
        End Get
        Set(ByVal value As String)
            _DoctorCode = value
        End Set
    End Property
    Public Property Pdcode() As String
        Get
            Return _Pdcode
        End Get
        Set(ByVal value As String)
            _Pdcode = value
        End Set
    End Property

    Public Property PrSlno() As String
        Get
            Return _PrSlno
        End Get
        Set(ByVal value As String)
            _PrSlno = value
        End Set
    End Property

    ''' <summary>
    ''' This class sets no size limit on the free-text fields from History through Comments, so any
    ''' length a caller assigns is kept as given.
    ''' </summary>
    Public Property History() As String
        Get
            Return _History
        End Get
        Set(ByVal value As String)
            _History = value
        End Set
    End Property

    Public Property RadioFindngs() As String
        Get
            Return _RadioFindngs
        End Get
        Set(ByVal value As String)
            _RadioFindngs = value
        End Set
    End Property


    Public Property Endoscopy() As String
        Get
            Return _Endoscopy
        End Get
        Set(ByVal value As String)
            _Endoscopy = value
        End Set
    End Property

    Public Property ClinicalDiagnsis() As String
        Get
            Return _ClinicalDiagnsis
        End Get
        Set(ByVal value As String)
            _ClinicalDiagnsis = value
        End Set
    End Property

    ''' <summary>
    ''' Specimen is a separate value from the nine numbered slots below, and setting one never
    ''' changes the others, so code that wants every specimen must read all ten.
    ''' </summary>
    Public Property Specimen() As String
        Get
            Return _Specimen
        End Get
        Set(ByVal value As String)
            _Specimen = value
        End Set
    End Property

    Public Property Comments() As String
        Get
            Return _Comments
        End Get
        Set(ByVal value As String)
            _Comments = value
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts any Date, Date.MinValue included, so assigning MinValue makes a request
    ''' look as if no operation date was given; because Date is a value type, the getter always
    ''' returns a Date and never Nothing.
    ''' </summary>
    Public Property OperationDate() As Date
        Get
            Return _OperationDate
        End Get
        Set(ByVal value As Date)
            _OperationDate = value
        End Set
    End Property

    ''' <summary>
    ''' The class is a reference type, so two variables pointing at the same instance see each
    ''' other's writes to these slots; copy the values into a new instance to keep them apart.
    ''' </summary>
    Public Property SpecimenOne() As String
        Get
            Return _SpecimenOne
        End Get
        Set(ByVal value As String)
            _SpecimenOne = value
        End Set
    End Property

    Public Property SpecimenTwo() As String
        Get
            Return _SpecimenTwo
        End Get
        Set(ByVal value As String)
            _SpecimenTwo = value
        End Set
    End Property

    Public Property SpecimenThree() As String
        Get
            Return _SpecimenThree
        End Get
        Set(ByVal value As String)
            _SpecimenThree = value
        End Set
    End Property

    Public Property SpecimenFour() As String
        Get
            Return _SpecimenFour
        End Get
        Set(ByVal value As String)
            _SpecimenFour = value
        End Set
    End Property

    Public Property SpecimenFive() As String
        Get
            Return _SpecimenFive
        End Get
        Set(ByVal value As String)
            _SpecimenFive = value
        End Set
    End Property

    Public Property SpecimenSix() As String
        Get
            Return _SpecimenSix
        End Get
        Set(ByVal value As String)
            _SpecimenSix = value
        End Set
    End Property

    Public Property SpecimenSeven() As String
        Get
            Return _SpecimenSeven
        End Get
        Set(ByVal value As String)
            _SpecimenSeven = value
        End Set
    End Property

    Public Property SpecimenEight() As String
        Get
            Return _SpecimenEight
        End Get
        Set(ByVal value As String)
            _SpecimenEight = value
        End Set
    End Property

    Public Property SpecimenNine() As String
        Get
            Return _SpecimenNine
        End Get
        Set(ByVal value As String)
            ' Assigning Nothing here puts the slot back in its starting state, since the class has
            ' no separate reset method.
            _SpecimenNine = value
        End Set
    End Property

End Class
