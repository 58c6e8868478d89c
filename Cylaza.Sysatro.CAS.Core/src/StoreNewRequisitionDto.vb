' Describes one store requisition: header strings such as outletCode, StoreCode, StoreRqtBy and
' StoreReqPriority, several date ranges, and a list of StoreNewRequisItem lines. Each property
' reads and writes its own backing field with no checks or cross-field logic. String fields start
' empty, the line list starts empty, and ReqDate starts at construction time. The other dates stay
' at the Date default until set.
#Region "Using"
Imports System.Collections.Generic
#End Region

Public Class StoreNewRequisitionDto
    Private _outletCode As String = ""
    Private _StoreRqsType As String = ""
    Private _StoreRqtBy As String = ""

    Private _StoreRqtTo As String = ""

    Private _StoreCode As String = ""

    Private _PharmCode As String = ""

    Private _SrCode As String = ""

    ''' <summary>
    ''' Date.Now is read when the object is built, in local time, so ReqDate records the creation
    ''' moment unless overwritten, and two objects built moments apart get different values.
    ''' </summary>
    Private _ReqDate As DateTime = Date.Now

    Private _StoreReqSlno As String = ""

    Private _UserCode As String = ""

    Private _StoreCancel As String = ""

    Private _StoreReqFinYear As String = ""

    Private _StoreReqPriority As String = ""

    ''' <summary>
    ''' The item list starts empty and is returned by reference, so requisition lines are added by
    ''' calling Add on ReqStoreItem.
    ''' </summary>
    Private _ReqStoreItem As List(Of StoreNewRequisItem) = New List(Of StoreNewRequisItem)
    Private _StoreReqRemarks As String = ""
    ''' <summary>
    ''' These date fields have no initializer and stay at Date.MinValue until set, unlike ReqDate,
    ''' so code that needs to detect an unset date must compare against that value.
    ''' </summary>
    Private _StoreReqFromDate As DateTime
    Private _StoreReqToDate As DateTime
    Private _StoreAutoReqDate As DateTime
    Private _StoreAutoReqType As String = ""
    Private _StoreReqStCode As String = ""
    Private _StoreDestMhcode As String = ""
    Private _StoreOrderForDay As String = ""
    ''' <summary>
    ''' StoreSaleFDate and StoreSaleTDate form a second range beside StoreReqFromDate and
    ''' StoreReqToDate. No setter checks that the start precedes the end, so a reversed range is
    ''' stored as given.
    ''' </summary>
    Private _StoreSaleFDate As DateTime
    Private _StoreSaleTDate As DateTime

    Public Property StoreReqFromDate() As DateTime
        Get
            Return _StoreReqFromDate
        End Get
        Set(ByVal value As DateTime)
            _StoreReqFromDate = value
        End Set

    End Property

    Public Property StoreReqToDate() As DateTime
        Get
            Return _StoreReqToDate
        End Get
        Set(ByVal value As DateTime)
            _StoreReqToDate = value
        End Set

    End Property

    Public Property StoreAutoReqDate() As DateTime
        Get
            Return _StoreAutoReqDate
        End Get
        Set(ByVal value As DateTime)
            _StoreAutoReqDate = value
        End Set

    End Property

    Public Property StoreAutoReqType() As String

        Get
            Return _StoreAutoReqType
        End Get
        Set(ByVal value As String)
            _StoreAutoReqType = value
        End Set
    End Property

    Public Property StoreReqStCode() As String
        Get
            Return _StoreReqStCode
        End Get
        Set(ByVal value As String)
            _StoreReqStCode = value
        End Set
    End Property

    Public Property StoreDestMhcode() As String
        Get
            Return _StoreDestMhcode
        End Get
        Set(ByVal value As String)
            _StoreDestMhcode = value
        End Set
    End Property

    Public Property StoreOrderForDay() As String
        Get
            Return _StoreOrderForDay
        End Get
        Set(ByVal value As String)
            _StoreOrderForDay = value
        End Set
    End Property

    Public Property StoreSaleFDate() As DateTime
        Get
            Return _StoreSaleFDate
        End Get
        Set(ByVal value As DateTime)
            _StoreSaleFDate = value
        End Set
    End Property

    Public Property StoreSaleTDate() As DateTime
        Get
            Return _StoreSaleTDate
        End Get
        Set(ByVal value As DateTime)
            _StoreSaleTDate = value
        End Set
    End Property


    ''' <summary>
    ''' outletCode is the only property here whose name begins in lower case. VB binding ignores
    ''' case, but anything that reads property names through reflection sees it exactly as written.
    ''' </summary>
    Public Property outletCode() As String

        Get
            Return _outletCode
        End Get
        Set(ByVal value As String)
            _outletCode = value
        End Set
    End Property

    Public Property StoreRqsType() As String

        Get
            Return _StoreRqsType
        End Get
        Set(ByVal value As String)
            _StoreRqsType = value
        End Set
    End Property


    Public Property StoreRqtBy() As String

        Get
            Return _StoreRqtBy
        End Get

        Set(ByVal value As String)
            _StoreRqtBy = value
        End Set

    End Property


    Public Property StoreRqtTo() As String


        Get
            Return _StoreRqtTo
        End Get
        Set(ByVal value As String)
            _StoreRqtTo = value
        End Set

    End Property


    Public Property StoreCode() As String

        Get
            Return _StoreCode
        End Get

        Set(ByVal value As String)
            _StoreCode = value
        End Set

    End Property


    Public Property PharmCode() As String

        Get
            Return _PharmCode
        End Get

        Set(ByVal value As String)
            _PharmCode = value
        End Set

    End Property


    Public Property SrCode() As String

        Get
            Return _SrCode
        End Get

        Set(ByVal value As String)
            _SrCode = value
        End Set

    End Property

    ''' <summary>
    ''' Assigning ReqDate overwrites the construction-time value captured in the field initializer.
    ''' </summary>
    Public Property ReqDate() As DateTime

        Get
            Return _ReqDate
        End Get

        Set(ByVal value As DateTime)
            _ReqDate = value
        End Set

    End Property

    Public Property StoreReqSlno() As String

        Get
            Return _StoreReqSlno
        End Get

        Set(ByVal value As String)
            _StoreReqSlno = value
        End Set

    End Property

    Public Property UserCode() As String
        Get
            Return _UserCode
        End Get
        Set(ByVal value As String)
            _UserCode = value
        End Set
    End Property


    Public Property StoreCancel() As String

        Get
            Return _StoreCancel
        End Get

        Set(ByVal value As String)
            _StoreCancel = value
        End Set

    End Property


    ''' <summary>
    ''' StoreReqFinYear is free text with no format enforced here, so every writer and reader must
    ''' agree on its layout.
    ''' </summary>
    Public Property StoreReqFinYear() As String


        Get
            Return _StoreReqFinYear
        End Get
        Set(ByVal value As String)
            _StoreReqFinYear = value
        End Set

    End Property

    Public Property StoreReqPriority() As String


        Get
            Return _StoreReqPriority
        End Get
        Set(ByVal value As String)
            _StoreReqPriority = value
        End Set

    End Property

    ''' <summary>
    ''' Assigning a new list discards the previous one along with every line it held. Passing
    ''' Nothing leaves the property returning Nothing.
    ''' </summary>
    Public Property ReqStoreItem() As List(Of StoreNewRequisItem)
        Get
            Return _ReqStoreItem
        End Get
        Set(ByVal value As List(Of StoreNewRequisItem))
            _ReqStoreItem = value
        End Set
    End Property

    Public Property StoreReqRemarks() As String


        Get
            Return _StoreReqRemarks
        End Get
        Set(ByVal value As String)
            _StoreReqRemarks = value
        End Set

    End Property

End Class
