''' <summary>
''' Holds one header record and its line records as plain settable values, with no validation,
''' parsing or logic of its own. DeptReturnDto carries header-level strings plus a list of
''' DeptReturnDetl rows, and each DeptReturnDetl carries the per-line values. Data enters only
''' through property setters and leaves through getters, so whatever code fills these objects
''' decides the format of every code, date and amount. Several names appear on both levels
''' (DRC_SLNO, DRC_MRPTYPE, DRC_FINYEAR, DRD_DATE, DRN_AMOUNT, DRC_CANCEL), and nothing here keeps
''' the header and line copies in agreement. The header inherits DTO while the line class does not.
''' </summary>
Public Class DeptReturnDto
    Inherits DTO

#Region "Declarations"
    ''' <summary>
    ''' Every scalar header field starts as an empty string rather than Nothing, so a getter read
    ''' before any set returns "" and string calls on it do not throw; a caller can still store
    ''' Nothing through a setter.
    ''' </summary>
    Private _DRC_TYPE As String = ""
    ''' <summary>
    ''' The header date is kept as a String while DeptReturnDetl.DRD_DATE is a DateTime, so moving
    ''' the value between the two levels needs an explicit conversion chosen by the caller.
    ''' </summary>
    Private _DRD_DATE As String = ""
    Private _DRC_SLNO As String = ""
    ''' <summary>
    ''' The amount is text, not a number; no arithmetic or format check happens here, so "12.50" and
    ''' "abc" are stored alike, and any totalling of line amounts must be parsed and done elsewhere.
    ''' </summary>
    Private _DRN_AMOUNT As String = ""
    Private _DRC_CANCEL As String = ""
    Private _DRC_MRPTYPE As String = ""
    Private _DRC_FINYEAR As String = ""
    ''' <summary>
    ''' Has no initializer, so the list is Nothing until a caller assigns one; code that adds lines
    ''' to pbilldetlDtoList or loops over it must create or check the list first.
    ''' </summary>
    Private _pbilldetlDtoList As List(Of DeptReturnDetl)
#End Region

#Region "Properties"
    Public Property DRC_TYPE() As String
        Get
            Return _DRC_TYPE
        End Get
        Set(ByVal value As String)
            _DRC_TYPE = value
        End Set
    End Property
    Public Property DRD_DATE() As String
        Get
            Return _DRD_DATE
        End Get
        Set(ByVal value As String)
            _DRD_DATE = value
        End Set
    End Property
    Public Property DRC_SLNO() As String
        Get
            Return _DRC_SLNO
        End Get
        Set(ByVal value As String)
            _DRC_SLNO = value
        End Set
    End Property
    Public Property DRN_AMOUNT() As String
        Get
            Return _DRN_AMOUNT
        End Get
        Set(ByVal value As String)
            _DRN_AMOUNT = value
        End Set
    End Property

    Public Property DRC_CANCEL() As String
        Get
            Return _DRC_CANCEL
        End Get
        Set(ByVal value As String)
            _DRC_CANCEL = value
        End Set
    End Property

    Public Property DRC_MRPTYPE() As String
        Get
            Return _DRC_MRPTYPE
        End Get
        Set(ByVal value As String)
            _DRC_MRPTYPE = value
        End Set
    End Property

    Public Property DRC_FINYEAR() As String
        Get
            Return _DRC_FINYEAR
        End Get
        Set(ByVal value As String)
            _DRC_FINYEAR = value
        End Set
    End Property

    ''' <summary>
    ''' The getter hands back the stored list itself and the setter keeps the reference it receives,
    ''' so adding or removing lines through either side changes what this header holds, and two
    ''' headers given the same list share their lines.
    ''' </summary>
    Public Property pbilldetlDtoList() As List(Of DeptReturnDetl)
        Get
            Return _pbilldetlDtoList
        End Get
        Set(ByVal value As List(Of DeptReturnDetl))
            ' Assigning Nothing is accepted and puts the header back into the state of having no
            ' list at all.
            _pbilldetlDtoList = value
        End Set
    End Property
#End Region


End Class


''' <summary>
''' One line of the header's pbilldetlDtoList; sealed and, unlike the header, not derived from DTO,
''' so anything that works only with DTO instances cannot take it directly.
''' </summary>
Public NotInheritable Class DeptReturnDetl

#Region "Declarations"
    Private _IT_CODE As String = ""
    Private _SU_CODE As String = ""
    Private _DRC_BATCHNO As String = ""
    ''' <summary>
    ''' DateTime fields are value types, so an unset expiry date reads as DateTime.MinValue rather
    ''' than Nothing; callers that need to tell "not given" apart must test for that value.
    ''' </summary>
    Private _DRD_EXPDATE As DateTime
    ''' <summary>
    ''' Quantity, rates, pack and strip counts below are all strings like the amounts, so converting
    ''' them to numbers and rejecting bad text falls to the caller.
    ''' </summary>
    Private _DRN_QTY As String = ""
    Private _DRC_MRPTYPE As String = ""
    Private _DRN_MRP As String = ""
    Private _TX_CODE As String = ""
    Private _DRC_PURTYPE As String = ""
    Private _DRN_PRATE As String = ""
    Private _OU_CODE As String = ""
    Private _OUC_STOCK As String = ""
    Private _DRC_OUCODE As String = ""
    Private _DRC_SLNO As String = ""
    Private _DRN_STRIP As String = ""
    Private _DRC_NO As String = ""
    Private _DRC_BATCHRQD As String = ""
    ''' <summary>
    ''' Same default as DRD_EXPDATE: DateTime.MinValue until set, unlike the header's empty-string
    ''' date.
    ''' </summary>
    Private _DRD_DATE As DateTime
    Private _DRN_AMOUNT As String = ""
    Private _DRC_CANCEL As String = ""
    Private _DRN_PACK As String = ""
    Private _TXN_SALPER As String = ""
    Private _ITC_DOCTYPE As String = ""
    Private _ITC_SLNO As String = ""
    Private _ITC_DOCNO As String = ""
    Private _IMC_SLNO As String = ""
    Private _PDN_BARCODE As String = ""
    Private _ITN_ORIGINALMRP As String = ""
    Private _DPC_ITC_BREAKABLE As String = ""
    Private _DPN_ITN_BREAKQTY As String = ""
    Private _DDC_MHCODE As String = ""
    Private _US_CODE As String = ""
    ''' <summary>
    ''' DRC_FINYEAR is stored on each line as well as on the header; the two are set independently.
    ''' </summary>
    Private _DRC_FINYEAR As String = ""

#End Region

#Region "Properties"
    Public Property IT_CODE() As String
        Get
            Return _IT_CODE
        End Get
        Set(ByVal value As String)
            _IT_CODE = value
        End Set
    End Property
    Public Property SU_CODE() As String
        Get
            Return _SU_CODE
        End Get
        Set(ByVal value As String)
            _SU_CODE = value
        End Set
    End Property
    Public Property DRC_BATCHNO() As String
        Get
            Return _DRC_BATCHNO
        End Get
        Set(ByVal value As String)
            _DRC_BATCHNO = value
        End Set
    End Property
    ''' <summary>
    ''' Setting this copies the DateTime value, so later changes to the caller's variable do not
    ''' reach this row.
    ''' </summary>
    Public Property DRD_EXPDATE() As DateTime
        Get
            Return _DRD_EXPDATE
        End Get
        Set(ByVal value As DateTime)
            _DRD_EXPDATE = value
        End Set
    End Property

    Public Property DRN_QTY() As String
        Get
            Return _DRN_QTY
        End Get
        Set(ByVal value As String)
            _DRN_QTY = value
        End Set
    End Property

    Public Property DRC_MRPTYPE() As String
        Get
            Return _DRC_MRPTYPE
        End Get
        Set(ByVal value As String)
            _DRC_MRPTYPE = value
        End Set
    End Property

    Public Property DRN_MRP() As String
        Get
            Return _DRN_MRP
        End Get
        Set(ByVal value As String)
            _DRN_MRP = value
        End Set
    End Property

    Public Property TX_CODE() As String
        Get
            Return _TX_CODE
        End Get
        Set(ByVal value As String)
            _TX_CODE = value
        End Set
    End Property

    Public Property DRC_PURTYPE() As String
        Get
            Return _DRC_PURTYPE
        End Get
        Set(ByVal value As String)
            _DRC_PURTYPE = value
        End Set
    End Property


    Public Property DRN_PRATE() As String
        Get
            Return _DRN_PRATE
        End Get
        Set(ByVal value As String)
            _DRN_PRATE = value
        End Set
    End Property

    Public Property OU_CODE() As String
        Get
            Return _OU_CODE
        End Get
        Set(ByVal value As String)
            _OU_CODE = value
        End Set
    End Property

    Public Property OUC_STOCK() As String
        Get
            Return _OUC_STOCK
        End Get
        Set(ByVal value As String)
            _OUC_STOCK = value
        End Set
    End Property

    Public Property DRC_OUCODE() As String
        Get
            Return _DRC_OUCODE
        End Get
        Set(ByVal value As String)
            _DRC_OUCODE = value
        End Set
    End Property

    Public Property DRC_SLNO() As String
        Get
            Return _DRC_SLNO
        End Get
        Set(ByVal value As String)
            _DRC_SLNO = value
        End Set
    End Property

    Public Property DRN_STRIP() As String
        Get
            Return _DRN_STRIP
        End Get
        Set(ByVal value As String)
            _DRN_STRIP = value
        End Set
    End Property

    Public Property DRC_NO() As String
        Get
            Return _DRC_NO
        End Get
        Set(ByVal value As String)
            _DRC_NO = value
        End Set
    End Property

    Public Property DRC_BATCHRQD() As String
        Get
            Return _DRC_BATCHRQD
        End Get
        Set(ByVal value As String)
            _DRC_BATCHRQD = value
        End Set
    End Property

    Public Property DRD_DATE() As DateTime
        Get
            Return _DRD_DATE
        End Get
        Set(ByVal value As DateTime)
            _DRD_DATE = value
        End Set
    End Property

    Public Property DRN_AMOUNT() As String
        Get
            Return _DRN_AMOUNT
        End Get
        Set(ByVal value As String)
            _DRN_AMOUNT = value
        End Set
    End Property

    Public Property DRC_CANCEL() As String
        Get
            Return _DRC_CANCEL
        End Get
        Set(ByVal value As String)
            _DRC_CANCEL = value
        End Set
    End Property


    Public Property DRN_PACK() As String
        Get
            Return _DRN_PACK
        End Get
        Set(ByVal value As String)
            _DRN_PACK = value
        End Set
    End Property

    Public Property TXN_SALPER() As String
        Get
            Return _TXN_SALPER
        End Get
        Set(ByVal value As String)
            _TXN_SALPER = value
        End Set
    End Property

    Public Property ITC_DOCTYPE() As String
        Get
            Return _ITC_DOCTYPE
        End Get
        Set(ByVal value As String)
            _ITC_DOCTYPE = value
        End Set
    End Property

    Public Property ITC_SLNO() As String
        Get
            Return _ITC_SLNO
        End Get
        Set(ByVal value As String)
            _ITC_SLNO = value
        End Set
    End Property

    Public Property ITC_DOCNO() As String
        Get
            Return _ITC_DOCNO
        End Get
        Set(ByVal value As String)
            _ITC_DOCNO = value
        End Set
    End Property

    Public Property IMC_SLNO() As String
        Get
            Return _IMC_SLNO
        End Get
        Set(ByVal value As String)
            _IMC_SLNO = value
        End Set
    End Property

    Public Property PDN_BARCODE() As String
        Get
            Return _PDN_BARCODE
        End Get
        Set(ByVal value As String)
            _PDN_BARCODE = value
        End Set
    End Property

    ''' <summary>
    ''' ITN_ORIGINALMRP is stored separately from DRN_MRP; neither setter reads or updates the
    ''' other, so both must be filled by the caller when they differ.
    ''' </summary>
    Public Property ITN_ORIGINALMRP() As String
        Get
            Return _ITN_ORIGINALMRP
        End Get
        Set(ByVal value As String)
            _ITN_ORIGINALMRP = value
        End Set
    End Property

    Public Property DPC_ITC_BREAKABLE() As String
        Get
            Return _DPC_ITC_BREAKABLE
        End Get
        Set(ByVal value As String)
            _DPC_ITC_BREAKABLE = value
        End Set
    End Property
    Public Property DPN_ITN_BREAKQTY() As String
        Get
            Return _DPN_ITN_BREAKQTY
        End Get
        Set(ByVal value As String)
            _DPN_ITN_BREAKQTY = value
        End Set
    End Property

    Public Property DDC_MHCODE() As String
        Get
            Return _DDC_MHCODE
        End Get
        Set(ByVal value As String)
            _DDC_MHCODE = value
        End Set
    End Property

    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property

    Public Property DRC_FINYEAR() As String
        Get
            Return _DRC_FINYEAR
        End Get
        Set(ByVal value As String)
            _DRC_FINYEAR = value
        End Set
    End Property


#End Region


End Class
