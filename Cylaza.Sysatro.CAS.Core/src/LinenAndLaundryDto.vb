''' <summary>
''' Declares an empty LinenAndLaundryDto plus three sealed data classes for dress deliveries to a
''' tailor: a container holding two lists, a row type for deliveries and a row type for delivery
''' history. The region's indentation does not nest the three classes; they follow End Class and so
''' are separate top-level types, not members of LinenAndLaundryDto. No class computes anything, so
''' every quantity and reference is whatever the caller assigns.
''' </summary>
Public Class LinenAndLaundryDto
End Class

#Region " Dress Delivery To Tailor "
    ''' <summary>
    ''' Both lists are Nothing until assigned, so a caller must create them before adding rows; the
    ''' two lists are independent, and nothing links a delivery row to its history rows.
    ''' </summary>
    Public NotInheritable Class LLdressDeliveryTailorDto
        Private _DressDeliveryList As List(Of LLdressDeliveryTailorInformation)

        Public Property DressDeliveryList() As List(Of LLdressDeliveryTailorInformation)
            Get
                Return _DressDeliveryList
            End Get
            Set(ByVal value As List(Of LLdressDeliveryTailorInformation))
                _DressDeliveryList = value
            End Set
        End Property

        Private _DressDeliveryHistory As List(Of LLdressDeliveryTailorInformationHistory)

        Public Property DressDeliveryHistory() As List(Of LLdressDeliveryTailorInformationHistory)
            Get
                Return _DressDeliveryHistory
            End Get
            Set(ByVal value As List(Of LLdressDeliveryTailorInformationHistory))
                _DressDeliveryHistory = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One row per delivery; the numeric identifiers and IssuedQty are Double and default to 0,
    ''' while the text fields default to Nothing.
    ''' </summary>
    Public NotInheritable Class LLdressDeliveryTailorInformation
        ''' <summary>
        ''' Stored as Double, which holds whole numbers exactly up to 2^53 (9,007,199,254,740,992),
        ''' so integer serials below that survive a round trip without rounding.
        ''' </summary>
        Private _SerialNo As Double
        Public Property SerialNo() As Double
            Get
                Return _SerialNo
            End Get
            Set(ByVal value As Double)
                _SerialNo = value
            End Set
        End Property

        Private _ReferenceNo As Double
        Public Property ReferenceNo() As Double
            Get
                Return _ReferenceNo
            End Get
            Set(ByVal value As Double)
                _ReferenceNo = value
            End Set
        End Property

        Private _User As String
        Public Property User() As String
            Get
                Return _User
            End Get
            Set(ByVal value As String)
                _User = value
            End Set
        End Property

        Private _Tailor As String
        Public Property Tailor() As String
            Get
                Return _Tailor
            End Get
            Set(ByVal value As String)
                _Tailor = value
            End Set
        End Property

        Private _Item As String
        Public Property Item() As String
            Get
                Return _Item
            End Get
            Set(ByVal value As String)
                _Item = value
            End Set
        End Property

        Private _IssuedQty As Double
        Public Property IssuedQty() As Double
            Get
                Return _IssuedQty
            End Get
            Set(ByVal value As Double)
                _IssuedQty = value
            End Set
        End Property

        Private _MhCode As String
        Public Property MhCode() As String
            Get
                Return _MhCode
            End Get
            Set(ByVal value As String)
                _MhCode = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' History row with the same User, Tailor and Item fields as the delivery row, plus a reference
    ''' date and four quantities.
    ''' </summary>
    Public NotInheritable Class LLdressDeliveryTailorInformationHistory
        Private _ListingNo As Double
        Public Property ListingNo() As Double
            Get
                Return _ListingNo
            End Get
            Set(ByVal value As Double)
                _ListingNo = value
            End Set
        End Property

        Private _DocSerial As Double
        Public Property DocSerial() As Double
            Get
                Return _DocSerial
            End Get
            Set(ByVal value As Double)
                _DocSerial = value
            End Set
        End Property

        ''' <summary>
        ''' Date is a value type, so an unset ReferenceDate reads as Date.MinValue rather than
        ''' Nothing.
        ''' </summary>
        Private _ReferenceDate As Date
        Public Property ReferenceDate() As Date
            Get
                Return _ReferenceDate
            End Get
            Set(ByVal value As Date)
                _ReferenceDate = value
            End Set
        End Property

        Private _User As String
        Public Property User() As String
            Get
                Return _User
            End Get
            Set(ByVal value As String)
                _User = value
            End Set
        End Property

        Private _Tailor As String
        Public Property Tailor() As String
            Get
                Return _Tailor
            End Get
            Set(ByVal value As String)
                _Tailor = value
            End Set
        End Property

        Private _Item As String
        Public Property Item() As String
            Get
                Return _Item
            End Get
            Set(ByVal value As String)
                _Item = value
            End Set
        End Property

        Private _RequestedQty As Double
        Public Property RequestedQty() As Double
            Get
                Return _RequestedQty
            End Get
            Set(ByVal value As Double)
                _RequestedQty = value
            End Set
        End Property

        Private _IssuedQty As Double
        Public Property IssuedQty() As Double
            Get
                Return _IssuedQty
            End Get
            Set(ByVal value As Double)
                _IssuedQty = value
            End Set
        End Property

        ''' <summary>
        ''' BalanceQty is stored, not derived: nothing here computes it from RequestedQty and
        ''' IssuedQty. If a caller sets RequestedQty to 10 and IssuedQty to 4, the balance stays 0
        ''' until 6 is assigned explicitly.
        ''' </summary>
        Private _BalanceQty As Double
        Public Property BalanceQty() As Double
            Get
                Return _BalanceQty
            End Get
            Set(ByVal value As Double)
                _BalanceQty = value
            End Set
        End Property

        ''' <summary>
        ''' CurrentQty is likewise independent of the other three quantities and defaults to 0.
        ''' </summary>
        Private _CurrentQty As Double
        Public Property CurrentQty() As Double
            Get
                Return _CurrentQty
            End Get
            Set(ByVal value As Double)
                _CurrentQty = value
            End Set
        End Property
    End Class
#End Region
