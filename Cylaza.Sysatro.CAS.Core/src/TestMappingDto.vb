''' <summary>
''' Plain data holder with twelve read-write properties, each a direct pass-through to a private
''' backing field with no validation or side effects. Unlike TempRegistrationDto it does not inherit
''' DTO, and none of its String fields have an initializer, so each reads Nothing until assigned.
''' </summary>
Public Class TestMappingDto
    ''' <summary>
    ''' Because these strings start as Nothing, calling a method such as Trim on an unassigned one
    ''' throws NullReferenceException.
    ''' </summary>
    Private _EqTypeCode As String
    Public Property EqTypeCode As String
        Get
            Return _EqTypeCode
        End Get
        Set(ByVal value As String)
            _EqTypeCode = value
        End Set
    End Property

    Private _PgCode As String
    Public Property PgCode As String
        Get
            Return _PgCode
        End Get
        Set(ByVal value As String)
            _PgCode = value
        End Set
    End Property


    Private _EqCode As String
    Public Property EqCode As String
        Get
            Return _EqCode
        End Get
        Set(ByVal value As String)
            _EqCode = value
        End Set
    End Property
    Private _PdCode As String
    Public Property PdCode As String
        Get
            Return _PdCode
        End Get
        Set(ByVal value As String)
            _PdCode = value
        End Set
    End Property

    Private _EpcPdCode As String
    Public Property EpcPdCode As String
        Get
            Return _EpcPdCode
        End Get
        Set(ByVal value As String)
            _EpcPdCode = value
        End Set
    End Property

    Private _EpcSmCode As String
    Public Property EpcSmCode As String
        Get
            Return _EpcSmCode
        End Get
        Set(ByVal value As String)
            _EpcSmCode = value
        End Set
    End Property


    ''' <summary>
    ''' EpcSend and ProcMarked are Strings, not Booleans, so any text, or Nothing, is stored as
    ''' given.
    ''' </summary>
    Private _EpcSend As String
    Public Property EpcSend As String
        Get
            Return _EpcSend
        End Get
        Set(ByVal value As String)
            _EpcSend = value
        End Set
    End Property


    ''' <summary>
    ''' EntDate and EditDate read Date.MinValue until set; neither is filled automatically, and an
    ''' EditDate earlier than EntDate is accepted.
    ''' </summary>
    Private _EntDate As Date
    Public Property EntDate As Date
        Get
            Return _EntDate
        End Get
        Set(ByVal value As Date)
            _EntDate = value
        End Set
    End Property

    Private _EditDate As Date
    Public Property EditDate As Date
        Get
            Return _EditDate
        End Get
        Set(ByVal value As Date)
            _EditDate = value
        End Set
    End Property

    Private _UsCode As String
    Public Property UsCode As String
        Get
            Return _UsCode
        End Get
        Set(ByVal value As String)
            _UsCode = value
        End Set
    End Property

    Private _ProcMarked As String
    Public Property ProcMarked As String
        Get
            Return _ProcMarked
        End Get
        Set(ByVal value As String)
            _ProcMarked = value
        End Set
    End Property

    ''' <summary>
    ''' The formula is stored only as text; nothing in this class parses or evaluates it.
    ''' </summary>
    Private _EpcFormula As String
    Public Property EpcFormula As String
        Get
            Return _EpcFormula
        End Get
        Set(ByVal value As String)
            _EpcFormula = value
        End Set
    End Property
End Class
