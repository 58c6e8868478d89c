''' <summary>
''' Carries the header of a vendor issue/return entry, with its rows in ItemList as a List(Of
''' LLuniformIssueReturnVendorDtoDTL). Each property just stores and returns a private field.
''' SerialNo and ReferenceNo start at 0, ReferenceDate and EntryDate start at DateTime.MinValue, and
''' User, Vendor, Remarks and MhCode start as Nothing. ItemList stays Nothing until a list is
''' assigned, and the getter then hands back that same list, so rows added through it belong to this
''' header. Vendor is held both here and on each detail row as separate fields. Nothing here copies
''' one into the other or checks that they agree.
''' </summary>
Public NotInheritable Class LLuniformIssueReturnVendorDtoHDR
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

    Public Property Vendor() As String
        Get
            Return _Vendor
        End Get
        Set(ByVal value As String)
            _Vendor = value
        End Set
    End Property
    Private _Vendor As String

    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property
    Private _Remarks As String

    Public Property ItemList() As List(Of LLuniformIssueReturnVendorDtoDTL)
        Get
            Return _ItemList
        End Get
        Set(ByVal value As List(Of LLuniformIssueReturnVendorDtoDTL))
            _ItemList = value
        End Set
    End Property
    Private _ItemList As List(Of LLuniformIssueReturnVendorDtoDTL)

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
