''' <summary>
''' Carries one record's values as a plain property bag. Each property reads and writes its own
''' private field with no checks, conversion or side effects, so whatever a caller assigns comes
''' back unchanged. No field has an initialiser. Until they are set, the String members are Nothing,
''' the two Integer members are 0 and the four Date members are Date.MinValue (1 January 0001).
''' Unlike PrescriptionDto, ProcedureMarkingDto and ProcedureRequestDto, this class does not inherit
''' DTO.
''' </summary>
Public Class MicroBiologyDTO

#Region " Field Declaration "

    ''' <summary>
    ''' Integer fields start at 0, so a stored 0 cannot be told apart from a value that was never
    ''' assigned; code that needs that difference has to track it outside this class.
    ''' </summary>
    Private _PMNCode As Integer
    Private _SpecimenNo As Integer
    Private _Remarks As String
    Private _Docode As String
    Private _IpNo As String
    Private _OPIP As String
    ''' <summary>
    ''' These Date fields are value types, so an unset one reads back as Date.MinValue rather than
    ''' Nothing; code that saves them should test for that value before treating it as a real date.
    ''' </summary>
    Private _EditDate As Date
    Private _Reqdate As Date
    Private _VisitDate As Date
    Private _EntryDate As Date
    ''' <summary>
    ''' The String fields have no initialiser, so an unset one is Nothing, not "";
    ''' String.IsNullOrEmpty treats both the same.
    ''' </summary>
    Private _ReqType As String
    Private _ClinicalNotes As String
    Private _AntiBioticUsed As String
    Private _PageMode As String
    Private _PatientNo As String
    Private _pdcode As String
    Private _PRSLno As String
    Private _VscSlno As String
#End Region

#Region "Property"

    Public Property PMNCode() As Integer
        Get
            Return _PMNCode
        End Get
        Set(ByVal value As Integer)
            _PMNCode = value
        End Set
    End Property

    Public Property SpecimenNo() As Integer
        Get
            Return _SpecimenNo
        End Get
        Set(ByVal value As Integer)
            _SpecimenNo = value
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

    Public Property IpNo() As String
        Get
            Return _IpNo
        End Get
        Set(ByVal value As String)
            _IpNo = value
        End Set
    End Property

    Public Property OPIP() As String
        Get
            Return _OPIP
        End Get
        Set(ByVal value As String)
            _OPIP = value
        End Set
    End Property

    ''' <summary>
    ''' No setter compares one date with another, so EditDate, Reqdate, VisitDate and EntryDate can
    ''' hold any order; for example, an EntryDate earlier than Reqdate is stored as given.
    ''' </summary>
    Public Property EditDate() As Date
        Get
            Return _EditDate
        End Get
        Set(ByVal value As Date)
            _EditDate = value
        End Set
    End Property

    Public Property Reqdate() As Date
        Get
            Return _Reqdate
        End Get
        Set(ByVal value As Date)
            _Reqdate = value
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

    Public Property EntryDate() As Date
        Get
            Return _EntryDate
        End Get
        Set(ByVal value As Date)
            _EntryDate = value
        End Set
    End Property

    Public Property ReqType() As String
        Get
            Return _ReqType
        End Get
        Set(ByVal value As String)
            _ReqType = value
        End Set
    End Property


    Public Property ClinicalNotes() As String
        Get
            Return _ClinicalNotes
        End Get
        Set(ByVal value As String)
            _ClinicalNotes = value
        End Set
    End Property


    Public Property AntiBioticUsed() As String
        Get
            Return _AntiBioticUsed
        End Get
        Set(ByVal value As String)
            _AntiBioticUsed = value
        End Set
    End Property
    Public Property PageMode() As String
        Get
            Return _PageMode
        End Get
        Set(ByVal value As String)
            _PageMode = value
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
    ''' <summary>
    ''' VB names are case-insensitive, so a second member spelled PdCode in this class would clash
    ''' with pdcode.
    ''' </summary>
    Public Property pdcode() As String
        Get
            Return _pdcode
        End Get
        Set(ByVal value As String)
            _pdcode = value
        End Set
    End Property
    Public Property PRSLno() As String
        Get
            Return _PRSLno
        End Get
        Set(ByVal value As String)
            _PRSLno = value
        End Set
    End Property
    Public Property VscSlno() As String
        Get
            Return _VscSlno
        End Get
        Set(ByVal value As String)
            _VscSlno = value
        End Set
    End Property

#End Region

End Class
