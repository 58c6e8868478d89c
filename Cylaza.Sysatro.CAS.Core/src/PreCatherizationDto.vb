''' <summary>
''' Carries one record keyed by patient and IP numbers, with doctor, weight, height, remark, verify
''' and date values, inheriting from DTO and sealed with NotInheritable. Each property just stores
''' and returns its private field, with no checks.
''' </summary>
Public NotInheritable Class PreCatherizationDto
    Inherits DTO
    ''' <summary>
    ''' No field has an initializer. Strings read Nothing, the two dates read Date.MinValue, and
    ''' PN_Verify reads the null character until set.
    ''' </summary>
    Private _PatientNo As String
    Private _IpNo As String
    Private _DoCode As String


    ''' <summary>
    ''' Weight and height are strings, so any calculation with them needs parsing first. The caller
    ''' has to handle empty or non-numeric text.
    ''' </summary>
    Private _PWeight As String
    Private _PHeight As String

    Private _NpoRemark As String
    Private _PC_SLNO As String
    Private _PD_Code As String
    ''' <summary>
    ''' A single Char, so only one character can be stored. Its unset value, ChrW(0), differs from
    ''' Nothing and from any letter a caller might test for.
    ''' </summary>
    Private _PN_Verify As Char
    ''' <summary>
    ''' Holds its values as one string, and nothing in this class splits or parses it.
    ''' </summary>
    Private _Pdn_values As String

    Private _Pin_Slno As String
    ''' <summary>
    ''' These are two separate dates. Nothing keeps pideditdate at or after piddate, and nothing
    ''' sets either date automatically.
    ''' </summary>
    Private _piddate As Date
    Private _pideditdate As Date


    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal value As String)
            _PatientNo = value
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

    Public Property DoCode() As String
        Get
            Return _DoCode
        End Get
        Set(ByVal value As String)
            _DoCode = value
        End Set
    End Property

    Public Property PWeight() As String
        Get
            Return _PWeight
        End Get
        Set(ByVal value As String)
            _PWeight = value
        End Set
    End Property

    Public Property PHeight() As String
        Get
            Return _PHeight
        End Get
        Set(ByVal value As String)
            _PHeight = value
        End Set
    End Property

    Public Property NpoRemark() As String
        Get
            Return _NpoRemark
        End Get
        Set(ByVal value As String)
            _NpoRemark = value
        End Set
    End Property

    Public Property PC_SLNO() As String
        Get
            Return _PC_SLNO
        End Get
        Set(ByVal value As String)
            _PC_SLNO = value
        End Set
    End Property

    Public Property PD_Code() As String
        Get
            Return _PD_Code
        End Get
        Set(ByVal value As String)
            _PD_Code = value
        End Set
    End Property

    Public Property PN_Verify() As Char
        Get
            Return _PN_Verify
        End Get
        Set(ByVal value As Char)
            _PN_Verify = value
        End Set
    End Property

    Public Property Pdn_values() As String
        Get
            Return _Pdn_values
        End Get
        Set(ByVal value As String)
            _Pdn_values = value
        End Set
    End Property


    Public Property Pin_Slno() As String
        Get
            Return _Pin_Slno
        End Get
        Set(ByVal value As String)
            _Pin_Slno = value
        End Set
    End Property


    Public Property piddate() As Date
        Get
            Return _piddate
        End Get
        Set(ByVal value As Date)
            _piddate = value
        End Set
    End Property


    Public Property pideditdate() As Date
        Get
            Return _pideditdate
        End Get
        Set(ByVal value As Date)
            _pideditdate = value
        End Set
    End Property


End Class
