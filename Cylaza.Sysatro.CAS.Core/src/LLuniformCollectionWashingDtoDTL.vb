''' <summary>
''' Holds one detail row of a uniform collection/washing entry and is kept in the ItemList of
''' LLuniformCollectionWashingDtoMain. Each property is a plain getter and setter over its own
''' private field, with no validation. serialNo is spelled in lower case here, unlike SerialNo in
''' the main class. VB binds names case-insensitively, but reflection reports the declared spelling.
''' serialNo, ListingNo, Received_QTY and Returned_QTY are Doubles that start at 0, while
''' Department, Employee, Item and MhCode are Strings that start as Nothing. Nothing compares
''' Returned_QTY with Received_QTY, so any pair of values is stored exactly as given.
''' </summary>
Public NotInheritable Class LLuniformCollectionWashingDtoDTL
    Public Property serialNo() As Double
        Get
            Return _serialNo
        End Get
        Set(ByVal value As Double)
            _serialNo = value
        End Set
    End Property
    Private _serialNo As Double


    Public Property ListingNo() As Double
        Get
            Return _ListingNo
        End Get
        Set(ByVal value As Double)
            _ListingNo = value
        End Set
    End Property
    Private _ListingNo As Double


    Public Property Department() As String
        Get
            Return _Department
        End Get
        Set(ByVal value As String)
            _Department = value
        End Set
    End Property
    Private _Department As String


    Public Property Employee() As String
        Get
            Return _Employee
        End Get
        Set(ByVal value As String)
            _Employee = value
        End Set
    End Property
    Private _Employee As String


    Public Property Item() As String
        Get
            Return _Item
        End Get
        Set(ByVal value As String)
            _Item = value
        End Set
    End Property
    Private _Item As String


    Public Property Received_QTY() As Double
        Get
            Return _Received_QTY
        End Get
        Set(ByVal value As Double)
            _Received_QTY = value
        End Set
    End Property
    Private _Received_QTY As Double


    Public Property Returned_QTY() As Double
        Get
            Return _Returned_QTY
        End Get
        Set(ByVal value As Double)
            _Returned_QTY = value
        End Set
    End Property
    Private _Returned_QTY As Double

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
