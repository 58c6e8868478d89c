''' <summary>
''' Holds outpatient settings as separate read/write properties: file paths for patient images and
''' insurance cards, registration type, prefix and start characters, patient type code, appointment
''' method, a Long visit grace value and a working date. No field has an initializer and no setter
''' checks or converts its input. A fresh instance therefore returns Nothing for every string, 0 for
''' OPVisitGrace and Date.MinValue for OPWorkingDate until a caller assigns them. Unlike most
''' classes here it does not inherit DTO.
''' </summary>
Public Class OPParameterDto

    ''' <summary>
    ''' The string backing fields start as Nothing, not "". Concatenation with &amp; treats Nothing
    ''' as empty, but calling a member such as Length on an unset value throws
    ''' NullReferenceException.
    ''' </summary>
    Private _OPPatientImagePath As String
    Public Property OPPatientImagePath() As String
        Get
            Return _OPPatientImagePath
        End Get

        Set(ByVal value As String)
            _OPPatientImagePath = value
        End Set
    End Property
    Private _OPNewRegType As String
    Public Property OPNewRegType() As String
        Get
            Return _OPNewRegType
        End Get

        Set(ByVal value As String)
            _OPNewRegType = value
        End Set
    End Property

    Private _OPAddPrefixChar As String
    Public Property OPAddPrefixChar() As String
        Get
            Return _OPAddPrefixChar
        End Get

        Set(ByVal value As String)
            _OPAddPrefixChar = value
        End Set
    End Property

    Private _OPFirstPrefixChar As String
    Public Property OPFirstPrefixChar() As String
        Get
            Return _OPFirstPrefixChar
        End Get

        Set(ByVal value As String)
            _OPFirstPrefixChar = value
        End Set
    End Property
    Private _OPPatientStartChar As String
    Public Property OPPatientStartChar() As String
        Get
            Return _OPPatientStartChar
        End Get

        Set(ByVal value As String)
            _OPPatientStartChar = value
        End Set
    End Property
    Private _OPInsuranceCardPath As String
    Public Property OPInsuranceCardPath() As String
        Get
            Return _OPInsuranceCardPath
        End Get

        Set(ByVal value As String)
            _OPInsuranceCardPath = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as a Long with no range check, so zero or negative values pass through unchanged; no
    ''' unit is fixed by this class.
    ''' </summary>
    Private _OPVisitGrace As Long
    Public Property OPVisitGrace() As Long
        Get
            Return _OPVisitGrace
        End Get

        Set(ByVal value As Long)
            _OPVisitGrace = value
        End Set
    End Property
    Private _OPPatientTypeCode As String
    Public Property OPPatientTypeCode() As String
        Get
            Return _OPPatientTypeCode
        End Get

        Set(ByVal value As String)
            _OPPatientTypeCode = value
        End Set
    End Property
    Private _OPAppointmentMethod As String
    Public Property OPAppointmentMethod() As String
        Get
            Return _OPAppointmentMethod
        End Get

        Set(ByVal value As String)
            _OPAppointmentMethod = value
        End Set
    End Property

    ''' <summary>
    ''' Date is a value type, so an unassigned working date reads as Date.MinValue rather than
    ''' Nothing; comparing against Date.MinValue tells whether it was ever set.
    ''' </summary>
    Private _OPWorkingDate As Date
    Public Property OPWorkingDate() As Date
        Get
            Return _OPWorkingDate
        End Get

        Set(value As Date)
            _OPWorkingDate = value
        End Set
    End Property
End Class
