' Describes one prescription: visit, patient and doctor identifiers, visit and entry dates,
' pharmacy routing values, a medication history text and a list of PrescMedDto lines, plus a
' PrescriptionModes value for how it was issued. Every member is a plain read/write property with
' no validation. PrescriptionMode, ByReference, ReqApproval and ApprDocode are stored
' independently, so callers must keep them consistent themselves.
Imports System
Imports System.Collections.Generic


''' <summary>
''' NotInheritable, so no subclass can extend a prescription; the class still inherits whatever
''' members DTO declares.
''' </summary>
Public NotInheritable Class PrescriptionDto
    Inherits DTO

#Region "Field Declaration"
    Private _VisitNo As String
    Private _VisitDate As Date
    Private _PatientNo As String
    Private _Docode As String
    Private _EntDate As Date
    Private _PharmacyCode As String
    Private _RequestToPharmacy As Boolean
    Private _RequestPriority As String
    Private _MedicationHistory As String
    ''' <summary>
    ''' _MedicineList has no initialiser, so MedicineList is Nothing until a caller assigns a list;
    ''' looping over it or adding to it before then throws NullReferenceException.
    ''' </summary>
    Private _MedicineList As List(Of PrescMedDto)
    ''' <summary>
    ''' An unset mode reads back as Direct, because Direct is the enum's zero value.
    ''' </summary>
    Private _PrescriptionMode As PrescriptionModes
    Private _ByReference As Boolean
    Private _ReqApproval As Boolean
    Private _ApprDocode As String
    ''' <summary>
    ''' _PrescDraft starts as "", so PrescDraft reads back as Nothing only if a caller assigns
    ''' Nothing.
    ''' </summary>
    Private _PrescDraft As String = ""


#End Region

#Region "Property Returns and Sets"
    Public Property VisitNo() As String
        Get
            Return _VisitNo
        End Get
        Set(ByVal value As String)
            _VisitNo = value
        End Set
    End Property

    Public Property VisitDate() As Date
        Get
            Return _VisitDate
        End Get
        Set(ByVal value As Date)
            _VisitDate = value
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

    Public Property Docode() As String
        Get
            Return _Docode
        End Get
        Set(ByVal value As String)
            _Docode = value
        End Set
    End Property

    Public Property EntDate() As Date
        Get
            Return _EntDate
        End Get
        Set(ByVal value As Date)
            _EntDate = value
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

    Public Property RequestToPharmacy() As Boolean
        Get
            Return _RequestToPharmacy
        End Get
        Set(ByVal value As Boolean)
            _RequestToPharmacy = value
        End Set
    End Property

    Public Property RequestPriority() As String
        Get
            Return _RequestPriority
        End Get
        Set(ByVal value As String)
            _RequestPriority = value
        End Set
    End Property

    Public Property MedicationHistory() As String
        Get
            Return _MedicationHistory
        End Get
        Set(ByVal value As String)
            _MedicationHistory = value
        End Set
    End Property

    Public Property MedicineList() As List(Of PrescMedDto)
        Get
            Return _MedicineList
        End Get
        Set(ByVal value As List(Of PrescMedDto))
            _MedicineList = value
        End Set
    End Property

    ''' <summary>
    ''' The members have fixed values 0 to 3, so they map to stored integers. An Integer outside
    ''' that range can still be cast to this type: CType(7, PrescriptionModes) gives a value that
    ''' matches none of the four names.
    ''' </summary>
    Public Enum PrescriptionModes

        ''' <summary>
        ''' 0
        ''' </summary>
        Direct = 0

        ''' <summary>
        ''' 1
        ''' </summary>
        ByRefDoctorNeedsApproval = 1

        ''' <summary>
        ''' 2
        ''' </summary>
        ByRefDoctorWithoutApproval = 2

        ''' <summary>
        ''' 3
        ''' </summary>
        ByApprovedDoctor = 3


    End Enum


    Public Property PrescriptionMode() As PrescriptionModes
        Get
            Return _PrescriptionMode
        End Get
        Set(ByVal value As PrescriptionModes)
            _PrescriptionMode = value
        End Set
    End Property




    ''' <summary>
    ''' Stored apart from PrescriptionMode: ByReference = True with PrescriptionMode still Direct is
    ''' kept exactly as set.
    ''' </summary>
    Public Property ByReference() As Boolean
        Get
            Return _ByReference
        End Get
        Set(ByVal value As Boolean)
            _ByReference = value
        End Set
    End Property

    ''' <summary>
    ''' ReqApproval and ApprDocode are not checked against each other, so ReqApproval can be True
    ''' while ApprDocode is still Nothing.
    ''' </summary>
    Public Property ReqApproval() As Boolean
        Get
            Return _ReqApproval
        End Get
        Set(ByVal value As Boolean)
            _ReqApproval = value
        End Set
    End Property

    Public Property ApprDocode() As String
        Get
            Return _ApprDocode
        End Get
        Set(ByVal value As String)
            _ApprDocode = value
        End Set
    End Property

    Public Property PrescDraft() As String
        Get
            Return _PrescDraft
        End Get
        Set(ByVal value As String)
            _PrescDraft = value
        End Set
    End Property


#End Region

End Class
