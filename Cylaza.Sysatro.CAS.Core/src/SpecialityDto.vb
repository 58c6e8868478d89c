''' <summary>
''' Holds one record: a code, a name, a short name, a 64-bit user code, an edit date and an active
''' flag. Unlike most other classes here, it does not derive from DTO and gives no initializers. Its
''' strings start as Nothing, SpUserCode at 0, EditDate at Date.MinValue and Active at False. A new
''' instance therefore reads as inactive until a caller sets it.
''' </summary>
Public Class SpecialityDto
    Private _SpCode As String
    Public Property SpCode() As String
        Get
            Return _SpCode
        End Get
        Set(ByVal value As String)
            _SpCode = value
        End Set
    End Property

    Private _SpName As String
    Public Property SpName() As String
        Get
            Return _SpName
        End Get
        Set(ByVal value As String)
            _SpName = value
        End Set
    End Property

    Private _SpShortName As String
    Public Property SpShortName() As String
        Get
            Return _SpShortName
        End Get
        Set(ByVal value As String)
            _SpShortName = value
        End Set
    End Property

    Private _SpUserCode As Int64
    Public Property SpUserCode() As Int64
        Get
            Return _SpUserCode
        End Get
        Set(ByVal value As Int64)
            _SpUserCode = value
        End Set
    End Property

    Private _EditDate As Date
    Public Property EditDate() As Date
        Get
            Return _EditDate
        End Get
        Set(ByVal value As Date)
            _EditDate = value
        End Set
    End Property

    Private _Active As Boolean
    Public Property Active() As Boolean
        Get
            Return _Active
        End Get
        Set(ByVal value As Boolean)
            _Active = value
        End Set
    End Property
End Class
