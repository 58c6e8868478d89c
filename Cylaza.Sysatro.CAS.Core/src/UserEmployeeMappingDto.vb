''' <summary>
''' Pairs an employee code with a module name and a DefaultTemp flag through three plain get/set
''' properties with no checks. A new object has both strings Nothing and DefaultTemp False until
''' assigned.
''' </summary>
Public NotInheritable Class UserEmployeeMappingDto
    Inherits DTO
    Private _EmployeeCode As String
    Private _ModuleName As String
    Private _DefaultTemp As Boolean

    Public Property EmployeeCode() As String
        Get
            Return _EmployeeCode
        End Get
        Set(ByVal value As String)
            _EmployeeCode = value
        End Set
    End Property

    Public Property ModuleName() As String
        Get
            Return _ModuleName
        End Get
        Set(ByVal value As String)
            _ModuleName = value
        End Set
    End Property
    Public Property DefaultTemp() As Boolean
        Get
            Return _DefaultTemp
        End Get
        Set(ByVal value As Boolean)
            _DefaultTemp = value
        End Set
    End Property


End Class
