' Pairs a header object with a list of item objects held in its InTransItem property, each item
' carrying its own quantity, remarks, cancel marker and double-verification values. Neither class
' validates or computes anything: every property is a plain get/set, string fields start as empty
' strings and Date fields stay at Date.MinValue until assigned. Option Strict and Option Explicit
' apply only to the code in this file, so callers in other files follow their own settings when
' they assign these properties.
Option Strict On
Option Explicit On
''' <summary>
''' Dto to insert Infusion / Transfusion.
''' </summary>
Public Class InfusionTransfusionDto

    ''' <summary>
    ''' The empty constructor adds nothing beyond the field initializers, which have already run by
    ''' the time its body executes.
    ''' </summary>
    Public Sub New()

    End Sub
    Private _ITN_SLNO As String = ""
    Public Property ITN_SLNO() As String
        Get
            Return _ITN_SLNO
        End Get
        Set(ByVal value As String)
            _ITN_SLNO = value
        End Set
    End Property
    Private _PT_NO As String = ""
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal value As String)
            _PT_NO = value
        End Set
    End Property
    Private _IP_NO As String = ""
    Public Property IP_NO() As String
        Get
            Return _IP_NO
        End Get
        Set(ByVal value As String)
            _IP_NO = value
        End Set
    End Property
    ''' <summary>
    ''' ITD_DATE, EDT_DATE, ITD_STARTTIME and ITD_ENDTIME have no initializer, so each reads
    ''' Date.MinValue until set, and nothing here checks that the end time comes after the start
    ''' time.
    ''' </summary>
    Private _ITD_DATE As Date
    Public Property ITD_DATE() As Date
        Get
            Return _ITD_DATE
        End Get
        Set(ByVal value As Date)
            _ITD_DATE = value
        End Set
    End Property
    Private _ITC_DOCODE As String = ""
    Public Property ITC_DOCODE() As String
        Get
            Return _ITC_DOCODE
        End Get
        Set(ByVal value As String)
            _ITC_DOCODE = value
        End Set
    End Property
    Private _US_CODE As String = ""
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property
    Private _EDT_DATE As Date
    Public Property EDT_DATE() As Date
        Get
            Return _EDT_DATE
        End Get
        Set(ByVal value As Date)
            _EDT_DATE = value
        End Set
    End Property
    Private _ITD_STARTTIME As Date
    Public Property ITD_STARTTIME() As Date
        Get
            Return _ITD_STARTTIME
        End Get
        Set(ByVal value As Date)
            _ITD_STARTTIME = value
        End Set
    End Property
    Private _ITD_ENDTIME As Date
    Public Property ITD_ENDTIME() As Date
        Get
            Return _ITD_ENDTIME
        End Get
        Set(ByVal value As Date)
            _ITD_ENDTIME = value
        End Set
    End Property
    ''' <summary>
    ''' InTransItem starts as a new empty list, so items can be added at once; the setter stores
    ''' whatever list reference it is given, including Nothing, without copying the items.
    ''' </summary>
    Private _InTransItem As New List(Of InfusionTransfusionItem)
    Public Property InTransItem() As List(Of InfusionTransfusionItem)
        Get
            Return _InTransItem
        End Get
        Set(ByVal value As List(Of InfusionTransfusionItem))
            _InTransItem = value
        End Set
    End Property


End Class
''' <summary>
''' Item Dto for In trans.
''' </summary>
Public Class InfusionTransfusionItem

    Public Sub New()

    End Sub
    Private _IT_NO As String = ""
    Public Property IT_NO() As String
        Get
            Return _IT_NO
        End Get
        Set(ByVal value As String)
            _IT_NO = value
        End Set
    End Property
    ''' <summary>
    ''' ITN_QTY starts at 0 as a Double, so an unset quantity reads 0 and cannot be told apart from
    ''' an explicit zero.
    ''' </summary>
    Private _ITN_QTY As Double = 0
    Public Property ITN_QTY() As Double
        Get
            Return _ITN_QTY
        End Get
        Set(ByVal value As Double)
            _ITN_QTY = value
        End Set
    End Property
    Private _ITC_REMARKS As String = ""
    Public Property ITC_REMARKS() As String
        Get
            Return _ITC_REMARKS
        End Get
        Set(ByVal value As String)
            _ITC_REMARKS = value
        End Set
    End Property
    Private _ITN_ORDER As String = ""
    Public Property ITN_ORDER() As String
        Get
            Return _ITN_ORDER
        End Get
        Set(ByVal value As String)
            _ITN_ORDER = value
        End Set
    End Property
    Private _EDT_DATE As Date
    Public Property EDT_DATE() As Date
        Get
            Return _EDT_DATE
        End Get
        Set(ByVal value As Date)
            _EDT_DATE = value
        End Set
    End Property
    Private _ITN_CANCEL As String = ""
    Public Property ITN_CANCEL() As String
        Get
            Return _ITN_CANCEL
        End Get
        Set(ByVal value As String)
            _ITN_CANCEL = value
        End Set
    End Property
    ''' <summary>
    ''' ITC_DOUBLEVERIFIED starts as "N" while the verifying user code starts empty and the verify
    ''' time stays at Date.MinValue; nothing here keeps these three consistent, so each must be set
    ''' by the caller.
    ''' </summary>
    Private _ITC_DOUBLEVERIFIED As String = "N"
    Public Property ITC_DOUBLEVERIFIED() As String
        Get
            Return _ITC_DOUBLEVERIFIED
        End Get
        Set(ByVal value As String)
            _ITC_DOUBLEVERIFIED = value
        End Set
    End Property
    Private _ITC_DOUBLEVERIFYUSCODE As String = ""
    Public Property ITC_DOUBLEVERIFYUSCODE() As String
        Get
            Return _ITC_DOUBLEVERIFYUSCODE
        End Get
        Set(ByVal value As String)
            _ITC_DOUBLEVERIFYUSCODE = value
        End Set
    End Property
    Private _ITD_DOUBLEVERIFYTIME As Date
    Public Property ITD_DOUBLEVERIFYTIME() As Date
        Get
            Return _ITD_DOUBLEVERIFYTIME
        End Get
        Set(ByVal value As Date)
            _ITD_DOUBLEVERIFYTIME = value
        End Set
    End Property
End Class
