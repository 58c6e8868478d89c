''' <summary>
''' Holds the header of a tailor request, with its detail rows in ItemList as
''' LLdressMakingTailorRequestDtoDTL objects. Every property is a plain getter and setter over a
''' private field, and nothing is validated or computed. SerialNo and ReferenceNo start at 0,
''' ReferenceDate and EntryDate start at DateTime.MinValue, and User, Tailor, Remarks and MhCode
''' start as Nothing. ItemList is Nothing until a list is assigned, so adding rows through the
''' getter before then raises a NullReferenceException. After that, the getter returns the stored
''' list itself. Header and rows each carry their own SerialNo, Tailor and MhCode, and nothing here
''' keeps those matching.
''' </summary>
Public NotInheritable Class LLdressMakingTailorRequestDtoHDR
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

    Public Property ReferenceDate() As DateTime
        Get
            Return _ReferenceDate
        End Get
        Set(ByVal value As DateTime)
            _ReferenceDate = value
        End Set
    End Property
    Private _ReferenceDate As DateTime

    Public Property EntryDate() As DateTime
        Get
            Return _EntryDate
        End Get
        Set(ByVal value As DateTime)
            _EntryDate = value
        End Set
    End Property
    Private _EntryDate As DateTime

    Public Property User() As String
        Get
            Return _User
        End Get
        Set(ByVal value As String)
            _User = value
        End Set
    End Property
    Private _User As String

    Public Property Tailor() As String
        Get
            Return _Tailor
        End Get
        Set(ByVal value As String)
            _Tailor = value
        End Set
    End Property
    Private _Tailor As String

    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property
    Private _Remarks As String

    Public Property ItemList() As List(Of LLdressMakingTailorRequestDtoDTL)
        Get
            Return _ItemList
        End Get
        Set(ByVal value As List(Of LLdressMakingTailorRequestDtoDTL))
            _ItemList = value
        End Set
    End Property
    Private _ItemList As List(Of LLdressMakingTailorRequestDtoDTL)

    Public Property MhCode() As String
        Get
            Return _MhCode
        End Get
        Set(ByVal value As String)
            _MhCode = value
        End Set
    End Property
    Private _MhCode As String
End Class
