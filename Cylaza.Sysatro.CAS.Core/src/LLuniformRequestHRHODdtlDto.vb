''' <summary>
''' Holds one line of a uniform request, kept in LLuniformRequestHRHODhdrDto.UnfrmRqstList, and
''' every property is a plain getter and setter over a private field. SerialNoFRMhdr and
''' ListOrderSerial are Doubles starting at 0. Nothing ties SerialNoFRMhdr to the header's SerialNo,
''' so it holds whatever value is set. DepartmentCode, EmployeeCode and ItemCode start as Nothing,
''' Qty starts at 0, and the EditMode and RemoveMode Booleans start as False. This class never reads
''' those two flags, and nothing stops both from being True at once.
''' </summary>
Public NotInheritable Class LLuniformRequestHRHODdtlDto

    Public Property SerialNoFRMhdr() As Double
        Get
            Return _SerialNoFRMhdr
        End Get
        Set(ByVal value As Double)
            _SerialNoFRMhdr = value
        End Set
    End Property
    Private _SerialNoFRMhdr As Double

    Public Property ListOrderSerial() As Double
        Get
            Return _ListOrderSerial
        End Get
        Set(ByVal value As Double)
            _ListOrderSerial = value
        End Set
    End Property
    Private _ListOrderSerial As Double


    Public Property DepartmentCode() As String
        Get
            Return _DepartmentCode
        End Get
        Set(ByVal value As String)
            _DepartmentCode = value
        End Set
    End Property
    Private _DepartmentCode As String

    Public Property EmployeeCode() As String
        Get
            Return _EmployeeCode
        End Get
        Set(ByVal value As String)
            _EmployeeCode = value
        End Set
    End Property
    Private _EmployeeCode As String


    Public Property ItemCode() As String
        Get
            Return _ItemCode
        End Get
        Set(ByVal value As String)
            _ItemCode = value
        End Set
    End Property
    Private _ItemCode As String


    Public Property Qty() As Double
        Get
            Return _Qty
        End Get
        Set(ByVal value As Double)
            _Qty = value
        End Set
    End Property
    Private _Qty As Double

    Public Property EditMode() As Boolean
        Get
            Return _EditMode
        End Get
        Set(ByVal value As Boolean)
            _EditMode = value
        End Set
    End Property
    Private _EditMode As Boolean

    Public Property RemoveMode() As Boolean
        Get
            Return _RemoveMode
        End Get
        Set(ByVal value As Boolean)
            _RemoveMode = value
        End Set
    End Property
    Private _RemoveMode As Boolean

End Class
