''' <summary>
''' Carries the header of a uniform collection/washing entry, with its rows in ItemList as a List(Of
''' LLuniformCollectionWashingDtoDTL). All properties are simple pass-throughs to private fields.
''' SerialNo and ReferenceNo start at 0, EntryDate and ReferenceDate start at DateTime.MinValue, and
''' User, Remarks and MhCode start as Nothing. ItemList is Nothing until assigned, so a list must be
''' created before rows are added. After that, the getter returns the very list object stored, and
''' edits made through it change this header's rows. The header keeps its own SerialNo, and nothing
''' here copies it into the rows' serialNo.
''' </summary>
Public NotInheritable Class LLuniformCollectionWashingDtoMain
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

    Public Property EntryDate() As DateTime
        Get
            Return _EntryDate
        End Get
        Set(ByVal value As DateTime)
            _EntryDate = value
        End Set
    End Property
    Private _EntryDate As DateTime

    Public Property ReferenceDate() As DateTime
        Get
            Return _ReferenceDate
        End Get
        Set(ByVal value As DateTime)
            _ReferenceDate = value
        End Set
    End Property
    Private _ReferenceDate As DateTime

    Public Property User() As String
        Get
            Return _User
        End Get
        Set(ByVal value As String)
            _User = value
        End Set
    End Property
    Private _User As String

    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property
    Private _Remarks As String

    Public Property ItemList() As List(Of LLuniformCollectionWashingDtoDTL)
        Get
            Return _ItemList
        End Get
        Set(ByVal value As List(Of LLuniformCollectionWashingDtoDTL))
            _ItemList = value
        End Set
    End Property
    Private _ItemList As List(Of LLuniformCollectionWashingDtoDTL)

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
