''' <summary>
''' Carries one result for a sample and test, together with the equipment ID, the port and the bill
''' and serial identifiers. Every property wraps its private field with no checks, so any
''' combination of values can be stored. The class is sealed and, unlike several sibling types, does
''' not inherit from DTO.
''' </summary>
Public NotInheritable Class LabResultUpdation
    Private _EquipmentID As String
    Public Property EquipmentID() As String
        Get
            Return _EquipmentID
        End Get
        Set(ByVal value As String)
            _EquipmentID = value
        End Set
    End Property

    Private _PortNo As String
    Public Property PortNo() As String
        Get
            Return _PortNo
        End Get
        Set(ByVal value As String)
            _PortNo = value
        End Set
    End Property

    Private _SampleNo As String
    Public Property SampleNo() As String
        Get
            Return _SampleNo
        End Get
        Set(ByVal value As String)
            _SampleNo = value
        End Set
    End Property

    Private _SubTestCode As String
    Public Property SubTestCode() As String
        Get
            Return _SubTestCode
        End Get
        Set(ByVal value As String)
            _SubTestCode = value
        End Set
    End Property

    ''' <summary>
    ''' CharacterResult and NumericResult are independent: nothing here derives one from the other
    ''' or requires that only one be set.
    ''' </summary>
    Private _CharacterResult As String
    Public Property CharacterResult() As String
        Get
            Return _CharacterResult
        End Get
        Set(ByVal value As String)
            _CharacterResult = value
        End Set
    End Property

    ''' <summary>
    ''' NumericResult is a value type that defaults to 0, so an instance whose numeric result was
    ''' never set cannot be told apart from one holding a real zero; callers needing that
    ''' distinction must rely on other fields.
    ''' </summary>
    Private _NumericResult As Double
    Public Property NumericResult() As Double
        Get
            Return _NumericResult
        End Get
        Set(ByVal value As Double)
            _NumericResult = value
        End Set
    End Property

    Private _SerialNo As String
    Public Property SerialNo() As String
        Get
            Return _SerialNo
        End Get
        Set(ByVal value As String)
            _SerialNo = value
        End Set
    End Property

    Private _BillNo As String
    Public Property BillNo() As String
        Get
            Return _BillNo
        End Get
        Set(ByVal value As String)
            _BillNo = value
        End Set
    End Property

    Private _MainTestCode As String
    Public Property MainTestCode() As String
        Get
            Return _MainTestCode
        End Get
        Set(ByVal value As String)
            _MainTestCode = value
        End Set
    End Property
End Class
