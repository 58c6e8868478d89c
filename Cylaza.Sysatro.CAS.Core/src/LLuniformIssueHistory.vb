''' <summary>
''' Represents one line of the history in LLuniformIssue.TransactionHistory. Every property is a
''' plain getter and setter over a private field, and none is computed. BalanceQty and CurrentQty
''' are stored values, not derived from the other quantities. For example, with RequestedQty 5 and
''' IssuedQty 3, BalanceQty still reads 0 until a caller sets it. The quantities, ListingNo and
''' DocSerial are Doubles that start at 0, ReferenceDate starts at Date.MinValue, and User,
''' Department, Employee and Item start as Nothing. RequestedQty here is a Double, unlike the String
''' RequestedQty of LLdressMakingTailorRequestDtoDTL.
''' </summary>
Public NotInheritable Class LLuniformIssueHistory

    Public Property ListingNo() As Double
        Get
            Return _ListingNo
        End Get
        Set(ByVal value As Double)
            _ListingNo = value
        End Set
    End Property
    Private _ListingNo As Double

    Public Property DocSerial() As Double
        Get
            Return _DocSerial
        End Get
        Set(ByVal value As Double)
            _DocSerial = value
        End Set
    End Property
    Private _DocSerial As Double

    Public Property ReferenceDate() As Date
        Get
            Return _ReferenceDate
        End Get
        Set(ByVal value As Date)
            _ReferenceDate = value
        End Set
    End Property
    Private _ReferenceDate As Date

    Public Property User() As String
        Get
            Return _User
        End Get
        Set(ByVal value As String)
            _User = value
        End Set
    End Property
    Private _User As String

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


    Public Property RequestedQty() As Double
        Get
            Return _RequestedQty
        End Get
        Set(ByVal value As Double)
            _RequestedQty = value
        End Set
    End Property
    Private _RequestedQty As Double


    Public Property IssuedQty() As Double
        Get
            Return _IssuedQty
        End Get
        Set(ByVal value As Double)
            _IssuedQty = value
        End Set
    End Property
    Private _IssuedQty As Double

    Public Property BalanceQty() As Double
        Get
            Return _BalanceQty
        End Get
        Set(ByVal value As Double)
            _BalanceQty = value
        End Set
    End Property
    Private _BalanceQty As Double
    Public Property CurrentQty() As Double
        Get
            Return _CurrentQty
        End Get
        Set(ByVal value As Double)
            _CurrentQty = value
        End Set
    End Property
    Private _CurrentQty As Double
End Class
