''' <summary>
''' Sealed DTO subclass for one tax-code row: a tx_code with its TXC_DESC, a set of Integer Nacc_
''' values whose names pair a sales form with a sales-return form, and st_code, user_code and
''' mh_code. Every property is a direct get/set, and nothing validates, defaults or links the
''' values, so a return-side value is never derived from its sales counterpart. Strings start as
''' Nothing and Integers as 0.
''' </summary>
Public NotInheritable Class FLIteamSalePh : Inherits DTO
    Private _tx_code As String
    Private _TXC_DESC As String
    ''' <summary>
    ''' The Integer fields form parallel groups. Tax, cgst, sgst, cess and dis each appear once for
    ''' sales and once for returns, alongside the base Codesales and Codesalesret values, so a
    ''' caller filling one side must fill the other separately.
    ''' </summary>
    Private _Nacc_Codesalestax As Integer
    ''' <summary>
    ''' Field names mix casing, as in Nacc_Codesalescgst and NACC_CODESALESSGST. Visual Basic
    ''' ignores case in identifiers, so the casing carries no meaning, and a new member that differs
    ''' only in case would clash.
    ''' </summary>
    Private _Nacc_Codesalescgst As Integer
    Private _NACC_CODESALESSGST As Integer
    Private _Nacc_Codesalescess As Integer
    Private _Nacc_Codesales As Integer
    Private _Nacc_Codesalesdis As Integer
    Private _Nacc_Codesalesret As Integer
    Private _NACC_CODESALESRETCESS As Integer
    Private _Nacc_Codesalesrettax As Integer
    Private _Nacc_Codesalesretdis As Integer
    Private _Nacc_Codesalesretcgst As Integer
    Private _NACC_CODESALESRETSGST As Integer
    ''' <summary>
    ''' st_code, user_code and mh_code have no initializer and read Nothing until set, so string
    ''' operations on them need a Nothing check.
    ''' </summary>
    Private _st_code As String
    Private _user_code As String
    Private _mh_code As String
    Public Property tx_code() As String
        Get
            Return _tx_code
        End Get
        Set(ByVal Value As String)
            _tx_code = Value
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
    ''' <summary>
    ''' Returns 0 when never assigned, which is the same as an explicit 0.
    ''' </summary>
    Public Property Nacc_Codesalestax() As Integer
        Get
            Return _Nacc_Codesalestax
        End Get
        Set(ByVal Value As Integer)
            _Nacc_Codesalestax = Value
        End Set
    End Property
    Public Property Nacc_Codesalescgst() As Integer
        Get
            Return _Nacc_Codesalescgst
        End Get
        Set(ByVal Value As Integer)
            _Nacc_Codesalescgst = Value
        End Set
    End Property
    Public Property NACC_CODESALESSGST() As Integer
        Get
            Return _NACC_CODESALESSGST
        End Get
        Set(ByVal Value As Integer)
            _NACC_CODESALESSGST = Value
        End Set
    End Property
    Public Property Nacc_Codesalescess() As Integer
        Get
            Return _Nacc_Codesalescess
        End Get
        Set(ByVal Value As Integer)
            _Nacc_Codesalescess = Value
        End Set
    End Property
    Public Property Nacc_Codesales() As Integer
        Get
            Return _Nacc_Codesales
        End Get
        Set(ByVal Value As Integer)
            _Nacc_Codesales = Value
        End Set
    End Property
    Public Property Nacc_Codesalesdis() As Integer
        Get
            Return _Nacc_Codesalesdis
        End Get
        Set(ByVal Value As Integer)
            _Nacc_Codesalesdis = Value
        End Set
    End Property
    ''' <summary>
    ''' Nacc_Codesalesret and Nacc_Codesales are stored separately, so setting one leaves the other
    ''' unchanged.
    ''' </summary>
    Public Property Nacc_Codesalesret() As Integer
        Get
            Return _Nacc_Codesalesret
        End Get
        Set(ByVal Value As Integer)
            _Nacc_Codesalesret = Value
        End Set
    End Property
    Public Property NACC_CODESALESRETCESS() As Integer
        Get
            Return _NACC_CODESALESRETCESS
        End Get
        Set(ByVal Value As Integer)
            _NACC_CODESALESRETCESS = Value
        End Set
    End Property
    Public Property Nacc_Codesalesrettax() As Integer
        Get
            Return _Nacc_Codesalesrettax
        End Get
        Set(ByVal Value As Integer)
            _Nacc_Codesalesrettax = Value
        End Set
    End Property
    Public Property Nacc_Codesalesretdis() As Integer
        Get
            Return _Nacc_Codesalesretdis
        End Get
        Set(ByVal Value As Integer)
            _Nacc_Codesalesretdis = Value
        End Set
    End Property
    Public Property Nacc_Codesalesretcgst() As Integer
        Get
            Return _Nacc_Codesalesretcgst
        End Get
        Set(ByVal Value As Integer)
            _Nacc_Codesalesretcgst = Value
        End Set
    End Property
    Public Property NACC_CODESALESRETSGST() As Integer
        Get
            Return _NACC_CODESALESRETSGST
        End Get
        Set(ByVal Value As Integer)
            _NACC_CODESALESRETSGST = Value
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
    Public Property user_code() As String
        Get
            Return _user_code
        End Get
        Set(ByVal Value As String)
            _user_code = Value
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
End Class
