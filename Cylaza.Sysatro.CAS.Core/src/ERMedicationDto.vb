' Holds one medication record as plain properties over private fields. It covers patient and visit
' numbers, generic and medicine codes and names, route, dosage, UOM, the OrderBy, CheckedBy and
' GivenBY values with their times, and Removed and Saved flags. No member has logic or refers to
' another, so properties may be set in any order and nothing checks that codes and names agree.
' Only GivenBY starts as an empty string; every other text property starts as Nothing, DateTime
' ones as DateTime.MinValue, numbers as 0 and flags as False. Readers must therefore handle
' Nothing for any text that was never set.
Imports System
Public Class ERMedicationDto
    ''' <summary>
    ''' OpnKey and SlNo are Long and start at 0, while ItemSlno and VisitSlNo are strings; a 0 here
    ''' cannot be told apart from a key that was never set.
    ''' </summary>
    Private _OpnKey As Long
    Private _VisitSlNo As String
    Private _PatientNo As String
    ''' <summary>
    ''' Because DateTime is a value type, an unset time holds DateTime.MinValue rather than Nothing;
    ''' test against that value to detect it.
    ''' </summary>
    Private _EntryDate As DateTime
    Private _GenericCode As String
    Private _GenericName As String
    Private _MedicineCode As String
    Private _MedicineName As String
    Private _Route As String
    Private _RouteCode As String
    Private _Remarks As String
    Private _Docode As String
    Private _ItemCode As String
    ''' <summary>
    ''' Double, so fractional doses such as 2.5 are kept; the field itself carries no unit.
    ''' </summary>
    Private _Dosage As Double
    Private _OrderBy As String
    Private _USCode As String
    ''' <summary>
    ''' Removed and Saved are independent flags; nothing here stops both being True or clears one
    ''' when the other is set.
    ''' </summary>
    Private _Removed As Boolean
    Private _ItemSlno As String
    Private _Saved As Boolean
    Private _CheckedBy As String
    ''' <summary>
    ''' The one text field with an empty-string default, so GivenBY returns "" on a new instance
    ''' while CheckedBy returns Nothing.
    ''' </summary>
    Private _GivenBY As String = ""
    Private _GivenTime As DateTime
    Private _SlNo As Long
    ''' <summary>
    ''' OrderDate and OrderTime are both full DateTime values and nothing here splits them, so each
    ''' may carry a date and a time part; callers must agree on which part they read.
    ''' </summary>
    Private _OrderDate As DateTime
    Private _OrderTime As DateTime
    Private _Mhcode As String
    Private _UOM As String

    Public Property OpnKey() As Long
        Get
            Return _OpnKey
        End Get
        Set(ByVal value As Long)
            _OpnKey = value
        End Set
    End Property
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
    Public Property EntryDate() As DateTime
        Get
            Return _EntryDate
        End Get
        Set(ByVal value As DateTime)
            _EntryDate = value
        End Set
    End Property
    Public Property GenericCode() As String
        Get
            Return _GenericCode
        End Get
        Set(ByVal value As String)
            _GenericCode = value
        End Set
    End Property
    Public Property GenericName() As String
        Get
            Return _GenericName
        End Get
        Set(ByVal value As String)
            _GenericName = value
        End Set
    End Property
    Public Property MedicineCode() As String
        Get
            Return _MedicineCode
        End Get
        Set(ByVal value As String)
            _MedicineCode = value
        End Set
    End Property
    Public Property MedicineName() As String
        Get
            Return _MedicineName
        End Get
        Set(ByVal value As String)
            _MedicineName = value
        End Set
    End Property
    Public Property Route() As String
        Get
            Return _Route
        End Get
        Set(ByVal value As String)
            _Route = value
        End Set
    End Property
    Public Property RouteCode() As String
        Get
            Return _RouteCode
        End Get
        Set(ByVal value As String)
            _RouteCode = value
        End Set
    End Property
    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property
    Public Property Docode() As String
        Get
            Return _Docode
        End Get
        Set(ByVal value As String)
            _Docode = value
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
    Public Property Dosage() As Double
        Get
            Return _Dosage
        End Get
        Set(ByVal value As Double)
            _Dosage = value
        End Set
    End Property
    Public Property OrderBy() As String
        Get
            Return _OrderBy
        End Get
        Set(ByVal value As String)
            _OrderBy = value
        End Set
    End Property

    Public Property USCode() As String
        Get
            Return _USCode
        End Get
        Set(ByVal value As String)
            _USCode = value
        End Set
    End Property
    Public Property Removed() As Boolean
        Get
            Return _Removed
        End Get
        Set(ByVal value As Boolean)
            _Removed = value
        End Set
    End Property
    Public Property ItemSlno() As String
        Get
            Return _ItemSlno
        End Get
        Set(ByVal value As String)
            _ItemSlno = value
        End Set
    End Property
    Public Property Saved() As Boolean
        Get
            Return _Saved
        End Get
        Set(ByVal value As Boolean)
            _Saved = value
        End Set
    End Property
    Public Property CheckedBy() As String
        Get
            Return _CheckedBy
        End Get
        Set(ByVal value As String)
            _CheckedBy = value
        End Set
    End Property
    Public Property GivenBY() As String
        Get
            Return _GivenBY
        End Get
        Set(ByVal value As String)
            _GivenBY = value
        End Set
    End Property
    Public Property GivenTime() As DateTime
        Get
            Return _GivenTime
        End Get
        Set(ByVal value As DateTime)
            _GivenTime = value
        End Set
    End Property
    Public Property SlNo() As Long
        Get
            Return _SlNo
        End Get
        Set(ByVal value As Long)
            _SlNo = value
        End Set
    End Property

    Public Property OrderDate() As DateTime
        Get
            Return _OrderDate
        End Get
        Set(ByVal value As DateTime)
            _OrderDate = value
        End Set
    End Property
    Public Property OrderTime() As DateTime
        Get
            Return _OrderTime
        End Get
        Set(ByVal value As DateTime)
            _OrderTime = value
        End Set
    End Property
    Public Property Mhcode() As String
        Get
            Return _Mhcode
        End Get
        Set(ByVal value As String)
            _Mhcode = value
        End Set
    End Property
    Public Property UOM() As String
        Get
            Return _UOM
        End Get
        Set(ByVal value As String)
            _UOM = value
        End Set
    End Property
End Class
