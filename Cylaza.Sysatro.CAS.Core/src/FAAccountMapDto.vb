''' <summary>
''' Holds one account-mapping record as eleven string properties, each a plain get/set over its own
''' private field with no validation, conversion or change notification. Nothing is initialized and
''' there is no constructor, so every property reads Nothing until assigned, and callers must check
''' for Nothing before calling string methods on any value. Unlike most neighbouring classes here it
''' neither derives from DTO nor is NotInheritable, so it can be subclassed.
''' </summary>
Public Class FAAccountMapDto
#Region "Fields"
    ''' <summary>
    ''' Only the matching property touches each backing field, so a value read back is exactly the
    ''' last one assigned, including Nothing.
    ''' </summary>
    Private _MainCode As String
    Private _SubCode As String
    Private _HospitalCode As String
    ''' <summary>
    ''' The four numbered account codes are independent slots. Nothing ties them together or
    ''' requires them to be filled in order, so AccountCode3 may hold a value while AccountCode1 is
    ''' still Nothing.
    ''' </summary>
    Private _AccountCode1 As String
    Private _AccountCode2 As String
    Private _AccountCode3 As String
    Private _AccountCode4 As String
    Private _AccountName As String
    Private _status As String
    Private _oucode As String
    Private _mocode As String

#End Region

    Public Property MainCode() As String
        Get
            Return _MainCode
        End Get
        Set(ByVal Value As String)
            _MainCode = Value
        End Set
    End Property
    Public Property SubCode() As String
        Get
            Return _SubCode
        End Get
        Set(ByVal Value As String)
            _SubCode = Value
        End Set
    End Property
    Public Property HospitalCode() As String
        Get
            Return _HospitalCode
        End Get
        Set(ByVal Value As String)
            _HospitalCode = Value
        End Set
    End Property

    Public Property AccountCode1() As String
        Get
            Return _AccountCode1
        End Get
        Set(ByVal Value As String)
            _AccountCode1 = Value
        End Set
    End Property
    Public Property AccountCode2() As String
        Get
            Return _AccountCode2
        End Get
        Set(ByVal Value As String)
            _AccountCode2 = Value
        End Set
    End Property
    Public Property AccountCode3() As String
        Get
            Return _AccountCode3
        End Get
        Set(ByVal Value As String)
            _AccountCode3 = Value
        End Set
    End Property
    Public Property AccountCode4() As String
        Get
            Return _AccountCode4
        End Get
        Set(ByVal Value As String)
            _AccountCode4 = Value
        End Set
    End Property
    Public Property AccountName() As String
        Get
            Return _AccountName
        End Get
        Set(ByVal Value As String)
            _AccountName = Value
        End Set
    End Property
    ''' <summary>
    ''' Lower-case names such as status, oucode and mocode are used as they stand. Visual Basic
    ''' identifiers ignore case, so adding a property named Status or OuCode would clash with these
    ''' rather than create a new member.
    ''' </summary>
    Public Property status() As String
        Get
            Return _status
        End Get
        Set(ByVal Value As String)
            _status = Value
        End Set
    End Property
    Public Property oucode() As String
        Get
            Return _oucode
        End Get
        Set(ByVal Value As String)
            _oucode = Value
        End Set
    End Property

    Public Property mocode() As String
        Get
            Return _mocode
        End Get
        Set(ByVal Value As String)
            _mocode = Value
        End Set
    End Property


End Class
