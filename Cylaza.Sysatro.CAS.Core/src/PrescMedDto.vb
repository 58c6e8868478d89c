''' <summary>
''' Carries one prescribed medicine line, inheriting from DTO and sealed with NotInheritable, and
''' every property just stores and returns its private field. It groups the drug identity, the dose
''' and schedule, billing and edit state flags, pharmacy codes and a list of MultiDosage entries.
''' Nothing here computes anything, so callers keep dose, frequency, period and total quantity
''' consistent themselves.
''' </summary>
Public NotInheritable Class PrescMedDto
    Inherits DTO
    ''' <summary>
    ''' The code and name strings have no initializer and read Nothing until set, while the numeric
    ''' fields below read 0.
    ''' </summary>
    Private _GenericCode As String
    Private _GenericName As String
    Private _MedicineCode As String
    Private _MedicineName As String
    Private _Strength As String
    ''' <summary>
    ''' Dosage is a Double, so fractional doses fit. Frequency is a Long kept beside a separate
    ''' FrequencyDesc string, and nothing ties the number to the text.
    ''' </summary>
    Private _Dosage As Double
    Private _UOM As String
    Private _FrequencyDesc As String
    Private _Frequency As Long
    Private _Route As String
    Private _Remarks As String
    ''' <summary>
    ''' Period is a whole number whose unit lives in the PeriodType string. The class never converts
    ''' between units.
    ''' </summary>
    Private _Period As Integer
    Private _PeriodType As String
    ''' <summary>
    ''' TotalQty is stored, not calculated, so changing Dosage, Frequency or Period does not update
    ''' it. The caller recomputes it and sets it.
    ''' </summary>
    Private _TotalQty As Double
    Private _ItemSlno As Integer
    ''' <summary>
    ''' Billed, Cancelled, Removed and Edited are plain Booleans that start False. A new line reads
    ''' as not billed, cancelled, removed or edited until a caller sets them.
    ''' </summary>
    Private _Billed As Boolean
    Private _Cancelled As Boolean
    Private _Mrp As Double
    Private _Removed As Boolean
    Private _Edited As Boolean
    ''' <summary>
    ''' ExternalMedicineCode is a Long while MedicineCode is a String, so moving a code between them
    ''' needs a conversion. Here 0 is also the unset value.
    ''' </summary>
    Private _ExternalMedicineCode As Long
    ''' <summary>
    ''' RmrkCode and the three multi-dosage fields start at "" or 0 instead of Nothing. They read as
    ''' empty or zero until a caller assigns them.
    ''' </summary>
    Private _RmrkCode As String = ""
    Private _MultiDosageQty As Integer = 0
    Private _MultiDosageMark As String = ""
    Private _MultiDosageFreq As String = ""
    ''' <summary>
    ''' Created with New, so lstMultiDosage starts as an empty list that callers can add to
    ''' directly. Unlike PortalReceiptMastDTO.LstDetlDto, it is never Nothing unless a caller
    ''' assigns Nothing through the setter.
    ''' </summary>
    Private _lstMultiDosage As New List(Of MultiDosage)
    ''' <summary>
    ''' PharmacyCode has no initializer and reads Nothing, unlike ExternalPharmacyCode, which starts
    ''' empty.
    ''' </summary>
    Private _PharmacyCode As String
    Private _IsDischargeMedicine As Boolean = False
    ''' <summary>
    ''' MappedItem is a string that starts as "N", and no setter restricts it to any set of letters.
    ''' </summary>
    Private _MappedItem As String = "N"
    ''' <summary>
    ''' Approval is an Integer that starts at 0.
    ''' </summary>
    Private _Approval As Integer = 0
    Private _ExternalPharmacyCode As String = ""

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
    Public Property Strength() As String
        Get
            Return _Strength
        End Get
        Set(ByVal value As String)
            _Strength = value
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
    Public Property UOM() As String
        Get
            Return _UOM
        End Get
        Set(ByVal value As String)
            _UOM = value
        End Set
    End Property
    Public Property FrequencyDesc() As String
        Get
            Return _FrequencyDesc
        End Get
        Set(ByVal value As String)
            _FrequencyDesc = value
        End Set
    End Property
    Public Property Frequency() As Long
        Get
            Return _Frequency
        End Get
        Set(ByVal value As Long)
            _Frequency = value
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
    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property
    Public Property Period() As Integer
        Get
            Return _Period
        End Get
        Set(ByVal value As Integer)
            _Period = value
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
    Public Property TotalQty() As Double
        Get
            Return _TotalQty
        End Get
        Set(ByVal value As Double)
            _TotalQty = value
        End Set
    End Property

    Public Property ItemSlno() As Integer
        Get
            Return _ItemSlno
        End Get
        Set(ByVal value As Integer)
            _ItemSlno = value
        End Set
    End Property
    Public Property Billed() As Boolean
        Get
            Return _Billed
        End Get
        Set(ByVal value As Boolean)
            _Billed = value
        End Set
    End Property
    Public Property Cancelled() As Boolean
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Property Mrp() As Double
        Get
            Return _Mrp
        End Get
        Set(ByVal value As Double)
            _Mrp = value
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

    Public Property Edited() As Boolean
        Get
            Return _Edited
        End Get
        Set(ByVal value As Boolean)
            _Edited = value
        End Set
    End Property
    Public Property ExternalMedicineCode() As Long
        Get
            Return _ExternalMedicineCode
        End Get
        Set(ByVal value As Long)
            _ExternalMedicineCode = value
        End Set
    End Property
    Public Property RmrkCode() As String
        Get
            Return _RmrkCode
        End Get
        Set(ByVal value As String)
            _RmrkCode = value
        End Set
    End Property
    Public Property MultiDosageQty() As Integer
        Get
            Return _MultiDosageQty
        End Get
        Set(ByVal value As Integer)
            _MultiDosageQty = value
        End Set
    End Property
    Public Property MultiDosageMark() As String
        Get
            Return _MultiDosageMark
        End Get
        Set(ByVal value As String)
            _MultiDosageMark = value
        End Set
    End Property

    Public Property MultiDosageFreq() As String
        Get
            Return _MultiDosageFreq
        End Get
        Set(ByVal value As String)
            _MultiDosageFreq = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the live list, so entries added to it change this object. Every caller
    ''' holding the reference sees the same list.
    ''' </summary>
    Public Property lstMultiDosage() As List(Of MultiDosage)
        Get
            Return _lstMultiDosage
        End Get
        Set(ByVal value As List(Of MultiDosage))
            _lstMultiDosage = value
        End Set
    End Property
    Public Property PharmacyCode() As String
        Get
            Return _PharmacyCode
        End Get
        Set(ByVal value As String)
            _PharmacyCode = value
        End Set
    End Property
    Public Property IsDischargeMedicine() As Boolean
        Get
            Return _IsDischargeMedicine
        End Get
        Set(ByVal value As Boolean)
            _IsDischargeMedicine = value
        End Set
    End Property
    Public Property MappedItem() As String
        Get
            Return _MappedItem
        End Get
        Set(ByVal value As String)
            _MappedItem = value
        End Set
    End Property
    Public Property Approval() As Integer
        Get
            Return _Approval
        End Get
        Set(ByVal value As Integer)
            _Approval = value
        End Set
    End Property
    Public Property ExternalPharmacyCode() As String
        Get
            Return _ExternalPharmacyCode
        End Get
        Set(ByVal value As String)
            _ExternalPharmacyCode = value
        End Set
    End Property
End Class
