''' <summary>
''' Carries one stool examination result between layers as a plain property bag. It holds seven
''' reading strings, remarks, a serial number and a mode, plus billing and code keys. Setters store
''' values unchanged, and no member validates or derives anything. HideResult and ProvisionalResult
''' are exposed through ICommondata, and ReturnStatus and ReturnRemark through
''' ILabVerificationCheckDTO, so code written against either interface can use this type without
''' knowing it.
''' </summary>
Public Class StoolResultEntryDto
    Inherits DTO
    Implements ICommondata, ILabVerificationCheckDTO

    ''' <summary>
    ''' No field here has an initializer, so every reading and every flag starts as Nothing. Callers
    ''' must allow for null strings on a fresh instance.
    ''' </summary>
    Private _PUSReading As String
    Private _RBCReading As String
    Private _OVAReading As String
    Private _CystReading As String
    Private _TRUPOReading As String
    Private _OthersReading As String
    Private _OccultBloodReading As String
    Private _Remarks As String
    Private _Slno As String
    Private _Mode As String
    Private _HideResult As String
    Private _ProvisionalResult As String
    Private _ReturnRemark As String
    Private _ReturnStatus As String
    Public Property PUSReading() As String
        Get
            Return _PUSReading
        End Get
        Set(ByVal Value As String)
            Me._PUSReading = Value
        End Set
    End Property

    Public Property RBCReading() As String
        Get
            Return _RBCReading
        End Get
        Set(ByVal Value As String)
            Me._RBCReading = Value
        End Set
    End Property

    Public Property OVAReading() As String
        Get
            Return _OVAReading
        End Get
        Set(ByVal Value As String)
            Me._OVAReading = Value
        End Set
    End Property

    Public Property CystReading() As String
        Get
            Return _CystReading
        End Get
        Set(ByVal Value As String)
            Me._CystReading = Value
        End Set
    End Property

    Public Property TRUPOReading() As String
        Get
            Return _TRUPOReading
        End Get
        Set(ByVal Value As String)
            Me._TRUPOReading = Value
        End Set
    End Property

    Public Property OthersReading() As String
        Get
            Return _OthersReading
        End Get
        Set(ByVal Value As String)
            Me._OthersReading = Value
        End Set
    End Property

    Public Property OccultBloodReading() As String
        Get
            Return _OccultBloodReading
        End Get
        Set(ByVal Value As String)
            Me._OccultBloodReading = Value
        End Set
    End Property

    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal Value As String)
            Me._Remarks = Value
        End Set
    End Property

    ''' <summary>
    ''' Passes the value straight through with no check on format or emptiness.
    ''' </summary>
    Public Property Slno() As String
        Get
            Return _Slno
        End Get
        Set(ByVal Value As String)
            Me._Slno = Value
        End Set
    End Property

    Public Property Mode() As String
        Get
            Return _Mode
        End Get
        Set(ByVal Value As String)
            Me._Mode = Value
        End Set
    End Property
    ''' <summary>
    ''' These auto-implemented properties also start as Nothing.
    ''' </summary>
    Public Property BillNo As String
    Public Property BmcCnt As String
    Public Property PdCode As String
    Public Property PdSubCode As String
    ''' <summary>
    ''' Bound to ICommondata.HideResult, so a write through the interface changes this same field.
    ''' </summary>
    Public Property HideResult() As String Implements ICommondata.HideResult
        Get
            Return _HideResult
        End Get
        Set(ByVal Value As String)
            _HideResult = Value
        End Set
    End Property
    Public Property ProvisionalResult() As String Implements ICommondata.ProvisionalResult
        Get
            Return _ProvisionalResult
        End Get
        Set(ByVal Value As String)
            _ProvisionalResult = Value
        End Set
    End Property
    Public Property OuCode As String
    Public Property EntryDone As String

    ''' <summary>
    ''' Bound to ILabVerificationCheckDTO.ReturnRemark. A write through that interface lands in this
    ''' same backing field, and it starts as Nothing.
    ''' </summary>
    Public Property ReturnRemark() As String Implements ILabVerificationCheckDTO.ReturnRemark
        Get
            Return _ReturnRemark
        End Get
        Set(ByVal Value As String)
            _ReturnRemark = Value
        End Set
    End Property

    ''' <summary>
    ''' Bound to ILabVerificationCheckDTO.ReturnStatus. A caller holding the interface can read it,
    ''' but on a fresh instance it returns Nothing.
    ''' </summary>
    Public Property ReturnStatus() As String Implements ILabVerificationCheckDTO.ReturnStatus
        Get
            Return _ReturnStatus
        End Get
        Set(ByVal Value As String)
            _ReturnStatus = Value
        End Set
    End Property

End Class
