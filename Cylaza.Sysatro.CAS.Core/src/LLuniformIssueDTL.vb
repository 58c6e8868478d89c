''' <summary>
''' Holds one issued uniform row, as collected in LLuniformIssue.UnfrmISSUElist, and each property
''' simply stores and returns a private field. SerialNo, ReferenceNo and IssuedQty are Doubles that
''' read 0 until set. UserCode, DepartmentCode, EmployeeCode and ItemCode are Strings that read
''' Nothing until set. The row carries its own ReferenceNo and SerialNo rather than a reference to a
''' header object. Grouping rows into one document therefore depends on whoever builds the list
''' filling those values consistently.
''' </summary>
Public NotInheritable Class LLuniformIssueDTL

    Public Property SerialNo() As Double
        Get
            Return _SerialNo
        End Get
        Set(ByVal value As Double)
            _SerialNo = value
        End Set
    End Property
    Private _SerialNo As Double

    Public Property ReferenceNo() As Double
        Get
            Return _ReferenceNo
        End Get
        Set(ByVal value As Double)
            _ReferenceNo = value
        End Set
    End Property
    Private _ReferenceNo As Double

    Public Property UserCode() As String
        Get
            Return _UserCode
        End Get
        Set(ByVal value As String)
            _UserCode = value
        End Set
    End Property
    Private _UserCode As String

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

    Public Property IssuedQty() As Double
        Get
            Return _IssuedQty
        End Get
        Set(ByVal value As Double)
            _IssuedQty = value
        End Set
    End Property
    Private _IssuedQty As Double

End Class
