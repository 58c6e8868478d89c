''' <summary>
''' Sealed DTO subclass for one tax-code row: TX_CODE with TXC_DESC, the strings TXN_MRPPER and
''' TXN_PURPER, st_code with PSC_DESC, mh_code, a standalone NACC_CODE, and two groups of Integer
''' NACC_CODEPURCHASE values. Each property is a plain get/set with no validation or cross-checks.
''' Strings read Nothing and Integers read 0 until assigned.
''' </summary>
Public NotInheritable Class FLTaxMarking : Inherits DTO

    Private _TX_CODE As String
    Private _TXC_DESC As String
    ''' <summary>
    ''' TXN_MRPPER and TXN_PURPER are held as String, not a numeric type, so any arithmetic needs
    ''' the caller to parse them first. A value such as "" or "abc" is stored without complaint.
    ''' </summary>
    Private _TXN_MRPPER As String
    Private _TXN_PURPER As String
    ''' <summary>
    ''' NACC_CODEPURCHASE and its CESS, CGST, SGST and IGST variants form the purchase group.
    ''' NACC_CODEPURCHASERET with the same four suffixes forms the return group, so there are five
    ''' Integers in each group, and nothing links the two groups.
    ''' </summary>
    Private _NACC_CODEPURCHASE As Integer
    Private _NACC_CODEPURCHASECESS As Integer
    ''' <summary>
    ''' NACC_CODE stands apart from both groups, and no relation to the purchase values is enforced
    ''' here.
    ''' </summary>
    Private _NACC_CODE As Integer
    ''' <summary>
    ''' st_code and PSC_DESC are independent fields, so setting one does not fill the other.
    ''' </summary>
    Private _st_code As String
    Private _PSC_DESC As String
    Private _NACC_CODEPURCHASECGST As Integer
    Private _NACC_CODEPURCHASESGST As Integer
    Private _NACC_CODEPURCHASEIGST As Integer
    Private _mh_code As String
    ''' <summary>
    ''' The return group is declared after mh_code but matches the purchase group member for member.
    ''' Because the class is NotInheritable, extending either group means editing this class rather
    ''' than deriving from it.
    ''' </summary>
    Private _NACC_CODEPURCHASERET As Integer
    Private _NACC_CODEPURCHASERETCESS As Integer
    Private _NACC_CODEPURCHASERETCGST As Integer
    Private _NACC_CODEPURCHASERETSGST As Integer
    Private _NACC_CODEPURCHASERETIGST As Integer
    Public Property TX_CODE() As String
        Get
            Return _TX_CODE
        End Get
        Set(ByVal Value As String)
            _TX_CODE = Value
        End Set
    End Property
    Public Property TXC_DESC() As String
        Get
            Return _TXC_DESC
        End Get
        Set(ByVal Value As String)
            _TXC_DESC = Value
        End Set
    End Property
    Public Property TXN_MRPPER() As String
        Get
            Return _TXN_MRPPER
        End Get
        Set(ByVal Value As String)
            _TXN_MRPPER = Value
        End Set
    End Property
    Public Property TXN_PURPER() As String
        Get
            Return _TXN_PURPER
        End Get
        Set(ByVal Value As String)
            _TXN_PURPER = Value
        End Set
    End Property
    Public Property NACC_CODEPURCHASE() As Integer
        Get
            Return _NACC_CODEPURCHASE
        End Get
        Set(ByVal Value As Integer)
            _NACC_CODEPURCHASE = Value
        End Set
    End Property
    Public Property NACC_CODEPURCHASECESS() As Integer
        Get
            Return _NACC_CODEPURCHASECESS
        End Get
        Set(ByVal Value As Integer)
            _NACC_CODEPURCHASECESS = Value
        End Set
    End Property
    Public Property NACC_CODE() As Integer
        Get
            Return _NACC_CODE
        End Get
        Set(ByVal Value As Integer)
            _NACC_CODE = Value
        End Set
    End Property
    Public Property st_code() As String
        Get
            Return _st_code
        End Get
        Set(ByVal Value As String)
            _st_code = Value
        End Set
    End Property
    Public Property PSC_DESC() As String
        Get
            Return _PSC_DESC
        End Get
        Set(ByVal Value As String)
            _PSC_DESC = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns 0 when unassigned, which callers cannot tell apart from an explicit 0.
    ''' </summary>
    Public Property NACC_CODEPURCHASECGST() As Integer
        Get
            Return _NACC_CODEPURCHASECGST
        End Get
        Set(ByVal Value As Integer)
            _NACC_CODEPURCHASECGST = Value
        End Set
    End Property
    Public Property NACC_CODEPURCHASESGST() As Integer
        Get
            Return _NACC_CODEPURCHASESGST
        End Get
        Set(ByVal Value As Integer)
            _NACC_CODEPURCHASESGST = Value
        End Set
    End Property
    Public Property NACC_CODEPURCHASEIGST() As Integer
        Get
            Return _NACC_CODEPURCHASEIGST
        End Get
        Set(ByVal Value As Integer)
            _NACC_CODEPURCHASEIGST = Value
        End Set
    End Property
    Public Property mh_code() As String
        Get
            Return _mh_code
        End Get
        Set(ByVal Value As String)
            _mh_code = Value
        End Set
    End Property
    Public Property NACC_CODEPURCHASERET() As Integer
        Get
            Return _NACC_CODEPURCHASERET
        End Get
        Set(ByVal Value As Integer)
            _NACC_CODEPURCHASERET = Value
        End Set
    End Property
    Public Property NACC_CODEPURCHASERETCESS() As Integer
        Get
            Return _NACC_CODEPURCHASERETCESS
        End Get
        Set(ByVal Value As Integer)
            _NACC_CODEPURCHASERETCESS = Value
        End Set
    End Property
    Public Property NACC_CODEPURCHASERETCGST() As Integer
        Get
            Return _NACC_CODEPURCHASERETCGST
        End Get
        Set(ByVal Value As Integer)
            _NACC_CODEPURCHASERETCGST = Value
        End Set
    End Property
    Public Property NACC_CODEPURCHASERETSGST() As Integer
        Get
            Return _NACC_CODEPURCHASERETSGST
        End Get
        Set(ByVal Value As Integer)
            _NACC_CODEPURCHASERETSGST = Value
        End Set
    End Property
    Public Property NACC_CODEPURCHASERETIGST() As Integer
        Get
            Return _NACC_CODEPURCHASERETIGST
        End Get
        Set(ByVal Value As Integer)
            _NACC_CODEPURCHASERETIGST = Value
        End Set
    End Property
End Class
