''' <summary>
''' Describes one prescribed medicine line as read/write properties over private fields. No property
''' validates, derives or cross-checks another, so Dosage, Frequency, Period and TotalQty are stored
''' exactly as given, and callers keep any relation among them. Yes/no state appears both as
''' Booleans and as text flags defaulting to "N", and nothing here keeps the two forms in step.
''' Three lists start as empty instances and are returned by reference, so callers fill them in
''' place. IPFreqDetl, declared after this class, is a separate small record with empty-string
''' defaults that IPPrescriptionDto collects in FreqDetlList.
''' </summary>
Public NotInheritable Class IPPrescMedDto
    Inherits DTO

    ''' <summary>
    ''' GenericCode and MedicineCode are separate fields from their names, and setting a code does
    ''' not look up or refresh the matching name.
    ''' </summary>
    Private _GenericCode As String
    Private _GenericName As String
    Private _MedicineCode As String
    Private _MedicineName As String
    Private _Strength As String
    ''' <summary>
    ''' Double, so fractional doses are kept as given; no unit conversion happens here, and the unit
    ''' text sits separately in UOM.
    ''' </summary>
    Private _Dosage As Double
    Private _UOM As String
    Private _FrequencyDesc As String
    ''' <summary>
    ''' Int64, while FrequencyDesc holds text; the two are never reconciled here, so a caller that
    ''' changes one must update the other.
    ''' </summary>
    Private _Frequency As Int64
    ''' <summary>
    ''' Route and RouteDesc, like Remarks and RemarkCode, are two strings stored side by side with
    ''' no lookup between them.
    ''' </summary>
    Private _Route As String
    Private _RouteDesc As String
    Private _Remarks As String
    Private _RemarkCode As String
    ''' <summary>
    ''' An Int32 count paired with the PeriodType text; the class neither multiplies them nor checks
    ''' PeriodType against any list.
    ''' </summary>
    Private _Period As Int32
    Private _PeriodType As String
    ''' <summary>
    ''' Set directly, not computed from Dosage, Frequency and Period, so a caller that edits any of
    ''' those must recompute this value itself.
    ''' </summary>
    Private _TotalQty As Double
    Private _ItemSlno As Int32
    ''' <summary>
    ''' Billed, Cancelled, Removed and Edited start False and are set independently, so any
    ''' combination can be stored, billed and removed together for example.
    ''' </summary>
    Private _Billed As Boolean
    Private _Cancelled As Boolean
    ''' <summary>
    ''' Declared Integer while the Mrp property is Int32; these are the same .NET type, so no
    ''' conversion happens, but fractional values cannot be held.
    ''' </summary>
    Private _Mrp As Integer
    Private _Removed As Boolean
    Private _Edited As Boolean
    Private _ExternalMedicineCode As Int64
    ''' <summary>
    ''' An Integer with no enum or range check here, so any Int32 value is accepted.
    ''' </summary>
    Private _Status As Integer
    Private _Catagory As String
    ''' <summary>
    ''' Text flags here and below default to "N" and their setters accept any string, so "Y", "y" or
    ''' longer text pass through unchanged, and code reading them must match the exact text it
    ''' expects.
    ''' </summary>
    Private _OnceOnly As String = "N"
    Private _IsSchedGeneration As String = "N"
    Private _IsMedReqToPharmacy As String = "N"
    ''' <summary>
    ''' Unset dates here and in PrescEndDate and AdmitDate read as Date.MinValue, not Nothing.
    ''' </summary>
    Private _PrescDate As Date
    Private _FMCode As String 'For Frequency Master
    ''' <summary>
    ''' A DateTime, so it carries the time of day as well as the date, and it reads Date.MinValue
    ''' when no schedule is assigned.
    ''' </summary>
    Private _ScheduleTime As DateTime
    Private _MhCode As String 'For back date entry
    Private _CVSlno As String
    Private _TRSlno As String
    ''' <summary>
    ''' Created empty with the instance, so lstFreqList never returns Nothing unless a caller
    ''' assigns Nothing through the setter.
    ''' </summary>
    Private _lstFreqList As New List(Of Frequency)
    Private _VSCCatagory As String
    ''' <summary>
    ''' Slno, ItemSlno, OrderSlno and SerialNo are separate fields, and setting one does not update
    ''' the others.
    ''' </summary>
    Private _Slno As Int32
    Private _DrgReqNo As String
    Private _MultiDosageQty As Int32 = 0
    Private _MultiDosageMark As String
    Private _MultiDosageFreq As String
    ''' <summary>
    ''' The two multi-dosage lists start empty and are separate; adding to one does not touch the
    ''' other or MultiDosageQty, which the caller keeps in step.
    ''' </summary>
    Private _lstMultiDosage As New List(Of MultiDosage)
    Private _lstDischargeMultiDosage As New List(Of DischargePrescMultiDosage)
    ''' <summary>
    ''' Starts False and changes only through its setter, independent of Edited and Removed.
    ''' </summary>
    Private _SavedAndEdited As Boolean = False
    Private _OrderSlno As Int32 = 0
    Private _CategoryType As String
    Private _CntrlDrug As String
    Private _DirectEdit As String
    ''' <summary>
    ''' Int64 like opnkey, ExternalMedicineCode and VonSlno, while Slno, ItemSlno and OrderSlno are
    ''' Int32; copying a value above Int32.MaxValue across with CInt throws an OverflowException.
    ''' </summary>
    Private _SerialNo As Int64
    ''' <summary>
    ''' Nothing here checks that the end date falls after PrescDate, and an unset end date reads
    ''' Date.MinValue, so it compares earlier than any real start date.
    ''' </summary>
    Private _PrescEndDate As Date
    Private _RemoveRemarks As String
    Private _opnkey As Int64
    ''' <summary>
    ''' With empty-string defaults here and in most fields below, these fields read "" on a fresh
    ''' instance, and a check for Nothing matters only after a caller assigns Nothing.
    ''' </summary>
    Private _ModuleFrom As String = ""
    Private _ExtVendorRefNo As String = ""

    Private _AdmitDate As DateTime
    Private _pdcSlno As String = ""
    Private _Docode As String = ""
    Private _Drugmarked As String = "N"
    Private _Drslno As String = ""
    Private _ActMedRptReason As String = ""
    Private _Scheme As String = "N"
    ''' <summary>
    ''' Defaults to the text IP-Pres, and the setter takes any other string unchanged.
    ''' </summary>
    Private _PrescType As String = "IP-Pres"
    ''' <summary>
    ''' Unlike its neighbours, it has no initializer, so it reads Nothing until set.
    ''' </summary>
    Private _Hiedone As String
    Private _DiscontinueReason As String = ""
    Private _BroughtDrug As String = "N"
    ''' <summary>
    ''' An Int64 with no initializer, so it reads 0 until set.
    ''' </summary>
    Private _VonSlno As Int64

    Public Property GenericCode() As String
        Get
            Return _GenericCode
        End Get
        Set(ByVal Value As String)
            _GenericCode = Value
        End Set
    End Property
    Public Property GenericName() As String
        Get
            Return _GenericName
        End Get
        Set(ByVal Value As String)
            _GenericName = Value
        End Set
    End Property
    Public Property MedicineCode() As String
        Get
            Return _MedicineCode
        End Get
        Set(ByVal Value As String)
            _MedicineCode = Value
        End Set
    End Property

    Public Property MedicineName() As String
        Get
            Return _MedicineName
        End Get
        Set(ByVal Value As String)
            _MedicineName = Value
        End Set
    End Property

    Public Property Strength() As String
        Get
            Return _Strength
        End Get
        Set(ByVal Value As String)
            _Strength = Value
        End Set
    End Property

    Public Property Dosage() As Double
        Get
            Return _Dosage
        End Get
        Set(ByVal Value As Double)
            _Dosage = Value
        End Set
    End Property

    Public Property UOM() As String
        Get
            Return _UOM
        End Get
        Set(ByVal Value As String)
            _UOM = Value
        End Set
    End Property

    Public Property FrequencyDesc() As String
        Get
            Return _FrequencyDesc
        End Get
        Set(ByVal Value As String)
            _FrequencyDesc = Value
        End Set
    End Property

    Public Property Frequency() As Int64
        Get
            Return _Frequency
        End Get
        Set(ByVal Value As Int64)
            _Frequency = Value
        End Set
    End Property

    Public Property Route() As String
        Get
            Return _Route
        End Get
        Set(ByVal Value As String)
            _Route = Value
        End Set
    End Property

    Public Property RouteDesc() As String
        Get
            Return _RouteDesc
        End Get
        Set(ByVal Value As String)
            _RouteDesc = Value
        End Set
    End Property

    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal Value As String)
            _Remarks = Value
        End Set
    End Property
    Public Property RemarkCode() As String
        Get
            Return _RemarkCode
        End Get
        Set(ByVal Value As String)
            _RemarkCode = Value
        End Set
    End Property

    Public Property Period() As Int32
        Get
            Return _Period
        End Get
        Set(ByVal Value As Int32)
            _Period = Value
        End Set
    End Property


    Public Property PeriodType() As String
        Get
            Return _PeriodType
        End Get
        Set(ByVal Value As String)
            _PeriodType = Value
        End Set
    End Property

    Public Property TotalQty() As Double
        Get
            Return _TotalQty
        End Get
        Set(ByVal Value As Double)
            _TotalQty = Value
        End Set
    End Property

    Public Property ItemSlno() As Int32
        Get
            Return _ItemSlno
        End Get
        Set(ByVal Value As Int32)
            _ItemSlno = Value
        End Set
    End Property

    Public Property Billed() As Boolean
        Get
            Return _Billed
        End Get
        Set(ByVal Value As Boolean)
            _Billed = Value
        End Set
    End Property

    Public Property Cancelled() As Boolean
        Get
            Return _Cancelled
        End Get
        Set(ByVal Value As Boolean)
            _Cancelled = Value
        End Set
    End Property

    Public Property Mrp() As Int32
        Get
            Return _Mrp
        End Get
        Set(ByVal Value As Int32)
            _Mrp = Value
        End Set
    End Property

    Public Property Removed() As Boolean
        Get
            Return _Removed
        End Get
        Set(ByVal Value As Boolean)
            _Removed = Value
        End Set
    End Property

    Public Property Edited() As Boolean
        Get
            Return _Edited
        End Get
        Set(ByVal Value As Boolean)
            _Edited = Value
        End Set
    End Property


    Public Property ExternalMedicineCode() As Int64
        Get
            Return _ExternalMedicineCode
        End Get
        Set(ByVal Value As Int64)
            _ExternalMedicineCode = Value
        End Set
    End Property

    Public Property Status() As Integer
        Get
            Return _Status
        End Get
        Set(ByVal Value As Integer)
            _Status = Value
        End Set
    End Property

    Public Property Catagory() As String
        Get
            Return _Catagory
        End Get
        Set(ByVal Value As String)
            _Catagory = Value
        End Set
    End Property
    Public Property OnceOnly() As String
        Get
            Return _OnceOnly
        End Get
        Set(ByVal value As String)
            _OnceOnly = value
        End Set
    End Property
    Public Property IsSchedGeneration() As String
        Get
            Return _IsSchedGeneration
        End Get
        Set(ByVal value As String)
            _IsSchedGeneration = value
        End Set
    End Property

    Public Property IsMedReqToPharmacy() As String
        Get
            Return _IsMedReqToPharmacy
        End Get
        Set(ByVal value As String)
            _IsMedReqToPharmacy = value
        End Set
    End Property
    Public Property PrescDate() As Date
        Get
            Return _PrescDate
        End Get
        Set(ByVal value As Date)
            _PrescDate = value
        End Set
    End Property

    'For Frequency Master
    Public Property FMCode() As String
        Get
            Return _FMCode
        End Get
        Set(ByVal Value As String)
            _FMCode = Value
        End Set
    End Property

    'For Scheduled Prescription
    Public Property ScheduleTime() As DateTime
        Get
            Return _ScheduleTime
        End Get
        Set(ByVal Value As DateTime)
            _ScheduleTime = Value
        End Set
    End Property

    'For back date entry
    Public Property MhCode() As String
        Get
            Return _MhCode
        End Get
        Set(ByVal value As String)
            _MhCode = value
        End Set
    End Property

    Public Property CVSlno() As String
        Get
            Return _CVSlno
        End Get
        Set(ByVal value As String)
            _CVSlno = value
        End Set
    End Property

    Public Property TRSlno() As String
        Get
            Return _TRSlno
        End Get
        Set(ByVal value As String)
            _TRSlno = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the live list, not a copy, so items added through the getter are seen by every
    ''' holder of this object.
    ''' </summary>
    Public Property lstFreqList() As List(Of Frequency)
        Get
            Return _lstFreqList
        End Get
        Set(ByVal Value As List(Of Frequency))
            ' Assigning Nothing here makes later reads of lstFreqList return Nothing, so callers
            ' that iterate it would then need a null check.
            _lstFreqList = Value
        End Set
    End Property

    Public Property VSCCatagory() As String
        Get
            Return _VSCCatagory
        End Get
        Set(ByVal Value As String)
            _VSCCatagory = Value
        End Set
    End Property

    Public Property Slno() As Int32
        Get
            Return _Slno
        End Get
        Set(ByVal Value As Int32)
            _Slno = Value
        End Set
    End Property
    Public Property DrgReqNo() As String
        Get
            Return _DrgReqNo
        End Get
        Set(ByVal Value As String)
            _DrgReqNo = Value
        End Set
    End Property
    Public Property MultiDosageQty() As Int32
        Get
            Return _MultiDosageQty
        End Get
        Set(ByVal Value As Int32)
            _MultiDosageQty = Value
        End Set
    End Property
    Public Property MultiDosageMark() As String
        Get
            Return _MultiDosageMark
        End Get
        Set(ByVal Value As String)
            _MultiDosageMark = Value
        End Set
    End Property

    Public Property MultiDosageFreq() As String
        Get
            Return _MultiDosageFreq
        End Get
        Set(ByVal Value As String)
            _MultiDosageFreq = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the live list like lstFreqList does, and assigning a new list through the setter
    ''' detaches earlier references from this object.
    ''' </summary>
    Public Property lstMultiDosage() As List(Of MultiDosage)
        Get
            Return _lstMultiDosage
        End Get
        Set(ByVal Value As List(Of MultiDosage))
            _lstMultiDosage = Value
        End Set
    End Property
    Public Property lstDischargeMultiDosage() As List(Of DischargePrescMultiDosage)
        Get
            Return _lstDischargeMultiDosage
        End Get
        Set(ByVal Value As List(Of DischargePrescMultiDosage))
            _lstDischargeMultiDosage = Value
        End Set
    End Property
    Public Property SavedAndEdited() As Boolean
        Get
            Return _SavedAndEdited
        End Get
        Set(ByVal Value As Boolean)
            _SavedAndEdited = Value
        End Set
    End Property
    Public Property OrderSlno() As Int32
        Get
            Return _OrderSlno
        End Get
        Set(ByVal Value As Int32)
            _OrderSlno = Value
        End Set
    End Property
    Public Property CategoryType() As String
        Get
            Return _CategoryType
        End Get
        Set(ByVal Value As String)
            _CategoryType = Value
        End Set
    End Property

    Public Property CntrlDrug() As String
        Get
            Return _CntrlDrug
        End Get
        Set(ByVal Value As String)
            _CntrlDrug = Value
        End Set
    End Property
    Public Property DirectEdit() As String
        Get
            Return _DirectEdit
        End Get
        Set(ByVal Value As String)
            _DirectEdit = Value
        End Set
    End Property


    Public Property SerialNo() As Int64
        Get
            Return _SerialNo
        End Get
        Set(ByVal value As Int64)
            _SerialNo = value
        End Set
    End Property
    Public Property PrescEndDate() As Date
        Get
            Return _PrescEndDate
        End Get
        Set(ByVal value As Date)
            _PrescEndDate = value
        End Set
    End Property

    Public Property RemoveRemarks() As String
        Get
            Return _RemoveRemarks
        End Get
        Set(ByVal Value As String)
            _RemoveRemarks = Value
        End Set
    End Property
    ''' <summary>
    ''' The lower-case name stays as declared, so binding or reflection by property name needs this
    ''' exact casing.
    ''' </summary>
    Public Property opnkey() As Int64
        Get
            Return _opnkey
        End Get
        Set(ByVal value As Int64)
            _opnkey = value
        End Set
    End Property
    Public Property ModuleFrom() As String
        Get
            Return _ModuleFrom
        End Get
        Set(ByVal Value As String)
            _ModuleFrom = Value
        End Set
    End Property

    Public Property ExtVendorRefNo() As String
        Get
            Return _ExtVendorRefNo
        End Get
        Set(ByVal Value As String)
            _ExtVendorRefNo = Value
        End Set
    End Property

    'For Category Administration
    Public Property AdmitDate() As DateTime
        Get
            Return _AdmitDate
        End Get
        Set(ByVal Value As DateTime)
            _AdmitDate = Value
        End Set
    End Property
    Public Property pdcSlno() As String
        Get
            Return _pdcSlno
        End Get
        Set(ByVal Value As String)
            _pdcSlno = Value
        End Set
    End Property
    ''' <summary>
    ''' Nothing here fills this from the parent prescription's Docode, so a caller must assign it on
    ''' each line.
    ''' </summary>
    Public Property Docode() As String
        Get
            Return _Docode
        End Get
        Set(ByVal Value As String)
            _Docode = Value
        End Set
    End Property
    Public Property Drugmarked() As String
        Get
            Return _Drugmarked
        End Get
        Set(ByVal Value As String)
            _Drugmarked = Value
        End Set
    End Property
    Public Property Drslno() As String
        Get
            Return _Drslno
        End Get
        Set(ByVal Value As String)
            _Drslno = Value
        End Set
    End Property
    Public Property ActMedRptReason() As String
        Get
            Return _ActMedRptReason
        End Get
        Set(ByVal Value As String)
            _ActMedRptReason = Value
        End Set
    End Property

    Public Property Scheme() As String
        Get
            Return _Scheme
        End Get
        Set(ByVal Value As String)
            _Scheme = Value
        End Set
    End Property
    Public Property PrescType() As String
        Get
            Return _PrescType
        End Get
        Set(ByVal Value As String)
            _PrescType = Value
        End Set
    End Property

    Public Property Hiedone() As String
        Get
            Return _Hiedone
        End Get
        Set(ByVal Value As String)
            _Hiedone = Value
        End Set
    End Property

    Public Property DiscontinueReason() As String
        Get
            Return _DiscontinueReason
        End Get
        Set(ByVal Value As String)
            _DiscontinueReason = Value
        End Set
    End Property

    Public Property BroughtDrug() As String
        Get
            Return _BroughtDrug
        End Get
        Set(ByVal Value As String)
            _BroughtDrug = Value
        End Set
    End Property

    Public Property VonSlno() As Int64
        Get
            Return _VonSlno
        End Get
        Set(ByVal Value As Int64)
            _VonSlno = Value
        End Set
    End Property
    ''' <summary>
    ''' Real Booleans like Billed: whether this medicine goes to the pharmacy as a request, and
    ''' whether a pharmacy request for it already exists.
    ''' </summary>
    Public Property RequestToPharmacy As Boolean
    Public Property IsPharMedExists As Boolean
End Class

''' <summary>
''' Does not inherit DTO, unlike the other classes here. Its text fields start as "" and FMNTime as
''' Date.MinValue, and all are set independently with no checks.
''' </summary>
Public Class IPFreqDetl
    Private _FMCode As String = ""
    Private _FMNTime As DateTime
    Private _FMCDesc As String = ""
    Private _ITCode As String = ""
    ''' <summary>
    ''' Shares its name with FMCode on IPPrescMedDto, but nothing in either class ties the two
    ''' values together.
    ''' </summary>
    Public Property FMCode() As String
        Get
            Return _FMCode
        End Get
        Set(ByVal Value As String)
            _FMCode = Value
        End Set
    End Property

    Public Property FMNTime() As DateTime
        Get
            Return _FMNTime
        End Get
        Set(ByVal Value As DateTime)
            _FMNTime = Value
        End Set
    End Property
    Public Property FMCDesc() As String
        Get
            Return _FMCDesc
        End Get
        Set(ByVal Value As String)
            _FMCDesc = Value
        End Set
    End Property
    Public Property ITCode() As String
        Get
            Return _ITCode
        End Get
        Set(ByVal Value As String)
            _ITCode = Value
        End Set
    End Property
End Class
