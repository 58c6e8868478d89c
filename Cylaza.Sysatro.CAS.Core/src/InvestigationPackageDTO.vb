''' <summary>
''' Holds one line of an investigation package, with package and procedure codes, two quantities, a
''' rate, flags and outlet fields, each a plain accessor over a private field, in a class that
''' inherits DTO. It repeats many InvestigationDto property names but is a separate type with no
''' conversion between the two, so any copying between them is left to callers. Strings start as
''' Nothing, numbers at 0 and flags at False.
''' </summary>
Public Class InvestigationPackageDTO
    Inherits DTO


    Private _PackageCode As String
    Public Property PackageCode() As String
        Get
            Return _PackageCode
        End Get
        Set(ByVal value As String)
            _PackageCode = value
        End Set
    End Property
    Private _ProcedureCode As String
    Public Property ProcedureCode() As String
        Get
            Return _ProcedureCode
        End Get
        Set(ByVal value As String)
            _ProcedureCode = value
        End Set
    End Property
    Private _ProcedureName As String
    Public Property ProcedureName() As String
        Get
            Return _ProcedureName
        End Get
        Set(ByVal value As String)
            _ProcedureName = value
        End Set
    End Property
    Private _OutletCode As String
    Public Property OutletCode() As String
        Get
            Return _OutletCode
        End Get
        Set(ByVal value As String)
            _OutletCode = value
        End Set
    End Property
    ''' <summary>
    ''' ActualQuantity and ApprovedQuantity are independent Integers starting at 0, and nothing
    ''' compares them, so an approved quantity above the actual one is stored as given.
    ''' </summary>
    Private _ActualQuantity As Integer
    Public Property ActualQuantity() As Integer
        Get
            Return _ActualQuantity
        End Get
        Set(ByVal value As Integer)
            _ActualQuantity = value
        End Set
    End Property
    Private _ApprovedQuantity As Integer
    Public Property ApprovedQuantity() As Integer
        Get
            Return _ApprovedQuantity
        End Get
        Set(ByVal value As Integer)
            _ApprovedQuantity = value
        End Set
    End Property
    ''' <summary>
    ''' Rate is held per line and is not multiplied by either quantity here.
    ''' </summary>
    Private _Rate As Double
    Public Property Rate() As Double
        Get
            Return _Rate
        End Get
        Set(ByVal value As Double)
            _Rate = value
        End Set
    End Property
    Private _Remarks As String
    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property
    ''' <summary>
    ''' ApprovalRequired, ItemEditted and Removed only record state, and setting Removed does not
    ''' drop the line from any collection.
    ''' </summary>
    Private _ApprovalRequired As Boolean
    Public Property ApprovalRequired() As Boolean
        Get
            Return _ApprovalRequired
        End Get
        Set(ByVal value As Boolean)
            _ApprovalRequired = value
        End Set
    End Property
    Private _ItemEditted As Boolean
    Public Property ItemEditted() As Boolean
        Get
            Return _ItemEditted
        End Get
        Set(ByVal value As Boolean)
            _ItemEditted = value
        End Set
    End Property
    Private _Removed As Boolean
    Public Property Removed() As Boolean
        Get
            Return _Removed
        End Get
        Set(ByVal value As Boolean)
            _Removed = value
        End Set
    End Property
    ''' <summary>
    ''' ItemSlno starts at 0, and no numbering is assigned here.
    ''' </summary>
    Private _ItemSlno As Integer
    Public Property ItemSlno() As Integer
        Get
            Return _ItemSlno
        End Get
        Set(ByVal value As Integer)
            _ItemSlno = value
        End Set
    End Property
    Private _MHCode As String
    Public Property MHCode() As String
        Get
            Return _MHCode
        End Get
        Set(ByVal value As String)
            _MHCode = value
        End Set
    End Property
    Private _PRSlno As String
    Public Property PRSlno() As String
        Get
            Return _PRSlno
        End Get
        Set(ByVal value As String)
            _PRSlno = value
        End Set
    End Property

    ''' <summary>
    ''' BillOutlet is separate from OutletCode, and both start as Nothing; setting one leaves the
    ''' other unchanged.
    ''' </summary>
    Private _BillOutlet As String
    Public Property BillOutlet() As String
        Get
            Return _BillOutlet
        End Get
        Set(ByVal value As String)
            _BillOutlet = value
        End Set
    End Property


End Class
