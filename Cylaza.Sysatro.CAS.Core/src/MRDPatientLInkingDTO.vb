''' <summary>
''' Carries six read-write values on top of the DTO base type: three strings, two Dates and one
''' Boolean. Each property only stores and returns its field.
''' </summary>
Public Class MRDPatientLInkingDTO
    Inherits DTO

    ''' <summary>
    ''' The string fields have no initializer, so RelativePatNo, Relation and DataFrom read as
    ''' Nothing on a new instance, and both Date fields read as DateTime.MinValue.
    ''' </summary>
    Private _RelativePatNo As String
    Private _Relation As String
    Private _EditDate As Date
    Private _DataFrom As String
    Private _EntryDate As Date
    ''' <summary>
    ''' This field is explicitly set to False, which matches the Boolean default. It is a plain
    ''' flag, and setting it changes no other field of this object.
    ''' </summary>
    Private _IsRemoved As Boolean = False

    Public Property RelativePatNo() As String
        Get
            Return _RelativePatNo
        End Get
        Set(ByVal value As String)
            _RelativePatNo = value
        End Set
    End Property
    Public Property Relation() As String
        Get
            Return _Relation
        End Get
        Set(ByVal value As String)
            _Relation = value
        End Set
    End Property
    Public Property EditDate() As Date
        Get
            Return _EditDate
        End Get
        Set(ByVal value As Date)
            _EditDate = value
        End Set
    End Property
    Public Property DataFrom() As String
        Get
            Return _DataFrom
        End Get
        Set(ByVal value As String)
            _DataFrom = value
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
    Public Property IsRemoved() As Boolean
        Get
            Return _IsRemoved
        End Get
        Set(ByVal value As Boolean)
            _IsRemoved = value
        End Set
    End Property
    
End Class
