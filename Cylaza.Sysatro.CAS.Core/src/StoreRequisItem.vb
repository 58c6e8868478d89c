''' <summary>
''' Holds one line of a store requisition as typed properties, with an item code, a serial number,
''' an Integer quantity and text reorder values. Every String starts as "" and Srn_Qty starts at 0,
''' so a new line never returns Nothing until a caller assigns it.
''' </summary>
Public Class StoreRequisItem
    Private _Item_Code As String = ""
    Private _DbSerialNo As String = ""
    ''' <summary>
    ''' Srn_Qty is an Integer, so fractional quantities cannot be held. ReoLevel and ReoQty are text
    ''' and need parsing before comparison.
    ''' </summary>
    Private _Srn_Qty As Integer = 0
    Private _ReoLevel As String = ""
    Private _ReoQty As String = ""
    ''' <summary>
    ''' Src_Cancel is free text with no allowed values checked.
    ''' </summary>
    Private _Src_Cancel As String = ""
    ''' <summary>
    ''' SrItem_Order is text, so sorting by it orders strings, for example "10" before "9".
    ''' </summary>
    Private _SrItem_Order As String = ""

    Public Property Item_Code As String
        Get
            Return _Item_Code
        End Get
        Set(value As String)
            _Item_Code = value
        End Set
    End Property

    Public Property DbSerialNo As String
        Get
            Return _DbSerialNo
        End Get
        Set(value As String)
            _DbSerialNo = value
        End Set
    End Property

    Public Property Srn_Qty As Integer
        Get
            Return _Srn_Qty
        End Get
        Set(value As Integer)
            _Srn_Qty = value
        End Set
    End Property

    Public Property ReoLevel As String
        Get
            Return _ReoLevel
        End Get
        Set(value As String)
            _ReoLevel = value
        End Set
    End Property

    Public Property ReoQty As String
        Get
            Return _ReoQty
        End Get
        Set(value As String)
            _ReoQty = value
        End Set
    End Property

    Public Property Src_Cancel As String
        Get
            Return _Src_Cancel
        End Get
        Set(value As String)
            _Src_Cancel = value
        End Set
    End Property

    Public Property SrItem_Order As String
        Get
            Return _SrItem_Order
        End Get
        Set(value As String)
            _SrItem_Order = value
        End Set
    End Property

End Class
