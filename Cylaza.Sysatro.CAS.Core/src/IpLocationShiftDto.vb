''' <summary>
''' Holds one location record whose constructor gives every property a starting value before callers
''' change any. The starting values are serial 0, empty description and alias, status Y, and both
''' timestamps at the current local time. These values pass through the property setters, not
''' directly into the fields.
''' </summary>
Public Class IpLocationShiftDto
    Inherits DTO
    Private _LocSlNo As Int64
    Private _LocDesc, _LocAlias As String
    Private _LocStatus As Char
    Private _LocEntrDate As DateTime
    Private _LocEdtDate As DateTime
    Sub New()
        LocSlNo = 0
        LocDesc = ""
        LocAlias = ""
        ' The one-character string "Y" is assigned to a Char property and becomes the character Y.
        LocStatus = "Y"
        LocEntrDate = Date.Now
        ' Date.Now is read again here, so the edit time can differ from the entry time by a few
        ' ticks.
        LocEdtDate = Date.Now
    End Sub
    Public Property LocSlNo() As Int64
        Get
            Return _LocSlNo
        End Get
        Set(ByVal Value As Int64)
            _LocSlNo = Value
        End Set
    End Property
    Public Property LocDesc() As String
        Get
            Return _LocDesc
        End Get
        Set(ByVal Value As String)
            _LocDesc = Value
        End Set
    End Property
    Public Property LocAlias() As String
        Get
            Return _LocAlias
        End Get
        Set(ByVal Value As String)
            _LocAlias = Value
        End Set
    End Property
    Public Property LocStatus() As Char
        Get
            Return _LocStatus
        End Get
        Set(ByVal Value As Char)
            _LocStatus = Value
        End Set
    End Property
    Public Property LocEntrDate() As DateTime
        Get
            Return _LocEntrDate
        End Get
        Set(ByVal Value As DateTime)
            _LocEntrDate = Value
        End Set
    End Property
    Public Property LocEdtDate() As DateTime
        Get
            Return _LocEdtDate
        End Get
        Set(ByVal Value As DateTime)
            _LocEdtDate = Value
        End Set
    End Property
End Class
