''' <summary>
''' Holds a requisition header of outlet, store, requester and year fields, plus its list of
''' StoreRequisItem lines in ReqStoreItem. Unlike the DTO-derived classes, it sets defaults eagerly:
''' ReqDate takes the current local time, and the item list exists from construction. Each property
''' passes its value through unchecked, and none of the header values is copied into the item lines.
''' </summary>
Public Class StoreRequisitionDto
    Private _outletCode As String = ""
    Private _StoreRqsType As String = ""
    Private _StoreRqtBy As String = ""
    Private _StoreRqtTo As String = ""
    Private _StoreCode As String = ""
    Private _PharmCode As String = ""
    Private _SrCode As String = ""
    ''' <summary>
    ''' The date is captured when the instance is constructed, not when it is saved. An object built
    ''' earlier and filled in later keeps the earlier time unless ReqDate is assigned.
    ''' </summary>
    Private _ReqDate As DateTime = DateTime.Now
    ''' <summary>
    ''' StoreReqSlno is a string, so any numbering or padding is decided by the code that sets it.
    ''' </summary>
    Private _StoreReqSlno As String = ""
    Private _UserCode As String = ""
    Private _StoreCancel As String = ""
    Private _StoreReqFinYear As String = ""
    ''' <summary>
    ''' StoreReqPriority is free text, and no ordering or allowed values are enforced here.
    ''' </summary>
    Private _StoreReqPriority As String = ""
    ''' <summary>
    ''' Because the list is created here, ReqStoreItem.Add works on a fresh instance without a
    ''' separate assignment.
    ''' </summary>
    Private _ReqStoreItem As New List(Of StoreRequisItem)


    Public Property outletCode As String
        Get
            Return _outletCode
        End Get
        Set(value As String)
            _outletCode = value
        End Set
    End Property

    Public Property StoreRqsType As String
        Get
            Return _StoreRqsType
        End Get
        Set(value As String)
            _StoreRqsType = value
        End Set
    End Property

    Public Property StoreRqtBy As String
        Get
            Return _StoreRqtBy
        End Get
        Set(value As String)
            _StoreRqtBy = value
        End Set
    End Property

    Public Property StoreRqtTo As String
        Get
            Return _StoreRqtTo
        End Get
        Set(value As String)
            _StoreRqtTo = value
        End Set
    End Property

    Public Property StoreCode As String
        Get
            Return _StoreCode
        End Get
        Set(value As String)
            _StoreCode = value
        End Set
    End Property

    Public Property PharmCode As String
        Get
            Return _PharmCode
        End Get
        Set(value As String)
            _PharmCode = value
        End Set
    End Property

    Public Property SrCode As String
        Get
            Return _SrCode
        End Get
        Set(value As String)
            _SrCode = value
        End Set
    End Property

    Public Property ReqDate As DateTime
        Get
            Return _ReqDate
        End Get
        Set(value As DateTime)
            _ReqDate = value
        End Set
    End Property

    Public Property StoreReqSlno As String
        Get
            Return _StoreReqSlno
        End Get
        Set(value As String)
            _StoreReqSlno = value
        End Set
    End Property

    Public Property UserCode As String
        Get
            Return _UserCode
        End Get
        Set(value As String)
            _UserCode = value
        End Set
    End Property

    Public Property StoreCancel As String
        Get
            Return _StoreCancel
        End Get
        Set(value As String)
            _StoreCancel = value
        End Set
    End Property

    Public Property StoreReqFinYear As String
        Get
            Return _StoreReqFinYear
        End Get
        Set(value As String)
            _StoreReqFinYear = value
        End Set
    End Property

    Public Property StoreReqPriority As String
        Get
            Return _StoreReqPriority
        End Get
        Set(value As String)
            _StoreReqPriority = value
        End Set
    End Property

    ''' <summary>
    ''' The setter replaces the list with the caller's reference, sharing later changes with it.
    ''' Assigning Nothing removes the eager default, so Add would then throw.
    ''' </summary>
    Public Property ReqStoreItem As List(Of StoreRequisItem)
        Get
            Return _ReqStoreItem
        End Get
        Set(value As List(Of StoreRequisItem))
            _ReqStoreItem = value
        End Set
    End Property
End Class
