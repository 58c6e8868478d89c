''' <summary>
''' Holds a dosage line (MultiDosage) together with a list of MultiFrequency entries, and both
''' classes are plain property bags whose accessors store and return values without validation. The
''' list field starts as an empty List(Of MultiFrequency), so entries can be added to a new
''' MultiDosage at once. The getter hands out that same list object, so additions made through it
''' change the dosage's own list. ItemCode, FMCode, FreqTime and OMNSlNo appear in both classes, but
''' nothing here copies or keeps them in step. OMNSlNo is Integer in MultiDosage and String in
''' MultiFrequency.
''' </summary>
Public Class MultiDosage
    Private _VisitSlNo As String
    Private _PatientNo As String
    Private _OPNKey As Integer
    Private _OMNSlNo As Integer
    Private _OMNDays As Integer
    Private _ItemCode As String
    ''' <summary>
    ''' Dose is a Double, so halves such as 0.5 are exact, but values like 0.1 are binary
    ''' approximations and should be compared with a tolerance rather than with =.
    ''' </summary>
    Private _Dose As Double
    Private _DosageCode As Integer
    Private _DocCode As String
    Private _PeriodType As String
    Private _ExternalMedCode As Integer
    Private _FMCode As String
    Private _IMNSlno As Integer
    Private _MultiRemarks As String
    ''' <summary>
    ''' _RmCode is the only string field here with an initialiser, so RmCode reads back as "" until
    ''' assigned, while the other strings read back as Nothing.
    ''' </summary>
    Private _RmCode As String = ""
    Private _FreqTime As String
    ''' <summary>
    ''' The list is created with the instance, so lstMultiFreqList is never Nothing unless a caller
    ''' assigns Nothing to it.
    ''' </summary>
    Private _lstMultiFreqList As New List(Of MultiFrequency)

    Public Property VisitSlNo() As String
        Get
            Return _VisitSlNo
        End Get
        Set(ByVal value As String)
            _VisitSlNo = value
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

    Public Property OPNKey() As Integer
        Get
            Return _OPNKey
        End Get
        Set(ByVal value As Integer)
            _OPNKey = value
        End Set
    End Property

    Public Property OMNSlNo() As Integer
        Get
            Return _OMNSlNo
        End Get
        Set(ByVal value As Integer)
            _OMNSlNo = value
        End Set
    End Property

    Public Property OMNDays() As Integer
        Get
            Return _OMNDays
        End Get
        Set(ByVal value As Integer)
            _OMNDays = value
        End Set
    End Property

    Public Property ItemCode() As String
        Get
            Return _ItemCode
        End Get
        Set(ByVal value As String)
            _ItemCode = value
        End Set
    End Property

    Public Property Dose() As Double
        Get
            Return _Dose
        End Get
        Set(ByVal value As Double)
            _Dose = value
        End Set
    End Property

    Public Property DosageCode() As Integer
        Get
            Return _DosageCode
        End Get
        Set(ByVal value As Integer)
            _DosageCode = value
        End Set
    End Property

    Public Property DocCode() As String
        Get
            Return _DocCode
        End Get
        Set(ByVal value As String)
            _DocCode = value
        End Set
    End Property

    Public Property PeriodType() As String
        Get
            Return _PeriodType
        End Get
        Set(ByVal value As String)
            _PeriodType = value
        End Set
    End Property


    Public Property ExternalMedCode() As Integer
        Get
            Return _ExternalMedCode
        End Get
        Set(ByVal value As Integer)
            _ExternalMedCode = value
        End Set
    End Property


    Public Property FMCode() As String
        Get
            Return _FMCode
        End Get
        Set(ByVal value As String)
            _FMCode = value
        End Set
    End Property

    Public Property IMNSlno() As Integer
        Get
            Return _IMNSlno
        End Get
        Set(ByVal value As Integer)
            _IMNSlno = value
        End Set
    End Property


    Public Property MultiRemarks() As String
        Get
            Return _MultiRemarks
        End Get
        Set(ByVal value As String)
            _MultiRemarks = value
        End Set
    End Property

    Public Property RmCode() As String
        Get
            Return _RmCode
        End Get
        Set(ByVal value As String)
            _RmCode = value
        End Set
    End Property

    Public Property FreqTime() As String
        Get
            Return _FreqTime
        End Get
        Set(ByVal value As String)
            _FreqTime = value
        End Set
    End Property
    ''' <summary>
    ''' The setter replaces the list reference, so a list built elsewhere is shared, not copied. If
    ''' Nothing is assigned, later reads return Nothing and calling Add on the result throws
    ''' NullReferenceException.
    ''' </summary>
    Public Property lstMultiFreqList() As List(Of MultiFrequency)
        Get
            Return _lstMultiFreqList
        End Get
        Set(ByVal value As List(Of MultiFrequency))
            _lstMultiFreqList = value
        End Set
    End Property

End Class

''' <summary>
''' One frequency entry. Every member is a String, including FreqId and OMNSlNo, so numeric
''' comparison or sorting needs an explicit conversion; as text, "10" sorts before "9".
''' </summary>
Public Class MultiFrequency
    Private _ItemCode As String
    Private _FreqTime As String
    Private _FreqName As String
    Private _FMCode As String
    Private _FreqId As String
    ''' <summary>
    ''' This is String here but Integer in MultiDosage, so matching an entry to a dosage needs a
    ''' conversion, as in CStr(dosage.OMNSlNo) = freq.OMNSlNo; with 5 on the dosage, only the text
    ''' "5" matches.
    ''' </summary>
    Private _OMNSlNo As String
    Private _FreqDesc As String

    Public Property ItemCode() As String
        Get
            Return _ItemCode
        End Get
        Set(ByVal value As String)
            _ItemCode = value
        End Set
    End Property
    Public Property FreqTime() As String
        Get
            Return _FreqTime
        End Get
        Set(ByVal value As String)
            _FreqTime = value
        End Set
    End Property
    Public Property FreqName() As String
        Get
            Return _FreqName
        End Get
        Set(ByVal value As String)
            _FreqName = value
        End Set
    End Property
    Public Property FMCode() As String
        Get
            Return _FMCode
        End Get
        Set(ByVal value As String)
            _FMCode = value
        End Set
    End Property
    Public Property FreqId() As String
        Get
            Return _FreqId
        End Get
        Set(ByVal value As String)
            _FreqId = value
        End Set
    End Property
    Public Property OMNSlNo() As String
        Get
            Return _OMNSlNo
        End Get
        Set(ByVal value As String)
            _OMNSlNo = value
        End Set
    End Property
    Public Property FreqDesc() As String
        Get
            Return _FreqDesc
        End Get
        Set(ByVal value As String)
            _FreqDesc = value
        End Set
    End Property

End Class
