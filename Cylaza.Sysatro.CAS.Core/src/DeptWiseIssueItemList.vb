''' <summary>
''' DeptWiseIssueDto wraps a list of DeptWiseIssueItemList rows, and each row is a flat set of
''' String, Double and Integer values behind pass-through properties. No property computes or checks
''' anything. Values such as GrandAmount, QOH and PhyQty are therefore only as consistent with each
''' other as the code that fills them. String fields start as empty strings except Breakable, which
''' starts as Nothing, and numeric fields start at zero.
''' </summary>
Public Class DeptWiseIssueDto
  
    Public Property DeptWiseIssue() As List(Of DeptWiseIssueItemList)
        Get
            Return _DeptWiseIssue
        End Get
        Set(ByVal Value As List(Of DeptWiseIssueItemList))
            _DeptWiseIssue = Value
        End Set
    End Property
    ''' <summary>
    ''' Starts as an empty list, so a new instance can be added to straight away. The setter stores
    ''' the caller's list reference itself rather than a copy, so changes made through either
    ''' reference are seen by both. Assigning Nothing makes the getter return Nothing.
    ''' </summary>
    Private _DeptWiseIssue As New List(Of DeptWiseIssueItemList)
End Class
Public Class DeptWiseIssueItemList

   
    Public Property ImcSlno() As String
        Get
            Return _ImcSlno
        End Get
        Set(ByVal value As String)
            _ImcSlno = value
        End Set
    End Property
    ''' <summary>
    ''' Every String field in this class except _Breakable starts as "", so an unset value can be
    ''' trimmed, measured or concatenated without a null check.
    ''' </summary>
    Private _ImcSlno As String = ""

  
    Public Property Imno() As String
        Get
            Return _Imno
        End Get
        Set(ByVal value As String)
            _Imno = value
        End Set
    End Property
    Private _Imno As String = ""
 
    Public Property Itcode() As String
        Get
            Return _Itcode
        End Get
        Set(ByVal value As String)
            _Itcode = value
        End Set
    End Property
    Private _Itcode As String = ""
    
    Public Property Doctype() As String
        Get
            Return _Doctype
        End Get
        Set(ByVal value As String)
            _Doctype = value
        End Set
    End Property
    Private _Doctype As String = ""
    
    Public Property Docno() As String
        Get
            Return _Docno
        End Get
        Set(ByVal value As String)
            _Docno = value
        End Set
    End Property
    Private _Docno As String = ""
    
    Public Property ItcSlno() As String
        Get
            Return _ItcSlno
        End Get
        Set(ByVal value As String)
            _ItcSlno = value
        End Set
    End Property
    Private _ItcSlno As String = ""
    
    Public Property ItAmount() As Double
        Get
            Return _ItAmount
        End Get
        Set(ByVal value As Double)
            _ItAmount = value
        End Set
    End Property
    Private _ItAmount As Double
   
    ''' <summary>
    ''' GrandAmount is stored independently of ItAmount: setting one never updates the other, so a
    ''' caller that changes ItAmount must recompute GrandAmount itself.
    ''' </summary>
    Public Property GrandAmount() As Double
        Get
            Return _GrandAmount
        End Get
        Set(ByVal value As Double)
            _GrandAmount = value
        End Set
    End Property
    Private _GrandAmount As Double
    
    Public Property Breakable() As String
        Get
            Return _Breakable
        End Get
        Set(ByVal value As String)
            _Breakable = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the other String fields here, this one has no initializer and reads back as Nothing
    ''' until assigned. Breakable = "" is still True in VB, but Breakable.Length throws
    ''' NullReferenceException.
    ''' </summary>
    Private _Breakable As String
    
    Public Property BreakQty() As Double
        Get
            Return _BreakQty
        End Get
        Set(ByVal value As Double)
            _BreakQty = value
        End Set
    End Property
    Private _BreakQty As Double
    
    Public Property MrpType() As String
        Get
            Return _MrpType
        End Get
        Set(ByVal value As String)
            _MrpType = value
        End Set
    End Property
    Private _MrpType As String = ""
    
    ''' <summary>
    ''' The quantity properties are plain Doubles with no range check, so negative or fractional
    ''' values such as -1 or 0.5 are stored as given.
    ''' </summary>
    Public Property PhyQty() As Double
        Get
            Return _PhyQty
        End Get
        Set(ByVal value As Double)
            _PhyQty = value
        End Set
    End Property
    Private _PhyQty As Double
    
    Public Property LooseQty() As Double
        Get
            Return _LooseQty
        End Get
        Set(ByVal value As Double)
            _LooseQty = value
        End Set
    End Property
    Private _LooseQty As Double
   
    ''' <summary>
    ''' ItnStrip and ItnPack are Double here, while OutletOpeningStockDTO declares ITN_STRIP and
    ''' ITN_PACK as Integer. Moving 2.5 into one of those with CInt rounds half to even and gives 2,
    ''' not 3.
    ''' </summary>
    Public Property ItnStrip() As Double
        Get
            Return _ItnStrip
        End Get
        Set(ByVal value As Double)
            _ItnStrip = value
        End Set
    End Property
    Private _ItnStrip As Double
  
    Public Property ItnPack() As Double
        Get
            Return _ItnPack
        End Get
        Set(ByVal value As Double)
            _ItnPack = value
        End Set
    End Property
    Private _ItnPack As Double

    ''' <summary>
    ''' QOH and QOHLoose are set separately from PhyQty and LooseQty; nothing keeps the on-hand
    ''' figures in step with the physical ones.
    ''' </summary>
    Public Property QOH() As Double
        Get
            Return _QOH
        End Get
        Set(ByVal value As Double)
            _QOH = value
        End Set
    End Property
    Private _QOH As Double
  
    Public Property QOHLoose() As Double
        Get
            Return _QOHLoose
        End Get
        Set(ByVal value As Double)
            _QOHLoose = value
        End Set
    End Property
    Private _QOHLoose As Double
   
    Public Property ItnMrp() As Double
        Get
            Return _ItnMrp
        End Get
        Set(ByVal value As Double)
            _ItnMrp = value
        End Set
    End Property
    Private _ItnMrp As Double


    Public Property ImcOuCode() As String
        Get
            Return _ImcOuCode
        End Get
        Set(ByVal value As String)
            _ImcOuCode = value
        End Set
    End Property
    Private _ImcOuCode As String = ""
    
    Public Property McCode() As String
        Get
            Return _McCode
        End Get
        Set(ByVal value As String)
            _McCode = value
        End Set
    End Property
    Private _McCode As String = ""

   
    Public Property MccStockable() As String
        Get
            Return _MccStockable
        End Get
        Set(ByVal value As String)
            _MccStockable = value
        End Set
    End Property
    Private _MccStockable As String = ""

    Public Property Mcc_batchrqd() As String
        Get
            Return _Mcc_batchrqd
        End Get
        Set(ByVal value As String)
            _Mcc_batchrqd = value
        End Set
    End Property
    Private _Mcc_batchrqd As String = ""


    Public Property TxCode() As String
        Get
            Return _TxCode
        End Get
        Set(ByVal value As String)
            _TxCode = value
        End Set
    End Property
    Private _TxCode As String = ""

    ''' <summary>
    ''' Stored exactly as assigned; there is no range or sign check on this rate.
    ''' </summary>
    Public Property Txn_Salper() As Double
        Get
            Return _Txn_Salper
        End Get
        Set(ByVal value As Double)
            _Txn_Salper = value
        End Set
    End Property
    Private _Txn_Salper As Double

    
    ''' <summary>
    ''' Defaults to 0, so an unset row cannot be told apart from one explicitly set to 0. Sorting
    ''' rows with non-negative values by this property puts unset rows first.
    ''' </summary>
    Public Property ImnOrder() As Integer
        Get
            Return _ImnOrder
        End Get
        Set(ByVal value As Integer)
            _ImnOrder = value
        End Set
    End Property
    Private _ImnOrder As Integer

    Public Property ItcBatchNo() As String
        Get
            Return _ItcBatchNo
        End Get
        Set(ByVal value As String)
            _ItcBatchNo = value
        End Set
    End Property
    Private _ItcBatchNo As String = ""

    ''' <summary>
    ''' Defaults to "", so an empty value is the only sign that it was never set.
    ''' </summary>
    Public Property AltItcode() As String
        Get
            Return _AltItcode
        End Get
        Set(ByVal value As String)
            _AltItcode = value
        End Set
    End Property
    Private _AltItcode As String = ""


End Class
