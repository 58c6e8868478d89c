''' <summary>
''' Carries a receipt header together with its detail lines, inheriting from DTO and sealed with
''' NotInheritable. Callers fill the header properties and hand over a List(Of PortalReceiptDetlDTO)
''' through LstDetlDto. The class does no summing, so header totals such as RPNNETAMT are never
''' checked against the lines. Several fields start with fixed values, so a receipt built without
''' setting them still carries those defaults.
''' </summary>
Public NotInheritable Class PortalReceiptMastDTO
    Inherits DTO
    ''' <summary>
    ''' These identifying strings have no initializer and read as Nothing until set.
    ''' </summary>
    Private _RpcSlno As String
    Private _RpNo As String
    ''' <summary>
    ''' RpcType, RpcCACR and RpcEnt start as "O", "C" and "V", so a caller that never sets them
    ''' passes those letters onward. No setter limits the values to any set.
    ''' </summary>
    Private _RpcType As String = "O"
    Private _RpcCACR As String = "C"
    Private _RpcEnt As String = "V"
    Private _CnCode As String
    Private _Blcode As String
    Private _Sacode As String
    Private _PtNo As String
    Private _Ptname As String
    ''' <summary>
    ''' The gross and net amounts have no initializer but, as Doubles, read 0 until set, the same as
    ''' the amounts given an explicit 0.
    ''' </summary>
    Private _RPMGROAMT As Double
    Private _RPNDISAMT As Double = 0
    Private _RPNNETAMT As Double
    ''' <summary>
    ''' The refund, collected, cash and card amounts start at 0. Nothing here relates them to the
    ''' net amount or to each other, so each one is set on its own.
    ''' </summary>
    Private _RPNREFUND As Double = 0
    Private _RPNCOLLECTED As Double = 0
    ''' <summary>
    ''' An Int32 that reads 0 until set, so a zero year means it was never assigned.
    ''' </summary>
    Private _RPCFINYEAR As Int32
    Private _RPNCASH As Double = 0
    Private _RPNCARD As Double = 0
    ''' <summary>
    ''' Starts as "N". BKC_CODE starts empty, while DO_CODE has no initializer and reads Nothing.
    ''' </summary>
    Private _RPCPATIENT As String = "N"
    Private _DO_CODE As String
    Private _BKC_CODE As String = ""
    ''' <summary>
    ''' Starts as Nothing, not as an empty list, so a caller that loops over LstDetlDto before
    ''' assigning a list gets a NullReferenceException.
    ''' </summary>
    Private _LstDetlDto As List(Of PortalReceiptDetlDTO)
    Public Property RpcSlno() As String
        Get
            Return _RpcSlno
        End Get
        Set(ByVal value As String)
            _RpcSlno = value
        End Set
    End Property
    Public Property RpNo() As String
        Get
            Return _RpNo
        End Get
        Set(ByVal value As String)
            _RpNo = value
        End Set
    End Property
    Public Property RpcType() As String
        Get
            Return _RpcType
        End Get
        Set(ByVal value As String)
            _RpcType = value
        End Set
    End Property
    Public Property RpcCACR() As String
        Get
            Return _RpcCACR
        End Get
        Set(ByVal value As String)
            _RpcCACR = value
        End Set
    End Property
    Public Property RpcEnt() As String
        Get
            Return _RpcEnt
        End Get
        Set(ByVal value As String)
            _RpcEnt = value
        End Set
    End Property
    Public Property CnCode() As String
        Get
            Return _CnCode
        End Get
        Set(ByVal value As String)
            _CnCode = value
        End Set
    End Property
    Public Property Blcode() As String
        Get
            Return _Blcode
        End Get
        Set(ByVal value As String)
            _Blcode = value
        End Set
    End Property
    Public Property Sacode() As String
        Get
            Return _Sacode
        End Get
        Set(ByVal value As String)
            _Sacode = value
        End Set
    End Property
    Public Property PtNo() As String
        Get
            Return _PtNo
        End Get
        Set(ByVal value As String)
            _PtNo = value
        End Set
    End Property
    Public Property Ptname() As String
        Get
            Return _Ptname
        End Get
        Set(ByVal value As String)
            _Ptname = value
        End Set
    End Property
    Public Property RPMGROAMT() As Double
        Get
            Return _RPMGROAMT
        End Get
        Set(ByVal value As Double)
            _RPMGROAMT = value
        End Set
    End Property
    Public Property RPNDISAMT() As Double
        Get
            Return _RPNDISAMT
        End Get
        Set(ByVal value As Double)
            _RPNDISAMT = value
        End Set
    End Property
    Public Property RPNNETAMT() As Double
        Get
            Return _RPNNETAMT
        End Get
        Set(ByVal value As Double)
            _RPNNETAMT = value
        End Set
    End Property
    Public Property RPNREFUND() As Double
        Get
            Return _RPNREFUND
        End Get
        Set(ByVal value As Double)
            _RPNREFUND = value
        End Set
    End Property
    Public Property RPNCOLLECTED() As Double
        Get
            Return _RPNCOLLECTED
        End Get
        Set(ByVal value As Double)
            _RPNCOLLECTED = value
        End Set
    End Property
    Public Property RPCFINYEAR() As Int32
        Get
            Return _RPCFINYEAR
        End Get
        Set(ByVal value As Int32)
            _RPCFINYEAR = value
        End Set
    End Property
    Public Property RPNCASH() As Double
        Get
            Return _RPNCASH
        End Get
        Set(ByVal value As Double)
            _RPNCASH = value
        End Set
    End Property
    Public Property RPNCARD() As Double
        Get
            Return _RPNCARD
        End Get
        Set(ByVal value As Double)
            _RPNCARD = value
        End Set
    End Property
    Public Property RPCPATIENT() As String
        Get
            Return _RPCPATIENT
        End Get
        Set(ByVal value As String)
            _RPCPATIENT = value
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


    Public Property BKC_CODE() As String
        Get
            Return _BKC_CODE
        End Get
        Set(ByVal value As String)
            _BKC_CODE = value
        End Set
    End Property


    ''' <summary>
    ''' The getter and setter pass the list reference straight through. Adding lines to the returned
    ''' list changes this receipt's own list, and setting the property replaces the whole list.
    ''' </summary>
    Public Property LstDetlDto() As List(Of PortalReceiptDetlDTO)
        Get
            Return _LstDetlDto
        End Get
        Set(ByVal value As List(Of PortalReceiptDetlDTO))
            _LstDetlDto = value
        End Set
    End Property


End Class
