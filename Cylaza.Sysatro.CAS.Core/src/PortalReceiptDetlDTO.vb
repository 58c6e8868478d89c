''' <summary>
''' Carries one receipt detail line, inheriting from DTO and sealed with NotInheritable.
''' PortalReceiptMastDTO holds these in its LstDetlDto list, and each property only stores and
''' returns its private field.
''' </summary>
Public NotInheritable Class PortalReceiptDetlDTO
    Inherits DTO
    ''' <summary>
    ''' These string fields have no initializer and read as Nothing until set.
    ''' </summary>
    Private _RPC_CNT As String
    Private _RPC_CACR As String
    Private _RPC_CODE As String
    Private _DO_CODE As String
    Private _PD_CODE As String
    ''' <summary>
    ''' The gross and net amounts have no initializer but, being Doubles, read 0 until set. Nothing
    ''' in this class derives the net amount from the gross and discount fields, so whoever fills
    ''' the object sets each of them.
    ''' </summary>
    Private _RPN_GROAMT As Double
    Private _RPN_NETAMT As Double
    ''' <summary>
    ''' The discount percent and discount amount are explicitly 0, so a line with no discount needs
    ''' no extra assignment.
    ''' </summary>
    Private _RPN_DISPER As Double = 0
    Private _RPN_DISAMT As Double = 0

    Public Property RPC_CNT() As String
        Get
            Return _RPC_CNT
        End Get
        Set(ByVal value As String)
            _RPC_CNT = value
        End Set
    End Property
    Public Property RPC_CACR() As String
        Get
            Return _RPC_CACR
        End Get
        Set(ByVal value As String)
            _RPC_CACR = value
        End Set
    End Property
    Public Property RPC_CODE() As String
        Get
            Return _RPC_CODE
        End Get
        Set(ByVal value As String)
            _RPC_CODE = value
        End Set
    End Property
    Public Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(ByVal value As String)
            _DO_CODE = value
        End Set
    End Property
    Public Property PD_CODE() As String
        Get
            Return _PD_CODE
        End Get
        Set(ByVal value As String)
            _PD_CODE = value
        End Set
    End Property
    Public Property RPN_GROAMT() As Double
        Get
            Return _RPN_GROAMT
        End Get
        Set(ByVal value As Double)
            _RPN_GROAMT = value
        End Set
    End Property
    Public Property RPN_NETAMT() As Double
        Get
            Return _RPN_NETAMT
        End Get
        Set(ByVal value As Double)
            _RPN_NETAMT = value
        End Set
    End Property
    Public Property RPN_DISPER() As Double
        Get
            Return _RPN_DISPER
        End Get
        Set(ByVal value As Double)
            _RPN_DISPER = value
        End Set
    End Property
    Public Property RPN_DISAMT() As Double
        Get
            Return _RPN_DISAMT
        End Get
        Set(ByVal value As Double)
            _RPN_DISAMT = value
        End Set
    End Property
End Class
